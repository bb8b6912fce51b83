<html>
<head><title>Air Canada - Passengers</title></head>
<body>
<h1>Who is travelling?</h1>
<form id="ALPI_FORM" name="ALPI_FORM" method="get" action="billing.do">
<input type="hidden" id="TITLE_1" name="TITLE_1"><input type="hidden" id="TITLE_UFMM_1" name="TITLE_UFMM_1">
<select id="SELECT_TITLE_1" name="SELECT_TITLE_1"><option value=""></option><option value="MR:MR">Mr</option><option value="MRS:MRS">Mrs</option><option value="MS:MS">Ms</option></select> <input type="text" id="FIRST_NAME_1" name="FIRST_NAME_1"> <input type="text" id="MIDDLE_NAME_1" name="MIDDLE_NAME_1"> <input type="text" id="LAST_NAME_1" name="LAST_NAME_1">
<select id="PREF_AIR_FREQ_AIRLINE_1_1" name="PREF_AIR_FREQ_AIRLINE_1_1"><option value=""></option><option value="AC">Aeroplan</option></select> <input type="text" id="PREF_AIR_FREQ_NUMBER_1_1" name="PREF_AIR_FREQ_NUMBER_1_1"><br>
<input type="hidden" id="TITLE_2" name="TITLE_2"><input type="hidden" id="TITLE_UFMM_2" name="TITLE_UFMM_2">
<select id="SELECT_TITLE_2" name="SELECT_TITLE_2"><option value=""></option><option value="MR:MR">Mr</option><option value="MRS:MRS">Mrs</option><option value="MS:MS">Ms</option></select> <input type="text" id="FIRST_NAME_2" name="FIRST_NAME_2"> <input type="text" id="MIDDLE_NAME_2" name="MIDDLE_NAME_2"> <input type="text" id="LAST_NAME_2" name="LAST_NAME_2">
<select id="PREF_AIR_FREQ_AIRLINE_2_1" name="PREF_AIR_FREQ_AIRLINE_2_1"><option value=""></option><option value="AC">Aeroplan</option></select> <input type="text" id="PREF_AIR_FREQ_NUMBER_2_1" name="PREF_AIR_FREQ_NUMBER_2_1"><br>
<select id="CONTACT_POINT_PHONE_TYPE_1" name="CONTACT_POINT_PHONE_TYPE_1"><option value=""></option><option value="H">Home</option><option value="B">Business</option><option value="M">Mobile</option></select>
<input type="text" id="CONTACT_POINT_PHONE_OC_1" name="CONTACT_POINT_PHONE_OC_1"> <input type="text" id="CONTACT_POINT_PHONE_AC_1" name="CONTACT_POINT_PHONE_AC_1">
<input type="text" id="CONTACT_POINT_PHONE_DESC_1" name="CONTACT_POINT_PHONE_DESC_1"> <input type="text" id="CONTACT_POINT_PHONE_EXT_1" name="CONTACT_POINT_PHONE_EXT_1"><br>
<select id="CONTACT_POINT_PHONE_TYPE_2" name="CONTACT_POINT_PHONE_TYPE_2"><option value=""></option><option value="H">Home</option><option value="B">Business</option><option value="M">Mobile</option></select>
<input type="text" id="CONTACT_POINT_PHONE_OC_2" name="CONTACT_POINT_PHONE_OC_2"> <input type="text" id="CONTACT_POINT_PHONE_AC_2" name="CONTACT_POINT_PHONE_AC_2">
<input type="text" id="CONTACT_POINT_PHONE_DESC_2" name="CONTACT_POINT_PHONE_DESC_2"> <input type="text" id="CONTACT_POINT_PHONE_EXT_2" name="CONTACT_POINT_PHONE_EXT_2"><br>
<select id="CONTACT_POINT_PHONE_TYPE_3" name="CONTACT_POINT_PHONE_TYPE_3"><option value=""></option><option value="H">Home</option><option value="B">Business</option><option value="M">Mobile</option></select>
<input type="text" id="CONTACT_POINT_PHONE_OC_3" name="CONTACT_POINT_PHONE_OC_3"> <input type="text" id="CONTACT_POINT_PHONE_AC_3" name="CONTACT_POINT_PHONE_AC_3">
<input type="text" id="CONTACT_POINT_PHONE_DESC_3" name="CONTACT_POINT_PHONE_DESC_3"> <input type="text" id="CONTACT_POINT_PHONE_EXT_3" name="CONTACT_POINT_PHONE_EXT_3"><br>
<select id="D_ADDRESS_TITLE" name="D_ADDRESS_TITLE"><option value=""></option><option value="MR:MR">Mr</option><option value="MRS:MRS">Mrs</option><option value="MS:MS">Ms</option></select> <input type="text" id="D_ADDRESS_FIRST_NAME" name="D_ADDRESS_FIRST_NAME"> <input type="text" id="D_ADDRESS_MIDDLE_NAME" name="D_ADDRESS_MIDDLE_NAME"> <input type="text" id="D_ADDRESS_LAST_NAME" name="D_ADDRESS_LAST_NAME"><br>
<input type="text" id="D_ADDRESS_STREET_NO" name="D_ADDRESS_STREET_NO"> <input type="text" id="D_ADDRESS_FIRSTLINE" name="D_ADDRESS_FIRSTLINE"> <input type="text" id="D_ADDRESS_SUFFIX" name="D_ADDRESS_SUFFIX"> <input type="text" id="D_ADDRESS_SUITE" name="D_ADDRESS_SUITE">
<select id="D_ADDRESS_DIRECTION" name="D_ADDRESS_DIRECTION"><option value=""></option><option value="N">North</option><option value="S">South</option></select><br>
<input type="text" id="D_ADDRESS_CITY" name="D_ADDRESS_CITY"> <select id="D_ADDRESS_STATE" name="D_ADDRESS_STATE"><option value=""></option><option value="ON">Ontario</option><option value="QC">Quebec</option></select> <input type="text" id="D_ADDRESS_ZIPCODE" name="D_ADDRESS_ZIPCODE">
<select id="D_ADDRESS_COUNTRY" name="D_ADDRESS_COUNTRY"><option value=""></option><option value="CA">Canada</option><option value="US">United States</option><option value="MX">Mexico</option></select>
<input type="submit" value="Continue">
</form>
</body>
</html>

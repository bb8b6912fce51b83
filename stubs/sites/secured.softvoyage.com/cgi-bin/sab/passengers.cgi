<html>
<head><title>Pelririo Vacations</title></head>
<body>
<h1>Passenger Information</h1>
<form id="frm" name="frm" method="get" action="booked.cgi">
<select id="TITLE1" name="TITLE1"><option value="">-</option><option value="Mr">Mr</option><option value="Mrs">Mrs</option><option value="Miss">Miss</option></select>
<input type="text" id="FIRST_NAME1" name="FIRST_NAME1"> <input type="text" id="LAST_NAME1" name="LAST_NAME1"><br>
<select id="TITLE2" name="TITLE2"><option value="">-</option><option value="Mr">Mr</option><option value="Mrs">Mrs</option><option value="Miss">Miss</option></select>
<input type="text" id="FIRST_NAME2" name="FIRST_NAME2"> <input type="text" id="LAST_NAME2" name="LAST_NAME2"><br>
<select id="TITLE3" name="TITLE3"><option value="">-</option><option value="Mr">Mr</option><option value="Mrs">Mrs</option><option value="Miss">Miss</option></select>
<input type="text" id="FIRST_NAME3" name="FIRST_NAME3"> <input type="text" id="LAST_NAME3" name="LAST_NAME3"><br>
Address <input type="text" id="ADDRESS" name="ADDRESS"> City <input type="text" id="CITY" name="CITY">
State <select id="STATE" name="STATE"><option value="">-</option><option value="ON">Ontario</option><option value="QC">Quebec</option></select>
Postal code <input type="text" id="POSTAL_CODE" name="POSTAL_CODE"> Country <input type="text" id="COUNTRY" name="COUNTRY"><br>
PHONE_OFF_SPLIT <input type="text" id="PHONE_OFF_SPLIT1" name="PHONE_OFF_SPLIT1"> <input type="text" id="PHONE_OFF_SPLIT2" name="PHONE_OFF_SPLIT2"><br>
PHONE_HOME_SPLIT <input type="text" id="PHONE_HOME_SPLIT1" name="PHONE_HOME_SPLIT1"> <input type="text" id="PHONE_HOME_SPLIT2" name="PHONE_HOME_SPLIT2"><br>
PHONE_CELL_SPLIT <input type="text" id="PHONE_CELL_SPLIT1" name="PHONE_CELL_SPLIT1"> <input type="text" id="PHONE_CELL_SPLIT2" name="PHONE_CELL_SPLIT2"><br>
E-mail <input type="text" id="EMAIL" name="EMAIL"><br>
Payment <select id="TYPE1" name="TYPE1"><option value="">-</option><option value="CC">Credit card</option></select>
Holder <input type="text" id="CC_NAME1" name="CC_NAME1"> Number <input type="text" id="NUMBER1" name="NUMBER1">
Card <select id="CC_TYPE1" name="CC_TYPE1"><option value="">-</option><option value="VI">Visa</option><option value="CA">MasterCard</option></select>
Expiry <select id="CC_EX_MM1" name="CC_EX_MM1"><option value="1">01</option><option value="2">02</option><option value="3">03</option><option value="4">04</option><option value="5">05</option><option value="6">06</option><option value="7">07</option><option value="8">08</option><option value="9">09</option><option value="10">10</option><option value="11">11</option><option value="12">12</option></select>
<select id="CC_EX_YYYY1" name="CC_EX_YYYY1"><option value="2026">2026</option><option value="2027">2027</option><option value="2028">2028</option></select>
<input type="submit" value="Book">
</form>
</body>
</html>

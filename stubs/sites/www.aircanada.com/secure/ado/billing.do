<html>
<head><title>Air Canada - Payment</title></head>
<body>
<h1>Billing information</h1>
<form id="PURC_FORM" name="PURC_FORM" method="get" action="confirmation.do">
<input type="text" id="MEMO_EMAIL" name="MEMO_EMAIL"> <input type="text" id="MEMO_EMAIL_2" name="MEMO_EMAIL_2"><br>
<input type="text" id="AIR_CC_NAME_ON_CARD" name="AIR_CC_NAME_ON_CARD"> <select id="AIR_CC_COMPANY" name="AIR_CC_COMPANY"><option value=""></option><option value="VI">Visa</option><option value="CA">MasterCard</option><option value="AX">American Express</option></select> <input type="text" id="AIR_CC_NUMBER" name="AIR_CC_NUMBER">
<select id="month" name="month"><option value="01">01</option><option value="02">02</option><option value="03">03</option><option value="04">04</option><option value="05">05</option><option value="06">06</option><option value="07">07</option><option value="08">08</option><option value="09">09</option><option value="10">10</option><option value="11">11</option><option value="12">12</option></select> <select id="year" name="year"><option value="26">2026</option><option value="27">2027</option><option value="28">2028</option></select>
<input type="submit" value="Purchase">
</form>
</body>
</html>

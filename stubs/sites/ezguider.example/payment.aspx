<html>
<head><title>EZGuider - Payment</title></head>
<body>
<form id="aspnetForm" name="aspnetForm" method="post" action="confirmation.aspx">
<input type="text" id="ctl00_uiRightColumnContentPlaceHolder_uxPaymentControl_uxCardHolderName" name="ctl00$uiRightColumnContentPlaceHolder$uxPaymentControl$uxCardHolderName"> <input type="text" id="ctl00_uiRightColumnContentPlaceHolder_uxPaymentControl_uxCardNumber" name="ctl00$uiRightColumnContentPlaceHolder$uxPaymentControl$uxCardNumber">
<select id="ctl00_uiRightColumnContentPlaceHolder_uxPaymentControl_uxCardTypelist" name="ctl00$uiRightColumnContentPlaceHolder$uxPaymentControl$uxCardTypelist"><option value=""></option><option value="AMEX">American Express</option><option value="VISA">Visa</option><option value="MCRD">MasterCard</option><option value="DSCC">Discover</option></select>
<select id="ctl00_uiRightColumnContentPlaceHolder_uxPaymentControl_uxCardExpMonth" name="ctl00$uiRightColumnContentPlaceHolder$uxPaymentControl$uxCardExpMonth"><option value="01">01</option><option value="02">02</option><option value="03">03</option><option value="04">04</option><option value="05">05</option><option value="06">06</option><option value="07">07</option><option value="08">08</option><option value="09">09</option><option value="10">10</option><option value="11">11</option><option value="12">12</option></select> <select id="ctl00_uiRightColumnContentPlaceHolder_uxPaymentControl_uxCardExpYear" name="ctl00$uiRightColumnContentPlaceHolder$uxPaymentControl$uxCardExpYear"><option value="2026">2026</option><option value="2027">2027</option><option value="2028">2028</option></select>
<input type="text" id="ctl00_uiRightColumnContentPlaceHolder_uxPaymentControl_uxCardSecurityCode" name="ctl00$uiRightColumnContentPlaceHolder$uxPaymentControl$uxCardSecurityCode">
<input type="submit" value="Book">
</form>
</body>
</html>

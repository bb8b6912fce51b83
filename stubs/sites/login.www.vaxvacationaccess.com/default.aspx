<html>
<head><title>Pelririo Vacations (US)</title></head>
<body>
<form id="aspnetForm" name="aspnetForm" method="get" action="home.aspx">
Agency <input type="text" id="ctl00$ContentPlaceHolder$ctl00$ctl01$LoginCtrl$Arc" name="ctl00$ContentPlaceHolder$ctl00$ctl01$LoginCtrl$Arc">
User <input type="text" id="ctl00$ContentPlaceHolder$ctl00$ctl01$LoginCtrl$UserName" name="ctl00$ContentPlaceHolder$ctl00$ctl01$LoginCtrl$UserName">
Password <input type="password" id="ctl00$ContentPlaceHolder$ctl00$ctl01$LoginCtrl$Password" name="ctl00$ContentPlaceHolder$ctl00$ctl01$LoginCtrl$Password">
<input type="submit" id="ctl00$ContentPlaceHolder$ctl00$ctl01$LoginCtrl$LoginButton" name="ctl00$ContentPlaceHolder$ctl00$ctl01$LoginCtrl$LoginButton" value="Log in">
</form>
</body>
</html>

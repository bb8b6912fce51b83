<html>
<head><title>PriteVel - Trams request</title></head>
<body>
<form id="tramsForm" name="tramsForm" method="get" action="/Trams">
Login <input type="text" id="LoginID" name="LoginID">
Password <input type="password" id="Password" name="Password">
Confirmation <input type="text" id="ConfirmationNo" name="ConfirmationNo">
<input type="submit" value="Get booking">
</form>
</body>
</html>

<html>
<head><title>Pelririo Vacations</title></head>
<body>
<h1>User Logon</h1>
<form id="frm" name="frm" method="get" action="ages.cgi">
PCC <input type="text" id="pcc" name="pcc">
User <input type="text" id="username" name="username">
Password <input type="password" id="password" name="password">
<input type="submit" value="Logon">
</form>
</body>
</html>

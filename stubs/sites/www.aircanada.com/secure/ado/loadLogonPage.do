<html>
<head><title>Air Canada - Agent Logon</title></head>
<body>
<form id="logonForm" name="logonForm" method="get" action="/secure/ado/logon.do">
IATA <input type="text" id="iataNumber" name="iataNumber">
Agency <input type="text" id="agencyId" name="agencyId">
Agent <input type="text" id="agentId" name="agentId">
Password <input type="password" id="password" name="password">
<input type="submit" value="Log on">
</form>
</body>
</html>

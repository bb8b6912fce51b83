<html>
<head><title>EZGuider</title><script type="text/javascript">function GetLiveConnectXML() { return document.getElementById("booking").innerHTML; }</script></head>
<body><h1>Booking Confirmation</h1><div id="booking">EZ9001</div></body>
</html>

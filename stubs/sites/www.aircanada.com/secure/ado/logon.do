<html>
<head><title>Air Canada - Agent Home</title></head>
<body>Welcome</body>
</html>

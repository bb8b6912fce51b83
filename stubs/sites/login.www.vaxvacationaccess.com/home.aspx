<html><head><title>Pelririo Vacations (US)</title></head><body>Welcome</body></html>

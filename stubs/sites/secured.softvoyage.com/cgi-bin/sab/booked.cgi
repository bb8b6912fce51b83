<html><head><title>Pelririo Vacations</title></head><body>Thank you</body></html>

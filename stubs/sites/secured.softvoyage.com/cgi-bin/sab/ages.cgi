<html>
<head><title>Pelririo Vacations</title></head>
<body>
<h1>Ages of the travellers</h1>
<form id="frm" name="frm" method="get" action="passengers.cgi">
Adults <select id="nb_adult" name="nb_adult"><option value="a0">0</option><option value="a1">1</option><option value="a2">2</option><option value="a3">3</option></select>
Ages <input type="text" id="non_adult1" name="non_adult1"> <input type="text" id="non_adult2" name="non_adult2"> <input type="text" id="non_adult3" name="non_adult3">
<input type="submit" value="Continue">
</form>
</body>
</html>

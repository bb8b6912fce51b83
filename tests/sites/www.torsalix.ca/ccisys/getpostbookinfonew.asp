<HTML><HEAD><TITLE>TorsaLix</TITLE></HEAD><BODY>An error occurred: invalid login.</BODY></HTML>

<HTML>
<HEAD><TITLE>Air Canada - Booking Confirmation</TITLE></HEAD>
<BODY>
<H1>Thank you</H1>
<P>Booking reference: <SPAN id=bookingReferenceNumber>QX7ZP2</SPAN></P>
<P><SPAN id=qaid_spa_name>John Smith</SPAN> <SPAN id=qaid_spa_email>john.smith@example.com</SPAN> <SPAN id=qaid_spa_phone>416-555-0123</SPAN></P>
<TABLE>
<TR><TD id=qaid_spa_flightnum_flight0>
856</TD><TD id=qaid_spa_from_flight0>Toronto (YYZ)<BR></TD><TD id=qaid_spa_from_date_flight0>Tue 15-Dec-2026 08:30<BR></TD>
<TD id=qaid_spa_to_flight0>London (LHR)<BR></TD><TD id=qaid_spa_to_date_flight0>Tue 15-Dec-2026 20:45<BR></TD>
<TD id=qaid_spa_stops_flight0>0<BR></TD><TD id=qaid_spa_duration_flight0>7h15<BR></TD><TD id=qaid_spa_fare_type_flight0>Tango<BR></TD></TR>
<TR><TD id=qaid_spa_flightnum_flight1>
857</TD><TD id=qaid_spa_from_flight1>London (LHR)<BR></TD><TD id=qaid_spa_from_date_flight1>Tue 22-Dec-2026 12:10<BR></TD>
<TD id=qaid_spa_to_flight1>Toronto (YYZ)<BR></TD><TD id=qaid_spa_to_date_flight1>Tue 22-Dec-2026 15:05<BR></TD>
<TD id=qaid_spa_stops_flight1>0<BR></TD><TD id=qaid_spa_duration_flight1>7h55<BR></TD><TD id=qaid_spa_fare_type_flight1>Flex<BR></TD></TR>
</TABLE>
<TABLE>
<TR><TD>Name:</TD><TD class=spacingright>John Smith </TD><TD class=spacingright>Adult </TD></TR>
<TR><TD>Name:</TD><TD class=spacingright>Jane Smith </TD><TD class=spacingright>Adult </TD></TR>
</TABLE>
<TABLE>
<TR><TD>Departing airfare</TD><TH class=amt>$500.00</TH></TR>
<TR><TD>Returning airfare</TD><TH class=amt>$450.00</TH></TR>
<TR><TD>Canada Goods and Services Tax</TD><TH class=amt>47.50</TH></TR>
<TR><TD>Canada Quebec Sales Tax</TD><TH class=amt colspan=2>10.00</TH></TR>
<TR><TD>Number Of Passengers</TD><TH class=amount>2</TH></TR>
<TR><TD>Discount</TD><TD class=dotsDiscount>-25.00</TD></TR>
<TR><TD>Paid with</TD><TD>xxxx-xxxx-xxxx-1111</TD></TR>
<TR><TD>Total</TD><TD id=qaid_spa_total_price>$982.50<BR></TD></TR>
</TABLE>
</BODY>
</HTML>

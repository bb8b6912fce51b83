Imports System.Windows.Forms
Imports System.Xml
Imports Travcom.Common

Partial Public Class Addin

    ''--- Document_DebugClick --------------------------------------------------------------------------------------------
    '' Ctrl+Click shows the tag, name and id of the element last under the mouse, so the field names for the Settings
    '' table can be read off a page. Ctrl+Shift+Click shows the page source.
    ''---------------------------------------------------------------------------------------------------------------------
    Private Sub Document_DebugClick(ByVal sender As Object, ByVal e As HtmlElementEventArgs)
        ' Ctrl+Shift is tested before plain Ctrl, because a Ctrl+Shift click also has
        ' CtrlKeyPressed set and would otherwise fall into the element branch and never reach the
        ' source view.
        If e.CtrlKeyPressed And e.ShiftKeyPressed Then
            ViewSource(sender, e)
        ElseIf e.CtrlKeyPressed And Not IsNothing(srcElement) Then
            MsgBox("Tag: " & srcElement.TagName & vbNewLine & "Name: " & srcElement.Name & vbNewLine & "ID: " & srcElement.Id, MsgBoxStyle.OkOnly, "Pelririo Vacations Debug")
        End If
    End Sub

    ''--- Import ----------------------------------------------------------------------------------------------------------
    '' Takes the <RESCARD> booking out of the page and writes it to Reservations, ReservationDetails, eTripPassengers,
    '' ReservationPassengers and ReservationSegments.
    ''---------------------------------------------------------------------------------------------------------------------
    Public Sub Import() Implements Travcom.Interface.IAddin.Import
        ' This label is handed to ImportError with any exception. It stays empty until the first
        ' reservation, so a failure in reading or parsing the page reports no section.
        Dim currentSection As String = ""

        Try
            ' Control.FromHandle gives Nothing for a handle that is not a control of this process.
            ' The resulting exception, like every other one in this block, ends in the Catch
            ' below.
            Dim html As String = CType(Control.FromHandle(m_BrowserHandle), WebBrowser).Document.Body.OuterHtml
            ' IndexOf finds only the first <RESCARD>, so only the first block on the page is
            ' imported. When there is none, posStart is -1 and Substring throws, which is reported
            ' through ImportError.
            Dim posStart As Integer = html.IndexOf("<RESCARD>")
            Dim xmlDoc As New XmlDocument
            ' With no resolver, LoadXml fetches no external DTDs or entities that the page text
            ' might name.
            xmlDoc.XmlResolver = Nothing
            ' Adding 10, the length of "</RESCARD>", makes the slice end just after the closing
            ' tag. For example, posStart 100 with the closing tag at 500 gives a length of 410,
            ' covering characters 100 through 509.
            xmlDoc.LoadXml(html.Substring(posStart, html.IndexOf("</RESCARD>") + 10 - posStart))
            Dim dbData As New Travcom.Common.Data(m_Connection)

            ' Each RESERVATION gets one Reservations row, one summary ReservationDetails row,
            ' passenger links and one detail row per service provider. With no RESERVATION
            ' elements nothing is written, yet ImportComplete is still raised.
            For Each reservation As XmlElement In xmlDoc.SelectNodes("/RESCARD/RESERVATION")
                currentSection = "Error with PASSENGERLIST section"
                Dim vendorCode As String = ExtFunctions.Mid(NodeText(reservation, "VENDORCODE"), 1, 4)
                ' The first four characters plus "%" make a prefix match, so VENDORCODE "ABCD123"
                ' looks for InterfaceCode LIKE "ABCD%".
                Dim vendor As New Dictionary(Of String, Object) From {{"code", vendorCode & "%"}}
                Dim vendorNumber As String = "", vendorAddress As String = "", vendorPhone As String = ""
                ' The LEFT JOIN still finds a vendor with no address. If any address part is NULL,
                ' the + concatenation is NULL, and ToString turns that DBNull into an empty
                ' Address. Only the first returned row is used.
                Using reader As IDataReader = dbData.CreateDataReader("SELECT ProfileNumber, (a.Address + ', ' + a.City + ', ' + a.State + ', ' + a.PostalCode + ', ' + a.Country) Address, PhoneNumber1 " &
                                                                     "FROM Profiles p LEFT JOIN Addresses a ON a.ProfileID = p.ProfileID WHERE p.ProfileType = 2 AND p.InterfaceCode LIKE @code", CommandType.Text, vendor)
                    If reader.Read Then
                        vendorNumber = reader("ProfileNumber").ToString
                        vendorAddress = reader("Address").ToString
                        vendorPhone = reader("PhoneNumber1").ToString
                    Else
                        ' The section text is set before throwing, so the ImportError carries the
                        ' vendor code. Rows already written for earlier reservations in this
                        ' RESCARD are not undone here.
                        currentSection = "Vendor code [" & vendorCode & "] does not exist"
                        Throw New Exception(currentSection)
                    End If
                End Using

                ' The same dollar amount is bound to PublishedFare, SellingFare, ReferenceFare and
                ' Lowfare. For example, TOTALBASE "12345" gives 123.45.
                Dim publishedFare As Double = Cents(reservation, "TOTALBASE")
                ' Status is "0" only for the exact text "BOOKING CONFIRMED" and "1" for anything
                ' else, including a missing STATUS. TravelType is "14" only when RESTYPE is "7",
                ' else empty. The reservation-level dates carry no time.
                Dim values As New Dictionary(Of String, Object) From {
                    {"vendorNumber", vendorNumber}, {"vendorAddress", vendorAddress}, {"vendorPhone", vendorPhone},
                    {"vendorName", NodeText(reservation, "VENDORNAME")}, {"reservationDate", NodeDate(reservation, "RESDATE", "")},
                    {"ticketNumber", NodeText(reservation, "CONFIRMATIONNUMBER")}, {"recordLocator", NodeText(reservation, "RECORDLOCATOR")},
                    {"remarks", NodeText(reservation, "INVOICEREMARKS")}, {"fare", publishedFare}, {"tax1", Cents(reservation, "TOTALTAX")},
                    {"commission", Cents(reservation, "TOTALCOMMISSION")}, {"vatOnCommission", Cents(reservation, "COMMGST")}, {"tax3", Cents(reservation, "CLIENTGST")},
                    {"fromDate", NodeDate(reservation, "STARTDATE", "")}, {"toDate", NodeDate(reservation, "ENDDATE", "")},
                    {"days", NodeText(reservation, "DURATION")}, {"passengers", NodeText(reservation, "NOOFPAX")},
                    {"status", If(NodeText(reservation, "STATUS") = "BOOKING CONFIRMED", "0", "1")}, {"eTripID", eTripID.ToString},
                    {"travelType", If(NodeText(reservation, "RESTYPE") = "7", "14", "")}, {"items", NodeText(reservation, "NOOFUNITS")}}
                ' SELECT @@IDENTITY returns the ID of the row just inserted. The trailing literals
                ' (Ranking, SubmitTo, ProductCode, FareType, CurrencyCode 'CAD', VatCode 'XG') are
                ' the same for every reservation.
                Dim reservationID As String = dbData.ExecuteScalar("INSERT INTO Reservations (VendorNumber, VendorAddress, VendorPhone, VendorName, ReservationDate, TicketNumber, RecordLocator, Remarks, " &
                    "PublishedFare, SellingFare, ReferenceFare, Lowfare, Tax1, CommissionAmount, VATonCommission, Tax3, FromDate, ToDate, NumberOfDays, NumberOfPassengers, Status, eTripID, " &
                    "Ranking, SubmitTo, ProductCode, FareType, CurrencyCode, VatCode) VALUES (@vendorNumber, @vendorAddress, @vendorPhone, @vendorName, @reservationDate, @ticketNumber, " &
                    "@recordLocator, @remarks, @fare, @fare, @fare, @fare, @tax1, @commission, @vatOnCommission, @tax3, @fromDate, @toDate, @days, @passengers, @status, @eTripID, " &
                    "'0', '1', '1', '0', 'CAD', 'XG'); SELECT @@IDENTITY AS 'Identity'", values).ToString
                ' The new ID must be in the dictionary before the summary ReservationDetails
                ' insert, which binds @reservationID from this same dictionary.
                values("reservationID") = reservationID

                currentSection = "Error with RESTYPE section"
                dbData.Execute("INSERT INTO ReservationDetails (ReservationID, VendorNumber, VendorAddress, VendorPhone, VendorName, TravelType, FromDateTime, ToDateTime, NumberOfItems, eTripID, Ranking, Smoking) " &
                    "VALUES (@reservationID, @vendorNumber, @vendorAddress, @vendorPhone, @vendorName, @travelType, @fromDate, @toDate, @items, @eTripID, '0', '0')", CommandType.Text, values)

                currentSection = "Error with PASSENGER section"
                ' The name is FIRSTNAME and LASTNAME joined by one space. A passenger with both
                ' missing is looked up and stored as " ".
                For Each passenger As XmlElement In reservation.SelectNodes("PASSENGERLIST/PASSENGER")
                    Dim pax As New Dictionary(Of String, Object) From {
                        {"name", NodeText(passenger, "FIRSTNAME") & " " & NodeText(passenger, "LASTNAME")}, {"eTripID", eTripID},
                        {"type", NodeText(passenger, "PASSENGERTYPE")}, {"reservationID", reservationID}}
                    ' The lookup is limited to this eTrip, so a passenger named in several
                    ' reservations of the trip reuses one eTripPassengers row.
                    Dim paxID As Object = dbData.ExecuteScalar("SELECT eTripPassengerID FROM eTripPassengers WHERE PassengerName LIKE @name AND eTripID = @eTripID", pax)
                    ' A DBNull result is taken as no existing passenger. A new row is then
                    ' inserted with ProfileID '0', and its identity becomes the passenger ID.
                    If IsDBNull(paxID) Then
                        paxID = dbData.ExecuteScalar("INSERT INTO eTripPassengers (PassengerName, eTripID, PassengerType, ProfileID) VALUES (@name, @eTripID, @type, '0'); SELECT @@IDENTITY AS 'Identity'", pax)
                    End If
                    pax("paxID") = paxID.ToString
                    ' One link row is written per passenger per reservation, even when the
                    ' eTripPassengers row was reused.
                    dbData.Execute("INSERT INTO ReservationPassengers (ReservationID, BookingPassengerID) VALUES (@reservationID, @paxID)", CommandType.Text, pax)
                Next

                currentSection = "Error with SERVICEPROVIDER section"
                ' VendorNumber stays the reservation's vendor, while name, address, phone and fax
                ' come from the provider. Empty address parts leave doubled spaces in the joined
                ' address. PROVIDERTYPE "0" maps to travel type "10", "1" to "12", and anything
                ' else, including a missing value, to "14".
                For Each provider As XmlElement In reservation.SelectNodes("SERVICEPROVIDERLIST/SERVICEPROVIDER")
                    Dim providerType As String = NodeText(provider, "PROVIDERTYPE")
                    Dim sp As New Dictionary(Of String, Object) From {
                        {"reservationID", reservationID}, {"vendorNumber", vendorNumber}, {"baseFare", Cents(provider, "SPBASE")},
                        {"vendorAddress", NodeText(provider, "ADDRLINE1") & " " & NodeText(provider, "ADDRLINE2") & " " & NodeText(provider, "ADDRCITY") & ", " &
                                          NodeText(provider, "ADDRSTATE") & " " & NodeText(provider, "ADDRZIP") & " " & NodeText(provider, "ADDRCOUNTRY")},
                        {"vendorPhone", NodeText(provider, "ADDRPHONE")}, {"vendorName", NodeText(provider, "SERVICEPROVIDERNAME")},
                        {"travelType", If(providerType = "0", "10", If(providerType = "1", "12", "14"))},
                        {"fromDate", NodeDate(provider, "STARTDATE", "STARTTIME")}, {"toDate", NodeDate(provider, "ENDDATE", "ENDTIME")},
                        {"taxes", Cents(provider, "TAX")}, {"commission", Cents(provider, "COMMISSION")}, {"fax", NodeText(provider, "ADDRFAX")},
                        {"fromCityCode", NodeText(provider, "DEPARTCITYCODE")}, {"fromCityName", NodeText(provider, "DEPARTCITYNAME")},
                        {"toCityCode", NodeText(provider, "ARRIVECITYCODE")}, {"toCityName", NodeText(provider, "ARRIVECITYNAME")},
                        {"eTripID", eTripID.ToString}, {"flightNumber", NodeText(provider, "FLIGHTNO")}}
                    ' The detail ID is kept only so a flight segment can point to this row.
                    Dim detailID As String = dbData.ExecuteScalar("INSERT INTO ReservationDetails (ReservationID, VendorNumber, BaseFare, VendorAddress, VendorPhone, VendorName, TravelType, " &
                        "FromDateTime, ToDateTime, Taxes, CommissionAmount, VendorFax, FromCityCode, FromCityName, ToCityCode, ToCityName, eTripID, Ranking, Smoking) " &
                        "VALUES (@reservationID, @vendorNumber, @baseFare, @vendorAddress, @vendorPhone, @vendorName, @travelType, @fromDate, @toDate, @taxes, @commission, @fax, " &
                        "@fromCityCode, @fromCityName, @toCityCode, @toCityName, @eTripID, '0', '0'); SELECT @@IDENTITY AS 'Identity'", sp).ToString
                    ' Only PROVIDERTYPE "0" gets a ReservationSegments row. Its DepartureInfo and
                    ' ArrivalInfo take the same date-time strings as the detail row, and detailID
                    ' is added to sp just before that insert binds it.
                    If providerType = "0" Then
                        sp("detailID") = detailID
                        dbData.Execute("INSERT INTO ReservationSegments (ReservationID, ReservationDetailID, FlightNumber, DepartureCityCode, ArrivalCityCode, DepartureInfo, ArrivalInfo) " &
                            "VALUES (@reservationID, @detailID, @flightNumber, @fromCityCode, @toCityCode, @fromDate, @toDate)", CommandType.Text, sp)
                    End If
                Next
            Next

            ' ImportComplete is raised once, after every reservation is written, with Nothing as
            ' its argument.
            RaiseEvent ImportComplete(Nothing)
        Catch ex As Exception
            ' Import never rethrows; every failure reaches the host only as this event, labelled
            ' with the last section set.
            RaiseEvent ImportError(New Travcom.ErrorEventArgs(ex, currentSection))
        End Try
    End Sub

    ''' <summary>
    ''' The name is an XPath relative to parent, and only the first match counts. A missing element
    ''' gives "" rather than Nothing, so callers can concatenate and compare without null checks.
    ''' </summary>
    Private Function NodeText(ByVal parent As XmlElement, ByVal name As String) As String
        Dim node As XmlNode = parent.SelectSingleNode(name)
        Return If(node Is Nothing, "", node.InnerText.Trim)
    End Function

    ' RESCARD amounts are in cents.
    Private Function Cents(ByVal parent As XmlElement, ByVal name As String) As Double
        ' Non-numeric or empty text gives 0, so a missing amount is stored as zero. For example,
        ' "-500" gives -5.
        Return If(IsNumeric(NodeText(parent, name)), CDbl(NodeText(parent, name)) / 100, 0)
    End Function

    ' RESCARD dates are MMDDYYYY and times HHMM: "MM/DD/YYYY HH:MM:00".
    Private Function NodeDate(ByVal parent As XmlElement, ByVal dateName As String, ByVal timeName As String) As String
        ' The result is a text string, not a Date; it is bound as a parameter as it stands.
        Dim value As String = NodeText(parent, dateName)
        value = ExtFunctions.Mid(value, 1, 2) & "/" & ExtFunctions.Mid(value, 3, 2) & "/" & ExtFunctions.Mid(value, 5, 0)
        ' The reservation-level calls pass "" for timeName and so never get a time. Provider dates
        ' get one only when their time element has text, and seconds are always ":00".
        If timeName <> "" AndAlso NodeText(parent, timeName) <> "" Then
            value &= " " & ExtFunctions.Mid(NodeText(parent, timeName), 1, 2) & ":" & ExtFunctions.Mid(NodeText(parent, timeName), 3, 2) & ":00"
        End If
        Return value
    End Function

End Class

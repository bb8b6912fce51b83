Imports Xunit

' TorsaLix's and PriteVel's RESCARD bookings imported from the supplier's page into the host's database.
<Collection("host")>
Public Class BookingImportTests
    ''' <summary>
    ''' A fresh instance per test reloads schema and seed, so the Reservations checks see only this
    ''' test's import.
    ''' </summary>
    Public Sub New()
        ResetDatabase()
    End Sub

    ' The page's CLIENTGST is empty: Tax3 0.
    Private Shared Sub AssertBookingWritten(ByVal vendor As String, ByVal vendorName As String, ByVal confirmation As String)
        ' The record locator is the confirmation with RL appended (TL5001 gives TL5001RL).
        ' VATonCommission 12.5 is 5% of the 250 commission, and eTripID 1 is the trip StartHost
        ' passes in HOST_ETRIPID.
        Assert.Equal({vendor & "|11/20/2026|" & confirmation & "|" & confirmation & "RL|2500|325|250|12.5|0|12/15/2026|12/22/2026|2|0|1"},
                     Rows("SELECT VendorNumber, ReservationDate, TicketNumber, RecordLocator, PublishedFare, Tax1, CommissionAmount, VATonCommission, Tax3, FromDate, ToDate, NumberOfPassengers, Status, eTripID FROM Reservations"))
        ' Detail rows come in page order: the vendor's own row first, then the flight with its
        ' city codes, then the hotel and the two services with their base fares.
        Assert.Equal({"14|" & vendorName & "|||", "10|Sun Air|YYZ|CUN|", "12|Hotel Playa|||800", "14|Cancun Transfers|||200", "14|Mayan Ruins Tour|||150"},
                     Rows("SELECT TravelType, VendorName, FromCityCode, ToCityCode, BaseFare FROM ReservationDetails ORDER BY ReservationDetailID"))
        ' A provider whose time elements are empty: its dates without times.
        Assert.Equal({"12/18/2026|12/18/2026"}, Rows("SELECT FromDateTime, ToDateTime FROM ReservationDetails WHERE VendorName = 'Mayan Ruins Tour'"))
        Assert.Equal({"SA123|YYZ|CUN|12/15/2026 08:30:00|12/15/2026 12:45:00"},
                     Rows("SELECT FlightNumber, DepartureCityCode, ArrivalCityCode, DepartureInfo, ArrivalInfo FROM ReservationSegments"))
        Assert.Equal({"John Smith|1|ADT", "Jane Smith|1|ADT"}, Rows("SELECT PassengerName, eTripID, PassengerType FROM eTripPassengers ORDER BY eTripPassengerID"))
        ' BookingPassengerID holds the eTripPassengerID as text, hence the cast, and both
        ' passengers must be linked.
        Assert.Equal(2, Rows("SELECT * FROM ReservationPassengers p JOIN eTripPassengers e ON e.eTripPassengerID::text = p.BookingPassengerID").Length)
    End Sub

    ''' <summary>
    ''' CommaDecimals runs the import under fr-CA, where 12.5 would print as 12,5, so amounts must
    ''' still be parsed and stored as numbers. Rows reads them back in the invariant culture.
    ''' </summary>
    <Fact, CommaDecimals>
    Public Sub TorsaLixImportsTheBookingPage()
        Using host = StartHost("002_TorsaLix/src", "TorsaLix")
            Dim events = Recorded(host)
            ' TorsaLix's four boxes are account, username, password and confirmation number, and
            ' LoginButton3 starts the import.
            TypeIn(host, "acc1", "joe", "pw", "TL5001")
            Click(host, "LoginButton3")
            ' There is no WaitFor here, so the import must finish and raise its event before
            ' PerformClick returns.
            Assert.Equal({"ImportComplete"}, events)
        End Using
        AssertBookingWritten("V901", "TorsaLix Vacations", "TL5001")
    End Sub

    <Fact>
    Public Sub TorsaLixErrorPageShowsTheWrongLoginMessageAndWritesNothing()
        ' tests/sites serves the supplier's error page instead of the booking. The wrong-login box
        ' is expected twice, and each is dismissed with OK.
        Using host = StartHost("002_TorsaLix/src", "TorsaLix", sites:="tests/sites"), dialogs As New Dialogs("OK", "OK")
            Dim events = Recorded(host)
            Click(host, "LoginButton3")
            Assert.Equal({"Wrong login Info or Confirmation number", "Wrong login Info or Confirmation number"}, dialogs.Messages)
            ' An error page raises neither ImportComplete nor ImportError.
            Assert.Empty(events)
        End Using
        Assert.Empty(Rows("SELECT * FROM Reservations"))
    End Sub

    <Theory>
    <InlineData("Yes")>
    <InlineData("No")>
    <CommaDecimals>
    Public Sub PriteVelImportsTheTramsBookingWhenAsked(ByVal answer As String)
        Using host = StartHost("003_PriteVelAddin/src", "PriteVelAddin"), dialogs As New Dialogs(answer)
            Dim events = Recorded(host)
            TypeIn(host, "joe", "pw", "PV7001")
            Click(host, "LoginButton3")
            Assert.True(WaitFor(Function() events.Count > 0))
            ' Joining all events together means any second event would fail the match.
            Assert.Equal(If(answer = "Yes", "ImportComplete", "ImportCancelled"), String.Join(",", events))
            ' PriteVel posts its three boxes in the query with their case as typed, and TrimStart
            ' drops the leading question mark.
            Assert.Equal("LoginID=joe&Password=pw&ConfirmationNo=PV7001", host.Browser.Url.Query.TrimStart("?"c))
        End Using
        If answer = "Yes" Then AssertBookingWritten("V902", "PriteVel Tours", "PV7001") Else Assert.Empty(Rows("SELECT * FROM Reservations"))
    End Sub

    <Fact>
    Public Sub PriteVelStopsWhenTheVendorCodeIsNotOnFile()
        Dim db As New Travcom.Common.Data(Connection)
        ' Changing V902's InterfaceCode makes the lookup of code PRTV fail. The change lasts only
        ' until the next test's reset.
        db.Execute("UPDATE Profiles SET InterfaceCode = 'XXXX' WHERE ProfileNumber = 'V902'", CommandType.Text, Nothing)
        Using host = StartHost("003_PriteVelAddin/src", "PriteVelAddin"), dialogs As New Dialogs("Yes")
            Dim events = Recorded(host)
            TypeIn(host, "joe", "pw", "PV7001")
            Click(host, "LoginButton3")
            Assert.True(WaitFor(Function() events.Count > 0))
            ' Recorded writes an ImportError as its message followed by its exception's message,
            ' and here both are the same text.
            Assert.Equal({"ImportError: Vendor code [PRTV] does not exist: Vendor code [PRTV] does not exist"}, events)
        End Using
        Assert.Empty(Rows("SELECT * FROM Reservations"))
    End Sub

    <Fact>
    Public Sub PriteVelImportsASecondBookingStartedFromTheTramsPage()
        Using host = StartHost("003_PriteVelAddin/src", "PriteVelAddin"), dialogs As New Dialogs("Yes", "Yes")
            Dim events = Recorded(host)
            TypeIn(host, "joe", "pw", "PV7001")
            Click(host, "LoginButton3")
            ' Waiting for the first event before the second click keeps the two imports from
            ' overlapping.
            Assert.True(WaitFor(Function() events.Count = 1))
            Click(host, "LoginButton3")
            Assert.True(WaitFor(Function() events.Count = 2))
            ' One more second of pumping lets any extra event or dialog show up before the counts
            ' are checked.
            Pump(1000)
            Assert.Equal({"ImportComplete", "ImportComplete"}, events)
            Assert.Equal({"Import into ClientMajic?", "Import into ClientMajic?"}, dialogs.Messages)
        End Using
        ' Importing the same confirmation twice writes two reservation rows.
        Assert.Equal({"PV7001", "PV7001"}, Rows("SELECT TicketNumber FROM Reservations"))
    End Sub
End Class

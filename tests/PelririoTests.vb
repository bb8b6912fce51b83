Imports System.Windows.Forms
Imports Xunit

' Pelririo Vacations' pages, filled as they load in the host example.
<Collection("host")>
Public Class PelririoTests
    ''' <summary>
    ''' Canadian pages sit under Site, and LoginCtrl is the name prefix of the US login form's
    ''' fields.
    ''' </summary>
    Private Const Site As String = "https://secured.softvoyage.com/cgi-bin/sab/"
    Private Const LoginCtrl As String = "ctl00$ContentPlaceHolder$ctl00$ctl01$LoginCtrl$"

    ''' <summary>
    ''' Each test starts from the reloaded schema and seed.
    ''' </summary>
    Public Sub New()
        ResetDatabase()
    End Sub

    ''' <summary>
    ''' Saves the login for the chosen supplier through a first host on the default profile. It then
    ''' starts a second host on pelririo-profile.xml with the same sites and selects that supplier
    ''' again. The second host is returned still open, and the caller's Using disposes it.
    ''' </summary>
    Private Shared Function StartPelririo(ByVal supplier As Integer, ByVal login As String(), Optional ByVal sites As String = "stubs/sites") As Host.HostForm
        Using host = StartHost("005_PelririoVacations/src", "PelririoVacations", sites:=sites)
            host.SupplierList.SelectedIndex = supplier
            TypeIn(host, login)
            Click(host, "LoginButton1")
        End Using
        Dim started = StartHost("005_PelririoVacations/src", "PelririoVacations", profile:="tests/pelririo-profile.xml", sites:=sites)
        started.SupplierList.SelectedIndex = supplier
        Return started
    End Function


    <Fact>
    Public Sub LogonPageIsFilledAndSubmitted()
        Using host = StartPelririo(0, {"pcc1", "agent", "pw"})
            ' The saved login is posted on load and lands on ages.cgi, with pcc and username
            ' upper-cased.
            Assert.True(WaitFor(Function() host.Browser.Url.AbsolutePath.EndsWith("ages.cgi")))
            Assert.Equal("?pcc=PCC1&username=AGENT&password=pw", host.Browser.Url.Query)
        End Using
    End Sub

    ''' <summary>
    ''' With stubs/sites the US login is clicked and reaches home.aspx. tests/sites serves a login
    ''' page whose last try was incorrect, so nothing is filled or clicked and the browser stays on
    ''' default.aspx.
    ''' </summary>
    <Theory>
    <InlineData("stubs/sites", "https://login.www.vaxvacationaccess.com/home.aspx")>
    <InlineData("tests/sites", "https://login.www.vaxvacationaccess.com/default.aspx")>
    Public Sub UsLoginIsClickedUnlessTheLastTryWasIncorrect(ByVal sites As String, ByVal expected As String)
        Using host = StartPelririo(1, {"arc1", "agent", "pw"}, sites)
            Assert.True(WaitFor(Function() host.Browser.ReadyState = WebBrowserReadyState.Complete AndAlso host.Browser.Url.ToString.StartsWith(expected)))
            Pump()
            If sites = "stubs/sites" Then
                ' ParseQueryString decodes the posted names. The LoginButton pair shows that the
                ' button itself was clicked, and Arc and UserName come back upper-cased.
                Assert.Equal({"ARC1", "AGENT", "pw", "Log in"}, {"Arc", "UserName", "Password", "LoginButton"}.Select(Function(n) Web.HttpUtility.ParseQueryString(host.Browser.Url.Query)(LoginCtrl & n)))
            Else
                Assert.Equal(expected, host.Browser.Url.ToString)
                Assert.Equal("", Field(host, LoginCtrl & "Arc"))
            End If
        End Using
    End Sub

    <Fact>
    Public Sub AgesPageCountsAdultsAndGivesTheOthersAges()
        Dim db As New Travcom.Common.Data(Connection)
        ' Each birth date is the age in years plus one day back, so each person is exactly 30, 10
        ' or 70 on any run date.
        For Each pax In {New With {.ID = 201, .Age = 30}, New With {.ID = 202, .Age = 10}, New With {.ID = 203, .Age = 70}}
            db.Execute("INSERT INTO PassengerDetails (ProfileID, BirthDate) VALUES (@id, @birth)", CommandType.Text,
                       New Dictionary(Of String, Object) From {{"id", pax.ID}, {"birth", Today.AddYears(-pax.Age).AddDays(-1)}})
        Next
        Using host = StartPelririo(0, {"", "", ""})
            Open(host, Site & "ages.cgi")
            ' Only the 30-year-old is counted, as a1. The 10- and 70-year-olds go to the non-adult
            ' age fields in turn, and the third field stays empty.
            Assert.Equal({"a1", "10", "70", ""}, {"nb_adult", "non_adult1", "non_adult2", "non_adult3"}.Select(Function(id) Field(host, id)))
        End Using
    End Sub

    <Fact>
    Public Sub PassengerAndPaymentPageIsFilledFromTheProfile()
        Using host = StartPelririo(0, {"", "", ""})
            Open(host, Site & "passengers.cgi")
            ' The name field holds O'neil, while the card name below reads O'Neil.
            Assert.Equal({"Mr", "John", "O'neil", "Miss", "Amy", "Mrs", "Rose"}, {"TITLE1", "FIRST_NAME1", "LAST_NAME1", "TITLE2", "FIRST_NAME2", "TITLE3", "FIRST_NAME3"}.Select(Function(id) Field(host, id)))
            Assert.Equal({"12 King Street West", "Toronto", "ON", "M5H 1A1", "CANADA"}, {"ADDRESS", "CITY", "STATE", "POSTAL_CODE", "COUNTRY"}.Select(Function(id) Field(host, id)))
            ' Office and home phones are each split into the area code and the seven-digit number.
            Assert.Equal({"905", "5550199", "416", "5550123", "Err!", "Err!", "amy@example.com"},
                         {"PHONE_OFF_SPLIT1", "PHONE_OFF_SPLIT2", "PHONE_HOME_SPLIT1", "PHONE_HOME_SPLIT2", "PHONE_CELL_SPLIT1", "PHONE_CELL_SPLIT2", "EMAIL"}.Select(Function(id) Field(host, id)))
            ' The expiry month here has no leading zero (8), unlike the 08 written on the
            ' AirCanada and EZGuider pages.
            Assert.Equal({"CC", "John O'Neil", "5500000000000004", "CA", "8", "2027"}, {"TYPE1", "CC_NAME1", "NUMBER1", "CC_TYPE1", "CC_EX_MM1", "CC_EX_YYYY1"}.Select(Function(id) Field(host, id)))
        End Using
    End Sub

    <Fact>
    Public Sub BookingPageIsImported()
        Using host = StartPelririo(0, {"", "", ""})
            Dim events = Recorded(host)
            Open(host, Site & "booking.cgi")
            ' The booking page is imported as it loads, so the event is already there once Open
            ' returns.
            Assert.Equal({"ImportComplete"}, events)
        End Using
        Assert.Equal({"V903|Pelririo Vacations|PE3001|2500|1"}, Rows("SELECT VendorNumber, VendorName, TicketNumber, PublishedFare, eTripID FROM Reservations"))
        ' The LEFT JOIN with coalesce lists every detail row, and only the flight (type 10) has a
        ' segment, SA123. ReservationDetailID is cast because segments store it as text.
        Assert.Equal({"14|", "10|SA123", "12|", "14|"}, Rows("SELECT d.TravelType, coalesce(s.FlightNumber, '') FROM ReservationDetails d LEFT JOIN ReservationSegments s ON s.ReservationDetailID = d.ReservationDetailID::text ORDER BY d.ReservationDetailID"))
        ' ORDER BY 1 DESC sorts the names descending, which puts John before Jane.
        Assert.Equal({"John Smith", "Jane Smith"}, Rows("SELECT e.PassengerName FROM ReservationPassengers p JOIN eTripPassengers e ON e.eTripPassengerID::text = p.BookingPassengerID ORDER BY 1 DESC"))
    End Sub
End Class

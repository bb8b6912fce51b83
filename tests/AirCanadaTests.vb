Imports System.Windows.Forms
Imports Xunit

' AirCanada's pages, run from the host example with the stand-in site.
<Collection("host")>
Public Class AirCanadaTests
    ''' <summary>
    ''' The logon URL that a blank-password run must still show after loading, with no query,
    ''' because the filled form is never submitted.
    ''' </summary>
    Private Const LogonPage As String = "https://www.aircanada.com/secure/ado/loadLogonPage.do"

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts from the reloaded schema and
    ''' seed, and logins saved or bookings imported by one test are gone in the next.
    ''' </summary>
    Public Sub New()
        ResetDatabase()
    End Sub

    ''' <summary>
    ''' Saves a login under user 1 through a short-lived host. The values go into LoginTextbox1
    ''' onward in order (IATA number, agency, agent, password), and LoginButton1 stores them. The
    ''' test's next StartHost reads them back when the add-in builds its panel.
    ''' </summary>
    Private Shared Sub SaveLogin(ByVal ParamArray values As String())
        Using host = StartHost("001_AirCanada/src", "AirCanada")
            TypeIn(host, values)
            Click(host, "LoginButton1")
        End Using
    End Sub

    <Fact>
    Public Sub LogonPageIsFilledAndSubmitted()
        SaveLogin("62512345", "ag1", "bob", "pw")
        Using host = StartHost("001_AirCanada/src", "AirCanada")
            ' The saved login is posted as soon as the logon page loads, and WaitFor polls for up
            ' to ten seconds for the logon.do address.
            Assert.True(WaitFor(Function() host.Browser.Url IsNot Nothing AndAlso host.Browser.Url.AbsolutePath.EndsWith("logon.do")))
            ' Agency and agent come back upper-cased (ag1 becomes AG1, bob becomes BOB), while the
            ' password keeps its case.
            Assert.Equal("?iataNumber=62512345&agencyId=AG1&agentId=BOB&password=pw", host.Browser.Url.Query)
        End Using
    End Sub

    <Fact>
    Public Sub LogonPageWithABlankPasswordIsFilledButNotSubmitted()
        SaveLogin("62512345", "ag1", "bob", "")
        Using host = StartHost("001_AirCanada/src", "AirCanada")
            ' Here the page finishes loading and stays. The extra Pump gives 300 ms in which a
            ' late submit would still change the URL.
            Assert.True(WaitFor(Function() host.Browser.ReadyState = WebBrowserReadyState.Complete))
            Pump()
            Assert.Equal(LogonPage, host.Browser.Url.ToString)
            ' The agency field shows that the form was filled even though it was not sent.
            Assert.Equal("AG1", host.Browser.Document.GetElementById("agencyId").GetAttribute("value"))
        End Using
    End Sub

    <Fact>
    Public Sub PassengerPageIsFilledFromTheProfile()
        Using host = StartHost("001_AirCanada/src", "AirCanada")
            Open(host, "https://www.aircanada.com/secure/ado/passenger.do")
            ' Each of the profile's two phones fills four fields in turn: a type letter, 1, the
            ' three-digit area code and the seven-digit number.
            Assert.Equal({"H", "1", "416", "5550123", "B", "1", "905", "5550199"},
                         {"TYPE_1", "OC_1", "AC_1", "DESC_1", "TYPE_2", "OC_2", "AC_2", "DESC_2"}.Select(Function(id) Field(host, "CONTACT_POINT_PHONE_" & id)))
            Assert.Equal({"123", "Main Street", "Toronto", "ON", "M5V 2T6", "CA"},
                         {"STREET_NO", "FIRSTLINE", "CITY", "STATE", "ZIPCODE", "COUNTRY"}.Select(Function(id) Field(host, "D_ADDRESS_" & id)))
            ' Titles are written as the select's option values, such as MR:MR. The second
            ' passenger has no frequent-flyer number, so that field is left empty.
            Assert.Equal({"MR:MR", "John", "Smith", "987654321", "MRS:MRS", "Jane", "Smith", ""},
                         {"SELECT_TITLE_1", "FIRST_NAME_1", "LAST_NAME_1", "PREF_AIR_FREQ_NUMBER_1_1", "SELECT_TITLE_2", "FIRST_NAME_2", "LAST_NAME_2", "PREF_AIR_FREQ_NUMBER_2_1"}.Select(Function(id) Field(host, id)))
            ' The delivery address carries the first passenger's title and name.
            Assert.Equal({"MR:MR", "John", "Smith"}, {"TITLE", "FIRST_NAME", "LAST_NAME"}.Select(Function(id) Field(host, "D_ADDRESS_" & id)))
        End Using
    End Sub

    <Fact>
    Public Sub BillingPageIsFilledFromTheProfile()
        Using host = StartHost("001_AirCanada/src", "AirCanada")
            Open(host, "https://www.aircanada.com/secure/ado/billing.do")
            ' The email fills both address fields, and the expiry is split into a two-digit month
            ' and a two-digit year (08 and 27).
            Assert.Equal({"john.smith@example.com", "john.smith@example.com", "John Smith", "VI", "4111111111111111", "08", "27"},
                         {"MEMO_EMAIL", "MEMO_EMAIL_2", "AIR_CC_NAME_ON_CARD", "AIR_CC_COMPANY", "AIR_CC_NUMBER", "month", "year"}.Select(Function(id) Field(host, id)))
        End Using
    End Sub

    <Fact>
    Public Sub ConfirmationIsImportedWhenTheAgentSaysYes()
        ' Dialogs answers modal forms in order: Yes to the import question, then OK to the
        ' completion box. In a Using with two resources, dialogs is disposed before host.
        Using host = StartHost("001_AirCanada/src", "AirCanada"), dialogs As New Dialogs("Yes", "OK")
            Open(host, "https://www.aircanada.com/secure/ado/confirmation.do")
            ' Answered becomes true once both answers are used up, which means both boxes were
            ' shown.
            Assert.True(WaitFor(Function() dialogs.Answered))
            Assert.Equal({"Import this booking into ClientMajic?", "Import Complete"}, dialogs.Messages)
        End Using
        ' Rows formats values with the invariant culture, so amounts read with a point.
        ' GrossAmount 982.5 is the 925 selling fare plus tax3 47.5, tax4 10 and tax1 0, and
        ' ReturnDate matches the return flight's day.
        Assert.Equal({"1|CAD|John Smith|QX7ZP2|982.5|12/15/2026|2|1|925|V904|925|47.5|10|0|83.25|12/22/2026"},
                     Rows("SELECT InvoiceID, CurrencyCode, PassengerName, TicketNumber, GrossAmount, TravelDate, NumberOfPassengers, ProductCode, PublishedFare, VendorNumber, SellingFare, tax3, tax4, tax1, CommissionAmount, ReturnDate FROM IfInvoiceDetails"))
        Assert.Equal({"YYZ|LHR|856|Tango|12/15/2026 08:30:00|12/15/2026 20:45:00", "LHR|YYZ|857|Flex|12/22/2026 12:10:00|12/22/2026 15:05:00"},
                     Rows("SELECT DepartureCityCode, ArrivalCityCode, FlightNumber, FareBasis, DepartureInfo, ArrivalInfo FROM IfSegments ORDER BY SegmentID"))
        ' The card is stored with only its last four digits readable, and the amount equals the
        ' gross.
        Assert.Equal({"xxxx-xxxx-xxxx-1111|08/2027|982.5"}, Rows("SELECT Reference, ExpirationDate, Amount FROM IfPayments"))
        ' Invoice 1 is the one StartHost names through HOST_INVOICEID, and a completed import sets
        ' its Refresh to 1.
        Assert.Equal({"1"}, Rows("SELECT Refresh FROM IfInvoices WHERE InvoiceID = 1"))
    End Sub

    <Fact>
    Public Sub ConfirmationIsNotImportedWhenTheAgentSaysNo()
        Using host = StartHost("001_AirCanada/src", "AirCanada"), dialogs As New Dialogs("No")
            ' Recorded is attached before Open, so an event raised while the page loads is not
            ' missed.
            Dim events = Recorded(host)
            Open(host, "https://www.aircanada.com/secure/ado/confirmation.do")
            Assert.True(WaitFor(Function() events.Count > 0))
            Assert.Equal({"ImportCancelled"}, events)
        End Using
        ' Answering No leaves the invoice tables as seeded: no detail rows, and Refresh is still
        ' 0.
        Assert.Empty(Rows("SELECT * FROM IfInvoiceDetails"))
        Assert.Equal({"0"}, Rows("SELECT Refresh FROM IfInvoices WHERE InvoiceID = 1"))
    End Sub
End Class

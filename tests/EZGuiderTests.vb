Imports System.Windows.Forms
Imports Xunit

' EZGuider's login post, navigation guard and Fill Form, run from the host example.
<Collection("host")>
Public Class EZGuiderTests
    ''' <summary>
    ''' Pages are built from Site. Pax and Payment are the id prefixes of the passenger and payment
    ''' controls, and each test appends a field name to them.
    ''' </summary>
    Private Const Site As String = "https://ezguider.example/"
    Private Const Pax As String = "ctl00_uiRightColumnContentPlaceHolder_uxPassengerDetailsControl_"
    Private Const Payment As String = "ctl00_uiRightColumnContentPlaceHolder_uxPaymentControl_"

    ''' <summary>
    ''' Each test starts from the reloaded schema and seed.
    ''' </summary>
    Public Sub New()
        ResetDatabase()
    End Sub

    ''' <summary>The Cancel each navigation leaves the add-in's Browser_BeforeNavigate with.</summary>
    Private Shared Function Cancels(ByVal host As Host.HostForm) As List(Of Boolean)
        ' This handler is attached after StartHost, so it runs after the add-in's own handler and
        ' records the Cancel value that handler left. A navigation that raises no Navigating adds
        ' nothing.
        Dim seen As New List(Of Boolean)
        AddHandler host.Browser.Navigating, Sub(sender, e) seen.Add(e.Cancel)
        Return seen
    End Function


    <Fact>
    Public Sub LoginPostsAndOpensTheSupplierPage()
        Using host = StartHost("004_EZGuider/src", "EZGuider")
            Dim seen = Cancels(host)
            TypeIn(host, "agent", "pw")
            Click(host, "LoginButton2")
            ' Exactly one navigation, not cancelled, ending on the site's root page.
            Assert.True(WaitFor(Function() seen.Count = 1 AndAlso host.Browser.ReadyState = WebBrowserReadyState.Complete))
            Assert.Equal({False}, seen)
            Assert.Equal(Site, host.Browser.Url.ToString)
        End Using
    End Sub

    <Fact>
    Public Sub LoginWithoutPassengersSaysSoAndGoesNowhere()
        ' empty-profile.xml gives the add-in no passengers, so the login stops at the message box.
        Using host = StartHost("004_EZGuider/src", "EZGuider", profile:="tests/empty-profile.xml"), dialogs As New Dialogs("OK")
            Dim seen = Cancels(host)
            Click(host, "LoginButton2")
            Pump()
            Assert.Equal({"At least one passenger must be selected."}, dialogs.Messages)
            ' No navigation was even attempted, so the handler never ran.
            Assert.Empty(seen)
        End Using
    End Sub

    <Fact>
    Public Sub NavigationIsCancelledUntilTheLogin()
        Using host = StartHost("004_EZGuider/src", "EZGuider")
            Dim seen = Cancels(host)
            ' Before any login the add-in cancels this navigation, which records True.
            Open(host, Site & "passengers.aspx")
            Click(host, "LoginButton2")
            Assert.True(WaitFor(Function() seen.Count = 2))
            ' The login's own navigation then goes through and records False.
            Assert.Equal({True, False}, seen)
        End Using
    End Sub

    <Fact>
    Public Sub PassengerPageIsFilledWithThePrimaryPassengerFirst()
        ' Three prompts, each typed and then OK: 1, then John's date of birth, then Jane's. Jane
        ' ends up as lead, yet the dates are asked in profile order (John, then Jane).
        Using host = StartHost("004_EZGuider/src", "EZGuider"), dialogs As New Dialogs("1>OK", "1/5/1970>OK", "6/20/1972>OK")
            Open(host, Site & "passengers.aspx")
            host.Addin.FillForm(host.LoadProfile())
            Assert.True(dialogs.Answered)
            ' Dates are written zero-padded as MM/dd/yyyy, so 6/20/1972 becomes 06/20/1972.
            Assert.Equal({"Mrs", "Jane", "Smith", "06/20/1972", "john.smith@example.com", "416-555-0123", "123 Main Street", "Toronto", "ON", "M5V 2T6"},
                         {"Title", "FirstName", "LastName", "Dob_uxDateInput", "Email", "Phone", "Add1", "City", "StateList", "Zip"}.Select(Function(id) Field(host, Pax & "uxLead" & id)))
            Assert.Equal({"Mr", "John", "Smith", "01/05/1970"},
                         {"Title", "FirstName", "LastName", "Dob_uxDateInput"}.Select(Function(id) Field(host, Pax & "uiPaxList_ctl00_uxPax" & id)))
        End Using
    End Sub

    <Fact>
    Public Sub PaymentPageIsFilledWithTheCardAndTheCodeAsked()
        ' The first code, abc, is refused with an Invalid Input box that OK closes, and 737 is
        ' then accepted.
        Using host = StartHost("004_EZGuider/src", "EZGuider"), dialogs As New Dialogs("abc>OK", "OK", "737>OK")
            Open(host, Site & "payment.aspx")
            host.Addin.FillForm(host.LoadProfile())
            ' Messages records only forms that carry a msgbox_text field, so the typed-in prompts
            ' are not listed and only the error box is.
            Assert.Equal({"Invalid Input"}, dialogs.Messages)
            ' Here the expiry year is written in four digits.
            Assert.Equal({"John Smith", "4111111111111111", "VISA", "08", "2027", "737"},
                         {"CardHolderName", "CardNumber", "CardTypelist", "CardExpMonth", "CardExpYear", "CardSecurityCode"}.Select(Function(id) Field(host, Payment & "ux" & id)))
        End Using
    End Sub
End Class

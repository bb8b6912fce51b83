Imports Travcom
Imports Travcom.[Interface]
Imports Travcom.Common
Imports System.Windows.Forms

Partial Friend Class Addin
    Implements IAddin, IDisposable

#Region "IDisposable Support"
    ''' <summary>
    ''' Set on the first Dispose pass so that later calls skip the guarded block. That block is
    ''' empty, so the flag is the only state this pattern changes, and nothing resets it.
    ''' </summary>
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Protected Overrides Sub Finalize()
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        MyBase.Finalize()
        ' The finalizer passes False, so managed objects that may already have been collected are
        ' not touched.
        Dispose(False)
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IAddin.Dispose, IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        ' Suppresses finalization after an explicit Dispose, so Dispose(False) does not run again
        ' later from the finalizer.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#Region "Declarations"
    ''' <summary>
    ''' List of supplier entries handed to the host through Suppliers. It stays Nothing until the
    ''' property is first read, and is then built once and cached.
    ''' </summary>
    Private m_Suppliers As SupplierInfo
    ''' <summary>
    ''' The supplier the host passed to Active. CreateLogin reads its Name to decide whether to
    ''' build the login panel at all.
    ''' </summary>
    Private m_Supplier As SupplierInfo.Supplier
    ''' <summary>
    ''' Invoice the imported detail row is attached to. Import substitutes 1 when it is still zero,
    ''' and uses it again for the final refresh update.
    ''' </summary>
    Private m_InvoiceID As Integer
    Private m_eTripID As Integer
    Private m_UserID As Integer
    ''' <summary>
    ''' Database connection given to every Data object created in this class: the settings lookups
    ''' in the fill routines and the inserts in Import.
    ''' </summary>
    Private m_Connection As ConnectionInfo
    Private m_OutputType As OutputTypes

    ''' <summary>
    ''' Declared WithEvents so oTimer_Tick is wired automatically. StartTimer creates a new
    ''' instance; the tick handler disposes it and sets it to Nothing once the page has forms.
    ''' </summary>
    Private WithEvents oTimer As Windows.Forms.Timer

    ''' <summary>
    ''' Window handles of the host's login textboxes, captured in CreateLogin. FillLogin turns them
    ''' back into controls with Control.FromHandle to read what is typed now, so they are usable
    ''' only after CreateLogin has run.
    ''' </summary>
    Private txtIATA_Handle As IntPtr
    Private txtAgencyID_Handle As IntPtr
    Private txtAgentID_Handle As IntPtr
    Private txtPassword_Handle As IntPtr
    ''' <summary>
    ''' Handle of the host button whose caption Browser_DocumentTitleChanged switches between "Fill
    ''' Form" and "Import". Its Click event runs FillCurrentForm.
    ''' </summary>
    Private btnFillForm_Handle As IntPtr

    ''' <summary>
    ''' Handle of the host's WebBrowser, supplied through BrowserHandle. Each method that reads the
    ''' page casts Control.FromHandle of this handle to WebBrowser, so it must be set before any
    ''' browser event or fill call arrives.
    ''' </summary>
    Private m_BrowserHandle As IntPtr
    ''' <summary>
    ''' Element the pointer last moved onto, recorded by Document_MouseOver on each mouse-over event
    ''' of the current document.
    ''' </summary>
    Private srcElement As HtmlElement

#End Region

#Region "Events"
    ''' <summary>
    ''' Profile is passed ByRef so the host's handler can fill it in place or replace it.
    ''' FillCurrentForm and Import read passengers, phones, address and card data from whatever
    ''' object comes back.
    ''' </summary>
    Public Event ProfileRequest(ByRef Profile As Travcom.Common.Profile, ByVal e As System.EventArgs) Implements IAddin.ProfileRequest
    Public Event LoginRequest(ByVal ctrl As System.Windows.Forms.Control) Implements IAddin.LoginRequest
    Public Event ImportComplete(ByVal e As System.EventArgs) Implements IAddin.ImportComplete
    Public Event ImportCancelled() Implements IAddin.ImportCancelled
    Public Event ImportError(ByVal e As Travcom.ErrorEventArgs) Implements IAddin.ImportError

#End Region

#Region "Properties"
    ''' <summary>
    ''' Built on first access with a single entry (display name plus logon page address) and cached
    ''' in m_Suppliers, so every later read returns the same instance.
    ''' </summary>
    Public ReadOnly Property Suppliers() As SupplierInfo Implements IAddin.Suppliers
        Get
            If IsNothing(m_Suppliers) Then
                m_Suppliers = New SupplierInfo
                ' ADD THIS LINE FOR EACH AVAILABLE SUPPLIER
                m_Suppliers.Add("Air Canada Agent", "https://www.aircanada.com/secure/ado/loadLogonPage.do")
            End If
            Return m_Suppliers
        End Get

    End Property

    Public Property InvoiceID() As Integer Implements IAddin.InvoiceID
        Get
            Return m_InvoiceID
        End Get
        Set(ByVal value As Integer)
            m_InvoiceID = value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns -1 whatever value the setter stored in m_eTripID.
    ''' </summary>
    Public Property eTripID() As Integer Implements IAddin.eTripID
        Get
            Return -1
        End Get
        Set(ByVal value As Integer)
            m_eTripID = value
        End Set
    End Property

    Public Property UserID() As Integer Implements IAddin.UserID
        Get
            Return m_UserID
        End Get
        Set(ByVal value As Integer)
            m_UserID = value
        End Set
    End Property

    Public Property Connection() As ConnectionInfo Implements IAddin.Connection
        Get
            Return m_Connection
        End Get
        Set(ByVal value As ConnectionInfo)
            m_Connection = value
        End Set
    End Property

    Public Property OutputType() As OutputTypes Implements IAddin.OutputType
        Get
            Return m_OutputType
        End Get
        Set(ByVal value As OutputTypes)
            m_OutputType = value
        End Set
    End Property

    ''' <summary>
    ''' Write-only. The host hands over its browser's window handle here, and this class reads it
    ''' back only through Control.FromHandle.
    ''' </summary>
    Public WriteOnly Property BrowserHandle() As IntPtr Implements IAddin.BrowserHandle
        Set(ByVal value As IntPtr)
            m_BrowserHandle = value
        End Set
    End Property

    Public ReadOnly Property ShowBrowser() As Boolean Implements IAddin.ShowBrowser
        Get
            Return True
        End Get
    End Property

#End Region

#Region "Travcom Handling"
#Region "Browser Events"
    ''' <summary>
    ''' Runs before the browser leaves a page. It detaches the click and mouse-over handlers that
    ''' BrowserDocument_Completed attached to the current document. Any exception, such as no
    ''' document yet or a handle that is not a WebBrowser, is swallowed so navigation continues.
    ''' </summary>
    Public Sub Browser_BeforeNavigate(ByVal sender As Object, ByVal e As System.Windows.Forms.WebBrowserNavigatingEventArgs) Implements IAddin.Browser_BeforeNavigate
        Try
            RemoveHandler DirectCast(System.Windows.Forms.Control.FromHandle(m_BrowserHandle), WebBrowser).Document.Click, AddressOf Document_DebugClick
            RemoveHandler DirectCast(System.Windows.Forms.Control.FromHandle(m_BrowserHandle), WebBrowser).Document.MouseOver, AddressOf Document_MouseOver
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Runs on each completed load. It hooks the document's click and mouse-over events and
    ''' re-hooks DocumentTitleChanged. Removing that handler before adding it keeps exactly one
    ''' subscription, even though this routine runs for every page load.
    ''' </summary>
    Public Sub BrowserDocument_Completed(ByVal sender As Object, ByVal e As System.Windows.Forms.WebBrowserDocumentCompletedEventArgs) Implements IAddin.BrowserDocument_Completed
        Try
            AddHandler DirectCast(sender, WebBrowser).Document.Click, AddressOf Document_DebugClick
            AddHandler DirectCast(sender, WebBrowser).Document.MouseOver, AddressOf Document_MouseOver
            RemoveHandler DirectCast(sender, WebBrowser).DocumentTitleChanged, AddressOf Browser_DocumentTitleChanged
            AddHandler DirectCast(sender, WebBrowser).DocumentTitleChanged, AddressOf Browser_DocumentTitleChanged
        Catch ex As Exception
        End Try

        ' Called outside the Try, so a fill attempt happens even when hooking failed.
        ' FillCurrentForm itself decides from the URL, body text or title whether there is
        ' anything to fill.
        FillCurrentForm(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Catches pages whose title arrives after the document completes. It sets the button caption
    ''' for the booking step and starts the 2-second poll, so filling waits until the page has
    ''' forms. For example, a title containing "Billing" gives "Fill Form" and a title containing
    ''' "Booking Confirmation" gives "Import".
    ''' </summary>
    Private Sub Browser_DocumentTitleChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' DocumentTitle is matched by substring, so the same handler covers both passenger and
        ' billing pages; other titles leave the caption and timer untouched.
        With DirectCast(sender, WebBrowser)
            If InStr(.DocumentTitle, "Who is travelling") > 0 Or InStr(.DocumentTitle, "Billing") > 0 Then
                Control.FromHandle(Me.btnFillForm_Handle).Text = "Fill Form"
                StartTimer()
            ElseIf InStr(.DocumentTitle, "Booking Confirmation") > 0 Then
                Control.FromHandle(Me.btnFillForm_Handle).Text = "Import"
                StartTimer()
            End If
        End With
    End Sub

    ''' <summary>
    ''' Polls every 2 seconds. Once the browser document has at least one form, the timer is
    ''' stopped, disposed and cleared, and the fill runs exactly once. While no form appears, ticks
    ''' continue until StartTimer replaces the timer.
    ''' </summary>
    Private Sub oTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles oTimer.Tick
        If DirectCast(System.Windows.Forms.Control.FromHandle(Me.m_BrowserHandle), WebBrowser).Document.Forms.Count > 0 Then
            oTimer.Stop()
            oTimer.Dispose()
            oTimer = Nothing

            FillCurrentForm(Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' ToElement is the element the pointer has just entered; it overwrites the previous value on
    ''' each event.
    ''' </summary>
    Private Sub Document_MouseOver(ByVal sender As Object, ByVal e As System.Windows.Forms.HtmlElementEventArgs)
        Me.srcElement = e.ToElement
    End Sub

#End Region

#Region "Supplier Management"
    ''' <summary>
    ''' Does nothing; supplier entries come only from the Suppliers property.
    ''' </summary>
    Public Sub AddSupplier(ByVal URL As String) Implements IAddin.AddSupplier
    End Sub

    ''' <summary>
    ''' Returns False, leaving the panel untouched, when the active supplier has the web name
    ''' checked here. Otherwise it loads this user's saved settings, relabels the host's generic
    ''' login controls, and wires Save and Fill Form. Each named control must exist on ctrl, because
    ''' a missing name makes the indexer return Nothing and the property set then throws.
    ''' </summary>
    Public Function CreateLogin(ByVal ctrl As System.Windows.Forms.Control) As Boolean Implements IAddin.CreateLogin
        If m_Supplier.Name = "Air Canada Web" Then Return False

        ' Loads the stored login settings for this user and connection into My.Settings before
        ' they are copied into the textboxes further down.
        ExtFunctions.DBLoad(My.Settings, Me.Connection, Me.UserID)

        ctrl.Controls("LoginLabel1").Text = "IATA/ARC/TIDS"
        ctrl.Controls("LoginLabel2").Text = "Agency ID"
        ctrl.Controls("LoginLabel3").Text = "Booking Agent"
        ctrl.Controls("LoginLabel4").Text = "Password"
        ' Tab order follows the four fields from top to bottom: IATA, agency, agent, password.
        ctrl.Controls("LoginTextbox1").TabIndex = 1
        ' The window handle is stored instead of the control. Reading Handle also forces the
        ' control's window to be created if it does not exist yet.
        txtIATA_Handle = ctrl.Controls("LoginTextbox1").Handle
        ctrl.Controls("LoginTextbox2").TabIndex = 2
        txtAgencyID_Handle = ctrl.Controls("LoginTextbox2").Handle
        ctrl.Controls("LoginTextbox3").TabIndex = 3
        txtAgentID_Handle = ctrl.Controls("LoginTextbox3").Handle
        ctrl.Controls("LoginTextbox4").TabIndex = 4
        DirectCast(ctrl.Controls("LoginTextbox4"), TextBox).PasswordChar = "*"c
        txtPassword_Handle = ctrl.Controls("LoginTextbox4").Handle

        'Save Button
        ctrl.Controls("LoginButton1").Text = "Save"
        ' Each call to CreateLogin adds another Click subscription to the same button. SaveLogin
        ' writes the same values each time it runs.
        AddHandler ctrl.Controls("LoginButton1").Click, AddressOf SaveLogin
        'Save And Submit Button
        ctrl.Controls("LoginButton2").Visible = False

        'Submit Button
        ctrl.Controls("LoginButton3").Text = "Fill Form"
        ' Kept so the title handler can change this button's caption when the booking step
        ' changes.
        btnFillForm_Handle = ctrl.Controls("LoginButton3").Handle
        ' FillCurrentForm has the (sender, e) shape of a Click handler. That lets the same routine
        ' serve the button, the completed-load event and the timer, which passes Nothing for both
        ' arguments.
        AddHandler ctrl.Controls("LoginButton3").Click, AddressOf FillCurrentForm

        ctrl.Controls("LoginTextbox1").Text = My.Settings.IATA
        ctrl.Controls("LoginTextbox2").Text = My.Settings.AgencyID
        ctrl.Controls("LoginTextbox3").Text = My.Settings.AgentID
        ' The password is kept encrypted in settings and decrypted only for display in the masked
        ' textbox.
        ctrl.Controls("LoginTextbox4").Text = ExtFunctions.Decrypt(My.Settings.Password)

        Return True
    End Function

    ''' <summary>
    ''' Reads the four textboxes through the clicked button's parent, upper-cases the three ID
    ''' fields, encrypts the password, and persists everything for this user with DBSave. The
    ''' "LoginTextBox" spelling still finds the controls because the ControlCollection string
    ''' indexer ignores case.
    ''' </summary>
    Public Sub SaveLogin(ByVal sender As Object, ByVal e As EventArgs)
        With DirectCast(sender, System.Windows.Forms.Control)
            My.Settings.IATA = .Parent.Controls("LoginTextBox1").Text.ToUpper
            My.Settings.AgencyID = .Parent.Controls("LoginTextBox2").Text.ToUpper
            My.Settings.AgentID = .Parent.Controls("LoginTextBox3").Text.ToUpper
            My.Settings.Password = ExtFunctions.Encrypt(.Parent.Controls("LoginTextBox4").Text)

            ExtFunctions.DBSave(My.Settings, Me.Connection, Me.UserID)
        End With

    End Sub

#End Region

    ''' <summary>
    ''' Works out which step of the booking flow is showing and dispatches: the exact logon URL goes
    ''' to FillLogin, a body containing "Who is travelling" to the passenger fill, "Billing" to the
    ''' card fill, and a "Booking Confirmation" title to a prompt and then Import. The first match
    ''' wins, so a passenger page that also contains "Billing" is treated as the passenger step.
    ''' Exceptions become an ImportError event.
    ''' </summary>
    Public Sub FillCurrentForm(ByVal sender As Object, ByVal e As EventArgs)
        ' The document is read fresh from the browser handle each time, because sender is the
        ' button, the browser or Nothing depending on which caller ran this.
        Dim objDocument As HtmlDocument = DirectCast(System.Windows.Forms.Control.FromHandle(Me.m_BrowserHandle), WebBrowser).Document
        ' A fresh empty profile. The ProfileRequest handler fills or replaces it before the
        ' passenger and card fills read it.
        Dim Profile As New Travcom.Common.Profile

        Try
            ' #############################################################
            ' # LOGIN SCREEN
            ' #############################################################
            If objDocument.Url.ToString = "https://www.aircanada.com/secure/ado/loadLogonPage.do" Then
                FillLogin(objDocument)

                'PASSENGER INFO
            ElseIf InStr(objDocument.Body.OuterHtml, "Who is travelling") > 0 Then
                RaiseEvent ProfileRequest(Profile, Nothing)
                ' With no passengers there is nothing to fill, so this step ends without touching
                ' the page.
                If Profile.Passengers.Count = 0 Then Exit Sub
                FillPassenger(objDocument, Profile)

                'CREDIT CARD INFO
            ElseIf InStr(objDocument.Body.OuterHtml, "Billing") > 0 Then
                RaiseEvent ProfileRequest(Profile, Nothing)
                FillCreditCard(objDocument, Profile)

                'BOOKING CONFIRMATION
            ElseIf InStr(objDocument.Title, "Booking Confirmation") > 0 Then
                ' The user's answer decides between raising ImportCancelled and running Import.
                ' Exceptions that Import rethrows reach the Catch below and become ImportError.
                If MsgBox("Import this booking into ClientMajic?", MsgBoxStyle.YesNo, "Air Canada Import") = MsgBoxResult.No Then
                    RaiseEvent ImportCancelled()
                Else
                    Import()
                End If

            End If
        Catch excError As Exception
            ' Wraps the exception so the host sees the failure through the ImportError event
            ' instead of an unhandled exception on the UI thread.
            Dim Args As New Travcom.ErrorEventArgs(excError)
            RaiseEvent ImportError(Args)
        End Try
    End Sub

    Public Sub FillForm(ByVal Paxs As Travcom.Common.Profile) Implements IAddin.FillForm
        ' We don't need this for these suppliers
    End Sub

    ''' <summary>
    ''' Scrapes the confirmation page and writes one invoice detail row, one segment row per flight
    ''' and one payment row. Flight fields come from elements with ids numbered from 0, while
    ''' passenger names, fares, taxes and discounts come from string searches over a flattened copy
    ''' of the body HTML. A small topmost progress window is shown throughout and is closed on both
    ''' success and failure.
    ''' </summary>
    Public Sub Import() Implements IAddin.Import
        Dim objDocument As HtmlDocument
        Dim strSQL As String

        Dim strHTML As String
        Dim objData As New Travcom.Common.Data(Me.Connection)

        Dim ConfirmNum, ContactName, ContactEmail, ContactPhone As String
        Dim FltNum() As String
        Dim PaxName() As String
        Dim PaxType() As String
        Dim FltDeparture() As String
        Dim FltDate() As String
        Dim FltArrival() As String
        Dim FltArrDate() As String
        Dim InFlt() As String
        Dim FltDuration() As String
        Dim FltClass() As String
        Dim iFlt As Short
        Dim Price, FirstAirfare, SecondAirfare As String
        Dim GSTTax, QSTTax, PaxNumber As String
        Dim iPax As Integer
        Dim PosEnd As Integer
        Dim strLen As Integer
        Dim DepartureDate, ReturnDate As Date
        Dim PosStart As Integer
        Dim StringText As String
        Dim Paxs As Travcom.Common.Profile = Nothing

        Dim oForm As New Form
        Dim oProgBar As New ProgressBar

        oProgBar.Dock = DockStyle.Fill
        oProgBar.Maximum = 100
        oProgBar.Minimum = 0

        oForm.Controls.Add(oProgBar)
        oForm.TopMost = True
        oForm.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedToolWindow
        oForm.StartPosition = FormStartPosition.CenterScreen
        oForm.ControlBox = False
        oForm.Height = 50
        oForm.Width = 200
        oForm.Text = "Importing"

        oForm.Show()
        ' Lets the progress window paint before the long synchronous scrape blocks the UI thread.
        Application.DoEvents()

        objDocument = DirectCast(System.Windows.Forms.Control.FromHandle(Me.m_BrowserHandle), WebBrowser).Document

        Try
            ' These four ids must exist. A missing element makes GetElementById return Nothing,
            ' the InnerHtml read throws, and the whole import ends in the Catch.
            ConfirmNum = objDocument.GetElementById("bookingReferenceNumber").InnerHtml
            ContactName = objDocument.GetElementById("qaid_spa_name").InnerHtml
            ContactEmail = objDocument.GetElementById("qaid_spa_email").InnerHtml
            ContactPhone = objDocument.GetElementById("qaid_spa_phone").InnerHtml

            ' Flight index. The loop stops at the first missing flight-number id, so flights must
            ' be numbered 0, 1, 2 and so on without gaps.
            iFlt = 0

            While Not objDocument.GetElementById("qaid_spa_flightnum_flight" & iFlt) Is Nothing
                ' Each array grows by one slot per flight, and Preserve keeps earlier entries. All
                ' eight arrays stay the same length, so a single index addresses one flight.
                ReDim Preserve FltNum(iFlt)
                ReDim Preserve FltDeparture(iFlt)
                ReDim Preserve FltDate(iFlt)
                ReDim Preserve FltArrival(iFlt)
                ReDim Preserve FltArrDate(iFlt)
                ReDim Preserve InFlt(iFlt)
                ReDim Preserve FltDuration(iFlt)
                ReDim Preserve FltClass(iFlt)

                FltNum(iFlt) = Trim(objDocument.GetElementById("qaid_spa_flightnum_flight" & iFlt).InnerHtml)
                ' Passes the trimmed flight number to the host Mid helper, starting at its second
                ' character.
                FltNum(iFlt) = ExtFunctions.Mid(FltNum(iFlt), 2, 0)
                FltDeparture(iFlt) = Replace(objDocument.GetElementById("qaid_spa_from_flight" & iFlt).InnerHtml, "<BR>", "")
                FltDate(iFlt) = Trim(Replace(objDocument.GetElementById("qaid_spa_from_date_flight" & iFlt).InnerHtml, "<BR>", ""))
                FltArrival(iFlt) = Replace(objDocument.GetElementById("qaid_spa_to_flight" & iFlt).InnerHtml, "<BR>", "")
                FltArrDate(iFlt) = Trim(Replace(objDocument.GetElementById("qaid_spa_to_date_flight" & iFlt).InnerHtml, "<BR>", ""))
                InFlt(iFlt) = Replace(objDocument.GetElementById("qaid_spa_stops_flight" & iFlt).InnerHtml, "<BR>", "")
                FltDuration(iFlt) = Replace(objDocument.GetElementById("qaid_spa_duration_flight" & iFlt).InnerHtml, "<BR>", "")
                FltClass(iFlt) = Replace(objDocument.GetElementById("qaid_spa_fare_type_flight" & iFlt).InnerHtml, "<BR>", "")

                ' The first 15 characters of each date string are compared as dates. VB converts
                ' the String returned by Mid to Date implicitly, so the page's date text must
                ' parse in the current culture or the import throws.
                If iFlt = 0 Then
                    ' The first flight's departure date seeds DepartureDate.
                    DepartureDate = ExtFunctions.Mid(FltDate(iFlt), 1, 15)
                End If

                ' When the earliest departure so far is later than this flight's arrival date,
                ' DepartureDate moves to this flight's departure. For example, seeded with 12 Mar,
                ' a leg departing 10 Mar and arriving 11 Mar replaces it with 10 Mar.
                If DepartureDate > ExtFunctions.Mid(FltArrDate(iFlt), 1, 15) Then
                    DepartureDate = ExtFunctions.Mid(FltDate(iFlt), 1, 15)
                End If

                ' ReturnDate starts at the Date default and follows the latest departure date
                ' seen, so with a single flight it equals the departure date. Legs departing 10
                ' Mar and 17 Mar leave it at 17 Mar.
                If ReturnDate < ExtFunctions.Mid(FltDate(iFlt), 1, 15) Then
                    ReturnDate = ExtFunctions.Mid(FltDate(iFlt), 1, 15)
                End If

                iFlt = iFlt + 1
            End While
            ' Turns the flight count into the last valid index for the segment loop. With no
            ' flights the arrays stay Nothing, so reading FltNum(0) further down throws and ends
            ' the import in the Catch.
            iFlt = iFlt - 1
            Price = Replace(objDocument.GetElementById("qaid_spa_total_price").InnerHtml, "<BR>", "")
            strHTML = objDocument.Body.OuterHtml

            ' Paxs starts as Nothing, so the host handler must assign a profile here. Its card
            ' expiry is used later for the payment row.
            RaiseEvent ProfileRequest(Paxs, Nothing)
            ' The progress steps add up to 70 (10+10+5+5+5+5+5+5+10+10) before the bar is set to
            ' its maximum at the end.
            oProgBar.Value += 10

            ' * Create the Suppliers table stub if we need it - VERY IMPORTANT to mark the supplier field!!!
            '   Also make sure we create the invoice fine as well!
            strSQL = "INSERT INTO IfInvoices " &
                        "(InvoiceNumber, BranchNumber, IataNumber, ProfileNumber, ProfileName, ProfileAddress, " &
                        "       BookingDate, InvoiceDate, Description, BookingAgentNumber, TicketingAgentNumber, OSAgentNumber1, OSAgentNumber2, RecordLocator, " &
                        "       ProfilePhoneNumber, PostNow, TransactionType, Record, Division) " &
                        "VALUES ('DEFAULT', '" & Paxs.BranchNumber & "', '" & Paxs.IataNumber & "', '" & Paxs.ProfileNumber & "', " &
                        "        '" & Paxs.ProfileName & "', " &
                        "'" & Paxs.ProfileAddress & "', " &
                        " " &
                        "'" & Now() & "', " &
                        "'" & Now() & "', " &
                        "        '', " &
                        "'" & Paxs.BookingAgentNumber & " ', " &
                        "'" & Paxs.TicketingAgentNumber & "', " &
                        "'" & Paxs.OSAgentNumber1 & "', " &
                        "        '" & Paxs.OSAgentNumber2 & "', " &
                        "'" & SqlLiteral(ConfirmNum) & "', " &
                        "'" & Paxs.ProfilePhoneNumber & "', " &
                        "0, " &
                        "1, " &
                        "0, " &
                        "'')"

            ' Text summary of the header fields and the first flight. The name and type of each
            ' passenger are appended to it in the loop below.
            StringText = ConfirmNum & vbNewLine & ContactName & vbNewLine & ContactEmail & vbNewLine & ContactPhone & vbNewLine & FltNum(0) & vbNewLine & FltDeparture(0) & vbNewLine & FltDate(0) & vbNewLine & FltArrival(0) & vbNewLine & FltArrDate(0) & vbNewLine & InFlt(0) & vbNewLine & FltDuration(0) & vbNewLine & FltClass(0) & vbNewLine & Price

            ' Line breaks, tabs and bold, strong and break tags are removed, and "&nbsp;" becomes
            ' a space, so the fixed character offsets used below line up with the label text.
            strHTML = Replace(strHTML, vbNewLine, "")
            strHTML = Replace(strHTML, vbCr, "")
            strHTML = Replace(strHTML, vbLf, "")
            strHTML = Replace(strHTML, vbTab, "")
            strHTML = Replace(strHTML, "&nbsp;", " ")
            strHTML = Replace(strHTML, "&amp;", "&")

            strHTML = Replace(strHTML, "<b>", "")
            strHTML = Replace(strHTML, "</b>", "")
            strHTML = Replace(strHTML, "<B>", "")
            strHTML = Replace(strHTML, "</B>", "")
            strHTML = Replace(strHTML, "<BR>", "")
            strHTML = Replace(strHTML, "</BR>", "")
            strHTML = Replace(strHTML, "<strong>", "")
            strHTML = Replace(strHTML, "</strong>", "")
            strHTML = Replace(strHTML, "<STRONG>", "")
            strHTML = Replace(strHTML, "</STRONG>", "")

            ' InStr is 1-based, so scanning starts at 1. iPax starts at -1 and is incremented at
            ' the top of each pass, so after the loop it equals the number of "Name:" labels
            ' found; that value is stored as the passenger count.
            PosStart = 1
            PosEnd = 1
            iPax = -1
            ' Holds 101 slots, 0 to 100. Passenger n is written at index 44 + n, so a 58th
            ' passenger would fall outside the array and throw.
            Dim arrPax(100) As String

            Do While PosStart <> 0
                iPax = iPax + 1
                PosStart = InStr(PosEnd, strHTML, "Name:")

                If PosStart = 0 Then Exit Do

                ' Each passenger block has two "spacingright" cells after its label: first the
                ' name, then the type. The value is read from 13 characters past the marker up to
                ' the next '<'. A marker at 200 with the next '<' at 230 gives start 213 and
                ' length 230 - 1 - 213 = 16.
                PosStart = InStr(PosStart, strHTML, "spacingright")
                PosEnd = InStr(PosStart + 12, strHTML, "<")
                strLen = PosEnd - 1 - (PosStart + 13)

                ReDim Preserve PaxName(iPax)
                PaxName(iPax) = ExtFunctions.Mid(strHTML, PosStart + 13, strLen)
                StringText = StringText & vbNewLine & PaxName(iPax)

                ' The second cell after the same label holds the passenger type. PosEnd then
                ' becomes the starting point for the next "Name:" search.
                PosStart = InStr(PosEnd, strHTML, "spacingright")
                PosEnd = InStr(PosStart + 12, strHTML, "<")
                strLen = PosEnd - 1 - (PosStart + 13)

                ReDim Preserve PaxType(iPax)
                PaxType(iPax) = ExtFunctions.Mid(strHTML, PosStart + 13, strLen)
                StringText = StringText & vbNewLine & PaxType(iPax)
                ' Pipe-delimited record with the name in the second field. Unused slots of arrPax
                ' stay Nothing and join as empty strings.
                arrPax(44 + iPax) = "|" & PaxName(iPax) & "||||||"
            Loop

            oProgBar.Value += 10
            ' Each fare and tax search starts from the last PosEnd, so the labels must follow the
            ' passengers in page order: departing fare, returning fare, GST, QST, then passenger
            ' count. A missing label leaves its value at "0" and leaves PosEnd unchanged for the
            ' next search.
            PosStart = InStr(PosEnd, strHTML, "Departing airfare")
            FirstAirfare = "0"

            If PosStart <> 0 Then
                ' The amount sits inside the next header cell; 15 characters from "<TH" are
                ' skipped to reach it, and the text runs up to "</TH".
                PosStart = InStr(PosStart + 1, strHTML, "<TH")
                PosEnd = InStr(PosStart + 1, strHTML, "</TH")
                FirstAirfare = ExtFunctions.Mid(strHTML, PosStart + 15, PosEnd - PosStart - 15)
            End If
            oProgBar.Value += 5

            PosStart = InStr(PosEnd, strHTML, "Returning airfare")
            SecondAirfare = "0"

            If PosStart <> 0 Then
                PosStart = InStr(PosStart + 1, strHTML, "<TH")
                PosEnd = InStr(PosStart + 1, strHTML, "</TH")
                SecondAirfare = ExtFunctions.Mid(strHTML, PosStart + 15, PosEnd - PosStart - 15)
            End If
            oProgBar.Value += 5

            PosStart = InStr(PosEnd, strHTML, "Canada Goods and Services Tax")
            GSTTax = "0"

            If PosStart <> 0 Then
                PosStart = InStr(PosStart + 1, strHTML, "<TH")
                ' For GST the start is found from the cell's closing '>' instead of a fixed
                ' offset, and everything up to "</TH" is read.
                PosStart = InStr(PosStart + 1, strHTML, ">")
                PosEnd = InStr(PosStart + 1, strHTML, "</TH")
                GSTTax = ExtFunctions.Mid(strHTML, PosStart + 1, PosEnd - PosStart - 1)
            End If
            oProgBar.Value += 5

            PosStart = InStr(PosEnd, strHTML, "Canada Quebec Sales Tax")
            QSTTax = "0"

            If PosStart <> 0 Then
                PosStart = InStr(PosStart + 1, strHTML, "<TH")
                PosEnd = InStr(PosStart + 1, strHTML, "</TH")
                ' QST uses a fixed 24-character offset. For example, "<TH" at 500 and "</TH" at
                ' 540 give start 524 and length 16.
                QSTTax = ExtFunctions.Mid(strHTML, PosStart + 24, PosEnd - PosStart - 24)
            End If
            oProgBar.Value += 5

            PosStart = InStr(PosEnd, strHTML, "Number Of Passengers")

            If PosStart <> 0 Then
                PosStart = InStr(PosStart + 1, strHTML, "<TH")
                PosEnd = InStr(PosStart + 1, strHTML, "</TH")
                ' Same header-cell pattern as the fares, with a 17-character offset; PaxNumber
                ' stays unassigned when the label is absent.
                PaxNumber = ExtFunctions.Mid(strHTML, PosStart + 17, PosEnd - PosStart - 17)
            End If
            oProgBar.Value += 5

            Dim sCard As String
            sCard = ""
            ' Takes 19 characters from the masked card pattern: "xxxx-xxxx-xxxx" is 14, plus a
            ' dash and four more characters. Only the first occurrence is used.
            If InStr(strHTML, "xxxx-xxxx-xxxx") > 0 Then
                sCard = ExtFunctions.Mid(strHTML, InStr(strHTML, "xxxx-xxxx-xxxx"), 19)
            End If

            ' Sums every discount cell. Each value starts 13 characters after the marker and ends
            ' before the next closing tag, and each string is added to a Double by implicit
            ' conversion. Cells "-25.00" and "-10.00" give -35; a non-numeric cell throws.
            PosStart = InStr(strHTML, "dotsDiscount")
            Dim Discount As Double = 0
            Dim strDiscount As String
            Do While PosStart <> 0
                PosEnd = InStr(PosStart, strHTML, "</")

                If PosEnd = 0 Then Exit Do

                strLen = PosEnd - (PosStart + 13)
                strDiscount = ExtFunctions.Mid(strHTML, PosStart + 13, strLen)

                Discount = Discount + strDiscount
                PosStart = InStr(PosEnd, strHTML, "dotsDiscount")
            Loop

            oProgBar.Value += 5

            Dim strPax As String
            Dim Pax1, Pax2, Pax3, Pax4 As String

            ' Joins all 101 slots with "/" and passes the result to the Mid helper at starting
            ' positions 1, 251, 501 and 751.
            strPax = Join(arrPax, "/")
            Pax1 = ExtFunctions.Mid(strPax, 1, 250)
            Pax2 = ExtFunctions.Mid(strPax, 251, 500)
            Pax3 = ExtFunctions.Mid(strPax, 501, 750)
            Pax4 = ExtFunctions.Mid(strPax, 751, 0)

            Dim VendorNumber, ProductCode As String
            Dim ComPct As String

            ' Finds the vendor profile of type 2 whose first name contains the web supplier name.
            ' With several matching rows the last one read wins; with none, the defaults "", "0"
            ' and "0" set below stay in place.
            strSQL = "SELECT p.ProfileNumber, v.ProductCode, v.CommissionPct  FROM Profiles p " +
                     "JOIN VendorDetails v ON v.ProfileNumber=p.ProfileNumber WHERE p.FirstName LIKE '%Air Canada Web%' AND p.ProfileType = 2"
            Dim cr As IDataReader
            cr = objData.CreateDataReader(strSQL, CommandType.Text, Nothing)

            'Loop through data and load client
            VendorNumber = ""
            ProductCode = "0"
            ComPct = "0"
            While cr.Read
                VendorNumber = cr.Item("ProfileNumber").ToString
                ProductCode = cr.Item("ProductCode").ToString
                ComPct = cr.Item("CommissionPct").ToString
            End While
            ' The reader is closed before the next command runs on the same Data object.
            cr.Close()

            ' Net fare is the two fares minus the absolute discount, so a discount shown with
            ' either sign is subtracted. For example, 400 + 380 - |-35| = 745.
            Dim Fare As Double = CDbl(FirstAirfare) + CDbl(SecondAirfare)
            Fare -= Math.Abs(Discount)

            ' Other taxes are whatever remains of the total after GST, QST and net fare, using
            ' implicit string-to-number conversion. A total of "$900.00" with GST 37.25, QST 0 and
            ' fare 745 gives 117.75.
            Dim OtherTaxes As String = (Replace(Price, "$", "") - GSTTax - QSTTax - Fare).ToString
            ' Commission is ComPct percent of the net fare; 5 on 745 gives 37.25.
            Dim iCom As Double = Fare * (ComPct / 100)

            ' crate the Details table
            If m_InvoiceID = Nothing Then m_InvoiceID = 1
            ' Inserts the detail row and returns its identity in the same batch with SELECT
            ' @@IDENTITY; segment and payment rows use that id. The passenger count is iPax, the
            ' travel date is DepartureDate, and VAT on commission is 6% of iCom. Numbers and dates
            ' are concatenated using the current culture's formatting.
            strSQL = "INSERT INTO IfInvoiceDetails " &
                        "(InvoiceID, TransactionDate, CurrencyCode, PassengerName, TicketNumber, " &
                        "      GrossAmount, TravelDate, NumberOfPassengers, TransactionType, PostingMonth, SubmitTo, " &
                        "      ProductCode, ETicket, Exchange, ADM, PublishedFare, VendorNumber, VatCode, SellingFare, tax3, " &
                        "      tax4, VendorName, tax1, CommissionAmount, VatOnCommission, ReturnDate) " &
                        "VALUES (" & m_InvoiceID & ", '" & Now.ToShortDateString & "', 'CAD', '" & Replace(PaxName(0), "'", "''") & "', " &
                        "        '" & SqlLiteral(ConfirmNum) & "', " &
                        CDbl(Replace(Price, "$", "")) & ", " &
                        "'" & DepartureDate & "', " &
                        "        " & iPax & ", " &
                        "'1', " &
                        "0, " &
                        "1, " &
                        ProductCode & ", " &
                        "0, " &
                        "0, " &
                        "0, " &
                        Fare & ", " &
                        "        '" & VendorNumber & "', " &
                        "'XG', " &
                        Fare & ", " &
                        CDbl(GSTTax) & ", " &
                        CDbl(QSTTax) & ", " &
                        "        'Air Canada Web', " &
                        OtherTaxes & ", " &
                        iCom & "," & iCom * 0.06 & ", " &
                        "        '" & ReturnDate & "'); SELECT @@IDENTITY AS 'Identity'"

            ' ExecuteScalar returns the first column of the first row, which is the identity of
            ' the new detail row.
            Dim id As Object = objData.ExecuteScalar(strSQL)
            oProgBar.Value += 10
            Dim dStart, dEnd As Date
            Dim sTemp As String
            Dim sTemp2 As String

            ' crate the Segments table
            For i As Short = 0 To iFlt

                ' Builds each segment's start as the first 15 characters (the date), a space, then
                ' the text from position 17 (the time). Position 16 is skipped, and the result is
                ' converted to Date implicitly.
                dStart = ExtFunctions.Mid(FltDate(i), 1, 15) + " " + ExtFunctions.Mid(FltDate(i), 17, 0)
                dEnd = ExtFunctions.Mid(FltArrDate(i), 1, 15) + " " + ExtFunctions.Mid(FltArrDate(i), 17, 0)
                ' The airport code is the three characters before the last one of the city text,
                ' so "Toronto (YYZ)" becomes "YYZ)" and then "YYZ".
                sTemp = Right(FltDeparture(i), 4)
                sTemp2 = Right(FltArrival(i), 4)
                sTemp = Left(sTemp, 3)
                sTemp2 = Left(sTemp2, 3)

                ' One segment row per flight index from 0 to iFlt, each with the fixed carrier
                ' code 'AC' and the scraped flight number and fare type.
                strSQL = "INSERT INTO IfSegments " &
                               "(InvoiceDetailID, DepartureCityCode, DepartureInfo, ArrivalCityCode, " &
                               "      ArrivalInfo, AirlineCode,FlightNumber, FareBasis)  " &
                               "VALUES (" & id.ToString & ", '" & SqlLiteral(sTemp) & "', '" & dStart & "', " &
                               "        '" & SqlLiteral(sTemp2) & "', '" & dEnd & "', 'AC', " &
                               "        '" & SqlLiteral(FltNum(i)) & "', '" & SqlLiteral(FltClass(i)) & "')"
                objData.Execute(strSQL, CommandType.Text, Nothing)
            Next
            oProgBar.Value += 10

            ' crate the Payments table
            strSQL = "INSERT INTO IfPayments " &
                        "(InvoiceDetailID, FormOfPayment, AccountNumber, BankNumber, Reference, " &
                        "      ExpirationDate, Amount, CurrencyCode)  " &
                        "VALUES (" & id.ToString & ", '1', '', '', '" & SqlLiteral(sCard) & "', '" & Paxs.CreditCard.ExpireDate() & "', " &
                        "        " & CDbl(Replace(Price, "$", "")) & ", 'CAD')"
            ' Payment row for the full price. The masked card text is the reference, and the
            ' expiry comes from the host profile, so Paxs.CreditCard must be set.
            objData.Execute(strSQL, CommandType.Text, Nothing)

            ' Flags the invoice header for refresh after its detail, segment and payment rows
            ' exist.
            strSQL = "UPDATE IFInvoices SET Refresh = 1 WHERE InvoiceID=" & m_InvoiceID
            objData.Execute(strSQL, CommandType.Text, Nothing)
            oProgBar.Value = oProgBar.Maximum

            ' The progress window closes before the completion message box is shown.
            oForm.Close()
            MsgBox("Import Complete", MsgBoxStyle.OkOnly, "Air Canada Import")

        Catch ex As Exception
            oForm.Close()
            ' Only the message is kept in the inner exception, so the original stack trace does
            ' not reach FillCurrentForm's ImportError handler.
            Throw New Exception("Import Error", New Exception(ex.Message))
        Finally
            ' Clears the local Data reference whether the import succeeded or failed.
            objData = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' The login form name and its four field names are read from the Settings table, so a change
    ''' in page layout needs a data update rather than a code change. The form is submitted only
    ''' when all four fields end up non-blank, and any error is shown in a message box.
    ''' </summary>
    Private Sub FillLogin(ByVal doc As HtmlDocument)
        Dim cFrm As String = ""
        Dim iComplete As Integer = 0
        Try
            Dim objData As New Travcom.Common.Data(Me.Connection)

            'to retreive specific data from the DB
            cFrm = "Application='AirCanada.Addin.LoginForm' AND "
            Dim FormName As String = objData.DBLookup("Data", "Settings", cFrm & "Name='FormName'", "").ToString
            cFrm = "Application='AirCanada.Addin." & FormName & "' AND "
            Dim IATA As String = objData.DBLookup("Data", "Settings", cFrm & "Name='IATAField'", "").ToString
            Dim AgencyID As String = objData.DBLookup("Data", "Settings", cFrm & "Name='AgencyField'", "").ToString
            Dim AgentID As String = objData.DBLookup("Data", "Settings", cFrm & "Name='AgentField'", "").ToString
            Dim Password As String = objData.DBLookup("Data", "Settings", cFrm & "Name='PasswordField'", "").ToString

            ' The Forms indexer returns Nothing when no form has that name, and the fill then ends
            ' without changes.
            Dim objForm As HtmlElement = doc.Forms(FormName)

            If IsNothing(objForm) Then Exit Sub

            Dim ctrl As Control

            If Not IsNothing(objForm.All.Item(AgencyID)) Then
                ctrl = Control.FromHandle(Me.txtAgencyID_Handle)

                With objForm.All.Item(AgencyID)
                    ' Apostrophes become backticks before each value is written. The read-back
                    ' counts the field as complete only if the page kept a non-blank value.
                    .SetAttribute("value", ctrl.Text.Replace("'", "`"))
                    If Not ExtFunctions.IsBlank(.GetAttribute("value")) Then iComplete += 1
                End With
            End If

            If Not IsNothing(objForm.All.Item(IATA)) Then
                ctrl = Control.FromHandle(Me.txtIATA_Handle)

                With objForm.All.Item(IATA)
                    .SetAttribute("value", ctrl.Text.Replace("'", "`"))
                    If Not ExtFunctions.IsBlank(.GetAttribute("value")) Then iComplete += 1
                End With
            End If

            If Not IsNothing(objForm.All.Item(AgentID)) Then
                ctrl = Control.FromHandle(Me.txtAgentID_Handle)

                With objForm.All.Item(AgentID)
                    .SetAttribute("value", ctrl.Text.Replace("'", "`"))
                    If Not ExtFunctions.IsBlank(.GetAttribute("value")) Then iComplete += 1
                End With
            End If

            If Not IsNothing(objForm.All.Item(Password)) Then
                ctrl = Control.FromHandle(Me.txtPassword_Handle)

                With objForm.All.Item(Password)
                    .SetAttribute("value", ctrl.Text.Replace("'", "`"))
                    If Not ExtFunctions.IsBlank(.GetAttribute("value")) Then iComplete += 1
                End With
            End If

            ' Submits automatically only when all four fields are filled; otherwise the user
            ' completes and submits the form by hand.
            If iComplete = 4 Then
                objForm.InvokeMember("Submit")
            End If

        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' The form name and each field-name prefix come from Settings lookups with built-in defaults,
    ''' so the fill also works with an empty Settings table. Numbered fields append a 1-based
    ''' counter, and phones and passengers keep separate counters.
    ''' </summary>
    Private Sub FillPassenger(ByVal doc As HtmlDocument, ByVal Profile As Travcom.Common.Profile)
        Dim objData As New Travcom.Common.Data(m_Connection)
        Dim cFrm As String = "Application='AirCanada.Addin"

        'to retreive specific data from the DB
        Dim objForm As HtmlElement = doc.Forms(objData.DBLookup("Data", "Settings", cFrm & ".PassengerForm' AND Name='FormName'", "ALPI_FORM").ToString)
        ' The key for the remaining lookups is built from the form's actual name. If no form
        ' matched, objForm is Nothing and this line throws into FillCurrentForm's handler.
        cFrm = cFrm & "." & objForm.Name & "' AND "

        Dim PhoneTypeID As String = objData.DBLookup("Data", "Settings", cFrm & "Name='PhoneType'", "CONTACT_POINT_PHONE_TYPE_").ToString
        Dim PhoneCountryCode As String = objData.DBLookup("Data", "Settings", cFrm & "Name='CountryCode'", "CONTACT_POINT_PHONE_OC_").ToString
        Dim PhoneAreaCode As String = objData.DBLookup("Data", "Settings", cFrm & "Name='AreaCode'", "CONTACT_POINT_PHONE_AC_").ToString
        Dim PhoneNumber As String = objData.DBLookup("Data", "Settings", cFrm & "Name='PhoneNumber'", "CONTACT_POINT_PHONE_DESC_").ToString
        Dim PhoneExtension As String = objData.DBLookup("Data", "Settings", cFrm & "Name='PhoneExtension'", "CONTACT_POINT_PHONE_EXT_").ToString

        ' Phone number fields
        Dim cnt As Integer = 0

        ' Only phones with a number use up a slot, so slots stay contiguous. The phone type picks
        ' the dropdown code. EMAIL clears that slot's extension and skips the number fields while
        ' still consuming a counter value. Any other type falls through and gets only country,
        ' area and number.
        For Each objPhone As Travcom.Common.PhoneInfo In Profile.Phones
            If Not ExtFunctions.IsBlank(objPhone.Number) Then
                cnt += 1
                Select Case objPhone.Type
                    Case "HOME"
                        setDropdownItem(GetElementByName(objForm, PhoneTypeID & cnt.ToString), "H")
                    Case "OFFICE"
                        setDropdownItem(GetElementByName(objForm, PhoneTypeID & cnt.ToString), "B")
                        ' For OFFICE the country code is written here and again after the Select,
                        ' with the same value both times.
                        GetElementByName(objForm, PhoneCountryCode & cnt.ToString).SetAttribute("value", "1")
                    Case "MOBILE"
                        setDropdownItem(GetElementByName(objForm, PhoneTypeID & cnt.ToString), "M")
                    Case "EMAIL"
                        GetElementByName(objForm, PhoneExtension & cnt.ToString).SetAttribute("value", "")
                        Continue For
                End Select

                GetElementByName(objForm, PhoneCountryCode & cnt.ToString).SetAttribute("value", "1")
                ' Area code is the first 3 and the local number the last 7 of a 10-character
                ' number; anything else yields "Err!". For example, "1 (416) 555-0199" strips to
                ' 14165550199, loses its leading 1, and gives "416" and "5550199".
                GetElementByName(objForm, PhoneAreaCode & cnt.ToString).SetAttribute("value", FormatPhoneNumber(objPhone.Number, PhoneOutput.AreaCodeOnly, "###-###-####"))
                GetElementByName(objForm, PhoneNumber & cnt.ToString).SetAttribute("value", FormatPhoneNumber(objPhone.Number, PhoneOutput.NumberOnly, "###-###-####"))
            End If
        Next

        ' Address Fields
        If Not Profile.Address.ToString = "" Then

            ' Split() with no arguments splits on whitespace. The first word is used as the street
            ' number only when it is numeric.
            Dim aStreet() As String = Profile.Address.Street.Split()
            Dim StreetNumber As String = objData.DBLookup("Data", "Settings", cFrm & "Name='MailingStreetNo'", "D_ADDRESS_STREET_NO").ToString
            Dim Firstline As String = objData.DBLookup("Data", "Settings", cFrm & "Name='MailingFirstline'", "D_ADDRESS_FIRSTLINE").ToString
            Dim Suffix As String = objData.DBLookup("Data", "Settings", cFrm & "Name='MailingSuffix'", "D_ADDRESS_SUFFIX").ToString
            Dim Suite As String = objData.DBLookup("Data", "Settings", cFrm & "Name='MailingSuite'", "D_ADDRESS_SUITE").ToString
            Dim Direction As String = objData.DBLookup("Data", "Settings", cFrm & "Name='MailingDirection'", "D_ADDRESS_DIRECTION").ToString
            Dim City As String = objData.DBLookup("Data", "Settings", cFrm & "Name='MailingCity'", "D_ADDRESS_CITY").ToString
            Dim State As String = objData.DBLookup("Data", "Settings", cFrm & "Name='MailingState'", "D_ADDRESS_STATE").ToString
            Dim ZipCode As String = objData.DBLookup("Data", "Settings", cFrm & "Name='MailingZipCode'", "D_ADDRESS_ZIPCODE").ToString
            Dim Country As String = objData.DBLookup("Data", "Settings", cFrm & "Name='MailingCountry'", "D_ADDRESS_COUNTRY").ToString

            ' "125 King St W" gives number "125" and first line "King St W". A street starting
            ' with a word leaves the number field blank and writes the whole street.
            If IsNumeric(aStreet(0)) Then
                If Not ExtFunctions.IsBlank(aStreet(0)) Then
                    GetElementByName(objForm, StreetNumber).SetAttribute("value", aStreet(0))
                End If

                If Not ExtFunctions.IsBlank(Profile.Address.Street) Then
                    GetElementByName(objForm, Firstline).SetAttribute("value", Replace(Profile.Address.Street, aStreet(0), "").Trim())
                End If
            Else
                GetElementByName(objForm, StreetNumber).SetAttribute("value", "")
                If Not ExtFunctions.IsBlank(Profile.Address.Street) Then
                    GetElementByName(objForm, Firstline).SetAttribute("value", Profile.Address.Street)
                End If
            End If

            ' Suffix, suite and direction are cleared instead of being mapped from the profile.
            GetElementByName(objForm, Suffix).SetAttribute("value", "")
            GetElementByName(objForm, Suite).SetAttribute("value", "")
            setDropdownItem(GetElementByName(objForm, Direction), "")

            If Not ExtFunctions.IsBlank(Profile.Address.City) Then
                GetElementByName(objForm, City).SetAttribute("value", Profile.Address.City)
            End If

            Dim cCountry As String = ""
            ' Country text is reduced to a two-letter code. Anything unrecognised becomes "US", so
            ' cCountry is never blank when it reaches the dropdown.
            Select Case Profile.Address.Country.ToUpper
                Case "CANADA", "CA"
                    cCountry = "CA"
                Case "USA"
                    cCountry = "US"
                Case "MEXICO" : cCountry = "MX"
                Case Else
                    cCountry = "US"
            End Select

            If Not ExtFunctions.IsBlank(Profile.Address.State) Then
                setDropdownItem(GetElementByName(objForm, State), Profile.Address.State)
            End If

            If Not ExtFunctions.IsBlank(Profile.Address.PostalCode) Then
                GetElementByName(objForm, ZipCode).SetAttribute("value", Profile.Address.PostalCode)
            End If

            If Not ExtFunctions.IsBlank(cCountry) Then
                setDropdownItem(GetElementByName(objForm, Country), cCountry)
            End If
        End If

        ' Passenger Fields
        cnt = 0

        ' These names are looked up once before the loop. The mailing name and title fields are
        ' filled from the first passenger only (cnt = 1).
        Dim PassengerTitle As String = objData.DBLookup("Data", "Settings", cFrm & "Name='PassengerTitle'", "SELECT_TITLE_").ToString
        Dim PassengerFirstName As String = objData.DBLookup("Data", "Settings", cFrm & "Name='PassengerFirstName'", "FIRST_NAME_").ToString
        Dim PassengerMiddleName As String = objData.DBLookup("Data", "Settings", cFrm & "Name='PassengerMiddleName'", "MIDDLE_NAME_").ToString
        Dim PassengerLastName As String = objData.DBLookup("Data", "Settings", cFrm & "Name='PassengerLastName'", "LAST_NAME_").ToString
        Dim LCName As String = objData.DBLookup("Data", "Settings", cFrm & "Name='PassengerLCName'", "PREF_AIR_FREQ_AIRLINE_").ToString
        Dim LCNumber As String = objData.DBLookup("Data", "Settings", cFrm & "Name='PassengerLCNumber'", "PREF_AIR_FREQ_NUMBER_").ToString
        Dim MailingTitle As String = objData.DBLookup("Data", "Settings", cFrm & "Name='MailingTitle'", "D_ADDRESS_TITLE").ToString
        Dim MailingFirstName As String = objData.DBLookup("Data", "Settings", cFrm & "Name='MailingFirstName'", "D_ADDRESS_FIRST_NAME").ToString
        Dim MailingMiddleName As String = objData.DBLookup("Data", "Settings", cFrm & "Name='MailingMiddleName'", "D_ADDRESS_MIDDLE_NAME").ToString
        Dim MailingLastName As String = objData.DBLookup("Data", "Settings", cFrm & "Name='MailingLastName'", "D_ADDRESS_LAST_NAME").ToString

        For Each objPassenger As Travcom.Common.PassengerInfo In Profile.Passengers
            cnt += 1
            ' Each passenger has its own Try, so a missing field for one passenger does not stop
            ' the next; errors are discarded.
            Try
                If Not ExtFunctions.IsBlank(objPassenger.Prefix) Then
                    GetElementByName(objForm, "TITLE_" & cnt).InnerText = objPassenger.Prefix
                    GetElementByName(objForm, "TITLE_UFMM_" & cnt).InnerText = objPassenger.Prefix
                End If

                Dim sTemp As String
                If ExtFunctions.IsBlank(objPassenger.Prefix) Then
                    sTemp = "MR:MR"
                Else
                    ' The title code is the prefix with dots removed, upper-cased, doubled with a
                    ' colon and cut to 25 characters. "Mrs." gives "MRS:MRS"; a blank prefix gives
                    ' "MR:MR".
                    sTemp = ExtFunctions.Mid(Replace(objPassenger.Prefix & ":" & objPassenger.Prefix, ".", "").ToUpper, 1, 25)
                End If

                If Not ExtFunctions.IsBlank(sTemp) Then
                    setDropdownItem(GetElementByName(objForm, PassengerTitle & cnt.ToString), sTemp)
                End If

                If Not ExtFunctions.IsBlank(sTemp) And cnt = 1 Then
                    setDropdownItem(GetElementByName(objForm, MailingTitle), sTemp)
                End If

                ' First and last names are cut to 25 characters before being written to the
                ' passenger and mailing fields.
                sTemp = ExtFunctions.Left(objPassenger.FirstName, 25)

                If Not ExtFunctions.IsBlank(sTemp) Then
                    GetElementByName(objForm, PassengerFirstName & cnt.ToString).SetAttribute("value", sTemp)
                End If

                If Not ExtFunctions.IsBlank(sTemp) And cnt = 1 Then
                    GetElementByName(objForm, MailingFirstName).SetAttribute("value", sTemp)
                End If

                ' Middle-name fields are cleared for each passenger, and the mailing middle name
                ' is cleared on every pass.
                GetElementByName(objForm, PassengerMiddleName & cnt.ToString).SetAttribute("value", "")
                GetElementByName(objForm, MailingMiddleName).SetAttribute("value", "")

                sTemp = ExtFunctions.Left(objPassenger.LastName, 25)

                If Not ExtFunctions.IsBlank(sTemp) Then
                    GetElementByName(objForm, PassengerLastName & cnt.ToString).SetAttribute("value", sTemp)
                End If
                If Not ExtFunctions.IsBlank(sTemp) And cnt = 1 Then
                    GetElementByName(objForm, MailingLastName).SetAttribute("value", sTemp)
                End If

                ' LoyaltyCard Fields
                For Each objCard As Travcom.Common.LoyaltyCardInfo In Profile.LoyaltyCards
                    ' The first loyalty card whose ProfileID matches the passenger goes into that
                    ' passenger's number field with suffix "_1"; later matching cards are ignored.
                    If objCard.ProfileID = objPassenger.ProfileID Then
                        GetElementByName(objForm, LCNumber & cnt.ToString & "_1").SetAttribute("value", objCard.Number)
                        Exit For
                    End If
                Next

            Catch ex As Exception

            End Try

        Next

    End Sub

    ''' <summary>
    ''' Uses the same Settings-driven lookup as the passenger fill, with the payment form's
    ''' defaults. Email goes into the field and its "_2" twin when the profile has an EMAIL phone
    ''' entry. Card fields are written only when the profile carries a card.
    ''' </summary>
    Private Sub FillCreditCard(ByVal doc As HtmlDocument, ByVal Profile As Travcom.Common.Profile)
        Dim objData As New Travcom.Common.Data(m_Connection)
        Dim cFrm As String = "Application='AirCanada.Addin"


        Dim objForm As HtmlElement = doc.Forms(objData.DBLookup("Data", "Settings", cFrm & ".PaymentForm' AND Name='FormName'", "PURC_FORM").ToString)
        cFrm = cFrm & "." & objForm.Name & "' AND "

        Dim Email As String = objData.DBLookup("Data", "Settings", cFrm & "Name='Email'", "MEMO_EMAIL").ToString
        Dim CardHolder As String = objData.DBLookup("Data", "Settings", cFrm & "Name='CardHolder'", "AIR_CC_NAME_ON_CARD").ToString
        Dim CardCompany As String = objData.DBLookup("Data", "Settings", cFrm & "Name='CardCompany'", "AIR_CC_COMPANY").ToString
        Dim CardNumber As String = objData.DBLookup("Data", "Settings", cFrm & "Name='CardNumber'", "AIR_CC_NUMBER").ToString
        Dim CardMonth As String = objData.DBLookup("Data", "Settings", cFrm & "Name='CardMonth'", "month").ToString
        Dim CardYear As String = objData.DBLookup("Data", "Settings", cFrm & "Name='CardYear'", "year").ToString

        If Profile.Phones.Contains("EMAIL") Then
            GetElementByName(objForm, Email).SetAttribute("value", Profile.Phones.Item("EMAIL").Number)

            GetElementByName(objForm, Email & "_2").SetAttribute("value", Profile.Phones.Item("EMAIL").Number)
        End If

        If Not ExtFunctions.IsBlank(Profile.CreditCard) Then
            GetElementByName(objForm, CardHolder).SetAttribute("value", Profile.CreditCard.CardHolder)
            setDropdownItem(GetElementByName(objForm, CardCompany), Profile.CreditCard.Company)
            GetElementByName(objForm, CardNumber).SetAttribute("value", Profile.CreditCard.Number)
            setDropdownItem(GetElementByName(objForm, CardMonth), Profile.CreditCard.ExpireMonth)
            ' The year dropdown is matched on the last two characters of the expiry year, so 2027
            ' becomes "27".
            setDropdownItem(GetElementByName(objForm, CardYear), ExtFunctions.Right(Profile.CreditCard.ExpireYear, 2))
        End If
    End Sub

    ''' <summary>
    ''' Doubles each apostrophe so the text can sit inside a single-quoted SQL literal, and turns
    ''' Nothing into an empty string. O'Brien becomes O''Brien.
    ''' </summary>
    Private Function SqlLiteral(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Selects the first OPTION whose attribute (value by default) matches case-insensitively, and
    ''' leaves the dropdown unchanged when nothing matches. A Nothing dropdown throws, and the
    ''' exception goes to the caller.
    ''' </summary>
    Private Sub setDropdownItem(ByVal dropdown As HtmlElement, ByVal value As String, Optional ByVal attributeName As String = "value")
        For Each objOption As HtmlElement In dropdown.GetElementsByTagName("OPTION")
            If objOption.GetAttribute(attributeName).ToLower = value.ToLower Then
                objOption.SetAttribute("selected", "selected")
                Exit For
            End If
        Next
    End Sub

#Region "Complex Methods"

    ''' <summary>
    ''' Remembers the supplier the host activated; CreateLogin reads its name.
    ''' </summary>
    Public Sub Active(ByVal supplier As SupplierInfo.Supplier) Implements IAddin.Active
        m_Supplier = supplier
    End Sub

    Public Sub InActive() Implements IAddin.InActive
    End Sub

    Private Enum PhoneOutput
        Formatted
        NumberOnly
        AreaCodeOnly
    End Enum

    ''' <summary>
    ''' Keeps only A-Z and 0-9 after upper-casing, drops a leading 1 from an 11-character result,
    ''' and requires exactly 10 characters to remain; otherwise it returns "Err!". Letters count
    ''' toward the length, so "555-CALL-NOW" gives 10 characters and passes.
    ''' </summary>
    Private Function FormatPhoneNumber(ByVal number As String, Optional ByVal output As PhoneOutput = PhoneOutput.Formatted, Optional ByVal formatString As String = "###-###-####") As String
        Dim strTemp As String = ""
        Dim returnValue As String = ""
        Dim currentChar As String

        'Choke out everything but valid number chars (0-9) and letters (A-Z)
        strTemp = number.ToUpper
        For i As Integer = 1 To Len(strTemp)
            currentChar = ExtFunctions.Mid(strTemp, i, 1)

            If Asc(currentChar) >= Asc("0") And Asc(currentChar) <= Asc("9") Then
                returnValue = returnValue & currentChar
            End If
            If Asc(currentChar) >= Asc("A") And Asc(currentChar) <= Asc("Z") Then
                returnValue = returnValue & currentChar
            End If
        Next

        ' Strip leading 1
        strTemp = returnValue
        returnValue = ""

        If Len(strTemp) = 11 And ExtFunctions.Left(strTemp, 1) = "1" Then
            strTemp = ExtFunctions.Right(strTemp, 10)
        End If

        Try
            If strTemp.Length <> 10 Then
                ' Err.Raise throws, and the Catch below turns the bad input into "Err!" instead of
                ' an exception reaching the caller.
                Err.Raise(1, "FormatPhoneNumber function", "The phone number to be formatted must be a valid 10 digit US phone number!")
            End If

            Select Case output
                Case PhoneOutput.Formatted
                    returnValue = Format(strTemp, formatString)
                Case PhoneOutput.NumberOnly
                    ' The last 7 characters form the local number and the first 3 the area code,
                    ' matching the 10-character check above.
                    returnValue = ExtFunctions.Right(strTemp, 7)
                Case PhoneOutput.AreaCodeOnly
                    returnValue = ExtFunctions.Left(strTemp, 3)
            End Select

        Catch ex As Exception
            returnValue = "Err!"
        End Try

        FormatPhoneNumber = returnValue
    End Function

    ''' <summary>
    ''' Searches INPUT elements first and falls back to SELECT, returning the first match by name or
    ''' Nothing. Most callers call SetAttribute on the result directly, so a missing field throws at
    ''' the caller.
    ''' </summary>
    Public Function GetElementByName(ByVal form As HtmlElement, ByVal name As String) As HtmlElement
        Dim tags As HtmlElementCollection = Nothing
        Try
            tags = form.GetElementsByTagName("INPUT").GetElementsByName(name)
        Catch ex As Exception

        End Try

        ' The fallback also runs when the INPUT search threw and left tags as Nothing.
        If IsNothing(tags) OrElse tags.Count = 0 Then
            Try
                tags = form.GetElementsByTagName("SELECT").GetElementsByName(name)
            Catch ex As Exception
                Return Nothing
            End Try
        End If

        ' Reached with tags set, because a failed SELECT search already returned Nothing above.
        If tags.Count = 0 Then
            Return Nothing
        Else
            Return tags.Item(0)
        End If
    End Function

#End Region

    ''' <summary>
    ''' Replaces any existing timer with a fresh 2-second one. Disposing the old one first keeps a
    ''' single timer ticking, even when the title changes several times before forms appear.
    ''' </summary>
    Private Sub StartTimer()
        If oTimer IsNot Nothing Then oTimer.Dispose()
        oTimer = New Timer
        oTimer.Enabled = True
        oTimer.Interval = 2000
        oTimer.Start()

    End Sub

#End Region

End Class

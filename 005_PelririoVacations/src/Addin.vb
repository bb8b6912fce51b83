' Fills a supplier's booking web pages inside the host's browser pane, using the credentials the
' user enters and the traveller profile the host supplies. The host sets the connection, user and
' browser handle, calls Active with a supplier, then CreateLogin to reuse its login panel; Save
' stores the credentials through settings and the database. After each page load,
' BrowserDocument_Completed reattaches document handlers and calls FillForm, which reads the page
' text to pick the login, ages, passenger and payment, or import step. A page with no forms yet is
' polled every half second by a timer that reruns FillForm once a form or reservation marker
' appears. Form and field names come from a Settings table with built-in defaults, and passenger
' data comes from the host through the ProfileRequest event.
Imports Travcom.Common
Imports Travcom.Interface
Imports System.Runtime.InteropServices
Imports System.Drawing
Imports System.Windows.Forms
Imports System.IO

Partial Public Class Addin
    Implements Travcom.Interface.IAddin, System.IDisposable

#Region "Class Level Variables"

    ' Declare local storage for Suppliers collection, Active Supplier
    Private m_Suppliers As Travcom.Interface.SupplierInfo
    ''' <summary>
    ''' Set by Active. Its Name decides the login captions in CreateLogin and keys the per-user
    ''' credential load and save, so it must be set before CreateLogin or SaveLogin run.
    ''' </summary>
    Private m_Supplier As Travcom.Interface.SupplierInfo.Supplier

    ' See Interface.IAddin for comments
    Private m_InvoiceID As Integer
    Private m_eTripID As Integer
    Private m_UserID As Integer
    ''' <summary>
    ''' Passed to every Settings and PassengerDetails lookup and to DBLoad/DBSave, so it must be
    ''' assigned before CreateLogin or any fill step runs.
    ''' </summary>
    Private m_Connection As Travcom.ConnectionInfo
    Private m_OutputType As Travcom.Interface.OutputTypes

    '' Declare local storage for handles to login control
    Private txtPCC_Handle As IntPtr
    ''' <summary>
    ''' Like txtPCC_Handle, these hold window handles captured in CreateLogin. Login and FillLogin
    ''' turn them back into controls with Control.FromHandle, so a fill uses whatever is currently
    ''' typed in the panel rather than what was last saved.
    ''' </summary>
    Private txtPelririoID_Handle As IntPtr
    Private txtPassword_Handle As IntPtr
    Private btnFillForm_Handle As IntPtr

    ' Handle to browser window being displayed by core
    Private m_BrowserHandle As IntPtr
    ''' <summary>
    ''' Replaced on every mouse-over by Document_MouseOver with the element the pointer has just
    ''' entered.
    ''' </summary>
    Private srcElement As System.Windows.Forms.HtmlElement

    ' Disposal flag
    Private disposedValue As Boolean = False        ' To detect Redundant Calls

    ''' <summary>
    ''' Declared WithEvents so the Handles clause on oTimer_Tick moves to each new Timer that
    ''' StartTimer assigns here. Setting the field to Nothing in EndTimer also unhooks the handler.
    ''' </summary>
    Private WithEvents oTimer As System.Windows.Forms.Timer

#End Region

#Region "Event Declarations"

    Public Event ImportCancelled() Implements Travcom.Interface.IAddin.ImportCancelled
    Public Event ImportComplete(ByVal e As System.EventArgs) Implements Travcom.Interface.IAddin.ImportComplete
    Public Event ImportError(ByVal e As Travcom.ErrorEventArgs) Implements Travcom.Interface.IAddin.ImportError
    Public Event LoginRequest(ByVal ctrl As System.Windows.Forms.Control) Implements Travcom.Interface.IAddin.LoginRequest
    ''' <summary>
    ''' Profile is passed ByRef so a host handler can fill it or replace it. RaiseEvent runs
    ''' handlers synchronously, so the fill methods can read the passengers as soon as it returns.
    ''' </summary>
    Public Event ProfileRequest(ByRef Profile As Travcom.Common.Profile, ByVal e As EventArgs) Implements Travcom.Interface.IAddin.ProfileRequest

#End Region

#Region "Dispose Methods"

    ''--- Class Initialize --------------------------------------------------------------------------------------------------
    Public Sub New()
        '' -- initialise any variables 
    End Sub

    ''--- Class Finalize --------------------------------------------------------------------------------------------------
    Protected Overrides Sub Finalize()
        ' The finalizer takes the disposing=False path, and runs only when Dispose() did not
        ' already suppress finalization.
        Me.Dispose(False)
    End Sub

    ''--- Class Dispose --------------------------------------------------------------------------------------------------
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        ' Runs on every call, ahead of the disposed check. On a repeat call the timer is already
        ' Nothing, so EndTimer does nothing.
        EndTimer()
        If Not Me.disposedValue Then
            '' Cleanup any resources being used here
        End If
        Me.disposedValue = True
    End Sub

    ''--- Dispose ---------------------------------------------------------------------------------------------------------
    '' see Interface.IAddin for details on Dispose Method
    ''----------------------------------------------------------------------------------------------------------------------
    Public Overloads Sub Dispose() Implements IAddin.Dispose, IDisposable.Dispose
        '' This code added by Visual Basic to correctly implement the disposable pattern.
        Dispose(True)
        ' After an explicit Dispose the finalizer is suppressed, so Dispose(False) does not run a
        ' second time.
        GC.SuppressFinalize(Me)
    End Sub

#End Region

#Region "Implemented Properties and Methods"

#Region "Properties"

    ''--- Suppliers ------------------------------------------------------------------------------------------------------
    '' see Interface.IAddin for details on Suppliers Property Procedure
    ''--------------------------------------------------------------------------------------------------------------------
    Public ReadOnly Property Suppliers() As Travcom.Interface.SupplierInfo Implements Travcom.Interface.IAddin.Suppliers
        Get
            ' Built once, on the first read, and cached. Later reads return the same instance
            ' without rereading configuration.
            If IsNothing(m_Suppliers) Then
                Dim colEntries As System.Collections.IDictionary
                m_Suppliers = New SupplierInfo
                ' Each entry in the "suppliers" configuration section becomes a supplier, with its
                ' key as the display name and its value as the URL.
                colEntries = AssemblySettings.GetConfig("suppliers")
                If Not IsNothing(colEntries) Then
                    For Each ce As DictionaryEntry In colEntries
                        m_Suppliers.Add(ce.Key.ToString, ce.Value.ToString)
                    Next
                End If
                ' Reached when the section is missing or empty. These two names are the ones
                ' CreateLogin compares m_Supplier.Name against.
                If m_Suppliers.Count = 0 Then   ' default
                    m_Suppliers.Add("Pelririo Vacations (Canada)", "https://secured.softvoyage.com/cgi-bin/sab/logon.cgi")
                    m_Suppliers.Add("Pelririo Vacations (US)", "https://login.www.vaxvacationaccess.com/default.aspx")
                End If
            End If
            Return m_Suppliers
        End Get
    End Property

    ''--- Connection  -----------------------------------------------------------------------------------------------------
    '' See Interface.IAddin for comments
    ''---------------------------------------------------------------------------------------------------------------------
    Public Property Connection() As Travcom.ConnectionInfo Implements Travcom.Interface.IAddin.Connection
        Get
            Return m_Connection
        End Get
        Set(ByVal value As Travcom.ConnectionInfo)
            m_Connection = value
        End Set
    End Property

    ''--- InvoiceID  ------------------------------------------------------------------------------------------------------
    '' See Interface.IAddin for comments
    ''---------------------------------------------------------------------------------------------------------------------
    Public Property InvoiceID() As Integer Implements Travcom.Interface.IAddin.InvoiceID
        Get
            Return m_InvoiceID
        End Get
        Set(ByVal value As Integer)
            m_InvoiceID = value
        End Set
    End Property

    ''--- TripID  -----------------------------------------------------------------------------------------------
    '' See Interface.IAddin for comments
    ''---------------------------------------------------------------------------------------------------------------------
    Public Property eTripID() As Integer Implements Travcom.Interface.IAddin.eTripID
        Get
            Return m_eTripID
        End Get
        Set(ByVal value As Integer)
            m_eTripID = value
        End Set
    End Property

    ''--- UserID ----------------------------------------------------------------------------------------------------------
    '' See Interface.IAddin for comments
    ''---------------------------------------------------------------------------------------------------------------------
    Public Property UserID() As Integer Implements Travcom.Interface.IAddin.UserID
        Get
            Return m_UserID
        End Get
        Set(ByVal value As Integer)
            m_UserID = value
        End Set
    End Property

    ''--- OutputType ----------------------------------------------------------------------------------------------------------
    '' See Interface.IAddin for comments
    ''---------------------------------------------------------------------------------------------------------------------
    Public Property OutputType() As Travcom.Interface.OutputTypes Implements Travcom.Interface.IAddin.OutputType
        Get
            Return m_OutputType
        End Get
        Set(value As Travcom.Interface.OutputTypes)
            m_OutputType = value
        End Set
    End Property

    ''--- BrowserHandle ---------------------------------------------------------------------------------------------------
    '' See Interface.IAddin for comments
    ''---------------------------------------------------------------------------------------------------------------------
    Public WriteOnly Property BrowserHandle() As System.IntPtr Implements Travcom.Interface.IAddin.BrowserHandle
        Set(ByVal value As System.IntPtr)
            ' FillForm, oTimer_Tick and ViewSource cast Control.FromHandle of this value to
            ' WebBrowser. It must therefore be the handle of a WebBrowser control in this process.
            m_BrowserHandle = value
        End Set
    End Property

    ''--- ShowBrowser ----------------------------------------------------------------------------------------------------
    '' See Interface.IAddin for comments
    ''---------------------------------------------------------------------------------------------------------------------
    Public ReadOnly Property ShowBrowser() As Boolean Implements Travcom.Interface.IAddin.ShowBrowser
        Get
            ' Always True, whichever supplier is active.
            Return True
        End Get
    End Property

#End Region

#Region "Browser WebForm Detail Filling Methods"

    ''--- Browser_BeforeNavigate -----------------------------------------------------------------------------
    ''' <remarks>
    ''' The WebBrowser controls re-sets the browser window before navigating to a new URL.
    ''' The code below disconnects events from the browser window before the BrowserDocument
    ''' is destroyed. Any events that need to be destroyed should be performed here.
    ''' </remarks>
    ''-----------------------------------------------------------------------------------------------------------------
    Public Sub Browser_BeforeNavigate(ByVal sender As System.Object, ByVal e As System.Windows.Forms.WebBrowserNavigatingEventArgs) Implements Travcom.Interface.IAddin.Browser_BeforeNavigate

        ' Errors are swallowed, for example when no document has loaded yet, so a failed unhook
        ' never blocks navigation. Removing a handler that was never added has no effect in VB.
        Try
            ' These are the three handlers that BrowserDocument_Completed attaches. Removing them
            ' before every navigation keeps repeated page loads from stacking duplicate
            ' subscriptions.
            With CType(sender, System.Windows.Forms.WebBrowser)
                RemoveHandler .Document.Click, AddressOf Document_DebugClick
                RemoveHandler .Document.MouseOver, AddressOf Document_MouseOver
                RemoveHandler .Navigated, AddressOf Browser_Navigated
            End With
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Subscribed in BrowserDocument_Completed. It hands pages that load their form later by script
    ''' over to the polling timer.
    ''' </summary>
    Public Sub Browser_Navigated(ByVal sender As System.Object, ByVal e As System.Windows.Forms.WebBrowserNavigatedEventArgs)
        Dim browser As WebBrowser = CType(sender, WebBrowser)

        ' If the document has no forms, then start a timer that checks again
        ' every half second. If the webpage is not from a POST form request this will give the
        ' javascript time to load an iframe with the relevant form. Once
        ' the form is found the filling will begin
        If browser.Document.Forms.Count = 0 Then
            ' StartTimer builds a fresh 500 ms timer, and oTimer_Tick keeps checking the page
            ' until a form or reservation marker shows up.
            StartTimer()
        End If
    End Sub

    ''' <summary>
    ''' Called by the host after each document finishes loading. The handlers go on the new Document
    ''' object because the old one is replaced on navigation. FillForm runs even if attaching the
    ''' handlers failed.
    ''' </summary>
    Public Sub BrowserDocument_Completed(ByVal sender As Object, ByVal e As System.Windows.Forms.WebBrowserDocumentCompletedEventArgs) Implements Travcom.Interface.IAddin.BrowserDocument_Completed
        Try
            With CType(sender, System.Windows.Forms.WebBrowser)
                AddHandler .Document.Click, AddressOf Document_DebugClick
                AddHandler .Document.MouseOver, AddressOf Document_MouseOver
                AddHandler .Navigated, AddressOf Browser_Navigated
            End With
        Catch ex As Exception
        End Try
        ' FillForm ignores both arguments, so a page load and a click on the Fill Form button take
        ' the same path.
        FillForm(Nothing, Nothing)
    End Sub

#End Region

#Region "Classes Specific Methods"

    Private Sub Document_MouseOver(ByVal sender As Object, ByVal e As HtmlElementEventArgs)
        ' ToElement is the element being entered, not the one being left.
        srcElement = e.ToElement
    End Sub

    ''' <summary>
    ''' Fires every 500 ms while a timer exists. Any exception, such as a document that is not
    ''' ready, is swallowed, and the next tick simply tries again.
    ''' </summary>
    Private Sub oTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles oTimer.Tick
        Dim br As WebBrowser
        Try
            br = CType(Control.FromHandle(m_BrowserHandle), WebBrowser)
            ' The timer stops before FillForm runs. If FillForm starts polling again, for example
            ' on a processing page, it gets a fresh timer rather than a stale one. The body test
            ' here looks for "RESCARD", while FillForm needs "<RESCARD>" in the markup before it
            ' imports.
            If br.Document.Forms.Count > 0 Then
                EndTimer()
                FillForm(Nothing, Nothing)
            ElseIf Not IsNothing(br.Document.Body) AndAlso br.Document.Body.OuterHtml.Contains("RESCARD") Then
                EndTimer()
                FillForm(Nothing, Nothing)
            End If
        Catch ex As Exception

        End Try
    End Sub

#End Region

#End Region

#Region "Implemented Methods"

    ''--- Active ----------------------------------------------------------------------------------------------------------
    '' see Interface.IAddin for details on Active Method
    ''---------------------------------------------------------------------------------------------------------------------
    Public Sub Active(ByVal supplier As Travcom.Interface.SupplierInfo.Supplier) Implements Travcom.Interface.IAddin.Active
        ' Only records the supplier. CreateLogin and SaveLogin read m_Supplier.Name, so passing
        ' Nothing makes them throw.
        m_Supplier = supplier
        ' Take any action necessary when addin given focus
    End Sub

    ''--- AddSupplier -----------------------------------------------------------------------------------------------------
    '' See Interface.IAddin for comments
    ''---------------------------------------------------------------------------------------------------------------------
    Public Sub AddSupplier(ByVal URL As String) Implements Travcom.Interface.IAddin.AddSupplier
    End Sub

    ''--- CreateLogin ------------------------------------------------------------------------------------------------------------
    '' see Interface.IAddin for details on CreateLogin Method
    ''-----------------------------------------------------------------------------------------------------------------------------
    Public Function CreateLogin(ByVal ctrl As Control) As Boolean Implements Travcom.Interface.IAddin.CreateLogin

        ' Loads this user's saved values for the active supplier into My.Settings first, so the
        ' textboxes filled at the end show that supplier's credentials.
        ExtFunctions.DBLoad(My.Settings, m_Connection, UserID, m_Supplier.Name)

        ''--- Modify the caption on ctrl        
        If m_Supplier.Name = "Pelririo Vacations (US)" Then
            ctrl.Controls("LoginLabel1").Text = "Agency ID"
            ctrl.Controls("LoginLabel2").Text = "Username"
        Else
            ctrl.Controls("LoginLabel1").Text = "PCC"
            ctrl.Controls("LoginLabel2").Text = "Pelririo ID"
        End If

        '' -- Change Label 3 text to Password 
        ctrl.Controls("LoginLabel3").Text = "Password"

        '' -- Do not require any more login info
        ctrl.Controls("LoginLabel4").Visible = False

        '' -- Change txtBox1 tabIndex to 1
        ctrl.Controls("LoginTextbox1").TabIndex = 1
        ' Reading Handle creates the textbox's window if it does not exist yet. The stored value
        ' is what Login and FillLogin later resolve with Control.FromHandle.
        txtPCC_Handle = ctrl.Controls("LoginTextbox1").Handle

        '' -- Change txtBox to tabIndex to 2
        ctrl.Controls("LoginTextbox2").TabIndex = 2
        txtPelririoID_Handle = ctrl.Controls("LoginTextbox2").Handle

        '' -- Change txtBox3 tabIndex to 3 and password character to *
        ctrl.Controls("LoginTextbox3").TabIndex = 3
        txtPassword_Handle = ctrl.Controls("LoginTextbox3").Handle
        ' Masks the password typed here, and the decrypted one loaded below.
        CType(ctrl.Controls("LoginTextbox3"), TextBox).PasswordChar = "*"c

        '' -- Do not need 4th textbox
        ctrl.Controls("LoginTextbox4").Visible = False

        ''' -- Change 1st button to "Save" and connect handler to store values
        ctrl.Controls("LoginButton1").Text = "Save"
        ' Each call adds another subscription. Calling CreateLogin again on the same panel makes
        ' one Save click run SaveLogin once per call.
        AddHandler ctrl.Controls("LoginButton1").Click, AddressOf SaveLogin

        ''' -- Don't need second button
        ctrl.Controls("LoginButton2").Visible = False

        ''' -- Change the third button to Fill Form and connect the FillForm() method to it
        btnFillForm_Handle = ctrl.Controls("LoginButton3").Handle
        ctrl.Controls("LoginButton3").Text = "Fill Form"
        ' The FillForm(sender, e) overload matches the EventHandler signature, so this button runs
        ' the same page dispatch that a page load does.
        AddHandler ctrl.Controls("LoginButton3").Click, AddressOf FillForm

        '' Load any existing data
        ctrl.Controls("LoginTextbox1").Text = My.Settings.PCC
        ctrl.Controls("LoginTextbox2").Text = My.Settings.PelririoID
        ' The password is kept encrypted in settings and decrypted only for display in the masked
        ' box.
        ctrl.Controls("LoginTextbox3").Text = ExtFunctions.Decrypt(My.Settings.Password)

        Return True

    End Function

    ''--- SaveLogin -------------------------------------------------------------------------------------------------------------
    ''---------------------------------------------------------------------------------------------------------------------------
    Sub SaveLogin(ByVal sender As Object, ByVal e As EventArgs)

        ' The sender is the Save button, and its Parent is the panel holding the textboxes.
        ' ControlCollection lookups by key ignore case, so "LoginTextBox1" finds the control
        ' created as "LoginTextbox1".
        Dim ctrl As Control = CType(sender, Control)

        '' -- store the PCC, the ID and the encrypted password and save
        My.Settings.PCC = ctrl.Parent.Controls("LoginTextBox1").Text.ToUpper
        ' The PCC and ID are upper-cased before storing. The password is encrypted exactly as
        ' typed, so its case is kept.
        My.Settings.PelririoID = ctrl.Parent.Controls("LoginTextBox2").Text.ToUpper
        My.Settings.Password = ExtFunctions.Encrypt(ctrl.Parent.Controls("LoginTextBox3").Text)
        ' Persists the updated settings under this user and the active supplier, the same key
        ' DBLoad reads in CreateLogin.
        ExtFunctions.DBSave(My.Settings, m_Connection, UserID, m_Supplier.Name)

    End Sub

    ''--- FillForm -----------------------------------------------------------------------------------------------------
    ''' <remarks>
    ''' This overload signature is provided to satisfy the interface requirement which is 
    ''' only used when coding the handler in a remote Core_Outlook
    ''' </remarks>
    ''------------------------------------------------------------------------------------------------------------------
    Public Sub FillForm(ByVal Paxs As Travcom.Common.Profile) Implements Travcom.Interface.IAddin.FillForm

    End Sub

    ''' <summary>
    ''' Handles the ASP.NET login page, which FillForm picks when the markup contains "aspnetForm".
    ''' The field names are fixed here rather than read from Settings. Nothing is filled once the
    ''' page shows the incorrect-credentials message, so rejected credentials are not submitted
    ''' again on every reload.
    ''' </summary>
    Public Sub Login(ByVal doc As HtmlDocument)

        Dim pccControl As Control
        Dim pelririoIDControl As Control
        Dim passwordControl As Control
        Dim loginCount As Integer

        'Check if already logged in
        If Not doc.Body.InnerText.Contains("The information you entered is incorrect.") Then
            ' No Try surrounds this method, so an error while reading the form or its fields goes
            ' back to FillForm's caller.
            Dim objForm As System.Windows.Forms.HtmlElement = doc.Forms("aspnetForm")
            Dim pccFieldName As String = "ctl00$ContentPlaceHolder$ctl00$ctl01$LoginCtrl$Arc"
            Dim pelririoIDFieldName As String = "ctl00$ContentPlaceHolder$ctl00$ctl01$LoginCtrl$UserName"
            Dim passwordFieldName As String = "ctl00$ContentPlaceHolder$ctl00$ctl01$LoginCtrl$Password"
            Dim loginButtonName As String = "ctl00$ContentPlaceHolder$ctl00$ctl01$LoginCtrl$LoginButton"


            If Not IsNothing(objForm.All(pccFieldName)) Then

                pccControl = Control.FromHandle(Me.txtPCC_Handle)

                With objForm.All(pccFieldName)
                    ' Single quotes are turned into backticks before they go into the page, as in
                    ' FillLogin.
                    .SetAttribute("value", pccControl.Text.Replace("'", "`"))
                    ' Counts only the fields that exist and end up non-blank. For example, with
                    ' the PCC box empty the count reaches 2 and the login button is not clicked,
                    ' which leaves the page for the user to finish.
                    If Not ExtFunctions.IsBlank(.GetAttribute("value")) Then
                        loginCount = loginCount + 1
                    End If
                End With

            End If
            If Not IsNothing(objForm.All(pelririoIDFieldName)) Then

                pelririoIDControl = Control.FromHandle(Me.txtPelririoID_Handle)
                With objForm.All(pelririoIDFieldName)
                    .SetAttribute("value", pelririoIDControl.Text.Replace("'", "`"))
                    If Not ExtFunctions.IsBlank(.GetAttribute("value")) Then
                        loginCount = loginCount + 1
                    End If
                End With

            End If
            If Not IsNothing(objForm.All(passwordFieldName)) Then

                passwordControl = Control.FromHandle(Me.txtPassword_Handle)
                With objForm.All(passwordFieldName)
                    .SetAttribute("value", passwordControl.Text.Replace("'", "`"))
                    If Not ExtFunctions.IsBlank(.GetAttribute("value")) Then
                        loginCount = loginCount + 1
                    End If
                End With

            End If
            ' The login button is clicked only when all three fields were found and filled.
            If loginCount = 3 Then
                objForm.All(loginButtonName).InvokeMember("click")
            End If
        End If
    End Sub

    ''' <summary>
    ''' The first match wins, so the order matters. A page holding both "User Logon" and
    ''' "aspnetForm" goes to FillLogin. A body with "ERROR :" does nothing and stops the checks
    ''' below. A processing page starts polling only when it has exactly one form.
    ''' </summary>
    Public Sub FillForm(ByVal sender As Object, ByVal e As EventArgs)
        ' Throws if the handle is not a WebBrowser or the document has no body. The call from
        ' oTimer_Tick is inside a Try, but the page-load and button paths are not.
        Dim webDoc As HtmlDocument = CType(Control.FromHandle(m_BrowserHandle), WebBrowser).Document

        If webDoc.Body.OuterHtml.Contains("User Logon") Then
            FillLogin(webDoc)
        ElseIf webDoc.Body.OuterHtml.Contains("Ages of ") Then
            FillVerification(webDoc)
        ElseIf webDoc.Body.OuterHtml.Contains("Passenger Information") Then
            FillPaxPayment(webDoc)
        ElseIf webDoc.Body.OuterHtml.Contains("<RESCARD>") Then
            Import()
        ElseIf webDoc.Body.OuterText.Contains("ERROR :") Then
        ElseIf webDoc.Body.OuterText.Contains("We are processing your request...") Then
            If webDoc.Forms.Count = 1 Then
                StartTimer()
            End If
        ElseIf webDoc.Body.OuterHtml.Contains("aspnetForm") Then
            Login(webDoc)
        End If

    End Sub

    ''' <summary>
    ''' Writes the raw bytes of the current page to a new temporary file and opens it in Notepad.
    ''' Any failure is ignored, including a DocumentStream that is not a MemoryStream and so fails
    ''' the cast.
    ''' </summary>
    Sub ViewSource(ByVal sender As Object, ByVal e As EventArgs)
        Dim TemporaryFile As String
        Dim responseData As MemoryStream

        Try
            TemporaryFile = System.IO.Path.GetTempFileName
            responseData = CType(CType(Control.FromHandle(m_BrowserHandle), WebBrowser).DocumentStream, MemoryStream)
            File.WriteAllBytes(TemporaryFile, responseData.ToArray())
            Process.Start("notepad.exe", TemporaryFile)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Reads the form name from Settings under the LoginForm key, then reads the field names under
    ''' a key built from that form name. With no Settings rows, the form "frm" and the fields "pcc",
    ''' "username" and "password" are used.
    ''' </summary>
    Private Sub FillLogin(ByVal doc As HtmlDocument)

        Dim sqlClause As String = ""
        Dim formName As String
        Dim pccControl As Control
        Dim PCCFieldName As String
        Dim pelririoIDControl As Control
        Dim pelririoIDFieldName As String
        Dim passwordControl As Control
        Dim passwordFieldName As String
        Dim loginForm As System.Windows.Forms.HtmlElement
        Dim loginCount As Integer = 0

        Try

            Dim dbData As Travcom.Common.Data = New Travcom.Common.Data(Me.Connection)
            sqlClause = "Application='Pelririo.Vacations.Addin.LoginForm' AND "

            formName = dbData.DBLookup("Data", "Settings", sqlClause & "Name='FormName'", "frm").ToString
            ' Doubling single quotes keeps the form name intact inside the SQL string literal it
            ' is spliced into.
            sqlClause = "Application='Pelririo.Vacations.Addin." & formName.Replace("'", "''") & "' AND "
            PCCFieldName = dbData.DBLookup("Data", "Settings", sqlClause & "Name='PCCField'", "pcc").ToString
            pelririoIDFieldName = dbData.DBLookup("Data", "Settings", sqlClause & "Name='PelririoIDField'", "username").ToString
            passwordFieldName = dbData.DBLookup("Data", "Settings", sqlClause & "Name='PasswordField'", "password").ToString


            loginForm = doc.Forms(formName)

            ' A page without the named form returns quietly, leaving it untouched.
            If IsNothing(loginForm) Then Return


            If Not IsNothing(loginForm.All(PCCFieldName)) Then

                pccControl = Control.FromHandle(Me.txtPCC_Handle)

                With loginForm.All(PCCFieldName)
                    .SetAttribute("value", pccControl.Text.Replace("'", "`"))
                    If Not ExtFunctions.IsBlank(.GetAttribute("value")) Then
                        loginCount = loginCount + 1
                    End If
                End With

            End If
            If Not IsNothing(loginForm.All(pelririoIDFieldName)) Then

                pelririoIDControl = Control.FromHandle(Me.txtPelririoID_Handle)
                With loginForm.All(pelririoIDFieldName)
                    .SetAttribute("value", pelririoIDControl.Text.Replace("'", "`"))
                    If Not ExtFunctions.IsBlank(.GetAttribute("value")) Then
                        loginCount = loginCount + 1
                    End If
                End With

            End If
            If Not IsNothing(loginForm.All(passwordFieldName)) Then

                passwordControl = Control.FromHandle(Me.txtPassword_Handle)
                With loginForm.All(passwordFieldName)
                    .SetAttribute("value", passwordControl.Text.Replace("'", "`"))
                    If Not ExtFunctions.IsBlank(.GetAttribute("value")) Then
                        loginCount = loginCount + 1
                    End If
                End With

            End If
            ' Submits the form element itself rather than clicking a button, and only when all
            ' three fields hold values.
            If loginCount = 3 Then
                loginForm.InvokeMember("Submit")
            End If

        Catch ex As Exception
            ' As in the ages and passenger fills, a failure here is shown to the user in full.
            MsgBox(ex.ToString)
        Finally
        End Try

    End Sub

    ''' <summary>
    ''' Fills the ages page. Each passenger is counted as an adult or non-adult, each non-adult's
    ''' age goes into a numbered field, and the adult count is then chosen in a dropdown. The form
    ''' name comes from the same LoginForm Settings key as FillLogin.
    ''' </summary>
    Private Sub FillVerification(ByVal doc As HtmlDocument)

        Dim sqlClause As String = ""
        Dim paxInfo As Travcom.Common.Profile = New Travcom.Common.Profile
        Dim formName As String
        Dim paxForm As System.Windows.Forms.HtmlElement
        Dim adultCountName As String
        Dim nonAdultAgeName As String
        Dim adultCount As Int32
        Dim nonAdultCount As Int32

        Try

            Dim dbData As Travcom.Common.Data = New Travcom.Common.Data(Me.Connection)
            sqlClause = "Application='Pelririo.Vacations.Addin.LoginForm' AND "

            formName = dbData.DBLookup("Data", "Settings", sqlClause & "Name='FormName'", "frm").ToString
            sqlClause = "Application='Pelririo.Vacations.Addin." & formName.Replace("'", "''") & "' AND "
            adultCountName = dbData.DBLookup("Data", "Settings", sqlClause & "Name='AdultCountField'", "nb_adult").ToString
            nonAdultAgeName = dbData.DBLookup("Data", "Settings", sqlClause & "Name='NonAdultAgeField'", "non_adult").ToString


            paxForm = doc.Forms(formName)

            If IsNothing(paxForm) Then Return

            ' The profile the host returns decides which passengers are counted.
            RaiseEvent ProfileRequest(paxInfo, Nothing)
            For Each Pax As PassengerInfo In paxInfo.Passengers
                ' For example, with birth dates giving no date, 30, 10 and 70, the result is
                ' adults 2, non_adult1 = 10, non_adult2 = 70, and "2" chosen in nb_adult.
                Dim paxAge As String = getAge(Pax.ProfileID)
                ' A passenger with no birth date on record counts as an adult.
                If ExtFunctions.IsBlank(paxAge) Then
                    adultCount += 1
                Else
                    ' The boundaries are inclusive for adults: ages 18 through 64 count as adults,
                    ' and anything under 18 or over 64 counts as non-adult.
                    If CInt(paxAge) < 18 Or CInt(paxAge) > 64 Then
                        nonAdultCount += 1
                        ' Non-adult fields are numbered from 1 in passenger order, so the second
                        ' non-adult's age goes into the field whose name ends in 2.
                        GetElementByName(paxForm, nonAdultAgeName & CStr(nonAdultCount)).SetAttribute("value", paxAge)
                    Else
                        adultCount += 1
                    End If
                End If
            Next

            ' An empty attribute name makes setDropdownItem match on each option's visible text
            ' rather than its value.
            setDropdownItem(GetElementByName(paxForm, adultCountName), adultCount.ToString, "")

        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
        End Try

    End Sub

    ''' <summary>
    ''' Fills the passenger and payment page. Numbered name fields are set per passenger, then the
    ''' shared address, phone, email and card fields are set from the profile. Form and field names
    ''' come from the BillingForm Settings keys, with the upper-case defaults shown.
    ''' </summary>
    Private Sub FillPaxPayment(ByVal doc As HtmlDocument)

        Dim sqlClause As String = ""
        Dim paxInfo As Travcom.Common.Profile = New Travcom.Common.Profile
        Dim formName As String
        Dim titleFieldName As String
        Dim firstNameFieldName As String
        Dim lastNameFieldName As String
        Dim addressFieldName As String
        Dim cityFieldName As String
        Dim postalCodeFieldName As String
        Dim stateFieldName As String
        Dim countryFieldName As String
        Dim workPhonePrefixFieldName As String
        Dim homePhonePrefixFieldName As String
        Dim cellPhonePrefixFieldName As String
        Dim emailFieldName As String
        Dim paymentTypeFieldName As String
        Dim cardHolderFieldName As String
        Dim cardNumberFieldName As String
        Dim cardTypeFieldName As String
        Dim cardExpireMonthFieldName As String
        Dim cardExpireYearFieldName As String
        Dim paxForm As System.Windows.Forms.HtmlElement
        Dim paxCount As Integer = 0

        Try

            Dim dbData As Travcom.Common.Data = New Travcom.Common.Data(Me.Connection)
            sqlClause = "Application='Pelririo.Vacations.Addin.BillingForm' AND "

            formName = dbData.DBLookup("Data", "Settings", sqlClause & "Name='FormName'", "frm").ToString
            ' Billing field settings are keyed "Pelririo.Vacations.Addin.BillingForm.<form>".
            ' Login and ages settings are keyed "Pelririo.Vacations.Addin.<form>".
            sqlClause = "Application='Pelririo.Vacations.Addin.BillingForm." & formName.Replace("'", "''") & "' AND "
            titleFieldName = dbData.DBLookup("Data", "Settings", sqlClause & "Name='TitleField'", "TITLE").ToString
            firstNameFieldName = dbData.DBLookup("Data", "Settings", sqlClause & "Name='FirstnameField'", "FIRST_NAME").ToString
            lastNameFieldName = dbData.DBLookup("Data", "Settings", sqlClause & "Name='LastnameField'", "LAST_NAME").ToString
            addressFieldName = dbData.DBLookup("Data", "Settings", sqlClause & "Name='AddressField'", "ADDRESS").ToString
            cityFieldName = dbData.DBLookup("Data", "Settings", sqlClause & "Name='CityField'", "CITY").ToString
            postalCodeFieldName = dbData.DBLookup("Data", "Settings", sqlClause & "Name='PostalCodeField'", "POSTAL_CODE").ToString
            stateFieldName = dbData.DBLookup("Data", "Settings", sqlClause & "Name='StateField'", "STATE").ToString
            countryFieldName = dbData.DBLookup("Data", "Settings", sqlClause & "Name='CountryField'", "COUNTRY").ToString
            workPhonePrefixFieldName = dbData.DBLookup("Data", "Settings", sqlClause & "Name='WorkPhonePrefixField'", "PHONE_OFF_SPLIT").ToString
            homePhonePrefixFieldName = dbData.DBLookup("Data", "Settings", sqlClause & "Name='HomePhonePrefixField'", "PHONE_HOME_SPLIT").ToString
            cellPhonePrefixFieldName = dbData.DBLookup("Data", "Settings", sqlClause & "Name='CellPhonePrefixField'", "PHONE_CELL_SPLIT").ToString
            emailFieldName = dbData.DBLookup("Data", "Settings", sqlClause & "Name='EmailField'", "EMAIL").ToString
            paymentTypeFieldName = dbData.DBLookup("Data", "Settings", sqlClause & "Name='PaymentTypeField'", "TYPE").ToString
            cardHolderFieldName = dbData.DBLookup("Data", "Settings", sqlClause & "Name='CardHolderField'", "CC_NAME").ToString
            cardNumberFieldName = dbData.DBLookup("Data", "Settings", sqlClause & "Name='CardNumberField'", "NUMBER").ToString
            cardTypeFieldName = dbData.DBLookup("Data", "Settings", sqlClause & "Name='CardTypeField'", "CC_TYPE").ToString
            cardExpireMonthFieldName = dbData.DBLookup("Data", "Settings", sqlClause & "Name='CardExpireMonthField'", "CC_EX_MM").ToString
            cardExpireYearFieldName = dbData.DBLookup("Data", "Settings", sqlClause & "Name='CardExpireYearField'", "CC_EX_YYYY").ToString


            paxForm = doc.Forms(formName)

            If IsNothing(paxForm) Then Return

            RaiseEvent ProfileRequest(paxInfo, Nothing)
            For Each pax As PassengerInfo In paxInfo.Passengers
                ' The suffix starts at 1 for the first passenger, so the second passenger's fields
                ' are TITLE2, LAST_NAME2 and FIRST_NAME2 under the defaults.
                paxCount += 1
                ' Dots are removed from the prefix, so "Mr." is matched as "Mr" against the option
                ' values, ignoring case.
                setDropdownItem(GetElementByName(paxForm, titleFieldName & CStr(paxCount)), pax.Prefix.Replace(".", ""), "value")
                With pax
                    ' GetElementByName returns Nothing for a missing field, and SetAttribute
                    ' on it throws. The Try then ends the whole fill, so every field after a
                    ' missing one stays empty, and the error is shown.
                    GetElementByName(paxForm, lastNameFieldName & CStr(paxCount)).SetAttribute("value", ExtFunctions.ProperCase(.LastName))
                    GetElementByName(paxForm, firstNameFieldName & CStr(paxCount)).SetAttribute("value", ExtFunctions.ProperCase(.FirstName))
                End With
            Next

            With paxInfo
                GetElementByName(paxForm, addressFieldName).SetAttribute("value", ExtFunctions.ProperCase(.Address.Street))
                GetElementByName(paxForm, cityFieldName).SetAttribute("value", ExtFunctions.ProperCase(.Address.City))
                ' The state is chosen by option value. The country is written as plain text, in
                ' upper case.
                setDropdownItem(GetElementByName(paxForm, stateFieldName), .Address.State.ToUpper(), "value")
                GetElementByName(paxForm, postalCodeFieldName).SetAttribute("value", .Address.PostalCode)
                GetElementByName(paxForm, countryFieldName).SetAttribute("value", .Address.Country.ToUpper())
            End With

            ' Phone.Type must match one of these upper-case strings exactly, and any other type is
            ' skipped. A later phone of the same type overwrites the earlier one. The email
            ' address also arrives in the Phones list.
            For Each Phone As PhoneInfo In paxInfo.Phones
                Select Case Phone.Type
                    Case "OFFICE"
                        ' For example, "1 (416) 555-0123" becomes the digits 14165550123. The
                        ' leading 1 is dropped, leaving 4165550123, so field 1 gets "416" and
                        ' field 2 gets "5550123". A number that is not 10 digits writes "Err!"
                        ' into both fields.
                        GetElementByName(paxForm, workPhonePrefixFieldName & "1").SetAttribute("value", FormatPhoneNumber(Phone.Number, PhoneOutput.AreaCodeOnly))
                        GetElementByName(paxForm, workPhonePrefixFieldName & "2").SetAttribute("value", FormatPhoneNumber(Phone.Number, PhoneOutput.NumberOnly))
                    Case "HOME"
                        GetElementByName(paxForm, homePhonePrefixFieldName & "1").SetAttribute("value", FormatPhoneNumber(Phone.Number, PhoneOutput.AreaCodeOnly))
                        GetElementByName(paxForm, homePhonePrefixFieldName & "2").SetAttribute("value", FormatPhoneNumber(Phone.Number, PhoneOutput.NumberOnly))
                    Case "MOBILE"
                        GetElementByName(paxForm, cellPhonePrefixFieldName & "1").SetAttribute("value", FormatPhoneNumber(Phone.Number, PhoneOutput.AreaCodeOnly))
                        GetElementByName(paxForm, cellPhonePrefixFieldName & "2").SetAttribute("value", FormatPhoneNumber(Phone.Number, PhoneOutput.NumberOnly))
                    Case "EMAIL"
                        GetElementByName(paxForm, emailFieldName).SetAttribute("value", Phone.Number)
                End Select
            Next

            ' The payment type is always set to "CC", and every card field uses the suffix 1.
            setDropdownItem(GetElementByName(paxForm, paymentTypeFieldName & "1"), "CC", "value")
            GetElementByName(paxForm, cardHolderFieldName & "1").SetAttribute("value", paxInfo.CreditCard.CardHolder)
            GetElementByName(paxForm, cardNumberFieldName & "1").SetAttribute("value", paxInfo.CreditCard.Number)
            setDropdownItem(GetElementByName(paxForm, cardTypeFieldName & "1"), paxInfo.CreditCard.Company, "value")
            ' The expiry month is matched by option text, and the expiry year by option value.
            setDropdownItem(GetElementByName(paxForm, cardExpireMonthFieldName & "1"), paxInfo.CreditCard.ExpireMonth, "")
            setDropdownItem(GetElementByName(paxForm, cardExpireYearFieldName & "1"), paxInfo.CreditCard.ExpireYear, "value")

        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
        End Try

    End Sub

    ''--- InActive --------------------------------------------------------------------------------------------------------
    '' see Interface.IAddin for details on InActive Method
    ''---------------------------------------------------------------------------------------------------------------------
    Public Sub InActive() Implements Travcom.Interface.IAddin.InActive

        ' Take any action necessary when addin lose focus
        EndTimer()

    End Sub

    ''' <summary>
    ''' Returns the passenger's age as text, or "" when PassengerDetails has no birth date for the
    ''' profile. CDate parses the stored value using the current culture.
    ''' </summary>
    Private Function getAge(ByVal profileID As Integer) As String
        Dim birthdate As String
        Dim dbData As Travcom.Common.Data = New Travcom.Common.Data(m_Connection)

        'Return nothing if Pax age not found
        birthdate = dbData.DBLookup("BirthDate", "PassengerDetails", "ProfileID=" & profileID, "").ToString
        If Functions.IsBlank(birthdate) Then
            Return ""
        End If

        ' The age is computed by ExtFunctions.GetAge, which receives the parsed birth date and the
        ' fixed date given here.
        Return Travcom.Common.ExtFunctions.GetAge(CDate(birthdate), #1/1/1700#).ToString
    End Function

    ''' <summary>
    ''' Searches INPUT elements first, then SELECT elements, and returns the first element with the
    ''' given name in document order. Returns Nothing when neither tag has a match.
    ''' </summary>
    Public Function GetElementByName(ByVal form As HtmlElement, ByVal name As String) As HtmlElement

        Dim elements As HtmlElementCollection = Nothing

        Try
            elements = form.GetElementsByTagName("INPUT").GetElementsByName(name)
        Catch ex As Exception

        End Try

        ' SELECT elements are searched only when no INPUT matched or the INPUT search threw.
        If (IsNothing(elements) OrElse elements.Count = 0) Then

            Try
                elements = form.GetElementsByTagName("SELECT").GetElementsByName(name)
            Catch ex As Exception
                Return Nothing
            End Try

        End If

        ' Reached with a collection from one of the two searches. An empty collection means the
        ' name was not found.
        If elements.Count = 0 Then Return Nothing

        Return elements(0)

    End Function

    ''' <summary>
    ''' Marks as selected the first OPTION whose named attribute, or whose inner text when
    ''' attributeName is blank, equals value ignoring case, then stops. With no match the dropdown
    ''' is left as it was. A Nothing dropdown throws into the caller's Try.
    ''' </summary>
    Private Sub setDropdownItem(ByVal dropdown As HtmlElement, ByVal value As String, Optional ByVal attributeName As String = "value")

        For Each option_ As HtmlElement In dropdown.GetElementsByTagName("OPTION")
            If Not ExtFunctions.IsBlank(attributeName) And option_.GetAttribute(attributeName).ToLower = value.ToLower Then
                option_.SetAttribute("selected", "selected")
                Return
            ElseIf ExtFunctions.IsBlank(attributeName) AndAlso option_.InnerText.ToLower = value.ToLower Then
                option_.SetAttribute("selected", "selected")
                Return
            End If
        Next

    End Sub
#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Interval is 500 ms. Assigning the field hooks oTimer_Tick through WithEvents, and setting
    ''' Enabled already starts the timer, so Start does nothing more.
    ''' </summary>
    Private Sub StartTimer()
        oTimer = New System.Windows.Forms.Timer
        oTimer.Enabled = True
        oTimer.Interval = 500
        oTimer.Start()
    End Sub

    ''' <summary>
    ''' Does nothing when no timer exists. Otherwise it stops the timer and drops it, which also
    ''' detaches the Tick handler.
    ''' </summary>
    Private Sub EndTimer()
        If Not oTimer Is Nothing Then
            oTimer.Stop()
            oTimer.Enabled = False
            oTimer = Nothing
        End If
    End Sub

#End Region


    ''' <summary>
    ''' Selects which part FormatPhoneNumber returns: the whole formatted number, the last seven
    ''' digits, or the first three.
    ''' </summary>
    Private Enum PhoneOutput
        Formatted = 0
        NumberOnly = 1
        AreaCodeOnly = 2
    End Enum

    ''' <summary>
    ''' Keeps only the digits and the letters A–Z of the upper-cased input, and drops a leading 1
    ''' from an 11-character result. The remaining 10 characters then supply the part that output
    ''' asks for. Letters are kept as they are, not turned into digits.
    ''' </summary>
    Private Function FormatPhoneNumber(ByVal number As String, Optional ByVal output As PhoneOutput = PhoneOutput.Formatted, Optional ByVal formatString As String = "###-###-####") As String
        ' Declaration
        Dim strPhoneNbr As String = ""
        Dim strNewPhoneNbr As String = ""
        Dim strChar As String
        Dim intLen As Integer
        Dim i As Integer

        ' Strip all non-digit characters except alphabets [A to Z]
        strPhoneNbr = number.ToUpper()

        ' Loop thru each character and include only digits and characters
        intLen = Len(strPhoneNbr)
        For i = 1 To intLen

            strChar = ExtFunctions.Mid(strPhoneNbr, i, 1)

            ' Accept only digits and characters [A to Z]
            If Asc(strChar) >= 48 And Asc(strChar) <= 57 Then
                strNewPhoneNbr = strNewPhoneNbr + strChar
            End If

            ' English (US): 2 = ABC, 3 =DEF, 4 = GHI, 5 = JKL, 6 = MNO, 7 = PQRS, 8 = TUV, 9 = WXYZ
            ' See: http://en.wikipedia.org/wiki/E.161
            If Asc(strChar) >= 65 And Asc(strChar) <= 90 Then
                strNewPhoneNbr = strNewPhoneNbr + strChar
            End If

        Next

        strPhoneNbr = strNewPhoneNbr
        strNewPhoneNbr = ""

        ' Only an 11-character string that starts with 1 is trimmed, so a 10-character number
        ' passes through unchanged.
        If Len(strPhoneNbr) = 11 And ExtFunctions.Left(strPhoneNbr, 1) = "1" Then
            strPhoneNbr = ExtFunctions.Right(strPhoneNbr, 10)
        End If

        Try

            If strPhoneNbr.Length <> 10 Then
                ' The raised error is caught just below, so any length other than 10 returns
                ' "Err!" instead of throwing.
                Err.Raise(1, "FormatPhoneNumber function", "The phone number to be formatted must be a valid 10 digit US phone number!")
            End If

            Select Case output
                Case PhoneOutput.Formatted
                    strNewPhoneNbr = Format(strPhoneNbr, formatString)
                Case PhoneOutput.NumberOnly
                    strNewPhoneNbr = ExtFunctions.Right(strPhoneNbr, 7)
                Case PhoneOutput.AreaCodeOnly
                    strNewPhoneNbr = ExtFunctions.Left(strPhoneNbr, 3)
            End Select

        Catch ex As Exception
            strNewPhoneNbr = "Err!"
        End Try

        Return strNewPhoneNbr

    End Function

    ''' <summary>
    ''' Encodes the string as UTF-8 bytes and returns them in Base64.
    ''' </summary>
    Private Function ToBase64(ByVal value As String) As String
        Return Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(value))
    End Function

End Class

' The host example: a stand-in for the host program. It loads an add-in's DLL, creates its
' IAddin, hands it the browser, the login panel and the database connection, answers its
' ProfileRequest with a profile read from an XML file, and reports the import events on
' standard output. It does the host's part and no more.
Imports System.Configuration
Imports System.Reflection
Imports System.Windows.Forms
Imports System.Xml.Serialization
Imports Travcom
Imports Travcom.Common
Imports Travcom.Interface

Public Class HostForm
    Inherits Form

    Public ReadOnly Addin As IAddin
    Public ReadOnly Browser As New WebBrowser With {.Dock = DockStyle.Fill}
    Public ReadOnly LoginPanel As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 64}
    Public ReadOnly SupplierList As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 220}
    Public ReadOnly Address As New TextBox With {.Width = 400}
    Private ReadOnly m_ProfileFile As String
    Private m_Supplier As SupplierInfo.Supplier

    Public Sub New(ByVal addinFile As String, ByVal profileFile As String)
        m_ProfileFile = profileFile
        Text = "Host - " & IO.Path.GetFileName(addinFile)
        Width = 1000
        Height = 700

        Dim bar As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 32}
        Dim go As New Button With {.Text = "Go"}
        Dim fill As New Button With {.Text = "Fill Form"}
        Dim import As New Button With {.Text = "Import"}
        bar.Controls.AddRange(New Control() {SupplierList, Address, go, fill, import})
        ' Mono's WebBrowser reloads its page whenever its enabled state follows its form's (every modal
        ' dialog disables the form), which drops the document an add-in is reading. The stand-in engine
        ' takes no input, so the browser sits in a disabled panel and keeps its page.
        Dim browserPanel As New Panel With {.Dock = DockStyle.Fill, .Enabled = False}
        browserPanel.Controls.Add(Browser)
        Controls.Add(browserPanel)
        Controls.Add(LoginPanel)
        Controls.Add(bar)
        AddHandler go.Click, Sub() Browser.Navigate(Address.Text)
        AddHandler fill.Click, Sub() Addin.FillForm(LoadProfile())
        AddHandler import.Click, Sub() Addin.Import()

        Dim addinType As Type = Assembly.LoadFrom(IO.Path.GetFullPath(addinFile)).GetTypes().First(Function(t) GetType(IAddin).IsAssignableFrom(t) AndAlso Not t.IsAbstract)
        Addin = CType(Activator.CreateInstance(addinType, True), IAddin)
        Addin.Connection = New ConnectionInfo(Setting("Connection"))
        Addin.UserID = CInt(Setting("UserID"))
        Addin.InvoiceID = CInt(Setting("InvoiceID"))
        Addin.eTripID = CInt(Setting("eTripID"))
        Addin.OutputType = OutputTypes.Default
        Addin.BrowserHandle = Browser.Handle

        AddHandler Addin.ProfileRequest, AddressOf Addin_ProfileRequest
        AddHandler Addin.ImportComplete, Sub(e) Console.WriteLine("ImportComplete")
        AddHandler Addin.ImportCancelled, Sub() Console.WriteLine("ImportCancelled")
        AddHandler Addin.ImportError, Sub(e) Console.WriteLine("ImportError: " & e.Message & If(e.Exception Is Nothing, "", ": " & e.Exception.Message))
        AddHandler Browser.Navigating, AddressOf Addin.Browser_BeforeNavigate
        AddHandler Browser.DocumentCompleted, AddressOf Addin.BrowserDocument_Completed
        AddHandler Browser.Navigated, Sub() Address.Text = If(Browser.Url Is Nothing, "", Browser.Url.ToString)

        For Each supplier As SupplierInfo.Supplier In Addin.Suppliers
            SupplierList.Items.Add(supplier.Name)
        Next
        AddHandler SupplierList.SelectedIndexChanged, Sub() Activate(Addin.Suppliers(SupplierList.SelectedIndex))
        If SupplierList.Items.Count > 0 Then SupplierList.SelectedIndex = 0
    End Sub

    ''' <summary>A setting from the environment (HOST_NAME) or else the host's config.</summary>
    Public Shared Function Setting(ByVal name As String) As String
        Return If(Environment.GetEnvironmentVariable("HOST_" & name.ToUpper), ConfigurationManager.AppSettings(name))
    End Function

    Public Function LoadProfile() As Profile
        Using reader As New IO.StreamReader(m_ProfileFile)
            Return CType(New XmlSerializer(GetType(Profile)).Deserialize(reader), Profile)
        End Using
    End Function

    Private Sub Addin_ProfileRequest(ByRef profile As Profile, ByVal e As EventArgs)
        profile = LoadProfile()
    End Sub

    ' Leaves the old supplier, gives the add-in a fresh login panel for the new one and opens its page.
    Private Overloads Sub Activate(ByVal supplier As SupplierInfo.Supplier)
        If m_Supplier IsNot Nothing Then Addin.InActive()
        m_Supplier = supplier
        Addin.Active(supplier)

        LoginPanel.Controls.Clear()
        For i As Integer = 1 To 4
            LoginPanel.Controls.Add(New Label With {.Name = "LoginLabel" & i, .AutoSize = True})
            LoginPanel.Controls.Add(New TextBox With {.Name = "LoginTextbox" & i})
        Next
        For i As Integer = 1 To 3
            LoginPanel.Controls.Add(New Button With {.Name = "LoginButton" & i})
        Next
        LoginPanel.Visible = Addin.CreateLogin(LoginPanel)

        Browser.Visible = Addin.ShowBrowser
        If supplier.URL <> "" Then Browser.Navigate(supplier.URL)
    End Sub

    Protected Overrides Sub OnFormClosed(ByVal e As FormClosedEventArgs)
        Addin.InActive()
        Addin.Dispose()
        MyBase.OnFormClosed(e)
    End Sub
End Class

Public Module Program
    ''' <summary>Host.exe ADDIN.dll [PROFILE.xml]</summary>
    Public Sub Main(ByVal args As String())
        ' Mono's WebBrowser has no engine of its own here: the stand-in engine mono-webkit lies next to Host.exe.
        If Environment.GetEnvironmentVariable("MONO_BROWSER_ENGINE") Is Nothing Then Environment.SetEnvironmentVariable("MONO_BROWSER_ENGINE", "webkit")
        Dim profileFile As String = If(args.Length > 1, args(1), IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "profile.xml"))
        AddHandler Application.ThreadException, Sub(sender, e) Console.WriteLine("Error: " & e.Exception.Message)
        Application.Run(New HostForm(args(0), profileFile))
    End Sub
End Module

' Test helpers: start the host example on an add-in's built DLL, pump its messages, answer its
' dialogs and reset the stand-in database.
Imports System.Windows.Forms
Imports Host
Imports Travcom
Imports Travcom.Common

Public Module HostRun
    Public ReadOnly Root As String = FindRoot()
    Public ReadOnly Connection As New ConnectionInfo(If(Environment.GetEnvironmentVariable("HOST_CONNECTION"), "Host=127.0.0.1;Username=postgres;Password=postgres;Database=backend"))

    Private Function FindRoot() As String
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        While Not IO.File.Exists(IO.Path.Combine(dir, "BackEnd.slnx"))
            dir = IO.Path.GetDirectoryName(dir.TrimEnd(IO.Path.DirectorySeparatorChar))
        End While
        Return dir
    End Function

    ''' <summary>The host example on an add-in (e.g. "001_AirCanada/src", "AirCanada"), as a user of that ID starts it.</summary>
    Public Function StartHost(ByVal project As String, ByVal name As String, Optional ByVal userID As Integer = 1, Optional ByVal profile As String = "stubs/Host/profile.xml", Optional ByVal sites As String = "stubs/sites") As HostForm
        Environment.SetEnvironmentVariable("MONO_BROWSER_ENGINE", "webkit")
        Environment.SetEnvironmentVariable("MONO_WEBKIT_SITES", IO.Path.Combine(Root, sites))
        Environment.SetEnvironmentVariable("HOST_CONNECTION", Connection.ConnectionString)
        Environment.SetEnvironmentVariable("HOST_USERID", userID.ToString)
        Environment.SetEnvironmentVariable("HOST_INVOICEID", "1")
        Environment.SetEnvironmentVariable("HOST_ETRIPID", "1")
        Dim host As New HostForm(IO.Path.Combine(Root, project, "bin", "Debug", "net48", name & ".dll"), IO.Path.Combine(Root, profile))
        host.Show()
        Pump()
        Return host
    End Function

    Public Function Panel(ByVal host As HostForm, ByVal name As String) As Control
        Return host.LoginPanel.Controls(name)
    End Function

    ''' <summary>Pumps messages until the condition holds (or the time runs out); returns the condition.</summary>
    Public Function WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 10) As Boolean
        Dim until As Date = Now.AddSeconds(seconds)
        While Not condition() AndAlso Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
        Return condition()
    End Function

    ''' <summary>Opens a page in the host's browser and waits until it is complete.</summary>
    Public Sub Open(ByVal host As HostForm, ByVal url As String)
        host.Browser.Navigate(url)
        WaitFor(Function() host.Browser.Url IsNot Nothing AndAlso host.Browser.Url.ToString = url AndAlso host.Browser.ReadyState = WebBrowserReadyState.Complete)
        Pump()
    End Sub

    Public Sub Pump(Optional ByVal milliseconds As Integer = 300)
        WaitFor(Function() False, 0)
        Dim until As Date = Now.AddMilliseconds(milliseconds)
        While Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
    End Sub

    ''' <summary>The import events the add-in raises from now on.</summary>
    Public Function Recorded(ByVal host As HostForm) As List(Of String)
        Dim events As New List(Of String)
        AddHandler host.Addin.ImportComplete, Sub(e) events.Add("ImportComplete")
        AddHandler host.Addin.ImportCancelled, Sub() events.Add("ImportCancelled")
        AddHandler host.Addin.ImportError, Sub(e) events.Add("ImportError: " & e.Message & ": " & e.Exception.Message)
        Return events
    End Function

    Public Sub TypeIn(ByVal host As HostForm, ByVal ParamArray values As String())
        For i As Integer = 0 To values.Length - 1
            Panel(host, "LoginTextbox" & (i + 1)).Text = values(i)
        Next
    End Sub

    ''' <summary>The value of the page's field with that id.</summary>
    Public Function Field(ByVal host As HostForm, ByVal id As String) As String
        Return host.Browser.Document.GetElementById(id).GetAttribute("value")
    End Function

    Public Sub Click(ByVal host As HostForm, ByVal button As String)
        CType(Panel(host, button), Button).PerformClick()
    End Sub

    ''' <summary>Each row of the query as its columns joined by "|".</summary>
    Public Function Rows(ByVal sql As String) As String()
        Dim result As New List(Of String)
        Using reader As IDataReader = New Data(Connection).CreateDataReader(sql, CommandType.Text, Nothing)
            While reader.Read()
                result.Add(String.Join("|", Enumerable.Range(0, reader.FieldCount).Select(Function(i) Convert.ToString(reader(i), Globalization.CultureInfo.InvariantCulture))))
            End While
        End Using
        Return result.ToArray()
    End Function

    ''' <summary>Drops and reloads the schema and the seed.</summary>
    Public Sub ResetDatabase()
        Dim db As New Data(Connection)
        For Each file As String In {"schema.sql", "seed.sql"}
            db.Execute(IO.File.ReadAllText(IO.Path.Combine(Root, "stubs", "db", file)), CommandType.Text, Nothing)
        Next
    End Sub
End Module

''' <summary>Runs a test as on a machine whose decimal separator is a comma (fr-CA).</summary>
Public Class CommaDecimalsAttribute
    Inherits Xunit.Sdk.BeforeAfterTestAttribute

    Private m_Culture As Globalization.CultureInfo

    Public Overrides Sub Before(ByVal methodUnderTest As Reflection.MethodInfo)
        m_Culture = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("fr-CA")
    End Sub

    Public Overrides Sub After(ByVal methodUnderTest As Reflection.MethodInfo)
        Threading.Thread.CurrentThread.CurrentCulture = m_Culture
    End Sub
End Class

''' <summary>Answers the dialogs the add-in opens, in order: a button's text ("Yes", "No", "OK"), or
''' "text>OK" to type the text first. Messages keeps each message box's text.</summary>
Public Class Dialogs
    Implements IDisposable

    Private ReadOnly m_Answers As Queue(Of String)
    Private ReadOnly m_Timer As New Timer With {.Interval = 100}
    Public ReadOnly Messages As New List(Of String)

    Public Sub New(ByVal ParamArray answers As String())
        m_Answers = New Queue(Of String)(answers)
        AddHandler m_Timer.Tick, AddressOf Answer
        m_Timer.Start()
    End Sub

    Private Sub Answer(ByVal sender As Object, ByVal e As EventArgs)
        Dim dialog As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Modal)
        If dialog Is Nothing OrElse m_Answers.Count = 0 Then Return
        Dim field = dialog.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        If field IsNot Nothing Then Messages.Add(CStr(field.GetValue(dialog)))
        Dim parts As String() = m_Answers.Dequeue().Split(">"c)
        Dim controls As List(Of Control) = Descendants(dialog)
        If parts.Length > 1 Then controls.OfType(Of TextBox).First().Text = parts(0)
        controls.OfType(Of Button).First(Function(b) b.Text.Replace("&", "") = parts.Last()).PerformClick()
    End Sub

    Private Shared Function Descendants(ByVal parent As Control) As List(Of Control)
        Dim result As New List(Of Control)
        For Each child As Control In parent.Controls
            result.Add(child)
            result.AddRange(Descendants(child))
        Next
        Return result
    End Function

    Public ReadOnly Property Answered As Boolean
        Get
            Return m_Answers.Count = 0
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Timer.Dispose()
    End Sub
End Class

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
    Public Function StartHost(ByVal project As String, ByVal name As String, Optional ByVal userID As Integer = 1) As HostForm
        Environment.SetEnvironmentVariable("MONO_BROWSER_ENGINE", "webkit")
        Environment.SetEnvironmentVariable("MONO_WEBKIT_SITES", IO.Path.Combine(Root, "stubs", "sites"))
        Environment.SetEnvironmentVariable("HOST_CONNECTION", Connection.ConnectionString)
        Environment.SetEnvironmentVariable("HOST_USERID", userID.ToString)
        Dim host As New HostForm(IO.Path.Combine(Root, project, "bin", "Debug", "net48", name & ".dll"), IO.Path.Combine(Root, "stubs", "Host", "profile.xml"))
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

    Public Sub Pump(Optional ByVal milliseconds As Integer = 300)
        WaitFor(Function() False, 0)
        Dim until As Date = Now.AddMilliseconds(milliseconds)
        While Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
    End Sub

    ''' <summary>Drops and reloads the schema and the seed.</summary>
    Public Sub ResetDatabase()
        Dim db As New Data(Connection)
        For Each file As String In {"schema.sql", "seed.sql"}
            db.Execute(IO.File.ReadAllText(IO.Path.Combine(Root, "stubs", "db", file)), CommandType.Text, Nothing)
        Next
    End Sub
End Module

Imports System.Windows.Forms
Imports Xunit

' AirCanada's pages, run from the host example with the stand-in site.
<Collection("host")>
Public Class AirCanadaTests
    Private Const LogonPage As String = "https://www.aircanada.com/secure/ado/loadLogonPage.do"

    Public Sub New()
        ResetDatabase()
    End Sub

    Private Shared Sub SaveLogin(ByVal ParamArray values As String())
        Using host = StartHost("001_AirCanada/src", "AirCanada")
            For i As Integer = 0 To 3
                Panel(host, "LoginTextbox" & (i + 1)).Text = values(i)
            Next
            CType(Panel(host, "LoginButton1"), Button).PerformClick()
        End Using
    End Sub

    <Fact>
    Public Sub LogonPageIsFilledAndSubmitted()
        SaveLogin("62512345", "ag1", "bob", "pw")
        Using host = StartHost("001_AirCanada/src", "AirCanada")
            Assert.True(WaitFor(Function() host.Browser.Url IsNot Nothing AndAlso host.Browser.Url.AbsolutePath.EndsWith("logon.do")))
            Assert.Equal("?iataNumber=62512345&agencyId=AG1&agentId=BOB&password=pw", host.Browser.Url.Query)
        End Using
    End Sub

    <Fact>
    Public Sub LogonPageWithABlankPasswordIsFilledButNotSubmitted()
        SaveLogin("62512345", "ag1", "bob", "")
        Using host = StartHost("001_AirCanada/src", "AirCanada")
            Assert.True(WaitFor(Function() host.Browser.ReadyState = WebBrowserReadyState.Complete))
            Pump()
            Assert.Equal(LogonPage, host.Browser.Url.ToString)
            Assert.Equal("AG1", host.Browser.Document.GetElementById("agencyId").GetAttribute("value"))
        End Using
    End Sub
End Class

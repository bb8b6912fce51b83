Imports System.Windows.Forms
Imports Travcom.Interface
Imports Xunit

' The login panel the add-in builds on the host's panel, and the values it keeps per user.
<Collection("host")>
Public Class LoginTests
    ''' <summary>
    ''' Each test reloads schema and seed, so no user has stored login values at the start.
    ''' </summary>
    Public Sub New()
        ResetDatabase()
    End Sub

    ''' <summary>
    ''' Types the values into LoginTextbox1 onward and clicks LoginButton1, which stores them for
    ''' the current user.
    ''' </summary>
    Private Shared Sub Typed(ByVal host As Host.HostForm, ByVal ParamArray values As String())
        TypeIn(host, values)
        Click(host, "LoginButton1")
    End Sub

    ''' <summary>
    ''' Reads back the first count boxes as the add-in filled them.
    ''' </summary>
    Private Shared Function Shown(ByVal host As Host.HostForm, ByVal count As Integer) As String()
        Return Enumerable.Range(1, count).Select(Function(i) Panel(host, "LoginTextbox" & i).Text).ToArray()
    End Function

    <Fact>
    Public Sub AirCanadaKeepsTheLoginUpperCasedWithThePasswordEncrypted()
        Using host = StartHost("001_AirCanada/src", "AirCanada")
            Assert.Equal({"IATA/ARC/TIDS", "Agency ID", "Booking Agent", "Password"}, Enumerable.Range(1, 4).Select(Function(i) Panel(host, "LoginLabel" & i).Text))
            Typed(host, "ab123", "agency", "bob", "Secret")
        End Using
        ' The stored password must differ from what was typed, while the next host shows Secret
        ' again, so it is kept in a form that can be turned back.
        Dim stored As String = New Travcom.Common.Data(Connection).DBLookup("Value", "UserSettings", "UserID=1 AND Name='Password'", "").ToString
        Assert.NotEqual("Secret", stored)
        Using host = StartHost("001_AirCanada/src", "AirCanada")
            ' A new host for the same user gets the login back upper-cased, and the password keeps
            ' its case.
            Assert.Equal({"AB123", "AGENCY", "BOB", "Secret"}, Shown(host, 4))
        End Using
        ' User 2 starts empty because values are kept per HOST_USERID.
        Using host = StartHost("001_AirCanada/src", "AirCanada", userID:=2)
            Assert.Equal({"", "", "", ""}, Shown(host, 4))
            host.Addin.Active(New SupplierInfo.Supplier With {.Name = "Air Canada Web"})
            ' With a supplier named Air Canada Web made active, CreateLogin returns False for the
            ' host's panel.
            Assert.False(host.Addin.CreateLogin(host.LoginPanel))
        End Using
    End Sub

    ''' <summary>
    ''' Each case gives pipe-separated labels, typed values and the values expected back. TorsaLix
    ''' upper-cases account and username, while PriteVel keeps all of them as typed.
    ''' </summary>
    <Theory>
    <InlineData("002_TorsaLix/src", "TorsaLix", "Account|Username|Password", "acc1|joe|pw1", "ACC1|JOE|pw1")>
    <InlineData("003_PriteVelAddin/src", "PriteVelAddin", "Username|Password", "joe|pw1", "joe|pw1")>
    Public Sub LoginComesBackForTheSameUserOnly(ByVal project As String, ByVal name As String, ByVal labels As String, ByVal typed As String, ByVal expected As String)
        ' The label count sets how many boxes are typed and read.
        Dim count As Integer = labels.Split("|"c).Length
        Using host = StartHost(project, name)
            Assert.Equal(labels, String.Join("|", Enumerable.Range(1, count).Select(Function(i) Panel(host, "LoginLabel" & i).Text)))
            ' The call is qualified because the parameter typed hides the method Typed, since VB
            ' names ignore case.
            LoginTests.Typed(host, typed.Split("|"c))
        End Using
        Using host = StartHost(project, name)
            Assert.Equal(expected, String.Join("|", Shown(host, count)))
        End Using
        Using host = StartHost(project, name, userID:=2)
            ' For user 2 every box is empty, so the join is count - 1 bars alone, such as || for
            ' three boxes.
            Assert.Equal(New String("|"c, count - 1), String.Join("|", Shown(host, count)))
        End Using
    End Sub

    <Fact>
    Public Sub PelririoKeepsCanadaAndUsApartWithUsCaptions()
        Using host = StartHost("005_PelririoVacations/src", "PelririoVacations")
            ' The first supplier captions its first box PCC.
            Assert.Equal("PCC", Panel(host, "LoginLabel1").Text)
            Typed(host, "pcc1", "agent", "pw1")
            ' Picking the second supplier rebuilds the panel with US captions and empty boxes.
            host.SupplierList.SelectedIndex = 1
            Assert.Equal({"Agency ID", "Username", "Password"}, Enumerable.Range(1, 3).Select(Function(i) Panel(host, "LoginLabel" & i).Text))
            Assert.Equal({"", "", ""}, Shown(host, 3))
            Typed(host, "us1", "usagent", "pw2")
            ' Going back brings the first supplier's values again, upper-cased, so each supplier
            ' keeps its own login.
            host.SupplierList.SelectedIndex = 0
            Assert.Equal({"PCC1", "AGENT", "pw1"}, Shown(host, 3))
        End Using
        Using host = StartHost("005_PelririoVacations/src", "PelririoVacations")
            ' A new host shows the first supplier, and selecting the second loads its saved login.
            host.SupplierList.SelectedIndex = 1
            Assert.Equal({"US1", "USAGENT", "pw2"}, Shown(host, 3))
        End Using
    End Sub
End Class

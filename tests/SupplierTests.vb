Imports Xunit

' The supplier lists the host shows.
<Collection("host")>
Public Class SupplierTests
    ''' <summary>
    ''' Runs each add-in project through StartHost and compares the supplier names the host lists,
    ''' then checks that one add-in's first supplier has the expected URL.
    ''' </summary>
    <Theory>
    <InlineData("001_AirCanada/src", "AirCanada", "Air Canada Agent")>
    <InlineData("002_TorsaLix/src", "TorsaLix", "TorsaLix")>
    <InlineData("003_PriteVelAddin/src", "PriteVelAddin", "PriteVel")>
    <InlineData("004_EZGuider/src", "EZGuider", "EZGuider")>
    <InlineData("005_PelririoVacations/src", "PelririoVacations", "Pelririo Vacations (Canada)|Pelririo Vacations (US)")>
    Public Sub HostListsTheAddinsSuppliers(ByVal project As String, ByVal name As String, ByVal expected As String)
        Using host = StartHost(project, name)
            ' Items are joined with a pipe in list order, so the last case expects its two entries
            ' in exactly that order.
            Assert.Equal(expected, String.Join("|", host.SupplierList.Items.Cast(Of String)))
        End Using
    End Sub

    <Fact>
    Public Sub EZGuiderReadsItsUrlFromItsOwnConfig()
        Using host = StartHost("004_EZGuider/src", "EZGuider")
            ' Only index 0 is checked, and the string must match exactly, trailing slash included.
            Assert.Equal("https://ezguider.example/", host.Addin.Suppliers(0).URL)
        End Using
    End Sub
End Class

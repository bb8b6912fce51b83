' Stand-in for the host's interface library (Travcom.Interface): the contract the host
' calls every add-in through, and the supplier list the add-ins hand it.
Imports System.Windows.Forms

Namespace Travcom.Interface

    ''' <summary>How the host wants its output; the add-ins only store it.</summary>
    Public Enum OutputTypes
        [Default]
    End Enum

    Public Class SupplierInfo
        Inherits List(Of SupplierInfo.Supplier)

        Public Class Supplier
            Public Property Name As String = ""
            Public Property URL As String = ""
        End Class

        Public Overloads Sub Add(ByVal name As String, ByVal url As String)
            Add(New Supplier With {.Name = name, .URL = url})
        End Sub
    End Class

    Public Interface IAddin
        Event ProfileRequest(ByRef Profile As Travcom.Common.Profile, ByVal e As System.EventArgs)
        Event LoginRequest(ByVal ctrl As Control)
        Event ImportComplete(ByVal e As System.EventArgs)
        Event ImportCancelled()
        Event ImportError(ByVal e As Travcom.ErrorEventArgs)

        ReadOnly Property Suppliers As SupplierInfo
        Property InvoiceID As Integer
        Property eTripID As Integer
        Property UserID As Integer
        Property Connection As Travcom.ConnectionInfo
        Property OutputType As OutputTypes
        WriteOnly Property BrowserHandle As IntPtr
        ReadOnly Property ShowBrowser As Boolean

        Sub Browser_BeforeNavigate(ByVal sender As Object, ByVal e As WebBrowserNavigatingEventArgs)
        Sub BrowserDocument_Completed(ByVal sender As Object, ByVal e As WebBrowserDocumentCompletedEventArgs)
        Sub AddSupplier(ByVal URL As String)
        Function CreateLogin(ByVal ctrl As Control) As Boolean
        Sub FillForm(ByVal Paxs As Travcom.Common.Profile)
        Sub Import()
        Sub Active(ByVal supplier As SupplierInfo.Supplier)
        Sub InActive()
        Sub Dispose()
    End Interface

End Namespace

' Stand-in for the host's core library (namespace Travcom): what the host hands an add-in
' to reach its database, and the arguments of an import error.
Namespace Travcom

    Public Class ConnectionInfo
        Public Property ConnectionString As String

        Public Sub New(ByVal connectionString As String)
            Me.ConnectionString = connectionString
        End Sub
    End Class

    Public Class ErrorEventArgs
        Inherits System.EventArgs

        Public ReadOnly Property Exception As Exception
        Public ReadOnly Property Message As String

        Public Sub New(ByVal ex As Exception)
            Me.New(ex, If(ex Is Nothing, "", ex.Message))
        End Sub

        Public Sub New(ByVal ex As Exception, ByVal message As String)
            Exception = ex
            Me.Message = message
        End Sub
    End Class

End Namespace

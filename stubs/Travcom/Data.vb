' Stand-in for the host's database access (Travcom.Common.Data). The host's SQL Server is
' stood in for by PostgreSQL (schema in stubs/db), reached through Npgsql.
Imports Npgsql

Namespace Travcom.Common

    Public Class Data
        Private ReadOnly m_Connection As ConnectionInfo

        Public Sub New(ByVal connection As ConnectionInfo)
            m_Connection = connection
        End Sub

        ''' <summary>The field of the first row, or defaultValue when there is none or it is NULL.</summary>
        Public Function DBLookup(ByVal field As String, ByVal table As String, ByVal where As String, ByVal defaultValue As Object) As Object
            Dim value As Object = ExecuteScalar("SELECT " & field & " FROM " & table & " WHERE " & where)
            Return If(IsDBNull(value), defaultValue, value)
        End Function

        Public Function CreateDataReader(ByVal sql As String, ByVal type As CommandType, ByVal params As IDictionary(Of String, Object)) As IDataReader
            Dim cmd As NpgsqlCommand = CreateCommand(sql, type, params)
            Return cmd.ExecuteReader(CommandBehavior.CloseConnection)
        End Function

        ''' <summary>The first column of the first row; DBNull when no row comes back.</summary>
        Public Function ExecuteScalar(ByVal sql As String, Optional ByVal params As IDictionary(Of String, Object) = Nothing) As Object
            Using cmd As NpgsqlCommand = CreateCommand(sql, CommandType.Text, params)
                Try
                    Return If(cmd.ExecuteScalar(), DBNull.Value)
                Finally
                    cmd.Connection.Dispose()
                End Try
            End Using
        End Function

        Public Function Execute(ByVal sql As String, ByVal type As CommandType, ByVal params As IDictionary(Of String, Object)) As Integer
            Using cmd As NpgsqlCommand = CreateCommand(sql, type, params)
                Try
                    Return cmd.ExecuteNonQuery()
                Finally
                    cmd.Connection.Dispose()
                End Try
            End Using
        End Function

        Private Function CreateCommand(ByVal sql As String, ByVal type As CommandType, ByVal params As IDictionary(Of String, Object)) As NpgsqlCommand
            ' The one rewrite from SQL Server: the identity of the row just inserted.
            sql = sql.Replace("SELECT @@IDENTITY AS 'Identity'", "SELECT lastval()")
            Dim conn As New NpgsqlConnection(m_Connection.ConnectionString)
            conn.Open()
            Dim cmd As New NpgsqlCommand(sql, conn) With {.CommandType = type}
            If params IsNot Nothing Then
                For Each p As KeyValuePair(Of String, Object) In params
                    cmd.Parameters.AddWithValue(p.Key, If(p.Value, DBNull.Value))
                Next
            End If
            Return cmd
        End Function
    End Class

End Namespace

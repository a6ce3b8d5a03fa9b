Imports System.Data.SqlClient

Namespace PROCNASA.DataAccess
    ''' <summary>
    ''' Runs SQL on SQL Server. Errors are not caught here: they reach the caller as SqlException.
    ''' Parameters come in pairs: a name such as "@ID", then its value.
    ''' </summary>
    Public Class SqlHelper
        Private Shared Function NewCommand(ByVal sql As String, ByVal connection As SqlConnection, ByVal parameters() As Object) As SqlCommand
            Dim command As New SqlCommand(sql, connection)
            For i As Integer = 0 To parameters.Length - 2 Step 2
                command.Parameters.AddWithValue(CStr(parameters(i)), If(parameters(i + 1), DBNull.Value))
            Next
            Return command
        End Function

        Public Shared Function ExecuteScalar(ByVal sql As String, ByVal connectionString As String, ByVal ParamArray parameters() As Object) As Object
            Using connection As New SqlConnection(connectionString)
                connection.Open()
                Return NewCommand(sql, connection, parameters).ExecuteScalar()
            End Using
        End Function

        Public Shared Function ExecuteNonQuery(ByVal sql As String, ByVal connectionString As String, ByVal ParamArray parameters() As Object) As Integer
            Using connection As New SqlConnection(connectionString)
                connection.Open()
                Return NewCommand(sql, connection, parameters).ExecuteNonQuery()
            End Using
        End Function

        Public Shared Function ExecuteDatatable(ByVal sql As String, ByVal connectionString As String, ByVal ParamArray parameters() As Object) As DataTable
            Dim table As New DataTable
            Using connection As New SqlConnection(connectionString)
                Using adapter As New SqlDataAdapter(NewCommand(sql, connection, parameters))
                    adapter.Fill(table)
                End Using
            End Using
            Return table
        End Function
    End Class

    ''' <summary>A data adapter on one connection string, for filling tables from a query.</summary>
    Public Class CLS_DATA
        Private ReadOnly m_ConnectionString As String

        Public Sub New(ByVal connectionString As String)
            m_ConnectionString = connectionString
        End Sub

        Public Property DataAdapter As SqlDataAdapter

        Public Sub SetDataAdapter_(ByVal sql As String)
            DataAdapter = New SqlDataAdapter(sql, m_ConnectionString)
        End Sub
    End Class
End Namespace

Imports System.Data.SqlClient

Namespace vb
    ''' <summary>
    ''' SQL Server access on the shared ConnectionString, as the print server and the exports use it.
    ''' </summary>
    Public Class MsSQL
        Public Shared ConnectionString As String = ""

        ''' <summary>
        ''' Runs the batch and returns the first column of the first row as text; "" when there is no
        ''' row, the value is NULL or the batch fails (the error is written to the console, or thrown
        ''' when ThrowErr is set). ShowSql writes the batch to the console first. Same contract as the
        ''' C# core's MsSQL.SQL_quiry1.
        ''' </summary>
        Public Shared Function SQL_quiry1(ByVal sql As String, Optional ByVal ShowSql As Boolean = False, Optional ByVal ThrowErr As Boolean = False) As String
            If ShowSql Then Console.WriteLine(sql)
            Try
                Using cn As New SqlConnection(ConnectionString)
                    Using cmd As New SqlCommand(sql, cn)
                        cn.Open()
                        Dim o As Object = cmd.ExecuteScalar()
                        If o Is Nothing OrElse o Is DBNull.Value Then Return ""
                        Return o.ToString
                    End Using
                End Using
            Catch ex As Exception
                If ThrowErr Then Throw
                Console.WriteLine("SQL错误 : " & ex.Message)
                Return ""
            End Try
        End Function

        ''' <summary>Doubles single quotes so the text can stand inside a quoted SQL literal.</summary>
        Public Shared Function ReplaceStringSQL(ByVal text As String) As String
            Return text.Replace("'", "''")
        End Function

        ''' <summary>
        ''' The column named by field of the Settings row called name: "XXXX" when there is no such
        ''' row (or the database cannot be read), "" when the value is NULL.
        ''' </summary>
        Public Shared Function GetSettings(ByVal name As String, ByVal field As String) As String
            Try
                Using cn As New SqlConnection(ConnectionString)
                    Using cmd As New SqlCommand("SELECT [" & field.Replace("]", "]]") & "] FROM Settings WHERE Name = @name", cn)
                        cmd.Parameters.AddWithValue("@name", name)
                        cn.Open()
                        Dim o As Object = cmd.ExecuteScalar()
                        If o Is Nothing Then Return "XXXX"
                        Return If(o Is DBNull.Value, "", o.ToString)
                    End Using
                End Using
            Catch
                Return "XXXX"
            End Try
        End Function
    End Class
End Namespace

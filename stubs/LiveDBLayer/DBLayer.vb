' Stands in for the maker's LiveDBLayer: runs the caller's SQL on the PostgreSQL database that
' the connection string "LiveDB" in the program's App.config names, through Npgsql.
Imports System.Configuration
Imports Npgsql

Public Class DBLayer

    Public Connection As NpgsqlConnection
    Public ADOErrors As String = ""

    ''' <summary>
    ''' Runs one statement. Values, where given, fill its parameters $1, $2 and so on. A failure
    ''' returns False and leaves its text in ADOErrors.
    ''' </summary>
    Public Function ExecuteQuery(ByVal sqlQuery As String, ByVal ParamArray Values() As Object) As Boolean
        Try
            If Connection Is Nothing Then
                Connection = New NpgsqlConnection(ConfigurationManager.ConnectionStrings("LiveDB").ConnectionString)
                Connection.Open()
            End If
            Using objCommand As New NpgsqlCommand(sqlQuery, Connection)
                For Each objValue As Object In Values
                    objCommand.Parameters.Add(New NpgsqlParameter With {.Value = objValue})
                Next
                objCommand.ExecuteNonQuery()
            End Using
            Return True
        Catch ex As Exception
            ADOErrors = ex.Message
            Return False
        End Try
    End Function

End Class

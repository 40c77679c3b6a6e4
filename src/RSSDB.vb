Imports System.Configuration
Imports System.Data
Imports System.Data.SqlClient

Public Class RSSDB

    Private Sub ExecuteSQL(ByRef SQL_Connection As SqlConnection, ByRef SQL_Command As SqlCommand)

        'Executes non-query SQL code such as INSERT, UPDATE or DELETE
        SQL_Connection.Open()
        SQL_Command.ExecuteNonQuery()
        SQL_Connection.Close()

    End Sub

    Public Function GetRows(ByVal txtSQLQuery As String) As SqlDataReader

        'Returns a set of rows from a SQL Query

        Dim SQL_Connection As SqlConnection = New SqlConnection(ConfigurationManager.AppSettings("SiteSqlServer"))
        Dim SQL_Command As SqlCommand = New SqlCommand(txtSQLQuery, SQL_Connection)
        SQL_Connection.Open()

        Try
            GetRows = SQL_Command.ExecuteReader(CommandBehavior.CloseConnection)
        Catch
            'No reader closes the connection then
            SQL_Connection.Close()
            Throw
        End Try

    End Function

End Class

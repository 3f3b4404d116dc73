Imports System.Data.SqlClient

' Reads and writes the service's database through the SQL Server stand-in, as T-SQL.
Public Module Db
    Public ReadOnly ConnectionString As String = If(Environment.GetEnvironmentVariable("DB_CONNECTION"),
        "Data Source=127.0.0.1,14330;Initial Catalog=market;User ID=app;Password=app;Encrypt=False")

    ' Runs one statement; the values are given as name, value pairs (@p1, 5, ...).
    Public Function Rows(sql As String, ParamArray values() As Object) As DataTable
        Using connection As New SqlConnection(ConnectionString), command As New SqlCommand(sql, connection)
            For i As Integer = 0 To values.Length - 1 Step 2
                command.Parameters.AddWithValue(CStr(values(i)), values(i + 1))
            Next
            Dim table As New DataTable()
            connection.Open()
            Using reader = command.ExecuteReader()
                table.Load(reader)
            End Using
            Return table
        End Using
    End Function

    Public Function Value(sql As String, ParamArray values() As Object) As Object
        Dim table = Rows(sql, values)
        Return If(table.Rows.Count = 0, Nothing, table.Rows(0)(0))
    End Function
End Module

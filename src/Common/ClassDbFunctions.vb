Imports Npgsql

''' <summary>
''' Data access for the BLL classes: the connection string "CAS" from web.config, and SQL whose
''' values are passed as parameters @p0, @p1, ... in the order given.
''' </summary>
Public Class ClassDbFunctions

    Private Shared Function NewCommand(ByVal connection As NpgsqlConnection, ByVal sql As String, ByVal values() As Object) As NpgsqlCommand
        Dim command As New NpgsqlCommand(sql, connection)
        For index As Integer = 0 To values.Length - 1
            command.Parameters.AddWithValue("p" & index, If(values(index), DBNull.Value))
        Next
        Return command
    End Function

    ''' <summary>
    ''' Each call opens a new connection from the "CAS" connection string, and every caller disposes
    ''' it through Using, so no connection outlives the call.
    ''' </summary>
    Private Shared Function Open() As NpgsqlConnection
        Dim connection As New NpgsqlConnection(ConfigurationManager.ConnectionStrings("CAS").ConnectionString)
        connection.Open()
        Return connection
    End Function

    Public Function GetDataTable(ByVal sql As String, ByVal ParamArray values() As Object) As DataTable
        Dim table As New DataTable
        Using connection As NpgsqlConnection = Open(), adapter As New NpgsqlDataAdapter(NewCommand(connection, sql, values))
            adapter.Fill(table)
        End Using
        Return table
    End Function

    Public Function Execute(ByVal sql As String, ByVal ParamArray values() As Object) As Integer
        Using connection As NpgsqlConnection = Open(), command As NpgsqlCommand = NewCommand(connection, sql, values)
            Return command.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>
    ''' Returns the first column of the first row, Nothing when there are no rows, and DBNull for a
    ''' NULL value; callers that pass the result through Convert.ToString get "" in both of the last
    ''' two cases.
    ''' </summary>
    Public Function ExecuteScalar(ByVal sql As String, ByVal ParamArray values() As Object) As Object
        Using connection As NpgsqlConnection = Open(), command As NpgsqlCommand = NewCommand(connection, sql, values)
            Return command.ExecuteScalar()
        End Using
    End Function
End Class

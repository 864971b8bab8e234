Imports NpgsqlTypes

Namespace Global.cor_DB

    ' Runs SQL on the database of ConnectionString; values go in as parameters @p0, @p1, ...
    Public Class clsDB

        Public Property ConnectionString As String

        ''' <summary>
        ''' Opening the connection here means Fill leaves it open; the Finally closes it even when
        ''' Open or Fill throws.
        ''' </summary>
        Public Function Retrieve(ByVal strSQL As String, ByVal ParamArray values() As Object) As DataTable

            Dim objConn As New NpgsqlConnection(ConnectionString)
            Dim objAdapter As NpgsqlDataAdapter = Nothing
            Dim dt As New DataTable

            Try
                objConn.Open()
                objAdapter = New NpgsqlDataAdapter(GetCommand(objConn, strSQL, values))
                objAdapter.Fill(dt)
                Return dt
            Finally
                objConn.Close()
                objAdapter = Nothing
                objConn = Nothing
            End Try

        End Function

        Public Function Execute(ByVal strSQL As String, ByVal ParamArray values() As Object) As Integer

            Dim objConn As New NpgsqlConnection(ConnectionString)

            Try
                objConn.Open()
                ' This returns the affected-row count, e.g. 0 for an UPDATE that matches nothing.
                Return GetCommand(objConn, strSQL, values).ExecuteNonQuery()
            Finally
                objConn.Close()
                objConn = Nothing
            End Try

        End Function

        Private Function GetCommand(ByVal objConn As NpgsqlConnection, ByVal strSQL As String, ByVal values() As Object) As NpgsqlCommand

            Dim objCmd As New NpgsqlCommand(strSQL, objConn)

            ' Parameters are named p0, p1 and so on by position, so values must come in the order
            ' of the @p numbers in the SQL; extra values are added even when the SQL does not use
            ' them.
            For i = 0 To values.Length - 1
                If TypeOf values(i) Is String Then
                    ' untyped, so that PostgreSQL converts the text to the column's type
                    objCmd.Parameters.Add(New NpgsqlParameter("p" & i, NpgsqlDbType.Unknown) With {.Value = values(i)})
                Else
                    ' Nothing is not a String for TypeOf, so it lands here and is sent as DBNull;
                    ' numbers such as Double or Integer keep their own type.
                    objCmd.Parameters.AddWithValue("p" & i, If(values(i), DBNull.Value))
                End If
            Next

            Return objCmd

        End Function

    End Class

End Namespace

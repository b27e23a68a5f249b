' Shared by the database tests: runs one statement with its values as parameters @p0, @p1, ... and returns its first value.
Friend Module Db
    Friend Function Sql(text As String, ParamArray values As Object()) As Object
        Using con As New SqlConnection(ConfigurationManager.ConnectionStrings("Sldb").ConnectionString), cmd As New SqlCommand(text, con)
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            con.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function
End Module

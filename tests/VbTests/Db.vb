' Shared by the database tests: runs one statement with its values as parameters @p0, @p1, ...
Friend Module Db
    Friend Sub Exec(sql As String, ParamArray values As Object())
        Using con As New SqlConnection(ConfigurationManager.ConnectionStrings("Sldb").ConnectionString), cmd As New SqlCommand(sql, con)
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            con.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub
End Module

' An Arrivals row is changed in the database behind a SqlDataAdapter's back while the program changes
' it in memory; the adapter's RowUpdated handler hands the conflict to clsConcurrency, which merges both.
' Usage: mono examples/ConcurrencyExample/bin/Debug/ConcurrencyExample.exe (database: App.config "Sldb")
Module Program

    ''' <summary>
    ''' Read once when the module loads. The direct statements and the adapter both connect with it,
    ''' so the database change and the adapter's update reach the same database.
    ''' </summary>
    Private ReadOnly Cs As String = ConfigurationManager.ConnectionStrings("Sldb").ConnectionString

    Private Sub Exec(sql As String, ParamArray values As Object())
        Using con As New SqlConnection(Cs), cmd As New SqlCommand(sql, con)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            con.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Sub Main()
        Dim id As Guid = Guid.NewGuid
        Exec("INSERT INTO Arrivals (ArrivalID, PatientID, ParentID) VALUES (@p0, @p1, @p2)", id, Guid.NewGuid, Guid.NewGuid)

        Dim ds As New DataSet
        Dim da As New SqlDataAdapter("SELECT ArrivalID, PatientID, ParentID FROM Arrivals WHERE ArrivalID = @id", Cs)
        da.SelectCommand.Parameters.AddWithValue("@id", id)
        ' The builder derives the adapter's UPDATE from the SELECT. Its WHERE compares the values
        ' read by Fill, so a row changed since then matches nothing and raises a concurrency
        ' error.
        Dim builder As New SqlCommandBuilder(da)
        da.Fill(ds, "Arrivals")
        AddHandler da.RowUpdated,
            Sub(sender As Object, e As SqlRowUpdatedEventArgs)
                ' Only a concurrency error is handed to clsConcurrency to merge.
                If e.Status = UpdateStatus.ErrorsOccurred AndAlso TypeOf e.Errors Is DBConcurrencyException Then
                    Console.WriteLine("Conflict: " & e.Errors.Message)
                    Call New ConcurrencyHandler.clsConcurrency().ConcurrencyUpdate(Cs, e, "ConcurrencyExample", ds, "Arrivals", "ArrivalID")
                End If
            End Sub

        Dim newParent As Guid = Guid.NewGuid, newPatient As Guid = Guid.NewGuid
        ' ParentID changes in the database after Fill, so the row the adapter holds no longer
        ' matches and Update meets a conflict.
        Exec("UPDATE Arrivals SET ParentID = @p0 WHERE ArrivalID = @p1", newParent, id)
        ds.Tables("Arrivals").Rows(0)("PatientID") = newPatient
        ' Update raises RowUpdated for the changed row, and the handler runs before Update
        ' returns.
        da.Update(ds, "Arrivals")

        Dim result As New DataTable
        ' Refilling through the same select reads the row as the database holds it after the
        ' merge.
        da.Fill(result)
        Console.WriteLine("PatientID changed in memory, kept: " & result.Rows(0)("PatientID").Equals(newPatient))
        Console.WriteLine("ParentID changed in the database, taken over: " & result.Rows(0)("ParentID").Equals(newParent))
        Exec("DELETE FROM Arrivals WHERE ArrivalID = @p0", id)
    End Sub

End Module

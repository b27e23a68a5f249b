' Tests of ConcurrencyHandler: clsConcurrency called from a SqlDataAdapter's RowUpdated handler when an update or delete
' meets a row changed or deleted in the database since it was read (database: App.config "Sldb").
Public Class ConcurrencyTests

    ''' <summary>
    ''' The same "Sldb" database that Sql uses, so statements run through Sql conflict with the
    ''' adapters here.
    ''' </summary>
    Private Shared ReadOnly Cs As String = ConfigurationManager.ConnectionStrings("Sldb").ConnectionString

    ''' <summary>A table's row (key, a, b) read by an adapter whose RowUpdated handler calls clsConcurrency.</summary>
    Private Class Conflict
        ''' <summary>
        ''' Each Conflict inserts its own row under a new Id, so tests never touch each other's
        ''' rows.
        ''' </summary>
        Public ReadOnly Ds As New DataSet, Da As SqlDataAdapter, Table As String, Cols As String(), Id As Guid = Guid.NewGuid
        ''' <summary>
        ''' Form carries a new Guid so a test can find its own entry in the shared log. HandlerCs
        ''' defaults to Cs and is passed only to ConcurrencyDelete.
        ''' </summary>
        Public Form As String = "ConcurrencyTests " & Guid.NewGuid.ToString, Unhandled As Boolean, HandlerCs As String = Cs
        Public ReadOnly Handler As New ConcurrencyHandler.clsConcurrency

        ''' <summary>
        ''' cols(0) must be the key, and cols(1) and cols(2) get new Guids on insert, so exactly
        ''' three columns are expected. The table and column names go into the SQL text; only the
        ''' values are parameters.
        ''' </summary>
        Public Sub New(table As String, ParamArray cols As String())
            Me.Table = table : Me.Cols = cols
            Sql($"INSERT INTO {table} ({cols(0)}, {cols(1)}, {cols(2)}) VALUES (@p0, @p1, @p2)", Id, Guid.NewGuid, Guid.NewGuid)
            Da = New SqlDataAdapter($"SELECT {String.Join(", ", cols)} FROM {table} WHERE {cols(0)} = @id", Cs)
            Da.SelectCommand.Parameters.AddWithValue("@id", Id)
            ' The builder gives the adapter update and delete commands that compare the values
            ' read by Fill, so a change made through Sql afterwards makes them raise
            ' DBConcurrencyException.
            Dim builder As New SqlCommandBuilder(Da)
            Da.Fill(Ds, table)
            AddHandler Da.RowUpdated, AddressOf OnRowUpdated
        End Sub

        Private Sub OnRowUpdated(sender As Object, e As SqlRowUpdatedEventArgs)
            ' Only concurrency errors reach clsConcurrency; any other outcome is left to Update.
            If e.Status <> UpdateStatus.ErrorsOccurred OrElse Not TypeOf e.Errors Is DBConcurrencyException Then Return
            ' Unhandled takes precedence: the conflict is only reported, whatever the statement
            ' type.
            If Unhandled Then
                Handler.Unhandled(Cs, e, Form, e.StatementType.ToString, Ds, Table, Cols(0))
            ElseIf e.StatementType = StatementType.Update Then
                Handler.ConcurrencyUpdate(Cs, e, Form, Ds, Table, Cols(0))
            Else
                ' Delete conflicts get HandlerCs rather than Cs and no DataSet, so one test can
                ' give them a pool of its own.
                Handler.ConcurrencyDelete(HandlerCs, e, Form, Table, Cols(0))
            End If
        End Sub

        Public ReadOnly Property Row As DataRow
            Get
                Return Ds.Tables(Table).Rows(0)
            End Get
        End Property

        ''' <summary>The row as the database now holds it, or Nothing.</summary>
        Public Function DbRow() As DataRow
            Dim t As New DataTable
            ' Refills through the adapter's select, reading the database's current state rather
            ' than Ds.
            Da.Fill(t)
            Return If(t.Rows.Count = 0, Nothing, t.Rows(0))
        End Function
    End Class

    Private Shared Function Log() As String
        ' The log path comes from an ErrorReporter named "ConcurrencyHandler". A missing file
        ' reads as an empty string.
        Dim file As String = New ErrorReporter.ErrorReporter("ConcurrencyHandler", "").LogFile
        Return If(IO.File.Exists(file), IO.File.ReadAllText(file), "")
    End Function

    <Fact>
    Public Sub ConcurrencyUpdateMergesTheDatabaseChangesAndWritesTheRow()
        Dim c As New Conflict("Arrivals", "ArrivalID", "PatientID", "ParentID")
        Dim dbPatient As Guid = Guid.NewGuid, dbParent As Guid = Guid.NewGuid, memoryPatient As Guid = Guid.NewGuid
        ' Both columns change in the database; only PatientID then changes in memory.
        Sql("UPDATE Arrivals SET PatientID = @p0, ParentID = @p1 WHERE ArrivalID = @p2", dbPatient, dbParent, c.Id)
        c.Row("PatientID") = memoryPatient
        c.Da.Update(c.Ds, c.Table)
        Assert.Equal(memoryPatient, c.DbRow()("PatientID"))  ' changed in memory: keeps its value
        Assert.Equal(dbParent, c.DbRow()("ParentID"))        ' changed only in the database: taken over
    End Sub

    <Theory>
    <InlineData("NeedsToPay", "NeedsToPayID", True)>
    <InlineData("Arrivals", "ArrivalID", False)>
    Public Sub ConcurrencyUpdateReinsertsARowDeletedMeanwhileExceptInArrivals(table As String, key As String, reinserted As Boolean)
        Dim c As New Conflict(table, key, "PatientID", "ParentID")
        ' The row is gone before the adapter's update runs, so that update affects no row.
        Sql($"DELETE FROM {table} WHERE {key} = @p0", c.Id)
        Dim memoryParent As Guid = Guid.NewGuid
        c.Row("ParentID") = memoryParent
        c.Da.Update(c.Ds, c.Table)
        If reinserted Then
            Assert.Equal(memoryParent, c.DbRow()("ParentID"))
        Else
            Assert.Null(c.DbRow())
            Dim report As String = Log()
            ' Only text after the last such message is searched, so an older entry for another row
            ' cannot satisfy the check.
            Assert.Contains("ArrivalID: " & c.Id.ToString, report.Substring(report.LastIndexOf("The original row in Arrivals no longer exists. Don't want")))
        End If
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub ConcurrencyDeleteRemovesTheRowWhetherChangedOrAlreadyGone(alreadyGone As Boolean)
        ' The handlers' connections come from a pool of one: a connection the first leaves open fails the second conflict.
        Dim pool As String = New SqlConnectionStringBuilder(Cs) With {.Pooling = True, .MaxPoolSize = 1, .ConnectTimeout = 2, .ApplicationName = Guid.NewGuid.ToString}.ConnectionString
        Dim conflicts = {New Conflict("Arrivals", "ArrivalID", "PatientID", "ParentID") With {.HandlerCs = pool},
                         New Conflict("Arrivals", "ArrivalID", "PatientID", "ParentID") With {.HandlerCs = pool}}
        For Each c In conflicts
            ' The DELETE ignores @p1. Both statements take the same two values, so one call covers
            ' both cases.
            Sql(If(alreadyGone, "DELETE FROM Arrivals WHERE ArrivalID = @p0", "UPDATE Arrivals SET ParentID = @p1 WHERE ArrivalID = @p0"), c.Id, Guid.NewGuid)
            ' Delete only marks the row. Update then sends a DELETE comparing the read values,
            ' which conflicts in both cases.
            c.Row.Delete()
            c.Da.Update(c.Ds, c.Table)
            Assert.Null(c.DbRow())
        Next
    End Sub

    <Fact>
    Public Sub UnhandledReportsTheConflictToTheLog()
        Dim c As New Conflict("Arrivals", "ArrivalID", "PatientID", "ParentID") With {.Unhandled = True}
        Sql("UPDATE Arrivals SET ParentID = @p0 WHERE ArrivalID = @p1", Guid.NewGuid, c.Id)
        c.Row("PatientID") = Guid.NewGuid
        ' Unhandled is expected to leave the error in place, so Update still throws.
        Assert.Throws(Of DBConcurrencyException)(Sub() c.Da.Update(c.Ds, c.Table)) ' reported only, not mended
        Dim report As String = Log()
        Assert.Contains("ConcurrencyHandler - Unhandled 1", report)
        Assert.Contains("Source form: " & c.Form, report)
        Assert.Contains("ArrivalID: " & c.Id.ToString, report)
    End Sub

End Class

' Tests of the ZeroTouch service: start, stop, ApplyDbUpdates, the UDP event, the licence fallback.
' Both ZeroTouch test classes share the service's module state and the database's due payments, so they run alone.
<CollectionDefinition("ZeroTouch", DisableParallelization:=True)>
Public Class ZeroTouchCollection
End Class

<Collection("ZeroTouch")>
Public Class ServiceTests
    ''' <summary>
    ''' Calls a non-public instance method of the service by name through reflection. OnStart gets
    ''' an empty array of arguments and the other methods get none.
    ''' </summary>
    Friend Shared Sub Run(svc As ZeroTouchPaymentService.ZTPService, method As String)
        Try
            GetType(ZeroTouchPaymentService.ZTPService).GetMethod(method, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).
                Invoke(svc, If(method = "OnStart", {New String() {}}, Nothing))
        Catch ex As Reflection.TargetInvocationException
            ' Rethrows the method's own exception in place of the reflection wrapper, so
            ' Assert.Throws and the test output see the real failure.
            Throw ex.InnerException
        End Try
    End Sub

    ''' <summary>
    ''' Returns the event log text written after the given length. Math.Min keeps Substring from
    ''' throwing when the file is shorter than the recorded length; in that case the result is
    ''' empty.
    ''' </summary>
    Private Shared Function LogSince(length As Long) As String
        Dim text = IO.File.ReadAllText(ZeroTouchPaymentService.ztpEventLog.LogFile())
        Return text.Substring(CInt(Math.Min(length, text.Length)))
    End Function

    ''' <summary>
    ''' Returns 0 when the log does not exist yet, so LogSince will then return the whole file.
    ''' </summary>
    Private Shared Function LogLength() As Long
        Dim f = ZeroTouchPaymentService.ztpEventLog.LogFile()
        Return If(IO.File.Exists(f), New IO.FileInfo(f).Length, 0)
    End Function

    <Fact>
    Public Sub Start_AppliesTheDbUpdatesOnceAndFixesTheBrokenLedgers()
        ' Fix b: a direct debit ledger with its total still set, one junction and payment at 0.
        Dim lb = Guid.NewGuid, pb = Guid.NewGuid
        ' Starts with a ledger total of 50, paid 50, a junction with no PaidAmount and a payment
        ' of 0. Afterwards the expected values are a total of 0, a junction of 50 and a payment of
        ' 50.
        Sql("INSERT INTO Ledgers (LedgerID, ProductID, LedgerDate, Total, PaidAmount) VALUES (@p0, 'FD0D5D86-2CFB-416A-AE5D-24DDEFC75C1F', @p1, 50, 50)", lb, Today)
        Sql("INSERT INTO Payments (PaymentID, Amount) VALUES (@p0, 0)", pb)
        Sql("INSERT INTO LedgerPaymentJunction (LedgerPaymentJunctionID, LedgerID, PaymentID) VALUES (@p0, @p1, @p2)", Guid.NewGuid, lb, pb)
        ' Fix c: a paid ledger of a successful NeedsToPay of 40 with nothing paid, its payment 40.
        Dim lc = Guid.NewGuid, pc = Guid.NewGuid, nc = Guid.NewGuid
        ' A Success NeedsToPay of 40 and a ledger flagged Paid with no PaidAmount. Afterwards the
        ' ledger and its junction should both show 40.
        Sql("INSERT INTO NeedsToPay (NeedsToPayID, Amount, Status) VALUES (@p0, 40, 'Success')", nc)
        Sql("INSERT INTO Ledgers (LedgerID, NeedsToPayID, LedgerDate, Paid) VALUES (@p0, @p1, @p2, 1)", lc, nc, Today)
        Sql("INSERT INTO Payments (PaymentID, Amount) VALUES (@p0, 40)", pc)
        Sql("INSERT INTO LedgerPaymentJunction (LedgerPaymentJunctionID, LedgerID, PaymentID) VALUES (@p0, @p1, @p2)", Guid.NewGuid, lc, pc)
        ' Packs the schema column count, the mail server rows and the five ledger values into one
        ' string. Equal strings after OnStart and after a second ApplyDbUpdates show that running
        ' the updates again changes nothing.
        Dim snapshot = Function() String.Join("|",
            Sql("SELECT COUNT(*) FROM information_schema.columns WHERE table_name IN ('EmailSmsItems', 'EmailSmsItemStates', 'SystemSettings', 'SmtpServers')"),
            Sql("SELECT COUNT(*) FROM SmtpServers"), Sql("SELECT SmtpServerTransID FROM SystemSettings"),
            Sql("SELECT Total FROM Ledgers WHERE LedgerID = @p0", lb), Sql("SELECT PaidAmount FROM LedgerPaymentJunction WHERE LedgerID = @p0", lb),
            Sql("SELECT Amount FROM Payments WHERE PaymentID = @p0", pb), Sql("SELECT PaidAmount FROM Ledgers WHERE LedgerID = @p0", lc),
            Sql("SELECT PaidAmount FROM LedgerPaymentJunction WHERE LedgerID = @p0", lc))

        ' The shipped mail server stands in as the system one; without it the two transactional servers are made.
        Dim ss = DAL.Models.SystemSettings.GetCachedSystemSettings(10), sink = ss.SmtpServerTransID
        ' With IsSystem cleared on the current server, no system server exists, so the start has
        ' to create the two servers itself.
        Sql("UPDATE SmtpServers SET IsSystem = 0 WHERE SmtpServerID = @p0", sink)
        Dim svc As New ZeroTouchPaymentService.ZTPService
        Try
            Run(svc, "OnStart")
            Dim once = snapshot()
            ZeroTouchPaymentService.ApplyDbUpdates()
            Assert.Equal(once, snapshot())
            Run(svc, "OnStop")
            ' After the start there are two system servers, and the transactional server has been
            ' set to the one named APSoutheast2.
            Assert.Equal(2, CInt(Sql("SELECT COUNT(*) FROM SmtpServers WHERE IsSystem = 1")))
            Assert.Equal(Sql("SELECT SmtpServerID FROM SmtpServers WHERE ServerName = 'APSoutheast2'"), Sql("SELECT SmtpServerTransID FROM SystemSettings"))
        Finally
            ' Removes the servers the start created and reinstates the saved server and setting,
            ' so later tests see the original mail setup.
            Sql("DELETE FROM SmtpServers WHERE IsSystem = 1")
            Sql("UPDATE SmtpServers SET IsSystem = 1 WHERE SmtpServerID = @p0", sink)
            ss = DAL.Models.SystemSettings.GetCachedSystemSettings(10)
            ss.SmtpServerTransID = sink
            ss.Save()
        End Try
        ' Checked after the restore, which does not touch these rows. Converting to Decimal lets
        ' values read back as other numeric types compare equal to 50 and 40.
        Assert.Equal({0D, 50D, 50D, 40D, 40D}, {Sql("SELECT Total FROM Ledgers WHERE LedgerID = @p0", lb), Sql("SELECT PaidAmount FROM LedgerPaymentJunction WHERE LedgerID = @p0", lb),
            Sql("SELECT Amount FROM Payments WHERE PaymentID = @p0", pb), Sql("SELECT PaidAmount FROM Ledgers WHERE LedgerID = @p0", lc),
            Sql("SELECT PaidAmount FROM LedgerPaymentJunction WHERE LedgerID = @p0", lc)}.Select(Function(v) CDec(v)))
    End Sub

    <Fact>
    Public Sub Start_StopsAndLogsWhenTheDatabaseCantBeReached()
        Dim cs = ConfigurationManager.ConnectionStrings("Sldb")
        ' Connection strings read from configuration are read-only. Clearing the private flag
        ' (found by a name ending in "readonly", in any case) lets the test assign a new
        ' connection string.
        GetType(ConfigurationElement).GetFields(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).
            First(Function(f) f.Name.ToLower.EndsWith("readonly")).SetValue(cs, False)
        Dim good = cs.ConnectionString, length = LogLength()
        ' Port 1 on the loopback address, with a 5-second timeout, makes the connection fail
        ' quickly.
        cs.ConnectionString = "Data Source=127.0.0.1,1;Initial Catalog=Clinic;User ID=sa;Password=x;Connect Timeout=5"
        Try
            ' Assert.Throws(Of Exception) passes only when the exception's type is exactly
            ' Exception, not a subclass of it.
            Assert.Throws(Of Exception)(Sub() Run(New ZeroTouchPaymentService.ZTPService, "OnStart"))
        Finally
            ' The settings object is shared by the whole process, so the good string is put back
            ' even if the assertion fails.
            cs.ConnectionString = good
        End Try
        Assert.Contains("Initialise database connection", LogSince(length))
    End Sub

    <Fact>
    Public Sub UdpProcessCardPayments_RunsThePassAndOtherEventsAreIgnored()
        Dim svc As New ZeroTouchPaymentService.ZTPService
        Run(svc, "OnStart")
        Try
            Dim ntp = PaymentPassTests.NewNtp("4111111111111111")
            ' Sends on the UdpPort setting, or on 8410 when that setting is missing.
            Dim events As New Udp.SlEventsService(CInt(If(ConfigurationManager.AppSettings("UdpPort"), "8410")))
            events.Send(Udp.SlEventTypes.Udp_LedgerSaved)
            ' A second is long enough for an unwanted pass to run. The row still being Pending
            ' shows that a ledger-saved event does not start one.
            Threading.Thread.Sleep(1000)
            Assert.Equal("Pending", PaymentPassTests.Reload(ntp).Status)
            events.Send(Udp.SlEventTypes.ProcessCardPayments)
            ' Polls up to 100 times at 100 ms each, about 10 seconds, for the pass that the
            ' ProcessCardPayments event starts.
            For i = 1 To 100
                If PaymentPassTests.Reload(ntp).Status <> "Pending" Then Exit For
                Threading.Thread.Sleep(100)
            Next
            Assert.Equal("Success", PaymentPassTests.Reload(ntp).Status)
        Finally
            ' Stops the service even when an assertion fails, so it does not keep running into
            ' later tests.
            Run(svc, "OnStop")
        End Try
    End Sub

    <Fact>
    Public Sub InitSkuFromDb_TheLicenceIsRefusedAndTheIdealSkuUsed()
        ZeroTouchPaymentService.InitErrorSender()
        Assert.True(ZeroTouchPaymentService.InitialiseSldb())
        ' Sets a SKU value other than Ideal first, so the assertion below shows that InitSkuFromDb
        ' replaced it.
        ZeroTouchPaymentService.CurrentIxmenexSku = CType(5, DAL.Models.SlClient.IxmenexSku)
        Dim length = If(IO.File.Exists(ZeroTouchPaymentService.ErrorSender.LogFile), New IO.FileInfo(ZeroTouchPaymentService.ErrorSender.LogFile).Length, 0)
        ZeroTouchPaymentService.InitSkuFromDb()
        Assert.Equal(DAL.Models.SlClient.IxmenexSku.Ideal, ZeroTouchPaymentService.CurrentIxmenexSku)
        ' The refused licence is reported in the error log under SetSKU, in the part written by
        ' this call.
        Assert.Contains("SetSKU", IO.File.ReadAllText(ZeroTouchPaymentService.ErrorSender.LogFile).Substring(CInt(length)))
    End Sub
End Class

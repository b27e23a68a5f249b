' Tests of the ZeroTouch service's payment pass (CheckForItemsToProcess) against the PayWay stand-in: it approves good cards
' and declines numbers that fail the Luhn check.
<Collection("ZeroTouch")>
Public Class PaymentPassTests
    ''' <summary>
    ''' xUnit builds a new instance for each Fact, so each test gets its own service object. The
    ''' module state it uses is still shared, which is why the collection runs alone.
    ''' </summary>
    Private ReadOnly _svc As New ZeroTouchPaymentService.ZTPService

    ''' <summary>
    ''' Sets up module state in the order a pass needs it: first the error sender, then the database
    ''' connection, then the tables the pass reads and writes. Last come the limits the pass checks:
    ''' at most 3 attempts, 60 between retries and an expiry notice of 30.
    ''' </summary>
    Public Sub New()
        ZeroTouchPaymentService.InitErrorSender()
        ZeroTouchPaymentService.InitialiseSldb()
        ZeroTouchPaymentService.createPaymentTable()
        ZeroTouchPaymentService.createLedgerPaymentJunctionTable()
        ZeroTouchPaymentService.createLedgerTable()
        ZeroTouchPaymentService.NeedsToPayTableForApprovedDeclined()
        ZeroTouchPaymentService.NeedsToPayTableForErroredRejected()
        ZeroTouchPaymentService.createNeedsToPayTable()
        ZeroTouchPaymentService.ZTMaximumAttempts = 3
        ZeroTouchPaymentService.ZTRetryInverval = 60
        ZeroTouchPaymentService.ZTCCExpiryNotification = 30
    End Sub

    ''' <summary>
    ''' Saves a patient and a Pending NeedsToPay of 25, due today, with the given card expiring in
    ''' November 2099. The attempts and lastTry arguments let a test put a row at or near the retry
    ''' limits. A unique email and patient ID keep the emails a test counts to its own rows.
    ''' </summary>
    Friend Shared Function NewNtp(card As String, Optional attempts As Integer = 0, Optional lastTry As Date = Nothing, Optional holder As String = "Pat Smith") As DAL.Models.NeedsToPay
        Dim p As New DAL.Models.Patient With {.PatientID = Guid.NewGuid, .FirstName = "Pat", .Email = $"pat.{Guid.NewGuid:N}@mail.example"}
        p.Save()
        Dim ntp As New DAL.Models.NeedsToPay With {.PatientID = p.PatientID, .ParentID = Guid.NewGuid, .Amount = 25, .PaymentDate = Today, .Status = "Pending",
            .CCHolderName = holder, .CCNumber = card, .CCExpiryMonth = "11", .CCExpiryYear = "2099", .NoOfAttempts = attempts, .LastAttemptOn = lastTry}
        ntp.Save()
        Return ntp
    End Function

    ''' <summary>
    ''' Reads the row again by its ID, so the assertions see what the pass wrote and not the test's
    ''' copy from before the pass.
    ''' </summary>
    Friend Shared Function Reload(ntp As DAL.Models.NeedsToPay) As DAL.Models.NeedsToPay
        Return DAL.Models.NeedsToPay.GetOneById(ntp.NeedsToPayID)
    End Function

    <Fact>
    Public Sub Approved_PaymentJunctionsAndLedgersAgree()
        ' The card is stored encrypted: an 8-byte IV and the 3DES ciphertext, under the service's shipped CardKey.
        Dim service = ConfigurationManager.OpenExeConfiguration(GetType(ZeroTouchPaymentService.ZTPService).Assembly.Location)
        ' TripleDES.Create makes a random IV. Its 8 bytes go in front of the ciphertext so they
        ' can be split off before decrypting, and the charge only succeeds if the service recovers
        ' the plain number.
        Dim plain = Text.Encoding.UTF8.GetBytes("4111111111111111"), encrypted As String
        Using des = Security.Cryptography.TripleDES.Create()
            des.Key = Convert.FromBase64String(service.AppSettings.Settings("CardKey").Value)
            encrypted = Convert.ToBase64String(des.IV.Concat(des.CreateEncryptor().TransformFinalBlock(plain, 0, plain.Length)).ToArray())
        End Using
        Dim ntp = NewNtp(encrypted)
        ' Ledgers of 10 and 15 add up to the 25 due. One payment of 25 should be split across both
        ' through junction rows, leaving each ledger paid in full.
        For Each total In {10D, 15D}
            Call New DAL.Models.Ledger With {.NeedsToPayID = ntp.NeedsToPayID, .Total = total, .LedgerDate = Today}.Save()
        Next
        ' Runs a single pass directly on this thread, passing Nothing as the state argument.
        _svc.CheckForItemsToProcess(Nothing)
        ntp = Reload(ntp)
        ' Comparing the values as one array makes a failure show all three. Formatting with "d"
        ' compares only the date part of SettlementDate.
        Assert.Equal({"Success", "1", Today.ToString("d")}, {ntp.Status, ntp.NoOfAttempts.ToString(), ntp.SettlementDate.ToString("d")})
        Dim pay = DAL.Models.Payment.GetOne("NeedsToPayID = @id", Nothing, New SqlParameter("@id", ntp.NeedsToPayID))
        ' Both the payment's amount and the sum of its junctions' PaidAmount must equal the 25
        ' due.
        Assert.Equal({25D, 25D}, {pay.Amount, DAL.Models.LedgerPaymentJunction.GetListByPaymentId(pay.PaymentID).Sum(Function(j) j.PaidAmount)})
        Assert.False(String.IsNullOrEmpty(ntp.ReceiptNumber))
        Assert.Equal(ntp.ReceiptNumber, pay.ReceiptNumber)
        Assert.All(DAL.Models.Ledger.GetList("NeedsToPayID = @id", Nothing, New SqlParameter("@id", ntp.NeedsToPayID)), Sub(l) Assert.True(l.Paid AndAlso l.PaidAmount = l.Total))
    End Sub

    <Fact>
    Public Sub ATwoDigitExpiryYearIsThisCentury()
        ' Both rows get a card expiring 02/29. Only the row due today is charged in this pass; the
        ' row due in a week is used to check the expiry warning.
        Dim due = NewNtp("4111111111111111"), later = NewNtp("4111111111111111")
        later.PaymentDate = Today.AddDays(7)
        For Each ntp In {due, later}
            ntp.CCExpiryMonth = "02" : ntp.CCExpiryYear = "29"
            ntp.Save()
        Next
        _svc.CheckForItemsToProcess(Nothing)
        ' The two-digit year 29 must be read as 2029, and the stored expiry is the last day of the
        ' month: February 2029 has 28 days, giving 2029-02-28.
        Assert.Equal(New Date(2029, 2, 28), DAL.Models.Payment.GetOne("NeedsToPayID = @id", Nothing, New SqlParameter("@id", due.NeedsToPayID)).CreditCardExpiry)
        ' An expiry in 2029 is well beyond the notice, so the row due later gets no warning.
        Assert.False(Reload(later).ExpiryWarningSent)
    End Sub

    <Fact>
    Public Sub Declined_AttemptCountedAndTheDeclineEmailed()
        ' This number differs from the approved card only in its last digit, which makes it fail
        ' the Luhn check.
        Dim ntp = NewNtp("4111111111111112")
        _svc.CheckForItemsToProcess(Nothing)
        ntp = Reload(ntp)
        Assert.Equal({"Declined", "1"}, {ntp.Status, ntp.NoOfAttempts.ToString()})
        ' A decline writes no Payment row. Assert.Null relies on GetOne returning Nothing when no
        ' row matches.
        Assert.Null(DAL.Models.Payment.GetOne("NeedsToPayID = @id", Nothing, New SqlParameter("@id", ntp.NeedsToPayID)))
        ' Exactly one decline email must be queued for this patient. The patient's unique ID keeps
        ' other tests' emails out of the count.
        Assert.Equal(1, CInt(Sql("SELECT COUNT(*) FROM EmailSmsItems WHERE PatientID = @p0 AND Subject LIKE '%was declined by the bank'", ntp.PatientID)))
    End Sub

    <Fact>
    Public Sub RowsAtMaximumAttemptsOrTriedTooRecentlyAreLeftAlone()
        ' With a maximum of 3 and an interval of 60: atMax has used all 3 attempts, recent was
        ' tried 10 minutes ago (inside the interval), and longAgo was tried 70 minutes ago (beyond
        ' it). Only longAgo should be charged.
        Dim atMax = NewNtp("4111111111111111", 3), recent = NewNtp("4111111111111111", 1, Now.AddMinutes(-10)), longAgo = NewNtp("4111111111111111", 1, Now.AddMinutes(-70))
        _svc.CheckForItemsToProcess(Nothing)
        Assert.Equal({"Pending", "Pending", "Success"}, {Reload(atMax).Status, Reload(recent).Status, Reload(longAgo).Status})
    End Sub

    <Fact>
    Public Sub Memberships_DueOnesBecomeNeedsToPayAndInvalidOnesAreReportedNotCharged()
        ' Records the error log's length now, so the search below looks only at what this pass
        ' writes.
        Dim good = Guid.NewGuid, bad = Guid.NewGuid, log = ZeroTouchPaymentService.ErrorSender.LogFile, length = If(IO.File.Exists(log), New IO.FileInfo(log).Length, 0)
        ' Two patients due today on monthly memberships, with the same card. One has a fee of 30
        ' and the other a fee of 0.
        For Each p In {(good, 30D), (bad, 0D)}
            Sql("INSERT INTO Patients (PatientID, ZTPaymentAccount, MembershipFee, MembershipFrequency, MembershipNextPayDate, OffProgramCreditCardName, OffProgramCreditCardNumber, OffProgramCreditCardExpiryMonth, OffProgramCreditCardExpiryYear) " &
                             "VALUES (@p0, @p1, @p2, 'Monthly', @p3, 'Pat Smith', '4111111111111111', '11', 2099)", p.Item1, Guid.NewGuid, p.Item2, Today)
        Next
        _svc.CheckForItemsToProcess(Nothing)
        Dim ntps = DAL.Models.NeedsToPay.GetList("PatientID IN (@g, @b)", Nothing, New SqlParameter("@g", good), New SqlParameter("@b", bad))
        ' Only the patient with the fee of 30 gets a NeedsToPay, and it is charged in the same
        ' pass. The zero-fee patient gets no row at all.
        Assert.Equal({(good, 30D, "Success")}, ntps.Select(Function(n) (n.PatientID, n.Amount, n.Status)))
        ' After the pass turns a monthly membership into a NeedsToPay, the next pay date moves on
        ' by exactly one month from today.
        Assert.Equal(Today.AddMonths(1), CDate(Sql("SELECT MembershipNextPayDate FROM Patients WHERE PatientID = @p0", good)))
        ' The zero-fee membership is reported in the error log under its patient ID, with the
        ' reason on the next line.
        Assert.Contains($"PatientID: {bad}{Environment.NewLine}Membership fee is 0", IO.File.ReadAllText(log).Substring(CInt(length)))
    End Sub

    <Fact>
    Public Sub AWriteThatFailsAfterTheChargeIsKeptInItsTable()
        ' Payments.CreditCardName holds 50 characters: the payment row can't be written.
        Dim ntp = NewNtp("4111111111111111", holder:=New String("X"c, 60))
        _svc.CheckForItemsToProcess(Nothing)
        ' The bank charge went through, so the row is Success even though its payment row could
        ' not be written.
        Assert.Equal("Success", Reload(ntp).Status)
        ' The rejected write is held as exactly one row, with this NeedsToPayID, in the Payment
        ' table of DsDbUpdationFailed.
        Assert.Single(ZeroTouchPaymentService.DsDbUpdationFailed.Tables("Payment").Rows.Cast(Of DataRow).Where(Function(r) ntp.NeedsToPayID.Equals(r("NeedsToPayID"))))
    End Sub

    <Fact>
    Public Sub ACardExpiringWithinTheNoticeIsWarnedOfOnce()
        Dim ntp = NewNtp("4111111111111111")
        ' The row is due in a week and the card expires this month, which falls within the notice,
        ' so the pass should send a warning.
        ntp.PaymentDate = Today.AddDays(7) : ntp.CCExpiryMonth = Today.Month.ToString() : ntp.CCExpiryYear = Today.Year.ToString()
        ntp.Save()
        _svc.CheckForItemsToProcess(Nothing)
        ' The second pass must not warn again. ExpiryWarningSent on the row keeps the email count
        ' at 1.
        _svc.CheckForItemsToProcess(Nothing)
        Assert.True(Reload(ntp).ExpiryWarningSent)
        Assert.Equal(1, CInt(Sql("SELECT COUNT(*) FROM EmailSmsItems WHERE PatientID = @p0 AND Subject LIKE '%expiring soon'", ntp.PatientID)))
    End Sub

    <Fact>
    Public Sub ACallWhileAPassRunsReturnsAtOnce()
        Dim ntp = NewNtp("4111111111111111")
        ' Holding PassLock on this thread makes it look to the service as if a pass were already
        ' running.
        SyncLock ZeroTouchPaymentService.ZTPService.PassLock
            ' A thread of its own: a task's Wait may run it inline on this thread, which holds the lock.
            Dim other As New Threading.Thread(Sub() _svc.CheckForItemsToProcess(Nothing))
            ' Join only returns once the other thread's call has ended. The row still being
            ' Pending shows that the call returned without waiting for the lock and without
            ' charging.
            other.Start() : other.Join()
            Assert.Equal("Pending", Reload(ntp).Status)
        End SyncLock
        ' Once the lock has been released, a pass runs normally and charges the row.
        _svc.CheckForItemsToProcess(Nothing)
        Assert.Equal("Success", Reload(ntp).Status)
    End Sub
End Class

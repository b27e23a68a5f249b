''' <summary>
''' The payment pass: due memberships become NeedsToPay rows; each NeedsToPay that is due, unpaid, below
''' ZTMaximumAttempts and not tried within ZTRetryInverval minutes is charged with its card; cards that
''' expire within ZTCCExpiryNotification days are warned of once. A write that fails after a charge is
''' kept in its DsDbUpdationFailed table and the file log.
''' </summary>
Friend Module ZtPayments
    ''' <summary>
    ''' The pass runs in a fixed order. Memberships that fell due become NeedsToPay rows first, so
    ''' the query below already sees them. Then each due row is charged, and expiry warnings go out
    ''' last.
    ''' </summary>
    Friend Sub ProcessDuePayments()
        AddDueMemberships()
        ' A row is picked when its PaymentDate has come and it is not "Success" (a null Status
        ' counts as unpaid). It must also have had fewer than ZTMaximumAttempts tries and been
        ' last tried at least ZTRetryInverval minutes ago. Rows come oldest PaymentDate first.
        ' With an interval of 60 and a pass at 10:00, a row tried at 09:30 waits, while one tried
        ' at 08:59 is charged.
        Dim due = DAL.Models.NeedsToPay.GetList("PaymentDate <= @now AND (Status IS NULL OR Status <> @success) AND NoOfAttempts < @max AND (LastAttemptOn IS NULL OR LastAttemptOn <= @retry)", "PaymentDate",
            New SqlParameter("@now", Now), New SqlParameter("@success", "Success"), New SqlParameter("@max", ZTMaximumAttempts), New SqlParameter("@retry", Now.AddMinutes(-ZTRetryInverval)))
        For Each ntp In due
            ' Approved earlier, but the row couldn't be saved: never charge it twice.
            If DsDbUpdationFailed.Tables("NeedToPayApproved").Rows.Cast(Of DataRow).Any(Function(r) ntp.NeedsToPayID.Equals(r("NeedsToPayID"))) Then Continue For
            ' Each row gets its own Try, so one gateway or save failure is logged and reported,
            ' and the rest of the rows are still charged.
            Try
                Charge(ntp)
            Catch ex As Exception
                LogAndReportException("ZtPayments - Charge", ex, {$"NeedsToPayID: {ntp.NeedsToPayID}"})
            End Try
        Next
        ' This runs even when nothing was due, because it queries its own set of rows.
        WarnOfExpiringCards()
    End Sub

    ''' <summary>
    ''' Picks patients that have a membership fee or frequency and whose next pay date is unset or
    ''' has come. ZTPaymentAccount is selected again under the column name BankAccountID.
    ''' </summary>
    Private Sub AddDueMemberships()
        Dim rows = DatabaseUtils.GetDataTable("SELECT *, ZTPaymentAccount AS BankAccountID FROM Patients WHERE (MembershipFee IS NOT NULL OR MembershipFrequency IS NOT NULL) AND (MembershipNextPayDate IS NULL OR MembershipNextPayDate <= @today)",
                                              New SqlParameter("@today", Today))
        For Each dr As DataRow In rows.Rows
            ' Built outside the Try, so the Catch can report m.PatientId. An exception thrown by
            ' this constructor is not caught here and leaves the whole pass.
            Dim m As New Membership(dr, Guid.Empty)
            Try
                ' An invalid membership keeps its next pay date. It is therefore picked and
                ' reported again on every pass until its data changes.
                If Not m.IsValid() Then
                    ErrorSender.SendMessage("ZtPayments - Membership not charged", $"PatientID: {m.PatientId}", m.GetErrors().ToArray())
                    Continue For
                End If
                Dim nextDate As Date
                ' The next date counts from the stored due date, not from today. A patient several
                ' periods behind gains one row per pass until the date passes today. Monthly from
                ' the 31st gives the last day of the next month (28th or 29th in February), and
                ' later months keep that day. An unknown frequency throws into the Catch, with no
                ' row made and no date moved.
                Select Case m.MembershipFrequency
                    Case "Weekly" : nextDate = m.MembershipNextPayDate.AddDays(7)
                    Case "Fortnightly" : nextDate = m.MembershipNextPayDate.AddDays(14)
                    Case "Monthly" : nextDate = m.MembershipNextPayDate.AddMonths(1)
                    Case "Quarterly" : nextDate = m.MembershipNextPayDate.AddMonths(3)
                    Case "Yearly" : nextDate = m.MembershipNextPayDate.AddYears(1)
                    Case Else : Throw New Exception($"Unknown membership frequency {m.MembershipFrequency}")
                End Select
                ' Moved on first, so a failure below skips this payment rather than taking it twice.
                Using cn As New SqlConnection(conSLDBConnectionString),
                      cmd As New SqlCommand("UPDATE Patients SET MembershipNextPayDate = @next WHERE PatientID = @id", cn)
                    cmd.Parameters.AddWithValue("@next", nextDate)
                    cmd.Parameters.AddWithValue("@id", m.PatientId)
                    cn.Open()
                    cmd.ExecuteNonQuery()
                End Using
                ' The row's PaymentDate is the date that fell due, read before the update above.
                ' The card details are copied from the patient's off-program card columns, and
                ' Charge reads them from this row.
                Dim ntp As New DAL.Models.NeedsToPay With {
                    .PatientID = m.PatientId, .ParentID = CleanGuid(dr("ParentID")), .ZTPaymentAccount = m.BankAccountId,
                    .Amount = m.MembershipFee, .PaymentDate = m.MembershipNextPayDate, .Status = "Pending",
                    .CCHolderName = CleanString(dr("OffProgramCreditCardName")), .CCNumber = CleanString(dr("OffProgramCreditCardNumber")),
                    .CCExpiryMonth = CleanString(dr("OffProgramCreditCardExpiryMonth")), .CCExpiryYear = CleanString(dr("OffProgramCreditCardExpiryYear")),
                    .PatientEmail = CleanString(dr("Email")), .PatientMobilePhone = CleanString(dr("MobilePhone"))}
                ntp.Save(True)
            Catch ex As Exception
                LogAndReportException("ZtPayments - AddDueMemberships", ex, {$"PatientID: {m.PatientId}"})
            End Try
        Next
    End Sub

    Private Sub Charge(ntp As DAL.Models.NeedsToPay)
        Dim card = CleanString(ntp.CCNumber).Trim()
        ' A number holding anything but digits, whitespace or hyphens is taken as stored encrypted
        ' and decoded first. "1234 5678-9012" is used as it is.
        If Text.RegularExpressions.Regex.IsMatch(card, "[^\d\s-]") Then card = Encryption.Encryption.TripleDesDecode(card)
        ' A new order number (32 hex digits, no hyphens) is made for each attempt. A retry of the
        ' same row therefore reaches the gateway as a new order.
        Dim provider As New PaymentProviders.PayWayProvider With {
            .Amount = ntp.Amount, .OrderNumber = Guid.NewGuid().ToString("N"), .CustReference = ntp.PatientID.ToString(),
            .CardHolderName = ntp.CCHolderName, .CardNumber = card, .ExpiryMonth = ntp.CCExpiryMonth, .ExpiryYear = ntp.CCExpiryYear}
        ' Environment variables in the parameters setting, such as %ProgramData%, are expanded
        ' before the provider reads it.
        provider.Initialise(Environment.ExpandEnvironmentVariables(ConfigurationManager.AppSettings("PayWayParameters")), ConfigurationManager.AppSettings("PayWayCredentials"))
        Dim res = provider.ProcessPayment()
        ' The provider's log text is written for every result, approved or not.
        WriteToFileLog("ZtPayments - Charge", {provider.GenerateLogText()})

        Dim approved = res.Result = PaymentProviders.GatewayResponse.Results.Approved
        With ntp
            ' The attempt is counted and stamped whatever the result. These two values feed the
            ' attempt-limit and retry-interval filters of the next pass.
            .NoOfAttempts += 1
            .LastAttemptOn = Now
            ' Only an approved charge is stored as "Success". Any other result stores its enum
            ' name, which keeps the row eligible for retries.
            .Status = If(approved, "Success", res.Result.ToString())
            .DetailedStatus = $"{res.ResponseCode} {res.ResponseText}"
            .ReceiptNumber = res.ReceiptNumber
            .TransactionDate = res.TransactionDate
            .SettlementDate = res.SettlementDate
        End With
        ' When the row cannot be saved, its new values are kept in memory. An approved charge goes
        ' to NeedToPayApproved, which ProcessDuePayments checks so the still-unpaid stored row is
        ' not charged again; other results go to NeedToPayErrored. Both also go to NeedToPay.
        If Not ntp.Save(False) Then
            If approved Then
                Keep("NeedToPayApproved", ntp.NeedsToPayID, res.ReceiptNumber, res.TransactionDate, res.SettlementDate, ntp.DetailedStatus, ntp.Status)
            Else
                Keep("NeedToPayErrored", ntp.NeedsToPayID, res.ReceiptNumber, res.TransactionDate, ntp.DetailedStatus, ntp.Status)
            End If
            Keep("NeedToPay", ntp.NeedsToPayID, ntp.NoOfAttempts, ntp.Status, ntp.LastAttemptOn)
        End If

        ' The payment is recorded after an approval even if the row's save failed. A Declined
        ' result sends the declined e-mail, and every other non-approved result sends the
        ' invalid-card one.
        If approved Then
            RecordPayment(ntp, res)
        ElseIf res.Result = PaymentProviders.GatewayResponse.Results.Declined Then
            ZTEmail.SendMessages(ntp, "", ZtEmailType.CcDeclined, res.ResponseText)
        Else
            ZTEmail.SendMessages(ntp, res.ResponseText, ZtEmailType.CcInvalidCard)
        End If
    End Sub

    Private Sub RecordPayment(ntp As DAL.Models.NeedsToPay, res As PaymentProviders.GatewayResponse)
        ' The payment takes the row's full amount and its card number as stored. CardExpiry gives
        ' Date.MinValue when the row's expiry is not a month and year.
        Dim pay As New DAL.Models.Payment With {
            .PaymentID = Guid.NewGuid(), .ParentID = ntp.ParentID, .Date = Now, .Amount = ntp.Amount,
            .PaymentMethodID = DAL.PaymentMethod.GetOneByMethodName(DAL.PaymentMethod.Methods.CreditCard).PaymentMethodID,
            .BankAccountID = ntp.ZTPaymentAccount, .NeedsToPayID = ntp.NeedsToPayID, .CreditCardName = ntp.CCHolderName,
            .CreditCardExpiry = CardExpiry(ntp), .CreditCardNumber = ntp.CCNumber, .ReceiptNumber = res.ReceiptNumber,
            .ZTMachineName = Environment.MachineName}
        If Not pay.Save(False) Then
            Keep("Payment", pay.PaymentID, ntp.NeedsToPayID, pay.ParentID, pay.Date, pay.Amount, pay.PaymentMethodID,
                 pay.CreditCardName, pay.CreditCardExpiry, pay.CreditCardNumber, Nothing, pay.BankAccountID)
        End If
        ' Each ledger tied to this NeedsToPay is settled, oldest LedgerDate first. The junction
        ' takes what was still owed, and PaidAmount is raised to Total: Total 100 and PaidAmount
        ' 30 gives a junction of 70 and PaidAmount 100.
        For Each l In DAL.Models.Ledger.GetList("NeedsToPayID = @id", "LedgerDate", New SqlParameter("@id", ntp.NeedsToPayID))
            Dim owed = l.Total - l.PaidAmount
            Dim lpj As New DAL.Models.LedgerPaymentJunction With {
                .LedgerID = l.LedgerID, .PaymentID = pay.PaymentID, .PaidAmount = owed,
                .PaymentNo = DAL.Models.SystemSettings.GetNextPaymentNo(DAL.Models.SystemSettings.PaymentPrefixes.Payment)}
            If Not lpj.Save(False) Then Keep("LedgerPaymentJunctions", l.LedgerID, pay.PaymentID, Nothing, lpj.PaymentNo, owed, ntp.NeedsToPayID)
            l.PaidAmount += owed
            l.Paid = True
            If Not l.Save(False) Then Keep("Ledger", pay.PaymentID, ntp.NeedsToPayID)
        Next
    End Sub

    Private Sub Keep(table As String, ParamArray values() As Object)
        ' Values are added by position, so their count and order must match the named table's
        ' columns. Too many values, or a table name missing from DsDbUpdationFailed, throws.
        Dim row = DsDbUpdationFailed.Tables(table).Rows.Add(values)
        WriteToFileLog("ZtPayments - database update failed", {table, ErrorReporter.ErrorReporter.DataRowToString(row)})
    End Sub

    Private Sub WarnOfExpiringCards()
        ' Every unpaid row under the attempt limit that has not been warned is looked at, whatever
        ' its PaymentDate.
        For Each ntp In DAL.Models.NeedsToPay.GetList("(Status IS NULL OR Status <> @success) AND NoOfAttempts < @max AND ExpiryWarningSent = @sent", Nothing,
                New SqlParameter("@success", "Success"), New SqlParameter("@max", ZTMaximumAttempts), New SqlParameter("@sent", False))
            Dim expiry = CardExpiry(ntp)
            ' An unreadable expiry is skipped. Any card ending on or before today plus
            ' ZTCCExpiryNotification days is warned, including cards already expired. With 30
            ' days, a card ending 31 days from today waits for a later pass.
            If expiry = Date.MinValue OrElse expiry > Today.AddDays(ZTCCExpiryNotification) Then Continue For
            ZTEmail.SendMessages(ntp, "", ZtEmailType.CcExpiryWarning)
            ' The flag is saved so each row is warned once only. It is set only after the e-mail
            ' call returns.
            ntp.ExpiryWarningSent = True
            ntp.Save(True)
        Next
    End Sub

    ''' <summary>The last day the card is good for, or Date.MinValue when its expiry isn't a month and year.</summary>
    Private Function CardExpiry(ntp As DAL.Models.NeedsToPay) As Date
        Dim month = CleanNumberInteger(ntp.CCExpiryMonth), year = CleanNumberInteger(ntp.CCExpiryYear)
        If month < 1 OrElse month > 12 OrElse year < 1 Then Return Date.MinValue
        ' A two-digit year gets 2000 added. The result is then moved to the last day of that
        ' month, so month 2 of a leap year ends on the 29th.
        If year < 100 Then year += 2000
        Return New Date(year, month, 1).AddMonths(1).AddDays(-1)
    End Function
End Module

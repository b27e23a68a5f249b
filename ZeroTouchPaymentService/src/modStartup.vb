' Sets up the service's startup work: a shared in-memory DataSet with typed tables, and a run of
' database schema and data updates. The create methods each add one named table to
' DsDbUpdationFailed; nothing in this module adds rows to them. ApplyDbUpdates runs its steps in a
' fixed order and isolates each one, so a failing step is reported and the next still runs. Schema
' steps go through CreateTable and AddColumn, which send existence-guarded T-SQL. The data repairs
' select only rows still in the broken shape, so a repeat run at a later start finds those rows
' already changed.
Imports DAL
Imports DAL.Models
Imports EmailSms
Imports ErrorReporter

Public Module modStartup

#Region "Generation of Tables to be used for logging any failed updates to database"


    ''' <summary>
    ''' Module-level DataSet shared by the create methods below; each method adds one table by name,
    ''' so each may add its table only once per DataSet.
    ''' </summary>
    Public DsDbUpdationFailed As New DataSet

    ''' <summary>
    ''' Adds a "Payment" table to the shared DataSet with Guid, DateTime, Decimal and String
    ''' columns; card fields are stored as strings.
    ''' </summary>
    Public Sub createPaymentTable()
        Try

            ' A second call finds the name already present, so Tables.Add throws; that exception
            ' does not match the filter in the catch below and is swallowed, leaving the first
            ' table as it was.
            DsDbUpdationFailed.Tables.Add("Payment")
            DsDbUpdationFailed.Tables("Payment").Columns.Add("PaymentID", Type.GetType("System.Guid"))
            DsDbUpdationFailed.Tables("Payment").Columns.Add("NeedsToPayID", Type.GetType("System.Guid"))
            DsDbUpdationFailed.Tables("Payment").Columns.Add("ParentID", Type.GetType("System.Guid"))
            DsDbUpdationFailed.Tables("Payment").Columns.Add("Date", Type.GetType("System.DateTime"))
            DsDbUpdationFailed.Tables("Payment").Columns.Add("Amount", Type.GetType("System.Decimal"))
            DsDbUpdationFailed.Tables("Payment").Columns.Add("PaymentMethodID", Type.GetType("System.Guid"))
            DsDbUpdationFailed.Tables("Payment").Columns.Add("CreditCardName", Type.GetType("System.String"))
            DsDbUpdationFailed.Tables("Payment").Columns.Add("CreditCardExpiry", Type.GetType("System.DateTime"))
            DsDbUpdationFailed.Tables("Payment").Columns.Add("CreditCardNumber", Type.GetType("System.String"))
            DsDbUpdationFailed.Tables("Payment").Columns.Add("CreditCardCVN", Type.GetType("System.String"))
            DsDbUpdationFailed.Tables("Payment").Columns.Add("BankAccountID", Type.GetType("System.Guid"))

        Catch ex As Exception
            Dim err = ex.ToString()
            ' Only exceptions whose text mentions the given error code, a SqlClient exception or a
            ' timeout are rethrown; every other failure is dropped silently. The same filter is
            ' repeated in each create method.
            If err.Contains("ErrorCode=-2146232060") OrElse
                err.Contains("System.Data.SqlClient.SqlException") _
                OrElse err.Contains("System.InvalidOperationException: Timeout expired") Then
                Throw ex
            End If

        End Try
    End Sub

    ''' <summary>
    ''' Junction table keyed by LedgerID and PaymentID; ProviderID is the only Int32 column and
    ''' PaymentNo is kept as a string.
    ''' </summary>
    Public Sub createLedgerPaymentJunctionTable()
        Try

            DsDbUpdationFailed.Tables.Add("LedgerPaymentJunctions")
            DsDbUpdationFailed.Tables("LedgerPaymentJunctions").Columns.Add("LedgerID", Type.GetType("System.Guid"))
            DsDbUpdationFailed.Tables("LedgerPaymentJunctions").Columns.Add("PaymentID", Type.GetType("System.Guid"))
            DsDbUpdationFailed.Tables("LedgerPaymentJunctions").Columns.Add("ProviderID", Type.GetType("System.Int32"))
            DsDbUpdationFailed.Tables("LedgerPaymentJunctions").Columns.Add("PaymentNo", Type.GetType("System.String"))
            DsDbUpdationFailed.Tables("LedgerPaymentJunctions").Columns.Add("PaidAmount", Type.GetType("System.Decimal"))
            DsDbUpdationFailed.Tables("LedgerPaymentJunctions").Columns.Add("NeedstoPayID", Type.GetType("System.Guid"))

        Catch ex As Exception
            Dim err = ex.ToString()
            If err.Contains("ErrorCode=-2146232060") OrElse
                err.Contains("System.Data.SqlClient.SqlException") _
                OrElse err.Contains("System.InvalidOperationException: Timeout expired") Then
                Throw ex
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Smallest of the tables: it pairs a PaymentID with a NeedstoPayID and nothing else.
    ''' </summary>
    Public Sub createLedgerTable()
        Try

            DsDbUpdationFailed.Tables.Add("Ledger")
            DsDbUpdationFailed.Tables("Ledger").Columns.Add("PaymentID", Type.GetType("System.Guid"))
            DsDbUpdationFailed.Tables("Ledger").Columns.Add("NeedstoPayID", Type.GetType("System.Guid"))

        Catch ex As Exception
            Dim err = ex.ToString()
            If err.Contains("ErrorCode=-2146232060") OrElse
                err.Contains("System.Data.SqlClient.SqlException") _
                OrElse err.Contains("System.InvalidOperationException: Timeout expired") Then
                Throw ex
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Status table for one outcome group; unlike the errored table it also has a SettlementDate
    ''' column.
    ''' </summary>
    Public Sub NeedsToPayTableForApprovedDeclined()
        Try

            DsDbUpdationFailed.Tables.Add("NeedToPayApproved")
            DsDbUpdationFailed.Tables("NeedToPayApproved").Columns.Add("NeedsToPayID", Type.GetType("System.Guid"))
            DsDbUpdationFailed.Tables("NeedToPayApproved").Columns.Add("ReceiptNumber", Type.GetType("System.String"))
            DsDbUpdationFailed.Tables("NeedToPayApproved").Columns.Add("TransactionDate", Type.GetType("System.DateTime"))
            DsDbUpdationFailed.Tables("NeedToPayApproved").Columns.Add("SettlementDate", Type.GetType("System.DateTime"))
            DsDbUpdationFailed.Tables("NeedToPayApproved").Columns.Add("DetailedStatus", Type.GetType("System.String"))
            DsDbUpdationFailed.Tables("NeedToPayApproved").Columns.Add("Status", Type.GetType("System.String"))

        Catch ex As Exception
            Dim err = ex.ToString()
            If err.Contains("ErrorCode=-2146232060") OrElse
                err.Contains("System.Data.SqlClient.SqlException") _
                OrElse err.Contains("System.InvalidOperationException: Timeout expired") Then
                Throw ex
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Same layout as the approved table minus SettlementDate, under its own table name so both can
    ''' live in the one DataSet.
    ''' </summary>
    Public Sub NeedsToPayTableForErroredRejected()
        Try

            DsDbUpdationFailed.Tables.Add("NeedToPayErrored")
            DsDbUpdationFailed.Tables("NeedToPayErrored").Columns.Add("NeedsToPayID", Type.GetType("System.Guid"))
            DsDbUpdationFailed.Tables("NeedToPayErrored").Columns.Add("ReceiptNumber", Type.GetType("System.String"))
            DsDbUpdationFailed.Tables("NeedToPayErrored").Columns.Add("TransactionDate", Type.GetType("System.DateTime"))
            DsDbUpdationFailed.Tables("NeedToPayErrored").Columns.Add("DetailedStatus", Type.GetType("System.String"))
            DsDbUpdationFailed.Tables("NeedToPayErrored").Columns.Add("Status", Type.GetType("System.String"))

        Catch ex As Exception
            Dim err = ex.ToString()
            If err.Contains("ErrorCode=-2146232060") OrElse
                err.Contains("System.Data.SqlClient.SqlException") _
                OrElse err.Contains("System.InvalidOperationException: Timeout expired") Then
                Throw ex
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Holds retry bookkeeping per NeedsToPayID: an Int16 attempt count, a status string and the
    ''' last attempt time.
    ''' </summary>
    Public Sub createNeedsToPayTable()
        Try

            DsDbUpdationFailed.Tables.Add("NeedToPay")
            DsDbUpdationFailed.Tables("NeedToPay").Columns.Add("NeedsToPayID", Type.GetType("System.Guid"))
            DsDbUpdationFailed.Tables("NeedToPay").Columns.Add("NoOfAttempts", Type.GetType("System.Int16"))
            DsDbUpdationFailed.Tables("NeedToPay").Columns.Add("Status", Type.GetType("System.String"))
            DsDbUpdationFailed.Tables("NeedToPay").Columns.Add("LastAttemptOn", Type.GetType("System.DateTime"))

        Catch ex As Exception
            Dim err = ex.ToString()
            If err.Contains("ErrorCode=-2146232060") OrElse
                err.Contains("System.Data.SqlClient.SqlException") _
                OrElse err.Contains("System.InvalidOperationException: Timeout expired") Then
                Throw ex
            End If
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Execute code blocks to check the current version of the database
    ''' and to decide whether we need to update.  
    ''' </summary>
    Public Sub ApplyDbUpdates()
        ' Order matters: TransactionalSmtpServer adds the IsSystem column before it queries on it,
        ' and the ledger repairs run after the email and SMTP steps but do not depend on them.
        Dim updates As New List(Of Action)
        updates.Add(AddressOf EmailSendStatusLogging)
        updates.Add(AddressOf EmailSendLogging)
        updates.Add(AddressOf TransactionalSmtpServer)
        updates.Add(AddressOf FixBrokenLedgers20210802a)
        updates.Add(AddressOf FixBrokenLedgers20210802b)
        updates.Add(AddressOf FixBrokenLedgers20210802c)

        ' Each update runs in its own Try, so an exception in one is logged and reported through
        ' ztpEventLog and the remaining updates still run; nothing is rethrown to the caller.
        updates.ForEach(Sub(update)
                            Try
                                update.Invoke()
                            Catch ex As Exception
                                ztpEventLog.LogAndReportException("modStartup - ApplyDbUpdates", ex, Nothing)
                            End Try
                        End Sub)
    End Sub


    ''' <summary>
    ''' Creates EmailSmsItemStates with primary key EmailSmsItemStateID (see CreateTable), then adds
    ''' the columns; every statement is skipped when the table or column already exists.
    ''' </summary>
    Private Sub EmailSendStatusLogging()
        CreateTable("EmailSmsItemStates")
        AddColumn("EmailSmsItemStates", "EmailSmsItemID", "UNIQUEIDENTIFIER", "", False)
        AddColumn("EmailSmsItemStates", "Status", "VARCHAR(50)", "", False)
        AddColumn("EmailSmsItemStates", "StatusDate", "DATETIME", "", False)
        AddColumn("EmailSmsItemStates", "Details", "VARCHAR(500)", "", True)
        AddColumn("EmailSmsItemStates", "UserID", "UNIQUEIDENTIFIER", "", True)

    End Sub

    ''' <summary>
    ''' Creates EmailSmsItems with key EmailSmsItemID; NOT NULL columns other than BatchID are added
    ''' without a default, and only BatchID gets one.
    ''' </summary>
    Private Sub EmailSendLogging()
        CreateTable("EmailSmsItems")
        ' From and To are bracketed because they are reserved words in T-SQL; AddColumn strips the
        ' brackets for its existence check but keeps them in the ALTER TABLE.
        AddColumn("EmailSmsItems", "[From]", "VARCHAR(500)", "", False)
        AddColumn("EmailSmsItems", "[To]", "VARCHAR(500)", "", False)
        AddColumn("EmailSmsItems", "Body", "VARCHAR(500)", "", True)
        AddColumn("EmailSmsItems", "Subject", "VARCHAR(500)", "", True)
        AddColumn("EmailSmsItems", "Attachments", "VARCHAR(500)", "", True)
        AddColumn("EmailSmsItems", "GeneratedBy", "VARCHAR(100)", "", True)
        AddColumn("EmailSmsItems", "DateCreated", "DATETIME", "", False)
        AddColumn("EmailSmsItems", "MessageType", "VARCHAR(50)", "", False)
        AddColumn("EmailSmsItems", "MessageCategory", "VARCHAR(50)", "", False)
        AddColumn("EmailSmsItems", "Status", "VARCHAR(50)", "", False)
        AddColumn("EmailSmsItems", "StatusDate", "DATETIME", "", False)
        AddColumn("EmailSmsItems", "MessageId", "VARCHAR(200)", "", True)
        AddColumn("EmailSmsItems", "UserID", "UNIQUEIDENTIFIER", "", True)
        AddColumn("EmailSmsItems", "PatientID", "UNIQUEIDENTIFIER", "", True)
        AddColumn("EmailSmsItems", "PatientDocumentID", "UNIQUEIDENTIFIER", "", True)
        AddColumn("EmailSmsItems", "BatchID", "UNIQUEIDENTIFIER", "00000000-0000-0000-0000-000000000000", False)
    End Sub

    ''' <summary>
    ''' Adds the SMTP columns, then seeds system SMTP servers and picks the transactional server
    ''' once; the IsSystem check below makes later runs stop after the column steps.
    ''' </summary>
    Private Sub TransactionalSmtpServer()
        AddColumn("SystemSettings", "SmtpServerTransID", "UniqueIdentifier", "00000000-0000-0000-0000-000000000000", False)
        AddColumn("SystemSettings", "SmsSmtpServer", "VARCHAR(50)", "Marketing", False)

        ' "0" is numeric, so AddColumn emits an unquoted default 0 for this bit column.
        AddColumn("SmtpServers", "IsSystem", "Bit", "0", False)

        ' Any saved server with IsSystem = 1, including one from an earlier run, means seeding has
        ' already happened, so the rest is skipped.
        Dim ixmenexTransServer = SmtpServer.GetOne("IsSystem = 1", Nothing)
        If ixmenexTransServer IsNot Nothing Then Exit Sub

        'If not found, create both sets of servers and then set the appropriate one as the default for transactional email
        Dim auServer As New SmtpServer
        With auServer
            .Description = "Ixmenex Transactional Server AU"
            .ServerName = "APSoutheast2"
            .Username = "<SMTP_USERNAME>"
            .Password = "<SMTP_PASSWORD>"
            .IsSystem = True
            ' Save is called right after the fields are set; auServer.SmtpServerID is read later
            ' when choosing the transactional server.
            .Save(True)
        End With

        Dim ieServer As New SmtpServer
        With ieServer
            .Description = "Ixmenex Transactional Server IE"
            .ServerName = "EUWest1"
            .Username = "<SMTP_USERNAME>"
            .Password = "<SMTP_PASSWORD>"
            .IsSystem = True
            .Save(True)
        End With

        ' The marketing server may be Nothing; the check below and NotifyUsOfUnAcceptableServer
        ' both handle that case.
        Dim marketingSmptServer = SmtpServer.GetCurrent(SmtpServer.EmailTypes.Marketing, 10)

        Dim acceptServerNames As New List(Of String) From {"smtp.office365.com", "smtp-relay.gmail.com", "smtp.gmail.com", "awsapps.com"}

        ' AndAlso stops before ServerName is read when no server exists. Matching is on the
        ' lower-cased name, e.g. "SMTP.Office365.com" contains "smtp.office365.com" and is
        ' accepted, while "mail.example.net" matches none and is rejected.
        Dim useCurrentMarketingServer = (marketingSmptServer IsNot Nothing AndAlso acceptServerNames.Any(Function(name) marketingSmptServer.ServerName.ToLower.Contains(name)))

        Dim ss = SystemSettings.GetCachedSystemSettings(10)
        With ss
            ' Accepted marketing server: transactional mail reuses it; otherwise the newly saved
            ' AU server becomes the transactional one. CCEmailandSMS is switched off in the same
            ' save.
            .SmtpServerTransID = If(useCurrentMarketingServer, marketingSmptServer.SmtpServerID, auServer.SmtpServerID)
            .CCEmailandSMS = False
            .Save(True)
        End With

        'Notify us if we're not happy
        If Not useCurrentMarketingServer Then
            ' Reached only when the AU server was chosen, whether because no marketing server
            ' exists or its name matched none of the accepted hosts.
            NotifyUsOfUnAcceptableServer(marketingSmptServer, ss)
        End If

    End Sub

    ''' <summary>
    ''' Send out notifications for systems that are using an unsupported smtp server for transactional emails.
    ''' These servers tend to lead to email delivery issues. In these cases the transactional server is set to an AWS server,
    ''' and the team is notified that this has happened.
    ''' </summary>
    ''' <param name="marketingSmptServer"></param>
    ''' <param name="ss"></param>
    Private Sub NotifyUsOfUnAcceptableServer(marketingSmptServer As SmtpServer, ss As SystemSettings)
        ' Any failure while building or sending the mail is caught and ignored, so this step
        ' cannot make TransactionalSmtpServer fail after settings are saved.
        Try
            Dim mail As New Email With {
            .Subject = $"SMTP Server for {ss.PracticeName} not approved",
            .Body = $"Current marketing smtp server: {If(marketingSmptServer Is Nothing, "None set", marketingSmptServer.ServerName)}",
            .From = Email.FromOptions.Marketing,
            .EmailType = SmtpServer.EmailTypes.Transactional,
            .GeneratedBy = "Startup Notification"
        }
            mail.Send(New Net.Mail.MailAddress("info@vendor.example"), SmtpServer.EmailTypes.Transactional, "NotifyUsOfUnAcceptableServer", Nothing)

        Catch
            'Don't care about these failures. Similar notification will show in logs anyway
        End Try

    End Sub

    ''' <summary>
    ''' Fix broken ledgers caused by Partial payment rejections.  In this case each payment was set to the total amount paid
    ''' The feature was then disabled and we now discover this. For these cases encountered in sentry, we will:
    ''' a) take the total of the ledger and put it in the paid amount column of the ledger.
    ''' b) Negate the ledgerpayment junction paid amount
    ''' c) Negate the payment amount
    ''' 
    ''' NB - Only run if executed before 1 Jan 2022
    ''' 
    ''' </summary>
    Private Sub FixBrokenLedgers20210802a()
        ' Guarded by a fixed cutoff date, so after it passes this repair is a no-op on every
        ' start.
        If Now() > New Date(2022, 1, 1) Then Exit Sub
        ' Picks payments linked to ledgers that have a positive total, are unpaid, have zero fee
        ' and a NeedsToPay, and have exactly one junction row.
        Dim payments = Payment.GetList("paymentid in (select paymentid from LedgerPaymentJunction where ledgerid in (select ledgerid from ledgers where total > 0 and paid = 0 and fee = 0 and needstopayid is not null and (select count(*) from LedgerPaymentJunction where LedgerID=Ledgers.LedgerID) = 1))", Nothing)
        payments.ForEach(Sub(brokenPayment)
                             ' Junctions for the payment are ordered by PaymentNo, a string, so
                             ' ordering is textual; this decides which junction counts as first
                             ' and last in Case 2.
                             Dim lpjs = LedgerPaymentJunction.GetList($"PaymentID = '{brokenPayment.PaymentID}'", Nothing).OrderBy(Function(lpj) lpj.PaymentNo).ToList
                             ' Only payments with one or two junctions are repaired; any other
                             ' count is left untouched.
                             Select Case lpjs.Count
                                 Case 1
                                     Dim lpj = lpjs(0)
                                     'For this patient, there is one LPJ and the payment amount is -ve
                                     'So, we :
                                     'Set ledger paidamount to total amount and called total to 0
                                     'Join paid amount on lpj to 0 - set to -ve
                                     'Join payment from lpj as well - set to -ve
                                     If brokenPayment.Amount < 0 And lpj.PaidAmount < 0 Then
                                         ' Only reached when both the payment and its junction are
                                         ' negative, e.g. ledger Total 50, junction -50, payment
                                         ' -50 becomes ledger PaidAmount 50, Total 0, Paid True,
                                         ' junction 50 and payment 50. Positive values afterwards
                                         ' stop a second run from flipping them back.
                                         Dim brokenLedger = Ledger.GetOneById(lpj.LedgerID)
                                         With brokenLedger
                                             .PaidAmount = .Total
                                             .Total = 0
                                             .Paid = True
                                             .Save(True)
                                         End With
                                         lpj.PaidAmount = -lpj.PaidAmount : lpj.Save(True)
                                         brokenPayment.Amount = -brokenPayment.Amount : brokenPayment.Save(True)
                                     End If
                                 Case 2                                     'For this patient there are two LPJs and the payment amount is +ve
                                     'So, we :
                                     'Delete the second lpj and its ledger
                                     'Negate the paid amount on the first lpj
                                     'Set its ledger paidamount to total amount and total to 0
                                     Dim lpj1 = lpjs.First()
                                     ' With two junctions, lpj1 has the lower PaymentNo and is
                                     ' kept; lpj2 and its ledger are removed.
                                     Dim lpj2 = lpjs.Last()
                                     Dim ledger2 = Ledger.GetOneById(lpj2.LedgerID)
                                     ' Both ledgers are loaded before any delete so ledger2 is
                                     ' still readable when its junction goes.
                                     Dim ledger1 = Ledger.GetOneById(lpj1.LedgerID)
                                     ' The junction is deleted before its ledger, so no junction
                                     ' row is left pointing at a deleted ledger.
                                     lpj2.Delete()
                                     ledger2.Delete()
                                     ' Only the kept junction's sign is flipped and its ledger
                                     ' settled; the payment amount itself is not changed in this
                                     ' case.
                                     lpj1.PaidAmount = -lpj1.PaidAmount : lpj1.Save(True)
                                     ledger1.PaidAmount = ledger1.Total
                                     ledger1.Total = 0
                                     ledger1.Paid = True
                                     ledger1.Save(True)
                             End Select
                         End Sub)

    End Sub


    ''' <summary>
    ''' Fix broken ledgers caused by payment override bug. In this case the ledger amount is set to the payment On the NTP record ammendment
    ''' The ledger total amount should be set to 0, with all funds being allocated to the paid amount column.
    ''' These are the cases found:
    ''' Select * from ledgers where Fee = 0 and PaidAmount > 0 and total > 0 
    ''' and  productid='FD0D5D86-2CFB-416A-AE5D-24DDEFC75C1F'
    ''' and not ledgerid in (select ledgerid from LedgerPaymentJunction where PaidAmount <> 0)
    ''' </summary>
    Private Sub FixBrokenLedgers20210802b()
        ' Restricts the repair to ledgers of the system direct-debit product.
        Dim directDebitProductId = DAL.Models.Product.GetSystemProduct(Product.SystemProducts.PatientDirectDebit).ProductID
        ' Selects direct-debit ledgers with zero fee and both a positive total and a positive paid
        ' amount; setting Total to 0 below removes a ledger from this set on later runs.
        Dim ledgers = DAL.Models.Ledger.GetList($"fee = 0 and paidamount > 0 and total > 0 and productid = '{directDebitProductId}'", Nothing)
        ledgers.ForEach(Sub(l)
                            Dim lpjs = LedgerPaymentJunction.GetList($"LedgerID = '{l.LedgerID}'", Nothing)
                            ' Only ledgers with exactly one junction are repaired.
                            Select Case lpjs.Count
                                Case 1
                                    'ledger paidamount = that of lpj.paidamount
                                    'ledger total = 0
                                    With l
                                        ' PaidAmount on the ledger is left as is and becomes the
                                        ' value copied down to the junction and the payment.
                                        .Total = 0
                                        .Paid = True
                                        .Save(True)
                                    End With
                                    Dim lpj = lpjs(0)
                                    With lpj
                                        ' Values flow ledger to junction to payment in that order,
                                        ' so all three end equal; e.g. ledger PaidAmount 80, Total
                                        ' 80 ends with Total 0, junction 80 and payment 80.
                                        .PaidAmount = l.PaidAmount
                                        .Save(True)
                                    End With
                                    Dim lpjPayment = Payment.GetOneById(lpj.PaymentID)
                                    'Amount = lpj.paidamount
                                    With lpjPayment
                                        ' Reads lpj.PaidAmount after it was set from the ledger
                                        ' above, so moving this before that step would copy the
                                        ' old junction value.
                                        .Amount = lpj.PaidAmount
                                        .Save(True)
                                    End With
                            End Select
                        End Sub)
    End Sub


    ''Ledgers marked as paid with no paid amount, while the parent NTP was successful and the payment matched the NTP amount.
    ''We fix this by setting the Lpj.PaidAmount and the Ledger.PaidAmount to the NTP amount.
    ''Only ledgers dated after 15 July 2021 are checked.
    Private Sub FixBrokenLedgers20210802c()

        ' Finds ledgers marked paid with zero fee, billed, total and paid amount, whose NeedsToPay
        ' status is 'Success' and whose LedgerDate is after a fixed date.
        Dim ledgers = DAL.Models.Ledger.GetList(
                               "fee = 0 and billed = 0 and total = 0 and paidamount = 0 and paid = 1 " &
                               " and (select status from needstopay where needstopayid = ledgers.needstopayid) = 'Success'" &
                               " and LedgerDate > '2021-07-15'", Nothing)
        ledgers.ForEach(Sub(l)
                            Dim lpjs = LedgerPaymentJunction.GetList($"LedgerID = '{l.LedgerID}'", Nothing)
                            ' Only ledgers with a single junction are touched.
                            Select Case lpjs.Count
                                Case 1
                                    Dim ntp As NeedsToPay = NeedsToPay.GetOneById(l.NeedsToPayID)
                                    Dim lpj = lpjs(0)
                                    Dim p As Payment = Payment.GetOneById(lpj.PaymentID)
                                    ' Copies the NeedsToPay amount only when the payment matches
                                    ' it exactly, e.g. NTP 120 and payment 120 sets junction and
                                    ' ledger PaidAmount to 120, while a payment of 100 leaves both
                                    ' at 0. A non-zero PaidAmount keeps the ledger out of the next
                                    ' run's selection.
                                    If (p.Amount = ntp.Amount) Then
                                        lpj.PaidAmount = ntp.Amount : lpj.Save(True)
                                        l.PaidAmount = ntp.Amount : l.Save(True)
                                    End If
                            End Select
                        End Sub)
    End Sub


#Region "Helper Methods"
    ''' <summary>
    ''' Builds the key column name from the table name: one trailing "s" is dropped and "ID" is
    ''' appended, so "EmailSmsItems" gives EmailSmsItemID and "EmailSmsItemStates" gives
    ''' EmailSmsItemStateID.
    ''' </summary>
    Private Sub CreateTable(tableName As String)

        Dim colName As String = tableName

        ' Reads the last character, so an empty table name makes Substring throw; only a lowercase
        ' "s" is removed, and only one.
        If colName.Substring(colName.Length - 1, 1) = "s" Then
            colName = colName.Substring(0, colName.Length - 1)
        End If

        colName = colName & "ID"

        Dim rtn As New System.Text.StringBuilder
        ' The CREATE runs only when information_schema has no table of that name, so an existing
        ' table is never altered or recreated here.
        rtn.AppendFormat("if not Exists(SELECT * FROM information_schema.tables where TABLE_NAME = '{0}') BEGIN ", tableName)
        ' The new table starts with just the uniqueidentifier primary key; all other columns come
        ' from AddColumn calls.
        rtn.AppendFormat("CREATE TABLE {0} ([{1}] UniqueIdentifier PRIMARY KEY NOT NULL) ", tableName, colName)
        rtn.Append("END")

        DatabaseUtils.ExecuteNonQuery(rtn.ToString, 30, False)

    End Sub

    ''' <summary>
    ''' Adds one column only if sys.columns has no column of that name on the table, optionally with
    ''' a default, and NOT NULL unless allowNull is True.
    ''' </summary>
    Private Sub AddColumn(tableName As String, columnName As String, sqlType As String, Optional defaultValue As String = "", Optional allowNull As Boolean = False)

        Dim rtn As New System.Text.StringBuilder
        ' Brackets are removed from the name for the lookup, since sys.columns stores "From"
        ' rather than "[From]"; the bracketed form is still used in the ALTER.
        rtn.AppendFormat("if not Exists(select * from sys.columns where Name = N'{0}' and Object_ID = Object_ID(N'{1}')) ", columnName.Replace("[", "").Replace("]", ""), tableName)
        rtn.AppendFormat("BEGIN ALTER TABLE {0} ADD {1} {2} ", tableName, columnName, sqlType)
        Dim defaultValueQuote As String = "'"
        ' Numeric defaults and getdate() are emitted bare; everything else is wrapped in single
        ' quotes, e.g. "Marketing" becomes default 'Marketing' and "0" becomes default 0.
        If IsNumeric(defaultValue) Then defaultValueQuote = ""
        If defaultValue.ToLower = "getdate()" Then defaultValueQuote = ""
        ' An empty defaultValue adds no DEFAULT clause at all.
        If defaultValue <> "" Then rtn.AppendFormat("default {1}{0}{1} ", defaultValue, defaultValueQuote)
        ' With allowNull False the column is declared NOT NULL after any default clause.
        If Not allowNull Then rtn.Append("not null ")
        rtn.Append("END")

        DatabaseUtils.ExecuteNonQuery(rtn.ToString, 30, False)
    End Sub

#End Region

End Module

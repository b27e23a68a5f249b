' Builds a patient's account balance for one care program out of its ledger lines. The
' two-argument constructor rebuilds a scratch table of per-ledger totals through
' GetDataTableWithLineBalances. It then queries that table joined to Ledgers and turns each row
' into a child Balance with the DataRow constructor. After that it fills each child's
' RunningBalance in date order and rolls the child amounts up into the parent, so SubItems must be
' filled before either step runs.
Imports DAL
Imports DAL.Clean

Public Class Balance

    Public Property PatientId As Guid
    Public Property PcpId As Guid
    Public Property LedgerDate As Date
    Public Property ProductType As String
    Public Property Paid As Decimal
    Public Property PaidByPpc As Decimal
    Public Property Billed As Decimal
    Private Shared _lineBalancesTableName As String = "TempLineBalances"
    Public Property NetBalance As Decimal
    Public Property UnPaidPayments As Decimal
    Public Property PpCreditAvailable As Decimal
    Public Property Payable As Decimal
    Public Property RunningBalance As Decimal
    Public Property SubItems As List(Of Balance)
    Public Sub New(patientId As Guid, pcpId As Guid, dr As DataRow)
        Me.PatientId = patientId
        Me.PcpId = pcpId
        ' The bounds match the SQL Server datetime range.
        Me.LedgerDate = CleanDate(dr("LedgerDate"), #1/1/1753#, #12/31/9999#)
        Me.ProductType = CleanString(dr("ProductType"), "")
        Me.Paid = CleanNumber(dr("PaidAmount"))
        Me.Billed = CleanNumber(dr("Total"))
        Me.UnPaidPayments = CleanNumber(dr("UnPaidPayments"))
        Me.PaidByPpc = CleanNumber(dr("PaidAmountPpc"))
        Me.NetBalance = Me.Paid - Me.Billed
        ' A payment row is owed its unapplied remainder. Any other row owes what cash and pre-paid
        ' credit leave, floored at zero: billed 100, paid 30 and PPC 80 gives max(0, -10) = 0.
        Me.Payable = If(Me.ProductType = "Payment", Me.UnPaidPayments, Math.Max(0, Me.Billed - Me.Paid - Me.PaidByPpc))
    End Sub

    Public Sub New(patientId As Guid, pcpId As Guid)
        Me.PatientId = patientId
        Me.PcpId = pcpId
        ' The scratch table sets total to 0 for payment rows. So UnPaidPayments is the full ledger
        ' total for payments and 0 for other rows. The LineBalances name is rewritten to the
        ' scratch table before the query runs.
        Dim sql = $"SELECT l.Total - lb.Total as UnPaidPayments, l.LedgerDate, lb.* FROM Ledgers l INNER JOIN LineBalances lb on l.LedgerID = lb.LedgerID WHERE l.PatientID='{patientId}' AND l.PatientsCareProgramID='{pcpId}' ORDER BY l.LedgerDate ASC"
        Dim dt = GetDataTableWithLineBalances(sql)
        Me.SubItems = dt.Rows.Cast(Of DataRow).Select(Function(dr) New Balance(patientId, pcpId, dr)).ToList()
        SetRunningBalance()
        UpdateFromSubItems()
    End Sub

    Private Sub SetRunningBalance()
        Dim total As Decimal = 0
        ' The total accumulates NetBalance in date order, so nets of -50 and +20 give running
        ' balances of -50 and -30.
        Me.SubItems.OrderBy(Function(si) si.LedgerDate).ToList.ForEach(
            Sub(si)
                total += si.NetBalance
                si.RunningBalance = total
            End Sub)
    End Sub

    Private Sub UpdateFromSubItems()
        Me.Paid = Me.SubItems.Sum(Function(b) b.Paid)
        Me.Billed = Me.SubItems.Sum(Function(b) b.Billed)
        Me.UnPaidPayments = Me.SubItems.Sum(Function(b) b.UnPaidPayments)
        Me.PaidByPpc = Me.SubItems.Sum(Function(b) b.PaidByPpc)
        Me.Payable = Me.SubItems.Sum(Function(b) b.Payable)
        ' This sums only what non-payment rows still owe.
        Dim NotPayable = Me.SubItems.Where(Function(b) b.ProductType <> "Payment").Sum(Function(b) b.Payable)
        Me.NetBalance = Me.Paid - Me.Billed
        ' Net -20 with 15 still owed gives max(0, -5) = 0.
        Me.PpCreditAvailable = Math.Max(0, Me.NetBalance + NotPayable)
    End Sub

    Public Shared Function GetDataTableWithLineBalances(sql As String) As DataTable
        ' The old table is dropped first because SELECT INTO fails if the target table already
        ' exists.
        Dim dropTableSql = $"IF OBJECT_ID(N'dbo.{_lineBalancesTableName}', N'U') IS NOT NULL DROP TABLE [dbo].{_lineBalancesTableName}"
        ' Payments are summed separately into non-pre-paid (t) and pre-paid credit (t2). Payment
        ' products contribute 0 to total.
        Dim selectIntoSql = $"select
	l.ledgerId, l.patientid, l.PatientsCareProgramID, l.LedgerDate,
	(case products.ProductType when 'payment' then 0 else l.total end) as total,
	products.ProductType,
	COALESCE(t.paidAmount, 0) as paidAmount,
	COALESCE(t2.paidAmount, 0) as paidAmountPpc,
	COALESCE(t.paidAmount, 0) - (case products.ProductType when 'payment' then 0 else l.total end) as lineBalance
into {_lineBalancesTableName}
from ledgers l
inner join products on products.productid = l.ProductID
left join (
	select ledgerID, sum(paidamount) as paidAmount from LedgerPaymentJunction lpj 
	left join Payments pay on pay.PaymentID = lpj.PaymentID
	left join PaymentMethods pm on pm.PaymentMethodID = pay.PaymentMethodID
	where pm.Method <> 'Pre-Paid Credit'
	group by LedgerID
) t on l.ledgerid = t.ledgerid
left join (
	select ledgerID, sum(paidamount) as paidAmount from LedgerPaymentJunction lpj 
	left join Payments pay on pay.PaymentID = lpj.PaymentID
	left join PaymentMethods pm on pm.PaymentMethodID = pay.PaymentMethodID
	where pm.Method = 'Pre-Paid Credit'
	group by LedgerID
) t2 on l.ledgerid = t2.ledgerid"

        ' Every occurrence of the substring is replaced, not just table references.
        sql = sql.Replace("LineBalances", _lineBalancesTableName)

        Using connection As New SqlClient.SqlConnection(Properties.NormevoConnectionString)
            connection.Open()
            ' All three statements share one connection and transaction, so the caller's query
            ' reads the table just rebuilt.
            Using tran As SqlClient.SqlTransaction = connection.BeginTransaction()
                DatabaseUtils.ExecuteNonQuery(dropTableSql, connection, tran, 30)
                DatabaseUtils.ExecuteNonQuery(selectIntoSql, connection, tran, 30)
                Dim dt = DatabaseUtils.GetDataTable(sql, connection, tran)
                tran.Commit()
                Return dt
            End Using
        End Using

    End Function

End Class

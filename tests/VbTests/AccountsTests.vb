' Tests of Accounts on the database of App.config "Sldb"; each test works on its own new patient ids.
Public Class AccountsTests
    ''' <summary>
    ''' Price and GST default to zero and false. The type text decides how Accounts treats ledgers
    ''' of that product in the tests below.
    ''' </summary>
    Private Shared Function NewProduct(type As String, Optional price As Decimal = 0, Optional gst As Boolean = False) As Guid
        Dim id = Guid.NewGuid
        Sql("INSERT INTO Products (ProductID, ProductType, SalePrice, GST) VALUES (@p0, @p1, @p2, @p3)", id, type, price, gst)
        Return id
    End Function

    ''' <summary>
    ''' Saves a patient in the given family. ChangeFamily and Allocate need the patient row to
    ''' exist.
    ''' </summary>
    Private Shared Function NewPatient(parentId As Guid) As Guid
        Dim p As New DAL.Models.Patient With {.PatientID = Guid.NewGuid, .ParentID = parentId}
        p.Save()
        Return p.PatientID
    End Function

    ''' <summary>
    ''' ParentID defaults to Guid.Empty when omitted. daysAgo sets the ledger date, so 3 is older
    ''' than 1.
    ''' </summary>
    Private Shared Function NewLedger(patientId As Guid, pcpId As Guid, productId As Guid, total As Decimal, daysAgo As Integer, Optional parentId As Guid = Nothing) As DAL.Models.Ledger
        Dim l As New DAL.Models.Ledger With {.PatientID = patientId, .PatientsCareProgramID = pcpId, .ProductID = productId, .Total = total, .LedgerDate = Today.AddDays(-daysAgo), .ParentID = parentId}
        l.Save()
        Return l
    End Function

    ''' <summary>Pays paid of the ledger from the given payment, or from a new one of amount (default paid).</summary>
    Private Shared Function Pay(l As DAL.Models.Ledger, paid As Decimal, Optional method As String = "Transfer", Optional payment As DAL.Models.Payment = Nothing, Optional amount As Decimal = -1) As DAL.Models.Payment
        ' With no payment given, a new one is made. An amount of -1 means the same as paid, so
        ' Pay(l, 30, amount:=100) makes a payment of 100 of which only 30 goes to this ledger.
        If payment Is Nothing Then
            payment = New DAL.Models.Payment With {.Amount = If(amount = -1, paid, amount), .ParentID = l.ParentID, .[Date] = Today,
                .PaymentMethodID = DAL.PaymentMethod.GetOne("Method = @m", Nothing, New SqlParameter("@m", method)).PaymentMethodID}
            payment.Save()
        End If
        ' The junction row links payment and ledger. Passing an existing payment adds a second
        ' link to it, as the transfer test does.
        Dim lpj As New DAL.Models.LedgerPaymentJunction With {.LedgerID = l.LedgerID, .PaymentID = payment.PaymentID, .PaidAmount = paid}
        lpj.Save()
        Return payment
    End Function

    ''' <summary>
    ''' Single fails the test if the ledger has no link or more than one.
    ''' </summary>
    Private Shared Function Lpj(l As DAL.Models.Ledger) As DAL.Models.LedgerPaymentJunction
        Return DAL.Models.LedgerPaymentJunction.GetListByLedgerId(l.LedgerID).Single()
    End Function

    <Fact>
    Public Sub Balance_PaymentsNeverBilledAndPrePaidCreditSummedApart()
        Dim pt = Guid.NewGuid, pcp = Guid.NewGuid
        Dim charge = NewLedger(pt, pcp, NewProduct("Service"), 100, 2)
        Pay(charge, 30) : Pay(charge, 20, "Pre-Paid Credit")
        ' A Payment-type ledger of 80 with 50 paid is not billed, but its 50 is counted in Paid:
        ' 30 + 50 = 80.
        Pay(NewLedger(pt, pcp, NewProduct("Payment"), 80, 1), 50)
        Dim b As New Accounts.Balance(pt, pcp)
        ' Billed, paid (not by credit), paid by credit, payable (charge 50 + unpaid payment 80), credit left.
        Assert.Equal({100D, 80D, 20D, 130D, 30D}, {b.Billed, b.Paid, b.PaidByPpc, b.Payable, b.PpCreditAvailable})
        Assert.Equal({-70D, -20D}, b.SubItems.Select(Function(s) s.RunningBalance))
    End Sub

    <Fact>
    Public Sub UpdateLedgers_SetsPaidAndTakesPaidOffPaymentLedgers()
        Dim pt = Guid.NewGuid, pcp = Guid.NewGuid
        Dim charge = NewLedger(pt, pcp, NewProduct("Service"), 50, 2)
        ' The charge of 50 is fully covered by 20 + 30.
        Pay(charge, 20) : Pay(charge, 30)
        Dim payment = NewLedger(pt, pcp, NewProduct("Payment"), 100, 1)
        ' The payment ledger of 100 is paid 40, so it is expected to drop to 60 (100 - 40) and
        ' stay unpaid.
        Pay(payment, 40)
        Dim dt As New DataTable
        dt.Columns.Add("LedgerID", GetType(Guid))
        dt.Rows.Add(charge.LedgerID) : dt.Rows.Add(payment.LedgerID) : dt.Rows.Add(payment.LedgerID) ' a duplicate changes nothing
        ' Takes a table of LedgerIDs. The duplicate must be applied once, so the payment ledger
        ' ends at 60 and not 20.
        Accounts.PatientAccount.UpdateLedgers(dt)
        Dim c = DAL.Models.Ledger.GetOneById(charge.LedgerID), p = DAL.Models.Ledger.GetOneById(payment.LedgerID)
        Assert.Equal((50D, 50D, True), (c.Total, c.PaidAmount, c.Paid))
        Assert.Equal((60D, 40D, False), (p.Total, p.PaidAmount, p.Paid))
    End Sub

    <Fact>
    Public Sub ChangeFamily_SplitsPaymentsClampsAndDeletesTheEmptiedOne()
        Dim f1 = Guid.NewGuid, f2 = Guid.NewGuid, pcp = Guid.NewGuid, pt = NewPatient(f1), svc = NewProduct("Service")
        Dim l1 = NewLedger(pt, pcp, svc, 100, 2, f1), l2 = NewLedger(pt, pcp, svc, 50, 1, f1)
        ' big is a payment of 100 with 30 paying l1. small is a payment of 20 whose link pays 30,
        ' more than the payment holds.
        Dim big = Pay(l1, 30, amount:=100), small = Pay(l2, 30, amount:=20)
        Sql("INSERT INTO NeedsToPay (NeedsToPayID, PatientID, ParentID) VALUES (@p0, @p1, @p2)", Guid.NewGuid, pt, f1)
        ' Expected results: big keeps 70 (100 - 30) in the old family. small falls below zero (20
        ' - 30), so it is emptied and deleted. Each ledger's link moves to a new payment of 30 in
        ' f2.
        Accounts.PatientAccount.ChangeFamily(pt, f2)
        Assert.Equal(70D, DAL.Models.Payment.GetOneById(big.PaymentID).Amount)
        Assert.Null(DAL.Models.Payment.GetOneById(small.PaymentID))
        For Each l In {l1, l2}
            Dim moved = DAL.Models.Payment.GetOneById(Lpj(l).PaymentID)
            Assert.Equal((f2, 30D), (moved.ParentID, moved.Amount))
            Assert.Equal(f2, DAL.Models.Ledger.GetOneById(l.LedgerID).ParentID)
        Next
        Assert.Equal(f2, DAL.Models.Patient.GetOneById(pt).ParentID)
        ' The NeedsToPay row is expected to follow the patient into f2.
        Assert.Equal(f2, DAL.DatabaseUtils.ExecuteScalarAsGuid($"SELECT ParentID FROM NeedsToPay WHERE PatientID = '{pt}'"))
    End Sub

    <Fact>
    Public Sub ChangeFamily_RefusesNoPatientNoParentAndSameParent()
        Dim id = Guid.NewGuid
        ' The checks run in this order: empty patient, then empty parent, then same ids. Passing
        ' one Guid twice therefore reaches only the third message.
        Assert.Equal("Must specify patient to move", Assert.Throws(Of Exception)(Sub() Accounts.PatientAccount.ChangeFamily(Guid.Empty, id)).Message)
        Assert.Equal("Must specify parent to move to", Assert.Throws(Of Exception)(Sub() Accounts.PatientAccount.ChangeFamily(id, Guid.Empty)).Message)
        Assert.Equal("Cannot move to same parent", Assert.Throws(Of Exception)(Sub() Accounts.PatientAccount.ChangeFamily(id, id)).Message)
    End Sub

    <Fact>
    Public Sub ApplyFixForTransfers_GivesEachOtherFamilyItsOwnTransfer()
        Dim fa = Guid.NewGuid, fb = Guid.NewGuid, pcp = Guid.NewGuid, svc = NewProduct("Service")
        Dim la = NewLedger(Guid.NewGuid, pcp, svc, 10, 1, fa), lb = NewLedger(Guid.NewGuid, pcp, svc, 10, 1, fb)
        ' One payment of 10 in family fa is linked to la for 0 and then shared with lb, a ledger
        ' of family fb, through a second link.
        Dim transfer = Pay(la, 0, amount:=10)
        Pay(lb, 0, payment:=transfer)
        ' Expected results: la keeps the original payment, and lb's link points to a new payment
        ' of the full 10 in fb.
        Accounts.PatientAccount.ApplyFixForTransfers()
        Assert.Equal(transfer.PaymentID, Lpj(la).PaymentID)
        Dim moved = DAL.Models.Payment.GetOneById(Lpj(lb).PaymentID)
        Assert.Equal((fb, 10D), (moved.ParentID, moved.Amount))
        Assert.NotEqual(transfer.PaymentID, moved.PaymentID)
    End Sub

    <Fact>
    Public Sub GetProductFromId_DiscountsByProductType()
        Dim svc = NewProduct("Service", 50), prod = NewProduct("Product", 50), pay = NewProduct("Payment", 50)
        Dim pc As New Accounts.ProductCalculations(DAL.Properties.NormevoConnectionString)
        ' The arguments after the id act as new flag, discount rate and quantity. 50 less 10%
        ' gives 45 billed each, and 3 of them give 135.
        Dim p = pc.GetProductFromId(svc, False, 0.1D, 3)
        Assert.Equal((45D, 135D), (p.Billed, p.Total))
        ' An unknown product id gives Nothing, not an exception.
        Assert.Null(pc.GetProductFromId(Guid.NewGuid))
        ' Product: discount kept unless new. Payment: all off, but a new one keeps its fee.
        Assert.Equal({0.1D, 0D, 1D, 0D}, {pc.GetProductFromId(prod, False, 0.1D).Discount,
            pc.GetProductFromId(prod, True, 0.1D).Discount, pc.GetProductFromId(pay, False, 0.1D).Discount, pc.GetProductFromId(pay, True, 0.1D).Discount})
        ' A payment product that is not new is fully discounted, so its total is 0.
        Assert.Equal(0D, pc.GetProductFromId(pay, False, 0.1D).Total)
    End Sub

    <Fact>
    Public Sub GetProductFromId_RoundsFeeAndBilledAndTakesTaxOutOfTotal()
        Dim gst = NewProduct("Service", 0, True)
        ' The fifth argument is the fee: 33.335 rounds to 33.34. Less 10% that is 30.006, rounded
        ' to 30.01 billed, and 3 of them give 90.03.
        Dim p = New Accounts.ProductCalculations(DAL.Properties.NormevoConnectionString).GetProductFromId(gst, False, 0.1D, 3, 33.335D)
        ' GST 10% of settings: 90.03 holds 8.18 of tax.
        Assert.Equal({33.34D, 30.01D, 90.03D, 8.18D, 0.1D}, {p.Fee, p.Billed, p.Total, p.GSTPayable, p.GSTRate})
    End Sub

    <Fact>
    Public Sub Allocate_PaysOldestChargesFirstUntilCreditRunsOut()
        Dim pcp = Guid.NewGuid, parent = Guid.NewGuid, pt = NewPatient(parent), svc = NewProduct("Service")
        ' This fully paid Payment-type ledger of 120 is the credit that Allocate hands out.
        Pay(NewLedger(pt, pcp, NewProduct("Payment"), 120, 4), 120)
        Dim oldest = NewLedger(pt, pcp, svc, 100, 3), middle = NewLedger(pt, pcp, svc, 50, 2), newest = NewLedger(pt, pcp, svc, 40, 1)
        ' Expected results: the oldest 100 is fully paid, the middle gets 20 of its 50 (120 -
        ' 100), and the newest gets nothing because the credit is gone.
        Accounts.UnAllocatedCredit.Allocate(pt, pcp, Guid.Empty)
        Dim o = DAL.Models.Ledger.GetOneById(oldest.LedgerID), m = DAL.Models.Ledger.GetOneById(middle.LedgerID)
        Assert.Equal((100D, True), (o.PaidAmount, o.Paid))
        Assert.Equal((20D, False), (m.PaidAmount, m.Paid))
        Assert.Empty(DAL.Models.LedgerPaymentJunction.GetListByLedgerId(newest.LedgerID))
        ' The credit that pays the middle ledger is a payment of 20 in the patient's family.
        Dim credit = DAL.Models.Payment.GetOneById(Lpj(m).PaymentID)
        Assert.Equal((parent, 20D), (credit.ParentID, credit.Amount))
        ' Each allocation is expected to carry its own payment number.
        Assert.NotEqual(Lpj(o).PaymentNo, Lpj(m).PaymentNo)
    End Sub

    <Fact>
    Public Sub WriteOff_SettlesAnAmountAsPaidNotBilled()
        Dim pcp = Guid.NewGuid, pt = NewPatient(Guid.NewGuid)
        ' Writes off 25 today with no charge made first.
        Dim w As New Accounts.WriteOff(pt, pcp, 25, Today)
        Dim j = Lpj(w.Ledger)
        ' Write-off payments are numbered with a "WO" prefix.
        Assert.StartsWith("WO", j.PaymentNo)
        Assert.Equal(DAL.PaymentMethod.GetOneByMethodName(DAL.PaymentMethod.Methods.WriteOff).PaymentMethodID, DAL.Models.Payment.GetOneById(j.PaymentID).PaymentMethodID)
        Dim b As New Accounts.Balance(pt, pcp)
        ' The write-off counts as paid and as pre-paid credit available, but not as billed.
        Assert.Equal((25D, 0D, 25D), (b.Paid, b.Billed, b.PpCreditAvailable))
    End Sub
End Class

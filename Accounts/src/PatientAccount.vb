Imports DAL
Imports DAL.Models

Public Class PatientAccount

    ''' <summary>
    ''' Each row must have a LedgerID column. Duplicate IDs are recalculated once per occurrence.
    ''' </summary>
    Public Shared Sub UpdateLedgers(dtLedgers As DataTable)
        Dim ledgerIds As List(Of Guid) = (From dr As DataRow In dtLedgers.Rows Select Clean.CleanGuid(dr("LedgerID"))).ToList
        UpdateLedgers(ledgerIds)
    End Sub

    ''' <summary>
    ''' Rebuilds each ledger's paid state from the sum of its junction PaidAmounts. An empty list
    ''' saves nothing.
    ''' </summary>
    Public Shared Sub UpdateLedgers(ledgerIds As List(Of Guid))
        ledgerIds.ForEach(Sub(ledgerId As Guid)
                              Dim l As Ledger = New Ledger(ledgerId)
                              Dim ledgerPayments As List(Of LedgerPaymentJunction) = LedgerPaymentJunction.GetListByLedgerId(l.LedgerID, Nothing)
                              Dim totalPaid As Decimal = ledgerPayments.Sum(Function(lpj As LedgerPaymentJunction) lpj.PaidAmount)
                              With l
                                  ' For payment ledgers, Total is reduced by the amount paid that
                                  ' the stored PaidAmount doesn't hold yet, before Paid is worked
                                  ' out. For example, Total 100 with junctions summing 40 becomes
                                  ' Total 60, PaidAmount 40, not paid, and stays so when run again.
                                  If l.IsPayment Then
                                      .Total -= totalPaid - .PaidAmount
                                  End If
                                  .PaidAmount = totalPaid
                                  ' Overpayment also counts as paid, and a ledger with Total 0 and
                                  ' no junctions comes out paid.
                                  .Paid = (.PaidAmount >= .Total)
                                  .Save(True)
                              End With
                          End Sub)
    End Sub

#Region "change family"
    'moves ledger & allocated payments & because of future payments -we also need to change the payment's parent & delete LPJs because it's hard to work out which additional payments are transfers 
    Public Shared Sub ChangeFamily(patientId As Guid, targetParentId As Guid)
        If patientId = Guid.Empty Then Throw New Exception("Must specify patient to move")
        If targetParentId = Guid.Empty Then Throw New Exception("Must specify parent to move to")
        If patientId = targetParentId Then Throw New Exception("Cannot move to same parent")
        Dim p As Patient = Patient.GetOneById(patientId)
        With p
            .ParentID = targetParentId
            .Save(True)
        End With
        ' Ledgers are handled newest first. Each is moved to the target family before its payments
        ' are split.
        Dim patientLedgers As List(Of Ledger) = Ledger.GetList($"PatientID = '{patientId}'", "LedgerDate DESC")
        For Each l As Ledger In patientLedgers
            With l
                .ParentID = targetParentId
                .Save(True)
            End With
            Dim lpjs As List(Of LedgerPaymentJunction) = LedgerPaymentJunction.GetListByLedgerId(l.LedgerID, Nothing)
            ' Grouping is per ledger, so a payment that covers several of this patient's ledgers
            ' is split into one new payment per ledger.
            Dim lpjsGrouped As List(Of IGrouping(Of Guid, LedgerPaymentJunction)) = lpjs.GroupBy(Function(lpj As LedgerPaymentJunction) lpj.PaymentID).ToList
            For Each paymentGroup As IGrouping(Of Guid, LedgerPaymentJunction) In lpjsGrouped
                Dim newPayment As Payment
                Dim totalToMove As Decimal = paymentGroup.Sum(Function(lpj As LedgerPaymentJunction) lpj.PaidAmount)
                ' Groups summing to zero create no payment, and their junctions stay on the old
                ' payment.
                If totalToMove = 0 Then Continue For
                Dim oldPayment As Payment = Payment.GetOneById(paymentGroup.Key)
                'create new payment
                newPayment = CreateNewPaymentForChangeFamily(targetParentId, totalToMove, oldPayment)

                paymentGroup.ToList.ForEach(Sub(lpj As LedgerPaymentJunction)
                                                lpj.SetPaymentID(newPayment.PaymentID)
                                            End Sub)
                ' Whatever is left stays with the old family. For example, 100 with 30 moved
                ' leaves 70. Moving 30 from a 20 payment clamps to 0, and the payment is deleted
                ' after its junctions have been repointed.
                Dim remainingPaymentAmount As Decimal = Math.Max(oldPayment.Amount - totalToMove, 0)
                If remainingPaymentAmount = 0 Then
                    oldPayment.Delete()
                Else
                    oldPayment.Amount = remainingPaymentAmount
                    oldPayment.Save(True)
                End If
            Next
        Next
        ' This runs over every matching payment in the database, not only this patient's.
        ApplyFixForTransfers()
        ' These tables hold a ParentID per patient row. They are moved after the ledgers and
        ' payments.
        Dim owingLists As New List(Of String) From {"Arrivals", "NeedsToPay", "PatientsWorkshops", "PatientsAppointments", "ScheduledPayZeroTouch", "ZeroTouchFailedPayments"}
        For Each listName In owingLists
            Dim sql As String = $"Update {listName} Set ParentID ='{targetParentId}' where PatientID = '{patientId}'"
            DatabaseUtils.ExecuteNonQuery(sql, 30, False)
        Next
    End Sub

    'sometimes transfers from family a->b were incorrectly recorded in the wrong patient b as LPJs to a
    'for such transfers we need to split the lpjs into separate payment records in b for each LPJ  as the payments for b are different families
    Public Shared Sub ApplyFixForTransfers()
        'get payments Transfers in target family (having different parent id to the Transfer LPJs)
        'sql checks for LPJ PaidAmount is 0 which means it's a legacy PaidAmount LPJ (there's no destinguishing tag on the LPJ)
        Dim sql = "select distinct(p.paymentId) from payments p
inner join LedgerPaymentJunction lpj on lpj.paymentid = p.paymentid
inner join ledgers l on l.LedgerID = lpj.LedgerID
where p.parentid <> l.parentid
and PaymentMethodID= (select paymentmethodid from paymentmethods where method = 'Transfer')
and lpj.PaidAmount = 0
"
        Dim paymentIds As List(Of Guid) = DatabaseUtils.GetListOfGuid(sql, "PaymentID")
        Dim payments As List(Of Payment) = Payment.GetList(DatabaseUtils.CreateWhereInClause("PaymentID", paymentIds, False), Nothing)
        payments.ForEach(Sub(p1 As Payment)
                             'group lpjs by family
                             Dim allLpjs As List(Of LedgerLpj) = LedgerLpj.GetList(p1.PaymentID)
                             ' Groups the junctions by the family of their ledger. A payment can
                             ' then be given a separate record for each family it pays into.
                             Dim lpjsByFamily As List(Of IGrouping(Of Guid, LedgerLpj)) = allLpjs.GroupBy(Function(ll) ll.Ledger.ParentID).ToList
                             lpjsByFamily.ForEach(Sub(g As IGrouping(Of Guid, LedgerLpj))
                                                      Dim targetParentId As Guid = g.Key
                                                      Dim transfersForFamily As List(Of LedgerLpj) = g.ToList
                                                      ' Junctions whose ledger is already in the payment's
                                                      ' family stay on the original payment.
                                                      If targetParentId <> p1.ParentID Then
                                                          'move anything not in the right family
                                                          Dim newPayment As Payment = p1.Clone()
                                                          With newPayment
                                                              ' A fresh PaymentID keeps the clone from sharing the
                                                              ' original's key.
                                                              .PaymentID = Guid.NewGuid
                                                              .ParentID = targetParentId
                                                              .Save(True)
                                                          End With
                                                          transfersForFamily.ForEach(Sub(ll As LedgerLpj)
                                                                                         ll.Lpj.SetPaymentID(newPayment.PaymentID)
                                                                                     End Sub)
                                                      End If
                                                  End Sub)
                         End Sub)
    End Sub

    ''' <summary>
    ''' The new payment carries only the moved portion, with the original date, method, bank and
    ''' receipt details. Notes are prefixed with the change time and cut to 150 characters.
    ''' </summary>
    Private Shared Function CreateNewPaymentForChangeFamily(targetParentId As Guid, totalToMove As Decimal, oldPayment As Payment) As Payment
        Dim newPayment As New Payment
        With newPayment
            .ParentID = targetParentId
            .Amount = totalToMove
            .Date = oldPayment.Date
            .PaymentMethodID = oldPayment.PaymentMethodID
            .ChequeBankAndBranch = oldPayment.ChequeBankAndBranch
            .ChequeDrawer = oldPayment.ChequeDrawer
            .Notes = Clean.TrimStringWithEllipsis($"Changed family {DateTime.Now}; {oldPayment.Notes}", 150)
            .BankAccountID = oldPayment.BankAccountID
            .ZTMachineName = oldPayment.ZTMachineName
            .ReceiptNumber = oldPayment.ReceiptNumber
            .Save(True)
        End With
        Return newPayment
    End Function

    ''' <summary>
    ''' Pairs a junction with its ledger, which takes one ledger lookup per junction.
    ''' </summary>
    Private Class LedgerLpj

        Public Property Ledger As Ledger
        Public Property Lpj As LedgerPaymentJunction
        ''' <summary>
        ''' The parameter is late bound, so a type mismatch only shows up at run time.
        ''' </summary>
        Public Sub New(lpj As Object)
            Me.Lpj = lpj 'yes, not symetrically named, hack because we can't share LPJ as a class between modules/dlls
            Me.Ledger = Ledger.GetOneById(lpj.LedgerID)
        End Sub
        Public Shared Function GetList(paymentId As Guid) As List(Of LedgerLpj)
            Dim allLpjs = LedgerPaymentJunction.GetListByPaymentId(paymentId, Nothing)
            Return allLpjs.Select(Function(lpj) New LedgerLpj(lpj)).ToList
        End Function
    End Class
#End Region
End Class

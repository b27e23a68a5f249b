Imports Udp

Public Class UnAllocatedCredit

    ''' <summary>
    ''' Applies the patient's prepaid credit for one care programme to unpaid charges, oldest first,
    ''' until the credit runs out.
    ''' </summary>
    Public Shared Sub Allocate(patientId As Guid, pcpId As Guid, bankAccountId As Guid)
        Try
            ''Check if patient has prepaid credit
            Dim prePaidCredit = PrePaidCreditForPcp(patientId, pcpId)
            ' Nothing to allocate when the credit is zero or negative.
            If prePaidCredit <= 0 Then Exit Sub

            ''Get unpaid ledgers in date order, excluding payment products and Ledgers that already have payments
            Dim ledgerWhere As String = String.Format("Total > 0 AND PaidAmount < Total AND PatientsCareProgramID = '{0}' " +
                                                      "AND PatientID = '{1}' " +
                                                      "AND (NeedsToPayID IS NULL OR NeedsToPayID = '00000000-0000-0000-0000-000000000000') " +
                                                      " AND (Select ProductType FROM Products WHERE ProductID = ledgers.ProductID) <> 'Payment'", pcpId, patientId)
            ' Ordering by LedgerDate makes the oldest charges take the credit first.
            Dim ledgers = DAL.Models.Ledger.GetList(ledgerWhere, "LedgerDate")
            ' Looked up once because every payment below is filed under the patient's parent.
            Dim patientParentId = DAL.DatabaseUtils.ExecuteScalarAsGuid(String.Format("Select ParentID from Patients where PatientID = '{0}'", patientId))
            ''At this point we have a list of unpaid ledgers and we have some prepaid credit. Now to allocate credit to unpaid ledgers
            For Each l In ledgers
                ''Get either the amount of credit not allocated yet or, if the not-yet allocated portion of the ledger is less than the
                ''remaining unallocated prepaid credit amount, then use that ledgers remaining amount
                Dim amount = Math.Min(AccountUtils.RoundMoney(l.Total) - AccountUtils.RoundMoney(l.PaidAmount), prePaidCredit)

                '' Create Payment
                Dim payment As New DAL.Models.Payment
                With payment
                    .ParentID = patientParentId
                    ' The lesser of the charge's outstanding amount and the remaining credit, e.g.
                    ' a total of 100 with 30 paid and credit 50 applies 50, while credit 200
                    ' applies 70.
                    .Amount = amount
                    .PaymentMethodID = GetPpcMethodId()
                    'Patient Prepaid Credit
                    .BankAccountID = bankAccountId
                    ' Saved first because the junction below takes this payment's PaymentID.
                    .Save(True)
                End With
                ''Create Junction
                Dim junction As New DAL.Models.LedgerPaymentJunction
                With junction
                    .LedgerID = l.LedgerID
                    .PaymentID = payment.PaymentID
                    ' Each allocated charge draws its own payment number.
                    .PaymentNo = DAL.Models.SystemSettings.GetNextPaymentNo(DAL.Models.SystemSettings.PaymentPrefixes.Payment)
                    .PaidAmount = amount
                    .Save(True)
                End With

                ''Update Ledger
                With l
                    .PaidAmount += amount
                    ' Paid is True only when the charge is fully covered, so a partial allocation
                    ' leaves it unpaid.
                    .Paid = .PaidAmount = .Total
                End With

                UdpSave.DoUdpSave(l)
                ''Remove amount allocated so that we can decide if there is anything left to unallocate.
                ''If remaining credit is 0 then we've used up all of any prepaid credit and can exit the For Loop
                prePaidCredit -= amount
                ' Leftover credit carries on to the next charge.
                If prePaidCredit <= 0 Then Exit For
            Next

        Catch ex As Exception
            ' Errors are reported, not rethrown, and rows saved on earlier passes stay saved.
            AccountUtils.SendError("UnallocatedCredit.Allocate", ex, {String.Format("patientId {0}", patientId), String.Format("pcpId {0}", pcpId), String.Format("bankAccountId {0}", bankAccountId)})
        End Try
    End Sub

    Private Shared Function PrePaidCreditForPcp(patientId As Guid, pcpId As Guid) As Decimal
        Dim balance As New Balance(patientId, pcpId)
        Return balance.PpCreditAvailable
    End Function

    Private Shared Function GetPpcMethodId() As Guid
        Return DAL.PaymentMethod.GetOneByMethodName(DAL.PaymentMethod.Methods.PrepaidCredit).PaymentMethodID
    End Function
End Class

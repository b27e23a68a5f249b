''' <summary>
''' Records one card payment taken outside the practice (a Stripe checkout) and spreads it over the
''' given ledgers, oldest first, until it runs out; each share draws its own number from PaymentPrefix.
''' </summary>
Public Class AllocatePayment
    Public Property Source As String
    Public Property Amount As Decimal
    Public Property BankAccountId As Guid
    Public Property Ledgers As List(Of DAL.Models.Ledger)
    Public Property Last4 As String
    Public Property CardExpiry As Date
    Public Property Patient As DAL.Models.Patient
    Public Property PaymentPrefix As DAL.Models.SystemSettings.PaymentPrefixes
    Public Property ReceiptNumber As String

    Public Class Res
        Public Property Payment As DAL.Models.Payment
    End Class

    Public Function Allocate() As Res
        Dim payment As New DAL.Models.Payment
        With payment
            .ParentID = Patient.ParentID
            .Date = Now
            .Amount = Amount
            .PaymentMethodID = DAL.PaymentMethod.GetOneByMethodName(DAL.PaymentMethod.Methods.CreditCard).PaymentMethodID
            .BankAccountID = BankAccountId
            .CreditCardNumber = Last4
            .CreditCardExpiry = CardExpiry
            .ReceiptNumber = ReceiptNumber
            .Notes = Source
            ' Saved first because each junction below takes its PaymentID.
            .Save(True)
        End With

        Dim remaining = Amount
        For Each l In Ledgers.OrderBy(Function(ledger) ledger.LedgerDate)
            If remaining <= 0 Then Exit For
            Dim share = Math.Min(AccountUtils.RoundMoney(l.Total) - AccountUtils.RoundMoney(l.PaidAmount), remaining)
            If share <= 0 Then Continue For
            Dim junction As New DAL.Models.LedgerPaymentJunction
            With junction
                .LedgerID = l.LedgerID
                .PaymentID = payment.PaymentID
                .PaymentNo = DAL.Models.SystemSettings.GetNextPaymentNo(PaymentPrefix)
                .PaidAmount = share
                .Save(True)
            End With
            With l
                .PaidAmount += share
                .Paid = .PaidAmount = .Total
            End With
            Udp.UdpSave.DoUdpSave(l)
            remaining -= share
        Next
        Return New Res With {.Payment = payment}
    End Function
End Class

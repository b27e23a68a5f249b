Namespace DAL.Models
    ''' <summary>
    ''' Joins a ledger to a payment with the amount of the payment that went to that ledger.
    ''' </summary>
    <DbTable("LedgerPaymentJunction", "LedgerPaymentJunctionID")>
    Public Class LedgerPaymentJunction
        Inherits Model(Of LedgerPaymentJunction)

        Public Property LedgerPaymentJunctionID As Guid
        Public Property LedgerID As Guid
        Public Property PaymentID As Guid
        Public Property PaymentNo As String
        Public Property PaidAmount As Decimal

        Public Shared Function GetListByLedgerId(ledgerId As Guid, Optional orderBy As String = Nothing) As List(Of LedgerPaymentJunction)
            Return GetList("LedgerID = @id", orderBy, New SqlParameter("@id", ledgerId))
        End Function

        Public Shared Function GetListByPaymentId(paymentId As Guid, Optional orderBy As String = Nothing) As List(Of LedgerPaymentJunction)
            Return GetList("PaymentID = @id", orderBy, New SqlParameter("@id", paymentId))
        End Function

        ''' <summary>Points the junction at another payment and saves it.</summary>
        Public Sub SetPaymentID(paymentId As Guid)
            Me.PaymentID = paymentId
            Save(True)
        End Sub
    End Class
End Namespace

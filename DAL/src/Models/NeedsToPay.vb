Namespace DAL.Models
    ''' <summary>
    ''' A card payment the ZeroTouch service takes on or after PaymentDate; its ledgers point back at it
    ''' (Ledgers.NeedsToPayID). CCNumber is as stored: digits, or encrypted (see Encryption.TripleDesDecode).
    ''' Status is Pending until charged, then Success or the last failed result.
    ''' </summary>
    <DbTable("NeedsToPay", "NeedsToPayID")>
    Public Class NeedsToPay
        Inherits Model(Of NeedsToPay)

        Public Property NeedsToPayID As Guid
        Public Property PatientID As Guid
        Public Property ParentID As Guid
        Public Property ZTPaymentAccount As Guid
        Public Property Amount As Decimal
        Public Property PaymentDate As Date
        Public Property CCHolderName As String
        Public Property CCNumber As String
        Public Property CCExpiryMonth As String
        Public Property CCExpiryYear As String
        Public Property PatientEmail As String
        Public Property PatientMobilePhone As String
        Public Property Status As String
        Public Property DetailedStatus As String
        Public Property NoOfAttempts As Integer
        Public Property LastAttemptOn As Date
        Public Property ReceiptNumber As String
        Public Property TransactionDate As Date
        Public Property SettlementDate As Date
        Public Property ExpiryWarningSent As Boolean
    End Class
End Namespace

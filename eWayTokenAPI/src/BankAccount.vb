''' <summary>
''' A practice bank account that payments are taken into; ZTEmail and PPReceiverEmail are the
''' addresses used for its zero-touch e-mails and PayPal receipts, StripeApikey its Stripe key.
''' </summary>
Public Class BankAccount
    Public Property BankAccountID As Guid
    Public Property AccountName As String
    Public Property AccountType As String
    Public Property ZTEmail As String
    Public Property PPReceiverEmail As String
    Public Property StripeApikey As String
End Class

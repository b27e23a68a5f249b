Namespace DAL.Models
    ''' <summary>A practice bank account that payments are taken into; StripeApikey is its Stripe account's secret key.</summary>
    <DbTable("BankAccounts", "BankAccountID")>
    Public Class BankAccount
        Inherits Model(Of BankAccount)

        Public Property BankAccountID As Guid
        Public Property AccountName As String
        Public Property StripeApikey As String
    End Class
End Namespace

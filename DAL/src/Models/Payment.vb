Namespace DAL.Models
    ''' <summary>
    ''' Each property whose name matches a Payments column is read and saved by Model.
    ''' </summary>
    <DbTable("Payments", "PaymentID")>
    Public Class Payment
        Inherits Model(Of Payment)

        Public Property PaymentID As Guid
        Public Property ParentID As Guid
        ''' <summary>
        ''' The brackets let the keyword Date serve as the property name, matching the Date column.
        ''' </summary>
        Public Property [Date] As Date
        Public Property Amount As Decimal
        Public Property PaymentMethodID As Guid
        Public Property ChequeBankAndBranch As String
        Public Property ChequeDrawer As String
        Public Property Notes As String
        Public Property BankAccountID As Guid
        Public Property ZTMachineName As String
        Public Property ReceiptNumber As String
        Public Property NeedsToPayID As Guid
        Public Property CreditCardName As String
        ''' <summary>
        ''' Date.MinValue is stored as NULL, so an unset expiry reads back unset.
        ''' </summary>
        Public Property CreditCardExpiry As Date
        Public Property CreditCardNumber As String
    End Class
End Namespace

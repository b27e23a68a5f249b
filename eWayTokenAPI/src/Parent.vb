''' <summary>
''' Holds one parent's contact, referral, statement and payment details as plain auto-properties
''' with no validation, so related fields agree only if callers set them so.
''' </summary>
Public Class Parent
    Public Property ParentID As Guid
    Public Property FamilyName As String
    Public Property Address1 As String
    Public Property Address2 As String
    Public Property Suburb As String
    Public Property State As String
    Public Property Postcode As String
    Public Property Country As String
    Public Property HomeEmail As String
    Public Property HomePhone As String
    Public Property HomeFax As String
    ''' <summary>
    ''' Each Boolean? flag is three-state: Nothing means not recorded, which differs from False, and
    ''' no flag is tied to its matching ID.
    ''' </summary>
    Public Property ReferredByPromotion As Boolean?
    Public Property PromotionID As Guid?
    Public Property ReferredByPatient As Boolean?
    Public Property ReferredByPatientID As Guid?
    Public Property StatementsByEmail As Boolean?
    Public Property StatementEmail As String
    Public Property ChequeDrawer As String
    Public Property BankAndBranch As String
    Public Property CreditCardName As String
    Public Property CreditCardNumber As String
    ''' <summary>
    ''' The expiry is held both as a Date? and as separate month and year values, which nothing here
    ''' keeps in agreement.
    ''' </summary>
    Public Property CreditCardExpiry As Date?
    Public Property CreditCardCVN As String
    Public Property CreditCardExpiryMonth As String
    Public Property CreditCardExpiryYear As Integer?
    Public Property CreditCardType As Guid?
    Public Property DeliverStatements As Boolean?
    Public Property PaymentAndSaleLastSaveSelection As String
    Public Property MultiPaymentButtonLastSelection As String
    Public Property LastClickedPaymentButton As String
    ''' <summary>
    ''' Unlike the nullable flags above, these two default to False and 0.
    ''' </summary>
    Public Property IsHICAPSClickedForLastPayment As Boolean
    Public Property HICAPSClick_Counter As Integer
    Public Property HarvestedEmail As String

End Class

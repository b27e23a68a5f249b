Namespace DAL.Models
    ''' <summary>
    ''' One line of a patient's account: a charge, or a payment when its product is of type Payment.
    ''' </summary>
    <DbTable("Ledgers", "LedgerID")>
    Public Class Ledger
        Inherits Model(Of Ledger)

        ''' <summary>
        ''' The key column; Model.Save gives it a new Guid when it is empty, while the other Guid
        ''' properties below are stored as NULL when empty and come back empty.
        ''' </summary>
        Public Property LedgerID As Guid
        Public Property PatientID As Guid
        Public Property PatientsCareProgramID As Guid
        Public Property ParentID As Guid
        Public Property ProductID As Guid
        Public Property DoctorID As Guid
        Public Property UserID As Guid
        ''' <summary>
        ''' The NeedsToPay row, if any, whose card payment covers this ledger.
        ''' </summary>
        Public Property NeedsToPayID As Guid
        Public Property LedgerDate As Date
        Public Property Fee As Decimal
        Public Property Billed As Decimal
        Public Property Total As Decimal
        Public Property PaidAmount As Decimal
        Public Property Paid As Boolean

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Throws through Load when no Ledgers row has this key.
        ''' </summary>
        Public Sub New(ledgerId As Guid)
            Load(ledgerId)
        End Sub

        Public ReadOnly Property IsPayment As Boolean
            Get
                ' Reads the product from the database on every call; a missing product or one of
                ' any other type gives False.
                Return Product.GetOneById(ProductID)?.ProductType = "Payment"
            End Get
        End Property
    End Class
End Namespace

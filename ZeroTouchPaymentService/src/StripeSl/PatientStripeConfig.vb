Namespace Global.StripeSl
    ''' <summary>
    ''' The card a patient keeps with the Stripe account of one bank account (one PatientStripeCards row
    ''' each), so that later payments can be taken from it.
    ''' </summary>
    Public Class PatientStripeConfig
        Private ReadOnly PatientId As Guid
        Private ReadOnly BankAccountId As Guid

        Public Sub New(patientId As Guid, bankAccountId As Guid, apiKey As String)
            Me.PatientId = patientId
            Me.BankAccountId = bankAccountId
        End Sub

        ''' <summary>Keeps the payment method as the patient's card for this bank account, replacing any earlier one.</summary>
        Public Sub SetCard(pm As Stripe.PaymentMethod)
            Dim card = If(PatientStripeCard.GetOne("PatientID = @patient AND BankAccountID = @bank", Nothing,
                                                   New SqlParameter("@patient", PatientId), New SqlParameter("@bank", BankAccountId)),
                          New PatientStripeCard With {.PatientID = PatientId, .BankAccountID = BankAccountId})
            With card
                .PaymentMethodId = pm.Id
                .CustomerId = pm.CustomerId
                .Brand = pm.Card.Brand
                .Last4 = pm.Card.Last4
                .CardExpiry = PaymentMethod.GetExpiryDate(pm)
                .UpdatedOn = Now
                .Save(True)
            End With
        End Sub
    End Class

    <DAL.Models.DbTable("PatientStripeCards", "PatientStripeCardID")>
    Public Class PatientStripeCard
        Inherits DAL.Models.Model(Of PatientStripeCard)

        Public Property PatientStripeCardID As Guid
        Public Property PatientID As Guid
        Public Property BankAccountID As Guid
        Public Property PaymentMethodId As String
        Public Property CustomerId As String
        Public Property Brand As String
        Public Property Last4 As String
        Public Property CardExpiry As Date
        Public Property UpdatedOn As Date
    End Class
End Namespace

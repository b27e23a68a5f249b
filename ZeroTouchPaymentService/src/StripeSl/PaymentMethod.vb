Namespace Global.StripeSl
    ''' <summary>
    ''' Reads the card a patient gave at checkout from the Stripe account of the bank account paid into
    ''' (its StripeApikey), at the API address of appSettings "StripeApiBase".
    ''' </summary>
    Public Class PaymentMethod
        Private ReadOnly Client As Stripe.StripeClient

        Public Sub New(patientId As Guid, bankAccountId As Guid)
            Dim apiKey = DAL.Models.BankAccount.GetOneById(bankAccountId).StripeApikey
            Client = New Stripe.StripeClient(apiKey, apiBase:=ConfigurationManager.AppSettings("StripeApiBase"))
        End Sub

        Public Function GetFromSetupIntentId(setupIntentId As String) As Stripe.PaymentMethod
            Dim si = New Stripe.SetupIntentService(Client).Get(setupIntentId)
            Return New Stripe.PaymentMethodService(Client).Get(si.PaymentMethodId)
        End Function

        Public Function GetFromPaymentIntentId(paymentIntentId As String) As PiPm
            Dim options As New Stripe.PaymentIntentGetOptions With {.Expand = New List(Of String) From {"payment_method", "latest_charge"}}
            Return New PiPm With {.Pi = New Stripe.PaymentIntentService(Client).Get(paymentIntentId, options)}
        End Function

        ''' <summary>The last day of the card's expiry month.</summary>
        Public Shared Function GetExpiryDate(pm As Stripe.PaymentMethod) As Date
            Return New Date(CInt(pm.Card.ExpYear), CInt(pm.Card.ExpMonth), 1).AddMonths(1).AddDays(-1)
        End Function

        ''' <summary>A payment intent with the payment method it was paid by.</summary>
        Public Class PiPm
            Public Property Pi As Stripe.PaymentIntent

            Public ReadOnly Property Pm As Stripe.PaymentMethod
                Get
                    Return Pi.PaymentMethod
                End Get
            End Property

            ''' <summary>The charge that took the money: the payment's receipt number.</summary>
            Public Function GetChargeId() As String
                Return Pi.LatestChargeId
            End Function
        End Class
    End Class
End Namespace

Namespace Global.StripeSl
    ''' <summary>
    ''' A finished Stripe checkout session as published on PubNub: its metadata (see GetSessionReq.MetadataClass),
    ''' the setup intent of a card capture, the payment intent and amount (cents) of a payment.
    ''' </summary>
    Public Class Session
        Public Property Metadata As Dictionary(Of String, String)
        <Newtonsoft.Json.JsonProperty("setup_intent")>
        Public Property SetupIntentId As String
        <Newtonsoft.Json.JsonProperty("payment_intent")>
        Public Property PaymentIntentId As String
        <Newtonsoft.Json.JsonProperty("amount_total")>
        Public Property AmountTotal As Long?
    End Class
End Namespace

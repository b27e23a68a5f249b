Namespace PaymentProviders
    ''' <summary>A gateway's answer to a charge or an order query.</summary>
    Public Class GatewayResponse
        ''' <summary>
        ''' PayWayProvider maps summary code 0 to Approved, 1 to Declined, 3 to Rejected and any
        ''' other code to Erred.
        ''' </summary>
        Public Enum Results
            Approved
            Declined
            Erred
            Rejected
        End Enum

        Public Property Result As Results
        Public Property ReceiptNumber As String
        ''' <summary>
        ''' Date.MinValue when the gateway's text didn't parse.
        ''' </summary>
        Public Property TransactionDate As Date
        Public Property SettlementDate As Date
        Public Property ResponseCode As String
        Public Property ResponseText As String
    End Class
End Namespace

Namespace PaymentProviders
    ''' <summary>
    ''' Charges a card through the PayWay gateway (Fendador.PayWay.PayWayAPI). Initialise takes the
    ''' client's parameter string (logDirectory, certificateFile, url) and the merchant's credentials
    ''' (customer.username, customer.password, customer.merchant), both form-encoded.
    ''' </summary>
    Public Class PayWayProvider
        Implements IPaymentProvider

        ''' <summary>
        ''' One API instance per provider; Initialise must come before ProcessPayment or
        ''' GetOrderStatus, because Send prefixes every request with _credentials.
        ''' </summary>
        Private ReadOnly _api As New Fendador.PayWay.PayWayAPI
        Private _credentials As String
        ''' <summary>
        ''' The last answer, read by GenerateLogText; it stays Nothing until a request is sent.
        ''' </summary>
        Private _response As GatewayResponse

        Public Property Amount As Decimal Implements IPaymentProvider.Amount
        Public Property OrderNumber As String Implements IPaymentProvider.OrderNumber
        Public Property CustReference As String Implements IPaymentProvider.CustReference
        Public Property ExpiryMonth As String Implements IPaymentProvider.ExpiryMonth
        Public Property ExpiryYear As String Implements IPaymentProvider.ExpiryYear
        ''' <summary>
        ''' Not part of IPaymentProvider, so callers set these on a PayWayProvider directly.
        ''' </summary>
        Public Property CardHolderName As String
        Public Property CardNumber As String

        Public Function Initialise(parameters As String, credentials As String) As Boolean Implements IPaymentProvider.Initialise
            _api.Initialise(parameters)
            _credentials = credentials
            Return _api.IsInitialised()
        End Function

        Public Function ProcessPayment() As GatewayResponse Implements IPaymentProvider.ProcessPayment
            ' The amount goes in cents: 12.34 gives 1234, and 12.345 gives 1234.5, which
            ' Math.Round takes to the even 1234.
            Return Send(New Hashtable From {
                {"order.type", "capture"}, {"order.amount", CLng(Math.Round(Amount * 100)).ToString()},
                {"card.PAN", CardNumber}, {"card.cardHolderName", CardHolderName},
                {"card.expiryMonth", ExpiryMonth}, {"card.expiryYear", ExpiryYear}})
        End Function

        Public Function GetOrderStatus() As GatewayResponse Implements IPaymentProvider.GetOrderStatus
            ' Send adds the order number and reference, so the query asks about the order that the
            ' capture used.
            Return Send(New Hashtable From {{"order.type", "query"}})
        End Function

        Private Function Send(request As Hashtable) As GatewayResponse
            request("customer.orderNumber") = OrderNumber
            request("customer.customerReferenceNumber") = CustReference
            ' The credentials and the formatted request are both form-encoded, so joining them
            ' with "&" makes one parameter string.
            Dim r = _api.ParseResponseParameters(_api.ProcessCreditCard(_credentials & "&" & _api.FormatRequestParameters(request)))
            _response = New GatewayResponse With {
                .ResponseCode = r("response.responseCode"), .ResponseText = r("response.text"), .ReceiptNumber = r("response.receiptNo"),
                .TransactionDate = ParseDate(r("response.transactionDate"), "dd-MMM-yyyy HH:mm:ss"),
                .SettlementDate = ParseDate(r("response.settlementDate"), "yyyyMMdd")}
            ' Any summary code outside 0, 1 and 3, including a missing one, counts as Erred.
            Select Case CStr(r("response.summaryCode"))
                Case "0" : _response.Result = GatewayResponse.Results.Approved
                Case "1" : _response.Result = GatewayResponse.Results.Declined
                Case "3" : _response.Result = GatewayResponse.Results.Rejected
                Case Else : _response.Result = GatewayResponse.Results.Erred
            End Select
            Return _response
        End Function

        ''' <summary>
        ''' The result is left as Date.MinValue when the value doesn't match the format.
        ''' </summary>
        Private Shared Function ParseDate(value As String, format As String) As Date
            Dim d As Date
            Date.TryParseExact(value, format, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d)
            Return d
        End Function

        ''' <summary>The order and the gateway's answer, without card details.</summary>
        Public Function GenerateLogText() As String Implements IPaymentProvider.GenerateLogText
            ' The log shows only the order, reference, amount and the gateway's answer; the card
            ' number and holder name are left out.
            Return $"PayWay order {OrderNumber} ref {CustReference} amount {Amount}: " &
                If(_response Is Nothing, "not sent", $"{_response.Result} {_response.ResponseCode} {_response.ResponseText} receipt {_response.ReceiptNumber}")
        End Function
    End Class
End Namespace

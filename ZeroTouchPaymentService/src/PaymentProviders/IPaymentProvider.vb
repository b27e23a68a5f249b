' Contract for a payment gateway: order and card-expiry details held as properties, set up from
' parameter and credential strings, plus payment, order-status and log-text operations.
Namespace PaymentProviders
Public Interface IPaymentProvider
	Property Amount As Decimal
	Property OrderNumber As String
	Property CustReference As String
	Property ExpiryMonth As String
	Property ExpiryYear As String

	Function Initialise(parameters As String, credentials As String) As Boolean
	Function ProcessPayment() As GatewayResponse
	Function GetOrderStatus() As GatewayResponse
	Function GenerateLogText() As String
End Interface
End Namespace

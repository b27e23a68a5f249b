' Typed WCF client for a SOAP service whose operations create, update and query customers with
' card details, and process and query payments. Each operation has two forms. The message-contract
' form hands a whole request object to the channel held by ClientBase. The flattened overload
' copies its arguments one-to-one into a new request object, calls the message form through the
' service interface, and returns one field of the response. The constructor used fixes the
' channel's binding and address for every call on the instance, and no argument is validated or
' changed on the client side.
Imports System.ServiceModel
Imports System.Xml.Serialization

Namespace TokenAPI
    
    ''' <summary>
    ''' Inherits channel creation and lifetime from ClientBase and implements the service contract
    ''' itself, so an instance can be passed wherever the contract interface is expected;
    ''' DebuggerStepThrough makes the debugger step over these members.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
    Public Class managedCreditCardPaymentTestSoapClient
        Inherits System.ServiceModel.ClientBase(Of eWayTokenAPI.TokenAPI.managedCreditCardPaymentTestSoap)
        Implements eWayTokenAPI.TokenAPI.managedCreditCardPaymentTestSoap
        
        ''' <summary>
        ''' Uses the single endpoint configured for this contract in the application config;
        ''' ClientBase throws if there is no such endpoint or more than one.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Selects a named endpoint element from configuration, which is needed when the config
        ''' lists several endpoints for the same contract.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub
        
        ''' <summary>
        ''' Takes binding and behaviour from the named endpoint but replaces its address with the
        ''' given URI string.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Same as the string overload, but the address object can also carry identity and headers.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Builds the client entirely in code, with no configuration lookup.
        ''' </summary>
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Message-contract form: passes the request object unchanged to the channel, and the
        ''' flattened overload below reaches it through the interface cast; EditorBrowsable Advanced
        ''' can hide it from IntelliSense.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function CreateCustomer(ByVal request As eWayTokenAPI.TokenAPI.CreateCustomerRequest) As eWayTokenAPI.TokenAPI.CreateCustomerResponse Implements eWayTokenAPI.TokenAPI.managedCreditCardPaymentTestSoap.CreateCustomer
            Return MyBase.Channel.CreateCustomer(request)
        End Function
        
        ''' <summary>
        ''' Copies the header and all 21 customer arguments into one request without checks, so a
        ''' Nothing string or an out-of-range expiry month reaches the service as given; only the
        ''' response's CreateCustomerResult string is returned.
        ''' </summary>
        Public Function CreateCustomer(ByVal eWAYHeader As eWayTokenAPI.TokenAPI.eWAYHeader, ByVal Title As String, ByVal FirstName As String, ByVal LastName As String, ByVal Address As String, ByVal Suburb As String, ByVal State As String, ByVal Company As String, ByVal PostCode As String, ByVal Country As String, ByVal Email As String, ByVal Fax As String, ByVal Phone As String, ByVal Mobile As String, ByVal CustomerRef As String, ByVal JobDesc As String, ByVal Comments As String, ByVal URL As String, ByVal CCNumber As String, ByVal CCNameOnCard As String, ByVal CCExpiryMonth As Integer, ByVal CCExpiryYear As Integer) As String
            Dim inValue As eWayTokenAPI.TokenAPI.CreateCustomerRequest = New eWayTokenAPI.TokenAPI.CreateCustomerRequest()
            inValue.eWAYHeader = eWAYHeader
            inValue.Title = Title
            inValue.FirstName = FirstName
            inValue.LastName = LastName
            inValue.Address = Address
            inValue.Suburb = Suburb
            inValue.State = State
            inValue.Company = Company
            inValue.PostCode = PostCode
            inValue.Country = Country
            inValue.Email = Email
            inValue.Fax = Fax
            inValue.Phone = Phone
            inValue.Mobile = Mobile
            inValue.CustomerRef = CustomerRef
            inValue.JobDesc = JobDesc
            inValue.Comments = Comments
            inValue.URL = URL
            inValue.CCNumber = CCNumber
            inValue.CCNameOnCard = CCNameOnCard
            inValue.CCExpiryMonth = CCExpiryMonth
            inValue.CCExpiryYear = CCExpiryYear
            ' Casting Me to the contract interface dispatches to the Implements method above,
            ' which forwards to Channel; the first call opens the channel, and a communication
            ' error or service fault surfaces here as an exception.
            Dim retVal As eWayTokenAPI.TokenAPI.CreateCustomerResponse = CType(Me,eWayTokenAPI.TokenAPI.managedCreditCardPaymentTestSoap).CreateCustomer(inValue)
            Return retVal.CreateCustomerResult
        End Function
        
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function UpdateCustomer(ByVal request As eWayTokenAPI.TokenAPI.UpdateCustomerRequest) As eWayTokenAPI.TokenAPI.UpdateCustomerResponse Implements eWayTokenAPI.TokenAPI.managedCreditCardPaymentTestSoap.UpdateCustomer
            Return MyBase.Channel.UpdateCustomer(request)
        End Function
        
        ''' <summary>
        ''' Takes the same 21 customer fields as CreateCustomer in the same order, with
        ''' managedCustomerID inserted after the header; because most parameters are Strings,
        ''' swapping two adjacent arguments compiles without error and is sent as given.
        ''' </summary>
        Public Function UpdateCustomer(ByVal eWAYHeader As eWayTokenAPI.TokenAPI.eWAYHeader, ByVal managedCustomerID As Long, ByVal Title As String, ByVal FirstName As String, ByVal LastName As String, ByVal Address As String, ByVal Suburb As String, ByVal State As String, ByVal Company As String, ByVal PostCode As String, ByVal Country As String, ByVal Email As String, ByVal Fax As String, ByVal Phone As String, ByVal Mobile As String, ByVal CustomerRef As String, ByVal JobDesc As String, ByVal Comments As String, ByVal URL As String, ByVal CCNumber As String, ByVal CCNameOnCard As String, ByVal CCExpiryMonth As Integer, ByVal CCExpiryYear As Integer) As Boolean
            Dim inValue As eWayTokenAPI.TokenAPI.UpdateCustomerRequest = New eWayTokenAPI.TokenAPI.UpdateCustomerRequest()
            inValue.eWAYHeader = eWAYHeader
            inValue.managedCustomerID = managedCustomerID
            inValue.Title = Title
            inValue.FirstName = FirstName
            inValue.LastName = LastName
            inValue.Address = Address
            inValue.Suburb = Suburb
            inValue.State = State
            inValue.Company = Company
            inValue.PostCode = PostCode
            inValue.Country = Country
            inValue.Email = Email
            inValue.Fax = Fax
            inValue.Phone = Phone
            inValue.Mobile = Mobile
            inValue.CustomerRef = CustomerRef
            inValue.JobDesc = JobDesc
            inValue.Comments = Comments
            inValue.URL = URL
            inValue.CCNumber = CCNumber
            inValue.CCNameOnCard = CCNameOnCard
            inValue.CCExpiryMonth = CCExpiryMonth
            inValue.CCExpiryYear = CCExpiryYear
            ' Uses the same interface dispatch as CreateCustomer; a False UpdateCustomerResult is
            ' passed back to the caller, not turned into an exception.
            Dim retVal As eWayTokenAPI.TokenAPI.UpdateCustomerResponse = CType(Me,eWayTokenAPI.TokenAPI.managedCreditCardPaymentTestSoap).UpdateCustomer(inValue)
            Return retVal.UpdateCustomerResult
        End Function
        
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function QueryCustomer(ByVal request As eWayTokenAPI.TokenAPI.QueryCustomerRequest) As eWayTokenAPI.TokenAPI.QueryCustomerResponse Implements eWayTokenAPI.TokenAPI.managedCreditCardPaymentTestSoap.QueryCustomer
            Return MyBase.Channel.QueryCustomer(request)
        End Function
        
        ''' <summary>
        ''' Looks a customer up by its numeric managedCustomerID and returns the CreditCard object
        ''' carried in the response's QueryCustomerResult.
        ''' </summary>
        Public Function QueryCustomer(ByVal eWAYHeader As eWayTokenAPI.TokenAPI.eWAYHeader, ByVal managedCustomerID As Long) As eWayTokenAPI.TokenAPI.CreditCard
            Dim inValue As eWayTokenAPI.TokenAPI.QueryCustomerRequest = New eWayTokenAPI.TokenAPI.QueryCustomerRequest()
            inValue.eWAYHeader = eWAYHeader
            inValue.managedCustomerID = managedCustomerID
            Dim retVal As eWayTokenAPI.TokenAPI.QueryCustomerResponse = CType(Me,eWayTokenAPI.TokenAPI.managedCreditCardPaymentTestSoap).QueryCustomer(inValue)
            Return retVal.QueryCustomerResult
        End Function
        
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function QueryCustomerByReference(ByVal request As eWayTokenAPI.TokenAPI.QueryCustomerByReferenceRequest) As eWayTokenAPI.TokenAPI.QueryCustomerByReferenceResponse Implements eWayTokenAPI.TokenAPI.managedCreditCardPaymentTestSoap.QueryCustomerByReference
            Return MyBase.Channel.QueryCustomerByReference(request)
        End Function
        
        ''' <summary>
        ''' Same shape as QueryCustomer, but the request carries a CustomerReference string instead
        ''' of a numeric ID; both return a CreditCard.
        ''' </summary>
        Public Function QueryCustomerByReference(ByVal eWAYHeader As eWayTokenAPI.TokenAPI.eWAYHeader, ByVal CustomerReference As String) As eWayTokenAPI.TokenAPI.CreditCard
            Dim inValue As eWayTokenAPI.TokenAPI.QueryCustomerByReferenceRequest = New eWayTokenAPI.TokenAPI.QueryCustomerByReferenceRequest()
            inValue.eWAYHeader = eWAYHeader
            inValue.CustomerReference = CustomerReference
            Dim retVal As eWayTokenAPI.TokenAPI.QueryCustomerByReferenceResponse = CType(Me,eWayTokenAPI.TokenAPI.managedCreditCardPaymentTestSoap).QueryCustomerByReference(inValue)
            Return retVal.QueryCustomerByReferenceResult
        End Function
        
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function ProcessPayment(ByVal request As eWayTokenAPI.TokenAPI.ProcessPaymentRequest) As eWayTokenAPI.TokenAPI.ProcessPaymentResponse Implements eWayTokenAPI.TokenAPI.managedCreditCardPaymentTestSoap.ProcessPayment
            Return MyBase.Channel.ProcessPayment(request)
        End Function
        
        ''' <summary>
        ''' Charges the customer identified by managedCustomerID, with amount sent exactly as the
        ''' Integer given. For example, ProcessPayment(h, 42, 1500, "INV-7", "Fees") builds a
        ''' request holding those five values and returns the response's ewayResponse.
        ''' </summary>
        Public Function ProcessPayment(ByVal eWAYHeader As eWayTokenAPI.TokenAPI.eWAYHeader, ByVal managedCustomerID As Long, ByVal amount As Integer, ByVal invoiceReference As String, ByVal invoiceDescription As String) As eWayTokenAPI.TokenAPI.CCPaymentResponse
            Dim inValue As eWayTokenAPI.TokenAPI.ProcessPaymentRequest = New eWayTokenAPI.TokenAPI.ProcessPaymentRequest()
            inValue.eWAYHeader = eWAYHeader
            inValue.managedCustomerID = managedCustomerID
            inValue.amount = amount
            inValue.invoiceReference = invoiceReference
            inValue.invoiceDescription = invoiceDescription
            Dim retVal As eWayTokenAPI.TokenAPI.ProcessPaymentResponse = CType(Me,eWayTokenAPI.TokenAPI.managedCreditCardPaymentTestSoap).ProcessPayment(inValue)
            ' The payment responses expose their result as ewayResponse rather than a field ending
            ' in Result, so all three payment methods return a CCPaymentResponse read from that
            ' member.
            Return retVal.ewayResponse
        End Function
        
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function ProcessPaymentWithCVN(ByVal request As eWayTokenAPI.TokenAPI.ProcessPaymentWithCVNRequest) As eWayTokenAPI.TokenAPI.ProcessPaymentWithCVNResponse Implements eWayTokenAPI.TokenAPI.managedCreditCardPaymentTestSoap.ProcessPaymentWithCVN
            Return MyBase.Channel.ProcessPaymentWithCVN(request)
        End Function
        
        ''' <summary>
        ''' Identical to ProcessPayment plus a cvn string as the sixth field; it uses its own
        ''' request and response types, so it calls a separate service operation instead of passing
        ''' an optional cvn to ProcessPayment.
        ''' </summary>
        Public Function ProcessPaymentWithCVN(ByVal eWAYHeader As eWayTokenAPI.TokenAPI.eWAYHeader, ByVal managedCustomerID As Long, ByVal amount As Integer, ByVal invoiceReference As String, ByVal invoiceDescription As String, ByVal cvn As String) As eWayTokenAPI.TokenAPI.CCPaymentResponse
            Dim inValue As eWayTokenAPI.TokenAPI.ProcessPaymentWithCVNRequest = New eWayTokenAPI.TokenAPI.ProcessPaymentWithCVNRequest()
            inValue.eWAYHeader = eWAYHeader
            inValue.managedCustomerID = managedCustomerID
            inValue.amount = amount
            inValue.invoiceReference = invoiceReference
            inValue.invoiceDescription = invoiceDescription
            inValue.cvn = cvn
            Dim retVal As eWayTokenAPI.TokenAPI.ProcessPaymentWithCVNResponse = CType(Me,eWayTokenAPI.TokenAPI.managedCreditCardPaymentTestSoap).ProcessPaymentWithCVN(inValue)
            Return retVal.ewayResponse
        End Function
        
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function ProcessPaymentWithBeagle(ByVal request As eWayTokenAPI.TokenAPI.ProcessPaymentWithBeagleRequest) As eWayTokenAPI.TokenAPI.ProcessPaymentWithBeagleResponse Implements eWayTokenAPI.TokenAPI.managedCreditCardPaymentTestSoap.ProcessPaymentWithBeagle
            Return MyBase.Channel.ProcessPaymentWithBeagle(request)
        End Function
        
        ''' <summary>
        ''' Extends the CVN variant with ipAddress and billingCountry, both plain strings copied
        ''' without format checks; all eight values travel in one ProcessPaymentWithBeagleRequest.
        ''' </summary>
        Public Function ProcessPaymentWithBeagle(ByVal eWAYHeader As eWayTokenAPI.TokenAPI.eWAYHeader, ByVal managedCustomerID As Long, ByVal amount As Integer, ByVal invoiceReference As String, ByVal invoiceDescription As String, ByVal cvn As String, ByVal ipAddress As String, ByVal billingCountry As String) As eWayTokenAPI.TokenAPI.CCPaymentResponse
            Dim inValue As eWayTokenAPI.TokenAPI.ProcessPaymentWithBeagleRequest = New eWayTokenAPI.TokenAPI.ProcessPaymentWithBeagleRequest()
            inValue.eWAYHeader = eWAYHeader
            inValue.managedCustomerID = managedCustomerID
            inValue.amount = amount
            inValue.invoiceReference = invoiceReference
            inValue.invoiceDescription = invoiceDescription
            inValue.cvn = cvn
            inValue.ipAddress = ipAddress
            inValue.billingCountry = billingCountry
            Dim retVal As eWayTokenAPI.TokenAPI.ProcessPaymentWithBeagleResponse = CType(Me,eWayTokenAPI.TokenAPI.managedCreditCardPaymentTestSoap).ProcessPaymentWithBeagle(inValue)
            Return retVal.ewayResponse
        End Function
        
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function QueryPayment(ByVal request As eWayTokenAPI.TokenAPI.QueryPaymentRequest) As eWayTokenAPI.TokenAPI.QueryPaymentResponse Implements eWayTokenAPI.TokenAPI.managedCreditCardPaymentTestSoap.QueryPayment
            Return MyBase.Channel.QueryPayment(request)
        End Function
        
        ''' <summary>
        ''' Returns the ManagedTransaction array from QueryPaymentResult for one managedCustomerID,
        ''' passing it back as received without copying or filtering.
        ''' </summary>
        Public Function QueryPayment(ByVal eWAYHeader As eWayTokenAPI.TokenAPI.eWAYHeader, ByVal managedCustomerID As Long) As eWayTokenAPI.TokenAPI.ManagedTransaction()
            Dim inValue As eWayTokenAPI.TokenAPI.QueryPaymentRequest = New eWayTokenAPI.TokenAPI.QueryPaymentRequest()
            inValue.eWAYHeader = eWAYHeader
            inValue.managedCustomerID = managedCustomerID
            Dim retVal As eWayTokenAPI.TokenAPI.QueryPaymentResponse = CType(Me,eWayTokenAPI.TokenAPI.managedCreditCardPaymentTestSoap).QueryPayment(inValue)
            Return retVal.QueryPaymentResult
        End Function
    End Class
    
End Namespace

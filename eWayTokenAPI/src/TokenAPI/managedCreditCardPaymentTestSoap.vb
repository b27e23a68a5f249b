Namespace TokenAPI

    ''' <summary>
    ''' The eWAY managed-customer service contract: SOAP 1.1 document/literal, each operation's body
    ''' wrapped in an element named after it, and eWAYHeader sent as a SOAP header with every call.
    ''' </summary>
    <ServiceContract(Namespace:=ManagedPayment.Ns, ConfigurationName:="TokenAPI.managedCreditCardPaymentTestSoap")>
    Public Interface managedCreditCardPaymentTestSoap
        ''' <summary>
        ''' Each Action is the namespace followed by the operation name, and ReplyAction "*" accepts
        ''' a reply with any action. SupportFaults has the XmlSerializer handle fault messages as
        ''' well.
        ''' </summary>
        <OperationContract(Action:=ManagedPayment.Ns & "/CreateCustomer", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function CreateCustomer(request As CreateCustomerRequest) As CreateCustomerResponse
        ''' <summary>
        ''' UpdateCustomer sends the same customer fields as CreateCustomer, plus the managed
        ''' customer ID, and answers with a Boolean.
        ''' </summary>
        <OperationContract(Action:=ManagedPayment.Ns & "/UpdateCustomer", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function UpdateCustomer(request As UpdateCustomerRequest) As UpdateCustomerResponse
        <OperationContract(Action:=ManagedPayment.Ns & "/QueryCustomer", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function QueryCustomer(request As QueryCustomerRequest) As QueryCustomerResponse
        ''' <summary>
        ''' Finds a customer by the CustomerRef string given at creation, rather than by the numeric
        ''' ID.
        ''' </summary>
        <OperationContract(Action:=ManagedPayment.Ns & "/QueryCustomerByReference", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function QueryCustomerByReference(request As QueryCustomerByReferenceRequest) As QueryCustomerByReferenceResponse
        ''' <summary>
        ''' ProcessPayment charges the stored card of a managed customer. The CVN and Beagle
        ''' variants below differ only in their extra body fields.
        ''' </summary>
        <OperationContract(Action:=ManagedPayment.Ns & "/ProcessPayment", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function ProcessPayment(request As ProcessPaymentRequest) As ProcessPaymentResponse
        <OperationContract(Action:=ManagedPayment.Ns & "/ProcessPaymentWithCVN", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function ProcessPaymentWithCVN(request As ProcessPaymentWithCVNRequest) As ProcessPaymentWithCVNResponse
        <OperationContract(Action:=ManagedPayment.Ns & "/ProcessPaymentWithBeagle", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function ProcessPaymentWithBeagle(request As ProcessPaymentWithBeagleRequest) As ProcessPaymentWithBeagleResponse
        ''' <summary>
        ''' QueryPayment answers with an array of the customer's transactions.
        ''' </summary>
        <OperationContract(Action:=ManagedPayment.Ns & "/QueryPayment", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function QueryPayment(request As QueryPaymentRequest) As QueryPaymentResponse
    End Interface

    Friend Module ManagedPayment
        ''' <summary>
        ''' The contract, every action, every XML type and the header all use this one namespace.
        ''' Changing it renames all of them at once.
        ''' </summary>
        Public Const Ns As String = "https://www.eway.com.au/gateway/managedpayment"
    End Module

    ''' <summary>
    ''' The merchant's credentials; the service refuses a call whose header does not match them.
    ''' XmlType serves .NET's XmlSerializer, DataContract Mono's header writer (headers always use it there).
    ''' </summary>
    <XmlType(Namespace:=ManagedPayment.Ns), Runtime.Serialization.DataContract(Namespace:=ManagedPayment.Ns)>
    Public Class eWAYHeader
        ''' <summary>
        ''' The three credentials share one declaration, and each is marked for the DataContract
        ''' serializer.
        ''' </summary>
        <Runtime.Serialization.DataMember> Public eWAYCustomerID, Username, Password As String
    End Class

    ''' <summary>A managed customer and its stored card as QueryCustomer returns them (card number masked).</summary>
    <XmlType(Namespace:=ManagedPayment.Ns)>
    Public Class CreditCard
        Public CustomerRef, CustomerTitle, CustomerFirstName, CustomerLastName, CustomerEmail, CCName, CCNumber As String
        ''' <summary>
        ''' Expiry month and year are integers here, unlike the strings kept on NeedsToPay rows.
        ''' </summary>
        Public CCExpiryMonth, CCExpiryYear As Integer
    End Class

    ''' <summary>ewayTrxnStatus is "True" when approved; ewayTrxnError holds the response code and text.</summary>
    <XmlType(Namespace:=ManagedPayment.Ns)>
    Public Class CCPaymentResponse
        ''' <summary>
        ''' Every field is text, including status and amount, so callers compare ewayTrxnStatus with
        ''' "True" and parse the rest.
        ''' </summary>
        Public ewayTrxnError, ewayTrxnStatus, ewayTrxnNumber, ewayReturnAmount, ewayAuthCode As String
    End Class

    ''' <summary>One payment of a managed customer; Result is 1 when approved, 0 when declined.</summary>
    <XmlType(Namespace:=ManagedPayment.Ns)>
    Public Class ManagedTransaction
        ''' <summary>
        ''' TotalAmount and Result are integers.
        ''' </summary>
        Public TotalAmount, Result As Integer
        Public ResponseText As String
        Public TransactionDate As Date
        ''' <summary>
        ''' This number matches ewayTrxnNumber in a payment response.
        ''' </summary>
        Public ewayTrxnNumber As String
    End Class

    ''' <summary>
    ''' IsWrapped puts the body fields inside one element named by WrapperName. Each request wrapper
    ''' is named after its operation and each response wrapper adds "Response".
    ''' </summary>
    <MessageContract(WrapperName:="CreateCustomer", IsWrapped:=True)>
    Public Class CreateCustomerRequest
        ''' <summary>
        ''' The header element is named after this field and must be set on every request, because
        ''' the service refuses a call whose credentials do not match.
        ''' </summary>
        <MessageHeader> Public eWAYHeader As eWAYHeader
        <MessageBodyMember> Public Title, FirstName, LastName, Address, Suburb, State, Company, PostCode, Country, Email, Fax, Phone, Mobile, CustomerRef, JobDesc, Comments, URL, CCNumber, CCNameOnCard As String
        <MessageBodyMember> Public CCExpiryMonth, CCExpiryYear As Integer
    End Class

    <MessageContract(WrapperName:="CreateCustomerResponse", IsWrapped:=True)>
    Public Class CreateCustomerResponse
        ''' <summary>
        ''' The new customer's ID comes back as text, while the later requests take
        ''' managedCustomerID as a Long, so callers convert it.
        ''' </summary>
        <MessageBodyMember> Public CreateCustomerResult As String
    End Class

    <MessageContract(WrapperName:="UpdateCustomer", IsWrapped:=True)>
    Public Class UpdateCustomerRequest
        <MessageHeader> Public eWAYHeader As eWAYHeader
        <MessageBodyMember> Public managedCustomerID As Long
        <MessageBodyMember> Public Title, FirstName, LastName, Address, Suburb, State, Company, PostCode, Country, Email, Fax, Phone, Mobile, CustomerRef, JobDesc, Comments, URL, CCNumber, CCNameOnCard As String
        <MessageBodyMember> Public CCExpiryMonth, CCExpiryYear As Integer
    End Class

    <MessageContract(WrapperName:="UpdateCustomerResponse", IsWrapped:=True)>
    Public Class UpdateCustomerResponse
        ''' <summary>
        ''' True or False only, with no reason text.
        ''' </summary>
        <MessageBodyMember> Public UpdateCustomerResult As Boolean
    End Class

    <MessageContract(WrapperName:="QueryCustomer", IsWrapped:=True)>
    Public Class QueryCustomerRequest
        <MessageHeader> Public eWAYHeader As eWAYHeader
        <MessageBodyMember> Public managedCustomerID As Long
    End Class

    <MessageContract(WrapperName:="QueryCustomerResponse", IsWrapped:=True)>
    Public Class QueryCustomerResponse
        ''' <summary>
        ''' The card number in this result is masked, so it cannot be used to charge.
        ''' </summary>
        <MessageBodyMember> Public QueryCustomerResult As CreditCard
    End Class

    <MessageContract(WrapperName:="QueryCustomerByReference", IsWrapped:=True)>
    Public Class QueryCustomerByReferenceRequest
        <MessageHeader> Public eWAYHeader As eWAYHeader
        <MessageBodyMember> Public CustomerReference As String
    End Class

    <MessageContract(WrapperName:="QueryCustomerByReferenceResponse", IsWrapped:=True)>
    Public Class QueryCustomerByReferenceResponse
        <MessageBodyMember> Public QueryCustomerByReferenceResult As CreditCard
    End Class

    <MessageContract(WrapperName:="ProcessPayment", IsWrapped:=True)>
    Public Class ProcessPaymentRequest
        <MessageHeader> Public eWAYHeader As eWAYHeader
        <MessageBodyMember> Public managedCustomerID As Long
        ''' <summary>
        ''' Amount is an Integer, so the caller must pass it as a whole number.
        ''' </summary>
        <MessageBodyMember> Public amount As Integer
        <MessageBodyMember> Public invoiceReference, invoiceDescription As String
    End Class

    <MessageContract(WrapperName:="ProcessPaymentResponse", IsWrapped:=True)>
    Public Class ProcessPaymentResponse
        <MessageBodyMember> Public ewayResponse As CCPaymentResponse
    End Class

    <MessageContract(WrapperName:="ProcessPaymentWithCVN", IsWrapped:=True)>
    Public Class ProcessPaymentWithCVNRequest
        <MessageHeader> Public eWAYHeader As eWAYHeader
        <MessageBodyMember> Public managedCustomerID As Long
        <MessageBodyMember> Public amount As Integer
        ''' <summary>
        ''' cvn is the only field added to ProcessPayment's request.
        ''' </summary>
        <MessageBodyMember> Public invoiceReference, invoiceDescription, cvn As String
    End Class

    <MessageContract(WrapperName:="ProcessPaymentWithCVNResponse", IsWrapped:=True)>
    Public Class ProcessPaymentWithCVNResponse
        <MessageBodyMember> Public ewayResponse As CCPaymentResponse
    End Class

    <MessageContract(WrapperName:="ProcessPaymentWithBeagle", IsWrapped:=True)>
    Public Class ProcessPaymentWithBeagleRequest
        <MessageHeader> Public eWAYHeader As eWAYHeader
        <MessageBodyMember> Public managedCustomerID As Long
        <MessageBodyMember> Public amount As Integer
        ''' <summary>
        ''' ipAddress and billingCountry are added on top of the CVN request's fields.
        ''' </summary>
        <MessageBodyMember> Public invoiceReference, invoiceDescription, cvn, ipAddress, billingCountry As String
    End Class

    <MessageContract(WrapperName:="ProcessPaymentWithBeagleResponse", IsWrapped:=True)>
    Public Class ProcessPaymentWithBeagleResponse
        <MessageBodyMember> Public ewayResponse As CCPaymentResponse
    End Class

    <MessageContract(WrapperName:="QueryPayment", IsWrapped:=True)>
    Public Class QueryPaymentRequest
        <MessageHeader> Public eWAYHeader As eWAYHeader
        ''' <summary>
        ''' Only the customer ID is sent, so the answer covers all of that customer's payments.
        ''' </summary>
        <MessageBodyMember> Public managedCustomerID As Long
    End Class

    <MessageContract(WrapperName:="QueryPaymentResponse", IsWrapped:=True)>
    Public Class QueryPaymentResponse
        ''' <summary>
        ''' An array, which may be empty when the customer has no payments.
        ''' </summary>
        <MessageBodyMember> Public QueryPaymentResult As ManagedTransaction()
    End Class

End Namespace

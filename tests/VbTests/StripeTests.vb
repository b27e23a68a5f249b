' StripeResponseMonitor against the stand-ins of stubs/Checkout (Stripe API, PubNub, short-URL Lambda), the
' database and UDP. One monitor for the class: each checkout result is published once and handled once.
<Collection("ZeroTouch")>
Public Class StripeTests
    ''' <summary>
    ''' Collects every event the process receives. Received and Sent both lock the list, because
    ''' events arrive while a test is reading it.
    ''' </summary>
    Private Shared ReadOnly Events As New List(Of Udp.SlEventArgs)
    ''' <summary>
    ''' Shared by the whole class so that only one monitor subscribes. With one monitor per test
    ''' instance, a published result would be handled more than once.
    ''' </summary>
    Private Shared ReadOnly Monitor As ZeroTouchPaymentService.StripeResponseMonitor
    ''' <summary>
    ''' A new key for each test instance, so the Stripe objects created under it belong to this test
    ''' alone.
    ''' </summary>
    Private ReadOnly Key As String = "sk_test_" & Guid.NewGuid.ToString("N")
    Private ReadOnly Bank As New DAL.Models.BankAccount With {.StripeApikey = Key}
    Private ReadOnly Patient As New DAL.Models.Patient With {.PatientID = Guid.NewGuid, .ParentID = Guid.NewGuid}
    ''' <summary>
    ''' Goes into the session metadata and is matched in Sent, so events caused by other tests are
    ''' ignored.
    ''' </summary>
    Private ReadOnly RequestId As Guid = Guid.NewGuid
    Private ReadOnly ShortKey As String
    Private Shared ReadOnly StripeApi = ConfigurationManager.AppSettings("StripeApiBase"), PubNub = ConfigurationManager.AppSettings("PubNubAddress"), Lambda = ConfigurationManager.AppSettings("ShortUrlLambda")

    ''' <summary>
    ''' Runs once, before the first test. The handler is attached before the monitor is created, so
    ''' no event the monitor sends is missed.
    ''' </summary>
    Shared Sub New()
        ZeroTouchPaymentService.modLocalSettings.InitErrorSender()
        AddHandler Udp.SlEventsService.SharedSlEventsService.SlEventReceived, AddressOf Received
        Monitor = New ZeroTouchPaymentService.StripeResponseMonitor()
    End Sub

    Private Shared Sub Received(e As Udp.SlEventArgs)
        SyncLock Events
            Events.Add(e)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Saves the bank account and patient, then registers a short URL with the Lambda and keeps its
    ''' key. WaitForShortUrlDeleted later checks that handling a session removes that key.
    ''' </summary>
    Public Sub New()
        Bank.Save()
        Patient.Save()
        ShortKey = Http(Lambda & "/urls", "{""url"":""https://pay.example/checkout""}")("key")
    End Sub

    ''' <summary>
    ''' Downloads (GET) when body is Nothing and uploads the body (POST) otherwise. The response
    ''' must parse as a JSON object, or JObject.Parse throws.
    ''' </summary>
    Private Shared Function Http(url As String, Optional body As String = Nothing, Optional apiKey As String = Nothing) As JObject
        Using client As New Net.WebClient
            If apiKey IsNot Nothing Then client.Headers("Authorization") = "Bearer " & apiKey
            Return JObject.Parse(If(body Is Nothing, client.DownloadString(url), client.UploadString(url, body)))
        End Using
    End Function

    ''' <summary>Makes a Stripe object in the stand-in under this test's key, paid by a card.</summary>
    Private Function StripeObject(kind As String, Optional amount As Integer = 0) As String
        ' The card JSON is left without its final closing brace, so StripeObject can append an
        ' amount before closing it.
        Dim card = "{""payment_method"":{""card"":{""brand"":""visa"",""last4"":""4242"",""exp_month"":2,""exp_year"":2031}}"
        ' For an amount of 6000 the body ends in ,"amount":6000}; for 0 only the brace is added.
        ' The created object's id is returned.
        Return Http($"{StripeApi}/standin/{kind}", card & If(amount > 0, $",""amount"":{amount}}}", "}"), Key)("id")
    End Function

    ''' <summary>
    ''' Publishes a checkout session on the Session channel, carrying the metadata the monitor uses
    ''' to find the patient, bank account, ledgers and request, and whether to keep the card.
    ''' </summary>
    Private Sub PublishSession(ledgers As IEnumerable(Of DAL.Models.Ledger), saveForNextTime As Boolean, source As String, Optional setupIntent As String = Nothing, Optional paymentIntent As String = Nothing, Optional amount As Long = 0)
        ' LedgerIds are joined with commas; with no ledgers the value is an empty string.
        ' SaveForNextTime is written as "True" or "False".
        Dim metadata As New JObject From {{"PatientId", Patient.PatientID.ToString()}, {"BankAccountId", Bank.BankAccountID.ToString()},
            {"LedgerIds", String.Join(",", ledgers.Select(Function(l) l.LedgerID))}, {"SaveForNextTime", saveForNextTime.ToString()},
            {"RequestId", RequestId.ToString()}, {"Source", source}, {"DataKey", ShortKey}}
        Dim session As New JObject From {{"metadata", metadata}, {"setup_intent", setupIntent}, {"payment_intent", paymentIntent}, {"amount_total", amount}}
        Http(PubNub & "/publish/Session", session.ToString())
    End Sub

    ''' <summary>
    ''' Checks the condition every 100 ms and fails the test, naming what it waited for, once 20
    ''' seconds have passed.
    ''' </summary>
    Private Shared Sub WaitFor(what As String, condition As Func(Of Boolean))
        Dim until = Now.AddSeconds(20)
        Do Until condition()
            If Now > until Then Assert.Fail("Timed out waiting for " & what)
            Threading.Thread.Sleep(100)
        Loop
    End Sub

    ''' <summary>
    ''' Returns the parameters of the first event with this command, this Id and this test's
    ''' RequestId, or Nothing (through ?.) if no such event has arrived yet.
    ''' </summary>
    Private Function Sent(command As Udp.SlEventTypes, id As Guid) As Specialized.NameValueCollection
        SyncLock Events
            Return Events.FirstOrDefault(Function(e) e.Command = command AndAlso e.Id = id AndAlso e.Parameters("RequestId") = RequestId.ToString())?.Parameters
        End SyncLock
    End Function

    ''' <summary>
    ''' Returns the card stored for this patient and bank account. The Assert.Null checks rely on
    ''' Nothing coming back when none is stored.
    ''' </summary>
    Private Function Card() As StripeSl.PatientStripeCard
        Return StripeSl.PatientStripeCard.GetOne("PatientID = @p AND BankAccountID = @b", Nothing, New SqlParameter("@p", Patient.PatientID), New SqlParameter("@b", Bank.BankAccountID))
    End Function

    Private Sub WaitForShortUrlDeleted()
        ' Done once the Lambda's list of URLs no longer contains this test's key.
        WaitFor("the short URL deleted", Function() Http(Lambda & "/urls")(ShortKey) Is Nothing)
    End Sub

    ''' <summary>
    ''' daysAgo sets the ledger's date, which decides the order in which a payment is applied.
    ''' </summary>
    Private Function NewLedger(total As Decimal, daysAgo As Integer) As DAL.Models.Ledger
        Dim l As New DAL.Models.Ledger With {.PatientID = Patient.PatientID, .ParentID = Patient.ParentID, .Total = total, .LedgerDate = Today.AddDays(-daysAgo)}
        l.Save()
        Return l
    End Function

    <Fact>
    Public Sub CardCapture_KeepsTheCardAndSendsCardUpdated()
        ' A session with a setup intent and no ledgers is a card capture only, so nothing is paid.
        PublishSession({}, False, "WebPayments", setupIntent:=StripeObject("setup_intents"))
        WaitFor("Udp_CardUpdated", Function() Sent(Udp.SlEventTypes.Udp_CardUpdated, Patient.PatientID) IsNot Nothing)
        Assert.Equal("success", Sent(Udp.SlEventTypes.Udp_CardUpdated, Patient.PatientID)("Card capture"))
        ' The card's month 2 and year 2031 are stored as the last day of that month, 2031-02-28.
        Assert.Equal({"4242", "2031-02-28"}, {Card().Last4, Card().CardExpiry.ToString("yyyy-MM-dd")})
        WaitForShortUrlDeleted()
    End Sub

    <Fact>
    Public Sub Payment_PaysTheLedgersOldestFirstAndSendsLedgerUpdatedForEach()
        ' The newer ledger is 50, dated one day ago; the older is 30, dated five days ago.
        Dim newer = NewLedger(50, 1), older = NewLedger(30, 5)
        ' 6000 cents is 60.00, which is less than the 80 owed in total, so the order in which the
        ' ledgers are paid decides which one is settled.
        PublishSession({newer, older}, False, "WebPayments", paymentIntent:=StripeObject("payment_intents", 6000), amount:=6000)
        WaitFor("Udp_LedgerUpdated", Function() Sent(Udp.SlEventTypes.Udp_LedgerUpdated, newer.LedgerID) IsNot Nothing AndAlso Sent(Udp.SlEventTypes.Udp_LedgerUpdated, older.LedgerID) IsNot Nothing)
        Dim payment = DAL.Models.Payment.GetOneById(Guid.Parse(Sent(Udp.SlEventTypes.Udp_LedgerUpdated, newer.LedgerID)("PaymentId")))
        Assert.Equal(payment.PaymentID.ToString(), Sent(Udp.SlEventTypes.Udp_LedgerUpdated, older.LedgerID)("PaymentId"))
        Assert.Equal({"60.00", "4242", "ch_"}, {payment.Amount.ToString("0.00"), payment.CreditCardNumber, payment.ReceiptNumber.Substring(0, 3)})
        ' The older ledger is paid in full, the newer one with what is left.
        Assert.Equal({30D, 30D}, {New DAL.Models.Ledger(older.LedgerID).PaidAmount, New DAL.Models.Ledger(newer.LedgerID).PaidAmount})
        ' Of the 60, the older ledger takes all of its 30 and the newer takes the remaining 30 of
        ' its 50, so only the older ledger is marked Paid.
        Assert.Equal({True, False}, {New DAL.Models.Ledger(older.LedgerID).Paid, New DAL.Models.Ledger(newer.LedgerID).Paid})
        ' A session from WebPayments gives every junction a payment number starting with "WEB".
        Assert.All(DAL.Models.LedgerPaymentJunction.GetListByPaymentId(payment.PaymentID), Sub(j) Assert.StartsWith("WEB", j.PaymentNo))
        ' SaveForNextTime was False, so paying does not store the card.
        Assert.Null(Card())
        WaitForShortUrlDeleted()
    End Sub

    <Fact>
    Public Sub PaymentAndCapture_FromCheckout_PaysUnderItsOwnPrefixAndKeepsTheCard()
        Dim l = NewLedger(25, 2)
        ' A Checkout session with SaveForNextTime set both pays the ledger and stores the card,
        ' from a single session.
        PublishSession({l}, True, "Checkout", paymentIntent:=StripeObject("payment_intents", 2500), amount:=2500)
        WaitFor("Udp_CardUpdated", Function() Sent(Udp.SlEventTypes.Udp_CardUpdated, Patient.PatientID) IsNot Nothing)
        Assert.NotNull(Sent(Udp.SlEventTypes.Udp_LedgerUpdated, l.LedgerID))
        Assert.True(New DAL.Models.Ledger(l.LedgerID).Paid)
        ' The Checkout source gives the junction a payment number starting with "CO" in place of
        ' "WEB".
        Assert.StartsWith("CO", DAL.Models.LedgerPaymentJunction.GetListByLedgerId(l.LedgerID).Single().PaymentNo)
        Assert.Equal("4242", Card().Last4)
        WaitForShortUrlDeleted()
    End Sub

    <Fact>
    Public Sub CaptureFailure_SendsCardUpdatedWithTheStatusAndDetails()
        ' A failure is published on its own channel. The monitor passes its Status and Details on
        ' in the Udp_CardUpdated event for this patient.
        Dim failure As New JObject From {{"Status", "failed"}, {"RequestId", RequestId.ToString()}, {"Details", "Your card was declined."}, {"PatientId", Patient.PatientID.ToString()}}
        Http(PubNub & "/publish/CardCaptureFailResponse", failure.ToString())
        WaitFor("Udp_CardUpdated", Function() Sent(Udp.SlEventTypes.Udp_CardUpdated, Patient.PatientID) IsNot Nothing)
        Dim p = Sent(Udp.SlEventTypes.Udp_CardUpdated, Patient.PatientID)
        Assert.Equal({"failed", "Your card was declined."}, {p("Card capture"), p("Details")})
        ' A failed capture stores no card.
        Assert.Null(Card())
    End Sub
End Class

Option Explicit On
Imports StripeSl

''' <summary>
''' Listens on two subscriptions. Session messages are resolved into saving a card, paying ledgers,
''' or both, and then matching UDP events are sent. Failure messages are only relayed as a card
''' event and written to the file log.
''' </summary>
Public Class StripeResponseMonitor
  Private SubSession As PubnubSl.Subscription(Of Session)
  Private SubFail As PubnubSl.Subscription(Of CardCaptureFailResponse)

  Public Sub New()
    InitSubscriptions()
  End Sub

  ''' <summary>
  ''' Each subscription is created only while its field is Nothing, so a repeat call does not add a
  ''' second handler to the same event. Init runs before the handler is attached.
  ''' </summary>
  Private Sub InitSubscriptions()
    If SubSession Is Nothing Then
      SubSession = New PubnubSl.Subscription(Of Session)
      SubSession.Init()
      AddHandler SubSession.MessageReceived, AddressOf _pubnubSub_MessageReceived
    End If
    If SubFail Is Nothing Then
      SubFail = New PubnubSl.Subscription(Of CardCaptureFailResponse)
      SubFail.Init()
      AddHandler SubFail.MessageReceived, AddressOf PubNubSubFail_MessageReceived
    End If
  End Sub

  Private Sub _pubnubSub_MessageReceived(session As Session)
    ' Any exception from the processing chain is reported here and not rethrown, so it never
    ' reaches the subscription that raised the message.
    Try
      ProcessResponse(session)
    Catch ex As Exception
      modLocalSettings.ErrorSender.SendError("StripeResponseMonitor - _pubnubSub_MessageReceived", ex, Nothing)
    End Try
  End Sub

  Private Enum ResCases
    Capture
    Payment
    PaymentAndCapture
  End Enum

  Private Sub ProcessResponse(session As Session)
    Dim metadata As New GetSessionReq.MetadataClass(session.Metadata)
    Dim rcase As ResCases
    ' The case depends only on the metadata. With no ledger ids it is a card capture. With ledger
    ' ids and SaveForNextTime set, it pays and also stores the card. Otherwise it only pays. For
    ' example, two ledger ids with SaveForNextTime false give Payment.
    If metadata.LedgerIds.Count = 0 Then
      rcase = ResCases.Capture
    ElseIf metadata.SaveForNextTime Then
      rcase = ResCases.PaymentAndCapture
    Else
      rcase = ResCases.Payment
    End If

    Dim oPm As New PaymentMethod(metadata.PatientId, metadata.BankAccountId)
    Select Case rcase
      Case ResCases.Capture
        ' A capture looks up the payment method through the session's SetupIntentId. Both payment
        ' cases use PaymentIntentId instead.
        Dim pm = oPm.GetFromSetupIntentId(session.SetupIntentId)
        SetCard(metadata, pm)
        SendUdpCardCaptured(metadata)
        Exit Select

      Case ResCases.Payment
        Dim piPm = oPm.GetFromPaymentIntentId(session.PaymentIntentId)
        Dim allocatorRes = PayLedgers(metadata, session.AmountTotal, piPm)
        SendUdpLedgersUpdated(metadata, allocatorRes)
        Exit Select

      Case ResCases.PaymentAndCapture
        Dim piPm = oPm.GetFromPaymentIntentId(session.PaymentIntentId)
        Dim allocatorRes = PayLedgers(metadata, session.AmountTotal, piPm)
        SendUdpLedgersUpdated(metadata, allocatorRes)
        ' The card is stored after the ledgers are paid, using the payment method that came back
        ' with the payment intent.
        SetCard(metadata, piPm.Pm)
        SendUdpCardCaptured(metadata)
        Exit Select

    End Select
    ' Runs after whichever case was taken. If any earlier step throws, this line is skipped and
    ' the error goes to the caller's handler.
    Lambda.DeleteShortUrl(metadata.DataKey)
  End Sub

  Private Sub SendUdpCardCaptured(metadata As GetSessionReq.MetadataClass)
    Dim ht As New Collections.Specialized.NameValueCollection() From {
      {"Card capture", "success"},
      {"RequestId", metadata.RequestId.ToString()}
    }
    ' The card event is keyed by patient id and carries the RequestId so the receiver can match it
    ' to its request.
    SendUdp(Udp.SlEventTypes.Udp_CardUpdated, metadata.PatientId, ht)
  End Sub

  Private Sub SendUdpLedgersUpdated(metadata As GetSessionReq.MetadataClass, allocatorRes As Accounts.AllocatePayment.Res)
    ' Sends one ledger event per ledger id, each with the same RequestId, PatientId and PaymentId.
    ' If allocatorRes is Nothing, the null-conditional yields Nothing and CleanString falls back
    ' to its empty default.
    metadata.LedgerIds.ForEach(
      Sub(ledgerId)
        SendUdp(Udp.SlEventTypes.Udp_LedgerUpdated,
                ledgerId,
                New Collections.Specialized.NameValueCollection() From {
                  {"RequestId", metadata.RequestId.ToString()},
                  {"PatientId", metadata.PatientId.ToString()},
                  {"PaymentId", DAL.Clean.CleanString(allocatorRes?.Payment.PaymentID, "")}}
        )
      End Sub
    )
  End Sub

  Private Sub SetCard(metadata As GetSessionReq.MetadataClass, pm As Stripe.PaymentMethod)
    ' create the PatientStripeConfig
    Dim bankAccount = DAL.Models.BankAccount.GetOneById(metadata.BankAccountId)
    Dim pStripeDb As New PatientStripeConfig(metadata.PatientId, metadata.BankAccountId, bankAccount.StripeApikey)
    pStripeDb.SetCard(pm)
  End Sub

  Private Function PayLedgers(metadata As GetSessionReq.MetadataClass, amountRaw As Long?, piPm As PaymentMethod.PiPm) As Accounts.AllocatePayment.Res
    ' Only a Source of exactly "Checkout" gets the Checkout prefix. Every other value gets
    ' WebPayments.
    Dim pp = If(metadata.Source = "Checkout", DAL.Models.SystemSettings.PaymentPrefixes.Checkout, DAL.Models.SystemSettings.PaymentPrefixes.WebPayments)

    Dim allocator As New Accounts.AllocatePayment With {.Source = metadata.Source,
                                                        .Amount = CDec(DAL.Clean.CleanNumberLong(amountRaw)) / 100,
                                                        .BankAccountId = metadata.BankAccountId,
                                                        .Ledgers = DAL.Models.Ledger.GetList(DAL.DatabaseUtils.CreateWhereInClause("LedgerID", metadata.LedgerIds, False), Nothing),
                                                        .Last4 = piPm.Pm.Card.Last4,
                                                        .CardExpiry = PaymentMethod.GetExpiryDate(piPm.Pm),
                                                        .Patient = DAL.Models.Patient.GetCachedPatient(metadata.PatientId, 10),
                                                        .PaymentPrefix = pp,
                                                        .ReceiptNumber = piPm.GetChargeId()}
    Return allocator.Allocate()
  End Function

  Private Sub PubNubSubFail_MessageReceived(message As CardCaptureFailResponse)
    Try
      ' A failure is reported as the same card-updated event as a success, but with the message's
      ' status and details instead of "success".
      Dim ht As New Collections.Specialized.NameValueCollection() From {
        {"Card capture", message.Status},
        {"RequestId", message.RequestId.ToString()},
        {"Details", message.Details}}
      SendUdp(Udp.SlEventTypes.Udp_CardUpdated, message.PatientId, ht)
      WriteToFileLog("PubNubSubFail_MessageReceived", message.ToArray())
    Catch ex As Exception
      modLocalSettings.ErrorSender.SendError("StripeResponseMonitor - PubNubSubFail_MessageReceived", ex, Nothing)
    End Try
  End Sub
End Class

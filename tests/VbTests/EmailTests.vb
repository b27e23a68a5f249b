' Tests of ZTEmail.SendMessages and EmailSms, against the SMTP sink (stubs/SmtpSink, keeping mail in $RUN/mail)
' that the shipped SmtpServers row points at, with the shipped SMS provider domain "sms.example".
<Collection("ZeroTouch")>
Public Class EmailTests
    ''' <summary>
    ''' RUN sets the base folder. Without it the relative "run" is used, resolved against the
    ''' current directory.
    ''' </summary>
    Private Shared ReadOnly Mail As String = IO.Path.Combine(If(Environment.GetEnvironmentVariable("RUN"), "run"), "mail")

    ''' <summary>
    ''' xUnit makes a new instance for each test, so these shared settings are reset before every
    ''' test. The Collection attribute keeps tests in that collection from running in parallel over
    ''' them.
    ''' </summary>
    Public Sub New()
        ZeroTouchPaymentService.modLocalSettings.conSLDBConnectionString = DAL.Properties.NormevoConnectionString
        ZeroTouchPaymentService.modLocalSettings.PracticeName = "Demo Practice"
        ZeroTouchPaymentService.modLocalSettings.PracticeTelephone = "02 9999 0000"
        ZeroTouchPaymentService.modLocalSettings.InitErrorSender()
        ' Tests that set debug mode restore it in Finally. Resetting it here also covers a test
        ' that stopped before reaching that.
        ZeroTouchPaymentService.modLocalSettings.ForceDebugMode = False
    End Sub

    ''' <summary>
    ''' Each patient gets a random last name, email and mobile, so the messages and log entries
    ''' found belong to this test alone. Passing "" rather than Nothing keeps an empty value.
    ''' </summary>
    Private Shared Function Ntp(Optional email As String = Nothing, Optional mobile As String = Nothing) As DAL.Models.NeedsToPay
        ' Next gives 8 digits, so with "04" the mobile number has 10 digits.
        Dim p As New DAL.Models.Patient With {.FirstName = "Jo", .LastName = Guid.NewGuid().ToString("N"),
            .Email = If(email, $"jo.{Guid.NewGuid():N}@mail.example"), .MobilePhone = If(mobile, "04" & New Random().Next(10000000, 99999999))}
        p.Save()
        ' Amount 12.5 is what the SMS is expected to show as "$12.5".
        Return New DAL.Models.NeedsToPay With {.NeedsToPayID = Guid.NewGuid(), .PatientID = p.PatientID, .Amount = 12.5D, .CCHolderName = "Jo Smith",
            .CCNumber = "4111111111111111", .CCExpiryMonth = "11", .CCExpiryYear = "2030", .PatientEmail = p.Email, .PatientMobilePhone = p.MobilePhone}
    End Function

    ''' <summary>The messages the sink kept for this recipient, headers and body (a base64 body decoded).</summary>
    Private Shared Function Sent(recipient As String) As List(Of String)
        ' No mail folder yet means nothing was sent, not an error.
        If Not IO.Directory.Exists(Mail) Then Return New List(Of String)
        ' The sink records each recipient in an X-Rcpt-To header. Matching with the trailing CRLF
        ' stops an address from matching a longer one that starts with it.
        Return IO.Directory.GetFiles(Mail).Select(Function(f) IO.File.ReadAllText(f)).Where(Function(m) m.Contains("X-Rcpt-To: " & recipient & vbCrLf)).
            Select(Function(m)
                       ' The headers end at the first blank line, and the body follows.
                       Dim headers = m.Substring(0, m.IndexOf(vbCrLf & vbCrLf))
                       If Not headers.Contains("Content-Transfer-Encoding: base64") Then Return m
                       ' Line breaks are removed before decoding because base64 bodies are
                       ' wrapped. The decoded body is then joined to the headers with one CRLF.
                       Return headers & vbCrLf & Text.Encoding.UTF8.GetString(Convert.FromBase64String(m.Substring(headers.Length).Replace(vbCrLf, "")))
                   End Function).ToList()
    End Function

    Private Shared Function Sms(ntp As DAL.Models.NeedsToPay) As List(Of String)
        ' An SMS is sent as email to the mobile number at the provider domain.
        Return Sent(ntp.PatientMobilePhone & "@sms.example")
    End Function

    Private Shared Function Reported(ntp As DAL.Models.NeedsToPay) As Boolean
        Dim file = ZeroTouchPaymentService.modLocalSettings.ErrorSender.LogFile
        Dim log = If(IO.File.Exists(file), IO.File.ReadAllText(file), "")
        ' Any mention of either id in the error log counts as reported.
        Return log.Contains(ntp.PatientID.ToString()) OrElse log.Contains(ntp.NeedsToPayID.ToString())
    End Function

    <Theory>
    <InlineData(ZeroTouchPaymentService.ZtEmailType.CcExpiryWarning, "Demo Practice - Your credit card is expiring soon", "Please contact us to update your credit card details", False)>
    <InlineData(ZeroTouchPaymentService.ZtEmailType.CcDeclined, "Demo Practice - Credit card payment for Jo {0} was declined by the bank", "Reason for failure: Do Not Honour", True)>
    <InlineData(ZeroTouchPaymentService.ZtEmailType.CcInvalidCard, "Demo Practice - Unable to process credit card payment for Jo {0}", "could not be processed.", True)>
    <InlineData(ZeroTouchPaymentService.ZtEmailType.PpDeclined, "Demo Practice - Unable to process PayPal payment for Jo {0}", "PayPal payment for Jo {0}", True)>
    <InlineData(ZeroTouchPaymentService.ZtEmailType.EWayDeclined, "Demo Practice - Unable to process payment for Jo {0}", "Reason for failure: Do Not Honour", True)>
    Public Sub SendMessagesSendsEachTypesEmailAndTheSmsForFailures(type As ZeroTouchPaymentService.ZtEmailType, subject As String, body As String, failure As Boolean)
        Dim n = Ntp()
        Dim last = DAL.Models.Patient.GetOneById(n.PatientID).LastName
        ' The reason text appears in the body, as in "Reason for failure: Do Not Honour".
        ZeroTouchPaymentService.ZTEmail.SendMessages(n, "Do Not Honour", type, "Do Not Honour")
        Dim email = Assert.Single(Sent(n.PatientEmail))
        Assert.Contains("Subject: " & String.Format(subject, last), email)
        Assert.Contains(String.Format(body, last), email)
        ' For failure types, reception gets the same message, seen as a second X-Rcpt-To in the
        ' same file.
        Assert.Equal(failure, email.Contains("X-Rcpt-To: reception@demo-practice.example"))
        Assert.Equal(If(failure, 1, 0), Sms(n).Count)
        If failure Then Assert.Contains("for $12.5 ", Sms(n)(0))
        ' Each message is logged as an EmailSmsItems row with a state. A failure gives two rows
        ' (email and SMS); the expiry warning gives one.
        Dim logged = DAL.DatabaseUtils.GetDataTable("SELECT i.MessageType, i.Status, s.Status AS State FROM EmailSmsItems i JOIN EmailSmsItemStates s ON s.EmailSmsItemID = i.EmailSmsItemID WHERE i.PatientID = @p", New SqlParameter("@p", n.PatientID))
        Assert.Equal(If(failure, 2, 1), logged.Rows.Count)
        Assert.All(logged.Rows.Cast(Of DataRow), Sub(r) Assert.Equal("Sent", r("State")))
        Assert.False(Reported(n))
    End Sub

    <Fact>
    Public Sub PatientWithNoMobileGetsTheEmailOnly()
        ' An empty mobile, not Nothing, stops the SMS and leaves one logged item.
        Dim n = Ntp(mobile:="")
        ZeroTouchPaymentService.ZTEmail.SendMessages(n, "", ZeroTouchPaymentService.ZtEmailType.CcDeclined, "Declined")
        Assert.Single(Sent(n.PatientEmail))
        Assert.Equal(1, DAL.DatabaseUtils.GetDataTable("SELECT * FROM EmailSmsItems WHERE PatientID = @p", New SqlParameter("@p", n.PatientID)).Rows.Count)
        Assert.False(Reported(n))
    End Sub

    <Fact>
    Public Sub NoSmsProviderSkipsTheSmsWithoutReporting()
        ' The cached settings object is changed in place, so SendMessages sees the empty domain.
        ' Finally restores it for later tests.
        Dim ss = DAL.Models.SystemSettings.GetCachedSystemSettings(10)
        Dim domain = ss.SmsProviderDomain
        ss.SmsProviderDomain = ""
        Try
            Dim n = Ntp()
            ZeroTouchPaymentService.ZTEmail.SendMessages(n, "", ZeroTouchPaymentService.ZtEmailType.CcInvalidCard)
            Assert.Single(Sent(n.PatientEmail))
            Assert.Empty(Sms(n))
            Assert.False(Reported(n))
        Finally
            ss.SmsProviderDomain = domain
        End Try
    End Sub

    <Fact>
    Public Sub InvalidPatientAddressGoesToTheFileLogOnly()
        Dim n = Ntp(email:="not-an-address")
        ZeroTouchPaymentService.ZTEmail.SendMessages(n, "", ZeroTouchPaymentService.ZtEmailType.CcDeclined, "Declined")
        ' An invalid address is written to the event log file and not to ErrorSender. The SMS
        ' still goes out.
        Dim log = IO.File.ReadAllText(ZeroTouchPaymentService.ztpEventLog.LogFile())
        ' Only text after the last "ZTEmail - SendEmail" entry is searched, so older entries
        ' cannot match.
        Assert.Contains("Patient Email is not valid", log.Substring(log.LastIndexOf("ZTEmail - SendEmail")))
        Assert.Contains($"PatientID: {n.PatientID}", log)
        Assert.False(Reported(n))
        Assert.Single(Sms(n))
    End Sub

    <Fact>
    Public Sub DebugModeSendsNothing()
        ' Finally turns debug mode off again even if an assertion fails.
        ZeroTouchPaymentService.modLocalSettings.ForceDebugMode = True
        Try
            Dim n = Ntp()
            ZeroTouchPaymentService.ZTEmail.SendMessages(n, "", ZeroTouchPaymentService.ZtEmailType.CcDeclined, "Declined")
            Assert.Empty(Sent(n.PatientEmail))
            Assert.Empty(Sms(n))
        Finally
            ZeroTouchPaymentService.modLocalSettings.ForceDebugMode = False
        End Try
    End Sub
End Class

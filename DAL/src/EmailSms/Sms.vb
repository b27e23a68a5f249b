Namespace EmailSms
    ''' <summary>
    ''' A text message, sent as an email to the patient's mobile number at the SMS provider's domain
    ''' (SystemSettings.SmsProviderDomain), through the SMTP server of its email type.
    ''' </summary>
    Public Class Sms
        Public Property PatientId As Guid
        Public Property Message As String = ""
        Public Property GeneratedBy As String = ""
        Public Property EmailType As DAL.Models.SmtpServer.EmailTypes = DAL.Models.SmtpServer.EmailTypes.Marketing

        Public Sub SendToPatient(source As String, userId As Guid?)
            Dim domain = DAL.Models.SystemSettings.GetCachedSystemSettings(10).SmsProviderDomain
            If String.IsNullOrWhiteSpace(domain) Then Throw New Exception("SMS Provider not configured")
            Dim mobile = New String(If(DAL.Models.Patient.GetOneById(PatientId)?.MobilePhone, "").Where(AddressOf Char.IsDigit).ToArray())
            If mobile = "" Then Throw New Exception($"Patient mobile number is not valid (patient {PatientId})")
            Dim mail As New Email With {.Body = Message, .PatientId = PatientId, .GeneratedBy = GeneratedBy}
            mail.Deliver(New Net.Mail.MailAddress($"{mobile}@{domain.Trim()}"), EmailType, "SMS", source, userId)
        End Sub
    End Class
End Namespace

Namespace EmailSms
    ''' <summary>
    ''' An email sent through the SMTP server that its email type selects, logged in EmailSmsItems and
    ''' EmailSmsItemStates (the tables the ZeroTouch service's ApplyDbUpdates creates).
    ''' </summary>
    Public Class Email
        ''' <summary>FromPractice sends as the practice's address; Marketing as the SMTP server's account (its Username) when it has one.</summary>
        Public Enum FromOptions
            FromPractice
            Marketing
        End Enum

        Public Property Subject As String = ""
        Public Property Body As String = ""
        Public Property From As FromOptions = FromOptions.FromPractice
        ''' <summary>
        ''' Deliver overwrites this with its emailType argument, so a value set beforehand doesn't
        ''' choose the server.
        ''' </summary>
        Public Property EmailType As DAL.Models.SmtpServer.EmailTypes = DAL.Models.SmtpServer.EmailTypes.Normal
        ''' <summary>
        ''' When set, the practice address is added as CC, and it also appears in the logged To
        ''' column after the recipient.
        ''' </summary>
        Public Property CcToPractice As Boolean
        ''' <summary>
        ''' Send uses it to look up the address, and Log stores it as PatientID, writing NULL when
        ''' it is Guid.Empty.
        ''' </summary>
        Public Property PatientId As Guid
        ''' <summary>
        ''' Only logged, cut to 100 characters.
        ''' </summary>
        Public Property GeneratedBy As String = ""

        ''' <summary>
        ''' Sends to the patient's email address; throws "Patient Email is not valid" when it has none
        ''' that parses.
        ''' </summary>
        Public Sub Send(emailType As DAL.Models.SmtpServer.EmailTypes, source As String, userId As Guid?)
            ' A patient that isn't found and one with no email both become an empty string.
            ' MailAddress rejects that, so both end in the same "not valid" exception.
            Dim address = If(DAL.Models.Patient.GetOneById(PatientId)?.Email, "").Trim()
            Dim [to] As Net.Mail.MailAddress
            Try
                [to] = New Net.Mail.MailAddress(address)
            Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is ArgumentException
                Throw New Exception($"Patient Email is not valid: '{address}' (patient {PatientId})", ex)
            End Try
            Send([to], emailType, source, userId)
        End Sub

        ''' <summary>
        ''' Sends to an explicit address and logs it with the message type "Email".
        ''' </summary>
        Public Sub Send([to] As Net.Mail.MailAddress, emailType As DAL.Models.SmtpServer.EmailTypes, source As String, userId As Guid?)
            Deliver([to], emailType, "Email", source, userId)
        End Sub

        ''' <summary>
        ''' Friend so that Sms can reuse it with the message type "SMS". It sends synchronously, and
        ''' once the message is built it writes one log entry whether client.Send succeeds or fails.
        ''' </summary>
        Friend Sub Deliver([to] As Net.Mail.MailAddress, emailType As DAL.Models.SmtpServer.EmailTypes, messageType As String, source As String, userId As Guid?)
            Me.EmailType = emailType
            Dim ss = DAL.Models.SystemSettings.GetCachedSystemSettings(10)
            Dim server = DAL.Models.SmtpServer.GetCurrent(emailType, 10)
            ' Checked before any message is built, so a missing server throws without writing a
            ' log entry.
            If server Is Nothing Then Throw New Exception($"No SMTP server set for {emailType} email")
            ' If the practice email setting doesn't parse, this throws as well, again before
            ' anything is logged.
            Dim practice As New Net.Mail.MailAddress(ss.PracticeEmail, ss.PracticeName)
            ' Log runs inside this Using, so msg is still undisposed when its addresses, subject
            ' and body are read for the log.
            Using msg As New Net.Mail.MailMessage With {
                    .From = If(From = FromOptions.FromPractice OrElse String.IsNullOrEmpty(server.Username), practice, New Net.Mail.MailAddress(server.Username, ss.PracticeName)),
                    .Subject = Subject, .Body = Body}
                msg.To.Add([to])
                If CcToPractice Then msg.CC.Add(practice)
                Dim status = "Sent", details = source
                Try
                    Using client As New Net.Mail.SmtpClient(server.ServerName, server.Port)
                        ' Credentials are set only when the server has a Username. Otherwise the
                        ' client sends without them.
                        If Not String.IsNullOrEmpty(server.Username) Then client.Credentials = New Net.NetworkCredential(server.Username, server.Password)
                        client.Send(msg)
                    End Using
                Catch ex As Exception
                    ' The logged details join source with the exception message. Throw then
                    ' rethrows the original exception after Finally has logged it.
                    status = "Failed" : details = $"{source}: {ex.Message}"
                    Throw
                Finally
                    ' If Log throws here, its exception replaces any exception from sending.
                    Log(msg, messageType, emailType.ToString(), status, details, userId)
                End Try
            End Using
        End Sub

        Private Sub Log(msg As Net.Mail.MailMessage, messageType As String, category As String, status As String, details As String, userId As Guid?)
            Dim itemId = Guid.NewGuid()
            ' Builds a parameter and turns Nothing into DBNull, so a missing userId or PatientID
            ' is stored as NULL.
            Dim p = Function(name As String, value As Object) New SqlParameter(name, If(value, DBNull.Value))
            Using cn As New SqlConnection(DAL.Properties.NormevoConnectionString)
                cn.Open()
                ' Both inserts run as one batch on a new connection without a transaction. The
                ' state row points at the item through the same @id.
                Using cmd As New SqlCommand("INSERT INTO EmailSmsItems (EmailSmsItemID, [From], [To], Body, Subject, GeneratedBy, DateCreated, MessageType, MessageCategory, Status, StatusDate, UserID, PatientID, BatchID) " &
                        "VALUES (@id, @from, @to, @body, @subject, @generatedBy, @now, @type, @category, @status, @now, @userId, @patientId, @batchId); " &
                        "INSERT INTO EmailSmsItemStates (EmailSmsItemStateID, EmailSmsItemID, Status, StatusDate, Details, UserID) VALUES (@stateId, @id, @status, @now, @details, @userId)", cn)
                    ' Text values are cut with TrimStringWithEllipsis to 500 characters, or 100
                    ' for GeneratedBy. The single @now fills both DateCreated and StatusDate, so
                    ' the two always match.
                    cmd.Parameters.AddRange({p("@id", itemId), p("@stateId", Guid.NewGuid()), p("@from", msg.From.Address),
                        p("@to", DAL.Clean.TrimStringWithEllipsis(String.Join(", ", msg.To.Concat(msg.CC).Select(Function(a) a.Address)), 500)),
                        p("@body", DAL.Clean.TrimStringWithEllipsis(msg.Body, 500)), p("@subject", DAL.Clean.TrimStringWithEllipsis(msg.Subject, 500)),
                        p("@generatedBy", DAL.Clean.TrimStringWithEllipsis(GeneratedBy, 100)), p("@now", Now), p("@type", messageType), p("@category", category),
                        p("@status", status), p("@details", DAL.Clean.TrimStringWithEllipsis(details, 500)), p("@userId", userId),
                        p("@patientId", If(PatientId = Guid.Empty, Nothing, CType(PatientId, Object))), p("@batchId", Guid.Empty)})
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub
    End Class
End Namespace

' Sends zero-touch payment notices for one NeedsToPay record. SendMessages wraps the record in a
' ZtEmailPatient, picks a subject and a body builder by ZtEmailType, then passes the body to
' SendEmail. For every type except the expiry warning, it also sends a short text through SendSms.
' The body builders only assemble strings from the wrapped patient, the NeedsToPay expiry fields
' and the caller's message or bank response. Each send step catches and reports its own failures,
' with AppendPatientToAdditionalInfo adding patient details, and SendMessages catches anything
' else, such as an error while building a body.
Imports DAL
Imports DAL.Models

Public Class ZTEmail
	Public Shared Sub SendMessages(ntp As NeedsToPay, Optional message As String = "",
	                               Optional mailOption As ZtEmailType = ZtEmailType.CcExpiryWarning, Optional bankResponse As String = "")
		' Returns before the patient wrapper is built, so in debug mode nothing is sent and
		' nothing is logged.
		If IsDebugMode() Then Return ' if debug mode then don't generate any emails

		Try
			Dim subject As String
			' One wrapper feeds the subject, the body and the SMS. Any exception from building it
			' or a body lands in the catch below, so neither email nor SMS goes out for that call.
			Dim p = New ZtEmailPatient(ntp)
			Dim msg As String
			Select Case mailOption
				Case ZtEmailType.CcExpiryWarning
					subject = p.PracticeName & " - Your credit card is expiring soon"
					msg = CC_ExpiryWarningMessage(message, p, ntp)
					' Only this case sends without a copy to the practice (last argument False);
					' every failure case below copies the practice.
					SendEmail(subject, msg, p, False)

				Case ZtEmailType.CcDeclined
					' send email to patient
					subject = p.PracticeName & " - Credit card payment for " & p.PatientName & " was declined by the bank"

					msg = CC_DeclinedMessage(message, p, ntp, bankResponse)
					' SendEmail catches its own errors, so the SMS below is still attempted when
					' the email fails.
					SendEmail(subject, msg, p, True)

					'send SMS
					Dim smsmsg As String = "Your credit card payment for $" & p.PendingAmount & " was declined by your bank. Please contact " & p.PracticeName & " on " & p.PracticePhone
					' The SMS puts the amount's default string form after a literal dollar sign
					' rather than using the email's currency format, so an amount of 25.5 reads
					' $25.5 here.
					SendSms(p, smsmsg)

				Case ZtEmailType.CcInvalidCard
					' send email
					subject = p.PracticeName & " - Unable to process credit card payment for " & p.PatientName

					' This builder puts the caller's message on its Reason for failure line;
					' bankResponse is not used for this type.
					msg = CC_InvalidCardMessage(message, p, ntp)
					SendEmail(subject, msg, p, True)

					'send SMS
					Dim smsmsg As String = "Your credit card payment for $" & p.PendingAmount & " could not be processed. Please contact " & p.PracticeName & " on " & p.PracticePhone
					SendSms(p, smsmsg)

				Case ZtEmailType.PpDeclined
					subject = p.PracticeName & " - Unable to process PayPal payment for " & p.PatientName

					' The PayPal and eWay builders take no caller message; only bankResponse
					' appears as the reason.
					msg = PP_DeclinedMessage(p, ntp, bankResponse)
					SendEmail(subject, msg, p, True)

					Dim smsmsg As String = "Your PayPal payment for $" & p.PendingAmount & " could not be processed. Please contact " & p.PracticeName & " on " & p.PracticePhone
					SendSms(p, smsmsg)

				Case ZtEmailType.EWayDeclined
					subject = p.PracticeName & " - Unable to process payment for " & p.PatientName

					msg = eWay_DeclinedMessage(p, ntp, bankResponse)
					SendEmail(subject, msg, p, True)

					Dim smsmsg As String = "Your Credit Card payment for $" & p.PendingAmount & " could not be processed. Please contact " & p.PracticeName & " on " & p.PracticePhone
					SendSms(p, smsmsg)

			End Select

		Catch ex As Exception
			' Context lines for the report; the NeedsToPay record is identified by its ID only.
			Dim additionalInfo As New List(Of String)
			additionalInfo.Add($"message: {message}")
			additionalInfo.Add($"ccDetails: {ntp.NeedstoPayID}")
			additionalInfo.Add($"mailOption: {mailOption}")
			additionalInfo.Add($"bankResponse: {bankResponse}")
			LogAndReportException("ZtEmail - SendMessages", ex, additionalInfo.ToArray())
		End Try

	End Sub

	Private Shared Sub SendSms(patient As ZtEmailPatient, smsMessage As String)
		' A blank or missing mobile number means no SMS at all, and nothing is logged.
		If String.IsNullOrWhiteSpace(patient.MobilePhone) Then Return
		Try
			Dim sms = New EmailSms.Sms() With {
				.PatientId = patient.PatientId,
				.Message = smsMessage,
				.GeneratedBy = "Zero Touch Service",
				.EmailType = SmtpServer.GetDefaultSmsSmtp()
			}
			sms.SendToPatient("SendSms", Nothing)
		Catch e As Exception
			' Only this exact message is dropped silently as a normal state. Any other failure is
			' reported with patient context.
			If e.Message = "SMS Provider not configured" Then
				Return
			End If
			Dim additionalInfo As New List(Of String)
			additionalInfo.Add($"smsMessage: {smsMessage}")
			additionalInfo.Add($"patient is nothing: {patient Is Nothing}")
			AppendPatientToAdditionalInfo(patient, additionalInfo)
			LogAndReportException("ZTEmail - SendSms", e, additionalInfo.ToArray())
		End Try
	End Sub

	''' <summary>
	''' Adds patient identification lines to a report list; a Nothing wrapper adds none.
	''' </summary>
	Private Shared Sub AppendPatientToAdditionalInfo(emailPatient As ZtEmailPatient, additionalInfo As List(Of String))
		If emailPatient Is Nothing Then
			Return
		End If

		' This loads the patient record again only so the name appears in the error report. It
		' runs inside the callers' catch blocks, so a record that is missing or can't be read
		' leaves the name out.
		Dim patientRecord As Patient = Nothing
		Try
			patientRecord = Patient.GetOneById(emailPatient.PatientId)
		Catch ex As Exception
			additionalInfo.Add($"Patient not read: {ex.Message}")
		End Try
		additionalInfo.Add($"PatientID: {emailPatient.PatientId}")
		additionalInfo.Add($"MobilePhone: {emailPatient.MobilePhone}")
		' The null-conditional call leaves the name blank when the read failed or returned
		' Nothing.
		additionalInfo.Add($"Patient name: {patientRecord?.FullName()}")
	End Sub

	Private Shared Sub SendEmail(subject As String, message As String, patient As ZtEmailPatient, ccToPractice As Boolean)
		Try
			Dim email = New EmailSms.Email() With
				{
					.Subject = subject,
					.Body = message,
					.From = EmailSms.Email.FromOptions.FromPractice,
					.CcToPractice = ccToPractice,
					.PatientId = patient.PatientId,
					.GeneratedBy = "Zero Touch Service"
				}
			' FromPractice and CcToPractice set the sender and the practice copy; the message goes
			' out as the Normal email type.
			email.Send(SmtpServer.EmailTypes.Normal, "SendEmail", Nothing)
		Catch ex As Exception
			Dim additionalInfo As New List(Of String)
			additionalInfo.Add($"subject: {subject}")
			' The whole body is logged, including the masked card line and expiry.
			additionalInfo.Add($"message: {message}")
			additionalInfo.Add($"patient is nothing: {patient Is Nothing}")
			AppendPatientToAdditionalInfo(patient, additionalInfo)
			Dim ignoredErrors As New List(Of String)
			ignoredErrors.Add("Patient Email is not valid")
			' Matching is by substring, so any exception whose message contains a listed text goes
			' only to the file log instead of being reported. Add entries to the list to quiet
			' other known errors the same way.
			If ignoredErrors.Any(Function(ignore) ex.Message.Contains(ignore)) Then
				WriteToFileLog("ZTEmail - SendEmail", ex, additionalInfo.ToArray())
			Else
				LogAndReportException("ZTEmail - SendEmail", ex, additionalInfo.ToArray())
			End If
		End Try
	End Sub

	Private Shared Function CC_ExpiryWarningMessage(message As String, patient As ZtEmailPatient, ntp As NeedsToPay) As String
		' A non-empty caller message becomes the opening paragraph; an empty one leaves the body
		' starting with the blank lines that follow.
		If message <> "" Then message += vbCrLf & vbCrLf

		message += vbCrLf & vbCrLf & "Please contact us to update your credit card details"
		message += vbCrLf
		message += vbCrLf & "Stored credit card details"
		message += vbCrLf & "----------------------------"
		message += vbCrLf & "Name of Card Holder : " & patient.CcHolderName.Trim
		' Right keeps the last four characters of the trimmed number, so a number ending 5678
		' shows **** **** **** 5678, and a shorter number appears whole. Trim on a Nothing number
		' throws, which SendMessages catches.
		message += vbCrLf & "Card Number : **** **** **** " & Right(patient.CcNumber.Trim, 4)
		message += vbCrLf & "Expiry Date : " & ntp.CCExpiryMonth & "/" & ntp.CCExpiryYear
		message += vbCrLf & vbCrLf

		message += vbCrLf & patient.PracticeName
		message += vbCrLf & patient.PracticeAddress
		message += vbCrLf & patient.PracticeEmail
		message += vbCrLf & patient.PracticePhone

		message += vbCrLf
		message += vbCrLf & vbCrLf & "******** End of Email *********"
		message += vbCrLf & vbCrLf & "This is an automatically generated email"
		Return message
	End Function

	Private Shared Function CC_DeclinedMessage(message As String, patient As ZtEmailPatient, ntp As NeedsToPay, bankResponse As String) As String
		If message <> "" Then message += vbCrLf & vbCrLf
		message += "Credit card payment for " & patient.PatientName
		message += " at " & patient.PracticeName & " was declined by the bank."

		message += vbCrLf
		message += vbCrLf & "Please contact us on " & patient.PracticePhone & " to resolve the matter."

		message += vbCrLf
		message += vbCrLf & "Transaction Details"
		message += vbCrLf & "----------------------------"
		message += vbCrLf & "Name of Card Holder : " & patient.CcHolderName
		message += vbCrLf & "Card Number : **** **** **** " & Right(patient.CcNumber.Trim, 4)
		message += vbCrLf & "Expiry Date : " & ntp.CCExpiryMonth & "/" & ntp.CCExpiryYear
		' ToString("C") applies the current culture's currency symbol and decimal places.
		message += vbCrLf & "Pending Amount : " & patient.PendingAmount.ToString("C")
		message += vbCrLf & "Reason for failure: " & bankResponse
		message += vbCrLf & vbCrLf

		message += vbCrLf & patient.PracticeName
		message += vbCrLf & patient.PracticeAddress
		message += vbCrLf & patient.PracticeEmail
		message += vbCrLf & patient.PracticePhone

		message += vbCrLf & vbCrLf & "******** End of Email *********"
		message += vbCrLf & vbCrLf & "This is an automatically generated email"
		Return message
	End Function

	Private Shared Function CC_InvalidCardMessage(message As String, patient As ZtEmailPatient, ntp As NeedsToPay) As String
		Dim m As String = "Credit card payment for " & patient.PatientName
		m += " at " & patient.PracticeName & " could not be processed."

		m += vbCrLf
		m += vbCrLf & "Please contact us on " & patient.PracticePhone & " to resolve the matter."

		m += vbCrLf
		m += vbCrLf & "Transaction Details"
		m += vbCrLf & "----------------------------"
		m += vbCrLf & "Name of Card Holder : " & patient.CcHolderName
		' Unlike the other card builders, this one prints Not set for a blank card number instead
		' of trimming and masking it.
		m += vbCrLf & "Card Number : " & If(
			String.IsNullOrWhiteSpace(patient.CcNumber), "Not set", "**** **** **** " & Right(patient.CcNumber.Trim, 4))
		m += vbCrLf & "Expiry Date : " & ntp.CCExpiryMonth & "/" & ntp.CCExpiryYear
		m += vbCrLf & "Pending Amount : " & patient.PendingAmount.ToString("C")
		m += vbCrLf & "Reason for failure: " & message
		m += vbCrLf & vbCrLf

		m += vbCrLf & patient.PracticeName
		m += vbCrLf & patient.PracticeAddress
		m += vbCrLf & patient.PracticeEmail
		m += vbCrLf & patient.PracticePhone

		m += vbCrLf & vbCrLf & "******** End of Email *********"
		m += vbCrLf & vbCrLf & "This is an automatically generated email"
		Return m
	End Function

	''' <summary>
	''' No card fields here; the patient's name fills the details block, and ntp is not read.
	''' </summary>
	Private Shared Function PP_DeclinedMessage(patient As ZtEmailPatient, ntp As NeedsToPay, bankResponse As String) As String
		Dim m As String = "PayPal payment for " & patient.PatientName
		m += " at " & patient.PracticeName & " was unable to be processed."

		m += vbCrLf
		m += vbCrLf & "Please contact us on " & patient.PracticePhone & " to resolve the matter."

		m += vbCrLf
		m += vbCrLf & "Transaction Details"
		m += vbCrLf & "----------------------------"
		m += vbCrLf & "Patient : " & patient.PatientName
		m += vbCrLf & "Pending Amount : " & patient.PendingAmount.ToString("C")
		m += vbCrLf & "Reason for failure: " & bankResponse
		m += vbCrLf & vbCrLf

		m += vbCrLf & patient.PracticeName
		m += vbCrLf & patient.PracticeAddress
		m += vbCrLf & patient.PracticeEmail
		m += vbCrLf & patient.PracticePhone

		m += vbCrLf & vbCrLf & "******** End of Email *********"
		m += vbCrLf & vbCrLf & "This is an automatically generated email"
		Return m
	End Function

	Private Shared Function eWay_DeclinedMessage(patient As ZtEmailPatient, ntp As NeedsToPay, bankResponse As String) As String

		' AppendLine ends lines with Environment.NewLine rather than vbCrLf, and the closing lines
		' here are single-spaced, unlike the blank-line separation in the other builders.
		Dim m As New System.Text.StringBuilder
		m.AppendFormat("Credit card payment for {0}", patient.PatientName)
		m.AppendFormat(" at {0} was unable to be processed.", patient.PracticeName)
		m.AppendLine()
		m.AppendFormat("Please contact us on {0} to resolve the matter.", patient.PracticePhone)
		m.AppendLine()
		m.AppendLine()
		m.AppendLine("Transaction Details")
		m.AppendLine("----------------------------")
		m.AppendFormat("Patient : {0}", patient.PatientName)
		m.AppendLine()
		' {0:C} gives the same current-culture currency format as ToString("C") in the other
		' builders.
		m.AppendFormat("Pending Amount : {0:C}", patient.PendingAmount)
		m.AppendLine()
		m.AppendFormat("Reason for failure: {0}", bankResponse)
		m.AppendLine()
		m.AppendLine()
		m.AppendLine(patient.PracticeName)
		m.AppendLine(patient.PracticeAddress)
		m.AppendLine(patient.PracticeEmail)
		m.AppendLine(patient.PracticePhone)
		m.AppendLine()
		m.AppendLine("******** End of Email *********")
		m.AppendLine("This is an automatically generated email")

		Return m.ToString
	End Function

End Class

Option Explicit On

Imports System.Data.SqlClient

''' <summary>
''' Flattens a NeedsToPay record, practice settings, the payment bank account and the patient's name
''' into plain values for a patient email.
''' </summary>
Public Class ZtEmailPatient
  Private _patientId As Guid
  Public Property PatientId As Guid
    Get
      Return _patientId
    End Get
    Set(value As Guid)
      _patientId = value
    End Set
  End Property

  Private _mobilePhone As String = ""
  Public Property MobilePhone As String
    Get
      ' Each string getter turns Nothing into "", because the setters accept Nothing.
      Return If(_mobilePhone, "")
    End Get
    Set(value As String)
      _mobilePhone = value
    End Set
  End Property

  Private _patientEmail As String = ""
  Public Property PatientEmail As String
    Get
      Return If(_patientEmail, "")
    End Get
    Set(value As String)
      _patientEmail = value
    End Set
  End Property

  Private _ccHolderName As String = ""
  Public Property CcHolderName As String
    Get
      Return If(_ccHolderName, "")
    End Get
    Set(value As String)
      _ccHolderName = value
    End Set
  End Property

  Private _ccNumber As String = ""
  Public Property CcNumber As String
    Get
      Return If(_ccNumber, "")
    End Get
    Set(value As String)
      _ccNumber = value
    End Set
  End Property

  Private _ccExpiryDate As String = ""
  Public Property CcExpiryDate As String
    Get
      Return If(_ccExpiryDate, "")
    End Get
    Set(value As String)
      _ccExpiryDate = value
    End Set
  End Property

  Private _pendingAmount As Double = 0
  Public Property PendingAmount As Double
    Get
      Return _pendingAmount
    End Get
    Set(value As Double)
      _pendingAmount = value
    End Set
  End Property

  Private _practiceName As String = ""
  Public Property PracticeName As String
    Get
      Return If(_practiceName, "")
    End Get
    Set(value As String)
      _practiceName = value
    End Set
  End Property

  Private _practiceAddress As String = ""
  Public Property PracticeAddress As String
    Get
      Return If(_practiceAddress, "")
    End Get
    Set(value As String)
      _practiceAddress = value
    End Set
  End Property

  Private _practiceEmail As String = ""
  Public Property PracticeEmail As String
    Get
      Return If(_practiceEmail, "")
    End Get
    Set(value As String)
      _practiceEmail = value
    End Set
  End Property

  Private _practicePhone As String = ""
  Public Property PracticePhone As String
    Get
      Return If(_practicePhone, "")
    End Get
    Set(value As String)
      _practicePhone = value
    End Set
  End Property

  Private _doctorName As String = ""
  Public Property DoctorName As String
    Get
      Return If(_doctorName, "")
    End Get
    Set(value As String)
      _doctorName = value
    End Set
  End Property

  Private _doctorEmail As String = ""
  Public Property DoctorEmail As String
    Get
      Return If(_doctorEmail, "")
    End Get
    Set(value As String)
      _doctorEmail = value
    End Set
  End Property

  Private _ztAccountName As String = ""
  Public Property ZtAccountName As String
    Get
      Return If(_ztAccountName, "")
    End Get
    Set(value As String)
      _ztAccountName = value
    End Set
  End Property

  Private _ztEmail As String = ""
  Public Property ZtEmail As String
    Get
      Return If(_ztEmail, "")
    End Get
    Set(value As String)
      _ztEmail = value
    End Set
  End Property

  ''' <summary>
  ''' A plain field, filled only by the patient-name query in LoadItem. It stays "" if no row is
  ''' found.
  ''' </summary>
  Public PatientName As String = ""

  Public Sub New(ntp As DAL.Models.NeedsToPay)
    LoadItem(ntp)
  End Sub

  Private Sub LoadItem(ntp As DAL.Models.NeedsToPay)
    ' With Nothing input, every member keeps its default: empty strings, zero amount and an empty
    ' Guid.
    If ntp Is Nothing Then Return
    Me._patientId = ntp.PatientID
    Me._ccHolderName = ntp.CCHolderName
    Me._patientEmail = ntp.PatientEmail
    Me._mobilePhone = ntp.PatientMobilePhone
    Me._ccNumber = DAL.Clean.CleanString(ntp.CCNumber, "")
    ' Digits, whitespace and hyphens are read as a plain number and kept. A non-blank value with
    ' any other character is treated as encrypted and decoded. So "4111 1111-1111" stays as it is,
    ' while text containing letters is decoded.
    If Text.RegularExpressions.Regex.IsMatch(Me._ccNumber, "[^\d\s-]") AndAlso
      Not Me._ccNumber.Trim = "" Then
      Me._ccNumber = Encryption.Encryption.TripleDesDecode(Me._ccNumber)
    End If
    ' The day is fixed at 01, so month M and year Y become "01/M/Y". A missing part is left empty,
    ' giving for example "01//Y".
    Me._ccExpiryDate =
      "01" & "/" &
      DAL.Clean.CleanString(ntp.CCExpiryMonth, "") & "/" &
      DAL.Clean.CleanString(ntp.CCExpiryYear, "")
    ' The amount is passed through RoundMoney before it is stored.
    Me._pendingAmount = Accounts.AccountUtils.RoundMoney(ntp.Amount)
    Me._practiceName = modLocalSettings.PracticeName
    Me._practiceAddress = modLocalSettings.PracticeAddress
    Me._practiceEmail = modLocalSettings.PracticeEmail
    ' The practice fields are copied from module-level settings, not from the payment record.
    Me._practicePhone = PracticeTelephone

    ' Both adapters share this connection. Fill opens and closes it for each query as needed.
    Using conn As New SqlConnection(conSLDBConnectionString)
      ' Each query has its own Try, so a bank-account failure still lets the patient name load.
      ' Errors are reported with the NeedstoPayID and are not rethrown.
      Try
        Dim daBankAccount As New SqlDataAdapter("SELECT AccountName, ZTEmail, AccountType, PPReceiverEmail FROM BankAccounts WHERE BankAccountID = @BankAccountID", conn)
        daBankAccount.SelectCommand.Parameters.Add("@BankAccountID", SqlDbType.UniqueIdentifier).Value = ntp.ZTPaymentAccount

        Dim tbBankAccounts = New DataTable()
        daBankAccount.Fill(tbBankAccounts)
        ' With no matching account row, ZtAccountName and ZtEmail stay "".
        If tbBankAccounts.Rows.Count > 0 Then
          Dim ba = tbBankAccounts.Rows(0)
          Me._ztAccountName = DAL.Clean.CleanString(ba("AccountName"), "")
          ' The account type picks the email column: ZTEmail for "Bank", PPReceiverEmail for
          ' "PayPal". Any other type leaves ZtEmail empty.
          Select Case DAL.Clean.CleanString(ba("AccountType"), "")
            Case "Bank"
              Me._ztEmail = DAL.Clean.CleanString(ba("ZTEmail"), "")
              Exit Select
            Case "PayPal"
              Me._ztEmail = DAL.Clean.CleanString(ba("PPReceiverEmail"), "")
              Exit Select
          End Select
        End If
      Catch ex As Exception
        modLocalSettings.ErrorSender.SendError("Patients - LoadItem BankAccount", ex, {$"ntp: {ntp.NeedstoPayID}"})
      End Try

      Try
        Dim daPatientName As New SqlDataAdapter("SELECT FirstName, LastName FROM Patients WHERE PatientID = @PatientID", conn)
        daPatientName.SelectCommand.Parameters.Add("@PatientID", SqlDbType.UniqueIdentifier).Value = ntp.PatientID

        Dim tbPatientName = New DataTable()
        daPatientName.Fill(tbPatientName)
        If tbPatientName.Rows.Count > 0 Then
          Dim pn = tbPatientName.Rows(0)
          ' First and last names are joined with one space. A missing part cleans to "" and leaves
          ' a stray space, for example "Ann ".
          PatientName = $"{DAL.Clean.CleanString(pn("FirstName"), "")} {DAL.Clean.CleanString(pn("LastName"), "")}"
        End If
      Catch ex As Exception
        modLocalSettings.ErrorSender.SendError("Patients - LoadItem PatientName", ex, {$"ntp: {ntp.NeedstoPayID}"})
      End Try
    End Using
  End Sub
End Class

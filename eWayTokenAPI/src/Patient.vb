''' <summary>
''' Holds one patient record as a flat set of auto-implemented read/write properties, with no
''' methods, validation or logic, so callers may set or read any field in any order. Links to other
''' records exist only as Guid or Integer identifiers such as ParentID and PreferredDoctorID, and
''' nothing here resolves them. Nullable types let a field hold Nothing to mean unset, while
''' non-nullable value properties always carry a value, starting at their type's default.
''' </summary>
Public Class Patient
    ''' <summary>
    ''' Defaults to Guid.Empty until assigned; the class never generates an identifier itself.
    ''' </summary>
    Public Property PatientID As Guid
    Public Property ParentID As Guid
    ''' <summary>
    ''' Non-nullable, so an unassigned value reads as Date.MinValue (1/1/0001), not the current
    ''' time.
    ''' </summary>
    Public Property DateCreated As Date
    Public Property FirstName As String
    Public Property LastName As String
    Public Property KnownAs As String
    ''' <summary>
    ''' Nothing means no date recorded; reading .Value then throws InvalidOperationException, so
    ''' check HasValue or use GetValueOrDefault.
    ''' </summary>
    Public Property DOB As Date?
    Public Property MedicareNumber As String
    Public Property MedicareOrdinal As String
    Public Property MedicareExpiry As Date?
    Public Property Title As String
    Public Property WorkPhone As String
    Public Property MobilePhone As String
    Public Property Fax As String
    Public Property Email As String
    ''' <summary>
    ''' Each Boolean? flag has three states, True, False and Nothing; a Visual Basic If treats
    ''' Nothing as False.
    ''' </summary>
    Public Property Inactive As Boolean?
    Public Property Deceased As Boolean?
    Public Property ReminderCall As Boolean?
    Public Property AdjustOnParent As Boolean?
    Public Property PreferredDoctorID As Guid?
    Public Property PreferredTableID As Guid?
    Public Property Notes As String
    Public Property ProgramID As Guid?
    Public Property StartDate As Date?
    Public Property EndDate As Date?
    Public Property Occupation As String
    Public Property Hobbies As String
    Public Property Warning As String
    Public Property BabyDue As Boolean?
    Public Property BabyDueDate As Date?
    Public Property Employer As String
    Public Property CaseNotes As String
    Public Property Adjustment As String
    Public Property RecommendedProgramID As Guid?
    ''' <summary>
    ''' Nothing until assigned; the getter hands back the same array instance, so element changes
    ''' are seen by every holder.
    ''' </summary>
    Public Property Fingerprint As Byte()
    Public Property OldSystemID As String
    Public Property NeedReview As Boolean?
    Public Property NeedReviewDate As Date?
    Public Property EndOfProgramProcessComplete As Boolean?
    Public Property Barcode As String
    Public Property SuppressEducationalDocuments As Boolean?
    ''' <summary>
    ''' Non-nullable Single, so it starts at 0, whereas OffProgramPrecentDiscount is Single? and can
    ''' be Nothing.
    ''' </summary>
    Public Property PercentDiscount As Single
    Public Property Cancelled As Boolean?
    Public Property CancellationReason As String
    Public Property CancellationDate As Date?
    Public Property ReferredByPatientID As Guid?
    Public Property ReferredByPromotionID As Guid?
    ''' <summary>
    ''' Plain Boolean starts False and cannot express unset, unlike the Boolean? flags.
    ''' </summary>
    Public Property KeepWithPreferredDC As Boolean
    Public Property Adjustment2 As String
    Public Property AllowNoFurtherAppointments As Boolean
    Public Property ProviderID As Integer?
    Public Property ProviderAccount As String
    Public Property ProviderBalance As Decimal?
    Public Property ProviderVisits As Integer?
    Public Property ProviderMaxVisits As Integer?
    Public Property ProviderMaxBalance As Decimal?
    Public Property ProviderCaseNotes As String
    Public Property ProviderDiscount As Decimal?
    Public Property ProviderStartDate As Date?
    Public Property ProviderEndDate As Date?
    Public Property OffProgramOneTimePay As Boolean?
    Public Property OffProgramSchedulePay As Boolean?
    Public Property OffProgramRetail As Boolean?
    Public Property OffProgramScholarship As Boolean?
    Public Property OffProgramPrecentDiscount As Single?
    Public Property OffProgramPaymentClassID As Guid?
    Public Property OffProgramPaymentType As String
    Public Property OffProgramCreditCardName As String
    Public Property OffProgramCreditCardNumber As String
    Public Property OffProgramCreditCardCVN As String
    Public Property OffProgramCreditCardExpiryMonth As String
    Public Property OffProgramCreditCardExpiryYear As Integer?
    Public Property OffProgramCreditCardType As Guid?
    Public Property ZTPaymentAccount As Guid?
    Public Property OffProgramSchedulePayDeposit As Decimal?
    Public Property OffProgramSchedulePayInstallments As Decimal?
    ''' <summary>
    ''' Byte? holds only 0 to 255; converting a larger number such as 300 into it throws
    ''' OverflowException.
    ''' </summary>
    Public Property OffProgramSchedulePayNoOfInstallments As Byte?
    Public Property OffProgramSchedulePayFrequency As String
    Public Property OffProgramSchedulePayStartDate As Date?
    Public Property ReadablePatientID As String
    Public Property StopOnArrivalIfMoneyOwed As Boolean
    Public Property OverrideLastnamefirstFirstnamelast As Boolean
    Public Property Language As String
    Public Property ReminderCallForAppointment As Boolean
    ''' <summary>
    ''' Unlike most dates here it is not nullable, so an unset value reads as Date.MinValue.
    ''' </summary>
    Public Property ReminderCallForAppointmentDate As Date
    Public Property ReminderCallForAppointmentNote As String
    Public Property CardPatientID As String
    Public Property BypassHicaps As Boolean
    Public Property OHWStatus As Integer?
    Public Property OHWStatusDate As Date?
    Public Property OHWStatusLog As String
    Public Property PIN As String
    Public Property MembershipFee As Decimal?
    Public Property MembershipFrequency As String
    Public Property PatientHook As String
    Public Property HarvestedEmail As String

    ''' <summary>
    ''' String that is Nothing until a caller assigns it; nothing in this class fills it.
    ''' </summary>
    Public Property eWayToken As String

End Class

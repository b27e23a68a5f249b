Namespace DAL.Models
    <DbTable("Patients", "PatientID")>
    Public Class Patient
        Inherits Model(Of Patient)

        Public Property PatientID As Guid
        Public Property ParentID As Guid
        Public Property FirstName As String
        Public Property LastName As String
        Public Property Email As String
        Public Property MobilePhone As String
        Public Property OffProgramCreditCardName As String
        Public Property OffProgramCreditCardNumber As String
        Public Property OffProgramCreditCardExpiryMonth As String
        Public Property OffProgramCreditCardExpiryYear As Integer?

        ''' <summary>The card the patient pays off-programme items with, as a Pcp (one not in the database).</summary>
        Public Function OffProgramPcp() As Pcp
            Return New Pcp With {.CreditCardName = OffProgramCreditCardName, .CreditCardNumber = OffProgramCreditCardNumber,
                .CreditCardExpiryMonth = OffProgramCreditCardExpiryMonth, .CreditCardExpiryYear = OffProgramCreditCardExpiryYear}
        End Function

        ''' <summary>The patient as read within the last given minutes, else read anew.</summary>
        Public Shared Function GetCachedPatient(patientId As Guid, minutes As Integer) As Patient
            Return GetCached(patientId.ToString(), minutes, Function() GetOneById(patientId))
        End Function

        Public Function FullName() As String
            Return $"{FirstName} {LastName}".Trim()
        End Function
    End Class
End Namespace

Namespace DAL.Models
    ''' <summary>
    ''' A patient's care programme, with the card it is paid by (the number as stored, see
    ''' Encryption.TripleDesDecode).
    ''' </summary>
    <DbTable("PatientsCarePrograms", "PatientsCareProgramID")>
    Public Class Pcp
        Inherits Model(Of Pcp)
        Public Property PatientsCareProgramID As Guid
        Public Property CreditCardName As String
        Public Property CreditCardNumber As String
        Public Property CreditCardExpiryMonth As String
        Public Property CreditCardExpiryYear As Integer?
    End Class
End Namespace

Namespace Global.StripeSl
    ''' <summary>Published on PubNub when a patient's card could not be captured at checkout.</summary>
    Public Class CardCaptureFailResponse
        Public Property Status As String
        Public Property RequestId As Guid
        Public Property Details As String
        Public Property PatientId As Guid

        Public Function ToArray() As String()
            Return {$"Status: {Status}", $"RequestId: {RequestId}", $"Details: {Details}", $"PatientId: {PatientId}"}
        End Function
    End Class
End Namespace

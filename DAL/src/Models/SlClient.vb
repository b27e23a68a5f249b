Namespace DAL.Models
    ''' <summary>
    ''' The practice's licence (SystemSettings.SLModule, stored encrypted). No licence decoder is part of
    ''' this build: SkuFromEncrypted refuses, and callers fall back on their own default.
    ''' </summary>
    Public Class SlClient
        Public Enum IxmenexSku
            Ideal
        End Enum

        Public Shared Function SkuFromEncrypted(encrypted As String) As IxmenexSku
            Throw New NotSupportedException("The licence can't be read: no licence decoder is part of this build")
        End Function
    End Class
End Namespace

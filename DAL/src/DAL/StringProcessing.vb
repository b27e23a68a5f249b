Namespace DAL
    Public Class StringProcessing
        ''' <summary>The letters and digits of s (and its spaces when keepSpaces), in order.</summary>
        Public Shared Function ToLettersAndNumbers(s As String, keepSpaces As Boolean) As String
            If s Is Nothing Then Return s
            Return New String(s.Where(Function(c) Char.IsLetterOrDigit(c) OrElse (keepSpaces AndAlso c = " "c)).ToArray())
        End Function

        Public Shared Function ToDigitsOnly(s As String) As String
            If s Is Nothing Then Return s
            Return New String(s.Where(Function(c) Char.IsDigit(c)).ToArray())
        End Function
    End Class
End Namespace

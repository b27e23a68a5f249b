Namespace Global.StripeSl
    ''' <summary>The Lambda that keeps the short checkout links sent to patients (appSettings "ShortUrlLambda").</summary>
    Public Class Lambda
        ''' <summary>Deletes the short link once its checkout is done; throws when the Lambda has no such link.</summary>
        Public Shared Sub DeleteShortUrl(dataKey As String)
            Using client As New Net.WebClient
                client.UploadString($"{ConfigurationManager.AppSettings("ShortUrlLambda").TrimEnd("/"c)}/urls/{Uri.EscapeDataString(dataKey)}", "DELETE", "")
            End Using
        End Sub
    End Class
End Namespace

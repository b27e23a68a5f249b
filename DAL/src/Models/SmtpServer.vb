Namespace DAL.Models
    ''' <summary>
    ''' A mail server the practice sends through. SystemSettings names the current one of each kind:
    ''' SmtpServerTransID for transactional email, SmtpServerID for marketing and normal email.
    ''' </summary>
    <DbTable("SmtpServers", "SmtpServerID")>
    Public Class SmtpServer
        Inherits Model(Of SmtpServer)

        Public Enum EmailTypes
            Marketing
            Transactional
            Normal
        End Enum

        Public Property SmtpServerID As Guid
        Public Property Description As String
        Public Property ServerName As String
        Public Property Username As String
        Public Property Password As String
        Public Property IsSystem As Boolean
        Public Property Port As Integer = 25

        ''' <summary>
        ''' The server set for this type of email (as read within the given minutes), or Nothing when
        ''' none is set.
        ''' </summary>
        Public Shared Function GetCurrent(emailType As EmailTypes, minutes As Integer) As SmtpServer
            Dim ss = SystemSettings.GetCachedSystemSettings(minutes)
            Dim id = If(emailType = EmailTypes.Transactional, ss.SmtpServerTransID, ss.SmtpServerID)
            If id = Guid.Empty Then Return Nothing
            Return GetCached(id.ToString(), minutes, Function() GetOneById(id))
        End Function

        ''' <summary>The type of email that SMS go through: SystemSettings.SmsSmtpServer (Marketing when unset).</summary>
        Public Shared Function GetDefaultSmsSmtp() As EmailTypes
            Dim name = SystemSettings.GetCachedSystemSettings(10).SmsSmtpServer
            Return If(String.IsNullOrWhiteSpace(name), EmailTypes.Marketing, CType([Enum].Parse(GetType(EmailTypes), name, True), EmailTypes))
        End Function
    End Class
End Namespace

Namespace DAL.Models
    ''' <summary>The practice's settings: the one row of SystemSettings.</summary>
    <DbTable("SystemSettings", "SystemSettingsID")>
    Public Class SystemSettings
        Inherits Model(Of SystemSettings)

        ''' <summary>Each prefix numbers its payments on its own (a PaymentNumbers row).</summary>
        Public Enum PaymentPrefixes
            Payment
            WriteOff
            Checkout
            WebPayments
        End Enum

        Public Property SystemSettingsID As Guid
        Public Property CurrencyDecimalPlaces As Integer
        Public Property GST As Decimal
        Public Property StateTaxRate As Decimal
        Public Property PracticeName As String
        Public Property SLModule As String
        Public Property SmtpServerTransID As Guid
        Public Property CCEmailandSMS As Boolean
        Public Property PracticeEmail As String
        Public Property SmsSmtpServer As String
        Public Property SmsProviderDomain As String
        ''' <summary>The marketing (and normal) email server; SmtpServerTransID is the transactional one.</summary>
        Public Property SmtpServerID As Guid
        Public Property PracticeAddress As String
        Public Property PracticeWebAddress As String
        Public Property PracticeTelephone As String
        Public Property PracticeFax As String
        ''' <summary>ZeroTouch: tries per payment, minutes between tries, minutes between passes, days of card expiry notice.</summary>
        Public Property ZTMaximumAttempts As Integer
        Public Property ZTRetryInverval As Integer
        Public Property ZTTransFrequency As Integer
        Public Property ZTCCExpiryNotification As Integer

        Public Shared Function GetCachedSystemSettings(minutes As Integer) As SystemSettings
            Return GetCached("", minutes, Function() GetOne(Nothing, Nothing))
        End Function

        ''' <summary>
        ''' The prefix's text followed by its next number. The update only succeeds while the number
        ''' is still the one read, so concurrent callers never get the same number.
        ''' </summary>
        Public Shared Function GetNextPaymentNo(prefix As PaymentPrefixes) As String
            Using cn As New SqlConnection(Properties.NormevoConnectionString)
                cn.Open()
                Do
                    Dim dt = DatabaseUtils.GetDataTable("SELECT PrefixText, LastNumber FROM PaymentNumbers WHERE Prefix = @prefix", cn, Nothing, New SqlParameter("@prefix", prefix.ToString()))
                    Dim last = Clean.CleanNumberInteger(dt.Rows(0)("LastNumber"))
                    Using cmd As New SqlCommand("UPDATE PaymentNumbers SET LastNumber = @next WHERE Prefix = @prefix AND LastNumber = @last", cn)
                        cmd.Parameters.AddWithValue("@next", last + 1)
                        cmd.Parameters.AddWithValue("@prefix", prefix.ToString())
                        cmd.Parameters.AddWithValue("@last", last)
                        If cmd.ExecuteNonQuery() = 1 Then Return Clean.CleanString(dt.Rows(0)("PrefixText")) & (last + 1).ToString()
                    End Using
                Loop
            End Using
        End Function
    End Class
End Namespace

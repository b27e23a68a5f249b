''' <summary>
''' Shared helpers for the Accounts code: rounding money to the practice's set number of decimal
''' places, and logging errors through one reporter tagged with this assembly's version.
''' </summary>
Public Class AccountUtils
    Private Shared ReadOnly Reporter As New ErrorReporter.ErrorReporter("Accounts", GetType(AccountUtils).Assembly.GetName().Version.ToString())

    ''' <summary>The amount rounded to the practice's currency decimal places (SystemSettings).</summary>
    Public Shared Function RoundMoney(amount As Decimal) As Decimal
        ' Math.Round on a Decimal rounds a midpoint to even, so 2.345 at two places gives 2.34.
        Return Math.Round(amount, DAL.Models.SystemSettings.GetCachedSystemSettings(10).CurrencyDecimalPlaces)
    End Function

    Public Shared Sub SendError(source As String, ex As Exception, Optional additionalInfo As String() = Nothing)
        Reporter.SendError(source, ex, additionalInfo)
    End Sub
End Class

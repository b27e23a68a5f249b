Namespace DAL
    ''' <summary>
    ''' Turns values read from the database or the user (DBNull, Nothing, strings, boxed numbers) into
    ''' plain typed values, with a fallback where a value is missing or doesn't convert.
    ''' </summary>
    Public Module Clean
        Private Function IsMissing(value As Object) As Boolean
            Return value Is Nothing OrElse IsDBNull(value)
        End Function

        Public Function CleanString(value As Object, Optional defaultValue As String = "") As String
            If IsMissing(value) Then Return defaultValue
            Return value.ToString()
        End Function

        Public Function CleanDate(value As Object, Optional minDate As Date = Nothing, Optional maxDate As Date = #12/31/9999#) As Date
            If IsMissing(value) OrElse Not IsDate(value) Then Return minDate
            Dim d = CDate(value)
            If d < minDate Then Return minDate
            If d > maxDate Then Return maxDate
            Return d
        End Function

        Public Function CleanNumber(value As Object) As Decimal
            If IsMissing(value) OrElse Not IsNumeric(value) Then Return 0
            Return CDec(value)
        End Function

        Public Function CleanNumberInteger(value As Object) As Integer
            Return CInt(CleanNumber(value))
        End Function

        Public Function CleanNumberLong(value As Object) As Long
            Return CLng(CleanNumber(value))
        End Function

        Public Function CleanBoolean(value As Object, Optional defaultValue As Boolean = False) As Boolean
            If IsMissing(value) Then Return defaultValue
            If TypeOf value Is Boolean Then Return value
            If IsNumeric(value) Then Return CDec(value) <> 0
            Dim b As Boolean
            Return If(Boolean.TryParse(value.ToString(), b), b, defaultValue)
        End Function

        Public Function CleanGuid(value As Object) As Guid
            If IsMissing(value) Then Return Guid.Empty
            If TypeOf value Is Guid Then Return value
            Dim g As Guid
            Return If(Guid.TryParse(value.ToString(), g), g, Guid.Empty)
        End Function

        ''' <summary>
        ''' Cuts the text to maxLength characters, the last three being "..." when it was cut.
        ''' </summary>
        Public Function TrimStringWithEllipsis(value As String, maxLength As Integer) As String
            If value Is Nothing OrElse value.Length <= maxLength Then Return value
            Return value.Substring(0, maxLength - 3) & "..."
        End Function
    End Module
End Namespace

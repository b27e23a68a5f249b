Namespace DAL
    <Models.DbTable("PaymentMethods", "PaymentMethodID")>
    Public Class PaymentMethod
        Inherits Models.Model(Of PaymentMethod)

        ''' <summary>
        ''' The methods the code asks for by name; MethodName gives each one's PaymentMethods.Method text.
        ''' </summary>
        Public Enum Methods
            ''' <summary>
            ''' A new member also needs its own Case in MethodName, or it falls through to "Credit
            ''' Card".
            ''' </summary>
            PrepaidCredit
            WriteOff
            CreditCard
        End Enum

        Public Property PaymentMethodID As Guid
        Public Property Method As String

        Public Shared Function MethodName(m As Methods) As String
            Select Case m
                Case Methods.PrepaidCredit : Return "Pre-Paid Credit"
                Case Methods.WriteOff : Return "Write Off"
                ' Case Else makes CreditCard, and any integer outside the enum, both map to
                ' "Credit Card".
                Case Else : Return "Credit Card"
            End Select
        End Function

        Public Shared Function GetOneByMethodName(m As Methods) As PaymentMethod
            ' Finds the PaymentMethods row whose Method equals MethodName's text, which is passed
            ' as the @method parameter.
            Return GetOne("Method = @method", Nothing, New SqlParameter("@method", MethodName(m)))
        End Function
    End Class
End Namespace

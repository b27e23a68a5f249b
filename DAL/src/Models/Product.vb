Namespace DAL.Models
    ''' <summary>
    ''' A product or service that can be charged. System products are found by their SystemProduct
    ''' column, which holds the name of their SystemProducts value.
    ''' </summary>
    <DbTable("Products", "ProductID")>
    Public Class Product
        Inherits Model(Of Product)

        Public Enum SystemProducts
            WriteOff
            PatientDirectDebit
        End Enum

        Public Property ProductID As Guid
        Public Property ProductType As String
        Public Property SystemProduct As String

        Public Shared Function GetSystemProduct(sp As SystemProducts) As Product
            Return GetOne("SystemProduct = @sp", Nothing, New SqlParameter("@sp", sp.ToString()))
        End Function
    End Class
End Namespace

' Loads every product row and the tax and currency settings once, in the constructor, and then
' prices a product by its id without going back to the database. GetProductFromId finds the row,
' settles the discount by product type, and rounds the fee and billed amount to the currency's
' decimal places. It then multiplies by quantity and takes GST and state tax out of that
' tax-inclusive total. The two tax rates apply only where the product's flags are set.
Imports System.Data.SqlClient

Public Class ProductCalculations

    Public Class Product
        Property ProductId As Guid
        Property Fee As Decimal
        Property GSTPayable As Decimal
        Property StateTaxPayable As Decimal
        Property HICAPSEnabled As Boolean
        Property GSTRate As Decimal
        Property StateTaxRate As Decimal
        Property ProductType As String
        Property Quantity As Integer
        Property Discount As Decimal
        Property Billed As Decimal
        Property Total As Decimal
    End Class

    Private ReadOnly _ds As DataSet
    Private ReadOnly _vueProducts As DataView
    Private ReadOnly _gstRate As Decimal
    Private ReadOnly _stateTaxRate As Decimal

    Private ReadOnly _currencyDecimalPlaces As Integer

    Sub New(conSLDBConnectionString As String)
        _ds = New DataSet()

        Using con As New SqlConnection(conSLDBConnectionString)

            Dim dataAdapterProducts As New SqlDataAdapter("Select ProductID, StateTaxApplies, GST, SalePrice, InsuranceCode, InsuranceItem, ProductType FROM Products", con)
            dataAdapterProducts.Fill(_ds, "Products")

            Dim dataAdapterSystemSettings As New SqlDataAdapter("Select GST, StateTaxRate, CurrencyDecimalPlaces FROM SystemSettings", con)
            dataAdapterSystemSettings.Fill(_ds, "SystemSettings")

            ' Sorting by ProductID is what lets _vueProducts.Find look up a product by its id in
            ' GetProductFromId; without this sort, Find throws.
            _vueProducts = New DataView(_ds.Tables("Products")) With {.Sort = "ProductID"}

            ' Only the first SystemSettings row is read, so an empty settings table fails here
            ' when the object is built.
            _gstRate = DAL.Clean.CleanNumber(_ds.Tables("SystemSettings").Rows(0)("GST"))
            _stateTaxRate = DAL.Clean.CleanNumber(_ds.Tables("SystemSettings").Rows(0)("StateTaxRate"))
            _currencyDecimalPlaces = DAL.Clean.CleanNumberInteger(_ds.Tables("SystemSettings").Rows(0)("CurrencyDecimalPlaces"))
        End Using
    End Sub

    ''' <summary>
    ''' A fee of -1 means the product's SalePrice is used instead. The discount is a fraction of the
    ''' fee, so 1 bills nothing. Returns Nothing when the id is not in Products.
    ''' </summary>
    Public Function GetProductFromId(productId As Guid, Optional newItem As Boolean = False, Optional discount As Decimal = 0, Optional quantity As Integer = 1, Optional fee As Decimal = -1) As Product
        Dim rowProduct As Integer = _vueProducts.Find(productId)
        If rowProduct = -1 Then
            Return Nothing
        End If

        Dim thisDrvProduct As DataRowView = _vueProducts.Item(rowProduct)

        ' A Payment item gets a discount of 1 here, but the check below sets it back to 0 when
        ' newItem is True, since Payment is not a Service.
        Select Case DAL.Clean.CleanString(thisDrvProduct("ProductType"), "")
            Case "Payment"
                discount = 1
            Case "Service"
                discount = discount
            Case "Product"
                discount = If(newItem, 0, discount)
            Case Else
        End Select

        ' For every type except Service, a new item starts with no discount, whatever was passed
        ' in.
        If DAL.Clean.CleanString(thisDrvProduct("ProductType"), "") <> "Service" Then
            If newItem Then
                discount = 0
            End If
        End If

        Dim myProduct As New Product
        With myProduct
            .ProductId = productId
            .HICAPSEnabled = ProductHICAPSEnabled(thisDrvProduct)
            .ProductType = DAL.Clean.CleanString(thisDrvProduct("ProductType"), "")
            .Quantity = quantity
            .Discount = discount
            .Fee = Math.Round(If(fee = -1, DAL.Clean.CleanNumber(thisDrvProduct("SalePrice")), fee), _currencyDecimalPlaces)
            ' Billed is rounded before it is multiplied by quantity. For example, fee 50, discount
            ' 0.1, quantity 3 and 2 places give Billed 45.00 and Total 135.00.
            .Billed = Math.Round(.Fee * (1 - .Discount), _currencyDecimalPlaces)
            .Total = .Billed * .Quantity
            .GSTPayable = GSTFromProduct(thisDrvProduct, .Total)
            .StateTaxPayable = StateTaxFromProduct(thisDrvProduct, .Total)
            .StateTaxRate = GetStateTaxRate(thisDrvProduct)
            .GSTRate = GetGSTRate(thisDrvProduct)
        End With
        Return myProduct
    End Function

    Private Function GetStateTaxRate(drvProduct As DataRowView) As Decimal
        Dim amount As Decimal = 0
        If DAL.Clean.CleanBoolean(drvProduct("StateTaxApplies"), False) Then
            amount = 1
        End If
        Return _stateTaxRate * amount
    End Function

    Private Function GetGSTRate(drvProduct As DataRowView) As Decimal
        Dim amount As Decimal = 0
        If DAL.Clean.CleanBoolean(drvProduct("GST"), False) Then
            amount = 1
        End If
        Return _gstRate * amount
    End Function

    Private Function GSTFromProduct(drvProduct As DataRowView, fee As Decimal) As Decimal
        Dim rate As Decimal = GetGSTRate(drvProduct)
        Return CalculateTaxFromPrice(rate, fee)
    End Function

    Private Function StateTaxFromProduct(drvProduct As DataRowView, fee As Decimal) As Decimal
        Dim rate As Decimal = GetStateTaxRate(drvProduct)
        Return CalculateTaxFromPrice(rate, fee)
    End Function

    Private Function ProductHICAPSEnabled(drvProduct As DataRowView) As Boolean
        ' A product counts as HICAPS-enabled only if it has an insurance code and is also flagged
        ' as an insurance item.
        Return ((Not IsDBNull(drvProduct("InsuranceCode"))) And DAL.Clean.CleanBoolean(drvProduct("InsuranceItem"), False))
    End Function

    Private Function CalculateTaxFromPrice(rate As Decimal, fee As Decimal) As Decimal
        ' Takes the tax out of a price that already includes it. For example, 110 at a rate of 0.1
        ' gives 110 × (1 − 1/1.1) = 10.00, and a rate of 0 gives 0.
        Dim t As Decimal = fee * (1 - (1 / (1 + rate)))
        Return Math.Round(t, _currencyDecimalPlaces)
    End Function
End Class

Namespace Global.ZWave_Company.ZWProductData

    ''' <summary>
    ''' One certified product: manufacturer, product type and product ID with its names.
    ''' </summary>
    Friend Class ZWProductData
        Public Cert_ID As String
        Public MFG_ID As UShort
        Public MFG_Prod_Type As UShort
        Public MFG_Prod_ID As UShort
        Public MFG_Trio As String
        Public Product_SKU As String
        Public Product_Name As String
        Public Product_Frequency As String
        Public Product_Category As String
    End Class

    ''' <summary>
    ''' Supplies the product list. No product data ships with the program, so the list is empty.
    ''' </summary>
    Friend Class ZWProductDataFill
        Public Function GetData() As List(Of ZWProductData)
            Return New List(Of ZWProductData)
        End Function
    End Class

End Namespace

' Looks up product catalog entries for a Z-Wave device by its manufacturer ID, product type and
' product ID, all three of which must match. The catalog is one shared list that each construction
' of the class replaces with fresh data from ZWProductDataFill, so an instance must be created
' before the shared lookups find anything; until then they return empty results. GetFirst returns
' the first full match, while both GetAll overloads return every match, one keyed from a live
' device and one from a device-info record.
Imports ZWave_Company

Friend Class clsZWaveProductIS

    ''' <summary>
    ''' Shared by all instances and by the shared lookups; Nothing until the first constructor runs.
    ''' </summary>
    Private Shared col As List(Of ZWProductData.ZWProductData)

    Public Sub New()

        Dim db As New ZWProductData.ZWProductDataFill()

        col = db.GetData()

    End Sub

    ''' <summary>
    ''' Wraps text in double quotes, treating Nothing as empty, e.g. abc becomes "abc".
    ''' </summary>
    Private Function Q(ByVal sIN As String) As String
        If sIN Is Nothing Then sIN = ""
        Return """" & sIN & """"
    End Function

    ' Bring data into memory.
    Private Sub AddData(
      ByVal Cert_ID As String,
      ByVal MFG_ID As UShort,
      ByVal MFG_Prod_Type As UShort,
      ByVal MFG_Prod_ID As UShort,
      ByVal MFG_Trio As String,
      ByVal Product_SKU As String,
      ByVal Product_Name As String,
      ByVal Product_Frequency As String,
      ByVal Product_Category As String)

        ' Appends to the shared list, so col must already have been filled by the constructor.
        Dim oItem As New ZWProductData.ZWProductData()

        oItem.Cert_ID = Cert_ID
        oItem.MFG_ID = MFG_ID
        oItem.MFG_Prod_Type = MFG_Prod_Type
        oItem.MFG_Prod_ID = MFG_Prod_ID
        oItem.MFG_Trio = MFG_Trio
        oItem.Product_SKU = Product_SKU
        oItem.Product_Name = Product_Name
        oItem.Product_Frequency = Product_Frequency
        oItem.Product_Category = Product_Category

        col.Add(oItem)

    End Sub ' AddData(ByVal Cert_ID As String, ...

    Friend Shared Function GetFirst(ByRef ZD As clsZWaveDevice) As ZWProductData.ZWProductData
        ' On any failed guard or when nothing matches, this returns a new empty product object
        ' rather than Nothing, so callers can read its fields without a null check.
        If col Is Nothing Then Return New ZWProductData.ZWProductData
        If col.Count < 1 Then Return New ZWProductData.ZWProductData
        If ZD Is Nothing Then Return New ZWProductData.ZWProductData
        If ZD.ZWData Is Nothing Then Return New ZWProductData.ZWProductData

        ' Iterate over defined data and return items.
        For Each oItem As ZWProductData.ZWProductData In col

            ' Filter on MFG_ID.
            If oItem.MFG_ID <> ZD.ZWRoot.Manufacturer_ID Then Continue For

            ' Filter on MFG_Prod_Type.
            If oItem.MFG_Prod_Type <> ZD.ZWRoot.Manufacturer_Prod_Type Then Continue For

            ' Filter on MFG_Prod_ID.
            If oItem.MFG_Prod_ID <> ZD.ZWRoot.Manufacturer_Prod_ID Then Continue For

            ' Return item
            Return oItem

            ' Loop to next item.

        Next

        Return New ZWProductData.ZWProductData

    End Function

    Friend Shared Function GetAll(ByRef ZD As clsZWaveDevice) As List(Of ZWProductData.ZWProductData)

        ' Unlike GetFirst, failed guards yield Nothing while a search with no match yields an
        ' empty list, so callers must handle both.
        If col Is Nothing Then Return Nothing
        If col.Count < 1 Then Return Nothing
        If ZD Is Nothing Then Return Nothing
        If ZD.ZWData Is Nothing Then Return Nothing

        Dim lst As New List(Of ZWProductData.ZWProductData)

        ' Iterate over defined data and return items.
        For Each oItem As ZWProductData.ZWProductData In col

            ' Filter on MFG_ID.
            If oItem.MFG_ID <> ZD.ZWRoot.Manufacturer_ID Then Continue For

            ' Filter on MFG_Prod_Type.
            If oItem.MFG_Prod_Type <> ZD.ZWRoot.Manufacturer_Prod_Type Then Continue For

            ' Filter on MFG_Prod_ID.
            If oItem.MFG_Prod_ID <> ZD.ZWRoot.Manufacturer_Prod_ID Then Continue For

            ' Add item.
            lst.Add(oItem)

            ' Loop to next item.

        Next

        Return lst

    End Function

    Friend Shared Function GetAll(ByRef CD As clsDevicesInfo) As List(Of ZWProductData.ZWProductData)

        If col Is Nothing Then Return Nothing
        If col.Count < 1 Then Return Nothing
        If CD Is Nothing Then Return Nothing
        ' A record whose three IDs are all zero is treated as having no identity and yields
        ' Nothing.
        If CD.Manufacturer_ID = 0 AndAlso CD.Manufacturer_Prod_ID = 0 AndAlso CD.Manufacturer_Prod_Type = 0 Then Return Nothing

        Dim lst As New List(Of ZWProductData.ZWProductData)

        ' Iterate over defined data and return items.
        For Each oItem As ZWProductData.ZWProductData In col

            ' Filter on MFG_ID.
            If oItem.MFG_ID <> CD.Manufacturer_ID Then Continue For

            ' Filter on MFG_Prod_Type.
            If oItem.MFG_Prod_Type <> CD.Manufacturer_Prod_Type Then Continue For

            ' Filter on MFG_Prod_ID.
            If oItem.MFG_Prod_ID <> CD.Manufacturer_Prod_ID Then Continue For

            ' Add item.
            lst.Add(oItem)

            ' Loop to next item.
        Next
        Return lst
    End Function

End Class

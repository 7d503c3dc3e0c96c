''' <summary>
''' Holds a sensor value's precision, scale and size, and packs or unpacks them in one byte, with
''' bits 7-5 for precision, 4-3 for scale and 2-0 for size.
''' </summary>
<Serializable()>
Class ZWSensor_PrecisionScaleSize
    Public Precision As Byte
    Public Scale As Byte
    Public Size As Byte
    Public HasBeenSet As Boolean = False
    ''' <summary>
    ''' Precision 2, scale 1 and size 4 give 0x40 Or 0x08 Or 0x04 = 0x4C; only the low two scale
    ''' bits fit.
    ''' </summary>
    Public ReadOnly Property SetpointConfigByte As Byte
        Get
            Dim Precision_ As Byte = Precision << 5
            Dim Scale_ As Byte = CByte((Scale And &H3) << 3)
            Dim Size_ As Byte = CByte(Size And 7)

            Dim SetpointConfig As Byte = Precision_
            SetpointConfig = SetpointConfig Or Scale_
            SetpointConfig = SetpointConfig Or Size_

            Return SetpointConfig
        End Get
    End Property

    Public WriteOnly Property Decode As Byte '3
        Set(ByVal value As Byte)
            Size = value And 7
            Scale = (value And 24) >> 3
            Precision = (value And 224) >> 5
        End Set
    End Property

    ''' <summary>
    ''' Scale gains a third bit from bit 7 of Byte3, so Byte3 0x80 with Byte4 0x4C gives scale 5,
    ''' size 4 and precision 2.
    ''' </summary>
    Public Sub Decode3(ByVal Byte3 As Byte, ByVal Byte4 As Byte)
        '3
        Dim Scale_ As Byte = (Byte3 And 128) >> 5
        '4
        Scale_ = Scale_ Or ((Byte4 And 24) >> 3)

        Scale = Scale_
        Size = Byte4 And 7
        Precision = (Byte4 And 224) >> 5
    End Sub
End Class

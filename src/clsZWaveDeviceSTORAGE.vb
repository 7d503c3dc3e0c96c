' Serializable storage shapes for a Z-Wave node's root data. clsZWaveRootSTORAGE_V2 holds node
' identity and type bytes plus configuration, neighbour, manufacturer, multi-channel, wake-up and
' association data. clsZWaveRootSTORAGE holds only the identity and type bytes. Both keep their
' values in fields set directly and have empty constructors.
Imports HomeSeerAPI


<Serializable> Friend Class clsZWaveRootSTORAGE_V2
    'Root Information
    Friend NodeID As Byte
    ''' <summary>
    ''' Four HomeID bytes, allocated with bounds 0 to 3 when the object is constructed.
    ''' </summary>
    Public HomeIDRaw(3) As Byte
    Public Capability As Byte
    Public Security As Byte
    Public Reserved As Byte
    Public BasicType As Byte
    Public SpecificType As Byte
    Public GenericType As Byte
    Friend Exists As Boolean

    Friend ConfigParameters() As Class_NoObfuscation.clsConfigParameter = Nothing
    Friend Neighbor_Info() As Byte = Nothing
    Friend Neighbor_Info_Updated As Date = Date.MinValue
    Friend Manufacturer_ID As Integer
    Friend Manufacturer_Prod_ID As UShort      '16 bit
    Friend Manufacturer_Prod_Type As UShort    '16 bit
    Friend Node_Version As String = ""

    Friend Node_Name_Retrieved As String = ""

    Friend Node_Location_Retrieved As String = "" 'do not use this..instead use the location for this device as reported by HS (may have been modified by user in event)

    Friend Multi_Channel_Endpoint_Caps As List(Of Class_NoObfuscation.MCPacketSTORAGE)
    Friend Multi_Instance_Info As Class_NoObfuscation.MIPacketSTORAGE

    Friend WakeUp_Support As ZW_ConstantsEnums.strWakeUp_Supported = Nothing
    Friend WakeUp_CQ_Storage As List(Of Byte()) = Nothing
    Friend Set_Remote_Interface As Boolean = False
    Friend IgnorantNonListener As Boolean
    Friend SecuritySchemeDone As Boolean = False

    ''' <summary>
    ''' Never returns Nothing: if the field holds Nothing, for example after being assigned Nothing,
    ''' a new empty clsAssInformationV2 is created on the next read and kept.
    ''' </summary>
    Friend Property Associations As Class_NoObfuscation.clsAssInformationV2
        Get
            If mvarAssociations Is Nothing Then
                mvarAssociations = New Class_NoObfuscation.clsAssInformationV2
            End If
            Return mvarAssociations
        End Get
        Set(ByVal value As Class_NoObfuscation.clsAssInformationV2)
            mvarAssociations = value
        End Set
    End Property
    Private mvarAssociations As Class_NoObfuscation.clsAssInformationV2 = New Class_NoObfuscation.clsAssInformationV2


    Public Sub New()

    End Sub

End Class

<Serializable> Friend Class clsZWaveRootSTORAGE
    'Root Information
    Friend NodeID As Byte
    ''' <summary>
    ''' Same identity and type fields as the first part of clsZWaveRootSTORAGE_V2, without any of
    ''' its further node data.
    ''' </summary>
    Public HomeIDRaw(3) As Byte
    Public Capability As Byte
    Public Security As Byte
    Public Reserved As Byte
    Public BasicType As Byte
    Public SpecificType As Byte
    Public GenericType As Byte
    Friend Exists As Boolean

    Public Sub New()

    End Sub

End Class

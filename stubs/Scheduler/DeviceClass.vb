' Stands in for the host library Scheduler (an outside library that can't be had): the host's device record
' DeviceClass and the enumerator over the host's devices. Every member takes the host object (hs) as the host
' library does; the record keeps its values itself.
Imports System.Collections.Generic
Imports HomeSeerAPI

Namespace Scheduler.Classes

    ''' <summary>One device of the host: its names, location, type, flags, parent/child links and plug-in data.</summary>
    <Serializable()>
    Public Class DeviceClass
        Private mRef As Integer
        Private mName As String = ""
        Private mLocation As String = ""
        Private mLocation2 As String = ""
        Private mAddress As String = ""
        Private mInterface As String = ""
        Private mValue As Double
        Private mImage As String = ""
        Private mImageLarge As String = ""
        Private mScaleText As String = ""
        Private mDeviceTypeString As String = ""
        Private mCanDim As Boolean
        Private mStatusSupport As Boolean
        Private mMisc As Enums.dvMISC
        Private mRelationship As Enums.eRelationship = Enums.eRelationship.Not_Set
        Private mAdditionalDisplayData As String()
        Private mDeviceType As New DeviceTypeInfo_m.DeviceTypeInfo
        Private mPlugExtraData As New PlugExtraData.clsPlugExtraData
        Private ReadOnly mAssociated As New List(Of Integer)

        Public Sub New()
        End Sub

        Public Sub New(ByVal Ref As Integer)
            mRef = Ref
        End Sub

        ''' <summary>
        ''' None of the members uses hs. Each setter changes only this object's field, so no device
        ''' held by a host sees the change. The host library's DeviceClass takes hs so that what is
        ''' set on it reaches the host's own device.
        ''' </summary>
        Public Property Ref(ByVal hs As IHSApplication) As Integer
            Get
                Return mRef
            End Get
            Set(value As Integer)
                mRef = value
            End Set
        End Property

        Public Property Name(ByVal hs As IHSApplication) As String
            Get
                Return mName
            End Get
            Set(value As String)
                mName = value
            End Set
        End Property

        Public Property Location(ByVal hs As IHSApplication) As String
            Get
                Return mLocation
            End Get
            Set(value As String)
                mLocation = value
            End Set
        End Property

        Public Property Location2(ByVal hs As IHSApplication) As String
            Get
                Return mLocation2
            End Get
            Set(value As String)
                mLocation2 = value
            End Set
        End Property

        Public Property Address(ByVal hs As IHSApplication) As String
            Get
                Return mAddress
            End Get
            Set(value As String)
                mAddress = value
            End Set
        End Property

        Public Property [Interface](ByVal hs As IHSApplication) As String
            Get
                Return mInterface
            End Get
            Set(value As String)
                mInterface = value
            End Set
        End Property

        Public Property devValue(ByVal hs As IHSApplication) As Double
            Get
                Return mValue
            End Get
            Set(value As Double)
                mValue = value
            End Set
        End Property

        Public Property Image(ByVal hs As IHSApplication) As String
            Get
                Return mImage
            End Get
            Set(value As String)
                mImage = value
            End Set
        End Property

        Public Property ImageLarge(ByVal hs As IHSApplication) As String
            Get
                Return mImageLarge
            End Get
            Set(value As String)
                mImageLarge = value
            End Set
        End Property

        Public Property ScaleText(ByVal hs As IHSApplication) As String
            Get
                Return mScaleText
            End Get
            Set(value As String)
                mScaleText = value
            End Set
        End Property

        Public Property Device_Type_String(ByVal hs As IHSApplication) As String
            Get
                Return mDeviceTypeString
            End Get
            Set(value As String)
                mDeviceTypeString = value
            End Set
        End Property

        Public Property Can_Dim(ByVal hs As IHSApplication) As Boolean
            Get
                Return mCanDim
            End Get
            Set(value As Boolean)
                mCanDim = value
            End Set
        End Property

        Public Property Status_Support(ByVal hs As IHSApplication) As Boolean
            Get
                Return mStatusSupport
            End Get
            Set(value As Boolean)
                mStatusSupport = value
            End Set
        End Property

        Public Property Relationship(ByVal hs As IHSApplication) As Enums.eRelationship
            Get
                Return mRelationship
            End Get
            Set(value As Enums.eRelationship)
                mRelationship = value
            End Set
        End Property

        Public Property AdditionalDisplayData(ByVal hs As IHSApplication) As String()
            Get
                Return mAdditionalDisplayData
            End Get
            Set(value As String())
                mAdditionalDisplayData = value
            End Set
        End Property

        Public Function DeviceType_Get(ByVal hs As IHSApplication) As DeviceTypeInfo_m.DeviceTypeInfo
            Return mDeviceType
        End Function

        Public WriteOnly Property DeviceType_Set(ByVal hs As IHSApplication) As DeviceTypeInfo_m.DeviceTypeInfo
            Set(value As DeviceTypeInfo_m.DeviceTypeInfo)
                mDeviceType = value
            End Set
        End Property

        Public Function PlugExtraData_Get(ByVal hs As IHSApplication) As PlugExtraData.clsPlugExtraData
            Return mPlugExtraData
        End Function

        Public WriteOnly Property PlugExtraData_Set(ByVal hs As IHSApplication) As PlugExtraData.clsPlugExtraData
            Set(value As PlugExtraData.clsPlugExtraData)
                mPlugExtraData = value
            End Set
        End Property

        Public Function MISC_Check(ByVal hs As IHSApplication, ByVal What As Enums.dvMISC) As Boolean
            Return (mMisc And What) = What AndAlso What <> 0
        End Function

        Public Sub MISC_Set(ByVal hs As IHSApplication, ByVal What As Enums.dvMISC)
            mMisc = mMisc Or What
        End Sub

        Public Sub MISC_Clear(ByVal hs As IHSApplication, ByVal What As Enums.dvMISC)
            mMisc = mMisc And Not What
        End Sub

        ''' <summary>The refs of the devices linked to this one (the children of a root, the root of a child).</summary>
        Public Function AssociatedDevices(ByVal hs As IHSApplication) As Integer()
            Return mAssociated.ToArray
        End Function

        Public Function AssociatedDevices_Count(ByVal hs As IHSApplication) As Integer
            Return mAssociated.Count
        End Function

        Public Sub AssociatedDevice_Add(ByVal hs As IHSApplication, ByVal dvRef As Integer)
            If Not mAssociated.Contains(dvRef) Then mAssociated.Add(dvRef)
        End Sub

        Public Sub AssociatedDevice_ClearAll(ByVal hs As IHSApplication)
            mAssociated.Clear()
        End Sub
    End Class

    ''' <summary>Walks over a set of host devices: GetNext gives the next one until Finished.</summary>
    Public Class clsDeviceEnumeration
        Private ReadOnly mDevices As List(Of DeviceClass)
        Private mIndex As Integer

        Public Sub New(ByVal Devices As IEnumerable(Of DeviceClass))
            mDevices = New List(Of DeviceClass)(Devices)
        End Sub

        Public ReadOnly Property Finished As Boolean
            Get
                Return mIndex >= mDevices.Count
            End Get
        End Property

        Public Function GetNext() As DeviceClass
            If Finished Then Return Nothing
            mIndex += 1
            Return mDevices(mIndex - 1)
        End Function
    End Class

End Namespace

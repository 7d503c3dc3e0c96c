' Stands in for the host library HomeSeerAPI (an outside library that can't be had): the enums, small records and
' data classes the program passes to and from the host (device types, energy data, event and log records).
Imports System.Collections.Generic

Namespace HomeSeerAPI

    ''' <summary>Whether a value/status pair describes a status, a control or both.</summary>
    Public Enum ePairStatusControl
        Status = 1
        Control = 2
        Both = 3
    End Enum

    ''' <summary>What a control pair is used for, so the host can find e.g. the On or Dim control of a device.</summary>
    Public Enum ePairControlUse
        Not_Specified = 0
        _On = 1
        _Off = 2
        _Dim = 3
        _On_Alternate = 4
        _Lock = 5
        _Unlock = 6
        _HeatSetPoint = 7
        _CoolSetPoint = 8
        _ThermModeOff = 9
        _ThermModeHeat = 10
        _ThermModeCool = 11
        _ThermModeAuto = 12
        _ThermFanAuto = 13
        _ThermFanOn = 14
    End Enum

    Public Enum CD_DAY_IS_TYPE
        Day_Of_Week = 0
        Day_Of_Month = 1
    End Enum

    Public Enum CD_DAY_EvenOdd
        Even = 0
        Odd = 1
    End Enum

    Public Enum eOSType
        Windows = 0
        Linux = 1
    End Enum

    ''' <summary>One name/value entry of a selection list.</summary>
    <Serializable()>
    Public Structure Pair
        Public Name As String
        Public Value As String
    End Structure

    <Serializable()>
    Public Class SearchReturn
    End Class

    <Serializable()>
    Public Class LogEntry
    End Class

    <Serializable()>
    Public Class clsLastVR
    End Class

    <Serializable()>
    Public Class WebPageDesc
    End Class

    <Serializable()>
    Public Class strEventData
    End Class

    <Serializable()>
    Public Class strEventGroupData
    End Class

    Namespace Enums
        Public Enum HSEvent
            LOG = 1
            CONFIG_CHANGE = 2
            VALUE_CHANGE = 4
            STRING_CHANGE = 8
        End Enum

        Public Enum REGISTRATION_MODES
            REG_UNREG = 0
            REG_TRIAL = 1
            REG_REGISTERED = 2
        End Enum

        Public Enum editions
            Standard = 0
            Pro = 1
        End Enum

        Public Enum enumVCMDType
            Normal = 0
            Exact = 1
        End Enum

        Public Enum CAPIControlType
            Not_Specified = 0
            Values = 1
            Single_Text_from_List = 2
            List_Text_from_List = 3
            Button = 4
            ValuesRange = 5
            ValuesRangeSlider = 6
            TextList = 7
            TextBox_Number = 8
            TextBox_String = 9
            Radio_Option = 10
            Button_Script = 11
            Color_Picker = 12
        End Enum

        ''' <summary>What the host does after a plug-in handled a post from its device configuration page.</summary>
        Public Enum ConfigDevicePostReturn
            DoneAndSave = 0
            DoneAndCancel = 1
            DoneAndCancelAndStay = 2
            CallbackOnce = 3
            CallbackTimer = 4
        End Enum

        ''' <summary>Miscellaneous device flags (bit values, combined with Or).</summary>
        <Flags()>
        Public Enum dvMISC As Integer
            NONE = 0
            NO_LOG = 1
            STATUS_ONLY = 2
            HIDDEN = 4
            SHOW_VALUES = 8
            AUTO_VOICE_COMMAND = 16
            NO_STATUS_TRIGGER = 32
            CONTROL_POPUP = 64
            NO_STATUS_CHILDREN = 128
            OWN_ROOT_WITH_CHILDREN = 256
            SHOW_COBJ = 512
        End Enum

        <Flags()>
        Public Enum eCapabilities As Integer
            CA_IO = 4
            CA_Security = 8
            CA_Thermostat = 16
        End Enum

        Public Enum eDeviceProperty
            Relationship = 1
        End Enum

        Public Enum eDeviceType_Energy
            Watts = 1
            Amps = 2
            Volts = 3
            KWH = 4
        End Enum

        ''' <summary>The place of a device in a parent/child group.</summary>
        Public Enum eRelationship
            Not_Set = 0
            Indeterminate = 1
            Parent_Root = 2
            Standalone = 3
            Child = 4
        End Enum
    End Namespace

    Namespace DeviceTypeInfo_m
        ''' <summary>Which host API a device belongs to, and its type and sub-type within that API.</summary>
        <Serializable()>
        Public Class DeviceTypeInfo
            Public Enum eDeviceAPI
                No_API = 0
                Plug_In = 4
                Thermostat = 16
                Energy = 32
            End Enum

            Public Device_API As eDeviceAPI = eDeviceAPI.No_API
            Public Device_Type As Integer
            Public Device_SubType As Integer
            Public Device_SubType_Description As String = ""
        End Class
    End Namespace

    Namespace EnergyAPIModule
        Public Enum enumEnergyDirection
            Consumed = 1
            Produced = 2
        End Enum

        Public Enum enumEnergyDevice
            Misc = 0
            Outlet = 1
            Multi_Outlet = 2
            Well = 3
        End Enum

        ''' <summary>One energy reading of a device over the time from Amount_Start to Amount_End.</summary>
        <Serializable()>
        Public Class EnergyData
            Public Direction As enumEnergyDirection
            Public dvRef As Integer
            Public Amount As Double
            Public Amount_Start As Date
            Public Amount_End As Date
            Public Rate As Double

            Public Sub New()
                Direction = enumEnergyDirection.Consumed
            End Sub

            Public Sub New(Direction As enumEnergyDirection)
                Me.Direction = Direction
            End Sub
        End Class

        <Serializable()>
        Public Class EnergyCalcData
        End Class

        <Serializable()>
        Public Class EnergyGraphData
        End Class
    End Namespace

    Namespace PlugExtraData
        ''' <summary>A store of named objects that a plug-in keeps with a device or event. Names are case-insensitive
        ''' and kept in lower case.</summary>
        <Serializable()>
        Public Class clsPlugExtraData
            Private ReadOnly Named As New SortedList(Of String, Object)

            Public Function AddNamed(Key As String, Obj As Object) As Boolean
                Dim k As String = Key.ToLower
                If Named.ContainsKey(k) Then Return False
                Named.Add(k, Obj)
                Return True
            End Function

            Public Function GetNamed(Key As String) As Object
                Dim o As Object = Nothing
                If Named.TryGetValue(Key.ToLower, o) Then Return o
                Return Nothing
            End Function

            Public Function RemoveNamed(Key As String) As Boolean
                Return Named.Remove(Key.ToLower)
            End Function

            Public ReadOnly Property NamedCount As Integer
                Get
                    Return Named.Count
                End Get
            End Property

            Public Function GetNamedKeys() As String()
                Dim keys(Named.Count - 1) As String
                Named.Keys.CopyTo(keys, 0)
                Return keys
            End Function
        End Class
    End Namespace

End Namespace

' Stand-in for the Zensys Z-Wave library device class definitions (Zensys.ZWave.BasicDevices,
' Zensys.ZWave.GenericDevices): basic, generic and specific device classes with the standard
' Z-Wave values, and the table of specific device classes of each generic class.
Imports System.Collections.Generic

Namespace Zensys.ZWave.BasicDevices

    ''' <summary>Basic device classes.</summary>
    Public Enum Types As Byte
        BASIC_TYPE_CONTROLLER = 1
        BASIC_TYPE_STATIC_CONTROLLER = 2
        BASIC_TYPE_SLAVE = 3
        BASIC_TYPE_ROUTING_SLAVE = 4
    End Enum

End Namespace

Namespace Zensys.ZWave.GenericDevices

    ''' <summary>Generic device classes. Several spellings share a value.</summary>
    Public Enum Types As Byte
        Basic_Device = &H0
        GENERIC_CONTROLLER = &H1
        GenericController = &H1
        CONTROLLER = &H1
        PRIMARY_CONTROLLER = &H1
        Z_WMicro_Controller = &H1
        STATIC_CONTROLLER = &H2
        StaticController = &H2
        SystemController = &H2
        SUC_ID_SERVER = &H2
        AvControlPoint = &H3
        Display = &H4
        NetworkExtender = &H5
        Appliance = &H6
        NotificationSensor = &H7
        GENERIC_TYPE_THERMOSTAT = &H8
        THERMOSTAT = &H8
        WindowCovering = &H9
        zNeighbor = &HF
        Switch_Binary = &H10
        SwitchBinary = &H10
        SwitchMultilevel = &H11
        Multilevel_Switch_Type_V2 = &H11
        SWITCH_REMOTE = &H12
        SwitchRemote = &H12
        Multilevel_Remote_Switch_Type_V2 = &H12
        SwitchToggle = &H13
        ZipNode = &H15
        Ventilation = &H16
        SecurityPanel = &H17
        WallController = &H18
        BinarySensor = &H20
        MultilevelSensor = &H21
        PulseMeter = &H30
        Meter = &H31
        EntryControl = &H40
        zSemiInteroperable = &H50
        SensorAlarm = &HA1
        zNotInteroperable = &HFF
    End Enum

    ''' <summary>Specific device classes; the value is the key within its generic class.</summary>
    Public Enum SpecificDeviceTypes As Byte
        SPECIFIC_TYPE_NOT_USED = 0
        ' Generic controller
        SPECIFIC_TYPE_PORTABLE_REMOTE_CONTROLLER = 1
        SPECIFIC_TYPE_PORTABLE_SCENE_CONTROLLER = 2
        SPECIFIC_TYPE_PORTABLE_INSTALLER_TOOL = 3
        SPECIFIC_TYPE_REMOTE_CONTROL_AV = 4
        SPECIFIC_TYPE_REMOTE_CONTROL_SIMPLE = 6
        ' Static controller
        SPECIFIC_TYPE_PC_CONTROLLER = 1
        SPECIFIC_TYPE_SCENE_CONTROLLER = 2
        SPECIFIC_TYPE_STATIC_INSTALLER_TOOL = 3
        SPECIFIC_TYPE_SET_TOP_BOX = 4
        SPECIFIC_TYPE_SUB_SYSTEM_CONTROLLER = 5
        SPECIFIC_TYPE_TV = 6
        SPECIFIC_TYPE_GATEWAY = 7
        ' A/V control point, display, network extender, appliance, notification sensor
        SPECIFIC_TYPE_SOUND_SWITCH = 1
        SPECIFIC_TYPE_SATELLITE_RECEIVER = 4
        SPECIFIC_TYPE_SATELLITE_RECEIVER_V2 = &H11
        SPECIFIC_TYPE_DOORBELL = &H12
        SPECIFIC_TYPE_SIMPLE_DISPLAY = 1
        SPECIFIC_TYPE_SECURE_EXTENDER = 1
        SPECIFIC_TYPE_GENERAL_APPLIANCE = 1
        SPECIFIC_TYPE_KITCHEN_APPLIANCE = 2
        SPECIFIC_TYPE_LAUNDRY_APPLIANCE = 3
        SPECIFIC_TYPE_NOTIFICATION_SENSOR = 1
        ' Thermostat
        SPECIFIC_TYPE_THERMOSTAT_HEATING = 1
        SPECIFIC_TYPE_THERMOSTAT_GENERAL = 2
        SPECIFIC_TYPE_SETBACK_SCHEDULE_THERMOSTAT = 3
        SPECIFIC_TYPE_SETPOINT_THERMOSTAT = 4
        SPECIFIC_TYPE_SETBACK_THERMOSTAT = 5
        SPECIFIC_TYPE_THERMOSTAT_GENERAL_V2 = 6
        ' Window covering, repeater slave
        SPECIFIC_TYPE_SIMPLE_WINDOW_COVERING = 1
        SPECIFIC_TYPE_REPEATER_SLAVE = 1
        SPECIFIC_TYPE_VIRTUAL_NODE = 2
        ' Binary switch
        SPECIFIC_TYPE_POWER_SWITCH_BINARY = 1
        SPECIFIC_TYPE_COLOR_TUNABLE_BINARY = 2
        SPECIFIC_TYPE_SCENE_SWITCH_BINARY = 3
        SPECIFIC_TYPE_POWER_STRIP = 4
        SPECIFIC_TYPE_SIREN = 5
        SPECIFIC_TYPE_VALVE_OPEN_CLOSE = 6
        SPECIFIC_TYPE_IRRIGATION_CONTROLLER = 7
        ' Multilevel switch
        SPECIFIC_TYPE_POWER_SWITCH_MULTILEVEL = 1
        SPECIFIC_TYPE_COLOR_TUNABLE_MULTILEVEL = 2
        SPECIFIC_TYPE_MOTOR_MULTIPOSITION = 3
        SPECIFIC_TYPE_SCENE_SWITCH_MULTILEVEL = 4
        SPECIFIC_TYPE_CLASS_A_MOTOR_CONTROL = 5
        SPECIFIC_TYPE_CLASS_B_MOTOR_CONTROL = 6
        SPECIFIC_TYPE_CLASS_C_MOTOR_CONTROL = 7
        SPECIFIC_TYPE_FAN_SWITCH = 8
        ' Remote switch, toggle switch
        SPECIFIC_TYPE_SWITCH_REMOTE_BINARY = 1
        SPECIFIC_TYPE_SWITCH_REMOTE_MULTILEVEL = 2
        SPECIFIC_TYPE_SWITCH_REMOTE_TOGGLE_BINARY = 3
        SPECIFIC_TYPE_SWITCH_REMOTE_TOGGLE_MULTILEVEL = 4
        SPECIFIC_TYPE_SWITCH_TOGGLE_BINARY = 1
        SPECIFIC_TYPE_SWITCH_TOGGLE_MULTILEVEL = 2
        ' Z/IP node, ventilation, security panel, wall controller
        SPECIFIC_TYPE_ZIP_TUN_NODE = 1
        SPECIFIC_TYPE_ZIP_ADV_NODE = 2
        SPECIFIC_TYPE_RESIDENTIAL_HRV = 1
        SPECIFIC_TYPE_ZONED_SECURITY_PANEL = 1
        SPECIFIC_TYPE_BASIC_WALL_CONTROLLER = 1
        ' Binary and multilevel sensor, meter
        SPECIFIC_TYPE_ROUTING_SENSOR_BINARY = 1
        SPECIFIC_TYPE_ROUTING_SENSOR_MULTILEVEL = 1
        SPECIFIC_TYPE_CHIMNEY_FAN = 2
        SPECIFIC_TYPE_SIMPLE_METER = 1
        SPECIFIC_TYPE_ADV_ENERGY_CONTROL = 2
        SPECIFIC_TYPE_WHOLE_HOME_METER_SIMPLE = 3
        ' Entry control
        SPECIFIC_TYPE_DOOR_LOCK = 1
        SPECIFIC_TYPE_ADVANCED_DOOR_LOCK = 2
        SPECIFIC_TYPE_SECURE_KEYPAD_DOOR_LOCK = 3
        SPECIFIC_TYPE_SECURE_KEYPAD_DOOR_LOCK_DEADBOLT = 4
        SPECIFIC_TYPE_SECURE_DOOR = 5
        SPECIFIC_TYPE_SECURE_GATE = 6
        SPECIFIC_TYPE_SECURE_BARRIER_ADDON = 7
        SPECIFIC_TYPE_SECURE_BARRIER_OPEN_ONLY = 8
        SPECIFIC_TYPE_SECURE_BARRIER_CLOSE_ONLY = 9
        SPECIFIC_TYPE_SECURE_LOCKBOX = &HA
        SPECIFIC_TYPE_SECURE_KEYPAD = &HB
        ' Semi-interoperable
        SPECIFIC_TYPE_ENERGY_PRODUCTION = 1
        ' Alarm sensor
        SPECIFIC_TYPE_BASIC_ROUTING_ALARM_SENSOR = 1
        SPECIFIC_TYPE_ROUTING_ALARM_SENSOR = 2
        SPECIFIC_TYPE_BASIC_ZENSOR_NET_ALARM_SENSOR = 3
        SPECIFIC_TYPE_ZENSOR_NET_ALARM_SENSOR = 4
        SPECIFIC_TYPE_ADV_ZENSOR_NET_ALARM_SENSOR = 5
        SPECIFIC_TYPE_BASIC_ROUTING_SMOKE_SENSOR = 6
        SPECIFIC_TYPE_ROUTING_SMOKE_SENSOR = 7
        SPECIFIC_TYPE_BASIC_ZENSOR_NET_SMOKE_SENSOR = 8
        SPECIFIC_TYPE_ZENSOR_NET_SMOKE_SENSOR = 9
        SPECIFIC_TYPE_ADV_ZENSOR_NET_SMOKE_SENSOR = &HA
        SPECIFIC_TYPE_ALARM_SENSOR = &HB
    End Enum

    ''' <summary>A specific device class: its key within the generic class and its name.</summary>
    Public Class SpecificDevice
        Public Property Key As Byte
        Public Property Name As String
    End Class

    ''' <summary>A generic device class with its specific device classes.</summary>
    Public Class GenericDevice
        Public Property Key As Byte
        Public ReadOnly Property SpecificDevices As New List(Of SpecificDevice)
        ''' <summary>The specific class of this generic class that the given specific type stands for, or Nothing.</summary>
        Public Function FindSpecificByName(ByVal specific As SpecificDeviceTypes) As SpecificDevice
            Return SpecificDevices.Find(Function(s) s.Key = specific)
        End Function
    End Class

    Public Module GenericDeviceTable
        ' One line per generic class: "key specific names (without SPECIFIC_TYPE_)".
        Private ReadOnly Table As String() = {
            "01 PORTABLE_REMOTE_CONTROLLER PORTABLE_SCENE_CONTROLLER PORTABLE_INSTALLER_TOOL REMOTE_CONTROL_AV REMOTE_CONTROL_SIMPLE",
            "02 PC_CONTROLLER SCENE_CONTROLLER STATIC_INSTALLER_TOOL SET_TOP_BOX SUB_SYSTEM_CONTROLLER TV GATEWAY",
            "03 SOUND_SWITCH SATELLITE_RECEIVER SATELLITE_RECEIVER_V2 DOORBELL",
            "04 SIMPLE_DISPLAY", "05 SECURE_EXTENDER", "06 GENERAL_APPLIANCE KITCHEN_APPLIANCE LAUNDRY_APPLIANCE", "07 NOTIFICATION_SENSOR",
            "08 THERMOSTAT_HEATING THERMOSTAT_GENERAL SETBACK_SCHEDULE_THERMOSTAT SETPOINT_THERMOSTAT SETBACK_THERMOSTAT THERMOSTAT_GENERAL_V2",
            "09 SIMPLE_WINDOW_COVERING", "0F REPEATER_SLAVE VIRTUAL_NODE",
            "10 POWER_SWITCH_BINARY COLOR_TUNABLE_BINARY SCENE_SWITCH_BINARY POWER_STRIP SIREN VALVE_OPEN_CLOSE IRRIGATION_CONTROLLER",
            "11 POWER_SWITCH_MULTILEVEL COLOR_TUNABLE_MULTILEVEL MOTOR_MULTIPOSITION SCENE_SWITCH_MULTILEVEL CLASS_A_MOTOR_CONTROL CLASS_B_MOTOR_CONTROL CLASS_C_MOTOR_CONTROL FAN_SWITCH",
            "12 SWITCH_REMOTE_BINARY SWITCH_REMOTE_MULTILEVEL SWITCH_REMOTE_TOGGLE_BINARY SWITCH_REMOTE_TOGGLE_MULTILEVEL",
            "13 SWITCH_TOGGLE_BINARY SWITCH_TOGGLE_MULTILEVEL", "15 ZIP_TUN_NODE ZIP_ADV_NODE", "16 RESIDENTIAL_HRV",
            "17 ZONED_SECURITY_PANEL", "18 BASIC_WALL_CONTROLLER", "20 ROUTING_SENSOR_BINARY", "21 ROUTING_SENSOR_MULTILEVEL CHIMNEY_FAN",
            "30", "31 SIMPLE_METER ADV_ENERGY_CONTROL WHOLE_HOME_METER_SIMPLE",
            "40 DOOR_LOCK ADVANCED_DOOR_LOCK SECURE_KEYPAD_DOOR_LOCK SECURE_KEYPAD_DOOR_LOCK_DEADBOLT SECURE_DOOR SECURE_GATE SECURE_BARRIER_ADDON SECURE_BARRIER_OPEN_ONLY SECURE_BARRIER_CLOSE_ONLY SECURE_LOCKBOX SECURE_KEYPAD",
            "50 ENERGY_PRODUCTION",
            "A1 BASIC_ROUTING_ALARM_SENSOR ROUTING_ALARM_SENSOR BASIC_ZENSOR_NET_ALARM_SENSOR ZENSOR_NET_ALARM_SENSOR ADV_ZENSOR_NET_ALARM_SENSOR BASIC_ROUTING_SMOKE_SENSOR ROUTING_SMOKE_SENSOR BASIC_ZENSOR_NET_SMOKE_SENSOR ZENSOR_NET_SMOKE_SENSOR ADV_ZENSOR_NET_SMOKE_SENSOR ALARM_SENSOR",
            "FF"}

        Private mDevices As List(Of GenericDevice)

        ''' <summary>The generic device class with the given key, or Nothing.</summary>
        Public Function FindByKey(ByVal key As Byte) As GenericDevice
            If mDevices Is Nothing Then
                Dim L As New List(Of GenericDevice)
                For Each line As String In Table
                    Dim p As String() = line.Split(" "c)
                    Dim g As New GenericDevice With {.Key = Convert.ToByte(p(0), 16)}
                    For i As Integer = 1 To p.Length - 1
                        Dim n As String = "SPECIFIC_TYPE_" & p(i)
                        g.SpecificDevices.Add(New SpecificDevice With {.Name = n, .Key = CByte([Enum].Parse(GetType(SpecificDeviceTypes), n))})
                    Next
                    L.Add(g)
                Next
                mDevices = L
            End If
            Return mDevices.Find(Function(g) g.Key = key)
        End Function
    End Module

End Namespace

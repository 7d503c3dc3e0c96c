' Stand-in for the Zensys Z-Wave library command class definitions (Zensys.ZWave.CommandClasses):
' command class ids with the standard Z-Wave values, a small class/command table, and the command
' constants of the command class specifications that the program uses unqualified.
Imports System.Collections.Generic

Namespace Zensys.ZWave.CommandClasses

    ''' <summary>Command class ids. The library's several spellings of one class share its value;
    ''' None/NULL/NO_CLASS/Unknown mean "no class", OUTSIDE_COMMAND_CLASSES a frame not parsed by class.
    ''' Within one value the COMMAND_CLASS_ name stands where ToString finds it (Mono halves the values in
    ''' this order until it meets one), so that ToString gives that name.</summary>
    Public Enum Types As Byte
        None = &H0
        NO_CLASS = &H0
        NO_OPERATION = &H0
        NULL = &H0
        Unknown = &H0
        COMMAND_CLASS_BASIC = &H20
        Basic = &H20
        BasicV1None = &H20
        BASIC_V = &H20
        CONTROLLER_REPLICATION = &H21
        COMMAND_CLASS_CONTROLLER_REPLICATION = &H21
        Application = &H22
        COMMAND_CLASS_APPLICATION_STATUS = &H22
        ApplicationStatus = &H22
        APPLICATION_STATUS = &H22
        Binary_Switch = &H25
        SwitchBinary = &H25
        SwitchBinaryV1Low = &H25
        COMMAND_CLASS_SWITCH_BINARY = &H25
        SWITCH_BINARY = &H25
        Multilevel_Switch = &H26
        Multi_Level_Switch = &H26
        SwitchMultilevel = &H26
        SwitchMultilevelV1Low = &H26
        SWITCH_MULTILEVEL = &H26
        COMMAND_CLASS_SWITCH_MULTILEVEL = &H26
        Switch_Multi_Level = &H26
        SWITCH_ALL = &H27
        COMMAND_CLASS_SWITCH_ALL = &H27
        ZW_SWITCH_ALL_V1 = &H27
        COMMAND_CLASS_SWITCH_TOGGLE_BINARY = &H28
        COMMAND_CLASS_SWITCH_TOGGLE_MULTILEVEL = &H29
        SceneActivation = &H2B
        SceneActivationSet = &H2B
        COMMAND_CLASS_SCENE_ACTIVATION = &H2B
        SCENE_ACTIVATION = &H2B
        ZW_SCENE_ACTIVATION_V1 = &H2B
        SceneActuatorConf = &H2C
        SceneConfiguration = &H2C
        SCENE_ACTUATOR_CONF = &H2C
        Scene_Actuator_Configuration = &H2C
        ZW_SCENE_ACTUATOR_CONF_V1 = &H2C
        SceneControllerConf = &H2D
        SceneControllerConfV1Low = &H2D
        SCENE_CONTROLLER_CONF = &H2D
        COMMAND_CLASS_SCENE_CONTROLLER_CONF = &H2D
        SCENE_CONTROLLER_CONFIGURATION = &H2D
        SensorBinary = &H30
        COMMAND_CLASS_SENSOR_BINARY = &H30
        SENSOR_BINARY = &H30
        SensorMultilevel = &H31
        SENSOR_MULTILEVEL = &H31
        COMMAND_CLASS_SENSOR_MULTILEVEL = &H31
        METER = &H32
        MeterV1Low = &H32
        COMMAND_CLASS_METER = &H32
        ZW_METER_V1 = &H32
        ColorControlV3 = &H33
        COMMAND_CLASS_COLOR_CONTROL = &H33
        COLOR_SWITCH = &H33
        MeterPulse = &H35
        COMMAND_CLASS_METER_PULSE = &H35
        METER_PULSE = &H35
        ThermostatMode = &H40
        ThermostatModeV1Low = &H40
        COMMAND_CLASS_THERMOSTAT_MODE = &H40
        ThermostatModeV2 = &H40
        THERMOSTAT_MODE = &H40
        COMMAND_CLASS_PREPAYMENT_ENCAPSULATION = &H41
        ThermostatOperatingState = &H42
        Thermostat_OperatingState = &H42
        COMMAND_CLASS_THERMOSTAT_OPERATING_STATE = &H42
        THERMOSTAT_OPERATING_STATE = &H42
        ThermostatSetpoint = &H43
        COMMAND_CLASS_THERMOSTAT_SETPOINT = &H43
        ThermostatSetpointV1Low = &H43
        ThermostatSetpointV2 = &H43
        THERMOSTAT_SETPOINT = &H43
        COMMAND_CLASS_THERMOSTAT_FAN_MODE = &H44
        ThermostatFanMode = &H44
        ThermostatFanModeV1Low = &H44
        ThermostatFanModeV3 = &H44
        THERMOSTAT_FAN_MODE = &H44
        ThermostatFanState = &H45
        COMMAND_CLASS_THERMOSTAT_FAN_STATE = &H45
        THERMOSTAT_FAN_STATE = &H45
        ClimateControlSchedule = &H46
        COMMAND_CLASS_CLIMATE_CONTROL_SCHEDULE = &H46
        ClimateControlScheduleLow = &H46
        CLIMATE_CONTROL_SCHEDULE = &H46
        ThermostatSetback = &H47
        COMMAND_CLASS_THERMOSTAT_SETBACK = &H47
        ThermostatSetbackV1Low = &H47
        Thermostat_Setback = &H47
        THERMOSTAT_SET_BACK = &H47
        COMMAND_CLASS_DOOR_LOCK_LOGGING_V2 = &H4C
        DoorLockLogging = &H4C
        DoorLockLoggingV1Low = &H4C
        COMMAND_CLASS_DOOR_LOCK_LOGGING = &H4C
        DoorLock_Logging = &H4C
        DOOR_LOCK_LOGGING = &H4C
        BasicWindowCovery1None = &H50
        BASIC_WINDOW_COVERING = &H50
        COMMAND_CLASS_TRANSPORT_SERVICE = &H55
        COMMAND_CLASS_CRC_16_ENCAP = &H56
        COMMAND_CLASS_ASSOCIATION_GRP_INFO = &H59
        Association_Grp_Info_V3 = &H59
        DeviceResetLocally = &H5A
        COMMAND_CLASS_CENTRAL_SCENE = &H5B
        CentralScene = &H5B
        CENTRAL_SCENE = &H5B
        COMMAND_CLASS_ZWAVEPLUS_INFO = &H5E
        ZWavePlus = &H5E
        ZWavePlusInfo = &H5E
        COMMAND_CLASS_MULTI_CHANNEL_V2 = &H60
        COMMAND_CLASS_MULTI_INSTANCE = &H60
        MultiChannel = &H60
        MultiChannelV2Low = &H60
        COMMAND_CLASS_MULTI_CHANNEL = &H60
        MultiChannel_V4 = &H60
        MULTI_CHANNEL = &H60
        MULTI_INSTANCE = &H60
        COMMAND_CLASS_DOOR_LOCK_V2 = &H62
        DoorLock = &H62
        COMMAND_CLASS_DOOR_LOCK = &H62
        DoorLockV1Low = &H62
        DoorLockV4None = &H62
        DOOR_LOCK = &H62
        UserCode = &H63
        USER_CODE = &H63
        ZW_USER_CODE_V1 = &H63
        COMMAND_CLASS_BARRIER_OPERATOR = &H66
        BarrierOperator = &H66
        BarrierOperatorV1Low = &H66
        BARRIER_OPERATOR = &H66
        IRRIGATION = &H6B
        IrrigationSystem = &H6B
        COMMAND_CLASS_IRRIGATION = &H6B
        IrrigationV1None = &H6B
        Configuration = &H70
        COMMAND_CLASS_CONFIGURATION = &H70
        ZW_CONFIGURATION_V1 = &H70
        COMMAND_CLASS_ALARM = &H71
        COMMAND_CLASS_NOTIFICATION = &H71
        COMMAND_CLASS_NOTIFICATION_OBSOLETE = &H71
        COMMAND_CLASS_NOTIFICATION_V4 = &H71
        Alarm = &H71
        NOTIFICATION = &H71
        NotificationAlarm = &H71
        NotificationV3 = &H71
        MANUFACTURER_SPECIFIC = &H72
        COMMAND_CLASS_MANUFACTURER_SPECIFIC = &H72
        Manufacturer_Specific_V2 = &H72
        Powerlevel = &H73
        COMMAND_CLASS_POWERLEVEL = &H73
        PROTECTION = &H75
        COMMAND_CLASS_PROTECTION = &H75
        ZW_PROTECTION_V1 = &H75
        COMMAND_CLASS_LOCK = &H76
        LOCK = &H76
        COMMAND_CLASS_NODE_NAMING = &H77
        COMMAND_CLASS_NODE_NAMING_V2 = &H77
        NODE_NAMING = &H77
        FirmwareUpdateMD = &H7A
        COMMAND_CLASS_FIRMWARE_UPDATE_MD = &H7A
        FIRMWARE_UPDATE = &H7A
        Firmware_Update_Md = &H7A
        FIRMWARE_UPDATE_MD_V2 = &H7A
        FIRMWARE_UPDATE_MD_V3 = &H7A
        PIC_DLoad = &H7A
        BATTERY = &H80
        COMMAND_CLASS_BATTERY = &H80
        BatteryV1Low = &H80
        Clock = &H81
        COMMAND_CLASS_CLOCK = &H81
        HAIL = &H82
        WakeUp = &H84
        WakeUpV1Low = &H84
        COMMAND_CLASS_WAKE_UP = &H84
        WAKE_UP = &H84
        COMMAND_CLASS_ASSOCIATION = &H85
        COMMAND_CLASS_ASSOCIATION_V2 = &H85
        ASSOCIATION = &H85
        COMMAND_CLASS_VERSION = &H86
        Version = &H86
        COMMAND_CLASS_INDICATOR = &H87
        Indicator = &H87
        ZW_INDICATOR_V1 = &H87
        Time = &H8A
        TimeParameters = &H8B
        COMMAND_CLASS_MULTI_CHANNEL_ASSOCIATION = &H8E
        COMMAND_CLASS_MULTI_CHANNEL_ASSOCIATION_V2 = &H8E
        COMMAND_CLASS_MULTI_INSTANCE_ASSOCIATION = &H8E
        MultiChannelAssociation = &H8E
        MULTI_CHANNEL_ASSOCIATION = &H8E
        Multi_Instance_Association = &H8E
        COMMAND_CLASS_MULTI_COMMAND = &H8F
        SCREEN_MD = &H92
        COMMAND_CLASS_SCREEN_MD = &H92
        SimpleAVControl = &H94
        SIMPLE_AV_CONTROL = &H94
        COMMAND_CLASS_SIMPLE_AV_CONTROL = &H94
        ZW_SIMPLE_AV_CONTROL_V1 = &H94
        COMMAND_CLASS_SECURITY = &H98
        Security = &H98
        COMMAND_CLASS_SENSOR_ALARM = &H9C
        SensorAlarm = &H9C
        SensorAlarmLow = &H9C
        SENSOR_ALARM = &H9C
        MARK = &HEF
        COMMAND_CLASS_MARK = &HEF
        OUTSIDE_COMMAND_CLASSES = &HFF
    End Enum

    ''' <summary>One command of a command class.</summary>
    Public Class Command
        Public Property Key As Byte
        Public Property Name As String
    End Class

    ''' <summary>A command class with its name (COMMAND_CLASS_...) and commands.</summary>
    Public Class CommandClass
        Public Property Key As Byte
        Public Property Name As String
        Public ReadOnly Property Commands As New List(Of Command)
        Public Function FindCommandByKey(ByVal key As Byte) As Command
            Return Commands.Find(Function(c) c.Key = key)
        End Function
    End Class

    ''' <summary>The command class table and the command constants of the specifications.</summary>
    Public Module CommandClassConsts
        ' One line per class: "id name cmd=value ...", values hex.
        Private ReadOnly Table As String() = {
            "20 COMMAND_CLASS_BASIC BASIC_SET=01 BASIC_GET=02 BASIC_REPORT=03",
            "25 COMMAND_CLASS_SWITCH_BINARY SWITCH_BINARY_SET=01 SWITCH_BINARY_GET=02 SWITCH_BINARY_REPORT=03",
            "26 COMMAND_CLASS_SWITCH_MULTILEVEL SWITCH_MULTILEVEL_SET=01 SWITCH_MULTILEVEL_GET=02 SWITCH_MULTILEVEL_REPORT=03 SWITCH_MULTILEVEL_START_LEVEL_CHANGE=04 SWITCH_MULTILEVEL_STOP_LEVEL_CHANGE=05",
            "27 COMMAND_CLASS_SWITCH_ALL SWITCH_ALL_SET=01 SWITCH_ALL_GET=02 SWITCH_ALL_REPORT=03 SWITCH_ALL_ON=04 SWITCH_ALL_OFF=05",
            "2B COMMAND_CLASS_SCENE_ACTIVATION SCENE_ACTIVATION_SET=01",
            "30 COMMAND_CLASS_SENSOR_BINARY SENSOR_BINARY_GET=02 SENSOR_BINARY_REPORT=03",
            "31 COMMAND_CLASS_SENSOR_MULTILEVEL SENSOR_MULTILEVEL_GET=04 SENSOR_MULTILEVEL_REPORT=05",
            "32 COMMAND_CLASS_METER METER_GET=01 METER_REPORT=02",
            "33 COMMAND_CLASS_COLOR_CONTROL SWITCH_COLOR_SET=05 SWITCH_COLOR_START_LEVEL_CHANGE=06 SWITCH_COLOR_STOP_LEVEL_CHANGE=07",
            "40 COMMAND_CLASS_THERMOSTAT_MODE THERMOSTAT_MODE_SET=01 THERMOSTAT_MODE_GET=02 THERMOSTAT_MODE_REPORT=03",
            "43 COMMAND_CLASS_THERMOSTAT_SETPOINT THERMOSTAT_SETPOINT_SET=01 THERMOSTAT_SETPOINT_GET=02 THERMOSTAT_SETPOINT_REPORT=03",
            "5B COMMAND_CLASS_CENTRAL_SCENE CENTRAL_SCENE_SUPPORTED_GET=01 CENTRAL_SCENE_SUPPORTED_REPORT=02 CENTRAL_SCENE_NOTIFICATION=03",
            "62 COMMAND_CLASS_DOOR_LOCK DOOR_LOCK_OPERATION_SET=01 DOOR_LOCK_OPERATION_GET=02 DOOR_LOCK_OPERATION_REPORT=03",
            "71 COMMAND_CLASS_NOTIFICATION NOTIFICATION_GET=04 NOTIFICATION_REPORT=05 NOTIFICATION_SET=06",
            "72 COMMAND_CLASS_MANUFACTURER_SPECIFIC MANUFACTURER_SPECIFIC_GET=04 MANUFACTURER_SPECIFIC_REPORT=05",
            "76 COMMAND_CLASS_LOCK LOCK_SET=01 LOCK_GET=02 LOCK_REPORT=03",
            "7A COMMAND_CLASS_FIRMWARE_UPDATE_MD FIRMWARE_MD_GET=01 FIRMWARE_MD_REPORT=02 FIRMWARE_UPDATE_MD_REQUEST_GET=03 FIRMWARE_UPDATE_MD_REQUEST_REPORT=04 FIRMWARE_UPDATE_MD_GET=05 FIRMWARE_UPDATE_MD_REPORT=06 FIRMWARE_UPDATE_MD_STATUS_REPORT=07",
            "80 COMMAND_CLASS_BATTERY BATTERY_GET=02 BATTERY_REPORT=03",
            "84 COMMAND_CLASS_WAKE_UP WAKE_UP_INTERVAL_SET=04 WAKE_UP_INTERVAL_GET=05 WAKE_UP_INTERVAL_REPORT=06 WAKE_UP_NOTIFICATION=07 WAKE_UP_NO_MORE_INFORMATION=08",
            "85 COMMAND_CLASS_ASSOCIATION ASSOCIATION_SET=01 ASSOCIATION_GET=02 ASSOCIATION_REPORT=03 ASSOCIATION_REMOVE=04 ASSOCIATION_GROUPINGS_GET=05 ASSOCIATION_GROUPINGS_REPORT=06",
            "86 COMMAND_CLASS_VERSION VERSION_GET=11 VERSION_REPORT=12 VERSION_COMMAND_CLASS_GET=13 VERSION_COMMAND_CLASS_REPORT=14",
            "87 COMMAND_CLASS_INDICATOR INDICATOR_SET=01 INDICATOR_GET=02 INDICATOR_REPORT=03",
            "8E COMMAND_CLASS_MULTI_CHANNEL_ASSOCIATION MULTI_CHANNEL_ASSOCIATION_SET=01 MULTI_CHANNEL_ASSOCIATION_GET=02 MULTI_CHANNEL_ASSOCIATION_REPORT=03 MULTI_CHANNEL_ASSOCIATION_REMOVE=04 MULTI_CHANNEL_ASSOCIATION_GROUPINGS_GET=05 MULTI_CHANNEL_ASSOCIATION_GROUPINGS_REPORT=06",
            "9C COMMAND_CLASS_SENSOR_ALARM SENSOR_ALARM_GET=01 SENSOR_ALARM_REPORT=02 SENSOR_ALARM_SUPPORTED_GET=03 SENSOR_ALARM_SUPPORTED_REPORT=04"}

        Private mClasses As List(Of CommandClass)

        ''' <summary>The class of the given id from the table, or Nothing.</summary>
        Public Function FindByName(ByVal cc As Types) As CommandClass
            If mClasses Is Nothing Then
                Dim L As New List(Of CommandClass)
                For Each line As String In Table
                    Dim p As String() = line.Split(" "c)
                    Dim c As New CommandClass With {.Key = Convert.ToByte(p(0), 16), .Name = p(1)}
                    For i As Integer = 2 To p.Length - 1
                        Dim kv As String() = p(i).Split("="c)
                        c.Commands.Add(New Command With {.Name = kv(0), .Key = Convert.ToByte(kv(1), 16)})
                    Next
                    L.Add(c)
                Next
                mClasses = L
            End If
            Return mClasses.Find(Function(c) c.Key = cc)
        End Function

        Public Const COMMAND_CLASS_ASSOCIATION_GRP_INFO As Byte = &H59
        Public Const COMMAND_CLASS_CLOCK As Byte = &H81
        Public Const COMMAND_CLASS_DOOR_LOCK_LOGGING_V2 As Byte = &H4C
        Public Const COMMAND_CLASS_MULTI_CMD As Byte = &H8F
        Public Const COMMAND_CLASS_WAKE_UP As Byte = &H84
        Public Const SENSOR_BINARY As Byte = &H30
        ' Association Group Information
        Public Const ASSOCIATION_GROUP_NAME_REPORT As Byte = &H2
        Public Const ASSOCIATION_GROUP_INFO_GET As Byte = &H3
        Public Const ASSOCIATION_GROUP_INFO_REPORT As Byte = &H4
        Public Const ASSOCIATION_GROUP_COMMAND_LIST_GET As Byte = &H5
        Public Const ASSOCIATION_GROUP_COMMAND_LIST_REPORT As Byte = &H6
        ' Clock
        Public Const CLOCK_SET As Byte = &H4
        Public Const CLOCK_GET As Byte = &H5
        Public Const CLOCK_REPORT As Byte = &H6
        ' Configuration
        Public Const CONFIGURATION_REPORT As Byte = &H6
        ' Door Lock and Door Lock Logging
        Public Const DOOR_LOCK_OPERATION_REPORT As Byte = &H3
        Public Const RECORDS_SUPPORTED_GET As Byte = &H1
        Public Const RECORDS_SUPPORTED_REPORT As Byte = &H2
        Public Const DOOR_LOCK_LOGGING_RECORD_GET As Byte = &H3
        Public Const DOOR_LOCK_LOGGING_RECORD_REPORT As Byte = &H4
        ' Sensor Alarm and Sensor Binary
        Public Const SENSOR_ALARM_REPORT As Byte = &H2
        Public Const SENSOR_ALARM_SUPPORTED_REPORT As Byte = &H4
        Public Const SENSOR_BINARY_SUPPORTED_SENSOR_REPORT As Byte = &H4

        Public Enum CommandClasses As Byte
            ASSOCIATION = &H85
            MULTI_CHANNEL_ASSOCIATION = &H8E
        End Enum

        Public Enum CommandClassType As Byte
            SENSOR_MULTILEVEL = &H31
            METER = &H32
            MULTI_CHANNEL_V2 = &H60
        End Enum

        ''' <summary>Climate Control Schedule report commands.</summary>
        Public Enum Markers As Byte
            ScheduleOverrideReport = &H8
        End Enum

        Public Enum NOTIFICATION_Command As Byte
            NOTIFICATION_SET = &H6
        End Enum

        Public Enum Scene_Actuator_Conf_Commands As Byte
            Scene_Actuator_Conf_Set = &H1
            Scene_Actuator_Conf_Report = &H3
        End Enum

        Public Enum Scene_Controller_Conf_Commands As Byte
            Scene_Controller_Conf_Get = &H2
            Scene_Controller_Conf_Report = &H3
        End Enum

        Public Enum Sensor_Multilevel_Commands As Byte
            Sensor_Multilevel_Supported_Report = &H2
        End Enum

        Public Enum Switch_Multilevel_Command As Byte
            SWITCH_MULTILEVEL_SET = &H1
        End Enum

        ''' <summary>Security (S0) command class commands.</summary>
        Public Enum ZW_CommandClassConsts As Byte
            SECURITY_SCHEME_GET = &H4
            SECURITY_SCHEME_REPORT = &H5
            SECURITY_NETWORK_KEY_SET = &H6
            SECURITY_NETWORK_KEY_VERIFY = &H7
            SECURITY_SCHEME_INHERIT = &H8
            SECURITY_NONCE_GET = &H40
            SECURITY_NONCE_REPORT = &H80
            SECURITY_MESSAGE_ENCAPSULATION = &H81
            SECURITY_MESSAGE_ENCAPSULATION_NONCE_GET = &HC1
        End Enum

        ''' <summary>Basic device class of a node (controller kinds).</summary>
        Public Enum eBasicNodeType As Byte
            Controller = 1
            ControllerStatic = 2
        End Enum
    End Module

    ''' <summary>Meter command class.</summary>
    Public Class Meter
        Public Enum Commands As Byte
            Meter_Reset = &H5
        End Enum
    End Class

    ''' <summary>Security (S0) command class.</summary>
    Public Class Security
        Public Enum Commands As Byte
            SecurityCommandsSupportedReport = &H3
            SecuritySchemeGet = &H4
            SecuritySchemeReport = &H5
        End Enum
    End Class

End Namespace

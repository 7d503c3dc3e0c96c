''' <summary>
''' Holds the shared numeric vocabulary for Z-Wave controller code: fixed limits and option
''' constants, byte-valued enums of command numbers for each command class, enums for the values
''' those commands carry, and small structures that carry request parameters and results. None of it
''' executes; the values matter only where other code reads them. Many enums come in parallel sets,
''' such as a SET and a REPORT list with identical numbers, or a value list and a bitmask built from
''' it. A change to one member usually needs the same change in its partner. Several enums give one
''' number to more than one member, so a value's meaning comes from the command or frame field it
''' was read from, not from the enum name alone.
''' </summary>
Public Module ZW_ConstantsEnums
    '
    ' Information from reported frequent listening mode
    '
    Friend Const ZW_NODEINFO_FREQ_LISTENING_MODE_250ms As Byte = &H20


    ''' <summary>
    ''' &amp;H40 is bit 6 and the 250 ms value above is &amp;H20, bit 5, so they are separate flags
    ''' that can be tested on one byte with And; a byte of &amp;H60 gives a nonzero result for both
    ''' tests.
    ''' </summary>
    Friend Const ZW_NODEINFO_FREQ_LISTENING_MODE_1000ms As Byte = &H40

    ''' <summary>
    ''' Primary is 1 and secondary is 2, distinct single bits, so one And test never matches both.
    ''' </summary>
    Friend Const CONTROLLER_PRIMARY = &H1
    Friend Const CONTROLLER_SECONDARY = &H2

    ''' <summary>
    ''' &amp;HFF and &amp;H0 are the same numbers as BASIC.BASIC_ON and BASIC.BASIC_OFF below, and
    ''' &amp;HFF is also NODE_BROADCAST, so comparing a byte with 255 says nothing about which
    ''' meaning applies; only the field the byte came from decides.
    ''' </summary>
    Friend Const SWITCHED_ON As Byte = &HFF
    Friend Const SWITCHED_OFF As Byte = &H0
    Friend Const NODE_BROADCAST As Byte = 255 ' broadcast address

    ''' <summary>
    ''' 99 is an ordinary level number and differs from SWITCHED_ON (&amp;HFF), so a test for one of
    ''' them never matches the other.
    ''' </summary>
    Friend Const SWITCHED_ON_FULL = 99

    Friend Const INTERFACE_MAIN = 0         'Interface to use when working with a single chip
    ''' <summary>
    ''' &amp;HFE is far above INTERFACE_MAIN (0), so it cannot be mistaken for interface 0 or any
    ''' other low index.
    ''' </summary>
    Friend Const INTERFACE_FIND_BEST = &HFE
    ''' <summary>
    ''' Declared As Long, while the constants around it are Byte or Integer; &amp;H5 has bits 0 and
    ''' 2 set, and it converts to a Byte without overflow because 5 is in range.
    ''' </summary>
    Friend Const DEFAULT_SEND_OPTIONS As Long = &H5  '(ZW_OPTION_ACK | ZW_OPTION_AUTO_ROUTE)
    Friend Const MAX_GROUPS As Integer = 6
    ''' <summary>
    ''' 232 fits in a Byte, as do the Byte node fields of ScenePair and strAssInfo. It also stays
    ''' below NODE_BROADCAST (255), so no node number within this limit equals the broadcast
    ''' address.
    ''' </summary>
    Friend Const MAX_NODES As Integer = 232
    ''' <summary>
    ''' With MAX_GROUPS at 6 and 64 nodes per group, a table sized from these two limits holds at
    ''' most 6 × 64 = 384 node entries.
    ''' </summary>
    Friend Const MAX_NODES_IN_GROUP As Integer = 64


    ''' <summary>
    ''' An Integer count of 200 queued commands; it is not a byte value, so the 0–255 range of the
    ''' Byte enums does not bound it.
    ''' </summary>
    Friend Const MAX_ZWAVE_COMMANDS_TO_QUEUE As Integer = 200

    'TRANSMIT COMPLETE CODE
    Friend Const TRANSMIT_COMPLETE_FAIL As Integer = &H2
    Friend Const TRANSMIT_COMPLETE_NO_ACK As Integer = &H1
    Friend Const TRANSMIT_COMPLETE_OK As Integer = &H0
    ''' <summary>
    ''' TRANSMIT_TIMEOUT takes 3, the next number after the completion codes 0 (OK), 1 (no ack) and
    ''' 2 (fail), so a timeout never collides with a completion result.
    ''' </summary>
    Friend Const TRANSMIT_TIMEOUT As Integer = 3


    '***** Cooper Remote Definitions ***** Begin
    Friend Const COOPER_REMOTE_FORMAT_VERSION = 6
    'Signaling is always formatted as follows
    Friend Const COOPER_REMOTE_SIG_1 As Byte = &HA9
    ''' <summary>
    ''' The two signature constants form the pair that opens a frame. The OLD pair below is a second
    ''' two-byte pair of the same shape, and the two pairs share no byte value, so the first byte
    ''' alone shows which pair is in use.
    ''' </summary>
    Friend Const COOPER_REMOTE_SIG_2 As Byte = &HC5
    Friend Const COOPER_REMOTE_OLD_SIG_1 As Byte = &HA5  'ASCII <RS)
    Friend Const COOPER_REMOTE_OLD_SIG_2 As Byte = &HC7  'ASCII <)
    'Packet Acking always follows this format
    'Ack packets only have the 2sig + Ack + Checksum
    Friend Const COOPER_REMOTE_SYNC As Byte = &H1
    ''' <summary>
    ''' With the layout stated above, an ack packet is four bytes: the two signature bytes, this
    ''' value 2, and the checksum.
    ''' </summary>
    Friend Const COOPER_REMOTE_ACK As Byte = 2
    ''' <summary>
    ''' LOCSTAT (5) and RESET (6) have the same numbers as frame types m05_Location_Thermostat_Query
    ''' and m06_Receiver_Reset in the enum below.
    ''' </summary>
    Friend Const COOPER_REMOTE_LOCSTAT As Byte = 5
    Friend Const COOPER_REMOTE_RESET As Byte = 6


    '***** Cooper Remote Definitions ***** END

    <Serializable()> Friend Enum Cooper_Remote_FrameType
        ''' <summary>
        ''' The frame types have an Integer base and start at 1. A new or zeroed variable therefore
        ''' holds 0, which names no frame type, and ToString on it returns just the digit.
        ''' </summary>
        m01_Device = 1
        m02_Event = 2
        m03_Scene = 3
        m04_Scene_Device = 4
        m05_Location_Thermostat_Query = 5
        m06_Receiver_Reset = 6
        m07_Location_Name = 7
        m08_Thermostat = 8
    End Enum

    ''' <summary>
    ''' A reference type with public fields and no constructor. A new instance has every number at 0
    ''' and SceneCapable False. Storing one instance in two places shares it, so a change made
    ''' through one reference shows through the other.
    ''' </summary>
    <Serializable()> Friend Class Scene_Device_Member
        Public NodeID As Integer
        Public SceneID As Integer
        Public RampRate As Integer
        Public Level As Integer
        Public Delay As Integer
        Public SceneCapable As Boolean
    End Class

    ''' <summary>
    ''' z0_Unknown is 0, the value a fresh field of this type holds, so an unset version reads as
    ''' unknown without explicit initialisation.
    ''' </summary>
    <Serializable()> Friend Enum CooperReplication_VersionEnum
        z0_Unknown = 0
        z_1_1_2_or_Less = 1
        z_1_1_3_or_More = 2
    End Enum

    ''' <summary>
    ''' Values run 0 to 13 with zzz_Undefined last. A fresh variable defaults to 0, which is
    ''' AV_Control_Point, not zzz_Undefined, so the undefined state must be assigned explicitly.
    ''' </summary>
    <Serializable()> Friend Enum GetNodeLevelType
        AV_Control_Point = 0
        Battery = 1
        Door_Lock = 2
        Window_Covering = 3
        Sensor_Multilevel = 4
        Sensor_Binary = 5
        Remote_Switch = 6
        Switch_Multilevel = 7
        Switch_Binary = 8
        Entry_Control = 9
        Thermostat = 10
        Meter = 11
        Meter_Pulse = 12
        zzz_Undefined = 13
    End Enum

    ''' <summary>
    ''' A new value has Level 0 and Result set to eRequestNodeLevel_Result.Undefined (0). Since 0 is
    ''' also a plausible level, check Result before trusting Level.
    ''' </summary>
    <Serializable()> Friend Structure strRequestNodeLevel_Return
        Dim Level As Double
        Dim Result As eRequestNodeLevel_Result
    End Structure

    ''' <summary>
    ''' The values 0, 1 and 2 match the first three members of ZW_SIMPLE_AV_CONTROL_Key, so a value
    ''' converts between the two enums by a cast with no offset.
    ''' </summary>
    <Serializable()> Friend Enum SimpleAVKeyCommands As Byte
        KEY_DOWN = 0
        KEY_UP = 1
        KEY_KEEP_ALIVE = 2
    End Enum

    ''' <summary>
    ''' Auto is 0 and the three speeds are 1 to 3, the same numbering as RF_Speed and
    ''' ZWave_Node_Speed, so a speed code keeps its meaning when cast between them.
    ''' </summary>
    <Serializable()> Friend Enum LWR_Route_Speed As Byte
        LWR_SPEED_AUTO = 0
        LWR_SPEED_9600 = 1
        LWR_SPEED_40K = 2
        LWR_SPEED_100K = 3
    End Enum

    <Serializable()> Friend Enum RF_Speed As Byte
        SPEED_NONE = 0
        SPEED_9600 = 1
        SPEED_40K = 2
        SPEED_100K = 3
        ''' <summary>
        ''' SPEED_MASK keeps the low three bits and drops the rest; for example, &amp;H0B And
        ''' SPEED_MASK = 3, which is SPEED_100K.
        ''' </summary>
        SPEED_MASK = 7
    End Enum


    ''' <summary>
    ''' Byte values 0 to 2. A byte above 2 cast to this type has no name, and ToString returns its
    ''' digits.
    ''' </summary>
    <Serializable()> Friend Enum APPLICATION_BUSY_STATUS As Byte
        Try_again_later = 0
        Try_again_in_Wait_Time_seconds = 1
        Request_queued__executed_later = 2
    End Enum

    ''' <summary>
    ''' Only 1 and 2 are named, so a zeroed variable of this type matches neither member.
    ''' </summary>
    <Serializable()> Friend Enum ZW_APPLICATION_STATUS As Byte
        APPLICATION_BUSY = 1
        APPLICATION_REJECTED_REQUEST = 2
    End Enum

    ' Association Command Class
    ' OUT  ASSOCIATION_SET				&H1
    ' OUT  ASSOCIATION_GET				&H2
    '  IN  ASSOCIATION_REPORT				&H3
    ' OUT  ASSOCIATION_REMOVE				&H4
    ' OUT  ASSOCIATION_GROUPINGS_GET	&H5
    '  IN  ASSOCIATION_GROUPINGS_REPORT	&H6
    ' OUT  ASSOCIATION_SPECIFIC_GROUP_GET = &HB
    '  IN  ASSOCIATION_SPECIFIC_GROUP_REPORT = &HC
    <Serializable()> Friend Enum ZW_ASSOCIATION As Byte
        ''' <summary>
        ''' Command numbers 7 to &amp;HA are unassigned between GROUPINGS_REPORT and
        ''' SPECIFIC_GROUP_GET. A byte in that gap converts to this enum without error but matches
        ''' no member, so a Select Case over it falls through to Case Else.
        ''' </summary>
        ASSOCIATION_SET = 1
        ASSOCIATION_GET = 2
        ASSOCIATION_REPORT = 3
        ASSOCIATION_REMOVE = 4
        ASSOCIATION_GROUPINGS_GET = 5
        ASSOCIATION_GROUPINGS_REPORT = 6
        ASSOCIATION_SPECIFIC_GROUP_GET = &HB
        ASSOCIATION_SPECIFIC_GROUP_REPORT = &HC
    End Enum

    ' Association Group Info Command Class
    <Serializable()> Friend Enum ZW_ASSOCIATION_GRP_INFO As Byte
        ''' <summary>
        ''' Each GET is odd and its REPORT is GET + 1: NAME_GET 1 pairs with NAME_REPORT 2, and
        ''' COMMAND_LIST_GET 5 with COMMAND_LIST_REPORT 6. The members are listed report-first, but
        ''' declaration order has no effect on explicit values.
        ''' </summary>
        ASSOCIATION_GROUP_NAME_REPORT = 2
        ASSOCIATION_GROUP_NAME_GET = 1
        ASSOCIATION_GROUP_INFO_REPORT = 4
        ASSOCIATION_GROUP_INFO_GET = 3
        ASSOCIATION_GROUP_COMMAND_LIST_REPORT = 6
        ASSOCIATION_GROUP_COMMAND_LIST_GET = 5
    End Enum

    <Serializable()> Friend Enum ZW_ASSOCIATION_GRP_INFO_PROFILE_LS As Byte
        ''' <summary>
        ''' Many members share numbers: GENERAL_LIFELINE, CONTROL_KEY01, SENSOR_Air_Temperature and
        ''' NOTIFICATION_Smoke are all 1. A value of this type is meaningful only together with the
        ''' matching ZW_ASSOCIATION_GRP_INFO_PROFILE_MS byte, and ToString or Enum.GetName on a
        ''' shared value may return any of the names that carry it.
        ''' </summary>
        PROFILE_GENERAL_NA = &H0
        PROFILE_GENERAL_LIFELINE = &H1
        ''' <summary>
        ''' The key profiles are numbered by key: CONTROL_KEY07 is 7 and CONTROL_KEY32 is 32.
        ''' </summary>
        PROFILE_CONTROL_KEY01 = 1
        PROFILE_CONTROL_KEY02 = 2
        PROFILE_CONTROL_KEY03 = 3
        PROFILE_CONTROL_KEY04 = 4
        PROFILE_CONTROL_KEY05 = 5
        PROFILE_CONTROL_KEY06 = 6
        PROFILE_CONTROL_KEY07 = 7
        PROFILE_CONTROL_KEY08 = 8
        PROFILE_CONTROL_KEY09 = 9
        PROFILE_CONTROL_KEY10 = 10
        PROFILE_CONTROL_KEY11 = 11
        PROFILE_CONTROL_KEY12 = 12
        PROFILE_CONTROL_KEY13 = 13
        PROFILE_CONTROL_KEY14 = 14
        PROFILE_CONTROL_KEY15 = 15
        PROFILE_CONTROL_KEY16 = 16
        PROFILE_CONTROL_KEY17 = 17
        PROFILE_CONTROL_KEY18 = 18
        PROFILE_CONTROL_KEY19 = 19
        PROFILE_CONTROL_KEY20 = 20
        PROFILE_CONTROL_KEY21 = 21
        PROFILE_CONTROL_KEY22 = 22
        PROFILE_CONTROL_KEY23 = 23
        PROFILE_CONTROL_KEY24 = 24
        PROFILE_CONTROL_KEY25 = 25
        PROFILE_CONTROL_KEY26 = 26
        PROFILE_CONTROL_KEY27 = 27
        PROFILE_CONTROL_KEY28 = 28
        PROFILE_CONTROL_KEY29 = 29
        PROFILE_CONTROL_KEY30 = 30
        PROFILE_CONTROL_KEY31 = 31
        PROFILE_CONTROL_KEY32 = 32
        ''' <summary>
        ''' The sensor profiles reuse the numbers of ZW_Multilevel_Sensor_Type. Air_Temperature is 1
        ''' in both, Smoke_Density is 55 here and &amp;H37 there, and 21 is skipped in both lists,
        ''' so a sensor type maps to its profile member by value.
        ''' </summary>
        PROFILE_SENSOR_Air_Temperature = 1
        PROFILE_SENSOR_General_Purpose = 2
        PROFILE_SENSOR_Luminance = 3
        PROFILE_SENSOR_Power = 4
        PROFILE_SENSOR_Relative_Humidity = 5
        PROFILE_SENSOR_Velocity = 6
        PROFILE_SENSOR_Direction = 7
        PROFILE_SENSOR_Atmospheric_Pressure = 8
        PROFILE_SENSOR_Barometric_Pressure = 9
        PROFILE_SENSOR_Solar_Radiation = 10
        PROFILE_SENSOR_Dew_Point = 11
        PROFILE_SENSOR_Rain_Rate = 12
        PROFILE_SENSOR_Tide_Level = 13
        PROFILE_SENSOR_Weight = 14
        PROFILE_SENSOR_Voltage = 15
        PROFILE_SENSOR_Current = 16
        PROFILE_SENSOR_CO2_Level = 17
        PROFILE_SENSOR_Air_Flow = 18
        PROFILE_SENSOR_Tank_Capacity = 19
        PROFILE_SENSOR_Distance = 20
        PROFILE_SENSOR_Rotation = 22
        PROFILE_SENSOR_Water_Temperature = 23
        PROFILE_SENSOR_Soil_Temperature = 24
        PROFILE_SENSOR_Seismic_Intensity = 25
        PROFILE_SENSOR_Seismic_Magnitude = 26
        PROFILE_SENSOR_Ultraviolet = 27
        PROFILE_SENSOR_Electrical_Resistivity = 28
        PROFILE_SENSOR_Electrical_Conductivity = 29
        PROFILE_SENSOR_Loudness = 30
        PROFILE_SENSOR_Moisture = 31
        PROFILE_SENSOR_Frequency = 32
        PROFILE_SENSOR_Time = 33
        PROFILE_SENSOR_Target_Temperature = 34
        PROFILE_SENSOR_Particulate_Matter_2_5 = 35
        PROFILE_SENSOR_Formaldehyde_CH2O_Level = 36
        PROFILE_SENSOR_Radon_Concentration = 37
        PROFILE_SENSOR_Methane_Density_CH4 = 38
        PROFILE_SENSOR_Volatile_Organic_Compound = 39
        PROFILE_SENSOR_Carbon_Monoxide_CO_Level = 40
        PROFILE_SENSOR_Soil_Humidity = 41
        PROFILE_SENSOR_Soil_Reactivity = 42
        PROFILE_SENSOR_Soil_Salinity = 43
        PROFILE_SENSOR_Heart_Rate = 44
        PROFILE_SENSOR_Blood_Pressure = 45
        PROFILE_SENSOR_Muscle_Mass = 46
        PROFILE_SENSOR_Fat_Mass = 47
        PROFILE_SENSOR_Bone_Mass = 48
        PROFILE_SENSOR_Total_Body_Water = 49
        PROFILE_SENSOR_Basic_Metabolic_Rate = 50
        PROFILE_SENSOR_Body_Mass_Index = 51
        PROFILE_SENSOR_Acceleration_X_Axis = 52
        PROFILE_SENSOR_Acceleration_Y_Axis = 53
        PROFILE_SENSOR_Acceleration_Z_Axis = 54
        PROFILE_SENSOR_Smoke_Density = 55
        ''' <summary>
        ''' Notification profiles 0 to 13 match ZW_NOTIFICATION_TYPE from Reserved to Home_Health,
        ''' and First at 255 matches ZW_NOTIFICATION_TYPE.First.
        ''' </summary>
        PROFILE_NOTIFICATION_Reserved = 0
        PROFILE_NOTIFICATION_Smoke = 1
        PROFILE_NOTIFICATION_CO = 2
        PROFILE_NOTIFICATION_CO2 = 3
        PROFILE_NOTIFICATION_Heat = 4
        PROFILE_NOTIFICATION_Water = 5
        PROFILE_NOTIFICATION_Access_Control = 6
        PROFILE_NOTIFICATION_Home_Security = 7
        PROFILE_NOTIFICATION_Power_Management = 8
        PROFILE_NOTIFICATION_System = 9
        PROFILE_NOTIFICATION_Emergency = 10
        PROFILE_NOTIFICATION_Clock = 11
        PROFILE_NOTIFICATION_Appliance = 12
        PROFILE_NOTIFICATION_Home_Health = 13
        PROFILE_NOTIFICATION_First = 255
    End Enum

    <Serializable()> Friend Enum ZW_ASSOCIATION_GRP_INFO_PROFILE_MS As Byte
        ''' <summary>
        ''' These are the category values for the other profile byte. Joined most significant byte
        ''' first with a ZW_ASSOCIATION_GRP_INFO_PROFILE_LS member, AGI_PROFILE_SENSOR (&amp;H31)
        ''' and PROFILE_SENSOR_Air_Temperature (1) give &amp;H3101, and AGI_PROFILE_GENERAL (0) with
        ''' PROFILE_GENERAL_LIFELINE (1) gives &amp;H0001.
        ''' </summary>
        AGI_PROFILE_GENERAL = &H0
        AGI_PROFILE_CONTROL = &H20
        AGI_PROFILE_SENSOR = &H31
        AGI_PROFILE_NOTIFICATION = &H71
    End Enum

    ''' <summary>
    ''' A fresh value has Success False, GroupID and MaxNodes 0, and NodeList Nothing, so test
    ''' NodeList for Nothing before reading its length. Copying the structure copies only the array
    ''' reference, so both copies share one node list.
    ''' </summary>
    <Serializable()> Friend Structure Get_Associations_Return
        Dim Success As Boolean
        Dim GroupID As Byte
        Dim MaxNodes As Byte
        Dim NodeList() As Class_NoObfuscation.AssNodeEnd
    End Structure

    <Serializable()> Friend Structure strAssInfo_Placeholder_Unused
    End Structure

    ' Barrier Operator Command Class
    '  OUT         BARRIER_OPERATOR_SET				                0x01
    '  OUT         BARRIER_OPERATOR_GET				                0x02
    '  IN          BARRIER_OPERATOR_REPORT			                0x03
    ' OUT          BARRIER_OPERATOR_SIGNAL_SUPPORTED_GET			0x04
    '  IN          BARRIER_OPERATOR_SIGNAL_SUPPORTED_REPORT	        0x05
    ' OUT          BARRIER_OPERATOR_SIGNAL_SET    			        0x06
    ' OUT          BARRIER_OPERATOR_SIGNAL_GET				            0x07
    '  IN          BARRIER_OPERATOR_SIGNAL_REPORT			            0x08
    <Serializable()> Friend Enum ZW_BARRIER_OPERATOR As Byte
        ''' <summary>
        ''' The SIGNAL commands 4 to 8 follow the SET/GET/REPORT triple at 1 to 3; any byte outside
        ''' 1 to 8 has no name here.
        ''' </summary>
        BARRIER_OPERATOR_SET = &H1
        BARRIER_OPERATOR_GET = &H2
        BARRIER_OPERATOR_REPORT = &H3
        BARRIER_OPERATOR_SIGNAL_SUPPORTED_GET = &H4
        BARRIER_OPERATOR_SIGNAL_SUPPORTED_REPORT = &H5
        BARRIER_OPERATOR_SIGNAL_SET = &H6
        BARRIER_OPERATOR_SIGNAL_GET = &H7
        BARRIER_OPERATOR_SIGNAL_REPORT = &H8
    End Enum

    <Serializable()> Friend Enum BARRIER_OPERATOR_SUBSYSTEM_STATE As Byte 'ZW_BARRIER_OPERATOR
        ''' <summary>
        ''' Only the two extremes are named, 0 for off and &amp;HFF for on, so the values 1 to 254
        ''' have no member.
        ''' </summary>
        Subsystem_Off = &H0
        Subsystem_On = &HFF
    End Enum

    <Serializable()> Friend Enum BARRIER_OPERATOR_STATE As Byte 'ZW_BARRIER_OPERATOR
        ''' <summary>
        ''' 0 is closed, 1 to 99 name stop positions by their own number, and &amp;HFC to &amp;HFF
        ''' name the moving and end states. The values 100 to 251 have no member, so such a byte
        ''' converts but ToString yields only its digits.
        ''' </summary>
        Closed = &H0
        Stopped_At_Position_01 = 1
        Stopped_At_Position_02 = 2
        Stopped_At_Position_03 = 3
        Stopped_At_Position_04 = 4
        Stopped_At_Position_05 = 5
        Stopped_At_Position_06 = 6
        Stopped_At_Position_07 = 7
        Stopped_At_Position_08 = 8
        Stopped_At_Position_09 = 9
        Stopped_At_Position_10 = 10
        Stopped_At_Position_11 = 11
        Stopped_At_Position_12 = 12
        Stopped_At_Position_13 = 13
        Stopped_At_Position_14 = 14
        Stopped_At_Position_15 = 15
        Stopped_At_Position_16 = 16
        Stopped_At_Position_17 = 17
        Stopped_At_Position_18 = 18
        Stopped_At_Position_19 = 19
        Stopped_At_Position_20 = 20
        Stopped_At_Position_21 = 21
        Stopped_At_Position_22 = 22
        Stopped_At_Position_23 = 23
        Stopped_At_Position_24 = 24
        Stopped_At_Position_25 = 25
        Stopped_At_Position_26 = 26
        Stopped_At_Position_27 = 27
        Stopped_At_Position_28 = 28
        Stopped_At_Position_29 = 29
        Stopped_At_Position_30 = 30
        Stopped_At_Position_31 = 31
        Stopped_At_Position_32 = 32
        Stopped_At_Position_33 = 33
        Stopped_At_Position_34 = 34
        Stopped_At_Position_35 = 35
        Stopped_At_Position_36 = 36
        Stopped_At_Position_37 = 37
        Stopped_At_Position_38 = 38
        Stopped_At_Position_39 = 39
        Stopped_At_Position_40 = 40
        Stopped_At_Position_41 = 41
        Stopped_At_Position_42 = 42
        Stopped_At_Position_43 = 43
        Stopped_At_Position_44 = 44
        Stopped_At_Position_45 = 45
        Stopped_At_Position_46 = 46
        Stopped_At_Position_47 = 47
        Stopped_At_Position_48 = 48
        Stopped_At_Position_49 = 49
        Stopped_At_Position_50 = 50
        Stopped_At_Position_51 = 51
        Stopped_At_Position_52 = 52
        Stopped_At_Position_53 = 53
        Stopped_At_Position_54 = 54
        Stopped_At_Position_55 = 55
        Stopped_At_Position_56 = 56
        Stopped_At_Position_57 = 57
        Stopped_At_Position_58 = 58
        Stopped_At_Position_59 = 59
        Stopped_At_Position_60 = 60
        Stopped_At_Position_61 = 61
        Stopped_At_Position_62 = 62
        Stopped_At_Position_63 = 63
        Stopped_At_Position_64 = 64
        Stopped_At_Position_65 = 65
        Stopped_At_Position_66 = 66
        Stopped_At_Position_67 = 67
        Stopped_At_Position_68 = 68
        Stopped_At_Position_69 = 69
        Stopped_At_Position_70 = 70
        Stopped_At_Position_71 = 71
        Stopped_At_Position_72 = 72
        Stopped_At_Position_73 = 73
        Stopped_At_Position_74 = 74
        Stopped_At_Position_75 = 75
        Stopped_At_Position_76 = 76
        Stopped_At_Position_77 = 77
        Stopped_At_Position_78 = 78
        Stopped_At_Position_79 = 79
        Stopped_At_Position_80 = 80
        Stopped_At_Position_81 = 81
        Stopped_At_Position_82 = 82
        Stopped_At_Position_83 = 83
        Stopped_At_Position_84 = 84
        Stopped_At_Position_85 = 85
        Stopped_At_Position_86 = 86
        Stopped_At_Position_87 = 87
        Stopped_At_Position_88 = 88
        Stopped_At_Position_89 = 89
        Stopped_At_Position_90 = 90
        Stopped_At_Position_91 = 91
        Stopped_At_Position_92 = 92
        Stopped_At_Position_93 = 93
        Stopped_At_Position_94 = 94
        Stopped_At_Position_95 = 95
        Stopped_At_Position_96 = 96
        Stopped_At_Position_97 = 97
        Stopped_At_Position_98 = 98
        Stopped_At_Position_99 = 99
        ''' <summary>
        ''' The four movement and end states take the top four byte values, 252 to 255, clear of the
        ''' 0–99 position range.
        ''' </summary>
        Closing = &HFC '252
        Stopped = &HFD '253
        Opening = &HFE '254
        Open = &HFF '255
    End Enum

    <Serializable()> Friend Enum BARRIER_OPERATOR_SUBSYSTEM_TYPE As Byte 'ZW_BARRIER_OPERATOR
        ''' <summary>
        ''' Zero means no subsystem type; the real types start at 1.
        ''' </summary>
        NOT_SUPPORTED = &H0 '0
        Audible_Notification = &H1 '1
        Visual_Notification = &H2 '2
        ''' <summary>
        ''' LAST_VALUE repeats 2, the value of Visual_Notification, so it can bound a loop from 1 to
        ''' LAST_VALUE inclusive. Because two names share 2, ToString on that value may return
        ''' either.
        ''' </summary>
        LAST_VALUE = &H2 '2
    End Enum

    ' Basic Command Class
    <Serializable()> Friend Enum ZW_BASIC As Byte
        ''' <summary>
        ''' Listed as GET, REPORT, SET but numbered SET 1, GET 2, REPORT 3, the same triple used by
        ''' many command enums in this module.
        ''' </summary>
        BASIC_GET = &H2
        BASIC_REPORT = &H3
        BASIC_SET = &H1
    End Enum

    ''' <summary>
    ''' Integer-based, unlike ZW_BASIC. BASIC_ON (255) and BASIC_OFF (0) equal SWITCHED_ON and
    ''' SWITCHED_OFF at the top of the module.
    ''' </summary>
    <Serializable()> Friend Enum BASIC
        BASIC_ON = 255
        BASIC_OFF = 0
    End Enum

    ' Basic Window Covering Command Class
    <Serializable()> Friend Enum ZW_BASIC_WINDOW_COVERING As Byte
        ''' <summary>
        ''' START is 1 and STOP is 2 although STOP is declared first; the explicit values, not the
        ''' order, decide.
        ''' </summary>
        BASIC_WINDOW_COVERING_STOP_LEVEL_CHANGE = &H2
        BASIC_WINDOW_COVERING_START_LEVEL_CHANGE = &H1
    End Enum

    ' Battery Command Class
    <Serializable()> Friend Enum ZW_BATTERY As Byte
        ''' <summary>
        ''' GET is 2 and REPORT is 3, and 1 is left unused.
        ''' </summary>
        BATTERY_GET = &H2
        BATTERY_REPORT = &H3
    End Enum

    ' Central Scene Command Class
    <Serializable()> Friend Enum ZW_CENTRAL_SCENE As Byte
        ''' <summary>
        ''' Numbered SUPPORTED_GET 1, SUPPORTED_REPORT 2 and NOTIFICATION 3, though listed
        ''' notification-first.
        ''' </summary>
        CENTRAL_SCENE_NOTIFICATION = &H3
        CENTRAL_SCENE_SUPPORTED_GET = &H1
        CENTRAL_SCENE_SUPPORTED_REPORT = &H2
    End Enum

    <Serializable()> Friend Enum ZW_CENTRAL_SCENE_KEY_Byte_1 As Byte
        ''' <summary>
        ''' Key attributes count from 0: one press is 0, release 1, hold 2, and two to five presses
        ''' are 3 to 6.
        ''' </summary>
        Key_Pressed_1_Time = 0
        Key_Released = 1
        Key_Held_Down = 2
        Key_Pressed_2_Times = 3
        Key_Pressed_3_Times = 4
        Key_Pressed_4_Times = 5
        Key_Pressed_5_Times = 6
    End Enum

    <Serializable()> Friend Enum ZW_CENTRAL_SCENE_KEY_Byte_1_MASK As Byte
        ''' <summary>
        ''' Each mask bit is 1 shifted left by the attribute number in ZW_CENTRAL_SCENE_KEY_Byte_1.
        ''' Key_Held_Down is 2 there and &amp;H4 (1 &lt;&lt; 2) here; Key_Pressed_5_Times is 6 there
        ''' and &amp;H40 here. A supported-attributes byte of &amp;H07 therefore means one press,
        ''' release and hold, and bit 7 is reserved.
        ''' </summary>
        Key_Pressed_1_Time = &H1
        Key_Released = &H2
        Key_Held_Down = &H4
        Key_Pressed_2_Times = &H8
        Key_Pressed_3_Times = &H10
        Key_Pressed_4_Times = &H20
        Key_Pressed_5_Times = &H40
        Reserved_b7 = &H80
    End Enum

    ' Chimney Fan Command Class
    <Serializable()> Friend Enum CHIMNEY_FAN_MODE_REPORT_MODE As Byte
        ''' <summary>
        ''' ON_ and Stop_ in the chimney fan enums carry a trailing underscore because On and Stop
        ''' are Visual Basic keywords. The four mode enums share 0 and 1, so values cast freely
        ''' between them.
        ''' </summary>
        Off = 0
        ON_ = 1
    End Enum

    <Serializable()> Friend Enum CHIMNEY_FAN_MODE_SET_MODE As Byte
        Off = 0
        ON_ = 1
    End Enum

    <Serializable()> Friend Enum CHIMNEY_FAN_SETUP_REPORT_MODE As Byte
        Off = 0
        ON_ = 1
    End Enum

    <Serializable()> Friend Enum CHIMNEY_FAN_SETUP_SET_MODE As Byte
        Off = 0
        ON_ = 1
    End Enum

    ''' <summary>
    ''' This STATE_REPORT enum and the STATUS_REPORT enum below hold identical values 0 to 10, so
    ''' one can be cast to the other without change.
    ''' </summary>
    <Serializable()> Friend Enum CHIMNEY_FAN_STATE_REPORT_STATE As Byte
        Off = 0
        Boost = 1
        Exhaust = 2
        Reload = 3
        Venting = 4
        Stop_ = 5
        Venting_EX = 6
        Service = 7
        Sensor_Failure = 8
        Chimney_Fire = 9
        External_alarm = 10
    End Enum

    <Serializable()> Friend Enum CHIMNEY_FAN_STATUS_REPORT_STATE As Byte
        Off = 0
        Boost = 1
        Exhaust = 2
        Reload = 3
        Venting = 4
        Stop_ = 5
        Venting_EX = 6
        Service = 7
        Sensor_Failure = 8
        Chimney_Fire = 9
        External_alarm = 10
    End Enum

    ' Climate Control Schedule Command Class
    '  OUT          SCHEDULE_SET			        &H1
    '  OUT          SCHEDULE_GET			        &H2
    '   IN          SCHEDULE_REPORT		        &H3
    '  OUT          SCHEDULE_CHANGED_GET		    &H4
    '   IN          SCHEDULE_CHANGED_REPORT	    &H5
    '  OUT          SCHEDULE_OVERRIDE_SET			&H6
    '  OUT          SCHEDULE_OVERRIDE_GET			&H7
    '   IN          SCHEDULE_OVERRIDE_REPORT		&H8
    <Serializable()> Friend Enum ZW_CLIMATE_CONTROL_SCHEDULE As Byte
        ''' <summary>
        ''' The eight commands run 1 to 8 without gaps: the schedule SET/GET/REPORT at 1 to 3,
        ''' CHANGED_GET and CHANGED_REPORT at 4 and 5, and the override SET/GET/REPORT at 6 to 8.
        ''' </summary>
        SCHEDULE_SET = &H1
        SCHEDULE_GET = &H2
        SCHEDULE_REPORT = &H3
        SCHEDULE_CHANGED_GET = &H4
        SCHEDULE_CHANGED_REPORT = &H5
        SCHEDULE_OVERRIDE_SET = &H6
        SCHEDULE_OVERRIDE_GET = &H7
        SCHEDULE_OVERRIDE_REPORT = &H8
    End Enum

    <Serializable()> Friend Enum ZW_CLIMATE_CONTROL_SCHEDULE_Type As Byte
        ''' <summary>
        ''' The values 0 to 3 fit in two bits, and Reserved (3) takes the last combination.
        ''' </summary>
        No_Setback = 0
        Temp_Setback = 1
        Perm_Setback = 2
        Reserved = 3
    End Enum

    <Serializable()> Friend Structure ZW_CLIMATE_CONTROL_SCHEDULE_SETBACK_REPORT
        ''' <summary>
        ''' A fresh value has Setback Nothing, SetbackValue 0 and ValidReport False, so check
        ''' ValidReport before reading the other fields.
        ''' </summary>
        Dim SBType As ZW_CLIMATE_CONTROL_SCHEDULE_Type
        Dim Setback As String
        ''' <summary>
        ''' SByte holds -128 to 127. That range covers the codes 121 to 127 of
        ''' THERMOSTAT_SETBACK_REPORT_SETBACK_STATE as well as negative amounts.
        ''' </summary>
        Dim SetbackValue As SByte ' code or number
        Dim ValidReport As Boolean
    End Structure

    <Serializable()> Friend Enum CLIMATE_CONTROL_SCHEDULE_OVERRIDE_SET_Type As Byte
        ''' <summary>
        ''' The three override enums share the numbers 0 to 3, so a state taken from a report can be
        ''' cast to a set value unchanged.
        ''' </summary>
        No_Override = 0
        Temporary_Override = 1
        Permanent_Override = 2
        Reserved = 3
    End Enum

    <Serializable()> Friend Enum SCHEDULE_OVERRIDE_REPORT_OVERRIDE_STATE As Byte
        No_override = 0
        Temporary_override = 1
        Permanent_override = 2
        Reserved = 3
    End Enum

    <Serializable()> Friend Enum SCHEDULE_OVERRIDE_SET_OVERRIDE_STATE As Byte
        No_override = 0
        Temporary_override = 1
        Permanent_override = 2
        Reserved = 3
    End Enum

    ' Clock Command Class
    <Serializable()> Friend Enum ZW_CLOCK As Byte
        ''' <summary>
        ''' The clock command numbers start at 4: SET 4, GET 5, REPORT 6.
        ''' </summary>
        CLOCK_GET = &H5
        CLOCK_REPORT = &H6
        CLOCK_SET = &H4
    End Enum

    <Serializable()> Friend Enum ZW_CLOCK_Days As Byte
        ''' <summary>
        ''' Monday is 1 and Sunday 7 here, while the weekday enum near the end of the module counts
        ''' Monday from 0, so a weekday moved between the two shifts by one. &amp;HFF marks an
        ''' error, and 0 stands apart from the weekdays.
        ''' </summary>
        Clock_24HR = &H0
        Monday = &H1
        Tuesday = &H2
        Wednesday = &H3
        Thursday = &H4
        Friday = &H5
        Saturday = &H6
        Sunday = &H7
        Clock_Error = &HFF
    End Enum

    ' Color Control Command Class
    <Serializable()> Friend Enum ZW_COLOR_CONTROL As Byte
        ''' <summary>
        ''' Seven commands, numbered 1 to 7 in declared order.
        ''' </summary>
        COLOR_CONTROL_CAPABILITY_GET = 1
        COLOR_CONTROL_CAPABILITY_REPORT = 2
        COLOR_CONTROL_STATE_GET = 3
        COLOR_CONTROL_STATE_REPORT = 4
        COLOR_CONTROL_STATE_SET = 5
        COLOR_CONTROL_START_CAPABILITY_LEVEL_CHANGE = 6
        COLOR_CONTROL_STOP_STATE_CHANGE = 7
    End Enum

    ''' <summary>
    ''' Public, unlike the Friend enums around it, so it is visible outside the assembly. Component
    ''' ids run 0 to 8 and White_1 takes &amp;HFF, leaving 9 to 254 unnamed.
    ''' </summary>
    <Serializable()> Public Enum COLOR_CONTROL_CAPABILITY_ID As Byte
        Warm_White = 0
        Cold_White = 1
        Red = 2
        Green = 3
        Blue = 4
        Amber = 5
        Cyan = 6
        Purple = 7
        Indexed = 8
        White_1 = &HFF
    End Enum

    ' Configuration Command Class
    <Serializable()> Friend Enum ZW_CONFIGURATION As Byte
        ''' <summary>
        ''' BULK_SET is 7 and BULK_GET is 8, though declared in the reverse order; 1 to 3 are
        ''' unused.
        ''' </summary>
        CONFIGURATION_SET = 4
        CONFIGURATION_GET = 5
        CONFIGURATION_REPORT = 6
        CONFIGURATION_BULK_GET = 8
        CONFIGURATION_BULK_SET = 7
        CONFIGURATION_BULK_REPORT = 9
    End Enum

    <Serializable()> Friend Enum ZW_Char_Presentation
        ''' <summary>
        ''' An Integer enum numbering three character encodings 0 to 2; a zeroed value reads as
        ''' ASCII.
        ''' </summary>
        ASCII = 0
        ExtASCII = 1
        UTF16 = 2
    End Enum

    ' Device Reset Locally Command Class
    <Serializable()> Friend Enum ZW_DEVICE_RESET_LOCALLY As Byte
        DEVICE_RESET_LOCALLY_NOTIFICATION = &H1
    End Enum

    ' Door Lock Command Class
    ' OUT          DOOR_LOCK_OPERATION_SET			           &H1
    ' OUT          DOOR_LOCK_OPERATION_GET			           &H2
    '  IN          DOOR_LOCK_OPERATION_REPORT		           &H3
    ' OUT DOOR_LOCK_CONFIGURATION_SET = &H4
    ' OUT DOOR_LOCK_CONFIGURATION_GET = &H5
    '  IN DOOR_LOCK_CONFIGURATION_REPORT = &H6
    <Serializable()> Friend Enum ZW_DOOR_LOCK As Byte
        ''' <summary>
        ''' OPERATION and CONFIGURATION each form a SET/GET/REPORT triple, at 1 to 3 and 4 to 6.
        ''' </summary>
        DOOR_LOCK_OPERATION_SET = &H1
        DOOR_LOCK_OPERATION_GET = &H2
        DOOR_LOCK_OPERATION_REPORT = &H3
        DOOR_LOCK_CONFIGURATION_SET = &H4
        DOOR_LOCK_CONFIGURATION_GET = &H5
        DOOR_LOCK_CONFIGURATION_REPORT = &H6
    End Enum

    <Serializable()> Friend Enum DOOR_LOCK_CONFIGURATION_REPORT_OPERATION_TYPE As Byte 'ZW_DOOR_LOCK
        ''' <summary>
        ''' Both operation-type enums hold the same 0 and 1, so a reported type can be cast to a set
        ''' value.
        ''' </summary>
        Constant_operation = &H0
        Timed_operation = &H1
    End Enum

    <Serializable()> Friend Enum DOOR_LOCK_CONFIGURATION_SET_OPERATION_TYPE As Byte 'ZW_DOOR_LOCK
        Constant_operation = &H0
        Timed_operation = &H1
    End Enum

    <Serializable()> Friend Enum DOOR_LOCK_OPERATION_REPORT_DOOR_LOCK_MODE As Byte 'ZW_DOOR_LOCK
        ''' <summary>
        ''' The values 0 to 5 come in pairs. Each even number is an unsecured mode without a
        ''' timeout, and the next odd number is the same mode with one, so for 0 to 5, value And 1 =
        ''' 1 marks the timeout variant (3 is inside handles with timeout). Door_Secured is 6.
        ''' </summary>
        Door_Unsecured = &H0
        Door_Unsecured_with_timeout = &H1
        Door_Unsecured_for_inside_Door_Handles = &H2
        Door_Unsecured_for_inside_Door_Handles_with_timeout = &H3
        Door_Unsecured_for_outside_Door_Handles = &H4
        Door_Unsecured_for_outside_Door_Handles_with_timeout = &H5
        Door_Secured = &H6
    End Enum

    <Serializable()> Friend Enum DOOR_LOCK_OPERATION_SET_DOOR_LOCK_MODE As Byte 'ZW_DOOR_LOCK
        ''' <summary>
        ''' Same numbering as the report enum above, so a reported mode can be sent back by a cast.
        ''' </summary>
        Door_Unsecured = &H0
        Door_Unsecured_with_timeout = &H1
        Door_Unsecured_for_inside_Door_Handles = &H2
        Door_Unsecured_for_inside_Door_Handles_with_timeout = &H3
        Door_Unsecured_for_outside_Door_Handles = &H4
        Door_Unsecured_for_outside_Door_Handles_with_timeout = &H5
        Door_Secured = &H6
    End Enum

    ' Door Lock Logging Command Class
    <Serializable()> Friend Enum ZW_DOOR_LOCK_LOGGING As Byte
        ''' <summary>
        ''' Two GET/REPORT pairs: 1 and 2 for supported records, 3 and 4 for a single record.
        ''' </summary>
        RECORDS_SUPPORTED_GET = &H1
        RECORDS_SUPPORTED_REPORT = &H2
        RECORD_GET = &H3
        RECORD_REPORT = &H4
    End Enum

    <Serializable()> Friend Enum ZW_DOOR_LOCK_LOGGING_EVENT As Byte   ' These are logged event values
        ''' <summary>
        ''' Event numbers run 1 to 31 with no gaps. The members for 19 and 20 are declared right
        ''' after 8 and 9 but keep their own explicit values, so declaration order does not follow
        ''' the numbers.
        ''' </summary>
        LOCK_Keypad_Access_Verified = 1
        UNLOCK_Keypad_Access_Verified = 2
        LOCK_Keypad_Lock_Button = 3
        UNLOCK_Keypad_Unlock_Button = 4
        LOCK_Keypad_Access_Code_Unscheduled = 5
        UNLOCK_Keypad_Access_Code_Unscheduled = 6
        Illegal_Access_Code_Keypad_Entered = 7
        LOCK_Key_or_Latch_Manual_8 = 8
        UNLOCK_Key_or_Latch_Manual_9 = 9
        LOCK_Key_or_Latch_Manual_19 = 19
        UNLOCK_Key_or_Latch_Manual_20 = 20
        LOCK_Auto = 10
        UNLOCK_Auto = 11
        LOCK_ZWave_Access_Verified = 12
        UNLOCK_ZWave_Access_Verified = 13
        LOCK_ZWave_No_Code = 14
        UNLOCK_ZWave_No_Code = 15
        LOCK_ZWave_Access_Code_Unscheduled = 16
        UNLOCK_ZWave_Access_Code_Unscheduled = 17
        Illegal_Access_Code_ZWave = 18
        Lock_Secured = 21
        Lock_Unsecured = 22
        User_Code_Added = 23
        User_Code_Deleted = 24
        User_Code_All_Deleted = 25
        User_Code_Master_Changed = 26
        User_Code_Changed = 27
        Lock_Reset = 28
        Configuration_Changed = 29
        Low_Battery_30 = 30
        New_Battery_Installed = 31
    End Enum

    ' Lock Command Class
    <Serializable()> Friend Enum ZW_LOCK As Byte
        ''' <summary>
        ''' SET 1, GET 2, REPORT 3, the same triple as ZW_BASIC.
        ''' </summary>
        LOCK_GET = &H2
        LOCK_SET = &H1
        LOCK_REPORT = &H3
    End Enum

    ' Energy Production Command Class
    '  OUT  ENERGY_PRODUCTION_GET 	        0x02
    <Serializable()> Friend Enum ENERGY_PRODUCTION_GET_PARAMETER_NUMBER As Byte 'ZW_ENERGY_PRODUCTION
        ''' <summary>
        ''' The GET and REPORT parameter enums share 0 to 3, so a requested parameter number can be
        ''' compared with a reported one after a cast.
        ''' </summary>
        Instant_energy_production = &H0
        Total_energy_production = &H1
        Energy_production_today = &H2
        Total_production_time = &H3
    End Enum

    '  IN   ENERGY_PRODUCTION_REPORT		0x03
    <Serializable()> Friend Enum ENERGY_PRODUCTION_REPORT_PARAMETER_NUMBER As Byte 'ZW_ENERGY_PRODUCTION
        Instant_energy_production = &H0
        Total_energy_production = &H1
        Energy_production_today = &H2
        Total_production_time = &H3
    End Enum

    ' Firmware Update MD Command Class
    '     FIRMWARE_MD_GET					0x01
    '     FIRMWARE_MD_REPORT				0x02
    ' OUT FIRMWARE_UPDATE_MD_REQUEST_GET	0x03
    '  IN FIRMWARE_UPDATE_MD_REQUEST_REPORT	0x04
    '  IN FIRMWARE_UPDATE_MD_GET					0x05
    ' OUT FIRMWARE_UPDATE_MD_REPORT		0x06
    '  IN FIRMWARE_UPDATE_MD_STATUS_REPORT		0x07
    <Serializable()> Friend Enum ZW_FIRMWARE_UPDATE_MD As Byte
        ''' <summary>
        ''' Seven consecutive commands, 1 to 7.
        ''' </summary>
        FIRMWARE_MD_GET = &H1
        FIRMWARE_MD_REPORT = &H2
        FIRMWARE_UPDATE_MD_REQUEST_GET = &H3
        FIRMWARE_UPDATE_MD_REQUEST_REPORT = &H4
        FIRMWARE_UPDATE_MD_GET = &H5
        FIRMWARE_UPDATE_MD_REPORT = &H6
        FIRMWARE_UPDATE_MD_STATUS_REPORT = &H7
    End Enum

    <Serializable()> Friend Enum FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS As Byte
        ''' <summary>
        ''' Besides the three status values 0, 1 and &amp;HFF, two further members take &amp;HAA and
        ''' &amp;HBB. &amp;HBB is the same number as Uninitialized in the status-report enum below,
        ''' so both enums use one value for a status not yet set.
        ''' </summary>
        Invalid_combination = &H0 '0
        Requires_authentication = &H1 '1
        Valid_combination = &HFF '255
        BAD_ERROR = &HAA '170
        Uninitialized = &HBB '187
    End Enum

    <Serializable()> Friend Enum FIRMWARE_UPDATE_MD_STATUS_REPORT_STATUS As Byte
        ''' <summary>
        ''' 0 and 1 report failures and 253 to 255 report successful endings. The two members at the
        ''' end repeat 0 and 1 under other names, so ToString on 0 or 1 may return either name.
        ''' </summary>
        Unable_to_recieve_no_checksum = 0
        Unable_to_recieve = 1
        Image_stored_ok_restart_required = 254
        Image_stored_ok_device_restarting = 255
        DoneUpdatingVersion = 253
        Uninitialized = &HBB '187
        Unable_to_receive_checksum_error = Unable_to_recieve_no_checksum
        Unable_to_receive = Unable_to_recieve
    End Enum

    ' HRV Status Command Class
    <Serializable()> Friend Enum HRV_STATUS_GET_STATUS_PARAMETER As Byte
        ''' <summary>
        ''' The GET and REPORT parameter enums hold the same values 0 to 6.
        ''' </summary>
        Outdoor_Air_temperature = 0
        Supply_Air_temperature = 1
        Exhaust_Air_temperature = 2
        Discharge_Air_temperature = 3
        Room_temperature = 4
        Relative_Humidity_in_room = 5
        Remaining_filter_life = 6
    End Enum

    <Serializable()> Friend Enum HRV_STATUS_REPORT_STATUS_PARAMETER As Byte
        Outdoor_Air_temperature = 0
        Supply_Air_temperature = 1
        Exhaust_Air_temperature = 2
        Discharge_Air_temperature = 3
        Room_temperature = 4
        Relative_Humidity_in_room = 5
        Remaining_filter_life = 6
    End Enum

    ' Irrigation Command Class
    '  OUT  IRRIGATION_SYSTEM_INFO_GET          0x01
    '  IN   IRRIGATION_SYSTEM_INFO_REPORT      0x02
    '  OUT  IRRIGATION_SYSTEM_STATUS_GET       0x03
    '  IN   IRRIGATION_SYSTEM_STATUS_REPORT    0x04
    '  OUT  IRRIGATION_SYSTEM_CONFIG_SET       0x05
    '  OUT  IRRIGATION_SYSTEM_CONFIG_GET       0x06
    '  IN   IRRIGATION_SYSTEM_CONFIG_REPORT    0x07
    '  OUT  IRRIGATION_VALVE_INFO_GET          0x08
    '  IN   IRRIGATION_VALVE_INFO_REPORT       0x09
    '  OUT  IRRIGATION_VALVE_CONFIG_SET        0x0A
    '  OUT  IRRIGATION_VALVE_CONFIG_GET        0x0B
    '  IN   IRRIGATION_VALVE_CONFIG_REPORT     0x0C
    '  OUT  IRRIGATION_VALVE_RUN               0x0D
    '  OUT  IRRIGATION_VALVE_TABLE_SET         0x0E
    '  OUT  IRRIGATION_VALVE_TABLE_GET         0x0F
    '  IN   IRRIGATION_VALVE_TABLE_REPORT      0x10
    '  OUT  IRRIGATION_VALVE_TABLE_RUN         0x11
    '  OUT  IRRIGATION_SYSTEM_SHUTOFF          0x12
    <Serializable()> Friend Enum ZW_IRRIGATION
        ''' <summary>
        ''' No As clause, so the base type is Integer. Values run 1 to 18 (&amp;H12) without gaps,
        ''' and a received Byte widens to it without loss.
        ''' </summary>
        IRRIGATION_SYSTEM_INFO_GET = 1
        IRRIGATION_SYSTEM_INFO_REPORT = 2
        IRRIGATION_SYSTEM_STATUS_GET = 3
        IRRIGATION_SYSTEM_STATUS_REPORT = 4
        IRRIGATION_SYSTEM_CONFIG_SET = 5
        IRRIGATION_SYSTEM_CONFIG_GET = 6
        IRRIGATION_SYSTEM_CONFIG_REPORT = 7
        IRRIGATION_VALVE_INFO_GET = 8
        IRRIGATION_VALVE_INFO_REPORT = 9
        IRRIGATION_VALVE_CONFIG_SET = 10
        IRRIGATION_VALVE_CONFIG_GET = 11
        IRRIGATION_VALVE_CONFIG_REPORT = 12
        IRRIGATION_VALVE_RUN = 13
        IRRIGATION_VALVE_TABLE_SET = 14
        IRRIGATION_VALVE_TABLE_GET = 15
        IRRIGATION_VALVE_TABLE_REPORT = 16
        IRRIGATION_VALVE_TABLE_RUN = 17
        IRRIGATION_SYSTEM_SHUTOFF = 18
    End Enum

    ' Manufacturer Specific Command Class (version 2)
    ' OUT  MANUFACTURER_SPECIFIC_GET		0x04
    '  IN  MANUFACTURER_SPECIFIC_REPORT	0x05
    ' OUT  DEVICE_SPECIFIC_GET				0x06
    '  IN  DEVICE_SPECIFIC_REPORT			0x07
    <Serializable()> Friend Enum ZW_MANUFACTURER_SPECIFIC As Byte
        ''' <summary>
        ''' GET/REPORT pairs at 4 and 5 and at 6 and 7; 1 to 3 are unused.
        ''' </summary>
        MANUFACTURER_SPECIFIC_GET = &H4
        MANUFACTURER_SPECIFIC_REPORT = &H5
        DEVICE_SPECIFIC_GET = &H6
        DEVICE_SPECIFIC_REPORT = &H7
    End Enum

    ' Meter Command Class
    ' OUT  METER_GET						        0x01
    '  IN  METER_REPORT						    0x02
    ' OUT  METER_RESET					    0x05
    ' OUT  METER_SUPPORTED_GET			      0x03
    '  IN  METER_SUPPORTED_REPORT			 	0x04
    <Serializable()> Friend Enum ZW_METER As Byte
        ''' <summary>
        ''' RESET is 5, above SUPPORTED_GET (3) and SUPPORTED_REPORT (4), though it is declared
        ''' before them.
        ''' </summary>
        METER_GET = &H1
        METER_REPORT = &H2
        METER_RESET = &H5
        METER_SUPPORTED_GET = &H3
        METER_SUPPORTED_REPORT = &H4
    End Enum

    <Serializable()> Friend Enum METER_REPORT_METER_TYPE As Byte
        ''' <summary>
        ''' The Meter_Type_ names repeat 1 to 3, so each number has two names and ToString may
        ''' return either.
        ''' </summary>
        Electric_meter = 1
        Gas_meter = 2
        Water_meter = 3
        Meter_Type_Electric = Electric_meter
        Meter_Type_Gas = Gas_meter
        Meter_Type_Water = Water_meter
    End Enum

    <Serializable()> Friend Enum ZW_METER_RATES
        ''' <summary>
        ''' UNKNOWN is 0, the default of a fresh variable, so an unset rate reads as UNKNOWN.
        ''' </summary>
        IMPORT_CONSUMED = 1
        EXPORT_PRODUCED = 2
        UNKNOWN = 0
    End Enum

    <Serializable()> Friend Enum ZW_METER_REPORT_SCALE_electric As Byte '(EMETER_KWH + EMETER_KVAH + EMETER_W + EMETER_PULSE + EMETER_PERIOD + EMETER_FREQ + EMETER_POWER_FACTOR + EMETER_KVAR + EMETER_KVARH)
        ''' <summary>
        ''' Scale numbers run 0 to 6, with UNKNOWN at &amp;HF above the named range; the gas and
        ''' water scale enums use the same UNKNOWN value.
        ''' </summary>
        ELECTRIC_kWh = &H0
        ELECTRIC_kVAh = &H1
        ELECTRIC_W = &H2
        ELECTRIC_Pulse = &H3
        ELECTRIC_V = &H4
        ELECTRIC_A = &H5
        ELECTRIC_PF = &H6
        UNKNOWN = &HF
    End Enum

    <Serializable()> Friend Enum ZW_METER_REPORT_SCALE_gas As Byte
        ''' <summary>
        ''' Gas keeps 2 as a reserved scale, so its pulse scale is 3, the same number as the
        ''' electric and water pulse scales.
        ''' </summary>
        GAS_cuM = &H0
        GAS_cuF = &H1
        GAS_Reserved = &H2
        GAS_Pulse = &H3
        UNKNOWN = &HF
    End Enum

    <Serializable()> Friend Enum ZW_METER_REPORT_SCALE_water As Byte
        ''' <summary>
        ''' Water scales run 0 to 3, with US gallons at 2, where gas has its reserved scale.
        ''' </summary>
        WATER_cuM = &H0
        WATER_cuF = &H1
        WATER_USGal = &H2
        WATER_Pulse = &H3
        UNKNOWN = &HF
    End Enum

    <Serializable()> Friend Enum ZW_METER_RESET_SUPPORTED
        ''' <summary>
        ''' UNKNOWN is 9, not 0, so a fresh variable of this type reads NO rather than UNKNOWN; the
        ''' unknown state needs an explicit assignment.
        ''' </summary>
        YES = 1
        NO = 0
        UNKNOWN = 9
    End Enum

    <Serializable()> Friend Enum ZW_METER_SCALE_SUPPORTED_VALUES
        ''' <summary>
        ''' NOT_SUPPORTED is 0, so a fresh variable reads as not supported.
        ''' </summary>
        NOT_SUPPORTED = 0
        ACCUMULATED = 1
        INSTANT = 2
    End Enum

    ' For ZW_METER_SUPPORTED_GET
    <Serializable()> Friend Enum ZW_METER_SUPPORTED_SCALE_electric_bit As Byte '(EMETER_KWH + EMETER_KVAH + EMETER_W + EMETER_PULSE + EMETER_PERIOD + EMETER_FREQ + EMETER_POWER_FACTOR + EMETER_KVAR + EMETER_KVARH)
        ''' <summary>
        ''' Each supported-scale bit is 1 shifted left by the scale number in
        ''' ZW_METER_REPORT_SCALE_electric: W is scale 2 there and &amp;H4 here, and PF is 6 and
        ''' &amp;H40. A mask of &amp;H05 therefore means kWh and W. UNKNOWN is 0 here, meaning no
        ''' bit is set, unlike &amp;HF in the scale enum.
        ''' </summary>
        ELECTRIC_kWh = &H1
        ELECTRIC_kVAh = &H2
        ELECTRIC_W = &H4
        ELECTRIC_Pulse = &H8
        ELECTRIC_V = &H10
        ELECTRIC_A = &H20
        ELECTRIC_PF = &H40
        UNKNOWN = &H0
    End Enum

    <Serializable()> Friend Enum ZW_METER_SUPPORTED_SCALE_gas_bit As Byte
        ''' <summary>
        ''' Same shift rule as the electric bits: GAS_Pulse is scale 3 and bit &amp;H8.
        ''' </summary>
        GAS_cuM = &H1
        GAS_cuF = &H2
        GAS_Reserved = &H4
        GAS_Pulse = &H8
        UNKNOWN = &H0
    End Enum

    <Serializable()> Friend Enum ZW_METER_SUPPORTED_SCALE_water_bit As Byte
        ''' <summary>
        ''' WATER_USGal is scale 2 and bit &amp;H4; UNKNOWN 0 again means no bit is set.
        ''' </summary>
        WATER_cuM = &H1
        WATER_cuF = &H2
        WATER_USGal = &H4
        WATER_Pulse = &H8
        UNKNOWN = &H0
    End Enum

    ' Meter Pulse Command Class
    '  OUT  METER_PULSE_GET					&H4
    '   IN  METER_PULSE_REPORT					&H5
    <Serializable()> Friend Enum ZW_METER_PULSE
        ''' <summary>
        ''' Integer-based, unlike most command enums here; GET is 4 and REPORT is 5.
        ''' </summary>
        METER_PULSE_GET = &H4
        METER_PULSE_REPORT = &H5
    End Enum

    Friend Enum AeonHEM_G1_Bits
        ''' <summary>
        ''' An Integer flag set. Bits 0 to 3 hold the battery and total readings and bits 8 to 13
        ''' the three clamps (W in bits 8 to 10, kWh in 11 to 13); bits 4 to 7 are unused. Flags
        ''' combine with Or: Meter_W_Total Or Meter_W_Clamp_1 = &amp;H104.
        ''' </summary>
        Battery = &H1
        Sensor_W_Total = &H2
        Meter_W_Total = &H4
        Meter_kWh_Total = &H8
        Meter_W_Clamp_1 = &H100
        Meter_W_Clamp_2 = &H200
        Meter_W_Clamp_3 = &H400
        Meter_kWh_Clamp_1 = &H800
        Meter_kWh_Clamp_2 = &H1000
        Meter_kWh_Clamp_3 = &H2000
    End Enum

    Friend Enum AeonHEM_G2_Bits
        ''' <summary>
        ''' This flag set reaches bit 21 (&amp;H200000), past 16 bits, which the default Integer
        ''' base type holds. Clamps take three bits per quantity: W bits 8 to 10, kWh 11 to 13, V 16
        ''' to 18 and A 19 to 21. Clamp n of a quantity is its clamp-1 bit shifted left by n - 1, so
        ''' Meter_A_Clamp_3 is &amp;H80000 &lt;&lt; 2 = &amp;H200000.
        ''' </summary>
        Meter_kWh_Total = &H1
        Meter_W_Total = &H2
        Meter_V_WholeHEM = &H4
        Meter_A_Total = &H8
        Meter_W_Clamp_1 = &H100
        Meter_W_Clamp_2 = &H200
        Meter_W_Clamp_3 = &H400
        Meter_kWh_Clamp_1 = &H800
        Meter_kWh_Clamp_2 = &H1000
        Meter_kWh_Clamp_3 = &H2000
        Meter_V_Clamp_1 = &H10000
        Meter_V_Clamp_2 = &H20000
        Meter_V_Clamp_3 = &H40000
        Meter_A_Clamp_1 = &H80000
        Meter_A_Clamp_2 = &H100000
        Meter_A_Clamp_3 = &H200000
    End Enum

    ' Multi Channel Command Class
    ' OUT  MULTI_INSTANCE_GET					                      &H4
    '  IN  MULTI_INSTANCE_REPORT					                  &H5
    ' OUT  MULTI_INSTANCE_CMD_ENCAP				                  &H6
    '  OUT MULTI_CHANNEL_CMD_ENCAP				                  &HD
    ' OUT  MULTI_CHANNEL_END_POINT_GET				            &H7
    '  IN  MULTI_CHANNEL_END_POINT_REPORT			              &H8
    ' OUT  MULTI_CHANNEL_CAPABILITY_GET			                &H9
    '  IN  MULTI_CHANNEL_CAPABILITY_REPORT			              &HA
    ' OUT  MULTI_CHANNEL_END_POINT_FIND				            &HB
    '  IN  MULTI_CHANNEL_END_POINT_FIND_REPORT			          &HC
    <Serializable()> Friend Enum ZW_MULTI_CHANNEL_ASSOCIATION As Byte
        ''' <summary>
        ''' Six commands, 1 to 6, with the same numbers as the plain association commands SET, GET,
        ''' REPORT, REMOVE, GROUPINGS_GET and GROUPINGS_REPORT in ZW_ASSOCIATION.
        ''' </summary>
        MULTI_CHANNEL_ASSOCIATION_SET = &H1
        MULTI_CHANNEL_ASSOCIATION_GET = &H2
        MULTI_CHANNEL_ASSOCIATION_REPORT = &H3
        MULTI_CHANNEL_ASSOCIATION_REMOVE = &H4
        MULTI_CHANNEL_ASSOCIATION_GROUPINGS_GET = &H5
        MULTI_CHANNEL_ASSOCIATION_GROUPINGS_REPORT = &H6
    End Enum

    ' Multi Command Class
    <Serializable()> Friend Enum ZW_MULTI_CMD As Byte
        ''' <summary>
        ''' The only member is encapsulation, 1.
        ''' </summary>
        MULTI_CMD_ENCAP = &H1
    End Enum

    <Serializable()> Friend Enum ZW_MULTI_CHANNEL As Byte
        ''' <summary>
        ''' 4 and 5 are the instance commands, 7 to &amp;HD the channel commands, and 6 the instance
        ''' encapsulation declared at the end. Every value is explicit, so declaration order has no
        ''' effect.
        ''' </summary>
        MULTI_INSTANCE_GET = &H4
        MULTI_INSTANCE_REPORT = &H5 'V1
        MULTI_CHANNEL_END_POINT_GET = &H7

        ' V1 Alias
        MULTI_CHANNEL_END_POINT_REPORT = &H8
        MULTI_CHANNEL_CAPABILITY_GET = &H9
        MULTI_CHANNEL_CAPABILITY_REPORT = &HA
        MULTI_CHANNEL_END_POINT_FIND = &HB
        MULTI_CHANNEL_END_POINT_FIND_REPORT = &HC
        MULTI_CHANNEL_CMD_ENCAP = &HD
        'V1 Alias
        MULTI_INSTANCE_CMD_ENCAP = &H6
    End Enum

    <Serializable()> Friend Enum Multi_Channel_Status
        ''' <summary>
        ''' Implicit counting from Unknown (0) makes Channel 1 and Instance 2. None is an alias of
        ''' 0, so ToString on 0 may return Unknown or None.
        ''' </summary>
        Unknown = 0
        Channel
        Instance
        None = Unknown
    End Enum

    <Serializable()> Friend Enum NODE_LIST_REPORT_STATUS As Byte
        ''' <summary>
        ''' OK is 0, so a fresh variable reads as OK.
        ''' </summary>
        OK = 0
        Get_node_list = 1
        Update_pending = 2
    End Enum

    ' Notification Command Class
    ' Notification Types
    <Serializable()> Friend Enum ZW_NOTIFICATION_REPORT_FRAME As Byte
        ''' <summary>
        ''' The members rise by one from V1_Alarm_Type (2) to Event_Parm_1 (9) in declared order,
        ''' with Reserved holding 4 between the alarm level and the status. Inserting a field would
        ''' mean renumbering every member after it.
        ''' </summary>
        V1_Alarm_Type = 2
        V1_Alarm_Level = 3
        Reserved = 4
        Notification_Status = 5
        Notification_Type = 6
        Notification_Event = &H7
        Seq_Event_Parm_Length = 8
        Event_Parm_1 = 9
    End Enum

    ' Command Types for Notification CC
    <Serializable()> Friend Enum ZW_NOTIFICATION As Byte 'V2
        ''' <summary>
        ''' EVENT_SUPPORTED_GET and REPORT take 1 and 2; NOTIFICATION_GET, REPORT and SET take 4, 5
        ''' and 6; NOTIFICATION_SUPPORTED takes 7 and 8. The value 3 is unused.
        ''' </summary>
        EVENT_SUPPORTED_REPORT = 2
        EVENT_SUPPORTED_GET = 1
        NOTIFICATION_GET = 4
        NOTIFICATION_REPORT = 5
        NOTIFICATION_SET = 6
        NOTIFICATION_SUPPORTED_GET = 7
        NOTIFICATION_SUPPORTED_REPORT = 8
    End Enum

    <Serializable()> Friend Enum ZW_NOTIFICATION_TYPE As Byte 'Ver3
        ''' <summary>
        ''' Types run 0 to &amp;H13, with First at &amp;HFF. The two long aliases at the end repeat
        ''' 6 and 7, so ToString on those values may return either name.
        ''' </summary>
        Reserved = &H0
        Smoke = &H1
        CO = &H2
        CO2 = &H3
        Heat = &H4
        Water = &H5
        Access_Control = &H6
        Home_Security = &H7
        Power_Management = &H8
        System = &H9
        Emergency = &HA
        Clock = &HB
        Appliance = &HC
        Home_Health = &HD
        Siren = &HE
        Water_Valve = &HF
        Weather_Alarm = &H10
        Irrigation = &H11
        Gas_Alarm = &H12
        Pest_Control = &H13
        First = &HFF
        NOTIFICATION_TYPE_ACCESS_CONTROL = Access_Control
        NOTIFICATION_TYPE_HOME_SECURITY = Home_Security
    End Enum

    <Serializable()> Friend Enum NOTIFICATION_EVENT_SMOKE_ALARM As Byte
        ''' <summary>
        ''' As in every NOTIFICATION_EVENT_ enum in this module, 0 is No_Event and &amp;HFE is the
        ''' unknown event. These two values mean the same across notification types, while 1 and up
        ''' are specific to each type.
        ''' </summary>
        No_Event = &H0
        Smoke_Detected_DATA = &H1
        Smoke_Detected_Unknown_Location = &H2
        Smoke_Alarm_Test = &H3
        Replacement_Required = &H4
        Unknown = &HFE
    End Enum

    <Serializable()> Friend Enum NOTIFICATION_EVENT_CO_ALARM As Byte
        No_Event = &H0
        Carbon_Monoxide_Detected_DATA = &H1
        Carbon_Monoxide_Detected_Unknown_Location = &H2
        Carbon_Monoxide_Test_DATA = &H3
        Replacement_Required = &H4
        Unknown = &HFE
    End Enum

    <Serializable()> Friend Enum NOTIFICATION_EVENT_CO2_ALARM As Byte
        No_Event = &H0
        Carbon_Dioxide_Detected_DATA = &H1
        Carbon_Dioxide_Detected_Unknown_Location = &H2
        Unknown = &HFE
    End Enum

    <Serializable()> Friend Enum NOTIFICATION_EVENT_HEAT_ALARM As Byte
        No_Event = &H0
        Overheat_Detected_DATA = &H1
        Overheat_Detected_Unknown_Location = &H2
        Rapid_Temperature_Rise_DATA = &H3
        Rapid_Temperature_Rise_Unknown_Location = &H4
        Under_Heat_Detected_DATA = &H5
        Under_Heat_Detected_Unknown_Location = &H6
        Unknown = &HFE
    End Enum

    <Serializable()> Friend Enum NOTIFICATION_EVENT_WATER_ALARM As Byte
        No_Event = &H0
        Water_Leak_Detected_DATA = &H1
        Water_Leak_Detected_Unknown_Location = &H2
        Water_Level_Dropped_DATA = &H3
        Water_Level_Dropped_Unknown_Location = &H4
        Replace_Water_Filter = &H5
        Water_Flow_Alarm = &H6
        Water_Pressure_Alarm = &H7
        Unknown = &HFE
    End Enum

    <Serializable()> Friend Enum NOTIFICATION_EVENT_ACCESS_CONTROL As Byte
        No_Event = &H0
        ''' <summary>
        ''' Lock and door events run 1 to &amp;H17 and the barrier events start at &amp;H40, so
        ''' &amp;H18 to &amp;H3F have no names.
        ''' </summary>
        Manual_Lock_Operation_by_Key_Cylinder_or_Thumb_turn = &H1
        Manual_Unlock_Operation_by_Key_Cylinder_or_Thumb_turn = &H2
        RF_Lock_Operation = &H3
        RF_Unlock_Operation = &H4
        Keypad_Lock_Operation_DATA = &H5
        Keypad_Unlock_Operation_DATA = &H6
        Manual_Not_Fully_Locked_Operation = &H7
        RF_Not_Fully_Locked_Operation = &H8
        Auto_Lock_Locked_Operation = &H9
        Auto_Lock_Not_Fully_Locked_Operation = &HA
        Lock_Jammed = &HB
        All_User_Codes_Deleted = &HC
        Single_User_Code_Deleted = &HD
        New_User_Code_Added = &HE
        New_User_Code_Not_Added_due_to_Duplicate_Code = &HF
        Keypad_Temporarily_Disabled = &H10
        Keypad_Busy = &H11
        New_Program_Code_Entered_Unique_Code_for_Lock_Configuration = &H12
        Manually_Entered_User_Access_Code_Exceeds_Code_Limit = &H13
        Unlock_By_RF_with_Invalid_User_Code = &H14
        Locked_By_RF_with_Invalid_User_Code = &H15
        Window_or_Door_Open = &H16
        Window_or_Door_Closed = &H17
        ''' <summary>
        ''' The barrier events occupy &amp;H40 to &amp;H4C without gaps.
        ''' </summary>
        Barrier_Initializing_DATA = &H40
        Barrier_Operation_Force_Exceeded = &H41
        Barrier_Motor_Time_Limit_Exceeded_DATA = &H42
        Barrier_Operation_Exceeded_Mechanical_Limit = &H43
        Barrier_Operation_Denied_UL = &H44
        Barrier_Unattended_Operation_Denied_UL = &H45
        Barrier_Operation_Failed_Malfunction = &H46
        Barrier_Vacation_Mode_DATA = &H47
        Barrier_Safety_Beam_Obstacle_DATA = &H48
        Barrier_Sensor_Not_Detected_Supervisory_Error_DATA = &H49
        Barrier_Sensor_Low_Battery_Warning_DATA = &H4A
        Barrier_Wall_Station_Electrical_Short = &H4B
        Barrier_Associated_non_ZWave = &H4C
        Unknown_Event = &HFE
    End Enum

    <Serializable()> Friend Enum NOTIFICATION_EVENT_HOME_SECURITY As Byte
        No_Event = &H0
        Intrusion_DATA = &H1
        Intrusion_Unknown_Location = &H2
        Tampering_Cover_Removed = &H3
        Tampering_Invalid_Code = &H4
        Glass_Breakage_DATA = &H5
        Glass_Breakage_Unknown_Location = &H6
        Motion_DATA = &H7
        Motion_Detected_Unknown_Location = &H8
        Unknown = &HFE
    End Enum

    <Serializable()> Friend Enum NOTIFICATION_EVENT_POWER_MANAGEMENT As Byte
        No_Event = &H0
        Power_Applied = &H1
        AC_Mains_Disconnected = &H2
        AC_Mains_ReConnected = &H3
        Surge_Detected = &H4
        Voltage_Drop_Drift = &H5
        Over_Current_Detected = &H6
        Over_Voltage_Detected = &H7
        Over_Load_Detected = &H8
        Load_Error = &H9
        Replace_Battery_Soon = &HA
        Replace_Battery_Now = &HB
        Battery_Charging = &HC
        Battery_Fully_Charged = &HD
        Battery_Charge_Soon = &HE
        Battery_Charge_Now = &HF
        Unknown = &HFE
    End Enum

    <Serializable()> Friend Enum NOTIFICATION_EVENT_SYSTEM As Byte
        No_Event = &H0
        System_Hardware_Failure = &H1
        System_Software_Failure = &H2
        System_Hardware_Failure_OEM_Failure_Code_DATA = &H3
        System_Software_Failure_OEM_Failure_Code_DATA = &H4
        Heartbeat = &H5
        Product_Cover_Removed_Tampering = &H6
        Unknown = &HFE
        ''' <summary>
        ''' These aliases repeat 3 and 4 under shorter names, so ToString on those values may return
        ''' either.
        ''' </summary>
        Hardware_Failure_DATA = System_Hardware_Failure_OEM_Failure_Code_DATA
        Software_Failure_DATA = System_Software_Failure_OEM_Failure_Code_DATA
    End Enum

    <Serializable()> Friend Enum NOTIFICATION_EVENT_EMERGENCY_ALARM As Byte
        No_Event = &H0
        Contact_Police = &H1
        Contact_Fire_Service = &H2
        Contact_Medical_Service = &H3
        Unknown = &HFE
    End Enum

    <Serializable()> Friend Enum NOTIFICATION_EVENT_CLOCK As Byte
        No_Event = &H0
        Wake_Up_Alert = &H1
        Timer_Ended = &H2
        Time_Remaining_DATA = &H3
        Unknown = &HFE
    End Enum

    <Serializable()> Friend Enum NOTIFICATION_EVENT_APPLIANCE As Byte
        No_Event = &H0
        Program_Started = &H1
        Program_In_Progress = &H2
        Program_Completed = &H3
        Replace_Main_Filter = &H4
        Failed_Target_Temperature_Set = &H5
        Supplying_Water = &H6
        Water_Supply_Failure = &H7
        Boiling = &H8
        Boiling_Failure = &H9
        Washing = &HA
        Washing_Failure = &HB
        Rinsing = &HC
        Rinsing_Failure = &HD
        Draining = &HE
        Draining_Failure = &HF
        Spinning = &H10
        Spinning_Failure = &H11
        Drying = &H12
        Drying_Failure = &H13
        Fan_Failure = &H14
        Compressor_Failure = &H15
        Unknown = &HFE
    End Enum

    <Serializable()> Friend Enum NOTIFICATION_EVENT_HOME_HEALTH As Byte
        No_Event = &H0
        Leaving_Bed = &H1
        Sitting_On_Bed = &H2
        Lying_On_Bed = &H3
        Posture_Changed = &H4
        Sitting_On_Edge_Of_Bed = &H5
        Volatile_Organic_Compound_Level_DATA = &H6
        Unknown = &HFE
    End Enum

    Friend Enum NOTIFICATION_EVENT_SIREN As Byte
        No_Event = &H0
        Siren_Active = &H1
        Unknown = &HFE
    End Enum

    Friend Enum NOTIFICATION_EVENT_WATER_VALVE As Byte
        No_Event = &H0
        Valve_Operation_DATA = &H1
        Master_Valve_Valve_Operation_DATA = &H2
        Valve_Short_Circuit = &H3
        Master_Valve_Short_Circuit = &H4
        Valve_Current_Alarm_DATA = &H5
        Master_Valve_Current_Alarm_DATA = &H6
        Unknown = &HFE
    End Enum

    Friend Enum NOTIFICATION_EVENT_WEATHER_ALARM As Byte
        No_Event = &H0
        Rain_Alarm = &H1
        Moisture_ALarm = &H2
        Unknown = &HFE
    End Enum

    Friend Enum NOTIFICATION_EVENT_IRRIGATION As Byte
        No_Event = &H0
        Schedule_Started = &H1
        Schedule_Finished = &H2
        Valve_Table_Run_Started = &H3
        Valve_Table_Run_Finished = &H4
        Device_Is_Not_Configured = &H5
        Unknown = &HFE
        ''' <summary>
        ''' Unknown (&amp;HFE) is declared between 5 and 6, but the values 6 to 9 after it are
        ''' explicit, so declaration order does not matter.
        ''' </summary>
        Last_Use_Schedule_Start_Time_DATA = &H6
        System_Input_Low_Threshold_DATA = &H7
        System_Input_High_Threshold_DATA = &H8
        Valve_Low_Flow_DATA = &H9
    End Enum

    Friend Enum NOTIFICATION_EVENT_GAS_ALARM As Byte
        No_Event = &H0
        Combustible_Gas_Detected = &H1
        Combustible_Gas_Detected_Unknown_Location = &H2
        Toxic_Gas_Detected = &H3
        Toxic_Gas_Detected_Unknown_Location = &H4
        Gas_Alarm_Test = &H5
        Replacement_Required_Unspecified_Reason = &H6
        Unknown = &HFE
    End Enum

    Friend Enum NOTIFICATION_EVENT_PEST_CONTROL As Byte
        No_Event = &H0
        Trap_Armed = &H1
        Trap_Armed_Unknown_Location = &H2
        Trap_ReArm_Required = &H3
        Trap_ReArm_Required_Unknown_Location = &H4
        Pest_Detected = &H5
        Pest_Detected_Unknown_Location = &H6
        Pest_Exterminated = &H7
        Pest_Exterminated_Unknown_Location = &H8
        Unknown = &HFE
    End Enum

    ' Powerlevel Command Class
    '   IN          POWERLEVEL_SET			          &H1
    '  OUT          POWERLEVEL_GET			          &H2
    '   IN          POWERLEVEL_REPORT		          &H3
    '   IN          POWERLEVEL_TEST_NODE_SET      &H4
    '  OUT          POWERLEVEL_TEST_NODE_GET      &H5
    '   IN          POWERLEVEL_TEST_NODE_REPORT   &H6
    <Serializable()> Friend Enum ZW_POWERLEVEL As Byte
        ''' <summary>
        ''' TEST_NODE_GET (5) is listed before TEST_NODE_SET (4); numerically, both triples run SET,
        ''' GET, REPORT.
        ''' </summary>
        POWERLEVEL_SET = &H1
        POWERLEVEL_GET = &H2
        POWERLEVEL_REPORT = &H3
        POWERLEVEL_TEST_NODE_GET = &H5
        POWERLEVEL_TEST_NODE_SET = &H4
        POWERLEVEL_TEST_NODE_REPORT = &H6
    End Enum

    <Serializable()> Friend Enum ZW_POWERLEVEL_Level As Byte
        ''' <summary>
        ''' Each level 0 to 9 gives the reduction in dBm by its own number. The three
        ''' POWERLEVEL_..._POWER_LEVEL enums below hold the same numbers, so a level converts
        ''' between these enums with a cast.
        ''' </summary>
        m0_NORMAL_POWER = 0
        m1_MINUS_1_dBm = 1
        m2_MINUS_2_dBm = 2
        m3_MINUS_3_dBm = 3
        m4_MINUS_4_dBm = 4
        m5_MINUS_5_dBm = 5
        m6_MINUS_6_dBm = 6
        m7_MINUS_7_dBm = 7
        m8_MINUS_8_dBm = 8
        m9_MINUS_9_dBm = 9
    End Enum

    <Serializable()> Friend Enum ZW_POWERLEVEL_TEST_NODE_RESULT As Byte
        ''' <summary>
        ''' 0 is failed, 1 success and 2 still in progress;
        ''' POWERLEVEL_TEST_NODE_REPORT_STATUS_OF_OPERATION below holds the same three numbers.
        ''' </summary>
        ZW_TEST_FAILED = 0
        ZW_TEST_SUCCESS = 1
        ZW_TEST_INPROGRESS = 2
    End Enum

    <Serializable()> Friend Enum POWERLEVEL_SET_POWER_LEVEL As Byte
        NormalPower = 0
        minus1dBm = 1
        minus2dBm = 2
        minus3dBm = 3
        minus4dBm = 4
        minus5dBm = 5
        minus6dBm = 6
        minus7dBm = 7
        minus8dBm = 8
        minus9dBm = 9
    End Enum

    <Serializable()> Friend Enum POWERLEVEL_REPORT_POWER_LEVEL As Byte
        NormalPower = 0
        minus1dBm = 1
        minus2dBm = 2
        minus3dBm = 3
        minus4dBm = 4
        minus5dBm = 5
        minus6dBm = 6
        minus7dBm = 7
        minus8dBm = 8
        minus9dBm = 9
    End Enum

    <Serializable()> Friend Enum POWERLEVEL_TEST_NODE_SET_POWER_LEVEL As Byte
        NormalPower = 0
        minus1dBm = 1
        minus2dBm = 2
        minus3dBm = 3
        minus4dBm = 4
        minus5dBm = 5
        minus6dBm = 6
        minus7dBm = 7
        minus8dBm = 8
        minus9dBm = 9
    End Enum

    <Serializable()> Friend Enum POWERLEVEL_TEST_NODE_REPORT_STATUS_OF_OPERATION As Byte
        ZW_TEST_FAILED = &H0
        ''' <summary>
        ''' The same 0, 1 and 2 as ZW_POWERLEVEL_TEST_NODE_RESULT, so a result casts between the two
        ''' enums unchanged.
        ''' </summary>
        ZW_TEST_SUCCES = &H1
        ZW_TEST_INPROGRESS = &H2
    End Enum

    ' Protection Command Class
    ' OUT	PROTECTION_SET					0x01
    ' OUT  PROTECTION_GET					0x02
    '  IN  PROTECTION_REPORT				0x03
    ' OUT  PROTECTION_SUPPORTED_GET			0x04
    '  IN  PROTECTION_SUPPORTED_REPORT		0x05
    ' OUT  PROTECTION_TIMEOUT_GET			0x0A
    '  IN  PROTECTION_TIMEOUT_REPORT		0x0B
    ' OUT	PROTECTION_TIMEOUT_SET			0x09
    ' OUT  PROTECTION_EC_GET					0x07
    ' OUT	PROTECTION_EC_SET					0x06
    '  IN	PROTECTION_EC_REPORT				0x08
    <Serializable()> Friend Enum ZW_PROTECTION As Byte
        ''' <summary>
        ''' Eleven commands: SET/GET/REPORT at 1 to 3, SUPPORTED at 4 and 5, EC at 6 to 8, and
        ''' TIMEOUT at 9 to &amp;HB.
        ''' </summary>
        PROTECTION_SET = &H1
        PROTECTION_GET = &H2
        PROTECTION_REPORT = &H3
        PROTECTION_SUPPORTED_GET = &H4
        PROTECTION_SUPPORTED_REPORT = &H5
        PROTECTION_TIMEOUT_GET = &HA
        PROTECTION_TIMEOUT_REPORT = &HB
        PROTECTION_TIMEOUT_SET = &H9
        PROTECTION_EC_GET = &H7
        PROTECTION_EC_SET = &H6
        PROTECTION_EC_REPORT = &H8
    End Enum

    <Serializable()> Friend Enum PROTECTION_SET_PROTECTION_STATE As Byte
        ''' <summary>
        ''' The set and report protection states share the values 0 to 2.
        ''' </summary>
        Unprotected = &H0
        Protection_by_sequence = &H1
        No_operation_possible = &H2
    End Enum

    <Serializable()> Friend Enum PROTECTION_REPORT_PROTECTION_STATE As Byte
        Unprotected = &H0
        Protection_by_sequence = &H1
        No_operation_possible = &H2
    End Enum

    ' Scene Controller Configuration Command Class
    '   IN          SCENE_CONTROLLER_CONF_SET				&H1
    '  OUT          SCENE_CONTROLLER_CONF_GET				&H2
    '   IN          SCENE_CONTROLLER_CONF_REPORT		&H3
    <Serializable()> Friend Enum ZW_SCENE_CONTROLLER_CONF As Byte
        ''' <summary>
        ''' SET 1, GET 2, REPORT 3, in declared order.
        ''' </summary>
        SCENE_CONTROLLER_CONF_SET = &H1
        SCENE_CONTROLLER_CONF_GET = &H2
        SCENE_CONTROLLER_CONF_REPORT = &H3
    End Enum

    ' Screen MD Command Class
    ' OUT  SCREEN_MD_GET		        0x01
    '  IN  SCREEN_MD_REPORT		    0x03
    <Serializable()> Friend Enum ZW_SCREEN_MD As Byte
        ''' <summary>
        ''' GET is 1 and REPORT is 3; 2 is unused.
        ''' </summary>
        SCREEN_MD_GET = &H1
        SCREEN_MD_REPORT = &H3
    End Enum

    ' Security Command Class
    '  OUT  SECURITY_SCHEME_GET               &H4
    '   IN  SECURITY_SCHEME_REPORT            &H5
    '  OUT  SECURITY_SCHEME_INHERIT           &H8
    '=================== [Nonce Report] =======================================
    ' OUT  SECURITY_NONCE_GET                &H40 (64)
    '  IN  SECURITY_NONCE_REPORT             &H80 (128)
    '=================== [Network Key Set] ====================================
    '  IN  NETWORK_KEY_SET                   &H6
    '  IN  NETWORK_KEY_VERIFY                &H7
    '=================== [Supported Report ] ==================================
    '  OUT SECURITY_COMMANDS_SUPPORTED_GET   &H2
    '   IN SECURITY_COMMANDS_SUPPORTED_REPORT   &H3
    '=================== [Security Message Encapsulation] =====================
    '  IN   SECURITY_MESSAGE_ENCAPSULATION   &H81   (129)
    <Serializable()> Friend Enum ZW_SECURITY As Byte
        ''' <summary>
        ''' The command numbers are spread across the byte: 2 to 8 for the key, scheme and supported
        ''' commands, &amp;H40 and &amp;H80 for nonce get and report, and &amp;H81 and &amp;HC1 for
        ''' encapsulation.
        ''' </summary>
        NETWORK_KEY_SET = &H6
        NETWORK_KEY_VERIFY = &H7
        SECURITY_COMMANDS_SUPPORTED_GET = &H2
        SECURITY_COMMANDS_SUPPORTED_REPORT = &H3

        SECURITY_MESSAGE_ENCAPSULATION = &H81
        ''' <summary>
        ''' &amp;HC1 is &amp;H81 Or &amp;H40, the encapsulation number with the SECURITY_NONCE_GET
        ''' bit added.
        ''' </summary>
        SECURITY_MESSAGE_ENCAPSULATION_NONCE_GET = &HC1

        SECURITY_NONCE_GET = &H40
        SECURITY_NONCE_REPORT = &H80

        SECURITY_SCHEME_GET = &H4
        SECURITY_SCHEME_INHERIT = &H8
        SECURITY_SCHEME_REPORT = &H5
    End Enum

    ' Sensor Alarm Command Class
    ' OUT          SENSOR_ALARM_GET				    &H1
    '  IN          SENSOR_ALARM_REPORT		        &H2
    '  OUT         SENSOR_ALARM_SUPPORTED_GET	    &H3
    '  IN          SENSOR_ALARM_SUPPORTED_REPORT	&H4
    <Serializable()> Friend Enum ZW_SENSOR_ALARM As Byte
        ''' <summary>
        ''' GET 1, REPORT 2, SUPPORTED_GET 3, SUPPORTED_REPORT 4.
        ''' </summary>
        SENSOR_ALARM_GET = &H1
        SENSOR_ALARM_REPORT = &H2
        SENSOR_ALARM_SUPPORTED_GET = &H3
        SENSOR_ALARM_SUPPORTED_REPORT = &H4
    End Enum

    ' Alarm Types
    <Serializable()> Friend Enum ZW_SENSOR_ALARM_TYPES As Byte
        ''' <summary>
        ''' Alarm types run 0 to 5, and &amp;HFF asks for the first supported alarm. Each type pairs
        ''' with a bit in ZW_SENSOR_ALARM_MASKS.
        ''' </summary>
        GENERAL_PURPOSE_ALARM = &H0
        SMOKE_ALARM = &H1
        CO_ALARM = &H2
        CO2_ALARM = &H3
        HEAT_ALARM = &H4
        WATER_LEAK_ALARM = &H5
        RETURN_FIRST_ALARM_SUPPORTED = &HFF
    End Enum

    <Serializable()> Friend Enum ZW_SENSOR_ALARM_MASKS
        ''' <summary>
        ''' An Integer mask in which each bit is 1 shifted left by the alarm type: SMOKE_ALARM (type
        ''' 1) is &amp;H2 and WATER_LEAK_ALARM (type 5) is &amp;H20. ALL_ALARMS (&amp;HFF) covers
        ''' the six named bits plus the two unnamed bits above them, and NO_ALARM (0) sets none.
        ''' </summary>
        NO_ALARM = &H0
        ALL_ALARMS = &HFF
        MASK_GENERAL_PURPOSE_ALARM = &H1
        MASK_SMOKE_ALARM = &H2
        MASK_CO_ALARM = &H4
        MASK_CO2_ALARM = &H8
        MASK_HEAT_ALARM = &H10
        MASK_WATER_LEAK_ALARM = &H20
    End Enum

    <Serializable()> Friend Enum ZW_SENSOR_ALARM_MODE
        ''' <summary>
        ''' Modes 0 to 3, with DISABLE_ALL_ALARMS as the default of a fresh variable.
        ''' </summary>
        DISABLE_ALL_ALARMS = 0
        DISABLE_IN_ALARM = 1
        DISABLE_BY_BITMASK = 2
        DISABLE_BY_BITMASK_IN_ALARM = 3
    End Enum

    ' Sensor Binary Command Class
    <Serializable()> Friend Enum ZW_SENSOR_BINARY As Byte
        ''' <summary>
        ''' SUPPORTED_GET_SENSOR 1, GET 2, REPORT 3, SUPPORTED_SENSOR_REPORT 4.
        ''' </summary>
        SENSOR_BINARY_SUPPORTED_GET_SENSOR = &H1
        SENSOR_BINARY_GET = &H2
        SENSOR_BINARY_REPORT = &H3
        SENSOR_BINARY_SUPPORTED_SENSOR_REPORT = &H4
    End Enum

    <Serializable()> Friend Enum SENSOR_BINARY_REPORT_SENSOR_VALUE As Byte
        ''' <summary>
        ''' A binary reading is 0 for idle and 1 for an event; any other byte has no name.
        ''' </summary>
        idle = &H0
        detected_an_event = &H1
    End Enum

    <Serializable()> Friend Enum SENSOR_BINARY_SENSOR_TYPE As Byte
        ''' <summary>
        ''' Sensor types run 1 to 13, with 0 reserved and &amp;HFF asking for the first supported
        ''' type.
        ''' </summary>
        Reserved = 0
        General = 1
        Smoke = 2
        CO = 3
        CO2 = 4
        Heat = 5
        Water = 6
        Freeze = 7
        Tamper = 8
        Aux = 9
        Door_Window = 10
        Tilt = 11
        Motion = 12
        Glass_Break = 13
        FIRST = &HFF
    End Enum

    ' Sensor Multilevel Command Class
    '  OUT	SENSOR_MULTILEVEL_GET					          &H4
    '   IN	SENSOR_MULTILEVEL_REPORT				  &H5
    <Serializable()> Friend Enum ZW_SENSOR_MULTILEVEL As Byte
        ''' <summary>
        ''' GET is 4 and REPORT is 5, the same numbers as in ZW_CLASS_SENSOR_MULTILEVEL below.
        ''' </summary>
        SENSOR_MULTILEVEL_GET = &H4
        SENSOR_MULTILEVEL_REPORT = &H5
    End Enum

    <Serializable()> Friend Enum SENSOR_MULTILEVEL_REPORT_SENSOR_TYPE As Byte
        ''' <summary>
        ''' The version-1 numbers start at 0, one below the later list. Temperature is 0 here but
        ''' Air_Temperature is 1 in ZW_Multilevel_Sensor_Type, and luminance is 2 here but 3 there,
        ''' so a value cannot be cast from one enum to the other.
        ''' </summary>
        Temperature_version_1 = &H0
        General_purpose_value_version_1 = &H1
        Luminance_version_1 = &H2
    End Enum

    <Serializable()> Friend Enum ZW_CLASS_SENSOR_MULTILEVEL As Byte
        ''' <summary>
        ''' This Byte enum mixes command numbers, bit masks, shift counts and scale codes, so
        ''' several members share values: SENSOR_MULTILEVEL_SUPPORTED_GET_SENSOR,
        ''' SENSOR_TYPE_TEMPERATURE_SCALE_F and SENSOR_TYPE_TEMPERATURE are all 1, and ToString on
        ''' such a value may give any of them.
        ''' </summary>
        SENSOR_MULTILEVEL_SUPPORTED_GET_SENSOR = &H1
        SENSOR_MULTILEVEL_SUPPORTED_SENSOR_REPORT = &H2
        SENSOR_MULTILEVEL_SUPPORTED_GET_SCALE = &H3
        SENSOR_MULTILEVEL_SUPPORTED_SCALE_REPORT = &H6

        SENSOR_MULTILEVEL_GET = &H4
        SENSOR_MULTILEVEL_REPORT = &H5

        ''' <summary>
        ''' The three masks split the precision/scale/size byte of a reading. For &amp;H42,
        ''' (&amp;H42 And &amp;HE0) &gt;&gt; 5 = 2 decimal places, (&amp;H42 And &amp;H18) &gt;&gt;
        ''' 3 = scale 0, and &amp;H42 And &amp;H7 = 2 value bytes, so a raw value of 2150 reads as
        ''' 21.50.
        ''' </summary>
        SENSOR_MULTILEVEL_PRECISION_MASK = &HE0
        SENSOR_MULTILEVEL_SCALE_MASK = &H18
        SENSOR_MULTILEVEL_SIZE_MASK = &H7

        ''' <summary>
        ''' These are the shift counts for the masks above. Apply And before shifting; shifting
        ''' first would bring the bits of the neighbouring fields into place.
        ''' </summary>
        SENSOR_MULTILEVEL_PRECISION_SHIFT = 5
        SENSOR_MULTILEVEL_SCALE_SHIFT = 3

        ' Temperature Sensor Types - both for fields Sensor and Unit
        SENSOR_TYPE_TEMPERATURE_SCALE_C = &H0
        ''' <summary>
        ''' Celsius 0 and Fahrenheit 1 are the same numbers as ZW_Therm_Scale.Celsius and
        ''' ZW_Therm_Scale.Fahrenheit.
        ''' </summary>
        SENSOR_TYPE_TEMPERATURE_SCALE_F = &H1

        SENSOR_TYPE_TEMPERATURE = &H1
    End Enum

    <Serializable()> Friend Enum ZW_Multilevel_Sensor_Type As Byte
        ''' <summary>
        ''' Types run &amp;H1 to &amp;H37 with &amp;H15 skipped. Unknown_Type is 0, the default of a
        ''' fresh variable, though it is declared last.
        ''' </summary>
        Air_Temperature = &H1
        General_Purpose = &H2
        Luminance = &H3
        Power = &H4
        Relative_Humidity = &H5
        Velocity = &H6
        Direction = &H7
        Atmospheric_Pressure = &H8
        Barometric_Pressure = &H9
        Solar_Radiation = &HA
        Dew_Point = &HB
        Rain_Rate = &HC
        Tide_Level = &HD
        Weight = &HE
        Voltage = &HF
        Current = &H10
        CO2_Level = &H11
        Air_Flow = &H12
        Tank_Capacity = &H13
        Distance = &H14
        Rotation = &H16
        Water_Temperature = &H17
        Soil_Temperature = &H18
        Seismic_Intensity = &H19
        Seismic_Magnitude = &H1A
        Ultraviolet = &H1B
        Electrical_Resistivity = &H1C
        Electrical_Conductivity = &H1D
        Loudness = &H1E
        Moisture = &H1F
        Frequency = &H20
        Time = &H21
        Target_Temperature = &H22
        Particulate_Matter_2_5 = &H23
        Formaldehyde_CH2O_Level = &H24
        Radon_Concentration = &H25
        Methane_Density_CH4 = &H26
        Volatile_Organic_Compound = &H27
        Carbon_Monoxide_CO_Level = &H28
        Soil_Humidity = &H29
        Soil_Reactivity = &H2A
        Soil_Salinity = &H2B
        Heart_Rate = &H2C
        Blood_Pressure = &H2D
        Muscle_Mass = &H2E
        Fat_Mass = &H2F
        Bone_Mass = &H30
        Total_Body_Water = &H31
        Basic_Metabolic_Rate = &H32
        Body_Mass_Index = &H33
        Acceleration_X_Axis = &H34
        Acceleration_Y_Axis = &H35
        Acceleration_Z_Axis = &H36
        Smoke_Density = &H37
        Unknown_Type = &H0
    End Enum

    ' Sensor Configuration Command Class
    '  OUT          SENSOR_TRIGGER_LEVEL_SET	            &H1
    '  OUT          SENSOR_TRIGGER_LEVEL_GET	            &H2
    '   IN          SENSOR_TRIGGER_LEVEL_REPORT	          &H3
    <Serializable()> Friend Enum ZW_SENSOR_CONFIGURATION As Byte
        SENSOR_TRIGGER_LEVEL_SET = &H1
        SENSOR_TRIGGER_LEVEL_GET = &H2
        SENSOR_TRIGGER_LEVEL_REPORT = &H3
    End Enum

    ' Silence Alarm Command Class
    '  OUT  SENSOR_ALARM_SET				&H1
    <Serializable()> Friend Enum ZW_SILENCE_ALARM As Byte
        ''' <summary>
        ''' The 1 here is named SENSOR_ALARM_SET, while 1 in ZW_SENSOR_ALARM is SENSOR_ALARM_GET, so
        ''' the command class decides which command a 1 means.
        ''' </summary>
        SENSOR_ALARM_SET = &H1
    End Enum

    ' Simple AV Control Command Class
    '  OUT          SIMPLE_AV_CONTROL_SET				&H1
    '  OUT          SIMPLE_AV_CONTROL_GET				&H2
    '   IN          SIMPLE_AV_CONTROL_REPORT			    &H3
    '  OUT          SIMPLE_AV_CONTROL_SUPPORTED_GET		0x4
    '   IN          SIMPLE_AV_CONTROL_SUPPORTED_REPORT	0x5
    <Serializable()> Friend Enum ZW_SIMPLE_AV_CONTROL As Byte
        ''' <summary>
        ''' SET, GET and REPORT at 1 to 3, then SUPPORTED_GET and SUPPORTED_REPORT at 4 and 5.
        ''' </summary>
        SIMPLE_AV_CONTROL_SET = &H1
        SIMPLE_AV_CONTROL_GET = &H2
        SIMPLE_AV_CONTROL_REPORT = &H3
        SIMPLE_AV_CONTROL_SUPPORTED_GET = &H4
        SIMPLE_AV_CONTROL_SUPPORTED_REPORT = &H5
    End Enum

    <Serializable()> Friend Enum ZW_SIMPLE_AV_CONTROL_Key As Byte
        ''' <summary>
        ''' 0, 1 and 2 match SimpleAVKeyCommands; &amp;HAA is a separate member far above them.
        ''' </summary>
        ZW_SIMPLE_AV_CONTROL_DOWN_OP = 0
        ZW_SIMPLE_AV_CONTROL_UP_OP = 1
        ZW_SIMPLE_AV_CONTROL_KEEP_ALIVE_OP = 2
        ZW_SIMPLE_AV_CONTROL_BUTTON_DOWN_QUICK_INFRA_RED = &HAA
    End Enum

    ' Switch All Command Class
    '  OUT          SWITCH_ALL_SET				&H1
    '  OUT          SWITCH_ALL_GET				&H2
    '   IN          SWITCH_ALL_REPORT			&H3
    ' OUT          SWITCH_ALL_ON					&H4
    ' OUT          SWITCH_ALL_OFF				&H5
    <Serializable()> Friend Enum ZW_SWITCH_ALL As Byte
        ''' <summary>
        ''' SET/GET/REPORT at 1 to 3, then ON and OFF at 4 and 5.
        ''' </summary>
        SWITCH_ALL_SET = &H1
        SWITCH_ALL_GET = &H2
        SWITCH_ALL_REPORT = &H3
        SWITCH_ALL_ON = &H4
        SWITCH_ALL_OFF = &H5
    End Enum

    <Serializable()> Friend Enum SWITCH_ALL_REPORT_MODE As Byte 'ZW_SWITCH_ALL
        ''' <summary>
        ''' The mode is two bits: bit 0 set means taking part in all-off, and bit 1 set means taking
        ''' part in all-on. So 1 is all-off only, 2 all-on only and 3 both. The set enum below
        ''' shares these numbers.
        ''' </summary>
        excluded_from_the_all_on_all_off_functionality = &H0
        excluded_from_the_all_on_functionality_but_not_all_off = &H1
        excluded_from_the_all_off_functionality_but_not_all_on = &H2
        included_in_the_all_on_all_off_functionality = &H3
    End Enum

    <Serializable()> Friend Enum SWITCH_ALL_SET_MODE As Byte 'ZW_SWITCH_ALL
        excluded_from_the_all_on_all_off_functionality = &H0
        excluded_from_the_all_on_functionality_but_not_all_off = &H1
        excluded_from_the_all_off_functionality_but_not_all_on = &H2
        included_in_the_all_on_all_off_functionality = &H3
    End Enum

    ' Switch Binary Command Class
    '  OUT         SWITCH_BINARY_SET				&H1
    '  OUT         SWITCH_BINARY_GET				&H2
    '   IN         SWITCH_BINARY_REPORT		    &H3
    <Serializable()> Friend Enum ZW_SWITCH_BINARY As Byte
        ''' <summary>
        ''' SET 1, GET 2, REPORT 3.
        ''' </summary>
        SWITCH_BINARY_SET = &H1
        SWITCH_BINARY_GET = &H2
        SWITCH_BINARY_REPORT = &H3
    End Enum

    ' Switch Multilevel Command Class
    '  OUT   SWITCH_MULTILEVEL_SET				    &H1
    '  OUT   SWITCH_MULTILEVEL_GET				    &H2
    '   IN   SWITCH_MULTILEVEL_REPORT		        &H3
    '  OUT   SWITCH_MULTILEVEL_START_LEVEL_CHANGE   &H4
    '  OUT   SWITCH_MULTILEVEL_STOP_LEVEL_CHANGE    &H5
    '  OUT   SWITCH_MULTILEVEL_SUPPORTED_GET        &H6
    '   IN   SWITCH_MULTILEVEL_SUPPORTED_REPORT     &H7
    <Serializable()> Friend Enum ZW_SWITCH_MULTILEVEL As Byte
        ''' <summary>
        ''' SET/GET/REPORT at 1 to 3, level change start and stop at 4 and 5, and supported GET and
        ''' REPORT at 6 and 7.
        ''' </summary>
        SWITCH_MULTILEVEL_SET = &H1
        SWITCH_MULTILEVEL_GET = &H2
        SWITCH_MULTILEVEL_REPORT = &H3

        SWITCH_MULTILEVEL_START_LEVEL_CHANGE = &H4
        SWITCH_MULTILEVEL_STOP_LEVEL_CHANGE = &H5

        SWITCH_MULTILEVEL_SUPPORTED_GET = &H6
        SWITCH_MULTILEVEL_SUPPORTED_REPORT = &H7
    End Enum

    <Serializable()> Friend Enum ZW_SWITCH_TOGGLE_BINARY As Byte
        ''' <summary>
        ''' The toggle commands reuse 1 to 3; the multilevel toggle enum adds start and stop at 4
        ''' and 5, the same numbers as in ZW_SWITCH_MULTILEVEL.
        ''' </summary>
        SWITCH_TOGGLE_BINARY_SET = &H1
        SWITCH_TOGGLE_BINARY_GET = &H2
        SWITCH_TOGGLE_BINARY_REPORT = &H3
    End Enum

    <Serializable()> Friend Enum ZW_SWITCH_TOGGLE_MULTILEVEL As Byte
        SWITCH_TOGGLE_MULTILEVEL_SET = &H1
        SWITCH_TOGGLE_MULTILEVEL_GET = &H2
        SWITCH_TOGGLE_MULTILEVEL_REPORT = &H3
        SWITCH_TOGGLE_MULTILEVEL_START_LEVEL_CHANGE = &H4
        SWITCH_TOGGLE_MULTILEVEL_STOP_LEVEL_CHANGE = &H5
    End Enum

    ' Tariff Table Config Command Class
    '  OUT   TARIFF_TBL_SUPPLIER_SET		&H1
    '  OUT   TARIFF_TBL_SET						&H2
    '  OUT   TARIFF_TBL_REMOVE					&H3
    <Serializable()> Friend Enum ZW_TARIFF_CONFIG As Byte
        ''' <summary>
        ''' Three configuration commands, 1 to 3, with no GET or REPORT.
        ''' </summary>
        TARIFF_TBL_SUPPLIER_SET = &H1
        TARIFF_TBL_SET = &H2
        TARIFF_TBL_REMOVE = &H3
    End Enum

    ' Tariff Table Monitor Command Class
    '  OUT   TARIFF_TBL_SUPPLIER_GET	                &H1
    '    IN  TARIFF_TBL_SUPPLIER_REPORT	            &H2
    '  OUT   TARIFF_TBL_GET				            &H3
    '    IN  TARIFF_TBL_REPORT			            &H4
    '  OUT   TARIFF_TBL_COST_GET		            &H5
    '   IN   TARIFF_TBL_COST_REPORT	                &H6
    <Serializable()> Friend Enum ZW_TARIFF_TBL_MONITOR As Byte
        ''' <summary>
        ''' Three GET/REPORT pairs: supplier 1 and 2, table 3 and 4, cost 5 and 6.
        ''' </summary>
        TARIFF_TBL_SUPPLIER_GET = &H1
        TARIFF_TBL_SUPPLIER_REPORT = &H2
        TARIFF_TBL_GET = &H3
        TARIFF_TBL_REPORT = &H4
        TARIFF_TBL_COST_GET = &H5
        TARIFF_TBL_COST_REPORT = &H6
    End Enum

    ' Thermostat Command Classes
    <Serializable()> Friend Enum ZW_THERMOSTAT_FAN_MODE As Byte
        ''' <summary>
        ''' SET/GET/REPORT at 1 to 3, then SUPPORTED_GET and SUPPORTED_REPORT at 4 and 5.
        ''' </summary>
        THERMOSTAT_FAN_MODE_SET = &H1
        THERMOSTAT_FAN_MODE_GET = &H2
        THERMOSTAT_FAN_MODE_REPORT = &H3
        THERMOSTAT_FAN_MODE_SUPPORTED_GET = &H4
        THERMOSTAT_FAN_MODE_SUPPORTED_REPORT = &H5

    End Enum

    ' For ZW_THERMOSTAT_FAN_MODE
    <Serializable()> Friend Enum ZW_Thermostat_Fan_Mode_Type As Byte
        ''' <summary>
        ''' Fan modes run 0 to 10 without gaps; ZW_Therm_Fan_Modes below names the same 0 to 3.
        ''' </summary>
        v1_Auto = 0
        v1_On = 1
        v1_Auto_High = 2
        v1_On_High = 3
        v2_Auto_Medium = 4
        v2_Medium = 5
        v3_Circulation = 6
        v3_Humidity_Circulation = 7
        v4_Left_and_Right = 8
        v4_Up_and_Down = 9
        v4_Quiet = 10
    End Enum

    <Serializable()> Friend Enum ZW_THERMOSTAT_FAN_STATE As Byte
        ''' <summary>
        ''' GET is 2 and REPORT is 3; 1 is unused.
        ''' </summary>
        THERMOSTAT_FAN_STATE_GET = &H2
        THERMOSTAT_FAN_STATE_REPORT = &H3
    End Enum

    <Serializable()> Friend Enum ZW_THERMOSTAT_MODE As Byte
        ''' <summary>
        ''' SET/GET/REPORT at 1 to 3, then SUPPORTED_GET and SUPPORTED_REPORT at 4 and 5.
        ''' </summary>
        THERMOSTAT_MODE_SET = &H1
        THERMOSTAT_MODE_GET = &H2
        THERMOSTAT_MODE_REPORT = &H3
        THERMOSTAT_MODE_SUPPORTED_GET = &H4
        THERMOSTAT_MODE_SUPPORTED_REPORT = &H5
    End Enum

    ' For ZW_THERMOSTAT_MODE_REPORT_V1 and ZW_THERMOSTAT_MODE_SET_V1
    <Serializable()> Friend Enum ZW_Thermostat_Mode_Type As Byte
        ''' <summary>
        ''' Modes run 0 to 15, with 31 at the top and 16 to 30 unnamed; ZW_Therm_Modes below numbers
        ''' 0 to 13 the same way.
        ''' </summary>
        v1_Off = 0
        v1_Heat = 1
        v1_Cool = 2
        v1_Auto = 3
        v1_Aux_Emerg = 4
        v1_Resume = 5
        v1_Fan_Only = 6
        v1_Furnace = 7
        v1_Dry_Air = 8
        v1_Moist_Air = 9
        v1_Auto_Change = 10
        v2_Energy_Save_Heat = 11
        v2_Energy_Save_Cool = 12
        v2_Away = 13
        V3_Reserved = 14
        v3_Full_Power = 15
        V3_Manufacturer_Specific = 31
    End Enum

    <Serializable()> Friend Enum ZW_THERMOSTAT_OPERATING_STATE As Byte
        ''' <summary>
        ''' The logging commands take 1, 4, 5 and 6 around the plain GET (2) and REPORT (3).
        ''' </summary>
        OPERATING_STATE_GET = &H2
        OPERATING_STATE_REPORT = &H3

        OPERATING_STATE_LOGGING_SUPPORTED_GET = &H1
        OPERATING_STATE_LOGGING_SUPPORTED_REPORT = &H4
        OPERATING_STATE_LOGGING_GET = &H5
        OPERATING_STATE_LOGGING_REPORT = &H6
    End Enum

    <Serializable()> Friend Enum ZW_THERMOSTAT_SETBACK As Byte
        THERMOSTAT_SETBACK_SET = &H1
        THERMOSTAT_SETBACK_GET = &H2
        THERMOSTAT_SETBACK_REPORT = &H3
    End Enum

    <Serializable()> Friend Enum THERMOSTAT_SETBACK_REPORT_SETBACK_STATE As Byte
        ''' <summary>
        ''' Only 0 and 121 to 127 are named, so any other byte read into this type prints as digits.
        ''' The values 121 and 122 are reused by ZW_Thermostat_Setback_Type at the end of the
        ''' module.
        ''' </summary>
        SetBack = 0
        Frost_Protection = 121
        Energy_Saving_Mode = 122
        x123_Reserved = 123
        x124_Reserved = 124
        x125_Reserved = 125
        x126_Reserved = 126
        x127_Unused = 127
    End Enum

    <Serializable()> Friend Enum THERMOSTAT_SETBACK_REPORT_SETBACK_TYPE As Byte
        ''' <summary>
        ''' The same 0 to 2 as the climate control schedule override enums above.
        ''' </summary>
        No_Override = 0
        Temporary = 1
        Permanent = 2
    End Enum

    <Serializable()> Friend Enum ZW_THERMOSTAT_SETPOINT As Byte
        ''' <summary>
        ''' SET/GET/REPORT at 1 to 3, then SUPPORTED_GET and SUPPORTED_REPORT at 4 and 5.
        ''' </summary>
        THERMOSTAT_SETPOINT_SET = &H1
        THERMOSTAT_SETPOINT_GET = &H2
        THERMOSTAT_SETPOINT_REPORT = &H3

        THERMOSTAT_SETPOINT_SUPPORTED_GET = &H4
        THERMOSTAT_SETPOINT_SUPPORTED_REPORT = &H5
    End Enum

    ' For ZW_THERMOSTAT_SETPOINT_SET or ZW_THERMOSTAT_SETPOINT_GET or ZW_THERMOSTAT_SETPOINT_REPORT
    <Serializable()> Friend Enum ZW_Thermostat_Setpoint_Set_Type As Byte
        ''' <summary>
        ''' Setpoint types 1, 2 and 7 to 13 are named; 3 to 6 have no name.
        ''' </summary>
        v1_Heating_1 = 1
        v1_Cooling_1 = 2
        v1_Furnace = 7
        v1_Dry_Air = 8
        v1_Moist_Air = 9
        v1_Auto_Changeover = 10
        v2_Energy_Save_Heating = 11
        v2_Energy_Save_Cooling = 12
        v2_Away_Heating = 13
    End Enum

    <Serializable()> Friend Enum ZW_Thermostat_Setpoint_Supported_Bitmask
        ''' <summary>
        ''' Bits 1 and 2 follow the type numbers (Heating_1, type 1, is &amp;H2; Cooling_1, type 2,
        ''' is &amp;H4). From Furnace on, the bits are consecutive rather than following the type:
        ''' Furnace (type 7) is &amp;H8, bit 3, and Away_Heating (type 13) is &amp;H200, bit 9.
        ''' Converting a type to its bit therefore needs this table rather than 1 &lt;&lt; type.
        ''' </summary>
        v1_Heating_1 = &H2
        v1_Cooling_1 = &H4
        v1_Furnace = &H8
        v1_Dry_Air = &H10
        v1_Moist_Air = &H20
        v1_Auto_Changeover = &H40
        v2_Energy_Save_Heating = &H80
        v2_Energy_Save_Cooling = &H100
        v2_Away_Heating = &H200
    End Enum

    <Serializable()> Friend Enum THERMOSTAT_HEATING_MODE_REPORT_MODE As Byte
        ''' <summary>
        ''' Heating modes 0 to 7; the set enum below holds the same numbers.
        ''' </summary>
        Off = 0
        Off_timed = 1
        Off_3_hours = 2
        Anti_freeze = 3
        Manual = 4
        Temporary_Manual = 5
        Automatic = 6
        Manual_timed = 7
    End Enum

    <Serializable()> Friend Enum THERMOSTAT_HEATING_MODE_SET_MODE As Byte
        Off = 0
        Off_timed = 1
        Off_3_hours = 2
        Anti_freeze = 3
        Manual = 4
        Temporary_Manual = 5
        Automatic = 6
        Manual_timed = 7
    End Enum

    <Serializable()> Friend Enum THERMOSTAT_HEATING_RELAY_STATUS_REPORT_RELAY_STATUS As Byte
        off = 0
        ''' <summary>
        ''' on_ carries a trailing underscore because On is a Visual Basic keyword.
        ''' </summary>
        on_ = 1
    End Enum

    <Serializable()> Friend Enum THERMOSTAT_HEATING_STATUS_REPORT_STATUS As Byte
        ''' <summary>
        ''' Heating is 0 and Cooling is 1 in both heating-status enums.
        ''' </summary>
        Heating = 0
        Cooling = 1
    End Enum

    <Serializable()> Friend Enum THERMOSTAT_HEATING_STATUS_SET_STATUS As Byte
        Heating = 0
        Cooling = 1
    End Enum

    <Serializable()> Friend Enum ZW_Therm_Scale
        ''' <summary>
        ''' Implicit numbering makes Celsius 0 and Fahrenheit 1.
        ''' </summary>
        Celsius
        Fahrenheit
    End Enum

    <Serializable()> Friend Enum ZW_Therm_Modes
        ''' <summary>
        ''' Implicit numbering gives Off 0 through Away 13, the same numbers as v1_Off to v2_Away in
        ''' ZW_Thermostat_Mode_Type; Unused jumps to 15. mResume avoids the Resume keyword.
        ''' </summary>
        Off
        Heat
        Cool
        Auto
        Aux_Emerg
        mResume
        FanOnly
        Furnace
        DryAir
        MoistAir
        AutoChange
        EnergySaveHeat
        EnergySaveCool
        Away
        Unused = 15
    End Enum

    <Serializable()> Friend Enum ZW_Therm_Setpoint_Type
        ''' <summary>
        ''' The same numbers as the matching v1 members of ZW_Thermostat_Setpoint_Set_Type: 1, 2 and
        ''' 7 to 10.
        ''' </summary>
        Heating1 = 1
        Cooling1 = 2
        Furnace = 7
        DryAir = 8
        MoistAir = 9
        AutoChange = 10
    End Enum

    <Serializable()> Friend Enum ZW_Therm_Fan_Modes
        ''' <summary>
        ''' Auto 0, OnLow 1, AutoHigh 2 and OnHigh 3 match the v1 fan modes 0 to 3 in
        ''' ZW_Thermostat_Fan_Mode_Type; Not_Selected and its alias Unused are both 15.
        ''' </summary>
        Auto
        OnLow
        AutoHigh
        OnHigh
        Not_Selected = 15
        Unused = Not_Selected
    End Enum

    <Serializable()> Friend Enum ZW_Therm_Fan_Operating
        ''' <summary>
        ''' Idle 0, RunningLow 1 and RunningHigh 2 line up with Idle_off, Running and Running_High
        ''' in ZW_Thermostat_Fan_State_Type.
        ''' </summary>
        Idle
        RunningLow
        RunningHigh
    End Enum

    <Serializable()> Friend Enum ZW_Therm_Mode_Operating
        ''' <summary>
        ''' Idle 0 to VentEcon 6 line up with ZW_Thermostat_Operating_State_Type, so a reported
        ''' operating state casts directly.
        ''' </summary>
        Idle
        Heating
        Cooling
        FanOnly
        PendingHeat
        PendingCool
        VentEcon
    End Enum

    <Serializable()> Friend Structure CTO_SPInfo
        Dim SetPoint As Integer
        ''' <summary>
        ''' SetPointSupport is Nothing in a fresh value. Copying the structure copies only the array
        ''' reference, so the copies share one array.
        ''' </summary>
        Dim SetPointSupport() As Byte
        Dim devSetPoint As Integer
    End Structure

    ' Time Command Class
    '  OUT         TIME_GET			    &H1
    '   IN         TIME_REPORT			&H2
    '  OUT         DATE_GET			    &H3
    '   IN         DATE_REPORT			&H4
    '  OUT         TIME_OFFSET_SET		&H5
    '  OUT         TIME_OFFSET_GET		&H6
    '   IN         TIME_OFFSET_REPORT	&H7
    <Serializable()> Friend Enum ZW_TIME As Byte
        ''' <summary>
        ''' The seven commands run 1 to 7 in declared order.
        ''' </summary>
        TIME_GET = &H1
        TIME_REPORT = &H2
        DATE_GET = &H3
        DATE_REPORT = &H4
        TIME_OFFSET_SET = &H5
        TIME_OFFSET_GET = &H6
        TIME_OFFSET_REPORT = &H7
    End Enum

    <Serializable()> Friend Enum ZW_TIME_V2 As Byte
        ''' <summary>
        ''' Repeats every number of ZW_TIME unchanged.
        ''' </summary>
        TIME_GET = &H1
        TIME_REPORT = &H2
        DATE_GET = &H3
        DATE_REPORT = &H4
        TIME_OFFSET_SET = &H5
        TIME_OFFSET_GET = &H6
        TIME_OFFSET_REPORT = &H7
    End Enum

    ' Time Parameters Command Class
    '  OUT  TIME_PARAMETERS_SET	    &H1
    '  OUT  TIME_PARAMETERS_GET		&H2
    '   IN  TIME_PARAMETERS_REPORT	&H3
    <Serializable()> Friend Enum ZW_TIME_PARAMETERS As Byte
        ''' <summary>
        ''' SET 1, GET 2, REPORT 3.
        ''' </summary>
        TIME_PARAMETERS_SET = &H1
        TIME_PARAMETERS_GET = &H2
        TIME_PARAMETERS_REPORT = &H3
    End Enum

    ' Transport Service Command Class
    <Serializable()> Friend Enum ZW_TRANSPORT_SERVICE As Byte
        ''' <summary>
        ''' All five fragment commands have their low three bits clear (&amp;HC0, &amp;HC8,
        ''' &amp;HE0, &amp;HE8, &amp;HF0). &amp;HC0 and &amp;HE0 are the same numbers as the first
        ''' and subsequent fragment members of ZW_ZIP_6LOWPAN.
        ''' </summary>
        COMMAND_FIRST_FRAGMENT = &HC0 '192
        COMMAND_SUBSEQUENT_FRAGMENT = &HE0 '224
        COMMAND_FRAGMENT_REQUEST = &HC8 '200
        COMMAND_FRAGMENT_WAIT = &HF0 '240
        COMMAND_FRAGMENT_COMPLETE = &HE8
    End Enum

    ' User Code Command Class
    '  OUT          USER_CODE_SET				&H1
    '  OUT          USER_CODE_GET				&H2
    '   IN          USER_CODE_REPORT			&H3
    '  OUT          USERS_NUMBER_GET		        &H4
    '   IN          USERS_NUMBER_REPORT	        &H5
    <Serializable()> Friend Enum ZW_USER_CODE As Byte
        ''' <summary>
        ''' SET/GET/REPORT at 1 to 3, then USERS_NUMBER_GET and USERS_NUMBER_REPORT at 4 and 5.
        ''' </summary>
        USER_CODE_SET = &H1
        USER_CODE_GET = &H2
        USER_CODE_REPORT = &H3
        USERS_NUMBER_GET = &H4
        USERS_NUMBER_REPORT = &H5
    End Enum

    <Serializable()> Friend Enum USER_CODE_SET_USER_ID_STATUS As Byte 'ZW_USER_CODE
        ''' <summary>
        ''' The set and report user-id status enums share the values 0 to 3.
        ''' </summary>
        Available_not_set = &H0
        Occupied = &H1
        Reserved_by_administrator = &H2
        Status_not_available = &H3
    End Enum

    <Serializable()> Friend Enum USER_CODE_REPORT_USER_ID_STATUS As Byte 'ZW_USER_CODE
        Available_not_set = &H0
        Occupied = &H1
        Reserved_by_administrator = &H2
        Status_not_available = &H3
    End Enum

    ' Version Command Class
    <Serializable()> Friend Enum ZW_VERSION As Byte
        ''' <summary>
        ''' The version commands start at &amp;H11 rather than 1.
        ''' </summary>
        VERSION_GET = &H11              ' 17
        VERSION_REPORT = &H12           ' 18
        VERSION_COMMAND_CLASS_GET = &H13
        VERSION_COMMAND_CLASS_REPORT = &H14
    End Enum

    ' Wake Up Command Class
    '  OUT  WAKE_UP_INTERVAL_SET  0x04
    '  OUT  WAKE_UP_INTERVAL_GET  0x05
    '   IN  WAKE_UP_INTERVAL_REPORT 0x06
    '   IN  WAKE_UP_NOTIFICATION 0x07
    '  OUT  WAKE_UP_NO_MORE_INFORMATION 0x08
    <Serializable()> Friend Enum ZW_WAKE_UP As Byte
        ''' <summary>
        ''' Interval SET/GET/REPORT at 4 to 6, then NOTIFICATION at 7 and NO_MORE_INFORMATION at 8.
        ''' </summary>
        WAKE_UP_INTERVAL_SET = &H4
        WAKE_UP_INTERVAL_GET = &H5
        WAKE_UP_INTERVAL_REPORT = &H6
        WAKE_UP_NOTIFICATION = &H7
        WAKE_UP_NO_MORE_INFORMATION = &H8
    End Enum

    ' Version 2
    '  OUT WAKE_UP_INTERVAL_CAPABILITIES_GET &H9
    '   IN WAKE_UP_INTERVAL_CAPABILITIES_REPORT &HA
    <Serializable()> Friend Enum ZW_WAKE_UP_V2 As Byte
        ''' <summary>
        ''' Keeps 4 to 8 unchanged and adds capabilities GET at 9 and REPORT at &amp;HA.
        ''' </summary>
        WAKE_UP_INTERVAL_SET = &H4
        WAKE_UP_INTERVAL_GET = &H5
        WAKE_UP_INTERVAL_REPORT = &H6
        WAKE_UP_NOTIFICATION = &H7
        WAKE_UP_NO_MORE_INFORMATION = &H8
        WAKE_UP_INTERVAL_CAPABILITIES_GET = &H9
        WAKE_UP_INTERVAL_CAPABILITIES_REPORT = &HA
    End Enum

    <Serializable()> Friend Structure strWakeUp_Supported
        ''' <summary>
        ''' A fresh value has all four times at 0 and ValidData False; ValidData is the only sign
        ''' that the times were filled in.
        ''' </summary>
        Dim Minimum_Time As Integer
        Dim Maximum_Time As Integer
        Dim Default_Time As Integer
        Dim Interval_Time As Integer
        Dim ValidData As Boolean
        Dim Version As Byte
    End Structure

    Friend Enum eWakeUp_Interval_Set_Result
        ''' <summary>
        ''' The results start at 1, so the default 0 of a fresh variable is none of these outcomes.
        ''' </summary>
        Success = 1
        Failure = 2
        Bad_Data = 3
        Queued_Result_Unknown = 4
    End Enum

    <Serializable()> Friend Enum enumWakeUp_Queue_Item_Types
        ''' <summary>
        ''' 3 is skipped between WAKEUP_INTERVAL (2) and ASSOCIATION_SET (4). All values are
        ''' explicit, so a new item type can take 3, or 12 and up, without shifting the others.
        ''' </summary>
        CONFIG_COMMAND = 1
        WAKEUP_INTERVAL = 2
        ASSOCIATION_SET = 4
        ASSOCIATION_SET_HOMESEER = 5
        SET_BATTERY_THERMOSTAT_TEMP = 6
        GENERIC_SEND_BYTES = 7
        FULL_SYNC = 8
        ADD_RETURN_ROUTE = 9
        SETBACK_SET = 10
        POLL_NODE = 11
    End Enum

    <Serializable()> Friend Structure WakeUp_Object
        ''' <summary>
        ''' zd is a reference, so the structure carries the device object itself rather than a copy;
        ''' DateTime defaults to Date.MinValue until assigned.
        ''' </summary>
        Dim zd As clsZWaveDevice
        Dim DateTime As Date
    End Structure

    <Serializable()> Friend Enum SyncType
        ''' <summary>
        ''' Implicit counting makes From_Import 1, Light 2 and Full 3; RECALL_NODE (4) and
        ''' RefreshPollStatus (5) are explicit. A member inserted before Full would shift the
        ''' implicit values that follow it.
        ''' </summary>
        Undefined = 0
        From_Import '= 1
        Light '= 2
        Full '= 3
        RECALL_NODE = 4
        RefreshPollStatus = 5
    End Enum

    <Serializable()> Friend Enum transfer_modes
        ''' <summary>
        ''' SEND is 1 and RECEIVE is 2, so a fresh variable holds neither.
        ''' </summary>
        LAST_TRANSFER_SEND = 1
        LAST_TRANSFER_RECEIVE = 2
    End Enum

    ' Network Management Command Class
    ' OUT ZENSOR_NET_SC_BIND_REQUEST             0x01
    '  IN ZENSOR_NET_SC_BIND_ACCEPT              &H2
    '  IN ZENSOR_NET_SC_BIND_COMPLETE            &H3
    <Serializable()> Friend Enum ZW_ZENSOR_NET As Byte
        ''' <summary>
        ''' REQUEST 1, ACCEPT 2, COMPLETE 3, declared out of numeric order.
        ''' </summary>
        BIND_ACCEPT = &H2
        BIND_COMPLETE = &H3
        BIND_REQUEST = &H1
    End Enum

    ' Zip 6LOWPAN Command Class
    <Serializable()> Friend Enum ZW_ZIP_6LOWPAN As Byte
        ''' <summary>
        ''' The same two numbers as the first and subsequent fragment commands of
        ''' ZW_TRANSPORT_SERVICE.
        ''' </summary>
        LOWPAN_FIRST_FRAGMENT = &HC0 '192
        LOWPAN_SUBSEQUENT_FRAGMENT = &HE0 '224
    End Enum

    ' Zip Command Class
    '  OUT COMMAND_ZIP_PACKET						0x02
    <Serializable()> Friend Enum ZW_ZIP_SERVICES As Byte
        ''' <summary>
        ''' A single command, 2.
        ''' </summary>
        COMMAND_ZIP_PACKET = &H2
    End Enum

    ' Z-Wave Plus Info Command Class
    '  OUT INFO_GET	1
    '  IN INFO_REPORT &H2
    <Serializable()> Friend Enum ZW_ZWAVEPLUS_INFO As Byte
        ''' <summary>
        ''' GET (1) and REPORT (2) share this enum with role types 0 to 7 and node types 0 and 1, so
        ''' several names share each of 0, 1 and 2. Only the byte position in a frame tells a
        ''' command from a role or node type.
        ''' </summary>
        INFO_GET = &H1
        INFO_REPORT = &H2
        INFO_REPORT_ROLE_TYPE_CONTROLLER_CENTRAL_STATIC_V2 = &H0
        INFO_REPORT_ROLE_TYPE_CONTROLLER_SUB_STATIC_V2 = &H1
        INFO_REPORT_ROLE_TYPE_CONTROLLER_PORTABLE_V2 = &H2
        INFO_REPORT_ROLE_TYPE_CONTROLLER_PORTABLE_REPORTING_V2 = &H3
        INFO_REPORT_ROLE_TYPE_SLAVE_PORTABLE_V2 = &H4
        INFO_REPORT_ROLE_TYPE_SLAVE_ALWAYS_ON_V2 = &H5
        INFO_REPORT_ROLE_TYPE_SLAVE_SLEEPING_REPORTING_V2 = &H6
        INFO_REPORT_ROLE_TYPE_SLAVE_SLEEPING_LISTENING_V2 = &H7
        INFO_REPORT_NODE_TYPE_ZWAVEPLUS_NODE_V2 = &H0
        INFO_REPORT_NODE_TYPE_ZWAVEPLUS_FOR_IP_GATEWAY_V2 = &H1
    End Enum

    <Serializable()> Friend Enum ZWavePlus_Icon_Types As UShort
        ''' <summary>
        ''' The UShort values put a generic icon in the high byte and a specific icon in the low
        ''' byte: &amp;HC05 is generic &amp;H0C with specific 5, and &amp;HB01 is generic &amp;H0B
        ''' with specific 1. A low byte of &amp;HFF, as in &amp;HCFF and &amp;HDFF, marks the
        ''' multi-device icon of its group.
        ''' </summary>
        ICON_TYPE_UNASSIGNED = &H0
        ICON_TYPE_GENERIC_CENTRAL_CONTROLLER = &H100
        ICON_TYPE_GENERIC_DISPLAY_SIMPLE = &H200
        ICON_TYPE_GENERIC_DOOR_LOCK_KEYPAD = &H300
        ICON_TYPE_GENERIC_FAN_SWITCH = &H400
        ICON_TYPE_GENERIC_GATEWAY = &H500
        ICON_TYPE_GENERIC_LIGHT_DIMMER_SWITCH = &H600
        ICON_TYPE_GENERIC_ON_OFF_POWER_SWITCH = &H700
        ICON_TYPE_GENERIC_POWER_STRIP = &H800
        ICON_TYPE_GENERIC_REMOTE_CONTROL_AV = &H900
        ICON_TYPE_GENERIC_REMOTE_CONTROL_MULTI_PURPOSE = &HA00
        ICON_TYPE_GENERIC_REMOTE_CONTROL_SIMPLE = &HB00
        ICON_TYPE_SPECIFIC_REMOTE_CONTROL_SIMPLE_KEYFOB = &HB01
        ICON_TYPE_GENERIC_SENSOR_NOTIFICATION = &HC00
        ''' <summary>
        ''' The low bytes 1 to &amp;H0B in this group follow ZW_NOTIFICATION_TYPE from Smoke to
        ''' Clock.
        ''' </summary>
        ICON_TYPE_SPECIFIC_SENSOR_NOTIFICATION_SMOKE_ALARM = &HC01
        ICON_TYPE_SPECIFIC_SENSOR_NOTIFICATION_CO_ALARM = &HC02
        ICON_TYPE_SPECIFIC_SENSOR_NOTIFICATION_CO2_ALARM = &HC03
        ICON_TYPE_SPECIFIC_SENSOR_NOTIFICATION_HEAT_ALARM = &HC04
        ICON_TYPE_SPECIFIC_SENSOR_NOTIFICATION_WATER_ALARM = &HC05
        ICON_TYPE_SPECIFIC_SENSOR_NOTIFICATION_ACCESS_CONTROL = &HC06
        ICON_TYPE_SPECIFIC_SENSOR_NOTIFICATION_HOME_SECURITY = &HC07
        ICON_TYPE_SPECIFIC_SENSOR_NOTIFICATION_POWER_MANAGEMENT = &HC08
        ICON_TYPE_SPECIFIC_SENSOR_NOTIFICATION_SYSTEM = &HC09
        ICON_TYPE_SPECIFIC_SENSOR_NOTIFICATION_EMERGENCY_ALARM = &HC0A
        ICON_TYPE_SPECIFIC_SENSOR_NOTIFICATION_CLOCK = &HC0B
        ICON_TYPE_SPECIFIC_SENSOR_NOTIFICATION_MULTIDEVICE = &HCFF
        ICON_TYPE_GENERIC_SENSOR_MULTILEVEL = &HD00
        ''' <summary>
        ''' The low bytes &amp;H01 to &amp;H22 follow ZW_Multilevel_Sensor_Type: AIR_TEMPERATURE is
        ''' &amp;HD01 and type 1, and TARGET_TEMPERATURE is &amp;HD22 and type &amp;H22. &amp;HD15
        ''' is named here, though the sensor type list has no &amp;H15.
        ''' </summary>
        ICON_TYPE_SPECIFIC_SENSOR_MULTILEVEL_AIR_TEMPERATURE = &HD01
        ICON_TYPE_SPECIFIC_SENSOR_MULTILEVEL_GENERAL_PURPOSE_VALUE = &HD02
        ICON_TYPE_SPECIFIC_SENSOR_MULTILEVEL_LUMINANCE = &HD03
        ICON_TYPE_SPECIFIC_SENSOR_MULTILEVEL_POWER = &HD04
        ICON_TYPE_SPECIFIC_SENSOR_MULTILEVEL_HUMIDITY = &HD05
        ICON_TYPE_SPECIFIC_SENSOR_MULTILEVEL_VELOCITY = &HD06
        ICON_TYPE_SPECIFIC_SENSOR_MULTILEVEL_DIRECTION = &HD07
        ICON_TYPE_SPECIFIC_SENSOR_MULTILEVEL_ATMOSPHERIC_PRESSURE = &HD08
        ICON_TYPE_SPECIFIC_SENSOR_MULTILEVEL_BAROMETRIC_PRESSURE = &HD09
        ICON_TYPE_SPECIFIC_SENSOR_MULTILEVEL_SOLOR_RADIATION = &HD0A
        ICON_TYPE_SPECIFIC_SENSOR_MULTILEVEL_DEW_POINT = &HD0B
        ICON_TYPE_SPECIFIC_SENSOR_MULTILEVEL_RAIN_RATE = &HD0C
        ICON_TYPE_SPECIFIC_SENSOR_MULTILEVEL_TIDE_LEVEL = &HD0D
        ICON_TYPE_SPECIFIC_SENSOR_MULTILEVEL_WEIGHT = &HD0E
        ICON_TYPE_SPECIFIC_SENSOR_MULTILEVEL_VOLTAGE = &HD0F
        ICON_TYPE_SPECIFIC_SENSOR_MULTILEVEL_CURRENT = &HD10
        ICON_TYPE_SPECIFIC_SENSOR_MULTILEVEL_CO2_LEVEL = &HD11
        ICON_TYPE_SPECIFIC_SENSOR_MULTILEVEL_AIR_FLOW = &HD12
        ICON_TYPE_SPECIFIC_SENSOR_MULTILEVEL_TANK_CAPACITY = &HD13
        ICON_TYPE_SPECIFIC_SENSOR_MULTILEVEL_DISTANCE = &HD14
        ICON_TYPE_SPECIFIC_SENSOR_MULTILEVEL_ANGLE_POSITION = &HD15
        ICON_TYPE_SPECIFIC_SENSOR_MULTILEVEL_ROTATION = &HD16
        ICON_TYPE_SPECIFIC_SENSOR_MULTILEVEL_WATER_TEMPERATURE = &HD17
        ICON_TYPE_SPECIFIC_SENSOR_MULTILEVEL_SOIL_TEMPERATURE = &HD18
        ICON_TYPE_SPECIFIC_SENSOR_MULTILEVEL_SEISMIC_INTENSITY = &HD19
        ICON_TYPE_SPECIFIC_SENSOR_MULTILEVEL_SEISMIC_MAGNITUDE = &HD1A
        ICON_TYPE_SPECIFIC_SENSOR_MULTILEVEL_ULTRAVIOLET = &HD1B
        ICON_TYPE_SPECIFIC_SENSOR_MULTILEVEL_ELECTRICAL_RESISTIVITY = &HD1C
        ICON_TYPE_SPECIFIC_SENSOR_MULTILEVEL_ELECTRICAL_CONDUCTIVITY = &HD1D
        ICON_TYPE_SPECIFIC_SENSOR_MULTILEVEL_LOUDNESS = &HD1E
        ICON_TYPE_SPECIFIC_SENSOR_MULTILEVEL_MOISTURE = &HD1F
        ICON_TYPE_SPECIFIC_SENSOR_MULTILEVEL_FREQUENCY = &HD20
        ICON_TYPE_SPECIFIC_SENSOR_MULTILEVEL_TIME = &HD21
        ICON_TYPE_SPECIFIC_SENSOR_MULTILEVEL_TARGET_TEMPERATURE = &HD22
        ICON_TYPE_SPECIFIC_SENSOR_MULTILEVEL_MULTIDEVICE = &HDFF
        ICON_TYPE_GENERIC_SET_TOP_BOX = &HE00
        ICON_TYPE_GENERIC_SIREN = &HF00
        ICON_TYPE_GENERIC_SUB_ENERGY_METER = &H1000
        ICON_TYPE_GENERIC_SUB_SYSTEM_CONTROLLER = &H1100
        ICON_TYPE_GENERIC_THERMOSTAT_HVAC = &H1200
        ICON_TYPE_GENERIC_THERMOSTAT_SETBACK = &H1300
        ICON_TYPE_GENERIC_TV = &H1400
        ICON_TYPE_GENERIC_VALVE_OPEN_CLOSE = &H1500
        ICON_TYPE_GENERIC_WALL_CONTROLLER = &H1600
        ICON_TYPE_GENERIC_WHOLE_HOME_METER_SIMPLE = &H1700
        ICON_TYPE_GENERIC_WINDOW_COVERING_NO_POSITION_ENDPOINT = &H1800
        ICON_TYPE_GENERIC_WINDOW_COVERING_ENDPOINT_AWARE = &H1900
        ICON_TYPE_GENERIC_WINDOW_COVERING_POSITION_ENDPOINT_AWARE = &H1A00
    End Enum

    ' Z-Wave protocol commands
    <Serializable()> Friend Enum ZWAVE_CMD_CLASS As Byte
        ''' <summary>
        ''' The protocol commands are declared out of numeric order, with explicit values spread
        ''' between &amp;H0 and &amp;H22, leaving gaps.
        ''' </summary>
        ACCEPT_LOST = &H17
        ASSIGN_ID = &H3
        ASSIGN_RETURN_ROUTE = &HC
        CMD_ASSIGN_SUC_RETURN_ROUTE = &H14
        CMD_AUTOMATIC_CONTROLLER_UPDATE_START = &H10
        CMD_NODES_EXIST = &H1F
        CMD_NODES_EXIST_REPLY = &H20
        CMD_SET_NWI_MODE = &H22
        COMMAND_COMPLETE = &H7
        FIND_NODES_IN_RANGE = &H4
        GET_NODES_IN_RANGE = &H5
        LOST = &H16
        NEW_NODE_REGISTERED = &HD
        NEW_RANGE_REGISTERED = &HE
        NODE_INFO = &H1
        NODE_RANGE_INFO = &H6
        ZWAVE_CMD_NOP = &H0
        CMD_NOP_POWER = &H18
        REQUEST_NODE_INFO = &H2
        ZWAVE_CMD_RESERVE_NODE_IDS = &H19
        CMD_RESERVED_IDS = &H1A
        CMD_SET_SUC = &H12
        CMD_SET_SUC_ACK = &H13
        CMD_STATIC_ROUTE_REQUEST = &H15
        CMD_SUC_NODE_ID = &H11
        TRANSFER_END = &HB
        TRANSFER_NEW_PRIMARY_COMPLETE = &HF
        TRANSFER_NODE_INFO = &H9
        TRANSFER_PRESENTATION = &H8
        TRANSFER_RANGE_INFO = &HA
    End Enum

    Friend Enum ReceiveStatus
        ''' <summary>
        ''' The values resolve regardless of declaration order: RoutedBusy 1, LowPower 2, Broad 4,
        ''' Multi 8, so Mask = 4 + 8 = 12 selects the broadcast and multicast bits. A status of
        ''' &amp;H05 And Mask gives 4, which reads as Broad. [Single] (0) is what remains when
        ''' neither bit is set; it needs brackets because Single is a keyword.
        ''' </summary>
        [Single] = 0
        Broad = LowPower * 2
        Multi = Broad * 2
        RoutedBusy = 1
        LowPower = RoutedBusy * 2
        Mask = Broad + Multi
    End Enum

    Friend Structure ZW_Response_Frame_Keys
        Dim FuncID As Zensys.ZWave.Enums.FUNC
        ''' <summary>
        ''' A fresh value has SendID 0; the two fields are set together to form one key.
        ''' </summary>
        Dim SendID As Byte
    End Structure

    <Serializable()> Friend Structure ZWExecSet
        ''' <summary>
        ''' Bundles one device command. Data is an array reference shared by copies of the
        ''' structure, and zd is a device reference. Result defaults to False and SetValueSuccess to
        ''' 0 until they are assigned.
        ''' </summary>
        Dim CAPI As HomeSeerAPI.CAPI.CAPIControl
        Dim CC As Zensys.ZWave.CommandClasses.Types
        Dim Node As Integer
        Dim Instance As Integer
        Dim zd As clsZWaveDevice ' Just a pass
        Dim Do_Update As Boolean
        Dim Data() As Byte
        Dim Result As Boolean
        Dim SetValueSuccess As Double ' Supporting switch level, thermostat level, etc...
    End Structure

    <Serializable()> Friend Structure ZWAPINodes
        Dim ZWAPI As ZWaveAPI
        ''' <summary>
        ''' colNodes is Nothing in a fresh value; Byte elements cover node numbers up to MAX_NODES
        ''' (232).
        ''' </summary>
        Dim colNodes As List(Of Byte)
    End Structure

    <Serializable()> Friend Structure ZHealthStat
        ''' <summary>
        ''' The success and failure counters are Integer and start at 0 in a fresh value; Controller
        ''' and NodePresent start False.
        ''' </summary>
        Dim DeviceName As String
        Dim NodePresent As Boolean
        Dim RNNUSuccess As Integer
        Dim RNNUFailure As Integer
        Dim NOPSuccess As Integer
        Dim NOPFailure As Integer
        Dim Controller As Boolean
    End Structure

    ' These are for LW route interface only
    <Serializable()> Friend Enum ARR_Returns
        ''' <summary>
        ''' Implicit numbering after Successful (1) gives ARR_Error 2, ARR_NoRoute 3, ARR_Not_Done 4
        ''' and ARR_Not_Applicable 5, then Invalid_Environment 8, Controller_No_Function 9 and
        ''' Unknown 99. RNNU_ARR_Returns gives its matching members the same numbers.
        ''' </summary>
        Successful = 1
        ARR_Error
        ARR_NoRoute
        ARR_Not_Done
        ARR_Not_Applicable

        Invalid_Environment = 8
        Controller_No_Function
        Unknown = 99
    End Enum

    <Serializable()> Public Enum RNNU_ARR_Returns
        ''' <summary>
        ''' The numbers line up with ARR_Returns: 2 is an ARR error, 3 no route, 4 not done, 5 not
        ''' applicable, and 8 and 9 the environment and controller cases. 6, 7 and 10 have no
        ''' ARR_Returns counterpart. Public, so visible outside the assembly.
        ''' </summary>
        Successful = 1  'ARR_Success
        RNNU_Success_ARR_Error = 2
        RNNU_Success_ARR_NoRoute = 3
        RNNU_Success_ARR_Not_Applicable = 5

        RNNU_NoStart_ARR_Not_Done = 4
        RNNU_Error_ARR_Not_Done = 6
        RNNU_Success_ARR_Not_Done = 7

        Invalid_Environment = 8
        Controller_No_Function = 9
        RNNU_Cannot_Reach = 10
        Unknown = 99
    End Enum

    <Serializable()> Friend Enum ZWave_Node_Speed
        ''' <summary>
        ''' The same 0 to 3 as RF_Speed and LWR_Route_Speed, but Integer-based.
        ''' </summary>
        Unknown = 0
        Speed_9600 = 1
        Speed_40000 = 2
        Speed_100000 = 3
    End Enum

    <Serializable()> Friend Enum eNeighbor_Rating
        ''' <summary>
        ''' Ratings rise with the number, so a comparison such as &gt;= Acceptable orders them;
        ''' Unknown (0) is the default.
        ''' </summary>
        Unknown = 0
        Poor = 1
        Acceptable = 2
        Excellent = 3
    End Enum

    Friend Structure strNeighbor_Rating
        ''' <summary>
        ''' The Byte counts top out at 255, above MAX_NODES (232), so node totals fit.
        ''' </summary>
        Dim Rating As eNeighbor_Rating
        Dim NetNodes As Byte
        Dim NetNodesSameIF As Byte
        Dim Neighbors As Byte
    End Structure

    Friend Structure strAssInfo
        Dim Name As String
        Dim Ref As Integer
        Dim Group As Byte
        Dim Node As Byte
        Dim Endpoint As Byte
        ''' <summary>
        ''' EndPointList is a non-generic SortedList, so its keys and values are Object and need
        ''' casts when read. It is Nothing in a fresh value and shared between copies of the
        ''' structure.
        ''' </summary>
        Dim EndPointList As SortedList
    End Structure

    <Serializable()> Friend Enum ZWaveActions
        ''' <summary>
        ''' Two blocks, 1 to 13 and 101 to 102. The values are explicit, so new actions can be added
        ''' without moving existing ones.
        ''' </summary>
        Add_HomeSeer_Association = 1
        Remove_HomeSeer_Association = 2

        Get_Node_Name = 3
        Program_Node_Name = 4

        Get_Node_Location = 5
        Program_Node_Location = 6

        Get_Classes = 7

        Get_Level = 8
        Get_Protection = 9
        Get_Indicator = 10
        Get_Alarm = 11

        Get_Association = 12
        Get_Version = 13

        Add_Association = 101
        Remove_Association = 102
    End Enum

    <Serializable()> Friend Enum ZWave_EventAction_Type
        ''' <summary>
        ''' 13 is skipped, and 16 and 17 are declared after the 100–103 block. Every value is
        ''' explicit, so the numbering does not follow declaration order.
        ''' </summary>
        ZW_All_On = 1
        ZW_All_Off = 2
        ZW_Scene_On = 3
        ZW_Scene_Off = 4
        ZW_Protection = 5
        ZW_PollNode = 6
        ZW_Reset_Meter = 7
        ZW_Set_Meter_Rate = 8
        ZW_Set_User_Code = 9
        ZW_Remove_User_Code = 10
        ZW_Suspend_Polling = 11
        ZW_Resume_Polling = 12
        ZW_Set_Configuration = 14
        ZW_Send_Infrared = 15
        ' Cooper Sends

        ZW_LED_On = 100
        ZW_LED_Off = 101
        ZW_Panic_Mode_On = 102
        ZW_Panic_Mode_Off = 103
        ZW_Turn_On = 16
        ZW_Turn_Off = 17
    End Enum

    <Serializable()> Friend Enum Leviton_LED_Mask
        ''' <summary>
        ''' Red uses the high nibble and green the low nibble, with the top LED in bit 4 or bit 0.
        ''' Each amber value is red Or green for the same LED: Amber_2_Set = &amp;H20 Or &amp;H2 =
        ''' &amp;H22, and Amber_ALL_Set (&amp;HFF) is Red_ALL_Set Or Green_ALL_Set.
        ''' </summary>
        Red_1_Top_Set = &H10
        Red_2_Set = &H20
        Red_3_Set = &H40
        Red_4_Bottom_Set = &H80
        Green_1_Top_Set = &H1
        Green_2_Set = &H2
        Green_3_Set = &H4
        Green_4_Bottom_Set = &H8
        Amber_1_Top_Set = &H11
        Amber_2_Set = &H22
        Amber_3_Set = &H44
        Amber_4_Bottom_Set = &H88
        Red_ALL_Set = &HF0
        Green_ALL_Set = &HF
        Amber_ALL_Set = &HFF
    End Enum

    <Serializable()> Friend Enum PluginSubTypes
        ''' <summary>
        ''' The subtypes are 10 to 12, so an unset value of 0 matches none.
        ''' </summary>
        Root_Node = 10
        Child_Node = 11
        Controller = 12
    End Enum

    <Serializable()> Friend Enum Program_NodeName_Function
        ''' <summary>
        ''' Both (3) is Name Or Location (1 Or 2), so a test such as (value And Location) &lt;&gt; 0
        ''' holds for Location and for Both.
        ''' </summary>
        Name = 1
        Location = 2
        Both = 3
    End Enum

    <Serializable()> Friend Enum enum_Get_Node_List
        ''' <summary>
        ''' By_Name is 0, so a fresh variable selects it.
        ''' </summary>
        By_Name = 0
        By_NodeNumber = 1
    End Enum

    Friend Enum InitActionMode
        ''' <summary>
        ''' Explicit values 0 to 3, with IDLE as the default.
        ''' </summary>
        IDLE = 0
        START = 1
        EXECUTE = 2
        WAITING_FROM_UI = 3
    End Enum

    <Serializable()> Friend Enum saved_zw_scene_mode
        ''' <summary>
        ''' Device is 1 and Scene is 2, so a zeroed value is neither.
        ''' </summary>
        Device = 1
        Scene = 2
    End Enum

    <Serializable()> Friend Structure ScenePair
        ''' <summary>
        ''' Mixes plain values (Level, Node, Instance, SceneNumber) with the device reference zd,
        ''' which copies share. Do_Update and SetValueIfSuccess default to False and 0.
        ''' </summary>
        Dim Level As Double
        Dim Node As Byte
        Dim Instance As Integer
        Dim SceneNumber As Byte

        Dim zd As clsZWaveDevice
        Dim Do_Update As Boolean
        Dim SetValueIfSuccess As Double
    End Structure

    Friend Enum zwave_operation
        ''' <summary>
        ''' learning starts at 1 and the rest count on to 3, so 0 means no operation and is not a
        ''' member.
        ''' </summary>
        learning = 1
        resetting
        busy
    End Enum

    Friend Enum TripleBoolean
        ''' <summary>
        ''' Starts at 1: f_False 1, t_True 2, e_Error 3. A fresh variable holds 0, which is none of
        ''' the three, and the numbers do not match Boolean's False and True.
        ''' </summary>
        f_False = 1
        t_True
        e_Error
    End Enum

    <Serializable()> Friend Enum All_None_Nothing
        ''' <summary>
        ''' Implicit values 0 to 3, with Add_All as the default.
        ''' </summary>
        Add_All
        Add_Blank
        Add_Blank_and_All
        Add_Nothing
    End Enum

    <Serializable()> Friend Enum ZwaveInterfaceType
        ''' <summary>
        ''' Explicit numbers, declared out of order: SERIAL 1, ETHERNET 2, USB_HID 3, and 4 for the
        ''' USB member declared second.
        ''' </summary>
        SERIAL = 1
        USB_FTDI_Cooper = 4
        ETHERNET = 2
        USB_HID = 3
    End Enum

    <Serializable()> Friend Enum eWaitOrNot
        ''' <summary>
        ''' Wait is 1 and implicit counting makes DoNotWait 2. NoWait is an alias of 2, and
        ''' InitialWaitOnly is 3. A fresh variable holds 0, which is not a member.
        ''' </summary>
        Wait = 1
        DoNotWait  'Returns with empty string value
        NoWait = DoNotWait
        InitialWaitOnly = 3
    End Enum

    <Serializable()> Friend Enum eRequestNodeLevel_Result
        ''' <summary>
        ''' Undefined is 0, then Success 1 up to No_Wait_No_Result 5 by implicit counting; a new
        ''' strRequestNodeLevel_Return starts at Undefined.
        ''' </summary>
        Undefined = 0
        Success
        Failed_Environment
        Failed_Busy
        Failed
        No_Wait_No_Result  ' DoNotWait
    End Enum

    Friend Enum StartStopLevel
        ''' <summary>
        ''' Undefined 0, then Start_Up 1, Start_Down 2 and Stop_Now 3.
        ''' </summary>
        Undefined = 0
        Start_Up
        Start_Down
        Stop_Now
    End Enum

    Friend Enum eStartLevel
        ''' <summary>
        ''' Both members are negative, so neither can equal a level of zero or above.
        ''' </summary>
        Undefined = -1
        UseDevice = -2
    End Enum

    Friend Enum PollNode_or_GetLevel
        ''' <summary>
        ''' Implicit values 0 to 2, so a fresh value is Poll_Node, not Do_Nothing.
        ''' </summary>
        Poll_Node
        Get_Level
        Do_Nothing
    End Enum

    ''' <summary>
    ''' Scene Types
    ''' </summary>
    <Serializable()> Friend Enum ZWave_Scene_Type
        ''' <summary>
        ''' Implicit numbering runs from NotAScene (0) to Standalone (4). The three aliases at the
        ''' end repeat 0, 1 and 3, so ToString on those values may return either name.
        ''' </summary>
        NotAScene
        Manual
        SavedHSDevice
        Aspire
        Standalone
        ZWave_Unknown_Scene = NotAScene
        ZWave_Controller_Scene = Manual
        ZWave_Aspire_Scene = Aspire
    End Enum

    <Serializable()> Friend Enum ZwaveInterfaceModel
        ''' <summary>
        ''' Explicit, sparse numbers from 0 to 38, declared out of numeric order (25 appears before
        ''' 11); a_NONE (0) is the default. A new model needs an unused number, such as 7 or 9, to
        ''' avoid sharing a value.
        ''' </summary>
        a_NONE = 0
        ZNET = 1

        AEON_LABS = 2
        INTERNAL = 3
        HS_UZB = 4
        b_ZTROLLER_SERIAL = 5
        ZWAVE_ME_UZB = 6
        HOMEPRO_ZCU201 = 8
        COOPER_ASPIRE_RF232 = 14

        SIGMA_UZB = 25

        ControlThink = 11

        COOPER_ASPIRE_USB = 17
        HOMESEER_SMARTSTICK = 19
        INTERMATIC_CA8700 = 20
        INTERMATIC_HA22 = 23

        WAYNE_DALTON_USB = 29

        c_COMPORT = 32
        d_ETHERNET = 35
        UZB1_Aeotec = 36
        HS_100 = 37
        Z_STICK_Aeotec = 38
    End Enum

    <Serializable()> Friend Structure ZWVersionInfo
        ''' <summary>
        ''' VerMajor and ZDK are Single and VerMinor is Int16; Beta and Patch are Nothing in a fresh
        ''' value.
        ''' </summary>
        Dim VerMajor As Single
        Dim VerMinor As Int16
        Dim Beta As String
        Dim Patch As String
        Dim ZDK As Single
    End Structure

    Friend Enum Schlage_Lock_Enum
        ''' <summary>
        ''' Version1 is 0, After_Version1 1 and Unknown 2, so a fresh variable reads Version1, not
        ''' Unknown.
        ''' </summary>
        Version1
        After_Version1
        Unknown
    End Enum

    Friend Enum Schlage_Decode_Enum
        Product
        Version
    End Enum

    <Serializable()> Friend Enum command_type_values
        ''' <summary>
        ''' Implicit numbering gives EXEC_DEVICE 0 through ERASE_CONTROLLER 19 (for example
        ''' REQUEST_NEIGHBOR_UPDATE 5, START_REPLICATION_SEND 10, GET_NODEINFO 15). A member
        ''' inserted in the middle renumbers every member after it, which changes the meaning of any
        ''' value saved or serialized as a number.
        ''' </summary>
        EXEC_DEVICE
        POLL_NODE
        SEND_RAW_BYTES_MULTI
        START_REPLICATION_RECV

        GET_NODE_LEVEL
        REQUEST_NEIGHBOR_UPDATE
        REQUEST_NEIGHBOR_UPDATE_FULL_PROCESS
        REQUEST_NEIGHBOR_UPDATE_FULL_PROCESS_Quietly
        REQUEST_NEIGHBOR_UPDATE_NoARR_PROCESS
        REQUEST_NEIGHBOR_UPDATE_NoARR_PROCESS_Quietly

        START_REPLICATION_SEND
        GET_ROUTING_INFO
        ADD_RETURN_ROUTES
        ADD_SUC_RETURN_ROUTES
        START_REPLICATION_SEND_MAKE_PRIMARY
        GET_NODEINFO
        SET_INDICATOR
        GET_INDICATOR
        GET_CONTROLLER_INFO
        ERASE_CONTROLLER
    End Enum

    <Serializable()> Friend Enum ZWCRC16Trans
        ''' <summary>
        ''' Undefined (0) is the default, which puts the two real states at 1 and 2.
        ''' </summary>
        Undefined
        CRC16
        UnEncapped
    End Enum

    <Serializable()> Friend Enum ZWSecureTrans
        ''' <summary>
        ''' As with the CRC16 enum above, Undefined (0) is the default and the two real states are 1
        ''' and 2.
        ''' </summary>
        Undefined
        Secure
        UnSecured
    End Enum

    ' Used by Cooper
    <Serializable()> Friend Enum cooper_days
        ''' <summary>
        ''' Monday 0 to Sunday 6, then Everyday 7, WeekDay 8 and Weekend 9. ZW_CLOCK_Days counts
        ''' Monday from 1, so a day moved between the two enums shifts by one.
        ''' </summary>
        Monday = 0
        Tuesday
        Wednesday
        Thursday
        Friday
        Saturday
        Sunday
        Everyday
        WeekDay
        Weekend
    End Enum

    <Serializable()> Friend Enum cooper_event_types
        ''' <summary>
        ''' OneTime is 0, so a fresh variable holds the one-time type.
        ''' </summary>
        OneTime = 0
        Rcurring = 1
    End Enum

    <Serializable()> Friend Enum eDevice_File_Fields
        ''' <summary>
        ''' Each prefix number equals the member value, 0 to 14, so the fields are numbered in
        ''' declared order; a new field at the end takes 15 without disturbing the others.
        ''' </summary>
        a00_Cert_ID = 0
        a01_MFG_Product_Model       ' Device / Installer Name
        a02_MFG_Name
        a03_MFG_ID
        a04_Prod_ID
        a05_Prod_Type
        a06_ZWave_Version
        a07_Library_Type
        a08_Device_Type
        a09_Role_Type
        a10_Frequency_Region
        a11_User_Icon
        a12_Installer_Icon
        a13_Product_Name            'Marketing Name
        a14_Product_Description
    End Enum

    <Serializable()> Friend Enum eZWFrequency As Byte
        ''' <summary>
        ''' Region codes fall in three groups, &amp;H00 to &amp;H0A, &amp;H1A to &amp;H1C and
        ''' &amp;H64 to &amp;H69, with &amp;HFF for not set. A fresh variable is 0, which is
        ''' EU_Europe, not _Not_Set_.
        ''' </summary>
        EU_Europe = &H0
        US_North_America = &H1
        ANZ_Australia_NewZealand = &H2
        HK_HongKong = &H3
        MY_Malaysia = &H8
        IN_India = &H9
        JP_Japan = &HA
        RU_Russia = &H1A
        IL_Israel = &H1B
        KR_Korea = &H1C
        _SG_Singapore = &H64
        _BR_Brazil = &H65
        _SA_SouthAfrica = &H66
        _UAE_UAE = &H67
        _MX_Mexico = &H68
        _CH_China = &H69
        _Not_Set_ = &HFF
    End Enum

    <Serializable()> Friend Structure strDeviceData
        ''' <summary>
        ''' A fresh value has Valid False, Prod_Freq 0 (EU_Europe rather than _Not_Set_), every
        ''' number 0, and every String and Prod_Categories Nothing. Check Valid before reading the
        ''' rest.
        ''' </summary>
        Dim Valid As Boolean

        Dim Cert_ID As String

        ''' <summary>
        ''' MFG, Prod_Type and Prod_ID are UInt16, holding 0 to 65535.
        ''' </summary>
        Dim MFG As UInt16
        Dim Prod_Type As UInt16
        Dim Prod_ID As UInt16

        Dim Prod_SKU As String
        Dim Prod_Freq As eZWFrequency

        ''' <summary>
        ''' Int16, so the largest interval it can hold is 32767.
        ''' </summary>
        Dim Poll_Interval As Int16

        Dim Prod_Image As String
        Dim Prod_Image_Large As String

        ''' <summary>
        ''' Copying the structure copies only the list reference, so both copies add to and read the
        ''' same list.
        ''' </summary>
        Dim Prod_Categories As List(Of String)
        Dim Prod_Name As String
        Dim Prod_Model As String
        Dim MFG_Name As String

        Dim ZWave_Version As String
        Dim ZWave_Library_Type As String
        Dim ZWave_Device_Type As String
        Dim ZWave_Role_Type As String

        Dim Prod_Description As String
    End Structure

    Friend Enum enumOptomizeAllStatus
        ''' <summary>
        ''' Inactive 0 to Aborted 5, then In_Progress_000 at 10000. Each In_Progress_n is 10000 + n,
        ''' so In_Progress_042 is 10042 and In_Progress_250 is 10250; the values 10251 to 10999 have
        ''' no names.
        ''' </summary>
        Inactive
        Starting
        Complete_All_OK
        Complete_Some_Failed
        Incomplete_Error
        Aborted
        In_Progress_000 = 10000
        In_Progress_001
        In_Progress_002
        In_Progress_003
        In_Progress_004
        In_Progress_005
        In_Progress_006
        In_Progress_007
        In_Progress_008
        In_Progress_009
        In_Progress_010
        In_Progress_011
        In_Progress_012
        In_Progress_013
        In_Progress_014
        In_Progress_015
        In_Progress_016
        In_Progress_017
        In_Progress_018
        In_Progress_019
        In_Progress_020
        In_Progress_021
        In_Progress_022
        In_Progress_023
        In_Progress_024
        In_Progress_025
        In_Progress_026
        In_Progress_027
        In_Progress_028
        In_Progress_029
        In_Progress_030
        In_Progress_031
        In_Progress_032
        In_Progress_033
        In_Progress_034
        In_Progress_035
        In_Progress_036
        In_Progress_037
        In_Progress_038
        In_Progress_039
        In_Progress_040
        In_Progress_041
        In_Progress_042
        In_Progress_043
        In_Progress_044
        In_Progress_045
        In_Progress_046
        In_Progress_047
        In_Progress_048
        In_Progress_049
        In_Progress_050
        In_Progress_051
        In_Progress_052
        In_Progress_053
        In_Progress_054
        In_Progress_055
        In_Progress_056
        In_Progress_057
        In_Progress_058
        In_Progress_059
        In_Progress_060
        In_Progress_061
        In_Progress_062
        In_Progress_063
        In_Progress_064
        In_Progress_065
        In_Progress_066
        In_Progress_067
        In_Progress_068
        In_Progress_069
        In_Progress_070
        In_Progress_071
        In_Progress_072
        In_Progress_073
        In_Progress_074
        In_Progress_075
        In_Progress_076
        In_Progress_077
        In_Progress_078
        In_Progress_079
        In_Progress_080
        In_Progress_081
        In_Progress_082
        In_Progress_083
        In_Progress_084
        In_Progress_085
        In_Progress_086
        In_Progress_087
        In_Progress_088
        In_Progress_089
        In_Progress_090
        In_Progress_091
        In_Progress_092
        In_Progress_093
        In_Progress_094
        In_Progress_095
        In_Progress_096
        In_Progress_097
        In_Progress_098
        In_Progress_099
        In_Progress_100
        In_Progress_101
        In_Progress_102
        In_Progress_103
        In_Progress_104
        In_Progress_105
        In_Progress_106
        In_Progress_107
        In_Progress_108
        In_Progress_109
        In_Progress_110
        In_Progress_111
        In_Progress_112
        In_Progress_113
        In_Progress_114
        In_Progress_115
        In_Progress_116
        In_Progress_117
        In_Progress_118
        In_Progress_119
        In_Progress_120
        In_Progress_121
        In_Progress_122
        In_Progress_123
        In_Progress_124
        In_Progress_125
        In_Progress_126
        In_Progress_127
        In_Progress_128
        In_Progress_129
        In_Progress_130
        In_Progress_131
        In_Progress_132
        In_Progress_133
        In_Progress_134
        In_Progress_135
        In_Progress_136
        In_Progress_137
        In_Progress_138
        In_Progress_139
        In_Progress_140
        In_Progress_141
        In_Progress_142
        In_Progress_143
        In_Progress_144
        In_Progress_145
        In_Progress_146
        In_Progress_147
        In_Progress_148
        In_Progress_149
        In_Progress_150
        In_Progress_151
        In_Progress_152
        In_Progress_153
        In_Progress_154
        In_Progress_155
        In_Progress_156
        In_Progress_157
        In_Progress_158
        In_Progress_159
        In_Progress_160
        In_Progress_161
        In_Progress_162
        In_Progress_163
        In_Progress_164
        In_Progress_165
        In_Progress_166
        In_Progress_167
        In_Progress_168
        In_Progress_169
        In_Progress_170
        In_Progress_171
        In_Progress_172
        In_Progress_173
        In_Progress_174
        In_Progress_175
        In_Progress_176
        In_Progress_177
        In_Progress_178
        In_Progress_179
        In_Progress_180
        In_Progress_181
        In_Progress_182
        In_Progress_183
        In_Progress_184
        In_Progress_185
        In_Progress_186
        In_Progress_187
        In_Progress_188
        In_Progress_189
        In_Progress_190
        In_Progress_191
        In_Progress_192
        In_Progress_193
        In_Progress_194
        In_Progress_195
        In_Progress_196
        In_Progress_197
        In_Progress_198
        In_Progress_199
        In_Progress_200
        In_Progress_201
        In_Progress_202
        In_Progress_203
        In_Progress_204
        In_Progress_205
        In_Progress_206
        In_Progress_207
        In_Progress_208
        In_Progress_209
        In_Progress_210
        In_Progress_211
        In_Progress_212
        In_Progress_213
        In_Progress_214
        In_Progress_215
        In_Progress_216
        In_Progress_217
        In_Progress_218
        In_Progress_219
        In_Progress_220
        In_Progress_221
        In_Progress_222
        In_Progress_223
        In_Progress_224
        In_Progress_225
        In_Progress_226
        In_Progress_227
        In_Progress_228
        In_Progress_229
        In_Progress_230
        In_Progress_231
        In_Progress_232
        In_Progress_233
        In_Progress_234
        In_Progress_235
        In_Progress_236
        In_Progress_237
        In_Progress_238
        In_Progress_239
        In_Progress_240
        In_Progress_241
        In_Progress_242
        In_Progress_243
        In_Progress_244
        In_Progress_245
        In_Progress_246
        In_Progress_247
        In_Progress_248
        In_Progress_249
        In_Progress_250
        ''' <summary>
        ''' InProgress10000 repeats 10000, the value of In_Progress_000, so ToString may give either
        ''' name; InProgress11000 sits at 11000, past the last numbered step.
        ''' </summary>
        InProgress10000 = In_Progress_000
        InProgress11000 = 11000
    End Enum

    ''' <summary>
    ''' Serial API function ids used as Response keys by the controller handlers (ZWaveAPI_RR_AddRemoveNode_PowerLevel.vb).
    ''' IDENTIFY_NODE is the older name of GET_NODE_PROTOCOL_INFO.
    ''' </summary>
    <Serializable()> Friend Enum ZW_Functions As Byte
        ''' <summary>
        ''' Listed in numeric order from 5 to &amp;HBE; &amp;HBD is skipped between
        ''' ZW_ARE_NODES_NEIGHBORS and ZW_SEND_TEST_FRAME.
        ''' </summary>
        GET_CONTROLLER_CAPABILITIES = &H5
        ZW_RF_POWER_LEVEL_SET = &H17
        IDENTIFY_NODE = &H41
        ZW_ADD_NODE_TO_NETWORK = &H4A
        ZW_REMOVE_NODE_FROM_NETWORK = &H4B
        ZW_IS_NODE_WITHIN_DIRECT_RANGE = &H5D
        ZW_IS_FAILED_NODE = &H62
        ZW_GET_LAST_WORKING_ROUTE = &H92
        ZW_SET_LAST_WORKING_ROUTE = &H93
        ZW_RF_POWER_LEVEL_GET = &HBA
        ZW_GET_NEIGHBOR_COUNT = &HBB
        ZW_ARE_NODES_NEIGHBORS = &HBC
        ZW_SEND_TEST_FRAME = &HBE
    End Enum

    ''' <summary>
    ''' Receive status byte of APPLICATION_COMMAND_HANDLER frames that are not passed on.
    ''' </summary>
    <Serializable()> Friend Enum ZW_Not_Listening_Message As Byte
        ''' <summary>
        ''' The single member &amp;HFF equals NODE_BROADCAST and SWITCHED_ON; only the field it is
        ''' read from tells them apart.
        ''' </summary>
        BASIC_NOT_LISTENING = &HFF
    End Enum

    <Serializable()> Friend Enum BasicType As Byte
        ''' <summary>
        ''' Basic types 1 to 4; 0 is not a type.
        ''' </summary>
        Controller = &H1
        Static_Controller = &H2
        Slave = &H3
        Routing_Slave = &H4
    End Enum

    <Serializable()> Friend Enum Manufacturer_ID As Integer
        ''' <summary>
        ''' Integer-based and sparse, so a manufacturer id not in the list converts without error
        ''' but has no name.
        ''' </summary>
        HomeSeer_Technologies = &HC
        Express_Controls = &H1E
        FortrezZ = &H84
        Aeotec = &H86
    End Enum

    ''' <summary>
    ''' Meter scale numbers; each meter type numbers its scales from 0.
    ''' </summary>
    <Serializable()> Friend Enum SUPPORTED_METER_TYPE_SCALE_NUMBERS As Byte
        ''' <summary>
        ''' Scale numbers restart at 0 for each meter type, so this enum holds duplicates:
        ''' Electric_meter_kWh, Gas_meter_cubic_meters and Water_meter_cubic_meters are all 0, and
        ''' the three pulse counts are all 3. A scale is identified only together with its meter
        ''' type, and ToString on a shared value may return any of its names. Gas has no member for
        ''' 2.
        ''' </summary>
        Electric_meter_kWh = 0
        Electric_meter_kVAh = 1
        Electric_meter_W = 2
        Electric_meter_pulse_count = 3
        Electric_meter_Volt = 4
        Electric_meter_Ampere = 5
        Electric_meter_Power_Factor = 6
        Gas_meter_cubic_meters = 0
        Gas_meter_cubic_feet = 1
        Gas_meter_pulse_count = 3
        Water_meter_cubic_meters = 0
        Water_meter_cubic_feet = 1
        Water_meter_Gallons = 2
        Water_meter_pulse_count = 3
    End Enum

    <Serializable()> Friend Enum ZW_Thermostat_Fan_State_Type As Byte
        ''' <summary>
        ''' Fan states 0 to 8; ZW_Therm_Fan_Operating names only the first three.
        ''' </summary>
        Idle_off = 0
        Running = 1
        Running_High = 2
        Running_Medium = 3
        Circulation_mode = 4
        Humidity_Circulation_mode = 5
        Right_Left_Circulation_mode = 6
        Up_Down_Circulation_mode = 7
        Quiet_Circulation_mode = 8
    End Enum

    <Serializable()> Friend Enum ZW_Thermostat_Operating_State_Type As Byte
        ''' <summary>
        ''' Operating states 0 to 6, matching ZW_Therm_Mode_Operating value for value.
        ''' </summary>
        Idle = 0
        Heating = 1
        Cooling = 2
        Fan_only = 3
        Pending_heat = 4
        Pending_cool = 5
        Vent_economizer = 6
    End Enum

    <Serializable()> Friend Enum ZW_Thermostat_Setback_Type As Byte
        ''' <summary>
        ''' Takes its values, 121 and 122, from THERMOSTAT_SETBACK_REPORT_SETBACK_STATE, so changing
        ''' those members changes these two as well.
        ''' </summary>
        Frost_Protection_Setback_Temp = THERMOSTAT_SETBACK_REPORT_SETBACK_STATE.Frost_Protection
        Energy_Saving_Setback_Temp = THERMOSTAT_SETBACK_REPORT_SETBACK_STATE.Energy_Saving_Mode
    End Enum

End Module

' Stand-in for the Zensys Z-Wave library enums (Zensys.ZWave.Enums): Serial API function ids,
' library types, chip types and controller capabilities, with the standard Z-Wave Serial API values.
Namespace Zensys.ZWave.Enums

    ''' <summary>Serial API function ids (byte 2 of every Serial API frame). Several names share a value.</summary>
    Public Enum FUNC As Byte
        SERIAL_API_GET_INIT_DATA = &H2
        SERIAL_API_APPL_NODE_INFORMATION = &H3
        ZW_GET_CONTROLLER_CAPABILITIES = &H5
        FUNC_ID_ZW_GET_CONTROLLER_CAPABILITIES = &H5
        SERIAL_API_GET_CAPABILITIES = &H7
        FUNC_ID_SERIAL_API_GET_CAPABILITIES = &H7
        FUNC_ID_SERIAL_API_SOFT_RESET = &H8
        ZW_SEND_NODE_INFORMATION = &H12
        FUNC_ID_ZW_SEND_NODE_INFORMATION = &H12
        SEND_NODE_INFORMATION = &H12
        ZW_SEND_DATA = &H13
        FUNC_ID_ZW_SEND_DATA = &H13
        SEND_DATA = &H13
        ZW_SEND_DATA_MULTI = &H14
        SEND_DATA_MULTI = &H14
        ZW_GET_VERSION = &H15
        FUNC_ID_ZW_GET_VERSION = &H15
        ZW_RF_POWER_LEVEL_SET = &H17
        ZW_SEND_DATA_META = &H18
        FUNC_ID_ZW_SEND_DATA_META = &H18
        SEND_DATA_META = &H18
        ZW_GET_RANDOM = &H1C
        FUNC_ID_ZW_GET_RANDOM = &H1C
        ZW_RF_POWERLEVEL_REDISCOVERY_SET = &H1E
        MEMORY_GET_ID = &H20
        MEMORY_GET_BUFFER = &H23
        MEMORY_PUT_BUFFER = &H24
        SERIAL_API_GET_APPL_HOST_MEMORY_OFFSET = &H25
        NVR_GET_VALUE = &H28
        ZW_GET_NODE_PROTOCOL_INFO = &H41
        ZW_SET_DEFAULT = &H42
        FUNC_ID_ZW_SET_DEFAULT = &H42
        ZW_ASSIGN_RETURN_ROUTE = &H46
        ASSIGN_RETURN_ROUTE = &H46
        ZW_DELETE_RETURN_ROUTE = &H47
        FUNC_ID_ZW_DELETE_RETURN_ROUTE = &H47
        DELETE_RETURN_ROUTE = &H47
        REQUEST_NODE_NEIGHBOR_UPDATE = &H48
        ZW_ADD_NODE_TO_NETWORK = &H4A
        ZW_REMOVE_NODE_FROM_NETWORK = &H4B
        ZW_CONTROLLER_CHANGE = &H4D
        ZW_SET_LEARN_MODE = &H50
        FUNC_ID_ZW_SET_LEARN_MODE = &H50
        ZW_ASSIGN_SUC_RETURN_ROUTE = &H51
        FUNC_ID_ZW_ASSIGN_SUC_RETURN_ROUTE = &H51
        ASSIGN_SUC_RETURN_ROUTE = &H51
        ZW_REQUEST_NETWORK_UPDATE = &H53
        ZW_SET_SUC_NODE_ID = &H54
        FUNC_ID_ZW_SET_SUC_NODE_ID = &H54
        SET_SUC_NODE_ID = &H54
        ZW_DELETE_SUC_RETURN_ROUTE = &H55
        FUNC_ID_ZW_DELETE_SUC_RETURN_ROUTE = &H55
        DELETE_SUC_RETURN_ROUTE = &H55
        ZW_GET_SUC_NODE_ID = &H56
        FUNC_ID_ZW_GET_SUC_NODE_ID = &H56
        GET_SUC_NODE_ID = &H56
        ZW_SEND_SUC_ID = &H57
        FUNC_ID_ZW_SEND_SUC_ID = &H57
        ZW_IS_NODE_WITHIN_DIRECT_RANGE = &H5D
        FUNC_ID_ZW_IS_NODE_WITHIN_DIRECT_RANGE = &H5D
        ZW_REQUEST_NODE_INFO = &H60
        ZW_REMOVE_FAILED_NODE_ID = &H61
        ZW_IS_FAILED_NODE_ID = &H62
        FUNC_ID_ZW_IS_FAILED_NODE_ID = &H62
        ZW_REPLACE_FAILED_NODE = &H63
        ZW_GET_ROUTING_INFO = &H80
        ZW_STORE_NODEINFO = &H83
        FUNC_ID_ZW_STORE_NODE_INFO = &H83
        FUNC_ID_ZW_STORE_HOME_ID = &H84
        ZW_GET_LAST_WORKING_ROUTE = &H92
        FUNC_ID_ZW_GET_LAST_WORKING_ROUTE = &H92
        ZW_SET_LAST_WORKING_ROUTE = &H93
        FUNC_ID_ZW_SET_LAST_WORKING_ROUTE = &H93
        ZW_RF_POWER_LEVEL_GET = &HBA
        ZW_GET_NEIGHBOR_COUNT = &HBB
        FUNC_ID_ZW_GET_NEIGHBOR_COUNT = &HBB
        ZW_ARE_NODES_NEIGHBOURS = &HBC
        FUNC_ID_ZW_ARE_NODES_NEIGHBOURS = &HBC
        ZW_SEND_TEST_FRAME = &HBE
    End Enum

    ''' <summary>Z-Wave library type, as reported in the last byte of ZW_GET_VERSION.</summary>
    Public Enum Libraries As Byte
        None = 0
        StaticController = 1
        ControllerStaticLib = 1
        PortableController = 2
        EnhancedRoutingSlave = 3
        Slave = 4
        Installer = 5
        InstallerLib = 5
        Installer_Library = 5
        RoutingSlave = 6
        Bridge = 7
        ' Serial API package variants, not protocol library values: kept outside 0-8 so that
        ' no library type reported by a controller falls on them.
        Enhanced_232 = &HF1
        SerialAPI_Package_EFL_4 = &HF2
        SerialAPI_Package_255_Beta2 = &HF3
    End Enum

    ''' <summary>Chip type from SERIAL_API_GET_INIT_DATA. 5 is the 500 series (Sigma/Intel).</summary>
    Public Enum ChipTypes As Byte
        ZW010x = 1
        ZW020x = 2
        ZW030x = 3
        ZW040x = 4
        ZW050x = 5
        SigmaIntel = 5
    End Enum

    ''' <summary>Bits of the ZW_GET_CONTROLLER_CAPABILITIES response byte.</summary>
    <Flags()> Public Enum ControllerCapabilities As Byte
        IS_SECONDARY = &H1
        ON_OTHER_NETWORK = &H2
        NODEID_SERVER_PRESENT = &H4
        IS_REAL_PRIMARY = &H8
        IS_SUC = &H10
    End Enum

    ''' <summary>Controller roles: the capability bits, plus SIS (SUC with node id server) and
    ''' Inclusion (secondary in a network with a node id server).</summary>
    Public Enum ControllerRoles As Byte
        None = 0
        Secondary = &H1
        OtherNetwork = &H2
        IsNodeIDServer = &H4
        RealPrimary = &H8
        SUC = &H10
        SIS = &H14
        Inclusion = &H5
    End Enum

    ''' <summary>Basic device classes (node protocol info byte 3).</summary>
    Public Enum BasicTypes As Byte
        Controller = 1
        StaticController = 2
        Slave = 3
        RoutingSlave = 4
    End Enum

End Namespace

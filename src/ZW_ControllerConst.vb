''' <summary>
''' Names the byte codes exchanged with a Z-Wave controller: modes passed when starting add, remove,
''' learn, controller-change and replication operations, the status bytes those operations report
''' back, and transmit, routing and receive option bits. It also declares delegates for
''' status-string callbacks and parameterless thread functions. Many enums are bit masks whose
''' members are combined with Or and tested with And. Several others hold aliases that share one
''' value, so the same byte can appear under more than one name.
''' </summary>
Public Delegate Sub CallBackDelegate(status As String)
Public Delegate Sub ThreadFunctionDelegate()

Public Module ZW_ControllerConst
    ''' <summary>
    ''' Each member is its own bit except NOT_LISTENING, which is zero and so only means the
    ''' LISTENING bit is clear; LISTENING Or OPTIONAL_FUNCTIONALITY gives &amp;H3.
    ''' </summary>
    Friend Enum ApplicationNodeInformation_deviceOptionMask As Byte
        APPLICATION_NODEINFO_NOT_LISTENING = &H0
        APPLICATION_NODEINFO_LISTENING = &H1
        APPLICATION_NODEINFO_OPTIONAL_FUNCTIONALITY = &H2
        APPLICATION_FREQ_LISTENING_MODE_1000ms = &H10
        APPLICATION_FREQ_LISTENING_MODE_250ms = &H20
    End Enum
    Friend Enum APPLICATION_COMMAND_RECEIVE_Status As Byte
        ROUTED_BUSY = &H1
        LOW_POWER = &H2
        ''' <summary>
        ''' Frame type is read as status And TYPE_MASK, giving 0 (single), 4 (broadcast) or 8
        ''' (multicast). For example, &amp;H46 And &amp;HC = 4 is a broadcast, and its &amp;H40 and
        ''' &amp;H2 bits also mark FOREIGN_FRAME and LOW_POWER. TYPE_EXPLORE is &amp;H10, outside
        ''' the mask, so it is tested on its own.
        ''' </summary>
        TYPE_MASK = &HC
        TYPE_SINGLE = &H0
        TYPE_BROAD = &H4
        TYPE_MULTI = &H8
        TYPE_EXPLORE = &H10
        FOREIGN_FRAME = &H40
    End Enum
    Friend Enum ADD_NODE_NETWORK_mode As Byte
        ADD_NODE_ANY = &H1
        ADD_NODE_STOP = &H5
        ADD_NODE_STOP_FAILED = &H6
        ADD_NODE_OPTION_HIGH_POWER = &H80
        ADD_NODE_OPTION_NETWORK_WIDE = &H40
        ''' <summary>
        ''' ADD_NODE_ANY Or &amp;H80 = &amp;H81, and adding NETWORK_WIDE &amp;H40 gives &amp;HC1;
        ''' the STOP modes carry no option bits.
        ''' </summary>
        ADD_NODE_ANY_HIGH_POWER = ADD_NODE_ANY Or ADD_NODE_OPTION_HIGH_POWER
        ADD_NODE_ANY_HIGH_POWER_NWI = ADD_NODE_ANY Or ADD_NODE_OPTION_HIGH_POWER Or ADD_NODE_OPTION_NETWORK_WIDE
    End Enum
    Friend Enum ADD_NODE_NETWORK_Status As Byte
        ADD_NODE_STATUS_LEARN_READY = &H1
        ADD_NODE_STATUS_NODE_FOUND = &H2
        ADD_NODE_STATUS_ADDING_SLAVE = &H3
        ADD_NODE_STATUS_ADDING_CONTROLLER = &H4
        ADD_NODE_STATUS_PROTOCOL_DONE = &H5
        ADD_NODE_STATUS_DONE = &H6
        ADD_NODE_STATUS_FAILED = &H7
        ''' <summary>
        ''' &amp;H23 appears again as the not-primary code in the remove and replication status
        ''' enums.
        ''' </summary>
        ADD_NODE_STATUS_NOT_PRIMARY = &H23
    End Enum
    Friend Enum REMOVE_NODE_NETWORK_mode As Byte
        REMOVE_NODE_ANY = &H1
        REMOVE_NODE_CONTROLLER = &H2
        REMOVE_NODE_SLAVE = &H3
        REMOVE_NODE_STOP = &H5
    End Enum
    Friend Enum REMOVE_NODE_NETWORK_Status As Byte
        REMOVE_NODE_STATUS_LEARN_READY = &H1
        REMOVE_NODE_STATUS_NODE_FOUND = &H2
        REMOVE_NODE_STATUS_REMOVING_SLAVE = &H3
        REMOVE_NODE_STATUS_REMOVING_CONTROLLER = &H4
        REMOVE_NODE_STATUS_DONE = &H6
        REMOVE_NODE_STATUS_FAILED = &H7
        REMOVE_NODE_STATUS_NOT_PRIMARY = &H23
    End Enum
    ''' <summary>
    ''' Apart from the zero "started" value, each code is a single distinct bit (2, 4, 8, &amp;H10,
    ''' &amp;H20), so any one of them can be tested with And.
    ''' </summary>
    Friend Enum REMOVE_FAILED_NODE_return As Byte
        ZW_FAILED_NODE_REMOVE_STARTED = &H0

        ZW_NOT_PRIMARY_CONTROLLER = &H2

        ZW_NO_CALLBACK_FUNCTION = &H4

        ZW_FAILED_NODE_NOT_FOUND = &H8

        ZW_FAILED_NODE_REMOVE_PROCESS_BUSY = &H10

        ZW_FAILED_NODE_REMOVE_FAIL = &H20
    End Enum
    Friend Enum REMOVE_FAILED_NODE_Status As Byte
        ZW_NODE_OK = &H0

        ZW_FAILED_NODE_REMOVED = &H1

        ZW_FAILED_NODE_NOT_REMOVED = &H2

        ZW_FAILED_NODE_REPLACE = &H3

        ZW_FAILED_NODE_REPLACE_DONE = &H4

        ZW_FAILED_NODE_REPLACE_FAILED = &H5

        _Undefined_ = &H64

        FAILURE_Unknown = &HC5

        FAILURE_Not_Started = &HC6

        FAILURE_Started = &HC7
        ' Names used by RFNSObject for the same callback states
        ZW_REMOVE_NODE_STATUS_LEARN_READY = ZW_FAILED_NODE_REMOVED
        ZW_FAILED_REMOVE_NODE_NOT_FOUND = ZW_FAILED_NODE_NOT_REMOVED
        ZW_REMOVE_NODE_STATUS_DONE = ZW_FAILED_NODE_REPLACE
        ZW_REMOVE_NODE_STATUS_FAILED = ZW_FAILED_NODE_REPLACE_DONE
        ZW_FAIL_REMOVE_PROCESS_STARTED_BUT_NO_ACK = ZW_FAILED_NODE_REPLACE_FAILED
        ''' <summary>
        ''' Both aliases take the value 0, shared with ZW_NODE_OK. When several names share a value,
        ''' Enum.ToString may return any of them, so the text logged for 0 is not fixed.
        ''' </summary>
        ZW_FAILED_REMOVE_NODE_IN_USE = ZW_NODE_OK
        ZW_FAILED_REMOVE_BUSY = ZW_NODE_OK
        ZW_FAILED_REMOVE_UNKNOWN_ERROR = FAILURE_Unknown
        ZW_FAIL_NOT_PRIMARY_CONTROLLER = FAILURE_Not_Started
        ''' <summary>
        ''' These take 2, 4 and 3 from REMOVE_NODE_NETWORK_Status, which equal
        ''' ZW_FAILED_NODE_NOT_REMOVED, ZW_FAILED_NODE_REPLACE_DONE and ZW_FAILED_NODE_REPLACE. In a
        ''' Select Case over this enum, the first Case listing a value handles all of its names.
        ''' </summary>
        ZW_REMOVE_NODE_STATUS_NODE_FOUND = REMOVE_NODE_NETWORK_Status.REMOVE_NODE_STATUS_NODE_FOUND
        ZW_REMOVE_NODE_STATUS_REMOVING_CONTROLLER = REMOVE_NODE_NETWORK_Status.REMOVE_NODE_STATUS_REMOVING_CONTROLLER
        ZW_REMOVE_NODE_STATUS_REMOVING_END_NODE = REMOVE_NODE_NETWORK_Status.REMOVE_NODE_STATUS_REMOVING_SLAVE
    End Enum
    Friend Enum CONTROLLER_CHANGE_mode As Byte
        CONTROLLER_CHANGE_START = &H2
        CONTROLLER_CHANGE_STOP = &H5
        CONTROLLER_CHANGE_STOP_FAILED = &H6
    End Enum
    Friend Enum CONTROLLER_UPDATE_Status As Byte
        ''' <summary>
        ''' Every received, done and failed code includes the &amp;H80 bit used by ROUTING_PENDING,
        ''' so a status byte must be compared whole rather than masked with &amp;H80.
        ''' </summary>
        NODE_INFO_RECEIVED = &H84
        NODE_INFO_REQ_DONE = &H82
        NODE_INFO_REQ_FAILED = &H81
        ROUTING_PENDING = &H80
        NEW_ID_ASSIGNED = &H40
        DELETE_DONE = &H20
        SUC_ID = &H10
    End Enum
    Friend Enum SET_SUC_NODEID_Status As Byte
        UPDATE_DONE = &H0
        UPDATE_ABORT = &H1
        UPDATE_WAIT = &H2
        UPDATE_DISABLED = &H3
        UPDATE_OVERFLOW = &H4
        SET_SUCCEEDED = &H5
        SET_FAILED = &H6
        ''' <summary>
        ''' These reuse 0 and 1 from UPDATE_DONE and UPDATE_ABORT, so only the context of the value
        ''' separates a SUC function argument from an update status.
        ''' </summary>
        FUNC_BASIC_SUC = &H0
        FUNC_NODEID_SERVER = &H1
    End Enum
    Friend Enum REQUEST_NETWORK_UPDATE_Status As Byte
        ZW_SUC_UPDATE_DONE = &H0
        ZW_SUC_UPDATE_ABORT = &H1
        ZW_SUC_UPDATE_WAIT = &H2
        ZW_SUC_UPDATE_DISABLED = &H3
        ZW_SUC_UPDATE_OVERFLOW = &H4
        ZW_SUC_UPDATE_NOT_SUPPORTED = &HFF
    End Enum
    Friend Enum REQUEST_NODE_NEIGHBOR_UPDATE_status As Byte
        REQUEST_NEIGHBOR_UPDATE_STARTED = &H21
        REQUEST_NEIGHBOR_UPDATE_DONE = &H22
        REQUEST_NEIGHBOR_UPDATE_FAILED = &H23
        ''' <summary>
        ''' &amp;HA is the same byte as SEND_DATA_Status.TRANSMIT_COMPLETE_NAK.
        ''' </summary>
        REQUEST_NEIGHBOR_UPDATE_NAK = &HA
    End Enum
    Friend Enum SEND_DATA_Status As Byte
        TRANSMIT_COMPLETE_OK = &H0
        TRANSMIT_COMPLETE_NO_ACK = &H1
        TRANSMIT_COMPLETE_FAIL = &H2
        TRANSMIT_ROUTING_NOT_IDLE = &H3
        TRANSMIT_COMPLETE_NOROUTE = &H4
        ''' <summary>
        ''' The hop failures run consecutively, so the failing hop is status minus &amp;H5; for
        ''' example, &amp;H7 gives hop 2.
        ''' </summary>
        TRANSMIT_COMPLETE_HOP_0_FAIL = &H5
        TRANSMIT_COMPLETE_HOP_1_FAIL = &H6
        TRANSMIT_COMPLETE_HOP_2_FAIL = &H7
        TRANSMIT_COMPLETE_HOP_3_FAIL = &H8
        TRANSMIT_COMPLETE_HOP_4_FAIL = &H9
        TRANSMIT_COMPLETE_NAK = &HA
        RESPONSE_ERROR = &H62  'These next ones are home seer flags
        Unset = &H63

    End Enum
    ''' <summary>
    ''' These are independent bits, so all three removal filters together are &amp;H7.
    ''' </summary>
    Friend Enum GET_ROUTING As Byte
        INFO_REMOVE_BAD = &H1
        INFO_REMOVE_NON_REPS = &H2
        INFO_REMOVE_9600 = &H4
    End Enum
    ''' <summary>
    ''' These two values are returned in place of a neighbour count, so a count is meaningful only
    ''' below &amp;HFE.
    ''' </summary>
    Friend Enum GET_NEIGHBOR_COUNT_Return As Byte
        NEIGHBORS_ID_INVALID = &HFE
        NEIGHBORS_COUNT_FAILED = &HFF
    End Enum
    ''' <summary>
    ''' The values 2, 5 and 6 match CONTROLLER_CHANGE_START, _STOP and _STOP_FAILED.
    ''' </summary>
    Friend Enum CREATE_PRIMARY As Byte
        START = 2
        sSTOP = 5
        STOP_FAILED = 6
    End Enum
    Friend Enum HOMESEER_REPLICATION_Status As Byte
        REPLICATION_STARTED = &H1
        REPLICATION_NODE_FOUND = &H2
        REPLICATION_ADDING_SLAVE = &H3
        REPLICATION_ADDING_CONTROLLER = &H4
        REPLICATION_LEARNED_PROTOCOL_DONE = &H5
        REPLICATION_DONE = &H6
        REPLICATION_FAILED = &H7
        REPLICATION_NOT_STARTED = &H8
        REPLICATION_ERROR_NOT_PRIMARY = &H23
        REPLICATION_SEND_APP_INFO = &H5A
        REPLICATION_RECEIVE_APP_INFO = &H5B
        REPLICATION_APP_INFO_COMPLETE = &H5C
        REPLICATION_APP_INFO_ERROR = &H63
        REPLICATION_ERROR = &HEE
        REPLICATION_ABORT = &HAA
        REPLICATION_LEARN_MODE_DELETED = &H80
    End Enum
    Friend Enum LEARN_MODE_Mode As Byte
        SET_LEARN_MODE_DISABLE = 0
        SET_LEARN_MODE_CLASSIC = 1
        SET_LEARN_MODE_NWI = 2
    End Enum
    Friend Enum LEARN_MODE_Status As Byte
        LEARN_MODE_STARTED = &H1
        LEARN_MODE_DONE = &H6
        LEARN_MODE_FAILED = &H7
        LEARN_MODE_DELETED = &H80
    End Enum
    <Serializable>
    Public Enum enumMM
        aa_No_Action = 0
        bb_Devices = 1
        bb_Import_Scan = 2
        bb_Add_Node = 3
        bb_Add_Node_Unsecure = 4
        bb_Remove_Node = 5
        bb_Rescan_Light = 6
        bb_Rescan_Full = 7
        bb_Include_Button = 8
        xx_line = 9
        cc_Optimize = 10
        cc_Test_Connectivity = 11
        cc_Optimize_Network = 12
        cc_Optimize_Network_Full = 13
        xx_line1 = 14
        dd_Replicate = 15
        dd_Replicate_Receive = 16
        dd_Replicate_Send = 17
        dd_Replicate_Shift_Primary = 18
        ee_Sync = 19
        ee_Sync_All = 20
        ee_Sync_Single_IFace = 21
        ff_Network = 22
        xx_line3 = 23
        ff_Network_Backup = 24
        ff_Network_Restore = 25
        ff_Network_MoveNet = 26
        ff_Network_Create_Inclusion = 27
        gg_Interface = 28
        xx_line4 = 29
        gg_Interface_Restart_Single = 30
        gg_Interface_Restart_All_Network = 31
        gg_Interface_Restart_All = 32
        ff_Network_Erase = 33
    End Enum
    Friend Enum transmit_options_values As Byte
        TRANSMIT_NO_OPTIONS = &H0
        TRANSMT_OPTION_ACK = &H1
        ''' <summary>
        ''' Both spellings are &amp;H1, so either name can be used when building option bytes.
        ''' </summary>
        TRANSMIT_OPTION_ACK = &H1
        TRANSMIT_OPTION_LOW_POWER = &H2
        TRANSMIT_OPTION_AUTO_ROUTE = &H4
        TRANSMIT_OPTION_FORCE_ROUTE = &H8
        ''' <summary>
        ''' &amp;H25 is EXPLORE &amp;H20 Or AUTO_ROUTE &amp;H4 Or ACK &amp;H1, the same value the
        ''' next member computes from those flags.
        ''' </summary>
        HOMESEER_OPTION_ROUTE_ACK = &H25
        ''' <summary>
        ''' Referring to TRANSMIT_OPTION_EXPLORE before its declaration is allowed within a VB enum.
        ''' </summary>
        HOMESEER_OPTION_ROUTE_ACK_EXPLORE = TRANSMIT_OPTION_AUTO_ROUTE Or TRANSMT_OPTION_ACK Or TRANSMIT_OPTION_EXPLORE
        TRANSMIT_OPTION_NO_ROUTE = &H10
        TRANSMIT_OPTION_EXPLORE = &H20
        ''' <summary>
        ''' &amp;H11 is NO_ROUTE &amp;H10 Or ACK &amp;H1.
        ''' </summary>
        HOMESEER_OPTION_REPLICATION = &H11


    End Enum
    Friend Enum RR As Byte
        Request = 1
        Response = 2

    End Enum

    Friend Enum SDMetaMulti

        SendData = 1
        SendData_Meta = 2
        SendData_Multi = 3

    End Enum

    ''' <summary>
    ''' Integer rather than Byte is needed because RESET_STARTING is negative.
    ''' </summary>
    Friend Enum Controller_Reset_States As Integer
        NOT_RESET = 0
        RESET_COMPLETE = 1
        RESET_STARTING = -2
        RESET_FAILED = 3
    End Enum

End Module

''' <summary>
''' Each flag is a separate bit, so one value can record several receive wrappers; for example,
''' CRC16 Or Security = 9.
''' </summary>
<Serializable>
Friend Enum eReceiveFlags As Integer
    flag_None = 0
    flag_CRC16 = 1
    flag_MultiChannel = 2
    flag_MultiCommand = 4
    flag_Security = 8
    flag_Transport = 16
End Enum

Public Enum droplist_range_options
    range
    options
End Enum
Public Enum control_type_value
    textbox
    droplist
    checkbox
End Enum

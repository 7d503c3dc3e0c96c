''' <summary>
''' Serial API frame constants used by the ZWaveAPI frame builders and the receive loop
''' (function ids, frame types, mode bytes and security schemes).
''' </summary>
Public Module ZW_ProtocolConst

    ''' <summary>
    ''' Function ids stored as FuncID in the Response_Frame_Object of each request.
    ''' </summary>
    Friend Enum ZW_Commands As Byte
        MEMORY_GET_ID = &H20
        MEMORY_GET_BUFFER = &H23
        MEMORY_PUT_BUFFER = &H24
        ASSIGN_RETURN_ROUTE = &H46
        REQUEST_NODE_NEIGHBOR_UPDATE = &H48
        ADD_NODE_TO_NETWORK = &H4A
        REMOVE_NODE_FROM_NETWORK = &H4B
        CONTROLLER_CHANGE = &H4D
        ASSIGN_SUC_RETURN_ROUTE = &H51
        REMOVE_FAILED_NODE_ID = &H61
        REPLACE_FAILED_NODE = &H63
        GET_ROUTING_INFO = &H80
    End Enum

    ''' <summary>
    ''' Function ids written as byte 2 of an outgoing frame.
    ''' </summary>
    Friend Enum Interface_SendFrame As Byte
        FUNC_ID_MEMORY_GET_ID = ZW_Commands.MEMORY_GET_ID
        FUNC_ID_MEMORY_GET_BUFFER = ZW_Commands.MEMORY_GET_BUFFER
        FUNC_ID_MEMORY_PUT_BUFFER = ZW_Commands.MEMORY_PUT_BUFFER
        FUNC_ID_NVRGetValue = &H28
        FUNC_ID_ZW_ASSIGN_RETURN_ROUTE = ZW_Commands.ASSIGN_RETURN_ROUTE
        FUNC_ID_ZW_REQUEST_NODE_NEIGHBOR_UPDATE = ZW_Commands.REQUEST_NODE_NEIGHBOR_UPDATE
        FUNC_ID_ZW_ADD_NODE_TO_NETWORK = ZW_Commands.ADD_NODE_TO_NETWORK
        FUNC_ID_ZW_REMOVE_NODE_FROM_NETWORK = ZW_Commands.REMOVE_NODE_FROM_NETWORK
        FUNC_ID_ZW_ASSIGN_SUC_RETURN_ROUTE = ZW_Commands.ASSIGN_SUC_RETURN_ROUTE
        FUNC_ID_ZW_REMOVE_FAILED_NODE_ID = ZW_Commands.REMOVE_FAILED_NODE_ID
        FUNC_ID_ZW_REPLACE_FAILED_NODE = ZW_Commands.REPLACE_FAILED_NODE
        FUNC_ID_ZW_GET_ROUTING_INFO = ZW_Commands.GET_ROUTING_INFO
    End Enum

    ''' <summary>
    ''' Mode bytes of ADD/REMOVE_NODE and CONTROLLER_CHANGE requests.
    ''' </summary>
    Friend Enum ZW_APIConst As Byte
        REMOVE_NODE_ANY = &H1
        CONTROLLER_CHANGE_START = &H2
    End Enum

    ''' <summary>
    ''' Frame type byte (REQ/RES) and the MEMORY_GET_ID id used by the first probe frame.
    ''' </summary>
    Friend Enum FuncIDs As Byte
        ZW_REQUEST = &H0
        ZW_RESPONSE = &H1
        ZW_MEMORY_GET_ID = ZW_Commands.MEMORY_GET_ID
    End Enum

    Friend Enum ZW_SECURITY_SCHEME As Byte
        SECURITY_SCHEME_0 = &H0
        SECURITY_SCHEME_1 = &H1
        SECURITY_SCHEME_2 = &H2
    End Enum

    Friend Class Flash_Programming
        Friend Enum Serial_API_FLASH_fw_Functions As Byte
            FUNC_ID_NVRGetValue = Interface_SendFrame.FUNC_ID_NVRGetValue
        End Enum
    End Class

End Module

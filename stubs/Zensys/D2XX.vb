' Stand-in for the FTDI D2XX driver module (D2XX_Unit_NET) used for FTDI based Z-Wave USB sticks.
' The FTDI driver can't be had here, so the module finds no device: FT_GetNumberOfDevices reports
' 0 devices and opening, reading and writing fail with a non-OK status.
Public Module D2XX_Unit_NET

    ' Status codes
    Public Const FT_OK As Integer = 0
    Public Const FT_INVALID_HANDLE As Integer = 1
    Public Const FT_DEVICE_NOT_FOUND As Integer = 2

    ' Flags and settings
    Public Const FT_LIST_BY_INDEX As Integer = &H40000000
    Public Const FT_OPEN_BY_DESCRIPTION As Integer = 2
    Public Const FT_BAUD_115200 As Integer = 115200
    Public Const FT_DATA_BITS_8 As Byte = 8
    Public Const FT_STOP_BITS_1 As Byte = 0
    Public Const FT_PARITY_NONE As Byte = 0
    Public Const FT_FLOW_NONE As Integer = &H0
    Public Const FT_PURGE_RX As Integer = 1
    Public Const FT_PURGE_TX As Integer = 2

    ' Module state shared with the caller
    Public FT_Status As Integer
    Public FT_Handle As Integer
    Public FT_Device_Count As Integer
    Public FT_Description As String = ""
    Public FT_RxQ_Bytes As Integer
    Public FT_In_Buffer(4095) As Byte

    Public Function FT_GetNumberOfDevices(ByRef count As Integer) As Integer
        count = 0
        Return FT_OK
    End Function

    Public Function FT_GetDeviceString(ByVal index As Integer, ByRef description As String, ByVal flags As Integer) As Integer
        Return FT_DEVICE_NOT_FOUND
    End Function

    Public Function FT_OpenByIndex(ByVal index As Integer, ByRef handle As Integer) As Integer
        Return FT_DEVICE_NOT_FOUND
    End Function

    ''' <summary>
    ''' The handle is ignored and the call always fails. The real D2XX FT_Close returns FT_OK for an
    ''' open device. No open succeeds in this stub, so a caller never holds a handle to close.
    ''' </summary>
    Public Function FT_Close(ByVal handle As Integer) As Integer
        Return FT_INVALID_HANDLE
    End Function

    Public Function FT_ResetDevice(ByVal handle As Integer) As Integer
        Return FT_INVALID_HANDLE
    End Function

    Public Function FT_Purge(ByVal handle As Integer, ByVal mask As Integer) As Integer
        Return FT_INVALID_HANDLE
    End Function

    Public Function FT_SetBaudRate(ByVal handle As Integer, ByVal baudRate As Integer) As Integer
        Return FT_INVALID_HANDLE
    End Function

    Public Function FT_SetDataCharacteristics(ByVal handle As Integer, ByVal wordLength As Byte, ByVal stopBits As Byte, ByVal parity As Byte) As Integer
        Return FT_INVALID_HANDLE
    End Function

    Public Function FT_SetFlowControl(ByVal handle As Integer, ByVal flowControl As Integer, ByVal xon As Byte, ByVal xoff As Byte) As Integer
        Return FT_INVALID_HANDLE
    End Function

    Public Function FT_SetRts(ByVal handle As Integer) As Integer
        Return FT_INVALID_HANDLE
    End Function

    Public Function FT_SetDtr(ByVal handle As Integer) As Integer
        Return FT_INVALID_HANDLE
    End Function

    Public Function FT_SetTimeouts(ByVal handle As Integer, ByVal readTimeout As Integer, ByVal writeTimeout As Integer) As Integer
        Return FT_INVALID_HANDLE
    End Function

    Public Function FT_GetQueueStatus(ByVal handle As Integer, ByRef rxBytes As Integer) As Integer
        rxBytes = 0
        Return FT_INVALID_HANDLE
    End Function

    Public Function FT_Read_Bytes(ByVal handle As Integer, ByRef buffer As Byte(), ByVal bytesToRead As Integer, ByRef bytesReturned As Integer) As Integer
        bytesReturned = 0
        Return FT_INVALID_HANDLE
    End Function

    Public Function FT_Write_Bytes(ByVal handle As Integer, ByRef buffer As Byte(), ByVal bytesToWrite As Integer, ByRef bytesWritten As Integer) As Integer
        bytesWritten = 0
        Return FT_INVALID_HANDLE
    End Function

End Module

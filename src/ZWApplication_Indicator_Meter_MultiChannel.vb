' Builds, sends and decodes Z-Wave frames for the clock, firmware metadata, indicator, lock,
' manufacturer specific, meter, meter pulse, multi channel and no-operation command classes inside
' ZWApplication. Outgoing frames either come from FrameGenerator or are built inline, with the
' command class in byte 0 and the command in byte 1. Every send goes through
' mvarAPI.MASTER_Send_Data, except lock set, which goes through gZWave.Send_To_Collection. Get
' methods can wait for a reply, which MASTER_Send_Data puts into a ByRef buffer. The Handle_
' functions only parse arrays they are given. Methods signal failure in different ways: Nothing,
' -1, False, or the bytes of "ERROR".
Option Strict Off
Option Explicit On

Imports System.Threading
Imports System.Collections.Generic

Imports System.Linq

Imports System.Web.Script.Serialization

Imports HomeSeerAPI
Imports Scheduler

Imports Zensys.ZWave
Imports Zensys.ZWave.Devices
Imports Zensys.ZWave.Enums
Imports Zensys.ZWave.CommandClasses
Imports Zensys.ZWave.Security

Partial Class ZWApplication

#Region "Clock & Firmware CC's"

    ''' <summary>
    ''' Handles Clock Report
    ''' </summary>
    ''' <param name="CR"></param>
    ''' <param name="DOW"></param>
    ''' <param name="HR"></param>
    ''' <param name="MN"></param>
    ''' <param name="sDOW"></param>
    ''' <returns>True if the report was decoded</returns>
    ''' <remarks></remarks>
    Friend Function Handle_Clock_Report(ByVal CR As Byte(), ByRef DOW As ZW_ConstantsEnums.ZW_CLOCK_Days, ByRef HR As Byte, ByRef MN As Byte, ByRef sDOW As String) As Boolean
        ' All four ByRef outputs are set to error markers before any check, so every early Return
        ' False leaves the caller with DOW Clock_Error, 99:99 and "ERROR" instead of stale values.
        DOW = ZW_ConstantsEnums.ZW_CLOCK_Days.Clock_Error
        HR = 99
        MN = 99
        sDOW = "ERROR"
        If CR Is Nothing Then Return False
        Try
            If CR.Length < 4 Then Return False
            ' Byte 0 must be 129 and byte 1 must be 6, or the array is rejected without being
            ' decoded.
            If Not (CR(0) = 129) Then Return False
            If Not (CR(1) = 6) Then Return False
            ' Byte 2 packs the day into its top three bits and the hour into its low five. For
            ' example, 107 (0x6B) gives (107 And 224) >> 5 = 3 for the day and 107 And 31 = 11 for
            ' the hour.
            Dim Day As ZW_ConstantsEnums.ZW_CLOCK_Days = CType(CByte((CR(2) And 224) >> 5), ZW_ConstantsEnums.ZW_CLOCK_Days)
            DOW = Day
            HR = CByte(CR(2) And 31)
            MN = CR(3)
            Dim DayIndex As Integer = CByte(Day)
            ' The .NET DayNames array has seven entries, indexed 0 to 6 starting with Sunday. A
            ' day value of 7 therefore wraps to index 0, while values 1 to 6 index the array
            ' directly.
            If DayIndex = 7 Then DayIndex = 0
            ' The Clock_24HR day value is tested before the name lookup, so it gets its own label.
            ' Any other index below 7 is named from the current culture, for example 3 gives
            ' DayNames(3).
            If Day = ZW_ConstantsEnums.ZW_CLOCK_Days.Clock_24HR Then
                sDOW = "24 Hour"
            ElseIf DayIndex < 7 Then
                Dim DayNames As String() = Globalization.CultureInfo.CurrentCulture.DateTimeFormat.DayNames
                ' If the culture returns fewer than seven names, sDOW keeps "ERROR" while the
                ' method still returns True, because the day, hour and minute were decoded.
                If DayNames IsNot Nothing AndAlso DayNames.Length > 6 Then sDOW = DayNames(DayIndex)
            End If
            Return True
        Catch ex As System.Exception
            Util.LogWarning("Exception handling Clock Report: " & ex.Message, Nothing, "")
            ' The error markers are reapplied because an exception can happen after DOW, HR or MN
            ' were already assigned real values.
            DOW = ZW_ConstantsEnums.ZW_CLOCK_Days.Clock_Error
            HR = 99
            MN = 99
            sDOW = "ERROR"
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Handles Firmware Meta Data Report
    ''' </summary>
    ''' <param name="bteIN"></param>
    ''' <returns>Manufacturer ID, Firmware ID and Checksum</returns>
    ''' <remarks></remarks>
    Friend Function Handle_FIRMWARE_MD_REPORT(ByVal bteIN As Byte()) As UShort()
        If bteIN Is Nothing Then Return Nothing
        Dim Offset As Integer = 0
        ' The metadata fields can arrive either with the two header bytes (122, 2) still in front
        ' or with them already removed. Offset points at the first field in either case.
        If bteIN.Length > 1 AndAlso bteIN(0) = 122 AndAlso bteIN(1) = 2 Then
            Offset = 2
        Else
            Offset = 0
        End If
        ' Three big-endian 16-bit fields need six bytes after the offset, so 8 bytes are needed
        ' with the header and 6 without. Shorter input returns Nothing rather than a partial
        ' array.
        If bteIN.Length < Offset + 6 Then Return Nothing
        Dim Values(2) As UShort
        Try
            ' The high byte is shifted up and the low byte added. For example, bytes 0x01 and 0x0C
            ' give (1 << 8) + 12 = 268.
            Values(0) = CUShort((CInt(bteIN(Offset)) << 8) + bteIN(Offset + 1))
        Catch ex As System.Exception
            Values(0) = 0
        End Try
        Try
            Values(1) = CUShort((CInt(bteIN(Offset + 2)) << 8) + bteIN(Offset + 3))
        Catch ex As System.Exception
            Values(1) = 0
        End Try
        Try
            Values(2) = CUShort((CInt(bteIN(Offset + 4)) << 8) + bteIN(Offset + 5))
        Catch ex As System.Exception
            Values(2) = 0
        End Try
        Return Values
    End Function

    ''' <summary>
    ''' Handles Firmware Meta Data Request Report
    ''' </summary>
    ''' <param name="bteIN"></param>
    ''' <returns>The status of the request</returns>
    ''' <remarks></remarks>
    Friend Function Handle_FIRMWARE_MD_REQUEST_REPORT(ByVal bteIN As Byte()) As ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS
        If bteIN Is Nothing Then Return ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS.BAD_ERROR
        If bteIN.Length < 3 Then Return ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS.BAD_ERROR
        ' Only an array starting with 122, 4 and at least three bytes long is decoded. Any other
        ' shape is reported as BAD_ERROR, the same as null input.
        If Not (bteIN(0) = 122 And bteIN(1) = 4) Then
            Return ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS.BAD_ERROR
        End If
        ' The status byte is cast straight to the enum, so a value the enum does not name is
        ' passed through as a number, not rejected.
        Return CType(bteIN(2), ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS)
    End Function
#End Region

#Region "Indicator & Lock CC's"
    ''' <summary>
    ''' Get the Indicator value
    ''' </summary>
    ''' <param name="nodeid"></param>
    ''' <param name="eWait"></param>
    ''' <param name="Channel"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function INDICATOR_INDICATOR_GET(nodeid As Integer, eWait As ZW_ConstantsEnums.eWaitOrNot, Optional Channel As Integer = -1) As Integer
        Dim bytMSG() As Byte
        Dim RecvData() As Byte = Nothing
        Dim sAns As String = ""

        bytMSG = FrameGenerator.Zw_IndicatorGetFrame()
        Try
            ' Wait is converted to a Boolean for MASTER_Send_Data. When waiting, the reply is
            ' written into RecvData through the ByRef argument. The optional Channel of -1 is
            ' passed through unchanged.
            If Not mvarAPI.MASTER_Send_Data(CByte(nodeid), Channel, bytMSG, CBool(Util.IIf(eWait = ZW_ConstantsEnums.eWaitOrNot.Wait, True, False)), CommandClasses.Types.INDICATOR, New Byte() {3}, RecvData, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False) Then
                Return -1
            End If
        Catch ex As System.Exception
            ' An exception during the send is treated like no reply, so the method ends up
            ' returning -1 below.
            RecvData = Nothing
        End Try
        ' wait for the indicator message to return - no response here so lets go
        If eWait = ZW_ConstantsEnums.eWaitOrNot.DoNotWait Then Return -1
        If RecvData Is Nothing Then Return -1
        ' The indicator value is taken from byte 2, after the class and command bytes. Because a
        ' byte is 0 to 255, -1 cannot be confused with a real value.
        Return CInt(RecvData(2))
    End Function


    ''' <summary>
    ''' Set Indicator
    ''' </summary>
    ''' <returns>True or False</returns>
    ''' <remarks>Value 0x00 Off
    ''' 1 - 0x63 = Dimming Value 1 - 99
    ''' 0xff - ON</remarks>
    Friend Function INDICATOR_INDICATOR_SET(ByVal nodeid As Integer, value As Integer) As Boolean
        Dim bytMSG() As Byte
        Dim RecvData() As Byte = Nothing

        Try

            ' Convert.ToByte throws for values outside 0 to 255. The Catch below logs this and the
            ' method returns False, so nothing is sent.
            bytMSG = FrameGenerator.Zw_IndicatorSetFrame(Convert.ToByte(value))

            ' The set is sent fire-and-forget: no wait, and NULL as the expected reply class. The
            ' result only reflects whether MASTER_Send_Data accepted the frame. The channel is
            ' always -1.
            Return mvarAPI.MASTER_Send_Data(CByte(nodeid), -1, bytMSG, False, CommandClasses.Types.NULL, Nothing, RecvData, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False)
        Catch ex As System.Exception
            Util.LogDebug("Exception in Set_Indicator_Real_Local for node " &
                          nodeid.ToString & ", value " & value.ToString & ": = " & ex.Message, Nothing, "")
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Get Lock on or off
    ''' </summary>
    ''' <param name="NodeID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function LOCK_LOCK_GET(ByVal NodeID As Integer, eWait As ZW_ConstantsEnums.eWaitOrNot, Instance As Integer, Priority As Boolean) As Byte()
        Dim RecvStr() As Byte
        Dim bytMSG() As Byte
        bytMSG = FrameGenerator.Zw_LockGetFrame()
        RecvStr = Nothing
        Try
            ' Instance selects the endpoint, and Priority is passed through. When waiting, the raw
            ' reply frame is returned to the caller undecoded.
            If Not mvarAPI.MASTER_Send_Data(CByte(NodeID), Instance, bytMSG,
                             CBool(Util.IIf(eWait = ZW_ConstantsEnums.eWaitOrNot.Wait, True, False)), CommandClasses.Types.LOCK, New Byte() {3}, RecvStr, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, Priority) Then
                Return Nothing
            End If
        Catch ex As System.Exception
            ' Both send failure and exceptions return Nothing. In DoNotWait mode RecvStr stays
            ' Nothing too, so callers cannot tell a successful queued send from a failure.
            Return Nothing
        End Try


        Return RecvStr
    End Function

    ''' <summary>
    ''' Set Lock on or off
    ''' </summary>
    ''' <param name="SetValue"></param>
    ''' <param name="NodeList"></param>
    ''' <param name="noqueue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function LOCK_LOCK_SET(ByVal SetValue As Integer, ByVal NodeList As List(Of ZW_ConstantsEnums.ZWExecSet), ByVal noqueue As Boolean) As Integer
        Dim bytMSG() As Byte
        ' CByte throws for SetValue outside 0 to 255, and nothing here catches it, so the
        ' exception reaches the caller.
        bytMSG = FrameGenerator.Zw_LockSetFrame(CByte(SetValue))

        ' One frame is sent to every ZWExecSet entry in NodeList. The Integer result and the
        ' noqueue handling come from Send_To_Collection.
        Return mvarAPI.gZWave.Send_To_Collection(NodeList, bytMSG, noqueue)
    End Function
#End Region

#Region "Manufacturer Specific CC"


    ''' <summary>
    ''' Always waits for the manufacturer specific reply. On any failure it returns a two-byte zero
    ''' array instead of Nothing, so callers can index bytes 0 and 1 without a null check.
    ''' </summary>
    Friend Function MANUFACTURER_SPECIFIC_MANUFACTURER_SPECIFIC_GET(node_id As Integer, Priority As Boolean) As Byte()
        Dim bytMSG() As Byte
        Dim RecvStr() As Byte = Nothing
        Dim RecvData As Byte() = New Byte(1) {}

        Try
            bytMSG = FrameGenerator.Zw_ManufacturerSpecificGetFrame()
            RecvData(0) = 0
            If Not mvarAPI.MASTER_Send_Data(CByte(node_id), -1, bytMSG, True, CommandClasses.Types.MANUFACTURER_SPECIFIC, New Byte() {5}, RecvStr, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined,
                             ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, Priority) Then
                Return RecvData
            End If
            ' A successful send can still leave RecvStr empty, for example on timeout, so the zero
            ' array is substituted here as well.
            If RecvStr Is Nothing Then Return RecvData

            Return RecvStr
        Catch ex As System.Exception
        End Try
        Return RecvData
    End Function


    Friend Function MANUFACTURER_SPECIFIC_MANUFACTURER_SPECIFIC_REPORT(ByVal RequestBy As Byte, ByRef ReceiveFlags As ReceiveFlags) As Boolean
        ' A device has requested the controller's manufacturer specific report

        If ZWave_Utils.InvalidNode(RequestBy) Then Return False

        ' The reply is a fixed 8-byte report: class, command, then three 16-bit identifiers sent
        ' high byte first. With the bytes below they are manufacturer 0x000C, product type 0x0001
        ' and product ID 0x0003.
        Dim xData() As Byte = New Byte(7) {}
        Dim RecvData() As Byte = Nothing
        Dim crc16 As ZW_ConstantsEnums.ZWCRC16Trans = ZW_ConstantsEnums.ZWCRC16Trans.Undefined
        Dim secure As ZW_ConstantsEnums.ZWSecureTrans = ZW_ConstantsEnums.ZWSecureTrans.Undefined

        ' The reply copies the request's transport. If the request arrived CRC16-wrapped or
        ' secure, the answer is sent the same way, and otherwise both stay Undefined.
        If ReceiveFlags IsNot Nothing Then
            If ReceiveFlags.IsCRC16 Then crc16 = ZW_ConstantsEnums.ZWCRC16Trans.CRC16

            If ReceiveFlags.IsSecurity Then secure = ZW_ConstantsEnums.ZWSecureTrans.Secure
        End If

        Try

            xData(0) = CommandClasses.Types.MANUFACTURER_SPECIFIC
            ' Manufacturer Specific Report
            xData(1) = 5
            'MfgrID high
            xData(2) = 0
            'MfgrID low
            xData(3) = Convert.ToByte(&HC)
            'ProductType High
            xData(4) = 0
            'ProductType Low
            xData(5) = 1
            'ProductID High
            xData(6) = 0
            'ProductID Low
            xData(7) = 3
            ' The report is unsolicited from the device's point of view, so it is sent without
            ' waiting for any reply.
            If Not mvarAPI.MASTER_Send_Data(RequestBy, -1, xData, False, CommandClasses.Types.MANUFACTURER_SPECIFIC, Nothing, RecvData, False, secure, crc16, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False) Then
                Return False
            End If
            Return True
        Catch ex As System.Exception
            If Globals.gDebugLog Then
                Util.LogDebug("Error in MANUFACTURER_SPECIFIC_MANUFACTURER_SPECIFIC_REPORT sending to node " & RequestBy.ToString & ", Ex=" & ex.Message, Nothing, "")
            End If
            Return False
        End Try

    End Function


#End Region

#Region "Meter CC"

    ''' <summary>
    ''' Builds a Meter Get frame without sending it. The result is passed to METER_METER_GET, which
    ''' returns an error for a Nothing frame.
    ''' </summary>
    Friend Function METER_METER_GET_Frame(ByVal ScaleValue As Byte, Optional ByVal RateTypeValue As Byte = 0, Optional ByVal Scale2 As Byte = 0) As Byte()
        Try
            Dim myArray() As Byte
            ' The fourth byte is added only when Scale2 is non-zero. When it is zero the frame is
            ' three bytes long.
            If Scale2 > 0 Then
                ReDim myArray(3)
                myArray(3) = Scale2
            Else
                ReDim myArray(2)
            End If
            myArray(0) = CommandClasses.Types.METER
            ' Meter Get
            myArray(1) = 1
            'Scale
            myArray(2) = CByte((ScaleValue And &H7) << 3)
            'Rate Type:
            If RateTypeValue > 0 Then myArray(2) = CByte(myArray(2) Or ((RateTypeValue And &H3) << 6))
            Return myArray
        Catch ex As System.Exception
            Return Nothing
        End Try
    End Function

    Friend Function METER_METER_GET(ByVal node_id As Integer, ByVal eWait As ZW_ConstantsEnums.eWaitOrNot, ByVal Frame As Byte(), ByVal Instance As Integer, ByVal Priority As Boolean) As Byte()
        Dim RecvData() As Byte = Nothing
        ' A failure is returned as the five bytes of "ERROR" rather than Nothing, so callers must
        ' compare content, not check for null. A Nothing frame fails before anything is sent.
        Dim ErrorData() As Byte = System.Text.Encoding.Default.GetBytes("ERROR")
        If Frame Is Nothing Then Return ErrorData
        Try
            If Not mvarAPI.MASTER_Send_Data(CByte(node_id), Instance, Frame, CBool(Util.IIf(eWait = ZW_ConstantsEnums.eWaitOrNot.Wait, True, False)), CommandClasses.Types.METER, New Byte() {2}, RecvData, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, Priority) Then
                Return ErrorData
            End If
            ' In DoNotWait mode there is no reply to return, so the same "ERROR" bytes come back
            ' even after a successful send.
            If eWait = ZW_ConstantsEnums.eWaitOrNot.DoNotWait Then
                Return ErrorData
            End If
            Return RecvData
        Catch ex As System.Exception
            Return ErrorData
        End Try
    End Function

    ''' <summary>
    ''' Sends a two-byte Meter Reset to the device's node and command class instance without
    ''' waiting. It then updates the HomeSeer device value to match the outcome.
    ''' </summary>
    Friend Function METER_METER_RESET(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then
            Util.LogError("Command to reset a meter device failed - invalid object (1) passed to the procedure.", Nothing, "")
            Return False
        End If
        Try
            If ZWave_Utils.InvalidNode(zd.Node_ID) Then
                Util.LogError("Command to reset a meter device (" & Util.DeviceName(zd) & ") failed - the node number in the device is invalid.", Nothing, "")
                Return False
            End If
            Dim bytMSG(1) As Byte
            bytMSG(0) = CommandClasses.Types.METER
            ' Meter Reset
            bytMSG(1) = 5
            Dim RecvData() As Byte = Nothing
            If mvarAPI.MASTER_Send_Data(zd.Node_ID, zd.ZWData.CommandClass_Instance, bytMSG, False, CommandClasses.Types.NULL, Nothing, RecvData, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False) Then
                ' On a successful send the value is set to 0 and marked "Reset" right away,
                ' without waiting for the meter to confirm.
                Util.UpdateValueMarkChange(zd, 0.0, "Reset", "", "", False)
                Return True
            End If
            ' If the send is refused, the device value is marked invalid instead of keeping the
            ' old reading.
            Util.SetDeviceInvalidValue(zd.dvRef)
            Return False
        Catch ex As System.Exception
            Util.LogError("Command to reset a meter device (" & Util.DeviceName(zd) & ") failed - exception: " & ex.Message, Nothing, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Always waits for the supported report. Instance defaults to -1, the root device. Failure of
    ''' any kind returns the "ERROR" bytes.
    ''' </summary>
    Friend Function METER_METER_SUPPORTED_GET(ByVal node_id As Integer, Optional ByVal Instance As Integer = -1) As Byte()
        Dim bytMSG() As Byte
        Dim RecvData() As Byte = Nothing
        Dim ErrorData() As Byte = System.Text.Encoding.Default.GetBytes("ERROR")
        Try
            bytMSG = New Byte(1) {}
            bytMSG(0) = CommandClasses.Types.METER
            ' Meter Supported Get
            bytMSG(1) = 3
            If Not mvarAPI.MASTER_Send_Data(CByte(node_id), Instance, bytMSG, True, CommandClasses.Types.METER, New Byte() {4}, RecvData, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False) Then
                Return ErrorData
            End If
            Return RecvData
        Catch ex As System.Exception
        End Try
        Return ErrorData
    End Function

    ''' <summary>
    ''' Validates the device and node first, then requests the pulse count on the device's command
    ''' class instance. All failures return ASCII "ERROR" bytes.
    ''' </summary>
    Friend Function METER_PULSE_METER_PULSE_GET(ByRef zd As clsZWaveDevice, ByVal eWait As ZW_ConstantsEnums.eWaitOrNot, ByVal Priority As Boolean) As Byte()
        If zd Is Nothing Then Return System.Text.Encoding.ASCII.GetBytes("ERROR")
        Dim bytMSG() As Byte = Nothing
        Dim RecvData() As Byte = Nothing
        If ZWave_Utils.InvalidNode(zd.Node_ID) Then
            Util.LogError("Cannot get the meter pulse count for " & Util.DeviceName(zd.dvRef) & " as the node ID cannot be determined.", Nothing, "")
            Return System.Text.Encoding.ASCII.GetBytes("ERROR")
        End If
        bytMSG = FrameGenerator.Zw_MeterPulseGetFrame()
        Try
            If Not mvarAPI.MASTER_Send_Data(zd.Node_ID, zd.ZWData.CommandClass_Instance, bytMSG, CBool(Util.IIf(eWait = ZW_ConstantsEnums.eWaitOrNot.Wait, True, False)), CommandClasses.Types.METER_PULSE, New Byte() {5}, RecvData, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, Priority) Then
                Return System.Text.Encoding.ASCII.GetBytes("ERROR")
            End If
            ' In DoNotWait mode whatever is in RecvData, normally Nothing, is returned as is and
            ' skips the checks below.
            If eWait = ZW_ConstantsEnums.eWaitOrNot.DoNotWait Then Return RecvData
        Catch ex As System.Exception
            RecvData = Nothing
        End Try
        If RecvData Is Nothing Then Return System.Text.Encoding.ASCII.GetBytes("ERROR")
        ' A waited reply is only accepted if it has at least six bytes and starts with 53, 5.
        ' Anything else is turned into "ERROR".
        If RecvData.Length < 6 Then Return System.Text.Encoding.ASCII.GetBytes("ERROR")
        If Not (RecvData(0) = 53 And RecvData(1) = 5 And RecvData.Length > 5) Then
            Return System.Text.Encoding.ASCII.GetBytes("ERROR")
        End If
        Return RecvData
    End Function
#End Region

#Region "Multi Channel CC"

    Friend Function MULTI_CHANNEL_MULTI_CHANNEL_CAPABILITY_GET(ByVal NodeID As Integer, ByVal EndPoint As Byte) As Byte()
        ' Frame layout is class, command 9, endpoint. The reply is waited for and returned
        ' undecoded, or Nothing on failure.
        Dim bytMSG(2) As Byte
        Dim RecvData() As Byte = Nothing
        Try
            Dim EP As Byte = CByte(127 And EndPoint)
            bytMSG(0) = CommandClasses.Types.MULTI_CHANNEL
            ' Multi Channel Capability Get
            bytMSG(1) = 9
            ' The EndPoint argument is sent unmasked.
            bytMSG(2) = EndPoint
            If Not mvarAPI.MASTER_Send_Data(CByte(NodeID), -1, bytMSG, True, CommandClasses.Types.MULTI_CHANNEL, New Byte() {10}, RecvData, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False) Then
                Return Nothing
            End If
            Return RecvData
        Catch ex As System.Exception
            Util.LogError("Exception in Z-Wave Multi_Channel_Capability_Get for node " & NodeID.ToString & ": " & ex.Message, Nothing, "")
        End Try
        Return Nothing
    End Function

    Friend Function MULTI_CHANNEL_MULTI_CHANNEL_END_POINT_GET(ByVal NodeID As Integer) As Byte()
        ' Two-byte End Point Get, always sent to the root (-1) and waited on. Send failures and
        ' exceptions both return Nothing, and only exceptions are logged.
        Dim bytMSG(1) As Byte
        Dim RecvData() As Byte = Nothing
        Try
            bytMSG(0) = CommandClasses.Types.MULTI_CHANNEL
            ' Multi Channel End Point Get
            bytMSG(1) = 7
            If Not mvarAPI.MASTER_Send_Data(CByte(NodeID), -1, bytMSG, True, CommandClasses.Types.MULTI_CHANNEL, New Byte() {8}, RecvData, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False) Then
                Return Nothing
            End If
            Return RecvData
        Catch ex As System.Exception
            Util.LogError("Exception in Z-Wave Multi_Channel_End_Point_Get for node " & NodeID.ToString & ": " & ex.Message, Nothing, "")
        End Try
        Return Nothing
    End Function

    Friend Function MULTI_INSTANCE_MULTI_INSTANCE_GET(ByVal NodeID As Integer, ByVal ZWCC As CommandClasses.Types) As Byte()
        Dim bytMSG() As Byte
        Dim RecvData() As Byte = Nothing
        Try
            ' The command class to ask about is placed in the frame by FrameGenerator.
            ' Convert.ToByte throws if the enum value does not fit a byte, and that ends in the
            ' logged Nothing return.
            bytMSG = FrameGenerator.Zw_MultiInstanceGetFrame(Convert.ToByte(ZWCC))
            If Not mvarAPI.MASTER_Send_Data(CByte(NodeID), -1, bytMSG, True, CommandClasses.Types.MULTI_CHANNEL, New Byte() {5}, RecvData, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False) Then
                Return Nothing
            End If
            Return RecvData
        Catch ex As System.Exception
            Util.LogError("Exception in Z-Wave Multi_Instance_Get for node " & NodeID.ToString & ": " & ex.Message, Nothing, "")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Answers a capability query for endpoint EP with a fixed device class and command class list.
    ''' It mirrors the request's CRC16 and security flags, like the manufacturer specific report.
    ''' </summary>
    Friend Function MULTI_CHANNEL_MULTI_CHANNEL_CAPABILITY_REPORT(ByVal NodeID As Integer, ByVal EP As Byte, ByRef ReceiveFlags As ReceiveFlags) As Boolean
        Dim bytMSG() As Byte
        Dim RecvData() As Byte = Nothing
        Dim crc16 As ZW_ConstantsEnums.ZWCRC16Trans = ZW_ConstantsEnums.ZWCRC16Trans.Undefined
        Dim secure As ZW_ConstantsEnums.ZWSecureTrans = ZW_ConstantsEnums.ZWSecureTrans.Undefined

        If ReceiveFlags IsNot Nothing Then
            If ReceiveFlags.IsCRC16 Then crc16 = ZW_ConstantsEnums.ZWCRC16Trans.CRC16
            If ReceiveFlags.IsSecurity Then secure = ZW_ConstantsEnums.ZWSecureTrans.Secure
        End If

        Try
            Dim GenDevice As GenericDevices.GenericDevice = Nothing
            ' Both device class lookups must succeed. If either FindByKey or FindSpecificByName
            ' returns Nothing, the method returns False without sending.
            GenDevice = GenericDevices.FindByKey(CByte(2))
            If GenDevice Is Nothing Then Return False
            Dim SpecDevice As GenericDevices.SpecificDevice = Nothing
            Dim SpecDevices As List(Of GenericDevices.SpecificDevice) = GenDevice.SpecificDevices
            SpecDevice = GenDevice.FindSpecificByName(CType(42, GenericDevices.SpecificDeviceTypes))
            If SpecDevice Is Nothing Then Return False

            ' The order of this list is the order in which the command classes appear in the
            ' report.
            Dim CCList As New List(Of CommandClasses.Types)
            CCList.Add(CommandClasses.Types.BASIC)
            CCList.Add(CommandClasses.Types.SWITCH_MULTILEVEL)
            CCList.Add(CommandClasses.Types.SWITCH_BINARY)
            CCList.Add(CommandClasses.Types.ASSOCIATION)
            CCList.Add(CommandClasses.Types.MULTI_CHANNEL_ASSOCIATION)
            CCList.Add(CommandClasses.Types.SCENE_ACTIVATION)
            CCList.Add(CommandClasses.Types.SCENE_ACTUATOR_CONF)
            CCList.Add(CommandClasses.Types.SCENE_CONTROLLER_CONF)
            Dim CCArray As CommandClasses.Types() = CCList.ToArray

            ' New Byte(4 + n) allocates n + 5 bytes: five header bytes plus one per command class.
            ' With the eight classes listed this is 13 bytes, indices 0 to 12.
            bytMSG = New Byte(4 + CCArray.Length) {}
            bytMSG(0) = CommandClasses.Types.MULTI_CHANNEL
            ' Multi Channel Capability Report
            bytMSG(1) = 10
            bytMSG(2) = EP
            bytMSG(3) = GenDevice.Key
            bytMSG(4) = SpecDevice.Key
            ' The command class list fills bytes 5 onward, straight after the class, command,
            ' endpoint and the two device class keys.
            Array.Copy(CCArray, 0, bytMSG, 5, CCArray.Length)

            ' The report is sent without waiting, since it is itself the answer to a request.
            If Not mvarAPI.MASTER_Send_Data(CByte(NodeID), -1, bytMSG, False, CommandClasses.Types.MULTI_CHANNEL, Nothing, RecvData, False, secure, crc16, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False) Then
                Return False
            End If
            Return True
        Catch ex As System.Exception
            Util.LogError("Exception in Z-Wave Multi_Channel_Capability_Report for node " & NodeID.ToString & ", EP " & EP.ToString & " := " & ex.Message, Nothing, "")
        End Try
        Return False
    End Function
#End Region

#Region "No Operation CC"

    ''' <summary>
    ''' Sends a one-byte frame whose only byte is 0, without waiting for a reply. True only means
    ''' MASTER_Send_Data accepted it. Failures are logged only when debug logging is on.
    ''' </summary>
    Friend Function NO_OPERATION_NO_OPERATION_SET(ByVal nodeid As Integer, Optional ByVal Priority As Boolean = False) As Boolean
        Dim bytMSG(0) As Byte
        Try
            bytMSG(0) = 0
            Dim RecvData() As Byte = Nothing
            If Not mvarAPI.MASTER_Send_Data(CByte(nodeid), -1, bytMSG, False, CommandClasses.Types.NULL, Nothing, RecvData, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, Priority) Then
                If Globals.gDebugLog Then
                    Util.LogDebug("Unable to send a NULL command to Z-Wave device " & nodeid.ToString, Nothing, "")
                End If
                Return False
            End If
            Return True
        Catch ex As System.Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same single zero-byte send as NO_OPERATION_NO_OPERATION_SET, except that the caller chooses
    ''' the transmit options instead of the route-ack default. Priority is always False.
    ''' </summary>
    Friend Function NO_OPERATION_NO_OPERATION_SET_TX_OPTION(ByVal nodeid As Integer, ByVal txoption As ZW_ControllerConst.transmit_options_values) As Boolean
        Dim bytMSG(0) As Byte
        Try
            bytMSG(0) = 0
            Dim RecvData() As Byte = Nothing
            If Not mvarAPI.MASTER_Send_Data(CByte(nodeid), -1, bytMSG, False, CommandClasses.Types.NULL, Nothing, RecvData, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, txoption, False) Then
                If Globals.gDebugLog Then
                    Util.LogDebug("Unable to send a NULL command to Z-Wave device " & nodeid.ToString, Nothing, "")
                End If
                Return False
            End If
            Return True
        Catch ex As System.Exception
            Return False
        End Try
    End Function
#End Region


End Class

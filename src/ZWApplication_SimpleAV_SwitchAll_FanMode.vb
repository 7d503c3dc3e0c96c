' Builds Z-Wave command frames for the simple AV control, switch all, multilevel and binary
' switch, basic set, thermostat setback and thermostat fan mode command classes, and sends them
' through MASTER_Send_Data, either on mvarAPI or on the device's own API. When a reply is wanted,
' the call is given the class byte and command byte of the expected report, and the raw reply
' comes back in a ByRef array. GET methods return those raw bytes, an Integer, or an error marker
' (Nothing, -1 or the bytes of "ERROR"). SET methods return a Boolean, a String or a count from
' Send_To_Collection. The simple AV GET drives the supported-report GET once per report, and the
' AV SET keeps a sequence number on the device's API that is shared across calls.
Imports Scheduler
Imports Zensys
Imports Zensys.ZWave
Imports Zensys.ZWave.Xml.Application

Partial Friend Class ZWApplication

#Region "Command Class AV CONTROL"


#End Region

#Region "Command Class SIMPLE_AV_CONTROL"

    ''' <summary>
    ''' Sends a 0x94/0x02 GET and waits for the 0x94/0x03 report, whose byte 2 is the number of
    ''' supported-command reports. It then fetches reports 1 to N in order through
    ''' SIMPLE_AV_CONTROL_SUPPORTED_GET and turns every set bit in their bitmask bytes (index 3
    ''' onward) into a command number. Any send failure, short frame or mismatch returns False, and
    ''' AVCommands is only assigned when at least one command was found.
    ''' </summary>
    Friend Function SIMPLE_AV_CONTROL_SIMPLE_AV_CONTROL_GET_and_SUPPORTED(ByVal NodeID As Byte, ByRef AVCommands() As UInt16, Optional ByVal Instance As Integer = -1) As Boolean
        If InvalidNode(NodeID) Then
            LogDebug("SIMPLE_AV_CONTROL_SIMPLE_AV_CONTROL_GET ERROR: dv has an invalid Node ID.")
            Return False
        End If
        Dim data(1) As Byte
        Dim ret_data() As Byte = Nothing
        data(0) = &H94
        data(1) = &H2
        Try
            ' A False result from the send and a thrown exception are both reduced to ret_data =
            ' Nothing, so the checks below handle both the same way.
            If (mvarAPI.MASTER_Send_Data(NodeID, Instance, data, True, &H94, New Byte() {&H3}, ret_data)) = False Then
                ret_data = Nothing
            End If
        Catch ex As Exception
            ret_data = Nothing
        End Try
        If ret_data Is Nothing Then
            LogDebug("SIMPLE_AV_CONTROL_SIMPLE_AV_CONTROL_GET ERROR: Data from GET is Nothing.")
            Return False
        End If
        ' Three bytes are the minimum: class, command and the report count read at index 2.
        If ret_data.Length < 3 Then
            LogDebug("SIMPLE_AV_CONTROL_SIMPLE_AV_CONTROL_GET ERROR: Data from GET is < 3 in Length.")
            Return False
        End If
        If (ret_data(0) <> &H94) Or (ret_data(1) <> &H3) Then
            LogDebug("SIMPLE_AV_CONTROL_SIMPLE_AV_CONTROL_GET ERROR: Data from GET is not SIMPLE_AV_CONTROL/REPORT.")
            Return False
        End If
        ' If the count is 0, the loop below does not run, the list stays empty and the function
        ' returns False at the Count check.
        Dim NumberOfReports As Byte = ret_data(2)
        Dim avcommands_local As New List(Of UInt16)
        ' BitOffset counts mask bytes across all reports and is not reset per report, so numbering
        ' continues from one report into the next. This is only correct because the reports are
        ' read strictly in order 1..N, which the report-number check enforces.
        Dim BitOffset As UInt32 = 0
        Dim ThisReport() As Byte
        For i As Byte = 1 To NumberOfReports
            ThisReport = SIMPLE_AV_CONTROL_SIMPLE_AV_CONTROL_SUPPORTED_GET(NodeID, i, Instance)
            If ThisReport Is Nothing Then
                LogDebug("SIMPLE_AV_CONTROL_SIMPLE_AV_CONTROL_GET ERROR: Supported Report " & i.ToString & " is Nothing.")
                Return False
            End If
            ' At least class, command, report number and one mask byte are required.
            If ThisReport.Length < 4 Then
                LogDebug("SIMPLE_AV_CONTROL_SIMPLE_AV_CONTROL_GET ERROR: Supported Report " & i.ToString & " has a length < 4.")
                Return False
            End If
            ' The report number echoed in byte 2 must equal the one requested, otherwise the
            ' running BitOffset would attach the wrong command numbers.
            If ThisReport(2) <> i Then
                LogDebug("SIMPLE_AV_CONTROL_SIMPLE_AV_CONTROL_GET ERROR: Supported Report " & i.ToString & " does not match the Supported Report received.")
                Return False
            End If
            For j = 3 To (ThisReport.Length - 1)
                Dim AVCommandBit As UInt16
                For BitNumber As UInt16 = 0 To 7
                    ' Command numbers start at 1. For example, the third mask byte overall
                    ' (BitOffset 2) with bit 3 set gives 2*8 + 3 + 1 = 20. A first mask byte of
                    ' 0x05 gives commands 1 and 3.
                    AVCommandBit = (BitOffset * 8) + (BitNumber + 1)
                    ' Masking the byte with 2^BitNumber gives a nonzero value exactly when that
                    ' bit is set, and nonzero is treated as True.
                    If (ThisReport(j) And Math.Pow(2, BitNumber)) Then
                        avcommands_local.Add(AVCommandBit)
                    End If
                Next
                BitOffset += 1
            Next
        Next
        If avcommands_local Is Nothing Then
            LogDebug("SIMPLE_AV_CONTROL_SIMPLE_AV_CONTROL_GET ERROR: AVCommands list is empty.")
            Return False
        End If
        ' This also covers reports whose mask bytes are all zero, so a node that advertises no
        ' commands is treated as a failure.
        If avcommands_local.Count < 1 Then
            LogDebug("SIMPLE_AV_CONTROL_SIMPLE_AV_CONTROL_GET ERROR: AVCommands list is empty.")
            Return False
        End If
        AVCommands = avcommands_local.ToArray
        Return True
    End Function

    ''' <summary>
    ''' Builds a 0x94/0x01 frame: sequence number, key attribute, the two-byte media device, then
    ''' each command as two bytes. It sends the frame to the device's command-class instance without
    ''' waiting for a reply. It returns False for a Nothing device, an invalid node, a Nothing or
    ''' empty command list, a failed send or an exception.
    ''' </summary>
    Friend Function SIMPLE_AV_CONTROL_SIMPLE_AV_CONTROL_SET(ByVal zd As clsZWaveDevice, ByVal key_attribute As ZW_ConstantsEnums.SimpleAVKeyCommands, ByVal MediaDevice As UInt16, ByVal Commands() As UInt16) As Boolean
        If zd Is Nothing Then Return False
        If InvalidNode(zd.Node_ID) Then Return False
        If Commands Is Nothing Then Return False
        If Commands.Length = 0 Then Return False
        'MediaDevice provided by the calling program.
        Try
            ' The upper bound 5 + 2n gives 6 + 2n bytes. With two commands the array has 10 bytes,
            ' and the commands sit at indexes 6–7 and 8–9.
            Dim data_Set(5 + (Commands.Length * 2)) As Byte
            Dim ret_data() As Byte = Nothing
            data_Set(0) = &H94
            data_Set(1) = &H1
            ' The sequence number lives on zd.API, so it persists between calls for that API. At
            ' 255 it is reset to 0 before the increment, so the next value sent is 1 and the Byte
            ' addition never overflows.
            If zd.API.SimpleAVSeqNumber = Byte.MaxValue Then zd.API.SimpleAVSeqNumber = CByte(0)
            zd.API.SimpleAVSeqNumber += CByte(1)
            data_Set(2) = zd.API.SimpleAVSeqNumber
            data_Set(3) = key_attribute
            ' Values are written high byte first. For example, a MediaDevice of 0x0102 is written
            ' as 0x01 then 0x02; each command is encoded the same way below.
            data_Set(4) = (MediaDevice >> 8) And 255
            data_Set(5) = MediaDevice And 255
            For i As Integer = 0 To Commands.Length - 1
                data_Set((i * 2) + 6) = (Commands(i) >> 8) And 255
                data_Set((i * 2) + 7) = Commands(i) And 255
            Next
            If (zd.API.MASTER_Send_Data(zd.Node_ID, zd.ZWData.CommandClass_Instance, data_Set, False, 0, Nothing, ret_data)) = False Then
                Return False
            End If
            Return True
        Catch ex As Exception
            LogWarning("Error in SIMPLE_AV_CONTROL_SIMPLE_AV_CONTROL_SET: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sends 0x94/0x04 with the requested report number and waits for a 0x94/0x05 reply. It returns
    ''' the raw frame, or Nothing on failure or exception. Length and report-number checks are left
    ''' to the caller.
    ''' </summary>
    Friend Function SIMPLE_AV_CONTROL_SIMPLE_AV_CONTROL_SUPPORTED_GET(ByVal NodeID As Integer, ByVal Report As Byte, Optional ByVal Instance As Integer = -1) As Byte()
        Dim data(2) As Byte
        Dim ret_data() As Byte = Nothing
        data(0) = &H94
        data(1) = &H4
        data(2) = Report
        Try
            If (mvarAPI.MASTER_Send_Data(NodeID, Instance, data, True, &H94, New Byte() {&H5}, ret_data)) = False Then
                ret_data = Nothing
            End If
        Catch ex As Exception
            ret_data = Nothing
        End Try
        Return ret_data
    End Function

#End Region

#Region "Command Class SWITCH_ALL"

    ''' <summary>
    ''' Sends the switch-all GET frame and waits for a 0x27/0x03 report. It returns byte 2 of the
    ''' reply, or -1 when the send fails, throws, returns Nothing, or returns bytes that decode to
    ''' the text "ERROR".
    ''' </summary>
    Friend Function SWITCH_ALL_SWITCH_ALL_GET(ByVal nodeid As Integer, Optional ByVal Channel As Integer = -1) As Integer
        Dim ret_data As Byte() = Nothing
        Dim data_get() As Byte = Zensys.ZWave.FrameGenerator.Zw_SwitchAllGetFrame
        Try
            If (mvarAPI.MASTER_Send_Data(nodeid, Channel, data_get, True, &H27, New Byte() {&H3}, ret_data)) = False Then
                Return (-1)
            End If
        Catch ex As Exception
            Return (-1)
        End Try
        Try
            If ret_data Is Nothing Then Return (-1)
            ' The reply is decoded as text only to compare it with the "ERROR" marker. A decoding
            ' exception is swallowed and processing continues.
            Dim RetChr As String = System.Text.Encoding.Default.GetString(ret_data)
            If (RetChr = "ERROR") Then Return (-1)
        Catch ex As Exception
        End Try
        ' ReturnValue starts at 0. If the reply is shorter than 3 bytes, the index exception is
        ' swallowed and 0 is returned, not -1.
        Dim ReturnValue As Integer
        Try
            ReturnValue = ret_data(2) 'status
        Catch ex As Exception
        End Try
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Sends the switch-all SET frame for the given mode without waiting. It returns an empty
    ''' string on success, and "ERROR" if the send returns False or throws.
    ''' </summary>
    Friend Function SWITCH_ALL_SWITCH_ALL_SET(ByVal nodeid As Integer, ByVal mode As ZW_ConstantsEnums.SWITCH_ALL_SET_MODE, Optional ByVal Channel As Integer = -1) As String
        Dim ret_data As Byte() = Nothing
        Dim ReturnValue As String = ""
        Dim data_set() As Byte = Zensys.ZWave.FrameGenerator.Zw_SwitchAllSetFrame(Convert.ToByte(mode))
        Try
            If (mvarAPI.MASTER_Send_Data(nodeid, Channel, data_set, False, &H0, Nothing, ret_data)) = False Then
                Return "ERROR"
            End If
            Return ""
        Catch ex As Exception
            ReturnValue = "ERROR"
        End Try
        Return ReturnValue
    End Function

#End Region

#Region "Command Class SWITCH_MULTILEVEL"

    ''' <summary>
    ''' Sends a multilevel-switch level change to a device whose data says Switch_Multilevel with a
    ''' version from 2 to 200; any other device, or an Undefined SS, returns False before anything
    ''' is sent. Stop_Now sends the two-byte 0x26/0x05 stop. Otherwise it sends a five-byte
    ''' 0x26/0x04 start frame: flags, start level and dimming duration.
    ''' </summary>
    Friend Function SWITCH_MULTILEVEL_SWITCH_MULTILEVEL_START_STOP_LEVEL(ByRef zd As clsZWaveDevice, ByVal SS As ZW_ConstantsEnums.StartStopLevel, Optional ByVal Priority As Boolean = False) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False
        If zd.ZWData.CommandClass <> Zensys.ZWave.CommandClasses.Types.Switch_Multilevel Then Return False
        If zd.ZWData.CommandClass_Version < 2 Then Return False
        If zd.ZWData.CommandClass_Version > 200 Then Return False
        If SS = ZW_ConstantsEnums.StartStopLevel.Undefined Then Return False
        Dim ret_data() As Byte = Nothing
        Try
            If SS = ZW_ConstantsEnums.StartStopLevel.Stop_Now Then
                Dim Data_set(1) As Byte
                Data_set(0) = &H26
                Data_set(1) = 5
                ' Both sends use route-with-ack transmit options and pass Priority through, and
                ' neither waits for a reply.
                If (mvarAPI.MASTER_Send_Data(zd.Node_ID, zd.ZWData.CommandClass_Instance, Data_set, False, &H0, Nothing, ret_data, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, Priority)) = False Then
                    Return False
                End If
                Return True
            End If
            ' Layout: [0]=class, [1]=command, [2]=flags (0x20 ignore start level, 0x40 set for
            ' Start_Down), [3]=start level, [4]=dimming duration.
            Dim data_get(4) As Byte
            data_get(0) = &H26
            data_get(1) = 4
            data_get(2) = 0
            data_get(3) = 0
            ' When the ignore flag is set, the start level stays 0. Otherwise the start level is
            ' 50 if the device is configured for that option. If not, it is taken from the current
            ' device value: above 50 starts at 99, and 50 or below starts at 0.
            If zd.ZWData.LevelChangeIgnoreStart Then
                data_get(2) = data_get(2) Or CByte(&H20)
            Else
                If zd.ZWData.LevelChangeStartLevelOption50 Then
                    data_get(3) = 50
                Else
                    ' For example, with the current value at 30, not ignoring the start level and
                    ' no option 50, Start_Down gives flags 0x40 and start level 0, while Start_Up
                    ' gives flags 0x00 and start level 0.
                    If hs.DeviceValueEx(zd.dvRef) > 50 Then
                        data_get(3) = 99
                    Else
                        data_get(3) = 0
                    End If
                End If
            End If
            If SS = ZW_ConstantsEnums.StartStopLevel.Start_Down Then
                data_get(2) = data_get(2) Or CByte(&H40)
            End If
            data_get(4) = zd.ZWData.DimmingDuration
            If (mvarAPI.MASTER_Send_Data(zd.Node_ID, zd.ZWData.CommandClass_Instance, data_get, False, &H0, Nothing, ret_data, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, Priority)) = False Then
                Return False
            End If
            Return True
        Catch ex As Exception
            LogError("Exception with level command for " & DeviceName(zd) & " of " & SS.ToString & ". Ex=" & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sends either a binary-switch GET (class 0x25) or a multilevel-switch GET (class 0x26), both
    ''' expecting report command 0x03. When waiting, it returns the reply only if it has at least 3
    ''' bytes and its first byte matches the class sent. Only the class byte is checked, not the
    ''' command byte.
    ''' </summary>
    Friend Function SWITCH_SWITCH_MULTILEVEL_BINARY_GET(ByVal NodeID As Integer, ByVal eWait As ZW_ConstantsEnums.eWaitOrNot, ByVal BinaryTrue As Boolean, ByVal Instance As Integer, ByVal Priority As Boolean) As Byte()
        Dim ret_data() As Byte = Nothing
        Dim Data_get() As Byte
        Dim ClassByte As Byte
        Dim CommandByte As Byte
        Try
            If BinaryTrue Then
                Data_get = Zensys.ZWave.FrameGenerator.Zw_SwitchBinaryGetFrame()
                ClassByte = &H25
                CommandByte = &H3
            Else
                Data_get = Zensys.ZWave.FrameGenerator.Zw_SwitchMultilevelGetFrame()
                ClassByte = &H26
                CommandByte = &H3
            End If
            If (mvarAPI.MASTER_Send_Data(NodeID, Instance, Data_get, (eWait = ZW_ConstantsEnums.eWaitOrNot.Wait), ClassByte, New Byte() {CommandByte}, ret_data, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, Priority)) = False Then
                ret_data = Nothing
            End If
            ' With DoNotWait the result is always Nothing, whether or not the send succeeded, so
            ' callers cannot use the return value to detect a sent frame.
            If eWait = ZW_ConstantsEnums.eWaitOrNot.DoNotWait Then
                Return Nothing
            End If
            If ret_data Is Nothing Then
                Return Nothing
            End If
            LogDebug("GET_SWITCH_REAL for node " & NodeID.ToString & " received: " & ZWaveAPI.Debug_Frame(ret_data))
            If ret_data.Length < 3 Then
                Return Nothing
            End If
            If (ret_data(0) <> ClassByte) Then
                Return Nothing
            End If
        Catch ex As Exception
            LogWarning("Z-Wave GetSwitchLevel: " & ex.Message)
            ret_data = Nothing
        End Try
        Return ret_data
    End Function

    ''' <summary>
    ''' Sends 0x26/0x06 and waits for 0x26/0x07. It returns the reply only when it has at least 4
    ''' bytes and both the class and command bytes match; otherwise it returns Nothing, including
    ''' after an exception.
    ''' </summary>
    Friend Function SWITCH_MULTILEVEL_SWITCH_MULTILEVEL_SUPPORTED_GET(ByVal NodeID As Integer, ByVal Instance As Integer, ByVal Priority As Boolean) As Byte()
        Dim ret_data() As Byte = Nothing
        Try
            Dim Data_get(1) As Byte
            Data_get(0) = &H26
            Data_get(1) = &H6
            If (mvarAPI.MASTER_Send_Data(NodeID, Instance, Data_get, True, &H26, New Byte() {&H7}, ret_data, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, Priority)) = False Then
                ret_data = Nothing
            End If
            If ret_data Is Nothing Then
                Return Nothing
            End If
            LogDebug("GET_SWITCH_REAL for node " & NodeID.ToString & " received: " & ZWaveAPI.Debug_Frame(ret_data))
            If ret_data.Length < 4 Then
                Return Nothing
            End If
            If (ret_data(0) <> &H26) Then
                Return Nothing
            End If
            If (ret_data(1) <> &H7) Then
                Return Nothing
            End If
        Catch ex As Exception
            LogWarning("Z-Wave SWITCH_MULTILEVEL_SUPPORTED_GET: " & ex.Message)
            ret_data = Nothing
        End Try
        Return ret_data
    End Function

    ''' <summary>
    ''' Maps a multilevel switch type byte to a pair of labels: index 0 for one direction and index
    ''' 1 for the other. For example, 3 gives Close/Open, 0 gives Undefined/Not Supported, and any
    ''' value above 7 gives Reserved for both.
    ''' </summary>
    Friend Shared Function Convert_SWITCH_MULTILEVEL_SWITCH_TYPE_ToString(ByVal SwitchType As Byte) As String()
        Dim ReturnString(1) As String
        Select Case SwitchType
            Case 0
                ReturnString(0) = "Undefined"
                ReturnString(1) = "Not Supported"
            Case 1
                ReturnString(0) = "Off"
                ReturnString(1) = "On"
            Case 2
                ReturnString(0) = "Down"
                ReturnString(1) = "Up"
            Case 3
                ReturnString(0) = "Close"
                ReturnString(1) = "Open"
            Case 4
                ReturnString(0) = "Counter-Clockwise"
                ReturnString(1) = "Clockwise"
            Case 5
                ReturnString(0) = "Left"
                ReturnString(1) = "Right"
            Case 6
                ReturnString(0) = "Reverse"
                ReturnString(1) = "Forward"
            Case 7
                ReturnString(0) = "Pull"
                ReturnString(1) = "Push"
            Case Else
                ReturnString(0) = "Reserved"
                ReturnString(1) = "Reserved"
        End Select
        Return ReturnString
    End Function

    ''' <summary>
    ''' Uses the same type numbering as Convert_SWITCH_MULTILEVEL_SWITCH_TYPE_ToString, but with
    ''' labels for starting a level change. For example, 1 gives Start Dimming/Start Brightening,
    ''' and values above 7 give Reserved.
    ''' </summary>
    Friend Shared Function Convert_SWITCH_MULTILEVEL_SWITCH_TYPE_LEVEL_CHANGE_ToString(ByVal SwitchType As Byte) As String()
        Dim ReturnString(1) As String
        Select Case SwitchType
            Case 0
                ReturnString(0) = "Undefined"
                ReturnString(1) = "Not Supported"
            Case 1
                ReturnString(0) = "Start Dimming"
                ReturnString(1) = "Start Brightening"
            Case 2
                ReturnString(0) = "Start Down"
                ReturnString(1) = "Start Up"
            Case 3
                ReturnString(0) = "Start Closing"
                ReturnString(1) = "Start Opening"
            Case 4
                ReturnString(0) = "Move Counter-Clockwise"
                ReturnString(1) = "Move Clockwise"
            Case 5
                ReturnString(0) = "Move Left"
                ReturnString(1) = "Move Right"
            Case 6
                ReturnString(0) = "Go In Reverse"
                ReturnString(1) = "Go Forward"
            Case 7
                ReturnString(0) = "Start Pulling"
                ReturnString(1) = "Start Pushing"
            Case Else
                ReturnString(0) = "Reserved"
                ReturnString(1) = "Reserved"
        End Select
        Return ReturnString
    End Function

    ''' <summary>
    ''' Uses the same type numbering again, with labels for a change already under way. For example,
    ''' 6 gives Reversing/Moving Forward, and values above 7 give Reserved.
    ''' </summary>
    Friend Shared Function Convert_SWITCH_MULTILEVEL_SWITCH_TYPE_LEVEL_CHANGE_In_Progress_ToString(ByVal SwitchType As Byte) As String()
        Dim ReturnString(1) As String
        Select Case SwitchType
            Case 0
                ReturnString(0) = "Undefined"
                ReturnString(1) = "Not Supported"
            Case 1
                ReturnString(0) = "Dimming"
                ReturnString(1) = "Brightening"
            Case 2
                ReturnString(0) = "Moving Down"
                ReturnString(1) = "Moving Up"
            Case 3
                ReturnString(0) = "Closing"
                ReturnString(1) = "Opening"
            Case 4
                ReturnString(0) = "Moving Counter-Clockwise"
                ReturnString(1) = "Moving Clockwise"
            Case 5
                ReturnString(0) = "Moving Left"
                ReturnString(1) = "Moving Right"
            Case 6
                ReturnString(0) = "Reversing"
                ReturnString(1) = "Moving Forward"
            Case 7
                ReturnString(0) = "Pulling"
                ReturnString(1) = "Pushing"
            Case Else
                ReturnString(0) = "Reserved"
                ReturnString(1) = "Reserved"
        End Select
        Return ReturnString
    End Function

    ''' <summary>
    ''' Sends a basic SET with the given value to the given instance, without waiting, and returns
    ''' the send result. zd is dereferenced without a check, so it must not be Nothing.
    ''' </summary>
    Friend Function BASIC_SET_NO_MULTI(ByVal value As Byte, ByRef zd As clsZWaveDevice, ByVal instance As Integer) As Boolean
        Dim data() As Byte
        data = Zensys.ZWave.FrameGenerator.Zw_BasicSetFrame(value)
        Dim ret_data As Byte() = Nothing
        If mvarAPI.MASTER_Send_Data(zd.Node_ID, instance, data, False, &H0, Nothing, ret_data) Then
            Return True
        End If
        Return False
    End Function

#End Region

#Region "Command Class THERMOSTAT_SETBACK"

    ''' <summary>
    ''' SetValue carries both the setback type and the state. Values -128..122 give type 0 with the
    ''' value itself, 872..1122 give type 1 with value-1000, and 1872..2122 give type 2 with
    ''' value-2000. The state is sent as a signed byte. The frame goes to every node in NodeList
    ''' through Send_To_Collection, whose result is returned; otherwise the result is -1.
    ''' </summary>
    Friend Function THERMOSTAT_SETBACK_THERMOSTAT_SETBACK_SET(ByVal SetValue As Short, ByVal NodeList As List(Of ZW_ConstantsEnums.ZWExecSet), ByVal noqueue As Boolean) As Integer
        Dim data() As Byte = Nothing
        Dim setbacktype As Byte
        Dim setbackstate As Byte
        ' Any value outside the three ranges returns -1 before a frame is built. For example, 500
        ' and 1500 are both rejected.
        Select Case SetValue
            Case -128 To 122
                'no change
            Case 872 To 1122
                'no change
            Case 1872 To 2122
                'no change
            Case Else
                Return (-1)
        End Select
        ' After the range check, below 200 can only be the first range and below 1200 only the
        ' second, so the branches need no lower bounds.
        If SetValue < 200 Then
            setbacktype = CByte(0)
            Select Case SetValue
                ' -128 maps straight to 0x80, its two's-complement byte.
                Case -128
                    setbackstate = CByte(128)
                Case Is < 0
                    Dim temp As Integer = SetValue * -1
                    setbackstate = Convert.ToByte(temp)
                    ' Inverting the magnitude and adding 1 gives two's complement. For example,
                    ' -5: 5 = 0x05, Not gives 0xFA (250), and +1 gives 0xFB (251).
                    setbackstate = Not setbackstate
                    setbackstate += CByte(1)
                Case Else
                    setbackstate = Convert.ToByte(SetValue)
            End Select
        ElseIf SetValue < 1200 Then
            ' For example, 995 gives temp -5, type 1 and state 251, while 1010 gives temp 10, type
            ' 1 and state 10.
            Dim temp As Integer = SetValue - 1000
            setbacktype = CByte(1)
            Select Case temp
                Case -128
                    setbackstate = CByte(128)
                Case Is < 0
                    temp = temp * -1
                    setbackstate = Convert.ToByte(temp)
                    setbackstate = Not setbackstate
                    setbackstate += CByte(1)
                Case Else
                    setbackstate = Convert.ToByte(temp)
            End Select
        Else
            Dim temp As Integer = SetValue - 2000
            setbacktype = CByte(2)
            Select Case temp
                Case -128
                    setbackstate = CByte(128)
                Case Is < 0
                    temp = temp * -1
                    setbackstate = Convert.ToByte(temp)
                    setbackstate = Not setbackstate
                    setbackstate += CByte(1)
                Case Else
                    setbackstate = Convert.ToByte(temp)
            End Select
        End If
        Try
            data = Zensys.ZWave.FrameGenerator.Zw_ThermostatSetbackSetFrame(setbacktype, setbackstate)
        Catch ex As Exception
            LogError("Zensys screwed up another FrameGenerator: ThermostatSetbackSetFrame")
        End Try
        ' If the frame generator threw, data is still Nothing and the method falls through to -1.
        If Not (data Is Nothing) AndAlso (data.Length > 0) Then
            Return mvarAPI.gZWave.Send_To_Collection(NodeList, data, noqueue)
        End If
        Return (-1)
    End Function

#End Region

#Region "Command Class THERMOSTAT_FAN_MODE"

    ''' <summary>
    ''' Sends the fan mode GET through the device's own API and expects a 0x44/0x03 report when
    ''' waiting. It returns the bytes of "ERROR" if zd or its API is Nothing. Otherwise it returns
    ''' ret_data as left by the send; the send result is not checked, so this may be Nothing, and it
    ''' is also returned after an exception.
    ''' </summary>
    Friend Function THERMOSTAT_THERMOSTAT_FAN_MODE_GET(ByRef zd As clsZWaveDevice, ByVal eWait As ZW_ConstantsEnums.eWaitOrNot, ByVal Instance As Integer, ByVal Priority As Boolean) As Byte()
        If zd Is Nothing Then
            Return System.Text.Encoding.ASCII.GetBytes("ERROR")
        End If
        Dim data() As Byte
        If zd.API Is Nothing Then
            Return System.Text.Encoding.ASCII.GetBytes("ERROR")
        End If
        Dim ret_data As Byte() = Nothing
        Try
            data = Zensys.ZWave.FrameGenerator.Zw_ThermostatFanModeGetFrame()
            zd.API.MASTER_Send_Data(zd.Node_ID, Instance, data, (eWait = ZW_ConstantsEnums.eWaitOrNot.Wait), &H44, New Byte() {&H3}, ret_data, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, Priority)
            Return ret_data
        Catch ex As Exception
        End Try
        Return ret_data
    End Function

    ''' <summary>
    ''' Validates the mode against the enum, then sends one fan mode SET frame to every node in the
    ''' list through Send_To_Collection. It returns -1 for an undefined mode or a Nothing list, 0
    ''' for an empty list, and otherwise the collection send's result.
    ''' </summary>
    Friend Function THERMOSTAT_THERMOSTAT_FAN_MODE_SET(ByVal Mode As ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type, ByRef NodeList As List(Of ZW_ConstantsEnums.ZWExecSet), ByVal noqueue As Boolean) As Integer
        If [Enum].IsDefined(GetType(ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type), Mode) = False Then
            Return (-1)
        End If
        If NodeList Is Nothing Then
            Return (-1)
        End If
        If NodeList.Count < 1 Then
            Return (0)
        End If
        Dim Data_set() As Byte = Zensys.ZWave.FrameGenerator.Zw_ThermostatFanModeSetFrame(Convert.ToByte(Mode))
        Return mvarAPI.gZWave.Send_To_Collection(NodeList, Data_set, noqueue)
    End Function

    ''' <summary>
    ''' Sends a fan mode SET to a single device's command-class instance without waiting. On a
    ''' successful send, the device value is updated to the mode byte through UpdateValueMarkChange.
    ''' On a failed send, the device value is marked invalid and False is returned.
    ''' </summary>
    Friend Function THERMOSTAT_THERMOSTAT_FAN_MODE_SET(ByVal Mode As ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type, ByRef zd As clsZWaveDevice, ByVal noqueue As Boolean, Optional ByVal UpdateOnError As Boolean = False) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False
        If InvalidNode(zd.Node_ID) Then Return False
        If [Enum].IsDefined(GetType(ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type), Mode) = False Then
            Return False
        End If
        Dim data_set() As Byte = Zensys.ZWave.FrameGenerator.Zw_ThermostatFanModeSetFrame(Convert.ToByte(Mode))
        Dim ret_data() As Byte = Nothing
        If mvarAPI.MASTER_Send_Data(zd.Node_ID, zd.ZWData.CommandClass_Instance, data_set, False, 0, Nothing, ret_data) Then
            UpdateValueMarkChange(zd, CByte(Mode), "", "", "", False)
            Return True
        Else
            SetDeviceInvalidValue(zd.dvRef)
            Return False
        End If
    End Function

    ''' <summary>
    ''' Sends the fan mode supported GET and waits for a 0x44/0x05 report. It returns the raw reply
    ''' on success, and the bytes of "ERROR" when the send returns False or throws.
    ''' </summary>
    Friend Function THERMOSTAT_THERMOSTAT_FAN_MODE_SUPPORTED_GET(ByVal node_id As Integer, Optional ByVal Instance As Integer = -1) As Byte()
        Dim data() As Byte
        Dim RetData As Byte() = Nothing
        Dim ErrorReturn As Byte() = System.Text.Encoding.Default.GetBytes("ERROR")
        Try
            data = Zensys.ZWave.FrameGenerator.Zw_ThermostatFanModeSupportedGetFrame()
            If mvarAPI.MASTER_Send_Data(node_id, Instance, data, True, &H44, New Byte() {&H5}, RetData) = False Then
                Return ErrorReturn
            End If
            Return RetData
        Catch ex As Exception
        End Try
        Return ErrorReturn
    End Function

#End Region

End Class

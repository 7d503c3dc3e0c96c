' Builds Z-Wave frames for barrier operator signal subsystems, Basic get, basic window covering
' level changes, battery get, and climate control schedule override and changed reports, then
' checks or decodes the replies. Get methods send through MASTER_Send_Data with an expected reply
' command and then verify the reply header. The matching Handle_ methods decode a report into node
' data or a ByRef value. Some commands are not sent at once but queued as raw bytes on the root
' device's WakeUp_CQ for later delivery. Most methods catch exceptions, log them and report
' failure as False, -1 or Nothing.
Option Strict Off
Option Explicit On

Imports Scheduler
Imports System.Collections.Generic
Imports Zensys.ZWave.CommandClasses
Imports Zensys.ZWave
Imports ZW_ConstantsEnums

Partial Friend Class ZWApplication

    '*******************************************************************************************************
    '***** 
    '***** Z-Wave Class DTA Version 1.0.0
    '***** 
    '*******************************************************************************************************

#Region "BARRIER_OPERATOR"
    ''' <summary>
    ''' OPERATOR COMMANDS BARRIER_OPERATOR
    ''' </summary>
    Friend Function BARRIER_OPERATOR_BARRIER_OPERATOR_SIGNAL_SUPPORTED_GET(ByVal NodeID As Byte, ByVal Instance As Integer, ByRef bteReturn() As Byte,
                                                                         ByVal eWait As eWaitOrNot) As Boolean

        ' Node IDs that InvalidNode rejects stop here, before any frame is built, so nothing is
        ' sent.
        If InvalidNode(NodeID) Then Return False

        ' The frame has two bytes: the command class and the SIGNAL_SUPPORTED_GET command &H4. The
        ' request carries no parameters.
        Dim bteOUT(1) As Byte

        Try

            'COMMAND_CLASS_BARRIER_OPERATOR on byte 1
            bteOUT(0) = CByte(Types.COMMAND_CLASS_BARRIER_OPERATOR)
            'CMD_SIGNAL_SUPPORTED_GET on byte 2
            bteOUT(1) = &H4

            ' The wait flag is True only for eWaitOrNot.Wait. &H5 is passed as the expected reply
            ' command, so a waiting send returns the SIGNAL_SUPPORTED_REPORT in bteReturn.
            If Not mvarAPI.MASTER_Send_Data(NodeID, Instance, bteOUT, CBool(IIf(eWait = eWaitOrNot.Wait, True, False)),
                                        Types.COMMAND_CLASS_BARRIER_OPERATOR,
                                        New Byte() {&H5},
                                        bteReturn) Then

                Return False

            End If

            'If we don't need a response, get out
            If eWait = eWaitOrNot.DoNotWait Then Return True

            'Process the response
            If bteReturn Is Nothing Then Return False
            ' The header check below needs at least the class byte, the command byte and one
            ' bitmask byte.
            If bteReturn.Length < 3 Then Return False
            ' Only the reply header is checked here. The bitmask stays in bteReturn for
            ' Handle_BARRIER_OPERATOR_SIGNAL_SUPPORTED_REPORT to decode.
            If (bteReturn(0) = CByte(Types.COMMAND_CLASS_BARRIER_OPERATOR)) And (bteReturn(1) = &H5) Then Return True
            'If the response is something else, then fail
            Return False

        Catch ex As Exception
            Call LogError("Exception sending or processing BARRIER_SIGNAL_SUPPORTED_GET for Node " & NodeID.ToString & ":=" & ex.Message)
            ' Clears the ByRef buffer so the caller does not get a partial reply after an
            ' exception.
            bteReturn = Nothing
            Return False

        End Try

    End Function

    ''' <summary>
    ''' OPERATIONS BARRIER_OPERATOR
    ''' </summary>
    Friend Function Handle_BARRIER_OPERATOR_SIGNAL_SUPPORTED_REPORT(ByVal NodeData As clsZWaveDataV3dot0, ByVal bteIN() As Byte) As Boolean

        If bteIN Is Nothing Then Return False
        If NodeData Is Nothing Then Return False

        Dim bteTemp() As Byte = Nothing
        Dim lstTemp As New List(Of Byte)
        Dim i As Byte

        Try

            ' When the frame starts with the barrier class and report command &H5, the two-byte
            ' header is stripped. Otherwise the whole array is treated as a bare bitmask, and so
            ' is any frame of two bytes or less. Example: {class, &H5, &H03, &H01} leaves bteTemp
            ' = {&H03, &H01}. An empty input gives an empty bitmask.
            If bteIN.Length > 2 Then
                If (bteIN(0) = CByte(Types.COMMAND_CLASS_BARRIER_OPERATOR)) And (bteIN(1) = &H5) Then
                    ' An upper bound of Length-3 gives Length-2 elements, which matches the copy
                    ' count.
                    ReDim bteTemp(bteIN.Length - 3)
                    Array.Copy(bteIN, 2, bteTemp, 0, bteIN.Length - 2)
                Else
                    ReDim bteTemp(bteIN.Length - 1)
                    Array.Copy(bteIN, bteTemp, bteIN.Length)
                End If
            Else
                ReDim bteTemp(bteIN.Length - 1)
                Array.Copy(bteIN, bteTemp, bteIN.Length)
            End If

            If bteTemp Is Nothing Then Return False

            ' Each set bit becomes a 1-based subsystem number: bit b of byte n gives n*8+b+1. In
            ' the example, &H03 sets bits 0 and 1, giving 1 and 2, and &H01 in the second byte
            ' gives 9, so Support_Byte becomes {1, 2, 9}.
            For ByteCount As Integer = 0 To bteTemp.Length - 1
                For BitCount As Integer = 0 To 7
                    ' 2 ^ BitCount yields a Double. With Option Strict Off it is converted for the
                    ' And with the byte, and any nonzero result counts as True.
                    If ((2 ^ BitCount) And bteTemp(ByteCount)) Then
                        i = ByteCount * 8 + (BitCount + 1)
                        lstTemp.Add(i)
                    End If
                Next
            Next

            ' When no bits are set, Support_Byte is set to Nothing rather than an empty array, so
            ' readers must check for Nothing.
            If lstTemp.Count > 0 Then
                NodeData.Support_Byte = lstTemp.ToArray
            Else
                NodeData.Support_Byte = Nothing
            End If

            ' Returns True even when no subsystem bits were set. False comes only from null input
            ' or an exception.
            Return True

        Catch ex As Exception
            Call LogError("Error processing BARRIER_SIGNAL_SUPPORTED_REPORT:=" & ex.Message)
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Sends SIGNAL_SET at once without waiting for a reply. The _Wakeup variant below queues the
    ''' same frame instead.
    ''' </summary>
    Friend Function BARRIER_OPERATOR_BARRIER_OPERATOR_SIGNAL_SET(ByVal Node As clsZWaveDevice, ByVal Subsystem_Type As Byte,
                                          ByVal Subsystem_State As Byte) As Boolean

        If Node Is Nothing Then Return False
        If Node.ZWData Is Nothing Then Return False
        If InvalidNode(Node.Node_ID) Then Return False

        ' The frame has four bytes: class, command &H6, subsystem type and subsystem state.
        Dim bteBytes(3) As Byte
        Dim bteReturn() As Byte = Nothing

        Try

            'COMMAND_CLASS_BARRIER_OPERATOR on byte 1
            bteBytes(0) = CByte(Types.COMMAND_CLASS_BARRIER_OPERATOR)
            'CMD_SIGNAL_SET on byte 2
            bteBytes(1) = &H6

            'Subsystem type on byte 3
            If Subsystem_Type = &H0 Then
                ' Only subsystem types 1 and 2 are accepted. A 0 or anything above 2 returns False
                ' without sending or logging.
                Return False
            Else
                If Subsystem_Type > &H2 Then
                    Return False
                Else
                    bteBytes(2) = Subsystem_Type
                End If
            End If

            'Subsystem State on byte 4
            If Subsystem_State = &H0 Or Subsystem_State = &HFF Then
            Else
                ' The state must be exactly &H00 or &HFF. Any other value, such as &H01, is
                ' rejected before sending.
                Return False
            End If
            bteBytes(3) = Subsystem_State

            ' Uses the device's CommandClass_Instance and passes Nothing as the expected reply, so
            ' bteReturn is never inspected.
            If Not mvarAPI.MASTER_Send_Data(Node.Node_ID, Node.ZWData.CommandClass_Instance, bteBytes, False,
                                        Types.COMMAND_CLASS_BARRIER_OPERATOR, Nothing, bteReturn) Then

                ' A send failure is logged as a warning. Only exceptions are logged as errors.
                Call LogWarning("Error setting BARRIER_SIGNAL for " & DeviceName(Node) & ", Send failed.")
                Return False

            End If

            Return True

        Catch ex As Exception
            Call LogError("Exception sending BARRIER SIGNAL SET command for " & DeviceName(Node) & ", T/S=" & _
                         Subsystem_Type.ToString & "/" & Subsystem_State.ToString & ":=" & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Applies the same type and state checks as BARRIER_OPERATOR_BARRIER_OPERATOR_SIGNAL_SET.
    ''' Instead of transmitting, it queues the frame on the root device's wakeup queue.
    ''' </summary>
    Friend Function BARRIER_OPERATOR_BARRIER_OPERATOR_SIGNAL_SET_Wakeup(ByVal Node As clsZWaveDevice, ByVal Subsystem_Type As Byte,
                                          ByVal Subsystem_State As Byte) As Boolean

        If Node Is Nothing Then Return False
        If Node.ZWData Is Nothing Then Return False
        If InvalidNode(Node.Node_ID) Then Return False

        Dim bteBytes(3) As Byte
        Dim bteReturn() As Byte = Nothing

        Try

            'COMMAND_CLASS_BARRIER_OPERATOR on byte 1
            bteBytes(0) = CByte(Types.COMMAND_CLASS_BARRIER_OPERATOR)
            'CMD_SIGNAL_SET on byte 2
            bteBytes(1) = &H6

            'Subsystem type on byte 3
            If Subsystem_Type = &H0 Then
                Return False
            Else
                If Subsystem_Type > &H2 Then
                    Return False
                Else
                    bteBytes(2) = Subsystem_Type
                End If
            End If

            'Subsystem State on byte 4
            If Subsystem_State = &H0 Or Subsystem_State = &HFF Then
            Else
                Return False
            End If
            bteBytes(3) = Subsystem_State

            'Queue up this wakeup command
            If Node.ZWRoot.WakeUp_CQ Is Nothing Then Node.ZWRoot.WakeUp_CQ = New Queue
            ' The queue is created on first use. Each item holds only the raw frame as
            ' GENERIC_SEND_BYTES, so the instance and transmit options of a direct send are not
            ' stored with it.
            Dim WQI As New clsWakeUp_Queue_Item
            WQI.item_type = enumWakeUp_Queue_Item_Types.GENERIC_SEND_BYTES
            WQI.send_bytes = bteBytes
            Node.ZWRoot.WakeUp_CQ.Enqueue(WQI)

            ' True means only that the frame was queued, not that the node received it.
            Return True

        Catch ex As Exception
            Call LogError("Exception sending BARRIER SIGNAL SET command for " & DeviceName(Node) & ", T/S=" & _
                         Subsystem_Type.ToString & "/" & Subsystem_State.ToString & ":=" & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Asks for the state of one subsystem. The reply header is checked here, but the state byte is
    ''' decoded by Handle_BARRIER_OPERATOR_SIGNAL_REPORT.
    ''' </summary>
    Friend Function BARRIER_OPERATOR_BARRIER_OPERATOR_SIGNAL_GET(ByVal Node As clsZWaveDevice, ByVal Subsystem_Type As Byte,
                            ByRef bteReturn() As Byte, ByVal eWait As eWaitOrNot) As Boolean

        If Node Is Nothing Then Return False
        If Node.ZWData Is Nothing Then Return False
        If InvalidNode(Node.Node_ID) Then Return False

        Dim bteBytes(2) As Byte

        Try

            ' Uses the same subsystem range as the set methods: only 1 or 2.
            If Subsystem_Type = &H0 Then Return False
            If Subsystem_Type > &H2 Then Return False

            'COMMAND_CLASS_BARRIER_OPERATOR on byte 1
            bteBytes(0) = CByte(Types.COMMAND_CLASS_BARRIER_OPERATOR)
            'CMD_SIGNAL_GET on byte 2
            bteBytes(1) = &H7
            'Subsystem type on byte 3
            bteBytes(2) = Subsystem_Type

            ' &H8, SIGNAL_REPORT, is the reply command the waiting send looks for.
            If Not mvarAPI.MASTER_Send_Data(Node.Node_ID, Node.ZWData.CommandClass_Instance, bteBytes,
                                            CBool(IIf(eWait = eWaitOrNot.Wait, True, False)),
                                            Types.COMMAND_CLASS_BARRIER_OPERATOR,
                                            New Byte() {&H8},
                                            bteReturn) Then

                Return False
            End If

            'If we don't need a response, get out
            If eWait = eWaitOrNot.DoNotWait Then Return True

            'Process the response
            If bteReturn Is Nothing Then Return False
            ' A valid report needs four bytes: class, command, echoed subsystem type and state.
            If bteReturn.Length < 4 Then Return False

            ' The echoed type must equal the requested one, so a report about the other subsystem
            ' is treated as failure.
            If ((bteReturn(0) = CByte(Types.COMMAND_CLASS_BARRIER_OPERATOR)) And (bteReturn(1) = &H8) And (bteReturn(2) = Subsystem_Type)) Then
                Return True
            Else
                'If the response is something else, then fail
                Return False
            End If

        Catch ex As Exception
            Call LogError("Exception sending or processing BARRIER_SIGNAL_GET for " & DeviceName(Node) & ":=" & ex.Message)
            bteReturn = Nothing
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Decodes a SIGNAL_REPORT into the ByRef Subsystem_State. Node is used only in the log
    ''' message.
    ''' </summary>
    Friend Function Handle_BARRIER_OPERATOR_SIGNAL_REPORT(ByVal Node As clsZWaveDevice, ByVal bteIN() As Byte,
            ByRef Subsystem_State As BARRIER_OPERATOR_SUBSYSTEM_STATE) As Boolean

        Try

            If bteIN Is Nothing Then Return False
            ' Uses the same four-byte minimum as the get, because the state sits at index 3.
            If bteIN.Length < 4 Then Return False

            If ((bteIN(0) = CByte(Types.COMMAND_CLASS_BARRIER_OPERATOR)) And (bteIN(1) = &H8)) Then
            Else
                'Not our command
                Return False
            End If

            ' The state is assigned before the enum check. If the value is not a defined
            ' BARRIER_OPERATOR_SUBSYSTEM_STATE, the caller still receives it, but the function
            ' returns False.
            Subsystem_State = bteIN(3)
            If Not [Enum].IsDefined(GetType(BARRIER_OPERATOR_SUBSYSTEM_STATE), Subsystem_State) Then Return False
            Return True

        Catch ex As Exception
            Call LogError("Exception handling BARRIER OPERATOR SIGNAL REPORT for " & DeviceName(Node) & ":=" & ex.Message)
            Return False
        End Try
    End Function

#End Region

#Region "BASIC"

    ''' <summary>
    ''' Returns the Basic level 0-255 from byte 2 of the reply, or -1 for every failure. DoNotWait
    ''' also returns -1, because no reply is read.
    ''' </summary>
    Friend Function BASIC_BASIC_GET(ByVal nodeid As Integer, ByVal eWait As eWaitOrNot, Optional ByVal SendType As ZWSecureTrans = ZWSecureTrans.Undefined) As Integer

        Dim bteReturn() As Byte = Nothing
        Dim bteFrame() As Byte

        Try

            bteFrame = Zensys.ZWave.FrameGenerator.Zw_BasicGetFrame()

            ' Passes instance -1 rather than a device instance, and SendType selects the security
            ' encapsulation. &H3 is the expected Basic report command.
            If Not mvarAPI.MASTER_Send_Data(CType(nodeid, Byte), -1, bteFrame, CBool(IIf(eWait = eWaitOrNot.Wait, True, False)),
                                            Types.COMMAND_CLASS_BASIC, New Byte() {&H3}, bteReturn, False,
                                            SendType) Then Return -1

            If eWait = eWaitOrNot.DoNotWait Then Return -1
            If bteReturn Is Nothing Then Return -1
            If bteReturn.Length < 3 Then Return -1

            If (bteReturn(0) = CByte(Types.COMMAND_CLASS_BASIC)) And (bteReturn(1) = &H3) Then
                Return Convert.ToInt32(bteReturn(2))
            Else
                Return -1
            End If

        Catch ex As Exception
            Call LogWarning("Z-Wave Get_Basic_Level: " & ex.Message)
        End Try

        ' Reached only after an exception, which has been logged as a warning.
        Return -1

    End Function

#End Region

#Region "BASIC_WINDOW_COVERING"
    ''' <summary>
    ''' Sends one start-level-change frame to the nodes in NodeList. The Integer returned is
    ''' whatever Send_To_Collection reports.
    ''' </summary>
    Friend Function BASIC_WINDOW_COVERING_BASIC_WINDOW_COVERING_START_LEVEL_CHANGE(ByVal DirectionOpen As Boolean, ByVal NodeList As List(Of ZWExecSet)) As Integer

        Dim bteMsg(2) As Byte

        'COMMAND_CLASS_BASIC_WINDOW_COVERING on byte 1
        bteMsg(0) = &H50
        'CMD_START_LEVEL_CHANGE
        bteMsg(1) = &H1
        'If Direction is true, OPEN
        If DirectionOpen Then
            ' The direction byte is &H00 for open and &H40 (bit 6) for close, so DirectionOpen
            ' True gives the frame {&H50, &H1, &H0}.
            bteMsg(2) = &H0
        Else
            'Close
            bteMsg(2) = &H40
        End If

        ' There is no exception handling here, so errors from Send_To_Collection reach the caller.
        Return mvarAPI.gZWave.Send_To_Collection(NodeList, bteMsg, False)

    End Function

    ''' <summary>
    ''' Sends a two-byte stop frame, with no parameters, to the same kind of node collection.
    ''' </summary>
    Friend Function BASIC_WINDOW_COVERING_BASIC_WINDOW_COVERING_STOP_LEVEL_CHANGE(ByVal NodeList As List(Of ZWExecSet)) As Integer

        Dim bteMsg(1) As Byte

        'COMMAND_CLASS_BASIC_WINDOW_COVERING on byte 1
        bteMsg(0) = &H50
        'CMD_STOP_LEVEL_CHANGE
        bteMsg(1) = &H2

        Return mvarAPI.gZWave.Send_To_Collection(NodeList, bteMsg, False)

    End Function
#End Region

#Region "BATTERY"

    '============================================================================
    'LastChanged        : 2005.09.26
    '============================================================================
    Friend Function BATTERY_BATTERY_GET(ByRef zd As clsZWaveDevice, ByVal eWait As eWaitOrNot, ByVal Priority As Boolean) As Integer

        ' A missing device returns 0, while an invalid node ID returns -1, so these two cases give
        ' different sentinels.
        If zd Is Nothing Then Return 0

        Dim bteFrame() As Byte
        Dim bteReturn() As Byte = Nothing

        If InvalidNode(zd.Node_ID) Then
            Call LogError("Cannot get battery level for " & DeviceName(zd.dvRef) & " as the node ID cannot be determined.")
            Return -1
        End If

        ' The frame is built outside the Try, so an exception from the frame generator reaches the
        ' caller.
        bteFrame = Zensys.ZWave.FrameGenerator.Zw_BatteryGetFrame()
        Try

            ' Sent with route-ack transmit options and the caller's Priority. The wait flag
            ' follows eWait, and &H3 is the expected battery report command.
            If Not mvarAPI.MASTER_Send_Data(zd.Node_ID, zd.ZWData.CommandClass_Instance, bteFrame,
                                            CBool(IIf(eWait = eWaitOrNot.Wait, True, False)),
                                            Types.COMMAND_CLASS_BATTERY,
                                            New Byte() {&H3},
                                            bteReturn, False, ZWSecureTrans.Undefined, ZWCRC16Trans.Undefined,
                                            transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, Priority) Then Return -1

        Catch
            ' A send exception is swallowed and handled like a missing reply, so the result
            ' becomes -1.
            bteReturn = Nothing

        End Try

        If eWait = eWaitOrNot.DoNotWait Then Return -1

        If bteReturn Is Nothing Then
            Return -1
        Else
            ' Byte 2 of the report is returned as the battery level.
            Return bteReturn(2)
        End If

    End Function

#End Region

#Region "CLIMATE_CONTROL_SCHEDULE"

    '============================================================================
    'Last Changed       : 2021.02.13
    '============================================================================
    Friend Function CLIMATE_CONTROL_SCHEDULE_SCHEDULE_CHANGED_REPORT_ScheduleDisabled(ByVal NodeID As Byte, ByRef ReceiveFlags As ReceiveFlags) As Boolean

        ' Sends a SCHEDULE_CHANGED_REPORT to NodeID. Listening nodes get it at once, and the frame
        ' is queued for non-listening ones.
        If InvalidNode(NodeID) Then Return False

        Dim bteOUT(2) As Byte
        Dim bteReturn() As Byte = Nothing

        'Handle receive flags
        Dim myCRC16 As ZWCRC16Trans = ZWCRC16Trans.Undefined
        Dim mySecurity As ZWSecureTrans = ZWSecureTrans.Undefined
        ' The reply mirrors the flags of the incoming frame. CRC16 and security are switched on
        ' only when ReceiveFlags reports them, and Nothing leaves both Undefined.
        If ReceiveFlags IsNot Nothing Then
            If ReceiveFlags.IsCRC16 Then myCRC16 = ZWCRC16Trans.CRC16
            If ReceiveFlags.IsSecurity Then mySecurity = ZWSecureTrans.Secure
        End If

        Try

            Dim zdRoot As clsZWaveDevice = Nothing
            Try
                ' Lookup errors are swallowed. A missing root only matters on the non-listening
                ' path below.
                zdRoot = mvarAPI.gZWave.Find_Root_Device_Using_ZWave_NodeID(NodeID)
            Catch ex2 As Exception
                zdRoot = Nothing
            End Try

            'COMMAND_CLASS_CLIMATE_CONTROL_SCHEDULE on byte 1
            bteOUT(0) = CByte(Types.COMMAND_CLASS_CLIMATE_CONTROL_SCHEDULE)
            'COMMAND_CLASS_CLIMATE_CONTROL_SCHEDULE_SCHEDULE_CHANGED_REPORT on byte 2
            bteOUT(1) = &H5
            'Report
            bteOUT(2) = 0

            ' Listening nodes get the frame now, with no expected reply and the mirrored security
            ' and CRC16 settings.
            If mvarAPI.gZWave.IsListener(NodeID) Then

                If Not mvarAPI.MASTER_Send_Data(NodeID, -1, bteOUT, False, Types.COMMAND_CLASS_CLIMATE_CONTROL_SCHEDULE,
                                                Nothing, bteReturn, False, mySecurity, myCRC16) Then
                    Call LogWarning("Error Sending SCHEDULE_CHANGED_REPORT information to node " & NodeID.ToString & ", Send failed.")
                    Return False
                End If

            Else
                ' For a non-listening node the frame goes onto the root device's wakeup queue.
                ' Only the raw bytes are stored, not the security or CRC16 choice.
                If zdRoot IsNot Nothing Then
                    'Queue up this wakeup command
                    If zdRoot.ZWRoot.WakeUp_CQ Is Nothing Then zdRoot.ZWRoot.WakeUp_CQ = New Queue
                    Dim WQI As New clsWakeUp_Queue_Item
                    WQI.item_type = enumWakeUp_Queue_Item_Types.GENERIC_SEND_BYTES
                    WQI.send_bytes = bteOUT
                    zdRoot.ZWRoot.WakeUp_CQ.Enqueue(WQI)
                Else
                    ' Without a root device there is nowhere to queue the frame, so the report is
                    ' dropped and False is returned.
                    Call LogDebug("Cannot send CLIMATE_CONTROL_SCHEDULE.SCHEDULE_CHANGED_REPORT to node " & NodeID.ToString & " as it is a non-listening node.")
                    Return False
                End If

            End If

            Return True

        Catch ex As Exception
            Call LogDebug("Exception Sending SCHEDULE_CHANGED_REPORT (Node " & NodeID.ToString & "): " & ex.Message)
            Return False
        End Try

    End Function

    'Overrides
    '============================================================================
    'Last Changed       : 2021.02.13
    '============================================================================
    Friend Function CLIMATE_CONTROL_SCHEDULE_SCHEDULE_OVERRIDE_REPORT(ByVal NodeID As Byte, ByRef ReceiveFlags As ReceiveFlags) As Boolean

        ' Builds a SCHEDULE_OVERRIDE_REPORT from the current value of the device associated with
        ' the climate control schedule class. When no such device is found, it uses a fixed
        ' fallback payload.
        If InvalidNode(NodeID) Then Return False

        Dim bteOUT(3) As Byte
        Dim bteReturn() As Byte = Nothing
        Dim zdRoot As clsZWaveDevice = Nothing
        Dim Target As clsZWaveDevice = Nothing

        'Handle receive flags
        Dim myCRC16 As ZWCRC16Trans = ZWCRC16Trans.Undefined
        Dim mySecurity As ZWSecureTrans = ZWSecureTrans.Undefined
        If ReceiveFlags IsNot Nothing Then
            If ReceiveFlags.IsCRC16 Then myCRC16 = ZWCRC16Trans.CRC16
            If ReceiveFlags.IsSecurity Then mySecurity = ZWSecureTrans.Secure
        End If

        Try

            'COMMAND_CLASS_CLIMATE_CONTROL_SCHEDULE on byte 1
            bteOUT(0) = CByte(Types.COMMAND_CLASS_CLIMATE_CONTROL_SCHEDULE)
            'COMMAND_CLASS_CLIMATE_CONTROL_SCHEDULE_SCHEDULE_OVERRIDE_REPORT on byte 2
            bteOUT(1) = &H8
            'BUILD THE CONTENT FOR SCHEDULE_OVERRIDE_REPORT depending on whether we have a device
            'Look for the device
            Try
                zdRoot = mvarAPI.gZWave.Find_Root_Device_Using_ZWave_NodeID(NodeID)
            Catch ex2 As Exception
                zdRoot = Nothing
            End Try
            ' The associated target is looked up only when a root device exists, so a node without
            ' a root always gets the fallback payload.
            If zdRoot IsNot Nothing Then
                Try
                    Target = mvarAPI.gZWave.Find_Associated_Device_by_ccType(NodeID, Types.COMMAND_CLASS_CLIMATE_CONTROL_SCHEDULE, 0)
                Catch ex4 As Exception
                    Target = Nothing
                End Try
            End If

            ' The fallback bytes are used both when no target is found and when the target has no
            ' HSDV.
            If (Target Is Nothing) OrElse (Target.HSDV Is Nothing) Then
                bteOUT(2) = &H3                             'Reserved (NO_OVERRIDE)
                bteOUT(3) = &H7E                            'Unused Override (126)
            Else
                ' The device value is converted into an override type and a setback value, and the
                ' type becomes the first payload byte.
                Dim hsValue As ZW_CLIMATE_CONTROL_SCHEDULE_SETBACK_REPORT = Convert_Device_Value_to_Climate_Control_Schedule_Override_Report(Target.HSDV.devValue(hs))
                bteOUT(2) = Convert.ToByte(hsValue.SBType)    'Type (NO_OVERRIDE, TEMPORARY, PERMANENT)
                Try
                    ' A negative setback is stored with bit 7 as the sign and the low seven bits
                    ' of the Short. Example: -5 is &HFFFB as a Short. And 127 gives &H7B, and Or
                    ' 128 gives &HFB, which is 251.
                    If hsValue.SetbackValue < 0 Then
                        'set the 7th bit for negative numbers
                        'get only first 7 bits
                        'OR with 128 to set the 7th bit (8th bit in DTA definition)
                        Dim sb7th As Short = CShort(hsValue.SetbackValue)
                        Dim convTemp As Byte = Convert.ToByte(sb7th And 127)
                        convTemp = CByte(convTemp Or 128)
                        bteOUT(3) = convTemp
                    Else
                        ' A non-negative value must fit in a byte. Convert.ToByte throws for
                        ' values above 255, and the Catch below then writes 0.
                        bteOUT(3) = Convert.ToByte(hsValue.SetbackValue)
                    End If
                Catch ex2 As Exception
                    ' Any conversion failure sends a setback byte of 0 instead of aborting the
                    ' report.
                    bteOUT(3) = CByte(0)
                End Try
            End If

            ' Delivery follows the same rule as the changed report. A non-listening node with a
            ' root gets the frame queued, and a listening node gets it sent directly with the
            ' mirrored security and CRC16 settings.
            If Not mvarAPI.gZWave.IsListener(NodeID) Then
                If zdRoot IsNot Nothing Then
                    If zdRoot.ZWRoot.WakeUp_CQ Is Nothing Then zdRoot.ZWRoot.WakeUp_CQ = New Queue
                    Dim WQI As New clsWakeUp_Queue_Item
                    WQI.item_type = enumWakeUp_Queue_Item_Types.GENERIC_SEND_BYTES
                    WQI.send_bytes = bteOUT
                    zdRoot.ZWRoot.WakeUp_CQ.Enqueue(WQI)
                Else
                    Call LogDebug("Cannot send CLIMATE_CONTROL_SCHEDULE.SCHEDULE_OVERRIDE_REPORT to node " & NodeID.ToString & " as it is a non-listening node.")
                    Return False
                End If
            Else

                If Not mvarAPI.MASTER_Send_Data(NodeID, -1, bteOUT, False, Types.COMMAND_CLASS_CLIMATE_CONTROL_SCHEDULE, Nothing, bteReturn, False, mySecurity, myCRC16) Then
                    Call LogWarning("Error Sending SCHEDULE_OVERRIDE_REPORT information to node " & NodeID.ToString & ", Send failed.")
                    Return False
                End If

            End If

            Return True

        Catch ex As Exception
            Call LogDebug("Exception Sending SCHEDULE_OVERRIDE_REPORT (Node " & NodeID.ToString & "): " & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' This function sends a SCHEDULE_OVERRIDE_GET
    ''' </summary>
    ''' <param name="zd">The device to send to</param>
    ''' <returns>The Byte() as a string (ERROR is bad)</returns>
    ''' <remarks>
    ''' 5/18/21
    ''' </remarks>
    Friend Function CLIMATE_CONTROL_SCHEDULE_SCHEDULE_OVERRIDE_GET(ByRef zd As clsZWaveDevice, ByVal Priority As Boolean,
                                                                   Optional ByVal WaitForResponse As Boolean = True) As Byte()
        Dim bteOUT() As Byte
        Dim bteReturn() As Byte = Nothing
        Dim sReturn As String = ""

        If zd Is Nothing Then Return Nothing
        If InvalidNode(zd.Node_ID) Then Return Nothing

        ' The frame comes from the Zensys frame generator, and &H8 is the expected override report
        ' command.
        bteOUT = Zensys.ZWave.FrameGenerator.Zw_ScheduleOverrideGetFrame()

        Try

            ' Uses instance -1 and route-ack options. WaitForResponse decides whether the call
            ' blocks for the reply.
            If Not mvarAPI.MASTER_Send_Data(zd.Node_ID, -1, bteOUT, WaitForResponse, Types.COMMAND_CLASS_CLIMATE_CONTROL_SCHEDULE, New Byte() {&H8},
                                           bteReturn, False, ZWSecureTrans.Undefined, ZWCRC16Trans.Undefined,
                                            transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, Priority) Then Return Nothing
            If bteReturn Is Nothing Then Return Nothing

            ' The reply is decoded with the default text encoding only to spot the literal "ERROR"
            ' response. That response returns Nothing without any log entry.
            sReturn = System.Text.Encoding.Default.GetString(bteReturn)
            If sReturn = "ERROR" Then Return Nothing

        Catch
        End Try

        ' Also reached after a swallowed exception. Whatever bteReturn holds at that point decides
        ' between the warning and the returned bytes.
        If bteReturn Is Nothing Then
            Call LogWarning("No response to Get Climate Control Schedule Override (real) request for " & DeviceName(zd))
            Return Nothing
        Else
            ' The raw reply bytes are returned without decoding.
            Return bteReturn
        End If

    End Function

    ''' <summary>
    ''' This function sends a SCHEDULE_OVERRIDE_SET
    ''' </summary>
    ''' <param name="zd">The device to send to</param>
    ''' <returns>True/false as to whether the message was sent</returns>
    ''' <remarks>
    ''' 5/18/21
    ''' </remarks>
    Friend Function CLIMATE_CONTROL_SCHEDULE_SCHEDULE_OVERRIDE_SET(ByRef zd As clsZWaveDevice,
                                                      ByVal OverrideType As CLIMATE_CONTROL_SCHEDULE_OVERRIDE_SET_Type,
                                                      ByVal OverrideState As Byte,
                                                      Optional ByVal Priority As Boolean = False) As Boolean

        ' zd.API is required because both the send and the follow-up status read go through it
        ' rather than mvarAPI.
        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False
        If zd.API Is Nothing Then Return False

        Dim i As Byte
        Dim bteOUT() As Byte = Nothing
        Dim bteReturn() As Byte = Nothing

        Try
            ' Only the two low bits of OverrideType are kept, so a value of 5 becomes 1.
            i = OverrideType And &H3
            ' Frame generator exceptions become Nothing, which the next check logs and reports as
            ' False.
            bteOUT = Zensys.ZWave.FrameGenerator.Zw_ScheduleOverrideSetFrame(i, OverrideState)
        Catch ex As Exception
            bteOUT = Nothing
        End Try

        If bteOUT Is Nothing Then
            Call LogError("Sigma Designs Frame Generator Exception in Climate Control Schedule Override Set - frame is NOTHING.  Cannot operate " & DeviceName(zd))
            Return False
        End If

        bteReturn = Nothing
        ' Sent without waiting, on the device's CommandClass_Instance, with route-ack options and
        ' the caller's Priority. A failed send marks the device value invalid.
        If zd.API.MASTER_Send_Data(zd.Node_ID, zd.ZWData.CommandClass_Instance, bteOUT, False, Types.COMMAND_CLASS_CLIMATE_CONTROL_SCHEDULE, Nothing, bteReturn,
                                       False, ZWSecureTrans.Undefined, ZWCRC16Trans.Undefined,
                                            transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, Priority) Then
            'Do the status
            Try
                ' After a successful send, the override state is read back with a waiting,
                ' non-priority OVERRIDE_GET. Its result and any exception are ignored, so True
                ' reflects only the set.
                zd.API.App.CLIMATE_CONTROL_SCHEDULE_SCHEDULE_OVERRIDE_GET(zd, False, True)
            Catch
            End Try

            Return True
        Else
            'If a problem, update the status
            Call SetDeviceInvalidValue(zd.dvRef)
            Return False
        End If

    End Function

#End Region


End Class

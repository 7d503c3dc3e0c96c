Option Strict Off
Option Explicit On
Imports HomeSeerAPI
Imports Scheduler
Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses


Partial Class ZWaveAPI

    ''' <summary>
    ''' Runs one queued wake-up item against a node that has just woken. It returns True when the
    ''' item needs no further attempt: the command was sent, the item is unusable (null inputs,
    ''' invalid node, undefined type), polling is suspended, or return routes do not apply. It
    ''' returns False when sending failed, the result was unknown, or an exception was raised.
    ''' </summary>
    Private Function WakeUpNotification_Proc(ByRef ci As clsWakeUp_Queue_Item, ByRef zd As clsZWaveDevice, ByRef gLogZWPollErrors As Boolean) As Boolean

        Dim RouteSaveData() As Byte = Nothing
        ' Missing queue item, device or device data cannot be acted on, so each is reported as
        ' handled (True) rather than failed.
        If ci Is Nothing Then Return True
        If zd Is Nothing Then Return True
        If zd.ZWData Is Nothing Then Return True
        If InvalidNode(zd.Node_ID) Then Return True

        Try

            Dim bCommandCompleted As Boolean = False
            Dim sCommandCompleted_Result As String = ""
            Dim bAddRR_NA As Boolean = False

            ' An item_type outside the enum cannot match any Case below, so it is treated as
            ' handled instead of being left to fail on every wake-up.
            If Not System.Enum.IsDefined(GetType(enumWakeUp_Queue_Item_Types), ci.item_type) Then
                Return True
            End If

            ' Both flags are reset here. Each Case sets them, and the block after the Select turns
            ' them into the return value and log text.
            sCommandCompleted_Result = ""
            bCommandCompleted = False
            ' This logging is guarded by its own Try, so a failure to build a device name can
            ' never stop the queued command from running.
            If gLogZWPollErrors Then
                Try
                    LogInfo("Wake-Up Util Proc for (" & DeviceName(zd) & ") handling: " & Wakeup_Command_Name(ci.item_type))
                Catch
                End Try
            End If

            Select Case ci.item_type
                Case enumWakeUp_Queue_Item_Types.POLL_NODE
                    If gZWave IsNot Nothing Then
                        ' While the global Z-Wave object reports polling suspended, a poll item is
                        ' returned as handled without polling anything.
                        If gZWave.PollingSuspended Then
                            Return True
                        End If
                    End If
                    Try
                        'poll BATTERY codes, manufacturer id, version, and command class versions
                        'these are the initial codes sent when a device is added to hs
                        Dim tDev As clsZWaveDevice = DM.Device_Get(ci.poll_ref)
                        ' The device to poll is looked up by poll_ref, not taken from zd, so the
                        ' poll can target a child of the node that woke. If the lookup returns
                        ' Nothing, the completed flag stays False and the item reports failure.
                        If tDev IsNot Nothing Then
                            ' Child devices go through GetAllLevels_Process and root devices
                            ' through GetAllLevels, both without waiting. The poll counts as sent
                            ' once the call returns without an exception.
                            If tDev.CHILD Then
                                tDev.API.App.GetAllLevels_Process(tDev, eWaitOrNot.DoNotWait, True)
                                bCommandCompleted = True
                                sCommandCompleted_Result = ""
                            Else
                                tDev.API.App.GetAllLevels(tDev, eWaitOrNot.DoNotWait)
                                bCommandCompleted = True
                                sCommandCompleted_Result = ""
                            End If
                        End If
                    Catch ex As Exception
                        If gLogZWPollErrors Then LogWarning("Exception in Wake-Up Notification (POLL_NODE) for " & DeviceName(ci.poll_ref) & ":=" & ex.Message)
                        sCommandCompleted_Result = "Exception in Wake-Up Notification (POLL_NODE) for " & DeviceName(ci.poll_ref) & ":=" & ex.Message
                    End Try
                Case enumWakeUp_Queue_Item_Types.ADD_RETURN_ROUTE
                    Dim ret As ZW_ConstantsEnums.ARR_Returns
                    Dim ok2Add As Boolean = False
                    Dim GoodForRR As Boolean = True

                    ' A node whose LocalRoot BasicType is 3, or whose lookup throws, is marked not
                    ' applicable for return routes. It is then completed with bAddRR_NA set, so no
                    ' success or failure lines are logged for it.
                    Try
                        If zd.API.LocalRoot(zd.Node_ID).BasicType = 3 Then
                            GoodForRR = False
                        End If
                    Catch ex As Exception
                        GoodForRR = False
                    End Try

                    If GoodForRR Then
                        ret = DS_Set_Reset_Return_Route(zd, True)
                        bCommandCompleted = True
                        ' Only ARR_Returns.Successful counts as done. Any other result is kept as
                        ' the result text and forces a False return so the item is tried again.
                        If ret = ARR_Returns.Successful Then
                            ok2Add = True
                            LogInfo("Return routes were added for " & DeviceName(zd) & " after receiving a Wake-Up Notification.")
                        Else
                            'node was heard, but arr failed
                            LogWarning("Device " & DeviceName(zd) & " woke up and 'add return route' was attempted but was not successful.")
                            sCommandCompleted_Result = ret.ToString
                            bCommandCompleted = False
                        End If
                    Else
                        ret = ARR_Returns.ARR_Not_Applicable
                        bCommandCompleted = True
                        bAddRR_NA = True
                    End If
                Case enumWakeUp_Queue_Item_Types.FULL_SYNC
                    Try
                        ' Starts a RefreshPollStatus sync for the woken device's parent. The call
                        ' returning without an exception is the only success test.
                        gZWave.Devices_00_Start(True, Nothing, SyncType.RefreshPollStatus, (zd.GetParent))
                        sCommandCompleted_Result = ""
                        bCommandCompleted = True
                    Catch ex2 As Exception
                        sCommandCompleted_Result = "Exception doing full sync on " & DeviceName(zd) & ": " & ex2.Message
                        bCommandCompleted = False
                    End Try
                Case enumWakeUp_Queue_Item_Types.CONFIG_COMMAND
                    ' The configuration setter returns an empty string on success, and any other
                    ' text is treated as its error message.
                    sCommandCompleted_Result = App.CONFIGURATION_CONFIGURATION_SET(zd, ci.config_number, ci.config_value, ci.config_size)
                    If Not String.IsNullOrEmpty(sCommandCompleted_Result) Then
                        bCommandCompleted = False
                    Else
                        bCommandCompleted = True
                        LogInfo("Successfully set configuration command for node " & zd.Node_ID.ToString & " ,config parameter: " & ci.config_number.ToString & " value: " & ci.config_value.ToString)
                    End If
                Case enumWakeUp_Queue_Item_Types.GENERIC_SEND_BYTES
                    Dim tByte() As Byte = Nothing
                    ' A null or empty byte list cannot be sent, so it is logged as invalid and
                    ' still counted as completed, which removes it from retry.
                    If ci.send_bytes IsNot Nothing Then
                        If ci.send_bytes.Count > 0 Then
                            Try
                                ' The bytes go out on the device's command class instance, and the
                                ' Boolean from MASTER_Send_Data alone decides success. tByte is
                                ' passed in to receive any reply data.
                                If Not MASTER_Send_Data(zd.Node_ID, zd.ZWData.CommandClass_Instance, ci.send_bytes, False, 0, , tByte) Then
                                    bCommandCompleted = False
                                    If gLogZWPollErrors Then LogWarning("Data to be sent to node " & zd.Node_ID.ToString & " in the Wake-Up queue failed to be sent.")
                                Else
                                    bCommandCompleted = True
                                End If
                            Catch ex As Exception
                                If gLogZWPollErrors Then LogWarning("Data to be sent to node " & zd.Node_ID.ToString & " in the Wake-Up queue failed to be sent, Exception=" & ex.Message)
                                bCommandCompleted = False
                            End Try
                        Else
                            'null list
                            If gLogZWPollErrors Then LogError(": Data to be sent to node " & zd.Node_ID.ToString & " in the Wake-Up queue were invalid and were not sent.")
                            bCommandCompleted = True
                        End If
                    Else
                        'null list
                        If gLogZWPollErrors Then LogError(": Data to be sent to node " & zd.Node_ID.ToString & " in the Wake-Up queue were invalid and were not sent.")
                        bCommandCompleted = True
                    End If
                Case enumWakeUp_Queue_Item_Types.WAKEUP_INTERVAL
                    ' Each result of the interval set is mapped to a result and flag.
                    ' Queued_Result_Unknown gives an empty result but still not-completed, so the
                    ' function returns False without any error text.
                    Select Case App.WAKE_UP_WAKE_UP_INTERVAL_SET(zd, ci.config_value, zd.ZWData.CommandClass_Instance)
                        Case eWakeUp_Interval_Set_Result.Bad_Data
                            sCommandCompleted_Result = "Bad Data for Wake-Up Command"
                            bCommandCompleted = False
                        Case eWakeUp_Interval_Set_Result.Failure
                            sCommandCompleted_Result = "Failed to send to node"
                            bCommandCompleted = False
                        Case eWakeUp_Interval_Set_Result.Queued_Result_Unknown
                            sCommandCompleted_Result = ""
                            bCommandCompleted = False
                        Case eWakeUp_Interval_Set_Result.Success
                            sCommandCompleted_Result = ""
                            bCommandCompleted = True
                            LogInfo("Successfully set wake up interval for node " & zd.Node_ID.ToString & " to " & ci.config_value.ToString)
                    End Select
                Case enumWakeUp_Queue_Item_Types.ASSOCIATION_SET
                    ' All of source node, destination node and group must be positive. Otherwise
                    ' the item is treated as completed and dropped.
                    If ci.assoc_source > 0 And ci.assoc_dest.Node > 0 And ci.assoc_group > 0 Then
                        Dim a2 As ZWaveAPI = Nothing
                        ' The association is set through the interface that owns the source node
                        ' on this network's home ID, which may differ from the interface handling
                        ' the wake-up.
                        a2 = DM.GetNodeIF(ci.assoc_source, MyNetwork.HomeID)
                        sCommandCompleted_Result = a2.App.DS_Set_Association_Add_SingleNode(ci.assoc_source, ci.assoc_dest, ci.assoc_group)
                        ' Only a result starting with "ERROR" counts as failure. Any other
                        ' non-empty text completes the item, and the block after the Select logs
                        ' it as a warning.
                        If sCommandCompleted_Result.StartsWith("ERROR") Then
                            bCommandCompleted = False
                        Else
                            LogInfo("Successfully set association from node " & ci.assoc_source.ToString & " to node " & ci.assoc_dest.ToString & " for group " & ci.assoc_group.ToString)
                            bCommandCompleted = True
                        End If
                    Else
                        'null device, we should not hit this
                        sCommandCompleted_Result = ""
                        bCommandCompleted = True
                    End If
                Case enumWakeUp_Queue_Item_Types.ASSOCIATION_SET_HOMESEER
                    If ci.assoc_group > 0 Then
                        sCommandCompleted_Result = App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, ci.assoc_group)
                        ' A result that contains "association set successfully" in any case is
                        ' cleared to empty. Any other non-empty text is treated as a failure.
                        If sCommandCompleted_Result.Trim.ToLower.Contains("association set successfully") Then
                            'there is an error that can be a value of something like: Association Set Successfully at this stage this is not a problem
                            sCommandCompleted_Result = ""
                        End If
                        If Not String.IsNullOrEmpty(sCommandCompleted_Result) Then
                            bCommandCompleted = False
                        Else
                            bCommandCompleted = True
                        End If
                    Else
                        'null device, we should not hit this
                        sCommandCompleted_Result = ""
                        bCommandCompleted = True
                    End If
                Case enumWakeUp_Queue_Item_Types.SET_BATTERY_THERMOSTAT_TEMP
                    ' The setpoint is only sent when config_value is 1. For any other value the
                    ' completed flag stays False and the item returns False.
                    If ci.config_value = 1 Then
                        Dim TempSetpointByte As Byte = 0
                        ' Scale byte 0 or 1 follows the global Fahrenheit setting, so the setpoint
                        ' is sent in the same scale the system displays.
                        If gGlobalTempScaleF Then TempSetpointByte = 1
                        If Not App.THERMOSTAT_THERMOSTAT_SETPOINT_SET(ci.Setpoint_Temp, TempSetpointByte, zd, True, True) Then
                            bCommandCompleted = False
                        Else
                            bCommandCompleted = True
                        End If
                        Dim in_node As Byte = 0
                        in_node = zd.Node_ID
                        ' After a successful set, a setpoint GET is sent without waiting so the
                        ' stored setpoint is refreshed from the thermostat.
                        If Not InvalidNode(in_node) And bCommandCompleted Then
                            'get the current setpoint
                            App.THERMOSTAT_THERMOSTAT_SETPOINT_GET(in_node, ZWApplication.THERMOSTAT_THERMOSTAT_SETPOINT_GET_Frame(zd.ZWData.ccs_Type), eWaitOrNot.DoNotWait, zd.ZWData.CommandClass_Instance, True)
                        End If
                    End If
                Case enumWakeUp_Queue_Item_Types.SETBACK_SET
                    If App.CLIMATE_CONTROL_SCHEDULE_SCHEDULE_OVERRIDE_SET(zd, ci.setback_override_type, ci.setback_override_state, True) Then
                        ' A non-zero override state is logged divided by ten, so a state of 25
                        ' appears as "2.5", and zero appears as "(None)". Underscores in the
                        ' override type name become spaces.
                        If OKToLog(zd) Then LogInfo(ci.setback_override_type.ToString.Replace("_", " ") & " Setback, State=" & IIf(ci.setback_override_state, (ci.setback_override_state / 10).ToString, "(None)").ToString & " Sent to " & DeviceName(zd))
                        sCommandCompleted_Result = ""
                        bCommandCompleted = True
                    Else
                        sCommandCompleted_Result = "Failed to set setback on " & DeviceName(zd)
                        bCommandCompleted = False
                    End If
            End Select

            ' A completed item with a non-empty result is logged as a warning but still returns
            ' True, which happens for instance with a non-"ERROR" association reply.
            If bCommandCompleted Then
                If sCommandCompleted_Result <> "" Then
                    ' bAddRR_NA suppresses all outcome logging for nodes where return routes were
                    ' skipped.
                    If gLogZWPollErrors And Not bAddRR_NA Then
                        If ci.item_type = enumWakeUp_Queue_Item_Types.SET_BATTERY_THERMOSTAT_TEMP Then
                            LogWarning("Thermostat (Node " & zd.Node_ID.ToString & ") woke up, but queued setpoint command encountered an error when sent.")
                        Else
                            LogWarning("Device (Node " & zd.Node_ID.ToString & ") woke up, but queued command encountered an error when sent. Type=" & ci.item_type.ToString & ", Result=" & sCommandCompleted_Result)
                        End If
                    End If
                Else
                    If gLogZWPollErrors And Not bAddRR_NA Then
                        If OKToLog(zd) Then
                            If ci.item_type = enumWakeUp_Queue_Item_Types.POLL_NODE Then
                                LogInfo(": Device (Node " & zd.Node_ID.ToString & ") woke up and " & Wakeup_Command_Name(ci.item_type) & " for " & DeviceName(ci.poll_ref) & " was successfully sent.")
                            Else
                                LogInfo(": Device (Node " & zd.Node_ID.ToString & ") woke up and " & Wakeup_Command_Name(ci.item_type) & " command was successfully sent.")
                            End If
                        End If
                    End If
                End If
                Return True
            Else
                If gLogZWPollErrors And Not bAddRR_NA Then
                    If ci.item_type = enumWakeUp_Queue_Item_Types.SET_BATTERY_THERMOSTAT_TEMP Then
                        LogWarning("Thermostat (Node " & zd.Node_ID.ToString & ") woke up, but the queued setpoint command failed to be sent.")
                    Else
                        LogWarning("Device (Node " & zd.Node_ID.ToString & ") woke up, but queued command failed to be sent. Command=" & Wakeup_Command_Name(ci.item_type))
                    End If
                End If
                ' Every not-completed path ends here with False, whether the send failed, returned
                ' Bad_Data or its result was unknown.
                Return False
            End If

        Catch ex2 As Threading.ThreadAbortException

            ' A thread abort ends processing quietly with False and no error log.
            Return False

        Catch ex2 As Exception

            LogError(": zwave1_WakeUpNotification_Proc error: " & ex2.Message & ", " & ex2.Source)
            Return False

        End Try

    End Function
    ''' <summary>
    ''' Records the wake-up with the time it was received, puts it on the global wake-up queue, and
    ''' then signals the processor. Enqueueing before notifying ensures the processor finds the item
    ''' when it runs.
    ''' </summary>
    Friend Sub WakeUpNotification_Queued(ByRef zd As clsZWaveDevice)

        If zd Is Nothing Then Return
        Dim wuo As New WakeUp_Object
        wuo.zd = zd
        wuo.DateTime = DateTime.Now
        gZWave.zwWakeUpQ.Enqueue(wuo)
        gZWave.WakeUpProcessingNotify()

    End Sub

    ''' <summary>
    ''' Node-ID form of the enqueue. It resolves the root device for the node first, and it logs and
    ''' drops the wake-up when no device has that ID or the lookup throws.
    ''' </summary>
    Friend Sub WakeUpNotification_Queued(ByVal NodeID As Byte)

        If InvalidNode(NodeID) Then Return

        Dim tZD As clsZWaveDevice = Nothing

        Try
            tZD = gZWave.Find_Root_Device_Using_ZWave_NodeID(NodeID)
        Catch ex As Exception
            tZD = Nothing
        End Try

        If tZD Is Nothing Then
            LogWarning("A Wake-Up signal was received for node " & NodeID.ToString & ", but there is no device found in the system with that Node ID.")
            Exit Sub
        End If

        Dim wuo As New WakeUp_Object
        wuo.zd = tZD
        wuo.DateTime = DateTime.Now
        gZWave.zwWakeUpQ.Enqueue(wuo)
        gZWave.WakeUpProcessingNotify()

    End Sub

    ''' <summary>
    ''' Writes the 16 key bytes to the INI file as uppercase hex joined by "-", with no separator
    ''' after the last byte. Bytes are not zero-padded, so a byte of 10 is written as "A" and 255 as
    ''' "FF".
    ''' </summary>
    Private Sub SaveKey()

        Dim networkKeyString = ""

        ' Exactly indices 0 to 15 are written, which matches the 16 fields that
        ' ExtractSavedNetworkKey requires when reading the key back.
        For i = 0 To 15

            If i <> 15 Then

                networkKeyString += networkKey(i).ToString("X") + "-"

            Else

                networkKeyString += networkKey(i).ToString("X")

            End If
        Next


        Util.SaveINISetting("Z-Wave", "Key", networkKeyString)
        LogInfo("Z-Wave network key has been updated and saved.")

    End Sub

    ''' <summary>
    ''' Parses a saved key string back into 16 bytes. It returns Nothing for null or empty input and
    ''' throws on the wrong field count or on a field that is not valid hex.
    ''' </summary>
    Private Function ExtractSavedNetworkKey(ByVal sInput As String) As Byte()

        If String.IsNullOrEmpty(sInput) Then Return Nothing

        ' The separator is chosen by the first match in the order comma, colon, slash, semicolon,
        ' underscore, then inner space, with "-" as the default. A string containing both "," and
        ' "-" therefore splits on commas.
        Dim Sep As Char = "-"c
        If sInput.Contains(",") Then
            Sep = ","c
        ElseIf sInput.Contains(":") Then
            Sep = ":"c
        ElseIf sInput.Contains("/") Then
            Sep = "/"c
        ElseIf sInput.Contains(";") Then
            Sep = ";"c
        ElseIf sInput.Contains("_") Then
            Sep = "_"c
        ElseIf sInput.Trim.Contains(" ") Then
            Sep = " "c
        End If

        ' Splitting must give exactly 16 fields. For example, "1-A2-FF" gives 3 fields and throws,
        ' while 16 dash-separated values pass.
        Dim oKey() As String = sInput.Trim.Split(Sep)
        If oKey.Length <> 16 Then Throw New Exception("An attempt was made to load a network key string that appears invalid: " & sInput)

        Dim nKey(15) As Byte
        Try
            For i As Integer = 0 To 15
                ' Each field is trimmed and parsed as base-16, so "a", "0A" and " A " all become
                ' 10. A value above FF or a non-hex character causes an exception, which is
                ' rethrown with the parse message.
                nKey(i) = Convert.ToByte(oKey(i).Trim, 16)
            Next
        Catch ex As Exception
            Throw New Exception("Loading network key string exception: " & ex.Message)
        End Try

        Return nKey

    End Function

    ''' <summary>
    ''' Clearing the node ID and disabling the timer makes it act as a one-shot expiry for the
    ''' temporary exchange key state.
    ''' </summary>
    Private Sub temporaryExchangeKey_Timer_Elapsed(ByVal sender As Object, ByVal e As System.EventArgs)


        temporaryExchangeNodeId = 0
        temporaryExchangeKey_Timer.Enabled = False


    End Sub
    ''' <summary>
    ''' The counter is incremented before it is read, so the first call returns 1. When it reaches
    ''' 2147483645 that value is still returned, and then it resets to 1, so the next call returns 2
    ''' and Integer overflow is never reached.
    ''' </summary>
    Private Function PIS_Instance_Get() As Integer
        ' returns the current internal message number used for matching up queued messages

        PIS_Instance += 1
        PIS_Instance_Get = PIS_Instance
        If PIS_Instance = 2147483645 Then PIS_Instance = 1

    End Function

    ''' <summary>
    ''' Handles an incoming frame of the Security command class. It checks the length, unpacks the
    ''' header and payload, and dispatches on the security command byte. Each call takes an incident
    ''' number so its start and FINISHED debug lines can be paired.
    ''' </summary>
    Private Sub ProcessIncomingSecure(ByVal AppFrame() As Byte, Optional ByVal IsSecure As Boolean = False)

        If AppFrame Is Nothing Then Exit Sub
        Dim m_lInstance As Integer = PIS_Instance_Get()
        If gDebugLog Then LogDebugSecure("ProcessIncomingSecure (Incident " & m_lInstance.ToString & ") called with: " & Debug_Frame(AppFrame))

        ' At least the three header bytes (status, source node, payload length) are needed before
        ' any field can be read.
        If AppFrame.Length < 3 Then
            If gDebugLog Then LogDebugSecure("ERROR: SecurityAPI/ProcessIncoming received a short frame.")
            LogWarning("An incoming Z-Wave security frame could not be processed because it was too short.")
            GoTo EndPI
        End If

        Dim receiveStatus As Byte = AppFrame(0) ' first byte of AppFrame contains the ZWRECEIVE_STATUSES
        Dim sourceNode As Byte = AppFrame(1) ' 2nd byte is the node that sent the frame
        Dim FrameLength = AppFrame(2)
        ' The stated payload length must fit in the frame. For example, a 5-byte frame declaring
        ' length 4 needs 7 bytes, so it is rejected.
        If AppFrame.Length < 3 + CInt(FrameLength) Then
            If gDebugLog Then LogDebugSecure("ERROR: SecurityAPI/ProcessIncoming received a frame shorter than its stated length.")
            LogWarning("An incoming Z-Wave security frame could not be processed because it was shorter than its stated length.")
            GoTo EndPI
        End If
        Dim bDataFrame() As Byte = Nothing
        Dim bNoClassInFrame As Boolean = False

        If gDebugLog Then LogDebug("(N" & sourceNode.ToString & ")----ProcessIncomingSecure: Source Node " & sourceNode.ToString & " using interface: " & IIf(String.IsNullOrEmpty(gFriendlyName), "Node " & CTRL_Node.ToString, gFriendlyName).ToString)

        ' the frame may have a command class and command, or just a frametype (no command)
        ' AppFrame(2) gives the size, which may include the commandClass only in
        ' cases when we get Nonce/FrameTypes

        Dim commandClass As CommandClasses.Types
        Dim securityCommand As Byte = 0
        ' The payload starts at index 3 and is copied out so that index 0 is the command class and
        ' index 1 is the command. A zero-length payload leaves bDataFrame as Nothing.
        If FrameLength > 0 Then
            ReDim bDataFrame(FrameLength - 1)
            For i As Integer = 0 To FrameLength - 1
                bDataFrame(i) = AppFrame(3 + i)
            Next

            Try
                ' If converting the first payload byte to a command class fails, the frame is
                ' marked as having no class, which only affects the debug text below.
                commandClass = CType(Convert.ToInt32(bDataFrame(0)), CommandClasses.Types)
            Catch
                bNoClassInFrame = True
            End Try

            ' A payload of a single byte leaves securityCommand at 0, and only the class is
            ' logged.
            If bDataFrame.Length > 1 Then securityCommand = bDataFrame(1)

        End If

        Dim FrameType As String = "Unknown frametype"
        ' The receive status is masked to classify the frame as singlecast (0), broadcast or
        ' multicast. That label is kept in FrameType.
        Dim NodeStatus = CType(Convert.ToInt32(receiveStatus), ZW_ConstantsEnums.ReceiveStatus)
        If (NodeStatus And ZW_ConstantsEnums.ReceiveStatus.Mask) = 0 Then
            FrameType = "singlecast"
        ElseIf (NodeStatus And ZW_ConstantsEnums.ReceiveStatus.Mask) = ZW_ConstantsEnums.ReceiveStatus.Broad Then
            FrameType = "broadcast"
        ElseIf (NodeStatus And ZW_ConstantsEnums.ReceiveStatus.Mask) = ZW_ConstantsEnums.ReceiveStatus.Multi Then
            FrameType = "multicast"
        End If

        Dim SecurityCommandName As String = ""
        ' The command byte is turned into a readable name only for the debug log, with underscores
        ' changed to spaces.
        SecurityCommandName = CType(securityCommand, ZW_ConstantsEnums.ZW_SECURITY).ToString.Replace("_", " ")

        If bNoClassInFrame Then
            If gDebugLog Then LogDebugSecure("(N" & sourceNode.ToString & ")----ProcessIncomingSecure: Class=UNKNOWN")
        Else
            If bDataFrame.Length > 1 Then
                If gDebugLog Then LogDebugSecure("(N" & sourceNode.ToString & ")----ProcessIncomingSecure: Class=" & commandClass.ToString & ", Cmd=" & SecurityCommandName & ", Data Len=" & bDataFrame.Length.ToString)
            Else
                If gDebugLog Then LogDebugSecure("(N" & sourceNode.ToString & ")----ProcessIncomingSecure: Class=" & commandClass.ToString & ", Cmd=(NO DATA)")
            End If
        End If

        ' Only frames whose first payload byte is the Security class are dispatched. Everything
        ' else jumps straight to the FINISHED log.
        If commandClass <> CommandClasses.Types.Security Then
            If gDebugLog Then LogDebugSecure("(N" & sourceNode.ToString & ")----ProcessIncomingSecure: EXITING - Command Class is not SECURITY")
            GoTo EndPI
        End If


        Try

            ' Handlers receive the copied payload (class at 0, command at 1) and the source node.
            ' Several also receive IsSecure, which reports whether the frame arrived already
            ' decrypted.
            Select Case securityCommand
                Case ZW_CommandClassConsts.SECURITY_SCHEME_GET
                    ProcessIncomingSecure_SECURITY_SCHEME_GET(bDataFrame, sourceNode)

                Case ZW_CommandClassConsts.SECURITY_SCHEME_REPORT
                    ProcessIncomingSecure_SECURITY_SCHEME_REPORT(bDataFrame, sourceNode)

                Case ZW_CommandClassConsts.SECURITY_SCHEME_INHERIT
                    ProcessIncomingSecure_SECURITY_SCHEME_INHERIT(bDataFrame, sourceNode, IsSecure)

                Case ZW_CommandClassConsts.SECURITY_NETWORK_KEY_VERIFY
                    ' A key-verify is recorded only when it arrived inside a secure frame. A
                    ' plain-text verify is ignored.
                    If IsSecure Then
                        NetworkKeyVerifyReceived = True
                        If gDebugLog Then LogDebugSecure("(N" & sourceNode.ToString & ")Received Valid Network Key Verify command from Node Id: " & sourceNode.ToString)
                    End If

                Case ZW_CommandClassConsts.SECURITY_NETWORK_KEY_SET
                    ' A NETWORK_KEY_SET is ignored unless m_AddedSecurely is set. This path leaves
                    ' with Exit Sub, so no FINISHED debug line is written.
                    If Not m_AddedSecurely Then Exit Sub
                    ProcessIncomingSecure_SECURITY_NETWORK_KEY_SET(bDataFrame, sourceNode, IsSecure)

                ' The commands-supported GET and the commands-supported REPORT go to separate
                ' handlers, and both handlers receive the IsSecure flag.
                Case ZW_ConstantsEnums.ZW_SECURITY.SECURITY_COMMANDS_SUPPORTED_GET
                    ProcessIncomingSecure_SECURITY_SECURITY_COMMANDS_SUPPORTED_REPORT(bDataFrame, sourceNode, IsSecure)
                Case ZW_ConstantsEnums.ZW_SECURITY.SECURITY_COMMANDS_SUPPORTED_REPORT
                    ProcessIncomingSecure_Handle_SECURITY_SECURITY_COMMANDS_SUPPORTED_REPORT(bDataFrame, sourceNode, IsSecure)
                Case ZW_CommandClassConsts.SECURITY_NONCE_REPORT
                    ' A nonce report must hold class, command and 8 nonce bytes. Anything under 10
                    ' bytes is dropped.
                    If bDataFrame.Length < 10 Then
                        If gDebugLog Then LogDebugSecure("(N" & sourceNode.ToString & ")----ProcessIncomingSecure: Received External Nonce which was TOO SHORT")
                        GoTo EndPI
                    End If
                    Dim externalNonce() As Byte = New Byte(7) {}

                    ' The 8 bytes starting at payload offset 2 are stored as the sender's nonce
                    ' for that node, for later use by Nonces.
                    Array.Copy(bDataFrame, 2, externalNonce, 0, 8)
                    Nonces.SaveTheirNonce(sourceNode, externalNonce)
                Case ZW_CommandClassConsts.SECURITY_NONCE_GET

                    ' While a nonce exchange is already active for this node, the handler polls
                    ' every 250 ms for up to about 10 seconds. If the node is still busy after
                    ' that, the request gets no reply.
                    If Nonces.NodeNonceActivity(sourceNode) Then
                        Dim sw As New Stopwatch
                        sw.Start()
                        Do
                            DoWait(250)
                            If Not Nonces.NodeNonceActivity(sourceNode) Then Exit Do
                        Loop While sw.ElapsedMilliseconds < 10001

                        If Nonces.NodeNonceActivity(sourceNode) Then
                            LogDebugSecure("(N" & sourceNode.ToString & ")----ProcessIncomingSecure: Cannot respond to NONCE_GET for node " & sourceNode.ToString & " because there is current Nonce activity.")
                            GoTo EndPI
                        End If
                    End If
                    ' A new nonce of ours is created for the node and sent back in a nonce report.
                    Dim nonce() As Byte = Nonces.CreateOurNonce(sourceNode)
                    ZW_SecuritySendNonceReport(sourceNode, nonce)
                Case ZW_CommandClassConsts.SECURITY_MESSAGE_ENCAPSULATION_NONCE_GET
                    ' The encapsulated message is processed first, and then the sender's nonce
                    ' request is answered with a new nonce. The wait for active nonce traffic
                    ' below matches the one used for NONCE_GET.
                    ProcessIncomingSecure_SECURITY_SECURITY_Message_Encapsulation(FrameLength, sourceNode, securityCommand, receiveStatus, bDataFrame)

                    If Nonces.NodeNonceActivity(sourceNode) Then
                        Dim sw As New Stopwatch
                        sw.Start()
                        Do
                            DoWait(250)
                            If Not Nonces.NodeNonceActivity(sourceNode) Then Exit Do
                        Loop While sw.ElapsedMilliseconds < 10001

                        If Nonces.NodeNonceActivity(sourceNode) Then
                            LogDebugSecure("(N" & sourceNode.ToString & ")----ProcessIncomingSecure: Cannot respond to MESSAGE_ENCAPSULATION_NONCE_GET for node " & sourceNode.ToString & " because there is current Nonce activity.")
                            GoTo EndPI
                        End If
                    End If
                    Dim nonce() As Byte = Nonces.CreateOurNonce(sourceNode)
                    ZW_SecuritySendNonceReport(sourceNode, nonce)
                ' A plain encapsulated message is handed to the same decapsulation routine with
                ' the full header values, and no nonce is sent back.
                Case ZW_CommandClassConsts.SECURITY_MESSAGE_ENCAPSULATION
                    ProcessIncomingSecure_SECURITY_SECURITY_Message_Encapsulation(FrameLength, sourceNode, securityCommand, receiveStatus, bDataFrame)


            End Select


        Catch ex2 As Exception
            ' Any handler exception is caught here and only written to the debug log with Erl.
            ' Execution then falls through to EndPI.
            If gDebugLog Then LogDebugSecure("(N" & sourceNode.ToString & ")----ProcessIncomingSecure, EXCEPTION: (" & Erl.ToString & "): " & ex2.Message)
        End Try


' Every exit path except the NETWORK_KEY_SET check reaches this label, so each incident normally
' logs a matching FINISHED line.
EndPI:

        If gDebugLog Then LogDebugSecure("(N" & sourceNode.ToString & ")ProcessIncomingSecure (Incident " & m_lInstance.ToString & ") FINISHED")

    End Sub

End Class

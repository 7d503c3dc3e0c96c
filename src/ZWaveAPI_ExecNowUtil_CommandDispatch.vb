' Turns a batch of Z-Wave command requests into protocol sends, working in three stages that share
' local lists and the running total cTotal. First, each request is resolved to a device, a command
' class and a node. It is then sorted into one of three lists: commands to send now, invalid
' commands, and commands for sleeping nodes that support wake-up. Invalid commands are logged and
' their devices marked with an invalid value. The now list is dispatched through one Select Case
' on a single class and level, mostly as one batch call into the application layer. The wake-up
' list is then queued device by device with that same class and level, and the summed count is
' returned, or 0 when the total ends negative.
Option Strict Off
Option Explicit On

Imports System.Threading
Imports Scheduler
Imports System.Web
Imports ZW_ConstantsEnums
Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses

Partial Friend Class ZWaveAPI
#Region "Execute Commands"
    ''' <summary>
    ''' No_Queue is passed to every now-list call that takes it, and it also picks Wait over
    ''' DoNotWait for door lock logging. Entries in colZ may have zd, CC, Node and SetValueSuccess
    ''' filled in while being sorted. The batch is dispatched with the class and level of the last
    ''' entry that passed the class check, so every entry in one call is handled with those two
    ''' values.
    ''' </summary>
    Private Function ExecNow_ZWave_Util(ByRef colZ As List(Of ZWExecSet), ByVal No_Queue As Boolean) As Integer
        'Bottom of End Sub contains the Execution section of this code
        Dim c As Integer
        ' A Nothing or empty batch returns 0 before anything is logged or sent.
        If colZ Is Nothing Then Return 0
        If colZ.Count < 1 Then Return 0
        Dim colNow As New List(Of ZWExecSet) 'Now commands to be processed immediately
        Dim colInvalid As New List(Of ZWExecSet) 'Invalid commands
        Dim colWakeUp As New List(Of ZWExecSet) 'Wake_up commands
        ' Running count of commands sent or queued across both the now stage and the wake-up
        ' stage. Setting it to -1 marks a failure, but a later success in the wake-up stage still
        ' adds 1 to it.
        Dim cTotal As Integer
        If gDebugLog Then Util.LogDebug("[[[ In ExecNow PROCESSING " & colZ.Count.ToString & " commands, NoQueue=" & No_Queue.ToString & " ]]]")
        ' Starts at -1 and is replaced by each entry's ControlValue, so after the sort it holds
        ' the value of the last entry that passed the class check.
        Dim LEVEL As Double = -1
        ' A Types value that defaults to 0. It stays 0 only if no entry got past the class check,
        ' which the test after the loop relies on.
        Dim CC As Types
        For Each xZ As ZWExecSet In colZ
            Try
                ' The device is looked up by the control's Ref when the entry carries none. A
                ' lookup that throws is treated the same as not found, and such entries are
                ' dropped without landing on the invalid list.
                If xZ.zd Is Nothing Then
                    Try
                        xZ.zd = DM.Device_Get(xZ.CAPI.Ref)
                    Catch ex As Exception
                        xZ.zd = Nothing
                    End Try
                    If xZ.zd Is Nothing Then
                        Util.LogDebugExec("Device eliminated because it is NOTHING")
                        Continue For
                    End If
                End If

                ' An explicit class on the entry wins; the device's own command class is only a
                ' fallback. If both are 0, the entry is invalid.
                If xZ.CC = 0 Then xZ.CC = xZ.zd.ZWData.CommandClass
                If xZ.CC = 0 Then
                    If gDebugLog Then Util.LogDebugExec("Eliminated (Fail) because CC is 0 for " & Util.DeviceName(xZ.zd))
                    colInvalid.Add(xZ)
                    Continue For
                End If
                ' CC is assigned before the node check, so an entry that later fails the node test
                ' still sets the batch class.
                CC = xZ.CC
                LEVEL = xZ.CAPI.ControlValue
                ' Success value defaults to the requested value; only the notification branches
                ' replace it, with 1000 or 1255.
                xZ.SetValueSuccess = xZ.CAPI.ControlValue

                'Check for valid node
                If InvalidNode(xZ.Node) Then
                    ' An unusable node on the entry falls back to the device's own Node_ID. The
                    ' entry is reported invalid only when that also fails.
                    xZ.Node = xZ.zd.Node_ID
                    If InvalidNode(xZ.Node) Then
                        If gDebugLog Then Util.LogDebugExec("Eliminated (Fail) because NodeID is invalid for " & Util.DeviceName(xZ.zd))
                        colInvalid.Add(xZ)
                        Continue For
                    End If
                End If

                ' Only nodes that are not listening and also report the wake-up class are
                ' deferred. A non-listening node without the wake-up class falls through to the
                ' now list and is sent at once.
                If Not IsListening(CByte(xZ.Node)) Then
                    'Look for wake-up command class
                    If xZ.zd.ZWRoot.CheckClass(Types.WakeUpV1Low) Then
                        colWakeUp.Add(xZ)
                        If gDebugLog Then Util.LogDebugExec("Command for " & Util.DeviceName(xZ.zd) & " added to WAKE-UP command list (sleeping node)")
                        Continue For
                    End If
                End If

                ' Adding to a list is the last step of each path, so an exception earlier in the
                ' body leaves the entry in no list at all.
                colNow.Add(xZ)

            Catch ex As Exception
                ' The catch is inside the loop, so one bad entry is logged and skipped while the
                ' rest of the batch is still sorted.
                Util.LogDebugExec("Exception! (Part 1): " & ex.Message)
                Util.LogDebug("Exception in ExecNow_ZWave_Util doing pre-processing on collection: " & ex.Message)
                Util.LogError("Z-Wave Exception in pre-processing of Z-Wave commands to be executed: " & ex.Message)
            End Try
        Next
        ' CC is still 0 when every command was skipped or had no class. In that
        ' case the batch ends here with 0. Nothing is sent, nothing is queued for wake-up, and
        ' invalid commands are not reported.
        If CC = 0 Then
            If gDebugLog Then Util.LogDebugExec("Eliminated because CC is NO_OP")
            Return 0
        End If

        If gDebugLog Then
            ' Wrapped in its own Try so that a failure while building the log text cannot stop
            ' dispatch.
            Try
                Util.LogDebug("[[[ In ExecNow handling " & colNow.Count.ToString & _
                              " NOW commands and " & colWakeUp.Count.ToString & _
                              " WAKE-UP commands using command class " & CC.ToString & ", NoQueue=" & No_Queue.ToString & _
                              " ]]]")
            Catch ex As Exception
            End Try
        End If

        'Report invalid commands
        If Not colInvalid Is Nothing AndAlso colInvalid.Count > 0 Then
            ' Invalid commands never add to or subtract from cTotal. They only produce an error
            ' log line and a SetDeviceInvalidValue on the device.
            For Each xZ In colInvalid
                ' Entries without a device are dropped during sorting, so in practice every entry
                ' here has a device.
                If xZ.zd Is Nothing Then
                    If gDebugLog Then Util.LogDebugExec("Eliminated because ZW.zd is NOTHING")
                Else
                    Dim sMsg As String = "The command " & xZ.CAPI.Label & " (" & xZ.CAPI.ControlValue.ToString & ") on device " & Util.DeviceName(xZ.zd) & " could not be carried out due to an invalid command class or node ID on the device. (Invalid State Set True)"
                    Util.LogError(sMsg)
                    If gDebugLog Then Util.LogDebugExec(sMsg)
                    Util.SetDeviceInvalidValue(xZ.zd.dvRef)
                End If
            Next
        End If

        ' Each branch sends colNow using the batch LEVEL, not each entry's own value. The usual
        ' merge adds c to cTotal unless c is exactly -1.
        Try
            cTotal = 0
            Select Case CC
                ' This branch collects its results in c and adds them to cTotal at the end.
                Case Types.ColorControlV3 'Issue color commands
                    Try
                        Dim sSd As String = "" 'this routine is set up to send the RGB state set that indicates what changes will be made by the device.
                        Dim bSSERGB() As Byte = New Byte(2) {}
                        Dim col_Sdx As New List(Of ZWExecSet)
                        ' Array of capability ID and state pairs handed to the color state set
                        ' call; its size changes depending on the path taken.
                        Dim COL_Elements As Class_NoObfuscation.COLOR_CONTROL_CAPABILITY_PAIR() = Nothing
                        'See if all of the color commands were the STRING of change in the set
                        Dim iCheckString As Integer = 0
                        For Each xZ In colNow
                            If xZ.zd Is Nothing Then Continue For
                            If xZ.zd.ZWData Is Nothing Then Continue For
                            If xZ.CAPI.ControlString Is Nothing Then Continue For
                            If xZ.zd.ZWData.ccs_Type = 1 And xZ.zd.ZWData.ccs_SubType = 9 Then
                                If xZ.CAPI.ControlString.Length > 0 Then iCheckString += 1
                            Else
                                Continue For
                            End If
                        Next
                        'Have to send COLOR HEX state at a time
                        If iCheckString > 0 Then
                            'Send the change string only
                            For Each xZ In colNow
                                If xZ.zd Is Nothing Then Continue For
                                If xZ.zd.ZWData.ccs_Type = 1 And xZ.zd.ZWData.ccs_SubType = 9 Then
                                    ' The hex path runs only when ControlValue is 0 or below. With
                                    ' a positive value, the string is skipped even if present, and
                                    ' that entry is sent neither as a hex string nor by the level
                                    ' path below.
                                    If xZ.CAPI.ControlValue > 0 Then Continue For
                                    If xZ.CAPI.ControlString Is Nothing Then Continue For
                                    sSd = xZ.CAPI.ControlString
                                    If sSd.StartsWith("#") Then sSd = sSd.TrimStart("#"c)
                                    ' The hex string is parsed from the right, two digits per
                                    ' byte. For example, "#FF8000" becomes "FF8000" and gives byte
                                    ' 2 = 0x00, byte 1 = 0x80 and byte 0 = 0xFF. For a short
                                    ' string like "ABC", byte 2 = 0xBC and byte 1 = 0x0A, while
                                    ' byte 0 stays 0. A character that is not hex makes
                                    ' Convert.ToByte throw, which the branch catch turns into c =
                                    ' -1.
                                    For ps As Integer = 2 To 0 Step -1
                                        If sSd.Length = 0 Then Continue For
                                        If sSd.Length = 1 Then
                                            bSSERGB(ps) = Convert.ToByte(sSd, 16)
                                            sSd = ""
                                        Else
                                            bSSERGB(ps) = Convert.ToByte(sSd.Substring(sSd.Length - 2), 16)
                                            sSd = sSd.Substring(0, sSd.Length - 2)
                                        End If
                                    Next
                                    ' Builds three pairs with capability IDs 2, 3 and 4, so the
                                    ' leftmost hex pair is sent with ID 2.
                                    ReDim COL_Elements(2)
                                    For b As Byte = 0 To 2
                                        COL_Elements(b).Capability_ID = CType(b + 2, Byte)
                                        COL_Elements(b).Capability_State = bSSERGB(b)
                                    Next
                                    ' Each hex device gets its own call because colors differ per
                                    ' entry. c is overwritten on every call, so only the last hex
                                    ' result survives into the level path.
                                    col_Sdx.Clear()
                                    col_Sdx.Add(xZ)
                                    c = App.COLOR_CONTROL_COLOR_CONTROL_STATE_SET(COL_Elements, col_Sdx, No_Queue)
                                End If 'color type on device RGB
                            Next
                        End If

                        ' The level path is skipped only when every entry in the now list was
                        ' counted as a hex string.
                        If iCheckString <> colNow.Count Then
                            ReDim COL_Elements(0)
                            Dim colH As New List(Of ZWExecSet)
                            For Each xZ In colNow
                                'Verify this is O.K.
                                If xZ.zd Is Nothing Then Continue For
                                If xZ.zd.ZWData Is Nothing Then Continue For

                                ' Takes devices with ccs_Type 1 and ccs_SubType below 9 that have
                                ' no string and a non-negative value. The level sent is the batch
                                ' LEVEL, not the entry's own ControlValue.
                                If xZ.zd.ZWData.ccs_Type = 1 And xZ.zd.ZWData.ccs_SubType < 9 Then
                                    If xZ.CAPI.ControlValue >= 0 And String.IsNullOrEmpty(xZ.CAPI.ControlString) Then
                                        colH.Add(xZ)
                                        Dim LEVELC As Double = LEVEL
                                        ' A LEVEL of 256 or more sends nothing and sets c to -1. A
                                        ' later device in the loop can still add its result to
                                        ' that -1.
                                        If LEVELC < 256 Then
                                            ' Devices with manufacturer ID 30 or 12 get their
                                            ' pairs from ConvertColorControlValueForHSM200. All
                                            ' others get a single pair whose ID is the device's
                                            ' ccs_SubType and whose state is the level.
                                            If xZ.zd.ZWRoot.Manufacturer_ID = 30 Or xZ.zd.ZWRoot.Manufacturer_ID = 12 Then
                                                'Handles problem with multi-level color temperature on HS-RGB200
                                                COL_Elements = ConvertColorControlValueForHSM200(LEVELC)
                                            Else
                                                COL_Elements(0).Capability_State = Convert.ToByte(LEVELC)
                                                COL_Elements(0).Capability_ID = Convert.ToByte(xZ.zd.ZWData.ccs_SubType)
                                            End If
                                            c = c + App.COLOR_CONTROL_COLOR_CONTROL_STATE_SET(COL_Elements, colH, No_Queue)
                                            ' Clearing colH after each call keeps every device in
                                            ' a separate send.
                                            colH.Clear()
                                        Else
                                            c = -1
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    Catch ex As Exception
                        ' Any exception in the color branch, such as a bad hex digit or a level
                        ' that does not fit a byte, leaves c at -1 so the merge below records
                        ' failure.
                        c = -1
                    End Try
                    cTotal = IIf(c = -1, -1, cTotal + c)

                ' Only devices whose ccs_Type is above 0 are included. One call sends 0 when LEVEL
                ' is 0 and 255 for any other level, and each included entry's success value
                ' becomes 1000 or 1255 to match.
                Case Types.NotificationV3
                    Dim colH As New List(Of ZWExecSet)
                    For Each xZ In colNow
                        If xZ.zd Is Nothing Then Continue For
                        If xZ.zd.ZWData.ccs_Type > 0 Then
                            If LEVEL = 0 Then
                                xZ.SetValueSuccess = 1000
                            Else
                                xZ.SetValueSuccess = 1255
                            End If
                            colH.Add(xZ)
                        End If
                    Next
                    ' The call is made even if no device qualified, with an empty list.
                    c = App.NOTIFICATION_NOTIFICATION_SET(IIf(LEVEL = 0, 0, 255), colH, No_Queue)
                    If gDebugLog Then
                        If c < 0 Then
                            Util.LogDebugExec("NOTIFICATION command on " & colH.Count.ToString & " devices failed.")
                        End If
                    End If
                    cTotal = IIf(c = -1, -1, cTotal + c)
                ' A LEVEL above 255 carries a signal set. The integer part minus 256 is the scene
                ' byte, and when the fractional part times ten equals 1 the rate is 255; otherwise
                ' the rate is 0. For example, 258 gives scene 2 and rate 0.
                Case Types.BarrierOperatorV1Low 'Barrier operator
                    Dim c_Sent As Integer = 0
                    If LEVEL > 255 Then
                        Dim bV() As Byte = Nothing
                        Dim bScene As Byte = 0
                        Dim bDimDurationRate As Byte = 0
                        ' A LEVEL of 512 or more gives a scene above 255, so Convert.ToByte throws
                        ' and the outer handler sets cTotal to -1.
                        bScene = Convert.ToByte(Math.Truncate(LEVEL - 256))
                        Dim iDimDuration As Single = Convert.ToSingle(LEVEL - Math.Truncate(LEVEL)) * 10
                        If iDimDuration = 1 Then bDimDurationRate = 255
                        For Each xZ In colNow
                            If xZ.zd Is Nothing Then Continue For
                            If App.BARRIER_OPERATOR_BARRIER_OPERATOR_SIGNAL_SET(xZ.zd, bScene, bDimDurationRate) Then
                                c_Sent += 1
                            End If
                            ' Every device also gets a status GET after its signal set, whether or
                            ' not the set succeeded, without waiting for the reply.
                            App.BARRIER_OPERATOR_BARRIER_OPERATOR_GET(xZ.zd, bV, eWaitOrNot.DoNotWait) 'Do not wait on USB controllers
                        Next
                        ' Succeeds only if every entry in the now list was sent. Entries without a
                        ' device count as not sent, so they turn the whole branch into -1.
                        If c_Sent = colNow.Count Then
                            cTotal += c_Sent
                        Else
                            cTotal = -1
                        End If
                    Else
                        Dim bX As Byte
                        ' A LEVEL of 0 sends 0, and any other value up to 255 sends 255.
                        If LEVEL = 0 Then bX = 0 Else bX = 255
                        For Each xZ In colNow
                            If xZ.zd Is Nothing Then Continue For
                            If App.BARRIER_OPERATOR_BARRIER_OPERATOR_SET(xZ.zd, bX) Then
                                c_Sent += 1
                            End If
                        Next
                        If c_Sent = colNow.Count Then
                            cTotal += c_Sent
                        Else
                            cTotal = -1
                        End If
                    End If

                Case Types.BasicV1None 'This is literal BASIC commmand to be execute
                    ' The Double LEVEL is matched against whole-number ranges. For example, 50 is
                    ' sent as 50, 255 as 255, and 100 has its own case below; any other value
                    ' matches nothing and sends nothing.
                    Select Case LEVEL
                        Case 0 To 99, 255
                            c = gZWave.Set_Basic_Real(CByte(LEVEL), colNow, No_Queue)
                            If gDebugLog Then
                                If c < 0 Then
                                    Util.LogDebugExec("BASIC command on " & colNow.Count.ToString & " devices failed.")
                                End If
                            End If
                            cTotal = IIf(c = -1, -1, cTotal + c)
                            ' After a 255 send, each device gets a GET_NODE_LEVEL entry on its
                            ' command queue, due two seconds later. The device API's ARE is then
                            ' set so the queue processor is signalled. Enqueue errors are ignored
                            ' and do not change the count.
                            If LEVEL = 255 Then
                                For Each xZ As ZWExecSet In colNow
                                    If xZ.zd Is Nothing Then Continue For
                                    If gDebugLog Then Util.LogDebugExec("BASIC command LEVEL 255 on " & Util.DeviceName(xZ.zd) & " is being set up to have its status polled in 2 seconds.")
                                    Dim zq As New zwque_entry
                                    zq.zd = xZ.zd
                                    zq.NodeID = xZ.zd.Node_ID
                                    zq.command_type = command_type_values.GET_NODE_LEVEL
                                    zq.ExecuteAfter = Date.Now.AddSeconds(2)
                                    Try
                                        xZ.zd.API.zwCmdQ.Enqueue(zq)
                                        xZ.zd.API.ARE.Set()
                                    Catch ex As Exception
                                    End Try
                                Next
                            End If

                        ' 100 is sent as 255. Unlike the 255 case, no status poll is scheduled
                        ' afterwards.
                        Case 100
                            'Force level to work with HS3 handling
                            LEVEL = CDbl(255)
                            c = gZWave.Set_Basic_Real(CByte(LEVEL), colNow, No_Queue)
                            If gDebugLog Then
                                If c < 0 Then
                                    Util.LogDebugExec("BASIC command (100) on " & colNow.Count.ToString & " devices failed.")
                                End If
                            End If
                            cTotal = IIf(c = -1, -1, cTotal + c)
                    End Select

                Case Types.BasicWindowCovery1None 'BASIC WINDOW covering Class
                    ' A LEVEL of 1 starts a level change with DirectionOpen true, 0 starts one
                    ' with it false, and 255 stops the change. Any other level sends nothing and
                    ' leaves cTotal unchanged.
                    Dim DirectionOpen As Boolean
                    If LEVEL = 1 Then
                        DirectionOpen = True
                    Else
                        DirectionOpen = False
                    End If
                    Select Case LEVEL
                        Case 0, 1
                            c = App.BASIC_WINDOW_COVERING_BASIC_WINDOW_COVERING_START_LEVEL_CHANGE(DirectionOpen, colNow)
                            If gDebugLog Then
                                If c < 0 Then
                                    Util.LogDebugExec("BASIC WINDOW COVERING command on " & colNow.Count.ToString & " devices failed.")
                                End If
                            End If
                            cTotal = IIf(c = -1, -1, cTotal + c)
                        Case 255
                            c = App.BASIC_WINDOW_COVERING_BASIC_WINDOW_COVERING_STOP_LEVEL_CHANGE(colNow)
                            If gDebugLog Then
                                If c < 0 Then
                                    Util.LogDebugExec("BASIC WINDOW COVERING command on " & colNow.Count.ToString & " devices failed.")
                                End If
                            End If
                            cTotal = IIf(c = -1, -1, cTotal + c)
                    End Select

                Case Types.DoorLockV1Low
                    ' CInt rounds LEVEL to the nearest integer, with halves going to the even
                    ' value, so 2.5 is sent as 2.
                    c = App.LOCK_LOCK_SET(CInt(LEVEL), colNow, No_Queue)
                    If gDebugLog Then
                        If c < 0 Then
                            Util.LogDebugExec("LOCK command on " & colNow.Count.ToString & " devices failed.")
                        End If
                    End If
                    cTotal = IIf(c = -1, -1, cTotal + c)
                Case Types.DoorLockV4None
                    c = App.DOOR_LOCK_DOOR_LOCK_OPERATION_SET(CInt(LEVEL), colNow, No_Queue)
                    If gDebugLog Then
                        If c < 0 Then
                            Util.LogDebugExec("DOOR LOCK command on " & colNow.Count.ToString & " devices failed.")
                        End If
                    End If
                    cTotal = IIf(c = -1, -1, cTotal + c)
                Case Types.DoorLockLoggingV1Low
                    ' LEVEL is not used here. Frame 0 is requested, and the call waits for replies
                    ' only when No_Queue is set.
                    c = App.DOOR_LOCK_LOGGING_DOOR_LOCK_LOGGING_GET(colNow, IIf(No_Queue, eWaitOrNot.Wait, eWaitOrNot.DoNotWait), ZWApplication.DOOR_LOCK_LOGGING_DOOR_LOCK_LOGGING_GET_Frame(0))
                    If gDebugLog Then
                        If c < 0 Then
                            Util.LogDebugExec("DOOR LOCK LOGGING command on " & colNow.Count.ToString & " devices failed.")
                        End If
                    End If
                    cTotal = IIf(c = -1, -1, cTotal + c)
                ' No command is sent for this class, and cTotal stays at 0 for the now list.
                Case Types.SensorAlarmLow
                    If gDebugLog Then
                        If c < 0 Then
                            Util.LogDebugExec("SENSOR_ALARM command - NO ACTION TO TAKE.")
                        End If
                    End If
                Case Types.ClimateControlScheduleLow 'FOR THERMOSTAT SETBACK (Overrides)
                    ' Each device is sent an override with the type cast from LEVEL and the
                    ' setback stored in the device's ZWData.
                    Dim c_Sent As Integer = 0
                    For Each xZ In colNow
                        If xZ.zd Is Nothing Then Continue For
                        Try
                            ' Devices with manufacturer ID 2 and product type 100 are skipped, as
                            ' are devices that have both the battery and the wake-up class.
                            ' Skipped devices count as not sent.
                            If xZ.zd.ZWRoot.Manufacturer_ID = 2 And xZ.zd.ZWRoot.Manufacturer_Prod_Type = 100 Then Continue For
                            If xZ.zd.ZWRoot.CheckClass(Types.BatteryV1Low) AndAlso xZ.zd.ZWRoot.CheckClass(Types.WakeUpV1Low) Then
                                Continue For
                            End If

                            'need if type is LEGACY THERMOSTAT, then issue set command to node
                            If App.CLIMATE_CONTROL_SCHEDULE_SCHEDULE_OVERRIDE_SET(xZ.zd, CType(LEVEL, ZW_ConstantsEnums.CLIMATE_CONTROL_SCHEDULE_OVERRIDE_SET_Type), xZ.zd.ZWData.Climate_Control_Setback, False) Then
                                c_Sent += 1
                            Else
                                If gDebugLog Then
                                    If c < 0 Then
                                        Util.LogDebugExec("CLIMATE CONTROL SCHEDULE command on " & Util.DeviceName(xZ.zd) & " failed.")
                                    End If
                                End If
                            End If
                        Catch ex As Exception
                            'Value is illegal for CC on device.
                        End Try
                    Next
                    ' Any device that was skipped, failed or threw makes the whole branch -1, even
                    ' when the others succeeded.
                    If c_Sent <> colNow.Count Then
                        cTotal = -1
                    Else
                        cTotal += c_Sent
                    End If
                Case Types.SwitchBinaryV1Low 'Switch binary CC
                    ' Clamps LEVEL to an on/off value. For example, 0.5 becomes 0, and 50 becomes
                    ' 255. Values above 255 are passed through unchanged.
                    If LEVEL < 1 Then LEVEL = 0
                    If LEVEL > 0 And LEVEL < 255 Then LEVEL = 255
                    If colNow.Count > 0 Then
                        c = gZWave.Set_SwitchBinary_Real(CInt(LEVEL), colNow, No_Queue)
                        If gDebugLog Then
                            If c < 0 Then
                                Util.LogDebugExec("SWITCH BINARY command on " & colNow.Count.ToString & " devices failed.")
                            End If
                        End If
                        cTotal = IIf(c = -1, -1, cTotal + c)
                    End If
                Case Types.SwitchMultilevelV1Low 'BASIC SWITCH MULTI-LEVEL Class
                    'This sets the switch value directly and is meant as a rapid change
                    If LEVEL < 256 Then
                        If LEVEL = 100 Then LEVEL = 99
                        If LEVEL > 99 Then LEVEL = 255
                        If colNow.Count > 0 Then
                            c = gZWave.Set_SwitchMultilevel_Real(CInt(LEVEL), colNow, No_Queue)
                            If gDebugLog Then
                                If c < 0 Then
                                    Util.LogDebugExec("SWITCH MULTILEVEL command on " & colNow.Count.ToString & " devices failed.")
                                End If
                            End If
                            cTotal = IIf(c = -1, -1, cTotal + c)
                        End If
                        ' The test uses the level after mapping, so a request of 150 also
                        ' schedules the two-second status poll.
                        If LEVEL = 255 Then
                            'Device should trigger a status when turned on full blast
                            For Each xZ As ZWExecSet In colNow
                                If xZ.zd Is Nothing Then Continue For
                                If gDebugLog Then Util.LogDebugExec("SWITCH MULTILEVEL command LEVEL 255 on " & Util.DeviceName(xZ.zd) & " is being set up to have its status polled in 2 seconds.")
                                Dim zq As New zwque_entry
                                zq.zd = xZ.zd
                                zq.NodeID = xZ.zd.Node_ID
                                zq.command_type = command_type_values.GET_NODE_LEVEL
                                zq.ExecuteAfter = Date.Now.AddSeconds(2)
                                Try
                                    xZ.zd.API.zwCmdQ.Enqueue(zq)
                                    xZ.zd.API.ARE.Set()
                                Catch ex As Exception
                                End Try
                            Next
                        End If
                    Else
                        ' Levels of 256 and above are only acted on for 1000 (start down), 1001
                        ' (start up) and 1255 (stop), each sent to one device at a time. The
                        ' warning is logged for every device, even when the level matches no case.
                        For Each xZ In colNow
                            If xZ.zd Is Nothing Then Continue For
                            Util.LogWarning(Util.DeviceName(xZ.zd) & " Set to " & xZ.CAPI.Label & " (" & LEVEL.ToString & ")")
                            Select Case LEVEL
                                Case 1000
                                    If App.SWITCH_MULTILEVEL_SWITCH_MULTILEVEL_START_STOP_LEVEL(xZ.zd, StartStopLevel.Start_Down, No_Queue) Then
                                        cTotal += 1
                                        ' On success, the device value is set to LEVEL plus 1000,
                                        ' so 1000 is stored as 2000 and 1001 as 2001.
                                        Globals.hs.SetDeviceValueByRef(xZ.zd.dvRef, LEVEL + 1000, True)
                                    Else
                                        If gDebugLog Then
                                            If c < 0 Then
                                                Util.LogDebugExec("SWITCH MULTILEVEL START DOWN command on " & Util.DeviceName(xZ.zd) & " failed.")
                                            End If
                                        End If
                                        cTotal = -1
                                    End If
                                Case 1001
                                    If App.SWITCH_MULTILEVEL_SWITCH_MULTILEVEL_START_STOP_LEVEL(xZ.zd, StartStopLevel.Start_Up, No_Queue) Then
                                        cTotal += 1
                                        Globals.hs.SetDeviceValueByRef(xZ.zd.dvRef, LEVEL + 1000, True)
                                    Else
                                        If gDebugLog Then
                                            If c < 0 Then
                                                Util.LogDebugExec("SWITCH MULTILEVEL START UP command on " & Util.DeviceName(xZ.zd) & " failed.")
                                            End If
                                        End If
                                        cTotal = -1
                                    End If
                                Case 1255
                                    If App.SWITCH_MULTILEVEL_SWITCH_MULTILEVEL_START_STOP_LEVEL(xZ.zd, StartStopLevel.Stop_Now, No_Queue) Then
                                        cTotal += 1
                                        Globals.hs.SetDeviceValueByRef(xZ.zd.dvRef, LEVEL + 1000, True)
                                        ' After a successful stop, the device's levels are read
                                        ' back with Wait, so that the final position is picked up.
                                        App.GetAllLevels_Process(xZ.zd, eWaitOrNot.Wait, No_Queue) 'Update the levels
                                    Else
                                        If gDebugLog Then
                                            If c < 0 Then
                                                Util.LogDebugExec("SWITCH MULTILEVEL STOP command on " & Util.DeviceName(xZ.zd) & " failed.")
                                            End If
                                        End If
                                        cTotal = -1
                                    End If

                            End Select
                        Next
                    End If
                Case Types.ThermostatFanModeV1Low
                    Dim FS As Byte
                    ' CByte rounds LEVEL and throws for values outside 0 to 255. The fallback
                    ' keeps the low byte instead, so 257 becomes 1 and -1 becomes 255.
                    Try
                        FS = CByte(LEVEL)
                    Catch ex As Exception
                        FS = CByte(CLng(LEVEL) And &HFF) 'Higher than 127
                    End Try
                    ' A value that is not a defined fan mode sends nothing and leaves cTotal
                    ' unchanged, without being counted as a failure.
                    If [Enum].IsDefined(GetType(ZW_Thermostat_Fan_Mode_Type), FS) Then
                        c = App.THERMOSTAT_THERMOSTAT_FAN_MODE_SET(CType(FS, ZW_Thermostat_Fan_Mode_Type), colNow, No_Queue)
                        If gDebugLog Then
                            If c < 0 Then
                                Util.LogDebugExec("THERMOSTAT FAN MODE command on " & colNow.Count.ToString & " devices failed.")
                            End If
                        End If
                        cTotal = IIf(c = -1, -1, cTotal + c)
                    End If
                Case Types.ThermostatModeV1Low
                    Dim FS As Byte
                    Try
                        FS = CByte(LEVEL)
                    Catch ex As Exception
                        FS = CByte(CLng(LEVEL) And &HFF) 'Higher than 127
                    End Try
                    ' Same conversion and enum check as the fan mode branch; an undefined mode is
                    ' ignored rather than failed.
                    If [Enum].IsDefined(GetType(ZW_Thermostat_Mode_Type), FS) Then
                        c = App.THERMOSTAT_THERMOSTAT_MODE_SET(CType(FS, ZW_Thermostat_Mode_Type), colNow, No_Queue)
                        If gDebugLog Then
                            If c < 0 Then
                                Util.LogDebugExec("THERMOSTAT MODE command on " & colNow.Count.ToString & " devices failed.")
                            End If
                        End If
                        cTotal = IIf(c = -1, -1, cTotal + c)
                    End If
                Case Types.ThermostatSetbackV1Low
                    Try
                        ' Convert.ToInt16 rounds LEVEL and throws outside the Int16 range. The
                        ' catch below sets only c, so cTotal keeps its earlier value.
                        c = App.THERMOSTAT_SETBACK_THERMOSTAT_SETBACK_SET(Convert.ToInt16(LEVEL), colNow, No_Queue)
                        If gDebugLog Then
                            If c < 0 Then
                                Util.LogDebugExec("THERMOSTAT SETBACK command on " & colNow.Count.ToString & " devices failed.")
                            End If
                        End If
                        cTotal = IIf(c = -1, -1, cTotal + c)
                    Catch ex As Exception
                        c = -1
                    End Try
                    'Other Thermostat overrides
                Case Types.ThermostatSetpointV1Low
                    ' Sent one device at a time. A device whose Node_ID is invalid is skipped and
                    ' is not counted.
                    For Each xZ In colNow
                        If xZ.zd Is Nothing Then Continue For
                        If Not InvalidNode(xZ.zd.Node_ID) Then
                            ' The scale byte is 1 when the global temperature scale is Fahrenheit,
                            ' and 0 otherwise. Each device yields 1 on success or -1 on failure,
                            ' which the merge then folds into cTotal.
                            c = If(App.THERMOSTAT_THERMOSTAT_SETPOINT_SET(LEVEL, Util.IIf(gGlobalTempScaleF, 1, 0), xZ.zd, No_Queue, True), 1, -1)
                            If gDebugLog Then
                                If c < 0 Then
                                    Util.LogDebugExec("THERMOSTAT SETPOINT command on " & colNow.Count.ToString & " devices failed.")
                                End If
                            End If
                            cTotal = IIf(c = -1, -1, cTotal + c)
                        End If
                    Next
                Case Types.SceneControllerConfV1Low
                    Dim c_Sent As Integer = 0
                    For Each xZ In colNow
                        If xZ.zd Is Nothing Then Continue For
                        ' Only devices that are scene controller buttons are sent. The state is
                        ' off for LEVEL 0 and on for anything else, with 5 passed as a fixed
                        ' argument.
                        If clsZwave.IsSceneControllerButton(xZ.zd) Then
                            If gZWave.Execute_ZWave_Controller_Scene(xZ.zd, IIf(LEVEL = 0, False, True), CLng(5), cTotal, No_Queue) Then
                                c_Sent += 1
                            Else
                                If gDebugLog Then
                                    If c < 0 Then
                                        Util.LogDebugExec("SCENE command on " & Util.DeviceName(xZ.zd) & " failed.")
                                    End If
                                End If
                            End If
                        End If
                    Next
                    ' Non-button devices count as not sent, so a now list that mixes buttons with
                    ' other devices ends as -1.
                    If c_Sent <> colNow.Count Then
                        cTotal = -1
                    Else
                        cTotal += c_Sent
                    End If
                Case Types.MeterV1Low
                    Dim c_Sent As Integer = 0
                    ' Only a LEVEL of 0 triggers a meter reset; any other value sends nothing and
                    ' leaves cTotal unchanged.
                    If LEVEL = 0 Then
                        c = App.METER_METER_RESET(colNow, No_Queue)
                        If gDebugLog Then
                            If c < 0 Then
                                Util.LogDebugExec("METER RESET command on " & colNow.Count.ToString & " devices failed.")
                            End If
                        End If
                        cTotal = IIf(c = -1, -1, cTotal + c)
                    End If
                Case Types.IrrigationV1None
                    ' The rounded LEVEL is passed to each device's valve run call.
                    Dim I_LEVEL As Integer = CInt(LEVEL)
                    For Each xZ In colNow
                        If xZ.zd Is Nothing Then Continue For
                        ' On success, the count goes up and the new value is recorded on the
                        ' device. On failure, the device is marked invalid, but cTotal is not set
                        ' to -1.
                        If App.IRRIGATION_VALVE_RUN(I_LEVEL, xZ.zd, True, False) Then
                            cTotal += 1
                            Util.UpdateValueMarkChange(xZ.zd, LEVEL, "", "", "", False)
                        Else
                            Util.SetDeviceInvalidValue(xZ.zd.dvRef)
                        End If
                    Next
                Case Else
                    'OTHERWISE FALL THROUGH WITH OLD FASHIONED BASIC COMMANDS !!!
                    If LEVEL > 99 And LEVEL < 255 Then LEVEL = 99
                    c = gZWave.Set_Basic_Real(CByte(LEVEL), colNow, No_Queue)
                    If gDebugLog Then
                        If c < 0 Then
                            Util.LogDebugExec("FALL THROUGH BASIC command on " & colNow.Count.ToString & " devices failed.")
                        End If
                    End If
                    cTotal = IIf(c = -1, -1, cTotal + c)
                    'ADDITIONAL, SPECIAL COMMANDS
                    For Each xz In colNow
                        If xz.zd Is Nothing Then Continue For
                        If xz.zd.ZWRoot.Manufacturer_ID = 64 Then
                            If xZ.zd.ZWRoot.CheckClass(Types.MultiChannelV2Low) Then
                                App.GetAllLevels(xz.zd, eWaitOrNot.Wait, False, False, Nothing)
                            End If
                        End If
                    Next
            End Select
        Catch ex As Exception
            ' Any exception that escapes a branch lands here and sets cTotal to -1. The wake-up
            ' stage below still runs afterwards.
            Util.LogDebug("Exception in ExecNow_ZWave_Util processing command=" & CC.ToString & " : " & ex.Message)
            If gDebugLog Then
                Util.LogDebugExec("Exception (Part 2) for CC " & CC.ToString & " :=" & ex.Message)
            End If
            Util.LogError("Z-Wave Exception processing Z-Wave command type " & CC.ToString & ". Error=" & ex.Message)
            cTotal = -1
        End Try

        ' Sleeping devices are handled one at a time, using the same batch CC and LEVEL as the now
        ' list. Each success adds 1 to cTotal and each failure sets it to -1.
        Try
            If Not colWakeUp Is Nothing AndAlso colWakeUp.Count > 0 Then
                For Each xZ As ZWExecSet In colWakeUp
                    If xZ.zd Is Nothing Then Continue For
                    ' Visual Basic cases do not fall through. So door lock logging, meter and
                    ' scene controller commands are silently not queued, and only sensor alarm
                    ' commands log the fact.
                    Select Case CC
                        Case Types.DoorLockLoggingV1Low
                        Case Types.MeterV1Low
                        Case Types.SceneControllerConfV1Low
                        Case Types.SensorAlarmLow
                            If gDebugLog Then Util.LogDebugExec(CC.ToString & " not queued for WAKE-UP.")
                        Case Types.ColorControlV3
                            Try
                                If xZ.zd Is Nothing Then Exit Select
                                If xZ.zd.ZWData Is Nothing Then Exit Select
                                If xZ.zd.ZWData.ccs_Type <> 1 Then Exit Select
                                ' Uses the same right-to-left hex parse as the now path, but
                                ' without the ControlValue check. A ccs_SubType 9 device with a
                                ' string gets three pairs; every other color device takes the
                                ' level path.
                                If xZ.zd.ZWData.ccs_SubType = 9 AndAlso xZ.CAPI.ControlString IsNot Nothing Then
                                    Dim sSd As String = ""
                                    Dim bSSERGB() As Byte = New Byte(2) {}
                                    sSd = xZ.CAPI.ControlString
                                    If sSd.StartsWith("#") Then sSd = sSd.TrimStart("#"c)
                                    For ps As Integer = 2 To 0 Step -1
                                        If sSd.Length = 0 Then Continue For
                                        If sSd.Length = 1 Then
                                            bSSERGB(ps) = Convert.ToByte(sSd, 16)
                                            sSd = ""
                                        Else
                                            bSSERGB(ps) = Convert.ToByte(sSd.Substring(sSd.Length - 2), 16)
                                            sSd = sSd.Substring(0, sSd.Length - 2)
                                        End If
                                    Next
                                    Dim COL_Elements(2) As Class_NoObfuscation.COLOR_CONTROL_CAPABILITY_PAIR
                                    For b As Byte = 0 To 2
                                        COL_Elements(b).Capability_ID = CType(b + 2, Byte)
                                        COL_Elements(b).Capability_State = bSSERGB(b)
                                    Next
                                    If App.COLOR_CONTROL_COLOR_CONTROL_STATE_SET_WakeUp(COL_Elements, xZ.zd) Then
                                        cTotal += 1
                                    Else
                                        cTotal = -1
                                    End If
                                Else
                                    ' Builds the same level pairs as the now path, including the
                                    ' manufacturer 30 or 12 conversion. A LEVEL of 256 or more
                                    ' counts as a failure.
                                    Dim COL_Elements(0) As Class_NoObfuscation.COLOR_CONTROL_CAPABILITY_PAIR
                                    Dim LEVELC As Double = LEVEL
                                    If LEVELC < 256 Then
                                        If xZ.zd.ZWRoot.Manufacturer_ID = 30 Or xZ.zd.ZWRoot.Manufacturer_ID = 12 Then
                                            COL_Elements = ConvertColorControlValueForHSM200(LEVELC)
                                        Else
                                            COL_Elements(0).Capability_State = Convert.ToByte(LEVELC)
                                            COL_Elements(0).Capability_ID = Convert.ToByte(xZ.zd.ZWData.ccs_SubType)
                                        End If
                                        If App.COLOR_CONTROL_COLOR_CONTROL_STATE_SET_WakeUp(COL_Elements, xZ.zd) Then
                                            cTotal += 1
                                        Else
                                            cTotal = -1
                                        End If
                                    Else
                                        cTotal = -1
                                    End If
                                End If
                            Catch ex As Exception
                                cTotal = -1
                            End Try
                        ' This branch sends to the whole wake-up list itself, and it runs once for
                        ' each entry of the outer loop. c_Sent is compared against the full list
                        ' size.
                        Case Types.BarrierOperatorV1Low 'Barrier operator
                            Dim c_Sent As Integer = 0
                            If LEVEL > 255 Then
                                Dim bV() As Byte = Nothing
                                Dim bScene As Byte = 0
                                Dim bDimDurationRate As Byte = 0

                                bScene = Convert.ToByte(Math.Truncate(LEVEL - 256))
                                Dim iDimDuration As Single = Convert.ToSingle(LEVEL - Math.Truncate(LEVEL)) * 10
                                If iDimDuration = 1 Then bDimDurationRate = 255
                                ' Same scene and rate decoding as the now path, but queued through
                                ' the wake-up variant of the signal set.
                                For Each xZ2 In colWakeUp
                                    If xZ2.zd Is Nothing Then Continue For
                                    If App.BARRIER_OPERATOR_BARRIER_OPERATOR_SIGNAL_SET_Wakeup(xZ2.zd, bScene, bDimDurationRate) Then
                                        c_Sent += 1
                                    End If
                                    App.BARRIER_OPERATOR_BARRIER_OPERATOR_GET(xZ2.zd, bV, eWaitOrNot.DoNotWait) 'Do not wait on USB controllers
                                Next
                                If c_Sent = colWakeUp.Count Then
                                    cTotal += c_Sent
                                Else
                                    cTotal = -1
                                End If
                            Else
                                Dim bX As Byte
                                If LEVEL = 0 Then bX = 0 Else bX = 255
                                For Each xZ2 In colWakeUp
                                    If xZ2.zd Is Nothing Then Continue For
                                    If App.BARRIER_OPERATOR_BARRIER_OPERATOR_SET_WakeUp(xZ2.zd, bX) Then
                                        c_Sent += 1
                                    End If
                                Next
                                If c_Sent = colWakeUp.Count Then
                                    cTotal += c_Sent
                                Else
                                    cTotal = -1
                                End If
                            End If

                        Case Types.NotificationV3
                            ' On devices whose command class version is below 3, a LEVEL of 0
                            ' sends nothing. The stored value is set to 0 with a note and counted
                            ' as a success.
                            If LEVEL = 0 AndAlso xZ.zd.ZWData.CommandClass_Version < 3 Then
                                'cannot clear a single notification
                                cTotal += 1
                                Util.UpdateValueMarkChange(xZ.zd, CDbl(0), "Notification OFF for Type " & xZ.zd.ZWData.ccs_Type.ToString, "", "", False)
                            Else
                                ' For other devices, the success value becomes 1000 or 1255 when
                                ' ccs_Type is above 0. A single Set is then queued with 0 for
                                ' level 0 and 255 for anything else.
                                If xZ.zd.ZWData.ccs_Type > 0 Then
                                    If LEVEL = 0 Then
                                        xZ.SetValueSuccess = 1000
                                    Else
                                        xZ.SetValueSuccess = 1255
                                    End If
                                End If
                                If ZWApplication.NOTIFICATION_NOTIFICATION_SET_Wakeup(IIf(LEVEL = 0, 0, 255), xZ.zd) Then
                                    cTotal += 1
                                Else
                                    If gDebugLog Then Util.LogDebugExec("NOTIFICATION command on " & Util.DeviceName(xZ.zd) & " failed to be QUEUED for Wake-Up.")
                                    cTotal = -1
                                End If
                            End If
                        Case Types.BasicV1None
                            Select Case LEVEL
                                ' Accepts 0 to 100 and 255, and queues 100 as 99. This differs
                                ' from the now path, which sends 100 as 255; any other value
                                ' counts as a failure.
                                Case 0 To 100, 255
                                    If LEVEL = 100 Then LEVEL = 99
                                    If ZWApplication.BASIC_BASIC_SET_Wakeup(CByte(LEVEL), xZ.zd) Then
                                        cTotal += 1
                                    Else
                                        If gDebugLog Then Util.LogDebugExec("BASIC command on " & Util.DeviceName(xZ.zd) & " failed to be QUEUED for Wake-Up.")
                                        cTotal = -1
                                    End If
                                Case Else
                                    cTotal = -1
                            End Select
                        Case Types.BasicWindowCovery1None 'BASIC window covering Class
                            ' A LEVEL of 0 queues 0, and any other value queues 64.
                            If ZWApplication.BASICWINDOW_BASICWINDOW_SET_Wakeup(CByte(IIf(LEVEL = 0, 0, 64)), xZ.zd) Then
                                cTotal += 1
                            Else
                                If gDebugLog Then Util.LogDebugExec("BASIC WINDOW COVERING command on " & Util.DeviceName(xZ.zd) & " failed to be QUEUED for Wake-Up.")
                                cTotal = -1
                            End If
                        Case Types.DoorLockV1Low
                            ' CByte throws for levels outside 0 to 255. The exception is caught by
                            ' the handler after the loop, which also stops the remaining wake-up
                            ' entries.
                            If ZWApplication.LOCK_LOCK_SET_Wakeup(CByte(LEVEL), xZ.zd) Then
                                cTotal += 1
                            Else
                                If gDebugLog Then Util.LogDebugExec("LOCK command on " & Util.DeviceName(xZ.zd) & " failed to be QUEUED for Wake-Up.")
                                cTotal = -1
                            End If
                        Case Types.DoorLockV4None
                            If ZWApplication.DOOR_LOCK_DOOR_LOCK_SET_Wakeup(CByte(LEVEL), xZ.zd) Then
                                cTotal += 1
                            Else
                                If gDebugLog Then Util.LogDebugExec("DOOR LOCK command on " & Util.DeviceName(xZ.zd) & " failed to be QUEUED for Wake-Up.")
                                cTotal = -1
                            End If
                        Case Types.ClimateControlScheduleLow 'Climate control schedules are unique with a Set Back override system
                            Try
                                'Queue these commands.
                                If Not xZ.zd Is Nothing Then
                                    ' LEVEL is converted into a setback report. The item is built
                                    ' directly on the device root's wake-up queue, which is
                                    ' created on first use.
                                    Dim S As ZW_CLIMATE_CONTROL_SCHEDULE_SETBACK_REPORT = xZ.zd.API.App.Convert_Device_Value_to_Climate_Control_Schedule_Override_Report(LEVEL)
                                    Dim zWU As New clsWakeUp_Queue_Item
                                    zWU.item_type = enumWakeUp_Queue_Item_Types.SETBACK_SET
                                    ' A negative setback is stored as its low seven bits with the
                                    ' top bit set. For example, -3 gives 0x7D OR 0x80, which is
                                    ' 0xFD.
                                    If S.SetbackValue < 0 Then
                                        Dim v As Short = S.SetbackValue
                                        Dim x As Byte = Convert.ToByte(v And &H7F)
                                        x = x Or &H80
                                        zWU.setback_override_state = x
                                    Else
                                        zWU.setback_override_state = Convert.ToByte(S.SetbackValue)
                                    End If
                                    zWU.setback_override_type = CType(S.SBType, CLIMATE_CONTROL_SCHEDULE_OVERRIDE_SET_Type)
                                    'queue it
                                    If xZ.zd.ZWRoot.WakeUp_CQ Is Nothing Then xZ.zd.ZWRoot.WakeUp_CQ = New Queue
                                    xZ.zd.ZWRoot.WakeUp_CQ.Enqueue(zWU)
                                    Util.LogDebug("Queuing setback command for " & Util.DeviceName(xZ.zd) & " since it is not awake.")
                                    ' The item is counted as soon as it is enqueued. Any exception
                                    ' in this branch is swallowed without touching cTotal.
                                    cTotal += 1
                                Else
                                    If gDebugLog Then Util.LogDebugExec("CLIMATE CONTROL SCHEDULE command on " & Util.DeviceName(xZ.zd) & " failed to be QUEUED for Wake-Up.")
                                    cTotal = -1
                                End If
                            Catch ex As Exception
                            End Try
                        Case Types.SwitchBinaryV1Low
                            ' Same on/off clamping as the now path: 0.5 becomes 0, and 50 becomes
                            ' 255.
                            If LEVEL < 1 Then LEVEL = 0
                            If LEVEL > 0 And LEVEL < 255 Then LEVEL = 255
                            If ZWApplication.SWITCH_BINARY_SWITCH_BINARY_SET_Wakeup(CByte(LEVEL), xZ.zd) Then
                                cTotal += 1
                            Else
                                If gDebugLog Then Util.LogDebugExec("SWITCH BINARY command on " & Util.DeviceName(xZ.zd) & " failed to be QUEUED for Wake-Up.")
                                cTotal = -1
                            End If
                        Case Types.SwitchMultilevelV1Low 'BASIC SWITCH MULTI-LEVEL Class
                            'This sets the switch value directly and is meant as a rapid change
                            If LEVEL = 100 Then LEVEL = 99
                            If LEVEL > 99 Then LEVEL = 255
                            If ZWApplication.SWITCH_MULTILEVEL_SWITCH_MULTILEVEL_SET_Wakeup(CByte(LEVEL), xZ.zd) Then
                                cTotal += 1
                            Else
                                If gDebugLog Then Util.LogDebugExec("SWITCH MULTILEVEL command on " & Util.DeviceName(xZ.zd) & " failed to be QUEUED for Wake-Up.")
                                cTotal = -1
                            End If
                        Case Types.ThermostatFanModeV1Low
                            Dim FS As Byte
                            Try
                                FS = CByte(LEVEL)
                            Catch ex As Exception
                                FS = CByte(CLng(LEVEL) And &HFF) 'Higher than 127
                            End Try
                            ' Uses the same low-byte fallback as the now path, but with no check
                            ' that the mode is defined before it is queued.
                            If ZWApplication.THERMOSTAT_FAN_MODE_THERMOSTAT_FAN_MODE_SET_Wakeup(CType(FS, ZW_Thermostat_Fan_Mode_Type), xZ.zd) Then
                                cTotal += 1
                            Else
                                If gDebugLog Then Util.LogDebugExec("THERMOSTAT FAN MODE command on " & Util.DeviceName(xZ.zd) & " failed to be QUEUED for Wake-Up.")
                                cTotal = -1
                            End If
                        Case Types.ThermostatModeV1Low
                            Dim FS As Byte
                            Try
                                FS = CByte(LEVEL)
                            Catch ex As Exception
                                FS = CByte(CLng(LEVEL) And &HFF) 'Higher than 127
                            End Try
                            If ZWApplication.THERMOSTAT_MODE_THERMOSTAT_MODE_SET_Wakeup(CType(FS, ZW_Thermostat_Mode_Type), xZ.zd) Then
                                cTotal += 1
                            Else
                                If gDebugLog Then Util.LogDebugExec("THERMOSTAT MODE command on " & Util.DeviceName(xZ.zd) & " failed to be QUEUED for Wake-Up.")
                                cTotal = -1
                            End If
                        Case Types.ThermostatSetbackV1Low
                            Try
                                ' Convert.ToInt16 throwing for an out-of-range LEVEL is caught
                                ' here and counted as a failure.
                                If ZWApplication.THERMOSTAT_SETBACK_THERMOSTAT_SETBACK_SET_Wakeup(Convert.ToInt16(LEVEL), xZ.zd) Then
                                    cTotal += 1
                                Else
                                    If gDebugLog Then Util.LogDebugExec("THERMOSTAT SETBACK command on " & Util.DeviceName(xZ.zd) & " failed to be QUEUED for Wake-Up.")
                                    cTotal = -1
                                End If
                            Catch ex As Exception
                                cTotal = -1
                            End Try
                        Case Types.ThermostatSetpointV1Low
                            ' The scale byte follows the global temperature scale, 1 for
                            ' Fahrenheit and 0 otherwise, as in the now path.
                            If ZWApplication.THERMOSTAT_SETPOINT_THERMOSTAT_SETPOINT_SET_Wakeup(LEVEL, CType(IIf(gGlobalTempScaleF, 1, 0), Byte), xZ.zd) Then
                                cTotal += 1
                            Else
                                If gDebugLog Then Util.LogDebugExec("THERMOSTAT SETPOINT command on " & Util.DeviceName(xZ.zd) & " failed to be QUEUED for Wake-Up.")
                                cTotal = -1
                            End If
                        Case Else
                            ' A value outside the accepted range is logged as a bad value and
                            ' counts as a failure.
                            If (LEVEL >= 0 AndAlso LEVEL < 256) Or (LEVEL < 0 AndAlso LEVEL > -129) Then
                                If ZWApplication.BASIC_BASIC_SET_Wakeup(CByte(LEVEL), xZ.zd) Then
                                    cTotal += 1
                                Else
                                    If gDebugLog Then Util.LogDebugExec("FALL THROUGH BASIC command on " & Util.DeviceName(xZ.zd) & " failed to be QUEUED for Wake-Up.")
                                    cTotal = -1
                                End If
                            Else
                                If gDebugLog Then Util.LogDebugExec("FALL THROUGH BASIC (BAD VALUE) command on " & Util.DeviceName(xZ.zd) & " failed to be QUEUED for Wake-Up.")
                                cTotal = -1
                            End If
                    End Select
                Next
            End If
        Catch ex As Exception
            ' An exception here stops the rest of the wake-up list, and cTotal keeps whatever it
            ' had reached.
            If gDebugLog Then
                Util.LogDebugExec("Exception (Part 3): " & ex.Message)
            End If
            Util.LogDebug("Exception in ExecNow ZWU P3: " & ex.Message)
            Util.LogError("Exception processing command to be queued for a sleeping device: " & ex.Message)
        End Try
        'This section is what evaluates the process and returns the proper, return value
        If cTotal > -1 Then
            Return cTotal
        Else
            Return 0
        End If
    End Function
#End Region
End Class

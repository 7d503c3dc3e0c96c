' Polls a single Z-Wave device for its current level. It first checks the device, its API root
' entry and the node's listening state, then picks a Get request by the device's command class,
' waits for the reply or not, and reduces the reply frame to one Double. Results follow one
' convention: zero or more is a reading, -2 means nothing was polled or the caller chose not to
' wait, -3 means no reply or a bad one, and -4 is the starting default. Paths that leave the
' Select without Exit Try reach shared bookkeeping that resets or counts consecutive failures on
' the device and, once the network's limit is reached, queues a level refresh. Warnings need both
' the network's poll-error logging flag and the caller's Priority argument.
Option Explicit On

Imports System.Threading
Imports System.IO.Ports
Imports Scheduler
Imports System.Text
Imports System.Security.Cryptography
Imports HomeSeerAPI
Imports System.Net.Sockets
Imports Zensys.ZWave
Imports Zensys.ZWave.Enums
Imports Zensys.ZWave.CommandClasses
Imports ZW_ConstantsEnums = HSZWLib.ZW_ConstantsEnums
Imports static_tools = HSZWLib.static_tools

Partial Friend Class ZWApplication

    ''' <summary>
    ''' Takes the device by reference and returns either the level read from it or a negative status
    ''' code. WaitForResponse chooses whether each Get blocks for a reply. When it is False, most
    ''' branches return -2 right after sending, since there is no frame to read. Priority is passed
    ''' on to the senders and also gates the warning logs.
    ''' </summary>
    Friend Function Request_Node_Level_Real(ByRef zd As clsZWaveDevice, ByVal WaitForResponse As Boolean, ByVal Priority As Boolean) As Double
        ' A missing device returns -3 at once, before any of its fields is read for the node ID
        ' below.
        If zd Is Nothing Then
            'ouch
            Return -3
        End If

        ' Receives numeric readings from the battery, door lock, sensor multilevel, setpoint and
        ' meter pulse helpers. It starts at 0.
        Dim poll_level As Double
        Dim irrigation_level As Byte

        ' Holds the indicator reading, where a negative value marks a timeout.
        Dim anint As Integer

        ' Feeds the elapsed-time debug line written after the Select.
        Dim start As DateTime, Duration As TimeSpan

        ' Filled by the sensor multilevel report parser. The scale is stored on the device the
        ' first time a report parses.
        Dim sens_type As ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type
        Dim sens_scale As Byte

        ' Reply buffer shared by the barrier, door lock logging and lock branches; the setpoint
        ' branch uses it to hold its outgoing Get frame.
        Dim localframe() As Byte
        ' Outputs of the setback report parser, which the setback branch combines into a single
        ' number.
        Dim setback_type As ZW_ConstantsEnums.THERMOSTAT_SETBACK_REPORT_SETBACK_TYPE
        Dim Setback_state As ZW_ConstantsEnums.THERMOSTAT_SETBACK_REPORT_SETBACK_STATE
        Dim temp As Double
        Dim setpoint_type As ZW_ConstantsEnums.ZW_Thermostat_Setpoint_Set_Type
        Dim prec As Integer

        ' The node ID indexes the API's per-node tables and is sent with most of the Get requests
        ' below.
        Dim n As Byte = zd.Node_ID
        Dim net As clsZWNetwork_V3dot0 = Nothing

        ' Assigning the function name sets the value returned when the function ends. -4 stays the
        ' result if an exception is thrown before any branch assigns a value.
        Request_Node_Level_Real = -4

        ' The API, its root entry for this node and that entry's Exists flag must all be present;
        ' if any is missing, the result is -3 and nothing is polled.
        If zd.API Is Nothing Then
            Return -3
        End If

        If zd.API.LocalRoot(n) Is Nothing Then
            Return -3
        End If

        If Not zd.API.LocalRoot(n).Exists Then
            Return -3
        End If

        If zd Is Nothing Then
            Util.LogWarning("A request to get a Z-Wave node level (2) did not complete because the device reference passed was nothing.")
            Return -4
        End If
        ' For devices whose stored manufacturer ID is 26, the API's IgnoreHAIL flag for this node
        ' stops the poll with a warning and -3.
        If zd.ZWRoot.Manufacturer_ID = 26 Then
            If Me.mvarAPI.gZWave.IgnoreHAIL(n) Then
                'If we have asked to ignore all communications with this device, then quit this routine without polling
                Util.LogWarning("A request to get a Z-Wave node level did not complete because the device referenced is currently a part of an Alarm operation.")
                Return -3
            End If
        End If

        ' A node that is not listening is not polled and the result is -2. Because this test sits
        ' outside the Try, the device's failure counter is left unchanged.
        If Not Me.mvarAPI.IsListening(n) Then
            'no problem, do nothing
            Request_Node_Level_Real = -2
        Else
            '**************************
            'start setting poll level

            Dim do_log As Boolean = True
            ' Defaults apply when no network is found: warnings on, and a failure limit of zero,
            ' which makes the check at the end react to the first failed poll.
            Dim max_poll_failures As Integer = 0
            Try
                net = Nothing
                ' Looks up the network by the device's raw home ID to get its logging flag and
                ' failure limit. An exception here only clears net and keeps the defaults.
                If Not zd Is Nothing Then net = DM.Network_Get(zd.HomeIDRaw)
                If Not net Is Nothing Then
                    do_log = net.gLogZWPollErrors
                    max_poll_failures = net.gZwavePollFailures
                End If
            Catch ex As Exception
                net = Nothing
            End Try

            ' Timing starts after the settings lookup, so the logged duration covers the request,
            ' the parsing and the failure bookkeeping.
            start = DateTime.Now

            Try
                ' Devices that pass the scene-controller check are handled apart from the command
                ' class switch. For a button device, the LED state is read through Set_Cooper_LEDs
                ' and its Boolean reply becomes 255 or 0. Any other device of this kind gets -2.
                If clsZwave.IsCooperSceneController(zd) Then
                    If clsZwave.IsSceneControllerButton(zd) Then
                        Util.LogDebug("RNLR: Getting LED status for Cooper Controller " & Util.DeviceName(zd.dvRef) & " (Node " & n.ToString & ")")
                        ' The Boolean returned here is the only thing read back; True means on.
                        Dim CooperALARM_ENTRY_CONTROL_NOTIFICATION_REPORT As Boolean = mvarAPI.gZWave.Set_Cooper_LEDs(zd, True, True, Priority)
                        If CooperALARM_ENTRY_CONTROL_NOTIFICATION_REPORT Then
                            'returns boolean
                            Request_Node_Level_Real = 255
                            ' The device value and status text are updated directly and ResetPoll
                            ' is called. Exit Try then skips the shared failure bookkeeping at the
                            ' end.
                            Util.UpdateValueMarkChange(zd, 255, "ON (255)", "", "", False)
                            clsZwave.ResetPoll(zd)
                        Else
                            Request_Node_Level_Real = 0
                            Util.UpdateValueMarkChange(zd, 0, "OFF (0)", "", "", False)
                            clsZwave.ResetPoll(zd)
                        End If
                        Exit Try
                    End If
                    ' A non-button device of this kind reaches the bookkeeping with -2, which
                    ' counts there as a failed poll.
                    Request_Node_Level_Real = -2
                Else
                    ' Each Case sends the Get for the device's command class and turns the reply
                    ' into the result. Exit Try skips the failure counter and timing log at the
                    ' end; Exit Select and falling through both reach them.
                    Select Case zd.ZWData.CommandClass
                        Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_IRRIGATION
                            Dim res2 As Byte() = Nothing
                            ' This branch sends the status Get whatever WaitForResponse says, and
                            ' a False return gives -3.
                            If IRRIGATION_SYSTEM_STATUS_GET(zd.Node_ID, res2) Then
                                Dim i As SetLevelData
                                Try
                                    ' The reply frame is wrapped together with the device and
                                    ' handed to the irrigation level handler. The result is read
                                    ' from irrigation_level afterwards, which is 0 unless the
                                    ' handler sets it. Any exception from the handler gives -3.
                                    i = New SetLevelData With {.Frame = res2, .zd = zd}
                                    clsZwave.Set_New_Level_Real_CC_IRRIGATION(i, zd, Nothing, irrigation_level)
                                    Request_Node_Level_Real = irrigation_level
                                Catch excIRRIGATION As Exception
                                    Request_Node_Level_Real = -3
                                End Try
                            Else
                                ' Warnings are written only when both the network's poll-error
                                ' flag and Priority are True; the same gate is used in every
                                ' branch below.
                                If (do_log And Priority) Then
                                    Util.LogWarning("No response or error for IRRIGATION SYSTEM STATUS GET on " & Util.DeviceName(zd.dvRef) & " (" & n.ToString & ")")
                                End If
                                Request_Node_Level_Real = -3
                            End If

                        Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_BARRIER_OPERATOR
                            localframe = Nothing
                            ' Util.IIf maps WaitForResponse onto the wait-or-not enum, and every
                            ' Get below uses the same mapping. A False return, a missing frame or
                            ' a frame under three bytes each give -3 with the same warning.
                            If Not BARRIER_OPERATOR_BARRIER_OPERATOR_GET(zd, localframe, Util.IIf(WaitForResponse, ZW_ConstantsEnums.eWaitOrNot.Wait, ZW_ConstantsEnums.eWaitOrNot.DoNotWait)) Then
                                If (do_log And Priority) Then
                                    Util.LogWarning("No response or error for OPERATOR GET on " & Util.DeviceName(zd.dvRef) & " (" & n.ToString & ")")
                                End If
                                Request_Node_Level_Real = -3
                            Else
                                If localframe Is Nothing Then
                                    If (do_log And Priority) Then
                                        Util.LogWarning("No response or error for OPERATOR GET on " & Util.DeviceName(zd.dvRef) & " (" & n.ToString & ")")
                                    End If
                                    Request_Node_Level_Real = -3
                                Else
                                    If localframe.Length < 3 Then
                                        If (do_log And Priority) Then
                                            Util.LogWarning("No response or error for OPERATOR GET on " & Util.DeviceName(zd.dvRef) & " (" & n.ToString & ")")
                                        End If
                                        Request_Node_Level_Real = -3
                                    Else
                                        Dim Resp As String = ""
                                        ' The third byte goes to the report handler only to get
                                        ' its description text. A description containing "error"
                                        ' or "invalid", in any letter case, gives -3; otherwise
                                        ' the raw byte itself is the result.
                                        Dim bo_state As ZW_ConstantsEnums.BARRIER_OPERATOR_STATE = Handle_BARRIER_OPERATOR_REPORT(localframe(2), Resp)
                                        If Resp.ToLower.Contains("error") Or Resp.ToLower.Contains("invalid") Then
                                            If (do_log And Priority) Then
                                                Util.LogWarning("Error processing report for OPERATOR GET on " & Util.DeviceName(zd.dvRef) & " (" & n.ToString & ")")
                                            End If
                                            Request_Node_Level_Real = -3
                                        Else
                                            Request_Node_Level_Real = localframe(2)
                                        End If
                                    End If
                                End If
                            End If

                        Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_BATTERY
                            If (zd.ZWData.CommandClass = Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_BATTERY) Then
                                Util.LogDebug("RNLR: Getting battery level for " & Util.DeviceName(zd.dvRef) & " (Node " & n.ToString & ")")
                                ' does the WaitBattery
                                poll_level = BATTERY_BATTERY_GET(zd, Util.IIf(WaitForResponse, ZW_ConstantsEnums.eWaitOrNot.Wait, ZW_ConstantsEnums.eWaitOrNot.DoNotWait), Priority) '0=not a command status, but the value - this actually checks for timeouts already
                                ' When not waiting, the helper's return is ignored and -2 is
                                ' reported. Exit Try skips the bookkeeping, and the other branches
                                ' follow the same pattern.
                                If Not WaitForResponse Then
                                    Request_Node_Level_Real = -2
                                    Util.LogDebug("RNLR: Not waiting for response on " & Util.DeviceName(zd.dvRef) & " (Node " & n.ToString & ")")
                                    Exit Try
                                End If
                                ' A negative value from the helper means a timeout and becomes -3.
                                ' Otherwise the battery reading is returned and reaches the
                                ' bookkeeping, where it resets the failure count.
                                If (poll_level < 0) Then
                                    If (do_log And Priority) Then
                                        Util.LogWarning("No response before timeout to Get Battery Level for " & Util.DeviceName(zd.dvRef) & " (" & n.ToString & ")")
                                    End If
                                    Request_Node_Level_Real = -3
                                Else
                                    Request_Node_Level_Real = poll_level
                                End If
                            End If

                        Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_DOOR_LOCK

                            Util.LogDebug("RNLR: Getting DOOR LOCK status for " & Util.DeviceName(zd.dvRef) & " (Node " & n.ToString & ")")

                            ' Works like the battery branch: the helper returns the lock level, or
                            ' a negative value on timeout.
                            poll_level = DOOR_LOCK_DOOR_LOCK_OPERATION_GET_Branch(zd, Util.IIf(WaitForResponse, ZW_ConstantsEnums.eWaitOrNot.Wait, ZW_ConstantsEnums.eWaitOrNot.DoNotWait), Priority)
                            If Not WaitForResponse Then
                                Request_Node_Level_Real = -2
                                Util.LogDebug("RNLR: Not waiting for response on " & Util.DeviceName(zd.dvRef) & " (Node " & n.ToString & ")")
                                Exit Try
                            End If
                            If (poll_level < 0) Then
                                If (do_log And Priority) Then
                                    Util.LogWarning("No response before timeout to Get Door Lock level for " & Util.DeviceName(zd.dvRef) & " (" & n.ToString & ")")
                                End If
                                Request_Node_Level_Real = -3
                            Else
                                Request_Node_Level_Real = poll_level
                            End If

                        Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_DOOR_LOCK_LOGGING

                            Util.LogDebug("RNLR: Getting DOOR LOCK LOGGING status for " & Util.DeviceName(zd.dvRef) & " (Node " & n.ToString & ")")

                            ' The logging Get is passed 0 as its record argument and returns the
                            ' raw reply frame or Nothing.
                            localframe = DOOR_LOCK_LOGGING_DOOR_LOCK_LOGGING_GET(zd, Util.IIf(WaitForResponse, ZW_ConstantsEnums.eWaitOrNot.Wait, ZW_ConstantsEnums.eWaitOrNot.DoNotWait), 0, Priority)

                            If Not localframe Is Nothing Then
                                ' A frame of exactly five bytes that reads "ERROR" as ASCII, in
                                ' any letter case, is treated as an error. Exit Select sends the
                                ' -3 through the failure bookkeeping.
                                If localframe.Length = 5 Then
                                    If System.Text.Encoding.ASCII.GetString(localframe).ToUpper = "ERROR" Then
                                        Request_Node_Level_Real = -3
                                        Exit Select
                                    End If
                                End If
                            End If

                            ' With no frame, the result is -3 if a reply was awaited, which counts
                            ' as a failure. If no reply was awaited, the result is -2 and the
                            ' bookkeeping is skipped.
                            If localframe Is Nothing Then
                                If WaitForResponse Then
                                    Request_Node_Level_Real = -3
                                    Exit Select
                                Else
                                    Request_Node_Level_Real = -2
                                    Exit Try
                                End If
                            Else
                                ' A good reply has more than three bytes, starts with the logging
                                ' class byte and has 4 as its second byte. Its third byte is
                                ' returned and Exit Try skips the bookkeeping; any other frame
                                ' gives -3.
                                If localframe.Length > 3 Then
                                    If localframe(0) = Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_DOOR_LOCK_LOGGING And localframe(1) = 4 Then
                                        Request_Node_Level_Real = localframe(2)
                                        Exit Try
                                    End If
                                End If
                                Request_Node_Level_Real = -3
                                If (do_log And Priority) Then
                                    Util.LogWarning("No response or bad response before timeout to Door Lock Logging Get Record for " & Util.DeviceName(zd.dvRef) & " (" & n.ToString & ")")
                                End If
                            End If

                        Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SCREEN_MD
                            Util.LogDebug("RNLR: Getting SCREEN MD status for " & Util.DeviceName(zd.dvRef) & " (Node " & n.ToString & ")")

                            Dim localframe2() As Byte = Nothing
                            ' The screen Get takes the node ID and the device's instance rather
                            ' than the device object.
                            localframe2 = SCREEN_MD_SCREEN_MD_GET(n, Util.IIf(WaitForResponse, ZW_ConstantsEnums.eWaitOrNot.Wait, ZW_ConstantsEnums.eWaitOrNot.DoNotWait), zd.ZWData.CommandClass_Instance)

                            If Not WaitForResponse Then
                                Request_Node_Level_Real = -2
                                Util.LogDebug("RNLR: Not waiting for response on " & Util.DeviceName(zd.dvRef) & " (Node " & n.ToString & ")")
                                Exit Try
                            End If

                            Dim UseTheProcessor_now As Boolean = False

                            If localframe2 Is Nothing Then UseTheProcessor_now = True
                            ' A missing frame or one shorter than seven bytes counts as no reply
                            ' and gives -3. A long enough frame gives 0, not a value taken from
                            ' the frame.
                            If localframe2 IsNot Nothing AndAlso localframe2.Length < 7 Then UseTheProcessor_now = True

                            If UseTheProcessor_now Then
                                If (do_log And Priority) Then
                                    Util.LogWarning("No response before timeout to Get ScreenMD Level for " & Util.DeviceName(zd.dvRef) & " (" & n.ToString & ")")
                                End If
                                Request_Node_Level_Real = -3
                            Else
                                Request_Node_Level_Real = 0 'REALLY DO NOTHING
                            End If

                        Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_LOCK
                            Util.LogDebug("RNLR: Getting ENTRY CONTROL status for " & Util.DeviceName(zd.dvRef) & " (Node " & n.ToString & ")")
                            ' The lock Get's reply carries the result in its third byte. Nothing
                            ' or a frame under three bytes gives -3.
                            localframe = LOCK_LOCK_GET(n, Util.IIf(WaitForResponse, ZW_ConstantsEnums.eWaitOrNot.Wait, ZW_ConstantsEnums.eWaitOrNot.DoNotWait), zd.ZWData.CommandClass_Instance, Priority)
                            If Not WaitForResponse Then
                                Request_Node_Level_Real = -2
                                Util.LogDebug("RNLR: Not waiting for response on " & Util.DeviceName(zd.dvRef) & " (Node " & n.ToString & ")")
                                Exit Try
                            End If

                            Dim UseTheProcessor_now As Boolean = False

                            If localframe Is Nothing Then UseTheProcessor_now = True
                            If localframe IsNot Nothing AndAlso localframe.Length < 3 Then UseTheProcessor_now = True

                            If UseTheProcessor_now Then
                                If (do_log And Priority) Then
                                    Util.LogWarning("No response before timeout to Get Lock Level for " & Util.DeviceName(zd.dvRef) & " (" & n.ToString & ")")
                                End If
                                Request_Node_Level_Real = -3
                            Else
                                Request_Node_Level_Real = localframe(2)
                            End If

                        Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_INDICATOR
                            ' Only a device the API marks as pollable is sent an indicator Get.
                            ' For any other device, the value already stored for it is returned
                            ' without network traffic, and Exit Try skips the bookkeeping.
                            If (mvarAPI.gZWave.IsPollable(zd)) Then
                                Util.LogDebug("RNLR: Getting REMOTE SWITCH status for " & Util.DeviceName(zd.dvRef) & " (Node " & n.ToString & ")")
                                anint = INDICATOR_INDICATOR_GET(n, Util.IIf(WaitForResponse, ZW_ConstantsEnums.eWaitOrNot.Wait, ZW_ConstantsEnums.eWaitOrNot.DoNotWait), zd.ZWData.CommandClass_Instance) 'get the status of the REMOTE Switch status
                                If Not WaitForResponse Then
                                    Request_Node_Level_Real = -2
                                    Util.LogDebug("RNLR: Not waiting for response on " & Util.DeviceName(zd.dvRef) & " (Node " & n.ToString & ")")
                                    Exit Try
                                End If
                                If anint < 0 Then
                                    If (do_log And Priority) Then
                                        Util.LogWarning("No response before timeout to Get Indicator Level for " & Util.DeviceName(zd.dvRef) & " (" & n.ToString & ")")
                                    End If
                                    Request_Node_Level_Real = -3
                                Else
                                    Request_Node_Level_Real = anint
                                End If
                            Else
                                Request_Node_Level_Real = hs.DeviceValue(zd.dvRef)
                                Exit Try
                            End If

                        Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SENSOR_BINARY
                            'binary sensors do not have a Set command to set their value. Instead they send a report back to the controller at specific intervals without being asked (farily randomly too).
                            Dim Response23 As Byte() = Nothing
                            ' This debug line is also gated by the global debug flag, unlike the
                            ' debug lines of the other branches.
                            If Globals.gDebugLog Then Util.LogDebug("RNLR: Getting BINARY SENSOR status for " & Util.DeviceName(zd.dvRef) & " (Node " & n.ToString & ")")
                            ' Version 2 and later pass the device's stored sensor type so the node
                            ' reports on that type. Version 1 sends the plain Get.
                            If zd.ZWData.CommandClass_Version > 1 Then
                                Response23 = SENSOR_BINARY_SENSOR_BINARY_GET_V2(n, zd.ZWData.ccs_Type, Util.IIf(WaitForResponse, ZW_ConstantsEnums.eWaitOrNot.Wait, ZW_ConstantsEnums.eWaitOrNot.DoNotWait), zd.ZWData.CommandClass_Instance, Priority)
                            Else
                                Response23 = SENSOR_BINARY_SENSOR_BINARY_GET(n, Util.IIf(WaitForResponse, ZW_ConstantsEnums.eWaitOrNot.Wait, ZW_ConstantsEnums.eWaitOrNot.DoNotWait), zd.ZWData.CommandClass_Instance, Priority)
                            End If
                            If Not WaitForResponse Then
                                Request_Node_Level_Real = -2
                                Util.LogDebug("RNLR: Not waiting for response on " & Util.DeviceName(zd.dvRef) & " (Node " & n.ToString & ")")
                                Exit Try
                            End If

                            Dim UseTheProcessor_now As Boolean = False
                            If Response23 Is Nothing Then UseTheProcessor_now = True
                            If Response23 IsNot Nothing AndAlso Response23.Length < 3 Then UseTheProcessor_now = True

                            If Not UseTheProcessor_now Then
                                ' A usable reply has at least three bytes, 48 as its first byte
                                ' and 3 as its second; the empty Then leaves the flag unchanged.
                                ' Any other frame sets the flag and gives -3.
                                If (Response23(0) = 48) And (Response23(1) = 3) Then
                                Else
                                    UseTheProcessor_now = True
                                End If

                                If zd.ZWData.CommandClass_Version > 1 Then
                                    ' From version 2, a fourth byte must also match the stored
                                    ' sensor type. With a stored type of 12, the reply 48,3,255,12
                                    ' is accepted and gives 255, while 48,3,255,6 is rejected.
                                    If Response23.Length < 4 OrElse (Response23(3) <> zd.ZWData.ccs_Type) Then UseTheProcessor_now = True
                                End If
                            End If

                            If UseTheProcessor_now Then
                                If (do_log And Priority) Then
                                    Util.LogWarning("No response before timeout to Get Sensor Binary Level for " & Util.DeviceName(zd.dvRef) & " (" & n.ToString & ")")
                                End If
                                Request_Node_Level_Real = -3
                            Else
                                ' The third byte is the sensor state, and Exit Try skips the
                                ' bookkeeping.
                                Request_Node_Level_Real = Response23(2)
                                Exit Try
                            End If

                        Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SENSOR_MULTILEVEL
                            ' The listening state is read again at this point. A node that no
                            ' longer listens gives -2 and skips the bookkeeping.
                            If (mvarAPI.IsListening(n)) Then

                                'in this command, HomeSeer checks the version of the command class before sending a get, so the scale/type is applied for all versions
                                Util.LogDebug("RNLR: Getting MULTILEVEL SENSOR status for " & Util.DeviceName(zd.dvRef) & " (Node " & n.ToString & ")")
                                Dim sensor_readings() As Byte
                                ' For class versions below 5, the Get frame carries type 0 and
                                ' scale 0. Version 5 and later ask for the device's stored type
                                ' and scale.
                                If zd.ZWData.CommandClass_Version < 5 Then
                                    sensor_readings = SENSOR_MULTILEVEL_SENSOR_MULTILEVEL_GET(n, Util.IIf(WaitForResponse, ZW_ConstantsEnums.eWaitOrNot.Wait, ZW_ConstantsEnums.eWaitOrNot.DoNotWait), zd.ZWData.CommandClass_Instance, SENSOR_MULTILEVEL_SENSOR_MULTILEVEL_GET_Frame(zd.ZWData.CommandClass_Version, 0, 0), Priority)
                                Else
                                    sensor_readings = SENSOR_MULTILEVEL_SENSOR_MULTILEVEL_GET(n, Util.IIf(WaitForResponse, ZW_ConstantsEnums.eWaitOrNot.Wait, ZW_ConstantsEnums.eWaitOrNot.DoNotWait), zd.ZWData.CommandClass_Instance, SENSOR_MULTILEVEL_SENSOR_MULTILEVEL_GET_Frame(zd.ZWData.CommandClass_Version, zd.ZWData.ccs_Type, zd.ZWData.ccs_Scale), Priority)
                                End If
                                If Not WaitForResponse Then
                                    Request_Node_Level_Real = -2
                                    Util.LogDebug("RNLR: Not waiting for response on " & Util.DeviceName(zd.dvRef) & " (Node " & n.ToString & ")")
                                    Exit Try
                                End If
                                Dim se1 As String = ""
                                ' Replies from devices matched by IsHSM100 are corrected in place
                                ' by Fix_Bad_3_dot_5_HSM100 before parsing.
                                If clsZwave.IsHSM100(zd) Then ZWave_Utils.Fix_Bad_3_dot_5_HSM100(sensor_readings)
                                ' The parser fills the reading, scale and type from the reply. A
                                ' False return gives -3.
                                If ZWave_Utils.Handle_Sensor_Multilevel_Report(sensor_readings, poll_level, sens_scale, se1, sens_type) Then
                                    ' On the first successful report, the returned scale is stored
                                    ' and ScaleSet is raised; then the device's value/status pairs
                                    ' are cleared and rebuilt by Devices_92_VSVG_Pairs. Both calls
                                    ' swallow exceptions, so the reading is still returned, and
                                    ' the flag keeps the rebuild from running again.
                                    If Not zd.ZWData.ScaleSet Then
                                        zd.ZWData.ccs_Scale = sens_scale
                                        zd.ZWData.ScaleSet = True
                                        Try
                                            hs.DeviceVSP_ClearAll(zd.dvRef, True)
                                        Catch exDevVSP_ClearAll As Exception
                                        End Try
                                        Try
                                            mvarAPI.gZWave.Devices_92_VSVG_Pairs(zd)
                                        Catch exDevVSPs As Exception
                                        End Try
                                    End If
                                    Request_Node_Level_Real = poll_level
                                    Exit Try
                                Else
                                    If (do_log And Priority) Then
                                        Util.LogWarning("No response before timeout to Get Sensor Multilevel Level for " & Util.DeviceName(zd.dvRef) & " (" & n.ToString & ")") 'for Sensor Multi devices, this is either a device which does not have an idle motion sensor (and turns it off after timeout), or no response
                                    End If
                                    Request_Node_Level_Real = -3
                                End If
                            Else
                                Request_Node_Level_Real = -2
                                Exit Try
                            End If

                        Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SWITCH_BINARY, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SWITCH_MULTILEVEL
                            Util.LogDebug("RNLR: Getting SWITCH MULTILEVEL status for " & Util.DeviceName(zd.dvRef) & " (Node " & n.ToString & ")")
                            Dim v23 As Byte() = Nothing
                            Dim Bad_Data As Boolean = False
                            ' The third argument is True for a binary switch and False for a
                            ' multilevel one. Both reply with the level in the third byte.
                            v23 = SWITCH_SWITCH_MULTILEVEL_BINARY_GET(n, Util.IIf(WaitForResponse, ZW_ConstantsEnums.eWaitOrNot.Wait, ZW_ConstantsEnums.eWaitOrNot.DoNotWait), Util.IIf(zd.ZWData.CommandClass = Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SWITCH_MULTILEVEL, False, True), zd.ZWData.CommandClass_Instance, Priority)
                            If Not WaitForResponse Then
                                Request_Node_Level_Real = -2
                                Util.LogDebug("RNLR: Not waiting for response on " & Util.DeviceName(zd.dvRef) & " (Node " & n.ToString & ")")
                                Exit Try
                            End If
                            ' Nothing or a frame under three bytes is bad data and gives -3
                            ' through the bookkeeping. Otherwise the third byte is returned, for
                            ' example 0 or 255, and Exit Try skips the bookkeeping.
                            If v23 Is Nothing Then
                                Bad_Data = True
                            Else
                                If v23.Length < 3 Then Bad_Data = True
                            End If
                            If Bad_Data Then
                                If (do_log And Priority) Then
                                    Util.LogWarning("No response before timeout to Get Switch Multilevel/Switch Binary Level for " & Util.DeviceName(zd.dvRef) & " (" & n.ToString & ")")
                                End If
                                Request_Node_Level_Real = -3
                            Else
                                Request_Node_Level_Real = v23(2)
                                Exit Try
                            End If

                        Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_METER
                            Dim Response50() As Byte = Nothing
                            Util.LogDebug("RNLR: Getting METER status for " & Util.DeviceName(zd.dvRef) & " (Node " & n.ToString & ")")
                            ' For this class, the stored type field holds the meter type. Only
                            ' electric, gas and water are polled; any other value logs a rescan
                            ' hint and leaves by Exit Select with -3, which counts as a failure.
                            Dim metertype As ZW_ConstantsEnums.METER_REPORT_METER_TYPE = CType(zd.ZWData.ccs_Type, ZW_ConstantsEnums.METER_REPORT_METER_TYPE)

                            Dim metertype_known As Boolean = True
                            Select Case metertype
                                Case ZW_ConstantsEnums.METER_REPORT_METER_TYPE.Meter_Type_Electric, ZW_ConstantsEnums.METER_REPORT_METER_TYPE.Meter_Type_Gas, ZW_ConstantsEnums.METER_REPORT_METER_TYPE.Meter_Type_Water
                                Case Else
                                    Util.LogWarning("Device " & Util.DeviceName(zd.dvRef) & " has no associated meter type for the meter command class - the node may need to be Rescanned by HomeSeer.")
                                    Util.LogDebug("Device " & Util.DeviceName(zd.dvRef) & " has no associated meter type for the meter command class - the node may need to be Rescanned by HomeSeer.")
                                    Request_Node_Level_Real = -3
                                    metertype_known = False
                            End Select
                            If Not metertype_known Then Exit Select

                            ' When the stored scale is -1 or less, nothing is sent and Response50
                            ' stays Nothing. When waiting, that is then treated as no reply.
                            If zd.ZWData.ccs_Scale > -1 Then Response50 = METER_METER_GET(n, Util.IIf(WaitForResponse, ZW_ConstantsEnums.eWaitOrNot.Wait, ZW_ConstantsEnums.eWaitOrNot.DoNotWait), METER_METER_GET_Frame(zd.ZWData.ccs_Scale, 0, 0), zd.ZWData.CommandClass_Instance, Priority)

                            If Not WaitForResponse Then
                                Request_Node_Level_Real = -2
                                Util.LogDebug("RNLR: Not waiting for response on " & Util.DeviceName(zd.dvRef) & " (Node " & n.ToString & ")")
                                Exit Try
                            End If

                            Dim Bad_Data As Boolean = False
                            If Response50 Is Nothing Then Bad_Data = True
                            ' A reply of four bytes or more gives 0 rather than a meter reading. A
                            ' shorter or missing reply gives -3.
                            If Response50 IsNot Nothing AndAlso Response50.Length < 4 Then Bad_Data = True

                            If Bad_Data Then
                                If (do_log And Priority) Then
                                    Util.LogWarning("No response before timeout to Get Meter for " & Util.DeviceName(zd.dvRef) & " (" & n.ToString & ")")
                                End If
                                Request_Node_Level_Real = -3
                            Else
                                Request_Node_Level_Real = 0
                                Exit Try
                            End If

                        ' These six thermostat classes share one listening check and one inner
                        ' Select on the same command class.
                        Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_FAN_MODE, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_FAN_STATE, _
                             Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_MODE, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_OPERATING_STATE, _
                             Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_SETBACK, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_SETPOINT
                            'boy howdy, these are all similar functions

                            If (mvarAPI.IsListening(n)) Then

                                ' Each thermostat sub-branch sends its own Get and reads the third
                                ' byte of the reply, masked or parsed for its class. Nothing, or a
                                ' frame of two bytes or fewer, gives -3.
                                Dim framedata() As Byte

                                Select Case zd.ZWData.CommandClass
                                    Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_FAN_MODE
                                        Util.LogDebug("RNLR: Getting THERMOSTAT FAN status for " & Util.DeviceName(zd.dvRef) & " (Node " & n.ToString & ")")
                                        ' Unlike the other thermostat Gets, this one takes the
                                        ' device object rather than the node ID.
                                        framedata = THERMOSTAT_THERMOSTAT_FAN_MODE_GET(zd, Util.IIf(WaitForResponse, ZW_ConstantsEnums.eWaitOrNot.Wait, ZW_ConstantsEnums.eWaitOrNot.DoNotWait), zd.ZWData.CommandClass_Instance, Priority)
                                        If Not WaitForResponse Then
                                            Request_Node_Level_Real = -2
                                            Util.LogDebug("RNLR: Not waiting for response on " & Util.DeviceName(zd.dvRef) & " (Node " & n.ToString & ")")
                                            Exit Try
                                        End If
                                        If Not (framedata Is Nothing) Then
                                            If framedata.Length > 2 Then
                                                ' Only the low four bits of the third byte are kept,
                                                ' so a byte of &H13 gives 3. Exit Try then skips the
                                                ' bookkeeping.
                                                Request_Node_Level_Real = framedata(2) And &HF%
                                                Exit Try
                                            Else
                                                If (do_log And Priority) Then
                                                    Util.LogWarning("No response before timeout to Get Thermostat Fan Mode for " & Util.DeviceName(zd.dvRef) & " (" & n.ToString & ")")
                                                End If
                                                Request_Node_Level_Real = -3
                                            End If
                                        Else
                                            If (do_log And Priority) Then
                                                Util.LogWarning("No response before timeout to Get Thermostat Fan Mode for " & Util.DeviceName(zd.dvRef) & " (" & n.ToString & ")")
                                            End If
                                            Request_Node_Level_Real = -3
                                        End If


                                    Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_FAN_STATE
                                        Util.LogDebug("RNLR: Getting THERMOSTAT FAN STATE for " & Util.DeviceName(zd.dvRef) & " (Node " & n.ToString & ")")
                                        framedata = THERMOSTAT_THERMOSTAT_FAN_STATE_GET(n, Util.IIf(WaitForResponse, ZW_ConstantsEnums.eWaitOrNot.Wait, ZW_ConstantsEnums.eWaitOrNot.DoNotWait), zd.ZWData.CommandClass_Instance, Priority)
                                        If Not WaitForResponse Then
                                            Request_Node_Level_Real = -2
                                            Util.LogDebug("RNLR: Not waiting for response on " & Util.DeviceName(zd.dvRef) & " (Node " & n.ToString & ")")
                                            Exit Try
                                        End If
                                        If Not (framedata Is Nothing) Then
                                            If framedata.Length > 2 Then
                                                ' The fan state keeps the low four bits too, so &H82
                                                ' gives 2.
                                                Request_Node_Level_Real = framedata(2) And &HF%
                                                Exit Try
                                            Else
                                                If (do_log And Priority) Then
                                                    Util.LogWarning("No response before timeout to Get Thermostat Fan State for " & Util.DeviceName(zd.dvRef) & " (" & n.ToString & ")")
                                                End If
                                                Request_Node_Level_Real = -3
                                            End If
                                        Else
                                            If (do_log And Priority) Then
                                                Util.LogWarning("No response before timeout to Get Thermostat Fan State for " & Util.DeviceName(zd.dvRef) & " (" & n.ToString & ")")
                                            End If
                                            Request_Node_Level_Real = -3
                                        End If

                                    Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_MODE
                                        Util.LogDebug("RNLR: Getting THERMOSTAT MODE for " & Util.DeviceName(zd.dvRef) & " (Node " & n.ToString & ")")
                                        framedata = THERMOSTAT_THERMOSTAT_MODE_GET(n, Util.IIf(WaitForResponse, ZW_ConstantsEnums.eWaitOrNot.Wait, ZW_ConstantsEnums.eWaitOrNot.DoNotWait), zd.ZWData.CommandClass_Instance, Priority)
                                        If Not WaitForResponse Then
                                            Request_Node_Level_Real = -2
                                            Util.LogDebug("RNLR: Not waiting for response on " & Util.DeviceName(zd.dvRef) & " (Node " & n.ToString & ")")
                                            Exit Try
                                        End If
                                        If Not (framedata Is Nothing) Then
                                            If framedata.Length > 2 Then
                                                ' The mode keeps five bits: &H25 (37) masks to 5,
                                                ' and &H3F to 31.
                                                Request_Node_Level_Real = framedata(2) And &H1F%
                                                Exit Try
                                            Else
                                                If (do_log And Priority) Then
                                                    Util.LogWarning("No response before timeout to Get Thermostat Mode for " & Util.DeviceName(zd.dvRef) & " (" & n.ToString & ")")
                                                End If
                                                Request_Node_Level_Real = -3
                                            End If
                                        Else
                                            If (do_log And Priority) Then
                                                Util.LogWarning("No response before timeout to Get Thermostat Mode for " & Util.DeviceName(zd.dvRef) & " (" & n.ToString & ")")
                                            End If
                                            Request_Node_Level_Real = -3
                                        End If


                                    Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_OPERATING_STATE
                                        Util.LogDebug("RNLR: Getting THERMOSTAT OPERATING STATE for " & Util.DeviceName(zd.dvRef) & " (Node " & n.ToString & ")")
                                        framedata = THERMOSTAT_THERMOSTAT_OPERATING_STATE_GET(n, Util.IIf(WaitForResponse, ZW_ConstantsEnums.eWaitOrNot.Wait, ZW_ConstantsEnums.eWaitOrNot.DoNotWait), zd.ZWData.CommandClass_Instance, Priority)
                                        If Not WaitForResponse Then
                                            Request_Node_Level_Real = -2
                                            Util.LogDebug("RNLR: Not waiting for response on " & Util.DeviceName(zd.dvRef) & " (Node " & n.ToString & ")")
                                            Exit Try
                                        End If
                                        If Not (framedata Is Nothing) Then
                                            If framedata.Length > 2 Then
                                                ' The operating state keeps the low four bits, as
                                                ' the fan branches do.
                                                Request_Node_Level_Real = framedata(2) And &HF%
                                                Exit Try
                                            Else
                                                If (do_log And Priority) Then
                                                    Util.LogWarning("No response before timeout to Get Thermostat Operating State for " & Util.DeviceName(zd.dvRef) & " (" & n.ToString & ")")
                                                End If
                                                Request_Node_Level_Real = -3
                                            End If
                                        Else
                                            If (do_log And Priority) Then
                                                Util.LogWarning("No response before timeout to Get Thermostat Operating State for " & Util.DeviceName(zd.dvRef) & " (" & n.ToString & ")")
                                            End If
                                            Request_Node_Level_Real = -3
                                        End If


                                    Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_SETBACK
                                        Util.LogDebug("RNLR: Getting THERMOSTAT SETBACK for " & Util.DeviceName(zd.dvRef) & " (Node " & n.ToString & ")")
                                        framedata = THERMOSTAT_THERMOSTAT_SETBACK_GET(n, Util.IIf(WaitForResponse, ZW_ConstantsEnums.eWaitOrNot.Wait, ZW_ConstantsEnums.eWaitOrNot.DoNotWait), zd.ZWData.CommandClass_Instance, Priority)
                                        If Not WaitForResponse Then
                                            Request_Node_Level_Real = -2
                                            Util.LogDebug("RNLR: Not waiting for response on " & Util.DeviceName(zd.dvRef) & " (Node " & n.ToString & ")")
                                            Exit Try
                                        End If
                                        If Not (framedata Is Nothing) Then
                                            If framedata.Length > 2 Then
                                                ' Frames longer than two bytes are parsed, and the
                                                ' setback type and state are packed as type * 1000 +
                                                ' state. A type value of 1 with a state value of 2
                                                ' gives 1002. A parse failure gives -3.
                                                If ZWave_Utils.Handle_Thermostat_Setback_Report(framedata, n, setback_type, Setback_state, temp) Then
                                                    Request_Node_Level_Real = Convert.ToInt32(setback_type) * 1000 + Convert.ToInt32(Setback_state)
                                                    Exit Try
                                                Else
                                                    If (do_log And Priority) Then
                                                        Util.LogWarning("No response before timeout to Get Thermostat Mode for " & Util.DeviceName(zd.dvRef) & " (" & n.ToString & ")")
                                                    End If
                                                    Request_Node_Level_Real = -3
                                                End If
                                            Else
                                                If (do_log And Priority) Then
                                                    Util.LogWarning("No response before timeout to Get Thermostat Mode for " & Util.DeviceName(zd.dvRef) & " (" & n.ToString & ")")
                                                End If
                                                Request_Node_Level_Real = -3
                                            End If
                                        Else
                                            If (do_log And Priority) Then
                                                Util.LogWarning("No response before timeout to Get Thermostat Mode for " & Util.DeviceName(zd.dvRef) & " (" & n.ToString & ")")
                                            End If
                                            Request_Node_Level_Real = -3
                                        End If

                                    Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_SETPOINT
                                        Util.LogDebug("RNLR: Getting THERMOSTAT SETPOINT for " & Util.DeviceName(zd.dvRef) & " (Node " & n.ToString & ")")
                                        ' The outgoing Get frame names the setpoint type stored on
                                        ' the device, so only that setpoint is requested.
                                        localframe = THERMOSTAT_THERMOSTAT_SETPOINT_GET_Frame(zd.ZWData.ccs_Type)
                                        framedata = THERMOSTAT_THERMOSTAT_SETPOINT_GET(n, localframe, Util.IIf(WaitForResponse, ZW_ConstantsEnums.eWaitOrNot.Wait, ZW_ConstantsEnums.eWaitOrNot.DoNotWait), zd.ZWData.CommandClass_Instance, Priority)
                                        If Not WaitForResponse Then
                                            Request_Node_Level_Real = -2
                                            Util.LogDebug("RNLR: Not waiting for response on " & Util.DeviceName(zd.dvRef) & " (Node " & n.ToString & ")")
                                            Exit Try
                                        End If

                                        If Not (framedata Is Nothing) Then
                                            ' A setpoint reply needs more than four bytes before
                                            ' it is parsed. The parser fills poll_level, prec and
                                            ' setpoint_type, and poll_level is returned as is.
                                            If framedata.Length > 4 Then
                                                Dim se1 As String = ""
                                                If ZWave_Utils.Handle_Thermostat_Setpoint_Report(framedata, poll_level, prec, se1, setpoint_type) Then
                                                    Request_Node_Level_Real = poll_level
                                                    Exit Try
                                                Else
                                                    If (do_log And Priority) Then
                                                        Util.LogWarning("No response before timeout to Get Thermostat Operating State for " & Util.DeviceName(zd.dvRef) & " (" & n.ToString & ")")
                                                    End If
                                                    Request_Node_Level_Real = -3
                                                End If
                                            Else
                                                If (do_log And Priority) Then
                                                    Util.LogWarning("No response before timeout to Get Thermostat Operating State for " & Util.DeviceName(zd.dvRef) & " (" & n.ToString & ")")
                                                End If
                                                Request_Node_Level_Real = -3
                                            End If
                                        Else
                                            If (do_log And Priority) Then
                                                Util.LogWarning("No response before timeout to Get Thermostat Operating State for " & Util.DeviceName(zd.dvRef) & " (" & n.ToString & ")")
                                            End If
                                            Request_Node_Level_Real = -3
                                        End If
                                End Select
                            Else
                                ' A node found not listening at this point gives -2, and Exit Try
                                ' skips the bookkeeping.
                                Request_Node_Level_Real = -2
                                Exit Try
                            End If

                        Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_METER_PULSE

                            Dim cframedata() As Byte = Nothing
                            ' The reply is parsed whether or not a response was awaited. A False
                            ' from Handle_Meter_Pulse logs a warning even with logging off and
                            ' gives -3. After that, a negative count gives -3 when waiting, or -2
                            ' with Exit Try when not; otherwise the count is returned.
                            cframedata = METER_PULSE_METER_PULSE_GET(zd, Util.IIf(WaitForResponse, ZW_ConstantsEnums.eWaitOrNot.Wait, ZW_ConstantsEnums.eWaitOrNot.DoNotWait), Priority)
                            If Not Handle_Meter_Pulse(cframedata, poll_level) Then
                                'malformed response
                                Util.LogWarning("Failed on Get Meter Pulse for " & Util.DeviceName(zd.dvRef) & " (" & n.ToString & ")")
                                Request_Node_Level_Real = -3
                            Else
                                If poll_level < 0 Then
                                    If WaitForResponse Then
                                        If (do_log And Priority) Then
                                            Util.LogWarning("No response before timeout to Get Meter Pulse for " & Util.DeviceName(zd.dvRef) & " (" & n.ToString & ")")
                                        End If
                                        Request_Node_Level_Real = -3
                                    Else
                                        Request_Node_Level_Real = -2
                                        Exit Try
                                    End If
                                Else
                                    Request_Node_Level_Real = poll_level
                                End If
                            End If

                        Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_ALARM
                            ' For manufacturer ID 59, the decoded product code decides the action.
                            ' The codes cKPD and cKPL trigger four version 1 notification Gets for
                            ' the types marked beside them. Their results are not read, and the
                            ' level is 0 in either case.
                            If zd.ZWRoot.Manufacturer_ID = 59 Then
                                Dim hp As String = ""
                                hp = mvarAPI.gZWave.Schlage_Decode(zd, ZW_ConstantsEnums.Schlage_Decode_Enum.Product)
                                If Not String.IsNullOrEmpty(hp) Then
                                    If hp.Trim = "cKPD" Or hp.Trim = "cKPL" Then
                                        NOTIFICATION_NOTIFICATION_GET_V1_Boolean(zd, 144, Priority) 'Buttons
                                        NOTIFICATION_NOTIFICATION_GET_V1_Boolean(zd, 48, Priority) 'Tripped/Barometer
                                        NOTIFICATION_NOTIFICATION_GET_V1_Boolean(zd, 96, Priority) 'Security
                                        NOTIFICATION_NOTIFICATION_GET_V1_Boolean(zd, 112, Priority) 'Access Control
                                    End If
                                End If
                                Request_Node_Level_Real = 0
                                Exit Try
                            End If
                            ' Other devices need class version 2 or later. Below that the result
                            ' is -4, and Exit Try skips the bookkeeping.
                            If zd.ZWData.CommandClass_Version < 2 Then Request_Node_Level_Real = -4 : Exit Try
                            ' With a stored type above 0, a version 2 Get is sent with that type
                            ' in both type arguments and 0 is returned. With no stored type, -4
                            ' falls through to the bookkeeping and counts as a failure.
                            If zd.ZWData.ccs_Type > 0 Then
                                NOTIFICATION_NOTIFICATION_GET_V2_Boolean(zd, zd.ZWData.ccs_Type, zd.ZWData.ccs_Type, Priority)
                                Request_Node_Level_Real = 0
                                Exit Try
                            End If
                            Request_Node_Level_Real = -4 'nothing

                        ' Command classes without a Case are not polled: the result is -2 and the
                        ' bookkeeping is skipped.
                        Case Else
                            Request_Node_Level_Real = -2
                            Exit Try
                    End Select
                End If


                ' Shared bookkeeping for results that leave the Select without Exit Try. A value
                ' of zero or more clears the consecutive failure count; a negative value,
                ' including -2 and -4, adds one.
                If Request_Node_Level_Real >= 0 Then
                    zd.ZWData.Poll_Failures = 0
                Else
                    zd.ZWData.Poll_Failures += 1
                    ' When the count reaches the network's limit, a level refresh is queued
                    ' through Set_New_Level_Enqueue with no frame, and the count restarts at 0.
                    ' With a limit of 3, three failures in a row trigger it; with the default of
                    ' 0, the first failure does.
                    If zd.ZWData.Poll_Failures >= max_poll_failures Then
                        Util.LogWarning("No response from device when getting level: " & Util.DeviceName(zd.dvRef) & ", Node: " & n.ToString)
                        Util.LogDebug("SET_NEW_LEVEL is called from REQUEST_NODE_LEVEL_REAL for device " & Util.DeviceName(zd.dvRef) & ", Instance=" & zd.ZWData.CommandClass_Instance.ToString)
                        mvarAPI.gZWave.Set_New_Level_Enqueue(zd, zd.ZWData.CommandClass, Nothing, zd.ZWData.CommandClass_Instance)
                        zd.ZWData.Poll_Failures = 0
                    End If
                End If
                ' Timing and its debug line are reached only along the same path as the
                ' bookkeeping.
                Duration = DateTime.Now.Subtract(start) 'check our elapsed time
                Util.LogDebug("GetNodeLevel for node " & n.ToString & " (" & Util.DeviceName(zd.dvRef) & ") took " & Duration.TotalMilliseconds.ToString & "ms. ")
            Catch ex As Threading.ThreadAbortException
            Catch ex As Exception
                ' A thread abort is caught by the clause above without logging. Other exceptions
                ' are logged with Util.Erl and the full exception text, and the function returns
                ' the result last assigned, or -4 if none was.
                If zd IsNot Nothing Then
                    Util.LogWarning("Polling Z-Wave device " & Util.DeviceName(zd.dvRef) & " (Node " & n.ToString & "): " & ex.Message & " at " & Util.Erl.ToString & " of " & ex.ToString)
                Else
                    Util.LogWarning("Polling Z-Wave device: " & ex.Message & " at  of " & ex.ToString)
                End If
            End Try
        End If
        ' This exit debug line is written on every path that passes the guards at the top,
        ' including the non-listening case.
        If zd IsNot Nothing Then
            Util.LogDebug("EXITING RNLR for " & Util.DeviceName(zd.dvRef) & ", Node " & n.ToString)
        Else
            Util.LogDebug("EXITING RNLR for (Unknown Device), Node " & n.ToString)
        End If
    End Function


End Class

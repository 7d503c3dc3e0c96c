' Sends raw Z-Wave frames to a node and turns incoming command-class frames into device value
' updates. The two Send_To_NodeList_Sub overloads get the node's interface from DM.GetNodeIF, send
' the frame synchronously with the route-and-ack transmit option, and then either log the failure
' and mark the device invalid, or reload its poll counter and store the success value.
' Set_New_Level_Enqueue packs a device, class, frame and instance into a SetLevelData and hands it
' to Set_New_Level_Real. That method filters the class, repairs the endpoint number for one sensor
' type, and resolves both the parent and the device that really owns the class and instance. It
' then routes on command class and command byte to a per-class Set_New_Level_Real_CC_ handler. The
' APPLICATION_STATUS handler turns busy and rejected replies into numeric status values and resets
' polling through ResetPoll.
Option Strict Off
Option Explicit On

Imports Zensys.ZWave
Imports Zensys.ZWave.Devices
Imports Zensys.ZWave.Devices.Enums
Imports System.Threading
Imports ZWaveLib

Partial Friend Class clsZwave

#Region "SEND_TO_NODEL_LIST_SUB"
    ''' <summary>
    ''' Sends Frame to the single node iNode with no endpoint and reports the outcome through bRes
    ''' and bResException; on failure or success it also updates the device held in ZW.zd when that
    ''' is set. Frame must hold at least two bytes, because Frame(0) and Frame(1) are read below
    ''' without a length check.
    ''' </summary>
    Private Sub Send_To_NodeList_Sub(ByRef iNode As Byte, ByRef Frame() As Byte, ByRef bRes As Boolean, ByRef iRes As Integer, ByRef ZW As ZWExecSet, ByRef bResException As Boolean)
        Dim Security As ZWSecureTrans = ZWSecureTrans.Undefined    ' it is synchronous, so not specified, but thus cannot send a secure command
        Dim cZ As ZWaveAPI                  ' the API to use
        Dim addResultFrame() As Byte

        ' An invalid node leaves at once, before bRes is assigned, so the caller's bRes and
        ' bResException keep whatever values they had on entry.
        If (ValidNode(iNode) = False) Then
            Exit Sub
        End If
        If (gDebugLog = True) Then
            Call LogDebug("Sending frame to node " & iNode.ToString & ", frame=" & ZWaveAPI.Debug_Frame(Frame))
        End If
        cZ = Nothing
        addResultFrame = Nothing
        ' bRes starts True and each later check can only clear it, so a single False from the
        ' lookup or the interface test skips every step after it.
        bRes = True
        cZ = DM.GetNodeIF(iNode, MyNetwork.HomeID)
        ' When no interface is found, bRes stays False, and both the security call and the gZWave
        ' test below are skipped, so cZ is never dereferenced while Nothing.
        If (cZ Is Nothing) Then
            bRes = False
        End If
        Security = ZWSecureTrans.Undefined

        If (cZ Is Nothing = False) Then
            ' Frame(1) is passed as the command and Frame(0) as the class, the byte order the
            ' dispatcher also expects (class first, command second); the same Security variable
            ' then goes into MASTER_Send_Data.
            cZ.MASTER_Send_Data_Set_Security(iNode, Frame(1), Frame(0), Security)
        End If

        If (bRes = True) Then
            If (cZ.gZWave Is Nothing) Then          ' NOTE:  nobody resets this to False .. except that I changed the MASTER_Add_Data to effect this
                bRes = False
            End If
            If (bRes = True) Then                                               ' send to node
                ' The second argument of -1 sends to the node itself rather than to an endpoint;
                ' the overload taking a ScenePair passes SP.Instance in this position.
                bRes = cZ.MASTER_Send_Data(iNode, -1, Frame, False, 0, Nothing, addResultFrame, False, Security, ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False)
            End If
        End If
        ' Failure handling depends on ZW.zd. With a device, Do_Update selects error-level logging
        ' and also marks the device invalid. Without one, only the node number is logged and
        ' bResException is raised.
        If (bRes = False) Then
            If (ZW.zd Is Nothing = False) Then
                If (ZW.Do_Update) Then
                    Call LogError("Failed sending Z-Wave command to device: " & DeviceName(ZW.zd))
                Else
                    Call LogDebug("Error, failed sending Z-Wave command to device: " & DeviceName(ZW.zd))
                End If
                If (ZW.Do_Update) Then
                    If gDebugLog Then
                        Call LogDebugExec("Device being set to INVALID due to failure in Send_To_Nodelist_Sub: " & DeviceName(ZW.zd))
                    End If
                    ' This runs only when Do_Update is set, so a failed send with Do_Update False
                    ' logs at debug level and leaves the device value unchanged.
                    SetDeviceInvalidValue(ZW.zd.dvRef)
                End If
            Else
                ' bResException is set only on this path, when there is no device; a failure for a
                ' known device never sets it.
                bResException = True
                If (ZW.Do_Update) Then
                    Call LogError("Failed sending Z-Wave command to node: " & ZW.Node.ToString)
                Else
                    Call LogDebug("Error, failed sending Z-Wave command to node: " & ZW.Node.ToString)
                End If
            End If
        Else            ' it was successful - set counter
            If (ZW.zd Is Nothing = False) Then
                ' The poll counter is reloaded only when PollChanges_GetCurrent returns a positive
                ' value; zero or less leaves PollCounter as it was.
                If (PollChanges_GetCurrent(ZW.zd.ZWData.PollChanges, ZW.zd.ZWData.PollRate) > 0) Then
                    ZW.zd.ZWData.PollCounter = PollChanges_GetCurrent(ZW.zd.ZWData.PollChanges, ZW.zd.ZWData.PollRate)
                End If
                ' On success the device takes ZW.SetValueSuccess as both its numeric value and its
                ' string, so the UI shows the commanded value without waiting for a report.
                UpdateValueMarkChange(ZW.zd, ZW.SetValueSuccess, ZW.SetValueSuccess.ToString, "", "", False)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Same send-and-report flow as the node overload, but the target comes from SP. An invalid
    ''' SP.Node falls back to SP.zd.Node_ID, and the send carries SP.Instance as the endpoint.
    ''' Because SP is ByRef, the repaired node number is written back to the caller's ScenePair.
    ''' </summary>
    Private Sub Send_To_NodeList_Sub(ByRef Frame() As Byte, ByRef bRes As Boolean, ByRef iRes As Integer, ByRef SP As ScenePair, ByRef bResException As Boolean)
        Dim Security As ZWSecureTrans = ZWSecureTrans.Undefined    ' it is synchronous, so not specified, but thus cannot send a secure command
        Dim cZ As ZWaveAPI      ' the API to use
        Dim addResultFrame() As Byte

        ' If neither SP.Node nor SP.zd.Node_ID is valid, control jumps to done, leaving bRes and
        ' bResException untouched exactly as the other overload does for a bad node.
        If (ValidNode(SP.Node) = False) Then
            If (SP.zd Is Nothing = False) Then
                If (ValidNode(SP.zd.Node_ID)) Then
                    ' Overwriting SP.Node here means every later log line and the send itself use
                    ' the device's node number.
                    SP.Node = SP.zd.Node_ID
                Else
                    GoTo done
                End If
            Else
                GoTo done
            End If
        End If
        If (gDebugLog = True) Then
            Call LogDebug("Sending frame to node " & SP.Node.ToString & ", frame=" & ZWaveAPI.Debug_Frame(Frame))
        End If
        cZ = Nothing
        addResultFrame = Nothing
        bRes = True
        ' The lookup uses the possibly repaired SP.Node, so a ScenePair that arrived with a bad
        ' node but a valid device still reaches the device's node.
        cZ = DM.GetNodeIF(SP.Node, MyNetwork.HomeID)
        If (cZ Is Nothing) Then
            bRes = False
        End If
        Security = ZWSecureTrans.Undefined

        If (cZ Is Nothing = False) Then
            cZ.MASTER_Send_Data_Set_Security(SP.Node, Frame(1), Frame(0), Security)
        End If

        If (bRes = True) Then
            If (cZ.gZWave Is Nothing) Then          ' NOTE:  nobody resets this to False .. except that I changed the MASTER_Add_Data to effect this
                bRes = False
            End If
            If (bRes = True) Then                                               ' send to node
                ' Unlike the node overload, the endpoint here is SP.Instance, so a multi-instance
                ' device receives the frame on the endpoint named in the pair.
                bRes = cZ.MASTER_Send_Data(SP.Node, SP.Instance, Frame, False, 0, Nothing, addResultFrame, False, Security, ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False)
            End If
        End If
        If (bRes = False) Then
            If (SP.zd Is Nothing = False) Then
                If (SP.Do_Update) Then
                    Call LogError("Failed sending Z-Wave command to device: " & DeviceName(SP.zd))
                Else
                    Call LogDebug("Error, failed sending Z-Wave command to device: " & DeviceName(SP.zd))
                End If
                If (SP.Do_Update) Then
                    If gDebugLog Then
                        Call LogDebugExec("Device being set to INVALID due to failure in Send_To_NodeList_Sub_2: " & DeviceName(SP.zd))
                    End If
                    ' As in the node overload, invalidation happens only when SP.Do_Update is set.
                    SetDeviceInvalidValue(SP.zd.dvRef)
                End If
            Else
                bResException = True
                If (SP.Do_Update) Then
                    Call LogError("Failed sending Z-Wave command to node: " & SP.Node.ToString)
                Else
                    Call LogDebug("Error, failed sending Z-Wave command to node: " & SP.Node.ToString)
                End If
            End If
        Else            ' it was successful - set counter
            If (SP.zd Is Nothing = False) Then
                If (PollChanges_GetCurrent(SP.zd.ZWData.PollChanges, SP.zd.ZWData.PollRate) > 0) Then
                    SP.zd.ZWData.PollCounter = PollChanges_GetCurrent(SP.zd.ZWData.PollChanges, SP.zd.ZWData.PollRate)
                End If
                ' The success path stores SP.SetValueIfSuccess, the ScenePair counterpart of
                ' ZW.SetValueSuccess in the node overload.
                UpdateValueMarkChange(SP.zd, SP.SetValueIfSuccess, SP.SetValueIfSuccess.ToString, "", "", False)
            End If
        End If
' The single exit label for the two early jumps above; all other paths reach it by falling
' through.
done:
    End Sub

#End Region

#Region "SET_NEW_LEVEL_REAL"
    ''' <summary>
    ''' Builds a fresh SetLevelData from the arguments and processes it at once on the calling
    ''' thread through Set_New_Level_Real; nothing is queued here. The default Instance of -1 means
    ''' no endpoint was given, which sends Set_New_Level_Real down its class-count branch instead of
    ''' its exact-instance branch.
    ''' </summary>
    Friend Sub Set_New_Level_Enqueue(ByRef dv As clsZWaveDevice, ByVal ccType As Zensys.ZWave.CommandClasses.Types, ByVal Frame() As Byte, Optional ByVal Instance As Integer = -1)
        Dim SLD As SetLevelData

        SLD = New SetLevelData
        SLD.zd = dv
        SLD.Frame = Frame
        SLD.ccType = ccType
        SLD.Instance = Instance

        Call Set_New_Level_Real(SLD)
    End Sub

    ''' <summary>
    ''' Routes one received frame to the device that should show it. It checks the class, repairs
    ''' the endpoint, and works out the parent and child device. It then picks a per-class handler
    ''' from the class and the command byte in Frame(1). Every early exit funnels to
    ''' exit_set_new_level, and a null SLD.zd skips all work.
    ''' </summary>
    Private Sub Set_New_Level_Real(ByVal SLD As SetLevelData)
        Dim sDeviceName As String
        Dim sErrorMessage As String
        Dim dvParent As clsZWaveDevice
        Dim dvChild As clsZWaveDevice
        Dim bInverseFind As Boolean
        Dim lTargetNode As Byte
        ' Holds the Byte default of 0 and is passed only to the irrigation handler.
        Dim bVerifyJustReceived As Byte

        If (gDebugLog = True) Then
            Call LogDebugSNL("                    Set_New_Level_Real:  STARTING")
        End If
        If (SLD Is Nothing) Then                        ' Program Error - null passed here
            GoTo exit_set_new_level
        End If
        If (SLD.zd Is Nothing = False) Then
            sDeviceName = DeviceName(SLD.zd)
            If ((gDebugLog = True) Or (gDeviceDebug = True)) Then
                Call LogDebugSNL("Set_New_Level_Real: Initial device is " & sDeviceName)
            End If
            Select Case SLD.ccType
                ' These three classes skip the Valid_Device_Command_Class test.
                ' CONTROLLER_REPLICATION has no case in the dispatch below, so it still ends at
                ' unhandled_signal.
                Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_CONTROLLER_REPLICATION, _
                     Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SCENE_CONTROLLER_CONF, _
                     Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_BASIC
                                ' allowed to pass though
                Case Else
                    If (Valid_Device_Command_Class(SLD.ccType) = False) Then
                        If ((gDebugLog = True) Or (gDeviceDebug = True)) Then
                            Call LogDebugSNL("Set_New_Level_Real was called for " & DeviceName(SLD.zd) & " and its Command Class of " & SLD.ccType.ToString & " which cannot be processed here - exiting.")
                        End If
                        GoTo exit_set_new_level
                    End If
            End Select
            If (SLD.Frame Is Nothing = False) Then
                ' The length test guards the read of Frame(2). Frame(1) = 5 is the sensor
                ' multilevel report this fix targets, and the instance that arrived with the frame
                ' is ignored for these sensor types.
                If ((IsHomeManageablesTempHumidity(SLD.zd)) AndAlso (SLD.ccType = CommandClasses.Types.COMMAND_CLASS_SENSOR_MULTILEVEL) AndAlso (SLD.Frame.Length > 2) AndAlso (SLD.Frame(1) = 5)) Then     ' sensor multilevel report
                    If (SLD.Frame(2) = 1) Or (SLD.Frame(2) = 5) Then    ' type 1 or type 5
                        If (gDebugLog = True) Then
                            Call LogDebugSNL("In Set_New_Level_Real, SENSOR_MULTILEVEL for " & DeviceName(SLD.zd) & " received, it is type 1 or 5 so HomeSeer is fixing up the Instance number for this HomeManageables incorrectly engineered piece of hardware.")
                        End If
                        ' Example: a report with Frame(2) = 5 arriving as instance 1 is rewritten
                        ' to instance 2, so it later matches the second endpoint's child device;
                        ' any other sensor type keeps its instance.
                        If (SLD.Frame(2) = 1) Then      ' type 1 goes with instance 1
                            SLD.Instance = 1
                        End If
                        If (SLD.Frame(2) = 5) Then      ' type 5 goes with instance 2
                            SLD.Instance = 2
                        End If
                    End If
                End If
            End If
            sErrorMessage = "Set_New_Level_Real called for "
            ' The Try only protects building the debug text, so a failure in DeviceName here
            ' cannot stop the processing below.
            Try
                If ((gDebugLog = True) Or (gDeviceDebug = True)) Then
                    sErrorMessage = sErrorMessage & DeviceName(SLD.zd)
                    sErrorMessage = sErrorMessage & ", Type=" & SLD.ccType.ToString
                    sErrorMessage = sErrorMessage & ", EndPoint=" & SLD.Instance.ToString
                    Call LogDebugSNL(sErrorMessage)
                End If
            Catch ex As Exception
            End Try
            dvParent = Nothing
            dvChild = Nothing
            ' Only devices flagged CHILD look for a parent; a failing GetParent is treated the
            ' same as having no parent.
            If SLD.zd.CHILD Then
                Try
                    dvParent = SLD.zd.GetParent
                Catch ex As Exception
                    dvParent = Nothing
                End Try
            End If
            If (dvParent Is Nothing = False) Then       ' yes, it's a three-level device - back up to the parent
                If (IsCooperSceneController(dvParent)) Then     ' this controller is "special"
                    If (SLD.ccType = CommandClasses.Types.COMMAND_CLASS_APPLICATION_STATUS) Then
                        If (gDebugLog = True) Then
                            Call LogDebugSNL("Received APPLICATION_STATUS for Cooper Controller - Exiting Set_New_Level_Real")
                        End If
                        ' For a parent that passes the special scene-controller test,
                        ' APPLICATION_STATUS frames are dropped before any child device is
                        ' resolved or changed.
                        GoTo exit_set_new_level                ' the Cooper devices sort of ignore this, we do not wish to change the status of devices under command of the power strip
                    End If
                End If
            End If

            ' bInverseFind decides whether SLD.zd is kept as the target or a different device is
            ' searched for by node, class and instance.
            bInverseFind = False                        ' for this scheme, the parent is the first level of the device and its Command Classes etc. are shared
            If (SLD.Instance > 0) Then                  ' starts with 1, not 0
                ' Example: Instance = 2 with SLD.zd holding ccType at CommandClass_Instance 1
                ' fails the second test, so the device for instance 2 is searched for; the exact
                ' match on both keeps SLD.zd.
                If (SLD.zd.ZWData.CommandClass = SLD.ccType) And (SLD.Instance = SLD.zd.ZWData.CommandClass_Instance) Then
                    ' no, this is dealing with the correct device - this is a Command Class that the device has and the proper unit
                Else
                    bInverseFind = True
                End If
            Else            ' with a negative Instance, we find HOW MANY of that particular Command Class is supported,
                ' and then add that to the SLD.zd.ZWData.CommandClass_Instance value to see if it is in range
                ' so, if Zone 1 has a COMMAND_CLASS_SECURITY (Notification), and there are 0 standard siren like devices
                ' then that is OK, we found the "right" one already
                ' but if there is NO COMMAND_SECURITY_XX (Notification) on Zone 1, then it CAN be moved to be under Zone 1 (first instance) and
                ' have these functions there .. BUT now the original device for notification under Zone 1 has moved one "away" .. We took one
                ' "extra" from it, so we start looking for that one at Zone 2.  The number for the devices auto-moving down to replace it is limited
                ' by the control of [COMMAND_CLASS_SECURITY_DEVICE_COUNT]
                If (SLD.zd.ZWData.CommandClass = SLD.ccType) Then       ' it has THIS command class - do we have the right instance?
                    ' yes - just fine and dandy, though I do not really get how we would get here (except for Security2 devices)
                Else
                    ' Instance 0 lands in this branch too, because only values above 0 take the
                    ' exact-instance path.
                    If (SLD.ccType = Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_BASIC) Then
                        ' BASIC CC is a special case - it is always named as a sub-device but it is NOT in the object to set itself, so this is not an error
                    Else
                        bInverseFind = True                         ' this device is missing the Command Class, so it must have it one off while the device has one too few
                        ' this code gets executed for SIRENs - they report one less SECURITY CC than their devices
                    End If
                End If
            End If

            ' The search always runs against the parent's node when there is a parent, otherwise
            ' against SLD.zd's own node.
            If (dvParent Is Nothing = False) Then
                lTargetNode = dvParent.Node_ID
            Else
                If (SLD.zd Is Nothing = False) Then lTargetNode = SLD.zd.Node_ID
            End If
            ' These two log lines are not wrapped in a gDebugLog test, unlike most logging here.
            If (InvalidNode(lTargetNode)) Then             ' this is terribly wrong
                Call LogDebugSNL("In Set Level for device " & DeviceName(SLD.zd) & " which does not match command type " & _
                                 CleanZWCommandClass(SLD.ccType) & ", and its parent device could not be located - please try optimizing and rescanning the root device to resolve this problem.")
                Call LogDebugSNL("------------------------- SET_NEW_LEVEL (EARLY EXIT) ----------------------------")
                GoTo exit_set_new_level
            End If
            If (bInverseFind = True) Then
                Try
                    ' A lookup that throws is treated the same as one that finds nothing.
                    dvChild = Find_Associated_Device_by_ccType(lTargetNode, SLD.ccType, SLD.Instance)
                Catch ex As Exception
                    dvChild = Nothing
                End Try
                ' A missing device ends processing quietly, logging only under the debug flags; no
                ' device is marked invalid.
                If (dvChild Is Nothing) Then    ' if this happens here then forget this signal - we have "moved" the correct device to a lower instance number and will get to it later
                    ' while processing the ApplicationStatus event - this occurs when a siren has too few SECURITY Command Classes and the top level device has an "extra"
                    If ((gDebugLog = True) Or (gDeviceDebug = True)) Then
                        Call LogDebugSNL("In Set Level for device " & DeviceName(SLD.zd) & " which does not match command type " & _
                                         CleanZWCommandClass(SLD.ccType) & ", and its actual device could not be located - please try optimizing and rescanning the root device to resolve this problem.")
                        Call LogDebugSNL("------------------------- SET_NEW_LEVEL (EARLY EXIT) ----------------------------")
                    End If
                    GoTo exit_set_new_level
                End If
            Else
                ' With no search needed, the child is the device the caller passed in, so dvChild
                ' is never Nothing past this point.
                dvChild = SLD.zd        ' yes, this is the instance of the child device for this class and unit
            End If
            If ((gDebugLog = True) Or (gDeviceDebug = True)) Then
                Call LogDebugSNL("Set_New_Level, Parent: " & IIf(dvParent Is Nothing, "(Nothing)", DeviceName(dvParent)) & _
                     ", Child:" & IIf(dvChild Is Nothing, "(Nothing)", DeviceName(dvChild.dvRef)))
            End If
            Try
                If (SLD Is Nothing = True) Then
                    GoTo unhandled_signal
                End If
                If (SLD.Frame Is Nothing = True) Then
                    GoTo unhandled_signal
                End If
                ' The dispatch reads Frame(1) in every case, so frames shorter than two bytes are
                ' routed to unhandled_signal first.
                If (SLD.Frame.Length < 2) Then
                    GoTo unhandled_signal
                End If

                ' Both calls run before dispatch, and dvParent may still be Nothing here.
                Call CheckPairs(dvChild)
                Call CheckPairs(dvParent)

                ' Each class passes only the command bytes listed in its case; any other byte, or
                ' a class with no case, jumps to unhandled_signal. Irrigation, application status
                ' and the two scene classes accept every command byte and leave the choice to
                ' their handlers.
                Select Case SLD.ccType
                    Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_IRRIGATION
                        Call Set_New_Level_Real_CC_IRRIGATION(SLD, dvChild, dvParent, bVerifyJustReceived)
                    Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_APPLICATION_STATUS
                        Call Set_New_Level_Real_CC_APPLICATION_STATUS(SLD, dvChild, dvParent)
                    Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_BARRIER_OPERATOR
                        ' Only this case also checks Frame(0) against the class number, so a
                        ' barrier frame is handled only when its first byte names the class and
                        ' its command byte is 3.
                        If (SLD.Frame(0) = Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_BARRIER_OPERATOR) And (SLD.Frame(1) = 3) Then    ' barrier operator report
                            Call Set_New_Level_Real_CC_BARRIER_OPERATOR(SLD, dvChild, dvParent)
                        Else
                            GoTo unhandled_signal
                        End If
                    Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_BATTERY
                        If (SLD.Frame(1) = 3) Then      ' battery report
                            Call Set_New_Level_Real_CC_BATTERY(SLD, dvChild, dvParent)
                        Else
                            GoTo unhandled_signal
                        End If
                    Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_CENTRAL_SCENE
                        If (SLD.Frame(1) = 3) Then      ' central scene notification
                            Call Set_New_Level_Real_CC_CENTRAL_SCENE(SLD, dvChild, dvParent)
                        Else
                            GoTo unhandled_signal
                        End If
                    Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_METER_PULSE
                        If (SLD.Frame(1) = 5) Then      ' meter pulse report
                            Call Set_New_Level_Real_CC_METER_PULSE(SLD, dvChild, dvParent)
                        Else
                            GoTo unhandled_signal
                        End If
                    Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_CLIMATE_CONTROL_SCHEDULE
                        Select Case SLD.Frame(1)
                            Case 3, 5, 8
                                Call Set_New_Level_Real_CC_CLIMATE_CONTROL_SCHEDULE(SLD, dvChild, dvParent)
                            Case Else
                                GoTo unhandled_signal
                        End Select
                    ' Both scene classes share one handler, which receives every command byte
                    ' unfiltered.
                    Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SCENE_ACTIVATION, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SCENE_CONTROLLER_CONF
                        Call Set_New_Level_Real_CC_SCENE(SLD, dvChild, dvParent)
                    Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SCREEN_MD
                        If (SLD.Frame(1) = 3) Then
                            Call Set_New_Level_Real_CC_SCREEN_MD(SLD, dvChild, dvParent)
                        Else
                            GoTo unhandled_signal
                        End If
                    Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_NOTIFICATION
                        If (SLD.Frame(1) = 5) Then      ' notification report
                            Call Set_New_Level_Real_CC_NOTIFICATION(SLD, dvChild, dvParent)
                        Else
                            GoTo unhandled_signal
                        End If
                    Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SENSOR_ALARM
                        If (SLD.Frame(1) = 2) Then      ' sensor alarm report
                            Call Set_New_Level_Real_CC_SENSOR_ALARM(SLD, dvChild, dvParent)
                        Else
                            GoTo unhandled_signal
                        End If
                    Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SWITCH_BINARY, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SWITCH_TOGGLE_BINARY
                        Select Case SLD.Frame(1)
                            Case 1, 3
                                Call Set_New_Level_Real_CC_SWITCH_BINARY(SLD, dvChild, dvParent)
                            Case Else
                                GoTo unhandled_signal
                        End Select
                    Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_DOOR_LOCK
                        If (SLD.Frame(1) = 3) Or (SLD.Frame(1) = 1) Then
                            Call Set_New_Level_Real_CC_DOOR_LOCK(SLD, dvChild, dvParent)
                        Else
                            GoTo unhandled_signal
                        End If
                    Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_DOOR_LOCK_LOGGING
                        If (SLD.Frame(1) = 4) Then      ' logging record report
                            ' This handler receives only the child device, not the parent.
                            Call Set_New_Level_Real_CC_DOOR_LOCK_LOGGING(SLD, dvChild)
                        Else
                            GoTo unhandled_signal
                        End If
                    Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_LOCK
                        If (SLD.Frame(1) = 3) Or (SLD.Frame(1) = 1) Then
                            Call Set_New_Level_Real_CC_LOCK(SLD, dvChild, dvParent)
                        Else
                            GoTo unhandled_signal
                        End If
                    Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_METER
                        If (SLD.Frame(1) = 2) Or (SLD.Frame(1) = 5) Then
                            Call Set_New_Level_Real_CC_METER(SLD, dvChild, dvParent)
                        Else
                            GoTo unhandled_signal
                        End If
                    Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SENSOR_BINARY
                        If (SLD.Frame(1) = 3) Then      ' sensor binary report
                            Call Set_New_Level_Real_CC_SENSOR_BINARY(SLD, dvChild, dvParent)
                        Else
                            GoTo unhandled_signal
                        End If
                    Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SENSOR_MULTILEVEL
                        If (SLD.Frame(1) = 5) Or (SLD.Frame(1) = 3) Then
                            Call Set_New_Level_Real_CC_SENSOR_MULTILEVEL(SLD, dvChild, dvParent)
                        Else
                            GoTo unhandled_signal
                        End If
                    Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SWITCH_MULTILEVEL, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SWITCH_TOGGLE_MULTILEVEL
                        Select Case SLD.Frame(1)
                            Case 1, 3
                                Call Set_New_Level_Real_CC_SWITCH_MULTILEVEL(SLD, dvChild, dvParent)
                            Case Else
                                GoTo unhandled_signal
                        End Select
                    Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_FAN_MODE
                        Select Case SLD.Frame(1)
                            Case 1, 3
                                Call Set_New_Level_Real_CC_THERMOSTAT_FAN_MODE(SLD, dvChild, dvParent)
                            Case Else
                                GoTo unhandled_signal
                        End Select
                    Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_FAN_STATE
                        Select Case SLD.Frame(1)
                            Case 3
                                Call Set_New_Level_Real_CC_THERMOSTAT_FAN_STATE(SLD, dvChild, dvParent)
                            Case Else
                                GoTo unhandled_signal
                        End Select
                    Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_MODE
                        Select Case SLD.Frame(1)
                            Case 1, 3
                                Call Set_New_Level_Real_CC_THERMOSTAT_MODE(SLD, dvChild, dvParent)
                            Case Else
                                GoTo unhandled_signal
                        End Select
                    Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_OPERATING_STATE
                        Select Case SLD.Frame(1)
                            Case 3, 6
                                Call Set_New_Level_Real_CC_THERMOSTAT_OPERATING_STATE(SLD, dvChild, dvParent)
                            Case Else
                                GoTo unhandled_signal
                        End Select
                    Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_SETBACK
                        Select Case SLD.Frame(1)
                            Case 1, 3
                                Call Set_New_Level_Real_CC_THERMOSTAT_SETBACK(SLD, dvChild, dvParent)
                            Case Else
                                GoTo unhandled_signal
                        End Select
                    Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_SETPOINT
                        Select Case SLD.Frame(1)
                            Case 1, 3
                                Call Set_New_Level_Real_CC_THERMOSTAT_SETPOINT(SLD, dvChild, dvParent)
                            Case Else
                                GoTo unhandled_signal
                        End Select
                    Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_BASIC
                        Select Case SLD.Frame(1)
                            Case 1, 3
                                Call Set_New_Level_Real_CC_BASIC(SLD, dvChild, dvParent)
                            Case Else
                                GoTo unhandled_signal
                        End Select
                    Case Else
                        GoTo unhandled_signal
                End Select
            Catch ex As ThreadAbortException

            Catch ex As Exception
                ' Exceptions from any handler end up here and are logged, and processing still
                ' leaves through exit_set_new_level rather than unhandled_signal.
                Call LogError("Set_New_Level(Real) error (2-) " & ex.Message)
            End Try

            ' A dispatched frame skips the unhandled_signal block; only the GoTo jumps above reach
            ' it.
            GoTo exit_set_new_level
' The block writes only diagnostic output under gDebugLog; no device value or state is changed for
' an unhandled frame.
unhandled_signal:
            If (gDebugLog = True) Then
                Call LogDebugSNL("Set_New_Level_Real: -------------------------------------------")
                Call LogDebugSNL("Set_New_Level_Real: --- Unhandled signal from a node ----------")
                Call LogDebugSNL("Set_New_Level_Real: -------------------------------------------")
                Call LogDebugSNL("Set_New_Level_Real: dv = " & IIf(SLD.zd Is Nothing, "(Nothing)", DeviceName(SLD.zd)))
                Call LogDebugSNL("Set_New_Level_Real: Instance = " & SLD.Instance.ToString)
                Call LogDebugSNL("Set_New_Level_Real: Class = " & SLD.ccType.ToString)
                If (SLD.Frame Is Nothing) Then
                    Call LogDebugSNL("Set_New_Level_Real: Frame = (Nothing)")
                Else
                    ' Frames of two or more bytes are printed in full by Debug_Frame, and shorter
                    ' ones print only their first byte in hex.
                    If (SLD.Frame.Length > 1) Then
                        Call LogDebugSNL("Set_New_Level_Real: Frame = " & ZWaveAPI.Debug_Frame(SLD.Frame))
                    Else
                        Call LogDebugSNL("Set_New_Level_Real: Frame = " & Hex(SLD.Frame(0)))
                    End If
                End If
                Call LogDebugSNL("Set_New_Level FINISHING(Z) " & SLD.ccType.ToString)
                Call LogDebugSNL("Set_New_Level_Real: -------------------------------------------")
            End If

        End If

' The single exit point for every path, including a null SLD and a null SLD.zd.
exit_set_new_level:
        If (gDebugLog = True) Then
            Call LogDebugSNL("                    Set_New_Level EXITING")
        End If
    End Sub


#End Region

#Region "APPLICATION_STATUS"
    ''' <summary>
    ''' Reloads the device's poll countdown to its full PollRate, so the next poll is pushed back a
    ''' whole interval. A missing device or ZWData, a rate of zero or less, or any exception leaves
    ''' the counter unchanged.
    ''' </summary>
    Public Shared Sub ResetPoll(ByRef zd As clsZWaveDevice)
        If (zd Is Nothing) Then Exit Sub
        If (zd.ZWData Is Nothing) Then Exit Sub
        Try
            If (zd.ZWData.PollRate > 0) Then zd.ZWData.PollCounter = zd.ZWData.PollRate
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Turns an application-status frame into a numeric device value with a text message. A busy
    ''' reply gives 100, 102, or 200 plus the retry seconds; a rejection gives 103. Any other
    ''' command byte marks the device invalid.
    ''' </summary>
    Private Sub Set_New_Level_Real_CC_APPLICATION_STATUS(ByRef SLD As SetLevelData, ByRef dvChild As clsZWaveDevice, ByRef dvParent As clsZWaveDevice)
        Dim sErrorMessage As String = ""
        Dim fError As Boolean = False
        Dim iValue As Double

        Try
            ' The dispatcher has already ensured Frame holds two bytes, so reading Frame(1) is
            ' safe; Frame(2) and Frame(3) are only read after the four-byte check below.
            If (SLD.Frame(1) = 1) Then                  ' application busy
                If (SLD.Frame.Length < 4) Then          ' protects us against the Cooper device sending in this format is sometimes does (it is a very special case)
                    Call LogDebugSNL("Bad Application Status message received from " & DeviceName(SLD.zd) & " - frame length was too short.")
                    Call LogWarning("Bad Application Status message received from " & DeviceName(SLD.zd) & " - frame length was too short.")
                    ' A short busy frame returns without changing the device value or marking it
                    ' invalid.
                    Exit Sub
                End If
                Select Case SLD.Frame(2)
                    Case 0
                        sErrorMessage = "Application Status: Application Busy, Try Again Later"
                        iValue = 100
                    Case 1
                        ' The wait time is folded into the value: Frame(3) = 30 yields 230 with
                        ' the message "Try Again in 30 Seconds".
                        iValue = 200 + Convert.ToInt32(SLD.Frame(3))
                        sErrorMessage = "Application Status: Try Again in " & Convert.ToInt32(SLD.Frame(3)).ToString & " Seconds"
                    Case 2
                        ' A Frame(2) value other than 0, 1 or 2 matches no case, so iValue stays 0
                        ' and sErrorMessage stays empty, and the device is later updated to 0 with
                        ' a single-space string.
                        sErrorMessage = "Application Status: Request Queued, Executed Later"
                        iValue = 102
                End Select
            ElseIf (SLD.Frame(1) = 2) Then              ' application rejected request
                sErrorMessage = "Application Status: Application Rejected the Request"
                ' A rejection reads only Frame(1), so it needs no length check beyond the
                ' dispatcher's.
                iValue = 103
            Else
                fError = True
            End If
            ' fError is set only when Frame(1) is neither 1 nor 2; busy and rejected replies both
            ' count as valid status updates.
            If (fError) Then                        ' then it failed for some reason
                If (OKToLog(dvChild)) Then
                    ' The log entry is written only when OKToLog allows it, but the device is
                    ' marked invalid either way.
                    LogDevice(dvChild, "INVALID VALUE", "#000080", "#FF0000")
                End If
                SetDeviceInvalidValue(dvChild.dvRef)
            Else
                ' The message gets a leading space before it is stored as the value's text.
                UpdateValueMarkChange(dvChild, iValue, " " & sErrorMessage, "", "", False)
                ' A status reply counts as contact with the device, so its poll countdown restarts
                ' from the full PollRate.
                Call ResetPoll(dvChild)
            End If
        Catch ex As ThreadAbortException

        Catch ex As Exception
            sErrorMessage = "Set_New_Level (ApplicationStatus) Exception: " & ex.Message
            Call LogError(sErrorMessage)
            Call LogDebugSNL(sErrorMessage)
        End Try
    End Sub


#End Region

End Class

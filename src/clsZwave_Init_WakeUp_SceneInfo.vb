' Decodes incoming notification report frames, answers scene configuration requests, initializes
' the Z-Wave class against a working interface, runs a background worker for the wake-up queue,
' and reads scene controller button settings into each button's scene data. It also maps
' manufacturer IDs and node capability bits and queues multicast frames per interface.
' Init_clsZWave calls Init_More, which stamps the wake-up start time and holds setups back until
' the wake-up queue is processed. WakeUpProcessingNotify starts the worker if needed and signals
' the shared AutoResetEvent, and the worker drains zwWakeUpQ. Handle_SceneConfiguration_Request
' reports LastSceneSet and LastSceneLevel, then clears LastSceneSet.
Option Explicit On
Imports System.Threading
Imports HomeSeerAPI
Imports ZWaveLib
Imports ZWave_Company

Partial Friend Class clsZwave

    ''' <summary>
    ''' Results come back through the ByRef arguments, and the Boolean only says whether the frame
    ''' was accepted. A short frame fills only AlarmType, AlarmLevel and Version1. Example: {113, 5,
    ''' 6, 255} gives AlarmType 6, AlarmLevel 255 and Version1 True, and nothing is logged.
    ''' </summary>
    Friend Function Handle_Notification_Report(
          ByVal bteIN() As Byte, ByVal SourceNode As Byte, ByRef AlarmType As ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE,
          ByRef AlarmLevel As Byte, ByRef AlarmStatus As Byte, ByRef AlarmStatusType As Byte,
          ByRef AlarmStatusEvent As Byte, ByRef EventParms() As Byte, ByRef Sequence As Byte, ByRef Version1 As Boolean) As Boolean
        ' Rejects a missing frame, one under four bytes, or one whose first two bytes are not 113
        ' and 5. In every one of these cases the ByRef outputs stay as the caller passed them.
        If bteIN Is Nothing Then
            Return False
        ElseIf bteIN.Length < 4 Then
            Return False
        ElseIf bteIN(0) <> 113 Then
            'Not Alarm Report 71
            Return False
        ElseIf bteIN(1) <> 5 Then
            Return False
        End If

        Try
            ' Older devices with only one status byte.
            AlarmType = Convert.ToInt32(bteIN(2))
            AlarmLevel = bteIN(3)
            ' Frames of four to seven bytes count as version 1 and return here, so the summary log
            ' line at the end is skipped.
            If bteIN.Length < 8 Then
                Version1 = True
                Return True
            Else ' This is ver2 device
                Version1 = False
                ' Byte 4 is not read. Byte 6 is written to both AlarmType and AlarmStatusType.
                AlarmStatus = bteIN(5)
                AlarmType = bteIN(6)
                ' V2 members
                AlarmStatusType = bteIN(6)
                AlarmLevel = bteIN(3)
                AlarmStatusEvent = bteIN(7)

                ' Index 8 must exist, so a frame of exactly eight bytes throws here. The outer
                ' Catch then makes the function return False.
                If bteIN(8) > 0 Then
                    ' The low five bits of byte 8 give the count of parameter bytes (0 to 31), and
                    ' bit 7 flags a sequence byte right after them. Example: 0x83 gives three
                    ' parameter bytes at indices 9 to 11 and the sequence number at index 12.
                    Dim NumberOfEventBytes As Integer = bteIN(8) And &H1F
                    If (bteIN(8) And &H80) <> 0 Then
                        ' Example: with three parameter bytes this reads index 8 + 3 + 1 = 12. If
                        ' the frame is shorter than that, the outer Catch returns False.
                        Sequence = bteIN(8 + NumberOfEventBytes + 1)
                    End If
                    If NumberOfEventBytes > 0 Then
                        ' Event Params are optional.
                        ReDim EventParms(NumberOfEventBytes - 1)
                        Try
                            ' Parameters start at index 9. If the frame holds fewer bytes than the
                            ' count claims, only EventParms is dropped and the rest of the decode
                            ' stands.
                            System.Array.Copy(bteIN, 9, EventParms, 0, NumberOfEventBytes)
                        Catch ex As Exception
                            LogDebug("Exception decoding EventParms from event notification frame " & ZWaveAPI.Debug_Frame(bteIN) & " : " & ex.Message)
                            EventParms = Nothing
                        End Try
                    End If
                End If
            End If
        Catch ex As Exception
            ' On failure some ByRef outputs may already be written, so callers should rely on the
            ' False result only.
            LogDebug("Exception processing ALARM REPORT from " & SourceNode.ToString)
            Return False
        End Try
        LogDebug("Notification Report from " & SourceNode.ToString _
                                        & ": Type=" & AlarmType.ToString _
                                        & ", Level=0x" & Hex(AlarmLevel) _
                                        & ", Status=0x" & Hex(AlarmStatus) _
                                        & ", StatusType=0x" & Hex(AlarmStatusType) _
                                        & ", Event=0x" & Hex(AlarmStatusEvent) _
                                       )
        Return True
    End Function

    ''' <summary>
    ''' Builds a scene actuator configuration report from LastSceneSet and LastSceneLevel and sends
    ''' it to the node. The send uses the same security and CRC16 modes as the incoming frame.
    ''' Returns the callback bytes as a string, an empty string when there are none, or "ERROR" when
    ''' the send fails or throws.
    ''' </summary>
    Friend Function Handle_SceneConfiguration_Request(ByVal nodeid As Byte, ByRef ReceiveFlags As ReceiveFlags) As String
        Dim callback() As Byte = Nothing
        Dim cb_values As String = ""
        Dim CRC16 As ZW_ConstantsEnums.ZWCRC16Trans = ZW_ConstantsEnums.ZWCRC16Trans.Undefined
        Dim SECURE As ZW_ConstantsEnums.ZWSecureTrans = ZW_ConstantsEnums.ZWSecureTrans.Undefined
        ' With no receive flags, both transport options stay Undefined.
        If ReceiveFlags IsNot Nothing Then
            If ReceiveFlags.IsCRC16 Then CRC16 = ZW_ConstantsEnums.ZWCRC16Trans.CRC16
            If ReceiveFlags.IsSecurity Then SECURE = ZW_ConstantsEnums.ZWSecureTrans.Secure
        End If

        Dim bteOut() As Byte
        ' A level of 0 always reports scene 0, whatever LastSceneSet holds.
        bteOut = Zensys.ZWave.FrameGenerator.Zw_SceneActuatorConfReportFrame(IIf(LastSceneLevel = 0, 0, LastSceneSet), LastSceneLevel, 0)

        Dim myIF As ZWaveAPI = Nothing
        myIF = Globals.DM.GetNodeIF(nodeid, MyNetwork.HomeID)

        Try
            ' A missing interface from GetNodeIF throws inside this Try, so it also returns
            ' "ERROR".
            If Not myIF.MASTER_Send_Data(nodeid, -1, bteOut, False,
                    0, Nothing, callback, False, SECURE, CRC16, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False) Then Return "ERROR"
            If callback Is Nothing Then
                cb_values = ""
            Else
                ' Encoding.Default uses the machine's code page, so callback bytes above 127 may
                ' decode differently on different hosts.
                cb_values = System.Text.Encoding.Default.GetString(callback)
            End If
        Catch ex As Exception
            Return "ERROR"
        End Try

        ' LastSceneSet is cleared only after a successful send. A failed send keeps it for the
        ' next request.
        LastSceneSet = 0
        Return cb_values
    End Function

    ''' <summary>
    ''' Returns an empty string on success, when initialization is already done, or when no
    ''' interface exists at index 0. Otherwise it returns error text. It prefers the interface at
    ''' index 0 and only scans the others when that one is not fully initialized.
    ''' </summary>
    Friend Function Init_clsZWave() As String
        Dim msg As String = ""
        Dim UseIF As ZWaveAPI = Nothing
        Init_clsZWave = ""
        ' The optimize-all status is reset on every call, including repeat calls after
        ' initialization.
        OptomizeAllStatus = ZW_ConstantsEnums.enumOptomizeAllStatus.Inactive
        Dim ctr As Integer

        Try
            ' After the first successful run, later calls only redo the wake-up and health setup
            ' in Init_More.
            If initDone = True Then
                Init_More()
                Return ""
            End If

            'Start with the first interface
            Try
                UseIF = IFace_Get_ByIndex(0)
            Catch ex As Exception
                UseIF = Nothing
            End Try
            ' No interface at index 0 returns quietly, and initDone stays False so a later call
            ' retries.
            If UseIF Is Nothing Then Return ""

            If Not UseIF Is Nothing AndAlso UseIF.InitCOM AndAlso UseIF.InitFull Then
                Init_More()
            Else
                Try
                    ' The scan runs only with more than one interface and checks index 0 again. If
                    ' nothing matches, UseIF keeps the last interface looked at, and the checks
                    ' below judge that one.
                    If IFace_Count() > 1 Then
                        For ctr = 0 To IFace_Count_MinusOne()
                            Try
                                UseIF = IFace_Get_ByIndex(ctr)
                            Catch ex As Exception
                                Continue For
                            End Try
                            ' An index that throws leaves UseIF at its previous value, while one
                            ' that returns Nothing clears it.
                            If UseIF Is Nothing Then Continue For
                            If UseIF.InitCOM AndAlso UseIF.InitFull Then
                                Init_More()
                                Exit For
                            End If
                        Next
                    End If
                Catch ex2 As Exception
                End Try
            End If

            If UseIF Is Nothing Then
                Return "No valid interface was found."
            ElseIf Not UseIF.InitCOM Then
                Return "The interface found was not initialized."
            End If
            ' initDone is set even when the interface is only COM-initialized. In that case the
            ' method returns without SyncPolling, and the next call goes straight to Init_More.
            initDone = True
            If Not UseIF.InitFull Then Return ""

            Call SyncPolling()

            ' Serial API versions 1 and 2 are rejected, and 0 passes as unknown. The interface is
            ' shut down and initDone is cleared, so a later call starts over.
            If UseIF.CTRL_SerialAPIVersion > 0 And UseIF.CTRL_SerialAPIVersion < 3 Then
                LogError("============================================================")
                LogError("============================================================")
                LogError("  Your interface Serial API version (2) is too old and is")
                LogError("      NOT supported by this version of HomeSeer.")
                LogError("============================================================")
                LogError("============================================================")
                Try
                    Call UseIF.ShutDown_ZWaveAPI()
                Catch ex As Exception
                End Try
                initDone = False
                Return "Your interface Serial API version (2) is too old and is NOT supported by this version of HomeSeer."
            End If

        Catch ex As Exception
            ' Both branches log the exception text, and the caller gets the same text back as the
            ' error string.
            If Erl() = 0 Then
                LogError("Exception initializing Z-Wave class: Ex=" & ex.Message)
            Else
                LogError("Exception initializing Z-Wave class: () Ex=" & ex.Message)
            End If
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Called from both initialization paths. Clearing zwWakeUp_OK and stamping zwWakeUp_Start keep
    ''' device setups waiting until the wake-up queue has been worked through.
    ''' </summary>
    Private Sub Init_More()
        Try
            ' Any exception is logged here and does not reach Init_clsZWave, so initialization
            ' still reports success.
            zwWakeUp_Start = Date.Now
            zwWakeUp_OK = False 'Do Not Perform Setups Until The Wakeup Queue Is Processed
            If MyNetwork.gZHealth Then ZHealth_Start()
        Catch ex As Exception
            LogError("In Z-Wave Init: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Starts a new worker thread when there is none, when it has died, or when it is aborted. An
    ''' exception while checking the thread state also forces a new one.
    ''' </summary>
    Friend Sub WakeUpProcessing_Start()
        Dim boolStartNecessary As Boolean = False
        Try
            If WakeUpProcessingThread Is Nothing Then
                boolStartNecessary = True
            Else
                If Not WakeUpProcessingThread.IsAlive Then
                    boolStartNecessary = True
                ElseIf WakeUpProcessingThread.ThreadState = System.Threading.ThreadState.Aborted Then
                    boolStartNecessary = True
                End If
            End If
        Catch ex As Exception
            boolStartNecessary = True
        End Try
        ' The event is created already signalled, so the worker's first wait returns at once and
        ' it checks the queue immediately.
        If WakeUpProcessingARE Is Nothing Then WakeUpProcessingARE = New AutoResetEvent(True)
        If boolStartNecessary Then
            WakeUpProcessingThread = New Thread(AddressOf WakeUpProcessing_Proc)
            WakeUpProcessingThread.Name = "(System)_" & GTS() & "_WakeUp_Processing"
            WakeUpProcessingThread.Start()
        End If
    End Sub
    ''' <summary>
    ''' Signals the worker that the queue has new items. It starts the thread only if the event has
    ''' never been created, so a worker that later died is not restarted from here.
    ''' </summary>
    Friend Sub WakeUpProcessingNotify()
        If WakeUpProcessingARE Is Nothing Then
            WakeUpProcessing_Start()
        End If
        WakeUpProcessingARE.Set()
    End Sub

    ''' <summary>
    ''' Runs until plugin shutdown. The queue is created lazily, and HandleWakeUpQ is called
    ''' whenever it holds items.
    ''' </summary>
    Private Sub WakeUpProcessing_Proc()
        If WakeUpProcessingARE Is Nothing Then WakeUpProcessingARE = New AutoResetEvent(True)
        Try
            Do Until HSPI.mvarShutDown
                If zwWakeUpQ Is Nothing Then zwWakeUpQ = New System.Collections.Concurrent.ConcurrentQueue(Of ZW_ConstantsEnums.WakeUp_Object)
                If zwWakeUpQ.Count > 0 Then
                    HandleWakeUpQ()
                End If
                ' Resetting the event and then checking the count again closes a race. An item
                ' queued before the reset is seen by that check, and a Set after the reset ends
                ' the wait at once. The five-second timeout lets the loop notice shutdown.
                If zwWakeUpQ.Count < 1 Then
                    WakeUpProcessingARE.Reset()
                    If zwWakeUpQ.Count < 1 Then WakeUpProcessingARE.WaitOne(5000, True)
                End If
            Loop
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' For each button child of a scene controller, asks the controller which scene and ramp rate
    ''' the button uses and reads the association group of the same number. It records each
    ''' associated node's level in the button's scene data. Returns an empty string, the last
    ''' per-node warning, or an error message. A short controller reply or a failed association read
    ''' stops the whole run, and buttons already processed keep their updates.
    ''' </summary>
    Friend Function LoadSceneControllerInfo(ByRef dvIN As clsZWaveDevice, Optional ByVal button As Integer = 0) As String
        Dim ThisBtnDev As clsZWaveDevice
        Dim strMsg As String = ""
        Dim SceneName As String = ""
        Dim ControllerDev As clsZWaveDevice = Nothing
        Dim cnv As clsZWNetwork_V3dot0 = Nothing
        Dim ZWay As ZWaveAPI = Nothing
        If dvIN Is Nothing Then Return "Error, could not load scene controller information because an invalid device was passed to the interrogation procedure."
        Dim AllButtonDevices() As clsZWaveDevice = Nothing

        Try
            'First let's find the parent controller device...
            If dvIN.CHILD Then
                ControllerDev = Nothing
                Try
                    ControllerDev = dvIN.GetParent
                Catch ex As Exception
                    ControllerDev = Nothing
                End Try
                If ControllerDev Is Nothing Then
                    Return "(B) Could not find parent controller Z-Wave device for " & DeviceName(dvIN.dvRef)
                End If
                ' Shortcut: when a child device is itself the requested button, the search over
                ' all the controller's devices is skipped.
                If button > 0 Then
                    If dvIN.ZWData.CommandClass = 45 Then
                        If dvIN.ZWData.Scene_Button = button Then
                            ReDim AllButtonDevices(0)
                            AllButtonDevices(0) = dvIN
                            ' Jumps into the per-button loop with a one-element array. The
                            ' controller found above is still set because this branch only runs
                            ' for child devices.
                            GoTo UsePreloadedButtonDevices
                        End If
                    End If
                End If
            Else
                ControllerDev = dvIN
                If ControllerDev Is Nothing Then
                    Return "(D) Could not find parent controller Z-Wave device for " & DeviceName(dvIN.dvRef)
                End If
            End If

            'Now we have a top level controller, let's find all the button devices...
            Dim AllControllerDevices() As clsZWaveDevice = Nothing
            Dim ButtonDevices As New Generic.List(Of clsZWaveDevice)
            ' The HomeSeer association count is only a quick check. The button list itself comes
            ' from the devices that share the controller's node ID.
            If ControllerDev.HSDV.AssociatedDevices_Count(hs) < 1 Then
                Return "There are no button devices associated with this controller.(1)  Please Re-Sync the controller."
            End If
            AllControllerDevices = Find_Devices_Using_ZWave_NodeID(ControllerDev.Node_ID)
            If AllControllerDevices Is Nothing Then
                Return "There are no button devices associated with this controller.(2)  Please Re-Sync the controller."
            End If
            If AllControllerDevices.Length < 1 Then
                Return "There are no button devices associated with this controller.(3)  Please Re-Sync the controller."
            End If
            ' Collects class-45 devices with a button number above zero. When a button is
            ' requested, only the first one that matches is kept.
            For ctr2 As Integer = 0 To AllControllerDevices.Length - 1
                If AllControllerDevices(ctr2).ZWData.CommandClass = 45 Then
                    If AllControllerDevices(ctr2).ZWData.Scene_Button > 0 Then
                        If button > 0 Then
                            If AllControllerDevices(ctr2).ZWData.Scene_Button = button Then
                                ButtonDevices.Add(AllControllerDevices(ctr2))
                                Exit For
                            End If
                        Else
                            ButtonDevices.Add(AllControllerDevices(ctr2))
                        End If
                    End If
                End If
            Next
            AllButtonDevices = ButtonDevices.ToArray
            If AllButtonDevices Is Nothing Then
                Return "There are no button devices associated with this controller.(4)  Please Re-Sync the controller."
            End If
            If AllButtonDevices.Length < 1 Then
                Return "There are no button devices associated with this controller.(5)  Please Re-Sync the controller."
            End If

UsePreloadedButtonDevices:
            For ctr3 As Integer = 0 To AllButtonDevices.Length - 1
                ThisBtnDev = AllButtonDevices(ctr3)
                If ThisBtnDev Is Nothing Then Continue For
                ' Only child devices of class 45 are processed. A button number of 0 is skipped
                ' when IsSceneControllerButton says the device is a button.
                If Not ThisBtnDev.CHILD Then Continue For
                If Not ThisBtnDev.ZWData.CommandClass = 45 Then Continue For
                If ThisBtnDev.ZWData.Scene_Button = 0 Then
                    If IsSceneControllerButton(ThisBtnDev) Then
                        Continue For
                    End If
                End If
                SceneName = ThisBtnDev.ZWData.Scene.SceneName
                ' A button tied to a named, non-manual scene is only logged and not queried.
                If ThisBtnDev.ZWData.Scene.IsManual = False Then
                    If Not String.IsNullOrEmpty(ThisBtnDev.ZWData.Scene.SceneName.Trim) Then
                        Dim MyScene As clsZWScene = Nothing
                        Try
                            MyScene = ThisBtnDev.ZWData.Scene
                        Catch ex As Exception
                            MyScene = Nothing
                        End Try
                        If Not MyScene Is Nothing Then
                            LogInfo("Device " & DeviceName(ThisBtnDev.dvRef) & ", button " & ThisBtnDev.ZWData.Scene_Button.ToString & " is configured to use Saved Scene " & ThisBtnDev.ZWData.Scene.SceneName)
                            Continue For
                        End If
                    End If
                End If

                LogInfo("Getting scene configuration for device " & DeviceName(ThisBtnDev.dvRef) & ", button " & ThisBtnDev.ZWData.Scene_Button.ToString)
                Dim AssocReturn As ZW_ConstantsEnums.Get_Associations_Return
                Dim bteIN() As Byte
                ZWay = ControllerDev.API(Nothing)
                ' The reply needs at least six bytes. Byte 3 is used as the scene ID and byte 4 as
                ' the ramp rate. An empty reply becomes a single byte so the length check covers
                ' it.
                bteIN = ZWay.App.SCENE_CONTROLLER_CONF_SCENE_CONTROLLER_CONF_GET(ControllerDev, ThisBtnDev.ZWData.Scene_Button)
                If bteIN Is Nothing Then ReDim bteIN(0)
                If bteIN.Length < 6 Then
                    LogWarning("Unable to contact controller to retrieve scene configuration")
                    Return "Unable to contact controller to retrieve scene configuration"
                End If

                ' When the associations need no refresh, the result is built from the root
                ' device's cached group for this button, with Success set directly.
                If Associations_Need_Updating(ControllerDev, ThisBtnDev.ZWData.Scene_Button) Then
                    LogInfo("Getting scene associations for device " & DeviceName(ControllerDev) & ", button " & ThisBtnDev.ZWData.Scene_Button.ToString)
                    AssocReturn = ZWay.App.ASSOCIATION_ASSOCIATIONS_GET(ControllerDev, ThisBtnDev.ZWData.Scene_Button, ControllerDev.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.MULTI_CHANNEL_ASSOCIATION))
                Else
                    AssocReturn.Success = True
                    AssocReturn.GroupID = ThisBtnDev.ZWData.Scene_Button
                    AssocReturn.MaxNodes = ControllerDev.ZWRoot.Associations(AssocReturn.GroupID).MaxThisGroup
                    AssocReturn.NodeList = ControllerDev.ZWRoot.Associations(AssocReturn.GroupID).Associations.ToArray
                End If

                ' Either a failed read or a missing node list ends the method for all remaining
                ' buttons.
                If Not AssocReturn.Success Or AssocReturn.NodeList Is Nothing Then
                    LogWarning("Device did not return enough information for scene configuration")
                    Return "Device did not return enough information for scene configuration"
                End If

                Dim ControllerIsInScene As Boolean = False
                Dim sdThis As clsZWSceneData = Nothing
                Dim ThisNode As Integer
                Dim ThisTrueNode As Byte
                For ctr2 As Integer = 0 To AssocReturn.NodeList.Length - 1
                    ' Invalid node entries are skipped with no scene data created.
                    If Not ValidNode(AssocReturn.NodeList(ctr2).Node) Then
                        ThisNode = -1
                        Continue For
                    End If
                    ThisNode = AssocReturn.NodeList(ctr2).Node
                    ThisTrueNode = AssocReturn.NodeList(ctr2).Node

                    sdThis = New clsZWSceneData
                    sdThis.NodeID = ThisNode
                    Dim dvIntegrated As clsZWaveDevice = Find_Root_Device_Using_ZWave_NodeID(ThisNode)
                    Dim LogName As String = "Node " & ThisNode.ToString
                    If Not dvIntegrated Is Nothing Then
                        LogName = DeviceName(dvIntegrated)
                        sdThis.dvRef = dvIntegrated.dvRef
                    End If
                    ' Level 255 marks a node whose level could not be read: an invalid node, one
                    ' unknown to the main interface, one that does not exist, or the controller
                    ' interface itself.
                    If InvalidNode(ThisNode) Then
                        sdThis.Level = 255
                    ElseIf ZWMain Is Nothing OrElse ZWMain.LocalRoot(ThisNode) Is Nothing Then
                        sdThis.Level = 255
                    ElseIf Not ZWMain.LocalRoot(ThisNode).Exists Then
                        sdThis.Level = 255
                    ElseIf IsControllerInterface(ThisNode) Then
                        sdThis.Level = 255
                    Else
                        LogInfo("Getting scene setting for " & LogName)

                        ' Scene-capable nodes are asked for their setting in the controller's
                        ' scene (reply byte 3). Example: a scene ID of 4 in byte 3 of the
                        ' controller reply asks each node for its scene-4 level.
                        If Not dvIntegrated Is Nothing AndAlso Not dvIntegrated.ZWData Is Nothing AndAlso dvIntegrated.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.SCENE_ACTUATOR_CONF) Then
                            ZWay = Globals.DM.GetNodeIF(ThisNode, MyNetwork.HomeID)
                            Dim bteGetSceneReturn() As Byte = ZWay.App.SCENE_ACTUATOR_CONF_SCENE_ACTUATOR_CONF_GET(ThisNode, MyNetwork.HomeID, bteIN(3))
                            If bteGetSceneReturn Is Nothing Then
                                LogWarning("Unable to contact " & LogName & " to retrieve scene settings")
                                strMsg = "Unable to contact " & LogName & " to retrieve scene settings"
                                sdThis.Level = 255
                            Else
                                sdThis.Level = bteGetSceneReturn(3)
                            End If
                        Else
                            ' Nodes without scene actuator support are flagged and polled for
                            ' their current level instead. A failed poll records 255.
                            sdThis.NonSceneCapable = True
                            If dvIntegrated Is Nothing Then
                                sdThis.Level = 255
                            Else
                                ZWay = dvIntegrated.API(Nothing)
                                If ZWay Is Nothing Then
                                    ZWay = ZWMain
                                End If
                                Dim prInfo As IPlugInAPI.PollResultInfo = ZWay.Request_Node_Level(dvIntegrated, False, False)
                                If prInfo.Result = IPlugInAPI.enumPollResult.Success Then
                                    sdThis.Level = CShort(prInfo.Value)
                                Else
                                    sdThis.Level = 255
                                End If
                            End If
                        End If
                    End If

                    ' When the controller's network entry is below 1 or equals 254, membership is
                    ' checked against the main interface's node. Otherwise it is checked against
                    ' that entry.
                    If MyNetwork(ControllerDev.Node_ID) < 1 Or MyNetwork(ControllerDev.Node_ID) = 254 Then
                        If ThisTrueNode = ZWMain.CTRL_Node Then ControllerIsInScene = True
                    Else
                        If ThisTrueNode = MyNetwork(ControllerDev.Node_ID) Then ControllerIsInScene = True
                    End If

                    If Not sdThis Is Nothing AndAlso ValidNode(sdThis.NodeID) Then
                        Dim OnsdThis As clsZWSceneData = Nothing
                        Try
                            If ValidNode(ThisNode) Then OnsdThis = ThisBtnDev.ZWData.Scene.NodeData(ThisNode)
                        Catch ex As Exception
                            OnsdThis = Nothing
                        End Try
                        ' When the node already has an entry, the new data keeps the stored delay
                        ' and, if it has no device reference of its own, the stored one. The old
                        ' entry is deleted by node before the new one is added.
                        If OnsdThis Is Nothing Then
                            ThisBtnDev.ZWData.Scene.AddDevice(sdThis)
                        Else
                            sdThis.Delay = OnsdThis.Delay
                            If sdThis.dvRef = 0 Then sdThis.dvRef = OnsdThis.dvRef
                            ThisBtnDev.ZWData.Scene.NodeDataDelete(ThisTrueNode)
                        End If
                        ThisBtnDev.ZWData.Scene.AddDevice(sdThis)
                    End If
                Next

                Dim NonHSNetwork As Boolean = False
                ' These two bytes were length-checked against the six-byte minimum above.
                ThisBtnDev.ZWData.Scene.HomeScene = bteIN(3)
                ThisBtnDev.ZWData.Scene.RampRate = bteIN(4)

                If Not cnv Is Nothing Then
                    If cnv.HomeID <> ThisBtnDev.HomeID Then
                        cnv = Globals.DM.Network_Get(ThisBtnDev.HomeIDRaw)
                    End If
                End If
                ' With no network object, the network counts as one HomeSeer manages, and the
                ' membership scan below runs.
                If cnv Is Nothing Then
                    NonHSNetwork = False
                Else
                    NonHSNetwork = cnv.gNoHSZWave
                End If

                If Not NonHSNetwork Then
                    ' Second pass over the association list with the same controller-node rule. It
                    ' stops at the first match.
                    For node As Integer = 0 To AssocReturn.NodeList.Length - 1
                        If MyNetwork(ControllerDev.Node_ID) < 1 Or MyNetwork(ControllerDev.Node_ID) = 254 Then
                            If AssocReturn.NodeList(node).Node = ZWMain.CTRL_Node Then
                                ControllerIsInScene = True
                                Exit For
                            End If
                        Else
                            If AssocReturn.NodeList(node).Node = MyNetwork(ControllerDev.Node_ID) Then
                                ControllerIsInScene = True
                                Exit For
                            End If
                        End If
                    Next
                End If

                ' Only a named, non-manual scene with a HomeScene of 1 to 255 is cleared, and only
                ' when the network has saved scenes.
                If SceneName Is Nothing Then SceneName = ""
                If Not String.IsNullOrEmpty(SceneName.Trim) Then
                    If ThisBtnDev.ZWData.Scene.HomeScene > 0 And ThisBtnDev.ZWData.Scene.HomeScene < 256 Then
                        If Not ThisBtnDev.ZWData.Scene.IsManual Then
                            If Not String.IsNullOrEmpty(ThisBtnDev.ZWData.Scene.SceneName.Trim) Then
                                If MyNetwork.Scene_Count = 0 Then
                                Else
                                    Dim MyScene As clsZWScene = Nothing
                                    Try
                                        MyScene = ThisBtnDev.ZWData.Scene
                                    Catch ex As Exception
                                        MyScene = Nothing
                                    End Try
                                    If Not MyScene Is Nothing Then
                                        ThisBtnDev.ZWData.Scene.Clear()
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next

        Catch ex As Exception
            ' Any exception ends the run with an error string. Scene data already written for
            ' earlier buttons stays as it is.
            LogError("LoadSceneControllerInfo error, : " & ex.Message & ", " & ex.Source)
            Return "LoadSceneControllerInfo error, " & ex.Message
        End Try

        ' strMsg holds only the most recent node-contact warning, so earlier ones are lost.
        Return strMsg
    End Function

    ''' <summary>
    ''' Casts the ID to the MFG enumeration and returns its short name. Exceptions are logged and
    ''' give an empty string, as do null or whitespace-only names. Any other name is returned
    ''' untrimmed.
    ''' </summary>
    Friend Shared Function MfgIDToString(ByVal id As Integer) As String
        MfgIDToString = ""
        Dim MfgID As ZW_Company.MFG = CType(id, ZW_Company.MFG)
        Try
            MfgIDToString = MfgID.ShortName
        Catch ex As Exception
            LogDebug("Exception getting MFG to String: " & ex.Message)
        End Try
        If MfgIDToString Is Nothing Then MfgIDToString = ""
        If String.IsNullOrEmpty(MfgIDToString.Trim) Then Return ""
    End Function

    ''' <summary>
    ''' Bit 0 of reserved wins and gives 100000. Otherwise bits 3 to 5 of NodeCap (mask 56) decide
    ''' the speed. Example: NodeCap 0x53 And 56 = 16 gives 40000, and a masked value of 8 gives
    ''' 9600. Every other combination is Unknown.
    ''' </summary>
    Friend Shared Function NodeSpeed(ByVal NodeCap As Byte, ByVal reserved As Byte) As ZW_ConstantsEnums.ZWave_Node_Speed
        If (reserved And 1) <> 0 Then Return ZW_ConstantsEnums.ZWave_Node_Speed.Speed_100000
        Select Case NodeCap And 56
            Case 8
                Return ZW_ConstantsEnums.ZWave_Node_Speed.Speed_9600
            Case 16
                Return ZW_ConstantsEnums.ZWave_Node_Speed.Speed_40000
            Case Else
                Return ZW_ConstantsEnums.ZWave_Node_Speed.Unknown
        End Select
    End Function

    ''' <summary>
    ''' Queues raw multicast commands and returns True once they are queued, not once they are sent.
    ''' It returns False only for a missing node list or a failed enqueue on the single interface.
    ''' An empty list returns True and queues nothing. NoSingleCasts travels in Level as 1 or 0.
    ''' </summary>
    Friend Function SEND_DATA_MULTI_by_Interface(ByVal Nodes() As Byte, ByVal byteData() As Byte, ByVal Length As Int32, ByVal NoSingleCasts As Boolean) As Boolean
        Dim QueueEntry As New zwque_entry
        Dim CurInterface As ZWaveAPI = Nothing
        ' Logging happens before the null check, so a missing list is passed to Debug_Frame as
        ' well.
        LogDebug("SEND RAW BYTES MULTICAST, nodeid: " & ZWaveAPI.Debug_Frame(Nodes))
        If Nodes Is Nothing Then Return False
        If Nodes.Count < 1 Then Return True
        If MyNetwork.GetStuff.IFace_Count = 1 Then
            CurInterface = ZWMain
            Try
                QueueEntry.command_type = ZW_ConstantsEnums.command_type_values.SEND_RAW_BYTES_MULTI
                QueueEntry.NodeID = 0
                QueueEntry.NodesMulti = Nodes
                QueueEntry.data_bytes = byteData
                QueueEntry.data_length = Length
                QueueEntry.Level = IIf(NoSingleCasts, 1, 0)
                QueueEntry.zd = Nothing
                CurInterface.zwCmdQ.Enqueue(QueueEntry)
                ' Signalling the interface's event wakes its command worker to take the new entry.
                CurInterface.ARE.Set()
            Catch ex As Exception
                LogError("Z-Wave SEND_DATA_MULTI_by_Interface failed, " & ex.Message)
                Return False
            End Try
        Else

            '' Try by Controller
            Dim HomeID As String = MyNetwork.HomeID
            ' Nodes are grouped under their interface's controller node, giving one queue entry
            ' per controller. Example: nodes 5 and 9 behind controller 1 and node 7 behind
            ' controller 2 give two entries, [5, 9] and [7].
            Dim NodesByController As New Hashtable  ' API by Controller
            Dim APILstElmt As API_and_Nodes

            ' Collect APIs and Nodes for each controller
            For Each sId As Byte In Nodes
                CurInterface = Globals.DM.GetNodeIF(sId, HomeID)

                If NodesByController.ContainsKey(CurInterface.CTRL_Node) Then
                    APILstElmt = NodesByController(CurInterface.CTRL_Node)
                    If APILstElmt.Nodes Is Nothing Then APILstElmt.Nodes = New Generic.List(Of Byte)
                    APILstElmt.Nodes.Add(sId)
                    ' Removing and re-adding writes the updated element back under its key, which
                    ' matters if API_and_Nodes is a value type.
                    NodesByController.Remove(CurInterface.CTRL_Node)
                    NodesByController.Add(CurInterface.CTRL_Node, APILstElmt)
                Else
                    APILstElmt = New API_and_Nodes
                    APILstElmt.API = CurInterface
                    APILstElmt.Nodes = New Generic.List(Of Byte)
                    APILstElmt.Nodes.Add(sId)
                    NodesByController.Add(CurInterface.CTRL_Node, APILstElmt)
                End If
            Next

            '' Loop For Each Controller Queueing Messages
            Dim oEnumerator As IDictionaryEnumerator = NodesByController.GetEnumerator()
            Do While oEnumerator.MoveNext
                APILstElmt = CType(oEnumerator.Current, DictionaryEntry).Value

                ' Groups without an interface or nodes are skipped quietly.
                If APILstElmt.API Is Nothing Then Continue Do
                If APILstElmt.Nodes Is Nothing Then Continue Do
                If APILstElmt.Nodes.Count < 1 Then Continue Do
                Try
                    QueueEntry = New zwque_entry
                    QueueEntry.command_type = ZW_ConstantsEnums.command_type_values.SEND_RAW_BYTES_MULTI
                    QueueEntry.NodeID = 0
                    QueueEntry.NodesMulti = APILstElmt.Nodes.ToArray
                    ' Every entry shares the same data array, so callers must not change it after
                    ' this call.
                    QueueEntry.data_bytes = byteData
                    QueueEntry.data_length = Length
                    QueueEntry.Level = IIf(NoSingleCasts, 1, 0)
                    QueueEntry.zd = Nothing
                    APILstElmt.API.zwCmdQ.Enqueue(QueueEntry)
                    APILstElmt.API.ARE.Set()
                Catch ex As Exception
                    ' A failure for one interface is only logged. The other interfaces still get
                    ' their entries, and the method still returns True.
                    LogError("Z-Wave SEND_DATA_MULTI_by_Interface failed to interface " & APILstElmt.API.gFriendlyName & ", " & ex.Message)
                End Try
            Loop

        End If

        Return True
    End Function

End Class

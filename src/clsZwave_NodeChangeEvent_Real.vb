' Handles one Z-Wave command frame that a controller interface reports for a source node. It finds
' the HomeSeer device record for that node and drops frames that certain device models send in a
' form that cannot be used. It then routes the frame by command class. Most classes go to
' Set_New_Level_Enqueue, level-change start and stop frames go to NodeChangeEvent_LevelChange, and
' Basic and unlisted classes go to NodeChangeEvent_SetLevel. HAIL frames cause a status request,
' and Basic Get frames are answered over the node's interface. Scene activations run HomeSeer
' scene triggers and can build timed, self-deleting HomeSeer events, reading and updating shared
' class state such as LastSceneSet, LastSceneLevel and the startup-time globals.
Imports HomeSeerAPI
Imports Scheduler
Imports Zensys.ZWave
Imports Zensys.ZWave.Devices
Imports Zensys.ZWave.CommandClasses
Imports Zensys.ZWave.Enums
Imports System.Math
Imports System.Threading

Partial Class clsZwave

#Region "Node Change Real and Enqueued Handling"

    ''' <summary>
    ''' Entry point for one received frame. NodeID is the source node and Instance is the
    ''' multichannel endpoint, with 0 meaning the root. PayLoad holds the raw command bytes,
    ''' starting with the command class byte and then the command byte. ReceiveFlags is only read,
    ''' to learn whether the frame arrived with CRC16 or security encapsulation. Filtered frames
    ''' jump to DoneProcessing so the exit log lines are still written; the unmatched-device path
    ''' and the controller status path use Exit Sub and skip them.
    ''' </summary>
    Private Sub NodeChangeEvent_Real(ByVal NodeID As Byte, ByVal Command_Class As Zensys.ZWave.CommandClasses.Types, ByVal InterfaceNode As Byte, ByVal Instance As Byte, ByVal PayLoad() As Byte, ByRef ReceiveFlags As ReceiveFlags)
        ' Holds the numeric level of the scene entry being matched against device controls in the
        ' delayed-scene loop further down; it is declared at method scope but is only set and read
        ' inside that loop.
        Dim Level1 As Double
        Dim zd As clsZWaveDevice = Nothing
        Dim CRC16Flag As ZW_ConstantsEnums.ZWCRC16Trans
        Dim SecureFlag As ZW_ConstantsEnums.ZWSecureTrans

        If gDebugLog = True Then
            Util.LogDebugNC("Z-Wave --------------------------------------------------------------------------------------------------------------------------------------------------------------")
            Util.LogDebugNC("Z-Wave Node Change from interface node " & InterfaceNode.ToString & ", Source Node: " & NodeID.ToString & " command_class: " & Command_Class.ToString)
        End If


        ' Both transport flags start as Undefined and are raised only from the flags that came
        ' with the frame. They are used later so that a reply to a Basic level request goes back
        ' with the same CRC16 and security transport the device used.
        CRC16Flag = ZW_ConstantsEnums.ZWCRC16Trans.Undefined
        SecureFlag = ZW_ConstantsEnums.ZWSecureTrans.Undefined

        If ReceiveFlags IsNot Nothing Then
            If ReceiveFlags.IsCRC16 = True Then CRC16Flag = ZW_ConstantsEnums.ZWCRC16Trans.CRC16
            If ReceiveFlags.IsSecurity = True Then SecureFlag = ZW_ConstantsEnums.ZWSecureTrans.Secure
        End If

        Try
            ' Node 0 is not a valid source, and with no devices loaded nothing can match, so both
            ' cases skip all handling and go straight to the exit log lines.
            If NodeID >= 1 Then

                If DM.Device_Count >= 1 Then

                    ' Scene Activation frames are folded into SceneActivationSet so that the
                    ' device lookup and the dispatch below see a single value for both.
                    If Command_Class = Zensys.ZWave.CommandClasses.Types.SceneActivation Then
                        Command_Class = CommandClasses.Types.SceneActivationSet
                    End If

                    ' The node's root device must exist and carry Z-Wave data before any filtering
                    ' or routing is done. An exception from the lookup is treated the same as not
                    ' found and ends processing.
                    Dim ztest As clsZWaveDevice = Nothing
                    Try
                        ztest = Find_Root_Device_Using_ZWave_NodeID(NodeID)
                    Catch ex As Exception
                        ztest = Nothing
                    End Try


                    If ztest Is Nothing Then GoTo DoneProcessing
                    If ztest.ZWData Is Nothing Then GoTo DoneProcessing

                    ' The power-strip check needs the root to support MultiChannel and applies
                    ' only to frames with Instance 0, so meter reports sent from the strip's
                    ' channel endpoints still pass through.
                    If PayLoad(0) = &H32 AndAlso PayLoad(1) = &H2 Then

                        'Fall out if this meter report comes from the root of an Aeon Energy Power Strip.
                        If ztest.ZWRoot.CheckClass(Types.MultiChannel) Then
                            If Instance < 1 Then
                                If IsAEONEnergyPowerStrip(ztest) = True Then

                                    GoTo DoneProcessing
                                End If
                            End If
                        End If
                    End If


                    ' HAIL and Application status frames concern the node as a whole, so they are
                    ' mapped to the root device. All other frames go through
                    ' Find_Device_From_Frame_Received, which is given the endpoint and payload and
                    ' picks the device record for them.
                    If Command_Class = Types.HAIL Then
                        zd = Find_Root_Device_Using_ZWave_NodeID(NodeID)

                    ElseIf Command_Class = Types.Application Then

                        zd = Find_Root_Device_Using_ZWave_NodeID(NodeID)
                        If zd IsNot Nothing Then
                            ' An Application status frame from a device matching this
                            ' scene-controller model check is dropped before any further work is
                            ' done.
                            If IsCooperSceneController(zd) = True Then GoTo DoneProcessing
                        End If

                    Else
                        zd = Find_Device_From_Frame_Received(NodeID, Instance, PayLoad)
                    End If

                    ' No device matched the frame. The root device is fetched again so that frames
                    ' certain models are known to send without a matching record can be dropped
                    ' silently; each of those cases ends at DoneProcessing without writing an
                    ' error.
                    Dim temp As clsZWaveDevice = Nothing
                    If zd Is Nothing Then
                        temp = Nothing
                        Try
                            temp = Find_Root_Device_Using_ZWave_NodeID(NodeID)
                        Catch ex As Exception
                            temp = Nothing
                        End Try

                        If temp IsNot Nothing Then
                            If temp.ZWData IsNot Nothing Then
                                If PayLoad(0) = &H32 AndAlso PayLoad(1) = &H2 Then

                                    'Fall out on the root instance of devices from manufacturer &H86.
                                    If Instance < 1 Then
                                        If temp.ZWData IsNot Nothing Then
                                            If temp.ZWRoot.Manufacturer_ID = &H86 Then GoTo DoneProcessing
                                        End If
                                    End If

                                    ' The Length > 3 guard keeps byte 3 in range. Worked example:
                                    ' byte 2 = &H21 gives &H21 And 31 = 1, and byte 3 = &H4A gives
                                    ' &H4A And &H18 = &H08, so the frame is dropped. With byte 3 =
                                    ' &H52 the mask gives &H10, and the frame is not caught by
                                    ' this check.
                                    If IsAEONMicroEnergySwitch(temp) = True Then
                                        If PayLoad.Length > 3 Then
                                            'If PayLoad(2) & &H1F = &H1 (electric meter)
                                            'and the precision is 1, then fall out.
                                            If ((PayLoad(2) And 31) = &H1) Then
                                                If ((PayLoad(3) And &H18) = &H8) Then
                                                    'PayLoad(3) & &H18 holds the precision.  This can be 0, 1 or 2
                                                    'So it will return 0, 8 or 16.  If it's 8, we fall out.
                                                    GoTo DoneProcessing
                                                End If
                                            End If
                                        End If
                                    ElseIf IsAEONHomeEnergyMeterG2(temp) = True Then

                                        ' The firmware warning is held back while the device's
                                        ' HomeSeer record has fewer than 6 associated devices; in
                                        ' that case the frame is only dropped. Once written, the
                                        ' warning is not repeated because the flag is set right
                                        ' after it and is not cleared in this method.
                                        If AeonFlawNote = False Then

                                            If temp.HSDV IsNot Nothing AndAlso temp.HSDV.AssociatedDevices_Count(hs) < 6 Then GoTo DoneProcessing

                                            Util.LogWarning(" ============================================================================================")
                                            Util.LogWarning(" ============================================================================================")
                                            Util.LogWarning("  The Home Energy Meter G2 device (" & Util.DeviceName(temp) & ") has a firmware bug. ")
                                            Util.LogWarning("  ")
                                            Util.LogWarning(" This device attempted to send a METER REPORT, but the frame is too short to be processed.")
                                            Util.LogWarning(" HomeSeer is unable to receive most of the meter reports from this device.")
                                            Util.LogWarning(" Please contact Aeon Labs/Aeotec for a resolution to this problem.")
                                            Util.LogWarning(" ============================================================================================")
                                            Util.LogWarning(" ============================================================================================")

                                            AeonFlawNote = True
                                        End If

                                        'Fall out if it is the Home Energy Meter G2.  
                                        'Due to a bug in the firmware, it will sometimes send a meter report that is too small to process.
                                        'This lets us fall out no matter which instance of the device sends it in.
                                        GoTo DoneProcessing
                                    End If

                                ElseIf PayLoad(0) = &H43 AndAlso PayLoad(1) = &H3 Then

                                    'Fall out on short frames from manufacturer &H8.
                                    If PayLoad.Length < 5 AndAlso temp.ZWRoot.Manufacturer_ID = &H8 Then GoTo DoneProcessing

                                ElseIf temp.ZWData IsNot Nothing Then
                                    ' For any other frame, if the root device is listed as
                                    ' controlling this command class, the frame is dropped without
                                    ' logging.
                                    If temp.ZWRoot.CheckClass_Controlled(Command_Class) = True Then GoTo DoneProcessing
                                End If
                            End If
                        End If

                        ' The device is still unmatched. An error is written only when device
                        ' creation is not running, the frame is not a SceneActuatorConf report
                        ' (command 3), debug logging is on and the startup grace period has
                        ' passed. In every case the method then returns.
                        If zd Is Nothing Then
                            If Not Globals.CreatingDevices Then

                                If Command_Class = Types.SceneActuatorConf AndAlso PayLoad(1) = &H3 Then
                                    'Ignore this report if we are not looking for this CC yet....so we don't throw an error

                                Else

                                    ' Startup grace period. The first unmatched frame stamps
                                    ' gProgStartTime, since Nothing for a Date is its default
                                    ' value. Once 4.9999 minutes have passed, gProgStartDone
                                    ' latches True and is not tested again here. Example: with the
                                    ' first stamp at time T, a frame at T plus 299.99 seconds
                                    ' gives 4.99983 minutes and does not latch, while a frame at T
                                    ' plus 300 seconds does.
                                    If gProgStartDone = False Then
                                        If gProgStartTime = Nothing Then gProgStartTime = Date.Now
                                        If Date.Now.Subtract(gProgStartTime).TotalMinutes > 4.9999 Then gProgStartDone = True
                                    End If

                                    If gProgStartDone = True Then
                                        If gDebugLog = True Then
                                            Util.LogError("Node Change Event for Node " & NodeID.ToString & " on Network " & Me.MyNetwork.HomeID & ", CC=" & Command_Class.ToString & " but no valid devices were found. (" & ZWaveAPI.Debug_Frame(PayLoad) & ")")
                                        End If
                                    End If
                                End If


                            End If
                        End If

                        ' Returns without the exit log lines, because nothing was routed for this
                        ' frame.
                        Exit Sub
                    End If

                    ' From here zd is the device the frame belongs to, so its record can be used
                    ' directly.
                    If gDebugLog = True Then Util.LogDebugNC("Z-Wave Node Change PARENT=" & zd.PARENT.ToString & ", CHILD=" & Util.IIf(zd Is Nothing, "(Nothing)", Util.DeviceName(zd.dvRef)))

                    ' CheckPairs runs once for every frame that reached a device, before any class
                    ' routing.
                    CheckPairs(zd)

                    ' A Basic Set (command 1) is rewritten in place to a Basic Report (command 3).
                    ' Later branches then treat a device's Set like a Report. Because arrays are
                    ' reference types, the caller's array is changed as well.
                    If PayLoad(0) = 32 AndAlso PayLoad(1) = 1 Then
                        'Basic Command Class Change
                        PayLoad(1) = 3
                    End If

                    ' For a device flagged CCBasic, a Basic frame is rerouted to the device's own
                    ' CommandClass, and that class picks the branch below. The class stays Basic
                    ' for a scene controller or controller button whose value byte is 0, and for a
                    ' 3-byte frame. Example: 20 03 FF keeps Basic, while a 4-byte frame 20 03 FF
                    ' 00 from a device whose class is SwitchBinary is handled as SwitchBinary.
                    If zd.ZWData.CCBasic = True AndAlso Command_Class = Types.Basic Then
                        'The device is a basic command class device and we are dealing with the basic command class

                        If ((IsSceneController(zd) = True) Or (IsSceneControllerButton(zd) = True)) AndAlso (PayLoad.Length > 2 AndAlso PayLoad(2) = 0) Then

                        Else

                            If PayLoad.Length = 3 Then
                                'If the payload is 3 in length then something changed, but wasn't specified
                                'If that is the case, keep the command class as it is.
                            Else
                                Command_Class = zd.ZWData.CommandClass
                            End If

                        End If

                    Else  ' Note that all this rest of the code is dealing with the root level device and will never be on an association type
                        ' For a root that supports MultiChannelAssociation, a Basic frame from an
                        ' endpoint takes the class of the associated device whose
                        ' CommandClass_Instance equals Instance. Example: Basic from Instance 2,
                        ' with an associated device at instance 2 of class SwitchMultilevel, is
                        ' handled as SwitchMultilevel.
                        If Command_Class = Types.Basic Then
                            'The device is a MultiChannelAssociation 
                            If zd.ZWRoot.CheckClass(Types.MultiChannelAssociation) = True Then

                                If Instance > 0 Then
                                    'Test to determine if the 1) Root device supports the class and 2) Instance is not 0

                                    Dim Assoc_Devices() As clsZWaveDevice = Nothing
                                    ' If the lookup fails or returns no devices, the class stays
                                    ' Basic and the frame takes the Basic branch.
                                    Try
                                        Assoc_Devices = ZWave_Utils.Find_Associated_Devices_Device(zd.Node_ID, zd)
                                    Catch ex As Exception
                                        Assoc_Devices = Nothing
                                    End Try

                                    If Assoc_Devices IsNot Nothing Then
                                        If Assoc_Devices.Count > 0 Then
                                            ' Entries that are Nothing or have no Z-Wave data are
                                            ' skipped. The first device whose instance matches
                                            ' wins and ends the scan.
                                            For Each zd_test As clsZWaveDevice In Assoc_Devices
                                                If zd_test Is Nothing Then Continue For
                                                If zd_test.ZWData Is Nothing Then Continue For
                                                If zd_test.ZWData.CommandClass_Instance = Instance Then
                                                    Command_Class = zd_test.ZWData.CommandClass
                                                    Exit For
                                                End If
                                            Next
                                        End If

                                    End If

                                End If
                            End If

                        End If
                    End If 'ZWRootDevice.CCBasic is true AndAlso Command_Class = BASIC

                    ' Dispatch on the class, which may have been rewritten above. Most branches
                    ' hand the device, class, frame and frame instance to Set_New_Level_Enqueue;
                    ' the comments below note where the arguments or the route differ.
                    Select Case Command_Class
                        Case Types.Irrigation

                            Util.LogDebugNC("Calling SET_NEW_LEVEL Z-Wave Node Change HANDLING COMMAND CLASS: IRRIGATION")
                            Set_New_Level_Enqueue(zd, Command_Class, PayLoad, Instance)

                        Case Types.BarrierOperator

                            Util.LogDebugNC("Calling SET_NEW_LEVEL Z-Wave Node Change HANDLING COMMAND CLASS: BARRIER OPERATOR")
                            Set_New_Level_Enqueue(zd, Command_Class, PayLoad, Instance)

                        Case Types.CentralScene

                            Util.LogDebugNC("Calling SET_NEW_LEVEL Z-Wave Node Change HANDLING COMMAND CLASS: CENTRAL SCENE")
                            Set_New_Level_Enqueue(zd, Command_Class, PayLoad, Instance)

                        Case Types.ThermostatMode, Types.ThermostatOperatingState, Types.ThermostatSetpoint,
                             Types.ThermostatFanMode, Types.ThermostatFanState, Types.ThermostatSetback

                            Util.LogDebugNC("Calling SET_NEW_LEVEL Z-Wave Node Change HANDLING COMMAND CLASS: " & Command_Class.ToString)
                            Set_New_Level_Enqueue(zd, Command_Class, PayLoad, Instance)

                        Case Types.Alarm

                            Util.LogDebugNC("Calling SET_NEW_LEVEL Z-Wave Node Change HANDLING COMMAND CLASS: ALARM")

                            'Only Alarm Reports are passed on.
                            Select Case PayLoad(1)
                                Case &H5   ' Alarm Report
                                    Set_New_Level_Enqueue(zd, Command_Class, PayLoad, Instance)
                            End Select

                        Case Types.Application  'from a Z-Stick or some other weird controller like a GE fan
                            Util.LogDebugNC("Calling SET_NEW_LEVEL Z-Wave Node Change HANDLING COMMAND CLASS: APPLICATION STATUS")
                            If zd IsNot Nothing Then
                                If IsCooperSceneController(zd) = True Then
                                    Util.LogDebugNC("Application Status for Cooper Controller - Exiting NodeChangeEvent")
                                    Exit Sub
                                End If
                            End If
                            ' Passes the instance stored on the device record rather than the
                            ' Instance that came with the frame.
                            Set_New_Level_Enqueue(zd, Command_Class, PayLoad, zd.ZWData.CommandClass_Instance)

                        Case Types.MeterPulse

                            Util.LogDebugNC("Calling SET_NEW_LEVEL Z-Wave Node Change HANDLING COMMAND CLASS: METER PULSE")
                            Set_New_Level_Enqueue(zd, Command_Class, PayLoad, Instance)

                        Case Types.ClimateControlSchedule

                            Util.LogDebugNC("Calling SET_NEW_LEVEL Z-Wave Node Change HANDLING COMMAND CLASS: CLIMATE CONTROL SCHEDULE")
                            Set_New_Level_Enqueue(zd, Command_Class, PayLoad, Instance)

                        Case Types.SwitchBinary

                            Util.LogDebugNC("Calling SET_NEW_LEVEL Z-Wave Node Change HANDLING COMMAND CLASS: SWITCH BINARY")
                            Set_New_Level_Enqueue(zd, Command_Class, PayLoad, Instance)

                        Case Types.SwitchMultilevel
                            ' Start Level Change (command 4) and Stop Level Change (command 5)
                            ' bypass the queue and go to NodeChangeEvent_LevelChange; every other
                            ' multilevel command is enqueued.
                            Select Case PayLoad(1)
                                Case &H4
                                    ' A start frame needs at least 4 bytes because byte 3 carries
                                    ' the start level; a shorter frame is only logged.
                                    If PayLoad.Length < 4 Then
                                        Util.LogDebugNC("Switch Multilevel START Level Change did not have enough data in the frame to process.")

                                    Else

                                        Try

                                            Util.LogDebugNC("NodeChangeEvent being called from MULTILEVEL:SWITCH_MULTILEVEL_START_LEVEL_CHANGE of ApplicationCommandHandler")

                                            ' Bit &H40 of byte 2 sets UpDown and bit &H20 sets
                                            ' ReportIgnore. Example: byte 2 = &H60 sets both to
                                            ' True, while &H40 sets only UpDown. Byte 3 is passed
                                            ' as the level and byte 0 as the class.
                                            Dim UpDown As Boolean = (PayLoad(2) And &H40) <> 0
                                            Dim ReportIgnore As Boolean = (PayLoad(2) And &H20) <> 0

                                            NodeChangeEvent_LevelChange(NodeID, True, UpDown, ReportIgnore, PayLoad(3), PayLoad(0), Instance, PayLoad)

                                        Catch ex As Exception
                                            Util.LogError("In ApplicationCommandHandler MULTILEVEL_START_LEVEL_CHANGE: " & ex.Message)
                                        End Try
                                    End If
                                Case &H5
                                    Try
                                        Util.LogDebugNC("NodeChangeEvent being called from MULTILEVEL:SWITCH_MULTILEVEL_STOP_LEVEL_CHANGE of ApplicationCommandHandler")
                                        ' A stop frame carries no direction or level, so False and
                                        ' Nothing are passed. An exception in either level-change
                                        ' call is logged and ends handling of this frame.
                                        NodeChangeEvent_LevelChange(NodeID, False, False, False, Nothing, PayLoad(0), Instance, PayLoad)
                                    Catch ex As Exception
                                        Util.LogError("In ApplicationCommandHandler MULTILEVEL_STOP_LEVEL_CHANGE: " & ex.Message)
                                    End Try

                                Case Else
                                    Util.LogDebugNC("Calling SET_NEW_LEVEL Z-Wave Node Change HANDLING COMMAND CLASS: SWITCH MULTILEVEL")
                                    Set_New_Level_Enqueue(zd, Command_Class, PayLoad, Instance)
                            End Select

                        Case Types.DoorLock

                            Util.LogDebugNC("Calling SET_NEW_LEVEL Z-Wave Node Change HANDLING COMMAND CLASS: DOOR LOCK")
                            Set_New_Level_Enqueue(zd, Command_Class, PayLoad, Instance)

                        Case Types.DoorLockLogging
                            Util.LogDebugNC("Calling SET_NEW_LEVEL Z-Wave Node Change HANDLING COMMAND CLASS: DOOR LOCK LOGGING")
                            Set_New_Level_Enqueue(zd, Command_Class, PayLoad, Instance)

                        Case Types.Lock
                            Util.LogDebugNC("Calling SET_NEW_LEVEL Z-Wave Node Change HANDLING COMMAND CLASS: LOCK")
                            Set_New_Level_Enqueue(zd, Command_Class, PayLoad, Instance)

                        Case Types.Meter

                            Util.LogDebugNC("Calling SET_NEW_LEVEL Z-Wave Node Change HANDLING COMMAND CLASS: METER")
                            Set_New_Level_Enqueue(zd, Command_Class, PayLoad, Instance)

                        Case Types.SensorAlarm

                            Util.LogDebugNC("Calling SET_NEW_LEVEL Z-Wave Node Change HANDLING COMMAND CLASS: SENSOR ALARM")
                            Set_New_Level_Enqueue(zd, Command_Class, PayLoad, Instance)

                        Case Types.SensorBinary

                            Util.LogDebugNC("Calling SET_NEW_LEVEL Z-Wave Node Change HANDLING COMMAND CLASS: SENSOR BINARY")
                            Set_New_Level_Enqueue(zd, Command_Class, PayLoad, Instance)

                        Case Types.SensorMultilevel

                            Util.LogDebugNC("Z-Wave Node Change HANDLING COMMAND CLASS: SENSOR MULTILEVEL - CHECKING PAYLOAD")
                            ' As for Application status, the instance comes from the device
                            ' record, not from the frame.
                            Set_New_Level_Enqueue(zd, Command_Class, PayLoad, zd.ZWData.CommandClass_Instance)

                        Case Types.SceneActuatorConf

                            Util.LogDebugNC("Calling SET_NEW_LEVEL Z-Wave Node Change HANDLING COMMAND CLASS: SCENE ACTUATOR CONF")
                            ' Both the class and the instance come from the device record, so the
                            ' frame is queued under the device's own class rather than under
                            ' SceneActuatorConf.
                            Set_New_Level_Enqueue(zd, zd.ZWData.CommandClass, PayLoad, zd.ZWData.CommandClass_Instance)

                        Case Types.HAIL

                            ' A status request goes out only for a valid node that IgnoreHAIL does
                            ' not exclude and that is not one of the two controller models checked
                            ' here. The request is made through the device's own API.
                            Util.LogDebugNC("Node change received HAIL from " & NodeID.ToString & ", " & Util.DeviceName(zd.dvRef))
                            If ZWave_Utils.ValidNode(NodeID) Then
                                If IgnoreHAIL(NodeID) = False Then
                                    If IsCooperSceneController(zd) = True Or IsLevitonWallController(zd) Then

                                        Util.LogDebugNC("HAIL Ignored from node " & NodeID.ToString & ", device is a controller (" & Util.DeviceName(zd.dvRef) & ")")

                                    Else
                                        Util.LogDebugNC("Received HAIL from " & NodeID.ToString & ", requesting status.")
                                        zd.API.Request_Node_Level(zd, True, False)
                                    End If
                                End If
                            End If

                        Case Types.Battery

                            Util.LogDebugNC("Calling SET_NEW_LEVEL Z-Wave Node Change HANDLING COMMAND CLASS: BATTERY")
                            Set_New_Level_Enqueue(zd, Command_Class, PayLoad, Instance)

                        Case Types.SceneActivation, Types.SceneActivationSet  'Assume that the instance is the scene ID # on a scene activation

                            Util.LogDebugNC("Z-Wave Node Change HANDLING COMMAND CLASS: SCENE ACTIVATION")

                            'Used for Scene Activation CC Class Initiated Scenes

                            Dim NewSceneNumber As Byte = PayLoad(2)
                            Dim SceneSendControllerButtonOn As Boolean = False

                            If IsLevitonWallController(zd) Then

                                If NewSceneNumber <> LastSceneSet Then
                                    SceneSendControllerButtonOn = True
                                End If

                            Else
                                SceneSendControllerButtonOn = True
                            End If

                            If SceneSendControllerButtonOn = False Then GoTo DoneProcessing

                            Try
                                ' HomeSeer scene triggers are checked with the network HomeID and
                                ' the scene number before any device is updated. A failure here is
                                ' logged and does not stop device handling. Scene 0 still reaches
                                ' the trigger check; only the info message skips it.
                                If HSPI.CheckSceneTrigger(MyNetwork().HomeID, NewSceneNumber) = True Then
                                    Util.LogInfo("Z-Wave scene " & NewSceneNumber.ToString & " on Network " & MyNetwork().HomeID & " triggered HomeSeer event(s).")
                                End If
                            Catch ex As Exception
                                Util.LogError("Exception in NodeChangeEvent calling CheckSceneTrigger for Scene ID " & NewSceneNumber.ToString & " on Network " & MyNetwork.HomeID & ": " & ex.Message)
                            End Try

                            If NewSceneNumber <> 0 Then
                                Util.LogInfo("Received a Scene Activation for Scene ID " & NewSceneNumber.ToString)
                            End If


                            ' The panic button model is set to 255, the key fob model gets the
                            ' scene number as its value (scene 3 sets value 3), and the remote
                            ' model records the scene and queues the frame. All three ignore scene
                            ' 0. Every other device goes through the per-child matching below.
                            If IsAeonPanicButton(zd) Then
                                'This is an Aeon Emergency Panic button.
                                'We will set the level of this device to 255.
                                If NewSceneNumber > 0 Then Util.UpdateValueMarkChange(zd, 255, "")

                            ElseIf IsAeonKeyFob(zd) Then

                                If NewSceneNumber > 0 Then Util.UpdateValueMarkChange(zd, NewSceneNumber, "")

                            ElseIf IsAeonMinimote(zd) Then
                                'This device is a minimote
                                If NewSceneNumber > 0 Then
                                    LastSceneSet = NewSceneNumber
                                    LastSceneLevel = 255
                                    Set_New_Level_Enqueue(zd, zd.ZWData.CommandClass, PayLoad, zd.ZWData.CommandClass_Instance)
                                End If

                            Else

                                ' Every device record of the node is scanned, and zd is reassigned
                                ' to each in turn, so after the loop zd refers to the last child.
                                ' If the node has no records, processing ends.
                                Dim AllChildren() As clsZWaveDevice = Nothing
                                Try
                                    AllChildren = Find_Devices_Using_ZWave_NodeID(NodeID)
                                Catch ex As Exception
                                    AllChildren = Nothing
                                End Try

                                If AllChildren Is Nothing Then GoTo DoneProcessing
                                If AllChildren.Count < 1 Then GoTo DoneProcessing

                                For Each zdChild As clsZWaveDevice In AllChildren
                                    zd = zdChild
                                    Dim SceneNumber As Byte

                                    Util.LogDebugNC("Checking device " & Util.DeviceName(zd.dvRef) & " for matching Scene IDs to scene: " & NewSceneNumber.ToString)

                                    'NOTE: A device with an association of SceneActivationSet (CCAssoc = 45/0x2D)
                                    ' will get scene # reports from the physical device.

                                    If MyNetwork() IsNot Nothing AndAlso MyNetwork.NodeSupportsClass(zd, Zensys.ZWave.CommandClasses.Types.SceneActivationSet) Then

                                        Dim zscene As clsZWScene = Nothing
                                        ' The scene configured on the child is compared with the
                                        ' received one. Values below 1 mean the child has no
                                        ' scene, and that child is skipped.
                                        SceneNumber = Get_Scene_Number_From_Device(zd)

                                        If SceneNumber < 1 Then Continue For

                                        ' A matching child has its scene recorded as on
                                        ' (LastSceneLevel 255) and the frame is queued under the
                                        ' child's own class and instance. A manual scene with
                                        ' entries turns each entry with a delay of at least 1 into
                                        ' a one-shot HomeSeer event; a saved scene is only logged.
                                        If SceneNumber = NewSceneNumber Then

                                            LastSceneSet = NewSceneNumber
                                            LastSceneLevel = 255
                                            Set_New_Level_Enqueue(zd, zd.ZWData.CommandClass, PayLoad, zd.ZWData.CommandClass_Instance)

                                            If zd.ZWData.Scene IsNot Nothing AndAlso zd.ZWData.Scene.IsManual = True Then
                                                If zd.ZWData.Scene.Count > 0 Then
                                                    For Each cSceneData As clsZWSceneData In zd.ZWData.Scene.AllSceneData_Array
                                                        'cSceneData IS WHAT WE NEED TO GET The delay from and add to our special event object

                                                        If cSceneData Is Nothing Then
                                                            'Do nothing
                                                        Else
                                                            ' We are going to look for delays in this scene data and put them into delayed event entries.

                                                            ' First make sure that the frame has a positive delay in it.
                                                            If cSceneData.Delay < 1 Then
                                                                'Do nothing
                                                            Else

                                                                ' Find the device.
                                                                Dim zdDelayed As clsZWaveDevice = Find_First_Device_Using_ZWave_NodeID(cSceneData.NodeID)

                                                                ' Entries whose target node has no device record are
                                                                ' skipped, and no event is created for them.
                                                                If zdDelayed Is Nothing Then
                                                                    ' Do nothing
                                                                Else
                                                                    'Find the control that matches the scene level and put it in the event
                                                                    Dim myDelayedEvent As Integer = 0

                                                                    ' One event is created per delayed entry and marked
                                                                    ' to delete itself after it fires, so repeated
                                                                    ' activations do not leave events behind. The target
                                                                    ' device's control list is then searched for a
                                                                    ' control that matches the entry's level.
                                                                    myDelayedEvent = hs.NewEventGetRef(Util.DeviceName(zdDelayed) & " (Delayed Action)", "Delayed Z-Wave Device Actions", "")
                                                                    Dim RefTime As Date
                                                                    Dim Delay As Integer = cSceneData.Delay

                                                                    hs.DeleteAfterTrigger_Set(myDelayedEvent)

                                                                    Dim controlEvent As CAPI.CAPIControl = Nothing
                                                                    Dim collection As CAPI.CAPIControl() = hs.CAPIGetControlEx(zdDelayed.dvRef, False)
                                                                    Dim controlFound As Boolean = False

                                                                    Try
                                                                        Level1 = cSceneData.Level
                                                                    Catch ex As Exception
                                                                        controlFound = True
                                                                    End Try

                                                                    If controlFound = False Then
                                                                        For Each controlEvent In collection
                                                                            If controlEvent Is Nothing Then
                                                                                Continue For
                                                                            End If

                                                                            ' Matching uses the level as text. 255 or 99 picks
                                                                            ' the control labelled ON, 100 picks ON LAST LEVEL,
                                                                            ' and 0 picks the control with value 0. Any other
                                                                            ' level picks a range control that contains it, or a
                                                                            ' control whose label contains dim and whose value
                                                                            ' equals the level. The first match ends the search.
                                                                            ' Example: level 50 matches a range control from 1
                                                                            ' to 98.
                                                                            Dim temps As String = cSceneData.Level.ToString

                                                                            Select Case (temps)
                                                                                Case "255", "99"
                                                                                    If controlEvent.Label.Trim.ToUpper = "ON" Then
                                                                                        controlFound = True
                                                                                    Else
                                                                                        Continue For
                                                                                    End If

                                                                                    Exit For

                                                                                Case "100"

                                                                                    If controlEvent.Label.Trim.ToUpper = "ON LAST LEVEL" Then
                                                                                        controlFound = True
                                                                                    Else
                                                                                        Continue For
                                                                                    End If

                                                                                    Exit For

                                                                                Case "0"
                                                                                    If controlEvent.ControlValue = 0 Then
                                                                                        controlFound = True
                                                                                    Else
                                                                                        Continue For
                                                                                    End If

                                                                                    Exit For
                                                                                Case Else

                                                                                    'Handle dim controls
                                                                                    Select Case controlEvent.ControlType
                                                                                        Case HomeSeerAPI.Enums.CAPIControlType.ValuesRange
                                                                                            If controlEvent.Range Is Nothing Then
                                                                                                Continue For
                                                                                            Else
                                                                                                If Level1 >= controlEvent.Range.RangeStart And Level1 <= controlEvent.Range.RangeEnd Then
                                                                                                    controlFound = True
                                                                                                Else
                                                                                                    Continue For
                                                                                                End If
                                                                                            End If

                                                                                            Exit For

                                                                                        Case Else

                                                                                            If Util.StringIsNullOrEmpty(controlEvent.Label) Then
                                                                                                Continue For
                                                                                            ElseIf controlEvent.Label.ToLower.Contains("dim") And Convert.ToInt32(controlEvent.ControlValue) = cSceneData.Level = True Then
                                                                                                controlFound = True
                                                                                                Exit For

                                                                                            Else
                                                                                                Continue For
                                                                                            End If

                                                                                    End Select

                                                                            End Select

                                                                        Next

                                                                        ' A matching control becomes the event's action. If
                                                                        ' AddDeviceActionToEvent returns a non-empty error,
                                                                        ' the event is removed again. Otherwise a time
                                                                        ' trigger is set Delay seconds from now; for
                                                                        ' example, a delay of 30 fires about 30 seconds
                                                                        ' after the scene was received.
                                                                        If controlFound = True Then

                                                                            Dim ec As String = ""
                                                                            ec = hs.AddDeviceActionToEvent(myDelayedEvent, controlEvent)
                                                                            If ec Is Nothing Then ec = ""

                                                                            If String.IsNullOrEmpty(ec.Trim) = False Then
                                                                                Util.LogError("Error invoking HomeSeer device action for non-scene devices.  Returned error is " & ec)
                                                                                hs.DeleteEventByRef(myDelayedEvent)
                                                                            Else
                                                                                If Delay > 0 Then
                                                                                    'This is an appreciable delay and should be triggered
                                                                                    ' by a time trigger on the event
                                                                                    RefTime = System.DateTime.Now.AddSeconds(Delay)

                                                                                    hs.EventSetTimeTrigger(myDelayedEvent, RefTime)
                                                                                Else
                                                                                    hs.TriggerEventByRef(myDelayedEvent)
                                                                                End If

                                                                            End If
                                                                        Else
                                                                            ' No control matched the entry's level, so the new
                                                                            ' event is deleted and nothing is scheduled for this
                                                                            ' entry.
                                                                            hs.DeleteEventByRef(myDelayedEvent)
                                                                        End If 'If controlFound = True Then
                                                                    End If  ' If controlFound = False then
                                                                End If 'If zdDelayed Is Nothing Then
                                                            End If  '  If cSceneData.Delay < 1 Then 
                                                        End If 'If cSceneData Is Nothing Then
                                                    Next 'For Each cSceneData As clsZWSceneData In zd.ZWData.Scene.AllSceneData_Array 
                                                End If 'If zd.ZWData.Scene.Count > 0 Then 

                                            ElseIf zd.ZWData.Scene IsNot Nothing AndAlso zd.ZWData.Scene.IsManual = False Then
                                                ' A saved scene is only reported, and only when
                                                ' logging is allowed for this device.
                                                If Util.OKToLog(zd) = True Then
                                                    Util.LogInfo(Util.DeviceName(zd) & " is running Z-Wave Saved Scene " & zd.ZWData.Scene.SceneName)
                                                End If

                                            End If ' If zd.ZWData.Scene IsNot Nothing AndAlso zd.ZWData.Scene.IsManual = True Then 
                                        Else
                                            ' The child's scene number differs from the received
                                            ' one. If the child is the wall controller model and
                                            ' its value is 255, a SetLevelData is built from the
                                            ' child's own class, frame and instance and passed
                                            ' directly to Set_New_Level_Real_CC_SCENE_OFF,
                                            ' bypassing the queue.
                                            If zd.devValue = 255 Then
                                                'Look up the device to see if it is the leviton controller.
                                                If IsLevitonWallController(zd) = True Then
                                                    Util.LogDebugNC("Calling SET_NEW_LEVEL from NodeChangeEvent for SCENE ON")
                                                    Dim NewLevelData As New SetLevelData
                                                    NewLevelData.zd = zd
                                                    NewLevelData.ccType = zd.ZWData.CommandClass
                                                    NewLevelData.Frame = PayLoad
                                                    NewLevelData.Instance = zd.ZWData.CommandClass_Instance
                                                    Set_New_Level_Real_CC_SCENE_OFF(NewLevelData, zd)
                                                End If

                                            End If
                                        End If
                                    End If 'If MyNetwork.NodeSupportsClass(zd, Zensys.ZWave.CommandClasses.Types.SceneActivationSet) Then 


                                Next 'For Each zd As clsZWaveDevice In AllChildren 
                            End If  ' IsAeonPanicButton


                        Case Types.Basic

                            Util.LogDebugNC("Z-Wave Node Change HANDLING COMMAND CLASS: BASIC")

                            ' For the parent record of one manufacturer and product combination
                            ' with sub type 99, any Basic frame triggers a request for all of its
                            ' levels without waiting. The Basic handling below still runs
                            ' afterwards.
                            If zd.PARENT = True Then

                                If zd.ZWRoot.Manufacturer_ID = &H1E Then
                                    'Manufacturer ID = 30
                                    If zd.ZWRoot.Manufacturer_Prod_Type = 2 And zd.ZWRoot.Manufacturer_Prod_ID = 1 Then

                                        If zd.ZWData.ccs_SubType = 99 Then

                                            'Request the levels of the device.
                                            zd.API.App.GetAllLevels(zd, ZW_ConstantsEnums.eWaitOrNot.NoWait, False, True)

                                        End If

                                    End If

                                End If

                            End If


                            ' Basic Get (command 2) means the device is asking for a level. A
                            ' reply is sent to the node through the interface returned by
                            ' DM.GetNodeIF, using the transport flags captured at the start. No
                            ' reply is sent if no interface is found.
                            If PayLoad(0) = &H20 And PayLoad(1) = &H2 Then

                                Dim NodeAPI As ZWaveAPI = Nothing
                                Dim tempData() As Byte = Nothing
                                Dim RealLevel As Byte = Nothing

                                'This is for older Basic devices, including the Leviton light paddle and key fob.
                                'They request a level from us and we report back.
                                If (zd.ZWRoot.Manufacturer_ID = &H1A And zd.ZWRoot.Manufacturer_Prod_Type = &H5342) Or
                                   (zd.ZWRoot.Manufacturer_ID = &H7A And zd.ZWRoot.Manufacturer_Prod_Type = &H2 And zd.ZWRoot.Manufacturer_Prod_ID = &H1) Or
                                   (zd.ZWRoot.Manufacturer_ID = &H7A And zd.ZWRoot.Manufacturer_Prod_Type = &H1 And zd.ZWRoot.Manufacturer_Prod_ID = &H2) Or
                                   (zd.ZWRoot.Manufacturer_ID = &H7A And zd.ZWRoot.Manufacturer_Prod_Type = &H1 And zd.ZWRoot.Manufacturer_Prod_ID = &H4) Then

                                    ' For the listed manufacturer and product combinations, the
                                    ' reply reflects the device's HomeSeer value: 0 when the value
                                    ' is below 1 or invalid, otherwise &HFF. Example: a devValue
                                    ' of 40 replies FF, and a devValue of 0 replies 0.
                                    Util.LogDebugNC("Z-Wave Node Change HANDLING COMMAND CLASS: BASIC - DEVICE REQUESTING LEVEL")

                                    'Leviton Remote Device Operation
                                    If zd.devValue < 1 Or Util.DeviceInvalidValue(zd.dvRef) Then
                                        RealLevel = 0
                                    Else
                                        RealLevel = &HFF
                                    End If
                                    Dim BasicFrame() As Byte
                                    BasicFrame = Zensys.ZWave.FrameGenerator.Zw_BasicReportFrame(RealLevel)
                                    NodeAPI = DM.GetNodeIF(NodeID, MyNetwork().HomeID)
                                    If NodeAPI IsNot Nothing Then NodeAPI.MASTER_Send_Data(NodeID, -1, BasicFrame, False, Nothing, Nothing, tempData, False, SecureFlag, CRC16Flag, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False)

                                Else

                                    ' All other devices get a fixed Basic Report of 255, built as
                                    ' bytes 32, 3, 255, whatever the device's current value is.
                                    Util.LogDebugNC("Z-Wave Node Change HANDLING COMMAND CLASS: BASIC - DEVICE REQUESTING LEVEL (RESPOND ON)")

                                    'Basic - Response Return level.
                                    Dim PayLoad1(2) As Byte
                                    PayLoad1(0) = 32
                                    PayLoad1(1) = 3
                                    PayLoad1(2) = 255
                                    NodeAPI = DM.GetNodeIF(NodeID, MyNetwork().HomeID)
                                    If NodeAPI IsNot Nothing Then NodeAPI.MASTER_Send_Data(NodeID, -1, PayLoad1, False, Nothing, Nothing, tempData, False, SecureFlag, CRC16Flag, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False)
                                End If
                            Else

                                ' Only Basic Set and Basic Report reach NodeChangeEvent_SetLevel;
                                ' any other Basic command ends here without action.
                                If PayLoad(1) = 1 Or PayLoad(1) = 3 Then
                                    'Send all Basic_set and basic_report on as if they were a switch_multilevel_report
                                    Util.LogDebugNC("Z-Wave Node Change HANDLING COMMAND CLASS: BASIC - BASIC SET or REPORT")
                                    NodeChangeEvent_SetLevel(zd, NodeID, PayLoad)
                                End If

                            End If

                        Case Else

                            ' Classes not listed above are handed unchanged to
                            ' NodeChangeEvent_SetLevel together with the raw frame.
                            Util.LogDebugNC("Z-Wave Node Change HANDLING COMMAND CLASS: BASIC - FALL THROUGH CALL")
                            NodeChangeEvent_SetLevel(zd, NodeID, PayLoad)

                    End Select


                End If
            End If

        Catch Exception As ThreadAbortException

        Catch ex As Exception
            ' Thread aborts are caught separately above and not logged, and the runtime raises
            ' them again at the end of that Catch. Any other exception is logged with its message,
            ' and execution continues to the exit log.
            Util.LogError("Z-Wave Node Level Change experienced an error(): " & ex.Message)
        End Try

' The label sits outside the Try, so jumps from inside it leave the Try normally. It is reached by
' every filter, by normal completion and after a logged exception.
DoneProcessing:
        Util.LogDebugNC("Z-Wave Node Change EXIT")

        Util.LogDebugNC("Z-Wave --------------------------------------------------------------------------------------------------------------------------------------------------------------")


    End Sub

#End Region

End Class

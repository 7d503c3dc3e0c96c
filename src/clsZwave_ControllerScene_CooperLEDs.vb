Imports System.Threading
Imports Scheduler
Imports HomeSeerAPI
Imports Zensys.ZWave
Imports Zensys.ZWave.Managed

Partial Friend Class clsZwave

#Region "SCENE CONTROLLER FEATURES"

    ''' <summary>
    ''' Runs or undoes the scene tied to controller device zd and returns True when at least one
    ''' device was commanded or queued. The scene is first looked up by name on the network; if that
    ''' lookup gives nothing to do, the scene data stored on zd itself is used. dstat receives the
    ''' result codes of the sends, and No_Queue is passed unchanged to every send.
    ''' </summary>
    Friend Function Execute_ZWave_Controller_Scene(ByRef zd As clsZWaveDevice, ByVal Activate As Boolean,
                                                   ByRef SEND_OPTIONS As Long, ByRef dstat As Integer,
                                                   ByVal No_Queue As Boolean) As Boolean

        ' A missing device returns False at once, with nothing logged.
        If zd Is Nothing Then Return False

        ' Zlist collects every target, Zlist_raw only nodes that receive one shared scene
        ' activation, and the NonScene lists the nodes that are sent a level directly. The _SW and
        ' _DIM lists split each group by binary or multilevel switch support, which decides later
        ' whether per-type commands can be used.
        Dim Zlist As List(Of ZW_ConstantsEnums.ScenePair) = New List(Of ZW_ConstantsEnums.ScenePair)
        Dim Zlist_raw As List(Of ZW_ConstantsEnums.ScenePair) = New List(Of ZW_ConstantsEnums.ScenePair)
        Dim Zlist_SW As List(Of ZW_ConstantsEnums.ScenePair) = New List(Of ZW_ConstantsEnums.ScenePair)
        Dim Zlist_DIM As List(Of ZW_ConstantsEnums.ScenePair) = New List(Of ZW_ConstantsEnums.ScenePair)

        ' Comma-separated node IDs, for example "5,12,20", handed to Set_Scene_Activate and
        ' written to the log.
        Dim MyScenesString As String = ""
        Dim MyNonScenesString As String = ""

        Dim DoSomething As Boolean = False
        Dim Zlist_NonScene As List(Of ZW_ConstantsEnums.ScenePair) = New List(Of ZW_ConstantsEnums.ScenePair)
        Dim Zlist_NonScene_SW As List(Of ZW_ConstantsEnums.ScenePair) = New List(Of ZW_ConstantsEnums.ScenePair)
        Dim Zlist_NonScene_DIM As List(Of ZW_ConstantsEnums.ScenePair) = New List(Of ZW_ConstantsEnums.ScenePair)

        Util.LogDebug("Controller Scene: Start")

        Dim S As ZW_ConstantsEnums.ScenePair

        Try
            ' The loop never repeats. It only gives Exit Do a block to leave, and every Exit Do
            ' drops into the manual path after the loop instead of returning.
            Do Until 1 = 2

                ' Only scenes not marked manual and with a non-blank name take the named path.
                If zd.ZWData.Scene.IsManual = False AndAlso
                        (String.IsNullOrEmpty(zd.ZWData.Scene.SceneName.Trim) = False) Then

                    'this scene is a named scene, and it should be configured by the zwave network
                    'look the scene up
                    Dim sD As clsZWScene = Nothing
                    Dim SD_SceneData As clsZWSceneData = Nothing

                    Try
                        ' A lookup that throws is treated the same as a scene that does not exist,
                        ' so control moves on to the manual path.
                        sD = MyNetwork.Scene_Get(zd.ZWData.Scene.SceneName.Trim)
                    Catch ex As Exception
                        sD = Nothing
                    End Try
                    If sD Is Nothing Then Exit Do

                    Util.LogDebug("Controller Scene: Valid Scene")

                    If sD.AllSceneData_Array Is Nothing Then Exit Do
                    If sD.AllSceneData_Array.Length < 1 Then Exit Do

                    'at this point the scene is valid, activate it

                    Dim SceneID As Integer = -1
                    ' HomeScene is preferred over AspireScene, and each is accepted only within 1
                    ' to 255. For example, HomeScene 0 with AspireScene 40 gives 40. When neither
                    ' fits, a free ID is fetched and saved into HomeScene, so later calls take the
                    ' first branch.
                    If (sD.HomeScene > 0) And (sD.HomeScene < 256) Then
                        SceneID = sD.HomeScene
                    ElseIf (sD.AspireScene > 0) And (sD.AspireScene < 256) Then
                        SceneID = sD.AspireScene
                    Else
                        'no valid scene ID has been saved for this scene, so need to find a free ID
                        'from the primary controller
                        sD.HomeScene = FindFreeSceneID()
                        SceneID = sD.HomeScene
                        'save the scene now
                        DoDBConfigItem(Util.DBDoWhat.SaveZWScene, sD, 0)
                    End If
                    ' An unusable ID ends the call with False here, without trying the manual
                    ' path.
                    If (SceneID < 1) Or (SceneID > 255) Then
                        Util.LogError("Could not activate saved scene " & sD.SceneName & ", the Scene ID is invalid.")
                        Return False
                    End If
                    'ok so now navigate to the associated devices
                    'the node must support scene actuator configuration, otherwise it is
                    'handled as a non-scene device by level
                    Dim zdThis As clsZWaveDevice = Nothing
                    ' Each member is resolved to its device. Members whose device cannot be found
                    ' are skipped without a log entry.
                    For i As Integer = 0 To sD.AllSceneData_Array.Length - 1
                        SD_SceneData = sD.AllSceneData_Array(i)
                        If SD_SceneData Is Nothing Then Continue For
                        zdThis = Nothing

                        Try
                            zdThis = DM.Device_Get(SD_SceneData.dvRef)
                        Catch ex As Exception
                            zdThis = Nothing
                        End Try

                        If zdThis Is Nothing Then Continue For
                        ' The class test runs on ZWRoot, so support on the node as a whole decides
                        ' the group, not the member's own instance.
                        If zdThis.ZWRoot.CheckClass(CommandClasses.Types.Scene_Actuator_Configuration) Then

                            'SCENE actuator config capable
                            If String.IsNullOrEmpty(MyScenesString) Then
                                MyScenesString = zdThis.Node_ID.ToString
                            Else
                                MyScenesString &= "," & zdThis.Node_ID.ToString
                            End If
                            ' S is reset for each member so no Level or Instance carries over from
                            ' the previous one. Scene-capable entries get no Level, because only
                            ' the scene ID is sent to them on activation and 0 on deactivation.
                            S = Nothing
                            S.zd = zdThis
                            S.Node = zdThis.Node_ID
                            If zdThis.ZWData IsNot Nothing Then
                                S.Instance = zdThis.ZWData.CommandClass_Instance
                            End If
                            Zlist.Add(S)
                            Zlist_raw.Add(S)

                            'save for later
                            If zdThis.ZWRoot.CheckClass(CommandClasses.Types.Multi_Level_Switch) Then
                                Zlist_DIM.Add(S)
                            ElseIf zdThis.ZWRoot.CheckClass(CommandClasses.Types.Binary_Switch) Then
                                Zlist_SW.Add(S)
                            End If

                            DoSomething = True

                        Else

                            'build a list of NON-SCENE devices to be setup
                            'these devices will need SetLevel calls directly
                            'also put them in another list
                            If String.IsNullOrEmpty(MyNonScenesString) Then
                                MyNonScenesString = zdThis.Node_ID.ToString
                            Else
                                MyNonScenesString &= "," & zdThis.Node_ID.ToString
                            End If
                            S = Nothing
                            S.zd = zdThis
                            S.Node = zdThis.Node_ID
                            ' A level is stored only for non-scene devices, because they are set
                            ' one by one to this value.
                            S.Level = SD_SceneData.Level
                            If zdThis.ZWData IsNot Nothing Then
                                S.Instance = zdThis.ZWData.CommandClass_Instance
                            End If
                            Zlist_NonScene.Add(S)

                            If zdThis.ZWRoot.CheckClass(CommandClasses.Types.Multi_Level_Switch) Then
                                Zlist_NonScene_DIM.Add(S)
                            ElseIf zdThis.ZWRoot.CheckClass(CommandClasses.Types.Binary_Switch) Then
                                Zlist_NonScene_SW.Add(S)
                            End If
                            Zlist.Add(S)

                            DoSomething = True

                        End If

                    Next

                    'ok lets go
                    If Zlist_raw.Count > 0 Then
                        If Activate Then
                            Util.LogDebug("Activating CONTROLLER SAVED scene " & SceneID.ToString &
                                                     " on nodes " & MyScenesString & " to Level " & If(SD_SceneData IsNot Nothing, SD_SceneData.Level.ToString, "") &
                                                     " at Ramp Rate " & sD.RampRate.ToString)
                            dstat = Set_Scene_Activate(MyScenesString, SceneID, sD.RampRate, No_Queue)
                            DoSomething = True
                        End If
                    End If

                    'send all of the non-scene devices, too, BY LEVEL, not by scene id
                    If (Zlist_NonScene IsNot Nothing) AndAlso (Zlist_NonScene.Count > 0) Then
                        If Activate Then
                            ' Per-type commands are used only when every non-scene device is a
                            ' binary or a multilevel switch. For example, three devices with one
                            ' switch and one dimmer give 2, not 3, so all three get Basic Set
                            ' instead.
                            If Zlist_NonScene.Count = (Zlist_NonScene_SW.Count + Zlist_NonScene_DIM.Count) Then
                                ' Each device is sent separately with its own level and its result
                                ' is added to dstat. An exception on one device is swallowed, so
                                ' the rest are still sent.
                                For Each S In Zlist_NonScene
                                    Try
                                        Util.LogDebug("Activating CONTROLLER SAVED scene " & SceneID.ToString &
                                                              " on non-Scene device node " & S.Node.ToString & " to Level " & S.Level.ToString)
                                        Dim SSW As New List(Of ZW_ConstantsEnums.ScenePair)
                                        SSW.Add(S)
                                        If S.zd.ZWRoot.CheckClass(CommandClasses.Types.Multi_Level_Switch) Then
                                            dstat += Set_SwitchMultilevel_Real(S.Level, SSW, No_Queue)
                                        Else
                                            dstat += Set_SwitchBinary_Real(S.Level, SSW, No_Queue)
                                        End If
                                        DoSomething = True
                                    Catch ex As Exception
                                    End Try
                                Next
                            Else
                                For Each S In Zlist_NonScene
                                    Try
                                        Util.LogDebug("Activating CONTROLLER SAVED scene " & SceneID.ToString &
                                                              " on non-Scene device node " & S.Node.ToString & " to Level " & S.Level.ToString)
                                        Dim SSW As New List(Of ZW_ConstantsEnums.ScenePair)
                                        SSW.Add(S)
                                        dstat += Set_Basic_Real(S.Level, SSW, No_Queue)
                                        DoSomething = True
                                    Catch ex As Exception
                                    End Try
                                Next
                            End If
                        End If
                    End If

                    ' Deactivation sends 0 to both groups. Each send overwrites dstat, so it ends
                    ' up holding the result of the last command sent.
                    If Not Activate Then
                        'undo the scene devices and the non-scene devices
                        If Zlist.Count > 0 Then
                            Util.LogDebug("De-Activating CONTROLLER SAVED scene " & SceneID.ToString &
                                                              " on nodes " & MyScenesString)
                            If Zlist_raw.Count > 0 Then
                                ' The same rule applies here: one binary and one multilevel send
                                ' only if every scene device fell into a switch list, otherwise a
                                ' single Basic Set 0 goes to all of them.
                                If Zlist_raw.Count = (Zlist_SW.Count + Zlist_DIM.Count) Then
                                    'one action result for switches
                                    If Zlist_SW.Count > 0 Then
                                        dstat = Set_SwitchBinary_Real(0, Zlist_SW, No_Queue)
                                    End If
                                    'one action result for dimmers
                                    If Zlist_DIM.Count > 0 Then
                                        dstat = Set_SwitchMultilevel_Real(0, Zlist_DIM, No_Queue)
                                    End If
                                Else
                                    'one action result for all
                                    dstat = Set_Basic_Real(0, Zlist_raw, No_Queue)
                                End If
                            End If

                            'set off the non-scene associated
                            If Zlist_NonScene.Count > 0 Then
                                If Zlist_NonScene.Count = (Zlist_NonScene_SW.Count + Zlist_NonScene_DIM.Count) Then
                                    If Zlist_NonScene_SW.Count > 0 Then
                                        dstat = Set_SwitchBinary_Real(0, Zlist_NonScene_SW, No_Queue)
                                    End If
                                    If Zlist_NonScene_DIM.Count > 0 Then
                                        dstat = Set_SwitchMultilevel_Real(0, Zlist_NonScene_DIM, No_Queue)
                                    End If
                                Else
                                    'one action result for all
                                    dstat = Set_Basic_Real(0, Zlist_NonScene, No_Queue)
                                End If
                            End If
                            DoSomething = True
                        End If
                    End If

                    ' After the scene commands, the indicator bit is set on zd and on every other
                    ' device in the same network whose HomeScene equals SceneID. An exception in
                    ' this part, such as a network that is not found, reaches the outer Catch and
                    ' returns False even though the scene commands were already sent.
                    If IsCooperSceneController(zd) Then
                        Set_Cooper_LEDs(zd, Activate, False, No_Queue)

                        'do special handling for cooper here
                        Dim myList As List(Of clsZWaveDevice) = Nothing
                        Dim zN As clsZWNetwork_V3dot0 = DM.Network_Get(zd.ZWRoot.HomeIDRaw)
                        myList = zN.MyDevices

                        For Each zd1 As clsZWaveDevice In myList
                            If zd1 Is Nothing Then Continue For
                            If zd1.ZWData.Scene IsNot Nothing Then
                                ' With And both tests always run. Excluding zd's own dvRef
                                ' prevents its LED from being set twice.
                                If (zd1.ZWData.Scene.HomeScene = SceneID) And (Not zd1.dvRef = zd.dvRef) Then
                                    Set_Cooper_LEDs(zd1, Activate, False, No_Queue)
                                End If
                            End If
                        Next
                    End If

                    ' The call returns only when something was done. Otherwise the stored scene on
                    ' zd is tried in the manual path below.
                    If DoSomething Then Return True Else Exit Do

                End If

                Exit Do
            Loop
        Catch ex As Exception
            ' Any exception in the named path ends the call here, and the manual path is not
            ' tried.
            Util.LogError("Executing saved Z-Wave scene for " & Util.DeviceName(zd) & " : " & ex.Message)
            Return False
        End Try

        Util.LogDebug("Controller Scene: Manual")

        ' DoSomething is cleared so that only the manual path's own actions decide its result.
        DoSomething = False

        'do it the old fashioned way if we have to
        'call the local scene on the node holding the controller 
        'all devices must be instances of the same endpoint of the same master node!
        Try
            ' Only Zlist, Zlist_NonScene and Zlist_raw are reused below. The _SW and _DIM lists
            ' are not read in this path.
            Zlist.Clear()
            Zlist_NonScene.Clear()
            Zlist_raw.Clear()

            MyScenesString = ""
            MyNonScenesString = ""

            ' The manual path needs a HomeScene of 1 to 255 on zd. Any other value sends nothing
            ' and the function returns False.
            If (zd.ZWData.Scene.HomeScene > 0) And
               (zd.ZWData.Scene.HomeScene < 256) Then

                Dim SceneID As Integer = zd.ZWData.Scene.HomeScene
                Dim RampRate As Integer = zd.ZWData.Scene.RampRate
                'so now its time to spin thru the remaining devices and prepare them for saved scene activation

                'ok so now navigate to the associated devices
                'the node must support scenes or must support 
                'basic control OFF->0
                If zd.ZWData.Scene.Count > 0 Then
                    ' Each stored member falls into one of three cases. With zero delay and a node
                    ' other than the controller, it is either a direct-level device or part of the
                    ' scene. With a positive delay, it gets a delayed On or Off control. A member
                    ' on the controller's node with zero delay gets nothing.
                    For Each SD_SceneData As clsZWSceneData In zd.ZWData.Scene.AllSceneData_Array
                        If SD_SceneData Is Nothing Then Continue For

                        'if the node ID is the controller and the delay is zero then DONT DO IT otherwise device
                        'gets locked in weird state
                        If (SD_SceneData.NodeID <> zd.API.CTRL_Node) And (SD_SceneData.Delay < 1) Then

                            'don't do the controller 
                            If SD_SceneData.NonSceneCapable Or (SceneID = 0) Then
                                'build a list of NON-SCENE devices to be setup MINUS THE CONTROLLER
                                'these devices will need SetLevel calls directly
                                'also put them in another list

                                If String.IsNullOrEmpty(MyNonScenesString) Then
                                    MyNonScenesString = SD_SceneData.NodeID.ToString
                                Else
                                    MyNonScenesString &= "," & SD_SceneData.NodeID.ToString
                                End If
                                S = Nothing
                                ' If the node ID cannot be read, the node stays 0 and no level is
                                ' stored. If only the level cannot be read, it falls back to 99.
                                Try
                                    S.Node = SD_SceneData.NodeID
                                Catch ex As Exception
                                    S.Node = 0
                                End Try
                                If S.Node > 0 Then
                                    Try
                                        S.Level = SD_SceneData.Level
                                    Catch ex As Exception
                                        S.Level = 99
                                    End Try
                                End If
                                Try
                                    ' The instance is looked up only when dvRef is above 1.
                                    ' Otherwise Instance keeps its default value.
                                    If SD_SceneData.dvRef > 1 Then
                                        Dim zDev As clsZWaveDevice = Nothing
                                        Try
                                            zDev = DM.Device_Get(SD_SceneData.dvRef)
                                        Catch ex As Exception
                                            zDev = Nothing
                                        End Try
                                        If zDev IsNot Nothing AndAlso zDev.ZWData IsNot Nothing Then
                                            S.Instance = zDev.ZWData.CommandClass_Instance
                                        End If
                                    End If
                                Catch ex As Exception
                                End Try
                                Zlist_NonScene.Add(S)
                                Zlist.Add(S)

                                DoSomething = True
                            Else

                                'build a list of SCENES to be setup
                                'also put them in a separate list
                                If String.IsNullOrEmpty(MyScenesString) Then
                                    MyScenesString = SD_SceneData.NodeID.ToString
                                Else
                                    MyScenesString &= "," & SD_SceneData.NodeID.ToString
                                End If
                                S = Nothing
                                Try
                                    S.Node = SD_SceneData.NodeID
                                Catch ex As Exception
                                End Try
                                Try
                                    If SD_SceneData.dvRef > 1 Then
                                        Dim zDev As clsZWaveDevice = Nothing
                                        Try
                                            zDev = DM.Device_Get(SD_SceneData.dvRef)
                                        Catch ex As Exception
                                            zDev = Nothing
                                        End Try
                                        If zDev IsNot Nothing AndAlso zDev.ZWData IsNot Nothing Then
                                            S.Instance = zDev.ZWData.CommandClass_Instance
                                        End If
                                    End If
                                Catch ex As Exception
                                End Try
                                Zlist_raw.Add(S)
                                Zlist.Add(S)

                                DoSomething = True

                            End If
                        Else
                            ' Delay is counted in seconds. For example, Delay 5 queues the
                            ' device's "On" control, or "Off" when deactivating, to run 5 seconds
                            ' from now. Only the first device found for the node is used, and the
                            ' stored level is not applied.
                            If SD_SceneData.Delay > 0 Then 'Could be 0 if was created from homeseer only, also allows to target specific device(s) if 2 or more on same node
                                Dim SD As clsZWaveDevice = Nothing
                                Try
                                    SD = Find_First_Device_Using_ZWave_NodeID(SD_SceneData.NodeID)
                                Catch ex As Exception
                                    SD = Nothing
                                End Try
                                If SD IsNot Nothing Then
                                    Dim h_ccOn As HomeSeerAPI.CAPI.CAPIControl = Nothing
                                    Try
                                        ' The control is found by its label text. If no matching
                                        ' control exists nothing is queued, but DoSomething is
                                        ' still set below.
                                        h_ccOn = hs.CAPIGetSingleControl(SD.dvRef, True, Util.IIf(Activate, "On", "Off"), False, False)
                                    Catch ex As Exception
                                        h_ccOn = Nothing
                                    End Try
                                    If h_ccOn IsNot Nothing Then
                                        Dim DEO As New DelayedExecute_Obj
                                        DEO.CC = h_ccOn
                                        Dim rttime As DateTime = DateTime.Now.AddSeconds(SD_SceneData.Delay)
                                        DEO.RunAt = rttime
                                        DelayedExecute_EnQueue(DEO)
                                    End If
                                    DoSomething = True 'ensure sets this flag to avoid Command not found message in log
                                End If
                            End If
                        End If
                    Next
                End If

                ' When there are no scene-capable members, dstat is set to 0, and this also
                ' happens during deactivation.
                If Zlist_raw.Count > 0 Then
                    Try
                        If Activate Then
                            Util.LogDebug("Activating CONTROLLER MANUAL scene " & SceneID.ToString &
                                                 " on nodes " & MyScenesString & " at Ramp Rate " & RampRate.ToString)
                            dstat = Set_Scene_Activate(MyScenesString, SceneID, RampRate, No_Queue)
                            DoSomething = True
                        End If
                    Catch ex As Exception

                        Util.LogError("Executing manual Z-Wave scene (dstat=" & dstat.ToString & ") for " & Util.DeviceName(zd) & " : " & ex.Message)
                        ' A failed activation returns here, before any non-scene member is sent.
                        Return False
                    End Try
                Else
                    dstat = 0 ' didn't execute anything on primary controller so set to success
                End If

                'now do the non-scene associations
                'sent the NON-Scene-capable devices below
                If (Zlist_NonScene IsNot Nothing) AndAlso (Zlist_NonScene.Count > 0) Then
                    ' Unlike the named path, this path never chooses by device type. Each
                    ' non-scene member gets its own Basic Set at its stored level, and a failure
                    ' on one device is swallowed.
                    For Each S In Zlist_NonScene
                        Try
                            If Activate Then
                                Util.LogDebug("Activating CONTROLLER MANUAL scene " & SceneID.ToString &
                                                          " on non-Scene device node " & S.Node.ToString & " to Level " & S.Level.ToString)
                                Dim SSW As New List(Of ZW_ConstantsEnums.ScenePair)
                                SSW.Add(S)
                                dstat += Set_Basic_Real(S.Level, SSW, No_Queue)
                                DoSomething = True
                            End If
                        Catch ex As Exception
                        End Try
                    Next
                End If

                ' Deactivation sends a single Basic Set 0 to every member at once, scene and
                ' non-scene alike, and overwrites dstat. The two node strings are joined in the
                ' log with no separator.
                If Not Activate Then
                    'undo the scene devices and the non-scene devices in one action
                    If Zlist.Count > 0 Then
                        Util.LogDebug("De-Activating CONTROLLER MANUAL scene " & SceneID.ToString &
                                                      " on nodes " & MyScenesString & MyNonScenesString)

                        dstat = Set_Basic_Real(0, Zlist, No_Queue)

                        DoSomething = True
                    End If
                End If

                ' The indicator update is the same as in the named path, except that SceneID must
                ' also be nonzero.
                If IsCooperSceneController(zd) Then
                    Set_Cooper_LEDs(zd, Activate, False, No_Queue)

                    'do special handling for cooper here
                    Dim myList As List(Of clsZWaveDevice) = Nothing
                    Dim zN As clsZWNetwork_V3dot0 = DM.Network_Get(zd.ZWRoot.HomeIDRaw)
                    myList = zN.MyDevices

                    For Each zd1 As clsZWaveDevice In myList
                        If zd1 Is Nothing Then Continue For
                        If zd1.ZWData.Scene IsNot Nothing Then
                            If (SceneID <> 0) And (zd1.ZWData.Scene.HomeScene = SceneID) _
                        And (Not zd1.dvRef = zd.dvRef) Then
                                Set_Cooper_LEDs(zd1, Activate, False, No_Queue)
                            End If
                        End If
                    Next
                End If
                If DoSomething Then Return True
            End If

        Catch ex As Exception
            Util.LogError("Executing manual Z-Wave scene for " & Util.DeviceName(zd) & " (" & Util.Erl().ToString & "): " & ex.Message)
            Return False
        End Try
        ' This is reached when HomeScene is out of range or when no member led to any action.
        Return False

    End Function

    ''' <summary>
    ''' Queues QObj and starts one thread for it. Each thread runs DelayedExecute_Proc, which takes
    ''' whatever item is at the head of the queue, so threads and items are paired by the order they
    ''' are dequeued, not by which call queued them. A Nothing argument only sets up the
    ''' collections.
    ''' </summary>
    Friend Sub DelayedExecute_EnQueue(ByVal QObj As DelayedExecute_Obj)

        If DelayedExecute_Queue Is Nothing Then DelayedExecute_Queue = New Queue
        If DelayedExecute_Threads Is Nothing Then DelayedExecute_Threads = New List(Of Thread)

        If QObj Is Nothing Then
            Exit Sub
        Else
            DelayedExecute_Queue.Enqueue(QObj)
            Dim newThread As Threading.Thread = New Thread(AddressOf DelayedExecute_Proc)
            newThread.Name = "Delayed_Execute_Enqueued_" & Util.GTS()
            newThread.Start()
            DelayedExecute_Threads.Add(newThread)


            'Maintain thread list
            Dim thid As Integer = 0
            ' The pruning pass runs only while the list holds more than one thread. After a
            ' removal thid is not advanced, so the entry that shifted into that slot is checked
            ' next. For example, [dead, alive, new] loses index 0 and becomes [alive, new]; thid
            ' then moves 0 to 1 to 2 and the pass exits.
            Do
                If DelayedExecute_Threads.Count > 1 AndAlso thid < DelayedExecute_Threads.Count Then
                    Dim thrd As Thread = DelayedExecute_Threads(thid)
                    If thrd Is Nothing Then
                        'Remove dead threads from list
                        Try
                            DelayedExecute_Threads.RemoveAt(thid)
                        Catch ex As Exception

                        End Try
                        Continue Do
                    End If
                    If thrd.IsAlive = False Then
                        'Remove dead threads from list
                        Try
                            DelayedExecute_Threads.RemoveAt(thid)
                        Catch ex As Exception

                        End Try
                        Continue Do
                    Else
                        thid += 1
                        If thid >= DelayedExecute_Threads.Count Then Exit Do
                    End If
                Else
                    Exit Do
                End If
            Loop

        End If
    End Sub

    ''' <summary>
    ''' Runs one queued item: it takes the head of the queue, waits until the item's RunAt time,
    ''' then executes its control on the owning device.
    ''' </summary>
    Private Sub DelayedExecute_Proc()

        If DelayedExecute_Queue Is Nothing Then DelayedExecute_Queue = New Queue
        If DelayedExecute_Threads Is Nothing Then DelayedExecute_Threads = New List(Of Thread)

        ' A thread that finds the queue already empty exits without doing anything.
        If DelayedExecute_Queue.Count < 1 Then Exit Sub
        Dim QObj As DelayedExecute_Obj = Nothing
        Dim SleepEvent As Threading.ManualResetEvent = Nothing

        QObj = DelayedExecute_Queue.Dequeue()

        If QObj Is Nothing Then Exit Sub
        If QObj.CC Is Nothing Then Exit Sub

        Dim h_CCList As List(Of CAPI.CAPIControl)
        Dim SD As clsZWaveDevice

        ' An unset RunAt equals the default DateTime, and the item runs at once.
        If QObj.RunAt = Nothing Then
            'Run Immediately
        Else
            'Sleep until time to run
            Dim Dur As TimeSpan = QObj.RunAt.Subtract(DateTime.Now)
            ' A time that is already past, or less than a millisecond away, runs at once. For
            ' example, an item queued 5 seconds ahead whose thread gets here 2 seconds late waits
            ' about 3 seconds.
            If Dur.TotalMilliseconds < 1 Then
                'At or past target time, run immediately
            Else
                ' The event is never signalled, so WaitOne simply blocks this item's own thread
                ' for Dur.
                SleepEvent = New Threading.ManualResetEvent(False)
                SleepEvent.WaitOne(Dur, True)
                SleepEvent.Dispose()
            End If
        End If

        h_CCList = New List(Of CAPI.CAPIControl)
        h_CCList.Add(QObj.CC)
        SD = Nothing
        ' The control runs through the device's own API as a one-item list. If the device is no
        ' longer found, nothing is executed.
        SD = DM.Device_Get(QObj.CC.Ref)
        If SD IsNot Nothing Then
            SD.API.ExecNow_ZWave(h_CCList, False)
        End If

        ' Done is set whether or not the control was actually executed.
        QObj.Done = True

    End Sub

    ''' <summary>
    ''' Reads or changes the bit for this device's scene button in its node's indicator bitmask,
    ''' where button n uses bit n-1. In QueryOnly mode it returns that bit's state. Otherwise it
    ''' returns True once the new mask has been sent, and False on any check or lookup failure.
    ''' Activate is passed ByRef but is only read.
    ''' </summary>
    Friend Function Set_Cooper_LEDs(ByRef zd As clsZWaveDevice, ByRef Activate As Boolean, ByVal QueryOnly As Boolean, ByVal DoNotQueueCommand As Boolean) As Boolean
        Try
            If zd Is Nothing Then Return False
            If zd.API Is Nothing Then Return False

            'ask for the LED status even if we are turing the button OFF
            'this is to aide in ZUpdate device management
            If IsCooperSceneController(zd) Then
                If ZWave_Utils.InvalidNode(zd.Node_ID) Then Return False
                ' The current mask is read and waited for first, because the set writes the whole
                ' value and the other buttons' bits must be kept. A negative result means the read
                ' failed.
                Dim iOld As Integer = zd.API.App.INDICATOR_INDICATOR_GET_queued(zd.Node_ID, ZW_ConstantsEnums.eWaitOrNot.Wait, DoNotQueueCommand)

                If iOld < 0 Then
                    Util.LogWarning("LED Indicator action for " & Util.DeviceName(zd) &
                                            " could not be completed because the current state of the indicator could not be determined.")
                    Return False
                End If

                If QueryOnly Then
                    Try
                        ' For button 3 the mask is 2^2 = 4, so iOld &H15 (21) And 4 gives 4, which
                        ' is True. Button 0 gives 2^-1 = 0.5, which CLng rounds to 0, so the
                        ' result is False.
                        Return ((iOld And CLng(2 ^ (zd.ZWData.Scene_Button - 1))) <> 0)
                    Catch ex As Exception
                        Return False
                    End Try
                Else
                    'turn indicator on or off here
                    If Activate Then
                        'add to iOld
                        Select Case zd.ZWData.Scene_Button
                            ' The OR sets only this button's bit. A button outside 1 to 5 leaves
                            ' the mask as it was read, and that mask is still written back.
                            Case 1
                                iOld = iOld Or &H1
                            Case 2
                                iOld = iOld Or &H2
                            Case 3
                                iOld = iOld Or &H4
                            Case 4
                                iOld = iOld Or &H8
                            Case 5
                                iOld = iOld Or &H10
                        End Select
                    Else
                        'subtract from iOld
                        Select Case zd.ZWData.Scene_Button
                            Case 1
                                ' These literals are negative Integers with all bits set except
                                ' one, so the And clears only this button's bit. For example, &H15
                                ' with button 3 becomes &H11.
                                iOld = iOld And &HFFFFFFFE
                            Case 2
                                iOld = iOld And &HFFFFFFFD
                            Case 3
                                iOld = iOld And &HFFFFFFFB
                            Case 4
                                iOld = iOld And &HFFFFFFF7
                            Case 5
                                iOld = iOld And &HFFFFFFEF
                        End Select
                    End If
                    ' The full mask is written, so the bits of the other buttons stay as they were
                    ' read.
                    zd.API.App.INDICATOR_INDICATOR_SET_Queued(zd.Node_ID, iOld, DoNotQueueCommand)

                    ' The device value is set from the requested state, 255 "ON" or 0 "OFF", not
                    ' from a new read of the indicator.
                    If Activate Then
                        'need to set the value here
                        Util.UpdateValueMarkChange(zd, 255, "ON")
                    Else
                        'need to set the value here
                        Util.UpdateValueMarkChange(zd, 0, "OFF")
                    End If

                End If

            Else
                Util.LogError("Set Cooper LEDs called for non qualified device: " & Util.DeviceName(zd))
                Return False
            End If

        Catch ex As Exception
            Util.LogError("Setting Cooper LEDs (" & Activate.ToString & ") for " & Util.DeviceName(zd) & " : " & ex.Message)
            Return False
        End Try
        ' Only the set path reaches this line, because the query path returns earlier.
        Return True
    End Function

#End Region

End Class

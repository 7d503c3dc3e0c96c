' Holds the controller-level maintenance steps for one Z-Wave interface: a guarded refresh of
' controller and node protocol data, a factory reset of the controller, and the wrap-up after
' replication, inclusion or node removal. The wrap-up routines check m_replicationStatus, query
' the affected node, reload controller data through GetControllerInfo, sync devices through
' gZWave.Devices_00_Start, and then call Reset_Replication_Flags. Their progress and outcome go
' back through the ControllerFunction's Status list, ErrorString and Result.
' GetControllerInfo_SimpleUpdate shares the inCGI flag under GetControllerInfoLock so that only
' one refresh runs at a time. Many steps poll HSPI.mvarShutDown and abort when it is set.
Imports Scheduler
Imports HSZWLib
Imports System.Collections.Concurrent
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports Zensys.ZWave.GenericDevices
Imports System.Text

Partial Class ZWaveAPI

#Region "Publicly caleed Items"

    ''' <summary>
    ''' Returns True only when the whole sequence reaches its end. Any failed required wait, missing
    ''' network, shutdown or exception returns False. With ResetAllNodes, every LocalRoot entry has
    ''' Exists cleared before the init data request. Nodes 1 to 232 that are marked Exists when the
    ''' loop reaches them, plus the controller node, are then queried again. Without it, only
    ''' NodeAdded is queried, and only when it is valid and already has a LocalRoot entry.
    ''' </summary>
    Friend Function GetControllerInfo_SimpleUpdate(ResetAllNodes As Boolean, NodeAdded As Byte) As Boolean
        'Simply updates input information to Z-Wave Network
        ' Waits up to 3 seconds in 50 ms steps for another call to finish, and returns False
        ' rather than running two refreshes at once.
        ' Cleared again on both the success return and CloseOutError, so every exit after this
        ' point must go through one of them.
        Dim gotCGI As Boolean = False
        Dim swatch As New Stopwatch()
        swatch.Start()
        Do
            ' The test and the set happen inside one lock, so only one waiting caller can see
            ' inCGI as False and take it.
            SyncLock GetControllerInfoLock
                If Not inCGI Then
                    inCGI = True
                    gotCGI = True
                End If
            End SyncLock
            If gotCGI Then Exit Do
            ' For example, after roughly sixty 50 ms waits the elapsed time passes 3000 and the
            ' call gives up. inCGI is left alone here because this caller never set it.
            If swatch.ElapsedMilliseconds > 3000 Then Return False
            DoWait(50)
        Loop

        LogDebug(":  =============================================================")
        LogDebug(": PROCEDURE: GetControllerInfo_Simple - START")
        ' InitCheck becomes True when initTime was never set, or was set less than 2000 ms ago.
        ' Either case causes a 2-second pause before any command is sent.
        Dim InitCheck As Boolean = False
        Try
            'test to see if we are just now starting
            If initTime = Date.MinValue Then
                InitCheck = True
            ElseIf Date.Now.Subtract(initTime).TotalMilliseconds < 2000 Then
                InitCheck = True
            End If
            If HSPI.mvarShutDown Then GoTo CloseOutError
            If InitCheck Then DoWait(2000)
            ' If initTime is still unset after the pause, initialisation never happened, and the
            ' refresh aborts.
            If initTime = Date.MinValue Then GoTo CloseOutError
            ' Polls for the frame queue in 20 ms steps. x runs from 1 to 99, which gives about 2
            ' seconds at most before the check below aborts.
            If FramesQ Is Nothing Then
                Dim x As Integer = 0
                Do
                    DoWait(20)
                    x += 1
                    If HSPI.mvarShutDown Then GoTo CloseOutError
                Loop Until FramesQ IsNot Nothing Or x > 98
            End If
            If FramesQ Is Nothing Then GoTo CloseOutError
            ' Gives pending frames up to 99 waits of 10 ms, about 1 second, to drain. The refresh
            ' continues even if frames remain.
            If FramesQ.Count > 0 Then
                Dim icount As Integer = 0
                Do
                    DoWait(10)
                    If HSPI.mvarShutDown Then GoTo CloseOutError
                    icount += 1
                Loop Until FramesQ.Count < 1 Or icount > 98
            End If

            '----------------------------------------------------------------------------------------------
            LogDebug(": PROCEDURE: GetControllerInfo_Simple - MEMORY_GET_ID")
            ' A missing reply to the HomeID and node request is retried once, and only a second
            ' failure aborts.
            Dim ResponseKey As ZW_ConstantsEnums.ZW_Response_Frame_Keys = FUNC_ID_MEMORY_GET_ID(True)
            If Not WaitForFinish(ResponseKey, "GetControllerInfo_Simple", True, False) Then
                LogDebug(": The " & gFriendlyName & " interface did not respond to the request for the HomeID and Node - it may be disconnected or malfunctioning (4).")
                ResponseKey = FUNC_ID_MEMORY_GET_ID(True)
                If Not WaitForFinish(ResponseKey, "GetControllerInfo_Simple", True, False) Then
                    LogError(": The " & gFriendlyName & " interface did not respond to the request for the HomeID and Node - it may be disconnected or malfunctioning (5).")
                    GoTo CloseOutError
                End If
            End If
            Dim Net As clsZWNetwork_V3dot0 = Nothing
            Try
                ' Any exception from MyNetwork is treated the same as having no network.
                Net = MyNetwork()
            Catch ex As Exception
                Net = Nothing
            End Try
            Dim ds As clsZWDataManager.clsZWStuff = Nothing
            If Net IsNot Nothing Then ds = Net.GetStuff

            ' Clearing Exists before GET_INIT_DATA means the full loop below only requeries nodes
            ' that are flagged again after the init data arrives.
            If ResetAllNodes Then
                For z As Integer = 0 To LocalRoot.Length - 1
                    Try
                        If LocalRoot(z) IsNot Nothing Then LocalRoot(z).Exists = False
                    Catch ex As Exception
                    End Try
                Next
            End If
            'resave all the interface information in case something has changed after failure was detected, HomeID could have changed or something else with HSDEV or ZWNODE
            If HSPI.mvarShutDown Then GoTo CloseOutError
            '----------------------------------------------------------------------------------------------
            LogDebug(": PROCEDURE: GetControllerInfo_Simple - FUNC_ID_SERIAL_API_GET_INIT_DATA")
            ' Unlike the per-node protocol queries below, a failed init data request aborts the
            ' whole refresh.
            ResponseKey = FUNC_ID_SERIAL_API_GET_INIT_DATA()
            If Not WaitForFinish(ResponseKey, "GetControllerInfo_2", False, False) Then
                LogWarning("In Z-Wave init(A), no response getting initialization information.")
                GoTo CloseOutError
            End If

            ' The network and data manager are fetched again after the init data request, and both
            ' must be present to go on.
            Net = Nothing : ds = Nothing

            Try
                Net = MyNetwork()
            Catch ex As Exception
                Net = Nothing
            End Try
            If Net IsNot Nothing Then ds = Net.GetStuff

            If Net Is Nothing OrElse ds Is Nothing Then GoTo CloseOutError

            '----------------------------------------------------------------------------------------------
            If ResetAllNodes Then
                ' x is a Byte. After node 232 it becomes 233 and the loop ends, well below the
                ' Byte limit of 255.
                Dim x As Byte = 1
                Do
                    If HSPI.mvarShutDown Then GoTo CloseOutError
                    Try
                        ' The controller node always gets a LocalRoot entry, taken from the
                        ' network's ZWRoot if one exists or created new. It is therefore queried
                        ' even when its Exists flag is clear.
                        If x = CTRL_Node Then
                            If MyNetwork.ZWRoot(x) IsNot Nothing Then If LocalRoot(x) Is Nothing Then LocalRoot(x) = MyNetwork.ZWRoot(x)
                            If LocalRoot(x) Is Nothing Then LocalRoot(x) = New clsZWaveRoot_3dot0(CTRL_Node, CTRL_HomeIDRaw)
                        End If
                    Catch ex As Exception
                    End Try
                    If LocalRoot(x) IsNot Nothing Then
                        If LocalRoot(x).Exists Or x = CTRL_Node Then
                            LogDebug(": PROCEDURE: GetControllerInfo_Simple - FUNC_ID_ZW_GET_NODE_PROTOCOL_INFO for node " & x.ToString)
                            ResponseKey = FUNC_ID_ZW_GetNodeProtocolInfo(x, True)
                            ' The wait result is ignored, so a node that does not answer does not
                            ' stop the loop over the remaining nodes.
                            WaitForFinish(ResponseKey, "GetControllerInfo_Simple Node=" & x.ToString, False, False)
                        End If
                    End If
                    x += CByte(1)
                Loop Until x > 232
            Else
                If ValidNode(NodeAdded) Then
                    If LocalRoot(NodeAdded) IsNot Nothing Then
                        LogDebug(": PROCEDURE: GetControllerInfo_Simple - FUNC_ID_ZW_GET_NODE_PROTOCOL_INFO for node " & NodeAdded.ToString)
                        ResponseKey = FUNC_ID_ZW_GetNodeProtocolInfo(NodeAdded, True)
                        WaitForFinish(ResponseKey, "GetControllerInfo_Simple Node=" & NodeAdded.ToString, False, False)
                    End If
                End If

            End If

            ' Errors while rebuilding the node list are swallowed, so the refresh still reaches
            ' the main-interface check.
            Try
                Net.UpdateNodeList()
                Dim Ncount As Integer = Net.NodeCount
            Catch ex As Exception
            End Try
            If HSPI.mvarShutDown Then GoTo CloseOutError

            GetControllerInfo_CheckNodeInMain()

            '----------------------------------
            LogDebug(": PROCEDURE: GetControllerInfo_Simple - FINISHED OK")
            LogDebug(":  =============================================================")
            '----------------------------------

        Catch ex As Exception
            '----------------------------------
            LogDebug(": PROCEDURE: GetControllerInfo_Simple - FINISHED (ERROR): " & ex.Message)
            LogDebug(":  =============================================================")
            '----------------------------------
            GoTo CloseOutError
        End Try
        ' The success path must clear the flag itself because it returns before the label.
        inCGI = False
        Return True
' Every abort jumps here, including the one from the Catch, so inCGI is cleared on every failure
' after the flag was taken.
CloseOutError:
        inCGI = False
        '----------------------------------
        LogDebug(": PROCEDURE: GetControllerInfo_Simple - FINISHED (ERROR)")
        LogDebug(":  =============================================================")
        '----------------------------------
        Return False

    End Function

    ''' <summary>
    ''' Resets the controller to defaults, removes it from the data manager and clears LocalRoot.
    ''' Unless SimplyErase is set, it waits, reloads, and asks the main interface to remove this
    ''' controller's old node ID as failed. The final result is the result of
    ''' GetControllerInfo(True, NodeReset). An unrecognised reply to the default command shuts the
    ''' interface down and returns False.
    ''' </summary>
    Friend Function EraseController(NodeReset As Boolean, SimplyErase As Boolean, ProgramClasses As Boolean, ByRef Res As ControllerFunction) As Boolean
        LogInfo("Z-Wave Interface " & gFriendlyName & " (" & CTRL_Node.ToString & ") has been reset to its defaults.", Res)
        If MyNetwork() Is Nothing Then Return False
        ControllerResetState = ZW_ControllerConst.Controller_Reset_States.RESET_STARTING
        Dim ResponseKey As New ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim ds As clsZWDataManager.clsZWStuff = Nothing : ds = MyNetwork.GetStuff
        If ds Is Nothing Then Return False
        ' This controller's node ID is captured before the reset so it can be compared with the
        ' main interface's node ID and removed there afterwards.
        Dim GwayNode As Byte = CTRL_Node
        Dim HadMainNode As Boolean = False
        Dim oldMainIF As ZWaveAPI = Nothing
        ' With SimplyErase, the main interface lookup and the cleanup on the main interface are
        ' both skipped.
        If Not SimplyErase Then
            oldMainIF = ds.IFace_Get_ByIndex(0)
            If oldMainIF Is Nothing Then Return False
            ' HadMainNode is True only when the interface at index 0 is a different object from
            ' this one.
            If Not oldMainIF.Equals(Me) Then HadMainNode = True
        End If
        App.DEVICE_RESET_LOCALLY_DEVICE_RESET_LOCALLY_NOTIFICATION()
        ResetAssociations()
        ' The interface leaves the data manager before the reset command is sent. A failed removal
        ' returns before anything is sent to the hardware.
        If Not ds.IFace_Remove(CTRL_Node) Then Return False
        For x As Integer = 0 To LocalRoot.Length - 1
            LocalRoot(x) = Nothing
        Next
        ResponseKey = FUNC_ID_ZW_SetDefault()
        ' The reply's FuncID must be a known FUNC value. Otherwise the reset state is set to
        ' complete, the error is logged, and after 5 seconds this interface is shut down.
        If [Enum].IsDefined(GetType(Zensys.ZWave.Enums.FUNC), ResponseKey.FuncID) Then
            If Not WaitForFinish(ResponseKey, "EraseController_1", True, False) Then
                LogError(": The command to set the interface to its defaults failed.", Res)
                ControllerResetState = ZW_ControllerConst.Controller_Reset_States.RESET_FAILED
                Return False
            End If
            If Not SimplyErase Then
                ' A fixed 10-second pause comes before the controller is read back.
                DoWait(10000)
                ControllerResetState = ZW_ControllerConst.Controller_Reset_States.RESET_COMPLETE
                ' For these two models the full reload is skipped here. The GetControllerInfo call
                ' at the end of the function still runs for them.
                If Me.gInterface.ZModel = ZW_ConstantsEnums.ZwaveInterfaceModel.COOPER_ASPIRE_USB Or Me.gInterface.ZModel = ZW_ConstantsEnums.ZwaveInterfaceModel.SIGMA_UZB Then
                    'use simple routine to avoid loading extra node data information from the controller
                Else
                    GetControllerInfo(True, True)
                End If
                MyNetwork.UpdateNodeList()
                Dim Ncount As Integer = MyNetwork.NodeCount
            End If
        Else
            'something has failed, we don't know how to proceed.
            ControllerResetState = ZW_ControllerConst.Controller_Reset_States.RESET_COMPLETE
            LogError("A valid function return was not received from the ERASE API call - please restart the controller.", Res)
            DoWait(5000)
            ShutDown_ZWaveAPI()
            Return False
        End If
        If Not SimplyErase Then
            Globals.DM.IFStuff_Verify()
            If HadMainNode Then
                If oldMainIF IsNot Nothing Then
                    ' Cleanup runs only when the main interface's node ID differs from this
                    ' controller's saved node ID, and that saved ID is valid.
                    If Not GwayNode = oldMainIF.CTRL_Node Then
                        If ValidNode(GwayNode) Then
                            LogInfo("Removing old controller node from main interface...", Res)
                            ' The main interface is asked to remove this controller's old node ID
                            ' as a failed node.
                            ResponseKey = oldMainIF.Public_FUNC_ID_ZW_RemoveFailedNode(GwayNode, True, True, False)
                            ' The first wait's result is not used. The main interface reloads its
                            ' data only when the second wait reports success.
                            oldMainIF.WaitForFinish(ResponseKey, "EraseController_2", True, True)
                            If oldMainIF.WaitForFinish(ResponseKey, "EraseController_2", True, False) Then
                                oldMainIF.GetControllerInfo(True, True)
                                oldMainIF.MyNetwork.UpdateNodeList()
                            End If
                            Dim X As Integer = oldMainIF.MyNetwork.NodeCount
                        End If
                    End If
                End If
            End If
        End If
        ControllerResetState = ZW_ControllerConst.Controller_Reset_States.RESET_COMPLETE
        ' ControllerResetState is set to complete first, so the returned value depends only on
        ' this final reload.
        Return GetControllerInfo(True, NodeReset)
    End Function

    ''' <summary>
    ''' Queues a GET_CONTROLLER_INFO command aimed at this controller's node, wakes the queue worker
    ''' through ARE, and blocks for up to 60000 in WaitForCommandCompletion. The caller is not told
    ''' whether the command finished in time.
    ''' </summary>
    Friend Sub GetControllerInfoQueued()
        'Using a class level ARE, set a message on the command queue to call a command
        Dim zq As New zwque_entry
        zq.command_type = ZW_ConstantsEnums.command_type_values.GET_CONTROLLER_INFO
        zq.response_boolean = False
        zq.dest_nodeid = CTRL_Node
        zwCmdQ.Enqueue(zq)
        ARE.Set()
        WaitForCommandCompletion(zq, 60000)

    End Sub


#End Region

#Region "Variables and Objects General"
    'Class objects
#End Region

#Region "Private Properties Cooper Replication"
#End Region

#Region "Main Replication and Inclusion Vars"

#End Region

#Region "Private Functions"

    ''' <summary>
    ''' Puts the Cooper replication counters and flags back to their starting values.
    ''' m_replicationStatus is not changed. Each finish routine calls this only on its success path.
    ''' </summary>
    Friend Sub Reset_Replication_Flags()
        LogDebug("PROCEDURE: Reset Replication Flags")
        CooperReplication_Started = False
        CooperReplication_LocStat = False
        CooperReplication_Version = 0
        CooperReplication_Sync_Count = 0
        CooperReplication_Sync_Prior = 0
        CooperReplication_Ack_Count = 0
        CooperReplication_Ack_Prior = 0
        LogDebug("CooperReplication_Old/NewStartReceived-2: FALSE/FALSE")
        CooperReplication_NewStartReceived = False
        CooperReplication_OldStartReceived = False
    End Sub

    ''' <summary>
    ''' Proceeds only when m_replicationStatus is one of the four active replication stages. For a
    ''' nonzero, listening node it loads protocol info if needed, then decides from generic type and
    ''' manufacturer ID whether to skip the Cooper data exchange. It then either soft-resets and
    ''' reinitialises the controller or reloads node data, and syncs devices. It ends with status
    ''' APP_INFO_COMPLETE for Cooper controllers and REPLICATION_STARTED for others.
    ''' </summary>
    Friend Sub Replicate_or_AddNode_Finish(ByRef Res As ControllerFunction, ByRef TheNode As Byte, RepDirection As ZW_ConstantsEnums.transfer_modes)
        ' With no result object or no API target, the routine exits without setting Res.Result.
        If Res Is Nothing Then Exit Sub
        If Res.APITarget Is Nothing Then Exit Sub

        Dim sb As New StringBuilder
        Try
            ' Any other status makes the call fail, with the current status given in ErrorString.
            Select Case m_replicationStatus
                Case ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_STARTED,
                     ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_LEARNED_PROTOCOL_DONE,
                     ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_RECEIVE_APP_INFO,
                     ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_SEND_APP_INFO
                    'Proceed at appropriate stage of replication
                Case Else
                    'probably come in here due to a force finalize of replication process
                    Dim x = m_replicationStatus
                    LogDebug("Replicate_Finish_Proc exiting due to improper status: " & x.ToString)
                    Res.ErrorString = "The replication status is " & x.ToString & " which is unexpected at this stage of replication or node add/remove."
                    Res.Result = False
                    Return
            End Select
            If m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_RECEIVE_APP_INFO Then
                ' Receiving application data gets a 5-second pause before the node is inspected.
                DoWait(5000)
            End If
            Dim SkipCooperExchange As Boolean = False
            If MyNetwork() Is Nothing Then
                Res.ErrorString = "Replicate Finish error - could not get a reference to the Z-Wave Network"
                Res.Result = False
                Exit Sub
            End If
            Dim ResponseKey As ZW_ConstantsEnums.ZW_Response_Frame_Keys
            ' Node 0 skips the node inspection, so SkipCooperExchange stays False.
            If TheNode > 0 Then
                ' Only listening nodes are inspected, so a sleeping node leaves SkipCooperExchange
                ' False.
                If IsListening(TheNode) Then
                    If Not MyNetwork.Classes_Present(TheNode) Then
                        ' Protocol info is requested only when the node's classes are not yet
                        ' known, and the check below runs again after that request.
                        ResponseKey = FUNC_ID_ZW_GetNodeProtocolInfo(TheNode, False)
                        WaitForFinish(ResponseKey, "Replicate_Finish", True, False)
                    End If
                    If MyNetwork.Classes_Present(TheNode) Then
                        ' A node whose generic type is not GenericController sets SkipCooperExchange, so the
                        ' Cooper application data exchange is skipped. The status becomes
                        ' REPLICATION_APP_INFO_COMPLETE, so the reload path below is taken instead
                        ' of the soft reset path.
                        If LocalRoot(TheNode).GenericType <> Types.GenericController Then
                            SkipCooperExchange = True
                            m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_APP_INFO_COMPLETE
                        End If
                        Dim res0() As Byte = Nothing
                        Try
                            ' A failed or short manufacturer query is ignored, and
                            ' SkipCooperExchange keeps the value set from the generic type check.
                            res0 = App.MANUFACTURER_SPECIFIC_MANUFACTURER_SPECIFIC_GET(TheNode, True)
                            If res0 IsNot Nothing Then
                                If res0.Length > 3 Then
                                    ' The ID is read only when the reply is longer than 3 bytes
                                    ' and its first byte is 114.
                                    If res0(0) = 114 Then
                                        ' Indexes 2 and 3 form a big-endian 16-bit value, e.g.
                                        ' bytes 1 and 2 give 2 + 1 * 256 = 258. Any nonzero value
                                        ' other than 26 sets SkipCooperExchange, which skips the Cooper data
                                        ' exchange below and moves the status off
                                        ' REPLICATION_RECEIVE_APP_INFO.
                                        Dim MfgID As Integer = (res0(3) + (res0(2) * 256))
                                        If Not MfgID = 26 And MfgID > 0 Then
                                            SkipCooperExchange = True
                                            m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_APP_INFO_COMPLETE
                                        End If
                                    End If
                                End If
                            End If
                        Catch ex As Exception
                        End Try
                        ' LocalRoot(TheNode) is dereferenced here without a null check, after
                        ' Classes_Present has reported the node's classes.
                        Dim NodeInfo As String = ""
                        NodeInfo &= "Basic=" & BasicTypeName(LocalRoot(TheNode).BasicType)
                        NodeInfo &= ", Generic=" & GenericTypeName(LocalRoot(TheNode).GenericType)
                        NodeInfo &= ", Specific=" & SpecificTypeName(LocalRoot(TheNode).GenericType, LocalRoot(TheNode).SpecificType)
                        LogDebug("Node Info: " & NodeInfo)
                    End If
                End If
            End If
            '---------------------------------------------------------------------------------------------------------------------------------------
            If Res.CooperController And Not SkipCooperExchange Then
                LogDebug(" ")
                LogDebug("Replicate_Finish_Proc is STARTING Cooper Application Data Exchange")
                LogDebug(" ")
                ' The transfer direction picks the side: LAST_TRANSFER_SEND pushes Cooper data to
                ' the remote controller, and any other mode waits to receive it.
                If RepDirection = ZW_ConstantsEnums.transfer_modes.LAST_TRANSFER_SEND Then
                    Res.Status.Add("Starting to send Cooper Application Data to the Controller...")
                    Cooper_Remote_SendApplicationData(Res, TheNode)
                Else
                    Res.Status.Add("Waiting for the handheld controller to start sending Cooper Application Data...")
                    Cooper_Remote_ReceiveApplicationData(Res, TheNode)
                End If
            End If
            ' When the status is still REPLICATION_RECEIVE_APP_INFO, the controller is dropped
            ' from the data manager, LocalRoot is cleared, and the controller is soft-reset and
            ' reinitialised with 3-second pauses. Errors are swallowed.
            If m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_RECEIVE_APP_INFO Then
                Try
                    MyNetwork().GetStuff.IFace_Remove(CTRL_Node)
                    For x As Integer = 0 To LocalRoot.Length - 1
                        LocalRoot(x) = Nothing
                    Next
                    FUNC_ID_SERIAL_API_SOFT_RESET()
                    DoWait(3000)
                    InitProc()
                    DoWait(3000)
                Catch ex As Exception
                End Try

            Else
                ' For every other status, node data is reloaded and the data manager is verified
                ' instead of resetting.
                Res.Status.Add("Reloading (importing) node information...")
                GetControllerInfo(True, True)
                Try
                    Globals.DM.IFStuff_Verify()
                Catch ex As Exception
                End Try

            End If
            Res.Status.Add("Synchronizing node information with HomeSeer and creating new device(s) as necessary...")
            ' After the reset path, InitProc runs again and devices are synced for all nodes (node
            ' argument 0). Otherwise only TheNode is synced.
            If m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_RECEIVE_APP_INFO Then
                InitProc()
                gZWave.Devices_00_Start(True, Res, ZW_ConstantsEnums.SyncType.RECALL_NODE, , 0)
            Else
                gZWave.Devices_00_Start(True, Res, ZW_ConstantsEnums.SyncType.RECALL_NODE, , TheNode)
            End If
            Check_Devices()

            LogDebug(" ")
            LogDebug("Replicate_Finish_Proc is waiting after reloading controller info (2).")
            LogDebug(" ")
            '---------------------------------------------------------------------------------------------------------------------------------------
            If Res.CooperController And Not SkipCooperExchange Then
                LogDebug(" ")
                LogDebug("Cooper Controller Exchange TRUE")
                LogDebug(" ")
                ' For a receive, this block only adds a status line.
                If RepDirection = ZW_ConstantsEnums.transfer_modes.LAST_TRANSFER_RECEIVE Then
                    LogDebug(" ")
                    LogDebug("Last Replication was RECEIVE - calling Load Cooper Data")
                    LogDebug(" ")
                    Res.Status.Add("Loading the Application Data received from the Cooper controller...")
                End If
            End If
            '---------------------------------------------------------------------------------------------------------------------------------------
            If Res.CooperController Then
                m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_APP_INFO_COMPLETE
                Res.Status.Add("Finished with Replication and Application Data Exchange process.")
            Else
                m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_STARTED
                Res.Status.Add("Finished.")
            End If
            LogDebug("Reset Replication Flags Call 6")
            Reset_Replication_Flags()
            Res.Result = True
        Catch ex As Exception
            ' On an exception, Result is False and the replication flags are not reset.
            LogError("Exception in Replication Finish Proc: " & ex.Message)
            Res.Result = False
        End Try


    End Sub

    ''' <summary>
    ''' Uses the same status gate as Replicate_or_AddNode_Finish but has no Cooper data exchange.
    ''' For a nonzero, listening node it loads protocol info. When this controller is the network's
    ''' SIS, it sends the SIS node ID to the new node. It then syncs the node, reloads controller
    ''' data with one retry, verifies the data manager, and returns the status to
    ''' REPLICATION_STARTED.
    ''' </summary>
    Friend Sub Create_Inclusion_Finish(ByRef Res As ControllerFunction, ByRef TheNode As Byte, RepDirection As ZW_ConstantsEnums.transfer_modes)
        If Res Is Nothing Then Exit Sub
        If Res.APITarget Is Nothing Then Exit Sub

        Dim sb As New StringBuilder
        Try
            Select Case m_replicationStatus
                Case ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_STARTED,
                     ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_LEARNED_PROTOCOL_DONE,
                     ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_RECEIVE_APP_INFO,
                     ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_SEND_APP_INFO
                    'Proceed at appropriate stage of replication
                Case Else
                    'probably come in here due to a force finalize of replication process
                    Dim x = m_replicationStatus
                    LogDebug("Create_Inclusion_Finish exiting due to improper status: " & x.ToString)
                    Res.ErrorString = "The replication status is " & x.ToString & " which is unexpected at this stage of replication or node add/remove."
                    Res.Result = False
                    Return
            End Select

            If MyNetwork() Is Nothing Then
                Res.ErrorString = "Create Inclusion Finish error - could not get a reference to the Z-Wave Network"
                Res.Result = False
                Exit Sub
            End If
            If TheNode > 0 Then
                If IsListening(TheNode) Then
                    If Not MyNetwork.Classes_Present(TheNode) Then
                        Dim ResponseKey As ZW_ConstantsEnums.ZW_Response_Frame_Keys = FUNC_ID_ZW_GetNodeProtocolInfo(TheNode, False)
                        WaitForFinish(ResponseKey, "Replicate_Finish", True, False)
                    End If
                    If MyNetwork.Classes_Present(TheNode) Then
                        ' This status is only temporary, because the status is set to
                        ' REPLICATION_STARTED near the end of the routine.
                        m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_APP_INFO_COMPLETE
                        Dim NodeInfo As String = ""
                        NodeInfo &= "Basic=" & BasicTypeName(LocalRoot(TheNode).BasicType)
                        NodeInfo &= ", Generic=" & GenericTypeName(LocalRoot(TheNode).GenericType)
                        NodeInfo &= ", Specific=" & SpecificTypeName(LocalRoot(TheNode).GenericType, LocalRoot(TheNode).SpecificType)
                        LogDebug("Node Info: " & NodeInfo)
                    End If
                    ' The SIS ID is sent only when it has been read from the network and equals
                    ' this controller's node.
                    If MyNetwork.SISNodeIDRetrieved And MyNetwork.SISNodeID = CTRL_Node Then
                        LogInfo(" is sending its SIS Node ID to the controller at node " & TheNode.ToString, Res)
                        Dim ResponseKey3 As ZW_ConstantsEnums.ZW_Response_Frame_Keys = Nothing
                        ResponseKey3 = FUNC_ID_ZW_SendSUCID(TheNode, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK)
                        WaitForFinish(ResponseKey3, "SendSUCID to " & TheNode.ToString, True, False)
                        ' The reply frame is read even if the wait failed. A missing frame or
                        ' Error_Abort produces only a warning, not a failed result.
                        Dim cFrame = Response(ResponseKey3)
                        If cFrame Is Nothing OrElse cFrame.Error_Abort Then
                            LogWarning(" transmitted its SIS Node ID to Node " & TheNode.ToString & " but an error was reported by the protocol.  Thew new controller at node " &
                                           TheNode.ToString & " may be a secondary controller and not a secondary inclusion controller.", Res, "#D58000")
                        End If
                    End If
                End If
            End If

            Try
                ' Check_Devices runs on a thread pool thread, so it can overlap the device sync
                ' and the reload that follow.
                ThreadPool.QueueUserWorkItem(Sub() Check_Devices(), Me)
            Catch ex As Exception
            End Try
            ' Node 0 skips the device sync and goes straight to the reload.
            If TheNode > 0 Then
                Res.Status.Add("Synchronizing node information with HomeSeer and creating new device(s) as necessary...")
                gZWave.Devices_00_Start(True, Res, ZW_ConstantsEnums.SyncType.RECALL_NODE, , TheNode)
            End If
            Res.Status.Add("Reloading (importing) node information...")
            ' A failed reload is retried once after 2 seconds, and the retry's result is not
            ' checked.
            If Not GetControllerInfo(True, True) Then
                DoWait(2000)
                GetControllerInfo(True, True)
            End If
            LogDebug(" ")
            LogDebug("Create_Inclusion_Finish is waiting after reloading controller info (2).")
            LogDebug(" ")
            Try
                Globals.DM.IFStuff_Verify()
            Catch ex As Exception
            End Try
            m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_STARTED
            Res.Status.Add("Finished.")
            LogDebug("Reset Replication Flags Call 6-I")
            Reset_Replication_Flags()
            Res.Result = True
        Catch ex As Exception
            LogError("Exception in Create Inclusion Finish Proc: " & ex.Message)
            Res.Result = False
        End Try


    End Sub

    ''' <summary>
    ''' Reloads controller data, verifies the data manager, checks devices, syncs devices for the
    ''' whole network (node 0), and resets the replication flags. Unlike the other finish routines,
    ''' it does not check m_replicationStatus and does not set Res.Result on success. Only an
    ''' exception marks the result as failed.
    ''' </summary>
    Friend Sub Remove_Node_Finish(ByRef Res As ControllerFunction)

        If Res Is Nothing Then Exit Sub
        Try
            ' The status line is optional, so a failure to add it does not stop the reload.
            Try
                Res.Status.Add("Reloading (importing) node information...")
            Catch ex As Exception
            End Try
            GetControllerInfo(False, True)
            Try
                Globals.DM.IFStuff_Verify()
            Catch ex As Exception
            End Try
            Check_Devices()
            'Add new devices
            gZWave.Devices_00_Start(True, Res, ZW_ConstantsEnums.SyncType.RECALL_NODE, , 0)
            Reset_Replication_Flags()
        Catch ex As Exception
            Res.ErrorString = "Exception in Add_Remove_Node_Finish: " & ex.Message
            Res.Status.Add(Res.ErrorString)
            Res.Result = False
        End Try

    End Sub

    ''' <summary>
    ''' Passes every argument through to DS_RequestNodeNeighborUpdate_ProcessNode with an extra
    ''' True, so all ByRef outputs and the return value come from that call.
    ''' </summary>
    Friend Function RequestNodeNeighborUpdate_ProcessNode(ByRef dv As clsZWaveDevice, ByRef ErrorList As String, ByRef ContinueDoo As Boolean, ByRef RemoteIFUpdated As Boolean, ByRef ReturnRouteAdded As Boolean, ByRef TimeToWait As TimeSpan, SkipARR As Integer, Optional ByRef Res As ControllerFunction = Nothing) As ZW_ConstantsEnums.RNNU_ARR_Returns
        Return DS_RequestNodeNeighborUpdate_ProcessNode(dv, ErrorList, ContinueDoo, RemoteIFUpdated, ReturnRouteAdded, TimeToWait, SkipARR, True, Res)
    End Function

#End Region

End Class

' Runs the worker loop that takes Z-Wave work from the command queue, the indicator queue and the
' poll queue, along with the helpers around that loop. Other code puts zwque_entry items on zwCmdQ
' or zwPollDeviceQ, and InPollQueue reports whether a device already has a poll entry waiting.
' ExecThreadProc_Start_Check creates or replaces the worker thread. ExecThread_Proc picks one
' entry, dispatches on its command_type and writes Result, the response fields and completed back
' into that same entry object. Work that cannot run yet goes back to the tail of zwCmdQ through
' RequeueCommand, and callers can wait on an entry's completed flag with WaitForCommandCompletion;
' the shared state is the three queues, ARE, the CreatingDevices and InitFull flags and the
' entries themselves.
Imports Scheduler
Imports System.Threading
Imports HSCF.Serial
Imports HomeSeerAPI
Imports ZW_ConstantsEnums
Imports Zensys.ZWave.Enums
Imports System.Web.Script.Serialization
Imports System.Collections.Generic
Imports System.Collections.Concurrent

Partial Friend Class ZWaveAPI

    ''' <summary>
    ''' Reports whether the poll queue already holds an entry whose zd has the same dvRef as the
    ''' given device. A Nothing device, a missing queue or any exception all give False, and a
    ''' missing queue is created here as an empty one.
    ''' </summary>
    Friend Function InPollQueue(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        Try
            If zwPollDeviceQ Is Nothing Then
                zwPollDeviceQ = New ConcurrentQueue(Of zwque_entry)
                Return False
            End If
            Dim zq As zwque_entry = Nothing
            ' Enumerating a ConcurrentQueue walks a moment-in-time snapshot, so entries dequeued
            ' or added by other threads during the loop do not break it; entries without a zd are
            ' passed over.
            For Each zq In zwPollDeviceQ
                If zq.zd Is Nothing Then Continue For
                If zq.zd.dvRef = zd.dvRef Then Return True
            Next
            Return False
        Catch ex As Exception
            ' An exception while walking the queue is reported as not queued.
            Return False
        End Try
    End Function

#Region "EXEC THREAD and PROCESSING"

    ''' <summary>
    ''' Single consumer loop for the command, indicator and poll queues. It runs until the
    ''' plug-in shuts down (ShutdownIO) or the thread is aborted. Each pass handles at most one
    ''' entry, then restarts.
    ''' </summary>
    Friend Sub ExecThread_Proc()
        Dim sType As String = ""    'this is merely descriptive information for messaging and diagnostics use
        Dim CmdTimer As Stopwatch = Nothing
        Dim CreatingDevicesTimer As Stopwatch = Nothing
        Dim PollTimer As Stopwatch = Nothing
        Dim Resp As Response_Frame_Object = Nothing
        Dim key As ZW_Response_Frame_Keys
        Dim RespResult As Boolean
        Dim zq As zwque_entry
        Dim CIQ As clsZWCI_Data = Nothing

        ' The shutdown flag is tested only at the top of a pass, so a pass blocked inside
        ' WaitForFinish or a neighbor-update process finishes that work before the thread exits.
        Do Until HSPI.mvarShutDown
            Try
                ' When the controller object or the network is missing, everything below is
                ' skipped and the pass drops straight to the CreatingDevices trap and the short
                ' wait at the end.
                If gZWave IsNot Nothing AndAlso MyNetwork() IsNot Nothing Then

                    If PollTimer Is Nothing Then
                        PollTimer = New Stopwatch
                        PollTimer.Start()
                    End If
                    If CmdTimer Is Nothing Then CmdTimer = New Stopwatch
                    If Not PollTimer.IsRunning Then PollTimer.Start()

                    If CreatingDevicesTimer Is Nothing Then CreatingDevicesTimer = New Stopwatch


                    ' Only the indicator queue is created lazily here.
                    If zwCooperIndicatorQ Is Nothing Then zwCooperIndicatorQ = New ConcurrentQueue(Of clsZWCI_Data)

                    ' ZHealth_Start is called on every pass while the network's gZHealth flag is
                    ' set, not just once.
                    If MyNetwork().gZHealth AndAlso Not gZWave Is Nothing Then
                        gZWave.ZHealth_Start()
                    End If

                    ' CmdTimer restarts from zero on each pass where it is stopped, and it is
                    ' stopped again once a queue has been chosen. It therefore spans only the
                    ' selection step of the current pass.
                    If Not CmdTimer.IsRunning Then
                        CmdTimer.Reset()
                        CmdTimer.Start()
                    End If

                    ' Reached only when the network is available. Both queues must already
                    ' exist, because this loop never creates them. Indicator entries alone
                    ' also pass this check, so they are handled even when the poll queue is
                    ' empty.
                    If zwCmdQ.Count < 1 And zwPollDeviceQ.Count < 1 And zwCooperIndicatorQ.Count < 1 Then
                        'current nothing in the commands queue and nothing in the incoming commands list, so we wait for another event to happen
                    Else
                        ' CreatingDevicesTimer runs only while CreatingDevices is set. It starts
                        ' on the first busy pass that sees the flag and is cleared once the flag
                        ' drops, and it feeds the 15-minute trap after the Select.
                        If CreatingDevices Then
                            If Not CreatingDevicesTimer.IsRunning Then
                                CreatingDevicesTimer.Reset()
                                CreatingDevicesTimer.Start()
                            End If
                        Else
                            If CreatingDevicesTimer.IsRunning Then
                                CreatingDevicesTimer.Stop()
                                CreatingDevicesTimer.Reset()
                            End If
                        End If

                        'process the next command
                        zq = Nothing
                        ' Any command entry is taken before indicator entries, and indicator
                        ' entries before poll entries. Indicator and poll entries also wait while
                        ' CreatingDevices is set, and poll entries also wait while the controller
                        ' page is in manage mode.
                        If zwCmdQ.Count > 0 Then
                            If gDebugLog Then
                                If zwCmdQ.Count > 4 Then
                                    Util.LogDebug("The Z-Wave command queue has " & zwCmdQ.Count.ToString & " entries.")
                                End If
                            End If
                            Try
                                ' A failed TryDequeue or an exception leaves zq Nothing, and the
                                ' pass then restarts.
                                If Not zwCmdQ.TryDequeue(zq) Then zq = Nothing
                            Catch ex As Exception
                                zq = Nothing
                            End Try

                            If zq Is Nothing Then
                                Continue Do
                            Else
                                'verify that it should be run now
                                If zq.ExecuteAfter <> Nothing Then
                                    If Now.Subtract(zq.ExecuteAfter).TotalMilliseconds < 0 Then
                                        zwCmdQ.Enqueue(zq)
                                        ARE.Set()
                                        Continue Do
                                    End If
                                End If
                                sType = "Command"
                            End If
                        ElseIf zwCooperIndicatorQ.Count > 0 AndAlso Not CreatingDevices Then
                            Try
                                Util.LogDebug("Handling INDICATORS")
                                If Not zwCooperIndicatorQ.TryDequeue(CIQ) Then CIQ = Nothing
                                If CIQ IsNot Nothing Then
                                    Recheck_Cooper_Indicators(CIQ)
                                End If
                            Catch ex As Exception
                                Util.LogDebug("Exception in ExecThreadProc checking indicators: " & ex.Message)
                            End Try
                        ElseIf zwPollDeviceQ.Count > 0 AndAlso Not CreatingDevices AndAlso Not MyHSPI.ControllerPage.MyManageModeInProgress Then
                            Try
                                If Not zwPollDeviceQ.TryDequeue(zq) Then Continue Do
                            Catch ex As Exception
                                zq = Nothing
                            End Try

                            ' When gEnablePolling is False, the dequeued poll entry is dropped
                            ' rather than re-queued.
                            If zq Is Nothing Or Not gEnablePolling Then
                                Continue Do
                            Else
                                'verify that it should be run now
                                If zq.ExecuteAfter <> Nothing Then
                                    If Now.Subtract(zq.ExecuteAfter).TotalMilliseconds < 0 Then
                                        zwPollDeviceQ.Enqueue(zq)
                                        Continue Do
                                    End If
                                End If
                                Util.LogDebug("Handling POLL item")
                                sType = "Command"
                            End If
                        End If
                        CmdTimer.Stop()

                        'we now have an item to process
                        If zq Is Nothing Then Continue Do

                        If gDebugLog Then
                            Dim scmdtype As String = ""
                            Try
                                ' Enum.GetName returns Nothing for a value with no named constant,
                                ' and the next check turns that into a marker string.
                                scmdtype = System.Enum.GetName(GetType(ZW_ConstantsEnums.command_type_values), zq.command_type)
                            Catch ex As Exception
                                scmdtype = "Unknown"
                            End Try
                            If String.IsNullOrEmpty(scmdtype) Then scmdtype = "EXCEPTION NULL SCMD"
                            ' NodeID is filled in from the entry's zd only inside this debug
                            ' block. With debug logging off, an entry with a NodeID below 1
                            ' reaches the handlers below unchanged.
                            If zq.NodeID < 1 AndAlso zq.zd IsNot Nothing Then zq.NodeID = zq.zd.Node_ID

                            Util.LogDebug("Handling COMMAND=" & sType & ", sub-type=" & scmdtype & " Node=" & zq.NodeID.ToString & " Wait=" & zq.wait.ToString & Util.IIf(zq.zd IsNot Nothing, " Device=" & Util.DeviceName(zq.zd), "").ToString())
                        End If

                        ' Each case writes its outcome into the entry itself. Result and
                        ' response_boolean report success; response_bytes, response_byte,
                        ' returned_level or response_string carry data; completed is set when the
                        ' case is done. Cases gated on InitFull, and some also on CreatingDevices,
                        ' hand the entry to RequeueCommand instead and leave completed unset.
                        Select Case zq.command_type
                            Case command_type_values.EXEC_DEVICE
                                If Not InitFull Then
                                    ' Before InitFull, a re-queued entry keeps zwCmdQ non-empty,
                                    ' so it cycles on every pass and holds indicator and poll work
                                    ' back until initialization is done.
                                    RequeueCommand(zq, sType)
                                Else
                                    ' The CAPIControl list runs only when it has items, but the
                                    ' entry is marked complete either way, and EXEC_DEVICE sets no
                                    ' Result.
                                    If Not zq.CAPIControl Is Nothing AndAlso zq.CAPIControl.Count > 0 Then ExecNow_ZWave(zq.CAPIControl, True)
                                    zq.completed = True
                                End If

                            Case command_type_values.ERASE_CONTROLLER
                                If Not InitFull Then
                                    RequeueCommand(zq, sType)
                                Else
                                    zq.Result = EraseController(False, False, False, Nothing)
                                    zq.response_boolean = zq.Result
                                    zq.completed = True
                                End If

                            Case command_type_values.GET_CONTROLLER_INFO
                                'Get Controller Info - this is only useful in getting the hardware veriosn out of ZIPGateway currently, otherwise we already know all we need to know
                                zq.Result = GetControllerInfo(False, True)
                                zq.response_boolean = zq.Result
                                zq.completed = True

                            Case command_type_values.ADD_RETURN_ROUTES
                                'Assign a node explicit return routes to some other node. Z-Wave devices have route compressed return routes. This function would return a specific node wise explicit route for the specified node to the controller.
                                If Not InitFull Then
                                    RequeueCommand(zq, sType)
                                Else
                                    If Not zq.zd Is Nothing Then
                                        Util.LogInfo("Assigning return route from node " & zq.dest_nodeid.ToString & " to " & Util.DeviceName(zq.zd))
                                    Else
                                        Util.LogInfo("Assigning return route from node " & zq.dest_nodeid.ToString & " to node " & zq.NodeID.ToString)
                                    End If
                                    ' Each FUNC_ID_ call returns a key. If key.FuncID is not a
                                    ' member of FUNC, the request counts as not sent and fails
                                    ' without waiting. Otherwise WaitForFinish blocks for the
                                    ' outcome, and the response is looked up in Response by the
                                    ' same key.
                                    key = FUNC_ID_ZW_AssignReturnRoute(zq.NodeID, zq.dest_nodeid, zq.Priority)
                                    If System.Enum.IsDefined(GetType(FUNC), key.FuncID) = True Then
                                        RespResult = WaitForFinish(key, "ExecThreadProc_0", True, False)
                                        Resp = Response.Item(key)
                                        ' Success needs both a True wait and a Complete response.
                                        ' No response data is stored, only Result and
                                        ' response_boolean.
                                        If RespResult AndAlso Not Resp Is Nothing AndAlso Resp.Complete Then
                                            Try
                                                zq.Result = True
                                                zq.completed = True
                                            Catch ex As Exception
                                                Util.LogDebug("Exception processing result bytes for ADD_RETURN_ROUTES: " & ex.Message)
                                                zq.Result = False
                                                zq.completed = True
                                            End Try
                                        Else
                                            zq.Result = False
                                            zq.completed = True
                                        End If
                                    Else
                                        zq.Result = False
                                        zq.completed = True
                                    End If
                                    zq.response_boolean = zq.Result
                                End If

                            Case command_type_values.ADD_SUC_RETURN_ROUTES
                                If Not InitFull Then
                                    RequeueCommand(zq, sType)
                                Else
                                    If Not zq.zd Is Nothing Then
                                        Util.LogInfo("Assigning SUC return route from " & Util.DeviceName(zq.zd))
                                    Else
                                        Util.LogInfo("Assigning SUC return route from node " & zq.NodeID.ToString)
                                    End If
                                    ' This uses the same send, wait and lookup pattern as
                                    ' ADD_RETURN_ROUTES but passes only the node and the priority;
                                    ' success again needs a True wait and a Complete response.
                                    key = FUNC_ID_ZW_AssignSUCReturnRoute(zq.NodeID, zq.Priority)
                                    If System.Enum.IsDefined(GetType(FUNC), key.FuncID) = True Then
                                        RespResult = WaitForFinish(key, "ExecThreadProc_0", True, False)
                                        Resp = Response.Item(key)
                                        If RespResult AndAlso Not Resp Is Nothing AndAlso Resp.Complete Then
                                            Try
                                                zq.Result = True
                                                zq.completed = True
                                            Catch ex As Exception
                                                Util.LogDebug("Exception processing result bytes for ADD_SUC_RETURN_ROUTE: " & ex.Message)
                                                zq.Result = False
                                                zq.completed = True
                                            End Try
                                        Else
                                            zq.Result = False
                                            zq.completed = True
                                        End If
                                    Else
                                        zq.Result = False
                                        zq.completed = True
                                    End If
                                    zq.response_boolean = zq.Result
                                End If

                            Case command_type_values.GET_ROUTING_INFO
                                If Not InitFull Then
                                    RequeueCommand(zq, sType)
                                Else
                                    key = FUNC_ID_ZW_GetRoutingInfo(zq.NodeID, zq.RemoveNonRepeatingNodes, zq.RemoveBadRoutes, zq.Remove9600Nodes, False)
                                    If System.Enum.IsDefined(GetType(FUNC), key.FuncID) = True Then
                                        RespResult = WaitForFinish(key, "ExecThreadProc_2", True, False)
                                        Resp = Response.Item(key)
                                        ' Routing data comes from StatusBytes when they hold more
                                        ' than 28 bytes. Otherwise 29 bytes are copied from the
                                        ' raw frame starting at offset 3, so Frame(3) through
                                        ' Frame(31) are read, which is why the frame must be
                                        ' longer than 31 bytes. A 34-byte frame passes and
                                        ' supplies bytes 3 to 31; a 31-byte frame fails the check
                                        ' and completes with Result False.
                                        If RespResult AndAlso Not Resp Is Nothing AndAlso Not Resp.Frame Is Nothing AndAlso Resp.Frame.Length > 31 Then
                                            If Not Resp.StatusBytes Is Nothing AndAlso Resp.StatusBytes.Length > 28 Then
                                                zq.response_bytes = Resp.StatusBytes
                                                zq.Result = True
                                                zq.completed = True
                                            Else
                                                Try
                                                    Dim Res(29) As Byte
                                                    For r As Integer = 0 To 28
                                                        Res(r) = Resp.Frame(r + 3)
                                                    Next
                                                    zq.response_bytes = Res
                                                    zq.Result = True
                                                    zq.completed = True
                                                Catch ex As Exception
                                                    Util.LogDebug("Exception processing result bytes for GET_ROUTING_INFO: " & ex.Message)
                                                    zq.Result = False
                                                    zq.completed = True
                                                End Try
                                            End If
                                        Else
                                            zq.Result = False
                                            zq.completed = True
                                        End If
                                    Else
                                        zq.Result = False
                                        zq.completed = True
                                    End If
                                    zq.response_boolean = zq.Result
                                End If

                            Case command_type_values.GET_NODEINFO
                                ' GET_NODEINFO sends without checking InitFull or CreatingDevices;
                                ' success needs a True wait and a Complete response.
                                key = FUNC_ID_ZW_RequestNodeInfo(zq.NodeID, False, zq.Priority)
                                If System.Enum.IsDefined(GetType(FUNC), key.FuncID) = True Then
                                    RespResult = WaitForFinish(key, "ExecThreadProc_3", True, False)
                                    Resp = Response.Item(key)
                                    If RespResult AndAlso Not Resp Is Nothing AndAlso Resp.Complete Then
                                        Try
                                            zq.Result = True
                                            zq.completed = True
                                        Catch ex As Exception
                                            Util.LogDebug("Exception processing result for REQUEST_NODE_INFO: " & ex.Message)
                                            zq.Result = False
                                            zq.completed = True
                                        End Try
                                    Else
                                        zq.Result = False
                                        zq.completed = True
                                    End If
                                Else
                                    zq.Result = False
                                    zq.completed = True
                                End If
                                zq.response_boolean = zq.Result

                            Case command_type_values.REQUEST_NEIGHBOR_UPDATE
                                If CreatingDevices Then
                                    RequeueCommand(zq, sType)
                                ElseIf Not InitFull Then
                                    RequeueCommand(zq, sType)
                                Else
                                    '                                     Quote from INS13954-8: A target node receiving a Request Node Neighbor Update Request or Request Network Update Request must immediately (on receiving the FUNC_ID_ZW_REQUEST_NODE_NEIGHBOR_
                                    '                                     ' UPDATE or FUNC_ID_ZW_REQUEST_NETWORK_UPDATE commands) request routing neighbors from the Z - Wave network via an Issue Neighbor Discovery Request or(implicit) FUNC_ID_NEIGHBOR_UPDATE_OPTION_NORMAL before responding again.You may find an example implementation in the Controller 
                                    '                                     ' Library included in the PC Controller sample application.
                                    '                                     ' This is a breakage with the previous behavior where in a PC Controller could send a Request Node Information Request to a sleeping node for sending node information,
                                    '                                     ' to assign return routes to the PC Controller.Now the target node(sleeping node) will request its routing neighbors
                                    Dim dnode As Byte = 0
                                    ' The target node comes from NodeID unless InvalidNode rejects
                                    ' it, and then from the entry's zd. If neither gives a valid
                                    ' node, the entry completes with Result False and nothing is
                                    ' sent.
                                    If InvalidNode(zq.NodeID) Then
                                        If zq.zd Is Nothing Then
                                            zq.Result = False
                                            zq.completed = True
                                            zq.response_boolean = zq.Result
                                            Exit Select
                                        ElseIf InvalidNode(zq.zd.Node_ID) Then
                                            zq.Result = False
                                            zq.completed = True
                                            zq.response_boolean = zq.Result
                                            Exit Select
                                        Else
                                            dnode = zq.zd.Node_ID
                                        End If
                                    Else
                                        dnode = zq.NodeID
                                    End If

                                    key = FUNC_ID_ZW_RequestNodeNeighborUpdate(dnode, True)
                                    ' The outcome is judged from the response, not from
                                    ' WaitForFinish. In both branches Result becomes True only
                                    ' when a response exists, was Started and has no Error_Abort,
                                    ' so a False wait can still report success. The status byte
                                    ' goes into response_byte whenever a response exists.
                                    If WaitForFinish(key, "ExecThreadProc_4", True, False) = False Then
                                        zq.Result = False
                                        Resp = Response.Item(key)
                                        If Not Resp Is Nothing Then
                                            zq.response_byte = Resp.StatusReturn.REQUEST_NODE_NEIGHBOR_UPDATE_status
                                            If Resp.Error_Abort = False And Resp.Started = True Then
                                                zq.Result = True
                                            End If
                                        End If
                                    Else
                                        Resp = Response.Item(key)
                                        If Not Resp Is Nothing Then
                                            zq.response_byte = Resp.StatusReturn.REQUEST_NODE_NEIGHBOR_UPDATE_status
                                            If Resp.Error_Abort = False And Resp.Started = True Then
                                                zq.Result = True
                                            End If
                                        End If
                                    End If
                                    zq.response_boolean = zq.Result
                                    zq.completed = True
                                End If

                            Case command_type_values.REQUEST_NEIGHBOR_UPDATE_FULL_PROCESS, command_type_values.REQUEST_NEIGHBOR_UPDATE_FULL_PROCESS_Quietly, command_type_values.REQUEST_NEIGHBOR_UPDATE_NoARR_PROCESS, command_type_values.REQUEST_NEIGHBOR_UPDATE_NoARR_PROCESS_Quietly
                                If CreatingDevices Then
                                    RequeueCommand(zq, sType)
                                ElseIf Not InitFull Then
                                    RequeueCommand(zq, sType)
                                Else
                                    ' The four types share one path. The FULL variants pass 0 as
                                    ' the last process argument and the NoARR variants pass 1. The
                                    ' _Quietly variants go through
                                    ' DS_RequestNodeNeighborUpdate_ProcessNode with an extra True.
                                    Dim RouteResult As RNNU_ARR_Returns = Nothing
                                    Dim wt As TimeSpan
                                    Dim numNodes As Integer
                                    Try
                                        ' Without a zd the entry completes with Result False, and
                                        ' Exit Select skips the lines after the Try, so
                                        ' response_boolean keeps whatever it already held.
                                        If zq.zd Is Nothing Then
                                            zq.Result = False
                                            zq.completed = True
                                            Exit Select
                                        End If
                                        Dim RouteChanged As Boolean = False
                                        Dim RemoteIFUpdated As Boolean = False
                                        Dim ReturnRouteAdded As Boolean = False
                                        numNodes = gZWave.GetNumberOfNodes
                                        ' A node count of zero is replaced by 120 before
                                        ' Get_Optimize_WaitTime is called. The wait time also
                                        ' depends on the device's BeamingNodeCount.
                                        If numNodes = 0 Then
                                            numNodes = 120 'use a placeholder figure here
                                        End If
                                        wt = Get_Optimize_WaitTime(numNodes, zq.zd.API().BeamingNodeCount) '26 seconds is about as fast as you can get it with RNNU if the device doesn't sleep

                                        If zq.command_type = command_type_values.REQUEST_NEIGHBOR_UPDATE_FULL_PROCESS Then
                                            RouteResult = RequestNodeNeighborUpdate_ProcessNode(zq.zd, zq.response_string, RouteChanged, RemoteIFUpdated, ReturnRouteAdded, wt, 0)
                                        ElseIf zq.command_type = command_type_values.REQUEST_NEIGHBOR_UPDATE_FULL_PROCESS_Quietly Then
                                            RouteResult = DS_RequestNodeNeighborUpdate_ProcessNode(zq.zd, zq.response_string, RouteChanged, RemoteIFUpdated, ReturnRouteAdded, wt, 0, True)
                                        ElseIf zq.command_type = command_type_values.REQUEST_NEIGHBOR_UPDATE_NoARR_PROCESS Then
                                            RouteResult = RequestNodeNeighborUpdate_ProcessNode(zq.zd, zq.response_string, RouteChanged, RemoteIFUpdated, ReturnRouteAdded, wt, 1)
                                        ElseIf zq.command_type = command_type_values.REQUEST_NEIGHBOR_UPDATE_NoARR_PROCESS_Quietly Then
                                            RouteResult = DS_RequestNodeNeighborUpdate_ProcessNode(zq.zd, zq.response_string, RouteChanged, RemoteIFUpdated, ReturnRouteAdded, wt, 1, True)
                                        End If

                                        ' returned_level carries the RNNU_ARR_Returns outcome as
                                        ' its integer value.
                                        zq.returned_level = Convert.ToInt32(RouteResult)
                                        ' response_boolean is False only when the route did
                                        ' not change, the return route was added, and the
                                        ' remote interface was not updated. Result is copied
                                        ' from it after the Try.
                                        If RouteChanged Then
                                            zq.response_boolean = True
                                        Else
                                            If RemoteIFUpdated And ReturnRouteAdded Then
                                                zq.response_boolean = True
                                            Else
                                                If ReturnRouteAdded = False Then
                                                    zq.response_string = "Add Return Route Failed"
                                                    zq.response_boolean = True 'just in case we want to handle this in HUI, one day.
                                                Else
                                                    zq.response_boolean = False
                                                End If
                                            End If
                                        End If
                                    Catch ex As Exception
                                        ' An exception from the wait-time lookup or the process
                                        ' call gives False, with the message in response_string.
                                        zq.response_boolean = False
                                        zq.response_string = "REQUEST_NEIGHBOR_UPDATE_FULL_PROCESS Exception: " & ex.Message
                                    End Try
                                    zq.Result = zq.response_boolean
                                    zq.completed = True
                                End If

                            Case command_type_values.POLL_NODE, command_type_values.GET_NODE_LEVEL
                                If CreatingDevices Then
                                    RequeueCommand(zq, sType)
                                ElseIf Not InitFull Then
                                    RequeueCommand(zq, sType)
                                Else
                                    If gDeviceDebug AndAlso zq.zd IsNot Nothing Then
                                        Util.LogInfo("Polling device: " & zq.zd.Name)
                                    End If
                                    Dim ZWN As clsZWNetwork_V3dot0
                                    Try
                                        ' If zd is Nothing, reading HomeIDRaw throws and ZWN
                                        ' becomes Nothing, which skips the controller check. The
                                        ' Nothing zd is then caught by the check below, and the
                                        ' entry fails.
                                        ZWN = DM.Network_Get(zq.zd.HomeIDRaw)
                                    Catch
                                        ZWN = Nothing
                                    End Try
                                    If ZWN IsNot Nothing Then
                                        ' When the device is the controller interface, its
                                        ' PollRate is set to 0, and the PollCounter reset further
                                        ' down then copies that 0.
                                        If ZWN.gZWave.IsControllerInterface(zq.zd.Node_ID) Then
                                            'do not allow it to poll the controller itself
                                            Try
                                                zq.zd.ZWData.PollRate = 0
                                            Catch
                                            End Try
                                        End If
                                    End If
                                    If Not zq.zd Is Nothing Then
                                        If zq.command_type = command_type_values.GET_NODE_LEVEL Then
                                            Dim RespLevel As Double = App.Request_Node_Level_Real(zq.zd, True, True)
                                            ' For the manufacturer and product-type values tested
                                            ' here, a non-zero level is read up to five more
                                            ' times, 750 ms apart, stopping once two reads in a
                                            ' row agree. Reads of 30, 60, 99 and 99 stop on the
                                            ' third extra read with 99. Five changing reads cost
                                            ' about 3.75 seconds and keep the last value.
                                            If zq.zd.ZWRoot.Manufacturer_ID = 5 And zq.zd.ZWRoot.Manufacturer_Prod_Type > 18496 Then
                                                If RespLevel > 0 Then
                                                    Dim lastVal As Integer = CInt(RespLevel)
                                                    For ct As Integer = 1 To 5
                                                        Util.DoWait(750)
                                                        RespLevel = App.Request_Node_Level_Real(zq.zd, True, True)
                                                        If RespLevel = lastVal Then Exit For
                                                        lastVal = CInt(RespLevel)
                                                    Next
                                                End If
                                            End If
                                            zq.returned_level = RespLevel
                                        Else
                                            ' A parent reads all its levels with an initial wait
                                            ' only, and a child with ZWData is processed without
                                            ' waiting. A device that is neither gets no level
                                            ' request, yet the entry still reports success.
                                            If zq.zd.PARENT Then
                                                App.GetAllLevels(zq.zd, eWaitOrNot.InitialWaitOnly, True, True)
                                            ElseIf zq.zd.CHILD Then
                                                If zq.zd.ZWData IsNot Nothing Then App.GetAllLevels_Process(zq.zd, eWaitOrNot.DoNotWait, False)
                                            End If
                                        End If

                                        ' Resetting PollCounter to PollRate restarts this
                                        ' device's poll countdown after every poll when ZWData
                                        ' exists, whether it is a parent, a child or neither.
                                        If zq.zd.ZWData IsNot Nothing Then zq.zd.ZWData.PollCounter = zq.zd.ZWData.PollRate
                                        zq.Result = True
                                        zq.response_boolean = True
                                    Else
                                        zq.Result = False
                                        zq.response_boolean = False
                                    End If
                                    zq.completed = True
                                End If
                            Case command_type_values.SEND_RAW_BYTES_MULTI
                                'Send a raw frame to a node with a list of source nodes
                                If Not InitFull Then
                                    RequeueCommand(zq, sType)
                                Else
                                    key = FUNC_ID_ZW_SEND_DATA_MULTI(zq.NodesMulti, zq.data_bytes, zq.TransmitOptions, zq.Priority)
                                    If System.Enum.IsDefined(GetType(FUNC), key.FuncID) = True Then
                                        ' Result is WaitForFinish's return alone; the response
                                        ' object is not examined.
                                        RespResult = WaitForFinish(key, "ExecThreadProc_5", True, False)
                                        If RespResult Then
                                            zq.Result = True
                                        Else
                                            zq.Result = False
                                        End If
                                    Else
                                        zq.Result = False
                                    End If
                                    zq.response_boolean = zq.Result
                                    zq.completed = True
                                End If


                            Case command_type_values.SET_INDICATOR
                                If Not InitFull Then
                                    RequeueCommand(zq, sType)
                                Else
                                    ' Only the first byte of data_bytes is sent, so it must hold
                                    ' at least one byte. An empty or missing array throws into the
                                    ' loop's outer Catch, which drops the entry without setting
                                    ' completed.
                                    zq.response_boolean = App.INDICATOR_INDICATOR_SET(zq.NodeID, zq.data_bytes(0))
                                    zq.Result = zq.response_boolean
                                    zq.completed = True
                                End If

                            Case command_type_values.GET_INDICATOR
                                If Not InitFull Then
                                    RequeueCommand(zq, sType)
                                Else
                                    ' The indicator read waits for a reply, with -1 as its last
                                    ' argument. Result is True whatever level comes back.
                                    zq.returned_level = App.INDICATOR_INDICATOR_GET(zq.NodeID, eWaitOrNot.Wait, -1)
                                    zq.Result = True
                                    zq.response_boolean = zq.Result
                                    zq.completed = True
                                End If

                            Case Else
                                ' An unknown type is only logged and completed stays False, so a
                                ' caller in WaitForCommandCompletion waits out its full timeout.
                                Util.LogDebug("ExecThreadProc processed an unknown command: " & zq.command_type.ToString)
                        End Select

                        ' The 15-minute trap appears twice because this path ends with Continue Do
                        ' and never reaches the copy below. With CreatingDevices set and its timer
                        ' at 900 seconds, 900 > 899, so the flag clears and indicator and poll
                        ' entries are served again.
                        If CreatingDevices Then
                            If CreatingDevicesTimer.IsRunning Then
                                If CreatingDevicesTimer.Elapsed.TotalSeconds > 899 Then
                                    Util.LogWarning("SyncNodes Trap 1: HomeSeer thinks it is still synchronizing nodes after 15 minutes - the command queue processing will now be resumed.")
                                    CreatingDevices = False
                                    CreatingDevicesTimer.Stop()
                                    CreatingDevicesTimer.Reset()
                                End If
                            End If
                        End If
                        Continue Do
                    End If
                End If

                ' This is the same trap for passes with empty queues or no network, where the
                ' timer is only checked and never started.
                If gZWave IsNot Nothing AndAlso CreatingDevices Then
                    If CreatingDevicesTimer.IsRunning Then
                        If CreatingDevicesTimer.Elapsed.TotalSeconds > 899 Then
                            Util.LogWarning("SyncNodes Trap 1: HomeSeer thinks it is still synchronizing nodes after 15 minutes - the command queue processing will now be resumed.")
                            CreatingDevices = False
                            CreatingDevicesTimer.Stop()
                            CreatingDevicesTimer.Reset()
                        End If
                    End If
                End If
                ' This point is reached only when all three queues were idle or the network was
                ' unavailable. The thread then sleeps up to 100 ms unless ARE is signalled first,
                ' and skips the sleep while command entries are pending.
                If zwCmdQ.Count < 1 Then ARE.WaitOne(100, True)
            Catch exta As ThreadAbortException
                If Not MyHSPI.bShutDown Then
                    Util.LogError("Z-Wave Queue Proc experienced thread abort error , " & exta.Message)
                    Util.LogDebug("Z-Wave Queue Proc experienced thread abort error , " & exta.Message)
                End If
            Catch ex As Exception
                Util.LogError("Z-Wave Queue Proc experienced error , " & ex.Message)
                Util.LogDebug("Z-Wave Queue Proc experienced error , " & ex.Message)
                CreatingDevices = False
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Starts a fresh worker thread when there is none, when the existing one is not alive, or when
    ''' its ThreadState equals one of the listed stop, suspend, abort or unstarted values. The old
    ''' Thread reference is simply overwritten, and exceptions while starting are logged.
    ''' </summary>
    Friend Sub ExecThreadProc_Start_Check()
        Dim bStart As Boolean = False
        Try
            If ExecThread Is Nothing Then
                bStart = True
            Else
                If Not (ExecThread.IsAlive) Then
                    bStart = True
                End If
                Select Case ExecThread.ThreadState
                    Case System.Threading.ThreadState.StopRequested, System.Threading.ThreadState.SuspendRequested, System.Threading.ThreadState.Unstarted, System.Threading.ThreadState.Stopped, System.Threading.ThreadState.Suspended, System.Threading.ThreadState.AbortRequested, System.Threading.ThreadState.Aborted
                        Util.LogError(": Z-Wave Command Execution thread was in a bad state - restarting: " & ExecThread.ThreadState.ToString)
                        bStart = True
                End Select
            End If
            If bStart Then
                ExecThread = New Thread(AddressOf ExecThread_Proc)
                ' The thread name joins gFriendlyName, or "Main" when that is empty, with the
                ' value of Util.GTS().
                ExecThread.Name = "(System)_Z-Wave Commands_" & Util.IIf(String.IsNullOrEmpty(gFriendlyName), "Main", gFriendlyName).ToString & "_" & Util.GTS()
                ExecThread.Start()
            End If
        Catch ex As Exception
            Util.LogError(": Exception starting the Z-Wave Command Execution Thread: " & ex.Message)
            Util.LogDebug("Exception starting the Z-Wave Command Execution Thread: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Puts an entry that cannot run yet on the tail of zwCmdQ, whichever queue it came from, after
    ''' logging its type and node, then signals ARE so the worker's wait ends. A Nothing entry is
    ''' ignored. Failures while logging or enqueuing are swallowed, so if zwCmdQ is Nothing the
    ''' entry is dropped.
    ''' </summary>
    Private Sub RequeueCommand(ByRef zq As zwque_entry, ByVal sType As String)
        If zq Is Nothing Then Exit Sub
        If String.IsNullOrEmpty(sType) Then sType = "(Unknown)"
        Dim scmdtype As String = ""
        Try
            scmdtype = System.Enum.GetName(GetType(ZW_ConstantsEnums.command_type_values), zq.command_type)
        Catch ex As Exception
            scmdtype = "Unknown"
        End Try
        If String.IsNullOrEmpty(scmdtype) Then scmdtype = "EXCEPTION NULL SCMD"
        Util.LogDebug("Z-Wave is RE-QUEUING Command type: " & sType & ", sub-type=" & scmdtype)
        Try
            Util.LogDebug("Thread zwQ: " & Thread.CurrentThread.Name & " (" & Thread.CurrentThread.ManagedThreadId.ToString & ") is REQUEUING the " & zq.command_type.ToString & " command from RequeueCommand for node " & zq.NodeID.ToString & " to the zwCmdQ, which now has " & zwCmdQ.Count.ToString & " entries.")
        Catch
        End Try
        Try
            zwCmdQ.Enqueue(zq)
            ARE.Set()
        Catch : End Try
    End Sub

    ''' <summary>
    ''' Checks the entry's completed flag every 100 ms until it is set or ms_timeout has passed, and
    ''' returns the same way in both cases, so callers must read completed themselves. The flag is
    ''' checked before the first wait and the timeout after it, so a timeout of 0 still checks once
    ''' and waits 100 ms. A 1000 ms timeout allows about ten checks, and a Nothing entry throws.
    ''' </summary>
    Private Sub WaitForCommandCompletion(ByRef zq As zwque_entry, ms_timeout As Integer)
        Dim wt As New Stopwatch
        wt.Start()
        Do
            If zq.completed Then Exit Sub
            Util.DoWait(100)
        Loop Until wt.ElapsedMilliseconds >= ms_timeout
    End Sub

#End Region

End Class

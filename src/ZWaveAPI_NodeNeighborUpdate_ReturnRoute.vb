' Optimizes one Z-Wave node by running a node neighbor update and then, unless skipped, rebuilding
' its return routes, and reports the combined outcome as an RNNU_ARR_Returns value.
' DS_RequestNodeNeighborUpdate_ProcessNode waits for the interface's transmit queue and the shared
' ZWaveAPIThread_Queue and ZWaveAPIThread_Priority queues to drain, issues the neighbor update,
' may reassign the node's remote interface, and then calls DS_Set_Reset_Return_Route, which
' deletes existing return routes before assigning new ones. Failures append the node ID to the
' caller's ErrorList and, in several branches, soft reset the serial API.
' ZWaveAPIThread_Start_Check lazily creates the command thread's queue and event and restarts the
' thread when it is missing or dead. Add_Node_Timeout sizes the add-node timeout from node counts
' gathered by Add_Node_Numbers.
Imports System.Collections.Concurrent
Imports HomeSeerAPI
Imports Scheduler
Imports Zensys.ZWave
Imports Zensys.ZWave.Devices
Imports Zensys.ZWave.Xml.Application

Partial Friend Class ZWaveAPI

#Region "Global Variables"

#End Region

#Region "Module Variables"

#End Region

#Region "DirectShow Open Zensys Z-Wave Zwave Interface Class communication routines"

    ''' <summary>Routine to test if the RequestNodeNeighborUpdate function works against the designated node as expected.</summary>
    ''' <param name="zd">The HomeSeer plug-in device object that you want to test if the RequestNodeNeighborUpdate function works.</param>
    ''' <returns>True or False value indicating whether the RequestNodeNeighborUpdate function works against the designated node as expected.</returns>
    Private Function DS_RequestNodeNeighborUpdate_ProcessNode(ByRef zd As clsZWaveDevice, _
    ByRef ErrorList As String, ByRef ContinueDoo As Boolean, _
    ByRef RemoteIFUpdated As Boolean, ByRef ReturnRouteAdded As Boolean, _
    ByRef TimeToWait As TimeSpan, _
    ByVal SkipARR As Integer, _
    ByVal Quietly As Boolean, _
    Optional ByRef Res As ControllerFunction = Nothing) As RNNU_ARR_Returns
        ' b tracks whether the neighbor update finished; later it is reused to decide whether a
        ' return route assignment should be attempted.
        Dim b As Boolean
        Dim gDoARR As ARR_Returns

        '--- First - Send the RequestNodeNeighborUpdate
        If zd Is Nothing Then Return RNNU_ARR_Returns.Invalid_Environment
        If zd.API Is Nothing Then Return RNNU_ARR_Returns.Invalid_Environment

        ' Use an if statement so we only lookup the value of disabled once.
        If zd.API.Disabled Then
            ' ErrorList is a space-separated list of node IDs shared across calls, so every
            ' failure path appends the ID and a trailing space.
            ErrorList &= CInt(zd.Node_ID) & " "

            If Not Quietly Then LogWarning("Unable to optimize node " & zd.Node_ID.ToString & ", " & DeviceName(zd.dvRef) & ", the interface it uses is disabled or disconnected. ", Res, "#D58000")
            Return RNNU_ARR_Returns.RNNU_Error_ARR_Not_Done
        End If

        ' First check if this node's Transmission Queue is empty/done.
        Dim NodeTransmitQueue As Integer = 0
        ' The pending count sums this interface's own transmit queue and both shared
        ' command-thread queues, so one busy interface also delays optimization of nodes on any
        ' interface.
        If zd.API.TransmitQ IsNot Nothing Then NodeTransmitQueue += zd.API.TransmitQ.Count
        If ZWaveAPIThread_Queue IsNot Nothing Then NodeTransmitQueue += ZWaveAPIThread_Queue.Count
        If ZWaveAPIThread_Priority IsNot Nothing Then NodeTransmitQueue += ZWaveAPIThread_Priority.Count
        Dim TimeS As DateTime
        Dim strtm As Integer
        Dim tspp As TimeSpan
        If NodeTransmitQueue > 0 Then

            ' Wait for the Transmission Queue to empty, if it doesn't then exit.
            TimeS = DateTime.Now
            ' strtm starts at 1 rather than 0 so the first 30-second mark, where the seconds
            ' component is 0, is still logged once.
            strtm = 1

            Do

                ' Check if the queue is empty!
                DoWait(100)

                ' The count is rebuilt from zero on each 100 ms poll instead of being decremented,
                ' because items may also be added while waiting.
                NodeTransmitQueue = 0
                If zd.API.TransmitQ IsNot Nothing Then NodeTransmitQueue += zd.API.TransmitQ.Count
                If ZWaveAPIThread_Queue IsNot Nothing Then NodeTransmitQueue += ZWaveAPIThread_Queue.Count
                If ZWaveAPIThread_Priority IsNot Nothing Then NodeTransmitQueue += ZWaveAPIThread_Priority.Count
                If NodeTransmitQueue = 0 Then Exit Do

                ' The wait gives up after 60 seconds of elapsed time, reporting the node as not
                ' started rather than as an error.
                If DateTime.Now.Subtract(TimeS).TotalSeconds > 60 Then
                    ErrorList &= CInt(zd.Node_ID) & " "
                    If Not Quietly Then LogWarning("Unable to optimize node " & zd.Node_ID.ToString & ", " & DeviceName(zd.dvRef) & ", the interface it uses has been busy for a minute. ", Res, "#D58000")

                    Return RNNU_ARR_Returns.RNNU_NoStart_ARR_Not_Done
                End If
                tspp = DateTime.Now.Subtract(TimeS)
                ' tspp.Seconds is only the seconds component (0-59), so this fires at 0 and 30
                ' seconds; comparing with strtm stops the several 100 ms polls within the same
                ' second from logging repeatedly.
                If (tspp.Seconds Mod 30) = 0 AndAlso tspp.Seconds <> strtm Then

                    strtm = tspp.Seconds

                    LogWarning("is waiting to start an optimize until the interface commands to be transmitted empties.  Will wait until " & TimeS.AddMinutes(5).ToLongTimeString, Res, "#D58000")

                End If

            Loop

        End If

        ' Time the Node Optimization
        Dim sw0 As New Stopwatch
        sw0.Reset()
        sw0.Start()

        Try
            ' Zero is the starting status; if no response ever supplies one, the check below that
            ' compares it with STARTED treats the update as never started.
            Dim gStatus As ZW_ControllerConst.REQUEST_NODE_NEIGHBOR_UPDATE_status = 0
            Dim rt As Response_Frame_Object = Nothing

            Dim cnt As Integer = 0

            '' Turn on No_Operation.
            If Not zd.API.App.NO_OPERATION_NO_OPERATION_SET(zd.Node_ID, True) Then Return RNNU_ARR_Returns.RNNU_Cannot_Reach

            Dim gResponse As ZW_Response_Frame_Keys

            Do

                ' The loop runs at most two attempts: cnt begins at 0 and a retry is allowed only
                ' while cnt < 1.
                gResponse = zd.API.FUNC_ID_ZW_RequestNodeNeighborUpdate(zd.Node_ID, True)

                b = True ' assume the command finished
                ' The first wait only covers the command starting; its result is not used, and the
                ' second wait below decides whether the update finished.
                WaitForFinish(gResponse, "DS_RequestNodeNeighborUpdate_ProcessNode(WaitForStart)", True, True)

                If WaitForFinish(gResponse, "DS_RequestNodeNeighborUpdate_ProcessNode", False, False) Then Exit Do
                b = False
                ' When the wait did not finish cleanly, the stored response frame is inspected to
                ' decide whether to retry or stop.
                rt = Response.Item(gResponse)

                If rt Is Nothing Then
                    gStatus = ZW_ControllerConst.REQUEST_NODE_NEIGHBOR_UPDATE_status.REQUEST_NEIGHBOR_UPDATE_FAILED
                    Exit Do

                ElseIf rt.StatusReturn.StatusSet Then
                    ' If the callback status byte was populated, then get the 
                    ' status of the Node Neighbor Update.
                    gStatus = rt.StatusReturn.REQUEST_NODE_NEIGHBOR_UPDATE_status

                    ' Retry after 250 ms only on the first pass, and only when the status is
                    ' FAILED or is neither DONE nor STARTED; any other case leaves the loop with b
                    ' False.
                    If ((gStatus = ZW_ControllerConst.REQUEST_NODE_NEIGHBOR_UPDATE_status.REQUEST_NEIGHBOR_UPDATE_FAILED) Or _
                    ((gStatus <> ZW_ControllerConst.REQUEST_NODE_NEIGHBOR_UPDATE_status.REQUEST_NEIGHBOR_UPDATE_DONE) And _
                    (gStatus <> ZW_ControllerConst.REQUEST_NODE_NEIGHBOR_UPDATE_status.REQUEST_NEIGHBOR_UPDATE_STARTED))) And _
                    (cnt < 1) Then
                        System.Threading.Thread.Sleep(250)

                    Else
                        If gDebugLog Then LogDebug("NODE NEIGHBOR UPDATE STATUS RETURNED=" & rt.StatusReturn.REQUEST_NODE_NEIGHBOR_UPDATE_status.ToString)
                        Exit Do
                    End If

                    cnt += 1

                Else
                    ' A response with no callback status cannot be judged, so the loop ends and
                    ' this is handled as a failure below.
                    If gDebugLog Then LogDebug("NODE NEIGHBOR UPDATE RETURNED, STATUS NOT SET!")
                    Exit Do
                End If

            Loop

            ''--- Check the completion!

            If b Then
                ' Even after a clean finish the response is rechecked: an aborted frame or any
                ' status other than DONE still counts as a failure.
                rt = Response.Item(gResponse)
                If rt IsNot Nothing Then
                    gStatus = rt.StatusReturn.REQUEST_NODE_NEIGHBOR_UPDATE_status
                    If rt.Error_Abort Then
                        b = False
                    ElseIf rt.StatusReturn.REQUEST_NODE_NEIGHBOR_UPDATE_status <> ZW_ControllerConst.REQUEST_NODE_NEIGHBOR_UPDATE_status.REQUEST_NEIGHBOR_UPDATE_DONE Then
                        b = False

                    End If

                End If

            End If

            ' Checking to see if command Started - read error messages to see what happened.
            If Not b Then

                ErrorList &= CInt(zd.Node_ID) & " "

                If Not Quietly Then
                    If zd.ZWRoot.CheckClass(CommandClasses.Types.COMMAND_CLASS_BATTERY) Then
                        LogWarning("Unable to optimize node " & zd.Node_ID.ToString & ", " & DeviceName(zd.dvRef) & ", it did not respond. This battery powered device needs to be awake to use this Z-Wave feature.", Res, "#D58000")

                    Else

                        LogWarning("Unable to optimize node " & zd.Node_ID.ToString & ", " & DeviceName(zd.dvRef) & ", it did not respond. ", Res, "#D58000")

                    End If
                End If
                ' ContinueDoo tells the caller to carry on to the next node after this failure.
                ContinueDoo = True

                ' A soft reset is skipped when the node itself reported FAILED; any other failed
                ' status resets the serial API and waits SOFT_RESET_TIME before returning.
                If gStatus <> ZW_ControllerConst.REQUEST_NODE_NEIGHBOR_UPDATE_status.REQUEST_NEIGHBOR_UPDATE_FAILED Then

                    zd.API.FUNC_ID_SERIAL_API_SOFT_RESET()

                    DoWait(SOFT_RESET_TIME)

                End If

                Return RNNU_ARR_Returns.RNNU_Error_ARR_Not_Done

            End If

            ' Statuses numerically below STARTED mean the update was never seen to start, so the
            ' result is NoStart rather than Error.
            If CInt(gStatus) < CInt(ZW_ControllerConst.REQUEST_NODE_NEIGHBOR_UPDATE_status.REQUEST_NEIGHBOR_UPDATE_STARTED) Then
                If Not Quietly Then LogWarning("Unable to optimize node " & zd.Node_ID.ToString & ", " & DeviceName(zd.dvRef) & ", there was no indication that the node neighbor update started. ", Res, "#D58000")
                ErrorList &= CInt(zd.Node_ID) & " "

                '' New: Soft reset the API - to fix hang up issues

                Try

                    ' Exceptions from the soft reset are swallowed so that the NoStart result is
                    ' still returned.
                    zd.API.FUNC_ID_SERIAL_API_SOFT_RESET()
                    DoWait(SOFT_RESET_TIME)

                Catch ex As Exception

                End Try

                Return RNNU_ARR_Returns.RNNU_NoStart_ARR_Not_Done

            End If

            Select Case gStatus

                ' Any status value below 33 is reported as having exceeded the time period and
                ' triggers a soft reset.
                Case Is < 33
                    If Not Quietly Then LogWarning("Unable to optimize node " & zd.Node_ID.ToString & ", " & DeviceName(zd.dvRef) & ", the node neighbor update has exceeded the time period.", Res, "#D58000")
                    ErrorList &= CInt(zd.Node_ID) & " "
                    '' New: Soft reset the API - to fix hang up issues

                    Try

                        zd.API.FUNC_ID_SERIAL_API_SOFT_RESET()
                        DoWait(SOFT_RESET_TIME)

                    Catch ex As Exception

                    End Try
                    Return RNNU_ARR_Returns.RNNU_Error_ARR_Not_Done

                ' DONE is the only case that continues past the Select, after logging the elapsed
                ' time against the allowed TimeToWait.
                Case ZW_ControllerConst.REQUEST_NODE_NEIGHBOR_UPDATE_status.REQUEST_NEIGHBOR_UPDATE_DONE
                    sw0.Stop()
                    LogDebug("Optimize: Time=" & sw0.Elapsed.ToString & ", Allowed=" & TimeToWait.ToString & " for device " & DeviceName(zd.dvRef))

                Case ZW_ControllerConst.REQUEST_NODE_NEIGHBOR_UPDATE_status.REQUEST_NEIGHBOR_UPDATE_FAILED
                    If Not Quietly Then LogWarning("Unable to optimize node " & zd.Node_ID.ToString & ", " & DeviceName(zd.dvRef) & ", the node neighbor update failed. ", Res, "#D58000")

                    sw0.Stop()
                    LogDebug("Optimize: Time=" & sw0.Elapsed.ToString & ", Allowed=" & TimeToWait.ToString & " for device " & DeviceName(zd.dvRef))
                    ErrorList &= CInt(zd.Node_ID) & " "
                    '' New: Soft reset the API - to fix hang up issues

                    Try

                        zd.API.FUNC_ID_SERIAL_API_SOFT_RESET()
                        DoWait(SOFT_RESET_TIME)

                    Catch ex As Exception

                    End Try
                    Return RNNU_ARR_Returns.RNNU_Error_ARR_Not_Done

                Case Else

                    If Not Quietly Then LogWarning("Unable to optimize node " & zd.Node_ID.ToString & ", " & DeviceName(zd.dvRef) & ", the node neighbor update had an unexpected status=" & gStatus.ToString, Res, "#D58000")
                    ErrorList &= CInt(zd.Node_ID) & " "
                    Return RNNU_ARR_Returns.RNNU_Error_ARR_Not_Done

            End Select

        Catch ex As Exception
            ' Any exception during the update is reported as an error result rather than passed on
            ' to the caller.
            ErrorList &= CInt(zd.Node_ID) & " "
            If Not Quietly Then LogWarning("Unable to optimize node " & zd.Node_ID.ToString & ", " & DeviceName(zd.dvRef) & ", an error occurred: " & ex.Message, Res, "#D58000")
            Return RNNU_ARR_Returns.RNNU_Error_ARR_Not_Done
        End Try

        '' Call Find_Best_Interface to appoint a new interface
        Try

            ' With a single interface the node's remote interface ID is cleared to 0; with more, a
            ' new interface is chosen only when the node's Set_Remote_Interface flag is set or its
            ' current ID is 254.
            If gZWave.IFace_Count < 2 Then
                MyNetwork.Remote_Interface_ID(zd.Node_ID) = 0
            ElseIf gZWave.IFace_Count > 1 Then

                If zd.ZWRoot.Set_Remote_Interface Or MyNetwork.Remote_Interface_ID(zd.Node_ID) = 254 Then
                    gZWave.Find_Best_Interface(zd, RemoteIFUpdated, True)
                End If
            Else
                RemoteIFUpdated = True
            End If

        Catch ex As Exception
            ' An exception while choosing an interface still reports RemoteIFUpdated as True.
            RemoteIFUpdated = True
        End Try

        ' A positive SkipARR stops here after a successful neighbor update, with no return route
        ' work.
        If SkipARR > 0 Then Return RNNU_ARR_Returns.RNNU_Success_ARR_Not_Done

        ReturnRouteAdded = False

        b = True

        Try

            ' Nodes whose BasicType is 3 skip return route assignment; if the lookup throws, b
            ' stays True and the assignment is attempted.
            If zd.API.LocalRoot(CInt(zd.Node_ID)).BasicType = 3 Then b = False

        Catch ex As Exception

        End Try

        If b Then
            gDoARR = DS_Set_Reset_Return_Route(zd, True)

            If gDoARR = ARR_Returns.Successful Then ReturnRouteAdded = True

        Else

            gDoARR = ARR_Returns.ARR_Not_Applicable

        End If

        If ReturnRouteAdded Then

            Return RNNU_ARR_Returns.Successful

        Else

            ' Because the neighbor update succeeded, each ARR result maps to a Success variant:
            ' Controller_No_Function becomes NoRoute, while Invalid_Environment and Unknown become
            ' ARR_Error.
            Select Case gDoARR
                Case ARR_Returns.ARR_Not_Applicable
                    Return RNNU_ARR_Returns.RNNU_Success_ARR_Not_Applicable

                Case ARR_Returns.ARR_Error
                    Return RNNU_ARR_Returns.RNNU_Success_ARR_Error

                Case ARR_Returns.ARR_NoRoute
                    Return RNNU_ARR_Returns.RNNU_Success_ARR_NoRoute

                Case ARR_Returns.ARR_Not_Done
                    Return RNNU_ARR_Returns.RNNU_Success_ARR_Not_Done

                Case ARR_Returns.Controller_No_Function
                    Return RNNU_ARR_Returns.RNNU_Success_ARR_NoRoute

                Case ARR_Returns.Invalid_Environment
                    Return RNNU_ARR_Returns.RNNU_Success_ARR_Error

                Case ARR_Returns.Unknown
                    Return RNNU_ARR_Returns.RNNU_Success_ARR_Error

                Case Else
                    Return RNNU_ARR_Returns.Unknown
            End Select

        End If

    End Function

#End Region

#Region "MASTER_Send_Data Functions and Routines"

    ''' <summary>
    ''' Sends a secure payload to one node through MASTER_Send_Data_REAL and returns its transmit
    ''' status. The result stays TRANSMIT_COMPLETE_FAIL when the API is not fully initialized or an
    ''' exception occurs, and on any exception MASTER_Send_Data_REAL_Busy is cleared so later sends
    ''' are not blocked.
    ''' </summary>
    Friend Function MASTER_Send_Data_Security(ByVal nodeid As Integer, ByVal byteData() As Byte, ByVal META As Boolean) As ZW_ControllerConst.SEND_DATA_Status

        Dim rslt As ZW_ControllerConst.SEND_DATA_Status, Rx() As Byte = Nothing

        MASTER_Send_Data_Security = ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL
        If Not InitFull Then Exit Function
        Try
            LogDebug("SEND DATA Secure, nodeid: " & nodeid.ToString & " using interface " & gFriendlyName & " (" & CTRL_Node.ToString & ")")

            rslt = ZW_ControllerConst.SEND_DATA_Status.Unset

            rslt = MASTER_Send_Data_REAL(CByte(nodeid), byteData, False, 0, Nothing, Rx, META, NormalTX, ZWSecureTrans.Undefined, ZWCRC16Trans.Undefined, True)
            Return rslt

        Catch tex As Threading.ThreadAbortException
            MASTER_Send_Data_REAL_Busy = False
        Catch ex As Exception
            MASTER_Send_Data_REAL_Busy = False
            LogError("Sending Z-Wave data (B): " & ex.Message)
        End Try

    End Function


#Region "DirectShow send processing"

    ''' <summary>
    ''' Rebuilds a node's return routes by deleting them and then calling
    ''' App.DS_AssignRoutesForAllDestNodes. Scene and wall controllers, nodes with BasicType 1 or 2,
    ''' and nodes with the scene controller configuration class return Controller_No_Function; a
    ''' missing LocalRoot entry or BasicType 3 returns ARR_Not_Applicable.
    ''' </summary>
    Friend Function DS_Set_Reset_Return_Route(ByRef zd As clsZWaveDevice, ByVal Priority As Boolean) As ARR_Returns

        Dim b As Boolean
        If zd Is Nothing Then Return ARR_Returns.Invalid_Environment
        If InvalidNode(zd.Node_ID) Then Return ARR_Returns.Invalid_Environment

        If clsZwave.IsCooperSceneController(zd) Or clsZwave.IsLevitonWallController(zd) Then
            Return ARR_Returns.Controller_No_Function
        End If

        If LocalRoot(zd.Node_ID).BasicType = 2 Or LocalRoot(zd.Node_ID).BasicType = 1 Then
            Return ARR_Returns.Controller_No_Function
        End If

        Try
            ' An exception from the class check is ignored, so the routine continues as if the
            ' class were absent.
            If zd.ZWRoot.CheckClass(CommandClasses.Types.COMMAND_CLASS_SCENE_CONTROLLER_CONF) Then
                Return ARR_Returns.Controller_No_Function
            End If
        Catch ex As Exception

        End Try

        Try

            If zd.API.LocalRoot(CInt(zd.Node_ID)) Is Nothing Then Return ARR_Returns.ARR_Not_Applicable
            If zd.API.LocalRoot(CInt(zd.Node_ID)).BasicType = 3 Then Return ARR_Returns.ARR_Not_Applicable

        Catch ex As Exception

        End Try

        b = False
        Dim gResponse As ZW_Response_Frame_Keys

        Try
            LogDebug("Removing current return routes for node " & zd.Node_ID.ToString)

            If zd.API Is Nothing Then
                LogError("HomeSeer cannot handle a Z-Wave command (SET/RESET RETURN ROUTE) because the requested Z-Wave interface is not operational.")
                Return Nothing

            Else
                gResponse = zd.API.FUNC_ID_ZW_DeleteReturnRoute(zd.Node_ID, Priority)

                ' A delete that does not finish cleanly stops the routine with ARR_Error, so new
                ' routes are never added on top of existing ones.
                b = WaitForFinish(gResponse, "DS_Set_Reset_Return_Route", True, False)
                If Not b Then
                    LogDebug("Delete Return Route for all routes in node " & zd.Node_ID.ToString & " FAILED")

                    LogWarning("Delete (current) Return Routes for " & DeviceName(zd) & " (" & zd.Node_ID.ToString & ") failed, Add Return Route will not be attempted.")

                    Return ARR_Returns.ARR_Error

                End If
            End If

        Catch ex As Exception
            ' An exception during the delete is only logged; execution still falls through to
            ' assigning routes.
            LogDebug("Delete Return Route for all routes in node " & zd.Node_ID.ToString & " FAILED: " & ex.Message)

        End Try

        Return App.DS_AssignRoutesForAllDestNodes(zd, Priority)

    End Function

#End Region

#Region "ZWAPI Thread Routines"

    ''' <summary>
    ''' Creates the shared ManualResetEvent and command queue if they are missing, then starts a new
    ''' command thread when none exists, when it is no longer alive, or when it is in a stopped,
    ''' unstarted or aborted state. Errors are logged rather than raised.
    ''' </summary>
    Friend Sub ZWaveAPIThread_Start_Check()

        Dim blnstart As Boolean = False

        Try

            If ZWaveAPIThread_MRE Is Nothing Then ZWaveAPIThread_MRE = New Threading.ManualResetEvent(False)
            If ZWaveAPIThread_Queue Is Nothing Then ZWaveAPIThread_Queue = New Queue

            If ZWaveAPIThread Is Nothing Then

                blnstart = True
            Else

                If Not ZWaveAPIThread.IsAlive Then
                    blnstart = True

                End If

                Select Case ZWaveAPIThread.ThreadState
                    Case Threading.ThreadState.StopRequested, Threading.ThreadState.Unstarted, Threading.ThreadState.Stopped, Threading.ThreadState.AbortRequested, Threading.ThreadState.Aborted
                        LogError(": Z-Wave API Command Execution thread was in a bad state - restarting: " & ZWaveAPIThread.ThreadState.ToString)
                        blnstart = True

                End Select

            End If

            If blnstart Then

                ' The thread name includes the interface's friendly name, or Main when that name
                ' is empty.
                ZWaveAPIThread = New Threading.Thread(AddressOf ZWaveAPIThreadProc)
                ' Set thread name to be able to identify it in debugger
                ZWaveAPIThread.Name = "(System)_" & GTS() & "_Z-Wave_API_Commands_" & IIf(String.IsNullOrEmpty(gFriendlyName), "Main", gFriendlyName).ToString
                ZWaveAPIThread.Start()

            End If

        Catch ex As Exception

            LogError(": Exception starting the Z-Wave API Execution Thread: " & ex.Message)
            LogDebug("Exception starting the Z-Wave API Execution Thread: " & ex.Message)

        End Try

    End Sub

#End Region

#Region "Utility Routines"

    ''' <summary>adds the following values of the node with property "NodeListening" set to "True"</summary>
    Private Sub Add_Node_Numbers(ByRef TotalNodes As Byte, ByRef ListenNodes As Byte, ByRef NonListenNodes As Byte, ByRef FLIRSNodes As Byte)

        Dim cntrNetwork As clsZWNetwork_V3dot0 = Nothing
        Dim Nodes() As clsZWaveRoot_3dot0 = Nothing

        cntrNetwork = MyNetwork()
        If cntrNetwork Is Nothing Then Return

        Nodes = cntrNetwork.GetNodeList

        If Nodes Is Nothing Then Return
        If Nodes.Length < 1 Then Return

        TotalNodes = 0
        ListenNodes = 0
        NonListenNodes = 0
        FLIRSNodes = 0

        For Each zr1 As clsZWaveRoot_3dot0 In Nodes

            If zr1 Is Nothing Then Continue For

            If Not zr1.Exists Then Continue For

            ' The counters are Bytes; if more than 255 nodes push a counter past its range and the
            ' addition raises, the error goes to the caller, which in Add_Node_Timeout falls back
            ' to its fixed timeout.
            TotalNodes += 1

            If IsListening(zr1.NodeID) Then
                If IsBeamingNode(zr1.NodeID) Then
                    FLIRSNodes += CByte(1)
                Else
                    ListenNodes += CByte(1)
                End If
            Else
                NonListenNodes += CByte(1)
            End If

        Next

        ' Every existing node falls into exactly one of the three categories, so this warning
        ' fires only if the counts disagree.
        If ((ListenNodes + NonListenNodes) + FLIRSNodes) <> TotalNodes Then
            LogWarning("The total nodes on interface " & gFriendlyName & " does not calculate properly within the totals of the node listening types.")
        End If

    End Sub

    Private Function Add_Node_Timeout(ByRef Item As Response_Frame_Object) As Integer

        ' Calculate the time allowed to complete the add node command.

        Dim TotalNodes As Byte
        Dim ListenNodes As Byte
        Dim NonListenNodes As Byte
        Dim FLIRSNodes As Byte

        Dim TimeOut As Integer

        Try

            ' When Add_Node_Numbers returns early, all counts stay zero, and the two lines below
            ' turn that into one listening node out of one total.
            Add_Node_Numbers(TotalNodes, ListenNodes, NonListenNodes, FLIRSNodes)

            If TotalNodes = 0 Then TotalNodes = 1

            If ((ListenNodes + NonListenNodes) + FLIRSNodes) = 0 Then ListenNodes = TotalNodes

            If Not Item.Outgoing Is Nothing Then

                If Item.Outgoing.Length > 3 Then

                    ' Frames with more than 3 outgoing bytes also add 732 ms per node; for
                    ' example, 10 listening, 2 FLIRS and 15 total give 76000 + 2170 + 7034 + 10980
                    ' = 96184 ms.
                    TimeOut = 76000 + (ListenNodes * 217) + (FLIRSNodes * 3517) + (TotalNodes * 732)

                Else
                    ' Without the per-node term, the same counts give 76000 + 2170 + 7034 = 85204
                    ' ms.
                    TimeOut = 76000 + (ListenNodes * 217) + (FLIRSNodes * 3517)

                End If
            Else
                TimeOut = 76000 + (ListenNodes * 217) + (FLIRSNodes * 3517)

            End If

        Catch ex As Exception
            ' Any exception, including a missing Item, falls back to a fixed 79734 ms.
            TimeOut = 79734

        End Try

        Return TimeOut

    End Function

#End Region

#End Region

End Class

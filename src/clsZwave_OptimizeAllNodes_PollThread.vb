' Keeps Z-Wave devices polled and runs network-wide neighbor optimization for the current network.
' PollThread_Start_Check starts a background thread running PollThreadProc. About once a second
' that loop subtracts the elapsed seconds from each device's PollCounter. When a device is due, a
' listening node gets a POLL_NODE entry on its interface's zwPollDeviceQ, and a sleeping node gets
' a POLL_NODE item on its ZWRoot.WakeUp_CQ. Optimize_All_Nodes_Real queues Add Return Route
' wake-up items for well-rated sleeping nodes and runs a neighbor update on each remaining node,
' publishing progress through OptomizeAllStatus. The poll thread and
' Add_Return_Route_WakeUp_Enqueue both write WakeUp_CQ, and both hold a SyncLock on zd.ZWRoot
' while doing so.
Option Strict Off
Option Explicit On
Imports Scheduler
Imports HomeSeerAPI
Imports Zensys.ZWave
Imports Zensys.ZWave.Devices
Imports Zensys.ZWave.Enums
Imports Zensys.ZWave.Xml.Application
Imports Zensys.ZWave.ZWaveUtils
Imports ZWave_Company
Imports ZW_ConstantsEnums
Imports ZW_FrameTypesEnum
Imports ZW_FuncEnums
Imports ZWaveUpdate
Imports System.Threading

Partial Class clsZwave

#Region "THREAD Handling"

#Region "Poll Thread procedures"


#End Region

#End Region


  ''' <summary>
  ''' For manufacturer IDs 64 and 122 with the multi-instance class, a level change is answered by
  ''' re-reading all levels, which waits for the result, instead of taking the level from the frame.
  ''' </summary>
  Friend Sub NodeChangeEvent_SetLevel(ByRef zd As clsZWaveDevice, ByVal NodeID As Byte, ByVal Frame() As Byte)

    If zd.ZWRoot.Manufacturer_ID = 64 Then
      If zd.ZWRoot.CheckClass(CommandClasses.Types.COMMAND_CLASS_MULTI_INSTANCE) Then
        zd.API.App.GetAllLevels(zd, eWaitOrNot.Wait, False, False, Nothing)
        Return
      End If
    End If

    If zd.ZWRoot.Manufacturer_ID = 122 Then
      If zd.ZWRoot.CheckClass(CommandClasses.Types.COMMAND_CLASS_MULTI_INSTANCE) Then
        Util.LogInfo("Test function for Schneider Electric/Merten Dimmer Switch. Contact Contoso if the Status Updates properly for " & Util.DeviceName(zd), Nothing, "#FFFFFF")
        zd.API.App.GetAllLevels(zd, eWaitOrNot.Wait, False, False, Nothing)
        Return
      End If
    End If

    ' Only the generic path clears the failure count; the two early returns above leave
    ' Poll_Failures as it was.
    zd.ZWData.Poll_Failures = 0

    Util.LogDebugNC("SET_NEW_LEVEL (2) called from NodeChangeEvent_SetLevel handling " & Util.DeviceName(zd.dvRef), Nothing, "")

    Set_New_Level_Enqueue(zd, CommandClasses.Types.COMMAND_CLASS_BASIC, Frame, -1)

  End Sub


  ''' <summary>
  ''' Returns True if an ADD_RETURN_ROUTE item was already queued for this device or has just been
  ''' added. Returns False if the device or its data is missing, if the device lacks the wake-up
  ''' class, or if an exception occurs. The device's wake-up queue holds at most one such item.
  ''' </summary>
  Private Function Add_Return_Route_WakeUp_Enqueue(ByRef zd As clsZWaveDevice, ByVal MSG As String, ByRef Res As ControllerFunction) As Boolean
    Try
      If zd Is Nothing Then Return False

      If zd.ZWData Is Nothing Then Return False
      If Not zd.ZWRoot.CheckClass(CommandClasses.Types.COMMAND_CLASS_WAKE_UP) Then Return False

      If MSG Is Nothing Then MSG = ""

      ' The poll thread enqueues POLL_NODE items into the same WakeUp_CQ under this lock, so the
      ' existence check and the enqueue must not interleave with it.
      SyncLock zd.ZWRoot
      If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue

      Dim exists As Boolean = False

      Dim wuq As clsWakeUp_Queue_Item

      If zd.ZWRoot.WakeUp_CQ.Count > 0 Then
        Dim tqa() As clsWakeUp_Queue_Item = Nothing
        Dim ctqa() As clsWakeUp_Queue_Item
        Dim i As Integer

        ' The search runs over a copied array, never over the live queue.
        ReDim tqa(zd.ZWRoot.WakeUp_CQ.Count - 1)
        zd.ZWRoot.WakeUp_CQ.CopyTo(tqa, 0)

        If tqa IsNot Nothing Then
          If tqa.Length > 0 Then
            ReDim ctqa(tqa.Length - 1)
            For i = 0 To tqa.Length - 1
              ctqa(i) = tqa(i)
            Next i
            For Each wuq In ctqa
              If wuq Is Nothing Then Continue For
              If wuq.item_type = enumWakeUp_Queue_Item_Types.ADD_RETURN_ROUTE Then
                exists = True
                Exit For
              End If
            Next
          End If
        End If

        If exists Then
          Return True
        End If

      End If

      wuq = New clsWakeUp_Queue_Item
      wuq.item_type = enumWakeUp_Queue_Item_Types.ADD_RETURN_ROUTE


      ' The message is logged only when a new item is actually queued; a duplicate returns above
      ' without logging, and an empty or blank MSG logs nothing.
      If Not String.IsNullOrEmpty(MSG.Trim) Then Util.LogInfo(MSG, Res)

      zd.ZWRoot.WakeUp_CQ.Enqueue(wuq)

      Return True
      End SyncLock

    Catch ex As Exception
      If gDebugLog Then LogDebug("Exception in Add Return Route WakeUp Enqueue: " & ex.Message)
      Return False
    End Try

  End Function


  ''' <summary>
  ''' Optimizes every node in turn. SkipARR is passed per node, but it is forced to 1 for
  ''' controllers. OptomizeAllStatus moves from Inactive to Starting, then to 10000 plus the
  ''' remaining count, then to Inactive, Aborted or Incomplete_Error. When the run was not aborted
  ''' or errored, the cleanup block finally sets Complete_All_OK or Complete_Some_Failed.
  ''' </summary>
  Friend Sub Optimize_All_Nodes_Real(ByVal SkipARR As Integer, ByRef Res As ControllerFunction, ByVal RunningInOwnThread As Boolean)

    Dim MESSAGE As String = ""

    Dim zd As clsZWaveDevice
    Dim q_nodes As Queue
    Dim q_nonlisteners As Queue

    Dim num_nodes As Integer = 0

    Dim SleepCounter As Integer = 0
    Dim Last_Rating As strNeighbor_Rating

    Dim Q_WUP_MESSAGE As String = ""

    OptomizeAllStatus = enumOptomizeAllStatus.Inactive

    Util.LogInfo("Starting Z-Wave node neighbor update for all Z-Wave devices...", Res, "#000000")

    Dim return_route_msg As String = ""
    Dim failed_nodes As String = ""

    ' An empty system still passes through cleanup. With both message strings empty it ends as
    ' Complete_All_OK.
    If DM.Device_Count < 1 Then
      Util.LogInfo("There are no devices in the system to optimize.", Res, "#FF0000")
      GoTo cleanup
    End If

    Try

      ' failed_nodes is given to the list builder here and is read again at cleanup to choose the
      ' final status.
      q_nodes = Get_Optimize_Node_List(failed_nodes, False)
      q_nonlisteners = Get_Optimize_NonListeners_ARR_List()

      If q_nodes Is Nothing AndAlso q_nonlisteners Is Nothing Then GoTo cleanup

      If q_nodes IsNot Nothing Then num_nodes = q_nodes.Count
      If q_nonlisteners IsNot Nothing Then num_nodes += q_nonlisteners.Count

      If num_nodes = 0 Then GoTo cleanup

      Dim max_beam_nodes As Integer

      ' If the beaming count cannot be read, 1 is used so the wait estimate below still has a
      ' divisor-like input.
      Try
        max_beam_nodes = ZWMain.BeamingNodeCount
      Catch ex As Exception
        max_beam_nodes = 1
      End Try

      Dim LogDevicePollFailures As Boolean = True

      ' This flag only controls whether a log message is built for each queued wake-up item. An
      ' empty message makes Add_Return_Route_WakeUp_Enqueue queue silently.
      If Not MyNetwork() Is Nothing Then LogDevicePollFailures = MyNetwork.gLogZWPollErrors

      If q_nonlisteners IsNot Nothing AndAlso q_nonlisteners.Count > 0 Then

        ' The loop body runs at least once, which the Count check above allows. Sleeping nodes
        ' rated anything other than Acceptable or Excellent are dequeued and dropped without
        ' queuing.
        Do
          zd = q_nonlisteners.Dequeue
          If zd Is Nothing Then Continue Do
          If zd.ZWData Is Nothing Then Continue Do

          Last_Rating = Util.Neighbor_Count_Rating(zd, SleepCounter)
          If Last_Rating.Rating = eNeighbor_Rating.Acceptable Or Last_Rating.Rating = eNeighbor_Rating.Excellent Then
            Q_WUP_MESSAGE = ""

            If LogDevicePollFailures Then
              Q_WUP_MESSAGE = Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") is a sleeping node but has an acceptable or excellent neighbor rating. Queuing Add Return Route for the next time the device wakes up."
            End If

            Add_Return_Route_WakeUp_Enqueue(zd, Q_WUP_MESSAGE, Res)
          End If

        Loop While q_nonlisteners.Count > 0

      End If

      If q_nodes Is Nothing Then GoTo cleanup
      If q_nodes.Count < 1 Then GoTo cleanup

      ' The estimate is computed once and passed unchanged to every per-node call below.
      Dim est_waittime As TimeSpan = Get_Optimize_WaitTime(q_nodes.Count, max_beam_nodes)

      ' Minutes are floored and seconds are not zero-padded, so 125 seconds logs as "2:5".
      LogInfo("Optimize complete wait time is " & Math.Floor(est_waittime.TotalMinutes).ToString & ":" & est_waittime.Seconds.ToString)

      Dim prior_route_msg As String = ""

      prior_route_msg = ""
      MESSAGE = ""

      LogInfo("There are approximately " & q_nodes.Count.ToString & " nodes to optimize.", Res, "#000000")

      If MyNetwork() Is Nothing Then
        LogError("Network cannot be optimized - the network object is currently invalid.", Res, "#FF0000")
        GoTo cleanup
      End If

      ' The Optimizing flag is set only after the network null check. Cleanup clears it inside its
      ' own Try.
      MyNetwork.Optimizing = True

      OptomizeAllStatus = enumOptomizeAllStatus.Starting

      Do Until q_nodes.Count < 1

        If Not Res Is Nothing Then Res.OperationTime = Now
        zd = q_nodes.Dequeue

        If zd Is Nothing Then Continue Do

        ' Progress is encoded as 10000 plus the nodes still queued. With 5 nodes, the first
        ' dequeued sets 10004 and the last sets 10000.
        OptomizeAllStatus = CType(10000 + q_nodes.Count, enumOptomizeAllStatus)

        Dim LocalConBeam, RemoteConBeam, HasBeam As Boolean
        LocalConBeam = False
        RemoteConBeam = False
        HasBeam = False

        Dim oldLI As Integer = -9

        LogInfo("Optimizing node " & zd.Node_ID.ToString & " (" & DeviceName(zd.dvRef) & ")...", Res, "#000000")

        ' The per-node call fills return_route_msg afresh, and the line after the Select appends
        ' it to the text gathered so far. After the loop it therefore holds every node's
        ' return-route text, which decides the final status.
        prior_route_msg = return_route_msg
        return_route_msg = ""

        ' The interface ID is captured before processing so a change made by the neighbor update
        ' can be reported afterwards.
        oldLI = MyNetwork.Remote_Interface_ID(zd.Node_ID)

        Dim skipARR_for_this_node As Integer = SkipARR

        If zd.API.LocalRoot(zd.Node_ID).GenericType = Zensys.ZWave.GenericDevices.Types.STATIC_CONTROLLER Or zd.API.LocalRoot(zd.Node_ID).GenericType = Zensys.ZWave.GenericDevices.Types.GENERIC_CONTROLLER Then
          skipARR_for_this_node = 1
        End If

        If zd.API.CTRL_IsInclusion Then
          ' A SIS network update is requested when the interface has never had one (Date.MinValue)
          ' or the last was more than 11.9 hours ago. A return of 0 is treated as success, and a
          ' failure does not stop the optimization.
          If zd.API.Last_Network_Update = Date.MinValue OrElse Now.Subtract(zd.API.Last_Network_Update).TotalHours > 11.9 Then
            LogInfo("Requesting a network update from the SIS for interface " & zd.API.gFriendlyName)
            Dim ret_req As ZW_ControllerConst.REQUEST_NETWORK_UPDATE_Status = Nothing
            ret_req = zd.API.Friend_FUNC_ID_ZW_RequestNetworkUpdate
            If ret_req = 0 Then
              LogInfo(zd.API.gFriendlyName & " received a network update successfully.")
            Else
              LogInfo(zd.API.gFriendlyName & " failed to get a network update but the optimization will continue.")
            End If
          End If
        End If

        Dim message_color As String = "#000000"

        ' LocalConBeam, RemoteConBeam and HasBeam are set through this call; only RemoteConBeam is
        ' read afterwards.
        Dim rnnu_result As RNNU_ARR_Returns = zd.API.RequestNodeNeighborUpdate_ProcessNode(zd, return_route_msg, LocalConBeam, RemoteConBeam, HasBeam, est_waittime, skipARR_for_this_node, Res)

        MESSAGE = ""
        MESSAGE = "Done.  "

        ' The cases with empty bodies keep the plain "Done." text in black. Only values not listed
        ' at all reach Case Else.
        Select Case rnnu_result
          Case ZW_ConstantsEnums.RNNU_ARR_Returns.RNNU_Cannot_Reach
            MESSAGE &= "The optimization was not executed as the node cannot be reached.  "
            message_color = "#FF0000"
          Case ZW_ConstantsEnums.RNNU_ARR_Returns.RNNU_Success_ARR_Not_Applicable
            MESSAGE &= "The optimization was successful, Add Return Route is not applicable for this node.  "
            message_color = "#000000"
          Case ZW_ConstantsEnums.RNNU_ARR_Returns.Controller_No_Function
            MESSAGE &= "The operation did not complete because it is not applicable to a controller.  "
            message_color = "#000080"
          Case ZW_ConstantsEnums.RNNU_ARR_Returns.Invalid_Environment
            message_color = "#FF0000"
            MESSAGE &= "The operation was not started because of an environmental error (e.g. Bad node number).  "
          Case ZW_ConstantsEnums.RNNU_ARR_Returns.RNNU_Error_ARR_Not_Done
          Case ZW_ConstantsEnums.RNNU_ARR_Returns.RNNU_NoStart_ARR_Not_Done
          Case ZW_ConstantsEnums.RNNU_ARR_Returns.RNNU_Success_ARR_Error
          Case ZW_ConstantsEnums.RNNU_ARR_Returns.RNNU_Success_ARR_NoRoute
          Case ZW_ConstantsEnums.RNNU_ARR_Returns.RNNU_Success_ARR_Not_Done
          Case ZW_ConstantsEnums.RNNU_ARR_Returns.Successful
          Case Else
            message_color = "#FF0000"
            MESSAGE &= "The results could not be determined due to an unknown error.  Check the log for any additional information.  "
        End Select

        return_route_msg = prior_route_msg & return_route_msg


        ' The interface change is reported only when all of these hold: the node needs remote
        ' beaming, its interface ID is non-negative or 254, more than one interface exists, and
        ' the ID differs from the one captured before processing.
        If RemoteConBeam Then
          If MyNetwork.Remote_Interface_ID(zd.Node_ID) >= 0 Or MyNetwork.Remote_Interface_ID(zd.Node_ID) = 254 Then
            If IFace_Count() > 1 Then
              If Not oldLI = MyNetwork.Remote_Interface_ID(zd.Node_ID) Then
                MESSAGE &= "The remote ZW interface to use was updated.  "
              End If
            End If
          End If
        End If


        If MESSAGE <> "" Then
          LogInfo(MESSAGE, Res, message_color)
        End If

        If zd.API.CTRL_IsSUCorSISorPrimary Then

          ' Routing info is read only on a SUC, SIS or primary controller that uses the installer
          ' library or serial API version 5 or above. Only results longer than 28 bytes are
          ' stored.
          If zd.API.m_LibType = Libraries.InstallerLib Or zd.API.CTRL_SerialAPIVersion >= 5 Then
            Try

              Dim results() As Byte = Nothing

              results = zd.API.GetRoutingInfo(zd.Node_ID, True, True, False)

              If results IsNot Nothing Then
                If results.Length > 28 Then
                  zd.ZWRoot.Neighbor_Info = results
                  zd.ZWRoot.Neighbor_Info_Updated = Date.Now

                  ' Saving to the database and building the neighbor list each swallow their own
                  ' errors, so one failing does not skip the other.
                  Try
                    DoDBConfigItem(DBDoWhat.SaveZWDevice, zd, zd.dvRef)
                  Catch ex As Exception
                  End Try

                  Try
                    Dim NS As String = zd.API.App.Get_Neighbor_List(zd, False)
                    If Not Res Is Nothing Then Res.Status.Add("Node " & zd.Node_ID.ToString & " Neighbor Status: " & NS)
                  Catch ex As Exception
                  End Try

                End If

              End If

            Catch ex As Exception

            End Try

          End If

        End If


        LogInfo("------------------------------------------------------", Res, "#FFFFFF")

        ' Abort is checked only after a node has finished, so the node in progress always
        ' completes.
        If Not Res Is Nothing Then
          If Res.Abort Then
            LogWarning("Z-Wave Optimization of the entire network was aborted early.", Res, "#D58000")
            OptomizeAllStatus = enumOptomizeAllStatus.Aborted
            Exit Do
          End If
        End If

      Loop

      ' Aborted is kept; any other in-loop status is reset to Inactive.
      If OptomizeAllStatus = enumOptomizeAllStatus.Aborted Then
      Else
        OptomizeAllStatus = enumOptomizeAllStatus.Inactive
      End If


    Catch ex As Exception
      LogError("In node neighbor update for entire network: " & ex.Message, Res, "#FF0000")
      OptomizeAllStatus = enumOptomizeAllStatus.Incomplete_Error
    End Try


' Both the GoTo jumps and normal fall-through arrive here, so the Optimizing flag is cleared on
' every path.
cleanup:

    Try
      MyNetwork.Optimizing = False
    Catch ex As Exception
    End Try

    If Not Res Is Nothing Then Res.OperationTime = Now

    If Not Res Is Nothing Then
      ' The abort request is consumed so the next run does not stop at once. Returning here leaves
      ' the status as the loop set it, and the completion status is not computed.
      If Res.Abort Then
        Res.Abort = False
        Return
      End If
    End If

    ' An exception inside the run leaves Incomplete_Error in place, and "Optimization complete."
    ' is not logged.
    If OptomizeAllStatus = enumOptomizeAllStatus.Incomplete_Error Then Return

    Util.LogInfo("Optimization complete.", Res, "#000080")

    ' The final status follows this table. Both strings empty gives Complete_All_OK. Only
    ' return-route text gives Complete_Some_Failed. Only failed nodes gives Complete_All_OK. Both
    ' present gives Complete_Some_Failed.
    If return_route_msg.Trim = "" And failed_nodes.Trim = "" Then
      OptomizeAllStatus = enumOptomizeAllStatus.Complete_All_OK
      Return
    End If

    If failed_nodes.Trim = "" Then
      OptomizeAllStatus = enumOptomizeAllStatus.Complete_Some_Failed
      Return
    End If

    If return_route_msg.Trim = "" Then
      OptomizeAllStatus = enumOptomizeAllStatus.Complete_All_OK
      Return
    End If

    OptomizeAllStatus = enumOptomizeAllStatus.Complete_Some_Failed

  End Sub

  ''' <summary>
  ''' True only while a poll thread object exists and that thread has not ended.
  ''' </summary>
  Friend Function PollingRunning() As Boolean

    If PollThread Is Nothing Then Return False
    If Not PollThread.IsAlive Then Return False

    Return True

  End Function

  ''' <summary>
  ''' Starts a fresh poll thread when none exists or the previous one has ended, and creates the
  ''' wait event the poll loop sleeps on. The event is created once and reused across restarts.
  ''' </summary>
  Friend Sub PollThread_Start_Check()

    Dim NeedsStart As Boolean = False

    Dim NetworkHomeID As String
    Dim com As ControllerFunction

    Dim exx As Exception

    Try

      If PollThread Is Nothing Then NeedsStart = True
      If PollThread IsNot Nothing Then
        If Not PollThread.IsAlive Then NeedsStart = True
      End If

      If NeedsStart Then
        NetworkHomeID = ""

        Try
          NetworkHomeID = MyNetwork.HomeID
          ' A null HomeID logs as "(ERROR)". An exception leaves the ID as an empty string, and
          ' the thread is still started.
          If NetworkHomeID Is Nothing Then NetworkHomeID = "(ERROR)"
        Catch ex As Exception
          exx = ex
        End Try

        LogInfo("Starting Z-Wave Polling for Network " & NetworkHomeID & "...", com)

        PollThread = New Thread(New ThreadStart(AddressOf PollThreadProc))
        PollThread.Name = "(System)_" & GTS() & "_Z-Wave Polling"
        PollThread.Start()
      End If

      If PollThread_MREV Is Nothing Then
        PollThread_MREV = New ManualResetEvent(False)
      End If

    Catch ex As Exception
      LogError("Starting Z-Wave Polling, exception is: " & ex.Message, com)
    End Try

  End Sub

  ''' <summary>
  ''' Drains each interface's poll queue by dequeuing until it reports empty. An error on one
  ''' interface is swallowed so the remaining interfaces are still cleared.
  ''' </summary>
  Friend Sub ClearPollQueues()

    Dim zw As ZWaveAPI = Nothing
    Dim Qitem As zwque_entry = Nothing

    Try

      For i = 0 To Me.IFace_Count - 1
        zw = Me.IFace_Get_ByIndex(i)
        If zw Is Nothing Then Continue For
        If zw.zwPollDeviceQ IsNot Nothing Then

          Try

            If zw.zwPollDeviceQ.Count > 0 Then

              Do

                zw.zwPollDeviceQ.TryDequeue(Qitem)

                If zw.zwPollDeviceQ.Count < 1 Then
                  Exit Do
                End If

              Loop

            End If

          Catch ex As Exception

          End Try
        End If
      Next

    Catch ex As Exception
      If gDebugLog Then LogDebug("Exception clearing the poll queues: " & ex.Message)
    End Try

  End Sub

  ''' <summary>
  ''' For every network interface acting as an inclusion controller, requests a network update once
  ''' the last one is more than 12 hours old. The result is discarded. It runs on every poll pass,
  ''' before the one-second check.
  ''' </summary>
  Private Sub SyncRemoteInterfaces()

    Dim ns As clsZWNetwork_V3dot0 = Nothing
    Dim allns() As clsZWNetwork_V3dot0 = Nothing
    Dim zw As ZWaveAPI = Nothing
    Dim ifs As clsZWDataManager.clsZWStuff = Nothing

    If DM.Network_Count > 0 Then
      allns = DM.Network_Get_All
      If allns IsNot Nothing Then

        For Each ns In allns
          If ns Is Nothing Then Continue For
          Try
            ifs = DM.IFStuff_Get(ns.HomeID)
          Catch ex As Exception
            ifs = Nothing
          End Try

          If Not ifs Is Nothing Then
            If ifs.gZWave IsNot Nothing Then
              For k As Integer = 0 To ifs.IFace_Count_MinusOne
                zw = ifs.IFace_Get_ByIndex(k)
                If zw Is Nothing Then Continue For

                Try
                  If zw.CTRL_IsInclusion Then
                    If zw.Last_Network_Update.AddHours(12) < Date.Now Then
                      Dim res_req As ZW_ControllerConst.REQUEST_NETWORK_UPDATE_Status = Nothing
                      res_req = zw.Friend_FUNC_ID_ZW_RequestNetworkUpdate
                    End If
                  End If
                Catch ex As Exception
                End Try
              Next
            End If
          End If
        Next

      End If
    End If


  End Sub

  ''' <summary>
  ''' Runs until shutdown. A pass is skipped when there is no network, polling is suspended, or
  ''' there are no devices. Each pass ends by waiting up to 999 ms on PollThread_MREV; the event is
  ''' reset first, so only a Set made after that reset ends the wait early.
  ''' </summary>
  Private Sub PollThreadProc()

    Dim zd As clsZWaveDevice = Nothing
    Dim poll As Boolean = False
    Dim NonSleepingNodes As List(Of clsZWaveDevice)
    Dim q_entry As zwque_entry = Nothing


    Dim last_time_mark As Date = Date.Now
    Dim sec_since_last_mark As Integer = 0

    Do

      If MyHSPI.bShutDown Then Return

      If MyNetwork() Is Nothing Then GoTo wait_next
      If MyNetwork.gZWave Is Nothing Then GoTo wait_next
      If MyNetwork.gZWave.PollingSuspended Then GoTo wait_next

      NonSleepingNodes = Nothing

      NonSleepingNodes = MyNetwork.MyDevices

      If NonSleepingNodes Is Nothing Then GoTo wait_next
      If NonSleepingNodes.Count < 1 Then GoTo wait_next

      SyncRemoteInterfaces()

      Try

        ' Elapsed time is rounded to whole seconds. Under one second the pass is skipped without
        ' moving the mark, so 0.4 s now and 0.7 s next time count as about 1 s together.
        sec_since_last_mark = Convert.ToInt32(Date.Now.Subtract(last_time_mark).TotalSeconds)

        If sec_since_last_mark < 1 Then
          GoTo wait_next
        End If

        last_time_mark = Date.Now

        For Each zd In NonSleepingNodes

          If zd Is Nothing Then Continue For

          Dim zd_data As clsZWaveDataV3dot0 = zd.ZWData

          If zd.ZWRoot Is Nothing Then Continue For

          If zd_data Is Nothing Then Continue For

          If zd.API Is Nothing Then Continue For
          If zd.API.Disabled Then Continue For
          If zd.API.InitFull = False Then Continue For

          If MyHSPI IsNot Nothing Then

            If MyHSPI.FirmwareUpdateInProgress Then Continue For

          End If


          If InvalidNode(zd.Node_ID) Then
            Continue For
          End If

          ' Devices with no poll schedule and a zero rate are never polled.
          If zd_data.PollChanges.Count < 1 And zd_data.PollRate = 0 Then
            Continue For
          End If

          Dim origRate As Integer = zd_data.PollRate

          zd_data.PollRate = Class_NoObfuscation.PollChanges_GetCurrent(zd_data.PollChanges, zd_data.PollRate)

          ' A current rate of 0 disables polling and zeroes the counter, so re-enabling starts a
          ' fresh countdown from the new rate.
          If zd_data.PollRate = 0 Then
            zd_data.PollCounter = 0
            Continue For
          ElseIf zd_data.PollRate <> origRate Then

            ' Changing the poll rate.  Need to compensate for the poll
            ' rate change by increasing or decreasing the poll counter..

            Dim polldiff As Integer = 0

            ' The counter is shifted by the rate difference to keep the remaining wait consistent
            ' with the new rate. For example, with counter 20, a change from 60 to 300 makes it
            ' 260. With counter 200, a change from 300 to 60 makes it -40, so the device is due on
            ' this pass.
            If origRate < zd_data.PollRate Then
              'increasing the poll counter delay
              polldiff = zd_data.PollRate - origRate
              zd_data.PollCounter += polldiff
            Else
              polldiff = origRate - zd_data.PollRate
              zd_data.PollCounter -= polldiff
            End If

          End If

          Try

            ' A device is due once its counter drops to zero or below.
            zd_data.PollCounter -= sec_since_last_mark

            If zd_data.PollCounter > 0 Then Continue For

            If IsListener(zd) Then

              ' The counter is reloaded only when an entry is actually enqueued. A device already
              ' in the queue keeps a non-positive counter and is retried on the next pass.
              If Not zd.API.InPollQueue(zd) Then

                ' A negative rate is stored as 0, so the reloaded counter is never negative.
                If zd_data.PollRate < 0 Then
                  zd_data.PollRate = 0
                End If

                q_entry = New zwque_entry

                q_entry.command_type = command_type_values.POLL_NODE
                q_entry.NodeID = zd.Node_ID
                q_entry.wait = False
                q_entry.zd = zd

                zd.API.zwPollDeviceQ.Enqueue(q_entry)
                zd.ZWData.PollCounter = zd_data.PollRate

                If zd_data.PollCounter < 0 Then
                  zd_data.PollCounter = 0
                End If

              End If

            Else

              ' A non-listening node without the wake-up class is not polled at all.
              If zd.ZWRoot.CheckClass(CommandClasses.Types.COMMAND_CLASS_WAKE_UP) Then
                SyncLock zd.ZWRoot

                Dim CreateQ As Boolean = False

                If zd.ZWRoot.WakeUp_CQ Is Nothing Then
                  zd.ZWRoot.WakeUp_CQ = New Queue
                  CreateQ = True
                ElseIf zd.ZWRoot.WakeUp_CQ.Count < 1 Then
                  CreateQ = True
                End If

                'Check if this object is already on the offline command queue (if any)

                Dim wuq As clsWakeUp_Queue_Item = Nothing

                ' A POLL_NODE item is added only if none exists for this device reference. The
                ' search runs over a copied array while the ZWRoot lock is held.
                If Not CreateQ Then

                  poll = False

                  If zd.ZWRoot.WakeUp_CQ.Count > 0 Then

                    Dim tqa() As clsWakeUp_Queue_Item = Nothing
                    ReDim tqa(zd.ZWRoot.WakeUp_CQ.Count - 1)
                    zd.ZWRoot.WakeUp_CQ.CopyTo(tqa, 0)

                    If tqa IsNot Nothing Then
                      If tqa.Length > 0 Then
                        For Each wuq In tqa
                          If wuq Is Nothing Then Continue For
                          If wuq.item_type = enumWakeUp_Queue_Item_Types.POLL_NODE And wuq.poll_ref = zd.dvRef Then
                            poll = True
                            Exit For
                          End If
                        Next
                      End If
                    End If

                  End If

                End If


                If CreateQ Or Not poll Then

                  wuq = New clsWakeUp_Queue_Item
                  wuq.item_type = enumWakeUp_Queue_Item_Types.POLL_NODE
                  wuq.poll_ref = zd.dvRef

                  zd.ZWRoot.WakeUp_CQ.Enqueue(wuq)

                End If
                End SyncLock

              End If

            End If


          Catch ex As Exception
            LogWarning("In Z-Wave polling: " & ex.Message)
          End Try

        Next

      Catch exx As Threading.ThreadAbortException
        If Not MyHSPI.bShutDown Then
          LogError("Z-Wave Poll Thread abort exception: " & exx.Message)
          LogDebug("Z-Wave Poll Thread abort exception: " & exx.Message)
        End If
      Catch ex As Exception
        LogWarning("In Z-Wave polling, error enumerating devices:" & ex.Message)
      End Try

wait_next:
      Try

        PollThread_MREV.Reset()

        PollThread_MREV.WaitOne(999, True)

      Catch ex As Exception

      End Try

    Loop

  End Sub

  ''' <summary>
  ''' Builds a removal object bound to the current network, starts the removal of the given node
  ''' through it, and returns that object to the caller.
  ''' </summary>
  Friend Function RemoveFailedNode(ByVal nodeid As Byte) As RFNSObject

    RemoveFailedNode = New RFNSObject(MyNetwork, Nothing)

    RemoveFailedNode.RemoveFailedNode(nodeid)

  End Function

End Class

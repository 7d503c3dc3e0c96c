' Runs a background cycle that, during a daily time window, walks the nodes of one Z-Wave network
' and works to keep their routes healthy. ZHealth_Proc is the worker thread. On each iteration it
' asks ZHealth_Date_Updates whether the window is open, refills a queue of nodes when it empties,
' and then sends each node no-op commands or an optimize request, pausing between nodes. Per-node
' counts go into a local ZHStat array and the class-level ZHStatLong array. They are reported when
' the window ends, or earlier once every node has enough successes. The class-level ZHealthRunning
' and LastZHealthChange carry state between iterations and calls.
Option Explicit On

Imports Scheduler
Imports ZUpdate.ZW_ConstantsEnums
Imports System.Threading
Imports Zensys.ZWave

Partial Friend Class clsZwave

#Region "Optimization"


    ''' <summary>
    ''' Sets zStart, zStop, ShouldBeRunning and ChangeMade (all passed in byref) based on what time it is now.
    ''' </summary>
    Private Sub ZHealth_Date_Updates(ByRef zStart As Date, ByRef zStop As Date, ByRef ShouldBeRunning As Boolean, ByRef ChangeMade As Boolean, ByRef zNet As clsZWNetwork_V3dot0)
        ' Any exception is only logged (when debug logging is on), so the ByRef outputs may be
        ' left partly updated. The caller then acts on whatever values they hold.
        Try
            ' With no network, none of the ByRef values is touched, not even ChangeMade, so the
            ' caller keeps its previous values.
            If zNet Is Nothing Then Exit Sub

            ' Both times are first built on the program's start date, using the configured hour
            ' and minute with seconds set to zero. They are then shifted to the right day below.
            zStart = New DateTime(gProgStartTime.Year, gProgStartTime.Month, gProgStartTime.Day, zNet.gZHealth_Start.Hour, zNet.gZHealth_Start.Minute, 0)
            zStop = New DateTime(gProgStartTime.Year, gProgStartTime.Month, gProgStartTime.Day, zNet.gZHealth_Stop.Hour, zNet.gZHealth_Stop.Minute, 0)

            ' The window's date is the calendar day of the most recent start time at or before the
            ' current minute. Example: started at 22:00 and checked at 08:00 the next morning with
            ' a start time of 02:00, zStart is 02:00 on that next morning.
            Dim Curr As New DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day, DateTime.Now.Hour, DateTime.Now.Minute, 0)
            ' Whole days between today and the program start date. For example, 0 on the day the
            ' program started and 1 on the day after.
            Dim DayOffset As Integer = Curr.Date.Subtract(gProgStartTime.Date).Days
            If zStart.TimeOfDay > Curr.TimeOfDay Then DayOffset -= 1
            zStart = zStart.AddDays(DayOffset)
            zStop = zStop.AddDays(DayOffset)

            ' Handles a window that crosses midnight. Example: start 23:00 and stop 04:00 gives a
            ' zStop that is earlier in the day than zStart, so zStop moves to 04:00 on the
            ' following day.
            If zStop.TimeOfDay < zStart.TimeOfDay Then zStop = zStop.Add(New TimeSpan(1, 0, 0, 0))

            ' ChangeMade is reset on every call. ShouldBeRunning is not: where no branch below
            ' sets it, the caller's value stands.
            ChangeMade = False

            ' Curr is truncated to the minute, so this equality holds for the whole start minute.
            ' The proc calls in many times during that minute.
            If DateTime.Compare(Curr, zStart) = 0 Then
                'It is the Z-Health Start Time... check quickly again before starting.
                If DateTime.Now.Subtract(LastZHealthChange).TotalSeconds > 60 Then
                    ' ShouldBeRunning is only set here when the last change was over 60 seconds
                    ' ago. Otherwise it keeps the caller's value for this call.
                    ShouldBeRunning = True
                    ChangeMade = True
                    LastZHealthChange = DateTime.Now
                End If
            ElseIf DateTime.Compare(Curr, zStop) = 0 Then
                'It is the Z-Health Stop Time
                ShouldBeRunning = False
                ' No 60-second guard applies at the stop minute, so every call during that minute
                ' reports a change.
                ChangeMade = True
                LastZHealthChange = DateTime.Now
            ElseIf DateTime.Compare(Curr, zStart) > 0 Then
                If DateTime.Compare(Curr, zStop) < 0 Then
                    'It is between Start and Stop times, but after Start
                    If ShouldBeRunning = False Then ChangeMade = True
                    ShouldBeRunning = True
                Else
                    'It is at or after it has passed the Stop Time
                    If ShouldBeRunning = True Then
                        ' Reached only when the window was thought open, so a stopped run is not
                        ' reported twice.
                        ChangeMade = True
                    End If
                    ShouldBeRunning = False
                End If
            End If
        Catch ex As Exception
            ' Only the message is logged, and only when debug logging is on.
            If gDebugLog Then LogDebug("Exception calculating Z-Health times: " & ex.Message, Nothing, "")
        End Try
    End Sub

    ''' <summary>
    ''' Thread proc. This is the thread procedure that our worker thread will run.
    ''' </summary>
    Private Sub ZHealth_Proc()
        ' A ThreadAbortException ends the thread silently. Any other exception escaping the inner
        ' blocks is logged twice and ends the thread for good.
        Try
            ' Checked once before setup and again at the top of each iteration, so a vanished
            ' network stops the thread.
            If MyNetwork() Is Nothing Then
                LogError("Error, Z-Health process cannot be used (Network=NOTHING)", Nothing, "")
                LogHealth("Error, Z-Health process cannot be used (Network=NOTHING)")
                Exit Sub
            End If
            ' The network is captured once. Later iterations only test MyNetwork() for Nothing and
            ' keep using this copy for settings and HomeID.
            Dim zNet As clsZWNetwork_V3dot0 = MyNetwork()   'for less cpu load use copy

            ' Default pause between nodes. It is replaced below according to the number of nodes
            ' in the current pass.
            Dim ZHealthTimeSpanOverride As New TimeSpan(0, 2, 0)

            Dim DateTimeI As TimeSpan, Loops As Integer, Num_Nodes As Integer
            Dim NodesToDo As Queue = Nothing
            Dim strReasonCode As String = ""
            Dim delayT As New Stopwatch
            ' Indexed directly by node ID, 0 to 255, and fully reset at the start of each run. The
            ' completion check and the history comparison look only at IDs 1 to 233.
            Dim ZHStat(255) As ZW_ConstantsEnums.ZHealthStat
            Dim HaveReported As Boolean = False
            ' Read once at thread start, so a later change to the quiet setting is not seen until
            ' the thread restarts.
            Dim QuietMode As Boolean = zNet.gZHealth_Quiet
            Dim NNUResults As ZW_ConstantsEnums.RNNU_ARR_Returns = ZW_ConstantsEnums.RNNU_ARR_Returns.Unknown
            Dim SetDoNNU As Boolean, TempBool As Boolean, DoNNU_Success As Boolean
            Dim Number_NNU_Nodes As Integer = 0, DO_NNU As Boolean, NeighborCount As Integer
            Dim NO_OP_Success As Boolean
            Dim tName As String = ""
            Dim strBeamNodes As Integer
            Dim AnyDifferences As Boolean = True
            Dim zNet_Start As Date = DateTime.Now
            Try
                ' Passed to Get_Optimize_WaitTime. It falls back to 1 if the count cannot be read.
                strBeamNodes = ZWMain.BeamingNodeCount
            Catch ex As Exception
                strBeamNodes = 1
            End Try
            Try
                ' Used only in log text. If the friendly name lookup throws, the HomeID is wrapped
                ' instead.
                tName = DM.GetFriendly(zNet.HomeID)
            Catch ex As Exception
                tName = "(Error/" & zNet.HomeID & ")"
            End Try
            ' Every iteration is a state check, a possible start or stop with a report, and at
            ' most one node processed. It then pauses at WaitUntilStarted, unless it jumps to
            ' NextLoop.
            Do
                If MyNetwork() Is Nothing Then
                    LogWarning("Warning: Z-Wave Network has changed or gone away - Z-Health is shutting down.", Nothing, "")
                    LogHealth("Warning: Z-Wave Network has changed or gone away - Z-Health is shutting down.")
                    Exit Sub
                End If
                Try
                    ' When the main interface is missing or not fully initialised, the thread
                    ' sleeps 30 seconds, then also takes the pause at WaitUntilStarted.
                    If (ZWMain Is Nothing) OrElse (ZWMain.InitFull = False) Then
                        If gDebugLog Then LogHealth("Warning: Z-Wave Network MAIN Interface has changed or gone away - Z-Health is pausing.")
                        Thread.Sleep(30000)
                        GoTo WaitUntilStarted
                    End If
                Catch ex As Exception
                    If gDebugLog Then LogHealth("Exception in ZHealth Process (MAIN Check): " & ex.Message)
                    Thread.Sleep(10000)
                    GoTo WaitUntilStarted
                End Try

                Try
                    ' Work happens only while Z-Health is enabled for this network and the
                    ' controller reports itself as SUC, SIS or primary. Otherwise the iteration
                    ' goes straight to the pause.
                    If (ZWMain.InitFull) AndAlso (zNet.gZHealth = True) AndAlso (ZWMain.CTRL_IsSUCorSISorPrimary) Then
                        '   Mode Is OK → do nothing
                    Else
                        GoTo WaitUntilStarted
                    End If
                Catch ex As Exception
                    If gDebugLog Then LogHealth("Exception in ZHealth Process (ZHealth/Controller Mode Check) for " & tName & ": " & ex.Message)
                    GoTo WaitUntilStarted
                End Try

                ' In VB these locals keep their values across iterations because they have no
                ' initializers. ShouldBeRunning therefore carries the previous state into
                ' ZHealth_Date_Updates, which compares against it.
                Dim zStart As Date, zStop As Date, ShouldBeRunning As Boolean, ChangeMade As Boolean
                Try
                    ZHealth_Date_Updates(zStart, zStop, ShouldBeRunning, ChangeMade, zNet)
                Catch ex As Exception
                    LogError("Exception in ZHealth Proc with date updates.", Nothing, "")
                    ' Exit Do leaves the loop and the Sub returns, so a failure here stops
                    ' Z-Health until the thread is started again.
                    Exit Do
                End Try

                Try
                    ' A new run begins only when none is active, the window is open, and no early
                    ' finish has already happened in this window.
                    If ZHealthRunning = False Then
                        If ShouldBeRunning = True Then
                            ' HaveReported is set when all nodes are optimized early and cleared
                            ' when a run stops or once the window has ended, so a run that
                            ' finished early is not started again within the same window.
                            If HaveReported = False Then
                                ' Loops counts passes over the node list and restarts at zero for
                                ' each run.
                                Loops = 0
                                For X As Integer = 0 To 255
                                    ZHStat(X).DeviceName = ""
                                    ZHStat(X).NodePresent = False
                                    ZHStat(X).RNNUSuccess = 0
                                    ZHStat(X).RNNUFailure = 0
                                    ZHStat(X).NOPSuccess = 0
                                    ZHStat(X).NOPFailure = 0
                                    ZHStat(X).Controller = False

                                    ' Only the name and presence of ZHStatLong are cleared. Its
                                    ' counters keep totals from earlier runs.
                                    ZHStatLong(X).DeviceName = ""
                                    ZHStatLong(X).NodePresent = False
                                Next
                                If gDebugLog Then LogHealth("Z-Health starting for " & zNet.HomeID)
                                ' This class-level flag is what the rest of the loop tests to
                                ' decide whether nodes are processed in this iteration.
                                ZHealthRunning = True
                                LogInfo("ZHealth is starting Z-Wave network optimization for " & zNet.HomeID & " (" & tName & ").", Nothing, "#FFFFFF")
                            End If
                        Else
                            HaveReported = False
                        End If
                    End If
                Catch ex As Exception
                    If gDebugLog Then LogHealth("Exception in ZHealth Process (START Check): " & ex.Message)
                    GoTo WaitUntilStarted
                End Try

                Try
                    ' Checked only after more than four passes. A node counts as done when present
                    ' and either a controller, or with more than three optimize successes, or with
                    ' more than three no-op successes.
                    If Loops > 4 Then
                        'if ever the loops are higher than 4, then check to make sure that all nodes that are present have been optimized relatively recently - if so, turn the 'done' flag var to true
                        Number_NNU_Nodes = 0
                        For X As Integer = 1 To 233
                            If ZHStat(X).NodePresent = True Then
                                If ZHStat(X).Controller Then
                                    Number_NNU_Nodes = Number_NNU_Nodes + 1
                                ElseIf ZHStat(X).RNNUSuccess > 3 Then
                                    Number_NNU_Nodes = Number_NNU_Nodes + 1
                                ElseIf ZHStat(X).NOPSuccess > 3 Then
                                    Number_NNU_Nodes = Number_NNU_Nodes + 1
                                End If
                            End If
                        Next
                        ' Compared with the size of the latest node list. Example: 12 nodes
                        ' listed, and after five passes each has four successful no-ops, gives 12
                        ' = 12, so the run ends early.
                        If Number_NNU_Nodes = Num_Nodes Then
                            ' Setting HaveReported keeps the start check above from launching
                            ' another run until the window closes and the flag is cleared.
                            HaveReported = True
                            ZHealthRunning = False
                            LogInfo("ZHealth is stopping Z-Wave network optimization early for " & tName & " - all nodes optimized - ZHealth stats:", Nothing, "#9933FF")
                            LogHealth("ZHealth is stopping Z-Wave network optimization early for " & tName & " - all nodes optimized - ZHealth stats:")
                            ZHealth_ReportStats(ZHStat, Num_Nodes, QuietMode, tName)
                            ' The history report is produced when any node's optimize success
                            ' count for this run differs from its long-term total in ZHStatLong.
                            ' That happens once ZHStatLong holds counts from earlier runs.
                            AnyDifferences = True
                            For X As Integer = 1 To 233
                                If ZHStat(X).RNNUSuccess = ZHStatLong(X).RNNUSuccess Then
                                Else
                                    AnyDifferences = False
                                    Exit For
                                End If
                            Next
                            If AnyDifferences = False Then
                                ZHealth_ReportHistory(ZHStatLong, Num_Nodes, tName)
                            End If
                            ' Resetting Loops stops this check from reporting again on the next
                            ' iteration.
                            Loops = 0
                        End If
                    End If
                Catch ex As Exception
                    If gDebugLog Then LogHealth("Exception in ZHealth Process (Loop Count Check): " & ex.Message)
                    GoTo WaitUntilStarted
                End Try

                Try
                    ' The window closed while a run was active. The run stops and is reported, and
                    ' HaveReported is cleared so the next window can start a fresh run.
                    If (ZHealthRunning = True) And (ShouldBeRunning = False) Then
                        ZHealthRunning = False
                        HaveReported = False
                        LogInfo("ZHealth is stopping Z-Wave network optimization for " & tName & " - ZHealth stats:", Nothing, "#9933FF")
                        LogHealth("ZHealth is stopping Z-Wave network optimization for " & tName & " - ZHealth stats:")
                        ZHealth_ReportStats(ZHStat, Num_Nodes, QuietMode, tName)
                        AnyDifferences = True
                        For X As Integer = 1 To 233
                            If ZHStat(X).RNNUSuccess = ZHStatLong(X).RNNUSuccess Then
                            Else
                                AnyDifferences = False
                                Exit For
                            End If
                        Next
                        If AnyDifferences = False Then
                            ZHealth_ReportHistory(ZHStatLong, Num_Nodes, tName)
                        End If
                    End If
                Catch ex As Exception
                    If gDebugLog Then LogHealth("Exception in ZHealth Process (Stop Time Check): " & ex.Message)
                    GoTo WaitUntilStarted
                End Try

                If ZHealthRunning Then

                    Try
                        ' A Nothing queue is replaced with an empty one. The Count test below then
                        ' forces a refill, which also covers recovery after Get_Optimize_Node_List
                        ' returned Nothing.
                        If NodesToDo Is Nothing Then NodesToDo = New Queue
                        If NodesToDo.Count < 1 Then
                            NodesToDo = Get_Optimize_Node_List(strReasonCode, True)
                            Try
                                ' If the list is Nothing, .Count throws, so Num_Nodes becomes 0
                                ' before the Nothing check below sends the iteration to the pause.
                                Num_Nodes = NodesToDo.Count
                            Catch ex As Exception
                                Num_Nodes = 0
                            End Try
                            If NodesToDo Is Nothing Then
                                If gDebugLog Then LogHealth("For " & tName & ", the Nodes collection returned from the optimize node list is NOTHING")
                                GoTo WaitUntilStarted
                            End If

                            ' The computed wait appears only in the loop-start log line. The pause
                            ' after each node uses ZHealthTimeSpanOverride below.
                            DateTimeI = Get_Optimize_WaitTime(Num_Nodes, strBeamNodes)

                            ' Each refill starts a new pass. This count drives the completion
                            ' check and, from the fourth pass on, the DO_NNU choice.
                            Loops = Loops + 1
                            If gDebugLog Then LogHealth("Z-Health for " & zNet.HomeID & " starting Loop " & Loops.ToString & " with " & Num_Nodes.ToString & " nodes to do and a time to wait of " & FormatTimeSpan(DateTimeI, True, True, False))
                        End If
                    Catch ex As Exception
                        If gDebugLog Then LogHealth("Exception in ZHealth Process (Nodes Fill): " & ex.Message)
                        GoTo WaitUntilStarted
                    End Try

                    ' Fewer nodes give a longer pause: under 10 gives 3 minutes, 21 to 39 gives 2
                    ' minutes, 40 to 59 gives 1 minute, and 60 or more gives 30 seconds. For 10 to
                    ' 20 nodes no branch matches, so the previous value stays (2 minutes when
                    ' first set).
                    If Num_Nodes < 10 Then
                        ZHealthTimeSpanOverride = New TimeSpan(0, 3, 0)
                    ElseIf (Num_Nodes > 20) And (Num_Nodes < 40) Then
                        ZHealthTimeSpanOverride = New TimeSpan(0, 2, 0)
                    ElseIf (Num_Nodes >= 40) And (Num_Nodes < 60) Then
                        ZHealthTimeSpanOverride = New TimeSpan(0, 1, 0)
                    ElseIf Num_Nodes >= 60 Then
                        ZHealthTimeSpanOverride = New TimeSpan(0, 0, 30)
                    End If

                    'figure out an override 'cause real time seems to be too long...
                    Dim CurrentNode As clsZWaveDevice = Nothing
                    Try
                        ' An empty list means nothing to process, so the iteration goes to the
                        ' pause and the next iteration refills the queue.
                        If Num_Nodes > 0 Then
                        Else
                            GoTo WaitUntilStarted
                        End If
                    Catch ex As Exception
                        If gDebugLog Then LogHealth("Exception in ZHealth Process (Nodes/NodeCount Check): " & ex.Message)
                        GoTo WaitUntilStarted
                    End Try

                    Dim EliminateNode As Boolean = False
                    Try
                        ' Peek rather than Dequeue so the node stays at the head of the queue while
                        ' devices are being created. NextLoop lies past the pause between passes, so
                        ' every GoTo NextLoop starts the next pass at once with no pause.
                        CurrentNode = DirectCast(NodesToDo.Peek, clsZWaveDevice)
                        'check for errors in Stage 1
                        If CurrentNode Is Nothing Then EliminateNode = True
                        ' Each test runs only if the node has not already failed, so later tests
                        ' never dereference a missing object.
                        If EliminateNode = False Then If CurrentNode.ZWData Is Nothing Then EliminateNode = True
                        If EliminateNode = False Then If ValidNode(CurrentNode.Node_ID) = False Then EliminateNode = True
                        If EliminateNode = False Then If CurrentNode.API(Nothing) Is Nothing Then EliminateNode = True
                        If EliminateNode = False Then If CurrentNode.API(Nothing).LocalRoot(CurrentNode.Node_ID) Is Nothing Then EliminateNode = True
                        If EliminateNode = False Then If CurrentNode.API(Nothing).LocalRoot(CurrentNode.Node_ID).Exists = False Then EliminateNode = True
                        If EliminateNode Then If gDebugLog Then LogHealth(tName & " had a node eliminated in Stage 1")
                        If CreatingDevices Then GoTo NextLoop
                        If EliminateNode = False AndAlso CurrentNode.API(Nothing).InitFull = False Then EliminateNode = True
                        ' From here the node leaves the queue. A node that failed a check is
                        ' dropped for the rest of this pass rather than retried.
                        CurrentNode = DirectCast(NodesToDo.Dequeue, clsZWaveDevice)
                        'check for errors in Stage 2
                        If EliminateNode Then GoTo NextLoop
                        ' The dequeued object is rechecked in full, including InitFull, before any
                        ' command is sent.
                        If CurrentNode Is Nothing Then GoTo NextLoop
                        If CurrentNode.ZWData Is Nothing Then GoTo NextLoop
                        If ValidNode(CurrentNode.Node_ID) = False Then GoTo NextLoop
                        If CurrentNode.API(Nothing) Is Nothing Then GoTo NextLoop
                        If CurrentNode.API(Nothing).InitFull = False Then GoTo NextLoop
                        If CurrentNode.API(Nothing).LocalRoot(CurrentNode.Node_ID) Is Nothing Then GoTo NextLoop
                        If CurrentNode.API(Nothing).LocalRoot(CurrentNode.Node_ID).Exists = False Then GoTo NextLoop

                        If gDebugLog Then LogHealth("Node " & CurrentNode.Node_ID.ToString & " on " & tName & " (" & DeviceName(CurrentNode) & ") made it through Stage 2.")
                    Catch ex As Exception
                        If gDebugLog Then LogHealth("Exception in ZHealth Process (device integrity check): " & ex.Message)
                        GoTo WaitUntilStarted
                    End Try

                    Try
                        ' Names are looked up only once per run, when the entry is still blank. A
                        ' Nothing name is first turned into an empty string so Trim cannot throw.
                        If ZHStat(CurrentNode.Node_ID).DeviceName Is Nothing Then ZHStat(CurrentNode.Node_ID).DeviceName = ""
                        If String.IsNullOrEmpty(ZHStat(CurrentNode.Node_ID).DeviceName.Trim) Then ZHStat(CurrentNode.Node_ID).DeviceName = DeviceName(CurrentNode.dvRef)
                        If ZHStatLong(CurrentNode.Node_ID).DeviceName Is Nothing Then ZHStatLong(CurrentNode.Node_ID).DeviceName = ""
                        If String.IsNullOrEmpty(ZHStatLong(CurrentNode.Node_ID).DeviceName.Trim) Then ZHStatLong(CurrentNode.Node_ID).DeviceName = DeviceName(CurrentNode.dvRef)
                        ZHStat(CurrentNode.Node_ID).NodePresent = True
                        ZHStatLong(CurrentNode.Node_ID).NodePresent = True
                        ' A node whose root type is SUC ID server or primary controller is
                        ' flagged. That flag counts it as done in the completion check and forces
                        ' DO_NNU for it.
                        If CurrentNode.ZWRoot.Node_Type = Zensys.ZWave.GenericDevices.Types.SUC_ID_SERVER _
                            Or CurrentNode.ZWRoot.Node_Type = Zensys.ZWave.GenericDevices.Types.PRIMARY_CONTROLLER Then
                            ZHStat(CurrentNode.Node_ID).Controller = True
                            ZHStatLong(CurrentNode.Node_ID).Controller = True
                        End If
                    Catch ex As Exception
                        If gDebugLog Then LogHealth("Exception in ZHealth Process (Statistic Setup): " & ex.Message)
                        GoTo WaitUntilStarted
                    End Try

                    Try
                        SetDoNNU = False
                        ' The node is sent for optimizing when neighbor data is missing, shorter
                        ' than 29 elements, or rated Poor or Unknown. Otherwise it only gets
                        ' no-ops.
                        If CurrentNode.ZWRoot.Neighbor_Info Is Nothing Then
                            SetDoNNU = True
                        ElseIf CurrentNode.ZWRoot.Neighbor_Info.Length < 29 Then
                            SetDoNNU = True
                        Else
                            Dim nr As strNeighbor_Rating = Neighbor_Count_Rating(CurrentNode, NeighborCount)
                            If (nr.Rating = eNeighbor_Rating.Poor) Or (nr.Rating = eNeighbor_Rating.Unknown) Then SetDoNNU = True
                        End If
                    Catch ex As Exception
                        If gDebugLog Then LogHealth("Exception in ZHealth Process (DoNNU Setting): " & ex.Message)
                        GoTo WaitUntilStarted
                    End Try

                    Try
                        If Not SetDoNNU Then
                            If gDebugLog Then LogHealth("Node " & CurrentNode.Node_ID.ToString & " on " & tName & " (" & DeviceName(CurrentNode) & ") is NOT having NNU Done - commencing NO-OPs.")
                            NO_OP_Success = False
                            ' Up to five no-op attempts, stopping at the first success.
                            For F As Integer = 0 To 4
                                TempBool = False
                                TempBool = CurrentNode.API(Nothing).App.NO_OPERATION_NO_OPERATION_SET(CurrentNode.Node_ID, True)
                                If TempBool Then
                                    NO_OP_Success = True
                                    Exit For
                                End If
                            Next
                            LogInfo("Z-Health for " & tName & " sent a No-Op command to node " & CurrentNode.Node_ID.ToString & " (" & DeviceName(CurrentNode) & ") and it " & IIf(NO_OP_Success, "was successful.", "was NOT successful."), Nothing, IIf(NO_OP_Success, "#FFFFFF", "#D58000"))
                            If gDebugLog Then LogHealth("Result of No-Op is " & NO_OP_Success.ToString & " for Node " & CurrentNode.Node_ID.ToString & " on " & tName & " (" & DeviceName(CurrentNode) & ")")
                            If NO_OP_Success Then
                                ZHStat(CurrentNode.Node_ID).NOPSuccess += 1
                                ZHStatLong(CurrentNode.Node_ID).NOPSuccess += 1
                            Else
                                ' A failed no-op sends the node to the optimize step in this same
                                ' pass.
                                SetDoNNU = True
                                ZHStat(CurrentNode.Node_ID).NOPFailure += 1
                                ZHStatLong(CurrentNode.Node_ID).NOPFailure += 1
                            End If
                        End If
                    Catch ex As Exception
                        If gDebugLog Then LogHealth("Exception in ZHealth Process (NO-OP instead of NNU): " & ex.Message)
                        GoTo WaitUntilStarted
                    End Try

                    Try
                        ' In the first three passes DO_NNU is always True. From the fourth pass on
                        ' it is False for nodes whose local root BasicType is 4 or 2, unless the
                        ' node is flagged as a controller.
                        If Loops > 3 Then
                            DO_NNU = False
                            If CurrentNode.API(Nothing).LocalRoot(CurrentNode.Node_ID) Is Nothing = False Then
                                If CurrentNode.API(Nothing).LocalRoot(CurrentNode.Node_ID).BasicType = 4 Then
                                ElseIf CurrentNode.API(Nothing).LocalRoot(CurrentNode.Node_ID).BasicType = 2 Then
                                Else : DO_NNU = True
                                End If
                            Else
                                DO_NNU = True
                            End If
                            If ZHStat(CurrentNode.Node_ID).Controller = True Then
                                DO_NNU = True
                            End If
                        Else : DO_NNU = True
                        End If
                    Catch ex As Exception
                        'do nothing
                    End Try
                    ' If the block above threw, DO_NNU keeps its value from the previous node,
                    ' since it is declared outside the loop.
                    If SetDoNNU Then
                        Try
                            NNUResults = ZW_ConstantsEnums.RNNU_ARR_Returns.Unknown
                            DoNNU_Success = False
                            If gDebugLog Then LogHealth("Processing node " & CurrentNode.Node_ID.ToString & " of " & tName & " (" & DeviceName(CurrentNode) & ")")
                            ' The DO_NNU flag is passed to Optimize_Node together with the quiet
                            ' setting read at thread start.
                            NNUResults = CurrentNode.API(Nothing).Optimize_Node(CurrentNode.Node_ID, DO_NNU, QuietMode, False, True)
                            If gDebugLog Then LogHealth(">Result of node " & CurrentNode.Node_ID.ToString & " of " & tName & " (" & DeviceName(CurrentNode) & ") is " & NNUResults.ToString)
                            If DO_NNU Then
                                ' With DO_NNU set, an ARR error or ARR no-route still counts as
                                ' success as long as the RNNU part succeeded.
                                Select Case NNUResults
                                    Case ZW_ConstantsEnums.RNNU_ARR_Returns.Successful, ZW_ConstantsEnums.RNNU_ARR_Returns.RNNU_Success_ARR_Error, ZW_ConstantsEnums.RNNU_ARR_Returns.RNNU_Success_ARR_NoRoute, ZW_ConstantsEnums.RNNU_ARR_Returns.RNNU_Success_ARR_Not_Applicable, ZW_ConstantsEnums.RNNU_ARR_Returns.RNNU_Success_ARR_Not_Done
                                        ZHStat(CurrentNode.Node_ID).RNNUSuccess += 1
                                        ZHStatLong(CurrentNode.Node_ID).RNNUSuccess += 1
                                        DoNNU_Success = True
                                    Case Else
                                        ZHStat(CurrentNode.Node_ID).RNNUFailure += 1
                                        ZHStatLong(CurrentNode.Node_ID).RNNUFailure += 1
                                End Select
                            Else
                                ' Without DO_NNU, only Successful, Not_Applicable and Not_Done
                                ' count as success. Every other result adds a failure.
                                Select Case NNUResults
                                    Case ZW_ConstantsEnums.RNNU_ARR_Returns.Successful, ZW_ConstantsEnums.RNNU_ARR_Returns.RNNU_Success_ARR_Not_Applicable, ZW_ConstantsEnums.RNNU_ARR_Returns.RNNU_Success_ARR_Not_Done
                                        ZHStat(CurrentNode.Node_ID).RNNUSuccess += 1
                                        ZHStatLong(CurrentNode.Node_ID).RNNUSuccess += 1
                                        DoNNU_Success = True
                                    Case Else
                                        ZHStat(CurrentNode.Node_ID).RNNUFailure += 1
                                        ZHStatLong(CurrentNode.Node_ID).RNNUFailure += 1
                                End Select
                            End If
                            LogInfo("Z-Health for " & tName & " Optimized node " & CurrentNode.Node_ID.ToString & " (" & DeviceName(CurrentNode) & ") and it " & IIf(DoNNU_Success, "was successful.", "was NOT successful."), Nothing, IIf(DoNNU_Success, "#FFFFFF", "#D58000"))
                        Catch ex As Exception
                            If gDebugLog Then LogHealth("Exception in ZHealth Process (NNU): " & ex.Message)
                            GoTo WaitUntilStarted
                        End Try

                        Try
                            NO_OP_Success = False
                            ' After optimizing, the node is tested again with up to five no-ops.
                            ' The result is counted the same way as the earlier no-op round.
                            For F As Integer = 0 To 4
                                TempBool = False
                                TempBool = CurrentNode.API(Nothing).App.NO_OPERATION_NO_OPERATION_SET(CurrentNode.Node_ID, True)
                                If TempBool Then
                                    NO_OP_Success = True
                                    Exit For
                                End If
                            Next
                            If NO_OP_Success Then
                                ZHStat(CurrentNode.Node_ID).NOPSuccess += 1
                                ZHStatLong(CurrentNode.Node_ID).NOPSuccess += 1
                            Else
                                ZHStat(CurrentNode.Node_ID).NOPFailure += 1
                                ZHStatLong(CurrentNode.Node_ID).NOPFailure += 1
                            End If
                            LogInfo("Z-Health for " & tName & " sent a No-Op command to node " & CurrentNode.Node_ID.ToString & " (" & DeviceName(CurrentNode) & ") and it " & IIf(NO_OP_Success, "was successful.", "was NOT successful."), Nothing, IIf(NO_OP_Success, "#FFFFFF", "#D58000"))
                        Catch ex As Exception
                            If gDebugLog Then LogHealth("Exception in ZHealth Process (Post NO-OP): " & ex.Message)
                            GoTo WaitUntilStarted
                        End Try
                    End If

                    ' The pause is polled in 250 ms steps until it exceeds the override. Example:
                    ' 45 nodes gives about one minute between nodes.
                    If delayT Is Nothing Then delayT = New Stopwatch
                    delayT.Reset()
                    delayT.Start()
                    Do
                        Thread.Sleep(250)
                    Loop Until delayT.Elapsed > ZHealthTimeSpanOverride
                End If
WaitUntilStarted:
                ' The short 100 ms sleep keeps an active run moving. When idle, the state is
                ' rechecked every 5 seconds.
                If ZHealthRunning Then Thread.Sleep(100) Else Thread.Sleep(5000)
NextLoop:
            Loop
        Catch ex2 As ThreadAbortException
        Catch ex As Exception
            ' Reached only when an exception escapes the inner handlers. The thread then ends, and
            ' the message tells the user to restart.
            LogError("Exception in ZHealth Process (Reinitialize Z-Wave interface or Restart HomeSeer to fix): " & ex.Message, Nothing, "")
            LogHealth("Exception in ZHealth Process (Reinitialize Z-Wave interface or Restart HomeSeer to fix): " & ex.Message)
        End Try
    End Sub

#End Region

End Class

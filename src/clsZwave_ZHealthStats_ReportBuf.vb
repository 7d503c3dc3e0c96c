' Summarizes per-node health counters into log lines, starts the background health thread, groups
' node IDs by the interface that serves them, waits for and matches buffered incoming reports, and
' answers device-type questions from a node's stored identity and capability data. The two report
' routines walk the same ZHealthStat array over node slots 1 to 233 and build percentages from
' running totals. Each message goes to the info log and, when gDebugLog is set, a second copy goes
' to the health log. GetReportBuf polls the shared report_buf under report_buf_lock and hands each
' live entry to GetReportBuf_Match, which decides by node, function and an optional byte pattern;
' a matched entry is cleared so no later caller receives it. ZHealth_Start throttles itself with
' Last_ZHealth_Start_Check and creates a thread only when the previous one is missing or finished.
Option Explicit On

Partial Class clsZwave


    ''' <summary>
    ''' Totals the ZHStat counters of present nodes and logs the summary lines with "since startup"
    ''' wording in white. It reads ZHStat and NodeCount without changing them, despite ByRef. ZHStat
    ''' must hold elements at indexes 1 through 233.
    ''' </summary>
    Private Sub ZHealth_ReportHistory(ByRef ZHStat() As ZW_ConstantsEnums.ZHealthStat, ByRef NodeCount As Integer, NetName As String)


        Dim ND_Optimized As Integer
        Dim ND_FullyOptimized As Integer
        Dim Req_Optimization As Integer
        Dim RNNU_Successes As Integer
        Dim RNNU_Failures As Integer
        Dim NOP_Transmitted As Integer
        Dim NOP_Successes As Integer
        Dim NOP_Failures As Integer
        Dim out As String = ""


        Dim tmp As Double
        Dim ND As Integer
        ' mCount starts as the caller's node count and loses one for each present controller, so
        ' controllers are left out of the optimization denominators. Example: NodeCount 10 with
        ' one controller present gives 9.
        Dim mCount As Integer = NodeCount

        If NetName Is Nothing Then NetName = ""

        ' Node IDs map straight to array indexes; slot 0 is never read.
        For ND = 1 To 233
            If (ZHStat(ND).NodePresent = True) Then

                ' A controller entry adds only to the Null Operation totals below; the RNNU
                ' counters and the optimized counts come from the other nodes.
                If (ZHStat(ND).Controller) = True Then
                    'This is the ZWave Radio!
                    mCount -= 1
                Else
                    'This is a slave node

                    If ZHStat(ND).RNNUSuccess > 0 Then ND_Optimized += 1

                    ' A node counts as fully optimized after four or more successful RNNU runs, so
                    ' every such node has already been counted in ND_Optimized by the test above.
                    If ((ZHStat(ND).RNNUSuccess > 3) And Not ZHStat(ND).Controller) Then
                        ND_FullyOptimized += 1
                    End If

                    ' Req_Optimization totals the attempts, so it always equals RNNU_Successes
                    ' plus RNNU_Failures.
                    Req_Optimization += (ZHStat(ND).RNNUSuccess + ZHStat(ND).RNNUFailure)
                    RNNU_Successes += ZHStat(ND).RNNUSuccess
                    RNNU_Failures += ZHStat(ND).RNNUFailure

                End If

                ' The Null Operation totals include the controller as well as the other nodes.
                NOP_Transmitted += (ZHStat(ND).NOPSuccess + ZHStat(ND).NOPFailure)
                NOP_Successes += ZHStat(ND).NOPSuccess
                NOP_Failures += ZHStat(ND).NOPFailure

            End If

        Next


        Util.LogInfo("ZHealth for " & NetName & " Statistics since HomeSeer was last started:",
                     Nothing, "#FFFFFF")

        If gDebugLog Then Util.LogHealth("ZHealth for " & NetName & " Statistics since HomeSeer was last started:")

        ' Worked example: 7 optimized nodes of an mCount of 9 gives 0.7778; times 100 and rounded
        ' to one decimal that is 77.8, formatted as "77.8%". The "#0.0" pattern keeps a leading
        ' zero, so 0.5 becomes "0.5%".
        tmp = CType(ND_Optimized, Double) / CType(mCount, Double)
        out = Format(Math.Round(tmp * 100, 1), "#0.0") & "%"

        Util.LogInfo("Since startup, ZHealth for " & NetName & " optimized " & ND_Optimized.ToString & " nodes out of " & mCount.ToString & " possible, resulting in " & out & " of the network being optimized fully or partially.",
                     Nothing, "#FFFFFF")


        If gDebugLog Then Util.LogHealth("Since startup, ZHealth for " & NetName & " optimized " & ND_Optimized.ToString & " nodes out of " & mCount.ToString & " possible, resulting in " & out & " of the network being optimized fully or partially.")


        ' The fully optimized line is written only when at least one node reached that level; the
        ' other summary lines are written regardless.
        If ND_FullyOptimized > 0 Then

            tmp = CType(ND_FullyOptimized, Double) / CType(mCount, Double)
            out = Format(Math.Round(tmp * 100, 1), "#0.0") & "%"

            Util.LogInfo("Since startup, ZHealth for " & NetName & " fully optimized " & ND_FullyOptimized.ToString & " nodes out of " & mCount.ToString & " possible, resulting in " & out & " of the network being fully optimized.",
                         Nothing, "#FFFFFF")

            If gDebugLog Then Util.LogHealth("Since startup, ZHealth for " & NetName & " fully optimized " & ND_FullyOptimized.ToString & " nodes out of " & mCount.ToString & " possible, resulting in " & out & " of the network being fully optimized.")

        End If

        ' The success rate is successes over attempts; for example, 12 successes in 16 attempts
        ' gives 0.75, shown as "75.0%".
        tmp = CType(RNNU_Successes, Double) / CType(Req_Optimization, Double)
        out = Format(Math.Round(tmp * 100, 1), "#0.0") & "%"

        Util.LogInfo("Since startup, ZHealth for " & NetName & " performed " & Req_Optimization.ToString & " optimizations of which " & RNNU_Failures.ToString & " failed and " & RNNU_Successes.ToString & " succeeded for a " & out & " success rate.",
                     Nothing, "#FFFFFF")

        If gDebugLog Then Util.LogHealth("Since startup, ZHealth for " & NetName & " performed " & Req_Optimization.ToString & " optimizations of which " & RNNU_Failures.ToString & " failed and " & RNNU_Successes.ToString & " succeeded for a " & out & " success rate.")

        ' Same formula for Null Operation traffic; for example, 45 successes out of 50
        ' transmissions gives "90.0%".
        tmp = CType(NOP_Successes, Double) / CType(NOP_Transmitted, Double)
        out = Format(Math.Round(tmp * 100, 1), "#0.0") & "%"

        Util.LogInfo("Since startup, ZHealth for " & NetName & " sent " & NOP_Transmitted.ToString & " ""Null Operation"" commands of which " & NOP_Failures.ToString & " failed and " & NOP_Successes.ToString & " succeeded for a " & out & " success rate.",
                     Nothing, "#FFFFFF")

        If gDebugLog Then Util.LogHealth("Since startup, ZHealth for " & NetName & " sent " & NOP_Transmitted.ToString & " ""Null Operation"" commands of which " & NOP_Failures.ToString & " failed and " & NOP_Successes.ToString & " succeeded for a " & out & " success rate.")

    End Sub

    ''' <summary>
    ''' Uses the same totals and formulas as ZHealth_ReportHistory, logged in purple with the
    ''' network name in parentheses. When Quiet is False it then adds one line per present node, and
    ''' it closes with a "Finished" line.
    ''' </summary>
    Private Sub ZHealth_ReportStats(ByRef ZHStat() As ZW_ConstantsEnums.ZHealthStat, ByRef NodeCount As Integer, Quiet As Boolean, NetName As String)

        Dim ND_Optimized As Integer
        Dim ND_FullyOptimized As Integer
        Dim Req_Optimization As Integer
        Dim RNNU_Successes As Integer
        Dim RNNU_Failures As Integer
        Dim NOP_Transmitted As Integer
        Dim NOP_Successes As Integer
        Dim NOP_Failures As Integer
        Dim out As String = ""


        Dim tmp As Double
        Dim ND As Integer
        ' The working copy is reduced once per present controller, so the caller's NodeCount is
        ' untouched.
        Dim mCount As Integer = NodeCount

        If NetName Is Nothing Then NetName = ""

        For ND = 1 To 233
            If (ZHStat(ND).NodePresent = True) Then

                If (ZHStat(ND).Controller) = True Then
                    'This is the ZWave Radio!
                    mCount -= 1
                Else
                    'This is a slave node

                    If ZHStat(ND).RNNUSuccess > 0 Then ND_Optimized += 1

                    ' Four or more successful RNNU runs mark a node as fully optimized; such nodes
                    ' are also in ND_Optimized.
                    If ZHStat(ND).RNNUSuccess > 3 Then ND_FullyOptimized += 1

                    Req_Optimization += (ZHStat(ND).RNNUSuccess + ZHStat(ND).RNNUFailure)

                    RNNU_Successes += ZHStat(ND).RNNUSuccess
                    RNNU_Failures += ZHStat(ND).RNNUFailure

                End If

                NOP_Successes += ZHStat(ND).NOPSuccess
                NOP_Failures += ZHStat(ND).NOPFailure
                NOP_Transmitted += (ZHStat(ND).NOPSuccess + ZHStat(ND).NOPFailure)

            End If

        Next

        ' The rounding and formatting match the history report; for example, 3 optimized nodes of
        ' 4 gives "75.0%".
        tmp = (CType(ND_Optimized, Double) / CType(mCount, Double))
        out = Format(Math.Round(tmp * 100, 1), "#0.0") & "%"

        Util.LogInfo("ZHealth for (" & NetName & ") optimized " & ND_Optimized.ToString & " nodes out of " & mCount.ToString & " possible, resulting in " & out & " of the network being optimized fully or partially.",
                     Nothing, "#9933FF")

        If gDebugLog Then Util.LogHealth("ZHealth for (" & NetName & ") optimized " & ND_Optimized.ToString & " nodes out of " & mCount.ToString & " possible, resulting in " & out & " of the network being optimized fully or partially.")

        ' As in the history report, this line is skipped when no node is fully optimized.
        If ND_FullyOptimized > 0 Then

            tmp = (CType(ND_FullyOptimized, Double) / CType(mCount, Double))
            out = Format(Math.Round(tmp * 100, 1), "#0.0") & "%"

            Util.LogInfo("ZHealth for (" & NetName & ") fully optimized " & ND_FullyOptimized.ToString & " nodes out of " & mCount.ToString & " possible, resulting in " & out & " of the network being fully optimized.",
                         Nothing, "#9933FF")

            If gDebugLog Then Util.LogHealth("ZHealth for (" & NetName & ") fully optimized " & ND_FullyOptimized.ToString & " nodes out of " & mCount.ToString & " possible, resulting in " & out & " of the network being fully optimized.")

        End If

        tmp = (CType(RNNU_Successes, Double) / CType(Req_Optimization, Double))
        out = Format(Math.Round(tmp * 100, 1), "#0.0") & "%"

        Util.LogInfo("ZHealth for (" & NetName & ") performed " & Req_Optimization.ToString & " optimizations of which " & RNNU_Failures.ToString & " failed and " & RNNU_Successes.ToString & " succeeded for a " & out & " success rate.",
                     Nothing, "#9933FF")

        If gDebugLog Then Util.LogHealth("ZHealth for (" & NetName & ") performed " & Req_Optimization.ToString & " optimizations of which " & RNNU_Failures.ToString & " failed and " & RNNU_Successes.ToString & " succeeded for a " & out & " success rate.")

        tmp = (CType(NOP_Successes, Double) / CType(NOP_Transmitted, Double))
        out = Format(Math.Round(tmp * 100, 1), "#0.0") & "%"

        Util.LogInfo("ZHealth for (" & NetName & ") sent " & NOP_Transmitted.ToString & " ""Null Operation"" commands of which " & NOP_Failures.ToString & " failed and " & NOP_Successes.ToString & " succeeded for a " & out & " success rate.",
                     Nothing, "#9933FF")

        If gDebugLog Then Util.LogHealth("ZHealth for (" & NetName & ") sent " & NOP_Transmitted.ToString & " ""Null Operation"" commands of " & "which " & NOP_Failures.ToString & " failed and " & NOP_Successes.ToString & " succeeded for a " & out & " success " & "rate.")

        ' Per-node detail: the controller reports its Null Operation counts, and every other
        ' present node reports its RNNU optimization counts.
        If Not Quiet Then

            ' A second pass over the same slots 1 to 233; nodes not present are skipped.
            For ND = 1 To 233
                If ZHStat(ND).NodePresent = True Then

                    If (ZHStat(ND).Controller) = True Then
                        'This is the ZWave Radio!
                        Util.LogInfo("ZHealth on (" & NetName & ") status of " & ZHStat(ND).DeviceName & " (Node " & ND.ToString & "): " & ZHStat(ND).NOPSuccess.ToString & " successful ""Null Operation"" transmissions, " & ZHStat(ND).NOPFailure.ToString & " failures.",
                                     Nothing, "#9933FF")
                        If gDebugLog Then Util.LogHealth("ZHealth on (" & NetName & ") status of " & ZHStat(ND).DeviceName & " (Node " & ND.ToString & "): " & ZHStat(ND).NOPSuccess.ToString & " successful ""Null Operation"" transmissions, " & ZHStat(ND).NOPFailure.ToString & " failures.")
                    Else
                        'This is a slave node
                        Util.LogInfo("ZHealth on (" & NetName & ") status of " & ZHStat(ND).DeviceName & " (Node " & ND.ToString & "): " & ZHStat(ND).RNNUSuccess.ToString & " successful optimizations, " & ZHStat(ND).RNNUFailure.ToString & " failures.",
                                     Nothing, "#9933FF")
                        If gDebugLog Then Util.LogHealth("ZHealth on (" & NetName & ") status of " & ZHStat(ND).DeviceName & " (Node " & ND.ToString & "): " & ZHStat(ND).RNNUSuccess.ToString & " successful optimizations, " & ZHStat(ND).RNNUFailure.ToString & " failures.")

                    End If


                End If
            Next

        End If

        ' The closing line is written whether or not the per-node detail was produced.
        Util.LogInfo("ZHealth for (" & NetName & ") Finished.",
                     Nothing, "#9933FF")

        If gDebugLog Then Util.LogHealth("ZHealth for (" & NetName & ") Finished.")

    End Sub

    ''' <summary>
    ''' Starts ZHealth_Proc on a new thread when no health thread is running. A call that arrives
    ''' within 3 seconds of the previous accepted call returns at once, so a burst of triggers
    ''' cannot spawn threads in quick succession.
    ''' </summary>
    Friend Sub ZHealth_Start()

        ' An unset Last_ZHealth_Start_Check equals Nothing, the default Date, so the first call
        ' skips the 3-second test.
        If Last_ZHealth_Start_Check = Nothing Then

        Else

            If Date.Now.Subtract(Last_ZHealth_Start_Check).TotalSeconds < 3 Then Exit Sub
        End If

        ' The timestamp is set before the thread check, so a call that finds the thread still
        ' alive also restarts the 3-second window.
        Last_ZHealth_Start_Check = Date.Now

        Dim ZH_Is_Dead As Boolean = False

        ' A thread that was never created and one that has finished are both treated as dead and
        ' replaced.
        If ZHealthThread Is Nothing Then
            ZH_Is_Dead = True
        Else

            If Not ZHealthThread.IsAlive Then ZH_Is_Dead = True
        End If

        If ZH_Is_Dead Then

            Dim S As String = ""

            ' The friendly network name is used only in the log text. If the lookup throws, S
            ' stays empty and the start goes on.
            Try
                S &= " (" & DM.GetFriendly(MyNetwork.HomeID) & ")"
            Catch ex As Exception

            End Try

            Util.LogInfo("Starting 'Z-Wave Health' Process Starter for " & S & "...", Nothing, "")

            Dim ID As String

            ' HomeID becomes part of the thread name. A failed lookup falls back to a fixed
            ' placeholder, so the thread can still be named and started.
            Try

                ID = MyNetwork.HomeID
            Catch ex As Exception

                ID = "00000000"

            End Try

            Try
                ' ZHealthThread is assigned before Start, so a thread whose start fails is not
                ' alive and the next accepted call tries again.
                ZHealthThread = New Threading.Thread(AddressOf ZHealth_Proc)
                ZHealthThread.Name = "(System)_" & GTS() & "_Z-Wave_Health_" & ID
                ZHealthThread.Start()
            Catch ex As Exception
                Util.LogError("Starting Z-Wave Health Process Starter, exception is: " & ex.Message, Nothing, "")
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Groups the given node IDs by the ZWaveAPI interface that serves them and returns one
    ''' ZWAPINodes entry per interface.
    ''' </summary>
    Friend Function MatchNodesToZWAPI(NodeList() As Byte) As ZW_ConstantsEnums.ZWAPINodes()

        'Function to Loop through the Nodelist and use the IFace_Get_ByNodeID function
        'to get the ZWAPI interface for that Node and return the Node in an object
        'that holds the ZWAPI itself and the Nodes that belong to it

        'ZW_ConstantsEnums.ZWAPINodes - Struct used to hold the ZWAPI and the nodes

        'NodeList - is an array of Bytes
        'null is used to send back a ZWAPINodes with only the ZWMain interface

        If NodeList Is Nothing Then
            ' With Nothing as input, the result is a single entry holding ZWMain and an empty node
            ' list.
            Dim ZWIF(0) As ZW_ConstantsEnums.ZWAPINodes
            ZWIF(0) = Nothing
            ZWIF(0).ZWAPI = ZWMain()
            ZWIF(0).colNodes = New List(Of Byte)
            Return ZWIF
        End If

        Dim onlyOne As Boolean = False
        ' With fewer than two interfaces no per-node lookup is done.
        If IFace_Count() < 2 Then onlyOne = True

        'if there is only one Interface - Like if all you had was SerialAPI 6 and lower
        'we didn't need a list but an array
        If onlyOne = True Then
            ' Single-interface path: every valid node goes to ZWMain. Invalid IDs are dropped and
            ' duplicate IDs are kept.
            Dim ZWIF(0) As ZW_ConstantsEnums.ZWAPINodes
            ZWIF(0) = Nothing
            ZWIF(0).ZWAPI = ZWMain()
            ZWIF(0).colNodes = New List(Of Byte)

            For Each n As Byte In NodeList
                If ZWave_Utils.ValidNode(n) Then
                    ZWIF(0).colNodes.Add(n)
                End If
            Next

            Return ZWIF
        End If

        'Create an empty list to hold the return values
        Dim ZWIF1 As New List(Of ZW_ConstantsEnums.ZWAPINodes)

        Dim found As Boolean = False

        'Loop through nodes put them in lists, which is slower but more flexible than an array.
        For Each n As Byte In NodeList
            ' Invalid node IDs are skipped. If GetInterfaceZWAPI throws or returns Nothing, the
            ' node is left out of the result.
            If ZWave_Utils.ValidNode(n) Then
                Dim waIF As ZWaveAPI = Nothing
                Try

                    waIF = GetInterfaceZWAPI(n)

                Catch ex As Exception
                    waIF = Nothing

                End Try

                'Find which Interface this node belongs on
                If waIF IsNot Nothing Then
                    'Found the interface or it is the ZWMain

                    If ZWIF1.Count = 0 Then
                        'Add the first node
                        Dim ZWIF As ZW_ConstantsEnums.ZWAPINodes
                        ZWIF = Nothing
                        ZWIF.ZWAPI = waIF
                        ZWIF.colNodes = New List(Of Byte)
                        ZWIF.colNodes.Add(n)
                        ZWIF1.Add(ZWIF)
                    Else
                        'Now look to see if the interface already exists
                        found = False
                        ' Interfaces are compared with Equals, and a new entry is made only when
                        ' no existing one matches, so each interface appears once. Groups keep the
                        ' order in which their first node appeared. Example: nodes 3, 7, 4 with 3
                        ' and 4 on interface A and 7 on B gives A:{3,4} then B:{7}.
                        For Each l As ZW_ConstantsEnums.ZWAPINodes In ZWIF1
                            If l.ZWAPI IsNot Nothing Then
                                If l.ZWAPI.Equals(waIF) Then
                                    found = True
                                    'Found the interface so add the node
                                    If l.colNodes Is Nothing Then
                                        l.colNodes = New List(Of Byte)
                                    End If
                                    l.colNodes.Add(n)
                                End If
                            End If
                        Next

                        If Not found Then
                            'didn't find an Interface yet so add one
                            'Setup the interface and the node
                            Dim ZWIF As ZW_ConstantsEnums.ZWAPINodes
                            ZWIF = Nothing
                            ZWIF.ZWAPI = waIF
                            ZWIF.colNodes = New List(Of Byte)
                            ZWIF.colNodes.Add(n)
                            'Now add it to the list
                            ZWIF1.Add(ZWIF)
                        End If
                    End If
                End If
            End If
        Next
        ' When the lookup fails for every node, the array is empty rather than Nothing.
        Return ZWIF1.ToArray

    End Function

    ''' <summary>
    ''' True only for 6 and 13, the two values the MoreMatch logic treats as interchangeable.
    ''' </summary>
    Private Shared Function IsMultiChannelEncap(ByVal bte As Byte) As Boolean
        If bte = 6 Or bte = 13 Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Waits for a buffered report that matches nodeid, function_id and MoreMatch, and returns a
    ''' copy of its bytes. It returns Nothing on timeout or on any exception. The first matching
    ''' entry found is consumed.
    ''' </summary>
    Friend Function GetReportBuf(nodeid As Byte, function_id As Byte, ByVal MoreMatch() As Byte, Optional SentSecure As Boolean = False) As Byte()
        'If there no more data in buf return nothing
        Dim i As Integer
        Dim Num_Nodes As Integer = GetNumberOfNodes()
        Dim rd As ReportData
        Dim tmp_data As Byte()
        Dim WaitTime As Integer

        Dim i_Enum As IDictionaryEnumerator = Nothing
        Dim i_DicEnt As DictionaryEntry = Nothing


        Dim SW As New Stopwatch()


        If SentSecure Then
            ' The timeout scales with network size: 1000 ms per node for secure sends and 400 ms
            ' per node otherwise, then clamped. Example: 20 nodes non-secure gives 8000 ms; 100
            ' nodes gives 40000, capped to 30000; 5 nodes secure gives 5000, raised to 10000.
            WaitTime = Num_Nodes * 1000
        Else
            WaitTime = Num_Nodes * 400
        End If


        If SentSecure Then

            'wait between 10 and 40 seconds

            If WaitTime > 40000 Then WaitTime = 40000
            If WaitTime < 10000 Then WaitTime = 10000

        Else

            'Non secure or ordinary command - wait between 5 and 30 seconds

            If WaitTime > 30000 Then WaitTime = 30000
            If WaitTime < 5000 Then WaitTime = 5000

        End If

        ' The MoreMatch bytes appear in the debug line only when a pattern was supplied.
        If gDebugLog Then Util.LogDebug("ENTERING GetReportBuf which has " & ReportBufSize().ToString() & " entries, for node=" & nodeid.ToString() & ", Func=" & function_id.ToString() & IIf(MoreMatch IsNot Nothing, ", MM=" & ZWaveAPI.Debug_Frame(MoreMatch), "") & ", Secure=" & SentSecure.ToString(), Nothing, "")

        SW.Start()

        Try

            ' Each pass runs WakeUpProcessing_Start, scans the whole buffer under the lock, then
            ' waits about 10 ms. Loop Until tests the stopwatch after the body, so at least one
            ' scan happens.
            Do

                WakeUpProcessing_Start()

                Dim u As Integer

                ' report_buf is shared with the code that fills it, so scanning, expiring and
                ' clearing entries all happen under report_buf_lock.
                SyncLock report_buf_lock

                    For u = 0 To report_buf.Count - 1

                        rd = report_buf(u)

                        If rd Is Nothing Then Continue For

                        ' Entries older than 20 seconds are cleared in place rather than removed,
                        ' so indexes stay stable during the loop. Expiry happens only while some
                        ' caller is scanning.
                        If Date.Now.Subtract(rd.ReportTime).TotalSeconds > 20 Then
                            report_buf(u) = Nothing
                            Continue For
                        End If

                        tmp_data = Nothing

                        ' tmp_data is reset before each call because GetReportBuf_Match fills it
                        ' only on a match.
                        If GetReportBuf_Match(nodeid, function_id, MoreMatch, SentSecure, rd, tmp_data) Then

                            Try
                                ' Clearing the slot before returning means a report reaches at
                                ' most one waiting caller. The Return inside SyncLock still
                                ' releases the lock.
                                report_buf(u) = Nothing
                            Catch ex As Exception
                            End Try

                            Return tmp_data

                        End If

                    Next

                End SyncLock

                ' The wait sits outside SyncLock, so the producer can add entries between passes.
                DoWait(10)

            Loop Until SW.ElapsedMilliseconds >= WaitTime

            If gDebugLog Then Util.LogDebug(" LEAVING GetReportBuf which has " & ReportBufSize().ToString() & " entries, WITHOUT a data frame because SW=" & SW.ElapsedMilliseconds.ToString() & "ms > " & WaitTime.ToString() & "ms.", Nothing, "")

        Catch ex As Exception
            ' Any exception ends the wait early, and the method returns Nothing just as it does on
            ' a timeout.
            Util.LogWarning("Processing Z-Wave response(A) on " & Erl().ToString & ": " & ex.Message, Nothing, "")
        End Try

        Return Nothing

    End Function


    ''' <summary>
    ''' Decides whether one buffered report, rd, answers a request; on success it fills buf with a
    ''' copy of rd.ReportBuffer and returns True. A nodeid of 0 means any node, and a function_id of
    ''' 0 with a nonzero nodeid means any function. A non-empty MoreMatch must agree with the report
    ''' bytes. Exceptions are treated as no match.
    ''' </summary>
    Public Function GetReportBuf_Match(ByRef nodeid As Byte, ByRef function_id As Byte, ByRef MoreMatch() As Byte, ByRef SentSecure As Boolean, ByRef rd As ReportData, ByRef buf() As Byte) As Boolean

        Dim matched_node As Boolean
        Dim ReportBufMatchesFunction As Boolean
        Dim YesToCmdSpecial As Boolean

        Try

            ' With no node given, the report's node is never checked, so a report from any node
            ' can satisfy the call.
            If nodeid = 0 Then

                ' nodeid is zero, only match on function id

                If rd.ReportFunction = function_id Then
                    'OK, we need to match the function_id as that is all we are looking for with this call
                    'And Now make sure it matches the MoreMatch array if we have one

                    If MoreMatch Is Nothing Then

                        'nothing in the array, so only function needed to be matched, and that matched

                        ReDim buf(rd.ReportBuffer.Length)
                        rd.ReportBuffer.CopyTo(buf, 0)

                        If gDebugLog Then Util.LogDebug(" LEAVING GetReportBuf which has " & ReportBufSize().ToString() & " entries, WITH a data frame matched by FUNCTION.", Nothing, "")

                        Return True

                    ElseIf MoreMatch.Length < 1 Then

                        'nothing in the array, so only function needed to be matched, and that matched

                        ReDim buf(rd.ReportBuffer.Length)
                        rd.ReportBuffer.CopyTo(buf, 0)

                        If gDebugLog Then Util.LogDebug(" LEAVING GetReportBuf which has " & ReportBufSize().ToString() & " entries, WITH a data frame matched by FUNCTION.", Nothing, "")

                        Return True

                    Else

                        'There is something in the morematch array so now we have to check it
                        ReportBufMatchesFunction = True

                        ' The third-byte exemption applies only when matching function &H60 with a
                        ' pattern longer than three bytes whose first byte is 6 or 13.
                        If MoreMatch.Length > 3 Then
                            If function_id = &H60 Then 'multichannel command class report

                                'If the first byte of the multichannel match is 6 or 13,
                                'the third byte is not compared
                                If IsMultiChannelEncap(MoreMatch(0)) Then YesToCmdSpecial = True
                            End If
                        End If


                        ' MoreMatch(i) is compared with ReportBuffer(i + 1), so the pattern starts
                        ' at the report's second byte and ReportBuffer(0) is never compared.
                        ' Pattern bytes past the end of the report are skipped, so a shorter
                        ' report can still match. Example: function &H60, MoreMatch {6,1,6,5},
                        ' report {x,13,1,9,5}: index 0 differs but both bytes are 6 or 13, index 1
                        ' is equal, index 2 is exempt, index 3 is equal, so the report matches.
                        For i As Integer = 0 To MoreMatch.Length - 1
                            If i = 2 And YesToCmdSpecial Then
                                'The only place we *should* check for things like 6,0,6 vs 6,1,6 -- is where function is &H60 and MoreMatch.Length > 3 (see above)
                                'and we will only absolve the morematch entry containing 0 (i=2) of these three, and then ONLY when YesToCmdSpecial is true
                                'Go on to less critical bytes
                            ElseIf i + 1 > rd.ReportBuffer.Length - 1 Then
                                'Bytes beyond the report buffer are not compared
                            ElseIf MoreMatch(i) <> rd.ReportBuffer(i + 1) Then
                                ' 6 and 13 count as equal only at the first pattern byte; a
                                ' mismatch anywhere else fails the whole pattern at once.
                                If i = 0 And IsMultiChannelEncap(MoreMatch(i)) And IsMultiChannelEncap(rd.ReportBuffer(i + 1)) Then
                                    'Allow the first index to match if it is 6 or 13 in both arrays
                                    'stay true
                                Else
                                    ReportBufMatchesFunction = False
                                    Exit For
                                End If
                            End If
                        Next

                        If ReportBufMatchesFunction Then
                            ReDim buf(rd.ReportBuffer.Length)
                            rd.ReportBuffer.CopyTo(buf, 0)

                            If gDebugLog Then Util.LogDebug(" LEAVING GetReportBuf which has " & ReportBufSize().ToString() & " entries, WITH a data frame matched by FUNCTION and ADDITIONAL DATA.", Nothing, "")

                            Return True
                        End If


                    End If

                End If

            Else

                ' Not zero, have to match node AND in addition to that if function is specified must match that also
                matched_node = False

                ' With a nonzero nodeid, a report from any other node fails straight away.
                If rd.ReportNode = nodeid Then

                    ' A function_id of 0 returns the report without looking at its function or at
                    ' MoreMatch.
                    If function_id = 0 Then

                        ReDim buf(rd.ReportBuffer.Length)
                        rd.ReportBuffer.CopyTo(buf, 0)

                        If gDebugLog Then Util.LogDebug(" LEAVING GetReportBuf which has " & ReportBufSize().ToString() & " entries, WITH a data frame matched by NODE" & IIf(function_id > 0, " and FUNCTION.", "."), Nothing, "")

                        Return True

                    ElseIf function_id = rd.ReportFunction Then

                        If MoreMatch Is Nothing Then

                            ReDim buf(rd.ReportBuffer.Length)
                            rd.ReportBuffer.CopyTo(buf, 0)

                            If gDebugLog Then Util.LogDebug(" LEAVING GetReportBuf which has " & ReportBufSize().ToString() & " entries, WITH a data frame matched by FUNCTION.", Nothing, "")

                            Return True

                        ElseIf MoreMatch.Length < 1 Then

                            ReDim buf(rd.ReportBuffer.Length)
                            rd.ReportBuffer.CopyTo(buf, 0)

                            If gDebugLog Then Util.LogDebug(" LEAVING GetReportBuf which has " & ReportBufSize().ToString() & " entries, WITH a data frame matched by FUNCTION.", Nothing, "")

                            Return True

                        Else

                            'There is something in the morematch array so now we have to check it
                            ReportBufMatchesFunction = True

                            ' The pattern rules here are the same as in the function-only branch
                            ' above.
                            If MoreMatch.Length > 3 Then
                                If function_id = &H60 Then 'multichannel command class report

                                    'If the first byte of the multichannel match is 6 or 13,
                                    'the third byte is not compared
                                    If IsMultiChannelEncap(MoreMatch(0)) Then YesToCmdSpecial = True
                                End If
                            End If

                            For i As Integer = 0 To MoreMatch.Length - 1

                                If i = 2 And YesToCmdSpecial Then
                                    'The only place we *should* check for things like 6,0,6 vs 6,1,6 -- is where function is &H60 and MoreMatch.Length > 3 (see above)
                                    'and we will only absolve the morematch entry containing 0 (i=2) of these three, and then ONLY when YesToCmdSpecial is true
                                    'Go on to less critical bytes

                                ElseIf i + 1 > rd.ReportBuffer.Length - 1 Then
                                    'Bytes beyond the report buffer are not compared

                                ElseIf MoreMatch(i) <> rd.ReportBuffer(i + 1) Then
                                    If i = 0 And IsMultiChannelEncap(MoreMatch(i)) And IsMultiChannelEncap(rd.ReportBuffer(i + 1)) Then
                                        'Allow the first index to match if it is 6 or 13 in both arrays
                                        'stay true
                                    Else
                                        ReportBufMatchesFunction = False
                                        Exit For
                                    End If
                                End If

                            Next

                            If ReportBufMatchesFunction Then
                                ReDim buf(rd.ReportBuffer.Length)
                                rd.ReportBuffer.CopyTo(buf, 0)

                                If gDebugLog Then Util.LogDebug(" LEAVING GetReportBuf which has " & ReportBufSize().ToString() & " entries, WITH a data frame matched by FUNCTION and ADDITIONAL DATA.", Nothing, "")

                                Return True
                            End If


                        End If


                    End If

                End If
            End If

            ' This is reached when the node or function differs or when the pattern fails.
            Return False

        Catch ex As Exception

            If gDebugLog Then Util.LogDebug("ERROR: Exception in GetReportBuf Match Proc: " & ex.Message, Nothing, "")


            Return False

        End Try

    End Function

    ''' <summary>
    ''' True when the ID is the CTRL_Node of any registered interface. Empty interface slots are
    ''' skipped, and invalid IDs give False.
    ''' </summary>
    Friend Function IsControllerInterface(NodeID As Byte) As Boolean
        If ZWave_Utils.InvalidNode(NodeID) Then Return False

        Dim ZW As ZWaveAPI = Nothing
        For idx As Integer = 0 To IFace_Count_MinusOne()
            ZW = IFace_Get_ByIndex(idx)

            If ZW Is Nothing Then Continue For

            If ZW.CTRL_Node = NodeID Then Return True

        Next
        Return False
    End Function

    Friend Overloads Function IsListener(ByRef zd As clsZWaveDevice) As Boolean
        ' This overload defers entirely to ZWave_Utils.
        Return ZWave_Utils.IsListener(zd)
    End Function

    ''' <summary>
    ''' Decides from the interface that owns the node's root device, falling back to ZWMain when no
    ''' such device or interface is found. A failed device lookup counts as not found.
    ''' </summary>
    Friend Overloads Function IsListener(NodeID As Byte) As Boolean
        If ZWave_Utils.InvalidNode(NodeID) Then Return False

        Dim zd As clsZWaveDevice = Nothing
        Try
            zd = Find_Root_Device_Using_ZWave_NodeID(NodeID)
        Catch ex As Exception
            zd = Nothing
        End Try

        Dim match As Boolean

        ' The device's own interface is used only if its LocalRoot knows this node; otherwise the
        ' decision falls to ZWMain.
        If zd IsNot Nothing AndAlso zd.ZWData IsNot Nothing AndAlso zd.API(Nothing) IsNot Nothing Then
            match = (zd.API(Nothing).LocalRoot(NodeID) IsNot Nothing)
        Else
            match = False
        End If

        If match Then
            If zd.API(Nothing).LocalRoot(NodeID) Is Nothing Then Return False
            ' In the device branch, IgnorantNonListener on the root forces False even when the
            ' interface reports the node as listening.
            If zd.ZWRoot.IgnorantNonListener Then Return False
            If Not zd.API(Nothing).IsListening(NodeID) Then Return False
        Else
            ' Fallback branch: the main interface alone decides, and IgnorantNonListener is not
            ' consulted.
            If ZWMain().LocalRoot(NodeID) Is Nothing Then Return False
            If Not ZWMain().IsListening(NodeID) Then Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' True when either bit &amp;H40 or bit &amp;H20 is set in the root's Security value. A missing
    ''' device or root gives False.
    ''' </summary>
    Friend Overloads Function IsFLiRS(ByRef zd As clsZWaveDevice) As Boolean

        If zd Is Nothing Then Return False
        If zd.ZWRoot Is Nothing Then Return False
        If (zd.ZWRoot.Security And &H40) = &H40 Then Return True
        If (zd.ZWRoot.Security And &H20) = &H20 Then Return True
        Return False

    End Function

    ''' <summary>
    ''' Same bit test as the device overload, but the root is looked up by node ID in MyNetwork, so
    ''' it reflects that network only.
    ''' </summary>
    Friend Overloads Function IsFLiRS(NodeID As Byte) As Boolean

        If ZWave_Utils.InvalidNode(NodeID) Then Return False

        Dim ZWInter As clsZWNetwork_V3dot0 = MyNetwork()

        If ZWInter Is Nothing Then Return False

        If ZWInter.ZWRoot(NodeID) Is Nothing Then Return False

        If (ZWInter.ZWRoot(NodeID).Security And &H40) = &H40 Then Return True

        If (ZWInter.ZWRoot(NodeID).Security And &H20) = &H20 Then Return True

        Return False

    End Function

    ''' <summary>
    ''' Identity test on the root's manufacturer data: one of two manufacturer IDs together with a
    ''' single product type. The product ID is not checked.
    ''' </summary>
    Friend Shared Function Is2GigCT100(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False

        If zd.ZWRoot.Manufacturer_ID = 155 Or zd.ZWRoot.Manufacturer_ID = 152 Then
            If zd.ZWRoot.Manufacturer_Prod_Type = 25601 Then
                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Needs manufacturer 155 with product type 1; the other fields are ignored.
    ''' </summary>
    Friend Shared Function Is2GigCT30(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False

        If zd.ZWRoot.Manufacturer_ID = 155 Then
            If zd.ZWRoot.Manufacturer_Prod_Type = 1 Then
                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Needs manufacturer 12 and both the product type and the product ID to match. A device
    ''' without ZWData gives False before ZWRoot is read.
    ''' </summary>
    Friend Shared Function IsHomeSeerDimmer(ByRef zd As clsZWaveDevice) As Boolean

        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False


        'HomeSeer Manufacturer ID = 12

        If zd.ZWRoot.Manufacturer_ID = 12 Then
            If zd.ZWRoot.Manufacturer_Prod_Type = 17479 And zd.ZWRoot.Manufacturer_Prod_ID = 12340 Then
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Differs from the dimmer test only in the product ID it requires.
    ''' </summary>
    Friend Shared Function IsHomeSeerSwitch(ByRef zd As clsZWaveDevice) As Boolean

        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False

        'HomeSeer Manufacturer ID = 12

        If zd.ZWRoot.Manufacturer_ID = 12 Then
            If zd.ZWRoot.Manufacturer_Prod_Type = 17479 And zd.ZWRoot.Manufacturer_Prod_ID = 12339 Then
                Return True
            End If
        End If

        Return False

    End Function

    ''' <summary>
    ''' A missing device, missing ZWData or any manufacturer other than 134 gives False.
    ''' </summary>
    Friend Shared Function IsAEONWaterSensor(ByRef zd As clsZWaveDevice) As Boolean

        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False

        If zd.ZWRoot.Manufacturer_ID <> 134 Then Return False 'not AEON

        If zd.ZWRoot.Manufacturer_Prod_Type = 2 And zd.ZWRoot.Manufacturer_ID = 45 Then
            Return True
        End If

        Return True 'AEON Labs manufacturer

    End Function

    ''' <summary>
    ''' Matches manufacturer 134 with product type 2. The product ID is not checked, so any device
    ''' with that pair qualifies.
    ''' </summary>
    Friend Shared Function IsAEONMultiSensor(ByRef zd As clsZWaveDevice) As Boolean

        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False


        If zd.ZWRoot.Manufacturer_ID <> 134 Then Return False 'not AEON

        If zd.ZWRoot.Manufacturer_Prod_Type <> 2 Then Return False   'Not Aeon multisensor gen4

        Return True
    End Function

    ''' <summary>
    ''' Matches manufacturer 134, one of four product types and product ID 130; all three must hold.
    ''' </summary>
    Friend Shared Function IsAEONWallMote(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False

        If zd.ZWRoot.Manufacturer_ID <> 134 Then Return False 'not AEON

        If zd.ZWRoot.Manufacturer_Prod_Type = 2 Or zd.ZWRoot.Manufacturer_Prod_Type = 258 Or zd.ZWRoot.Manufacturer_Prod_Type = 514 Or zd.ZWRoot.Manufacturer_Prod_Type = 7426 Then 'Device type is Wall Mote .. all Wall Motes
            If zd.ZWRoot.Manufacturer_Prod_ID = 130 Then Return True 'Family
        End If

        Return False
    End Function

    ''' <summary>
    ''' Applies the same manufacturer, product-type and product-ID rule to a clsDevicesInfo record
    ''' instead of a device.
    ''' </summary>
    Friend Shared Function IsAEONWallMote(ByRef CD As clsDevicesInfo) As Boolean

        If CD Is Nothing Then Return False

        If CD.Manufacturer_ID <> 134 Then Return False 'not AEON

        If CD.Manufacturer_Prod_Type = 2 Or CD.Manufacturer_Prod_Type = 258 Or CD.Manufacturer_Prod_Type = 514 Or CD.Manufacturer_Prod_Type = 7426 Then 'Device type is Wall Mote .. all Wall Motes
            If CD.Manufacturer_Prod_ID = 130 Then Return True 'Family
        End If

        Return False
    End Function


    ''' <summary>
    ''' The clsDevicesInfo counterpart of the device overload, with the same manufacturer and
    ''' product-type rule.
    ''' </summary>
    Friend Shared Function IsAEONMultiSensor(ByRef CD As clsDevicesInfo) As Boolean

        If CD.Manufacturer_ID <> 134 Then Return False 'not AEON

        If CD.Manufacturer_Prod_Type <> 2 Then Return False   'Not Aeon multisensor gen4

        Return True
    End Function


End Class

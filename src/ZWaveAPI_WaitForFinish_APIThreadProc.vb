' Serialises Z-Wave commands so they go out one at a time and each one is waited on.
' ZWaveAPIEnqueue puts a Response_Frame_Object on either a priority queue or a normal queue and
' signals ZWaveAPIThread_MRE. ZWaveAPIThreadProc takes items off those queues and waits for
' TransmitQ to empty. It then stores each item in the shared Response table under its
' FuncID/SendID key, transmits it and, for most function IDs, blocks in WaitForFinish.
' WaitForFinish polls that table until the item is flagged Complete or Error_Abort, or until the
' FuncTimeout chosen by Set_Response_Frame_Timeout runs out. GotNak and the two queues are also
' shared state.
Imports System.Collections.Generic
Imports System.Threading
Imports Zensys.ZWave
Imports Zensys.ZWave.Enums
Imports Zensys.ZWave.CommandClasses
Imports ZUpdate.ZW_ConstantsEnums

#Disable Warning IDE0017 ' Simplify object initialization
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42106
#Disable Warning BC42026

Partial Class ZWaveAPI

#Region "Async"
    ''' <summary>
    ''' Blocks by polling the Response entry for Keys in three phases. First it waits up to 60 s for
    ''' the entry to appear. Then it waits up to 120 s for the entry to be marked Started. Finally
    ''' it waits up to FuncTimeout for Complete or Error_Abort. It returns True on Complete, when
    ''' WaitForStartOnly is set and the item has started, or when the entry vanishes in the last
    ''' phase. It returns False on abort, NAK, timeout or any exception, because the empty Catch
    ''' falls through to the False exit.
    ''' </summary>
    Friend Function WaitForFinish(Keys As ZW_Response_Frame_Keys, sFrom As String, Optional Silent As Boolean = False, Optional WaitForStartOnly As Boolean = False) As Boolean

        'WFF = WaitForFinish
        If sFrom Is Nothing Then sFrom = "(Unspecified)"

        Dim bFinished As Boolean
        ' An undefined FuncID is only logged; the wait still goes ahead with the same keys.
        If Not [Enum].IsDefined(GetType(FUNC), Keys.FuncID) Then
            Util.LogError(": Invalid Function ID in WaitForFinish: " & Keys.FuncID.ToString, Nothing, "")
        End If

        Dim Item As Response_Frame_Object = Response.Item(Keys)

        Dim T As DateTime
        Dim dtNow As Date
        Dim TotalTimeDiff As TimeSpan

        ' The worker stores the entry only just before it transmits, so a caller may get here
        ' first; poll every 10 ms and stop after 60 s.
        If Item Is Nothing Then
            T = Date.Now
            Do
                Item = Response.Item(Keys)
                If Not Item Is Nothing Then Exit Do
                Util.DoWait(10)
                dtNow = Date.Now
                TotalTimeDiff = dtNow.Subtract(T)
                If TotalTimeDiff.TotalSeconds >= 60 Then
                    Exit Do
                End If
            Loop
        End If

        If Item Is Nothing Then
            If gDebugLog Then Util.LogDebug(": WaitForFinish Item never Materialized = " & Keys.FuncID.ToString & "/" & Keys.SendID.ToString, Nothing, "")
            GoTo ExitFalse
        End If
        If gDebugLog Then Util.LogDebug(" ENTERING WaitForFinish (" & sFrom & ") with " & Keys.FuncID.ToString & "/" & Keys.SendID.ToString, Nothing, "")
        ' An entry that is already finished settles the result before any timer starts.
        If Item.Complete Then GoTo ExitTrue
        If Item.Error_Abort Then GoTo ExitFalse
        Try
            Dim watch As New Stopwatch
            Dim ShowReport As Boolean = False
            Dim LastSeconds As Int32 = -1
            Dim LastReport As String = ""
            Dim ThisReport As String = ""
            ' Start phase: re-read the entry every 5 ms until it is started, finished or removed,
            ' or until 120 s have passed.
            If Not Item.Started Then
                watch.Start()
                LastReport = ""
                Do
                    System.Threading.Thread.Sleep(5)
                    Item = Response.Item(Keys)
                    If Item Is Nothing Then Exit Do
                    If Item.Complete Or Item.Error_Abort Then Exit Do
                    If watch.ElapsedMilliseconds > 10000 Then
                        ' Progress warnings appear only after the first 10 s, only with debug
                        ' logging on, and only when the caller did not ask for Silent.
                        If gDebugLog AndAlso Not Silent Then
                            Dim CurrentSeconds As Integer = Convert.ToInt32(watch.Elapsed.TotalSeconds)
                            ' This fires in the first 100 ms of every tenth second. At 20.05 s,
                            ' Seconds is 20, 20 Mod 10 is 0 and Milliseconds is 50, and
                            ' CurrentSeconds rounds to 20, so a warning goes out. Later passes
                            ' before 20.10 s also round to 20, which equals LastSeconds, so they
                            ' stay quiet. The result is at most one warning per ten seconds.
                            ShowReport = CBool(IIf(watch.Elapsed.Seconds Mod 10 = 0 AndAlso watch.Elapsed.Milliseconds < 100 AndAlso CurrentSeconds <> LastSeconds, True, False))
                            If ShowReport Then
                                LastSeconds = CurrentSeconds
                                Dim s As String = Item.FuncID.ToString.Replace("ZW_", "").Replace("SERIAL_API_", "")
                                If Item.Node_Affected > 0 Then s &= ", Node=" & Item.Node_Affected.ToString
                                If [Enum].IsDefined(GetType(Types), CType(Item.Command, Types)) Then
                                    s &= ", Cmd=" & Item.Command.ToString.Replace("COMMAND_CLASS_", "")
                                End If
                                ThisReport = gFriendlyName & ": A Z-Wave command (" & s & ") on interface " & gFriendlyName & " is still waiting to be started after " & watch.Elapsed.TotalSeconds.ToString("0000") & " seconds."
                                ' Text identical to the last warning is not logged again.
                                If ThisReport <> LastReport Then
                                    Util.LogWarning(ThisReport, Nothing, "")
                                    LastReport = ThisReport
                                End If
                            End If
                        End If
                    End If
                    ' After 120 s without starting, the wait gives up and returns False; the entry
                    ' is left in Response.
                    If watch.Elapsed.TotalSeconds > 120 Then
                        Util.LogError(": A Z-Wave command on interface " & gFriendlyName & " did not start after two minutes and is being discarded - Z-Wave may not be operational.", Nothing, "")
                        Util.LogDebug("03=" & Keys.FuncID.ToString & "/" & Keys.SendID.ToString, Nothing, "")
                        GoTo ExitFalse
                    End If
                    If Item Is Nothing Then Exit Do
                    If Item.Complete Or Item.Error_Abort Then Exit Do
                Loop Until Item.Started

            End If

            ' The loop above can exit for several reasons, so each one is checked again here.
            ' Abort is tested before Complete, so an item carrying both flags returns False.
            If Item Is Nothing Then GoTo ExitFalse
            If Item.Error_Abort Then GoTo ExitFalse
            If Item.Complete Then GoTo ExitTrue
            ' Callers that only need to know the command was picked up stop here, without waiting
            ' for it to finish.
            If WaitForStartOnly Then GoTo ExitTrue


            ' A FuncTimeout that is still unset gets its per-function default here and is written
            ' back to Response, so later readers see the same value.
            Item = Response.Item(Keys)
            If Item.FuncTimeout < 1 Then
                Set_Response_Frame_Timeout(Item)
                Response.Item(Keys) = Item
            End If

            ' The stopwatch restarts so that FuncTimeout counts from when the command started, not
            ' from the time spent in the earlier phases.
            watch.Reset()
            watch.Start()
            LastSeconds = -1

            LastReport = ""

            ' Finish phase: poll every 1 ms until the item is finished, removed, NAKed or past its
            ' FuncTimeout.
            Do
                Item = Response.Item(Keys)
                If Item Is Nothing Then GoTo ExitTrue
                bFinished = Item.Complete Or Item.Error_Abort
                ' GotNak is a shared flag. Unless the caller identifies itself as
                ' "MASTER_Send_Data_REAL", a NAK ends the wait at once, writing Status 10 into the
                ' item's StatusReturn and returning False.
                If GotNak Then
                    If sFrom <> "MASTER_Send_Data_REAL" Then
                        Item.StatusReturn.Status = 10
                        GoTo ExitFalse
                    End If
                End If

                ' Uses the same ten-second reporting scheme as the start phase, but only while the
                ' item is unfinished.
                If watch.ElapsedMilliseconds > 10000 And Not bFinished Then
                    If gDebugLog AndAlso Not Silent Then
                        Dim CurrentSeconds As Integer = Convert.ToInt32(watch.Elapsed.TotalSeconds)
                        ShowReport = CBool(IIf(watch.Elapsed.Seconds Mod 10 = 0 AndAlso watch.Elapsed.Milliseconds < 100 AndAlso CurrentSeconds <> LastSeconds, True, False))
                        ' Seconds is the 0–59 part of the elapsed time. For FuncID 70 the report
                        ' at 10 s into each minute is skipped; for FuncID 72 the reports at 10 s
                        ' and 20 s are skipped.
                        If Item.FuncID = 70 And watch.Elapsed.Seconds < 15 Then ShowReport = False
                        If Item.FuncID = 72 And watch.Elapsed.Seconds < 30 Then ShowReport = False
                        If ShowReport Then
                            LastSeconds = CurrentSeconds
                            ' Remaining time to timeout: with a FuncTimeout of 60000 and a report
                            ' at 20050 ms, iTimeTo is 39950 ms. That is formatted by
                            ' Util.FormatTimeSpan, and the trailing figure shows 60.
                            Dim iTimeTo As Integer = CInt(Item.FuncTimeout - watch.ElapsedMilliseconds)
                            Dim tsTO As TimeSpan = New TimeSpan(0, 0, 0, 0, iTimeTo)
                            Dim sLong As String = ""
                            ' Timeouts above 20 s get the "long timeout" wording in the warning.
                            If Item.FuncTimeout > 20000 Then
                                sLong = " and it has a long timeout period, "
                            Else
                                sLong = ", "
                            End If
                            Dim s As String = Item.FuncID.ToString.Replace("ZW_", "").Replace("SERIAL_API_", "").Replace("_", " ")
                            If Item.Node_Affected > 0 Then s &= ", Node=" & Item.Node_Affected.ToString
                            If [Enum].IsDefined(GetType(Types), CType(Item.Command, Types)) Then
                                s &= ", Cmd=" & Item.Command.ToString.Replace("COMMAND_CLASS_", "")
                            End If

                            ThisReport = gFriendlyName & ": A Z-Wave command (" & s & ") on interface " & gFriendlyName & " is still in progress" & sLong & Util.FormatTimeSpan(tsTO, True, True, False) & " to timeout. (" & (Item.FuncTimeout / 1000).ToString & ")"
                            If ThisReport <> LastReport Then
                                Util.LogWarning(ThisReport, Nothing, "")
                                LastReport = ThisReport
                            End If
                        End If
                    End If
                End If


                If Item Is Nothing Then GoTo ExitTrue
                bFinished = Item.Complete Or Item.Error_Abort
                ' A FuncTimeout of 8000 ends the wait on the first pass after 8000 ms have
                ' elapsed, even if the item is unfinished.
                If bFinished Or watch.ElapsedMilliseconds > Item.FuncTimeout Then Exit Do
                Thread.Sleep(1)
            Loop
            ' Final read: Complete or a missing entry returns True; an abort or a timeout falls
            ' through to ExitFalse.
            Item = Response.Item(Keys)
            If Item Is Nothing Then GoTo ExitTrue
            If Item.Complete Then GoTo ExitTrue
        Catch
        End Try
' Reached by GoTo, by falling out of the Try after an abort or timeout, and from the empty Catch.
ExitFalse:
        If gDebugLog Then Util.LogDebug(" LEAVING WaitForFinish FALSE (" & sFrom & ") with " & ResponseKeyString(Keys).Replace("-", "/"), Nothing, "")
        Return False
ExitTrue:
        If gDebugLog Then Util.LogDebug(" LEAVING WaitForFinish TRUE  (" & sFrom & ") with " & ResponseKeyString(Keys).Replace("-", "/"), Nothing, "")
        Return True
    End Function

    ''' <summary>
    ''' Fills FuncTimeout, in milliseconds, from a per-FuncID table, but only when it is below 1; a
    ''' positive value is left alone. An unmatched FuncID, or any case that yields below 1 (for
    ''' example gSendTimeout or Add_Node_Timeout returning 0), ends at 15000. Exceptions are
    ''' swallowed, leaving whatever value had been reached.
    ''' </summary>
    Private Sub Set_Response_Frame_Timeout(ByRef Item As Response_Frame_Object)
        'Default function timeout is 15 seconds
        If Item Is Nothing Then Exit Sub
        Try
            If Item.FuncTimeout < 1 Then
                Select Case Item.FuncID
                    Case 83
                        Item.FuncTimeout = 65000
                    Case 18
                        Item.FuncTimeout = 15000
                    Case 19, 24
                        Item.FuncTimeout = gSendTimeout
                    Case 20
                        ' The timeout scales with SendMultiCount: 5 gives 5000 ms, and 30 gives
                        ' 30000, which is capped to 20000. A count below 2 uses gSendTimeout
                        ' instead. An overflow in the multiplication lands in the Catch, which
                        ' sets 8000.
                        If Item.SendMultiCount < 2 Then
                            Item.FuncTimeout = gSendTimeout
                        Else
                            Try
                                Item.FuncTimeout = 1000 * Item.SendMultiCount
                                If Item.FuncTimeout > 20000 Then Item.FuncTimeout = 20000
                            Catch ex As Exception
                                Item.FuncTimeout = 8000
                            End Try
                        End If
                    Case 36
                        Item.FuncTimeout = 8000
                    Case 35, 37, 40
                        Item.FuncTimeout = 8000
                    Case 188
                        Item.FuncTimeout = 1000
                    Case 70, 81
                        Item.FuncTimeout = 8000
                    Case 74
                        Item.FuncTimeout = Add_Node_Timeout(Item)
                    Case 77
                        Item.FuncTimeout = Add_Node_Timeout(Item)
                    Case 71, 85
                        Item.FuncTimeout = 8000
                    Case 97
                        Item.FuncTimeout = 45000
                    Case 99
                        Item.FuncTimeout = 120000
                    Case 69
                        Item.FuncTimeout = 20000
                    Case 96
                        Item.FuncTimeout = 15000
                    Case 72
                        ' The base is 60000 ms on every branch. It is then multiplied by
                        ' CTRL_NodeCountLocal when that is above 1 and capped at 690000: 5 nodes
                        ' give 300000, and 12 nodes give 720000, which is capped to 690000.
                        If ZWave_Utils.ValidNode(CInt(Item.Node_Affected)) Then
                            If IsBeamingNode(Item.Node_Affected) Then
                                Item.FuncTimeout = 60000
                            Else
                                Item.FuncTimeout = 60000
                            End If
                        Else
                            Item.FuncTimeout = 60000
                        End If
                        If CTRL_NodeCountLocal > 1 Then Item.FuncTimeout = Item.FuncTimeout * CTRL_NodeCountLocal
                        If Item.FuncTimeout > 690000 Then Item.FuncTimeout = 690000
                    Case 87
                        Item.FuncTimeout = 15000
                    Case 66
                        Item.FuncTimeout = 5000
                    Case 80
                        Item.FuncTimeout = 360000
                    Case 84
                        Item.FuncTimeout = 8000
                    Case 132
                        Item.FuncTimeout = 20000
                    Case 131
                        Item.FuncTimeout = 20000
                End Select

                ' Catch-all default, applied after the Select.
                If Item.FuncTimeout < 1 Then Item.FuncTimeout = 15000

            End If

        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Builds the Response lookup key from the item's FuncID and SendID, the same pair the other
    ''' ResponseKey overload takes, so an item and the keys built from its IDs agree.
    ''' </summary>
    Friend Shared Function ResponseKey(ByRef Item As Response_Frame_Object) As ZW_Response_Frame_Keys
        'Populates Response key related to provided item.

        If Item Is Nothing Then Return Nothing

        Dim tmp = New ZW_Response_Frame_Keys()
        tmp.FuncID = Item.FuncID
        tmp.SendID = Item.SendID

        Return tmp

    End Function

    Friend Shared Function ResponseKeyString(ByRef Keys As ZW_Response_Frame_Keys) As String
        ' Log form of a key: the FuncID text, a hyphen, then SendID in hex, so a SendID of 26
        ' gives "-1A". WaitForFinish swaps the hyphen for a slash in its logs.
        Return Keys.FuncID.ToString & "-" & Hex(Keys.SendID)
    End Function

    ''' <summary>
    ''' SendID defaults to 0 for callers that have none.
    ''' </summary>
    Friend Shared Function ResponseKey(ByVal FID As FUNC, Optional ByVal SendID As Byte = 0) As ZW_Response_Frame_Keys
        'Populates Response key from a function ID and send ID.

        Dim tmp = New ZW_Response_Frame_Keys()
        tmp.FuncID = FID
        tmp.SendID = SendID

        Return tmp

    End Function

    ''' <summary>
    ''' Queues an item for ZWaveAPIThreadProc and creates either queue on first use. A non-priority
    ''' item whose key is already in Response first goes through WaitForPrevious; priority items
    ''' skip that. While MyNetwork.Optimizing is set, items outside an allowlist are refused: a
    ''' warning is logged, Error_Abort is set on the caller's object and nothing is queued.
    ''' </summary>
    Private Sub ZWaveAPIEnqueue(ByRef Item As Response_Frame_Object, Priority As Boolean)

        If Item Is Nothing Then Exit Sub

        If ZWaveAPIThread_Queue Is Nothing Then ZWaveAPIThread_Queue = New Queue()
        If ZWaveAPIThread_Priority Is Nothing Then ZWaveAPIThread_Priority = New Queue()

        Try


            Dim Keys As ZW_Response_Frame_Keys = ResponseKey(Item.FuncID, Item.SendID)
            If Not Response.Item(Keys) Is Nothing Then
                If Not Priority Then
                    WaitForPrevious(Item.FuncID, Item.SendID)
                End If
            End If

            Try
                If MyNetwork IsNot Nothing Then
                    If MyNetwork.Optimizing Then
                        Dim IsOKtoSend As Boolean = True
                        ' Each empty Case marks function IDs that are allowed during optimization.
                        ' FuncID 19 is allowed only with Command 0, 133, 89 or 142; every other
                        ' FuncID is refused.
                        Select Case Item.FuncID
                            Case 89, 81, 33
                            Case 37, 34, 32, 40, 36, 35
                            Case 72, 71, 8, 5, 65, 7
                            Case 212, 213
                            Case 2, 3, 191, 188, 187, 144, 128
                            Case 90, 92, 93
                            Case 85, 70, 146
                            Case 19
                                Select Case Item.Command
                                    Case 0
                                    Case 133
                                    Case 89
                                    Case 142
                                    Case Else
                                        IsOKtoSend = False
                                End Select

                            Case Else
                                IsOKtoSend = False
                        End Select
                        If Not IsOKtoSend Then
                            If Item.Node_Affected > 0 Then
                                Util.LogWarning("Z-Wave Command " & Item.FuncID.ToString.Replace("ZW_", "").Replace("SERIAL_API_", "").Replace("_", " ") & "(Node " & Item.Node_Affected.ToString & ") cannot be carried out while network optimization is taking place.", Nothing, "")
                            Else
                                Util.LogWarning("Z-Wave Command " & Item.FuncID.ToString.Replace("ZW_", "").Replace("SERIAL_API_", "").Replace("_", " ") & " cannot be carried out while network optimization is taking place.", Nothing, "")
                            End If
                            Item.Error_Abort = True
                            Exit Sub
                        End If
                    End If
                End If
            Catch ex As Exception
            End Try
            ' Also reached when the optimization check threw, because that exception is ignored
            ' and the item is queued anyway.
            If Priority Then
                ZWaveAPIThread_Priority.Enqueue(Item)
            Else
                ZWaveAPIThread_Queue.Enqueue(Item)
            End If
            ' Setting the ManualResetEvent wakes the worker from its 200 ms wait straight away.
            ZWaveAPIThread_MRE.Set()
        Catch ex As Exception
            ' Any enqueue failure marks the item aborted, so waiters on it return False.
            If Not Item Is Nothing Then
                Util.LogError("API Enqueue Exception, Func=" & Item.FuncID.ToString.Replace("ZW_", "").Replace("SERIAL_API_", "").Replace("_", " ") & ", Ex=: " & ex.Message, Nothing, "")
                Item.Error_Abort = True
            Else
                Util.LogError("API Enqueue Exception: " & ex.Message, Nothing, "")
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Worker loop that runs until HSPI.mvarShutDown. On each pass it takes the next item, priority
    ''' queue first, and drops invalid ones. It waits for a previous command with the same key and
    ''' for TransmitQ to drain, then resets the Response entry and transmits. For most function IDs
    ''' it then blocks in WaitForFinish, so the next command is not sent until this one ends.
    ''' </summary>
    Private Sub ZWaveAPIThreadProc()

NextCommand:
        Try
            Dim Item As Response_Frame_Object
            Dim AttemptCount As Integer
            Dim ContinueWaiting As Boolean
            Dim Keys As ZW_Response_Frame_Keys

            Dim RetryCount As Int32 = 0

            Do Until HSPI.mvarShutDown
                If ZWaveAPIThread_Queue Is Nothing Then ZWaveAPIThread_Queue = New Queue()
                If ZWaveAPIThread_Priority Is Nothing Then ZWaveAPIThread_Priority = New Queue()

                ' When idle, Reset comes before a second count and the WaitOne. Without the
                ' recount, an Enqueue plus Set that happened between the first count and the Reset
                ' would be lost, and the new item would wait out the 200 ms timeout.
                APIQueueCount = ZWaveAPIThread_Queue.Count + ZWaveAPIThread_Priority.Count
                If APIQueueCount < 1 Then
                    ZWaveAPIThread_MRE.Reset()
                    If ZWaveAPIThread_Queue.Count + ZWaveAPIThread_Priority.Count < 1 Then ZWaveAPIThread_MRE.WaitOne(200, True)
                End If

                ' APIQueueCount was taken before the wait, so an idle pass always restarts and
                ' counts again.
                If APIQueueCount < 1 Then Continue Do

                If ZWaveAPIThread_Priority.Count > 0 Then
                    Item = DirectCast(ZWaveAPIThread_Priority.Dequeue(), Response_Frame_Object)
                Else
                    Item = DirectCast(ZWaveAPIThread_Queue.Dequeue(), Response_Frame_Object)
                End If


                If Item Is Nothing Then
                    Util.LogError(": Error, ZWave API Item: Invalid Item (Nothing): " & Item.FuncID.ToString, Nothing, "")
                    Continue Do
                End If
                ' Items with FuncID 255 or an undefined FuncID are discarded without being marked
                ' aborted.
                If Not [Enum].IsDefined(GetType(FUNC), Item.FuncID) Or Item.FuncID = 255 Then
                    Util.LogError(": Error, ZWave API Item: Invalid Func_ID: " & Item.FuncID.ToString, Nothing, "")
                    Continue Do
                End If
                ' Items with no Outgoing message are discarded the same way.
                If Item.Outgoing Is Nothing Then
                    Util.LogError(": Error, ZWave API Item: Invalid message (null): " & Item.FuncID.ToString, Nothing, "")
                    Continue Do
                End If
                RetryCount = 0
                Keys = ResponseKey(Item)
                ' A command with the same key that is still registered is waited on before its
                ' entry is reset below.
                If Not Response.Item(Keys) Is Nothing Then
                    WaitForPrevious(Item.FuncID, Item.SendID)
                End If

                ' With InitCOM set, pending TransmitQ entries get up to 20 s, checked every 10 ms,
                ' to drain before anything new is sent.
                If Not TransmitQ Is Nothing Then
                    If TransmitQ.Count > 0 Then
                        If InitCOM Then
                            Dim sw_w As New Stopwatch
                            sw_w.Start()

                            Do
                                Util.DoWait(10)

                            Loop While TransmitQ.Count > 0 And sw_w.ElapsedMilliseconds < 20000

                            If Not TransmitQ Is Nothing Then
                                If TransmitQ.Count > 0 Then
                                    ' TransmitInterval counts these 20 s stalls; every third one
                                    ' is logged and the counter reset. The item goes to the back
                                    ' of the normal queue, even if it came from the priority
                                    ' queue.
                                    TransmitInterval += 1
                                    If TransmitInterval > 2 Then
                                        Util.LogError(": Error, the Z-Wave API Transmit Queue is not empty after waiting 20 seconds - the interface may be disconnected or not operational (" & gFriendlyName & ").", Nothing, "")
                                        TransmitInterval = 0
                                    End If
                                    ZWaveAPIThread_Queue.Enqueue(Item)
                                    ZWaveAPIThread_MRE.Set()
                                    Continue Do
                                End If
                            End If

                        Else
                            ' Without InitCOM, TransmitQ is emptied with TryDequeue, Dummy only
                            ' receiving the discarded entries, and the pass restarts.
                            Dim Dummy As New ZUpdate.ZWaveAPI.transmitq_item

                            Do
                                TransmitQ.TryDequeue(Dummy)
                            Loop Until TransmitQ.Count < 1

                            Continue Do
                        End If

                    End If
                End If

                Response.Reset(Keys)


                ' An OutgoingLen below 1 means the whole Outgoing array is sent.
                If Item.OutgoingLen < 1 Then Item.OutgoingLen = Item.Outgoing.Length
                ' Started is set before the item is stored, so a WaitForFinish already polling
                ' this key skips its start phase once the entry appears.
                Item.Started = True

                Select Case Item.FuncID
                    ' FuncIDs 19, 20 and 24 are transmitted, waited on, and then handled according
                    ' to SEND_DATA_Status, with NAKs retried.
                    Case 19, 20, 24
                        ' These need time made for the transmission to complete
                        AttemptCount = 0
                        Do
                            Response.Item(Keys) = Item
                            If Not Transmit(Item.Outgoing, Item.OutgoingLen) Then
                                If Item.Node_Affected > 0 Then
                                    Util.LogError(": Error, Z-Wave API Command Transmit failure - a Z-Wave command failed to be sent for node " & Item.Node_Affected.ToString & ".", Nothing, "")
                                Else
                                    Util.LogError(": Error, Z-Wave API Command Transmit failure - a Z-Wave command failed to be sent.", Nothing, "")
                                End If
                                Item.Started = True
                                Item.Error_Abort = True
                                Response.Item(Keys) = Item
                                Exit Do
                            Else
                                Item.Started = True
                                Response.Item(Keys) = Item
                                ' The result is kept for the check after the loop, which marks the
                                ' item aborted if the wait failed.
                                ContinueWaiting = WaitForFinish(Keys, Keys.FuncID.ToString & "/" & Keys.SendID.ToString & " of ZWaveAPIThreadProc")

                                Item = Response.Item(Keys)
                                ' If the entry has disappeared after the wait,
                                ' FUNC_ID_ZW_SEND_DATA_ABORT is called and the loop ends.
                                If Item Is Nothing Then
                                    If gDebugLog Then Util.LogDebug("SEND_DATA (Item Nothing, SEND ABORT)=" & ResponseKeyString(Keys), Nothing, "")
                                    FUNC_ID_ZW_SEND_DATA_ABORT()
                                    Exit Do
                                Else
                                    ' Every definite transmit outcome listed ends the loop; only
                                    ' NAK repeats it.
                                    Select Case Item.StatusReturn.SEND_DATA_Status

                                        Case ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_OK
                                            Exit Do
                                        Case ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_NO_ACK
                                            Exit Do
                                        Case ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL
                                            Exit Do
                                        Case ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_ROUTING_NOT_IDLE
                                            Exit Do
                                        Case ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_NOROUTE
                                            Exit Do
                                        Case ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_HOP_0_FAIL
                                            Exit Do
                                        Case ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_HOP_1_FAIL
                                            Exit Do
                                        Case ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_HOP_2_FAIL
                                            Exit Do
                                        Case ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_HOP_3_FAIL
                                            Exit Do
                                        Case ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_HOP_4_FAIL
                                            Exit Do
                                        ' A NAK clears GotNak and retransmits. AttemptCount goes
                                        ' 0→1→2→3 and then the loop exits, so there are at most
                                        ' four transmissions. Continue Do restarts the inner Do,
                                        ' which stores the item again before sending.
                                        Case ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_NAK
                                            GotNak = False
                                            If AttemptCount >= 3 Then Exit Do
                                            AttemptCount += 1
                                            Continue Do
                                        ' An Unset status, or any unlisted status, after the wait
                                        ' means no outcome was reported, so the send is aborted.
                                        Case ZW_ControllerConst.SEND_DATA_Status.Unset
                                            If gDebugLog Then Util.LogDebug("SEND_DATA Timeout (Not Complete, SEND ABORT)=" & ResponseKeyString(Keys), Nothing, "")
                                            FUNC_ID_ZW_SEND_DATA_ABORT()
                                            Exit Do
                                        Case Else
                                            If gDebugLog Then Util.LogDebug("SEND_DATA Timeout (Not Complete, SEND ABORT)=" & ResponseKeyString(Keys), Nothing, "")
                                            FUNC_ID_ZW_SEND_DATA_ABORT()
                                            Exit Do
                                    End Select
                                End If

                            End If

                        Loop

                        ' If WaitForFinish returned False, the item is marked aborted so that
                        ' other waiters on this key also return False.
                        If Not ContinueWaiting Then
                            If Not Item Is Nothing Then
                                Item.Error_Abort = True
                                Response.Item(Keys) = Item
                            End If
                        End If
                        Continue Do
                    ' FuncIDs 3 and 132 are not waited on: a successful Transmit marks the item
                    ' Complete at once and the worker moves on.
                    Case 3, 132
                        If gDebugLog Then Util.LogDebug(" STARTING API COMMAND: " & Item.FuncID.ToString, Nothing, "")
                        Response.Item(Keys) = Item
                        If Not Transmit(Item.Outgoing, Item.OutgoingLen) Then
                            If Item.Node_Affected > 0 Then
                                Util.LogError(": Error, Z-Wave API Command Transmit failure - a Z-Wave command failed to be sent for node " & Item.Node_Affected.ToString & ".", Nothing, "")
                            Else
                                Util.LogError(": Error, Z-Wave API Command Transmit failure - a Z-Wave command failed to be sent.", Nothing, "")
                            End If
                            Item.Error_Abort = True
                            Response.Item(Keys) = Item
                            Continue Do
                        Else
                            Item.Started = True
                            Item.Complete = True
                            Response.Item(Keys) = Item
                        End If
                        Continue Do
                    ' Default path: transmit, block in WaitForFinish, and mark the item aborted if
                    ' that returns False.
                    Case Else


                        If gDebugLog Then Util.LogDebug(" STARTING API COMMAND: " & Item.FuncID.ToString, Nothing, "")
                        Response.Item(Keys) = Item
                        If Not Transmit(Item.Outgoing, Item.OutgoingLen) Then
                            If Item.Node_Affected > 0 Then
                                Util.LogError(": Error, Z-Wave API Command Transmit failure - a Z-Wave command failed to be sent for node " & Item.Node_Affected.ToString & ".", Nothing, "")
                            Else
                                Util.LogError(": Error, Z-Wave API Command Transmit failure - a Z-Wave command failed to be sent.", Nothing, "")
                            End If
                            Item.Error_Abort = True
                            Response.Item(Keys) = Item
                            Continue Do
                        Else
                            Item.Started = True
                            Response.Item(Keys) = Item
                            ContinueWaiting = WaitForFinish(Keys, Keys.FuncID.ToString & "/" & Keys.SendID.ToString & " of ZWaveAPIThreadProc")

                            Item = Response.Item(Keys)
                            If Not ContinueWaiting Then
                                If Not Item Is Nothing Then
                                    Item.Error_Abort = True
                                    Response.Item(Keys) = Item
                                End If
                            End If
                        End If
                        Continue Do
                End Select

            Loop
        Catch tex As ThreadAbortException
            ' A ThreadAbortException is logged and the runtime rethrows it at the end of the
            ' Catch, ending the thread; it does not loop back like other exceptions.
            If gDebugLog Then Util.LogDebug(": ZWaveAPI Thread is aborted/aborting", Nothing, "")
        Catch ex As Exception
            ' An unexpected error ends only the command in hand; the thread goes on with the next.
            GoTo NextCommand
        End Try

    End Sub

#End Region

End Class

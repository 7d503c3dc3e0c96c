' Handles a Z-Wave wake-up notification for one node. It drops repeated or stale notifications,
' works through the commands queued on the node's parent device while the node is awake, and then
' sends the node the Wake Up No More Information frame. When the parent reports Multi Command
' support and more than one poll or raw byte send is waiting, those items are packed into
' size-bounded Multi Command frames before processing. Queue items go one at a time to
' WakeUpNotification_Proc: a failure stops the run and may re-queue the item, and a FULL_SYNC item
' ends the run without the closing frame. The parent device record is saved through DoDBConfigItem
' at the end.
Imports HomeSeerAPI
Imports System.Threading
Imports Zensys.ZWave
Imports ZWaveUtils.ZWaveLib
Imports Zensys.ZWave.CommandClasses
Imports ZWPolicyGlobalEnums.ZW_PolicyGlobalConst
Imports ZWSecureEnums.ZW_SecureEnums
Imports ZWDeviceDBEnums.ZW_DeviceDB_Enums
Imports ZW_ControllerConst
Imports ZWaveUtils
Imports ZW_ConstantsEnums.EZWaveFunctions
Imports ZWaveUtils.ZWaveEventHandler


Partial Class ZWaveAPI


#Region "Wakeup"

    ''' <summary>
    ''' WO.zd is the device that woke up. WO.DateTime, when it is later than Date.MinValue, is
    ''' compared with the current time to reject old notifications.
    ''' </summary>
    Friend Sub WakeUpNotification(ByVal WO As ZW_ConstantsEnums.WakeUp_Object)
        Dim b As Byte()
        Dim Failed As Boolean = False
        Dim do_log_polls As Boolean = True


        'if there are no devices or controllers, don't bother
        If DM.Device_Count < 1 Then Exit Sub

        If WO.zd Is Nothing Then
            'ZWaveNode is nothing
            Exit Sub
        End If

        If WO.zd.ZWData Is Nothing Then
            'missing zdata (surprised a zd != zdata)
            Exit Sub
        End If


        If ZWave_Utils.InvalidNode(CInt(WO.zd.Node_ID)) Then
            Exit Sub
        End If

        ' WUN_Time holds the last accepted notification time for each node ID and filters out
        ' duplicates. A notification at t=0 is accepted, one at t=1.5 s exits here, and one at
        ' t=2.5 s is accepted and restamps the node.
        If WUN_Time(CInt(WO.zd.Node_ID)) = Date.MinValue Then
            WUN_Time(CInt(WO.zd.Node_ID)) = Date.Now
        Else
            If Date.Now.Subtract(WUN_Time(CInt(WO.zd.Node_ID))).TotalMilliseconds < 2000 Then Exit Sub
        End If

        ' The node is restamped on every accepted notification, including the first, so the 2000
        ' ms window always counts from the latest notification that got through.
        WUN_Time(CInt(WO.zd.Node_ID)) = Date.Now

        If Not MyNetwork() Is Nothing Then
            ' Poll logging follows the network's gLogZWPollErrors setting; with no network object
            ' it stays on.
            do_log_polls = MyNetwork.gLogZWPollErrors
        End If
        Dim s As String = "Wake-Up Notification Processing for Node " & WO.zd.Node_ID.ToString
        If Not WO.zd Is Nothing Then s &= " (" & Util.DeviceName(WO.zd) & ")"

        ' A notification whose timestamp is more than 2000 ms old is abandoned with a warning.
        ' Past 10000 ms the age is shown in seconds, so 12500 ms reads as 12.5 seconds, while 5000
        ' ms reads as 5000 ms. A Date.MinValue timestamp skips this check.
        If Date.Compare(WO.DateTime, Date.MinValue) > 0 Then
            Dim itotalms As Double = Date.Now.Subtract(WO.DateTime).TotalMilliseconds
            If itotalms > 2000 Then
                s &= " ISSUE: Too soon. Last wake-up was "
                If itotalms > 10000 Then
                    s &= (itotalms / 1000).ToString("###0.0") & " seconds ago - EXITING."
                Else
                    s &= itotalms.ToString("###0") & " ms ago - EXITING."
                End If
                If do_log_polls Then
                    Util.LogWarning(s)
                End If
                Exit Sub
            End If
        End If

        If do_log_polls Then
            Util.LogInfo(": " & s)

        End If
        Try

            ' Missing command class data only triggers a node info request here; processing
            ' continues with whatever class data the device has.
            If WO.zd.ZWRoot.Classes_Present = False Then
                Util.LogInfo(": Device " & Util.DeviceName(WO.zd) & " (" & WO.zd.Node_ID.ToString & ") is missing Z-Wave Command Class information, Wake-Up Notification is attempting to retrieve it.")
                App.DS_Get_Protocol_NodeInfo(WO.zd.Node_ID)
            End If


            Dim wulq_itm As clsWakeUp_Queue_Item = Nothing
            ' The wake-up command queue WakeUp_CQ is read from the parent device's ZWRoot. WO.zd
            ' itself is used only for the class check, logging and the final No More Information
            ' frame.
            Dim zpar As clsZWaveDevice = WO.zd.GetParent()
            Dim zd As clsZWaveDevice = Nothing
            Dim BridgeOn As Boolean = False
            Dim s_orig As String = ""
            Dim UseBridge As Boolean = False
            Dim NoMoreInfoOverlap As Boolean = False
            Dim iWakeUpQueue_Msgs As Integer = 0
            Dim FullSync As Boolean = False

            ' WakeupPolls and OtherItems are reused by the three passes below and are reset before
            ' each one.
            Dim WakeupPolls As New List(Of Integer)
            Dim OtherItems As New List(Of clsWakeUp_Queue_Item)

            wulq_itm = Nothing

            Try

                If Not (zpar Is Nothing) Then
                    If Not (zpar.ZWData Is Nothing) Then
                        If zpar.ZWRoot.CheckClass(COMMAND_CLASS_MULTI_CMD) Then

                            ' Counting works on a ToArray snapshot, so the queue is left intact.
                            ' Only POLL_NODE and GENERIC_SEND_BYTES items count toward batching.
                            If zpar.ZWRoot.WakeUp_CQ.Count > 0 Then

                                Dim _a As Array = zpar.ZWRoot.WakeUp_CQ.ToArray
                                For i = 0 To _a.Length - 1
                                    wulq_itm = _a(i)

                                    Select Case wulq_itm.item_type
                                        Case ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.POLL_NODE, ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.GENERIC_SEND_BYTES
                                            iWakeUpQueue_Msgs += 1
                                    End Select
                                Next


                            End If
                        End If
                    End If
                End If

                ' Batching needs two or more sendable items. The count stays zero unless the
                ' parent reports COMMAND_CLASS_MULTI_CMD, so nodes without Multi Command never
                ' enter this block.
                If iWakeUpQueue_Msgs > 1 Then
                    WakeupPolls = New List(Of Integer)
                    Dim SendBytes As New List(Of Byte())
                    OtherItems = New List(Of clsWakeUp_Queue_Item)
                    If Not (zpar Is Nothing) Then
                        If Not (zpar.ZWData Is Nothing) Then
                            If zpar.ZWRoot.CheckClass(COMMAND_CLASS_MULTI_CMD) Then

                                If zpar.ZWRoot.WakeUp_CQ.Count > 0 Then
                                    ' Drains the whole queue. Polls are deduplicated by device
                                    ' reference, raw byte sends are kept for packing, and every
                                    ' other item type is set aside.
                                    Do
                                        wulq_itm = zpar.ZWRoot.WakeUp_CQ.Dequeue
                                        If Not wulq_itm Is Nothing Then
                                            Select Case wulq_itm.item_type
                                                Case ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.POLL_NODE
                                                    If Not WakeupPolls.Contains(wulq_itm.poll_ref) Then
                                                        If gDebugLog Then
                                                            Util.LogDebug("Adding device " & Util.DeviceName(wulq_itm.poll_ref) & " to the list of poll devices for node " & zpar.Node_ID.ToString)
                                                        End If
                                                        WakeupPolls.Add(wulq_itm.poll_ref)
                                                    End If
                                                Case ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.GENERIC_SEND_BYTES
                                                    SendBytes.Add(wulq_itm.send_bytes)
                                                Case Else
                                                    'not a poll-node poll or byte send we should dequeue other items and process them outside of the wakeup queue
                                                    OtherItems.Add(wulq_itm)
                                            End Select 'what type of item is it?
                                        End If

                                    Loop Until zpar.ZWRoot.WakeUp_CQ.Count < 1

                                    ' The queue is replaced and the set-aside items are put back
                                    ' in their original order, so they sit ahead of the Multi
                                    ' Command frames enqueued below.
                                    zpar.ZWRoot.WakeUp_CQ = New Queue

                                    If Not OtherItems Is Nothing Then
                                        If OtherItems.Count > 0 Then
                                            For Each wulq_itm In OtherItems
                                                zpar.ZWRoot.WakeUp_CQ.Enqueue(wulq_itm)
                                            Next
                                            OtherItems.Clear()
                                        End If
                                    End If


                                End If
                            End If
                        End If
                    End If


                    ' Poll and send bytes 
                    Dim genbytes As New clsWakeUp_Queue_Item
                    ' genbytes is the frame being filled. al holds its encapsulated commands as
                    ' length-prefixed entries, il sums the command lengths without those prefix
                    ' bytes, and ib counts the commands. The same accumulator carries over from
                    ' raw sends to polls, so polls first fill the last partly used frame.
                    genbytes.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.GENERIC_SEND_BYTES
                    Dim al As New List(Of Byte)
                    Dim il As Integer = 0
                    Dim ib As Byte = 0


                    If Not SendBytes Is Nothing Then
                        If SendBytes.Count > 0 Then
                            For Each b In SendBytes
                                If b Is Nothing Then Continue For
                                If b.Length < 1 Then Continue For
                                ' A command that would push the summed length past 42 closes the
                                ' current frame first. Example: lengths 20, 15 and 10 give il 20,
                                ' then 35; adding 10 would make 45, so a two-command frame is
                                ' enqueued and the 10 starts a new one. A single command longer
                                ' than 42 still gets a frame of its own, because ib is zero when
                                ' it arrives.
                                If il + b.Length > 42 Then
                                    If ib > 0 Then
                                        ' ReDim takes an upper bound, so this allocates al.Count +
                                        ' 3 bytes: the class, command 1, the command count, then
                                        ' the entries. In the two-command example al holds
                                        ' 1+20+1+15 = 37 bytes, so the frame is 40 bytes.
                                        ReDim genbytes.send_bytes(al.Count + 2 + 1 - 1)
                                        genbytes.send_bytes(0) = COMMAND_CLASS_MULTI_CMD
                                        genbytes.send_bytes(1) = 1
                                        genbytes.send_bytes(2) = ib
                                        Array.Copy(al.ToArray, 0, genbytes.send_bytes, 3, al.Count)
                                        zpar.ZWRoot.WakeUp_CQ.Enqueue(genbytes)
                                    End If
                                    ib = 0
                                    il = 0
                                    al.Clear()
                                    genbytes = New clsWakeUp_Queue_Item
                                    genbytes.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.GENERIC_SEND_BYTES

                                End If
                                il += b.Length
                                ib += 1
                                ' Each encapsulated command is prefixed with its length as one
                                ' byte. Convert.ToByte throws for lengths above 255, and the
                                ' surrounding Catch logs the error.
                                al.Add(Convert.ToByte(b.Length))
                                For Each by In b
                                    al.Add(by)
                                Next
                            Next
                        End If
                    End If

                    ' ==============================================================================================================
                    If Not WakeupPolls Is Nothing Then
                        If WakeupPolls.Count > 0 Then
                            Dim dvRef_checked As New Hashtable
                            Dim zdd As clsZWaveDevice = Nothing
                            Dim rbytes2 As Byte() = Nothing
                            ' Each poll device is turned into a frame by App.GetAllLevels_GetFrame
                            ' and packed like the raw sends. A poll is skipped while polling is
                            ' suspended, for references below 1, for repeats, for failed lookups
                            ' and for empty frames; skipped polls have already been dequeued and
                            ' are not re-queued.
                            For Each i In WakeupPolls
                                If Not gZWave Is Nothing Then
                                    If gZWave.PollingSuspended Then
                                        Continue For
                                    End If
                                End If
                                If i < 1 Then Continue For
                                If dvRef_checked.ContainsKey(i) Then Continue For

                                dvRef_checked.Add(i, i)
                                zdd = Nothing
                                Try
                                    ' A lookup that throws is treated the same as a device that is
                                    ' not found.
                                    zdd = DM.Device_Get(i)
                                Catch ex As Exception
                                    zdd = Nothing
                                End Try
                                If zdd Is Nothing Then Continue For
                                rbytes2 = Nothing
                                rbytes2 = App.GetAllLevels_GetFrame(zdd)
                                If rbytes2 Is Nothing Then Continue For
                                If rbytes2.Length < 1 Then Continue For
                                If gDebugLog Then Util.LogDebug("Frame for " & Util.DeviceName(zdd) & " is " & Debug_Frame(rbytes2))

                                ' Uses the same 42-byte limit and flush as the raw sends, sharing
                                ' il, ib and al with them.
                                If il + rbytes2.Length > 42 Then
                                    If ib > 0 Then
                                        ReDim genbytes.send_bytes(al.Count + 2 + 1 - 1)
                                        genbytes.send_bytes(0) = COMMAND_CLASS_MULTI_CMD
                                        genbytes.send_bytes(1) = 1
                                        genbytes.send_bytes(2) = ib
                                        Array.Copy(al.ToArray, 0, genbytes.send_bytes, 3, al.Count)
                                        zpar.ZWRoot.WakeUp_CQ.Enqueue(genbytes)
                                    End If
                                    ib = 0
                                    il = 0
                                    al.Clear()
                                    genbytes = New clsWakeUp_Queue_Item
                                    genbytes.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.GENERIC_SEND_BYTES
                                End If
                                il += rbytes2.Length
                                ib += 1
                                al.Add(Convert.ToByte(rbytes2.Length))
                                For Each by In rbytes2
                                    al.Add(by)
                                Next
                            Next

                        End If
                    End If
                    ' ==============================================================================================================

                    If ib > 0 Then
                        ' Flushes the last partly filled frame; ib above zero means at least one
                        ' command was added since the last flush.
                        If Not al Is Nothing Then
                            If al.Count > 0 Then
                                ReDim genbytes.send_bytes(al.Count + 2 + 1 - 1)
                                genbytes.send_bytes(0) = COMMAND_CLASS_MULTI_CMD
                                genbytes.send_bytes(1) = 1
                                genbytes.send_bytes(2) = ib
                                Array.Copy(al.ToArray, 0, genbytes.send_bytes, 3, al.Count)
                                zpar.ZWRoot.WakeUp_CQ.Enqueue(genbytes)
                            End If
                        End If
                    End If

                End If

                ' Runs whether or not batching happened. POLL_NODE items are drained and
                ' deduplicated, everything else goes back in order, and the polls are appended
                ' afterwards, so they are processed after all other items. After batching no
                ' POLL_NODE items remain, so this pass only keeps the existing order.
                WakeupPolls = New List(Of Integer)
                OtherItems = New List(Of clsWakeUp_Queue_Item)
                If Not (zpar Is Nothing) Then
                    If Not (zpar.ZWData Is Nothing) Then
                        If zpar.ZWRoot.WakeUp_CQ.Count > 0 Then
                            Do
                                wulq_itm = zpar.ZWRoot.WakeUp_CQ.Dequeue
                                If Not wulq_itm Is Nothing Then
                                    Select Case wulq_itm.item_type
                                        Case ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.POLL_NODE
                                            If Not WakeupPolls.Contains(wulq_itm.poll_ref) Then _
                                                WakeupPolls.Add(wulq_itm.poll_ref)
                                        Case Else
                                            'not a poll-node poll we should dequeue other items and process them outside of the wakeup queue
                                            OtherItems.Add(wulq_itm)
                                    End Select 'what type of item is it?
                                End If
                            Loop Until zpar.ZWRoot.WakeUp_CQ.Count < 1

                            zpar.ZWRoot.WakeUp_CQ = New Queue

                            If Not OtherItems Is Nothing Then
                                If OtherItems.Count > 0 Then
                                    For Each wulq_itm In OtherItems
                                        zpar.ZWRoot.WakeUp_CQ.Enqueue(wulq_itm)
                                    Next
                                    OtherItems.Clear()
                                End If
                            End If


                        End If
                    End If
                End If

                If Not (zpar Is Nothing) Then
                    If Not (zpar.ZWData Is Nothing) Then
                        If zpar.ZWRoot.WakeUp_CQ Is Nothing Then zpar.ZWRoot.WakeUp_CQ = New Queue
                        If Not WakeupPolls Is Nothing Then
                            If WakeupPolls.Count > 0 Then
                                ' Each kept poll reference goes back as a fresh POLL_NODE item,
                                ' one per device.
                                For Each i In WakeupPolls
                                    wulq_itm = New clsWakeUp_Queue_Item
                                    wulq_itm.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.POLL_NODE
                                    wulq_itm.poll_ref = i
                                    zpar.ZWRoot.WakeUp_CQ.Enqueue(wulq_itm)
                                Next
                            End If
                        End If
                    End If
                End If

                ' From here WakeupPolls records the poll references already run during this
                ' wake-up, so a reference met twice is polled only once.
                WakeupPolls = New List(Of Integer)
                Do
                    ' zd is cleared on each pass and set only when an item was actually dequeued.
                    ' After a Continue Do, wulq_itm still holds the previous item, so the zd check
                    ' is what ends the loop once the queue is empty.
                    zd = Nothing
                    If Not (zpar Is Nothing) Then
                        If Not (zpar.ZWData Is Nothing) Then
                            If Not zpar.ZWRoot.WakeUp_CQ Is Nothing Then
                                If zpar.ZWRoot.WakeUp_CQ.Count > 0 Then
                                    wulq_itm = zpar.ZWRoot.WakeUp_CQ.Dequeue
                                    If Not wulq_itm Is Nothing Then
                                        zd = zpar
                                    End If
                                End If
                            End If
                        End If
                    End If


                    If wulq_itm Is Nothing Then
                        Exit Do
                    End If

                    If zd Is Nothing Then
                        Exit Do
                    End If

                    ' A poll skipped because polling is suspended or because it already ran has
                    ' been dequeued and is dropped, not re-queued.
                    If wulq_itm.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.POLL_NODE Then
                        If Not gZWave Is Nothing Then
                            If gZWave.PollingSuspended Then
                                Continue Do
                            End If
                        End If
                        If WakeupPolls Is Nothing Then WakeupPolls = New List(Of Integer)
                        If WakeupPolls.Contains(wulq_itm.poll_ref) Then
                            Continue Do  'can't re-enter this function!!
                        End If
                        WakeupPolls.Add(wulq_itm.poll_ref)
                    End If

                    ' A False result from WakeUpNotification_Proc stops processing the rest of the
                    ' queue for this wake-up. The failed item goes back to the end of the queue
                    ' only while the queue holds five or fewer items, and the device is saved
                    ' either way.
                    If WakeUpNotification_Proc(wulq_itm, zd, do_log_polls) = False Then
                        If Not zd Is Nothing AndAlso Not wulq_itm Is Nothing Then
                            ' If anything in this block throws, the empty Catch swallows it and
                            ' Exit Do is skipped, so the loop goes on to the next item.
                            Try
                                If zd.ZWRoot.WakeUp_CQ.Count > 5 Then
                                    Util.LogWarning("Not all queued commands could be sent to " & Util.DeviceName(zd) & " and there are already " & zd.ZWRoot.WakeUp_CQ.Count.ToString & " commands in the queue. Failed commands will NOT be re-queued for processing later.")
                                Else
                                    If do_log_polls Then
                                        Util.LogWarning("Queued command " & Util.Wakeup_Command_Name(wulq_itm) & " failed for " & Util.DeviceName(zd) & " and is being re-queued for the next wake-up interval.")
                                    End If
                                    zd.ZWRoot.WakeUp_CQ.Enqueue(wulq_itm)
                                End If
                                DoDBConfigItem(Util.DBDoWhat.SaveZWDevice, zd, zd.dvRef)

                                Exit Do
                            Catch ex As Exception

                            End Try
                        End If
                    End If

                    If wulq_itm Is Nothing Then Continue Do
                    ' A FULL_SYNC item ends the run after it has been handled and sets FullSync,
                    ' which suppresses the No More Information frame below. Anything still queued
                    ' stays in WakeUp_CQ.
                    If wulq_itm.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.FULL_SYNC Then
                        FullSync = True
                        Exit Do
                    End If
                    ' Cleared so that a finished item is not mistaken for a newly dequeued one.
                    wulq_itm = Nothing

                Loop

            Catch ex As ThreadAbortException
            Catch ex As Exception
                ' A ThreadAbortException is swallowed silently. Other errors are logged, and
                ' execution still falls through to the closing frame below.
                Util.LogError(": zwave1_WakeUpNotification error (Processing Queue Item for " & Util.DeviceName(zd) & "), " & ex.Message & ", " & ex.Source)
            End Try

            If Not FullSync Then
                Dim Sent As Boolean = True
                Dim rbytes As Byte() = Nothing

                ' The closing frame goes to WO.zd's own node. It is not sent for devices that
                ' IsAeonMinimote reports, nor when a FULL_SYNC item ended the loop.
                If Not clsZwave.IsAeonMinimote(WO.zd) Then

                    b = FrameGenerator.Zw_WakeUpNoMoreInformationFrame()
                    ' Sent under COMMAND_CLASS_WAKE_UP with route-ack transmit options and
                    ' Undefined secure and CRC16 transport settings; a failed send produces no log
                    ' line here.
                    Sent = MASTER_Send_Data(WO.zd.Node_ID, WO.zd.ZWData.CommandClass_Instance, b, False, COMMAND_CLASS_WAKE_UP, Nothing, rbytes, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, True)
                    If Sent Then
                        ' Logged when either poll logging or the debug log is on.
                        If do_log_polls Or gDebugLog Then Util.LogInfo(": Z-Wave Wake-Up 'No More Info' Notification sent to Node " & WO.zd.Node_ID.ToString & "(" & Util.DeviceName(WO.zd) & ").")
                    End If

                End If
            End If

            ' Saves the parent device after the queue work and the closing frame, including runs
            ' in which nothing was sent.
            If Not zpar Is Nothing Then DoDBConfigItem(Util.DBDoWhat.SaveZWDevice, zpar, zpar.dvRef)
        Catch ex As ThreadAbortException
        Catch ex As Exception
            ' Errors from the class check, the closing frame or the save are logged with the End
            ' Transmission tag; a thread abort is swallowed.
            Util.LogError(": zwave1_WakeUpNotification error(End Transmission), " & ex.Message & ", " & ex.Source)
        End Try

    End Sub

#End Region

End Class

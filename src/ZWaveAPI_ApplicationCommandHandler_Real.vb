' Routes each incoming Z-Wave application frame to a handler chosen by its command class and
' command byte, and offers a blocking node-level request that goes through the command queues.
' ApplicationCommandHandler_Real drops frames during network optimisation, copies the payload into
' a ReportData, suppresses near-duplicate reports through the shared rd* fields, and stamps the
' sender's last-communication time. It then dispatches to App, gZWave, thread-pool workers or the
' secure processor; cases that exit early skip the final step that may add the report to the
' report queue. Request_Node_Level enqueues a zwque_entry and polls its completed flag for up to
' ten seconds, then maps returned_level to a poll result.
Imports Scheduler
Imports System.Collections.Concurrent
Imports System.Threading

Partial Friend Class ZWaveAPI

    ''' <summary>
    ''' Frame layout as read here: frame(4) is the source node, frame(5) the payload length,
    ''' frame(6) the command class and frame(7) the command within that class. Further parameters
    ''' start at frame(8).
    ''' </summary>
    Private Sub ApplicationCommandHandler_Real(ByVal frame() As Byte, ByVal ReceiveFlags As ReceiveFlags)

        ' Network object used further down to record the sender's last-communication time; it may
        ' be Nothing, so that use is guarded.
        Dim MyNet As clsZWNetwork_V3dot0 = MyNetwork()

        ' While the controller page is running either network-optimise manage mode, every incoming
        ' application frame is discarded before any parsing or queuing.
        If MyHSPI IsNot Nothing AndAlso MyHSPI.ControllerPage IsNot Nothing Then
            If MyHSPI.ControllerPage.MyManageModeInProgress _
                And (MyHSPI.ControllerPage.MyManageMode = ZW_ControllerConst.enumMM.cc_Optimize_Network _
                Or MyHSPI.ControllerPage.MyManageMode = ZW_ControllerConst.enumMM.cc_Optimize_Network_Full) Then
                Exit Sub
            End If
        End If

        Dim DataArray() As Byte
        Dim data_len As Integer
        Dim i As Integer
        Dim this_Node As Byte = frame(4)
        Dim frame_Class As Zensys.ZWave.CommandClasses.Types
        Dim NewRDR As ReportData
        Try

            frame_Class = frame(6)
            ' ReportData is created before the length check, so the Security case and the final
            ' report-queue step can still use it when data_len is zero. Its node, function and
            ' buffer are then left unset.
            NewRDR = New ReportData(ReceiveFlags)

            Try

                If MyHSPI IsNot Nothing AndAlso MyHSPI.FirmwareUpdateInProgress AndAlso
                Not frame_Class = Zensys.ZWave.CommandClasses.Types.FIRMWARE_UPDATE_MD_V3 AndAlso
                Not frame_Class = Zensys.ZWave.CommandClasses.Types.FIRMWARE_UPDATE_MD_V2 AndAlso frame_Class = Zensys.ZWave.CommandClasses.Types.FIRMWARE_UPDATE_MD Then
                    Exit Sub
                End If

                ' data_len comes from the frame itself, not from frame.Length. A value larger than
                ' the bytes actually present makes the copy loop below throw, and the outer Catch
                ' logs both lengths.
                data_len = frame(5)

                If data_len > 0 Then

                    NewRDR.ReportNode = this_Node
                    NewRDR.ReportFunction = frame(6)
                    ' ReDim takes an upper bound, so the buffer has data_len + 1 elements. For
                    ' data_len = 3, frame(6) to frame(8) are copied into indexes 0 to 2 and index
                    ' 3 stays zero.
                    ReDim NewRDR.ReportBuffer(data_len)

                    For i = 0 To data_len - 1
                        NewRDR.ReportBuffer(i) = frame(6 + i)
                    Next

                    Try
                        NewRDR.InterfaceNode = Me.CTRL_Node
                        ' Duplicate filter. A report whose node, class and buffer length match the
                        ' previous one, but which arrived through a different interface node, is
                        ' treated as the same report received twice and dropped.
                        If NewRDR.ReportNode = rdReportNode And NewRDR.ReportFunction = rdReportFunction And NewRDR.ReportBuffer.Length = rdReportBuffLen Then
                            If Not NewRDR.InterfaceNode = rdInterfaceNode Then
                                ' we're getting two reports in nearly the same instant...
                                ' Kill one of them.
                                rdReportNode = 0
                                ' Clearing rdReportNode means the next frame cannot match this
                                ' signature, so only one extra copy is suppressed. The rd* fields
                                ' are not overwritten on this path.
                                Exit Sub
                            End If
                        End If
                        ' These rd* fields are shared state that survives between calls. They hold
                        ' the signature of the last accepted report for the comparison above.
                        rdInterfaceNode = NewRDR.InterfaceNode
                        rdReportNode = NewRDR.ReportNode
                        rdReportFunction = NewRDR.ReportFunction
                        rdReportBuffLen = NewRDR.ReportBuffer.Length
                    Catch Exception As Exception

                    End Try
                End If

            Catch Exception As Exception
                LogError("In ApplicationCommandHandler preparing buffer: data_len: " & data_len.ToString & " Frame len: " & frame.Length.ToString & Exception.Message)
            End Try

            Try
                ' The node is validated before it is used as an index. A failure here is swallowed
                ' so that the frame is still dispatched.
                If ZWave_Utils.ValidNode(this_Node) Then If MyNet IsNot Nothing Then MyNet.LastComm(this_Node) = Date.Now
            Catch Exception As Exception
            End Try

            ' The upper bound frame.Length - 7 gives frame.Length - 6 elements, which matches the
            ' copy length. For a 10-byte frame, DataArray holds frame(6) to frame(9): the class
            ' byte, the command byte and two parameters.
            ReDim DataArray(frame.Length - 7)
            Try
                System.Array.Copy(frame, 6, DataArray, 0, frame.Length - 6)
            Catch Exception As Exception
            End Try


            If gDebugLog Then
                Try
                    LogDebug(": ApplicationCommandHandler from node " & this_Node.ToString & " HANDLING: " & frame_Class.ToString & ", Payload=" & Debug_Frame(DataArray))
                Catch Exception As Exception
                    LogDebug(": ApplicationCommandHandler from node " & this_Node.ToString & " HANDLING: " & frame_Class.ToString & " (no PL)")
                End Try
            End If

            If gDeviceDebug Then
                LogInfo("ApplicationCommandHandler from node " & this_Node.ToString & " HANDLING: " & frame_Class.ToString & " Frame(7)=" & frame(7).ToString, Nothing, "#008000")
            End If

            ' Only classes that CCUse marks as controlled or supported enter the per-class
            ' dispatch. Any other class goes straight to the report-queue step at the end.
            If CCUse.IsControlled(frame_Class) OrElse CCUse.IsSupported(frame_Class) Then

                Select Case frame_Class

                    ' None of these branches exits early, so every multi-channel association frame
                    ' also reaches the report-queue step below.
                    Case Zensys.ZWave.CommandClasses.Types.MULTI_CHANNEL_ASSOCIATION
                        If frame(7) = 4 Then ' Remove
                            App.MULTICHANNEL_ASSOCIATION_REMOVE(frame, this_Node)
                        ElseIf frame(7) = 5 Then ' Report
                            App.MULTI_CHANNEL_ASSOCIATION_REPORT(this_Node, ReceiveFlags)
                        ElseIf frame(7) = 2 Then ' Get
                            App.MULTI_CHANNEL_ASSOCIATION_GET_REPORT(this_Node, ReceiveFlags)
                        ElseIf frame(7) = 1 Then ' Set
                            App.MULTI_CHANNEL_ASSOCIATION_SET(frame, this_Node)
                        End If

                    Case Zensys.ZWave.CommandClasses.Types.ASSOCIATION ' 133
                        If frame(7) = 1 Then '1 Set
                            App.ASSOCIATION_SET(frame, this_Node)
                            'If the Set is for an Association Group other than Lifeline, complete association setup. If Lifeline, we'll get here again
                        ElseIf frame(7) = 2 Then '2 Report
                            App.ASSOCIATION_GET_REPORT(this_Node, ReceiveFlags)
                        ElseIf frame(7) = 4 Then '4 Remove
                            App.ASSOCIATION_REMOVE(frame, this_Node)
                            'handled in AssociationGet()
                        ElseIf frame(7) = 5 Then '5 Grouping Report
                            App.ASSOCIATION_GROUPINGS_REPORT(this_Node, ReceiveFlags)
                            'handled in AssociationGet()
                        ElseIf frame(7) = 11 Then '11
                            ' Unlike the other association commands, command 11 ends processing
                            ' here, so it never reaches the report queue.
                            App.ASSOCIATION_ASSOCIATION_SPECIFIC_GROUP_REPORT(this_Node, ReceiveFlags)
                            'handled in AssociationGet()
                            Exit Sub 'Do not process these, they are 4.13's and no longer used.
                        End If

                    Case Zensys.ZWave.CommandClasses.Types.Association_Grp_Info_V3

                        If frame(7) = 1 Then ' 3.20 Command=name report" --- Association Group Name Report
                            Dim GrpNum As Byte = frame(8)
                            App.ASSOCIATION_GRP_INFO_ASSOCIATION_GROUP_NAME_REPORT(GrpNum, this_Node, ReceiveFlags)
                            Exit Sub
                        ElseIf frame(7) = 3 Then ' 3.22 Info="Contains Association Group Information Report
                            ' Info receives four bytes starting at frame(6): the class byte, the
                            ' command byte and the two bytes that follow.
                            Dim Info(3) As Byte
                            Array.Copy(frame, 6, Info, 0, 4)
                            App.ASSOCIATION_GRP_INFO_ASSOCIATION_GROUP_INFO_REPORT(this_Node, Info, ReceiveFlags)
                            Exit Sub
                        ElseIf frame(7) = 5 Then '24 Command="Association Group Command List Information Report" ' 3.24
                            ' For the command list report, the group number is read from frame(9)
                            ' rather than frame(8).
                            Dim GrpNum = frame(9)
                            App.ASSOCIATION_GRP_INFO_ASSOCIATION_GROUP_COMMAND_LIST_REPORT(this_Node, GrpNum, ReceiveFlags)
                            Exit Sub
                        End If

                    Case Zensys.ZWave.CommandClasses.Types.ClimateControlSchedule

                        If frame(7) = 4 Then
                            App.CLIMATE_CONTROL_SCHEDULE_SCHEDULE_CHANGED_REPORT_ScheduleDisabled(this_Node, ReceiveFlags)
                            Exit Sub
                        ElseIf frame(7) = 7 Then
                            App.CLIMATE_CONTROL_SCHEDULE_SCHEDULE_OVERRIDE_REPORT(this_Node, ReceiveFlags)
                            Exit Sub
                        End If

                    Case Zensys.ZWave.CommandClasses.Types.Clock

                        If frame(7) = 5 Then ' CLOCK_REPORT
                            App.CLOCK_CLOCK_REPORT(this_Node, ReceiveFlags)
                            Exit Sub
                        End If

                    Case Zensys.ZWave.CommandClasses.Types.DeviceResetLocally

                        If frame(7) = 1 Then ' DEVICE_RESET_LOCALLY_NOTIFICATION
                            App.Handle_DEVICE_RESET_LOCALLY_DEVICE_RESET_LOCALLY_NOTIFICATION(this_Node)
                            Exit Sub
                        End If

                    Case Zensys.ZWave.CommandClasses.Types.FirmwareUpdateMD

                        If frame(7) = 5 Then ' FIRMWARE_UPDATE_MD_GET

                            LogDebug(ZW_ConstantsEnums.ZW_FIRMWARE_UPDATE_MD.FIRMWARE_UPDATE_MD_GET.ToString & " Received, calling REPORT for node " & this_Node.ToString)
                            ' The GET handler is given the payload only when DataArray has at
                            ' least five bytes (class, command and three more). Shorter frames are
                            ' logged and the frame is ignored.
                            If DataArray IsNot Nothing AndAlso DataArray.Length >= 5 Then
                                App.FIRMWARE_UPDATE_MD_FIRMWARE_UPDATE_MD_REPORT(this_Node, DataArray, ReceiveFlags)
                            Else
                                LogDebug("BAD PAYLOAD for FIRMWARE_UPDATE_MD_GET from node " & this_Node.ToString)
                            End If


                            Exit Sub
                        ElseIf frame(7) = 7 Then
                            ' Status, MD report and request report frames do not exit, so they
                            ' continue to the report-queue step after their handler returns.
                            App.FIRMWARE_UPDATE_MD_FIRMWARE_UPDATE_STATUS_REPORT(this_Node, DataArray)
                        ElseIf frame(7) = 2 Then
                            App.FIRMWARE_UPDATE_MD_FIRMWARE_UPDATE_MD_REPORT(this_Node, DataArray)
                        ElseIf frame(7) = 4 Then
                            App.FIRMWARE_UPDATE_MD_FIRMWARE_UPDATE_REQUEST_REPORT(this_Node, DataArray)
                        End If

                    Case Zensys.ZWave.CommandClasses.Types.Manufacturer_Specific_V2

                        Try
                            ' Only command 0 whose next byte is 26 is acted on, and it goes to the
                            ' dedicated handler on the following line. Every other command of this
                            ' class is ignored.
                            Select Case frame(7) '
                                Case 0 ''Application
                                    If frame(8) = 26 Then
                                        LogDebug("Cooper Application Frame: " & Debug_Frame(frame))
                                        ApplicationCommandHandler_Cooper(frame)
                                    End If

                            End Select
                        Catch Exception As Exception
                            LogError("Z-Wave Application Command Handler, Manufacturer Specific: " & Exception.Message)

                        End Try

                    Case Zensys.ZWave.CommandClasses.Types.Manufacturer_Specific
                        If frame(7) = 5 Then
                            ' Command 5 passes the whole raw frame, while command 4 passes only
                            ' the node and the receive flags.
                            App.Handle_MANUFACTURER_SPECIFIC_MANUFACTURER_SPECIFIC_REPORT(frame)
                        ElseIf frame(7) = 4 Then
                            App.MANUFACTURER_SPECIFIC_MANUFACTURER_SPECIFIC_REPORT(this_Node, ReceiveFlags)
                        End If

                    ' MultiChannel_V4 and Notification have empty cases, so they are not handled
                    ' here. They are still subject to the report-queue step after the Select.
                    Case (Zensys.ZWave.CommandClasses.Types.MultiChannel_V4)

                    Case (Zensys.ZWave.CommandClasses.Types.Notification)

                    Case (Zensys.ZWave.CommandClasses.Types.Powerlevel)
                        If frame(7) = 1 Then ' {"Return to NormalPowerLvl"},
                            ' Power levels above 9 are rejected without a reply.
                            If Not frame(8) <= 9 Then
                                Exit Sub
                            End If

                            ' frame(9) is the timeout in seconds, and one extra second is added. A
                            ' timeout of 5 sets the return-to-normal time to six seconds from now.
                            ZW_RFPowerLevelSet_ReturnNormal_Date = Now.AddSeconds(frame(9) + 1)
                            ' The level is applied and waited on synchronously. The restore to
                            ' normal power then runs on a thread-pool worker that receives this
                            ' instance, so this handler does not block for the timeout.
                            Dim response = FUNC_ID_ZW_RFPowerLevelSet(CType(frame(8), ZW_ConstantsEnums.ZW_POWERLEVEL_Level), True)
                            WaitForFinish(response, "FUNC_ID_ZW_RFPowerLevelSet")

                            ThreadPool.QueueUserWorkItem(AddressOf FUNC_ID_ZW_RFPowerLevelSet_ReturnNormal, Me)
                            Exit Sub

                        ElseIf frame(7) = 2 Then 'Command=Get :: CC:0073.02.02.11.003
                            If this_Node = CTRL_Node Then Exit Sub ' We sent it, seems to be echoed back to us by some devices like Aeon Labs SmartSwitch
                            FUNC_ID_ZW_RFPowerLevelGet_SendToNode(this_Node, ReceiveFlags)
                            Exit Sub
                        ElseIf frame(7) = 4 Then '{"Set Node",
                            'CC:0073.04.04.11.007.**.**.**.**
                            If frame.Length < 12 Then Exit Sub
                            ' The test frame count is 16 bits, most significant byte first.
                            ' frame(10)=0x01 and frame(11)=0x2C give 256 + 44 = 300. The length
                            ' check above guarantees that frame(11) exists.
                            Dim TestNodeCount As UInt16 = CUShort(frame(10)) << 8 ' 5 & 6
                            TestNodeCount += frame(11)
                            Dim vPara As New Class_NoObfuscation.clsSendTestNode
                            vPara.Count = TestNodeCount
                            vPara.NodeID = frame(8)
                            vPara.PowerLevel = frame(9)
                            ' Sending the test frames can take a long time, so it is handed to the
                            ' thread pool. The parameters travel in the clsSendTestNode object.
                            ThreadPool.QueueUserWorkItem(AddressOf SendTestFrame_For_Count, vPara)
                            Exit Sub
                        ElseIf frame(7) = 5 Then '{"Report",
                            App.POWERLEVEL_POWERLEVEL_TEST_NODE_REPORT_Send(this_Node, ReceiveFlags)
                        End If

                    Case Zensys.ZWave.CommandClasses.Types.SceneConfiguration
                        If frame(7) = 2 Then ' SCENE_ACTUATOR_CONF_GET)
                            gZWave.Handle_SceneConfiguration_Request(this_Node, ReceiveFlags)

                            Exit Sub
                        ElseIf frame(7) = 3 Then ' SCENE_ACTUATOR_CONF_Report
                            LogDebug("NodeChangeEvent being called from CLASS_SCENE_ACTUATOR_CONF:SCENE_ACTUATOR_REPORT of ApplicationCommandHandler")
                            ' The scene report is turned directly into a node change event that
                            ' carries the controller node and the copied payload, and it is kept
                            ' out of the report queue.
                            gZWave.NodeChangeEvent(this_Node, frame_Class, mvarCTRL_Node, 0, DataArray, ReceiveFlags)
                            Exit Sub

                        End If

                    Case (Zensys.ZWave.CommandClasses.Types.Security) 'SECURITY 152 0x98
                        Try

                            Dim apMsg() As Byte
                            ' apMsg receives frame.Length - 3 bytes, copying the frame from byte 3
                            ' onward. The source node sits at apMsg(1) and the class byte at
                            ' apMsg(3). Copy failures are ignored, which leaves zeros.
                            ReDim apMsg(frame.Length - 4)

                            Try
                                Array.Copy(frame, 3, apMsg, 0, apMsg.Length)
                            Catch Exception As Exception
                            End Try

                            Select Case CType(frame(7), ZW_ConstantsEnums.ZW_SECURITY)
                                Case Is = ZW_ConstantsEnums.ZW_SECURITY.SECURITY_COMMANDS_SUPPORTED_REPORT,
                                        ZW_ConstantsEnums.ZW_SECURITY.SECURITY_SCHEME_REPORT,
                                        ZW_ConstantsEnums.ZW_SECURITY.NETWORK_KEY_VERIFY,
                                        ZW_ConstantsEnums.ZW_SECURITY.SECURITY_SCHEME_INHERIT
                                    ' The report-type security commands go onto the report queue
                                    ' here, because the generic report-queue step at the end skips
                                    ' class 152.
                                    gZWave.ReportQAdd(NewRDR)
                            End Select

                            Select Case CType(frame(7), ZW_ConstantsEnums.ZW_SECURITY)
                                Case Is = ZW_ConstantsEnums.ZW_SECURITY.SECURITY_COMMANDS_SUPPORTED_GET,
                                        ZW_ConstantsEnums.ZW_SECURITY.SECURITY_COMMANDS_SUPPORTED_REPORT,
                                        ZW_ConstantsEnums.ZW_SECURITY.SECURITY_SCHEME_GET,
                                        ZW_ConstantsEnums.ZW_SECURITY.SECURITY_SCHEME_REPORT,
                                        ZW_ConstantsEnums.ZW_SECURITY.NETWORK_KEY_SET,
                                        ZW_ConstantsEnums.ZW_SECURITY.NETWORK_KEY_VERIFY,
                                        ZW_ConstantsEnums.ZW_SECURITY.SECURITY_SCHEME_INHERIT,
                                        ZW_ConstantsEnums.ZW_SECURITY.SECURITY_NONCE_GET,
                                        ZW_ConstantsEnums.ZW_SECURITY.SECURITY_NONCE_REPORT,
                                        ZW_ConstantsEnums.ZW_SECURITY.SECURITY_MESSAGE_ENCAPSULATION,
                                        ZW_ConstantsEnums.ZW_SECURITY.SECURITY_MESSAGE_ENCAPSULATION_NONCE_GET
                                    ' Every listed security command, including the reports queued
                                    ' just above, is also decoded on a thread-pool worker from the
                                    ' apMsg copy. The Security case does not exit, so execution
                                    ' continues to the final report-queue step.
                                    ThreadPool.QueueUserWorkItem(AddressOf ProcessIncomingSecure, apMsg)
                            End Select

                        Catch Exception As Exception
                            LogError("In ApplicationCommandHandler Security Class: " & Exception.Message)
                        End Try

                    Case Zensys.ZWave.CommandClasses.Types.Time
                        If frame(7) = 1 Then ' CMD_TIME_TIME_REPORT
                            App.TIME_TIME_REPORT(this_Node, ReceiveFlags)
                            Exit Sub
                        ElseIf frame(7) = 3 Then
                            App.TIME_DATE_REPORT(this_Node, ReceiveFlags)
                            Exit Sub
                        ElseIf frame(7) = 6 Then
                            App.TIME_TIME_OFFSET_REPORT(this_Node, ReceiveFlags)
                            Exit Sub
                        End If

                    Case Zensys.ZWave.CommandClasses.Types.TimeParameters
                        If frame(7) = 2 Then  ' CMD_TIME_PARAMETERS_REPORT
                            App.TIME_PARAMETERS_TIME_PARAMETERS_REPORT(this_Node)
                            Exit Sub
                        End If

                    Case Zensys.ZWave.CommandClasses.Types.Version
                        If frame(7) = 17 Then 'Report  '{"Report",
                            App.VERSION_VERSION_REPORT(this_Node, ReceiveFlags)
                            Exit Sub
                        ElseIf frame(7) = 19 Then 'Report  '{"Report",
                            ' frame(8) is the command class that the version report refers to, and
                            ' it is passed to the handler separately.
                            App.VERSION_VERSION_COMMAND_CLASS_REPORT(this_Node, frame(8), ReceiveFlags)
                            Exit Sub
                        End If

                    Case Zensys.ZWave.CommandClasses.Types.WakeUp
                        If frame(7) = 7 Then '  7 'Notification)
                            Try
                                LogDebug("CLASS_WAKE_UP:WAKE_UP_NOTIFICATION received from node " & this_Node.ToString & " in ApplicationCommandHandler")
                                If MyHSPI IsNot Nothing AndAlso MyHSPI.ControllerPage IsNot Nothing Then
                                    ' Wake-up notifications that arrive while the controller page
                                    ' is adding a node are dropped. Because this Exit Sub is
                                    ' inside the Try, WakeUpProcessing_Start is not called for
                                    ' them.
                                    If MyHSPI.ControllerPage.MyManageModeInProgress _
                                            And (MyHSPI.ControllerPage.MyManageMode = ZW_ControllerConst.enumMM.bb_Add_Node _
                                            Or MyHSPI.ControllerPage.MyManageMode = ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure) Then
                                        Exit Sub
                                    End If
                                End If
                                If gZWave.zwWakeUp_OK Then

                                    Dim dbgLog As Boolean = False

                                    Try
                                        ' If reading the poll-error logging setting throws,
                                        ' logging falls back to the info level so that the wake-up
                                        ' is still recorded.
                                        dbgLog = MyNetwork.gLogZWPollErrors
                                    Catch ex3 As Exception
                                        dbgLog = True
                                    End Try

                                    If dbgLog Then
                                        LogInfo(": Z-Wave Wake-Up Notification Received for Node " & this_Node.ToString)
                                    Else
                                        If gDebugLog Then LogDebug(": Z-Wave Wake-Up Notification Received for Node " & this_Node.ToString)
                                    End If
                                    WakeUpNotification_Queued(this_Node)
                                Else
                                    ' The startup window is measured from program start unless
                                    ' zwWakeUp_Start was already set. Nothing is the default for a
                                    ' Date, so this tests for an unset value.
                                    If gZWave.zwWakeUp_Start = Nothing Then
                                        gZWave.zwWakeUp_Start = gProgStartTime
                                    End If
                                    If Not gZWave.IsControllerInterface(this_Node) Then
                                        ' Last device wakeUP is in the buffer. Spit it out now
                                        If Date.Now.Subtract(gZWave.zwWakeUp_Start).TotalSeconds > 10 Then
                                            WakeUpNotification_Queued(this_Node)
                                            gZWave.zwWakeUp_OK = True
                                        Else
                                            LogInfo(": Buffered Wake-Up signal from node " & this_Node.ToString & " is being ignored.")
                                        End If
                                    End If
                                End If
                                ' Wake-up processing is started whichever branch ran above,
                                ' including when a buffered notification was ignored.
                                gZWave.WakeUpProcessing_Start()
                            Catch Exception As Exception
                                LogError("In ApplicationCommandHandler Wake-Up Class: " & Exception.Message)

                            End Try
                        End If

                    Case Zensys.ZWave.CommandClasses.Types.ZwavePlusInfo
                        If frame(7) = 1 Then
                            App.ZWAVEPLUS_INFO_REPORT(this_Node, ReceiveFlags)
                            Exit Sub
                        End If
                    Case Else
                        ' This only ensures that gFriendlyName is not Nothing. A class in the
                        ' controlled or supported lists with no case of its own gets no other
                        ' handling here.
                        If gFriendlyName Is Nothing Then gFriendlyName = ""
                End Select

            End If

            ' Classes flagged only as node-change-event classes fall through without queuing.
            ' Class 152 (Security) is excluded because its report commands were queued in the
            ' Security case.
            If CCUse.IsNodeChangeEvent(frame_Class) Or CCUse.IsReportQ(frame_Class) Then
                If CCUse.IsReportQ(frame_Class) Then
                    If Not frame_Class = 152 Then
                        gZWave.ReportQAdd(NewRDR)
                    End If
                End If
            ElseIf frame_Class = 80 Then   '0x50
                If gFriendlyName Is Nothing Then gFriendlyName = ""
                gZWave.ReportQAdd(NewRDR)
            End If

        Catch Exception As Exception
            LogError("In Z-Wave application command handler: " & Exception.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Returns a PollResultInfo instead of throwing. Nothing or invalid device input gives
    ''' Device_Not_Found, and a blocked node gives Device_Not_Ready. With DoNotWait the entry goes
    ''' to the poll queue and the call returns at once.
    ''' </summary>
    Friend Function Request_Node_Level(ByRef zd As clsZWaveDevice, Optional ByVal DoNotWait As Boolean = False, Optional ByVal WaitBeforeRequest As Boolean = False) As HomeSeerAPI.IPlugInAPI.PollResultInfo

        Dim Entry As New zwque_entry
        Request_Node_Level = Nothing
        Dim RQRet As New HomeSeerAPI.IPlugInAPI.PollResultInfo
        RQRet.Result = HomeSeerAPI.IPlugInAPI.enumPollResult.Poll_Not_Done
        Dim sw As New Stopwatch
        Dim to_Node As Byte
        Dim timeout_timer As Integer

        If zd Is Nothing Then
            LogWarning("A request to get a Z-Wave node level (1) did not complete because the device reference passed was nothing.")
            RQRet.Result = HomeSeerAPI.IPlugInAPI.enumPollResult.Device_Not_Found
            Return RQRet
        End If

        to_Node = zd.Node_ID

        If ZWave_Utils.InvalidNode(to_Node) Then
            LogWarning("A request to get a Z-Wave node level (2) did not complete because the node ID could not be determined for " & DeviceName(zd.dvRef))
            RQRet.Result = HomeSeerAPI.IPlugInAPI.enumPollResult.Device_Not_Found
            Return RQRet
        End If

        ' The HAIL check is made only for nodes with an existing local root whose manufacturer ID
        ' is 26. While gZWave.IgnoreHAIL reports true for the node, the poll is refused as not
        ' ready.
        If LocalRoot(to_Node) IsNot Nothing AndAlso LocalRoot(to_Node).Exists Then
            If zd.ZWRoot.Manufacturer_ID = 26 Then
                If gZWave.IgnoreHAIL(to_Node) Then
                    LogWarning("A request to get a Z-Wave node level did not complete because the device referenced is currently a part of an Alarm operation.")
                    RQRet.Result = HomeSeerAPI.IPlugInAPI.enumPollResult.Device_Not_Ready
                    Return RQRet
                End If
            End If
        End If

        ' Ten seconds is the most the waiting path will block. It includes the four-second
        ' ExecuteAfter delay when WaitBeforeRequest is set.
        timeout_timer = 10000

        Try
            If DoNotWait Then
                ' POLL_NODE is used for fire-and-forget polls and GET_NODE_LEVEL for blocking
                ' reads. The queue worker decides what each command does.
                Entry.command_type = ZW_ConstantsEnums.command_type_values.POLL_NODE
            Else
                Entry.command_type = ZW_ConstantsEnums.command_type_values.GET_NODE_LEVEL
            End If
            Entry.zd = zd
            Entry.NodeID = to_Node
            Try
                LogDebug("Thread zwQ: " & System.Threading.Thread.CurrentThread.Name & " (" & System.Threading.Thread.CurrentThread.ManagedThreadId.ToString & ") is adding the " & Entry.command_type.ToString & " command from Request_Node_Level for node " & Entry.NodeID.ToString & " to the zwCmdQ, which now has " & zwCmdQ.Count.ToString & " entries.")
            Catch Exception As Exception
            End Try
            If WaitBeforeRequest Then Entry.ExecuteAfter = Date.Now.AddMilliseconds(4000)
            If DoNotWait Then
                ' The poll queue path returns Job_Enqueued without waiting and without signalling
                ' ARE.
                zwPollDeviceQ.Enqueue(Entry)
                RQRet.Result = HomeSeerAPI.IPlugInAPI.enumPollResult.Job_Enqueued
                Return RQRet
            Else
                zwCmdQ.Enqueue(Entry)
            End If

            ' Signals the queue worker that a command is waiting. The loop below then checks the
            ' entry's completed flag every 10 ms.
            ARE.Set()

            sw.Start()

            Do
                If Entry.completed Then
                    Exit Do
                End If
                System.Threading.Thread.Sleep(10)
            Loop Until (sw.ElapsedMilliseconds >= timeout_timer)

            ' Reaching the limit counts as a timeout even if the entry finished on the last check.
            ' The job is reported as enqueued because it may still complete later.
            If Not sw.ElapsedMilliseconds < timeout_timer Then
                RQRet.Result = HomeSeerAPI.IPlugInAPI.enumPollResult.Job_Enqueued
                Return RQRet
            ElseIf Entry.returned_level = -2 Then
                RQRet.Result = HomeSeerAPI.IPlugInAPI.enumPollResult.Job_Enqueued
                RQRet.Value = Entry.returned_level
                Return RQRet

            ElseIf Entry.returned_level = -3 Then
                RQRet.Result = HomeSeerAPI.IPlugInAPI.enumPollResult.CC_Not_Supported
                RQRet.Value = Entry.returned_level
                Return RQRet
            ElseIf Entry.returned_level = -4 Then
                RQRet.Result = HomeSeerAPI.IPlugInAPI.enumPollResult.Device_Not_Ready
                RQRet.Value = Entry.returned_level
                Return RQRet

            Else

                RQRet.Result = HomeSeerAPI.IPlugInAPI.enumPollResult.Job_Succeeded
                RQRet.Value = Entry.returned_level

                Return RQRet
            End If

        Catch Exc As System.Threading.ThreadAbortException
        Catch Exc As Exception
            LogError("Z-Wave GetNodeLevel error " & Exc.Message)
            RQRet.Result = HomeSeerAPI.IPlugInAPI.enumPollResult.Device_Not_Ready
            Return RQRet
        End Try

        ' Reached only when a ThreadAbortException is swallowed, because every other path returns
        ' inside the Try.
        RQRet.Result = HomeSeerAPI.IPlugInAPI.enumPollResult.Poll_Not_Done

        Return RQRet


    End Function

End Class

' Brings a Z-Wave interface up and reads raw controller memory. Init_ZWaveAPI rebuilds the
' transmit and frame queues, resets state, then polls PortInitStatus every 10 ms until it is set
' or 10000 ms of waits pass, and returns an empty string on success or an error text. InitProc
' then queries the controller, binds it to a network record, returns ZW050x RF power to normal,
' reads the SUC node id, may try to make this controller the SIS, and restores associations. It
' then marks PortInitStatus "ok" and queues Check_Devices on the thread pool, setting InitProcDone
' on each of its exits. The memory readers bump MemID before each MEMORY_GET_BUFFER request, and
' the RR_ handlers look up the Response entry keyed by that same MemID, so a request and its reply
' must not overlap with another.
Imports System.Threading
Imports Zensys.Common
Imports HomeSeerAPI
Imports ZWaveLib
Imports Zensys.ZWave
Imports Zensys.ZWave.Enums
Imports Zensys.ZWave.Parsers

Partial Friend Class ZWaveAPI

#Region "Init Stuff"

#Region "Init"

    ''' <summary>
    ''' Returns "" once PortInitStatus becomes "ok". It returns "Shutting Down", a timeout text, or
    ''' whatever other text PortInitStatus was given when it fails. InitProcDone is set on every
    ''' failure return but left reset on success.
    ''' </summary>
    Friend Function Init_ZWaveAPI() As String
        Const MAX_TIME_LOOK_FOR_PORT As Integer = 10000
        Dim Cnt As Integer
        Dim s As String = ""
        ' New queues on each init drop anything pending from a previous session. FramesQ is the
        ' synchronized wrapper, so all shared access should go through it rather than through
        ' FramesQReal.
        TransmitQ = New System.Collections.Concurrent.ConcurrentQueue(Of transmitq_item)
        FramesQReal = New Queue()
        FramesQ = Queue.Synchronized(FramesQReal)
        initTime = DateTime.Now()
        ' Reset before anything can fail, so a waiter on InitProcDone blocks until this attempt
        ' reaches one of the Set calls below.
        InitProcDone.Reset()
        ShutDown_ZWaveAPI()
        If HSPI.mvarShutDown = True Then InitProcDone.[Set]() : Return "Shutting Down"
        inCGI = False
        ' Only these two USB models change SOFT_RESET_TIME. Every other model keeps the value it
        ' already had.
        If (gInterface.ZModel = ZW_ConstantsEnums.ZwaveInterfaceModel.COOPER_ASPIRE_USB) Or (gInterface.ZModel = ZW_ConstantsEnums.ZwaveInterfaceModel.SIGMA_UZB) Then SOFT_RESET_TIME = 10

        Reset()

        ' Builds the log line from the connection type. For example, a serial interface adds " on
        ' " and the trimmed COM port name. An unlisted type adds nothing.
        s = "Initializing Z-Wave interface "
        s &= gFriendlyName
        s &= " (" & gInterface.ZModelName & ")"
        Select Case gInterface.ZType
            Case ZW_ConstantsEnums.ZwaveInterfaceType.SERIAL
                s &= " on " & gCOMPort.Trim()
            Case ZW_ConstantsEnums.ZwaveInterfaceType.ETHERNET
                s &= " at " & gIPAddress & ", port " & gEthernetPort.ToString()
            Case ZW_ConstantsEnums.ZwaveInterfaceType.USB_HID
                s &= " on USB (HID)"
            Case ZW_ConstantsEnums.ZwaveInterfaceType.USB_FTDI_Cooper
                s &= " on USB"
        End Select
        Util.LogInfo(s, Nothing, "")
        ExitReceiveThread = False
        ' Cleared before the wait loop, which only ends early when something else writes a
        ' non-empty status into this field.
        PortInitStatus = ""
        RThreadCheck(True)
        Util.LogDebug("INIT: Do Loop", Nothing, "")
        ' Cnt adds 10 per pass and the timeout test is an exact match against 10000, so it trips
        ' after 1000 passes. The elapsed time can exceed 10 s if DoWait sleeps longer than asked.
        Do
            Util.DoWait(10)
            Cnt = Cnt + 10
            If Cnt = MAX_TIME_LOOK_FOR_PORT Then 'break out
                Exit Do
            End If
            If HSPI.mvarShutDown = True Then
                'On Shutdown, break out of here immediately
                Exit Do
            End If
        Loop Until PortInitStatus <> ""
        ' An empty status covers both the timeout and a shutdown that broke the loop first. Either
        ' way the caller receives the timeout text.
        If PortInitStatus = "" Then 'break out
            Util.LogError(": xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx", Nothing, "")
            Util.LogError(":        Timeout looking for Z-Wave interface.                          ", Nothing, "")
            Util.LogError(": xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx", Nothing, "")
            InitProcDone.[Set]()
            Return "Timeout looking for Z-Wave interface."
        ElseIf PortInitStatus <> "ok" Then 'break out
            Util.LogError(": xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx", Nothing, "")
            Util.LogError(":        " & PortInitStatus & "           ", Nothing, "")
            Util.LogError(": xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx", Nothing, "")
            InitProcDone.[Set]()
            Return PortInitStatus
        End If
        ' InitCOM is set only on this path, after the port reported "ok".
        InitCOM = True
        Return ""
    End Function

    ''' <summary>
    ''' Runs the controller start-up sequence after the port is open. Each early exit sets
    ''' InitProcDone so waiters are released. Only the GetControllerInfo failure rewrites
    ''' PortInitStatus; the other early exits leave it as it was.
    ''' </summary>
    Private Sub InitProc()
        Util.LogDebug("PROCEDURE: InitProc - START", Nothing, "")
        Dim CurNetwork As clsZWNetwork_V3dot0 = Nothing
        InitFull = False
        inCGI = False
        If HSPI.mvarShutDown = True Then InitProcDone.[Set]() : Exit Sub
        ZWaveAPIThread_Start_Check()
        Util.LogInfo("Getting node information from controller...", Nothing, "")
        Util.LogDebug("PROCEDURE: InitProc - GETCONTROLLERINFO (1)", Nothing, "")
        'Follow Steps in Pages 38 and 39 of Devkit 4.30
        If GetControllerInfo(True, True) = False Then
            ' A non-empty status other than "ok" is what Init_ZWaveAPI treats as a failure text.
            PortInitStatus = "GetControllerInfo failed"
            InitFull = False
            InitProcDone.[Set]()
            Exit Sub
        End If
        ' If the home id, Serial API version or controller node id is not yet known, this polls
        ' every 10 ms for up to 10 s. Init continues after the timeout even if they are still
        ' missing.
        If ValidHomeID() = False Or CTRL_SerialAPIVersion = 0 Or CTRL_Node = 0 Then
            Dim StartTime As Date = Date.Now
            Do
                Util.DoWait(10.0)
                If ValidHomeID() = True And CTRL_SerialAPIVersion > 0 And CTRL_Node > 0 Then Exit Do
            Loop While Date.Now.Subtract(StartTime).TotalSeconds < 10.0
        End If
        Util.LogInfo(": Z-Wave Serial API version: " + CTRL_SerialAPIVersion.ToString(), Nothing, "")
        Util.LogInfo(": Z-Wave interface node ID: " & CTRL_Node.ToString & ", Home ID: " & CTRL_HomeID, Nothing, "")
        If HSPI.mvarShutDown = True Then InitProcDone.[Set]() : Exit Sub
        'Find out what network
        If ValidHomeID() Then
            ' Finds the network for this home id. If none exists, one is added from the raw home
            ' id. If the add fails, InitProc stops here without setting InitFull.
            CurNetwork = MyNetwork()
            If CurNetwork Is Nothing Then
                If Not DM.Network_Add_New(CTRL_HomeIDRaw) Then
                    InitProcDone.[Set]()
                    Exit Sub
                Else
                    CurNetwork = MyNetwork()
                End If
            End If
        End If
        ''''ONLY assume our node is the main node for now
        Dim LocalNodes As clsZWaveRoot_3dot0() = Nothing
        ' LocalNodes is kept for the SIS attempt below, which only proceeds when this list is not
        ' Nothing.
        LocalNodes = LocalNodeList
        If LocalNodes IsNot Nothing AndAlso LocalNodes.Count > 0 Then
            Util.LogInfo(": Found " + LocalNodes.Count.ToString + " Z-Wave nodes in interface node ID " & CTRL_Node.ToString & " (" & gFriendlyName & ")", Nothing, "")
        Else
            Util.LogWarning("No Z-Wave nodes in interface node ID " & CTRL_Node.ToString & " (" & gFriendlyName & ") were found.", Nothing, "")
        End If
        ' Version checks overlap. Version 2 gets only the compatibility warning, version 1 gets
        ' the warning and the unsupported error, and version 0 gets only the cannot-communicate
        ' error.
        If (CTRL_SerialAPIVersion > 0) And (CTRL_SerialAPIVersion < 3) Then
            Util.LogWarning("======================================================================================================================================================================================================================", Nothing, "")
            Util.LogWarning("Your Z-Wave computer interface is not compatible with some of the latest Z-Wave devices and HomeSeer may not be able to adequately manage these devices. Please visit interface-vendor.example to upgrade to the latest interface.", Nothing, "")
            Util.LogWarning("======================================================================================================================================================================================================================", Nothing, "")
        End If
        If CTRL_SerialAPIVersion < 2 Then
            If CTRL_SerialAPIVersion = 0 Then
                Util.LogError("Could not communicate with interface " + mvarCTRL_Node.ToString() + " to get the version.", Nothing, "")
            Else
                Util.LogError("Serial API version is " + CTRL_SerialAPIVersion.ToString() + ", which is unsupported. Node ID " + CTRL_Node.ToString(), Nothing, "")
            End If
        End If
        If HSPI.mvarShutDown = True Then InitProcDone.[Set]() : Exit Sub
        '
        ' Determine the version of the API.
        '
        Dim FuncRet As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        If HSPI.mvarShutDown = True Then InitProcDone.[Set]() : Exit Sub
        Util.LogDebug("PROCEDURE: InitProc - FUNC_ID_ZW_GET_VERSION", Nothing, "")
        ' Requests the version and blocks until it completes. The returned key is used only for
        ' the wait.
        FuncRet = FUNC_ID_ZW_GET_VERSION(False)
        WaitForFinish(FuncRet, gFriendlyName & " InitProc", True, False)
        '
        ' Use Routing Acks if present
        '
        NormalTX = ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK
        If CTRL_ZDKVersion > 2.95F Then NormalTX = ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK
        '
        If ZWave_Utils.ValidNode(Me.mvarCTRL_Node) Then
            ' Root is created at most once per instance. It requires a valid controller node id
            ' and a network record, and RootSet records that it exists.
            If Not CurNetwork Is Nothing Then
                If Root Is Nothing Then
                    Root = New clsZWaveRoot_3dot0(Me.mvarCTRL_Node, CTRL_HomeIDRaw)
                    RootSet = True
                End If
            End If
        End If
        'Check if node is a ZW050x and, if its RF power level is not normal, return it to normal.
        Dim RFPowerKey As ZW_ConstantsEnums.ZW_Response_Frame_Keys = Nothing
        Dim SoiRespObj As Response_Frame_Object = Nothing
        Dim LowPowerSet As Boolean = False
        ' On ZW050x chips the current RF power level is read first. A non-zero level, or no usable
        ' reply, triggers a set back to normal power.
        If CTRL_ChipType = Zensys.ZWave.Enums.ChipTypes.ZW050x Then
            RFPowerKey = FUNC_ID_ZW_RFPowerLevelGet(True)
            WaitForFinish(RFPowerKey, "RFPowerLevelGet", True, False)
            SoiRespObj = Response(RFPowerKey)
            ' A reply counts only when it is complete and was not aborted. Anything else is
            ' treated as unknown and the level is set anyway.
            If ((SoiRespObj IsNot Nothing) AndAlso (SoiRespObj.Complete = True) AndAlso (SoiRespObj.Error_Abort = False)) Then
                'response values, 0=all normal;1=low or -14db;and 2=low or -20dB (the same), it is probably ok to set/change it anyway
                If SoiRespObj.StatusReturn.RF_POWER_LEVEL_GET_Return <> 0 Then
                    LowPowerSet = True
                End If
            Else
                'set it anyway
                LowPowerSet = True
            End If
            If LowPowerSet = True Then
                'Set it to normal
                RFPowerKey = FUNC_ID_ZW_RFPowerLevelSet(ZW_ConstantsEnums.ZW_POWERLEVEL_Level.m0_NORMAL_POWER, True)
                WaitForFinish(RFPowerKey, "RFPowerLevelSet Return to Normal", True, False)
                ' Cleared so the check below can only see the reply to the set request, not the
                ' earlier get.
                SoiRespObj = Nothing
                SoiRespObj = Response(RFPowerKey)
                If ((SoiRespObj IsNot Nothing) AndAlso (SoiRespObj.Complete = True) AndAlso (SoiRespObj.Error_Abort = False)) Then
                    Util.LogInfo("Interface RF powerlevel was successfully reset to Normal Power", Nothing, "")
                Else
                    Util.LogWarning("The Z-Wave interface powerlevel was found to not be at Normal Power or did not respond, and the command to set it to Normal Power did not succeed.", Nothing, "")
                End If
            End If
        End If
        If ((m_ControllerCaps.CapsSet = True) And (Not ControllerSupports Is Nothing)) Then
            ' Only a static-library controller on a ZW050x chip sends its application node
            ' information frame. WaitForFinish's result decides which message is logged.
            If m_LibType = Zensys.ZWave.Enums.Libraries.ControllerStaticLib Then
                If CTRL_ChipType = Zensys.ZWave.Enums.ChipTypes.ZW050x Then
                    Dim srob As ZW_ConstantsEnums.ZW_Response_Frame_Keys = Nothing
                    srob = FUNC_ID_SERIAL_API_APPL_NODE_INFORMATION(True)
                    If WaitForFinish(srob, "InitProc:Setting_NIF", True, False) = True Then
                        Util.LogInfo("The interface's security support has been set.", Nothing, "")
                    Else
                        Util.LogWarning("The interface NIF is not correct and failed to be changed - please check the log for more details.", Nothing, "")
                    End If
                End If
            End If
        End If
        If (Not ControllerSupports Is Nothing) Then
            ' The SUC node id is read only when the controller lists ZW_GET_SUC_NODE_ID. The
            ' network values change only on a t_True result, so on other results they keep their
            ' earlier state.
            If (ControllerSupports.Supports(Zensys.ZWave.Enums.FUNC.ZW_GET_SUC_NODE_ID) = True) Then
                If MyNetwork() IsNot Nothing Then
                    Dim TmpSISNodeID As Byte = 0
                    If (Friend_FUNC_ID_ZW_GetSUCNodeID(TmpSISNodeID, True) = ZW_ConstantsEnums.TripleBoolean.t_True) Then
                        MyNetwork().SISNodeIDRetrieved = True
                        MyNetwork().SISNodeID = TmpSISNodeID
                    End If
                End If
            End If
        End If
        If ((m_ControllerCaps.CapsSet = True) And (Not ControllerSupports Is Nothing)) Then
            If CTRL_ChipType = Zensys.ZWave.Enums.ChipTypes.ZW050x Then
                Util.LogInfo(" Controller chip type is ZW050x.", Nothing, "")

                'SIS stuff, last edit v1.0.0.24
                If m_LibType = Zensys.ZWave.Enums.Libraries.ControllerStaticLib Then
                    Util.LogInfo(" Controller is static lib.", Nothing, "")
                    ' The loop body runs once, since the final Exit Do always ends it. Exit Do
                    ' serves as an early break from the decision chain.
                    Do
                        ' A secondary controller stops here. So does one where a non-zero SIS id
                        ' is known and this controller is either the SUC or sees a node id server
                        ' present. The branch ordering matters because the capability checks are
                        ' tested in sequence.
                        If m_ControllerCaps(Zensys.ZWave.Enums.ControllerCapabilities.IS_SECONDARY) = clsControllerCaps.CapResult.Yes Then
                            'controller is secondary
                            Util.LogInfo(" is a Secondary Controller in the network.", Nothing, "")
                            Exit Do
                        ElseIf MyNetwork().SISNodeIDRetrieved = True And MyNetwork().SISNodeID > 0 Then
                            'SIS already exists, exiting
                            If m_ControllerCaps(Zensys.ZWave.Enums.ControllerCapabilities.IS_SUC) = clsControllerCaps.CapResult.Yes Then
                                Exit Do
                            ElseIf m_ControllerCaps(Zensys.ZWave.Enums.ControllerCapabilities.NODEID_SERVER_PRESENT) = clsControllerCaps.CapResult.Yes Then
                                Dim tmpdevice As clsZWaveDevice = Nothing
                                Try
                                    tmpdevice = gZWave.Find_Root_Device_Using_ZWave_NodeID(MyNetwork().SISNodeID)
                                Catch ex As Exception
                                    tmpdevice = Nothing
                                End Try
                                Exit Do
                            End If
                        ElseIf MyNetwork().SISNodeIDRetrieved = True And MyNetwork().SISNodeID = 0 Then
                            'let's make this controller the SUC or SIS if needed (i.e. SIS = 0)
                            If m_ControllerCaps(Zensys.ZWave.Enums.ControllerCapabilities.IS_SUC) = clsControllerCaps.CapResult.Yes Then
                                Exit Do
                            ElseIf m_ControllerCaps(Zensys.ZWave.Enums.ControllerCapabilities.IS_REAL_PRIMARY) = clsControllerCaps.CapResult.Yes Then
                                Util.LogInfo(" is the Primary Controller for this network.", Nothing, "")
                            Else
                                Exit Do
                            End If
                            If ControllerSupports.Supports(Zensys.ZWave.Enums.FUNC.ZW_SET_SUC_NODE_ID) Then
                                ' No SUC/SIS change is attempted while a controller reset is
                                ' starting.
                                If (Not ControllerResetState = ZW_ControllerConst.Controller_Reset_States.RESET_STARTING) Then
                                    If m_ControllerCaps(Zensys.ZWave.Enums.ControllerCapabilities.IS_REAL_PRIMARY) = clsControllerCaps.CapResult.No Then
                                        Util.LogInfo("is not primary so cannot set as SUC/SIS", Nothing, "")
                                    ElseIf Not LocalNodes Is Nothing Then
                                        'not SIS, so we can make it one
                                        Util.LogInfo(" attempting to set as SUC/SIS...", Nothing, "")
                                        ' The three TripleBoolean results are logged at different
                                        ' severities. e_Error means no detail came back, while
                                        ' f_False points to the primary/static-library
                                        ' requirement.
                                        Select Case Friend_FUNC_ID_ZW_SetSUCNodeID(CTRL_Node, True, True, True)
                                            Case ZW_ConstantsEnums.TripleBoolean.e_Error
                                                Util.LogError("The plug-in attempted to make " & gFriendlyName & " a SIS (Static Information Server) and it failed.  No further information is available.", Nothing, "")
                                            Case ZW_ConstantsEnums.TripleBoolean.f_False
                                                Util.LogWarning("The plug-in attempted to make " & gFriendlyName & " a SIS (Static Information Server) and it failed. Is the controller the Primary controller and a Staic Library?", Nothing, "")
                                            Case ZW_ConstantsEnums.TripleBoolean.t_True
                                                Util.LogInfo(" has successfully been made the SIS for this network.", Nothing, "")
                                        End Select
                                    Else
                                        'NL is nothing, so we cannot do that now - let's try again next time
                                        Util.LogInfo(" will not attempt to set as SUC/SIS as either NL is nothing or NL.Count is not 1", Nothing, "")
                                    End If
                                Else
                                    Util.LogInfo(" Exiting set SUC/SET controller is in reset starting state.", Nothing, "")
                                End If
                            Else
                                Util.LogInfo(" Controller does not support ZW_SET_SUC_NODE_ID", Nothing, "")
                            End If
                        Else
                            Exit Do
                        End If
                        Exit Do
                    Loop
                End If
            End If
        End If
        ' An association restore failure does not stop init. The exception text is logged only
        ' when debug logging is on.
        Try
            RestoreAssociations()
        Catch ex As Exception
            If gDebugLog Then
                Util.LogDebug("Exception restoring associations to " + gFriendlyName + ": " + ex.Message, Nothing, "")
            End If
        End Try
        If HSPI.mvarShutDown = True Then InitProcDone.[Set]() : Exit Sub
        ' InitFull is set only after every step above has run without an early exit. The
        ' "Initialization Done." message appears only on the first successful pass.
        InitFull = True
        If FirstInit = True Then
            Util.LogInfo("Initialization Done.", Nothing, "")
            FirstInit = False
        End If
        ' Setting "ok" here is what Init_ZWaveAPI's wait loop, or any other poller of
        ' PortInitStatus, treats as success.
        PortInitStatus = "ok"
        '
        ' Check devices (check for invalid/corrupt entries in the database).
        '
        Try
            If HSPI.mvarShutDown = True Then InitProcDone.[Set]() : Exit Sub
            ' Check_Devices runs on a pool thread, so InitProc does not wait for it. InitProcDone
            ' below can be set while the check is still running.
            ThreadPool.QueueUserWorkItem(New WaitCallback(AddressOf Check_Devices), Me)
        Catch ex As Exception
            Util.LogError(": Failed to launch Check_Devices procedure from InitProc: " + ex.Message, Nothing, "")
        End Try
        Util.LogDebug("PROCEDURE: InitProc - FINISHED", Nothing, "")
        ' Signals the end of this init attempt to whoever waits on InitProcDone.
        InitProcDone.[Set]()
    End Sub

    ''' <summary>
    ''' Checks the plug-in's device records of this interface's network for invalid entries: a
    ''' record without a node id, or whose host device no longer exists, is deleted from the data
    ''' manager and the database. A host that cannot answer leaves the record in place. Only one
    ''' check runs at a time.
    ''' </summary>
    Friend Sub Check_Devices()
        ' The flag is cleared in the Finally block, so a failed check does not block later ones.
        If inCheck_Devices Then Exit Sub
        inCheck_Devices = True
        Try
            Dim Net As clsZWNetwork_V3dot0 = MyNetwork()
            Dim Devs() As clsZWaveDevice = DM.Device_Get_All()
            If Net Is Nothing OrElse Devs Is Nothing Then Exit Try
            For Each zd As clsZWaveDevice In Devs
                If HSPI.mvarShutDown Then Exit For
                ' Records of other networks, and records with no device ref, are skipped without
                ' being touched.
                If zd Is Nothing OrElse zd.HomeID <> Net.HomeID OrElse zd.dvRef < 1 Then Continue For
                Dim Exists As Boolean = True
                Try
                    ' A node id of 0 short-circuits, so the host is not queried and the record is
                    ' judged invalid.
                    Exists = zd.Node_ID > 0 AndAlso hs.DeviceExistsRef(zd.dvRef)
                Catch ex As Exception
                    Exists = True
                End Try
                If Not Exists Then
                    Util.LogWarning("Removing the invalid Z-Wave device record Ref=" & zd.dvRef.ToString & ", Node=" & zd.Node_ID.ToString & " of network " & Net.HomeID & ".", Nothing, "")
                    DM.Device_Delete(zd)
                End If
            Next
        Catch ex As Exception
            Util.LogError(": Exception in Check_Devices: " & ex.Message, Nothing, "")
        Finally
            inCheck_Devices = False
        End Try
    End Sub

    ''' <summary>
    ''' Reads 32 bytes at 6648 + (node - 1) * 5 and copies only the first 5 into bytes, which must
    ''' hold at least 5 elements. For example, node 3 reads from 6658. It returns False without
    ''' touching bytes if the read does not finish.
    ''' </summary>
    Friend Function GetNodeFromEEPROM(ByVal node As Integer, ByVal bytes() As Byte) As Boolean
        ' Bumped before the request so the RR_MEMORY_GET_BUFFER handler finds the Response entry
        ' for this request's MemID.
        MemID += 1
        Dim funcRet As ZW_ConstantsEnums.ZW_Response_Frame_Keys = FUNC_ID_MEMORY_GET_BUFFER(CUShort(6648 + ((node - 1) * 5)), CByte(32), False)
        If WaitForFinish(funcRet, "GetNodesListFromEEProm", True, False) = False Then Return False
        For i As Integer = 0 To 4
            bytes(i) = MemoryBuffer(i)
        Next
        Return True
    End Function

    ''' <summary>
    ''' Dumps controller memory to the log as hex, in 32-byte blocks starting at offset.
    ''' </summary>
    Friend Sub GetNodesListFromEEProm(ByVal offset As Integer)
        Dim tmps As String = ""
        Dim tmps2 As String = ""
        ' CNT starts at 1, so the CNT > 512 test ends the loop right after the 512th successful
        ' block.
        Dim CNT As Integer = 1
        Dim funcRet As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        ' The loop ends after 512 successful reads, which is 512 * 32 = 16384 bytes, or earlier on
        ' shutdown. A failed read retries the same offset after 100 ms; the 513th failure ends it.
        ' The last address read is offset + 16352, which must fit in a UShort, so offset must not
        ' exceed 49183.
        Dim Fails As Integer = 0
        Do
            If HSPI.mvarShutDown = True Then Exit Sub
            MemID += 1
            ' Each request reuses the current offset, which only advances after a successful read.
            ' A retry therefore rereads the same block.
            funcRet = FUNC_ID_MEMORY_GET_BUFFER(CUShort(offset), CByte(32), False)
            If WaitForFinish(funcRet, "GetNodesListFromEEProm", True, False) = False Then
                Fails += 1
                If Fails > 512 Then Exit Sub
                System.Threading.Thread.Sleep(100)
            Else
                For i As Integer = 0 To 31
                    ' Each byte becomes two lowercase hex digits. Any value other than 00 and ff
                    ' is wrapped in red font markup, so bytes 00, 1a, ff give 00-<font
                    ' color='red'>1a</font>-ff.
                    tmps2 = MemoryBuffer(i).ToString("x2")
                    If tmps2 <> "00" And tmps2 <> "ff" Then tmps2 = "<font color='red'>" & tmps2 & "</font>"
                    ' The first byte starts the string and later bytes are joined with dashes.
                    ' tmps is emptied after each block so blocks do not run together.
                    If tmps.Trim = "" Then
                        tmps = tmps2
                    Else
                        tmps &= "-" & tmps2
                    End If
                Next
                tmps = "<font face='courier'>" & tmps & "</font>"
                ' One log entry per block, labelled with the block's start address in decimal.
                hs.WriteLog("MEM " & offset.ToString(), tmps)
                tmps = ""
                offset += 32
                CNT += 1
            End If
            If CNT > 512 Then Exit Do
        Loop
    End Sub

    ''' <summary>
    ''' Handles controller frames for MEMORY_PUT_BUFFER. A frame is processed only when a Response
    ''' entry exists for the current MemID; otherwise it is just logged as unmatched.
    ''' </summary>
    Private Sub RR_MEMORY_PUT_BUFFER(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
        Dim FmrRR As Response_Frame_Object
        Try
            If Response(ResponseKey(FUNC.MEMORY_PUT_BUFFER, CByte(MemID))) Is Nothing Then
                Util.LogDebug(": MEMORY_PUT_BUFFER " + RR.ToString() + " received, Response not set - frame NOT processed.", Nothing, "")
            Else
                ' Request frames are only logged. A Response frame marks the pending entry
                ' received and complete, which is what WaitForFinish waits for.
                If RR = ZW_ControllerConst.RR.Request Then
                    If gDebugLog = True Then Util.LogDebug(": REQUEST: MEMORY_PUT_BUFFER, Frame=" & Debug_Frame(Frame), Nothing, "")
                ElseIf RR = ZW_ControllerConst.RR.Response Then
                    If gDebugLog = True Then Util.LogDebug(": RESPONSE: MEMORY_PUT_BUFFER, Frame=" & Debug_Frame(Frame), Nothing, "")
                    FmrRR = Response(ResponseKey(FUNC.MEMORY_PUT_BUFFER, CByte(MemID)))
                    If Not FmrRR Is Nothing Then
                        FmrRR.Frame = Frame
                        FmrRR.Received = True
                        FmrRR.Complete = True
                        ' Stores the same object back under the same key, so the entry now carries
                        ' the frame and completion flags.
                        Response(ResponseKey(FUNC.MEMORY_PUT_BUFFER, CByte(MemID))) = FmrRR
                    End If
                End If
            End If
        Catch ex As Exception
            Util.LogError(": Exception processing MEMORY_PUT_BUFFER/" + RR.ToString + "=" + ex.Message, Nothing, "")
        End Try
    End Sub

    ''' <summary>
    ''' Handles MEMORY_GET_BUFFER frames matched by the current MemID. On a response it copies the
    ''' 32 data bytes into MemoryBuffer and marks the entry complete.
    ''' </summary>
    Private Sub RR_MEMORY_GET_BUFFER(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
        Dim FmrRR As Response_Frame_Object
        Try
            If Response(ResponseKey(FUNC.MEMORY_GET_BUFFER, CByte(MemID))) Is Nothing Then
                Util.LogDebug(": MEMORY_GET_BUFFER " + RR.ToString() + " received, Response not set - frame NOT processed.", Nothing, "")
            Else
                If RR = ZW_ControllerConst.RR.Request Then
                    If gDebugLog = True Then Util.LogDebug(": REQUEST: MEMORY_GET_BUFFER, Frame=" & Debug_Frame(Frame), Nothing, "")
                ElseIf RR = ZW_ControllerConst.RR.Response Then
                    If gDebugLog = True Then Util.LogDebug(": RESPONSE: MEMORY_GET_BUFFER, Frame=" & Debug_Frame(Frame), Nothing, "")
                    FmrRR = Response(ResponseKey(FUNC.MEMORY_GET_BUFFER, CByte(MemID)))
                    If Not FmrRR Is Nothing Then
                        FmrRR.Frame = Frame
                        Try
                            ' Data starts at frame index 3, so bytes 3 through 34 fill
                            ' MemoryBuffer(0) to (31). A frame shorter than 35 bytes raises inside
                            ' this loop.
                            For i As Integer = 0 To 31
                                MemoryBuffer(i) = Frame(i + 3)
                            Next
                        Catch ex As Exception
                            ' On a short frame the entry is flagged as aborted and left
                            ' incomplete. Part of MemoryBuffer may already have been overwritten.
                            FmrRR.Error_Abort = True
                            Exit Sub
                        End Try
                        FmrRR.Received = True
                        FmrRR.Complete = True
                        Response(ResponseKey(FUNC.MEMORY_GET_BUFFER, CByte(MemID))) = FmrRR
                    End If
                End If
            End If
        Catch ex As Exception
            Util.LogError(": Exception processing MEMORY_GET_BUFFER/" + RR.ToString + "=" + ex.Message, Nothing, "")
        End Try
    End Sub

#End Region

#End Region


End Class

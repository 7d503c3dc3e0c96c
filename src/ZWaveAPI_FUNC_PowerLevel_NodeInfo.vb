' Builds Z-Wave Serial API request frames for the attached controller: init data, node info,
' network update, node protocol info, RF power level get/set, test frames and the application node
' information frame. Most builders share one layout: byte 0 holds the array length, byte 1 is
' zero, byte 2 is the FUNC code, and parameters follow. The frame goes into a
' Response_Frame_Object, is queued with ZWaveAPIEnqueue, and the method returns a
' ZW_Response_Frame_Keys (FuncID plus SendID). Callers pass that key to WaitForFinish and then
' read the outcome from Response.Item(key). Shared fields carry state between calls:
' GetNodeProtocolInfo, the rolling SendID counters, Test_Results and
' ZW_RFPowerLevelSet_ReturnNormal_Date.
Option Strict Off

Imports System.Threading
Imports Zensys.ZWave
Imports Zensys.ZWave.Enums
Imports HomeSeerAPI
Imports Scheduler.Scheduler
Imports Zensys.ZWave.Xml.Application
Imports System.Security.Cryptography
Imports Zensys.ZWave.Serial


Partial Friend Class ZWaveAPI

#Region "Variables"


#Region "ZENSYS Ver 5"

    '       Inclusion/Exclusion

#End Region

#End Region

#Region "Public Send - Z-Update Used"

    ''' <summary>
    ''' Queues a three-byte SERIAL_API_GET_INIT_DATA request at priority and returns its key with
    ''' SendID 0. Any later request under the same FuncID and SendID 0 lands in the same Response
    ''' slot.
    ''' </summary>
    Private Function FUNC_ID_SERIAL_API_GET_INIT_DATA() As ZW_Response_Frame_Keys
        Dim Out(2) As Byte
        Dim Resp_Obj As Response_Frame_Object = Nothing

        Dim Resp_Key As New ZW_Response_Frame_Keys

        ' The stored serial API version is cleared before the request is queued, so it stays 0
        ' until a reply to this request fills it in.
        CTRL_SerialAPIVersion = 0

        Try
            ' Byte 0 is the whole array length, 3 for this three-byte frame. Every builder below
            ' sets it the same way.
            Out(0) = Out.Length
            Out(1) = 0
            Out(2) = FUNC.SERIAL_API_GET_INIT_DATA

            Resp_Obj = New Response_Frame_Object
            Resp_Obj.FuncID = FUNC.SERIAL_API_GET_INIT_DATA
            Resp_Obj.SendID = 0
            Resp_Key.FuncID = Resp_Obj.FuncID
            Resp_Key.SendID = 0

            Resp_Obj.Outgoing = Out
            Resp_Obj.OutgoingLen = Out.Length
            ZWaveAPIEnqueue(Resp_Obj, True)

            Return Resp_Key

        Catch ex As Exception
            ' When the exception happens after the frame object exists, it is flagged aborted so
            ' waiters on this key stop. If the exception comes earlier, the function falls through
            ' without an explicit return value.
            If Not Resp_Obj Is Nothing Then
                Resp_Obj.Error_Abort = True
                Return Resp_Key
            End If
        End Try

    End Function
    ''' <summary>
    ''' Blocks the caller while an earlier request with the same FuncID and SendID is still running.
    ''' It polls every 10 ms and ends once the entry is missing, not started, complete, aborted, or
    ''' has run past its FuncTimeout. Exceptions end the wait silently.
    ''' </summary>
    Private Sub WaitForPrevious(FuncID As FUNC, SendID As Byte)
        Try
            Dim Resp_Obj As Response_Frame_Object = Nothing
            ' The first check lets an idle or finished slot return at once, without waiting 10 ms.
            Resp_Obj = Response.Item(ResponseKey(FuncID, SendID))

            If (Resp_Obj Is Nothing) Then Exit Sub
            If (Resp_Obj.Started = False) Then Exit Sub
            If (Resp_Obj.Complete = True Or Resp_Obj.Error_Abort = True) Then Exit Sub

            Dim FirstCheck As DateTime = DateTime.Now
            Do
                Resp_Obj = Response.Item(ResponseKey(FuncID, SendID))

                If (Resp_Obj Is Nothing) Then Exit Sub
                If (Resp_Obj.Started = False) Then Exit Sub
                If (Resp_Obj.Complete = True Or Resp_Obj.Error_Abort = True) Then Exit Sub

                ' Each pass fetches the entry again, because another thread may replace or finish
                ' it between polls.
                Util.DoWait(10)
            Loop Until Resp_Obj.Runtime.TotalMilliseconds > Resp_Obj.FuncTimeout
        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Sends a node information request and reports True only if the response object under the
    ''' returned key finished with Complete set. A False from WaitForFinish, an aborted or missing
    ''' response, or a key whose FuncID is not a defined FUNC value all give False.
    ''' </summary>
    Friend Function Public_FUNC_ID_ZW_REQUEST_NODE_INFO(nodeid As Integer _
                                              , Optional Silent As Boolean = False _
                                              , Optional Priority As Boolean = False) As Boolean
        Dim Resp_Obj As Response_Frame_Object = Nothing

        ' Node info requests always use SendID 0, so this waits for any earlier one and then
        ' clears the slot. The new request does not pick up a stale Complete flag.
        WaitForPrevious(FuncID:=FUNC.ZW_REQUEST_NODE_INFO, SendID:=0)
        Response.Item(ResponseKey(FUNC.ZW_REQUEST_NODE_INFO, 0)) = Nothing

        Dim ck As ZW_Response_Frame_Keys = FUNC_ID_ZW_RequestNodeInfo(nodeid, Silent:=Silent, Priority:=Priority)

        ' A key that did not receive a valid FuncID means no request was tracked, so there is
        ' nothing to wait on.
        If (Not [Enum].IsDefined(GetType(FUNC), ck.FuncID)) Then
            Return False
        End If

        Dim rtn As Boolean = False

        rtn = WaitForFinish(ck, "Public_FUNC_ID_ZW_REQUEST_NODE_INFO", Silent, False)

        If (rtn = False) Then Return False

        Resp_Obj = Response.Item(ck)
        If (Resp_Obj IsNot Nothing) Then
            If (Resp_Obj.Complete = True) Then
                Return True
            End If
        End If
        Return False

    End Function
    ''' <summary>
    ''' Builds the four-byte ZW_REQUEST_NODE_INFO frame with the target node in byte 3. It records
    ''' the node in Node_Affected and queues the frame at the priority the caller chose. Silent is
    ''' accepted but not used here.
    ''' </summary>
    Private Function FUNC_ID_ZW_RequestNodeInfo(nodeid As Integer _
                                              , Optional Silent As Boolean = False _
                                              , Optional Priority As Boolean = False) As ZW_Response_Frame_Keys

        Dim Out(3) As Byte
        Dim Resp_Obj As Response_Frame_Object = Nothing

        Dim Resp_Key As New ZW_Response_Frame_Keys

        Try
            Out(0) = Out.Length
            Out(1) = 0
            Out(2) = FUNC.ZW_REQUEST_NODE_INFO ' 0x60
            ' Option Strict is off, so nodeid converts implicitly to Byte here, and a value above
            ' 255 raises an exception instead of being truncated.
            Out(3) = nodeid

            Resp_Obj = New Response_Frame_Object
            Resp_Obj.FuncID = FUNC.ZW_REQUEST_NODE_INFO
            Resp_Key.FuncID = Resp_Obj.FuncID
            Resp_Key.SendID = 0

            Resp_Obj.Outgoing = Out
            Resp_Obj.OutgoingLen = Out.Length
            Resp_Obj.Node_Affected = nodeid
            ZWaveAPIEnqueue(Resp_Obj, Priority)

            Return Resp_Key

        Catch ex As Exception
            If Not Resp_Obj Is Nothing Then
                Resp_Obj.Error_Abort = True
                Return Resp_Key
            End If
        End Try

    End Function

    ''' <summary>
    ''' Asks the SIS for the current network topology. If this controller is not an inclusion
    ''' controller, it logs (unless Silent) and returns Nothing without queueing, so callers must
    ''' handle a Nothing key.
    ''' </summary>
    Private Function FUNC_ID_ZW_RequestNetworkUpdate(Optional Silent As Boolean = False) As ZW_Response_Frame_Keys

        Dim Out(3) As Byte
        Dim Resp_Obj As Response_Frame_Object = Nothing

        Dim Resp_Key As New ZW_Response_Frame_Keys

        If (Not CTRL_IsInclusion) Then
            If (Not Silent) Then Util.LogError("A network update was requested by interface " & gFriendlyName & ", but this interface is not an Inclusion Controller.", Nothing, "")
            Return Nothing
        End If

        ' Rolls the per-request ID through 1..255 and skips 0. For example, 254 becomes 255, and
        ' 255 is reset to 0 and then incremented to 1. This ID is sent in byte 3 and also used as
        ' SendID, so each update has its own Response slot.
        If (ZW_RequestNetworkUpdate_FuncID = Byte.MaxValue) Then ZW_RequestNetworkUpdate_FuncID = 0
        ZW_RequestNetworkUpdate_FuncID += 1
        If (ZW_RequestNetworkUpdate_FuncID = 0) Then ZW_RequestNetworkUpdate_FuncID = 1

        If (Not Silent) Then Util.LogInfo(": Contacting the SIS at node " & MyNetwork.SISNodeID.ToString & " to get the latest network topology.", Nothing, "")

        Try
            Out(0) = Out.Length
            Out(1) = 0
            Out(2) = FUNC.ZW_REQUEST_NETWORK_UPDATE  '0x53
            Out(3) = ZW_RequestNetworkUpdate_FuncID

            Resp_Obj = New Response_Frame_Object
            Resp_Obj.FuncID = FUNC.ZW_REQUEST_NETWORK_UPDATE
            Resp_Obj.SendID = ZW_RequestNetworkUpdate_FuncID
            Resp_Key.FuncID = Resp_Obj.FuncID
            Resp_Key.SendID = ZW_RequestNetworkUpdate_FuncID

            Resp_Obj.Outgoing = Out
            Resp_Obj.OutgoingLen = Out.Length
            ZWaveAPIEnqueue(Resp_Obj, True)

            Return Resp_Key

        Catch ex As Exception
            If Not Resp_Obj Is Nothing Then
                Resp_Obj.Error_Abort = True
                Return Resp_Key
            End If
        End Try

    End Function
    ''' <summary>
    ''' Requests protocol info for one node. Only one such request is tracked at a time: the shared
    ''' GetNodeProtocolInfo field holds the node ID of the outstanding request, and 0 means none.
    ''' </summary>
    Private Function FUNC_ID_ZW_GetNodeProtocolInfo(nodeid As Byte, Optional Priority As Boolean = False) As ZW_Response_Frame_Keys

        Dim Out(3) As Byte
        Dim Resp_Obj As Response_Frame_Object = Nothing

        Dim Resp_Key As New ZW_Response_Frame_Keys

        Try
            Out(0) = Out.Length
            Out(1) = 0
            Out(2) = FUNC.ZW_GET_NODE_PROTOCOL_INFO
            Out(3) = nodeid

            Resp_Obj = New Response_Frame_Object
            Resp_Obj.FuncID = FUNC.ZW_GET_NODE_PROTOCOL_INFO
            Resp_Key.FuncID = Resp_Obj.FuncID

            ' An earlier request is still outstanding, so this polls every 10 ms for up to about
            ' 10 seconds for that request to clear the field back to 0.
            If (GetNodeProtocolInfo <> 0) Then
                Dim FirstCheck As DateTime = DateTime.Now
                Dim checktime As DateTime
                Dim rtn As Boolean
                Dim timeout As TimeSpan
                Do
                    Util.DoWait(10)
                    rtn = (GetNodeProtocolInfo = 0)
                    checktime = DateTime.Now
                    timeout = checktime.Subtract(FirstCheck)
                Loop Until rtn = True Or timeout.TotalSeconds > 10

                ' The earlier request never cleared the field. Its response object, keyed by the
                ' old node ID, is marked aborted and written back so anything waiting on it stops,
                ' and this request then takes the slot.
                If (GetNodeProtocolInfo <> 0) Then
                    Dim Old_Resp_obj As Response_Frame_Object = Nothing
                    Dim Old_Resp_Key As ZW_Response_Frame_Keys = ResponseKey(FUNC.ZW_GET_NODE_PROTOCOL_INFO, GetNodeProtocolInfo)
                    Old_Resp_obj = Response.Item(Old_Resp_Key)
                    If (Old_Resp_obj IsNot Nothing) Then
                        Old_Resp_obj.Error_Abort = True
                        Response.Item(Old_Resp_Key) = Old_Resp_obj
                    End If
                End If
            End If
            ' SendID is the node ID, so replies for different nodes use separate keys. The field
            ' is claimed before enqueueing so a concurrent caller sees it as busy.
            GetNodeProtocolInfo = nodeid
            Resp_Obj.SendID = nodeid
            Resp_Key.SendID = Resp_Obj.SendID

            Resp_Obj.Outgoing = Out

            Resp_Obj.OutgoingLen = Out.Length
            Resp_Obj.Node_Affected = nodeid

            ' Clears any earlier result under this node's key before queueing, so WaitForFinish
            ' cannot see an old completion.
            Response.Reset(Resp_Key)

            ZWaveAPIEnqueue(Resp_Obj, Priority)
            Return Resp_Key

        Catch ex As Exception
            If Not Resp_Obj Is Nothing Then
                Resp_Obj.Error_Abort = True
                Return Resp_Key
            End If
        End Try

    End Function

#Region "Power Level Test"

    ''' <summary>
    ''' Sends ZW_RF_POWERLEVEL_REDISCOVERY_SET with the level in byte 3. The response object and the
    ''' returned key are filed under the ZW_RF_POWER_LEVEL_SET function ID with SendID 0, so waiting
    ''' on this key uses the same slot as a plain power level set.
    ''' </summary>
    Private Function FUNC_ID_ZW_RFPowerLevelRediscoverySet(PowerLevel As ZW_POWERLEVEL_Level, Optional Priority As Boolean = False) As ZW_Response_Frame_Keys

        'Entering Power Level 1 has the effect of preventing the current route from being used during rediscovery. 
        'So use Power level 2 as opposed to PowerLevel 1

        Dim Out(3) As Byte
        Dim Resp_Obj As Response_Frame_Object = Nothing

        Dim Resp_Key As New ZW_Response_Frame_Keys

        Try
            Out(0) = Out.Length
            Out(1) = 0
            Out(2) = FUNC.ZW_RF_POWERLEVEL_REDISCOVERY_SET
            Out(3) = PowerLevel

            Resp_Obj = New Response_Frame_Object
            Resp_Obj.FuncID = FUNC.ZW_RF_POWER_LEVEL_SET
            Resp_Key.FuncID = Resp_Obj.FuncID
            Resp_Obj.SendID = 0
            Resp_Key.SendID = Resp_Obj.SendID

            Resp_Obj.Outgoing = Out
            Resp_Obj.OutgoingLen = Out.Length
            ZWaveAPIEnqueue(Resp_Obj, Priority)

            Return Resp_Key

        Catch ex As Exception
            If Not Resp_Obj Is Nothing Then
                Resp_Obj.Error_Abort = True
                Return Resp_Key
            End If
        End Try

    End Function
    ''' <summary>
    ''' Queues ZW_RF_POWER_LEVEL_SET with the level in byte 3. SendID is always 0, so repeated sets
    ''' share one Response slot, and the reset below is what lets each new set be tracked from a
    ''' clean state.
    ''' </summary>
    Private Function FUNC_ID_ZW_RFPowerLevelSet(PowerLevel As ZW_POWERLEVEL_Level, Optional Priority As Boolean = False) As ZW_Response_Frame_Keys

        'values=0,	1,	2,	3,	4,	5,	6,	7,	8,	9
        'Description	Normal	-1 dBm	-2 dBm	-3 dBm	-4 dBm	-5 dBm	-6 dBm	-7 dBm	-8 dBm	-9 dBm

        Dim Out(3) As Byte
        Dim Resp_Obj As Response_Frame_Object = Nothing

        Dim Resp_Key As New ZW_Response_Frame_Keys

        Try
            Out(0) = Out.Length
            Out(1) = 0
            Out(2) = FUNC.ZW_RF_POWER_LEVEL_SET
            Out(3) = PowerLevel

            Resp_Obj = New Response_Frame_Object
            Resp_Obj.FuncID = FUNC.ZW_RF_POWER_LEVEL_SET
            Resp_Key.FuncID = Resp_Obj.FuncID

            Resp_Obj.SendID = 0
            Resp_Key.SendID = Resp_Obj.SendID

            Resp_Obj.Outgoing = Out
            Resp_Obj.OutgoingLen = Out.Length
            Response.Reset(Resp_Key)  ' required to be able to send request again in case buffer (1 page) to chip is busy
            ZWaveAPIEnqueue(Resp_Obj, Priority)
            Return Resp_Key

        Catch ex As Exception
            If Not Resp_Obj Is Nothing Then
                Resp_Obj.Error_Abort = True
                Return Resp_Key
            End If
        End Try

    End Function
    ''' <summary>
    ''' Puts the controller back to normal RF power. If no return time is set (the Date default), it
    ''' sends at once. Otherwise it sleeps in 50 ms steps until the time is cleared, set to
    ''' Date.MaxValue, or reached, and then sends. For example, a return time 3 seconds ahead gives
    ''' about 60 sleeps before the priority set is queued.
    ''' </summary>
    Private Sub FUNC_ID_ZW_RFPowerLevelSet_ReturnNormal()
        Try
            Dim Resp_Key As ZW_Response_Frame_Keys

            If (ZW_RFPowerLevelSet_ReturnNormal_Date = Nothing) Then
                Resp_Key = FUNC_ID_ZW_RFPowerLevelSet(ZW_POWERLEVEL_Level.m0_NORMAL_POWER, True)
                WaitForFinish(Resp_Key, "RFPowerLevelSet Return to Normal", True, False)
            Else
                Do
                    System.Threading.Thread.Sleep(50)
                    If (ZW_RFPowerLevelSet_ReturnNormal_Date = Nothing) Then Exit Do
                    If (ZW_RFPowerLevelSet_ReturnNormal_Date = Date.MaxValue) Then Exit Do
                    ' Elapsed time goes from negative to zero or more once Now passes the stored
                    ' return time, which ends the wait.
                    Dim EllapsedTime As TimeSpan = Now.Subtract(ZW_RFPowerLevelSet_ReturnNormal_Date)
                    If (EllapsedTime.TotalMilliseconds >= 0) Then
                        Exit Do
                    End If

                Loop

                Resp_Key = FUNC_ID_ZW_RFPowerLevelSet(ZW_POWERLEVEL_Level.m0_NORMAL_POWER, True)
                WaitForFinish(Resp_Key, "RFPowerLevelSet Return to Normal", True, False)

            End If

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Queues a three-byte ZW_RF_POWER_LEVEL_GET with SendID 0. The slot is reset first so the
    ''' level later read from StatusReturn.RF_POWER_LEVEL_GET_Return belongs to this request.
    ''' </summary>
    Private Function FUNC_ID_ZW_RFPowerLevelGet(Optional Priority As Boolean = False) As ZW_Response_Frame_Keys

        'values=0,	1,	2,	3,	4,	5,	6,	7,	8,	9
        'Description	Normal	-1 dBm	-2 dBm	-3 dBm	-4 dBm	-5 dBm	-6 dBm	-7 dBm	-8 dBm	-9 dBm

        Dim Out(2) As Byte
        Dim Resp_Obj As Response_Frame_Object = Nothing

        Dim Resp_Key As New ZW_Response_Frame_Keys

        Try
            Out(0) = Out.Length
            Out(1) = 0
            Out(2) = FUNC.ZW_RF_POWER_LEVEL_GET

            Resp_Obj = New Response_Frame_Object
            Resp_Obj.FuncID = FUNC.ZW_RF_POWER_LEVEL_GET
            Resp_Key.FuncID = Resp_Obj.FuncID
            Resp_Obj.SendID = 0
            Resp_Key.SendID = Resp_Obj.SendID

            Resp_Obj.Outgoing = Out
            Resp_Obj.OutgoingLen = Out.Length
            Response.Reset(Resp_Key)
            ZWaveAPIEnqueue(Resp_Obj, Priority)

            Return Resp_Key

        Catch ex As Exception
            If Not Resp_Obj Is Nothing Then
                Resp_Obj.Error_Abort = True
                Return Resp_Key
            End If
        End Try

    End Function
    ''' <summary>
    ''' Answers a node's power level query. It reads the controller's current RF level with a
    ''' priority get, waits for it, and sends a PowerLevel report (command 3) back to that node. The
    ''' report mirrors the CRC16 and security encapsulation seen in the incoming ReceiveFlags.
    ''' </summary>
    Private Sub FUNC_ID_ZW_RFPowerLevelGet_SendToNode(SendToNode As Byte, ByRef ReceiveFlags As ReceiveFlags)

        Dim NodeID As Byte

        Try
            Dim Resp_Key As ZW_Response_Frame_Keys

            Dim Resp_Obj As Response_Frame_Object = Nothing

            ' Invalid node IDs end the call before any serial traffic is sent.
            If InvalidNode(SendToNode) Then Exit Sub

            NodeID = SendToNode
            Dim CRC_Priority As ZW_ConstantsEnums.ZWCRC16Trans = ZW_ConstantsEnums.ZWCRC16Trans.Undefined
            Dim SecureMessage As ZW_ConstantsEnums.ZWSecureTrans = ZW_ConstantsEnums.ZWSecureTrans.Undefined

            ' With no ReceiveFlags, both options stay Undefined and MASTER_Send_Data receives them
            ' unchanged.
            If (ReceiveFlags IsNot Nothing) Then
                If (ReceiveFlags.IsCRC16) Then CRC_Priority = ZW_ConstantsEnums.ZWCRC16Trans.CRC16
                If (ReceiveFlags.IsSecurity) Then SecureMessage = ZW_ConstantsEnums.ZWSecureTrans.Secure
            End If

            Resp_Key = FUNC_ID_ZW_RFPowerLevelGet(Priority:=True)

            If (WaitForFinish(Resp_Key, "FUNC_ID_ZW_RFPowerLevelGet_SendToNode", True, False) = False) Then
                Util.LogDebug("Failed to get RF Power Level to send it to requesting node " & NodeID.ToString, Nothing, "")
                Exit Sub
            End If
            'did power level change
            Resp_Obj = Response.Item(Resp_Key)

            If (Resp_Obj Is Nothing) Then Exit Sub
            If (Resp_Obj.Error_Abort = True) Then Exit Sub
            If (Resp_Obj.Complete = False) Then Exit Sub

            ' Only levels 0 to 9 (normal down to -9 dBm) are reported. Any larger value ends the
            ' call without sending a report.
            If (Resp_Obj.StatusReturn.RF_POWER_LEVEL_GET_Return > 9) Then Exit Sub

            Dim CmdOut(3) As Byte
            Dim MessageID As Byte() = Nothing

            CmdOut(0) = CByte(Zensys.ZWave.CommandClasses.Types.PowerLevel)
            CmdOut(1) = CByte(3)                 'power level report
            CmdOut(2) = Resp_Obj.StatusReturn.RF_POWER_LEVEL_GET_Return

            ' For a reduced level, byte 3 carries the seconds left until the scheduled return to
            ' normal. It is 0 when no return time is set, when the return time is Date.MaxValue,
            ' or when the time has already passed. At level 0, byte 3 keeps its default of 0.
            If (CmdOut(2) > 0) Then
                'set recalc in return to normal, needed if power level get is queued up before last power temp power level change
                If (ZW_RFPowerLevelSet_ReturnNormal_Date = Nothing) Then
                    CmdOut(3) = 0
                ElseIf (ZW_RFPowerLevelSet_ReturnNormal_Date = Date.MaxValue) Then
                    CmdOut(3) = 0
                Else
                    Try
                        ' CInt rounds the remaining seconds, and only the low 8 bits are sent. For
                        ' example, 30.4 s left gives 30. If the conversion throws, byte 3 stays 0.
                        Dim duration As Integer = CInt(ZW_RFPowerLevelSet_ReturnNormal_Date.Subtract(Now).TotalSeconds)
                        If (duration < 0) Then
                            CmdOut(3) = 0
                        Else
                            CmdOut(3) = CByte(duration And &HFF)
                        End If

                    Catch ex As Exception

                    End Try

                End If
            End If

            ' Sent to the single node with route-ack transmit options. The Boolean result is not
            ' used for any follow-up action.
            If (Not MASTER_Send_Data(NodeID _
                        , -1 _
                        , CmdOut _
                        , False _
                        , Zensys.ZWave.CommandClasses.Types.PowerLevel _
                        , Nothing _
                        , MessageID _
                        , False _
                        , SecureMessage _
                        , CRC_Priority _
                        , ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK _
                        , False _
                        )) Then
            End If

        Catch ex As Exception
            Util.LogError("Exception getting RF Power Level and Sending to Node " & NodeID.ToString & ":=" & ex.Message, Nothing, "")
        End Try

    End Sub

    ''' <summary>
    ''' Queues one ZW_SEND_TEST_FRAME to NodeID at the given level. Byte 5 is a rolling callback ID
    ''' that also becomes the SendID, so each test frame in a series has its own Response key.
    ''' </summary>
    Private Function FUNC_ID_ZW_SendTestFrame(NodeID As Byte _
                                            , PowerLevel As ZW_POWERLEVEL_Level _
                                            , Optional Priority As Boolean = False) As ZW_Response_Frame_Keys

        'values=0,   1,    2,    3,    4,    5,    6,     7,     8
        'Descr     1 dB  2 dB  3 dB  4 dB  5 dB  6 dB  Max-1  Max-2  Max

        'Entering Power Level 1 has the effect of preventing the current route from being used during rediscovery. 
        'So use Power level 2 as opposed to PowerLevel 1
        Dim Out(5) As Byte
        Dim Resp_Obj As Response_Frame_Object = Nothing

        Dim Resp_Key As New ZW_Response_Frame_Keys

        Try

            ' Keeps the callback ID in 1..255: 255 wraps to 0 and is then incremented to 1, so the
            ' ID is never 0.
            If (SendTestFrame_FuncID = Byte.MaxValue) Then SendTestFrame_FuncID = 0
            SendTestFrame_FuncID += 1

            Out(0) = Out.Length
            Out(1) = 0
            Out(2) = FUNC.ZW_SEND_TEST_FRAME
            Out(3) = NodeID
            Out(4) = PowerLevel
            Out(5) = SendTestFrame_FuncID

            Resp_Obj = New Response_Frame_Object
            Resp_Obj.FuncID = FUNC.ZW_SEND_TEST_FRAME
            Resp_Key.FuncID = Resp_Obj.FuncID
            Resp_Obj.SendID = Out(5)
            Resp_Key.SendID = Resp_Obj.SendID

            Resp_Obj.Outgoing = Out
            Resp_Obj.OutgoingLen = Out.Length
            ' no reset here: the response can have multiple handles per FUNC ID, 1 for each neighbor
            ZWaveAPIEnqueue(Resp_Obj, Priority)

            Return Resp_Key

        Catch ex As Exception
            If Not Resp_Obj Is Nothing Then
                Resp_Obj.Error_Abort = True
                Return Resp_Key
            End If
        End Try

    End Function


    ''' <summary>
    ''' Runs a power level test. It takes an Object parameter so it can run as a thread or worker
    ''' callback, and it sends Count test frames to one node one after another, recording the
    ''' outcome in the shared Test_Results.
    ''' </summary>
    Private Sub SendTestFrame_For_Count(ProcData As Object)
        Dim Proc_PowerLevelTestNode As Class_NoObfuscation.clsSendTestNode = Nothing


        Try
            ' A parameter of the wrong type is caught and treated as Nothing, which returns
            ' without touching Test_Results.
            Proc_PowerLevelTestNode = CType(ProcData, Class_NoObfuscation.clsSendTestNode)
        Catch ex As Exception
            Proc_PowerLevelTestNode = Nothing
        End Try

        If (Proc_PowerLevelTestNode Is Nothing) Then Exit Sub

        Try

            If (Test_Results IsNot Nothing) Then
                If (Test_Results.Status = ZW_ConstantsEnums.ZW_POWERLEVEL_TEST_NODE_RESULT.ZW_TEST_FAILED) Then

                ElseIf (Test_Results.Status = ZW_ConstantsEnums.ZW_POWERLEVEL_TEST_NODE_RESULT.ZW_TEST_SUCCESS) Then

                ElseIf (Test_Results.Status = ZW_ConstantsEnums.ZW_POWERLEVEL_TEST_NODE_RESULT.ZW_TEST_INPROGRESS) Then

                    ' A new test is refused only while the current one is in progress, has no
                    ' Complete time, and started less than 2 minutes ago. Finished tests, tests
                    ' with no start time, and in-progress tests older than 2 minutes are replaced.
                    If (Test_Results.Complete = Nothing) Then
                        If (Test_Results.Start = Nothing) Then

                        ElseIf (Now.Subtract(Test_Results.Start).TotalMinutes > 2) Then

                        Else

                            Exit Sub
                        End If
                    End If
                End If

            End If

            ' Test_Results is replaced before the node is validated, so an invalid node leaves a
            ' fresh object with no node or start time filled in.
            Test_Results = New Class_NoObfuscation.clsSendTestNode()

            If (InvalidNode(Proc_PowerLevelTestNode.NodeID)) Then Exit Sub

            Test_Results.NodeID = Proc_PowerLevelTestNode.NodeID
            Test_Results.PowerLevel = Proc_PowerLevelTestNode.PowerLevel
            Test_Results.Start = Now
            Test_Results.Complete = Nothing
            Test_Results.Count = Proc_PowerLevelTestNode.Count
            ' A count of zero or less is recorded as FAILED at once, with Start set and Complete
            ' left empty.
            If (Proc_PowerLevelTestNode.Count < 1) Then
                Test_Results.Status = ZW_ConstantsEnums.ZW_POWERLEVEL_TEST_NODE_RESULT.ZW_TEST_FAILED
                Exit Sub
            End If

            Dim Resp_Key As ZW_Response_Frame_Keys = Nothing
            Resp_Key = New ZW_Response_Frame_Keys

            Dim Resp_Obj As Response_Frame_Object = Nothing
            Console.WriteLine("Start: " & DateTime.Now.ToString)
            For TestCount As Integer = 1 To Proc_PowerLevelTestNode.Count 'Resent Message X Times
                Test_Results.Status = ZW_ConstantsEnums.ZW_POWERLEVEL_TEST_NODE_RESULT.ZW_TEST_INPROGRESS
                ' Each frame is queued and awaited before the next one goes out, so the test runs
                ' for roughly Count times the per-frame round trip.
                Resp_Key = FUNC_ID_ZW_SendTestFrame(Proc_PowerLevelTestNode.NodeID, Proc_PowerLevelTestNode.PowerLevel, Proc_PowerLevelTestNode.Priority)
                If WaitForFinish(Resp_Key, "SendTestFrame/" & Proc_PowerLevelTestNode.NodeID.ToString & "/" & TestCount.ToString & "_of_" & Proc_PowerLevelTestNode.Count.ToString, False, False) = True Then
                    Resp_Obj = Nothing
                    Resp_Obj = Response.Item(Resp_Key)

                    If (Resp_Obj Is Nothing) Then
                        Continue For
                    End If
                    If (Resp_Obj.Error_Abort) Then
                        Continue For
                    End If
                    ' A frame counts as a success only when its response completed with
                    ' TRANSMIT_COMPLETE_OK. Timeouts, aborts and missing responses add nothing.
                    If (Resp_Obj.Complete) Then
                        If (Resp_Obj.StatusReturn.SEND_DATA_Status = ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_OK) Then
                            Test_Results.Success += 1
                        End If
                    End If
                End If
            Next
            Console.WriteLine("End: " & DateTime.Now.ToString)
            Test_Results.Complete = Now

            ' Any single acknowledged frame makes the whole run SUCCESS. For example, Count 10
            ' with 3 acknowledged frames gives Success 3 and status SUCCESS, while 0 of 10 gives
            ' FAILED.
            If (Test_Results.Success > 0) Then
                Test_Results.Status = ZW_ConstantsEnums.ZW_POWERLEVEL_TEST_NODE_RESULT.ZW_TEST_SUCCESS
            Else
                Test_Results.Status = ZW_ConstantsEnums.ZW_POWERLEVEL_TEST_NODE_RESULT.ZW_TEST_FAILED
            End If

        Catch ex As Exception
            Util.LogError("Exception sending test frame to node " & Proc_PowerLevelTestNode.NodeID.ToString & ":=" & ex.Message, Nothing, "")
        End Try

    End Sub

#End Region

#End Region

#Region "Main Send SerialAPI or ApplicationFunction"

    ''' <summary>
    ''' Builds and queues the application node information frame that the controller advertises. It
    ''' sets listening flags by library type and lists the supported command classes, starting with
    ''' MultiChannel.
    ''' </summary>
    Private Function FUNC_ID_SERIAL_API_APPL_NODE_INFORMATION(Optional Priority As Boolean = False) As ZW_Response_Frame_Keys

        'flag bits
        ' part of set_default
        'Mandatory supported Application level commands included in the NIF frames. 
        'This parameter MUST be a list of Generic Device Class’ mandatory supported
        'command classes as defined in [DEVICE CLASS] with the listening protocol capability specified
        'in [DEVICE CLASS] (Basic Device Class and the Generic Device Class is specified in [DEVICE
        'CLASS]). This parameter MUST include all mandatory command classes associated.
        'If Basic Device Class is 0x02 Static Controller or 0x01 Controller the bListening,
        'bOptionalFunctionality, bApplicationVersion and 
        'bApplicationSubVersion 
        'parameters MUST be ignored by the receiver and no command classes MUST be included in bNodeInfoCCLen
        'Byte 0: length of frame excluding length
        'Byte 1: Reserved
        'Byte 2: SET_APPLICATION_NODE_INFORMATION = 0x03 Function ID
        'Byte 3: bNodeInfoFlags 
        '    Bit 0: bPrimary - True: Primary controller 
        '    Bit 1...7: Reserved
        ' command Class 

        Dim Out As Byte()

        Dim Resp_Obj As Response_Frame_Object = Nothing

        Dim Resp_Key As New ZW_Response_Frame_Keys

        ' Clears the record of any controller command in progress before this frame is built.
        gControllerCommandBeingSent = Nothing
        gControllerBeingSent = ""

        Util.LogDebug("PROCEDURE: ApplicationNodeInformation - START", Nothing, "")
        Try
            Dim Add_CC_List As New List(Of Byte)

            Add_CC_List.Add(CByte(Zensys.ZWave.CommandClasses.Types.MultiChannel))

            ' Walks every command class enum value, skips No_Operation and MultiChannel, and adds
            ' each value that CCUse reports as supported. The Contains check keeps byte values
            ' that appear under more than one enum name from being added twice.
            For Each cmd As Zensys.ZWave.CommandClasses.Types In [Enum].GetValues(GetType(Zensys.ZWave.CommandClasses.Types))
                If (Convert.ToByte(cmd) = Zensys.ZWave.CommandClasses.Types.No_Operation) Then Continue For
                If (Convert.ToInt16(cmd) = Convert.ToInt16(Zensys.ZWave.CommandClasses.Types.MultiChannel)) Then Continue For ' already included
                If (CCUse.IsSupported(cmd)) Then
                    If (Add_CC_List.Contains(Convert.ToByte(cmd)) = False) Then Add_CC_List.Add(Convert.ToByte(cmd))
                End If
            Next

            ' The value 239 is always appended as the last list entry, after all supported
            ' classes.
            Add_CC_List.Add(239)

            ' The frame has 7 header bytes plus one per class. For example, 5 classes give ReDim
            ' Out(11), a 12-byte frame with Out(0) = 12, Out(6) = 5 and the classes in bytes 7 to
            ' 11.
            ReDim Out(6 + Add_CC_List.Count)

            Out(0) = Out.Length
            Out(1) = 0
            Out(2) = FUNC.SERIAL_API_APPL_NODE_INFORMATION
            Out(3) = Convert.ToByte(1 + 2) ' 1 for flag byte 2 for ccc 

            ' Bytes 4 and 5 depend on the controller library in use. Any library not named here
            ' gets listening 1 and optional functionality 1.
            Select Case m_LibType
                Case Libraries.Enhanced_232, Libraries.SerialAPI_Package_EFL_4
                    Out(4) = &H1 'listening flag for protocol version 4 
                    Out(5) = &H3 'OPTIONAL FUNCTIONALITY for protocol version 4
                Case Libraries.SerialAPI_Package_255_Beta2
                    Out(4) = &H2 'listening
                    Out(5) = &H1 'FrequentlyListeningRoutingSlave
                Case Else ' Published 6.81 or SerialApi_Package
                    Out(4) = &H1 'listening
                    Out(5) = &H1 'OptionalFunctionality
            End Select
            Out(6) = CByte(Add_CC_List.Count)

            Dim CommandClassSupported(Add_CC_List.Count - 1) As Byte
            CommandClassSupported = Add_CC_List.ToArray
            Array.Copy(CommandClassSupported, 0, Out, 7, CommandClassSupported.Length)

            Resp_Obj = New Response_Frame_Object
            Resp_Obj.FuncID = FUNC.SERIAL_API_APPL_NODE_INFORMATION
            Resp_Key.FuncID = Resp_Obj.FuncID
            Resp_Key.SendID = 0

            Resp_Obj.Outgoing = Out
            Resp_Obj.OutgoingLen = Out.Length
            ZWaveAPIEnqueue(Resp_Obj, Priority)

            Return Resp_Key

        Catch ex As Exception
            If Not Resp_Obj Is Nothing Then
                Resp_Obj.Error_Abort = True
                Return Resp_Key
            End If
        End Try

    End Function


    ''' <summary>
    ''' Writes a ZW_CONTROLLER_CHANGE frame with mode byte 5 and the caller's callback ID straight
    ''' to Transmit. This skips the queue and response tracking, so nothing can be awaited. A failed
    ''' write is only logged, and exceptions are swallowed.
    ''' </summary>
    Private Sub ControllerChangeProtocolWaitForFinish(FuncID As Byte)

        Dim Out(4) As Byte

        Try


            Out(0) = Out.Length
            Out(1) = 0
            Out(2) = FUNC.ZW_CONTROLLER_CHANGE
            Out(3) = 5
            Out(4) = FuncID

            If (Transmit(Out, Out.Length) = False) Then
                Util.LogError(": Error, Controller Change Protocol Finish signal failed to be sent - RESTART the controller at end of the operation.", Nothing, "")
            End If
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Same controller change frame with mode 5, but without a callback ID byte, sent directly
    ''' through Transmit with no response tracking.
    ''' </summary>
    Private Sub ControllerChangeProtocolTerminate()

        Dim Out(3) As Byte

        Try


            Out(0) = Out.Length
            Out(1) = 0
            Out(2) = FUNC.ZW_CONTROLLER_CHANGE
            Out(3) = 5


            If (Transmit(Out, Out.Length) = False) Then
                Util.LogError(": Error, Controller Change Protocol Terminate signal failed to be sent - RESTART the controller at end of the operation.", Nothing, "")
            End If
        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Sends ZW_SET_LEARN_MODE with mode 0 directly through Transmit to end learn mode. A failed
    ''' write is only logged, with a prompt to restart the controller.
    ''' </summary>
    Private Sub LearnModeProtocolTerminate()

        Dim Out(3) As Byte

        Try


            Out(0) = Out.Length
            Out(1) = 0
            Out(2) = FUNC.ZW_SET_LEARN_MODE
            Out(3) = 0


            If (Transmit(Out, Out.Length) = False) Then
                Util.LogError(": Error, Set Learn Mode Protocol Terminate signal failed to be sent - RESTART the controller at end of the operation.", Nothing, "")
            End If
        Catch ex As Exception
        End Try

    End Sub

#End Region

End Class

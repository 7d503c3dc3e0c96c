' Sends Z-Wave command frames to a node through the controller and can wait for the node's
' matching report. MASTER_Send_Data is the entry point. It validates the node and the frame's
' command class, picks the security mode, and can wrap the frame in a multi-channel or
' multi-instance header. It then calls MASTER_Send_Data_REAL and unwraps and checks the reply.
' MASTER_Send_Data_REAL can add CRC-16 encapsulation, transmits secure, plain or META, checks the
' transmit status and fetches the report through gZWave.GetReportBuf. Calls into
' MASTER_Send_Data_REAL are serialized by the shared MASTER_Send_Data_REAL_Busy flag: callers run
' MASTER_Send_Data_REAL_Busy_Check_Wait first and set the flag back to False afterwards.
Imports System.Text
Imports System.Threading
Imports Zensys.ZAppMsg
Imports Zensys.ZWave
Imports Devcodes = Zensys.ZWave.Devices.DevCodes

Partial Friend Class ZWaveAPI

#Region "Handling CRC16 Encapsulation"

    ''' <summary>
    ''' Rebuilds Frame as [CRC-16 encapsulation class, 0x01, original bytes..., CRC high, CRC low],
    ''' so the result is four bytes longer. The CRC covers the two header bytes and the payload but
    ''' not itself. Example: a 3-byte frame becomes 7 bytes, with the checksum in bytes 5 and 6.
    ''' Because Frame is ByRef, the caller's variable ends up pointing at the new array.
    ''' </summary>
    Friend Sub CRC16_Encapsulate(ByRef Frame() As Byte)

        ' A Nothing frame is left as Nothing, with no log entry.
        If (Frame Is Nothing) Then Exit Sub

        Try

            Dim CommandSeq() As Byte
            Dim CRC16 As Int16

            ' Upper bound Length+1 gives Length+2 slots: two header bytes followed by the payload.
            ReDim CommandSeq(0 To Frame.Length + 1)

            CommandSeq(0) = Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_CRC_16_ENCAP
            CommandSeq(1) = &H1

            Array.Copy(Frame, 0, CommandSeq, 2, Frame.Length)

            ' The checksum is computed before the array grows, so the two trailing bytes are not
            ' part of it.
            CRC16 = Zensys.Utils.Util.CalcCrc16(New List(Of Byte)(CommandSeq))

            ' Upper bound Length+3 adds two slots for the checksum and keeps the existing bytes.
            ReDim Preserve CommandSeq(Frame.Length + 2 + 0 + 1)
            ' The checksum is stored high byte first.
            CommandSeq(Frame.Length + 2) = (CRC16 And &HFF00) >> 8
            CommandSeq(Frame.Length + 3) = (CRC16 And &HFF)

            ' Frame is replaced only after the whole new sequence is built, so an exception
            ' earlier leaves the caller's frame unchanged and without a CRC.
            ReDim Frame(0 To CommandSeq.Length - 1)
            Array.Copy(CommandSeq, Frame, CommandSeq.Length)

        Catch ex As Exception

            ' A failure is only logged; the caller gets no signal and sends whatever Frame holds.
            Util.LogError("Exception applying CRC16 encapsulation to a frame: " & ex.Message, Nothing, "")

        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Sends one frame to the nodes in NodeList in a single controller request. It returns True
    ''' only when WaitForFinish finds the request and its response object is marked Complete. No
    ''' report from the nodes is awaited.
    ''' </summary>
    Friend Function MASTER_Send_Multicast(ByVal NodeCount As Byte, _
                                             ByVal NodeList() As Byte, _
                                             ByVal Frame() As Byte, _
                                             Optional ByVal SendHow As ZW_ControllerConst.transmit_options_values = ZW_ControllerConst.transmit_options_values.TRANSMIT_OPTION_AUTO_ROUTE, _
                                             Optional ByVal Priority As Boolean = False) As Boolean
        Dim lResponseFrameObject As Response_Frame_Object = Nothing

        Dim MulticastReturnSendID As ZW_ConstantsEnums.ZW_Response_Frame_Keys = FUNC_ID_ZW_SEND_DATA_MULTI(NodeList, Frame, SendHow, Priority)
        ' Both flags are True here, while the unicast path passes False, False.
        Dim IndexFound As Boolean = WaitForFinish(MulticastReturnSendID, "MASTER_Send_Multicast", True, True)
        If Not IndexFound Then Return False

        ' Response looks up the result by the same key that FUNC_ID_ZW_SEND_DATA_MULTI returned.
        lResponseFrameObject = Response(MulticastReturnSendID)
        If lResponseFrameObject IsNot Nothing Then
            Return lResponseFrameObject.Complete
        End If
        Return False
    End Function

    ''' <summary>
    ''' Performs one transmit and, if WaitForResponse is set, one wait for the node's report,
    ''' returning a SEND_DATA_Status. TRANSMIT_COMPLETE_OK means the transmit succeeded and, when
    ''' waiting, a report was found. RespFrame receives the report bytes, the text "ERROR" on some
    ''' failures, or stays Nothing. Callers take the busy flag through
    ''' MASTER_Send_Data_REAL_Busy_Check_Wait before calling.
    ''' </summary>
    Private Function MASTER_Send_Data_REAL(ByVal NodeID As Byte, _
                                     ByVal Frame() As Byte, _
                                     ByVal WaitForResponse As Boolean, _
                                     ByVal Resp_CC As Zensys.ZWave.CommandClasses.Types, _
                                     ByVal MoreMatch() As Byte, _
                                     ByRef RespFrame() As Byte, _
                                     ByVal META As Boolean, _
        Optional ByVal SendHow As ZW_ControllerConst.transmit_options_values = ZW_ControllerConst.transmit_options_values.TRANSMIT_NO_OPTIONS, _
        Optional ByVal Secure As ZW_ConstantsEnums.ZWSecureTrans = ZW_ConstantsEnums.ZWSecureTrans.Undefined, _
        Optional ByVal CRC16 As ZW_ConstantsEnums.ZWCRC16Trans = ZW_ConstantsEnums.ZWCRC16Trans.Undefined, _
        Optional ByVal Priority As Boolean = False) As ZW_ControllerConst.SEND_DATA_Status

        ' TRANSMIT_NO_OPTIONS, which is also the default, is treated as a request for NormalTX.
        If SendHow = ZW_ControllerConst.transmit_options_values.TRANSMIT_NO_OPTIONS Then SendHow = NormalTX

        Dim lResponseFrameObject As Response_Frame_Object = Nothing
        Dim iReturnSendID As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim SDATA_SEND_SRET As ZW_ControllerConst.SEND_DATA_Status = ZW_ControllerConst.SEND_DATA_Status.Unset

        If Frame Is Nothing Then Return ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL

        Dim CMD_CC As Byte
        Try
            CMD_CC = Frame(1)
        Catch
            CMD_CC = &HFE
        End Try
        Dim CMD_Class As Zensys.ZWave.CommandClasses.Types = 0
        Try
            ' Frame(0) is the command class; an empty frame falls back to 0xFE. Any value not
            ' defined in CommandClasses.Types stops the call with RESPONSE_ERROR before anything
            ' is transmitted.
            CMD_Class = Frame(0)
        Catch
            CMD_Class = &HFE
        End Try
        If Not System.Enum.IsDefined(GetType(Zensys.ZWave.CommandClasses.Types), CMD_Class) Then Return ZW_ControllerConst.SEND_DATA_Status.RESPONSE_ERROR

        ' RespFrame is ByRef, so any return that doesn't set it leaves the caller with Nothing.
        ' That includes the successful no-wait returns, which the multi-instance path of
        ' MASTER_Send_Data turns into True.
        RespFrame = Nothing 'Need a NEW response frame
        Dim AttemptCNT As Integer = 0

        Dim ZWDevice As clsZWaveDevice = Nothing
        Dim DevString As String = " node " & NodeID.ToString & "."
        If gDeviceDebug Then Util.LogInfo(": Sending to node " & NodeID.ToString & " (" & Secure.ToString & ") CC=" & CMD_Class.ToString, Nothing, "")

        Try

            Try
                ' The device lookup only feeds the DevString label, so a failed lookup is not
                ' treated as an error.
                ZWDevice = gZWave.Find_Root_Device_Using_ZWave_NodeID(NodeID)
            Catch
                ZWDevice = Nothing
            End Try

            If ZWDevice IsNot Nothing Then DevString = " " & Util.DeviceName(ZWDevice) & "."

            If gDebugLog Then Util.LogDebug(": Attempt " & AttemptCNT.ToString & " sending to node " & NodeID.ToString & " (" & Secure.ToString & ")", Nothing, "")

            ' CRC wrapping happens after the command class was checked on the unwrapped frame.
            ' Frame is ByVal here, so only this routine's reference is replaced and the caller's
            ' array is untouched. When MASTER_Send_Data has added an endpoint header, the CRC
            ' wraps outside it, and in the secure path the wrapped frame is what ZW_SendDataSecure
            ' receives.
            If CRC16 = ZW_ConstantsEnums.ZWCRC16Trans.CRC16 Then CRC16_Encapsulate(Frame)

            ' A secure send returns its status directly, with no send ID to wait on.
            If Secure = ZW_ConstantsEnums.ZWSecureTrans.Secure Then

                Try
                    ' Any exception from the secure send counts as TRANSMIT_COMPLETE_FAIL.
                    SDATA_SEND_SRET = ZW_SendDataSecure(NodeID, Frame, Frame.Length, META)
                Catch
                    SDATA_SEND_SRET = ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL
                End Try

                If SDATA_SEND_SRET = ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_OK Then
                    'CHECK RESPONSE PARAMETERS
                    If WaitForResponse And Not System.Enum.IsDefined(GetType(Zensys.ZWave.CommandClasses.Types), Resp_CC) Then Return ZW_ControllerConst.SEND_DATA_Status.RESPONSE_ERROR
                    ' Without a wait the call ends here with success. With a wait, the check just
                    ' above has already rejected a Resp_CC not in CommandClasses.Types, even
                    ' though the message was sent.
                    If Not WaitForResponse Then Return ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_OK
                    'CONTINUE
                Else
                    ' The "ERROR" bytes in RespFrame mark a failed secure send; the real status is
                    ' still returned.
                    RespFrame = System.Text.Encoding.Default.GetBytes("ERROR")
                    Return SDATA_SEND_SRET
                End If

            Else

                If META Then
                    ' Both sends return a key that pairs a function ID with a send ID;
                    ' WaitForFinish and Response later use it to find this request's result.
                    iReturnSendID = FUNC_ID_ZW_SEND_DATA_META(NodeID, Frame, SendHow, Priority, False)
                Else
                    iReturnSendID = FUNC_ID_ZW_SEND_DATA(NodeID, Frame, SendHow, Priority, False)
                End If

                ' A function ID outside the FUNC enum, or a send ID below 1, means there is no
                ' queued request to wait for, so the call stops with RESPONSE_ERROR.
                If Not System.Enum.IsDefined(GetType(Zensys.ZWave.Enums.FUNC), iReturnSendID.FuncID) Then
                    If gDebugLog Then Util.LogDebug(": MSDR Return-FUNC: Node=" & NodeID.ToString & ", Meta=" & META.ToString & ", FAIL: FUNC is INVALID", Nothing, "")
                    Return ZW_ControllerConst.SEND_DATA_Status.RESPONSE_ERROR
                End If

                If iReturnSendID.SendID < 1 Then
                    If gDebugLog Then Util.LogDebug(": MSDR Return-SID: Node=" & NodeID.ToString & ", Meta=" & META.ToString & ", FAIL: SendID is INVALID", Nothing, "")
                    Return ZW_ControllerConst.SEND_DATA_Status.RESPONSE_ERROR
                End If

                Try
                    ' If WaitForFinish reports False but a response object exists anyway, that
                    ' object's flags below decide the outcome; only a missing object ends the call
                    ' here.
                    Dim iResult As Boolean = WaitForFinish(iReturnSendID, "MASTER_Send_Data_REAL", False, False)
                    If iResult = False Then
                        lResponseFrameObject = Response(iReturnSendID)
                        If lResponseFrameObject Is Nothing Then
                            If gDebugLog Then Util.LogDebug(": MSDR Return: Node=" & NodeID.ToString & ", Meta=" & META.ToString & ", FAIL: WaitForFinish", Nothing, "")
                            Return ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL
                        End If
                    Else
                        lResponseFrameObject = Response(iReturnSendID)
                        If lResponseFrameObject Is Nothing Then
                            If gDebugLog Then Util.LogDebug(": MSDR Return: Node=" & NodeID.ToString & ", Meta=" & META.ToString & ", FAIL: WaitForFinish Return NOTHING", Nothing, "")
                            Return ZW_ControllerConst.SEND_DATA_Status.RESPONSE_ERROR
                        End If
                    End If
                Catch
                    'Not good
                End Try

                ' The response object decides the outcome. Complete, not aborted and OK either
                ' continues to the report wait or, with no wait, returns OK. Error_Abort or an
                ' incomplete send fails. A completed send with any other status returns that
                ' status; for example, TRANSMIT_COMPLETE_NO_ACK comes back as NO_ACK, not a
                ' generic failure.
                If (lResponseFrameObject.Complete = True) And (lResponseFrameObject.Error_Abort = False) And _
                   (lResponseFrameObject.StatusReturn.SEND_DATA_Status = ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_OK) Then
                    'CHECK RESPONSE PARAMETERS
                    If Not WaitForResponse Then
                        If gDebugLog Then Util.LogDebug(": MSDR Return: Node=" & NodeID.ToString & ", Meta=" & META.ToString & ", Status: " & lResponseFrameObject.StatusReturn.SEND_DATA_Status.ToString, Nothing, "")
                        Return lResponseFrameObject.StatusReturn.SEND_DATA_Status
                    End If
                    'CONTINUE
                ElseIf lResponseFrameObject.Error_Abort = True Then
                    If gDebugLog Then Util.LogDebug(": MSDR Return: Node=" & NodeID.ToString & ", Meta=" & META.ToString & ", FAIL: Error_Abort", Nothing, "")
                    Return ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL
                ElseIf lResponseFrameObject.Complete = False Then
                    If gDebugLog Then Util.LogDebug(": MSDR Return: Node=" & NodeID.ToString & ", Meta=" & META.ToString & ", FAIL: Not Complete", Nothing, "")
                    Return ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL
                Else
                    ' The listed failure statuses and NOROUTE pass straight through. Any other
                    ' unexpected status first cancels the controller's pending send with
                    ' FUNC_ID_ZW_SEND_DATA_ABORT.
                    Select Case lResponseFrameObject.StatusReturn.SEND_DATA_Status
                        Case ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_NO_ACK, ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL, ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_ROUTING_NOT_IDLE, _
                       ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_HOP_0_FAIL, ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_HOP_1_FAIL, _
                       ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_HOP_2_FAIL, ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_HOP_3_FAIL, _
                       ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_HOP_4_FAIL, ZW_ControllerConst.SEND_DATA_Status.RESPONSE_ERROR
                            Return lResponseFrameObject.StatusReturn.SEND_DATA_Status
                        Case ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_NOROUTE
                            Return ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_NOROUTE
                        Case Else
                            FUNC_ID_ZW_SEND_DATA_ABORT() 'Some other value... Drop Out!
                            Return lResponseFrameObject.StatusReturn.SEND_DATA_Status
                    End Select
                End If

                ' Same Resp_CC guard as the secure path, applied after a confirmed transmit, so a
                ' bad expected class fails even though the node already received the frame.
                If WaitForResponse = True And Not System.Enum.IsDefined(GetType(Zensys.ZWave.CommandClasses.Types), Resp_CC) Then
                    If gDebugLog Then Util.LogDebug(": MSDR Return: Node=" & NodeID.ToString & ", Meta=" & META.ToString & ", FAIL: Wait w/Bad Resp CC", Nothing, "")
                    Return ZW_ControllerConst.SEND_DATA_Status.RESPONSE_ERROR 'And we were supposed to hear something! (Unexpected response.)
                End If
                'Else we can continue onto the next step
                '***

            End If

        Catch ex As Exception
            ' Util.Erl adds a location marker to the log; any exception during the send stage ends
            ' as TRANSMIT_COMPLETE_FAIL.
            Util.LogError(": Exception (" & Util.Erl().ToString & ") sending data to node " & NodeID.ToString & " : " & ex.Message, Nothing, "")
            Return ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL
        End Try

        '***

        Try

            ' Second stage: the message is out and a report is wanted. GetReportBuf is asked for
            ' the node's report of class Resp_CC with the MoreMatch bytes, and only a non-Nothing
            ' buffer counts as success.
            If Secure = ZW_ConstantsEnums.ZWSecureTrans.Secure Then

                If gDebugLog Then
                    Util.LogDebug(": ++++++++++++++++++++++++++++++++", Nothing, "")
                    Util.LogDebug(":    Sent SECURE message (and now waiting for response) to node " & NodeID.ToString & ", Class=" & CMD_Class.ToString & ", Data=" & Debug_Frame(Frame), Nothing, "")
                    Util.LogDebug(": ++++++++++++++++++++++++++++++++", Nothing, "")
                End If

                ' When the sent frame itself is of the security class, GetReportBuf is called with
                ' True as its last argument.
                If CMD_Class = Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SECURITY Then
                    RespFrame = gZWave.GetReportBuf(NodeID, Resp_CC, MoreMatch, True)
                Else
                    ' A secure send of a non-security command whose expected reply is named as the
                    ' security class is redirected to wait for a report in the sent command's own
                    ' class, with True as the last argument. Example: sending a class X get with
                    ' Resp_CC = COMMAND_CLASS_SECURITY waits for a class X report instead.
                    If Resp_CC = Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SECURITY And CMD_Class <> Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SECURITY Then
                        Util.LogDebug(": CORRECTION TO FUNC_ID ISSUED!", Nothing, "")
                        RespFrame = gZWave.GetReportBuf(NodeID, CMD_Class, MoreMatch, True)
                    Else
                        RespFrame = gZWave.GetReportBuf(NodeID, Resp_CC, MoreMatch, False)
                    End If
                End If

                ' No report turns into RESPONSE_ERROR with "ERROR" in RespFrame, even though the
                ' transmit itself succeeded.
                If RespFrame IsNot Nothing Then Return ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_OK

                RespFrame = System.Text.Encoding.Default.GetBytes("ERROR")
                Return ZW_ControllerConst.SEND_DATA_Status.RESPONSE_ERROR

            Else

                ' Plain sends pass True to GetReportBuf only when the sent frame is of the
                ' security class; there is no class redirection here.
                If CMD_Class = Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SECURITY Then
                    RespFrame = gZWave.GetReportBuf(NodeID, Resp_CC, MoreMatch, True)
                Else
                    RespFrame = gZWave.GetReportBuf(NodeID, Resp_CC, MoreMatch, False)
                End If

                If RespFrame IsNot Nothing Then Return ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_OK
                RespFrame = System.Text.Encoding.Default.GetBytes("ERROR")
                Return ZW_ControllerConst.SEND_DATA_Status.RESPONSE_ERROR

            End If

        Catch te As ThreadAbortException
            'SKIP NOW!
            Exit Try
        Catch ex As Exception
            Util.LogError(": Sending Z-Wave data (A-" & Util.Erl().ToString & "): " & ex.Message, Nothing, "")
            Return ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL
        End Try

        ' Reached when the ThreadAbortException handler leaves the Try through Exit Try without
        ' logging.
        Return ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL

    End Function

    ''' <summary>
    ''' Guards the check-and-set of MASTER_Send_Data_REAL_Busy so that two callers can't both see it
    ''' clear and both claim it.
    ''' </summary>
    Private ReadOnly MASTER_Send_Data_REAL_Busy_Lock As New Object

    ''' <summary>
    ''' Blocks until the busy flag is clear, then sets it, giving the caller ownership of
    ''' MASTER_Send_Data_REAL. The lock stays held while polling every 10 ms, so other callers queue
    ''' on the lock rather than on the flag. The owner sets the flag back to False without taking
    ''' the lock, and until it does, every later sender keeps waiting.
    ''' </summary>
    Private Sub MASTER_Send_Data_REAL_Busy_Check_Wait()
        SyncLock MASTER_Send_Data_REAL_Busy_Lock
            If MASTER_Send_Data_REAL_Busy Then
                'Wait for Completion
                Do
                    System.Threading.Thread.Sleep(10)
                Loop Until MASTER_Send_Data_REAL_Busy = False
                ' The flag is claimed inside the lock, so no other waiter can slip in between the
                ' flag clearing and this set.
                MASTER_Send_Data_REAL_Busy = True
            Else
                'Set Busy Flag
                MASTER_Send_Data_REAL_Busy = True
            End If
        End SyncLock
    End Sub

    '***

    Friend Function MASTER_Send_Data(ByVal NodeID As Byte, _
                                     ByVal Endpoint_Instance As Integer, _
                                     ByVal Frame() As Byte, _
                                     ByVal WaitForResponse As Boolean, _
                                     ByVal Resp_CC As Zensys.ZWave.CommandClasses.Types, _
                                     Optional ByVal MoreMatch() As Byte = Nothing, _
                                     Optional ByRef RespFrame() As Byte = Nothing, _
                                     Optional ByVal META As Boolean = False, _
                                     Optional ByVal Secure As ZW_ConstantsEnums.ZWSecureTrans = ZW_ConstantsEnums.ZWSecureTrans.Undefined, _
                                     Optional ByVal CRC16 As ZW_ConstantsEnums.ZWCRC16Trans = ZW_ConstantsEnums.ZWCRC16Trans.Undefined, _
                                     Optional ByVal SendHow As ZW_ControllerConst.transmit_options_values = _
                    ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, _
                              Optional ByVal Priority As Boolean = False) As Boolean

        ' Entry point for a unicast send. It returns True only when the transmit succeeds and, if
        ' a reply was wanted, a matching report arrived; the reply goes to RespFrame. With
        ' Endpoint_Instance above 0 and META False, the frame is wrapped for an endpoint or
        ' instance, and the reply is unwrapped and checked here. Otherwise the frame goes to
        ' MASTER_Send_Data_REAL unchanged. Each path takes the busy flag just before that call and
        ' releases it just after.
        Try

            ' Same NormalTX substitution as in MASTER_Send_Data_REAL, needed here because this
            ' method's own default differs.
            If SendHow = ZW_ControllerConst.transmit_options_values.TRANSMIT_NO_OPTIONS Then SendHow = NormalTX

            ' Node 0xFF skips ValidNode; any other ID must pass it, or the call returns False
            ' without sending.
            If NodeID <> &HFF Then
                If Not ZWave_Utils.ValidNode(NodeID) Then Return False
            End If

            Dim UseMultiChannelCmd As Boolean = False

            Dim CMD_CC As Byte
            Try
                ' CMD_CC and CMD_Class come from the unwrapped frame, so the security choice below
                ' follows the inner command even when an endpoint header is added later.
                CMD_CC = Frame(1)
            Catch
                CMD_CC = &HFE
            End Try
            Dim CMD_Class As Zensys.ZWave.CommandClasses.Types = 0
            Try
                CMD_Class = Frame(0)
            Catch
                CMD_Class = &HFE
            End Try
            ' A frame whose first byte is not a defined command class returns False without
            ' sending.
            If Not System.Enum.IsDefined(GetType(Zensys.ZWave.CommandClasses.Types), CMD_Class) Then Return False

            Dim SDATA_SEND_SRET As ZW_ControllerConst.SEND_DATA_Status = ZW_ControllerConst.SEND_DATA_Status.Unset
            Dim Node As clsZWaveDevice = Nothing

            ' Endpoint support is decided per node from MyNetwork. Channel means multi-channel
            ' encapsulation, Unknown asks the node through Get_Channel_Supported, and any other
            ' status uses the multi-instance format.
            If (META = False) And (Endpoint_Instance > 0) Then
                If MyNetwork.Multi_Channel(NodeID) = ZW_ConstantsEnums.Multi_Channel_Status.Unknown Then
                    UseMultiChannelCmd = gZWave.Get_Channel_Supported(NodeID, False)
                ElseIf MyNetwork.Multi_Channel(NodeID) = ZW_ConstantsEnums.Multi_Channel_Status.Channel Then
                    UseMultiChannelCmd = True
                Else
                    UseMultiChannelCmd = False
                End If
            End If

            ' Only an Undefined mode is resolved here. It starts as UnSecured and is handed to
            ' MASTER_Send_Data_Set_Security with the command and class; node 0xFF stays UnSecured.
            If Secure = ZW_ConstantsEnums.ZWSecureTrans.Undefined Then
                Secure = ZW_ConstantsEnums.ZWSecureTrans.UnSecured
                If NodeID <> &HFF Then MASTER_Send_Data_Set_Security(NodeID, CMD_CC, CMD_Class, Secure)
            End If

            Dim Multi_RespFrame() As Byte = Nothing

            If (META = False) And (Endpoint_Instance > 0) Then 'Multi-Channel
                If UseMultiChannelCmd Then
                    If Endpoint_Instance < 1 Then
                        Util.LogDebug("Multi Channel Command called with an invalid endpoint for node " & NodeID.ToString, Nothing, "")
                        Return False
                    End If
                    If Frame Is Nothing Then
                        Util.LogDebug("Multi Channel Command called with an invalid payload for node " & NodeID.ToString, Nothing, "")
                        Return False
                    End If
                    If Frame.Length < 2 Then
                        Util.LogDebug("Multi Channel Command called with an invalid length payload for node " & NodeID.ToString, Nothing, "")
                        Return False
                    End If
                    Try
                        ' The new frame is four bytes longer: fixed bytes 0x60, 0x0D, 0x01, then
                        ' the endpoint, then the original frame. Example: [0x25, 0x02] for
                        ' endpoint 2 becomes [0x60, 0x0D, 0x01, 0x02, 0x25, 0x02]; endpoint 130 is
                        ' sent as 2.
                        Dim newFrame(0 To Frame.Length + 3) As Byte
                        newFrame(0) = &H60
                        newFrame(1) = &HD
                        newFrame(2) = &H1
                        ' Only the low seven bits of the endpoint are sent; the top bit is
                        ' the bit-address flag.
                        newFrame(3) = Endpoint_Instance And &H7F
                        Array.Copy(Frame, 0, newFrame, 4, Frame.Length)
                        Dim _Resp_Type As Zensys.ZWave.CommandClasses.Types = Frame(0)
                        Dim FMM() As Byte
                        If MoreMatch Is Nothing Then
                            ReDim FMM(0 To 3)
                        ElseIf MoreMatch.Length < 1 Then
                            ReDim FMM(0 To 3)
                        Else
                            ReDim FMM(0 To 3 + MoreMatch.Length)
                        End If
                        FMM(0) = &HD
                        FMM(1) = Endpoint_Instance
                        FMM(2) = 0
                        FMM(3) = Resp_CC
                        If (MoreMatch IsNot Nothing) Then
                            If MoreMatch.Length > 0 Then
                                For i As Integer = 0 To MoreMatch.Length - 1
                                    FMM(4 + i) = MoreMatch(i)
                                Next
                            End If
                        End If
                        ' The caller's expected class and match bytes are set aside.
                        ' MASTER_Send_Data_REAL instead waits for a COMMAND_CLASS_MULTI_CHANNEL_V2
                        ' report whose first match byte is 0x0D, and the saved values are checked
                        ' against the unwrapped reply afterwards.
                        Dim _mResp_Type As Zensys.ZWave.CommandClasses.Types = Resp_CC
                        Dim _mMoreMatch() As Byte = MoreMatch
                        ReDim MoreMatch(0 To 0)
                        MoreMatch(0) = &HD
                        ' The busy flag is taken immediately before this call and cleared
                        ' immediately after it.
                        MASTER_Send_Data_REAL_Busy_Check_Wait()
                        SDATA_SEND_SRET = MASTER_Send_Data_REAL(NodeID, newFrame, WaitForResponse, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_MULTI_CHANNEL_V2, MoreMatch, Multi_RespFrame, META, SendHow, Secure, CRC16, Priority)
                        MASTER_Send_Data_REAL_Busy = False
                        If SDATA_SEND_SRET <> ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_OK Then
                            If gDebugLog Then Util.LogDebug("MSD Return: Node=" & NodeID.ToString & ", FAIL: SS=" & SDATA_SEND_SRET.ToString, Nothing, "")
                            Return False
                        End If
                        ' Without a wait, MASTER_Send_Data_REAL leaves the buffer Nothing, so the
                        ' call returns True with RespFrame Nothing.
                        RespFrame = Multi_RespFrame
                        If WaitForResponse = False Then Return True 'No need to continue here!
                        If Multi_RespFrame IsNot Nothing Then
                            ' A reply of five bytes or fewer is handed back still wrapped and
                            ' counts as success.
                            If Multi_RespFrame.Length > 5 Then
                                Dim Resp_MoreMatch() As Byte = _mMoreMatch

                                ' Upper bound Length-5 makes RespFrame Length-4 bytes, dropping
                                ' the first four bytes of the wrapped reply. Example: a 9-byte
                                ' reply yields bytes 4 to 8, and byte 4 must equal the original
                                ' Resp_CC.
                                ReDim RespFrame(0 To (Multi_RespFrame.Length - 5))
                                Array.Copy(Multi_RespFrame, 4, RespFrame, 0, RespFrame.Length)
                                If RespFrame(0) = _mResp_Type Then
                                    'Commandclass is Correct
                                    'Confirm more match
                                    If (Resp_MoreMatch IsNot Nothing) Then
                                        If Resp_MoreMatch.Length > 0 Then
                                            Dim MMA(0 To Resp_MoreMatch.Length - 1) As Byte
                                            ' MoreMatch is compared with the bytes just after the
                                            ' command class. A MoreMatch longer than the rest of
                                            ' the reply makes Array.Copy throw, which the Catch
                                            ' turns into False.
                                            Array.Copy(RespFrame, 1, MMA, 0, Resp_MoreMatch.Length)
                                            For i2 As Integer = 0 To MMA.Length - 1
                                                If MMA(i2) <> Resp_MoreMatch(i2) Then Return False
                                            Next
                                            Return True
                                        End If
                                    End If
                                    'Indeed it is
                                    Return True
                                Else
                                    'Doesn't match...
                                    Return False
                                End If
                            Else
                                'Null length
                                Return True
                            End If
                        End If
                        Return True
                    Catch ex As Exception
                        ' Any exception while wrapping, sending or unwrapping gives False.
                        Return False
                    End Try
                Else 'MultiInstanceCmd!
                    If Endpoint_Instance < 1 Then
                        Util.LogDebug("Multi Instance Command called with an invalid instance for node " & NodeID.ToString, Nothing, "")
                        Return False
                    End If
                    If Frame Is Nothing Then
                        Util.LogDebug("Multi Instance Command called with an invalid payload for node " & NodeID.ToString, Nothing, "")
                        Return False
                    End If
                    If Frame.Length < 2 Then
                        Util.LogDebug("Multi Instance Command called with an invalid length payload for node " & NodeID.ToString, Nothing, "")
                        Return False
                    End If
                    Try
                        ' The multi-instance frame is three bytes longer: 0x60, 0x06, the
                        ' instance, then the original frame. Example: [0x25, 0x02] for instance 3
                        ' becomes [0x60, 0x06, 0x03, 0x25, 0x02]. CByte throws for an instance
                        ' above 255, which ends in False.
                        Dim newFrame(0 To Frame.Length + 2) As Byte
                        newFrame(0) = &H60
                        newFrame(1) = &H6
                        newFrame(2) = CByte(Endpoint_Instance)
                        Array.Copy(Frame, 0, newFrame, 3, Frame.Length)
                        ' Same set-aside of the match values as the multi-channel path, here
                        ' waiting for a COMMAND_CLASS_MULTI_INSTANCE report with match byte 0x06.
                        Dim _mResp_Type As Zensys.ZWave.CommandClasses.Types = Resp_CC
                        Dim _mMoreMatch() As Byte = MoreMatch
                        ReDim MoreMatch(0 To 0)
                        MoreMatch(0) = &H6
                        MASTER_Send_Data_REAL_Busy_Check_Wait()
                        SDATA_SEND_SRET = MASTER_Send_Data_REAL(NodeID, newFrame, WaitForResponse, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_MULTI_INSTANCE, MoreMatch, Multi_RespFrame, META, SendHow, Secure, CRC16, Priority)
                        MASTER_Send_Data_REAL_Busy = False
                        If SDATA_SEND_SRET <> ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_OK Then Return False
                        ' There is no early exit for WaitForResponse False. MASTER_Send_Data_REAL
                        ' then leaves Multi_RespFrame Nothing, and the no-data branch returns
                        ' True.
                        RespFrame = Multi_RespFrame
                        If (Multi_RespFrame IsNot Nothing) Then
                            If Multi_RespFrame.Length > 5 Then
                                Dim Resp_MoreMatch() As Byte = _mMoreMatch

                                ' Upper bound Length-4 makes RespFrame Length-3 bytes, dropping
                                ' three header bytes. Example: a 7-byte reply yields bytes 3 to 6;
                                ' byte 3 must equal the original Resp_CC.
                                ReDim RespFrame(0 To (Multi_RespFrame.Length - 4))
                                Array.Copy(Multi_RespFrame, 3, RespFrame, 0, RespFrame.Length)
                                If RespFrame(0) = _mResp_Type Then
                                    ' Byte 2 of the wrapped reply holds the instance, the same
                                    ' position used when sending, so a report from a different
                                    ' instance returns False.
                                    If (Multi_RespFrame(2) = Endpoint_Instance) Then
                                        'Commandclass and Instance is Correct
                                        'Confirm more match
                                        If (Resp_MoreMatch IsNot Nothing) Then
                                            If Resp_MoreMatch.Length > 0 Then
                                                Dim MMA(0 To Resp_MoreMatch.Length - 1) As Byte
                                                Array.Copy(RespFrame, 1, MMA, 0, Resp_MoreMatch.Length)
                                                For i2 As Integer = 0 To MMA.Length - 1
                                                    If MMA(i2) <> Resp_MoreMatch(i2) Then Return False
                                                Next
                                                Return True
                                            End If
                                        End If
                                        'Indeed it is
                                        Return True
                                    Else
                                        'Instance is wrong...
                                        Return False
                                    End If
                                Else
                                    'Something doesn't match...
                                    Return False
                                End If
                            Else
                                'Null length
                                Return True
                            End If
                        Else
                            'No data to process
                            Return True
                        End If
                    Catch ex As Exception
                        Return False
                    End Try
                End If
            End If

            ' Plain path, reached when META is True or Endpoint_Instance is 0 or less. The frame
            ' and the caller's Resp_CC and MoreMatch go to MASTER_Send_Data_REAL unchanged, and
            ' RespFrame is filled directly.
            MASTER_Send_Data_REAL_Busy_Check_Wait()

            SDATA_SEND_SRET = MASTER_Send_Data_REAL(NodeID, Frame, WaitForResponse, Resp_CC, MoreMatch, RespFrame, META, SendHow, Secure, CRC16, Priority)

            MASTER_Send_Data_REAL_Busy = False

            ' Any status other than TRANSMIT_COMPLETE_OK, including RESPONSE_ERROR from a missing
            ' report, becomes False; the detailed status is not passed back.
            If SDATA_SEND_SRET <> ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_OK Then Return False

            Return True

        Catch ex As Exception
            ' Releasing the flag on any exception keeps later senders from waiting on it forever.
            MASTER_Send_Data_REAL_Busy = False
            If gDebugLog Then Util.LogDebug(">>>>>>>>> MASTER SEND EXCEPTION <<<<<<<<<< : " & ex.Message, Nothing, "")
            Return False
        End Try

        Return False

    End Function

End Class

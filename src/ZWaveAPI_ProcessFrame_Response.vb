' Turns Z-Wave serial API response frames into updates on pending request entries.
' ProcessFrame_Response reads byte 2 as the function ID and passes the frame, tagged RR.Response,
' to the matching RR_ handler. Each handler here first looks up its entry in the shared Response
' table through ResponseKey, and drops the frame if the entry is absent, so the sender must
' register that entry before the reply arrives. A handler then fills in the entry's Frame,
' returned bytes and Received, Complete or Error_Abort flags, and stores it back. For the
' two-stage commands (network update, node info) the Response only sets Received, and a later
' Request frame decides completion.
Imports System.IO.Ports
Imports System.Xml.Serialization
Imports Zensys.ZWave.Enums
Partial Friend Class ZWaveAPI

#Region "Process Response Frame"
    ''' <summary>
    ''' Central router for Response-type frames: the function ID at index 2 picks a handler, and
    ''' every branch passes RR.Response so the handlers take their Response path.
    ''' </summary>
    Private Sub ProcessFrame_Response(ByVal frame() As Byte)

        ' Nothing and frames shorter than 3 bytes are dropped without logging, because index 2
        ' must exist before the Select can read the function ID.
        If frame Is Nothing Then Exit Sub
        If frame.Length < 3 Then Exit Sub

        ' This trace is gated on gDebugLog, while the unknown-ID message in Case Else below is
        ' logged unconditionally.
        If gDebugLog Then Util.LogDebug("Process response frame")
        Select Case frame(2)

            Case FUNC.ZW_GET_VERSION '0x15 (21)
                RR_ZW_GET_VERSION(ZW_ControllerConst.RR.Response, frame)
            Case FUNC.ZW_STORE_NODEINFO ' 0x83 (131)
                RR_ZW_STORE_NODEINFO(ZW_ControllerConst.RR.Response, frame)
            Case FUNC.ZW_ARE_NODES_NEIGHBOURS ' 0xBC (188)
                RR_ZW_ARE_NODES_NEIGHBORS(ZW_ControllerConst.RR.Response, frame)
            Case FUNC.ZW_IS_FAILED_NODE_ID ' 0x62
                RR_ZW_IS_FAILED_NODE(ZW_ControllerConst.RR.Response, frame)
            Case FUNC.ZW_IS_NODE_WITHIN_DIRECT_RANGE ' 0x5D
                RR_ZW_IS_NODE_WITHIN_DIRECT_RANGE(ZW_ControllerConst.RR.Response, frame)
            Case FUNC.ZW_GET_NEIGHBOR_COUNT '0xBB
                RR_ZW_GET_NEIGHBOR_COUNT(ZW_ControllerConst.RR.Response, frame)
            Case FUNC.ZW_ASSIGN_RETURN_ROUTE ' 0x46
                RR_ZW_ASSIGN_RETURN_ROUTE(ZW_ControllerConst.RR.Response, frame)
            Case FUNC.ZW_ASSIGN_SUC_RETURN_ROUTE ' 0x51
                RR_ZW_ASSIGN_SUC_RETURN_ROUTE(ZW_ControllerConst.RR.Response, frame)
            Case FUNC.ZW_GET_SUC_NODE_ID ' 0x56
                RR_ZW_GET_SUC_NODE_ID(ZW_ControllerConst.RR.Response, frame)
            Case FUNC.ZW_GET_LAST_WORKING_ROUTE ' 0x92
                RR_ZW_GET_LAST_WORKING_ROUTE(ZW_ControllerConst.RR.Response, frame)
            Case FUNC.ZW_SET_LAST_WORKING_ROUTE ' 0x93
                RR_ZW_SET_LAST_WORKING_ROUTE(ZW_ControllerConst.RR.Response, frame)
            Case FUNC.ZW_DELETE_RETURN_ROUTE ' 0x47
                RR_ZW_DELETE_RETURN_ROUTE(ZW_ControllerConst.RR.Response, frame)
            Case FUNC.ZW_DELETE_SUC_RETURN_ROUTE ' 0x55
                RR_ZW_DELETE_SUC_RETURN_ROUTE(ZW_ControllerConst.RR.Response, frame)
            Case FUNC.SERIAL_API_GET_CAPABILITIES ' 0x7
                RR_SERIAL_API_GET_CAPABILITIES(ZW_ControllerConst.RR.Response, frame)

            Case FUNC.ZW_GET_CONTROLLER_CAPABILITIES ' 0x5
                RR_ZW_GET_CONTROLLER_CAPABILITIES(ZW_ControllerConst.RR.Response, frame)

            Case FUNC.ZW_RF_POWER_LEVEL_SET ' 0x17
                RR_ZW_RF_POWER_LEVEL_SET(ZW_ControllerConst.RR.Response, frame)
            Case FUNC.ZW_GET_RANDOM '0x1c
                RR_ZW_GET_RANDOM(ZW_ControllerConst.RR.Response, frame)
            Case FUNC.ZW_RF_POWER_LEVEL_GET ' 0xBA
                RR_ZW_RF_POWER_LEVEL_GET(ZW_ControllerConst.RR.Response, frame)
            Case FUNC.ZW_REMOVE_FAILED_NODE_ID ' 0x61
                ' Remove-failed-node and replace-failed-node share one handler; the Boolean is
                ' False here and True in the next case, which marks the replace variant.
                RR_ZW_REMOVE_FAILED_NODE_ID(ZW_ControllerConst.RR.Response, frame, False)
            Case FUNC.ZW_REPLACE_FAILED_NODE ' 0x63
                RR_ZW_REMOVE_FAILED_NODE_ID(ZW_ControllerConst.RR.Response, frame, True)
            Case FUNC.ZW_REMOVE_NODE_FROM_NETWORK ' 0x4B
                RR_ZW_REMOVE_NODE_FROM_NETWORK(ZW_ControllerConst.RR.Response, frame)
            Case FUNC.ZW_SET_LEARN_MODE ' 0x50
                RR_ZW_SET_LEARN_MODE(ZW_ControllerConst.RR.Response, frame)
            Case FUNC.ZW_SEND_SUC_ID ' 0x57
                RR_ZW_SendSUCID(ZW_ControllerConst.RR.Response, frame)
            Case FUNC.ZW_SET_SUC_NODE_ID ' 0x54
                RR_ZW_SET_SUC_NODEID(ZW_ControllerConst.RR.Response, frame)
            Case FUNC.ZW_GET_NODE_PROTOCOL_INFO '0x41
                RR_ZW_GET_NODE_PROTOCOL_INFO(ZW_ControllerConst.RR.Response, frame)
            Case FUNC.ZW_SEND_DATA ' 0x13
                ' The three send-data variants (plain, meta, multi) share RR_ZW_SEND_DATA, and the
                ' SDMetaMulti value tells it which command produced the reply.
                RR_ZW_SEND_DATA(ZW_ControllerConst.RR.Response, frame, ZW_ControllerConst.SDMetaMulti.SendData)
            Case FUNC.ZW_SEND_DATA_META ' 0x18
                RR_ZW_SEND_DATA(ZW_ControllerConst.RR.Response, frame, ZW_ControllerConst.SDMetaMulti.SendData_Meta)
            Case FUNC.ZW_SEND_DATA_MULTI '0x14
                RR_ZW_SEND_DATA(ZW_ControllerConst.RR.Response, frame, ZW_ControllerConst.SDMetaMulti.SendData_Multi)
            Case FUNC.ZW_SEND_TEST_FRAME ' 0xBE
                RR_ZW_SEND_TEST_FRAME(ZW_ControllerConst.RR.Response, frame)
            Case FUNC.ZW_SEND_NODE_INFORMATION ' 0x12
                RR_ZW_SEND_NODE_INFORMATION(ZW_ControllerConst.RR.Response, frame)
            Case FUNC.SERIAL_API_GET_INIT_DATA ' 0x2
                RR_SERIAL_API_GET_INIT_DATA(ZW_ControllerConst.RR.Response, frame)
            Case FUNC.ZW_REQUEST_NETWORK_UPDATE ' 0x53
                RR_ZW_REQUEST_NETWORK_UPDATE(ZW_ControllerConst.RR.Response, frame)
            Case FUNC.ZW_REQUEST_NODE_INFO '0x60
                RR_ZW_REQUEST_NODE_INFO(ZW_ControllerConst.RR.Response, frame)
            Case FUNC.SERIAL_API_APPL_NODE_INFORMATION ' 0x3
                RR_SERIAL_API_APPL_NODE_INFORMATION(ZW_ControllerConst.RR.Response, frame)
            Case FUNC.MEMORY_GET_ID ' 0x20
                RR_MEMORY_GET_ID(ZW_ControllerConst.RR.Response, frame)
            Case FUNC.SERIAL_API_GET_APPL_HOST_MEMORY_OFFSET ' 0x25
                RR_SERIAL_API_GET_APPL_HOST_MEMORY_OFFSET(ZW_ControllerConst.RR.Response, frame)

            Case FUNC.NVR_GET_VALUE ' 0x28
                RR_NVR_GET_VALUE(ZW_ControllerConst.RR.Response, frame)

            Case FUNC.ZW_GET_ROUTING_INFO '0x80
                RR_ZW_GET_ROUTING_INFO(ZW_ControllerConst.RR.Response, frame)

            Case FUNC.MEMORY_GET_BUFFER ' 0x23
                RR_MEMORY_GET_BUFFER(ZW_ControllerConst.RR.Response, frame)

            Case FUNC.MEMORY_PUT_BUFFER ' 0x24
                RR_MEMORY_PUT_BUFFER(ZW_ControllerConst.RR.Response, frame)

            ' Unrecognised function IDs are not errors; the ID is logged in hex with the whole
            ' frame and the frame is otherwise ignored.
            Case Else
                Util.LogDebug("ProcessFrame_RESPONSE ---UNKNOWN--- Type: " & Hex(frame(2)) & _
                                       ", Frame=" & Debug_Frame(frame))

        End Select

    End Sub
    ''' <summary>
    ''' Reports whether a pending entry is registered under the key built from FuncID and SendID. It
    ''' does not check Received or Complete, so True only means someone is waiting.
    ''' </summary>
    Private Function CheckResponse(ByVal FuncID As Zensys.ZWave.Enums.FUNC, ByVal SendID As Byte) As Boolean
        If Response(ResponseKey(FuncID, SendID)) Is Nothing Then
            Return False
        End If
        Return True
    End Function
#End Region

#Region "FUNC_ID_ZW_GET_ROUTING_INFO 0x80"
    ''' <summary>
    ''' Stores the routing-info reply for the single ZW_GET_ROUTING_INFO entry, keyed by function ID
    ''' alone.
    ''' </summary>
    Private Sub RR_ZW_GET_ROUTING_INFO(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)

        Try
            ' With no registered entry the frame is logged and discarded, so a caller must create
            ' the entry before sending the request.
            If Response(ResponseKey(FUNC.ZW_GET_ROUTING_INFO)) Is Nothing Then
                Util.LogDebug(": GET_ROUTING_INFO " & RR.ToString & " received, Response not set - frame NOT processed.")
                Exit Sub
            End If
            ' Request frames are only logged; all data handling happens in the Response branch.
            If RR = ZW_ControllerConst.RR.Request Then
                If gDebugLog Then Util.LogDebug(": REQUEST: GET_ROUTING_INFO, Frame=" & Debug_Frame(Frame))
            ElseIf RR = ZW_ControllerConst.RR.Response Then
                If gDebugLog Then Util.LogDebug(": RESPONSE: GET_ROUTING_INFO, Frame=" & Debug_Frame(Frame))
                Dim stat As Response_Frame_Object = Response(ResponseKey(FUNC.ZW_GET_ROUTING_INFO))
                If Not stat Is Nothing Then
                    ' The entry must carry the same FuncID as its key before it is touched, so an
                    ' entry registered under this key for another function stays unchanged.
                    If stat.FuncID = FUNC.ZW_GET_ROUTING_INFO Then
                        stat.Received = True
                        stat.Frame = Frame
                        ' Only frames of at least 32 bytes yield StatusBytes: 29 bytes are copied
                        ' from index 3, and 3 + 29 = 32 is exactly the length needed. For a
                        ' 32-byte frame, indices 3 through 31 become StatusBytes(0) through
                        ' StatusBytes(28).
                        If Frame.Length > 31 Then
                            stat.StatusBytes = New Byte(28) {}
                            Array.Copy(Frame, 3, stat.StatusBytes, 0, 29)
                        End If
                        ' Complete is set even when the frame was too short for StatusBytes, so a
                        ' reader should check StatusBytes, which then keeps whatever value it held
                        ' before, or fall back to Frame.
                        stat.Complete = True

                        Response(ResponseKey(FUNC.ZW_GET_ROUTING_INFO)) = stat
                    End If
                End If
            End If
        Catch ex As Exception
            Util.LogError(": Exception processing GET_ROUTING_INFO/" & RR.ToString & "=" & ex.Message)
        End Try

    End Sub


#End Region

#Region "FUNC_ID_MEMORY_GET_ID 0x20"
    ''' <summary>
    ''' Reads the controller's home ID and node ID from the reply and rebuilds Root when either has
    ''' changed.
    ''' </summary>
    Private Sub RR_MEMORY_GET_ID(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)

        Try
            If Response(ResponseKey(Zensys.ZWave.Enums.FUNC.MEMORY_GET_ID)) Is Nothing Then
                Util.LogDebug(": MEMORY_GET_ID " & RR.ToString & " received, Response not set - frame NOT processed.")
                Exit Sub
            End If
            If (RR = ZW_ControllerConst.RR.Request) Then
                If gDebugLog Then Util.LogDebug(": REQUEST: MEMORY_GET_ID, Frame=" & Debug_Frame(Frame))
            ElseIf (RR = ZW_ControllerConst.RR.Response) Then

                If gDebugLog Then Util.LogDebug(": RESPONSE: MEMORY_GET_ID, Frame=" & Debug_Frame(Frame))

                Dim stat As Response_Frame_Object = Response(ResponseKey(Zensys.ZWave.Enums.FUNC.MEMORY_GET_ID))
                If Not stat Is Nothing Then
                    ' Frame is stored before parsing, so the raw reply is still on the entry when
                    ' parsing aborts below.
                    stat.Frame = Frame
                    ' Get the current values of ID and nodeid
                    Try

                        ' Bytes 3 to 6 form the 4-byte home ID, written in place into
                        ' mvarCTRL_HomeID. A frame that ends early throws partway, which can leave
                        ' the array partly updated.
                        mvarCTRL_HomeID(0) = Frame(3)
                        mvarCTRL_HomeID(1) = Frame(4)
                        mvarCTRL_HomeID(2) = Frame(5)
                        mvarCTRL_HomeID(3) = Frame(6)

                        ' Byte 7 is the controller's node ID, so the reply must be at least 8
                        ' bytes long to reach this line.
                        mvarCTRL_Node = Frame(7)

                        Util.LogDebug("  ")
                        Util.LogDebug("FUNC_ID_MEMORY_GET_ID Response received: NodeID=" & mvarCTRL_Node.ToString & _
                                               ", HomeID=" & Util.HomeIDRawToString(mvarCTRL_HomeID))
                        Util.LogDebug("  ")
                        ' A new root object is built when none exists or when the stored node or
                        ' home ID differs from the values just read, and RootSet is raised either
                        ' way. When both match, the existing Root is kept and RootSet is not
                        ' touched.
                        If Root Is Nothing Then
                            Root = New clsZWaveRoot_3dot0(mvarCTRL_Node, mvarCTRL_HomeID)
                            RootSet = True
                        ElseIf Root.NodeID <> _
                               mvarCTRL_Node Or Root.HomeID <> CTRL_HomeID Then
                            Root = New clsZWaveRoot_3dot0(mvarCTRL_Node, mvarCTRL_HomeID)
                            RootSet = True
                        End If
                    Catch ex As Exception
                        ' Any parse failure, such as a frame shorter than 8 bytes, marks the entry
                        ' aborted and leaves. Received and Complete stay unset and the entry is
                        ' not written back.
                        stat.Error_Abort = True
                        Exit Sub
                    End Try
                    ' Received and Complete are set together only after parsing succeeds, so a
                    ' waiting caller sees either a full result or Error_Abort.
                    stat.Received = True
                    stat.Complete = True

                    Response(ResponseKey(Zensys.ZWave.Enums.FUNC.MEMORY_GET_ID)) = stat
                End If
            End If
        Catch ex As Exception
            Util.LogError(": Exception processing MEMORY_GET_ID/" & RR.ToString & "=" & ex.Message)
        End Try

    End Sub
#End Region

#Region "FUNC_ID_NVR_GET_VALUE 0x28"
    ''' <summary>
    ''' Copies the value bytes of an NVR read into StatusReturn.SetBytes. Unlike the routing-info
    ''' handler, it does not compare stat.FuncID with the key's function.
    ''' </summary>
    Private Sub RR_NVR_GET_VALUE(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
        Try
            If Response(ResponseKey(FUNC.NVR_GET_VALUE)) Is Nothing Then
                Util.LogDebug(": NVR_GET_VALUE " & RR.ToString & " received, Response not set - frame NOT processed.")
                Exit Sub
            End If
            If RR = ZW_ControllerConst.RR.Request Then
                If gDebugLog Then Util.LogDebug(": REQUEST: NVR_GET_VALUE, Frame=" & Debug_Frame(Frame))
            ElseIf RR = ZW_ControllerConst.RR.Response Then
                If gDebugLog Then Util.LogDebug(": RESPONSE: NVR_GET_VALUE, Frame=" & Debug_Frame(Frame))
                Dim stat As Response_Frame_Object = Response(ResponseKey(FUNC.NVR_GET_VALUE))
                If Not stat Is Nothing Then
                    stat.Frame = Frame
                    Try
                        ' Payload runs from index 4 up to, but not including, the last byte. For a
                        ' 9-byte frame l = 4, so indices 4 to 7 are copied and index 8 is left
                        ' out. A frame of 5 bytes or fewer gives l < 1 and aborts.
                        Dim l As Integer = Frame.Length - 5
                        If l < 1 Then
                            stat.Error_Abort = True
                            Exit Sub
                        End If
                        Dim bb() As Byte = New Byte(l - 1) {}
                        ' Index 3 is skipped, so the returned bytes start at index 4.
                        Array.Copy(Frame, 4, bb, 0, l)
                        stat.StatusReturn.SetBytes = bb

                        Util.LogDebug("  ")
                        ' The log line reports the stored controller node and home ID, not
                        ' anything parsed from this frame.
                        Util.LogDebug("NVR_GET_VALUE Response received: NodeID=" & mvarCTRL_Node.ToString & _
                                               ", HomeID=" & Util.HomeIDRawToString(mvarCTRL_HomeID))
                        Util.LogDebug("  ")

                    Catch ex As Exception
                        ' An exception while copying aborts the entry the same way as a too-short
                        ' frame: no Received or Complete, and no write-back.
                        stat.Error_Abort = True
                        Exit Sub
                    End Try
                    stat.Received = True
                    stat.Complete = True

                    Response(ResponseKey(FUNC.NVR_GET_VALUE)) = stat
                End If
            End If
        Catch ex As Exception
            Util.LogError(": Exception processing NVR_GET_VALUE/" & RR.ToString & "=" & ex.Message)
        End Try
    End Sub
#End Region

#Region "FUNC_ID_SERIAL_API_GET_APPL_HOST_MEMORY_OFFSET 0x25"
    ''' <summary>
    ''' Same shape as the NVR handler, but keeps every byte from index 4 to the end of the frame.
    ''' </summary>
    Private Sub RR_SERIAL_API_GET_APPL_HOST_MEMORY_OFFSET(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
        Try
            If Response(ResponseKey(FUNC.SERIAL_API_GET_APPL_HOST_MEMORY_OFFSET)) Is Nothing Then
                Util.LogDebug(": SERIAL_API_GET_APPL_HOST_MEMORY_OFFSET " & RR.ToString & " received, Response not set - frame NOT processed.")
                Exit Sub
            End If
            If RR = ZW_ControllerConst.RR.Request Then
                If gDebugLog Then Util.LogDebug(": REQUEST: SERIAL_API_GET_APPL_HOST_MEMORY_OFFSET, Frame=" & Debug_Frame(Frame))
            ElseIf RR = ZW_ControllerConst.RR.Response Then
                If gDebugLog Then Util.LogDebug(": RESPONSE: SERIAL_API_GET_APPL_HOST_MEMORY_OFFSET, Frame=" & Debug_Frame(Frame))
                Dim stat As Response_Frame_Object = Response(ResponseKey(FUNC.SERIAL_API_GET_APPL_HOST_MEMORY_OFFSET))
                If Not stat Is Nothing Then
                    stat.Frame = Frame
                    Try
                        ' Here l = Length - 4, so the last byte is included. For an 8-byte frame l
                        ' = 4 and indices 4 to 7 are copied. A frame of 4 bytes or fewer aborts.
                        Dim l As Integer = Frame.Length - 4
                        If l < 1 Then
                            stat.Error_Abort = True
                            Exit Sub
                        End If
                        Dim bb() As Byte = New Byte(l - 1) {}
                        Array.Copy(Frame, 4, bb, 0, l)
                        ' StatusReturn is dereferenced, so the entry must arrive with StatusReturn
                        ' already set. Otherwise the catch below marks it aborted.
                        stat.StatusReturn.SetBytes = bb

                        Util.LogDebug("  ")
                        Util.LogDebug("SERIAL_API_GET_APPL_HOST_MEMORY_OFFSET Response received: NodeID=" & mvarCTRL_Node.ToString & _
                                               ", HomeID=" & Util.HomeIDRawToString(mvarCTRL_HomeID))
                        Util.LogDebug("  ")

                    Catch ex As Exception
                        stat.Error_Abort = True
                        Exit Sub
                    End Try
                    stat.Received = True
                    stat.Complete = True

                    Response(ResponseKey(FUNC.SERIAL_API_GET_APPL_HOST_MEMORY_OFFSET)) = stat
                End If
            End If
        Catch ex As Exception
            Util.LogError(": Exception processing SERIAL_API_GET_APPL_HOST_MEMORY_OFFSET/" & RR.ToString & "=" & ex.Message)
        End Try
    End Sub
#End Region

#Region "FUNC_ID_SERIAL_API_APPL_NODE_INFORMATION 0x03"
    ''' <summary>
    ''' Acknowledges the application node-information command. Nothing is read from the frame;
    ''' receipt alone completes the entry.
    ''' </summary>
    Private Sub RR_SERIAL_API_APPL_NODE_INFORMATION(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
        Try
            If Response(ResponseKey(FUNC.SERIAL_API_APPL_NODE_INFORMATION)) Is Nothing Then
                Util.LogDebug(": SERIAL_API_APPL_NODE_INFORMATION " & RR.ToString & " received, Response not set - frame NOT processed.")
                Exit Sub
            End If
            ' Request and Response take the same action: both set Received and Complete on a
            ' matching entry, so whichever frame comes first finishes it.
            If RR = ZW_ControllerConst.RR.Request Then
                If gDebugLog Then Util.LogDebug(": REQUEST: SERIAL_API_APPL_NODE_INFORMATION, Frame=" & Debug_Frame(Frame))
                Dim stat As Response_Frame_Object = Response(ResponseKey(FUNC.SERIAL_API_APPL_NODE_INFORMATION))
                If Not stat Is Nothing Then
                    If stat.FuncID = FUNC.SERIAL_API_APPL_NODE_INFORMATION Then
                        stat.Received = True

                        stat.Complete = True

                        Response(ResponseKey(FUNC.SERIAL_API_APPL_NODE_INFORMATION)) = stat
                    End If
                End If
            ElseIf RR = ZW_ControllerConst.RR.Response Then
                If gDebugLog Then Util.LogDebug(": RESPONSE: SERIAL_API_APPL_NODE_INFORMATION, Frame=" & Debug_Frame(Frame))

                ' The entry is fetched again after the presence check above, and the FuncID match
                ' guards against an entry of another function under this key.
                Dim stat As Response_Frame_Object = Response(ResponseKey(FUNC.SERIAL_API_APPL_NODE_INFORMATION))
                If Not stat Is Nothing Then
                    If stat.FuncID = FUNC.SERIAL_API_APPL_NODE_INFORMATION Then
                        stat.Received = True

                        stat.Complete = True

                        Response(ResponseKey(FUNC.SERIAL_API_APPL_NODE_INFORMATION)) = stat
                    End If
                End If
            End If
        Catch ex As Exception
            Util.LogError(": Exception processing SERIAL_API_APPL_NODE_INFORMATION/" & RR.ToString & "=" & ex.Message)
        End Try
    End Sub
#End Region

#Region "FUNC_ID_ZW_REQUEST_NETWORK_UPDATE 0x53"
    ''' <summary>
    ''' Handles both stages of a network-update request under a key that also includes
    ''' ZW_RequestNetworkUpdate_FuncID, so the entry must be registered with that same ID.
    ''' </summary>
    Private Sub RR_ZW_REQUEST_NETWORK_UPDATE(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
        Try
            If Response(ResponseKey(FUNC.ZW_REQUEST_NETWORK_UPDATE, ZW_RequestNetworkUpdate_FuncID)) Is Nothing Then
                Util.LogDebug(": ZW_REQUEST_NETWORK_UPDATE " & RR.ToString & " received, Response not set - frame NOT processed.")
                Exit Sub
            End If
            ' The entry is fetched once and shared by both branches below.
            Dim Stat As Response_Frame_Object = Response(ResponseKey(FUNC.ZW_REQUEST_NETWORK_UPDATE, ZW_RequestNetworkUpdate_FuncID))

            ' The Request branch handles the later status frame; the dispatcher in this file
            ' passes only RR.Response, so this branch runs only for callers that pass RR.Request.
            If RR = ZW_ControllerConst.RR.Request Then
                If gDebugLog Then Util.LogDebug(": REQUEST: ZW_REQUEST_NETWORK_UPDATE, Frame=" & Debug_Frame(Frame))
                If Not Stat Is Nothing Then
                    If Stat.FuncID = FUNC.ZW_REQUEST_NETWORK_UPDATE Then
                        ' Byte 4 of the status frame holds the update status, which StatusReturn
                        ' then exposes as REQUEST_NETWORK_UPDATE_Status for the Select below.
                        Stat.StatusReturn.Status = Frame(4)
                        Select Case Stat.StatusReturn.REQUEST_NETWORK_UPDATE_Status
                            Case ZW_ControllerConst.REQUEST_NETWORK_UPDATE_Status.ZW_SUC_UPDATE_DONE
                                ' ZW_SUC_UPDATE_DONE is the only status that sets Complete; every
                                ' other status sets Received plus Error_Abort.
                                Stat.Received = True
                                Stat.Complete = True
                            Case ZW_ControllerConst.REQUEST_NETWORK_UPDATE_Status.ZW_SUC_UPDATE_ABORT
                                Stat.Received = True
                                Stat.Error_Abort = True
                            Case ZW_ControllerConst.REQUEST_NETWORK_UPDATE_Status.ZW_SUC_UPDATE_WAIT
                                Stat.Received = True
                                Stat.Error_Abort = True
                            Case ZW_ControllerConst.REQUEST_NETWORK_UPDATE_Status.ZW_SUC_UPDATE_DISABLED
                                Stat.Received = True
                                Stat.Error_Abort = True
                            Case ZW_ControllerConst.REQUEST_NETWORK_UPDATE_Status.ZW_SUC_UPDATE_OVERFLOW
                                Stat.Received = True
                                Stat.Error_Abort = True
                            ' Status values outside the named ones are also treated as an abort,
                            ' not ignored, so the waiting caller is always released.
                            Case Else
                                Stat.Received = True
                                Stat.Error_Abort = True
                        End Select

                        Response(ResponseKey(FUNC.ZW_REQUEST_NETWORK_UPDATE, ZW_RequestNetworkUpdate_FuncID)) = Stat
                    End If
                End If
            ElseIf RR = ZW_ControllerConst.RR.Response Then
                ' The immediate Response only says whether the command was accepted. Success sets
                ' Received but not Complete, so the caller keeps waiting for the status frame
                ' above.
                If gDebugLog Then Util.LogDebug(": RESPONSE: ZW_REQUEST_NETWORK_UPDATE, Frame=" & Debug_Frame(Frame))
                If Not Stat Is Nothing Then
                    If Stat.FuncID = FUNC.ZW_REQUEST_NETWORK_UPDATE Then
                        ' Byte 3 carries the accept flag, read back through
                        ' REQUEST_NETWORK_UPDATE_Return.
                        Stat.StatusReturn.Retrn = Frame(3)

                        If Stat.StatusReturn.REQUEST_NETWORK_UPDATE_Return Then
                            Stat.Received = True
                        Else
                            ' On refusal the entry is aborted at once and Received stays False, so
                            ' the caller need not wait for a status frame.
                            Stat.Error_Abort = True
                        End If

                        Response(ResponseKey(FUNC.ZW_REQUEST_NETWORK_UPDATE, ZW_RequestNetworkUpdate_FuncID)) = Stat
                    End If
                End If
            End If
        Catch ex As Exception
            Util.LogError(": Exception processing ZW_REQUEST_NETWORK_UPDATE/" & RR.ToString & "=" & ex.Message)
        End Try
    End Sub
#End Region

#Region "FUNC_ID_ZW_REQUEST_NODE_INFO 0x60"
    ''' <summary>
    ''' The immediate Response only says whether the controller accepted the command. The entry
    ''' completes when the node information arrives (ZW_APPLICATION_CONTROLLER_UPDATE), so callers
    ''' read the node's classes after they are stored.
    ''' </summary>
    Private Sub RR_ZW_REQUEST_NODE_INFO(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
        ' The presence check and the Response lookup both use the key built from the function ID
        ' alone.
        Try
            If Response(ResponseKey(FUNC.ZW_REQUEST_NODE_INFO)) Is Nothing Then
                Util.LogDebug(": ZW_REQUEST_NODE_INFO " & RR.ToString & " received, Response not set - frame NOT processed.")
                Exit Sub
            End If

            ' Request frames for this function are only logged here; the entry's completion is set
            ' outside this method.
            If RR = ZW_ControllerConst.RR.Request Then
                If gDebugLog Then Util.LogDebug(": REQUEST: ZW_REQUEST_NODE_INFO, Frame=" & Debug_Frame(Frame))
            ElseIf RR = ZW_ControllerConst.RR.Response Then
                If gDebugLog Then Util.LogDebug(": RESPONSE: ZW_REQUEST_NODE_INFO, Frame=" & Debug_Frame(Frame))

                Dim stat As Response_Frame_Object = Response(ResponseKey(FUNC.ZW_REQUEST_NODE_INFO))
                If Not stat Is Nothing Then
                    If stat.FuncID = FUNC.ZW_REQUEST_NODE_INFO Then
                        ' Byte 3 is the accept flag, read back through REQUEST_NODE_INFO_Return.
                        stat.StatusReturn.Retrn = Frame(3)
                        If stat.StatusReturn.REQUEST_NODE_INFO_Return Then
                            ' Acceptance sets Received only and leaves Complete unset; refusal
                            ' aborts the entry at once.
                            stat.Received = True
                        Else
                            ' Command not accepted - abort
                            stat.Error_Abort = True
                        End If

                        ' The entry is stored back in both outcomes, so a waiting caller sees
                        ' either Received or Error_Abort.
                        Response(ResponseKey(FUNC.ZW_REQUEST_NODE_INFO)) = stat
                    End If
                End If
            End If
        Catch ex As Exception
            Util.LogError(": Exception processing ZW_REQUEST_NODE_INFO/" & RR.ToString & "=" & ex.Message)
        End Try
    End Sub
#End Region

End Class

' Handles the frames that come back from the Z-Wave controller for SUC node id, return route,
' neighbor update, send data and node information commands, and passes incoming application
' commands on to ApplicationCommandHandler. Each handler builds a key from the function code and a
' send id, looks up the pending Response_Frame_Object in the shared Response store, copies return
' or status bytes from the frame into it, sets Received, Complete or Error_Abort, and writes it
' back under its key. RR separates two kinds of frame. The controller's immediate reply (Response)
' carries a return value at byte 3 and is matched through ids recorded when the command went out,
' such as ASSIGN_RETURN_ROUTE_FuncID. The later callback (Request) carries its id at byte 3 and a
' status at byte 4. A frame that arrives with no pending object is logged and dropped, so the
' object has to be in Response before its frames come back; exceptions are logged and never
' rethrown.
Imports HomeSeerAPI
Imports Scheduler

Partial Friend Class ZWaveAPI

    'register the functions used to detect their returns


#Region "Specific Request Response Processors"

    ''' <summary>
    ''' Processes an incoming Response or Callback frame related to the
    ''' GET_SUC_NODE_ID function.
    ''' </summary>
    ''' <param name="RR">Response or Request</param>
    ''' <param name="Frame">Raw data frame</param>
    Private Sub RR_ZW_GET_SUC_NODE_ID(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
        ' The key is built from FuncID alone, with no SendID, so the reply is matched by function
        ' code only.
        Try
            Dim key As New ZW_ConstantsEnums.ZW_Response_Frame_Keys
            key.FuncID = Zensys.ZWave.Enums.FUNC.GET_SUC_NODE_ID

            'if not set, just return
            If Response(key) Is Nothing Then
                Util.LogDebug(": ZW_GET_SUC_NODE_ID " & RR.ToString & " received, Response not set - frame NOT processed.")
                Return
            End If

            Dim rfo As Response_Frame_Object = Response(key)

            If rfo Is Nothing Then Exit Sub

            ' A callback for this function gets through the lookup but changes nothing; only the
            ' controller's immediate reply updates the object.
            If RR = ZW_ControllerConst.RR.Request Then
            ElseIf RR = ZW_ControllerConst.RR.Response Then
                If gDebugLog Then Util.LogDebug(": RESPONSE: ZW_GET_SUC_NODE_ID, Frame=" & Debug_Frame(Frame))
                If rfo.FuncID = Zensys.ZWave.Enums.FUNC.GET_SUC_NODE_ID Then
                    ' Byte 3 of the reply is the return value; storing it and setting both
                    ' Received and Complete ends the transaction on this single frame.
                    rfo.StatusReturn.Retrn = Frame(3)
                    rfo.Received = True
                    rfo.Complete = True
                    Response(key) = rfo
                End If
            End If
        Catch ex As Exception
            Util.LogError(": Exception processing ZW_GET_SUC_NODE_ID/" & RR.ToString & "=" & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' The immediate reply gives an accepted or refused return value, and the later callback gives
    ''' the transmit status; the two frames are keyed differently below.
    ''' </summary>
    Private Sub RR_ZW_ASSIGN_RETURN_ROUTE(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
        Try

            Dim key As New ZW_ConstantsEnums.ZW_Response_Frame_Keys
            key.FuncID = Zensys.ZWave.Enums.FUNC.ASSIGN_RETURN_ROUTE

            ' The reply has no id of its own, so it is keyed by the value held in
            ' ASSIGN_RETURN_ROUTE_FuncID; the callback brings its id at byte 3.
            If RR = ZW_ControllerConst.RR.Response Then
                key.SendID = ASSIGN_RETURN_ROUTE_FuncID ' Use what was sent to assign any incoming response without SendID
            Else
                ' If the frame has fewer than four bytes the index fails, the empty Catch swallows
                ' it, and the lookup below uses the key with SendID never assigned.
                Try
                    key.SendID = Frame(3)
                Catch ex As Exception
                End Try
            End If

            'if not set, just return
            If Response(key) Is Nothing Then
                Util.LogDebug(": ZW_ASSIGN_RETURN_ROUTE " & RR.ToString & " received, Response not set - frame NOT processed.")
                Return
            End If

            Dim rfo As Response_Frame_Object = Response(key)

            If rfo Is Nothing Then Exit Sub

            If RR = ZW_ControllerConst.RR.Request Then
                If gDebugLog Then Util.LogDebug(": REQUEST: ZW_ASSIGN_RETURN_ROUTE, Frame=" & Debug_Frame(Frame))
                If rfo.FuncID = Zensys.ZWave.Enums.FUNC.ASSIGN_RETURN_ROUTE Then
                    rfo.Frame = Frame
                    ' Byte 4 of the callback is the transmit status. TRANSMIT_COMPLETE_OK marks
                    ' the object Complete; any other value only sets Received, not Error_Abort, so
                    ' a failed transmit shows up in Status rather than as an abort.
                    rfo.StatusReturn.Status = Frame(4)

                    If rfo.StatusReturn.ASSIGN_RETURN_ROUTE_Status = ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_OK Then
                        rfo.Complete = True
                    Else
                        rfo.Received = True
                    End If

                    Response(key) = rfo
                End If
            ElseIf RR = ZW_ControllerConst.RR.Response Then
                If gDebugLog Then Util.LogDebug(": RESPONSE: ZW_ASSIGN_RETURN_ROUTE, Frame=" & Debug_Frame(Frame))
                If rfo.FuncID = Zensys.ZWave.Enums.FUNC.ASSIGN_RETURN_ROUTE Then
                    ' A true ASSIGN_RETURN_ROUTE_Return from byte 3 sets Received only, leaving
                    ' Complete to the callback branch above; false sets Error_Abort straight away.
                    rfo.StatusReturn.Retrn = Frame(3)
                    If rfo.StatusReturn.ASSIGN_RETURN_ROUTE_Return Then
                        rfo.Received = True
                    Else
                        rfo.Error_Abort = True
                    End If

                    Response(key) = rfo
                End If
            End If
        Catch ex As Exception
            Util.LogError(": Exception processing ZW_ASSIGN_RETURN_ROUTE/" & RR.ToString & "=" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as RR_ZW_ASSIGN_RETURN_ROUTE, keyed by ASSIGN_SUC_RETURN_ROUTE and the id in
    ''' ASSIGN_SUC_RETURN_ROUTE_FuncID; status and return are read through the same
    ''' ASSIGN_RETURN_ROUTE_Status and ASSIGN_RETURN_ROUTE_Return accessors.
    ''' </summary>
    Private Sub RR_ZW_ASSIGN_SUC_RETURN_ROUTE(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
        Try

            Dim key As New ZW_ConstantsEnums.ZW_Response_Frame_Keys
            key.FuncID = Zensys.ZWave.Enums.FUNC.ASSIGN_SUC_RETURN_ROUTE

            If RR = ZW_ControllerConst.RR.Response Then
                key.SendID = ASSIGN_SUC_RETURN_ROUTE_FuncID ' Use what was sent to assign any incoming response without SendID
            Else
                Try
                    key.SendID = Frame(3)
                Catch ex As Exception
                End Try
            End If

            'if not set, just return
            If Response(key) Is Nothing Then
                Util.LogDebug(": ZW_ASSIGN_SUC_RETURN_ROUTE " & RR.ToString & " received, Response not set - frame NOT processed.")
                Return
            End If

            Dim rfo As Response_Frame_Object = Response(key)

            If rfo Is Nothing Then Exit Sub

            If RR = ZW_ControllerConst.RR.Request Then
                If gDebugLog Then Util.LogDebug(": REQUEST: ZW_ASSIGN_SUC_RETURN_ROUTE, Frame=" & Debug_Frame(Frame))
                If rfo.FuncID = Zensys.ZWave.Enums.FUNC.ASSIGN_SUC_RETURN_ROUTE Then
                    rfo.Frame = Frame
                    rfo.StatusReturn.Status = Frame(4)

                    If rfo.StatusReturn.ASSIGN_RETURN_ROUTE_Status = ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_OK Then
                        rfo.Complete = True
                    Else
                        rfo.Received = True
                    End If

                    Response(key) = rfo
                End If
            ElseIf RR = ZW_ControllerConst.RR.Response Then
                If gDebugLog Then Util.LogDebug(": RESPONSE: ZW_ASSIGN_SUC_RETURN_ROUTE, Frame=" & Debug_Frame(Frame))
                If rfo.FuncID = Zensys.ZWave.Enums.FUNC.ASSIGN_SUC_RETURN_ROUTE Then
                    rfo.StatusReturn.Retrn = Frame(3)
                    If rfo.StatusReturn.ASSIGN_RETURN_ROUTE_Return Then
                        rfo.Received = True
                    Else
                        rfo.Error_Abort = True
                    End If

                    Response(key) = rfo
                End If
            End If
        Catch ex As Exception
            Util.LogError(": Exception processing ZW_ASSIGN_SUC_RETURN_ROUTE/" & RR.ToString & "=" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern for DELETE_RETURN_ROUTE, with the reply keyed by DELETE_RETURN_ROUTE_FuncID.
    ''' Unlike the assign handlers, the object is written back to Response even when its FuncID does
    ''' not match, and is unchanged in that case.
    ''' </summary>
    Private Sub RR_ZW_DELETE_RETURN_ROUTE(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
        Try

            Dim key As New ZW_ConstantsEnums.ZW_Response_Frame_Keys
            key.FuncID = Zensys.ZWave.Enums.FUNC.DELETE_RETURN_ROUTE

            If RR = ZW_ControllerConst.RR.Response Then
                key.SendID = DELETE_RETURN_ROUTE_FuncID ' Use what was sent to assign any incoming response without SendID
            Else
                Try
                    key.SendID = Frame(3)
                Catch ex As Exception
                End Try
            End If

            'if not set, just return
            If Response(key) Is Nothing Then
                Util.LogDebug(": ZW_DELETE_RETURN_ROUTE " & RR.ToString & " received, Response not set - frame NOT processed.")
                Return
            End If

            Dim rfo As Response_Frame_Object = Response(key)

            If rfo Is Nothing Then Exit Sub

            If RR = ZW_ControllerConst.RR.Request Then
                If gDebugLog Then Util.LogDebug(": REQUEST: ZW_DELETE_RETURN_ROUTE, Frame=" & Debug_Frame(Frame))
                If rfo.FuncID = Zensys.ZWave.Enums.FUNC.DELETE_RETURN_ROUTE Then
                    rfo.Frame = Frame
                    ' The status at byte 4 decides the outcome: TRANSMIT_COMPLETE_OK completes the
                    ' transaction, and any other value only sets Received.
                    rfo.StatusReturn.Status = Frame(4)

                    If rfo.StatusReturn.DELETE_RETURN_ROUTE_Status = ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_OK Then
                        rfo.Complete = True
                    Else
                        rfo.Received = True
                    End If
                End If

                Response(key) = rfo
            ElseIf RR = ZW_ControllerConst.RR.Response Then
                If gDebugLog Then Util.LogDebug(": RESPONSE: ZW_DELETE_RETURN_ROUTE, Frame=" & Debug_Frame(Frame))
                If rfo.FuncID = Zensys.ZWave.Enums.FUNC.DELETE_RETURN_ROUTE Then
                    ' A true DELETE_RETURN_ROUTE_Return from byte 3 sets Received and leaves
                    ' completion to the callback; false sets Error_Abort.
                    rfo.StatusReturn.Retrn = Frame(3)
                    If rfo.StatusReturn.DELETE_RETURN_ROUTE_Return Then
                        rfo.Received = True
                    Else
                        rfo.Error_Abort = True
                    End If

                End If

                Response(key) = rfo
            End If
        Catch ex As Exception
            Util.LogError(": Exception processing ZW_DELETE_RETURN_ROUTE/" & RR.ToString & "=" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Follows RR_ZW_DELETE_RETURN_ROUTE for the SUC variant, using DELETE_SUC_RETURN_ROUTE_FuncID
    ''' for the reply and the DELETE_RETURN_ROUTE_Status and DELETE_RETURN_ROUTE_Return accessors
    ''' for the bytes.
    ''' </summary>
    Private Sub RR_ZW_DELETE_SUC_RETURN_ROUTE(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
        Try

            Dim key As New ZW_ConstantsEnums.ZW_Response_Frame_Keys
            key.FuncID = Zensys.ZWave.Enums.FUNC.DELETE_SUC_RETURN_ROUTE

            If RR = ZW_ControllerConst.RR.Response Then
                key.SendID = DELETE_SUC_RETURN_ROUTE_FuncID ' Use what was sent to assign any incoming response without SendID
            Else
                Try
                    key.SendID = Frame(3)
                Catch ex As Exception
                End Try
            End If

            'if not set, just return
            If Response(key) Is Nothing Then
                Util.LogDebug(": ZW_DELETE_SUC_RETURN_ROUTE " & RR.ToString & " received, Response not set - frame NOT processed.")
                Return
            End If

            Dim rfo As Response_Frame_Object = Response(key)

            If rfo Is Nothing Then Exit Sub

            If RR = ZW_ControllerConst.RR.Request Then
                If gDebugLog Then Util.LogDebug(": REQUEST: ZW_DELETE_SUC_RETURN_ROUTE, Frame=" & Debug_Frame(Frame))
                If rfo.FuncID = Zensys.ZWave.Enums.FUNC.DELETE_SUC_RETURN_ROUTE Then
                    rfo.Frame = Frame
                    rfo.StatusReturn.Status = Frame(4)

                    If rfo.StatusReturn.DELETE_RETURN_ROUTE_Status = ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_OK Then
                        rfo.Complete = True
                    Else
                        rfo.Received = True
                    End If
                End If
                Response(key) = rfo
            ElseIf RR = ZW_ControllerConst.RR.Response Then
                If gDebugLog Then Util.LogDebug(": RESPONSE: ZW_DELETE_SUC_RETURN_ROUTE, Frame=" & Debug_Frame(Frame))
                If rfo.FuncID = Zensys.ZWave.Enums.FUNC.DELETE_SUC_RETURN_ROUTE Then
                    rfo.StatusReturn.Retrn = Frame(3)
                    If rfo.StatusReturn.DELETE_RETURN_ROUTE_Return Then
                        rfo.Received = True
                    Else
                        rfo.Error_Abort = True
                    End If

                End If

                Response(key) = rfo
            End If
        Catch ex As Exception
            Util.LogError(": Exception processing ZW_DELETE_RETURN_ROUTE/" & RR.ToString & "=" & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Processes an incoming Response or Callback frame related to the
    ''' SET_SUC_NODE_ID function.  Well known return occurs with the SendID.
    ''' </summary>
    ''' <param name="RR">Response or Callback</param>
    ''' <param name="Frame">Raw data frame</param>
    Private Sub RR_ZW_SET_SUC_NODEID(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
        ' Unlike the route handlers, a callback status other than success sets Error_Abort here,
        ' while success sets both Received and Complete.
        Try

            Dim key As New ZW_ConstantsEnums.ZW_Response_Frame_Keys
            key.FuncID = Zensys.ZWave.Enums.FUNC.SET_SUC_NODE_ID

            If RR = ZW_ControllerConst.RR.Response Then
                key.SendID = SetSUCNodeID_FuncID ' Use what was sent to assign any incoming response without SendID
            Else
                Try
                    key.SendID = Frame(3)
                Catch ex As Exception
                End Try
            End If

            ' Response is read once and the result is tested for Nothing, rather than looking the
            ' key up twice as the other handlers do.
            Dim rfo As Response_Frame_Object = Response(key)

            'if not set, just return
            If rfo Is Nothing Then
                Util.LogDebug(": ZW_Set_SUC_NodeID " & RR.ToString & " received, Response not set - frame NOT processed.")
                Return
            End If

            If rfo Is Nothing Then Exit Sub

            If RR = ZW_ControllerConst.RR.Request Then
                If gDebugLog Then Util.LogDebug(": REQUEST: ZW_Set_SUC_NodeID, Frame=" & Debug_Frame(Frame))

                If rfo.FuncID = Zensys.ZWave.Enums.FUNC.SET_SUC_NODE_ID Then
                    rfo.Frame = Frame
                    ' Byte 4 of the callback is compared with SET_SUCCEEDED; any other value
                    ' aborts the transaction.
                    rfo.StatusReturn.Status = Frame(4)

                    If rfo.StatusReturn.SET_SUC_NODEID_Status = ZW_ControllerConst.SET_SUC_NODEID_Status.SET_SUCCEEDED Then
                        rfo.Received = True
                        rfo.Complete = True
                    Else
                        rfo.Error_Abort = True
                    End If

                    Response(key) = rfo
                End If
            ElseIf RR = ZW_ControllerConst.RR.Response Then
                If gDebugLog Then Util.LogDebug(": RESPONSE: ZW_Set_SUC_NodeID, Frame=" & Debug_Frame(Frame))
                If rfo.FuncID = Zensys.ZWave.Enums.FUNC.SET_SUC_NODE_ID Then
                    rfo.StatusReturn.Retrn = Frame(3)
                    ' A true return at byte 3 is handled two ways, by comparing SetSUCNodeID_Node
                    ' with CTRL_Node. For example, with both equal to 1 the reply alone sets
                    ' Received and Complete and forces Status to SET_SUCCEEDED, so code reading
                    ' Status sees success without a callback. With SetSUCNodeID_Node 5 and
                    ' CTRL_Node 1 only Received is set, and the callback must finish it.
                    If rfo.StatusReturn.SET_SUC_NODEID_Return Then
                        If SetSUCNodeID_Node = CTRL_Node Then
                            rfo.Received = True
                            rfo.StatusReturn.Status = ZW_ControllerConst.SET_SUC_NODEID_Status.SET_SUCCEEDED
                            'only expect this return for removing a SUC. Callback consider completion
                            rfo.Complete = True
                        Else
                            rfo.Received = True
                        End If
                    Else
                        rfo.Error_Abort = True
                    End If

                    Response(key) = rfo
                End If
            End If
        Catch ex As Exception
            Util.LogError(": Exception processing ZW_Set_SUC_NodeID/" & RR.ToString & "=" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Both the reply and the callback take SendID from byte 3, so the reply is matched only if its
    ''' byte 3 equals the id the object was stored under. Even then the reply is only logged.
    ''' </summary>
    Private Sub RR_ZW_REQUEST_NODE_NEIGHBOR_UPDATE(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
        Try

            Dim key As New ZW_ConstantsEnums.ZW_Response_Frame_Keys
            key.FuncID = Zensys.ZWave.Enums.FUNC.REQUEST_NODE_NEIGHBOR_UPDATE
            Try
                key.SendID = Frame(3)
            Catch ex As Exception
            End Try

            'if not set, just return
            If Response(key) Is Nothing Then
                Util.LogDebug(": ZW_REQUEST_NODE_NEIGHBOR_UPDATE " & RR.ToString & " received, Response not set - frame NOT processed.")
                Return
            End If

            Dim rfo As Response_Frame_Object = Response(key)

            If RR = ZW_ControllerConst.RR.Request Then
                If gDebugLog Then Util.LogDebug(": REQUEST: ZW_REQUEST_NODE_NEIGHBOR_UPDATE, Frame=" & Debug_Frame(Frame))
                If rfo Is Nothing Then
                ElseIf rfo.FuncID = Zensys.ZWave.Enums.FUNC.REQUEST_NODE_NEIGHBOR_UPDATE Then
                    rfo.Frame = Frame
                    rfo.Received = True
                    ' Byte 4 status drives the outcome: DONE sets Complete and FAILED sets
                    ' Error_Abort. STARTED, or any value not listed, leaves only the Received flag
                    ' set just above.
                    rfo.StatusReturn.Status = Frame(4)

                    If rfo.StatusReturn.REQUEST_NODE_NEIGHBOR_UPDATE_status = ZW_ControllerConst.REQUEST_NODE_NEIGHBOR_UPDATE_status.REQUEST_NEIGHBOR_UPDATE_DONE Then
                        rfo.Complete = True
                    ElseIf rfo.StatusReturn.REQUEST_NODE_NEIGHBOR_UPDATE_status = ZW_ControllerConst.REQUEST_NODE_NEIGHBOR_UPDATE_status.REQUEST_NEIGHBOR_UPDATE_FAILED Then
                        rfo.Error_Abort = True
                    ElseIf rfo.StatusReturn.REQUEST_NODE_NEIGHBOR_UPDATE_status = ZW_ControllerConst.REQUEST_NODE_NEIGHBOR_UPDATE_status.REQUEST_NEIGHBOR_UPDATE_STARTED Then
                        rfo.Received = True
                    End If
                    Response(key) = rfo
                End If
            ElseIf RR = ZW_ControllerConst.RR.Response Then
                If gDebugLog Then Util.LogDebug(": RESPONSE: ZW_REQUEST_NODE_NEIGHBOR_UPDATE, Frame=" & Debug_Frame(Frame))
            End If
        Catch ex As Exception
            Util.LogError(": Exception processing ZW_REQUEST_NODE_NEIGHBOR_UPDATE/" & RR.ToString & "=" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Processes an incoming Response or Callback frame related to the
    ''' APPLICATION_COMMAND_HANDLER() function.  Application commands
    ''' fall into this request/responseformat.  Received data is logged.
    ''' </summary>
    ''' <param name="RR">Response or Callback</param>
    ''' <param name="Frame">Raw data frame</param>
    Private Sub RR_APPLICATION_COMMAND_HANDLER(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
        ' No Response entry is looked up for application commands; the frame is passed on as it
        ' stands.
        Try
            If RR = ZW_ControllerConst.RR.Request Then
                If gDebugLog Then Util.LogDebug(": REQUEST: APPLICATION_COMMAND_HANDLER, Frame=" & Debug_Frame(Frame))
                'If not the basic "not listening" message, then call application handler, if defined
                If Frame(3) <> ZW_ConstantsEnums.ZW_Not_Listening_Message.BASIC_NOT_LISTENING Then
                    ApplicationCommandHandler(Frame) 'Call application handler, if defined
                End If
            ElseIf RR = ZW_ControllerConst.RR.Response Then
                If gDebugLog Then Util.LogDebug(": RESPONSE: APPLICATION_COMMAND_HANDLER, Frame=" & Debug_Frame(Frame))
            End If
        Catch ex As Exception
            Util.LogError(": Exception processing APPLICATION_COMMAND_HANDLER/" & RR.ToString & "=" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Process a SendData, SendData_Meta or SendData_Multi request or response.  SendData types all send a name/value pair that must be 
    ''' used to identify the command eg: ZW_SEND_DATA + nodeid.  If worried, look at the callbackid if callback is being used.  Response
    ''' is a little transaction with the Controller.
    ''' </summary>
    ''' <param name="RR">Response or Request</param>
    ''' <param name="Frame">Raw data frame</param>
    ''' <param name="Which">SendData, SendData_meta or SendData_Multi</param>
    ''' <remarks>With a response, look for the ZW_SEND_DATA + nodenumber of the returned frame value 
    ''' to trace the return transaction.  If callbacks are used, the callbackid will also exist and 
    ''' can be checked.  This routine coordinates the processing of both in case they don't occur in
    ''' the expected order.</remarks>
    Private Sub RR_ZW_SEND_DATA(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte, ByVal Which As ZW_ControllerConst.SDMetaMulti)

        ' fkey is the function code used both to check the frame's function byte and to build the
        ' lookup key; if Which is none of the three cases, it stays 0.
        Dim fkey As Byte
        Dim rfo As Response_Frame_Object
        Dim nodeid As Byte

        Try

            'get frame key based on sendata type
            Select Case Which
                Case ZW_ControllerConst.SDMetaMulti.SendData
                    fkey = Zensys.ZWave.Enums.FUNC.SEND_DATA
                Case ZW_ControllerConst.SDMetaMulti.SendData_Meta
                    fkey = Zensys.ZWave.Enums.FUNC.SEND_DATA_META
                Case ZW_ControllerConst.SDMetaMulti.SendData_Multi
                    fkey = Zensys.ZWave.Enums.FUNC.SEND_DATA_MULTI
            End Select

            rfo = Nothing

            ' A Request here is the controller's callback for a send, keyed by function code plus
            ' the id found at byte 3.
            If RR = ZW_ControllerConst.RR.Request Then

                'Is this a response from the controller to the sent frame?
                Select Case Which

                    Case ZW_ControllerConst.SDMetaMulti.SendData
                        If gDebugLog Then Util.LogDebug(": REQUEST: ZW_SEND_DATA, Frame=" & Debug_Frame(Frame))
                    Case ZW_ControllerConst.SDMetaMulti.SendData_Meta
                        If gDebugLog Then Util.LogDebug(": REQUEST: ZW_SEND_DATA_META, Frame=" & Debug_Frame(Frame))
                    Case ZW_ControllerConst.SDMetaMulti.SendData_Multi
                        If gDebugLog Then Util.LogDebug(": REQUEST: ZW_SEND_DATA_MULTI, Frame=" & Debug_Frame(Frame))

                End Select

                nodeid = 0
                ' The id is taken only when the frame has more than four bytes, so that the status
                ' at byte 4 exists, byte 2 equals fkey and byte 1 is zero. Otherwise nodeid stays
                ' 0 and the frame is ignored. For example, a six-byte SendData frame with
                ' Frame(1)=0, Frame(2)=SEND_DATA and Frame(3)=12 looks up ResponseKey(SEND_DATA,
                ' 12).
                If Frame.Length > 4 AndAlso Frame(2) = fkey AndAlso Frame(1) = 0 Then
                    nodeid = Frame(3)
                End If

                If nodeid = 0 Then Return

                rfo = Nothing
                rfo = Response.Item(ResponseKey(fkey, nodeid))

                ' The object's FuncID must match the variant named by Which; if it does not, the
                ' object is left untouched and not written back.
                If rfo IsNot Nothing Then
                    'if rfo exists, then get a reference to it for updates below
                    If (rfo.FuncID = Zensys.ZWave.Enums.FUNC.SEND_DATA And Which = ZW_ControllerConst.SDMetaMulti.SendData) _
                        Or (rfo.FuncID = Zensys.ZWave.Enums.FUNC.SEND_DATA_META And Which = ZW_ControllerConst.SDMetaMulti.SendData_Meta) _
                        Or (rfo.FuncID = Zensys.ZWave.Enums.FUNC.SEND_DATA_MULTI And Which = ZW_ControllerConst.SDMetaMulti.SendData_Multi) Then
                        rfo.Frame = Frame
                        rfo.Received = True
                        ' The callback marks the object Complete whatever status byte 4 holds.
                        ' Success or failure is left in StatusReturn.Status for whoever reads the
                        ' object.
                        rfo.StatusReturn.Status = Frame(4)
                        rfo.Complete = True

                        If gDebugLog Then Util.LogDebug("SEND COMPLETE FOR " & fkey.ToString & "/" & nodeid.ToString)

                        Response.Item(ResponseKey(fkey, nodeid)) = rfo
                    End If
                End If

            ElseIf RR = ZW_ControllerConst.RR.Response Then

                Select Case Which
                    Case ZW_ControllerConst.SDMetaMulti.SendData
                        If gDebugLog Then Util.LogDebug(": RESPONSE: ZW_SEND_DATA, Frame=" & Debug_Frame(Frame))
                    Case ZW_ControllerConst.SDMetaMulti.SendData_Meta
                        If gDebugLog Then Util.LogDebug(": RESPONSE: ZW_SEND_DATA_META, Frame=" & Debug_Frame(Frame))
                    Case ZW_ControllerConst.SDMetaMulti.SendData_Multi
                        If gDebugLog Then Util.LogDebug(": RESPONSE: ZW_SEND_DATA_MULTI, Frame=" & Debug_Frame(Frame))
                End Select

                rfo = Nothing
                ' The immediate reply carries no id, so the pending object is found by function
                ' code alone through GetSendResultResponseObject. It is written back under the key
                ' ResponseKey derives from the object itself.
                rfo = Response.GetSendResultResponseObject(fkey)

                If rfo IsNot Nothing Then
                    If (rfo.FuncID = Zensys.ZWave.Enums.FUNC.SEND_DATA And Which = ZW_ControllerConst.SDMetaMulti.SendData) _
                        Or (rfo.FuncID = Zensys.ZWave.Enums.FUNC.SEND_DATA_META And Which = ZW_ControllerConst.SDMetaMulti.SendData_Meta) _
                        Or (rfo.FuncID = Zensys.ZWave.Enums.FUNC.SEND_DATA_MULTI And Which = ZW_ControllerConst.SDMetaMulti.SendData_Multi) Then
                        rfo.Frame = Frame
                        rfo.Received = True
                        ' Byte 3 is the return value: true keeps the object at Received, and false
                        ' sets Error_Abort. Reply and callback may arrive in either order; this
                        ' branch only adds flags and never clears a Complete already set by the
                        ' callback.
                        rfo.StatusReturn.Retrn = Frame(3)
                        If Frame.Length > 3 Then
                            If rfo.StatusReturn.SEND_DATA_Return Then
                                rfo.Received = True
                            Else
                                rfo.Error_Abort = True
                            End If
                        End If
                        Response(ResponseKey(rfo)) = rfo
                    End If
                End If

            End If

        Catch ex As Exception
            Util.LogError(": Exception (" & Util.Erl().ToString & ") processing ZW_SEND_DATA_" & Which.ToString & "/" & RR.ToString & "=" & ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' Processes an incoming Response or Callback frame related to the
    ''' SEND_NODE_INFORMATION function.  Well known return occurs with the SendID.
    ''' Note that the response occurs with the SendID value in the return.
    ''' </summary>
    ''' <param name="RR">Response</param>
    ''' <param name="Frame">Raw data frame</param>
    Private Sub RR_ZW_SEND_NODE_INFORMATION(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
        Try

            Dim key As New ZW_ConstantsEnums.ZW_Response_Frame_Keys
            key.FuncID = Zensys.ZWave.Enums.FUNC.SEND_NODE_INFORMATION

            ' The Try covers both branches, so a callback shorter than four bytes leaves SendID
            ' unassigned instead of failing the whole handler.
            Try
                If RR = ZW_ControllerConst.RR.Response Then
                    key.SendID = SEND_NODE_INFORMATION_FuncID ' Use what was sent to assign any incoming response without SendID
                Else
                    key.SendID = Frame(3)
                End If
            Catch ex As Exception
            End Try

            'if not set, just return
            If Response(key) Is Nothing Then
                Util.LogDebug(": ZW_SEND_NODE_INFORMATION " & RR.ToString & " received, Response not set - frame NOT processed.")
                Return
            End If

            Dim rfo As Response_Frame_Object = Response(key)

            If RR = ZW_ControllerConst.RR.Request Then
                If gDebugLog Then Util.LogDebug(": REQUEST: ZW_SEND_NODE_INFORMATION, Frame=" & Debug_Frame(Frame))
                If rfo IsNot Nothing Then
                    If rfo.FuncID = Zensys.ZWave.Enums.FUNC.SEND_NODE_INFORMATION Then
                        rfo.Frame = Frame
                        rfo.Received = True
                        rfo.StatusReturn.Status = Frame(4)
                        ' Byte 4 is read as a send status. OK completes the transaction. NOROUTE,
                        ' NO_ACK, any HOP_n_FAIL and COMPLETE_FAIL set Error_Abort.
                        ' ROUTING_NOT_IDLE, Unset and any value not listed leave only Received
                        ' set.
                        Select Case rfo.StatusReturn.SEND_DATA_Status
                            Case ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_OK
                                rfo.Complete = True
                            Case ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_NOROUTE
                                rfo.Error_Abort = True
                            Case ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_NO_ACK
                                rfo.Error_Abort = True
                            Case ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_HOP_0_FAIL, ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_HOP_1_FAIL, ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_HOP_2_FAIL, ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_HOP_3_FAIL, ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_HOP_4_FAIL
                                rfo.Error_Abort = True
                            Case ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_ROUTING_NOT_IDLE
                            Case ZW_ControllerConst.SEND_DATA_Status.Unset
                            Case ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL
                                rfo.Error_Abort = True
                        End Select
                        Response(key) = rfo
                    End If
                End If
            ElseIf RR = ZW_ControllerConst.RR.Response Then
                If gDebugLog Then Util.LogDebug(": RESPONSE: ZW_SEND_NODE_INFORMATION, Frame=" & Debug_Frame(Frame))
                If rfo IsNot Nothing Then
                    If rfo.FuncID = Zensys.ZWave.Enums.FUNC.SEND_NODE_INFORMATION Then
                        rfo.Frame = Frame
                        rfo.Received = True
                        ' The return byte is read only when the frame has at least four bytes; a
                        ' shorter reply still sets Received, with no return value stored.
                        If Frame.Length > 3 Then
                            rfo.StatusReturn.Retrn = Frame(3)

                            ' A true return keeps the object at Received until the callback
                            ' arrives; false sets Error_Abort.
                            If rfo.StatusReturn.SEND_DATA_Return Then
                                rfo.Received = True
                            Else
                                rfo.Error_Abort = True
                            End If

                        End If
                        Response(key) = rfo
                    End If
                End If
            End If
        Catch ex As Exception
            Util.LogError(": Exception processing ZW_SEND_NODE_INFORMATION/" & RR.ToString & "=" & ex.Message)
        End Try
    End Sub

#End Region

End Class

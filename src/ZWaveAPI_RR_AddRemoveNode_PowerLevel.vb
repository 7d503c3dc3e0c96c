Imports System.IO.Ports
Imports System.Threading
Imports Zensys.ZWave
Imports Zensys.ZWave.Enums
Imports Zensys.ZWave.Transport
Imports Network = Zensys.ZWave.Network

Partial Class ZWaveAPI

    'This section contains the processing of each Z-Wave API Request and Response frame
#Region "Process Incoming Data = Requests and Responses"

#Region "Response Methods"

    ''' <summary>
    ''' Process incoming ZW_ADD_NODE_TO_NETWORK frame.
    ''' </summary>
    ''' <param name="RR">Request or Response</param>
    ''' <param name="Frame">The data frame.</param>
    Private Sub RR_ZW_ADD_NODE_TO_NETWORK(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
        Dim sn As Byte
        Dim key As ZW_ConstantsEnums.ZW_Response_Frame_Keys

        Try

            sn = 0
            If Not Frame Is Nothing AndAlso Frame.Length > 3 Then
                sn = Frame(3)
            End If
            ' The key pairs the function with the callback id, so several outstanding adds can be
            ' told apart. A null or short frame gives id 0.
            key = ResponseKey(ZW_ConstantsEnums.ZW_Functions.ZW_ADD_NODE_TO_NETWORK, sn)
            ' A frame with no registered response is logged and dropped. Nothing is waiting for
            ' it.
            If Response(key) Is Nothing Then
                LogDebug(": ZW_ADD_NODE_TO_NETWORK " & RR.ToString & " received, Response not set - frame NOT processed.")
                Exit Sub
            End If
            If RR = ZW_ControllerConst.RR.Request Then

                If gDebugLog Then LogDebug(": REQUEST: ZW_ADD_NODE_TO_NETWORK, Frame=" & Debug_Frame(Frame))

                Dim r As Response_Frame_Object

                r = Response(key)
                If Not r Is Nothing Then
                    If r.FuncID = ZW_ConstantsEnums.ZW_Functions.ZW_ADD_NODE_TO_NETWORK Then
                        ' The callback is accepted only when its id byte matches the SendID stored
                        ' when the request was sent.
                        If r.SendID = sn Then

                            r.Frame = Frame

                            ' The callback status is at byte 4. Retrn is forced to 1 because no
                            ' immediate return byte is read on this path.
                            r.StatusReturn.Status = Frame(4)
                            r.StatusReturn.Retrn = 1

                            r.Received = True

                            ' Only ADD_NODE_STATUS_DONE marks the request complete. Every other
                            ' status leaves it open for more callbacks.
                            If r.StatusReturn.ADD_NODE_NETWORK_Status = ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_DONE Then
                                r.Complete = True
                                Response(key) = r
                            ElseIf r.StatusReturn.ADD_NODE_NETWORK_Status = ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_ADDING_CONTROLLER Or r.StatusReturn.ADD_NODE_NETWORK_Status = ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_ADDING_SLAVE Then
                                ' The node id at byte 5 is recorded only when the frame reaches
                                ' that far. Otherwise SetNode and Node_Affected keep their earlier
                                ' values.
                                If Frame.Length > 5 Then
                                    r.StatusReturn.SetNode = Frame(5)
                                    r.Node_Affected = Frame(5)
                                End If
                                If Frame.Length > 6 Then
                                    If Frame(6) > 0 Then
                                        Try
                                            ' Frame(6) is a byte count, and the bytes follow from
                                            ' index 7. With Frame(6) = 3, StatusBytes gets indices
                                            ' 0 to 2 from Frame(7) to Frame(9). The array is
                                            ' resized before the copy, so if the frame is shorter
                                            ' than the count, StatusBytes is left zero-filled and
                                            ' the exception is dropped.
                                            ReDim r.StatusBytes(Frame(6) - 1)
                                            Array.Copy(Frame, 7, r.StatusBytes, 0, Frame(6))
                                        Catch ex As Exception
                                            ' do nothing
                                        End Try
                                    End If
                                End If
                                ' These flags stay set on r across later callbacks, because r is
                                ' stored back under the same key. The PROTOCOL_DONE branch reads
                                ' Adding_Controller, so replication status is set only if an
                                ' ADDING_CONTROLLER callback came before it.
                                If r.StatusReturn.ADD_NODE_NETWORK_Status = ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_ADDING_CONTROLLER Then
                                    r.StatusReturn.ADD_NODE_NETWORK_Adding_Controller = True
                                End If
                                If r.StatusReturn.ADD_NODE_NETWORK_Status = ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_ADDING_SLAVE Then
                                    r.StatusReturn.ADD_NODE_NETWORK_Adding_Slave = True
                                End If
                            ElseIf r.StatusReturn.ADD_NODE_NETWORK_Status = ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_PROTOCOL_DONE Then
                                ' if awaiting replication complete, terminate the protocol immediately
                                If r.StatusReturn.ADD_NODE_NETWORK_Adding_Controller Then
                                    ' set the replication status to started
                                    ' before terminating the add code.
                                    m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_STARTED
                                    ' Both branches end the add the same way. The controller
                                    ' branch differs only in setting m_replicationStatus first.
                                    AddProtocolWaitForFinish(sn)
                                Else
                                    AddProtocolWaitForFinish(sn)
                                End If

                            ElseIf r.StatusReturn.ADD_NODE_NETWORK_Status = ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_FAILED Or r.StatusReturn.ADD_NODE_NETWORK_Status = ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_NOT_PRIMARY Then
                                ' The controller has ended the add: the request is finished, so the queue is released.
                                r.Complete = True
                            End If
                            Response(key) = r
                        End If
                    End If
                End If

            ElseIf RR = ZW_ControllerConst.RR.Response Then
                ' The immediate response to the add request is only logged. All state changes come
                ' from the callback requests.
                If gDebugLog Then LogDebug(": RESPONSE: ZW_ADD_NODE_TO_NETWORK, Frame=" & Debug_Frame(Frame))
            End If

        Catch ex As Exception

            LogError(": Exception processing ZW_ADD_NODE_TO_NETWORK/" & RR.ToString & "=" & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Process incoming ZW_REMOVE_NODE_FROM_NETWORK frame.
    ''' </summary>
    ''' <param name="RR">Request or Response</param>
    ''' <param name="Frame">Data frame.</param>
    Private Sub RR_ZW_REMOVE_NODE_FROM_NETWORK(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
        Dim sn As Byte
        Dim key As ZW_ConstantsEnums.ZW_Response_Frame_Keys

        Try

            sn = 0
            If Not Frame Is Nothing AndAlso Frame.Length > 3 Then
                sn = Frame(3)
            End If
            key = ResponseKey(ZW_ConstantsEnums.ZW_Functions.ZW_REMOVE_NODE_FROM_NETWORK, sn)
            If Response(key) Is Nothing Then
                If gDebugLog Then LogDebug(": ZW_REMOVE_NODE_FROM_NETWORK " & RR.ToString & " received, Response not set - frame NOT processed.")
                Exit Sub
            End If
            If RR = ZW_ControllerConst.RR.Request Then

                If gDebugLog Then LogDebug(": REQUEST: ZW_REMOVE_NODE_FROM_NETWORK, Frame=" & Debug_Frame(Frame))

                Dim r As Response_Frame_Object

                r = Response(key)
                If Not r Is Nothing Then
                    ' Unlike the add handler, this does not compare the callback id with r.SendID.
                    ' The key lookup alone matches the frame.
                    If r.FuncID = ZW_ConstantsEnums.ZW_Functions.ZW_REMOVE_NODE_FROM_NETWORK Then

                        System.Console.WriteLine("REQUEST ZW_REMOVE_NODE_FROM_NETWORK = " & Debug_Frame(Frame), LogType.LOG_ERROR)

                        r.Frame = Frame

                        r.StatusReturn.Status = Frame(4)
                        ' Byte 4 is the status and byte 5 the node being removed.
                        r.StatusReturn.SetNode = Frame(5)

                        r.Received = True

                        If r.StatusReturn.REMOVE_NODE_NETWORK_Status = ZW_ControllerConst.REMOVE_NODE_NETWORK_Status.REMOVE_NODE_STATUS_REMOVING_SLAVE Then

                            r.StatusReturn.REMOVE_NODE_NETWORK_Removing_Slave = True

                        ElseIf r.StatusReturn.REMOVE_NODE_NETWORK_Status = ZW_ControllerConst.REMOVE_NODE_NETWORK_Status.REMOVE_NODE_STATUS_REMOVING_CONTROLLER Then

                            r.StatusReturn.REMOVE_NODE_NETWORK_Removing_Controller = True

                        ElseIf r.StatusReturn.REMOVE_NODE_NETWORK_Status = ZW_ControllerConst.REMOVE_NODE_NETWORK_Status.REMOVE_NODE_STATUS_DONE Then
                            ' Terminate runs before Complete is set. A caller waiting on Complete
                            ' therefore resumes only after the removal protocol has been ended.
                            DoWait(250)
                            RemoveProtocolTerminate()
                            r.Complete = True

                        ElseIf r.StatusReturn.REMOVE_NODE_NETWORK_Status = ZW_ControllerConst.REMOVE_NODE_NETWORK_Status.REMOVE_NODE_STATUS_LEARN_READY Then

                            ' LEARN_READY counts as completion, not as an error.
                            r.Complete = True

                        ElseIf r.StatusReturn.REMOVE_NODE_NETWORK_Status = ZW_ControllerConst.REMOVE_NODE_NETWORK_Status.REMOVE_NODE_STATUS_FAILED Then

                            ' FAILED and NOT_PRIMARY both abort the request. A caller cannot tell
                            ' them apart from the flags, only from StatusReturn.
                            r.Error_Abort = True

                        ElseIf r.StatusReturn.REMOVE_NODE_NETWORK_Status = ZW_ControllerConst.REMOVE_NODE_NETWORK_Status.REMOVE_NODE_STATUS_NOT_PRIMARY Then

                            r.Error_Abort = True

                        End If

                        ' The updated object is stored back under the same key on every callback,
                        ' including intermediate states.
                        Response(key) = r

                    End If
                End If

            ElseIf RR = ZW_ControllerConst.RR.Response Then

                If gDebugLog Then LogDebug(": RESPONSE: ZW_REMOVE_NODE_FROM_NETWORK, Frame=" & Debug_Frame(Frame))

            End If

        Catch ex As Exception

            LogError(": Exception processing ZW_REMOVE_NODE_FROM_NETWORK/" & RR.ToString & "=" & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Process incoming ApplicationControllerUpdate Message (a controller add, remove or node info received)
    ''' </summary>
    ''' <param name="Frame">The data frame.</param>
    ''' <remarks></remarks>

    Private Sub RR_ZW_APPLICATION_CONTROLLER_UPDATE(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
        Dim sn As Byte

        Try

            ' check to see we're using the updated controller update method
            If Response(ResponseKey(ZW_ConstantsEnums.ZW_Functions.IDENTIFY_NODE, 0)) Is Nothing AndAlso Response(ResponseKey(ZW_ConstantsEnums.ZW_Functions.GET_CONTROLLER_CAPABILITIES, 0)) Is Nothing Then

                ' not using updated Controller Update functionality
                RR_ZW_APPLICATION_CONTROLLER_UPDATE_Alternate(RR, Frame)
                ' The Boolean result of the alternate handler is not used here. No response object
                ' is updated on this path.
                Return

            End If

            ' if gets here, we're using the updated controller update
            If Response(ResponseKey(ZW_ConstantsEnums.ZW_Functions.IDENTIFY_NODE, 0)) IsNot Nothing Then
                ' Here sn holds a function id, not a callback id, and the key's second part is 0.
                ' When both IDENTIFY_NODE and GET_CONTROLLER_CAPABILITIES are registered,
                ' IDENTIFY_NODE takes the frame.
                sn = ZW_ConstantsEnums.ZW_Functions.IDENTIFY_NODE
            Else
                sn = ZW_ConstantsEnums.ZW_Functions.GET_CONTROLLER_CAPABILITIES
            End If

            If RR = ZW_ControllerConst.RR.Request Then  ' Request

                If gDebugLog Then LogDebug(": REQUEST: ZW_APPLICATION_CONTROLLER_UPDATE, Frame=" & Debug_Frame(Frame))

                Dim r As Response_Frame_Object
                r = Response(ResponseKey(sn, 0))
                If Not r Is Nothing Then

                    ' UpdateState – 0x84 Update state - A Node info frame has been received
                    If Frame(3) = ZW_ControllerConst.CONTROLLER_UPDATE_Status.NODE_INFO_RECEIVED Then

                        ' type must be OK
                        If r.FuncID = ZW_ConstantsEnums.ZW_Functions.IDENTIFY_NODE Or r.FuncID = ZW_ConstantsEnums.ZW_Functions.GET_CONTROLLER_CAPABILITIES Then

                            r.Frame = Frame
                            r.StatusReturn.Status = Frame(3)
                            r.Received = True

                            ' Identical Successive Node Info Detection
                            ' Look for a node info frame identical to the previous one.  If found,
                            ' do not process it.  THis is improvement 1 under v1.1 updates to the 
                            ' static controller update frame.
                            'If we are not a portable (The only time we get messages without having
                            ' started a request), this step does not need to be done.

                            Dim C As clsZWNetwork_V3dot0 = MyNetwork()

                            If C Is Nothing Then
                                ' if zware has not yet started, we have to process each node information
                                ' message
                                If Not ProcessControllerUpdate(Frame) Then
                                    ' On failure the abort is stored and the handler exits before
                                    ' Complete is set.
                                    r.Error_Abort = True
                                    Response(ResponseKey(sn, 0)) = r
                                    Exit Sub
                                End If
                            Else
                                ' when is zware is running (portable), we need to check that
                                ' the node id has changed.  If it hasn't, d
                                ' don't process the frame and mark it as an incomplete
                                ' transmission so that the second transmission is performed 
                                ' the procedural logic will resend the second version            
                                Dim node_ID As Byte
                                ' The node id is at byte 4. Byte 3 is the update state checked
                                ' above.
                                node_ID = Frame(4)
                                ' Node ids from 1 to 232 are checked. Any other value skips
                                ' processing, but the request is still marked Complete below.
                                If node_ID > 0 AndAlso node_ID < 233 Then
                                    ' The same node reported twice in a row is processed once. The
                                    ' second frame is skipped and LastNodeInfo drops to 0, so a
                                    ' third frame repeats the cycle. For frames naming node 5, 5,
                                    ' 5, the first and third are processed and the second is
                                    ' skipped.
                                    If Not node_ID = C.LastNodeInfo Then
                                        ' New node detected as being affected
                                        C.LastNodeInfo = node_ID
                                        ' This call will load the network and node objects as well
                                        If Not ProcessControllerUpdate(Frame) Then
                                            r.Error_Abort = True
                                            Response(ResponseKey(sn, 0)) = r
                                            Exit Sub
                                        End If
                                    Else
                                        ' set it to zero so we don't get hung up
                                        C.LastNodeInfo = 0
                                    End If
                                End If
                            End If
                            ' if we got to here the frame was either processed or
                            ' skipped.  Set the received flag on the controller
                            '  function object
                            r.Complete = True
                            ' Complete is set whether the frame was processed, skipped as a
                            ' repeat, or held an out-of-range id. Only a ProcessControllerUpdate
                            ' failure ends in Error_Abort instead.
                            Response(ResponseKey(sn, 0)) = r
                            ' The node information answers a pending ZW_REQUEST_NODE_INFO.
                            If Response(ResponseKey(FUNC.ZW_REQUEST_NODE_INFO, 0)) IsNot Nothing Then Response(ResponseKey(FUNC.ZW_REQUEST_NODE_INFO, 0)).Complete = True
                        End If

                        '0x81 = transmissions failed
                    ElseIf Frame(3) = ZW_ControllerConst.CONTROLLER_UPDATE_Status.NODE_INFO_REQ_FAILED Then
                        ' Only requests registered under the two expected functions are aborted by
                        ' this state.
                        If r.FuncID = ZW_ConstantsEnums.ZW_Functions.IDENTIFY_NODE Or r.FuncID = ZW_ConstantsEnums.ZW_Functions.GET_CONTROLLER_CAPABILITIES Then
                            r.Frame = Frame
                            r.StatusReturn.Status = Frame(3)
                            r.Error_Abort = True
                            Response(ResponseKey(sn, 0)) = r
                        End If
                        If Response(ResponseKey(FUNC.ZW_REQUEST_NODE_INFO, 0)) IsNot Nothing Then Response(ResponseKey(FUNC.ZW_REQUEST_NODE_INFO, 0)).Error_Abort = True
                    End If
                End If
            ElseIf RR = ZW_ControllerConst.RR.Response Then  ' Response
                If gDebugLog Then LogDebug(": RESPONSE: ZW_APPLICATION_CONTROLLER_UPDATE, Frame=" & Debug_Frame(Frame))
            End If
        Catch ex As Exception
            LogError(": Exception processing ZW_APPLICATION_CONTROLLER_UPDATE/" & RR.ToString & "=" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Alternate Controller Update Frame Processor
    ''' </summary>
    ''' <param name="RR">Was this request for the Serial api or response</param>
    ''' <param name="Frame">Frame bytes</param>
    ''' <returns>True if we have completed processing of this message.  False if we need
    ''' to set the response object(s) to the event/timeout state.</returns>
    ''' <remarks></remarks>

    Private Function RR_ZW_APPLICATION_CONTROLLER_UPDATE_Alternate(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte) As Boolean

        Try
            ' some older version of the controller library do not have the GetControllerCapabilities function
            ' and do not return a success or failure correctly (version 1.3).

            If RR = ZW_ControllerConst.RR.Request Then  ' Request

                If gDebugLog Then LogDebug(": REQUEST: ZW_APPLICATION_CONTROLLER_UPDATE, Frame=" & Debug_Frame(Frame))

                ' UpdateState – 0x84 Update state - A Node info frame has been received
                If Frame(3) = ZW_ControllerConst.CONTROLLER_UPDATE_Status.NODE_INFO_RECEIVED Then

                    ' type must be OK
                    If Frame(2) = ZW_ConstantsEnums.ZW_Functions.IDENTIFY_NODE Or Frame(2) = ZW_ConstantsEnums.ZW_Functions.GET_CONTROLLER_CAPABILITIES Then

                        ' Identical Successive Node Info Detection
                        ' Look for a node info frame identical to the previous one.  If found,
                        ' do not process it.  THis is improvement 1 under v1.1 updates to the 
                        ' static controller update frame.
                        'If we are not a portable (The only time we get messages without having
                        ' started a request), this step does not need to be done.

                        Dim C As clsZWNetwork_V3dot0 = MyNetwork()

                        ' If the network object has not been created, every node info frame is
                        ' processed, with no repeat check.
                        If C Is Nothing Then
                            ' if zware has not yet started, we have to process each node information
                            ' message
                            If Not ProcessControllerUpdate(Frame) Then
                                Return False
                            End If
                        Else
                            ' when is zware is running (portable), we need to check that
                            ' the node id has changed.  If it hasn't, d
                            ' don't process the frame and mark it as an incomplete
                            ' transmission so that the second transmission is performed 
                            ' the procedural logic will resend the second version            
                            Dim node_ID As Byte
                            node_ID = Frame(4)
                            ' Same 1 to 232 range and repeat rule as the main handler. A repeated
                            ' node is skipped and LastNodeInfo is reset to 0.
                            If node_ID > 0 AndAlso node_ID < 233 Then
                                If Not node_ID = C.LastNodeInfo Then
                                    ' New node detected as being affected
                                    C.LastNodeInfo = node_ID
                                    ' This call will load the network and node objects as well
                                    If Not ProcessControllerUpdate(Frame) Then
                                        Return False
                                    End If
                                Else
                                    ' set it to zero so we don't get hung up
                                    C.LastNodeInfo = 0
                                End If
                            End If
                        End If
                        ' if we got to here the frame was either processed or
                        ' skipped.
                        Return True
                    Else
                        ' A node info frame whose byte 2 is neither IDENTIFY_NODE nor
                        ' GET_CONTROLLER_CAPABILITIES is not processed.
                        Return False
                    End If
                    '0x81 = transmissions failed
                ElseIf Frame(3) = ZW_ControllerConst.CONTROLLER_UPDATE_Status.NODE_INFO_REQ_FAILED Then
                    ' A removed-or-updated state ends processing with False.
                    Return False
                End If

            ElseIf RR = ZW_ControllerConst.RR.Response Then  ' Response

                If gDebugLog Then LogDebug(": RESPONSE: ZW_APPLICATION_CONTROLLER_UPDATE, Frame=" & Debug_Frame(Frame))
                ' Immediate responses are only logged and return False.
                Return False

            End If
        Catch ex As Exception

            LogError(": Exception processing ZW_APPLICATION_CONTROLLER_UPDATE/" & RR.ToString & "=" & ex.Message)

        End Try

        ' Also reached after an exception, or when the update state is neither node info nor
        ' removed-or-updated.
        Return False

    End Function

    ''' <summary>
    ''' Process incoming ZW_GET_NEIGHBOR_COUNT frame.
    ''' </summary>
    ''' <param name="RR">Request or Response</param>
    ''' <param name="Frame">The data frame.</param>
    Private Sub RR_ZW_GET_NEIGHBOR_COUNT(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
        Dim key As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim r As Response_Frame_Object

        Try

            key = Nothing
            ' Only FuncID is set, so the rest of the key keeps its default. Requests handled this
            ' way are keyed by function alone, which allows one of each outstanding at a time.
            key.FuncID = ZW_ConstantsEnums.ZW_Functions.ZW_GET_NEIGHBOR_COUNT
            If Response(key) Is Nothing Then
                LogDebug(": ZW_GET_NEIGHBOR_COUNT " & RR.ToString & " received, Response not set - frame NOT processed.")
                Exit Sub
            End If
            r = Response(key)
            If Not r Is Nothing Then
                If RR = ZW_ControllerConst.RR.Request Then

                    ' nothing to do

                ElseIf RR = ZW_ControllerConst.RR.Response Then

                    If gDebugLog Then LogDebug(": RESPONSE: ZW_GET_NEIGHBOR_COUNT, Frame=" & Debug_Frame(Frame))

                    If r.FuncID = ZW_ConstantsEnums.ZW_Functions.ZW_GET_NEIGHBOR_COUNT Then

                        r.StatusReturn.Retrn = Frame(3)
                        ' A failed count aborts the request with Received left False. Any other
                        ' value is the count itself and completes it.
                        If r.StatusReturn.GET_NEIGHBOR_COUNT_Return = ZW_ControllerConst.GET_NEIGHBOR_COUNT_Return.NEIGHBORS_COUNT_FAILED Then
                            r.Error_Abort = True
                        Else
                            r.Received = True
                            r.Complete = True
                        End If
                        Response(key) = r
                    End If

                End If
            End If
        Catch ex As Exception

            LogError(": Exception processing ZW_GET_NEIGHBOR_COUNT/" & RR.ToString & "=" & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Handles the answer to a set-radio-power request. The return byte at index 3 is stored and
    ''' the request completes whatever its value.
    ''' </summary>
    Private Sub RR_ZW_RF_POWER_LEVEL_SET(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
        Dim key As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim r As Response_Frame_Object

        Try

            key = Nothing
            key.FuncID = ZW_ConstantsEnums.ZW_Functions.ZW_RF_POWER_LEVEL_SET
            If Response(key) Is Nothing Then
                LogDebug(": ZW_RF_POWER_LEVEL_SET " & RR.ToString & " received, Response not set - frame NOT processed.")
                Exit Sub
            End If
            r = Response(key)
            If Not r Is Nothing Then
                If RR = ZW_ControllerConst.RR.Request Then

                    ' nothing to do

                ElseIf RR = ZW_ControllerConst.RR.Response Then

                    If gDebugLog Then LogDebug(": RESPONSE: ZW_RF_POWER_LEVEL_SET, Frame=" & Debug_Frame(Frame))

                    If r.FuncID = ZW_ConstantsEnums.ZW_Functions.ZW_RF_POWER_LEVEL_SET Then
                        ' No return value is treated as failure here.
                        r.StatusReturn.Retrn = Frame(3)
                        r.Received = True
                        r.Complete = True
                        Response(key) = r
                    End If

                End If
            End If
        Catch ex As Exception

            LogError(": Exception processing ZW_RF_POWER_LEVEL_SET/" & RR.ToString & "=" & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Handles the answer to a get-radio-power request. Byte 3 is stored as the return value, and
    ''' the request always completes.
    ''' </summary>
    Private Sub RR_ZW_RF_POWER_LEVEL_GET(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
        Dim key As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim r As Response_Frame_Object

        Try

            key = Nothing
            key.FuncID = ZW_ConstantsEnums.ZW_Functions.ZW_RF_POWER_LEVEL_GET
            If Response(key) Is Nothing Then
                LogDebug(": ZW_RF_POWER_LEVEL_GET " & RR.ToString & " received, Response not set - frame NOT processed.")
                Exit Sub
            End If
            r = Response(key)
            If Not r Is Nothing Then
                If RR = ZW_ControllerConst.RR.Request Then

                    ' nothing to do

                ElseIf RR = ZW_ControllerConst.RR.Response Then

                    If gDebugLog Then LogDebug(": RESPONSE: ZW_RF_POWER_LEVEL_GET, Frame=" & Debug_Frame(Frame))

                    If r.FuncID = ZW_ConstantsEnums.ZW_Functions.ZW_RF_POWER_LEVEL_GET Then

                        r.StatusReturn.Retrn = Frame(3)

                        r.Received = True
                        r.Complete = True

                        Response(key) = r

                    End If

                End If
            End If
        Catch ex As Exception

            LogError(": Exception processing ZW_RF_POWER_LEVEL_GET/" & RR.ToString & "=" & ex.Message)

        End Try

    End Sub


    ''' <summary>
    ''' Handles both the immediate response and the later callback for a test frame. Only the
    ''' callback decides success or failure.
    ''' </summary>
    Private Sub RR_ZW_SEND_TEST_FRAME(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
        Dim sn As Byte
        Dim key As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim r As Response_Frame_Object

        Try

            sn = 0

            If Not Frame Is Nothing AndAlso Frame.Length > 3 Then
                sn = Frame(3)
            End If

            ' SendStaticUpdate sends data under node number 0 so currently SendTestFrame_FuncID = 0
            ' Set SendTestFrame_FuncID to the correct funcId in the interface controller object
            ' This could cause problems if we are sending two test frames at the same time.

            If sn = 0 Then
                ' Callbacks whose id byte is 0 are matched with SendTestFrame_FuncID instead. That
                ' field must be set before the frame is sent.
                sn = SendTestFrame_FuncID
            End If

            key = ResponseKey(ZW_ConstantsEnums.ZW_Functions.ZW_SEND_TEST_FRAME, sn)

            If Response(key) Is Nothing Then
                LogDebug(": ZW_SEND_TEST_FRAME " & RR.ToString & " received, Response not set - frame NOT processed.")
                Exit Sub
            End If

            ' get the response object
            r = Response(key)

            If Not r Is Nothing Then

                If RR = ZW_ControllerConst.RR.Request Then

                    If gDebugLog Then LogDebug(": REQUEST: ZW_SEND_TEST_FRAME, Frame=" & Debug_Frame(Frame))

                    If r.FuncID = ZW_ConstantsEnums.ZW_Functions.ZW_SEND_TEST_FRAME Then


                        r.StatusReturn.Status = Frame(4)
                        r.Received = True

                        ' Only TRANSMIT_COMPLETE_OK completes the send. Any other transmit status
                        ' aborts it.
                        If r.StatusReturn.SEND_DATA_Status = ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_OK Then
                            r.Complete = True
                        Else
                            r.Error_Abort = True
                        End If
                        Response(key) = r

                    End If

                ElseIf RR = ZW_ControllerConst.RR.Response Then

                    If gDebugLog Then LogDebug(": RESPONSE: ZW_SEND_TEST_FRAME, Frame=" & Debug_Frame(Frame))

                    If r.FuncID = ZW_ConstantsEnums.ZW_Functions.ZW_SEND_TEST_FRAME Then

                        ' The immediate response stores its return byte and sets Received but
                        ' never Complete. Completion comes only from the callback request.
                        r.StatusReturn.Retrn = Frame(3)
                        r.Received = True
                        Response(key) = r

                    End If

                End If

            End If

        Catch ex As Exception

            LogError(": Exception processing ZW_SEND_TEST_FRAME/" & RR.ToString & "=" & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Handles the answer to a failed-node check. The return byte is stored as is, so a node
    ''' reported as failed still counts as a completed request.
    ''' </summary>
    Private Sub RR_ZW_IS_FAILED_NODE(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
        Dim key As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim r As Response_Frame_Object

        Try

            key = Nothing
            key.FuncID = ZW_ConstantsEnums.ZW_Functions.ZW_IS_FAILED_NODE
            If Response(key) Is Nothing Then
                LogDebug(": ZW_IS_FAILED_NODE " & RR.ToString & " received, Response not set - frame NOT processed.")
                Exit Sub
            End If
            r = Response(key)
            If Not r Is Nothing Then
                If RR = ZW_ControllerConst.RR.Request Then

                    ' nothing to do

                ElseIf RR = ZW_ControllerConst.RR.Response Then

                    If gDebugLog Then LogDebug(": RESPONSE: ZW_IS_FAILED_NODE, Frame=" & Debug_Frame(Frame))

                    If r.FuncID = ZW_ConstantsEnums.ZW_Functions.ZW_IS_FAILED_NODE Then
                        r.StatusReturn.Retrn = Frame(3)
                        r.Received = True
                        r.Complete = True
                        Response(key) = r
                    End If

                End If
            End If
        Catch ex As Exception

            LogError(": Exception processing ZW_IS_FAILED_NODE/" & RR.ToString & "=" & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' zw_is_node_within_direct_range
    ''' </summary>
    ''' <param name="RR"></param>
    ''' <param name="Frame"></param>
    ''' <remarks></remarks>
    Private Sub RR_ZW_IS_NODE_WITHIN_DIRECT_RANGE(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
        Dim key As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim r As Response_Frame_Object

        Try

            key = Nothing
            key.FuncID = ZW_ConstantsEnums.ZW_Functions.ZW_IS_NODE_WITHIN_DIRECT_RANGE
            If Response(key) Is Nothing Then
                LogDebug(": ZW_IS_NODE_WITHIN_DIRECT_RANGE " & RR.ToString & " received, Response not set - frame NOT processed.")
                Exit Sub
            End If
            r = Response(key)
            If Not r Is Nothing Then
                If RR = ZW_ControllerConst.RR.Request Then

                    ' nothing to do

                ElseIf RR = ZW_ControllerConst.RR.Response Then

                    If gDebugLog Then LogDebug(": RESPONSE: ZW_IS_NODE_WITHIN_DIRECT_RANGE, Frame=" & Debug_Frame(Frame))

                    If r.FuncID = ZW_ConstantsEnums.ZW_Functions.ZW_IS_NODE_WITHIN_DIRECT_RANGE Then
                        r.StatusReturn.Retrn = Frame(3)
                        r.Received = True
                        r.Complete = True
                        Response(key) = r
                    End If
                End If
            End If
        Catch ex As Exception
            LogError(": Exception processing ZW_IS_NODE_WITHIN_DIRECT_RANGE/" & RR.ToString & "=" & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Handles the answer to a neighbour check between two nodes.
    ''' </summary>
    Private Sub RR_ZW_ARE_NODES_NEIGHBORS(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
        Dim key As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim r As Response_Frame_Object

        Try

            key = Nothing
            key.FuncID = ZW_ConstantsEnums.ZW_Functions.ZW_ARE_NODES_NEIGHBORS
            If Response(key) Is Nothing Then
                LogDebug(": ZW_ARE_NODES_NEIGHBORS " & RR.ToString & " received, Response not set - frame NOT processed.")
                Exit Sub
            End If
            r = Response(key)
            If Not r Is Nothing Then
                If RR = ZW_ControllerConst.RR.Request Then

                    ' nothing to do

                ElseIf RR = ZW_ControllerConst.RR.Response Then

                    If gDebugLog Then LogDebug(": RESPONSE: ZW_ARE_NODES_NEIGHBORS, Frame=" & Debug_Frame(Frame))

                    If r.FuncID = ZW_ConstantsEnums.ZW_Functions.ZW_ARE_NODES_NEIGHBORS Then

                        r.StatusReturn.Retrn = Frame(3)

                        ' A false answer sets Error_Abort. Callers therefore see "not neighbours"
                        ' as an abort, not as a completed result.
                        If r.StatusReturn.ARE_NODES_NEIGHBOURS_Return Then
                            r.Received = True
                            r.Complete = True
                        Else
                            r.Error_Abort = True
                        End If
                        Response(key) = r
                    End If

                End If
            End If
        Catch ex As Exception

            LogError(": Exception processing ZW_ARE_NODES_NEIGHBORS/" & RR.ToString & "=" & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Handles the answer to a set-route request. The two route bytes at indices 3 and 4 are kept.
    ''' </summary>
    Private Sub RR_ZW_SET_LAST_WORKING_ROUTE(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
        Dim key As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim r As Response_Frame_Object

        Try

            key = Nothing
            key.FuncID = ZW_ConstantsEnums.ZW_Functions.ZW_SET_LAST_WORKING_ROUTE
            If Response(key) Is Nothing Then
                LogDebug(": ZW_SET_LAST_WORKING_ROUTE " & RR.ToString & " received, Response not set - frame NOT processed.")
                Exit Sub
            End If
            r = Response(key)
            If Not r Is Nothing Then
                If RR = ZW_ControllerConst.RR.Request Then

                    ' nothing to do

                ElseIf RR = ZW_ControllerConst.RR.Response Then

                    If gDebugLog Then LogDebug(": RESPONSE: ZW_SET_LAST_WORKING_ROUTE, Frame=" & Debug_Frame(Frame))

                    If r.FuncID = ZW_ConstantsEnums.ZW_Functions.ZW_SET_LAST_WORKING_ROUTE Then

                        ' At least 5 bytes are needed so that indices 3 and 4 exist. Shorter
                        ' frames abort the request.
                        If Frame.Length < 5 Then
                            ' frame too short to hold the route bytes
                            r.Error_Abort = True
                        Else

                            ' Upper bound 1 gives exactly two bytes.
                            Dim xLastWorkingRoute(1) As Byte
                            Try
                                Array.Copy(Frame, 3, xLastWorkingRoute, 0, 2)
                            Catch ex As Exception

                            End Try
                            r.StatusReturn.SET_LAST_WORKING_ROUTE_ReturnBytes = xLastWorkingRoute

                            r.Received = True
                            r.Complete = True

                            Response(key) = r
                        End If
                    End If
                End If
            End If
        Catch ex As Exception

            LogError(": Exception processing ZW_SET_LAST_WORKING_ROUTE/" & RR.ToString & "=" & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Handles the answer to a get-route request, keeping up to 7 bytes starting at index 3.
    ''' </summary>
    Private Sub RR_ZW_GET_LAST_WORKING_ROUTE(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
        Dim key As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim r As Response_Frame_Object

        Try

            key = Nothing
            key.FuncID = ZW_ConstantsEnums.ZW_Functions.ZW_GET_LAST_WORKING_ROUTE
            If Response(key) Is Nothing Then
                LogDebug(": ZW_GET_LAST_WORKING_ROUTE " & RR.ToString & " received, Response not set - frame NOT processed.")
                Exit Sub
            End If
            r = Response(key)
            If Not r Is Nothing Then
                If RR = ZW_ControllerConst.RR.Request Then

                    ' nothing to do

                ElseIf RR = ZW_ControllerConst.RR.Response Then

                    If gDebugLog Then LogDebug(": RESPONSE: ZW_GET_LAST_WORKING_ROUTE, Frame=" & Debug_Frame(Frame))

                    If r.FuncID = ZW_ConstantsEnums.ZW_Functions.ZW_GET_LAST_WORKING_ROUTE Then

                        Dim bytecount As Integer
                        ' Everything after the first three bytes is kept, up to 7 bytes. A 12-byte
                        ' frame gives 9, capped to 7, so bytes 3 to 9 are copied. A 3-byte frame
                        ' gives an empty array.
                        bytecount = Frame.Length - 3
                        If bytecount > 7 Then bytecount = 7

                        Dim xLastWorkingRoute(bytecount - 1) As Byte
                        Try
                            Array.Copy(Frame, 3, xLastWorkingRoute, 0, bytecount)
                        Catch ex As Exception

                        End Try
                        r.StatusReturn.GET_LAST_WORKING_ROUTE_ReturnBytes = xLastWorkingRoute

                        r.Received = True
                        r.Complete = True

                        Response(key) = r
                    End If
                End If
            End If
        Catch ex As Exception

            LogError(": Exception processing ZW_GET_LAST_WORKING_ROUTE/" & RR.ToString & "=" & ex.Message)

        End Try

    End Sub


#End Region

#End Region
End Class

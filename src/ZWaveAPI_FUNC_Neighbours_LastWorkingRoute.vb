' Builds Z-Wave serial API request frames for node neighbour checks, failed-node and direct-range
' checks, last working routes, SUC node settings, version and capability queries, and ending an
' add or remove node operation. Each frame is a byte array whose first byte is the array's own
' length, whose second byte is 0 and whose third byte is the function id, followed by that
' function's parameters. The Private FUNC_ID_ builders wrap the frame in a Response_Frame_Object,
' queue it through ZWaveAPIEnqueue and return a response key of FuncID plus SendID. The Friend_
' wrappers block on WaitForFinish for that key, then read the parsed StatusReturn from
' Me.Response. The three protocol-signal subs instead call Transmit directly and only log a
' failure.
Imports Scheduler
Imports Zensys.ZWave
Imports Zensys.ZWave.Enums
Imports Zensys.ZWave.Utils
Imports ZUpdate.ZW_ControllerConst
Imports ZUpdate.ZW_ProtocolConst
Partial Friend Class ZWaveAPI

#Region "When starting Inclusion Process with another Primary Controller "
    ''' <summary>
    ''' Sends the 0x4A/0x05 signal with the caller's FuncID as the sequence byte, making a 5-byte
    ''' frame. It goes straight to Transmit with no Response_Frame_Object, so nothing waits for or
    ''' matches a reply. A failed send is only logged, and any exception is swallowed, so the caller
    ''' never learns of either.
    ''' </summary>
    Private Sub AddProtocolWaitForFinish(ByVal FuncID As Byte)
        Dim Outgoing(4) As Byte

        Try
            ' Byte 0 counts the whole array, including itself: Outgoing(4) has five elements, so
            ' this byte is 5.
            Outgoing(0) = CByte(Outgoing.Length)
            Outgoing(1) = CByte(0)
            Outgoing(2) = CByte(&H4A)                    '// Func_id
            Outgoing(3) = CByte(&H5)                    '// Cmd_TYPE
            Outgoing(4) = FuncID                    '// Seq_No

            If Not Transmit(Outgoing, Outgoing.Length) Then
                Util.LogError(": Error, Add Node Protocol Finish signal failed to be sent - RESTART the controller at end of the operation.", Nothing, "")
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same 0x4A/0x05 signal as AddProtocolWaitForFinish, but as a 4-byte frame with no sequence
    ''' byte. It is sent directly, a failure is only logged and exceptions are swallowed.
    ''' </summary>
    Private Sub AddProtocolTerminate()
        Dim Outgoing(3) As Byte
        Try
            Outgoing(0) = CByte(Outgoing.Length)
            Outgoing(1) = CByte(0)
            Outgoing(2) = CByte(&H4A)                    '// Func_id
            Outgoing(3) = CByte(&H5)                    '// Cmd_TYPE

            If Not Transmit(Outgoing, Outgoing.Length) Then
                Util.LogError(": Error, Add Node Protocol Terminate signal failed to be sent - RESTART the controller at end of the operation.", Nothing, "")
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Counterpart of AddProtocolTerminate that uses function id 0x4B in a 4-byte frame. It is sent
    ''' directly, a failure is only logged and exceptions are swallowed.
    ''' </summary>
    Private Sub RemoveProtocolTerminate()
        Dim Outgoing(3) As Byte
        Try
            Outgoing(0) = CByte(Outgoing.Length)
            Outgoing(1) = CByte(0)
            Outgoing(2) = CByte(&H4B)                    '// Func_id
            Outgoing(3) = CByte(&H5)                    '// Cmd_TYPE

            If Not Transmit(Outgoing, Outgoing.Length) Then
                Util.LogError(": Error, Remove Node Protocol Terminate signal failed to be sent - RESTART the controller at end of the operation.", Nothing, "")
            End If
        Catch ex As Exception
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Queues a parameterless 3-byte capabilities request and returns its key (SendID 0) at once,
    ''' without waiting for the reply. There is no Priority parameter: the request is always
    ''' enqueued with priority True.
    ''' </summary>
    Private Function FUNC_ID_SERIAL_API_GET_CAPABILITIES() As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim Outgoing(2) As Byte
        Dim Msg As Response_Frame_Object = Nothing
        Dim RetVal As New ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Try
            Outgoing(0) = CByte(Outgoing.Length)
            Outgoing(1) = CByte(0)
            Outgoing(2) = CByte(FUNC.FUNC_ID_SERIAL_API_GET_CAPABILITIES)
            Msg = New Response_Frame_Object With {
                .FuncID = FUNC.FUNC_ID_SERIAL_API_GET_CAPABILITIES
            }
            RetVal.FuncID = Msg.FuncID
            RetVal.SendID = 0
            Msg.Outgoing = Outgoing
            Msg.OutgoingLen = Outgoing.Length
            ZWaveAPIEnqueue(Msg, True)
            Return RetVal
        Catch ex As Exception
            If Not Msg Is Nothing Then
                Msg.Error_Abort = True
                Return RetVal
            End If
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Queues a 3-byte version request with the caller's priority and returns the key at once. Msg
    ''' is created before the Try, so the catch always finds it set and returns the key, never
    ''' Nothing.
    ''' </summary>
    Private Function FUNC_ID_ZW_GET_VERSION(Optional ByVal Priority As Boolean = False) As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim Outgoing(2) As Byte
        Dim Msg As Response_Frame_Object = Nothing
        Dim RetVal As New ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Msg = New Response_Frame_Object
        Try
            Outgoing(0) = CByte(Outgoing.Length)
            Outgoing(1) = CByte(0)
            Outgoing(2) = CByte(FUNC.FUNC_ID_ZW_GET_VERSION)

            Msg.FuncID = FUNC.FUNC_ID_ZW_GET_VERSION

            RetVal.FuncID = Msg.FuncID
            RetVal.SendID = 0
            Msg.Outgoing = Outgoing
            Msg.OutgoingLen = Outgoing.Length
            ZWaveAPIEnqueue(Msg, Priority)
            Return RetVal
        Catch ex As Exception
            If Not Msg Is Nothing Then
                Msg.Error_Abort = True
                Return RetVal
            End If
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Maps the neighbour query to three states: t_True or f_False from the reply flag, and e_Error
    ''' if the key's FuncID is not a FUNC member, the wait fails, or the stored response is missing
    ''' or not Complete. The request is always sent with priority True.
    ''' </summary>
    Friend Function Friend_FUNC_ID_ZW_AreNodesNeighbours(ByVal Node1 As Byte, ByVal Node2 As Byte) As ZW_ConstantsEnums.TripleBoolean
        Dim Resp_Key As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim Wait As Boolean = False
        Resp_Key = FUNC_ID_ZW_AreNodesNeighbours(Node1, Node2, True)
        ' The enum check decides whether the builder produced a usable key before any waiting is
        ' done. The builder only returns Nothing from its catch when Msg was never created.
        If [Enum].IsDefined(GetType(FUNC), Resp_Key.FuncID) Then
            ' WaitForFinish blocks until the request finishes. A False result ends the call with
            ' e_Error before Me.Response is read.
            Wait = Me.WaitForFinish(Resp_Key, "Friend_FUNC_ID_ZW_AreNodesNeighbours", True, False)
            If Not Wait Then
                Return ZW_ConstantsEnums.TripleBoolean.e_Error
            End If
            ' The response is looked up by the same FuncID/SendID key the builder returned. With
            ' SendID fixed at 0, that key is the same for every call of this function.
            Dim Resp As Response_Frame_Object = Me.Response.Item(Resp_Key)
            If Not Resp Is Nothing AndAlso Resp.Complete Then
                If Resp.StatusReturn.ARE_NODES_NEIGHBOURS_Return Then
                    Return ZW_ConstantsEnums.TripleBoolean.t_True
                Else
                    Return ZW_ConstantsEnums.TripleBoolean.f_False
                End If
            Else
                Return ZW_ConstantsEnums.TripleBoolean.e_Error
            End If
        Else
            Return ZW_ConstantsEnums.TripleBoolean.e_Error
        End If
    End Function
    ''' <summary>
    ''' Builds the 5-byte frame length, 0, function id, Node1, Node2. The two node bytes are passed
    ''' through unchecked.
    ''' </summary>
    Private Function FUNC_ID_ZW_AreNodesNeighbours(ByVal Node1 As Byte, ByVal Node2 As Byte,
                                               Optional ByVal Priority As Boolean = False) As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim Outgoing(4) As Byte
        Dim Msg As Response_Frame_Object = Nothing
        Dim RetVal As New ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Msg = New Response_Frame_Object
        Try
            Outgoing(0) = CByte(Outgoing.Length)
            Outgoing(1) = CByte(0)
            Outgoing(2) = CByte(FUNC.FUNC_ID_ZW_ARE_NODES_NEIGHBOURS)
            Outgoing(3) = Node1
            Outgoing(4) = Node2
            Msg.FuncID = FUNC.FUNC_ID_ZW_ARE_NODES_NEIGHBOURS
            RetVal.FuncID = Msg.FuncID
            RetVal.SendID = 0
            Msg.Outgoing = Outgoing
            Msg.OutgoingLen = Outgoing.Length
            ZWaveAPIEnqueue(Msg, Priority)
            Return RetVal
        Catch ex As Exception
            If Not Msg Is Nothing Then
                Msg.Error_Abort = True
                Return RetVal
            End If
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' NeighborCount is returned ByRef. It is 0 on every path except t_True, so a caller can rely
    ''' on it only after checking the result.
    ''' </summary>
    Friend Function Friend_FUNC_ID_ZW_GetNeighborCount(ByVal Node1 As Byte, ByRef NeighborCount As Byte,
                                            Optional ByVal Priority As Boolean = False) As ZW_ConstantsEnums.TripleBoolean
        Dim Resp_Key As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim Wait As Boolean = False
        ' Cleared up front so every early return leaves a defined count instead of the caller's
        ' old value.
        NeighborCount = 0
        Resp_Key = FUNC_ID_ZW_GetNeighborCount(Node1)
        If [Enum].IsDefined(GetType(FUNC), Resp_Key.FuncID) Then
            Wait = Me.WaitForFinish(Resp_Key, "Friend_FUNC_ID_ZW_GetNeighborCount", True, False)
            If Not Wait Then
                Return ZW_ConstantsEnums.TripleBoolean.e_Error
            End If
            Dim Resp As Response_Frame_Object = Me.Response.Item(Resp_Key)
            If Not Resp Is Nothing AndAlso Resp.Complete Then
                ' The status field holds either a named code or the count itself. The two named
                ' codes are tested first so they are never read as a count. NEIGHBORS_COUNT_FAILED
                ' gives e_Error and NEIGHBORS_ID_INVALID gives f_False.
                If Resp.StatusReturn.GET_NEIGHBOR_COUNT_Return = ZW_ControllerConst.GET_NEIGHBOR_COUNT_Return.NEIGHBORS_COUNT_FAILED Then
                    Return ZW_ConstantsEnums.TripleBoolean.e_Error
                ElseIf Resp.StatusReturn.GET_NEIGHBOR_COUNT_Return = ZW_ControllerConst.GET_NEIGHBOR_COUNT_Return.NEIGHBORS_ID_INVALID Then
                    Return ZW_ConstantsEnums.TripleBoolean.f_False
                ElseIf CByte(Resp.StatusReturn.GET_NEIGHBOR_COUNT_Return) > 231 Then
                    Return ZW_ConstantsEnums.TripleBoolean.e_Error
                Else
                    NeighborCount = CByte(Resp.StatusReturn.GET_NEIGHBOR_COUNT_Return)
                    Return ZW_ConstantsEnums.TripleBoolean.t_True
                End If
            Else
                Return ZW_ConstantsEnums.TripleBoolean.e_Error
            End If
        Else
            Return ZW_ConstantsEnums.TripleBoolean.e_Error
        End If
    End Function
    ''' <summary>
    ''' Builds the 4-byte frame length, 0, function id, Node1, queues it with the given priority and
    ''' returns the SendID-0 key.
    ''' </summary>
    Private Function FUNC_ID_ZW_GetNeighborCount(ByVal Node1 As Byte,
                                               Optional ByVal Priority As Boolean = False) As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim Outgoing(3) As Byte
        Dim Msg As Response_Frame_Object = Nothing
        Dim RetVal As New ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Msg = New Response_Frame_Object
        Try
            Outgoing(0) = CByte(Outgoing.Length)
            Outgoing(1) = CByte(0)
            Outgoing(2) = CByte(FUNC.FUNC_ID_ZW_GET_NEIGHBOR_COUNT)
            Outgoing(3) = Node1
            Msg.FuncID = FUNC.FUNC_ID_ZW_GET_NEIGHBOR_COUNT
            RetVal.FuncID = Msg.FuncID
            RetVal.SendID = 0
            Msg.Outgoing = Outgoing
            Msg.OutgoingLen = Outgoing.Length
            ZWaveAPIEnqueue(Msg, Priority)
            Return RetVal
        Catch ex As Exception
            If Not Msg Is Nothing Then
                Msg.Error_Abort = True
                Return RetVal
            End If
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Gives t_True when the reply's IS_FAILED_NODE_Return flag is set and f_False when it is
    ''' clear. It gives e_Error on an undefined key, a failed wait, or a missing or incomplete
    ''' response.
    ''' </summary>
    Friend Function Friend_FUNC_ID_ZW_isFailedNode(ByVal Node1 As Byte, Optional ByVal Priority As Boolean = False) As ZW_ConstantsEnums.TripleBoolean
        Dim Resp_Key As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim Wait As Boolean = False
        Resp_Key = FUNC_ID_ZW_isFailedNode(Node1)
        If [Enum].IsDefined(GetType(FUNC), Resp_Key.FuncID) Then
            Wait = Me.WaitForFinish(Resp_Key, "Friend_FUNC_ID_ZW_isFailedNode", True, False)
            If Not Wait Then
                Return ZW_ConstantsEnums.TripleBoolean.e_Error
            End If
            Dim Resp As Response_Frame_Object = Me.Response.Item(Resp_Key)
            If Not Resp Is Nothing AndAlso Resp.Complete Then
                If Resp.StatusReturn.IS_FAILED_NODE_Return Then
                    Return ZW_ConstantsEnums.TripleBoolean.t_True
                Else
                    Return ZW_ConstantsEnums.TripleBoolean.f_False
                End If
            Else
                Return ZW_ConstantsEnums.TripleBoolean.e_Error
            End If
        Else
            Return ZW_ConstantsEnums.TripleBoolean.e_Error
        End If
    End Function
    ''' <summary>
    ''' Builds the 4-byte frame length, 0, function id, Node1 and returns its key. The result comes
    ''' back later through Me.Response.
    ''' </summary>
    Private Function FUNC_ID_ZW_isFailedNode(ByVal Node1 As Byte,
                                       Optional ByVal Priority As Boolean = False) As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim Outgoing(3) As Byte
        Dim Msg As Response_Frame_Object = Nothing
        Dim RetVal As New ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Msg = New Response_Frame_Object
        Try
            Outgoing(0) = CByte(Outgoing.Length)
            Outgoing(1) = CByte(0)
            Outgoing(2) = CByte(FUNC.FUNC_ID_ZW_IS_FAILED_NODE_ID)
            Outgoing(3) = Node1
            Msg.FuncID = FUNC.FUNC_ID_ZW_IS_FAILED_NODE_ID
            RetVal.FuncID = Msg.FuncID
            RetVal.SendID = 0
            Msg.Outgoing = Outgoing
            Msg.OutgoingLen = Outgoing.Length
            ZWaveAPIEnqueue(Msg, Priority)
            Return RetVal
        Catch ex As Exception
            If Not Msg Is Nothing Then
                Msg.Error_Abort = True
                Return RetVal
            End If
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same three-state pattern as the failed-node check, driven by
    ''' IS_NODE_WITHIN_DIRECT_RANGE_Return.
    ''' </summary>
    Friend Function Friend_FUNC_ID_ZW_IsNodeWithinDirectRange(ByVal Node1 As Byte, Optional ByVal Priority As Boolean = False) As ZW_ConstantsEnums.TripleBoolean
        Dim Resp_Key As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim Wait As Boolean = False
        Resp_Key = FUNC_ID_ZW_IsNodeWithinDirectRange(Node1)
        If [Enum].IsDefined(GetType(FUNC), Resp_Key.FuncID) Then
            Wait = Me.WaitForFinish(Resp_Key, "Friend_FUNC_ID_ZW_IsNodeWithinDirectRange", True, False)
            If Not Wait Then
                Return ZW_ConstantsEnums.TripleBoolean.e_Error
            End If
            Dim Resp As Response_Frame_Object = Me.Response.Item(Resp_Key)
            If Not Resp Is Nothing AndAlso Resp.Complete Then
                If Resp.StatusReturn.IS_NODE_WITHIN_DIRECT_RANGE_Return Then
                    Return ZW_ConstantsEnums.TripleBoolean.t_True
                Else
                    Return ZW_ConstantsEnums.TripleBoolean.f_False
                End If
            Else
                Return ZW_ConstantsEnums.TripleBoolean.e_Error
            End If
        Else
            Return ZW_ConstantsEnums.TripleBoolean.e_Error
        End If
    End Function
    ''' <summary>
    ''' Builds the 4-byte frame length, 0, function id, Node1 for the direct-range query and returns
    ''' its key.
    ''' </summary>
    Private Function FUNC_ID_ZW_IsNodeWithinDirectRange(ByVal Node1 As Byte,
                                      Optional ByVal Priority As Boolean = False) As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim Outgoing(3) As Byte
        Dim Msg As Response_Frame_Object = Nothing
        Dim RetVal As New ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Msg = New Response_Frame_Object
        Try
            Outgoing(0) = CByte(Outgoing.Length)
            Outgoing(1) = CByte(0)
            Outgoing(2) = CByte(FUNC.FUNC_ID_ZW_IS_NODE_WITHIN_DIRECT_RANGE)
            Outgoing(3) = Node1
            Msg.FuncID = FUNC.FUNC_ID_ZW_IS_NODE_WITHIN_DIRECT_RANGE
            RetVal.FuncID = Msg.FuncID
            RetVal.SendID = 0
            Msg.Outgoing = Outgoing
            Msg.OutgoingLen = Outgoing.Length
            ZWaveAPIEnqueue(Msg, Priority)
            Return RetVal
        Catch ex As Exception
            If Not Msg Is Nothing Then
                Msg.Error_Abort = True
                Return RetVal
            End If
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns a filled clsLast_Working_Route, or Nothing for every failure. The failures are an
    ''' undefined key, a failed wait, a missing or incomplete response, a cleared return flag, or
    ''' route data that SetData did not accept. A caller cannot tell these cases apart.
    ''' </summary>
    Friend Function Friend_FUNC_ID_ZW_GetLastWorkingRoute(ByVal Node1 As Byte, Optional ByVal Priority As Boolean = False) As clsLast_Working_Route
        Dim Resp_Key As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim Wait As Boolean = False
        Resp_Key = FUNC_ID_ZW_GetLastWorkingRoute(Node1)
        If [Enum].IsDefined(GetType(FUNC), Resp_Key.FuncID) Then
            Wait = Me.WaitForFinish(Resp_Key, "Friend_FUNC_ID_ZW_GetLastWorkingRoute", True, False)
            If Not Wait Then
                Return Nothing
            End If
            Dim Resp As Response_Frame_Object = Me.Response.Item(Resp_Key)
            If Not Resp Is Nothing AndAlso Resp.Complete Then
                ' The route bytes are copied into the object only when the return flag is set, so
                ' a failed reply never yields a route object.
                If Resp.StatusReturn.GET_LAST_WORKING_ROUTE_Return Then
                    Dim TempLast_Working_Route As New clsLast_Working_Route
                    TempLast_Working_Route.SetData(Resp.StatusReturn.GET_LAST_WORKING_ROUTE_Route)
                    ' GotData reflects whether SetData accepted the route bytes. Without this
                    ' check a caller could get an object holding no route.
                    If TempLast_Working_Route.GotData Then
                        Return TempLast_Working_Route
                    Else
                        Return Nothing
                    End If
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Unlike the other builders here, this one resets the stored response for its key before
    ''' queueing.
    ''' </summary>
    Private Function FUNC_ID_ZW_GetLastWorkingRoute(ByVal Node1 As Byte,
                                      Optional ByVal Priority As Boolean = False) As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim Outgoing(3) As Byte
        Dim Msg As Response_Frame_Object = Nothing
        Dim RetVal As New ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Msg = New Response_Frame_Object
        Try
            Outgoing(0) = CByte(Outgoing.Length)
            Outgoing(1) = CByte(0)
            Outgoing(2) = CByte(FUNC.FUNC_ID_ZW_GET_LAST_WORKING_ROUTE)
            Outgoing(3) = Node1
            Msg.FuncID = FUNC.FUNC_ID_ZW_GET_LAST_WORKING_ROUTE
            RetVal.FuncID = Msg.FuncID
            RetVal.SendID = 0
            Msg.Outgoing = Outgoing
            Msg.OutgoingLen = Outgoing.Length
            ' The reset runs before the enqueue, so it cannot act on a reply to this same request.
            ' Every call shares the SendID-0 key.
            Response.Reset(RetVal)
            ZWaveAPIEnqueue(Msg, Priority)
            Return RetVal
        Catch ex As Exception
            If Not Msg Is Nothing Then
                Msg.Error_Abort = True
                Return RetVal
            End If
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Sets a node's last working route with up to four repeater bytes and a speed. t_True needs
    ''' both the return flag and the node echoed in the reply to equal NodeID. A cleared flag or a
    ''' different node gives f_False. The remaining failures give e_Error.
    ''' </summary>
    Friend Function Friend_FUNC_ID_ZW_SetLastWorkingRoute(ByVal NodeID As Byte, ByVal Repeater0 As Byte, ByVal Repeater1 As Byte,
                                            ByVal Repeater2 As Byte, ByVal Repeater3 As Byte, ByVal RouteSpeed As ZW_ConstantsEnums.LWR_Route_Speed,
                                            Optional ByVal Priority As Boolean = False) As ZW_ConstantsEnums.TripleBoolean
        Dim Resp_Key As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim Wait As Boolean = False
        Resp_Key = FUNC_ID_ZW_SetLastWorkingRoute(NodeID, Repeater0, Repeater1, Repeater2, Repeater3, RouteSpeed, Priority)
        If [Enum].IsDefined(GetType(FUNC), Resp_Key.FuncID) Then
            Wait = Me.WaitForFinish(Resp_Key, "Friend_FUNC_ID_ZW_SetLastWorkingRoute", True, False)
            If Not Wait Then
                Return ZW_ConstantsEnums.TripleBoolean.e_Error
            End If
            Dim Resp As Response_Frame_Object = Me.Response.Item(Resp_Key)
            If Not Resp Is Nothing AndAlso Resp.Complete Then
                If Resp.StatusReturn.SET_LAST_WORKING_ROUTE_Return Then
                    ' Comparing the echoed node guards against taking a reply for another node as
                    ' success. For example, asking for node 5 and getting an echo of 7 gives
                    ' f_False.
                    If Resp.StatusReturn.SET_LAST_WORKING_ROUTE_Node = NodeID Then
                        Return ZW_ConstantsEnums.TripleBoolean.t_True
                    Else
                        Return ZW_ConstantsEnums.TripleBoolean.f_False
                    End If
                Else
                    Return ZW_ConstantsEnums.TripleBoolean.f_False
                End If
            Else
                Return ZW_ConstantsEnums.TripleBoolean.e_Error
            End If
        Else
            Return ZW_ConstantsEnums.TripleBoolean.e_Error
        End If
    End Function
    ''' <summary>
    ''' Builds a 9-byte frame: length, 0, function id, NodeID, Repeater0 to Repeater3, speed byte.
    ''' The repeater bytes are passed through as given.
    ''' </summary>
    Private Function FUNC_ID_ZW_SetLastWorkingRoute(ByVal NodeID As Byte, ByVal Repeater0 As Byte, ByVal Repeater1 As Byte,
                                            ByVal Repeater2 As Byte, ByVal Repeater3 As Byte, ByVal RouteSpeed As ZW_ConstantsEnums.LWR_Route_Speed,
                                            Optional ByVal Priority As Boolean = False) As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim Outgoing(8) As Byte
        Dim Msg As Response_Frame_Object = Nothing
        Dim RetVal As New ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Msg = New Response_Frame_Object
        Try
            Outgoing(0) = CByte(Outgoing.Length)
            Outgoing(1) = CByte(0)
            Outgoing(2) = CByte(FUNC.FUNC_ID_ZW_SET_LAST_WORKING_ROUTE)
            Outgoing(3) = NodeID
            Outgoing(4) = Repeater0
            Outgoing(5) = Repeater1
            Outgoing(6) = Repeater2
            Outgoing(7) = Repeater3
            ' Only the low three bits of the speed are sent. A speed value of 9 (binary 1001) goes
            ' out as 1, and 7 goes out unchanged.
            Outgoing(8) = CByte(RouteSpeed) And CByte(&H7)
            Msg.FuncID = FUNC.FUNC_ID_ZW_SET_LAST_WORKING_ROUTE
            RetVal.FuncID = Msg.FuncID
            RetVal.SendID = 0
            Msg.Outgoing = Outgoing
            Msg.OutgoingLen = Outgoing.Length
            ZWaveAPIEnqueue(Msg, Priority)
            Return RetVal
        Catch ex As Exception
            If Not Msg Is Nothing Then
                Msg.Error_Abort = True
                Return RetVal
            End If
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Stores the node id from any complete response and returns t_True, without checking any
    ''' status field. On the e_Error paths NodeID keeps whatever the caller passed in.
    ''' </summary>
    Friend Function Friend_FUNC_ID_ZW_GetSUCNodeID(ByRef NodeID As Byte, Optional ByVal Priority As Boolean = False) As ZW_ConstantsEnums.TripleBoolean
        Dim Resp_Key As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim Wait As Boolean = False
        Resp_Key = FUNC_ID_ZW_GetSUCNodeID(Priority)
        If [Enum].IsDefined(GetType(FUNC), Resp_Key.FuncID) Then
            Wait = Me.WaitForFinish(Resp_Key, "Friend_FUNC_ID_ZW_GetSUCNodeID", True, False)
            If Not Wait Then
                Return ZW_ConstantsEnums.TripleBoolean.e_Error
            End If
            Dim Resp As Response_Frame_Object = Me.Response.Item(Resp_Key)
            If Not Resp Is Nothing AndAlso Resp.Complete Then
                ' The id is copied as reported. No range check is made here.
                NodeID = Resp.StatusReturn.GET_SUC_NODE_ID_Node
                Return ZW_ConstantsEnums.TripleBoolean.t_True
            Else
                Return ZW_ConstantsEnums.TripleBoolean.e_Error
            End If
        Else
            Return ZW_ConstantsEnums.TripleBoolean.e_Error
        End If
    End Function
    ''' <summary>
    ''' Builds a parameterless 3-byte request and returns its SendID-0 key.
    ''' </summary>
    Private Function FUNC_ID_ZW_GetSUCNodeID(Optional ByVal Priority As Boolean = False) As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim Outgoing(2) As Byte
        Dim Msg As Response_Frame_Object = Nothing
        Dim RetVal As New ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Msg = New Response_Frame_Object
        Try
            Outgoing(0) = CByte(Outgoing.Length)
            Outgoing(1) = CByte(0)
            Outgoing(2) = CByte(FUNC.FUNC_ID_ZW_GET_SUC_NODE_ID)
            Msg.FuncID = FUNC.FUNC_ID_ZW_GET_SUC_NODE_ID
            RetVal.FuncID = Msg.FuncID
            RetVal.SendID = 0
            Msg.Outgoing = Outgoing
            Msg.OutgoingLen = Outgoing.Length
            ZWaveAPIEnqueue(Msg, Priority)
            Return RetVal
        Catch ex As Exception
            If Not Msg Is Nothing Then
                Msg.Error_Abort = True
                Return RetVal
            End If
            Return Nothing
        End Try
    End Function

    Private Function FUNC_ID_ZW_SetRoutingInfo(Optional ByVal Priority As Boolean = False) As ZW_ConstantsEnums.ZW_Response_Frame_Keys

    End Function
    Private Function FUNC_ID_ZW_SetRoutingMAX(Optional ByVal Priority As Boolean = False) As ZW_ConstantsEnums.ZW_Response_Frame_Keys

    End Function

    ''' <summary>
    ''' MakeSIS becomes the capabilities byte, 1 or 0. e_Error covers a cleared return flag as well
    ''' as an undefined key, a failed wait or an incomplete response. A set flag then splits on the
    ''' status: SET_SUCCEEDED gives t_True and any other status gives f_False.
    ''' </summary>
    Friend Function Friend_FUNC_ID_ZW_SetSUCNodeID(ByVal SUCNodeID As Byte,
                                             ByVal MakeSIS As Boolean, ByVal SUCStateEnable As Boolean,
                                             Optional ByVal Priority As Boolean = False) As ZW_ConstantsEnums.TripleBoolean
        Dim Resp_Key As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim Wait As Boolean = False
        ' SUCStateEnable is passed as a Boolean; the builder turns it into a byte.
        Resp_Key = FUNC_ID_ZW_SetSUCNodeID(SUCNodeID, CByte(Util.IIf(MakeSIS, 1, 0)), SUCStateEnable, Priority)
        If [Enum].IsDefined(GetType(FUNC), Resp_Key.FuncID) Then
            Wait = Me.WaitForFinish(Resp_Key, "Friend_FUNC_ID_ZW_SetSUCNodeID", True, False)
            If Not Wait Then
                Return ZW_ConstantsEnums.TripleBoolean.e_Error
            End If
            Dim Resp As Response_Frame_Object = Me.Response.Item(Resp_Key)
            If Not Resp Is Nothing AndAlso Resp.Complete Then
                If Resp.StatusReturn.SET_SUC_NODEID_Return Then
                    If Resp.StatusReturn.SET_SUC_NODEID_Status = ZW_ControllerConst.SET_SUC_NODEID_Status.SET_SUCCEEDED Then
                        Return ZW_ConstantsEnums.TripleBoolean.t_True
                    Else
                        Return ZW_ConstantsEnums.TripleBoolean.f_False
                    End If
                Else
                    Return ZW_ConstantsEnums.TripleBoolean.e_Error
                End If
            Else
                Return ZW_ConstantsEnums.TripleBoolean.e_Error
            End If
        Else
            Return ZW_ConstantsEnums.TripleBoolean.e_Error
        End If
    End Function
    ''' <summary>
    ''' Builds an 8-byte frame: length, 0, function id, node, state flag, a reserved 0,
    ''' capabilities, sequence byte. It is the only builder here with a non-zero SendID, taken from
    ''' the shared SetSUCNodeID_FuncID counter.
    ''' </summary>
    Private Function FUNC_ID_ZW_SetSUCNodeID(ByVal SUCNodeID As Byte, ByVal Capabilities As Byte,
                                        ByVal SUCStateEnable As Boolean,
                                        Optional ByVal Priority As Boolean = False) As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim Outgoing(7) As Byte
        Dim Msg As Response_Frame_Object = Nothing
        Dim RetVal As New ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Msg = New Response_Frame_Object
        ' The counter wraps before it is incremented, so it runs 1 to 255 and never sends 0. From
        ' 254 it goes to 255, and from 255 it goes back to 1.
        If SetSUCNodeID_FuncID = CByte(255) Then SetSUCNodeID_FuncID = CByte(0)
        SetSUCNodeID_FuncID += CByte(1)
        ' The target node is recorded in a shared field alongside the sequence number for this
        ' request.
        SetSUCNodeID_Node = SUCNodeID
        Try
            Outgoing(0) = CByte(Outgoing.Length)
            Outgoing(1) = CByte(0)
            Outgoing(2) = CByte(FUNC.FUNC_ID_ZW_SET_SUC_NODE_ID)
            Outgoing(3) = SUCNodeID
            ' The Boolean becomes a single byte: True gives 1 and False gives 0.
            Outgoing(4) = CByte(Util.IIf(SUCStateEnable, 1, 0))
            Outgoing(5) = CByte(0)                      'trasmission enables, Reserved for future use
            Outgoing(6) = Capabilities
            Outgoing(7) = SetSUCNodeID_FuncID
            Msg.FuncID = FUNC.FUNC_ID_ZW_SET_SUC_NODE_ID
            ' The same sequence number goes in the frame, the message and the returned key. The
            ' wrapper's lookup in Me.Response is then tied to this request, not an earlier
            ' SET_SUC_NODE_ID call.
            Msg.SendID = SetSUCNodeID_FuncID
            RetVal.FuncID = Msg.FuncID
            RetVal.SendID = SetSUCNodeID_FuncID
            Msg.Outgoing = Outgoing
            Msg.OutgoingLen = Outgoing.Length
            ZWaveAPIEnqueue(Msg, Priority)
            Return RetVal
        Catch ex As Exception
            If Not Msg Is Nothing Then
                Msg.Error_Abort = True
                Return RetVal
            End If
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Queues a parameterless capabilities request and returns its key. It is the only builder here
    ''' that sets FuncTimeout explicitly.
    ''' </summary>
    Private Function FUNC_ID_ZW_GetControllerCapabilities(Optional ByVal Priority As Boolean = False) As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim Outgoing(2) As Byte
        Dim Msg As Response_Frame_Object = Nothing
        Dim RetVal As New ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Try
            Outgoing(0) = CByte(Outgoing.Length)
            Outgoing(1) = CByte(0)
            Outgoing(2) = CByte(FUNC.FUNC_ID_ZW_GET_CONTROLLER_CAPABILITIES)

            ' Msg is created inside the Try, so an exception before this line reaches the catch
            ' with Msg still Nothing and returns Nothing.
            Msg = New Response_Frame_Object
            Msg.FuncID = FUNC.FUNC_ID_ZW_GET_CONTROLLER_CAPABILITIES
            RetVal.FuncID = Msg.FuncID
            RetVal.SendID = 0
            Msg.Outgoing = Outgoing
            Msg.OutgoingLen = Outgoing.Length
            ' 19000 ms is the time allowed for this request, as the trailing unit comment states.
            Msg.FuncTimeout = 19000 'MS
            ZWaveAPIEnqueue(Msg, Priority)
            Return RetVal
        Catch ex As Exception
            If Not Msg Is Nothing Then
                Msg.Error_Abort = True
                Return RetVal
            End If
            Return Nothing
        End Try
    End Function

End Class

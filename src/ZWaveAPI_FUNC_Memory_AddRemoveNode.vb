' Builds request frames for the controller's serial interface and queues each one as a
' Response_Frame_Object through ZWaveAPIEnqueue. The frames cover memory reads and writes, adding
' and removing nodes, failed-node handling, neighbour and routing queries, and return-route
' assignment. Every frame starts with its own total length, then a zero byte, then the function ID
' and parameters; the network-management frames end with a session byte from a per-command counter
' that advances by one and wraps from 255 back to 1. Each builder returns a FuncID/SendID key; the
' Friend wrappers pass that key to WaitForFinish and then read the result with Response(key). The
' node and routing builders call Response.Reset with their key before queuing, while the memory
' builders do not.
Imports HomeSeerAPI
Imports Scheduler
Imports ZWaveLib.Commands
Imports Zensys.Config.Instructions
Imports Zensys.ZWave
Imports Zensys.ZWave.Commands
Imports Zensys.ZWave.Enums
Imports Zensys.ZWave.Config

Partial Friend Class ZWaveAPI

#Region "ID's for Return Functions"
#End Region

    ''' <summary>
    ''' Queues a three-byte frame holding only the length, a zero and the function ID, so the
    ''' returned key is MEMORY_GET_ID with session 0.
    ''' </summary>
    Private Function FUNC_ID_MEMORY_GET_ID(Optional ByVal Priority As Boolean = False) As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim Outgoing(2) As Byte
        Dim RFO_Memory As Response_Frame_Object = Nothing
        Dim Response_Keys As New ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Try

            ' The length byte counts the whole array, including itself, so it is 3 here.
            Outgoing(0) = Outgoing.Length
            Outgoing(1) = 0
            Outgoing(2) = Interface_SendFrame.FUNC_ID_MEMORY_GET_ID

            Util.LogDebug("  ", Nothing, "")
            Util.LogDebug("Requesting FUNC_ID_MEMORY_GET_ID...", Nothing, "")
            Util.LogDebug("  ", Nothing, "")

            RFO_Memory = New Response_Frame_Object
            RFO_Memory.FuncID = ZW_Commands.MEMORY_GET_ID
            RFO_Memory.SendID = 0
            RFO_Memory.FuncTimeout = 10000
            Response_Keys.FuncID = RFO_Memory.FuncID
            Response_Keys.SendID = 0

            RFO_Memory.Outgoing = Outgoing
            RFO_Memory.OutgoingLen = Outgoing.Length
            ZWaveAPIEnqueue(RFO_Memory, Priority)
            Return Response_Keys

        Catch ex As Exception
            ' Of the builders here, only this one logs the exception, and only when gDebugLog is
            ' set.
            If gDebugLog Then Util.LogDebug(": Error in FUNC_ID_MEMORY_GET_ID: " & ex.Message & ex.StackTrace, Nothing, "")
            ' If the exception came before the frame object existed, nothing is marked and the
            ' function ends without an explicit Return, so the caller gets the key type's default
            ' value; every builder below follows the same pattern.
            If Not RFO_Memory Is Nothing Then
                RFO_Memory.Error_Abort = True
                Return Response_Keys
            End If
        End Try

    End Function

    ''' <summary>
    ''' Reads NumBytes of controller memory from a 16-bit offset; the key pairs MEMORY_GET_BUFFER
    ''' with the class-wide MemID, which is not carried in the frame itself.
    ''' </summary>
    Private Function FUNC_ID_MEMORY_GET_BUFFER(ByVal Offset As UInt16, ByVal NumBytes As Byte, Optional ByVal Priority As Boolean = False) As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim Outgoing(5) As Byte
        Dim RFO_Memory As Response_Frame_Object = Nothing
        Dim Response_Keys As New ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Try

            Outgoing(0) = Outgoing.Length
            Outgoing(1) = 0

            Outgoing(2) = Interface_SendFrame.FUNC_ID_MEMORY_GET_BUFFER

            ' The offset goes high byte first: an Offset of 300 gives 1 here and 44 in the next
            ' byte.
            Outgoing(3) = (Offset >> 8) And &HFF
            Outgoing(4) = Offset And &HFF
            Outgoing(5) = NumBytes

            RFO_Memory = New Response_Frame_Object
            RFO_Memory.FuncID = ZW_Commands.MEMORY_GET_BUFFER
            Response_Keys.FuncID = RFO_Memory.FuncID
            Response_Keys.SendID = MemID
            RFO_Memory.SendID = MemID
            RFO_Memory.Outgoing = Outgoing
            RFO_Memory.OutgoingLen = Outgoing.Length
            RFO_Memory.FuncTimeout = 5000
            ZWaveAPIEnqueue(RFO_Memory, Priority)
            Return Response_Keys
        Catch ex As Exception

            If Not RFO_Memory Is Nothing Then
                RFO_Memory.Error_Abort = True
                Return Response_Keys
            End If
        End Try
    End Function

    ''' <summary>
    ''' Sends function byte &amp;H25 with no parameters, and the same literal serves as FuncID, so
    ''' the key carries &amp;H25 with SendID 0.
    ''' </summary>
    Private Function SERIAL_API_GET_APPL_HOST_MEMORY_OFFSET(Optional ByVal Priority As Boolean = False) As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim Outgoing(2) As Byte
        Dim RFO_Memory As Response_Frame_Object = Nothing
        Dim Response_Keys As New ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Try

            Outgoing(0) = Outgoing.Length
            Outgoing(1) = 0
            Outgoing(2) = &H25

            ' The frame object's SendID is never assigned here; only the key's SendID is set to 0.
            RFO_Memory = New Response_Frame_Object
            RFO_Memory.FuncID = &H25
            Response_Keys.FuncID = RFO_Memory.FuncID
            Response_Keys.SendID = 0
            RFO_Memory.Outgoing = Outgoing
            RFO_Memory.OutgoingLen = Outgoing.Length
            RFO_Memory.FuncTimeout = 5000
            ZWaveAPIEnqueue(RFO_Memory, Priority)
            Return Response_Keys
        Catch ex As Exception

            If Not RFO_Memory Is Nothing Then
                RFO_Memory.Error_Abort = True
                Return Response_Keys
            End If
        End Try
    End Function

    ''' <summary>
    ''' Takes a one-byte offset, unlike the 16-bit offset of the buffer read, followed by the byte
    ''' count.
    ''' </summary>
    Private Function FUNC_ID_NVRGetValue(ByVal Offset As Byte, ByVal NumBytes As Byte, Optional ByVal Priority As Boolean = False) As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim Outgoing(4) As Byte
        Dim RFO_Memory As Response_Frame_Object = Nothing
        Dim Response_Keys As New ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Try

            Outgoing(0) = Outgoing.Length
            Outgoing(1) = 0
            Outgoing(2) = Interface_SendFrame.FUNC_ID_NVRGetValue
            Outgoing(3) = Offset
            Outgoing(4) = NumBytes

            RFO_Memory = New Response_Frame_Object
            ' The tracked FuncID comes from the flash-programming function list, while the byte
            ' sent on the wire comes from Interface_SendFrame.
            RFO_Memory.FuncID = Flash_Programming.Serial_API_FLASH_fw_Functions.FUNC_ID_NVRGetValue
            Response_Keys.FuncID = RFO_Memory.FuncID
            Response_Keys.SendID = 0
            RFO_Memory.Outgoing = Outgoing
            RFO_Memory.OutgoingLen = Outgoing.Length
            ' This timeout value is the largest of the memory builders, which use 10000, 5000 and
            ' 60000.
            RFO_Memory.FuncTimeout = 60000
            ZWaveAPIEnqueue(RFO_Memory, Priority)
            Return Response_Keys
        Catch ex As Exception

            If Not RFO_Memory Is Nothing Then
                RFO_Memory.Error_Abort = True
                Return Response_Keys
            End If
        End Try
    End Function

    ''' <summary>
    ''' Writes Data at a 16-bit offset, sending the offset and the data length high byte first ahead
    ''' of the payload; the frame is built in a list because its size depends on Data.
    ''' </summary>
    Private Function FUNC_ID_MEMORY_PUT_BUFFER(ByVal Offset As UInt16, ByVal Data() As Byte, Optional ByVal Priority As Boolean = False) As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim Outgoing() As Byte
        Dim Total_BufferLen As UInt16
        Dim BufferList As New List(Of Byte)
        Dim RFO_Memory As Response_Frame_Object = Nothing
        Dim Response_Keys As New ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Try
            ' A null or empty array returns the new key before anything is queued, with its FuncID
            ' and SendID never assigned.
            If Data Is Nothing Then Return Response_Keys
            If Data.Length < 1 Then Return Response_Keys

            ' CUShort throws an OverflowException for more than 65535 bytes; the catch then finds
            ' RFO_Memory still Nothing.
            Total_BufferLen = CUShort(Data.Length)

            ' This placeholder zero becomes Outgoing(1) once the length byte is inserted at index
            ' 0 below.
            BufferList.Add(0)

            BufferList.Add(Interface_SendFrame.FUNC_ID_MEMORY_PUT_BUFFER)
            BufferList.Add((Offset >> 8) And &HFF)
            BufferList.Add(Offset And &HFF)

            ' For 3 data bytes this adds 0 and then 3.
            BufferList.Add((Total_BufferLen) >> 8 And &HFF)
            BufferList.Add(Total_BufferLen And &HFF)

            For Z = 0 To Data.Length - 1
                BufferList.Add(Data(Z))
            Next

            ' The list so far holds six header bytes plus the data; adding one counts the length
            ' byte about to be inserted. For 3 data bytes, i is 10 and the final array is 10 bytes
            ' long, which matches the layout of the other builders.
            Dim i As Integer = BufferList.Count
            i += 1
            ' Masking with &HFFS keeps only the low byte, so the length byte equals the array
            ' length only while the frame has at most 255 bytes, that is, at most 248 data bytes.
            BufferList.Insert(0, (i And &HFFS))

            Outgoing = BufferList.ToArray

            RFO_Memory = New Response_Frame_Object
            RFO_Memory.FuncID = ZW_Commands.MEMORY_PUT_BUFFER
            Response_Keys.FuncID = RFO_Memory.FuncID
            Response_Keys.SendID = MemID
            RFO_Memory.SendID = MemID
            RFO_Memory.Outgoing = Outgoing
            RFO_Memory.OutgoingLen = Outgoing.Length
            ' No FuncTimeout is assigned here, so whatever value the object starts with applies.
            ZWaveAPIEnqueue(RFO_Memory, Priority)
            Return Response_Keys
        Catch ex As Exception

            If Not RFO_Memory Is Nothing Then
                RFO_Memory.Error_Abort = True
                Return Response_Keys
            End If
        End Try
    End Function

    ''' <summary>
    ''' Starts adding a node with mode byte &amp;HC1 after the function ID and a fresh session byte
    ''' at the end; that session byte also becomes the SendID in both the object and the key, and
    ''' the frame is always queued with priority.
    ''' </summary>
    Private Function FUNC_ID_ZW_AddNodeToNetwork() As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim Outgoing() As Byte = Nothing
        Dim RFO_AddNode As Response_Frame_Object = Nothing
        Dim Response_Keys As New ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Try
            ' The counter is reset before the increment, so a value of 255 becomes 1 and a value
            ' of 254 becomes 255; the session byte is never 0 after this step.
            If ADD_NODE_TO_NETWORK_FuncID = 255 Then ADD_NODE_TO_NETWORK_FuncID = 0
            ADD_NODE_TO_NETWORK_FuncID += 1

            ' ReDim gives five bytes, the same size as the fixed arrays in the sibling builders.
            ReDim Outgoing(4)
            Outgoing(0) = Outgoing.Length
            Outgoing(1) = 0
            Outgoing(2) = Interface_SendFrame.FUNC_ID_ZW_ADD_NODE_TO_NETWORK
            Outgoing(3) = &HC1
            Outgoing(4) = ADD_NODE_TO_NETWORK_FuncID

            RFO_AddNode = New Response_Frame_Object
            RFO_AddNode.FuncID = ZW_Commands.ADD_NODE_TO_NETWORK
            Response_Keys.FuncID = RFO_AddNode.FuncID
            RFO_AddNode.SendID = Outgoing(4)
            Response_Keys.SendID = Outgoing(4)
            RFO_AddNode.Outgoing = Outgoing
            RFO_AddNode.OutgoingLen = Outgoing.Length
            ' The reset happens before the frame is queued, so it always runs before any reply to
            ' this request can be recorded under these keys.
            Response.Reset(Response_Keys)
            ZWaveAPIEnqueue(RFO_AddNode, True)
            Return Response_Keys
        Catch ex As Exception

            If Not RFO_AddNode Is Nothing Then
                RFO_AddNode.Error_Abort = True
                Return Response_Keys
            End If
        End Try
    End Function

    ''' <summary>
    ''' Starts a controller change with CONTROLLER_CHANGE_START and its own session counter, always
    ''' queued with priority.
    ''' </summary>
    Private Function FUNC_ID_ZW_ControllerChange() As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim Outgoing(4) As Byte
        Dim RFO_ControllerChange As Response_Frame_Object = Nothing
        Dim Response_Keys As New ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Try
            If CONTROLLER_CHANGE_FuncID = 255 Then CONTROLLER_CHANGE_FuncID = 0
            CONTROLLER_CHANGE_FuncID += 1

            Outgoing(0) = Outgoing.Length
            Outgoing(1) = 0
            ' The wire byte here comes from ZW_Commands rather than Interface_SendFrame, which the
            ' other builders use.
            Outgoing(2) = ZW_Commands.CONTROLLER_CHANGE
            Outgoing(3) = ZW_APIConst.CONTROLLER_CHANGE_START
            Outgoing(4) = CONTROLLER_CHANGE_FuncID

            RFO_ControllerChange = New Response_Frame_Object
            RFO_ControllerChange.FuncID = ZW_Commands.CONTROLLER_CHANGE
            RFO_ControllerChange.SendID = Outgoing(4)
            Response_Keys.FuncID = RFO_ControllerChange.FuncID
            Response_Keys.SendID = Outgoing(4)
            RFO_ControllerChange.Outgoing = Outgoing
            RFO_ControllerChange.OutgoingLen = Outgoing.Length
            Response.Reset(Response_Keys)
            ZWaveAPIEnqueue(RFO_ControllerChange, True)
            Return Response_Keys
        Catch ex As Exception
            If Not RFO_ControllerChange Is Nothing Then
                RFO_ControllerChange.Error_Abort = True
                Return Response_Keys
            End If
        End Try
    End Function

    ''' <summary>
    ''' Starts removing a node in REMOVE_NODE_ANY mode, so the request names no particular node; it
    ''' is always queued with priority.
    ''' </summary>
    Private Function FUNC_ID_ZW_RemoveNodeFromNetwork() As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim Outgoing(4) As Byte
        Dim RFO_RemoveNode As Response_Frame_Object = Nothing
        Dim Response_Keys As New ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Try
            If REMOVE_NODE_FROM_NETWORK_FuncID = 255 Then REMOVE_NODE_FROM_NETWORK_FuncID = 0
            REMOVE_NODE_FROM_NETWORK_FuncID += 1

            Outgoing(0) = Outgoing.Length
            Outgoing(1) = 0
            Outgoing(2) = Interface_SendFrame.FUNC_ID_ZW_REMOVE_NODE_FROM_NETWORK
            Outgoing(3) = ZW_APIConst.REMOVE_NODE_ANY
            Outgoing(4) = REMOVE_NODE_FROM_NETWORK_FuncID

            RFO_RemoveNode = New Response_Frame_Object
            RFO_RemoveNode.FuncID = ZW_Commands.REMOVE_NODE_FROM_NETWORK
            RFO_RemoveNode.SendID = Outgoing(4)
            Response_Keys.FuncID = RFO_RemoveNode.FuncID
            Response_Keys.SendID = Outgoing(4)
            RFO_RemoveNode.Outgoing = Outgoing
            RFO_RemoveNode.OutgoingLen = Outgoing.Length
            Response.Reset(Response_Keys)
            ZWaveAPIEnqueue(RFO_RemoveNode, True)
            Return Response_Keys
        Catch ex As Exception

            If Not RFO_RemoveNode Is Nothing Then
                RFO_RemoveNode.Error_Abort = True
                Return Response_Keys
            End If
        End Try
    End Function

    ''' <summary>
    ''' Asks the controller to refresh the neighbours of nodeid, recording the node as
    ''' Node_Affected; unlike add and remove, the caller chooses the priority.
    ''' </summary>
    Private Function FUNC_ID_ZW_RequestNodeNeighborUpdate(ByVal nodeid As Byte, Optional Priority As Boolean = False) As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim Outgoing(4) As Byte
        Dim RFO_REQ_UPDATE As Response_Frame_Object = Nothing
        Dim Response_Keys As New ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Try
            If REQUEST_NODE_NEIGHBOR_UPDATE_FuncID = 255 Then REQUEST_NODE_NEIGHBOR_UPDATE_FuncID = 0
            REQUEST_NODE_NEIGHBOR_UPDATE_FuncID += 1

            Outgoing(0) = Outgoing.Length
            Outgoing(1) = 0
            Outgoing(2) = Interface_SendFrame.FUNC_ID_ZW_REQUEST_NODE_NEIGHBOR_UPDATE
            Outgoing(3) = nodeid
            Outgoing(4) = REQUEST_NODE_NEIGHBOR_UPDATE_FuncID

            RFO_REQ_UPDATE = New Response_Frame_Object
            RFO_REQ_UPDATE.FuncID = ZW_Commands.REQUEST_NODE_NEIGHBOR_UPDATE
            Response_Keys.FuncID = RFO_REQ_UPDATE.FuncID
            RFO_REQ_UPDATE.SendID = Outgoing(4)
            Response_Keys.SendID = Outgoing(4)
            RFO_REQ_UPDATE.Outgoing = Outgoing
            RFO_REQ_UPDATE.OutgoingLen = Outgoing.Length
            RFO_REQ_UPDATE.Node_Affected = nodeid
            Response.Reset(Response_Keys)
            ZWaveAPIEnqueue(RFO_REQ_UPDATE, Priority)
            Return Response_Keys
        Catch ex As Exception
            If Not RFO_REQ_UPDATE Is Nothing Then
                RFO_REQ_UPDATE.Error_Abort = True
                Return Response_Keys
            End If
        End Try
    End Function

    ''' <summary>
    ''' Gives Friend access to RemoveProtocolTerminate without adding any behaviour.
    ''' </summary>
    Friend Sub Public_FUNC_ID_ZW_RemoveProtocolTerminate()
        RemoveProtocolTerminate()
    End Sub

    ''' <summary>
    ''' Routes a failed-node request either to replacement or to removal and returns the chosen
    ''' builder's key.
    ''' </summary>
    Friend Function Public_FUNC_ID_ZW_RemoveFailedNode(ByVal NodeID As Byte, Optional ByVal Priority As Boolean = False, Optional ByVal SendNoOps As Boolean = False, Optional ByVal Replacing As Boolean = False) As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        ' Two no-operation frames go to the node first, using the caller's priority; the removal
        ' or replacement that follows is always queued with priority regardless.
        If SendNoOps Then
            App.NO_OPERATION_NO_OPERATION_SET(NodeID, Priority)
            App.NO_OPERATION_NO_OPERATION_SET(NodeID, Priority)
        End If
        ' Replacing takes precedence, so no removal is queued when it is set.
        If Replacing Then
            Return FUNC_ID_ZW_ReplaceFailedNode(NodeID)
        End If
        Return FUNC_ID_ZW_RemoveFailedNode(NodeID)

    End Function


    ''' <summary>
    ''' Asks the controller to remove a failed node; the frame is function ID, node and session
    ''' byte, and the node is recorded as Node_Affected.
    ''' </summary>
    Private Function FUNC_ID_ZW_RemoveFailedNode(ByVal nodeid As Byte) As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim Outgoing(4) As Byte
        Dim RFO_Remove As Response_Frame_Object = Nothing
        Dim Response_Keys As New ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Try
            If REMOVE_FAILED_NODE_FuncID = 255 Then REMOVE_FAILED_NODE_FuncID = 0
            REMOVE_FAILED_NODE_FuncID += 1

            Outgoing(0) = Outgoing.Length
            Outgoing(1) = 0
            Outgoing(2) = Interface_SendFrame.FUNC_ID_ZW_REMOVE_FAILED_NODE_ID
            Outgoing(3) = nodeid
            Outgoing(4) = REMOVE_FAILED_NODE_FuncID

            RFO_Remove = New Response_Frame_Object
            RFO_Remove.FuncID = ZW_Commands.REMOVE_FAILED_NODE_ID
            RFO_Remove.SendID = Outgoing(4)
            Response_Keys.FuncID = RFO_Remove.FuncID
            Response_Keys.SendID = Outgoing(4)
            RFO_Remove.Outgoing = Outgoing
            RFO_Remove.OutgoingLen = Outgoing.Length
            RFO_Remove.Node_Affected = nodeid
            Response.Reset(Response_Keys)
            ZWaveAPIEnqueue(RFO_Remove, True)
            Return Response_Keys
        Catch ex As Exception

            If Not RFO_Remove Is Nothing Then
                RFO_Remove.Error_Abort = True
                Return Response_Keys
            End If
        End Try
    End Function

    ''' <summary>
    ''' Asks the controller to replace a failed node; the frame layout matches removal except for
    ''' the function ID.
    ''' </summary>
    Private Function FUNC_ID_ZW_ReplaceFailedNode(ByVal nodeid As Byte) As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim Outgoing(4) As Byte
        Dim RFO_Replace As Response_Frame_Object = Nothing
        Dim Response_Keys As New ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Try

            ' This shares REMOVE_FAILED_NODE_FuncID with removal, so a replace and a remove queued
            ' back to back get different session bytes.
            If REMOVE_FAILED_NODE_FuncID = 255 Then REMOVE_FAILED_NODE_FuncID = 0
            REMOVE_FAILED_NODE_FuncID += 1

            Outgoing(0) = Outgoing.Length
            Outgoing(1) = 0
            Outgoing(2) = Interface_SendFrame.FUNC_ID_ZW_REPLACE_FAILED_NODE
            Outgoing(3) = nodeid
            Outgoing(4) = REMOVE_FAILED_NODE_FuncID

            RFO_Replace = New Response_Frame_Object
            RFO_Replace.FuncID = ZW_Commands.REPLACE_FAILED_NODE
            RFO_Replace.SendID = Outgoing(4)
            Response_Keys.FuncID = RFO_Replace.FuncID
            Response_Keys.SendID = Outgoing(4)
            RFO_Replace.Outgoing = Outgoing
            RFO_Replace.OutgoingLen = Outgoing.Length
            RFO_Replace.Node_Affected = nodeid
            Response.Reset(Response_Keys)
            ZWaveAPIEnqueue(RFO_Replace, True)
            Return Response_Keys
        Catch ex As Exception

            If Not RFO_Replace Is Nothing Then
                RFO_Replace.Error_Abort = True
                Return Response_Keys
            End If
        End Try
    End Function

    Private Function FUNC_ID_ZW_GetRoutingInfo(ByVal src_nodeid As Integer, ByVal RemoveNonRepeatingNodes As Boolean, ByVal RemoveBadRoutes As Boolean, ByVal Remove9600Nodes As Boolean, Optional ByVal Priority As Boolean = False) As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        'Get the neighbors only for the specified node
        Dim Outgoing(6) As Byte
        Dim RFO_GetInfo As Response_Frame_Object = Nothing
        Dim Response_Keys As New ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Try
            Outgoing(0) = Outgoing.Length
            Outgoing(1) = 0
            Outgoing(2) = Interface_SendFrame.FUNC_ID_ZW_GET_ROUTING_INFO
            ' The node ID appears in byte 3 and again in the last byte 6.
            Outgoing(3) = src_nodeid
            Outgoing(4) = 0
            Outgoing(5) = 0
            ' The option byte combines flags: non-repeating nodes set 2, bad routes set 1 and 9600
            ' nodes set 4, so all three give 7 and bad routes alone give 1.
            If RemoveNonRepeatingNodes Then Outgoing(5) = Outgoing(5) Or 2
            If RemoveBadRoutes Then Outgoing(5) = Outgoing(5) Or 1
            If Remove9600Nodes Then Outgoing(5) = Outgoing(5) Or 4
            Outgoing(6) = src_nodeid

            RFO_GetInfo = New Response_Frame_Object
            RFO_GetInfo.FuncID = ZW_Commands.GET_ROUTING_INFO
            ' No session counter is used, so every routing request has the key GET_ROUTING_INFO
            ' with SendID 0.
            RFO_GetInfo.SendID = 0
            Response_Keys.FuncID = RFO_GetInfo.FuncID
            Response_Keys.SendID = 0
            RFO_GetInfo.Outgoing = Outgoing
            ' The literal 7 equals the array length.
            RFO_GetInfo.OutgoingLen = 7
            RFO_GetInfo.Node_Affected = src_nodeid
            Response.Reset(Response_Keys)
            ZWaveAPIEnqueue(RFO_GetInfo, Priority)
            Return Response_Keys
        Catch ex As Exception

            If Not RFO_GetInfo Is Nothing Then
                RFO_GetInfo.Error_Abort = True
                Return Response_Keys
            End If
        End Try
    End Function

    ''' <summary>
    ''' Stamps Last_Network_Update before sending. The earlier time is restored when the wait fails
    ''' or a reply arrives with a status other than ZW_SUC_UPDATE_DONE.
    ''' </summary>
    Friend Function Friend_FUNC_ID_ZW_RequestNetworkUpdate() As ZW_ControllerConst.REQUEST_NETWORK_UPDATE_Status
        Dim rr As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim ResultOK As Boolean = False
        ' The previous stamp is kept so it can be restored on the failure paths.
        Dim Last_Success As Date = Last_Network_Update
        Last_Network_Update = Now

        rr = FUNC_ID_ZW_RequestNetworkUpdate(False)

        ' A FuncID that FUNC does not define is answered as not-supported without waiting or
        ' restoring the stamp.
        If [Enum].IsDefined(GetType(FUNC), rr.FuncID) Then
            ResultOK = WaitForFinish(rr, "Friend_FUNC_ID_ZW_RequestNetworkUpdate", True, False)
            If Not ResultOK Then
                Last_Network_Update = Last_Success
                Return ZW_ControllerConst.REQUEST_NETWORK_UPDATE_Status.ZW_SUC_UPDATE_NOT_SUPPORTED
            End If
            Dim rfo As Response_Frame_Object = Response(rr)
            ' A missing response object also returns not-supported, but leaves Last_Network_Update
            ' at the new time set above.
            If rfo Is Nothing Then Return ZW_ControllerConst.REQUEST_NETWORK_UPDATE_Status.ZW_SUC_UPDATE_NOT_SUPPORTED
            If rfo.StatusReturn.REQUEST_NETWORK_UPDATE_Status <> ZW_ControllerConst.REQUEST_NETWORK_UPDATE_Status.ZW_SUC_UPDATE_DONE Then
                Last_Network_Update = Last_Success 'Not successful, go back to last success time.
            End If
            ' The controller's status is passed back as is, including ZW_SUC_UPDATE_DONE on
            ' success.
            Return rfo.StatusReturn.REQUEST_NETWORK_UPDATE_Status
        Else
            Return ZW_ControllerConst.REQUEST_NETWORK_UPDATE_Status.ZW_SUC_UPDATE_NOT_SUPPORTED
        End If
    End Function

    ''' <summary>
    ''' Returns True only when the builder's key is a defined FUNC value, WaitForFinish succeeds,
    ''' and the stored response exists and is marked Complete; every other outcome returns False.
    ''' </summary>
    Friend Function Friend_FUNC_ID_ZW_AssignReturnRoute(ByVal src_nodeid As Byte, ByVal dest_node As Byte, Optional ByVal Priority As Boolean = False) As Boolean
        Dim rr As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim ResultOK As Boolean = False
        rr = FUNC_ID_ZW_AssignReturnRoute(src_nodeid, dest_node, Priority)
        If [Enum].IsDefined(GetType(FUNC), rr.FuncID) Then
            ResultOK = WaitForFinish(rr, "Friend_FUNC_ID_ZW_ASSIGN_RETURN_ROUTE", True, False)
            If Not ResultOK Then Return False
            Dim rfo As Response_Frame_Object = Response(rr)
            If rfo IsNot Nothing AndAlso rfo.Complete Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Follows the same check sequence as the return-route wrapper above, but for a route from
    ''' src_nodeid to the SUC.
    ''' </summary>
    Friend Function Friend_FUNC_ID_ZW_AssignSUCReturnRoute(ByVal src_nodeid As Byte, Optional ByVal Priority As Boolean = False) As Boolean
        Dim rr As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim ResultOK As Boolean = False
        rr = FUNC_ID_ZW_AssignSUCReturnRoute(src_nodeid, Priority)
        If [Enum].IsDefined(GetType(FUNC), rr.FuncID) Then
            ResultOK = WaitForFinish(rr, "Friend_FUNC_ID_ZW_AssignSUCReturnRoute", True, False)
            If Not ResultOK Then Return False
            Dim rfo As Response_Frame_Object = Response(rr)
            If rfo IsNot Nothing AndAlso rfo.Complete Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Builds the six-byte frame length, zero, function, source, destination, session; the log line
    ''' runs before the Try, so it is written even if the build then fails.
    ''' </summary>
    Private Function FUNC_ID_ZW_AssignReturnRoute(ByVal src_nodeid As Byte, ByVal dest_node As Byte, Optional ByVal Priority As Boolean = False) As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim RFO_AssignRet As Response_Frame_Object = Nothing
        Dim Response_Keys As New ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim Outgoing(5) As Byte
        Util.LogDebug("Adding a return route from node " & src_nodeid.ToString & " to node " & dest_node.ToString, Nothing, "")
        Try

            If ASSIGN_RETURN_ROUTE_FuncID = 255 Then ASSIGN_RETURN_ROUTE_FuncID = 0
            ASSIGN_RETURN_ROUTE_FuncID += 1

            Outgoing(0) = Outgoing.Length
            Outgoing(1) = 0
            Outgoing(2) = Interface_SendFrame.FUNC_ID_ZW_ASSIGN_RETURN_ROUTE
            Outgoing(3) = src_nodeid
            Outgoing(4) = dest_node
            Outgoing(5) = ASSIGN_RETURN_ROUTE_FuncID

            RFO_AssignRet = New Response_Frame_Object
            RFO_AssignRet.FuncID = ZW_Commands.ASSIGN_RETURN_ROUTE
            RFO_AssignRet.SendID = Outgoing(5)
            Response_Keys.FuncID = RFO_AssignRet.FuncID
            Response_Keys.SendID = Outgoing(5)
            RFO_AssignRet.Outgoing = Outgoing
            RFO_AssignRet.OutgoingLen = Outgoing.Length
            ' Only the source node is recorded as affected; the destination exists only in the
            ' frame.
            RFO_AssignRet.Node_Affected = src_nodeid
            Response.Reset(Response_Keys)
            ZWaveAPIEnqueue(RFO_AssignRet, Priority)
            Return Response_Keys
        Catch ex As Exception
            If Not RFO_AssignRet Is Nothing Then
                RFO_AssignRet.Error_Abort = True
                Return Response_Keys
            End If
        End Try
    End Function

    ''' <summary>
    ''' Builds the five-byte frame length, zero, function, source, session, with its own session
    ''' counter separate from the plain return-route one.
    ''' </summary>
    Private Function FUNC_ID_ZW_AssignSUCReturnRoute(ByVal src_nodeid As Byte, Optional ByVal Priority As Boolean = False) As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim RFO_AssignSUCRet As Response_Frame_Object = Nothing
        Dim Response_Keys As New ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim Outgoing(4) As Byte
        Util.LogDebug("Adding a SUC return route from node " & src_nodeid.ToString, Nothing, "")
        Try

            If ASSIGN_SUC_RETURN_ROUTE_FuncID = 255 Then ASSIGN_SUC_RETURN_ROUTE_FuncID = 0
            ASSIGN_SUC_RETURN_ROUTE_FuncID += 1

            Outgoing(0) = Outgoing.Length
            Outgoing(1) = 0
            Outgoing(2) = Interface_SendFrame.FUNC_ID_ZW_ASSIGN_SUC_RETURN_ROUTE
            Outgoing(3) = src_nodeid
            Outgoing(4) = ASSIGN_SUC_RETURN_ROUTE_FuncID

            RFO_AssignSUCRet = New Response_Frame_Object
            RFO_AssignSUCRet.FuncID = ZW_Commands.ASSIGN_SUC_RETURN_ROUTE
            RFO_AssignSUCRet.SendID = Outgoing(4)
            Response_Keys.FuncID = RFO_AssignSUCRet.FuncID
            Response_Keys.SendID = Outgoing(4)
            RFO_AssignSUCRet.Outgoing = Outgoing
            RFO_AssignSUCRet.OutgoingLen = Outgoing.Length
            ' The source node is recorded as Node_Affected, as in the plain return-route builder.
            RFO_AssignSUCRet.Node_Affected = src_nodeid
            Response.Reset(Response_Keys)
            ZWaveAPIEnqueue(RFO_AssignSUCRet, Priority)
            Return Response_Keys
        Catch ex As Exception

            If Not RFO_AssignSUCRet Is Nothing Then
                RFO_AssignSUCRet.Error_Abort = True
                Return Response_Keys
            End If
        End Try
    End Function

End Class

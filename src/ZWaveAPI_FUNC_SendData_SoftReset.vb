' Builds Z-Wave serial API request frames for a set of controller functions and hands them to
' ZWaveAPIEnqueue as Response_Frame_Object entries. The functions cover return-route deletion,
' learn mode, SUC ID, reset to default, storing the home ID and node info, random bytes, and data
' or node-info sends. Each builder returns a ZW_Response_Frame_Keys that pairs the function ID
' with a send ID. Callers such as the BooleanWait and Public wrappers pass that key to
' WaitForFinish and then read the matching entry from Response. Most builders draw send IDs from
' per-function Byte counters or the shared zw_Send_ID, all cycling through 1 to 255. The soft
' reset path instead empties the queues, writes straight to the port and, for some USB sticks,
' closes and reopens the interface.
#Region "Option & Imports"

Option Strict On
Option Explicit On

Imports HomeSeerAPI
Imports Scheduler
Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses
Imports Zensys.ZWave.Enums
Imports ZWaveLib

#End Region

Partial Friend Class ZWaveAPI


#Region " ZWave API Calls "


    ''' <summary>
    ''' Queues a delete-return-route request for NodeID. The frame is five bytes: length, a zero
    ''' byte, the function ID, the node and a callback ID. That callback ID becomes the SendID in
    ''' both the frame object and the returned key, so a reply can be matched to this request. If an
    ''' exception occurs after the frame object exists, it is marked Error_Abort and the key is
    ''' still returned; if it occurs earlier, the result is Nothing.
    ''' </summary>
    Private Function FUNC_ID_ZW_DeleteReturnRoute(ByVal NodeID As Byte, Optional ByVal Priority As Boolean = False) As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim d(4) As Byte
        Dim MyFrame As Response_Frame_Object = Nothing
        Dim ZWrr As New ZW_ConstantsEnums.ZW_Response_Frame_Keys

        Try
            ' Resetting to 0 before the increment lets the Byte counter wrap as 255 -> 0 -> 1
            ' instead of overflowing. IDs therefore run from 1 to 255 and never take 0: 254
            ' becomes 255, and the call after that produces 1.
            If DELETE_RETURN_ROUTE_FuncID = 255 Then DELETE_RETURN_ROUTE_FuncID = 0
            DELETE_RETURN_ROUTE_FuncID += CByte(1)
            d(0) = CByte(d.Length)
            d(1) = &H0
            d(2) = CByte(FUNC.FUNC_ID_ZW_DELETE_RETURN_ROUTE)
            d(3) = NodeID
            d(4) = DELETE_RETURN_ROUTE_FuncID
            'creat frame object for validation on callback
            MyFrame = New Response_Frame_Object
            MyFrame.FuncID = FUNC.FUNC_ID_ZW_DELETE_RETURN_ROUTE
            MyFrame.SendID = d(4)
            ZWrr.FuncID = MyFrame.FuncID
            ZWrr.SendID = d(4)
            MyFrame.Outgoing = d
            MyFrame.OutgoingLen = d.Length
            ' Node_Affected records the target node on the frame object. The callback ID alone
            ' does not say which node the request was for.
            MyFrame.Node_Affected = NodeID

            'verify the node is not a controller
            If LocalRoot(NodeID).BasicType = ZW_ConstantsEnums.BasicType.Static_Controller _
                Or LocalRoot(NodeID).BasicType = ZW_ConstantsEnums.BasicType.Controller Then
                ' A controller node is refused: the frame is marked Error_Abort and the key is
                ' returned without anything being queued. If LocalRoot(NodeID) throws instead, the
                ' Catch block returns the key the same way.
                Util.LogDebug("Delete Return Route called for node " & NodeID.ToString & " which is a controller - skipping request.", Nothing, "")
                MyFrame.Error_Abort = True
                Return ZWrr
            End If

            ' Response is reset under this key just before the enqueue, so the entry starts fresh
            ' for this request. This matters because send IDs repeat after 255 calls.
            Response.Reset(ZWrr)
            ZWaveAPIEnqueue(MyFrame, Priority)

            Return ZWrr
        Catch ex As Exception
            If MyFrame IsNot Nothing Then
                MyFrame.Error_Abort = True
                Return ZWrr
            End If
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same layout and control flow as FUNC_ID_ZW_DeleteReturnRoute, but for the SUC return route.
    ''' It uses its own DELETE_SUC_RETURN_ROUTE_FuncID counter, so its callback IDs advance
    ''' independently of the plain return-route ones.
    ''' </summary>
    Private Function FUNC_ID_ZW_DeleteSUCReturnRoute(ByVal NodeID As Byte, Optional ByVal Priority As Boolean = False) As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim d(4) As Byte
        Dim MyFrame As Response_Frame_Object = Nothing
        Dim ZWrr As New ZW_ConstantsEnums.ZW_Response_Frame_Keys

        Try
            If DELETE_SUC_RETURN_ROUTE_FuncID = 255 Then DELETE_SUC_RETURN_ROUTE_FuncID = 0
            DELETE_SUC_RETURN_ROUTE_FuncID += CByte(1)
            d(0) = CByte(d.Length)
            d(1) = &H0
            d(2) = CByte(FUNC.FUNC_ID_ZW_DELETE_SUC_RETURN_ROUTE)
            d(3) = NodeID
            d(4) = DELETE_SUC_RETURN_ROUTE_FuncID
            'create frame object for validation on callback
            MyFrame = New Response_Frame_Object
            MyFrame.FuncID = FUNC.FUNC_ID_ZW_DELETE_SUC_RETURN_ROUTE
            MyFrame.SendID = d(4)
            ZWrr.FuncID = MyFrame.FuncID
            ZWrr.SendID = d(4)
            MyFrame.Outgoing = d
            MyFrame.OutgoingLen = d.Length
            MyFrame.Node_Affected = NodeID

            'verify the node is not a controller
            If LocalRoot(NodeID).BasicType = ZW_ConstantsEnums.BasicType.Static_Controller _
                Or LocalRoot(NodeID).BasicType = ZW_ConstantsEnums.BasicType.Controller Then
                Util.LogDebug("Delete SUC Return Route called for node " & NodeID.ToString & " which is a controller - skipping request.", Nothing, "")
                MyFrame.Error_Abort = True
                Return ZWrr
            End If

            Response.Reset(ZWrr)
            ZWaveAPIEnqueue(MyFrame, Priority)

            Return ZWrr
        Catch ex As Exception
            If MyFrame IsNot Nothing Then
                MyFrame.Error_Abort = True
                Return ZWrr
            End If
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Restarts the Z-Wave interface. Pending work is cleared first, and the transmit queue gets up
    ''' to 1.5 s to drain before the reset frame is written directly with Transmit. For four USB
    ''' stick models the connection is then shut down, given 7 seconds, and reinitialised. Each
    ''' stage has its own Try block that discards exceptions, so a failure in one stage does not
    ''' skip the later ones.
    ''' </summary>
    Friend Sub FUNC_ID_SERIAL_API_SOFT_RESET()
        Util.LogWarning("A Z-Wave interface on the system is being restarted...hold on...", Nothing, "")
        Util.LogDebug("A Z-Wave interface on the system is being restarted - some Z-Wave signals could be missed.", Nothing, "")

        'prevent any messages in the queue from being sent to the Z-Wave.
        Try
            ' Clearing first stops queued requests from reaching the interface while it is being
            ' restarted.
            ClearZWQueues()
        Catch ex As Exception
        End Try

        ' Polls TransmitQ every 50 ms until it is empty or 1500 ms have passed. Anything still
        ' queued is then discarded one TryDequeue at a time until the count reaches zero.
        Try
            'wait for TransmitQ to empty
            If TransmitQ IsNot Nothing AndAlso TransmitQ.Count > 0 Then
                Dim Waiter As New Stopwatch
                Waiter.Start()
                Do
                    Util.DoWait(50)
                Loop Until TransmitQ.Count < 1 _
                    Or Waiter.ElapsedMilliseconds > 1500

                Try
                    If TransmitQ.Count > 0 Then
                        Dim TQ_Item As New transmitq_item
                        Do
                            TransmitQ.TryDequeue(TQ_Item)
                        Loop Until TransmitQ.Count < 1
                    End If
                Catch ex As Exception
                End Try
            End If
        Catch ex As Exception
        End Try

        ' prep the frame
        Dim d(2) As Byte
        ' The reset frame is three bytes: length 3, a zero byte and the soft-reset function ID. It
        ' has no callback ID and no Response_Frame_Object, so no reply is tracked for it. It goes
        ' straight to Transmit, bypassing the queues cleared above.
        Try
            d(0) = CByte(d.Length)
            d(1) = &H0
            d(2) = CByte(FUNC.FUNC_ID_SERIAL_API_SOFT_RESET)
            Transmit(d, d.Length)

        Catch ex As Exception
        End Try

        Try
            ' Only these four interface models get the close-and-reopen sequence. Any other model
            ' is left running after the reset frame.
            If gInterface.ZModel = ZW_ConstantsEnums.ZwaveInterfaceModel.COOPER_ASPIRE_USB Or
                gInterface.ZModel = ZW_ConstantsEnums.ZwaveInterfaceModel.SIGMA_UZB Or
                gInterface.ZModel = ZW_ConstantsEnums.ZwaveInterfaceModel.ZWAVE_ME_UZB Or
                gInterface.ZModel = ZW_ConstantsEnums.ZwaveInterfaceModel.HS_UZB Then
                'this stick restarting for a soft reset changes the COM port name, 
                'drop the connection.

                'close the port...
                Try
                    ' A shorter 500 ms grace period for TransmitQ before ShutDown_ZWaveAPI closes
                    ' the port.
                    If TransmitQ IsNot Nothing AndAlso TransmitQ.Count > 0 Then
                        Dim Waiter As New Stopwatch
                        Waiter.Start()
                        Do
                            Util.DoWait(50)
                        Loop Until TransmitQ.Count < 1 _
                        Or Waiter.ElapsedMilliseconds > 500
                    End If
                Catch ex As Exception
                End Try

                ShutDown_ZWaveAPI()

                ' Only the Cooper and Sigma models log an info line here. The other two models go
                ' straight to the 7-second wait.
                If gInterface.ZModel = ZW_ConstantsEnums.ZwaveInterfaceModel.COOPER_ASPIRE_USB Then
                    Util.LogInfo(": Cooper RFUSB reset, waiting for reset to complete.", Nothing, "#000080")
                ElseIf gInterface.ZModel = ZW_ConstantsEnums.ZwaveInterfaceModel.SIGMA_UZB Then
                    Util.LogInfo(": Sigma Designs UZB reset, waiting for reset to complete.", Nothing, "#000080")
                End If

                'wait what we can for the restart of the stick/usb dongle.
                Util.DoWait(7000)

                ' After the wait, PortInitStatus is blanked and any leftover TransmitQ items are
                ' discarded, so Init_ZWaveAPI starts with an empty transmit queue.
                PortInitStatus = ""
                Try
                    If TransmitQ.Count > 0 Then
                        Dim TQ_Item As New transmitq_item
                        Do
                            TransmitQ.TryDequeue(TQ_Item)
                        Loop Until TransmitQ.Count < 1
                    End If
                Catch ex As Exception
                End Try
                Init_ZWaveAPI()
            End If
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Queues a learn-mode request. The mode is the single parameter byte, and the callback ID
    ''' comes from SET_LEARN_MODE_FuncID with the same 1-to-255 wrap. It is always enqueued with
    ''' priority True. Node_Affected is left unset because no node is addressed.
    ''' </summary>
    Private Function FUNC_ID_ZW_SetLearnMode(ByVal mode As ZW_ControllerConst.LEARN_MODE_Mode) As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim d(4) As Byte
        Dim MyFrame As Response_Frame_Object = Nothing
        Dim ZWrr As New ZW_ConstantsEnums.ZW_Response_Frame_Keys

        Try
            If SET_LEARN_MODE_FuncID = 255 Then SET_LEARN_MODE_FuncID = 0
            SET_LEARN_MODE_FuncID += CByte(1)
            d(0) = CByte(d.Length)
            d(1) = &H0
            d(2) = CByte(FUNC.FUNC_ID_ZW_SET_LEARN_MODE)
            d(3) = CByte(mode)
            d(4) = SET_LEARN_MODE_FuncID
            'create the response frame object
            MyFrame = New Response_Frame_Object
            MyFrame.FuncID = FUNC.FUNC_ID_ZW_SET_LEARN_MODE
            MyFrame.SendID = d(4)
            ZWrr.FuncID = MyFrame.FuncID
            ZWrr.SendID = MyFrame.SendID
            MyFrame.Outgoing = d
            MyFrame.OutgoingLen = d.Length
            Response.Reset(ZWrr)
            ZWaveAPIEnqueue(MyFrame, True)

            Return ZWrr
        Catch ex As Exception
            If MyFrame IsNot Nothing Then
                MyFrame.Error_Abort = True
                Return ZWrr
            End If
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Queues a send-SUC-ID request. The six-byte frame carries the target node, the transmit
    ''' options and a callback ID from SendSUCID_FuncID, which the key reuses as its SendID. Like
    ''' learn mode, it always takes the priority path.
    ''' </summary>
    Private Function FUNC_ID_ZW_SendSUCID(ByVal ToNode As Byte, ByVal TXOption As ZW_ControllerConst.transmit_options_values) As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        'this call is only available on SUC controllers
        Dim d(5) As Byte
        Dim MyFrame As Response_Frame_Object = Nothing
        Dim ZWrr As New ZW_ConstantsEnums.ZW_Response_Frame_Keys

        Try
            If SendSUCID_FuncID = 255 Then SendSUCID_FuncID = 0
            SendSUCID_FuncID += CByte(1)
            d(0) = CByte(d.Length)
            d(1) = &H0
            d(2) = CByte(FUNC.FUNC_ID_ZW_SEND_SUC_ID)
            d(3) = ToNode
            d(4) = CByte(TXOption)
            d(5) = SendSUCID_FuncID
            'create the response frame object
            MyFrame = New Response_Frame_Object
            MyFrame.FuncID = FUNC.FUNC_ID_ZW_SEND_SUC_ID
            MyFrame.SendID = d(5)
            ZWrr.FuncID = MyFrame.FuncID
            ZWrr.SendID = MyFrame.SendID
            MyFrame.Outgoing = d
            MyFrame.OutgoingLen = d.Length
            Response.Reset(ZWrr)
            ZWaveAPIEnqueue(MyFrame, True)

            Return ZWrr
        Catch ex As Exception
            If MyFrame IsNot Nothing Then
                MyFrame.Error_Abort = True
                Return ZWrr
            End If
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Queues a reset-to-default request. The four-byte frame puts the fixed value at d(3) in place
    ''' of a counter, and that same value is the SendID. Every call therefore produces an identical
    ''' key.
    ''' </summary>
    Private Function FUNC_ID_ZW_SetDefault() As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim d(3) As Byte
        Dim MyFrame As Response_Frame_Object = Nothing
        Dim ZWrr As New ZW_ConstantsEnums.ZW_Response_Frame_Keys

        Try
            'this ressets our local node id assignment of the SIS - may not know who it is, if the user changes it.
            If MyNetwork.SISNodeID > 0 And MyNetwork.SISNodeID = CTRL_Node Then
                MyNetwork.SISNodeID = 0
                MyNetwork.SISNodeIDRetrieved = False
            End If
        Catch ex As Exception
        End Try

        Try
            'callback ID
            d(0) = CByte(d.Length)
            d(1) = &H0
            d(2) = CByte(FUNC.FUNC_ID_ZW_SET_DEFAULT)
            d(3) = 69   'extra seed for callback ID
            'create the response frame object
            MyFrame = New Response_Frame_Object
            MyFrame.FuncID = FUNC.FUNC_ID_ZW_SET_DEFAULT
            ZWrr.FuncID = MyFrame.FuncID
            ZWrr.SendID = d(3)
            MyFrame.SendID = d(3)
            MyFrame.Outgoing = d
            MyFrame.OutgoingLen = d.Length
            ZWaveAPIEnqueue(MyFrame, True)

            Return ZWrr
        Catch ex As Exception
            If MyFrame IsNot Nothing Then
                MyFrame.Error_Abort = True
                Return ZWrr
            End If
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Stores a home ID together with a node ID. HID must be non-null and exactly four bytes, and
    ''' TheNode must pass InvalidNode; otherwise the empty key is returned and nothing is queued.
    ''' The eight-byte frame copies HID(0) to HID(3) in order, followed by the node. There is no
    ''' callback ID, so the key's SendID is 0.
    ''' </summary>
    Private Function FUNC_ID_ZW_StoreHomeID(ByVal HID() As Byte, ByVal TheNode As Byte) As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim d(7) As Byte
        Dim MyFrame As Response_Frame_Object = Nothing
        Dim ZWrr As New ZW_ConstantsEnums.ZW_Response_Frame_Keys

        If HID Is Nothing Then Return ZWrr
        If HID.Length <> 4 Then Return ZWrr
        If ZWave_Utils.InvalidNode(TheNode) Then Return ZWrr

        Try
            'callback ID
            d(0) = CByte(d.Length)
            d(1) = &H0
            d(2) = CByte(FUNC.FUNC_ID_ZW_STORE_HOME_ID)
            d(3) = HID(0)
            d(4) = HID(1)
            d(5) = HID(2)
            d(6) = HID(3)
            d(7) = TheNode
            'create the response frame object
            MyFrame = New Response_Frame_Object
            MyFrame.FuncID = FUNC.FUNC_ID_ZW_STORE_HOME_ID
            MyFrame.SendID = 0
            ZWrr.FuncID = MyFrame.FuncID
            ZWrr.SendID = MyFrame.SendID
            MyFrame.Outgoing = d
            MyFrame.OutgoingLen = d.Length

            ZWaveAPIEnqueue(MyFrame, True)

            Return ZWrr
        Catch ex As Exception
            If MyFrame IsNot Nothing Then
                MyFrame.Error_Abort = True
                Return ZWrr
            End If
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Queues a store-node-info request as an 11-byte frame. The frame holds the node, the six
    ''' descriptor bytes in parameter order, and a callback ID from STORE_NODEINFO_FuncID at d(10).
    ''' Only TheNode is validated; the descriptor bytes pass through unchanged.
    ''' </summary>
    Private Function FUNC_ID_ZW_StoreNodeInfo(ByVal TheNode As Byte, ByVal Capability As Byte, ByVal Security As Byte, ByVal Reserved As Byte, ByVal Basic As Byte, _
                                              ByVal Generic As Byte, ByVal Specific As Byte, Optional ByVal Priority As Boolean = False) As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim d(10) As Byte
        Dim MyFrame As Response_Frame_Object = Nothing
        Dim ZWrr As New ZW_ConstantsEnums.ZW_Response_Frame_Keys

        If ZWave_Utils.InvalidNode(TheNode) Then Return ZWrr

        Try
            If STORE_NODEINFO_FuncID = 255 Then STORE_NODEINFO_FuncID = 0
            STORE_NODEINFO_FuncID += CByte(1)
            d(0) = CByte(d.Length)
            d(1) = &H0
            d(2) = CByte(FUNC.FUNC_ID_ZW_STORE_NODE_INFO)
            d(3) = TheNode
            d(4) = Capability
            d(5) = Security
            d(6) = Reserved
            d(7) = Basic
            d(8) = Generic
            d(9) = Specific
            d(10) = STORE_NODEINFO_FuncID
            'create the response frame object
            MyFrame = New Response_Frame_Object
            MyFrame.FuncID = FUNC.FUNC_ID_ZW_STORE_NODE_INFO
            MyFrame.SendID = STORE_NODEINFO_FuncID
            ZWrr.FuncID = MyFrame.FuncID
            ZWrr.SendID = MyFrame.SendID
            MyFrame.Outgoing = d
            MyFrame.OutgoingLen = d.Length

            ' Priority defaults to False, so this request waits its turn unless the caller asks
            ' otherwise.
            ZWaveAPIEnqueue(MyFrame, Priority)

            Return ZWrr
        Catch ex As Exception
            If MyFrame IsNot Nothing Then
                MyFrame.Error_Abort = True
                Return ZWrr
            End If
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Requests NumBytes random bytes with a four-byte frame that has no callback ID. The key's
    ''' SendID is 0, so every random request shares the same key.
    ''' </summary>
    Private Function FUNC_ID_ZW_GET_RANDOM(ByVal NumBytes As Byte, Optional ByVal Priority As Boolean = False) As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim d(3) As Byte
        Dim MyFrame As Response_Frame_Object = Nothing
        Dim ZWrr As New ZW_ConstantsEnums.ZW_Response_Frame_Keys

        Try
            d(0) = CByte(d.Length)
            d(1) = &H0
            d(2) = CByte(FUNC.FUNC_ID_ZW_GET_RANDOM)
            d(3) = NumBytes

            'create the response frame object
            MyFrame = New Response_Frame_Object
            MyFrame.FuncID = FUNC.FUNC_ID_ZW_GET_RANDOM
            ZWrr.FuncID = MyFrame.FuncID
            ZWrr.SendID = 0
            MyFrame.Outgoing = d
            MyFrame.OutgoingLen = d.Length

            ZWaveAPIEnqueue(MyFrame, Priority)

            Return ZWrr
        Catch ex As Exception
            If MyFrame IsNot Nothing Then
                MyFrame.Error_Abort = True
                Return ZWrr
            End If
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Synchronous wrapper around FUNC_ID_ZW_SEND_DATA. It blocks in WaitForFinish, then reads the
    ''' Response entry for the key. It returns True only when SEND_DATA_Status is
    ''' TRANSMIT_COMPLETE_OK. An unfinished wait, a missing entry or any other status gives False.
    ''' CByte(nodeid) throws for values outside 0 to 255 before anything is queued.
    ''' </summary>
    Private Function FUNC_ID_ZW_SEND_DATA_BooleanWait(ByVal nodeid As Integer, ByVal frame() As Byte, ByVal frame_length As Integer, ByVal txoptions As ZW_ControllerConst.transmit_options_values, Optional ByVal Priority As Boolean = False) As Boolean

        Dim zwResponse As Response_Frame_Object = Nothing

        Dim Response_Key As ZW_ConstantsEnums.ZW_Response_Frame_Keys = FUNC_ID_ZW_SEND_DATA(CByte(nodeid), frame, txoptions, Priority)
        If Not WaitForFinish(Response_Key, "FUNC_ID_ZW_SEND_DATA (BooleanWait)", False, False) Then
            'aborted, didn't reset, didn't get called back...
            Return False
        End If

        zwResponse = Response(Response_Key)
        If zwResponse Is Nothing Then Return False

        If zwResponse.StatusReturn.SEND_DATA_Status = ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_OK Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Builds a SEND_DATA_META frame with the same layout and key as FUNC_ID_ZW_SEND_DATA, and it
    ''' also draws its ID from the shared zw_Send_ID. A null or empty payload returns the empty key
    ''' without queuing anything. StatusReturn is not preset here.
    ''' </summary>
    Private Function FUNC_ID_ZW_SEND_DATA_META(ByVal nodeid As Byte, ByVal frame() As Byte, ByVal txoptions As ZW_ControllerConst.transmit_options_values, _
                                               Optional ByVal Priority As Boolean = False, Optional ByVal WaitLonger As Boolean = False) As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim MyFrame As Response_Frame_Object = Nothing
        Dim ZWrr As New ZW_ConstantsEnums.ZW_Response_Frame_Keys

        If frame Is Nothing Then Return ZWrr
        If frame.Length < 1 Then Return ZWrr


        Try
            ' The buffer has frame.Length + 8 slots, of which frame.Length + 7 are used. For a
            ' 3-byte payload, the payload fills d(5) to d(7) and the loop leaves
            ' ZW_Send_ID_location at 8. The transmit options go in d(8) and the send ID in d(9),
            ' and d(0) and OutgoingLen are both 10. The last slot stays zero and lies outside
            ' OutgoingLen.
            Dim d(6 + frame.Length + 1) As Byte
            Dim ZW_Send_ID_location As Integer
            d(1) = &H0
            d(2) = CByte(FUNC.FUNC_ID_ZW_SEND_DATA_META)
            d(3) = nodeid
            d(4) = CByte(frame.Length)
            ZW_Send_ID_location = 5
            If frame.Length > 0 Then
                For i As Integer = 0 To frame.Length - 1
                    d(ZW_Send_ID_location) = frame(i)
                    ZW_Send_ID_location += 1
                Next
            End If

            d(ZW_Send_ID_location) = CByte(txoptions)
            ZW_Send_ID_Inc()
            d(ZW_Send_ID_location + 1) = zw_Send_ID
            ' The length byte is written last because it depends on where the copy loop stopped.
            d(0) = CByte(ZW_Send_ID_location + 2)

            'create the response frame object
            MyFrame = New Response_Frame_Object
            MyFrame.FuncID = FUNC.FUNC_ID_ZW_SEND_DATA_META
            ZWrr.FuncID = MyFrame.FuncID
            ZWrr.SendID = d(ZW_Send_ID_location + 1)
            MyFrame.SendID = d(ZW_Send_ID_location + 1)
            MyFrame.Outgoing = d
            MyFrame.OutgoingLen = ZW_Send_ID_location + 2
            MyFrame.Node_Affected = nodeid
            ' Command records the first payload byte as the frame's command class.
            If frame IsNot Nothing AndAlso frame.Length > 0 Then MyFrame.Command = CType(frame(0), CommandClasses.Types)
            ' WaitLonger raises FuncTimeout to 15000 for this one frame; otherwise the frame
            ' object's default timeout applies.
            If WaitLonger Then MyFrame.FuncTimeout = 15000
            Response.Reset(ZWrr)
            ZWaveAPIEnqueue(MyFrame, Priority)

            Return ZWrr

        Catch ex As Exception
            If MyFrame IsNot Nothing Then
                MyFrame.Error_Abort = True
                Return ZWrr
            End If
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Advances the shared zw_Send_ID through 1 to 255, wrapping 255 back to 1 so 0 never appears.
    ''' If anything throws, the ID is reset to 1.
    ''' </summary>
    Private Sub ZW_Send_ID_Inc()

        Try
            If zw_Send_ID = 255 Then
                zw_Send_ID = 1
            Else
                zw_Send_ID += CByte(1)
            End If
        Catch ex As Exception
            zw_Send_ID = 1
        End Try

    End Sub
    ''' <summary>
    ''' Builds a SEND_DATA frame laid out like the META version: length, zero, function ID, node,
    ''' payload length, payload, transmit options, send ID. It then queues the frame and returns the
    ''' key. A null or empty payload returns the empty key before SendLock is taken.
    ''' </summary>
    Private Function FUNC_ID_ZW_SEND_DATA(ByVal nodeid As Byte, ByVal frame() As Byte, ByVal txoptions As ZW_ControllerConst.transmit_options_values, _
                                          Optional ByVal Priority As Boolean = False, Optional ByVal WaitLonger As Boolean = False) As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim ZWrr As New ZW_ConstantsEnums.ZW_Response_Frame_Keys

        If frame Is Nothing Then Return ZWrr
        If frame.Length < 1 Then Return ZWrr

        'SyncLock makes sure no two Send_ID's are identical in quick sucession.
        SyncLock SendLock
            ' Everything inside SendLock runs as one unit per call, so incrementing zw_Send_ID and
            ' copying it into d stay together.
            Dim MyFrame As Response_Frame_Object = Nothing
            Try
                Dim d(6 + frame.Length + 1) As Byte
                Dim ZW_Send_ID_location As Integer
                d(1) = &H0
                d(2) = CByte(FUNC.FUNC_ID_ZW_SEND_DATA)
                d(3) = nodeid
                d(4) = CByte(frame.Length)
                ZW_Send_ID_location = 5
                If frame.Length > 0 Then
                    For i As Integer = 0 To frame.Length - 1
                        d(ZW_Send_ID_location) = frame(i)
                        ZW_Send_ID_location += 1
                    Next
                End If
                d(ZW_Send_ID_location) = CByte(txoptions)
                ZW_Send_ID_Inc()
                d(ZW_Send_ID_location + 1) = zw_Send_ID
                d(0) = CByte(ZW_Send_ID_location + 2)

                'create the response frame object
                MyFrame = New Response_Frame_Object
                MyFrame.FuncID = FUNC.FUNC_ID_ZW_SEND_DATA
                ZWrr.FuncID = MyFrame.FuncID
                ZWrr.SendID = d(ZW_Send_ID_location + 1)
                ' Status is preset to Unset before queuing, so any other value found later was
                ' written after this point.
                MyFrame.StatusReturn.Status = ZW_ControllerConst.SEND_DATA_Status.Unset
                MyFrame.SendID = d(ZW_Send_ID_location + 1)
                MyFrame.Outgoing = d
                MyFrame.OutgoingLen = ZW_Send_ID_location + 2
                MyFrame.Node_Affected = nodeid
                If frame IsNot Nothing AndAlso frame.Length > 0 Then MyFrame.Command = CType(frame(0), CommandClasses.Types)
                If WaitLonger Then MyFrame.FuncTimeout = 15000
                Response.Reset(ZWrr)
                ZWaveAPIEnqueue(MyFrame, Priority)

                Return ZWrr

            Catch ex As Exception
                If MyFrame IsNot Nothing Then
                    MyFrame.Error_Abort = True
                    Return ZWrr
                End If
                Return Nothing
            End Try
        End SyncLock

    End Function
    ''' <summary>
    ''' Public wrapper that sends this controller's node information and waits for it to finish. It
    ''' returns the response's Complete flag, or False when WaitForFinish fails or no entry exists.
    ''' Unlike the BooleanWait wrapper, it passes True as WaitForFinish's third argument.
    ''' </summary>
    Friend Function Public_FUNC_ID_ZW_SEND_NODE_INFORMATION(ByVal DestinationNode As Byte, ByVal txoptions As ZW_ControllerConst.transmit_options_values, Optional ByVal Priority As Boolean = False) As Boolean

        Dim zwResponse As Response_Frame_Object = Nothing

        Dim Response_Key As ZW_ConstantsEnums.ZW_Response_Frame_Keys = FUNC_ID_ZW_SEND_NODE_INFORMATION(DestinationNode, txoptions, Priority)
        If Not WaitForFinish(Response_Key, "Public_FUNC_ID_ZW_SEND_NODE_INFORMATION", True, False) Then
            'aborted, didn't reset, didn't get called back...
            Return False
        End If

        ' The same key returned by the builder looks up the response, which ties the answer to
        ' this request's send ID.
        zwResponse = Response(Response_Key)
        If zwResponse Is Nothing Then Return False

        Return zwResponse.Complete

    End Function

    ''' <summary>
    ''' Sends node information as an ordinary SEND_DATA payload built from 22 fixed bytes, rather
    ''' than through the controller's node-info function. FUNC_ID_ZW_SEND_DATA adds the length,
    ''' transmit options and send ID, and returns the key.
    ''' </summary>
    Private Function FUNC_ID_ZW_SEND_NODE_INFORMATION(ByVal DestinationNode As Byte, ByVal txoptions As ZW_ControllerConst.transmit_options_values, Optional ByVal Priority As Boolean = False) As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim d(21) As Byte
        Dim MyFrame As Response_Frame_Object = Nothing
        Dim ZWrr As New ZW_ConstantsEnums.ZW_Response_Frame_Keys

        'see section 6.1.6.1.1 for CC capability/security bits - zwave classification guide
        d(0) = &H1
        d(1) = &H1
        d(2) = &H53
        'generic type = 0x9c
        d(3) = &H9C
        'specific type = 0x01
        d(4) = &H1

        'node info
        d(5) = &H18
        ' The bytes from here through d(21) form a fixed list sent exactly as written. Adding or
        ' removing entries requires resizing d, and that changes the payload-length byte
        ' FUNC_ID_ZW_SEND_DATA writes.
        d(6) = &H1
        d(7) = &H5E
        d(8) = &H20
        d(9) = &H21
        d(10) = &H22
        d(11) = &H56
        d(12) = &H59
        d(13) = &H5A
        d(14) = &H6B
        d(15) = &H72
        d(16) = &H73
        d(17) = &H85
        d(18) = &H86
        d(19) = &H8E
        d(20) = &H98
        d(21) = &HEF

        ' Node &HFF is the target and WaitLonger is False, so the default FuncTimeout applies.
        ' Priority is passed through unchanged.
        ZWrr = FUNC_ID_ZW_SEND_DATA(&HFF, d, txoptions, Priority, False)
        Return ZWrr
    End Function

    ''' <summary>
    ''' Queues the controller's own send-node-information function. The six-byte frame holds the
    ''' destination, the transmit options and a callback ID from SEND_NODE_INFORMATION_FuncID, which
    ''' wraps from 1 to 255 like the other counters.
    ''' </summary>
    Private Function FUNC_ID_ZW_SEND_NODE_INFORMATION_CONTROLLER(ByVal DestinationNode As Byte, ByVal txoptions As ZW_ControllerConst.transmit_options_values, Optional ByVal Priority As Boolean = False) As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim d(5) As Byte
        Dim MyFrame As Response_Frame_Object = Nothing
        Dim ZWrr As New ZW_ConstantsEnums.ZW_Response_Frame_Keys

        Try
            d(0) = CByte(d.Length)
            d(1) = &H0
            d(2) = CByte(FUNC.FUNC_ID_ZW_SEND_NODE_INFORMATION)
            ' A destination of 0 is replaced by 255 before use. DestinationNode 0 therefore gives
            ' d(3) = 255 and Node_Affected = 255, while any other value is sent unchanged.
            If DestinationNode = CByte(0) Then DestinationNode = CByte(255)
            d(3) = DestinationNode
            d(4) = CByte(txoptions)

            If SEND_NODE_INFORMATION_FuncID = 255 Then SEND_NODE_INFORMATION_FuncID = 0
            SEND_NODE_INFORMATION_FuncID += CByte(1)
            d(5) = SEND_NODE_INFORMATION_FuncID

            'create the response frame object
            MyFrame = New Response_Frame_Object
            MyFrame.FuncID = FUNC.FUNC_ID_ZW_SEND_NODE_INFORMATION
            MyFrame.SendID = d(5)
            ZWrr.FuncID = MyFrame.FuncID
            ZWrr.SendID = d(5)
            MyFrame.Outgoing = d
            MyFrame.OutgoingLen = d.Length
            MyFrame.Node_Affected = DestinationNode

            Response.Reset(ZWrr)
            ZWaveAPIEnqueue(MyFrame, Priority)

            Return ZWrr
        Catch ex As Exception
            If MyFrame IsNot Nothing Then
                MyFrame.Error_Abort = True
                Return ZWrr
            End If
            Return Nothing
        End Try
    End Function
#End Region


End Class

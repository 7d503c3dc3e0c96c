' Sends a Z-Wave payload to one node under security encapsulation and reports the controller's
' transmit status. ZW_SendDataSecure first waits for any nonce activity already running for that
' node to clear. It then has ZW_SecurityNonceGet fetch the receiver's nonce and builds a 16-byte
' IV from the controller's nonce and the receiver's. Next it encrypts, computes the authentication
' tag, frames the result with ZW_SecurityEncapsulationMessageFrame or the NonceGet variant, sends
' it, and inspects the response. Payloads of 21 bytes or more are split: the first frame carries a
' header that makes the code wait for a fresh receiver nonce, which ZW_SendDataSecure_SecondFrame
' then uses for the rest. The shared Nonces store carries nonce state between these steps.
#Region "Imports"

Imports System.IO.Ports
Imports Zensys.ZWave
Imports Zensys.ZWave.Enums
Imports Zensys.ZWave.Devices
Imports Zensys.ZWave.Manager
Imports Zensys.ZWave.Functions

#End Region

Partial Friend Class ZWaveAPI

#Region "Functions (New)"

    ''' <summary>
    ''' Returns a SEND_DATA_Status: TRANSMIT_COMPLETE_OK only when every frame sent completes
    ''' without abort. Setup problems, nonce problems and exceptions become TRANSMIT_COMPLETE_FAIL,
    ''' and other controller statuses are passed back as reported.
    ''' </summary>
    Friend Function ZW_SendDataSecure(ByVal nodeId As Byte, ByVal data() As Byte, ByVal dataLength As Byte, ByVal META As Boolean) As ZW_ControllerConst.SEND_DATA_Status
        ' Exceptions raised during initialisation are swallowed here. If Nonces is still Nothing
        ' afterwards, the first Nonces call below throws, and the outer Catch turns that into
        ' TRANSMIT_COMPLETE_FAIL.
        Try
            If bSecurityDone = False Then Init_ZWSecurity()
            If Nonces Is Nothing Then Init_ZWSecurity()

            ' Both conditions are checked again after the init attempt, so a failed initialisation
            ' ends the call before any radio traffic.
            If bSecurityDone = False Then Return ZW_ControllerConst.SEND_DATA_Status.RESPONSE_ERROR
            If Nonces Is Nothing Then Return ZW_ControllerConst.SEND_DATA_Status.RESPONSE_ERROR
        Catch ex As Exception
        End Try

        Dim tempOut As Response_Frame_Object = Nothing 'Utilized to hold out-to-ether vars
        Dim tempKeyIN As New Classes_Other_Security.ZWaveSecurityAuthData
        ' Holds the controller's own 8-byte nonce. It fills IV bytes 0-7 and is also passed to the
        ' frame builder, so the receiver gets the sender half of the IV in clear.
        Dim tempIN() As Byte 'Our frame sequence counter + Our NONCE  (SECOND Received byte of data)
        Dim tempEncPayload() As Byte 'Encrypted payload excluding payload header and receivers nonce id
        Dim tempMAC() As Byte
        Dim sendData() As Byte

        Try
            Util.LogDebugSecure("(N" & nodeId.ToString & ")ZW_SendDataSecure: START", Nothing, "")
            ' Another exchange for this node is still using the nonce machinery. The code polls
            ' every 250 ms for up to 15000 ms (about 60 checks) before giving up.
            If Nonces.NodeNonceActivity(nodeId) = True Then
                Dim sw As Stopwatch = New Stopwatch
                sw.Start()

                ' Do...Loop While runs the body at least once, so a busy node always costs at
                ' least one 250 ms wait.
                Do
                    Util.DoWait(250)
                    If Nonces.NodeNonceActivity(nodeId) = False Then Exit Do
                Loop While sw.ElapsedMilliseconds < 15000

                ' This is checked once more after the loop, because the loop can also end on the
                ' timeout with activity still set.
                If Nonces.NodeNonceActivity(nodeId) = True Then
                    Util.LogDebugSecure("(N" & nodeId.ToString & ")SendDataSecure Returning FAILURE for node " & nodeId.ToString, Nothing, "")
                    Return ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL
                End If
            End If

            'STEP 1 - REQUEST RECEIVER NONCE - Used to build the payload
            Dim receiversNonceIx As Byte = 0 '0=NO NONCE
            ' Remains Nothing until RetrieveTheirNonce fills it through its ByRef argument. The
            ' validity test below handles that case.
            Dim receiversNonce() As Byte = Nothing
            Util.LogDebugSecure("(N" & nodeId.ToString & ")Requesting Nonce from node " & nodeId.ToString, Nothing, "")
            ' Data and dataLength are handed on so the pending request record for the node holds
            ' the message that this nonce is for.
            If ZW_SecurityNonceGet(nodeId, data, dataLength) = False Then
                Util.LogDebugSecure("(N" & nodeId.ToString & ")SendDataSecure Nonce Request Returned FALSE for node " & nodeId.ToString, Nothing, "")
                Return ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL
            End If
            ' RetrieveTheirNonce returns the nonce index and writes the nonce bytes into
            ' receiversNonce. An index of 0 means no nonce.
            receiversNonceIx = Nonces.RetrieveTheirNonce(nodeId, receiversNonce)
            ' A nonce is usable only when the index is non-zero, the array exists and it is
            ' exactly 8 bytes. When the array is Nothing, the left side is already True and OrElse
            ' skips the .Length access. One retry follows before failing.
            If Not (receiversNonceIx <> 0 AndAlso receiversNonce IsNot Nothing) OrElse Not (receiversNonce.Length = 8) Then
                Util.LogDebugSecure("(N" & nodeId.ToString & ")SECOND ATTEMPT: Requesting Nonce from node " & nodeId.ToString, Nothing, "")
                If ZW_SecurityNonceGet(nodeId, data, dataLength) = False Then
                    Util.LogDebugSecure("(N" & nodeId.ToString & ")SendDataSecure Nonce Request (2nd Attempt) Returned FALSE for node " & nodeId.ToString, Nothing, "")
                    Return ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL
                End If
                receiversNonceIx = Nonces.RetrieveTheirNonce(nodeId, receiversNonce)
                If Not (receiversNonceIx <> 0 AndAlso receiversNonce IsNot Nothing) OrElse Not (receiversNonce.Length = 8) Then
                    Util.LogDebugSecure("(N" & nodeId.ToString & ")SendDataSecure Nonce Request (2nd Attempt) Returned EMPTY NONCE for node " & nodeId.ToString, Nothing, "")
                    Return ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL
                End If
            End If
            Util.LogDebugSecure("(N" & nodeId.ToString & ")ZW_SendDataSecure: Receiver's Nonce Index=" & receiversNonceIx.ToString, Nothing, "")

            'Obtain first 8 bytes IV required by encryption method (8-15)
            '8-15 = Receiver's IV (Receiver's nonce 1-8)
            ' 0-7 = Sender IV (Our 1-8 byte nonce)
            Try : Array.Copy(receiversNonce, 0, tempKeyIN.IV, 8, 8) : Catch ex As Exception : End Try

            'STEP 2 - Obtaining second element of IV to embed into payload
            '0-7 = Sender IV 
            tempIN = Nonces.CreateOurNonce(nodeId)
            ' Together with the receiver's bytes copied above, this completes a 16-byte IV laid
            ' out as our nonce followed by theirs. The empty Catch blocks let a short nonce leave
            ' zeros in the IV instead of aborting.
            Try : Array.Copy(tempIN, 0, tempKeyIN.IV, 0, 8) : Catch ex As Exception : End Try

            ' Starts as a one-byte placeholder and is replaced only in the two-frame branch. Only
            ' that branch hands it on to the second-frame routine.
            Dim tempByteArrPart2(0) As Byte 'Second frame data containing encrypted data & length & receiver's nonce
            Dim NROMFrame As Boolean = False 'Indicates whether Encrypted Message spans over more than one frame

            '3 - ENCRYPT
            If Not data.Length < &H15 Then
                'Pre-defined data for first frame 
                Dim tempOrgDataArr(&H16 - 1) As Byte
                ' The same sequence counter value tags both halves of a split message. With a
                ' counter of 3, the first header byte is 19 (16+3) and the second is 35 (32+3).
                Dim tempOrgIV As Int32 = GetSequenceCounter()
                tempOrgDataArr(0) = CByte(16 + tempOrgIV)

                'Set the rest of the data array
                Dim ixPrefix As Integer = 1
                Do
                    ' Copies data(0) through data(20) into slots 1-21, so the first plaintext is
                    ' always 22 bytes: one header byte plus 21 payload bytes.
                    tempOrgDataArr(ixPrefix) = data(ixPrefix - 1)
                    ixPrefix += 1
                Loop While ixPrefix <= &H15

                'Encrypted payload
                tempEncPayload = EncryptPayload(tempOrgDataArr, CByte(tempOrgDataArr.Length), tempKeyIN.IV)
                ' From here on, dataLength is the first frame's plaintext length (22), not the
                ' caller's length. It is passed on as the authenticated payload length.
                dataLength = CByte(tempOrgDataArr.Length)

                'Pre-defined data for last frame 
                tempByteArrPart2 = New Byte(data.Length - &H15) {}
                ' The array has data.Length - 20 elements. For 30 bytes of data that is 10: one
                ' header byte plus data(21) to data(29).
                tempByteArrPart2(0) = CByte(32 + tempOrgIV)

                'Remaining data for the last frame
                For ix2Prefix As Integer = &H15 To data.Length - 1
                    ' Maps data index 21 to slot 1, 22 to slot 2, and so on, leaving slot 0 for
                    ' the header byte.
                    tempByteArrPart2(ix2Prefix - &H15 + 1) = data(ix2Prefix)
                Next

                ' Selects the NReq security header, the NonceGet frame builder, the nonce wait
                ' after sending, and the second-frame call.
                NROMFrame = True

                Util.LogDebugSecure("ZW_SendDataSecure: Sending to Node " & nodeId.ToString & " is being sent in TWO frames.", Nothing, "")
            Else
                ' A short payload gets one header byte of 0 ahead of it. For example, 5 data bytes
                ' become a 6-byte plaintext.
                Dim tempOrgData(data.Length) As Byte
                tempOrgData(0) = &H0
                data.CopyTo(tempOrgData, 1)

                'Encrypted payload
                tempEncPayload = EncryptPayload(tempOrgData, CByte(dataLength + 1), tempKeyIN.IV)
                ' Encryption uses the caller's dataLength plus one rather than data.Length. The
                ' authenticated length below must match the plaintext length passed to
                ' EncryptPayload.
                dataLength = CByte(dataLength + 1)
            End If

            '3.1 - INITIALIZE SECURITY PROPERTIES
            If NROMFrame = True Then
                ' The first of two frames uses the NReq header type, and after sending it the code
                ' waits for a new receiver nonce. A single frame uses the plain Message type.
                tempKeyIN.SH = Get_Security_Header(ZWaveAPI.SecurityHeaderType.Message_with_NReq)
            Else
                tempKeyIN.SH = Get_Security_Header(ZWaveAPI.SecurityHeaderType.Message)
            End If
            ' The auth data binds the tag to sender, receiver, header and length. The receiver can
            ' check the tag only if these equal what it sees.
            tempKeyIN.SenderNodeId = CTRL_Node
            tempKeyIN.ReceiverNodeId = nodeId
            tempKeyIN.PayloadLength = dataLength
            Util.LogDebugSecure("(N" & nodeId.ToString & ")ZW_SendDataSecure: Sender=" & CType(CTRL_Node, String) & ", Receiver=" & nodeId.ToString & ", Length=" & dataLength.ToString, Nothing, "")

            '3.2 - OBTAIN AUTHENTICATION TAG
            tempMAC = MakeAuthTag(tempEncPayload, tempKeyIN)
            ' The tag is computed over the encrypted bytes, not the plaintext, with tempKeyIN
            ' supplying IV, header, node ids and length.
            Util.LogDebugSecure("(N" & nodeId.ToString & ")ZW_SendDataSecure: Authentication Tag=" & DisplayAsBytes(tempMAC), Nothing, "")

            '4 - ENCRYPTED PAYLOAD
            If NROMFrame = True Then
                'SENDING IV (32B or 16B)
                sendData = ZW_SecurityEncapsulationMessageNonceGetFrame(tempIN, tempEncPayload, receiversNonceIx, tempMAC)
            Else
                'SENDING IV (16B)
                sendData = ZW_SecurityEncapsulationMessageFrame(tempIN, tempEncPayload, receiversNonceIx, tempMAC)
            End If

            ' Called after the frame is fully built and before it is sent. temporaryExchangeNodeId
            ' is cleared at the same point, here and in the second-frame routine.
            LoadKeys()
            temporaryExchangeNodeId = 0

            Util.LogDebugSecure("(N" & nodeId.ToString & ")SendDataSecure ENCRYPTED PAYLOAD for node " & nodeId.ToString, Nothing, "")
            If NROMFrame = True Then
                ' The wait state is reset before sending. The WaitForTheirNonce call after a
                ' successful send then starts from fresh state for this exchange.
                Nonces.WaitForTheirNonce_Reset(nodeId)
            End If

            Dim SendDataTask As ZW_ConstantsEnums.ZW_Response_Frame_Keys
            ' The META flag only chooses which send function is used. Both use route-ACK options,
            ' and both results are handled the same way.
            If META Then
                SendDataTask = FUNC_ID_ZW_SEND_DATA_META(nodeId, sendData, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, True, True)
            Else
                SendDataTask = FUNC_ID_ZW_SEND_DATA(nodeId, sendData, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, True, True)
            End If
            ' WaitForFinish blocks until the send task finishes or gives up. Response then fetches
            ' the frame object recorded for that task key.
            Dim gotFinish As Boolean = WaitForFinish(SendDataTask, "(N" & nodeId.ToString & ")SendDataSecure-Sending Encrypted Payload", True, False)
            tempOut = Response(SendDataTask)

            'ERROR EXIT SECTION
            If gotFinish = False OrElse tempOut Is Nothing Then
                ' A missing finish or response is treated as a failed transmit, and the send is
                ' aborted before returning.
                Util.LogDebugSecure("(N" & nodeId.ToString & ")SendDataSecure Returning FAILURE(g) for node " & nodeId.ToString, Nothing, "")
                FUNC_ID_ZW_SEND_DATA_ABORT()
                Return ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL
            End If

            ' Success requires all three conditions: complete, not aborted, and status
            ' TRANSMIT_COMPLETE_OK. Anything else falls to the error branch.
            If tempOut.Complete = True And tempOut.Error_Abort = False And tempOut.StatusReturn.SEND_DATA_Status = ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_OK Then

                ' For a single frame the OK status is returned at once. For a split message,
                ' success of the first frame only leads on to the second.
                If NROMFrame = True Then
                    'Get New Nonce
                    If Nonces.WaitForTheirNonce(nodeId) = Classes_Other_Security.NonceWaitState.Got_It Then
                        ' This refreshes the index and nonce with the one the receiver sent in
                        ' answer to the NReq frame. The second frame needs an unused receiver
                        ' nonce.
                        receiversNonceIx = Nonces.RetrieveTheirNonce(nodeId, receiversNonce) 'Get receiver nonce id
                    Else
                        ' An index of 0 makes the second-frame routine look up or request a nonce
                        ' itself instead of using a stale one.
                        receiversNonceIx = 0
                    End If
                Else
                    Return ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_OK
                End If
            Else
                ' An abort or incomplete response is returned with whatever status it carries,
                ' after aborting the pending send.
                If tempOut.Error_Abort = True Then
                    Util.LogDebugSecure("(N" & nodeId.ToString & ")SendDataSecure PAYLOAD Returning ERROR ABORT for node " & nodeId.ToString, Nothing, "")
                    FUNC_ID_ZW_SEND_DATA_ABORT()
                    Return tempOut.StatusReturn.SEND_DATA_Status
                ElseIf tempOut.Complete = False Then
                    Util.LogDebugSecure("(N" & nodeId.ToString & ")SendDataSecure PAYLOAD Returning NOT COMPLETE for node " & nodeId.ToString, Nothing, "")
                    FUNC_ID_ZW_SEND_DATA_ABORT()
                    Return tempOut.StatusReturn.SEND_DATA_Status
                End If
                ' Listed failure statuses are returned unchanged without an abort call. Unset
                ' becomes TRANSMIT_COMPLETE_FAIL. NOROUTE is returned unchanged. Any other status
                ' triggers an abort before being returned.
                Select Case tempOut.StatusReturn.SEND_DATA_Status
                    Case ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_NO_ACK,
                         ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL,
                         ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_ROUTING_NOT_IDLE,
                         ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_HOP_0_FAIL,
                         ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_HOP_1_FAIL,
                         ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_HOP_2_FAIL,
                         ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_HOP_3_FAIL,
                         ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_HOP_4_FAIL,
                         ZW_ControllerConst.SEND_DATA_Status.RESPONSE_ERROR
                        Util.LogDebugSecure("(N" & nodeId.ToString & ")SendDataSecure PAYLOAD Returning " & tempOut.StatusReturn.SEND_DATA_Status.ToString & " for node " & nodeId.ToString, Nothing, "")
                        Return tempOut.StatusReturn.SEND_DATA_Status

                    Case ZW_ControllerConst.SEND_DATA_Status.Unset
                        Return ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL
                    Case ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_NOROUTE
                        Util.LogDebugSecure("(N" & nodeId.ToString & ")SendDataSecure PAYLOAD Returning " & tempOut.StatusReturn.SEND_DATA_Status.ToString & " for node " & nodeId.ToString, Nothing, "")
                        Return tempOut.StatusReturn.SEND_DATA_Status

                    Case Else
                        Util.LogDebugSecure("(N" & nodeId.ToString & ")SendDataSecure PAYLOAD Returning " & tempOut.StatusReturn.SEND_DATA_Status.ToString & " for node " & nodeId.ToString, Nothing, "")
                        FUNC_ID_ZW_SEND_DATA_ABORT()
                        Return tempOut.StatusReturn.SEND_DATA_Status
                End Select
            End If

            ' tempOut is passed ByRef as Item, so after this call it holds the second frame's
            ' response, and the status returned below is that frame's, not the first's. Unset
            ' becomes failure here, and TRANSMIT_COMPLETE_FAIL and RESPONSE_ERROR are returned as
            ' they are; other non-OK results fall through to that return.
            If NROMFrame = True Then
                ' Starts as Unset so that an unset result after the call is treated as failure at
                ' the check below.
                Dim result As ZW_ControllerConst.SEND_DATA_Status = ZW_ControllerConst.SEND_DATA_Status.Unset
                ZW_SendDataSecure_SecondFrame(nodeId, receiversNonceIx, receiversNonce, data, dataLength, tempOut,
                                              tempIN, tempEncPayload, tempByteArrPart2, tempMAC, sendData, META, result)
                If result = ZW_ControllerConst.SEND_DATA_Status.Unset Then
                    Util.LogDebugSecure("(N" & nodeId.ToString & ")SendDataSecure Returning FAILURE(h) for node " & nodeId.ToString, Nothing, "")
                    Return ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL
                ElseIf result = ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL OrElse result = ZW_ControllerConst.SEND_DATA_Status.RESPONSE_ERROR Then
                    Util.LogDebugSecure("(N" & nodeId.ToString & ")SendDataSecure Returning FAILURE(i) for node " & nodeId.ToString, Nothing, "")
                    Return result
                End If
            End If
            ' After a successful second frame, tempOut holds that frame's response, so this
            ' returns the second frame's status.
            If tempOut IsNot Nothing Then
                Util.LogDebugSecure("(N" & nodeId.ToString & ")SendDataSecure Returning " & tempOut.StatusReturn.SEND_DATA_Status.ToString & " for node " & nodeId.ToString, Nothing, "")
                Return tempOut.StatusReturn.SEND_DATA_Status
            End If
            Util.LogDebugSecure("(N" & nodeId.ToString & ")SendDataSecure Returning FAILURE(j) for node " & nodeId.ToString, Nothing, "")
            Return ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL

        Catch ex As Exception
            ' Util.Erl supplies a location value for the log. Any exception in the sending path is
            ' reported as TRANSMIT_COMPLETE_FAIL.
            Util.LogError("Exception while sending secure Z-Wave message (" & Util.Erl().ToString & "): " & ex.Message, Nothing, "")
            Util.LogDebugSecure("(N" & nodeId.ToString & ")ZW_SendDataSecure: EXCEPTION: (" & Util.Erl().ToString & "): " & ex.Message, Nothing, "")
            Return ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL
        End Try

    End Function

    ''' <summary>
    ''' Every argument except META is ByRef, so the nonce index and nonce, our nonce, the encrypted
    ''' payload, the MAC, the frame bytes, dataLength and Item all hold this frame's values on
    ''' return. Failures are reported through Result, not by return value.
    ''' </summary>
    Private Sub ZW_SendDataSecure_SecondFrame(ByRef nodeId As Byte, ByRef receiversNonceIndex As Byte, ByRef receiversNonce() As Byte, ByRef Data() As Byte,
                                              ByRef dataLength As Int32, ByRef Item As Response_Frame_Object, ByRef tempIN() As Byte,
                                              ByRef tempEncPayload() As Byte, ByRef tempByteArrPart2() As Byte, ByRef tempMAC() As Byte, ByRef senddata() As Byte,
                                              ByVal META As Boolean, ByRef Result As ZW_ControllerConst.SEND_DATA_Status)
        Try

            ' The second frame gets its own auth data and IV, since it is encrypted under a fresh
            ' pair of nonces rather than the first frame's.
            Dim tempKeyOUT As New Classes_Other_Security.ZWaveSecurityAuthData
            Dim gotFinish As Boolean

            ' The nonce store is tried first, because the receiver's answer to the NReq frame may
            ' already be stored. A new request is sent only if that gives no usable nonce.
            If Not (receiversNonceIndex <> 0 AndAlso receiversNonce IsNot Nothing) OrElse Not (receiversNonce.Length = 8) Then
                receiversNonceIndex = Nonces.RetrieveTheirNonce(nodeId, receiversNonce)
            End If
            ' This uses the same validity rule as the first frame: non-zero index, array present,
            ' exactly 8 bytes. Two requests are allowed before TRANSMIT_COMPLETE_FAIL.
            If Not (receiversNonceIndex <> 0 AndAlso receiversNonce IsNot Nothing) OrElse Not (receiversNonce.Length = 8) Then
                Util.LogDebugSecure("(N" & nodeId.ToString & ")Requesting Nonce from node " & nodeId.ToString, Nothing, "")
                If ZW_SecurityNonceGet(nodeId, Data, dataLength) = False Then
                    Util.LogDebugSecure("(N" & nodeId.ToString & ")SendDataSecure Nonce Request Returned FALSE for node " & nodeId.ToString, Nothing, "")
                    Result = ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL
                    Exit Sub
                End If
                receiversNonceIndex = Nonces.RetrieveTheirNonce(nodeId, receiversNonce)
                If Not (receiversNonceIndex <> 0 AndAlso receiversNonce IsNot Nothing) OrElse Not (receiversNonce.Length = 8) Then
                    Util.LogDebugSecure("(N" & nodeId.ToString & ")SECOND ATTEMPT: Requesting Nonce from node " & nodeId.ToString, Nothing, "")
                    If ZW_SecurityNonceGet(nodeId, Data, dataLength) = False Then
                        Util.LogDebugSecure("(N" & nodeId.ToString & ")SendDataSecure Nonce Request (2nd Attempt) Returned FALSE for node " & nodeId.ToString, Nothing, "")
                        Result = ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL
                        Exit Sub
                    End If
                    receiversNonceIndex = Nonces.RetrieveTheirNonce(nodeId, receiversNonce)
                    If Not (receiversNonceIndex <> 0 AndAlso receiversNonce IsNot Nothing) OrElse Not (receiversNonce.Length = 8) Then
                        Util.LogDebugSecure("(N" & nodeId.ToString & ")SendDataSecure Nonce Request (2nd Attempt) Returned EMPTY NONCE for node " & nodeId.ToString, Nothing, "")
                        Result = ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL
                        Exit Sub
                    End If
                End If
            End If
            Util.LogDebugSecure("(N" & nodeId.ToString & ")ZW_SendDataSecure (Second Frame): Receiver's Nonce Index=" & receiversNonceIndex.ToString, Nothing, "")

            'Obtain first 8 bytes IV required by encryption method (8-15)
            '8-15 = Receiver's IV (Receiver's nonce 1-8)
            ' 0-7 = Sender IV (Our 1-8 byte nonce)
            Try : Array.Copy(receiversNonce, 0, tempKeyOUT.IV, 8, 8) : Catch ex As Exception : End Try

            'STEP 2 - Obtaining second element of IV to embed into payload
            '0-7 = Sender IV 
            tempIN = Nonces.CreateOurNonce(nodeId)
            ' A new nonce is created for this frame, so the IV is never the first frame's IV.
            ' Through ByRef, the caller's tempIN now holds this nonce too.
            Try : Array.Copy(tempIN, 0, tempKeyOUT.IV, 0, 8) : Catch ex As Exception : End Try

            'ENCRYPT Remaining Payload
            tempEncPayload = EncryptPayload(tempByteArrPart2, CByte(tempByteArrPart2.Length), tempKeyOUT.IV)
            ' The encrypted input is the whole second array, header byte included. For 30 bytes of
            ' original data, that is 10 bytes.
            dataLength = CByte(tempByteArrPart2.Length)

            'Initialize security properties - second frame
            tempKeyOUT.SH = Get_Security_Header(ZWaveAPI.SecurityHeaderType.Message)
            ' The header type is plain Message. After this frame the code does not wait for
            ' another receiver nonce.
            tempKeyOUT.SenderNodeId = CTRL_Node
            tempKeyOUT.ReceiverNodeId = nodeId
            tempKeyOUT.PayloadLength = CByte(dataLength)
            Util.LogDebugSecure("(N" & nodeId.ToString & ")ZW_SendDataSecure (SECOND FRAME): Sender=" & CType(CTRL_Node, String) & ", Receiver=" & nodeId.ToString & ", Length=" & dataLength.ToString, Nothing, "")

            'Obtain Authentication Tag
            tempMAC = MakeAuthTag(tempEncPayload, tempKeyOUT)
            ' The tag for the second frame covers only its own encrypted bytes and its own auth
            ' data.
            Util.LogDebugSecure("ZW_SendDataSecure (SECOND FRAME): Authentication Tag=" & DisplayAsBytes(tempMAC), Nothing, "")

            ' - SENDING IV (16B only) - STEP FR-2
            senddata = ZW_SecurityEncapsulationMessageFrame(tempIN, tempEncPayload, receiversNonceIndex, tempMAC)

            'END COMMUNICATION
            temporaryExchangeNodeId = 0

            If Globals.gDebugLog Then
                Util.LogDebugSecure("(N" & nodeId.ToString & ")ZW_SendDataSecure (SECOND FRAME): NONCE REQUESTED AND RECEIVED - SENDING ENCRYPTED PAYLOAD to Node " & nodeId.ToString, Nothing, "")
            End If

            ' The send and response collection mirror the first frame. Only a missing response is
            ' treated as immediate failure here.
            Util.LogDebugSecure("(N" & nodeId.ToString & ")SendDataSecure (2nd Frame, PAYLOAD) for node " & nodeId.ToString, Nothing, "")
            Dim SendDataTask As ZW_ConstantsEnums.ZW_Response_Frame_Keys
            If META Then
                SendDataTask = FUNC_ID_ZW_SEND_DATA_META(nodeId, senddata, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, True, True)
            Else
                SendDataTask = FUNC_ID_ZW_SEND_DATA(nodeId, senddata, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, True, True)
            End If
            gotFinish = WaitForFinish(SendDataTask, "(N" & nodeId.ToString & ")SendDataSecure-SECOND FRAME Sending Encrypted Payload", True, False)
            ' Item is ByRef, so this response replaces the first frame's response in the caller's
            ' tempOut.
            Item = Response(SendDataTask)
            If Item Is Nothing Then
                Util.LogDebugSecure("(N" & nodeId.ToString & ")SendDataSecure (SECOND FRAME) Returning FAILURE for node " & nodeId.ToString, Nothing, "")
                FUNC_ID_ZW_SEND_DATA_ABORT()
                Result = ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL
            Else
                ' A clean, complete response with TRANSMIT_COMPLETE_OK is the only path that sets
                ' Result to OK.
                If Item.Complete = True And Item.Error_Abort = False And Item.StatusReturn.SEND_DATA_Status = ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_OK Then
                    Result = ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_OK
                Else
                    ' Unlike the first frame, an abort is mapped to TRANSMIT_COMPLETE_FAIL and an
                    ' incomplete response to RESPONSE_ERROR. Both values make the caller return
                    ' immediately.
                    If Item.Error_Abort = True Then
                        Util.LogDebugSecure("(N" & nodeId.ToString & ")SendDataSecure (2nd Frame, PAYLOAD) Returning ERROR ABORT for node " & nodeId.ToString, Nothing, "")
                        FUNC_ID_ZW_SEND_DATA_ABORT()
                        Result = ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL
                        Exit Sub
                    ElseIf Item.Complete = False Then
                        Util.LogDebugSecure("(N" & nodeId.ToString & ")SendDataSecure (2nd Frame, PAYLOAD) Returning NOT COMPLETE for node " & nodeId.ToString, Nothing, "")
                        FUNC_ID_ZW_SEND_DATA_ABORT()
                        Result = ZW_ControllerConst.SEND_DATA_Status.RESPONSE_ERROR
                        Exit Sub
                    End If
                    ' Statuses are sorted as for the first frame: listed failures pass through,
                    ' Unset becomes failure, NOROUTE passes through, and other statuses are
                    ' aborted and then passed through.
                    Select Case Item.StatusReturn.SEND_DATA_Status
                        Case ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_NO_ACK,
                             ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL,
                             ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_ROUTING_NOT_IDLE,
                             ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_HOP_0_FAIL,
                             ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_HOP_1_FAIL,
                             ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_HOP_2_FAIL,
                             ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_HOP_3_FAIL,
                             ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_HOP_4_FAIL,
                             ZW_ControllerConst.SEND_DATA_Status.RESPONSE_ERROR

                            Util.LogDebugSecure("(N" & nodeId.ToString & ")SendDataSecure (2nd Frame, PAYLOAD) Returning " & Item.StatusReturn.SEND_DATA_Status.ToString & " for node " & nodeId.ToString, Nothing, "")
                            Result = Item.StatusReturn.SEND_DATA_Status
                            Exit Sub

                        Case ZW_ControllerConst.SEND_DATA_Status.Unset
                            Result = ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL
                            Exit Sub

                        Case ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_NOROUTE
                            Util.LogDebugSecure("(N" & nodeId.ToString & ")SendDataSecure (2nd Frame, PAYLOAD) Returning " & Item.StatusReturn.SEND_DATA_Status.ToString & " for node " & nodeId.ToString, Nothing, "")
                            Result = Item.StatusReturn.SEND_DATA_Status
                            Exit Sub

                        Case Else
                            Util.LogDebugSecure("(N" & nodeId.ToString & ")SendDataSecure (2nd Frame, PAYLOAD) Returning " & Item.StatusReturn.SEND_DATA_Status.ToString & " for node " & nodeId.ToString, Nothing, "")
                            FUNC_ID_ZW_SEND_DATA_ABORT()
                            Result = Item.StatusReturn.SEND_DATA_Status
                            Exit Sub

                    End Select
                End If
            End If

        Catch ex As Exception
            ' Any exception while building or sending the second frame is reported as
            ' TRANSMIT_COMPLETE_FAIL through Result.
            Util.LogDebugSecure("(N" & nodeId.ToString & ")ZW_SendDataSecure (SecondFrame) Exception: " & ex.Message, Nothing, "")
            Result = ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL
        End Try

    End Sub

    ''' <summary>
    ''' Returns True only when the nonce-get frame is sent with TRANSMIT_COMPLETE_OK and the nonce
    ''' wait reports Got_It. The nonce itself is read afterwards by the caller through
    ''' RetrieveTheirNonce.
    ''' </summary>
    Private Function ZW_SecurityNonceGet(NodeID As Byte, Data() As Byte, dataLength As Byte) As Boolean
        Try
            ' Records, in the node's pending request entry, the message this nonce is being
            ' fetched for, along with its length and target node.
            Nonces.RequestTheirNonce(NodeID).nrqData = Data
            ' CInt widens before adding. A dataLength of 255 gives 256 instead of overflowing Byte
            ' arithmetic.
            Nonces.RequestTheirNonce(NodeID).nrqLen = CInt(dataLength) + 1
            Nonces.RequestTheirNonce(NodeID).nrqNodeId = NodeID
            Nonces.RequestTheirNonce(NodeID).nrqLifeLeft = 15

            ' This nonce-get frame goes out through MASTER_Send_Data_Security, not through the
            ' encapsulation path used for the payload.
            Dim cmd1 As Byte() = Zensys.ZWave.FrameGenerator.Zw_SecurityNonceGetFrame()
            If Globals.gDebugLog Then
                Util.LogDebugSecure("(N" & NodeID.ToString & ")SendDataSecure Nonce Request for node " & NodeID.ToString, Nothing, "")
            End If

            ' The wait state is reset before the request is sent, so a reply arriving right after
            ' the send is not missed by the wait below.
            Nonces.WaitForTheirNonce_Reset(NodeID)
            If MASTER_Send_Data_Security(NodeID, cmd1, False) = ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_OK Then
                If Nonces.WaitForTheirNonce(NodeID) = Classes_Other_Security.NonceWaitState.Got_It Then
                    Return True
                End If
                Return False
            End If
            Return False
        Catch ex As Exception
            If Globals.gDebugLog Then
                Util.LogDebugSecure("Exception in ZW_SecurityNonceGet for node " & NodeID.ToString & " := " & ex.Message, Nothing, "")
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the encapsulated message as: the two command bytes, the sender nonce in IV, the
    ''' encrypted payload, one receiver nonce id byte, then the MAC. With an 8-byte IV, a 6-byte
    ''' payload and an 8-byte MAC, the frame is 2+8+6+1+8 = 25 bytes, and the nonce id sits at index
    ''' 16.
    ''' </summary>
    Private Function ZW_SecurityEncapsulationMessageFrame(IV() As Byte, encryptedPayload() As Byte, receiversNonceId As Byte, MAC() As Byte) As Byte()
        Dim ix As Integer = 0
        Dim sendData() As Byte
        ' The array size must equal the total number of bytes written below; ix advances by one
        ' for each byte placed.
        If encryptedPayload IsNot Nothing Then
            ' NOTE: We only expect command and payload here (no length, no nonce id, source and dest node id)
            sendData = New Byte(2 + IV.Length + encryptedPayload.Length + 1 + MAC.Length - 1) {}
        Else
            sendData = New Byte(IV.Length + 1 + MAC.Length - 1) {}
        End If
        sendData(ix) = CByte(&H98) 'COMMAND_CLASS_SECURITY
        ix += 1
        sendData(ix) = &H81 'SECURITY_MESSAGE_ENCAP
        ix += 1
        ' The sender's nonce goes out in clear, so the receiver can rebuild IV bytes 0-7.
        For i As Integer = 0 To IV.Length - 1
            sendData(ix) = IV(i)
            ix += 1
        Next
        ' The encrypted bytes follow directly after the IV, with no length byte, as the NOTE above
        ' states.
        For i As Integer = 0 To encryptedPayload.Length - 1
            sendData(ix) = encryptedPayload(i)
            ix += 1
        Next
        ' This tells the receiver which of its own nonces was used for IV bytes 8-15.
        sendData(ix) = receiversNonceId
        ix += 1
        ' The MAC closes the frame, copied byte for byte from MakeAuthTag's output.
        For i As Integer = 0 To MAC.Length - 1
            sendData(ix) = MAC(i)
            ix += 1
        Next
        Return sendData
    End Function

#End Region

End Class

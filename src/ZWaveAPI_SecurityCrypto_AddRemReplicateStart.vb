' Provides the Z-Wave security helpers of ZWaveAPI and a helper class that runs controller add,
' remove and replicate operations on worker threads. LoadKeys or LoadTemporaryKeys expands
' networkKey or temporaryExchangeKey into the shared authKey and encKey fields. EncryptPayload,
' DecryptPayload, MakeAuthTag and VerifyAuthTag then use those fields, so a key load must come
' before them. Random bytes come from an AES-based generator: PRNGUpdate reseeds its innerState
' and each PRNGOutput call advances it. NetworkKeyExchangeKeySet draws from that generator to
' build a temporary key. clsAddRemReplicate stores the operation and mode in its fields, then
' starts a thread on MainProc, which works from those fields.
Imports Scheduler
Imports HomeSeerAPI
Imports System.IO.Ports
Imports System.Threading

Partial Friend Class ZWaveAPI
#Region "Security"

    ''' <summary>
    ''' Lays out two fixed header bytes, the IV, the encrypted payload, the receiver's nonce id and
    ''' the MAC, in that order, writing with a running index dBuf.
    ''' </summary>
    Private Function ZW_SecurityEncapsulationMessageNonceGetFrame(ByVal IV As Byte(), ByVal encryptedPayload As Byte(), ByVal receiversNonceId As Byte, ByVal MAC As Byte()) As Byte()

        Dim dBuf As Integer = 0
        Dim NextNonceFrame As Byte()

        ' The upper bound works out to IV + payload + MAC + 2, so the array length is 2 header
        ' bytes + IV + payload + 1 nonce-id byte + MAC. For example, an 8-byte IV, a 10-byte
        ' payload and an 8-byte MAC give 29 bytes.
        If encryptedPayload IsNot Nothing Then
            ReDim NextNonceFrame(1 + 1 + IV.Length + encryptedPayload.Length + 1 + (MAC.Length - 1) + 1 - 1)
        Else
            ReDim NextNonceFrame(IV.Length + 1 + (MAC.Length - 1) + 1 - 1)
        End If

        NextNonceFrame(dBuf) = Convert.ToByte(CByte(&H98))
        dBuf += 1
        NextNonceFrame(dBuf) = &HC1
        dBuf += 1
        For x As Integer = 0 To IV.Length - 1
            NextNonceFrame(dBuf) = IV(x)
            dBuf += 1
        Next
        For x As Integer = 0 To encryptedPayload.Length - 1
            NextNonceFrame(dBuf) = encryptedPayload(x)
            dBuf += 1
        Next
        NextNonceFrame(dBuf) = receiversNonceId
        dBuf += 1
        For x As Integer = 0 To MAC.Length - 1
            NextNonceFrame(dBuf) = MAC(x)
            dBuf += 1
        Next

        Return NextNonceFrame

    End Function

    ''' <summary>
    ''' When length is below source.Length, the first length bytes are copied into a new array, and
    ''' that copy is what gets encrypted and returned. Otherwise the caller's own array is passed to
    ''' AES_OFB and returned.
    ''' </summary>
    Friend Function EncryptPayload(ByVal source As Byte(), ByVal length As Byte, ByVal IV As Byte()) As Byte()
        If length < source.Length Then
            Dim temp(0 To length - 1) As Byte
            For x As Integer = 0 To length - 1
                temp(x) = source(x)
            Next
            source = temp
        End If
        AESEngine.AES_OFB(encKey, IV, source, False)
        Return source
    End Function

    Friend Function DecryptPayload(ByVal cipherText As Byte(), ByVal nodeId As Byte, ByVal IV As Byte()) As Byte()
        ' OFB encryption and decryption are the same keystream XOR, so this makes the same AES_OFB
        ' call under encKey as EncryptPayload does.
        AESEngine.AES_OFB(encKey, IV, cipherText, False)
        Return cipherText
    End Function

    ''' <summary>
    ''' Runs AES CBC-MAC under authKey over the serialized auth data and the payload, then keeps
    ''' only the first 8 of the 16 MAC bytes as the tag.
    ''' </summary>
    Friend Function MakeAuthTag(ByVal payload As Byte(), ByRef LocalAuth As Classes_Other_Security.ZWaveSecurityAuthData) As Byte()
        Dim mac(0 To 15) As Byte
        AESEngine.AES_CBCMAC(authKey, LocalAuth.ToByteArray, payload, mac)
        Dim newMac(0 To 7) As Byte
        For x As Integer = 0 To 7
            newMac(x) = mac(x)
        Next
        Return newMac
    End Function

    ''' <summary>
    ''' Rejects missing auth data, an IV shorter than 16 bytes, or a frame under 19 bytes before any
    ''' indexing takes place.
    ''' </summary>
    Friend Function VerifyAuthTag(ByVal payload As Byte(), ByRef LocalAuth As Classes_Other_Security.ZWaveSecurityAuthData) As Boolean
        If LocalAuth Is Nothing Then Return False
        If LocalAuth.IV Is Nothing Then Return False
        If LocalAuth.IV.Length < 16 Then Return False
        If payload Is Nothing OrElse payload.Length < 19 Then Return False
        ' The frame layout assumed here is 10 leading bytes, then the encrypted payload, then one
        ' skipped byte, then an 8-byte MAC. So the payload is Length - 19 bytes long: a 30-byte
        ' frame gives 11 payload bytes at indexes 10 to 20, index 21 skipped, and the MAC at 22 to
        ' 29. A 19-byte frame gives an empty payload.
        Dim encryptedPayload(0 To payload.Length - 20) As Byte
        For x As Integer = 10 To encryptedPayload.Length + 9
            encryptedPayload(x - 10) = payload(x)
        Next
        Dim mac(0 To 7) As Byte
        ' Starts one byte past the payload, so the single byte between the payload and the MAC is
        ' left out of the comparison.
        For x As Integer = 10 + encryptedPayload.Length + 1 To payload.Length - 1
            mac(x - (10 + encryptedPayload.Length + 1)) = payload(x)
        Next
        Dim imac(0 To 15) As Byte
        ' Recomputes the tag the way MakeAuthTag does, as the first 8 bytes of a CBC-MAC under the
        ' current authKey, so the matching keys must already be loaded.
        AESEngine.AES_CBCMAC(authKey, LocalAuth.ToByteArray, encryptedPayload, imac)
        Dim calcMac(0 To 7) As Byte
        For x As Integer = 0 To 7
            calcMac(x) = imac(x)
        Next
        Return Util.IIf(ByteArrayEquals(calcMac, mac), True, False)
    End Function

    ''' <summary>
    ''' Derives both working keys by AES-ECB encrypting two different 16-byte constant blocks under
    ''' networkKey. This overwrites whatever temporary keys LoadTemporaryKeys left in authKey and
    ''' encKey.
    ''' </summary>
    Private Sub LoadKeys()
        Dim tempBuf As Byte() = Classes_Other_Security.ZWaveAES.RepeatByte16(&H55)
        AESEngine.AES_ECB(networkKey, tempBuf, authKey)
        tempBuf = Classes_Other_Security.ZWaveAES.RepeatByte16(&HAA)
        AESEngine.AES_ECB(networkKey, tempBuf, encKey)
    End Sub

    Private Sub LoadTemporaryKeys(ByVal verify As Boolean, ByVal tempNodeId As Byte)
        ' Three cases. With verify set and a matching node, the temporary keys are reloaded. With
        ' verify clear, the node is recorded and the timer restarted before the keys are loaded.
        ' With verify set and a different node, authKey and encKey stay untouched.
        If verify AndAlso tempNodeId = temporaryExchangeNodeId Then
            Dim tempBuf As Byte() = Classes_Other_Security.ZWaveAES.RepeatByte16(&H55)
            AESEngine.AES_ECB(temporaryExchangeKey, tempBuf, authKey)
            tempBuf = Classes_Other_Security.ZWaveAES.RepeatByte16(&HAA)
            AESEngine.AES_ECB(temporaryExchangeKey, tempBuf, encKey)
        Else
            If Not verify Then
                ' Disabling and then re-enabling restarts the countdown from a full 3000 interval
                ' on each new exchange instead of letting an earlier countdown run on.
                temporaryExchangeKey_Timer.Enabled = False
                temporaryExchangeKey_Timer.Interval = 3000
                temporaryExchangeKey_Timer.Enabled = True
                temporaryExchangeKey_Timer.Start()
                temporaryExchangeNodeId = tempNodeId
                Dim tempBuf As Byte() = Classes_Other_Security.ZWaveAES.RepeatByte16(&H55)
                AESEngine.AES_ECB(temporaryExchangeKey, tempBuf, authKey)
                tempBuf = Classes_Other_Security.ZWaveAES.RepeatByte16(&HAA)
                AESEngine.AES_ECB(temporaryExchangeKey, tempBuf, encKey)
            Else
            End If

        End If
    End Sub

    Friend Function NetworkKeySet(ByVal nodeId As Byte) As ZW_ControllerConst.SEND_DATA_Status
        Try
            ' The two-byte array fails the 20-byte length test, so temporaryExchangeKey is filled
            ' from a freshly allocated tempV7Key rather than from converted octal digits.
            NetworkKeyExchangeKeySet(False, New Byte(0 To 1) {0, 0})
            Dim networkKeyFrame As Byte() = Zensys.ZWave.FrameGenerator.Zw_NetworkKeySetFrame(networkKey)
            ' The temporary keys must be loaded before ZW_SendDataSecure so that the frame
            ' carrying networkKey is protected with the exchange keys and not with networkKey
            ' itself. This call also records nodeId and starts the exchange timer.
            LoadTemporaryKeys(False, nodeId)
            Return ZW_SendDataSecure(nodeId, networkKeyFrame, Convert.ToByte(networkKeyFrame.Length), False)
        Catch ex As Exception
            ' Any exception while building or sending the frame is logged twice, once as an error
            ' and once as debug, and the method falls through to return TRANSMIT_COMPLETE_FAIL.
            Util.LogError("Exception setting the network key while adding a secure node (" & Util.Erl.ToString & "):" & ex.Message, Nothing, "")
            Util.LogDebug("Exception setting the network key while adding a secure node (" & Util.Erl.ToString & "):" & ex.Message, Nothing, "")
        End Try
        Return ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL
    End Function

    Friend Function NetworkKeySecuritySchemeInherit(nodeid As Byte) As ZW_ControllerConst.SEND_DATA_Status
        Dim networkkeyinherit As Byte() = Zensys.ZWave.FrameGenerator.Zw_SecuritySchemeInheritFrame(0)
        Return ZW_SendDataSecure(nodeid, networkkeyinherit, Convert.ToByte(networkkeyinherit.Length), False)
    End Function

    ''' <summary>
    ''' Builds the 16-byte temporaryExchangeKey from 20 values in the range 0 to 7. They are either
    ''' drawn at random when generate is set, or taken from tempOctalKey. Each pair is packed into
    ''' one byte, giving 10 key bytes followed by 6 zero bytes.
    ''' </summary>
    Friend Sub NetworkKeyExchangeKeySet(ByVal generate As Boolean, ByVal tempOctalKey As Byte())
        If generate Then
            Dim b As Integer = 0
            Dim PRNGTemp As Byte() = New Byte(0 To 7) {}
            PRNGOutput(PRNGTemp)

            'Take a random Octal to fill the 20 Octal bytes
            Dim x As Integer = 0
            ' Rejection sampling: only generator bytes below 8 are kept, and a fresh 8-byte block
            ' is drawn whenever all 8 have been examined. With 8 of 256 values accepted, filling
            ' 20 digits takes about 640 bytes, or about 80 PRNGOutput calls, on average.
            Do While x < 20
                If b = 8 Then
                    PRNGOutput(PRNGTemp)
                    b = 0
                End If
                If PRNGTemp(b) < 8 Then
                    temporaryOctalExchangeKey(x) = PRNGTemp(b)
                    x += 1
                End If
                b += 1
            Loop

            'Convert Temporary Key from Octal to Hex
            'Turn 20 Bytes (Octal) into 10 Bytes (Hex)
            Dim y As Integer = 0
            Dim tempbyte As Byte
            For i As Integer = 0 To 15
                If i < 10 Then
                    ' The high digit goes into the upper nibble and the next digit into the lower
                    ' one, so digits 3 and 5 give &H35. Values up to 7 shifted left by 4 still fit
                    ' in a byte.
                    tempbyte = temporaryOctalExchangeKey(y) << 4
                    y += 1
                    tempbyte = tempbyte Or temporaryOctalExchangeKey(y)
                    temporaryExchangeKey(i) = tempbyte
                    y += 1
                Else
                    temporaryExchangeKey(i) = 0
                End If
            Next
        Else
            Dim tempbyte As Byte
            Dim tempV7Key(0 To 15) As Byte
            'turn 20 Bytes (Octal) into 10 Bytes (Hex)
            If tempOctalKey.Length = 20 Then
                Dim y As Integer = 0
                For a As Integer = 0 To 15
                    If a < 10 Then
                        ' tempOctalKey values are not range-checked here. A value above 15 loses
                        ' its high bits in the Byte shift, and a value above 7 ORed into the low
                        ' nibble can overwrite bits of the high digit.
                        tempbyte = tempOctalKey(y) << 4
                        y += 1
                        tempbyte = tempbyte Or tempOctalKey(y)
                        tempV7Key(a) = tempbyte
                        y += 1
                    Else
                        tempV7Key(a) = 0
                    End If
                Next
            End If
            For i As Integer = 0 To 15
                If i < tempV7Key.Length Then
                    temporaryExchangeKey(i) = tempV7Key(i)
                Else
                    temporaryExchangeKey(i) = CType(0, Byte)
                End If
            Next
        End If
    End Sub

    Friend Shared Function DisplayAsBytes(ByVal bytes As Byte()) As String
        Return Debug_Frame(bytes)
    End Function

    ''' <summary>
    ''' Formats a 16-byte IV as its sender half and its receiver half for logging. An array of any
    ''' other length is dumped whole.
    ''' </summary>
    Friend Shared Function DisplayIV(ByVal bytes As Byte()) As String
        'IV is 8 bytes Sender, 8 bytes Receiver
        If bytes.Length <> 16 Then Return Debug_Frame(bytes)
        Dim SenderNonce(0 To 7) As Byte
        Dim ReceiverNonce(0 To 7) As Byte
        Try
            Array.Copy(bytes, 0, SenderNonce, 0, 8)
        Catch ex As Exception

        End Try
        Try
            Array.Copy(bytes, 8, ReceiverNonce, 0, 8)
        Catch ex As Exception

        End Try
        Return "SN=" & Debug_Frame(SenderNonce) & ", RN=" & Debug_Frame(ReceiverNonce)
    End Function

    ''' <summary>
    ''' Compares element by element after the Nothing and length checks. Two Nothing arrays count as
    ''' equal, while Nothing against an array, or arrays of different lengths, count as unequal.
    ''' </summary>
    Friend Function ByteArrayEquals(ByVal array1 As Byte(), ByVal array2 As Byte()) As Boolean
        If array1 Is Nothing AndAlso array2 Is Nothing Then Return True
        If array1 Is Nothing Then Return False
        If array2 Is Nothing Then Return False
        If array1.Length <> array2.Length Then Return False
        For pos As Integer = 0 To array1.Length - 1
            If array1(pos) <> array2(pos) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Reseeds the generator. The first 16 bytes of RandomBuffer become key K1 and the bytes from
    ''' index 16 on become K2.
    ''' </summary>
    Private Sub PRNGUpdate()
        Dim ProperRandom As Byte() = RandomBuffer
        For x As Integer = 0 To ProperRandom.Length - 1
            If x < 16 Then
                K1(x) = ProperRandom(x)
            Else
                K2(x - 16) = ProperRandom(x)
            End If
        Next

        H0 = New Byte(0 To 15) {&HA5, &HA5, &HA5, &HA5, &HA5, &HA5, &HA5, &HA5, &HA5, &HA5, &HA5, &HA5, &HA5, &HA5, &HA5, &HA5}
        ' Each stage encrypts the previous block and XORs the result back with that block's input:
        ' H1 = AES(K1, H0) xor H0, then H2 = AES(K2, H1) xor H1.
        AESEngine.AES_ECB(K1, H0, H1)

        'XOR H1 against H0
        For x As Integer = 0 To H1.Length - 1
            H1(x) = H1(x) Xor H0(x)
        Next

        AESEngine.AES_ECB(K2, H1, H2)

        'XOR H2 against H1
        For x As Integer = 0 To H2.Length - 1
            H2(x) = H2(x) Xor H1(x)
        Next

        Dim tempbuf As Byte()
        ReDim tempbuf(0 To 15)
        ' The old innerState XORed with H2 becomes an AES key, and encrypting a constant block
        ' under that key gives the new innerState. As a result, the new state depends on both the
        ' fresh random bytes and the previous state.
        For x As Integer = 0 To innerState.Length - 1
            tempbuf(x) = Convert.ToByte(innerState(x) Xor H2(x))
        Next

        Dim B As Byte() = New Byte(0 To 15) {&H36, &H36, &H36, &H36, &H36, &H36, &H36, &H36, &H36, &H36, &H36, &H36, &H36, &H36, &H36, &H36}
        innerState = New Byte(0 To 15) {}
        AESEngine.AES_ECB(tempbuf, B, innerState)

    End Sub

    ''' <summary>
    ''' Each call returns 8 bytes taken from AES(innerState, constant block), then replaces
    ''' innerState with AES of a second constant block keyed by the old state. Consecutive calls
    ''' therefore give different output. output must hold at least 8 bytes, and the same array is
    ''' returned.
    ''' </summary>
    Friend Function PRNGOutput(ByVal output As Byte()) As Byte()
        'Output to produce PRNGOutput (Pseudo Random Number Generator)
        Dim H3(0 To 15) As Byte

        'H3 comes from AES_ECB of the current inner state
        H0 = New Byte(0 To 15) {&HA5, &HA5, &HA5, &HA5, &HA5, &HA5, &HA5, &HA5, &HA5, &HA5, &HA5, &HA5, &HA5, &HA5, &HA5, &HA5}
        ' H0 is a shared field that PRNGUpdate also overwrites, so it is reset to the constant
        ' block here before use.
        AESEngine.AES_ECB(innerState, H0, H3)

        Dim tempbuf2 As Byte() = New Byte(0 To 15) {&H36, &H36, &H36, &H36, &H36, &H36, &H36, &H36, &H36, &H36, &H36, &H36, &H36, &H36, &H36, &H36}

        'Store inner state temporarily in tempbuf
        Dim tempbuf1 As Byte() = New Byte(0 To innerState.Length - 1) {}
        innerState.CopyTo(tempbuf1, 0)
        innerState = New Byte(0 To 15) {}

        'Update Inner State
        AESEngine.AES_ECB(tempbuf1, tempbuf2, innerState)

        'Output H3
        For x As Integer = 0 To 7
            output(x) = H3(x)
        Next

        Return output

    End Function
#End Region

    ''' <summary>
    ''' Pairs a byte buffer with a count for the transmit queue.
    ''' </summary>
    Friend Class transmitq_item
        Public buf() As Byte
        Public count As Integer
    End Class

#Region "Controller Functions"

    'Helper class to serialize all add/remove/replicate requests
    Partial Friend Class clsAddRemReplicate
        Private mvarAPI As ZWaveAPI
        Public Operation As eAddRemRep_Op
        Friend OpResponse As Response_Frame_Object
        Friend Finished As Boolean
        Friend OpRet As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Public ProcError As Boolean
        Public NewRoot As clsZWaveRoot_3dot0
        Private mvarFinishProtocol As Boolean
        Private FinishFuncID As Byte
        Private mvarPriority As Boolean
        Private mvarANNmode As ZW_ControllerConst.ADD_NODE_NETWORK_mode
        Private mvarRNNmode As ZW_ControllerConst.REMOVE_NODE_NETWORK_mode
        Private mvarSLmode As ZW_ControllerConst.LEARN_MODE_Mode
        Private mvarCCmode As ZW_ControllerConst.CONTROLLER_CHANGE_mode
        Private mvarRes As ControllerFunction

        Private MainProcThread As System.Threading.Thread


        ''' <summary>
        ''' Every mode starts at 254 until the matching Start_ method sets it. A Nothing API throws,
        ''' because the operations need the owning ZWaveAPI.
        ''' </summary>
        Public Sub New(ByRef API As ZWaveAPI)
            mvarAPI = Nothing
            mvarPriority = True
            mvarANNmode = 254
            mvarRNNmode = 254
            mvarSLmode = 254
            mvarCCmode = 254
            ProcError = False
            OpResponse = Nothing
            NewRoot = Nothing
            Operation = eAddRemRep_Op._Unset_
            mvarRes = Nothing
            mvarFinishProtocol = False
            FinishFuncID = 0

            If API Is Nothing Then
                Throw New Exception("ZWaveAPI is required at initialization to use this class!")
            Else
                mvarAPI = API
                OpResponse = Nothing
                OpRet = Nothing
            End If
        End Sub

        Public ReadOnly Property Priority As Boolean
            Get
                Return mvarPriority
            End Get
        End Property

        Public WriteOnly Property Set_Priority As Boolean
            Set(value As Boolean)
                mvarPriority = value
            End Set
        End Property

        Public ReadOnly Property Add_Node_Network_Mode As ZW_ControllerConst.ADD_NODE_NETWORK_mode
            Get
                Return mvarANNmode
            End Get
        End Property

        Public WriteOnly Property Set_Add_Node_Network_Mode As ZW_ControllerConst.ADD_NODE_NETWORK_mode
            Set(value As ZW_ControllerConst.ADD_NODE_NETWORK_mode)
                mvarANNmode = value
            End Set
        End Property

        Public ReadOnly Property Remove_Node_Network_Mode As ZW_ControllerConst.REMOVE_NODE_NETWORK_mode
            Get
                Return mvarRNNmode
            End Get
        End Property

        Public WriteOnly Property Set_Remove_Node_Network_Mode As ZW_ControllerConst.REMOVE_NODE_NETWORK_mode
            Set(value As ZW_ControllerConst.REMOVE_NODE_NETWORK_mode)
                mvarRNNmode = value
            End Set
        End Property


        Public ReadOnly Property Learn_Mode_Mode As ZW_ControllerConst.LEARN_MODE_Mode
            Get
                Return mvarSLmode
            End Get
        End Property

        Public WriteOnly Property Set_Learn_Mode_Mode As ZW_ControllerConst.LEARN_MODE_Mode
            Set(value As ZW_ControllerConst.LEARN_MODE_Mode)
                mvarSLmode = value
            End Set
        End Property

        Public ReadOnly Property Controller_Change_Mode As ZW_ControllerConst.CONTROLLER_CHANGE_mode
            Get
                Return mvarCCmode
            End Get
        End Property

        Public WriteOnly Property Set_Controller_Change_Mode As ZW_ControllerConst.CONTROLLER_CHANGE_mode
            Set(value As ZW_ControllerConst.CONTROLLER_CHANGE_mode)
                mvarCCmode = value
            End Set
        End Property

        ''' <summary>
        ''' Each Start_ method writes Operation, its mode and Res before starting the thread,
        ''' because MainProc works from these fields. A new thread object replaces MainProcThread on
        ''' each call, and an earlier thread is neither joined nor stopped here.
        ''' </summary>
        Public Sub Start_ADD_NODE_TO_NETWORK(ByVal ANNMode As ZW_ControllerConst.ADD_NODE_NETWORK_mode, ByRef Res As ControllerFunction)
            Operation = eAddRemRep_Op.Add_Node_to_Network
            Set_Add_Node_Network_Mode = ANNMode
            Set_Priority = True
            mvarRes = Res
            MainProcThread = New System.Threading.Thread(AddressOf MainProc)
            MainProcThread.Name = "Add_Node_To_Network_" & Util.GTS()
            MainProcThread.Start()
        End Sub

        ''' <summary>
        ''' The abort variants record FinishFuncID instead of a mode or result object, and then
        ''' start MainProc the same way.
        ''' </summary>
        Public Sub Start_ADD_NODE_TO_NETWORK_ABORT(ByVal FuncID As Byte)
            FinishFuncID = FuncID
            Operation = eAddRemRep_Op.Add_Node_to_Network_ABORT
            Set_Priority = True
            MainProcThread = New System.Threading.Thread(AddressOf MainProc)
            MainProcThread.Name = "Add_Node_To_Network_ABORT_" & Util.GTS()
            MainProcThread.Start()
        End Sub

        Public Sub Start_LEARN_MODE_REPLICATE_RECEIVE_ABORT()
            Operation = eAddRemRep_Op.Set_Learn_Replicate_Receive_ABORT
            Set_Priority = True
            MainProcThread = New System.Threading.Thread(AddressOf MainProc)
            MainProcThread.Name = "Set_Learn_Mode_Replicate_Receive_ABORT_" & Util.GTS()
            MainProcThread.Start()
        End Sub

        Public Sub Start_CONTROLLER_CHANGE_REPLICATE_SEND_ABORT(ByVal FuncID As Byte)
            FinishFuncID = FuncID
            Operation = eAddRemRep_Op.Controller_Change_Replicate_Send_Shift_Primary_ABORT
            Set_Priority = True
            MainProcThread = New System.Threading.Thread(AddressOf MainProc)
            MainProcThread.Name = "Controller_Change_Replicate_Send_Shift_Primary_ABORT_" & Util.GTS()
            MainProcThread.Start()
        End Sub

        Public Sub Start_REMOVE_NODE_FROM_NETWORK_ABORT(ByVal FuncID As Byte)
            FinishFuncID = FuncID
            Operation = eAddRemRep_Op.Remove_Node_from_Network_ABORT
            Set_Priority = True
            MainProcThread = New System.Threading.Thread(AddressOf MainProc)
            MainProcThread.Name = "Remove_Node_From_Network_ABORT_" & Util.GTS()
            MainProcThread.Start()
        End Sub

        ''' <summary>
        ''' Only CCMode and Res are stored on this instance. NetworkWideInclusion is not written to
        ''' any field.
        ''' </summary>
        Public Sub Start_CONTROLLER_CHANGE(ByVal CCMode As ZW_ControllerConst.CONTROLLER_CHANGE_mode, ByVal NetworkWideInclusion As Boolean, ByRef Res As ControllerFunction)
            Operation = eAddRemRep_Op.Controller_Change_Replicate_Send_Shift_Primary
            Set_Controller_Change_Mode = CCMode
            Set_Priority = True
            mvarRes = Res
            MainProcThread = New System.Threading.Thread(AddressOf MainProc)
            MainProcThread.Name = "Controller_Change_" & Util.GTS()
            MainProcThread.Start()
        End Sub

        Public Sub Start_SET_LEARN_MODE_REPLICATE_RECEIVE(ByVal SLMode As ZW_ControllerConst.LEARN_MODE_Mode, ByRef Res As ControllerFunction)
            Operation = eAddRemRep_Op.Set_Learn_Replicate_Receive
            Set_Learn_Mode_Mode = SLMode
            Set_Priority = True
            mvarRes = Res
            MainProcThread = New System.Threading.Thread(AddressOf MainProc)
            MainProcThread.Name = "Set_Learn_Mode_Replicate_Receive_" & Util.GTS()
            MainProcThread.Start()
        End Sub

        Public Sub Start_REMOVE_NODE_FROM_NETWORK(ByVal RNMode As ZW_ControllerConst.REMOVE_NODE_NETWORK_mode, ByRef Res As ControllerFunction)
            Operation = eAddRemRep_Op.Remove_Node_from_Network
            Set_Remove_Node_Network_Mode = RNMode
            Set_Priority = True
            mvarRes = Res
            MainProcThread = New System.Threading.Thread(AddressOf MainProc)
            MainProcThread.Name = "Remove_Node_From_Network_" & Util.GTS()
            MainProcThread.Start()
        End Sub

    End Class

#End Region

End Class

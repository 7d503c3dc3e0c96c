Imports System.Security.Cryptography

''' <summary>
''' Z-Wave S0 security support used by ZWaveAPI: the AES primitives (ECB, OFB, CBC-MAC), the nonce
''' tables kept per node, and the authentication data block of an encapsulated message.
''' </summary>
Friend Module Classes_Other_Security

    Friend Enum NonceWaitState
        Waiting
        Got_It
        Timed_Out
    End Enum

    Friend Class ApplicationLayerNotSupportedException
        Inherits Exception
        Friend Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub
    End Class

    Friend Class SecurityAPIException
        Inherits Exception
        Friend Sub New(ByVal Message As String, ByVal Inner As Exception)
            MyBase.New(Message, Inner)
        End Sub
    End Class

    ''' <summary>
    ''' AES-128 blocks for S0: ECB for key derivation and the PRNG, OFB for the payload, and the
    ''' CBC-MAC over the authentication data and payload.
    ''' </summary>
    Friend Class ZWaveAES

        Friend Sub New()
            Try
                Using a As System.Security.Cryptography.Aes = System.Security.Cryptography.Aes.Create()
                End Using
            Catch ex As Exception
                Throw New ApplicationLayerNotSupportedException("AES is not available: " & ex.Message)
            End Try
        End Sub

        Friend Shared Function RepeatByte16(ByVal b As Byte) As Byte()
            Dim r(15) As Byte
            For i As Integer = 0 To 15
                r(i) = b
            Next
            Return r
        End Function

        Private Shared Function EncryptBlock(ByVal key As Byte(), ByVal input As Byte()) As Byte()
            Using a As System.Security.Cryptography.Aes = System.Security.Cryptography.Aes.Create()
                a.Mode = CipherMode.ECB
                a.Padding = PaddingMode.None
                Using enc As ICryptoTransform = a.CreateEncryptor(key, New Byte(15) {})
                    Dim blk(15) As Byte
                    Array.Copy(input, blk, Math.Min(16, input.Length))
                    Dim outp(15) As Byte
                    enc.TransformBlock(blk, 0, 16, outp, 0)
                    Return outp
                End Using
            End Using
        End Function

        Private Shared Sub CopyOut(ByVal result As Byte(), ByRef output As Byte())
            If output Is Nothing OrElse output.Length < result.Length Then
                output = result
            Else
                Array.Copy(result, output, result.Length)
            End If
        End Sub

        ''' <summary>
        ''' Encrypts one 16-byte block with the key into output.
        ''' </summary>
        Friend Sub AES_ECB(ByVal key As Byte(), ByVal input As Byte(), ByRef output As Byte())
            CopyOut(EncryptBlock(key, input), output)
        End Sub

        ''' <summary>
        ''' Output feedback mode on data in place: the key stream starts as E(IV) and each next block
        ''' is E(previous block). Encryption and decryption are the same operation, so Decrypt
        ''' changes nothing.
        ''' </summary>
        Friend Sub AES_OFB(ByVal key As Byte(), ByVal IV As Byte(), ByRef data As Byte(), ByVal Decrypt As Boolean)
            If data Is Nothing Then Exit Sub
            Dim stream As Byte() = IV
            For i As Integer = 0 To data.Length - 1
                If i Mod 16 = 0 Then stream = EncryptBlock(key, stream)
                data(i) = data(i) Xor stream(i Mod 16)
            Next
        End Sub

        ''' <summary>
        ''' CBC-MAC: the state starts as E(IV) (the first 16 bytes of authData), then the rest of
        ''' authData followed by the payload is chained in 16-byte blocks, the last one padded with
        ''' zeros. The 16-byte state is written to mac.
        ''' </summary>
        Friend Sub AES_CBCMAC(ByVal key As Byte(), ByVal authData As Byte(), ByVal payload As Byte(), ByRef mac As Byte())
            Dim state As Byte() = EncryptBlock(key, authData)
            Dim rest As New List(Of Byte)
            For i As Integer = 16 To authData.Length - 1
                rest.Add(authData(i))
            Next
            If payload IsNot Nothing Then rest.AddRange(payload)
            Dim pos As Integer = 0
            While pos < rest.Count
                Dim blk(15) As Byte
                For i As Integer = 0 To 15
                    If pos + i < rest.Count Then blk(i) = rest(pos + i)
                    blk(i) = blk(i) Xor state(i)
                Next
                state = EncryptBlock(key, blk)
                pos += 16
            End While
            CopyOut(state, mac)
        End Sub

    End Class

    ''' <summary>
    ''' Authentication data of an S0 encapsulated message: the 16-byte IV (sender nonce then
    ''' receiver nonce), the security header, sender and receiver node ids and the payload length.
    ''' </summary>
    Friend Class ZWaveSecurityAuthData
        Friend IV As Byte() = New Byte(15) {}
        Friend SH As Byte
        Friend SenderNodeId As Byte
        Friend ReceiverNodeId As Byte
        Friend PayloadLength As Byte

        Friend Function ToByteArray() As Byte()
            Dim r(19) As Byte
            Array.Copy(IV, r, 16)
            r(16) = SH
            r(17) = SenderNodeId
            r(18) = ReceiverNodeId
            r(19) = PayloadLength
            Return r
        End Function
    End Class

    ''' <summary>
    ''' Payload waiting for a node's nonce (filled before a Nonce Get is sent).
    ''' </summary>
    Friend Class NonceRequest
        Friend nrqData As Byte()
        Friend nrqLen As Integer
        Friend nrqNodeId As Byte
        Friend nrqLifeLeft As Integer
    End Class

    ''' <summary>
    ''' Nonces of the S0 exchange. Our nonces are 8 random bytes whose first byte is the nonce id;
    ''' each can be used once and expires after NONCE_LIFE. Their nonces arrive in Nonce Reports and
    ''' are kept per node until taken.
    ''' </summary>
    Friend Class ZWaveNonces
        Private Const NONCE_LIFE As Integer = 10000   ' ms
        Private Const NONCE_WAIT As Integer = 10000   ' ms

        Private Class NonceEntry
            Friend Nonce As Byte()
            Friend NodeID As Byte
            Friend Created As Date
        End Class

        Private ReadOnly API As ZWaveAPI
        Private ReadOnly Lock As New Object
        Private ReadOnly OurNonces As New Dictionary(Of Byte, NonceEntry)
        Private ReadOnly TheirNonces As New Dictionary(Of Byte, NonceEntry)
        Private ReadOnly Requests As New Dictionary(Of Byte, NonceRequest)
        Private ReadOnly Waits As New Dictionary(Of Byte, Threading.ManualResetEvent)
        Private ReadOnly rng As RandomNumberGenerator = RandomNumberGenerator.Create()

        Friend Sub New(ByVal API As ZWaveAPI)
            Me.API = API
        End Sub

        Private Shared Function Expired(ByVal e As NonceEntry) As Boolean
            Return Date.Now.Subtract(e.Created).TotalMilliseconds > NONCE_LIFE
        End Function

        ''' <summary>
        ''' Makes a new nonce for the node with an id (first byte) not in use, and keeps it.
        ''' </summary>
        Friend Function CreateOurNonce(ByVal NodeID As Byte) As Byte()
            SyncLock Lock
                For Each k In OurNonces.Where(Function(p) Expired(p.Value)).Select(Function(p) p.Key).ToList
                    OurNonces.Remove(k)
                Next
                Dim n(7) As Byte
                Do
                    rng.GetBytes(n)
                Loop While n(0) = 0 OrElse OurNonces.ContainsKey(n(0))
                OurNonces(n(0)) = New NonceEntry With {.Nonce = n, .NodeID = NodeID, .Created = Date.Now}
                Return CType(n.Clone, Byte())
            End SyncLock
        End Function

        ''' <summary>
        ''' Takes our nonce with this id; Nothing when unknown, expired or already used.
        ''' </summary>
        Friend Function RetrieveOurNonceByID(ByVal ID As Byte) As Byte()
            SyncLock Lock
                Dim e As NonceEntry = Nothing
                If Not OurNonces.TryGetValue(ID, e) Then Return Nothing
                OurNonces.Remove(ID)
                If Expired(e) Then Return Nothing
                Return e.Nonce
            End SyncLock
        End Function

        ''' <summary>
        ''' Stores a nonce the node sent in a Nonce Report and releases a waiter.
        ''' </summary>
        Friend Sub SaveTheirNonce(ByVal NodeID As Byte, ByVal Nonce As Byte())
            If Nonce Is Nothing OrElse Nonce.Length < 8 Then Exit Sub
            SyncLock Lock
                TheirNonces(NodeID) = New NonceEntry With {.Nonce = Nonce.Take(8).ToArray, .NodeID = NodeID, .Created = Date.Now}
                WaitHandle(NodeID).Set()
            End SyncLock
        End Sub

        ''' <summary>
        ''' Takes the node's nonce into Nonce and returns its id (first byte); 0 when there is none.
        ''' </summary>
        Friend Function RetrieveTheirNonce(ByVal NodeID As Byte, ByRef Nonce As Byte()) As Byte
            SyncLock Lock
                Dim e As NonceEntry = Nothing
                Nonce = Nothing
                If Not TheirNonces.TryGetValue(NodeID, e) Then Return 0
                TheirNonces.Remove(NodeID)
                If Expired(e) Then Return 0
                Nonce = e.Nonce
                Return e.Nonce(0)
            End SyncLock
        End Function

        Friend Function RequestTheirNonce(ByVal NodeID As Byte) As NonceRequest
            SyncLock Lock
                Dim r As NonceRequest = Nothing
                If Not Requests.TryGetValue(NodeID, r) Then
                    r = New NonceRequest
                    Requests(NodeID) = r
                End If
                Return r
            End SyncLock
        End Function

        Private Function WaitHandle(ByVal NodeID As Byte) As Threading.ManualResetEvent
            Dim h As Threading.ManualResetEvent = Nothing
            If Not Waits.TryGetValue(NodeID, h) Then
                h = New Threading.ManualResetEvent(False)
                Waits(NodeID) = h
            End If
            Return h
        End Function

        ''' <summary>
        ''' True while a nonce for the node has been asked for and not yet arrived.
        ''' </summary>
        Friend Function NodeNonceActivity(ByVal NodeID As Byte) As Boolean
            SyncLock Lock
                Dim r As NonceRequest = Nothing
                If Not Requests.TryGetValue(NodeID, r) OrElse r.nrqData Is Nothing Then Return False
                Return Not WaitHandle(NodeID).WaitOne(0)
            End SyncLock
        End Function

        Friend Sub WaitForTheirNonce_Reset(ByVal NodeID As Byte)
            SyncLock Lock
                WaitHandle(NodeID).Reset()
            End SyncLock
        End Sub

        Friend Function WaitForTheirNonce(ByVal NodeID As Byte) As NonceWaitState
            Dim h As Threading.ManualResetEvent
            SyncLock Lock
                h = WaitHandle(NodeID)
            End SyncLock
            Dim got As Boolean = h.WaitOne(NONCE_WAIT)
            SyncLock Lock
                Dim r As NonceRequest = Nothing
                If Requests.TryGetValue(NodeID, r) Then r.nrqData = Nothing
            End SyncLock
            Return If(got, NonceWaitState.Got_It, NonceWaitState.Timed_Out)
        End Function

    End Class

End Module

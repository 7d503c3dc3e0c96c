' Stands in for the S0 security layer (command class 0x98) of a Z-Wave node that the Z-NET controller stand-in plays:
' scheme, nonces, the network key of its inclusion and the encapsulation of its commands, written from the S0 scheme
' (AES-128: encryption key = AES(network key, 16 x AA), authentication key = AES(network key, 16 x 55); IV = sender's
' nonce + receiver's nonce; payload in OFB; authentication code = CBC-MAC starting from AES(IV), first 8 bytes).

Imports System.Collections.Generic
Imports System.Security.Cryptography

Partial Friend Class SimNode
    ''' <summary>The classes a securely included node takes only encapsulated (its Security Commands Supported Report).</summary>
    Private Shared ReadOnly SecureClasses As Byte() = {&H72, &H86}

    ''' <summary>
    ''' The network key: a node of the spec list holds one of its own network; a node being added (Clone) holds
    ''' none until the Network Key Set of its inclusion, which comes under the all-zero key.
    ''' </summary>
    Private netKey As Byte() = RandomBytes(16)
    Private myNonces As New Dictionary(Of Byte, Byte())
    Private waitingForNonce As New Queue(Of Byte())
    ''' <summary>True while the node handles a command that came encapsulated: its replies go encapsulated.</summary>
    Private replySecure As Boolean
    ''' <summary>The input line "garble N": the next encapsulated frame's last encrypted byte is changed on its way.</summary>
    Public Garble As Boolean

    ''' <summary>The spec's word "secure": an S0 node.</summary>
    Public ReadOnly Property Secure As Boolean
        Get
            Return Options.Contains("secure")
        End Get
    End Property

    ''' <summary>A node just added: no network key yet, no nonces.</summary>
    Private Sub NewlyIncluded()
        netKey = Nothing : myNonces = New Dictionary(Of Byte, Byte()) : waitingForNonce = New Queue(Of Byte())
    End Sub

    ''' <summary>
    ''' The security layer's part of Receive: False when it took the command (class 0x98) or refuses it (a class
    ''' this node, securely included, takes only encapsulated, sent in the clear).
    ''' </summary>
    Private Function PassOn(cmd As Byte()) As Boolean
        If Not Secure OrElse replySecure Then Return True
        If cmd(0) <> &H98 Then
            If netKey Is Nothing OrElse Array.IndexOf(SecureClasses, cmd(0)) < 0 Then Return True
            Program.Log(String.Format("node {0}: class {1:X2} not encapsulated, ignored", Id, cmd(0)))
            Return False
        End If
        Select Case cmd(1)
            Case &H4 : Program.SendFromNode(Id, {&H98, 5, 0})           ' SCHEME_REPORT: S0
            Case &H40 : SendNonce()
            Case &H80                                                   ' NONCE_REPORT: the program's nonce for our next message
                If cmd.Length >= 10 AndAlso waitingForNonce.Count > 0 Then Encapsulate(waitingForNonce.Dequeue, cmd.Skip(2).Take(8).ToArray)
            Case &H81, &HC1 : Decapsulate(cmd)
        End Select
        Return False
    End Function

    ''' <summary>A reply of a command that came encapsulated: queued, and the program asked for a nonce (NONCE_GET).</summary>
    Private Sub SendSecure(cmd As Byte())
        waitingForNonce.Enqueue(cmd)
        Program.SendFromNode(Id, {&H98, &H40})
    End Sub

    ''' <summary>NONCE_REPORT with a new nonce of ours (its first byte, not 0 and not in use, is its id).</summary>
    Private Sub SendNonce()
        Dim n As Byte()
        Do
            n = RandomBytes(8)
        Loop While n(0) = 0 OrElse myNonces.ContainsKey(n(0))
        myNonces(n(0)) = n
        Program.SendFromNode(Id, New Byte() {&H98, &H80}.Concat(n).ToArray)
    End Sub

    ''' <summary>MESSAGE_ENCAPSULATION: sender's nonce, encrypted (sequence byte 0 + command), receiver's nonce id, authentication code.</summary>
    Private Sub Encapsulate(cmd As Byte(), theirNonce As Byte())
        Dim mine = RandomBytes(8)
        Dim iv = mine.Concat(theirNonce).ToArray
        Dim enc = Ofb(iv, New Byte() {0}.Concat(cmd).ToArray)
        Dim f As New List(Of Byte) From {&H98, &H81}
        f.AddRange(mine) : f.AddRange(enc) : f.Add(theirNonce(0)) : f.AddRange(Mac(iv, &H81, Id, Program.OwnId, enc))
        If Garble Then
            Garble = False : f(f.Count - 10) = f(f.Count - 10) Xor CByte(1)
            Program.Log(String.Format("node {0}: encapsulated frame garbled", Id))
        End If
        Program.SendFromNode(Id, f.ToArray)
    End Sub

    ''' <summary>An encapsulated command of the program: taken with our nonce it names, authenticated, decrypted and handled.</summary>
    Private Sub Decapsulate(cmd As Byte())
        If cmd.Length < 20 Then Return
        Dim mine As Byte() = Nothing
        If Not myNonces.TryGetValue(cmd(cmd.Length - 9), mine) Then
            Program.Log(String.Format("node {0}: encapsulated frame with unknown nonce id {1:X2}, refused", Id, cmd(cmd.Length - 9)))
            Return
        End If
        myNonces.Remove(mine(0))
        Dim iv = cmd.Skip(2).Take(8).Concat(mine).ToArray
        Dim enc = cmd.Skip(10).Take(cmd.Length - 19).ToArray
        If Not Mac(iv, cmd(1), Program.OwnId, Id, enc).SequenceEqual(cmd.Skip(cmd.Length - 8)) Then
            Program.Log(String.Format("node {0}: authentication code does not match, frame refused", Id))
            Return
        End If
        If cmd(1) = &HC1 Then SendNonce()
        Dim inner = Ofb(iv, enc).Skip(1).ToArray
        If inner.Length < 2 Then Return
        Program.Log(String.Format("node {0}: decrypted {1}", Id, Program.Hex(inner)))
        replySecure = True
        Try
            If inner(0) <> &H98 Then
                Receive(inner)
            ElseIf inner(1) = &H6 AndAlso netKey Is Nothing AndAlso inner.Length >= 18 Then
                netKey = inner.Skip(2).Take(16).ToArray
                Program.Log(String.Format("node {0}: network key set, verifying under it", Id))
                Reply(&H98, &H7)                                         ' NETWORK_KEY_VERIFY
            ElseIf inner(1) = &H2 Then
                Reply(New Integer() {&H98, &H3, 0}.Concat(SecureClasses.Select(Function(c) CInt(c))).ToArray)
            End If
        Finally
            replySecure = False
        End Try
    End Sub

    ''' <summary>AES-128 of whole blocks: ECB, or CBC from a zero IV.</summary>
    Private Shared Function Encrypt(key As Byte(), data As Byte(), Optional mode As CipherMode = CipherMode.ECB) As Byte()
        Using a = Aes.Create()
            a.Mode = mode : a.Padding = PaddingMode.None : a.Key = key : a.IV = New Byte(15) {}
            Return a.CreateEncryptor.TransformFinalBlock(data, 0, data.Length)
        End Using
    End Function

    ''' <summary>A key derived from the network key (the all-zero key while there is none): AES of 16 x fill.</summary>
    Private Function SubKey(fill As Byte) As Byte()
        Return Encrypt(If(netKey, New Byte(15) {}), Enumerable.Repeat(fill, 16).ToArray)
    End Function

    ''' <summary>OFB with the encryption key: the key stream is AES(IV), AES of that, ...; the same both ways.</summary>
    Private Function Ofb(iv As Byte(), data As Byte()) As Byte()
        Dim k = SubKey(&HAA), s = iv, r = data.ToArray
        For i = 0 To r.Length - 1
            If i Mod 16 = 0 Then s = Encrypt(k, s)
            r(i) = r(i) Xor s(i Mod 16)
        Next
        Return r
    End Function

    ''' <summary>
    ''' The authentication code: CBC-MAC with the authentication key over the IV (so the chain starts from its
    ''' encryption), security header, sender, receiver, length and encrypted payload, zero padded; its first 8 bytes.
    ''' </summary>
    Private Function Mac(iv As Byte(), sh As Byte, src As Integer, dst As Integer, enc As Byte()) As Byte()
        Dim d As New List(Of Byte)(iv)
        d.AddRange({sh, CByte(src), CByte(dst), CByte(enc.Length)})
        d.AddRange(enc)
        Do While d.Count Mod 16 <> 0
            d.Add(0)
        Loop
        Return Encrypt(SubKey(&H55), d.ToArray, CipherMode.CBC).Skip(d.Count - 16).Take(8).ToArray
    End Function

    Private Shared Function RandomBytes(n As Integer) As Byte()
        Dim b(n - 1) As Byte
        Using r = RandomNumberGenerator.Create()
            r.GetBytes(b)
        End Using
        Return b
    End Function
End Class

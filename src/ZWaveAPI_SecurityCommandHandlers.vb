Imports System.IO.Ports
Imports ZWaveLib
Imports HSZWLib
Imports Zensys.ZWave
Imports System.Runtime.CompilerServices

Partial Friend Class ZWaveAPI


#Region "Module Variables"

#End Region

#Region "Security "

#Region "Aox Vars"

#End Region

#Region "AoX Methods"

    ' classID, commandID, sourceID, [Command payload]
    ''' <summary>
    ''' ProcessIncomingSecure - Properly sets up the payload and then sends it off to either the Transport Service Class
    ''' or the Application Command Handler for each particular Command Class 
    ''' </summary>
    ''' <param name="Data">The byte array holding the command</param>
    Private Sub ProcessIncomingSecure_SECURITY_SECURITY_Message_Encapsulation(ByRef datalen As Byte, source As Byte, SecCommand As ZW_ConstantsEnums.ZW_SECURITY, ByRef status As Byte, ByRef Data As Byte())

        Dim params As Classes_Other_Security.ZWaveSecurityAuthData = New Classes_Other_Security.ZWaveSecurityAuthData()

        Try
            ' this is a secure command encapsulation command - multicast or non-multicast 

            'First check to be sure that we have a complete frame (by length), if not then bail.
            If (datalen < 19) Then    'We have an incomplete frame - we should have more bytes.
                Util.LogWarning(" : Secure message received from node " & source.ToString() & " but the data length is too short. (Not Processed)")
                If gDebugLog Then Util.LogDebugSecure("(N" & source.ToString() & ")----ProcessIncomingSecure, SECURITY MESSAGE ENCAP: Incomplete packet - length too short.")
                Exit Sub
            End If

            ' Get the Sending node's nounce, This was sent in the clear with this message. Due to the DES requirements.
            Dim SendersNonce(7) As Byte
            For i = 2 To 9
                params.IV(i - 2) = Data(i)
                SendersNonce(i - 2) = Data(i)
            Next

            If gDebugLog Then Util.LogDebugSecure("(N" & source.ToString() & ")----ProcessIncomingSecure, SECURITY MESSAGE ENCAP: Sender's NONCE=" & DisplayAsBytes(SendersNonce))
            ' This will return null if we didn't find, or it expired OR it has ALREADY BEEN USED
            Dim Nonc() As Byte = Nothing
            Nonc = Nonces.RetrieveOurNonceByID(Data(datalen - 9))

            If (Nonc IsNot Nothing) AndAlso (Nonc.Length = 8) Then
                ' ok have a good nonce, lets use it. It has already been removed internally to the class, so it CANNOT be used again.
                Array.Copy(Nonc, 0, params.IV, 8, 8)
            Else
                ' it's bad, so we can't finish the processing.
                ' NOTE!!! We should observe https://www.silabs.com/documents/public/reference/sdk-docs-v6/exh01-nonce.png, to generate another nonce
                If gDebugLog Then Util.LogDebugSecure(" : Secure message received from node " & source.ToString() & " but part of the security is invalid or expired - cannot decrypt the data. (Not Processed)")
                Exit Sub
            End If

            If gDebugLog Then Util.LogDebugSecure("(N" & source.ToString() & ")----ProcessIncomingSecure, SECURITY MESSAGE ENCAP: AuthTag IV=" & DisplayIV(params.IV))

            params.SH = SecCommand
            params.SenderNodeId = source
            params.ReceiverNodeId = Me.CTRL_Node
            params.PayloadLength = datalen - 19

            ' The authentication code must match the frame, else it is not decrypted or processed.
            If Not VerifyAuthTag(Data, params) Then
                If gDebugLog Then Util.LogDebugSecure(" : Secure message received from node " & source.ToString() & " but its authentication code does not match - cannot trust the data. (Not Processed)")
                Exit Sub
            End If

            ' p = n + o; n = p - o;   n = original array, o = sub array, p = result
            Dim CommandData(Data.Length - (2 + 1 + 8 + 1 + 8)) As Byte
            For i = 10 To (10 + CommandData.Length - 1)
                CommandData(i - 10) = Data(i)
            Next
            Dim Decrypted() As Byte = DecryptPayload(CommandData, source, params.IV)

            If Decrypted(0) <> 0 Then
                If (Decrypted(0) And &H20) = &H20 Then ' is Sequenced command
                    If securitySequence = (Decrypted(0) And &HF) Then
                        Dim payload(securitySequenceList(securitySequence).Length + Decrypted.Length - 2) As Byte
                        Dim tmp(Decrypted.Length - 2) As Byte
                        For i = 1 To Decrypted.Length - 1
                            tmp(i - 1) = Decrypted(i)
                        Next
                        securitySequenceList(securitySequence).CopyTo(payload, 0)
                        tmp.CopyTo(payload, securitySequenceList(securitySequence).Length)
                        Decrypted = payload
                        If gDebugLog Then Util.LogDebugSecure("(N" & source.ToString() & ")Received complete sequenced frame. ID: " & securitySequence)
                    Else
                        If gDebugLog Then Util.LogDebugSecure("(N" & source.ToString() & ")Received sequenced frame, out of sequence. Current is: " & securitySequence & "Frame claims: " & (Decrypted(0) And &HF).ToString())
                        Exit Sub
                    End If
                ElseIf (Decrypted(0) And &H10) = &H10 Then ' is Start of a Sequence
                    securitySequence = Decrypted(0) And &HF
                    Dim payload(Decrypted.Length - 2) As Byte
                    For i = 1 To Decrypted.Length - 1
                        payload(i - 1) = Decrypted(i)
                    Next
                    If securitySequenceList.ContainsKey(securitySequence) Then
                        securitySequenceList.Remove(securitySequence)
                    End If
                    securitySequenceList.Add(securitySequence, payload)
                    Util.LogWarningOK("Received sequenced frame, part 1. Waiting for part 2. (" & securitySequence & ")", gDebugLog)
                    Exit Sub
                End If
            Else
                Dim rawPayload(Decrypted.Length - 2) As Byte
                For i = 1 To Decrypted.Length - 1
                    rawPayload(i - 1) = Decrypted(i)
                Next
                Decrypted = rawPayload
            End If

            If Decrypted.Length < 2 Then
                If gDebugLog Then Util.LogDebugSecure("(N" & source.ToString() & ")----ProcessIncomingSecure, SECURITY MESSAGE ENCAP: ERROR - decrypted data is too short.")
                If Decrypted.Length > 0 Then
                    If gDebugLog Then Util.LogDebugSecure("(N" & source.ToString() & ")Decrypted payload received is TOO SHORT: " & Debug_Frame(Decrypted))
                Else
                    If gDebugLog Then Util.LogDebugSecure("(N" & source.ToString() & ")Decrypted payload received is TOO SHORT: (EMPTY)")
                End If
                Util.LogWarning(" : Secure message received from node " & source.ToString() & " but the decrypted payload (data) is too short. (Not Processed)")
            Else
                ' Class=Security, Command=SecurityMessageEncapsulation, 
                ' Len, MSGClass, CMD, 1stByteOfSecurePayload Passed back to the ApplicationCommandHandler
                ' MULTICAST Class=Security, Command=SecurityMessageEncapsulationNonceGet, Len, MSGClass, CMD, 
                ' 1stByteOfSecurePayload Passed back to the ApplicationCommandHandler
                ' Rebuild real inner command to send back thru system
                Dim CMDReturnData(3 + (Decrypted.Length - 1)) As Byte
                CMDReturnData(0) = status
                CMDReturnData(1) = source
                CMDReturnData(2) = Decrypted.Length
                ' Now copy actual decrypted message back into returned user callback buffer.
                CMDReturnData(3) = Decrypted(0)
                CMDReturnData(4) = Decrypted(1)
                For i = 5 To (3 + (Decrypted.Length - 1))
                    CMDReturnData(i) = Decrypted(i - 3)
                Next

                ' Check to see if encapsulated command is another security message.
                ' Just in case everyone does not follow the guidelines in section 5.4
                ' of Z-Wave Application Command Class Specification 

                ' NOTE ABOUT NESTED SECURITY MESSAGE ENCAP Commands:
                ' OK, in test lab they managed to send two nested SECURITY_MESSAGE_ENCAP commands.. 
                ' BUT they were sent from one node to the master with another node in between as the final passed node.
                ' Node "A" sends to Controller thru Node "B". Inner Encap is for Controller while outer is for another. Bad.
                ' Which means that NODE "B" decoded the FIRST part, thought it was meant for IT and tried to process it 
                ' Not sure how they came to that conclusion.. they said the rule in the spec secition 5.4. This indicates
                ' that nested or multiple Encap's are NOT allowed in ^ single Send, ^ But thru a passthru node, they get combined
                ' when the actual frame request is built. IE: Node("A")SendTo ---> NodeB
                ' Encap(Encap(Security CommandClass Command)))) - so Node("B") Build the 2nd Encap *around* the 1st. and recall this routine again.
                If (CMDReturnData(3) = Zensys.ZWave.CommandClasses.Types.Security) Then
                    If gDebugLog Then Util.LogDebugSecure("----ProcessIncomingSecure, SECURITY MESSAGE ENCAP: Recursively calling ProcessIncomingSecure")
                    ProcessIncomingSecure(CMDReturnData, True)
                Else
                    ' OK on with the show.. Pass VALID command back to application to handle.
                    If gDebugLog Then Util.LogDebugSecure("(N" & source.ToString() & ")################################")
                    Dim CommandClass As CommandClasses.Types
                    Try
                        CommandClass = CMDReturnData(3)
                    Catch ex As Exception
                        CommandClass = 239
                    End Try

                    If (CommandClass = CommandClasses.Types.Security) Then
                        Dim SecureCommand As ZW_ConstantsEnums.ZW_SECURITY = CMDReturnData(4)
                        If gDebugLog Then Util.LogDebugSecure("(N" & source.ToString() & ")   DECRYPTED SECURITY PAYLOAD Class=" & CommandClass.ToString & ", Command=" & SecureCommand.ToString & ", Passing it back to the ApplicationCommandHandler.")
                    Else
                        If gDebugLog Then Util.LogDebugSecure("(N" & source.ToString() & ")   DECRYPTED SECURITY PAYLOAD Class=" & CommandClass.ToString & ", Passing it back to the ApplicationCommandHandler.")
                    End If
                    If gDebugLog Then Util.LogDebugSecure("(N" & source.ToString() & ")################################")
                    ApplicationCommandHandler_Stuffer(CMDReturnData)
                End If
            End If

        Catch ex As Exception
            If gDebugLog Then Util.LogDebugSecure("Exception processing Security Message Encapsulation frame from node " & source.ToString() & " : = " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' ProcessIncomingSecure_Handle_SECURITY_SECURITY_COMMANDS_SUPPORTED_REPORT
    ''' </summary>
    ''' <param name="Data"></param>
    ''' <param name="source"></param>
    ''' <param name="IsSecure"></param>
    Private Sub ProcessIncomingSecure_Handle_SECURITY_SECURITY_COMMANDS_SUPPORTED_REPORT(Data() As Byte, source As Byte, IsSecure As Boolean)

        Try
            If gDebugLog Then Util.LogDebugSecure("(N" & source.ToString() & ")**** SECURITY_COMMANDS_SUPPORTED_REPORT: START - IsSecure=" & IsSecure.ToString())

            If Not IsSecure Then Exit Sub

            Dim HasMark As Boolean = False
            Dim supported As New List(Of Zensys.ZWave.CommandClasses.Types)
            Dim controlled As New List(Of Zensys.ZWave.CommandClasses.Types)

            For who = 3 To Data.Length - 1

                Try
                    If (Data(who) = &HEF) Then
                        If gDebugLog Then Util.LogDebugSecure("(N" & source.ToString() & ")" & "SECURE command classes received MARK")
                        HasMark = True
                    Else
                        If (HasMark = False) Then
                            ' all before the mark are "secure classes supported" and receivable by the sensor, in this case our interface.
                            supported.Add(Data(who))
                            If gDebugLog Then Util.LogDebugSecure("(N" & source.ToString() & ")**** SECURITY_COMMANDS_SUPPORTED_REPORT: Supports..." & CType(Data(who), Zensys.ZWave.CommandClasses.Types).ToString)
                        Else
                            ' all after the mark are secure classes that the sensor controls
                            controlled.Add(Data(who))
                            If gDebugLog Then Util.LogDebugSecure("(N" & source.ToString() & ")**** SECURITY_COMMANDS_SUPPORTED_REPORT: Controls..." & CType(Data(who), Zensys.ZWave.CommandClasses.Types).ToString)
                        End If
                    End If
                Catch ex As Exception

                End Try

            Next

            Dim cnt As Integer = supported.Count + controlled.Count
            If gDebugLog Then Util.LogDebugSecure("(N" & source.ToString() & ")**** SECURITY_COMMANDS_SUPPORTED_REPORT: Total Count=" & cnt.ToString)
            Util.LogInfo("Received information on " & cnt.ToString & " secure command classes from node " & source.ToString())

            If gZWave IsNot Nothing Then
                If LocalRoot(source) IsNot Nothing Then
                    If supported.Count > 0 Then
                        MyNetwork.Classes_Supported_Secure(source) = supported.ToArray()
                        MyNetwork.Secure_Classes_Present(source) = True
                    End If
                    If controlled.Count > 0 Then
                        MyNetwork.Classes_Controlled_Secure(source) = controlled.ToArray()
                        MyNetwork.Secure_Classes_Present(source) = True
                    End If
                End If
            End If

            If gDebugLog Then Util.LogDebugSecure("(N" & source.ToString() & ")----ProcessIncomingSecure, SECURITY COMMANDS SUPPORTED REPORT: Passing the decrypted payload to the ApplicationCommandHandler")

        Catch ex As Exception
            If gDebugLog Then Util.LogDebugSecure("Exception processing Security Commands Supported Report frame from node " & source.ToString() & " : = " & ex.Message)
        End Try

    End Sub


    Private Sub ProcessIncomingSecure_SECURITY_SECURITY_COMMANDS_SUPPORTED_REPORT(Data() As Byte, source As Byte, IsSecure As Boolean)
        Try
            If (Not IsSecure) Then
                Exit Sub
            End If

            Dim supported() As Byte = Nothing
            Dim Controlled() As Byte = Nothing
            Dim Mark As Byte
            SupportedCommandClasses(supported, Controlled, Mark)

            Dim payload() As Byte = Nothing
            Dim payloadList As New List(Of Byte)

            payloadList.Add(CommandClasses.Types.Security)
            payloadList.Add(ZW_ConstantsEnums.ZW_SECURITY.SECURITY_COMMANDS_SUPPORTED_REPORT)
            ' Reports to follow: none, the whole list goes in this one report.
            payloadList.Add(0)

            If supported IsNot Nothing AndAlso supported.Length > 0 Then
                For Each cc As Byte In supported
                    If cc > 0 Then
                        payloadList.Add(cc)
                    End If
                Next
            End If
            payloadList.Add(Mark)
            If Controlled IsNot Nothing AndAlso Controlled.Length > 0 Then
                For Each cc As Byte In Controlled
                    If cc > 0 Then
                        payloadList.Add(cc)
                    End If
                Next
            End If

            payload = payloadList.ToArray

            If gDebugLog Then Util.LogDebugSecure("Received SECURITY_COMMANDS_SUPPORTED_GET - sending list in response.")
            ZW_SendDataSecure(source, payload, payload.Length, False)

        Catch ex As Exception
            If gDebugLog Then Util.LogDebugSecure("Exception processing Security Commands Supported GET frame from node " & source.ToString() & " : = " & ex.Message)
        End Try
    End Sub

    Private Sub ProcessIncomingSecure_SECURITY_NETWORK_KEY_SET(Data() As Byte, source As Byte, IsSecure As Boolean)

        Try
            If m_AddedSecurely AndAlso IsSecure AndAlso ZWave_Utils.ValidNode(source) AndAlso (Data IsNot Nothing) AndAlso (Data.Length > 17) Then

                Dim KEY(15) As Byte
                For I = 0 To 15
                    KEY(I) = Data(2 + I)
                Next

                KEY.CopyTo(networkKey, 0)

                LoadKeys()
                SaveKey()

                Util.LogInfo("<b>New Security Key received from node " & source.ToString() & " and is now activated.</b>", Nothing, "#E99B00")
                If gDebugLog Then Util.LogDebugSecure("Network Key received")

                ZW_SendDataSecure(source, FrameGenerator.Zw_NetworkKeyVerifyFrame(), FrameGenerator.Zw_NetworkKeyVerifyFrame().Length, False)
            Else
                m_AddedSecurely = False
            End If

        Catch ex As Exception
            If gDebugLog Then Util.LogDebugSecure("Exception processing Security Network Key SET frame from node " & source.ToString() & " : = " & ex.Message)
        End Try

    End Sub

    '  ------------
    Private Sub ProcessIncomingSecure_SECURITY_SCHEME_INHERIT(Data() As Byte, source As Byte, IsSecure As Boolean)
        Dim temp As Byte
        Try
            If (IsSecure = False) Then Exit Sub

            temp = Data(2)

            Select Case (temp)
                Case &H0     ' Z Wave Plus inherits from a primary ctrl, or inclusion controller....
                    m_AddedSecurely = True
                    If (m_securityScheme = ZW_SECURITY_SCHEME.SECURITY_SCHEME_0 OrElse m_securityScheme = ZW_SECURITY_SCHEME.SECURITY_SCHEME_1) Then
                        m_securityScheme = ZW_SECURITY_SCHEME.SECURITY_SCHEME_0
                    Else
                        If gDebugLog Then Util.LogDebugSecure("Ilegal Scheme Inheritance: " + temp.ToString)
                    End If
                Case &H2    ' refuses to inherit whatever was used to include it
                    m_AddedSecurely = False
                Case &H1    ' Z-Wave (non-plus) device, so has to work with the controller in "lowest" security level.. AES-128 CBC-Mode
                    m_AddedSecurely = True
                    If (m_securityScheme = ZW_SECURITY_SCHEME.SECURITY_SCHEME_1) Then
                        ' Stay as is.
                    ElseIf (m_securityScheme = ZW_SECURITY_SCHEME.SECURITY_SCHEME_0) Then
                    Else
                        If gDebugLog Then Util.LogDebugSecure("Ilegal Scheme Inheritance: " + temp.ToString)
                    End If
            End Select

            If m_AddedSecurely = True Then
                ZW_SendDataSecure(source, FrameGenerator.Zw_SecuritySchemeReportFrame(m_securityScheme), FrameGenerator.Zw_SecuritySchemeReportFrame(m_securityScheme).Length, False)
                If gDebugLog Then Util.LogDebugSecure("Inherited Security Scheme from Including controller: " & m_securityScheme.ToString)
            Else
                If gDebugLog Then Util.LogDebugSecure("Inherited Security Scheme from Including controller is INVALID: " + temp.ToString)
            End If

        Catch ex As Exception
            If gDebugLog Then Util.LogDebugSecure("Exception processing Security Scheme Inherit frame from node " & source.ToString() & " : = " & ex.Message)
        End Try

    End Sub

    Private Sub ProcessIncomingSecure_SECURITY_SCHEME_REPORT(ByVal Data() As Byte, ByVal source As Byte)
        NetworkKeySecuritySchemeInheritReportRecieved = True

        Try

        Catch ex As Exception
            If gDebugLog Then Util.LogDebugSecure("Exception processing Security Scheme Report frame from node " & source.ToString() & " : = " & ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Handles a modern security scheme report from a remote node - we should normally only send it FYI after not receiving anything.
    ''' </summary>
    ''' <param name="Data"></param>
    ''' <param name="source"></param>
    ''' <remarks>There MUST be a THIRD byte in a security scheme get frame, else decoding problems will be an issue</remarks>
    Private Sub ProcessIncomingSecure_SECURITY_SCHEME_GET(ByVal Data() As Byte, ByVal source As Byte)

        If (Data Is Nothing) Then Exit Sub
        If (Data.Length < 3) Then Exit Sub

        Dim temp As Byte

        Try
            temp = Data(2)

            Select Case (temp)
                Case &H0     ' Z Wave Plus inherits from a primary ctrl, or inclusion controller....
                    m_AddedSecurely = True
                    If (m_securityScheme = ZW_SECURITY_SCHEME.SECURITY_SCHEME_0 OrElse m_securityScheme = ZW_SECURITY_SCHEME.SECURITY_SCHEME_1) Then
                        NetworkKeyExchangeKeySet(False, New Byte(1) {})
                    Else
                        If gDebugLog Then Util.LogDebugSecure("No common security scheme: " + temp.ToString)
                    End If
                Case &H2     ' refuses to inherit whatever was used to include it
                    m_AddedSecurely = False
                    If (m_securityScheme = ZW_SECURITY_SCHEME.SECURITY_SCHEME_1 OrElse m_securityScheme = ZW_SECURITY_SCHEME.SECURITY_SCHEME_2) Then
                        NetworkKeyExchangeKeySet(True, Nothing)
                        If gDebugLog Then Util.LogDebugSecure("Exchanging key")
                    Else
                        If gDebugLog Then Util.LogDebugSecure("No common security scheme: " + temp.ToString)
                    End If
                Case &H1    ' Z-Wave (non-plus) device, so has to work with the controller in "lowest" security level.. AES-128 CBC-Mode
                    m_AddedSecurely = True
                    If (m_securityScheme = ZW_SECURITY_SCHEME.SECURITY_SCHEME_1) Then
                        NetworkKeyExchangeKeySet(True, Nothing)
                        If gDebugLog Then Util.LogDebugSecure("Exchanging key")
                    ElseIf (m_securityScheme = ZW_SECURITY_SCHEME.SECURITY_SCHEME_0) Then
                        NetworkKeyExchangeKeySet(False, New Byte(1) {})
                    Else
                        If gDebugLog Then Util.LogDebugSecure("No common security scheme: " + temp.ToString)
                    End If
            End Select
            LoadTemporaryKeys(False, source)
            MASTER_Send_Data_Security(source, FrameGenerator.Zw_SecuritySchemeReportFrame(m_securityScheme), False)

        Catch ex As Exception
            If gDebugLog Then Util.LogDebugSecure("Exception processing Security Scheme GET frame from node " & source.ToString() & " : = " & ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' This method returns the list of supported command classes 
    ''' </summary>
    ''' <param name="Supported">The list of command classes that this node supports</param>
    ''' <param name="Controlled">This SHOULD be the list of command classes that this node controls, BUT isn't
    ''' returned because it is hard wired in the sensor</param>
    ''' <param name="Mark">The separator mark if a controlled list is returned.</param>
    ''' <returns>The number of command classes in the list.</returns>
    ''' <remarks></remarks> 
    Private Function SupportedCommandClasses(ByRef Supported() As Byte, ByRef Controlled() As Byte, ByRef Mark As Byte) As Byte
        Dim C As New List(Of Byte)
        Dim S As New List(Of Byte)

        Try
            C = CCUse.GetSupported()
            Supported = C.ToArray()
            Mark = &HEF

            Controlled = S.ToArray()

            Dim count As Byte = 0
            If Supported Is Nothing Then
                ' nothing to do
            ElseIf Supported.Length < 1 Then
                ' nothing to do
            Else
                count = Supported.Length
            End If
            If Controlled Is Nothing Then
                ' nothing to do
            ElseIf Controlled.Length < 1 Then
                ' nothing to do
            Else
                count = count + Controlled.Length
            End If

            count += 1  ' account for the marker noting upcoming Controlled information 
            Return count

        Catch ex As Exception
            Util.LogError("Exception creating lists of supported and controlled command classes: " & ex.Message)
        End Try

        Return 0
    End Function

    Private Function GetSequenceCounter() As Integer
        If sequenceCounter >= 15 Then
            sequenceCounter = 0
        Else
            sequenceCounter += 1
        End If
        Return sequenceCounter
    End Function

    ''' <summary>
    ''' Adds the three macro SECURITY_FLAGS to the SHMessage() header.
    ''' </summary>
    ''' <param name="Type"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function Get_Security_Header(Type As SecurityHeaderType) As Byte
        Dim retVal As Byte = 0
        Select Case Type
            Case SecurityHeaderType.Message ' SECURITY_FLAGS.ENCRYPTED_BY_SPAN Or SECURITY_FLAGS.SPEED_MODIFIED Or SECURITY_FLAGS.SPAN_ENCAP_MSG
                Return 129
            Case SecurityHeaderType.Message_with_NReq ' SECURITY_FLAGS.ENCRYPTED_BY_SPAN Or SECURITY_FLAGS.SPEED_MODIFIED Or SECURITY_FLAGS.SPAN_ENCAP_MSG_WITH_NREQ
                Return 193
            Case SecurityHeaderType.Nonce  ' SECURITY_FLAGS.ENCRYPTED_BY_SPAN Or SECURITY_FLAGS.SPEED_MODIFIED
                Return 128
            Case SecurityHeaderType.Nonce_Request   ' SECURITY_FLAGS.SPEED_MODIFIED 
                Return 64
            Case Else

        End Select
        Return retVal
    End Function

#End Region

#End Region

End Class

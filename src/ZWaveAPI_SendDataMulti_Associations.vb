' Decides whether a command to a node is sent secure or unsecured, builds multicast send-data
' frames for the API queue, sends an abort request, and keeps the controller's two association
' lists in INI settings. The association lists are serialized, hex-encoded and stored under a key
' built from the controller's home ID and node number, so save and restore find the same entry
' only while those stay the same. When the queues are cleared, entries in the command and thread
' queues are marked failed or aborted and complete, so anything waiting on them can finish. The
' rest checks home IDs, builds network file names and writes a plain-text node list.
Imports System.Threading
Imports Zensys.ZWave

Partial Class ZWaveAPI


	'for most commands this value is the tracking number for responses
	' so the requestion/response are paired - 
	' for commands without a response, just increment for sequencing
	''' <summary>
	''' Secure is ByRef and is left as the caller passed it when no rule below matches or an
	''' exception is swallowed.
	''' </summary>
	Friend Sub MASTER_Send_Data_Set_Security(ByRef NodeID As Byte, ByRef CMD As Byte, ByRef CC As CommandClasses.Types, ByRef Secure As ZW_ConstantsEnums.ZWSecureTrans)
		'
		' purpose: to return what level of security should be implimented when applying commands toa  device
		'
		Try

			' blnSet records that a rule has already decided Secure; each later step runs only
			' while it is still False, so the first matching rule wins.
			Dim blnSet As Boolean = False

            ' for the Door Lock Command Class, always use SECURE transmissions
            If (CC = CommandClasses.Types.DoorLock) Then
                blnSet = True
                Secure = ZW_ConstantsEnums.ZWSecureTrans.Secure
            End If

            ' The node rules need the network object, a node reported present and a
            ' supported-class list longer than one entry; if any of these fails, Secure keeps the
            ' value it came in with.
            If (blnSet = False) Then
				' determine what we know for starters
				If Not MyNetwork Is Nothing Then
					If MyNetwork.Classes_Present(NodeID) = True Then
						If Not MyNetwork.Classes_Supported(NodeID) Is Nothing Then
							If MyNetwork.Classes_Supported(NodeID).Length > 1 Then
                                If Not MyNetwork.Classes_Supported(NodeID) Is Nothing Then
                                    ' Security-class messages to a node that lists Security among
                                    ' its plain classes: commands 8, 5 and 4 go unsecured and 3
                                    ' and 2 go secure, as the markers say; any other command
                                    ' number falls through to the later rules.
                                    If MyNetwork.Classes_Supported(NodeID).Contains(CommandClasses.Types.Security) Then
                                        If CC = CommandClasses.Types.Security Then
                                            ' check message type for secure or not
                                            Select Case CMD
                                                Case 8, 5, 4		' key exchange 
                                                    Secure = ZW_ConstantsEnums.ZWSecureTrans.UnSecured
                                                    blnSet = True
                                                Case 3, 2		' encrypted
                                                    Secure = ZW_ConstantsEnums.ZWSecureTrans.Secure
                                                    blnSet = True
                                            End Select
                                        End If
                                    End If
                                End If

                                ' Same split, used when Security is listed among the node's secure
                                ' classes instead of its plain ones.
                                If blnSet = False Then
                                    If Not MyNetwork.Classes_Supported_Secure(NodeID) Is Nothing Then
                                        If MyNetwork.Classes_Supported_Secure(NodeID).Contains(CommandClasses.Types.Security) Then
                                            If CC = CommandClasses.Types.Security Then
                                                ' check message type for secure or not
                                                Select Case CMD
                                                    Case 8, 5, 4		' key exchange 
                                                        Secure = ZW_ConstantsEnums.ZWSecureTrans.UnSecured
                                                        blnSet = True
                                                    Case 3, 2		' encrypted
                                                        Secure = ZW_ConstantsEnums.ZWSecureTrans.Secure
                                                        blnSet = True
                                                End Select
                                            End If
                                        End If
                                    End If
                                End If

                                ' A class the node supports under security is sent secure; it is
                                ' checked before the plain list, so a class found in both lists
                                ' goes secure.
                                If blnSet = False Then
                                    If Not MyNetwork.Classes_Supported_Secure(NodeID) Is Nothing Then
                                        If MyNetwork.Classes_Supported_Secure(NodeID).Contains(CC) = True Then
                                            Secure = ZW_ConstantsEnums.ZWSecureTrans.Secure
                                            blnSet = True
                                        End If
                                    End If
                                End If

                                ' Reached only when no earlier rule matched; a class in the plain
                                ' list goes unsecured, and a class in neither list leaves Secure
                                ' unchanged.
                                If blnSet = False Then
                                    If Not MyNetwork.Classes_Supported(NodeID) Is Nothing Then
                                        If MyNetwork.Classes_Supported(NodeID).Contains(CC) = True Then
                                            Secure = ZW_ConstantsEnums.ZWSecureTrans.UnSecured
                                            blnSet = True
                                        End If
                                    End If
                                End If

							End If
						End If
					End If
				End If
			End If

		Catch ex As Exception

		End Try
	End Sub

	''' <summary>
	''' Builds a multicast send-data request, registers it for response tracking and enqueues it,
	''' returning the function ID and send ID the caller uses to match the reply. Layout: length,
	''' request type 0, function &amp;H14, node count, node IDs, payload length, payload, transmit
	''' options, send ID.
	''' </summary>
	Private Function FUNC_ID_ZW_SEND_DATA_MULTI(NodeList As Byte(), frame As Byte(), txoptions As ZW_ControllerConst.transmit_options_values, Optional Priority As Boolean = False) As ZW_ConstantsEnums.ZW_Response_Frame_Keys
		Dim i, ii, nodecount As Byte
		Dim Frame_Out() As Byte
		Dim resp As Response_Frame_Object = Nothing
		Dim rtn_keys As New ZW_ConstantsEnums.ZW_Response_Frame_Keys

		Try
			If NodeList Is Nothing Then Return Nothing
			' Counts and positions are Bytes, so they cannot go past 255; a larger value makes
			' Convert.ToByte throw, and the Catch then returns Nothing because no response object
			' exists yet.
			nodecount = Convert.ToByte(NodeList.Length)
			ReDim Frame_Out(7 + frame.Length + NodeList.Length + 1)

			Frame_Out(1) = 0		 ' type: request
			Frame_Out(2) = &H14		' function code
			Frame_Out(3) = nodecount

			For ii = 0 To nodecount - 1
				Frame_Out(4 + ii) = NodeList(ii)
			Next

			' Example: three nodes and a 2-byte payload put the nodes at 4-6, the payload length
			' at 7, the payload at 8-9, the options at 10 and the send ID at 11, so byte 0 and
			' OutgoingLen become 12.
			i = Convert.ToByte(4 + nodecount)

			Frame_Out(i) = Convert.ToByte(frame.Length)
			i += Convert.ToByte(1)

			If frame.Length > 0 Then
				For ii = 0 To frame.Length - 1
					Frame_Out(i) = frame(ii)
					i += Convert.ToByte(1)
				Next
			End If

			Frame_Out(i) = CByte(txoptions)

			' A new send ID is taken right before it is written, so the same value goes into the
			' frame and into both tracking keys.
			ZW_Send_ID_Inc()
			Frame_Out(i + 1) = zw_Send_ID

			' adjust message length
			Frame_Out(0) = Convert.ToByte(i + 2)

			resp = New Response_Frame_Object()
			resp.FuncID = Zensys.ZWave.Enums.FUNC.ZW_SEND_DATA_MULTI
			resp.SendID = Frame_Out(i + 1)
			rtn_keys.FuncID = resp.FuncID
			rtn_keys.SendID = Frame_Out(i + 1)
			resp.SendMultiCount = nodecount
			resp.Outgoing = Frame_Out
			resp.OutgoingLen = i + 2
			If Not (frame Is Nothing) AndAlso frame.Length > 0 Then
				resp.Command = frame(0)
			End If
			' create a new response object and add it to the queue..
			' when something pops a response then it generates the event..
			Response.Reset(rtn_keys)
			ZWaveAPIEnqueue(resp, Priority)
			Return rtn_keys

		Catch ex As Exception
			' If the failure came after the response object was made, it is marked aborted and the
			' keys are still returned.
			If Not resp Is Nothing Then
				resp.Error_Abort = True
				Return rtn_keys
			End If
			Return Nothing
		End Try
	End Function
	''' <summary>
	''' Sends a three-byte abort request (length, request, function 22) while holding SendLock, then
	''' keeps the lock for five seconds, so no other send that takes the lock can start while the
	''' controller handles the abort. Nothing is sent if the port or full initialization is not up.
	''' </summary>
	Private Sub FUNC_ID_ZW_SEND_DATA_ABORT()
		SyncLock SendLock
			Dim OutFrame() As Byte

			If Me.InitCOM = False Or Me.InitFull = False Then
				Util.LogDebug("Not sending Z-Wave about since interface is currently down, status: " & PortInitStatus)
				Exit Sub
			End If

			ReDim OutFrame(2)
			OutFrame(0) = CByte(OutFrame.Length) 'Length as generic type
			OutFrame(1) = 0	   'For Request
			OutFrame(2) = 22		'Function as generic type

			If Not Transmit(OutFrame, OutFrame.Length) Then
				' log: this is handelled in the transmmit status results 

			End If
			Thread.Sleep(5000)  ' allow time for command to process

		End SyncLock
	End Sub


	''' <summary>
	''' Key shared by save and restore; if the home ID or node number changes, earlier saved
	''' associations are not found.
	''' </summary>
	Private Function AssKey() As String
		Return "Net_" & CTRL_HomeID & "_Node_" & CTRL_Node.ToString
	End Function
	''' <summary>
	''' Each list is serialized to bytes, hex-encoded and written to its own INI section. A list
	''' that is Nothing leaves its stored entry as it was, and any failure is dropped without a log.
	''' </summary>
	Friend Sub SaveAssociations()
		Try
			If Not AssociatedNodes Is Nothing Then
				Dim NK() As Byte = Nothing
				Util.SerializeObject(AssociatedNodes, NK)
				Util.SaveINISetting("ControllerAssociations", AssKey(), Util.EncodeHex(NK))
			End If
			If Not MCAssociatedNodesEndPoints Is Nothing Then
				Dim NK() As Byte = Nothing
				Util.SerializeObject(MCAssociatedNodesEndPoints, NK)
				Util.SaveINISetting("ControllerMCAssociations", AssKey(), Util.EncodeHex(NK))
			End If
		Catch ex As Exception
		End Try
	End Sub
	''' <summary>
	''' Reverses SaveAssociations. An empty or missing setting leaves the list untouched, and a
	''' failed deserialize of one section does not stop the other section from being read.
	''' </summary>
	Friend Sub RestoreAssociations()
		Dim NNS As String
		Dim NK() As Byte
		Try
			NNS = Util.GetINISetting("ControllerAssociations", AssKey, "")
			If NNS <> "" Then
				NK = Util.DecodeHex(NNS)
				Try

					Util.DeSerializeObject(NK, AssociatedNodes, "ControllerAssociations")
				Catch ex As Exception
				End Try
			End If
			NNS = Util.GetINISetting("ControllerMCAssociations", AssKey, "")
			If NNS <> "" Then
				NK = Util.DecodeHex(NNS)
				Try
					Util.DeSerializeObject(NK, MCAssociatedNodesEndPoints, "ControllerMCAssociations")
				Catch ex As Exception
				End Try
			End If
		Catch ex As Exception
		End Try
	End Sub
	''' <summary>
	''' Clear throws when a list is Nothing; the Catch then replaces both lists with new empty
	''' SortedLists.
	''' </summary>
	Friend Sub ResetAssociations()
		Try
			AssociatedNodes.Clear()
			MCAssociatedNodesEndPoints.Clear()
		Catch ex As Exception
			AssociatedNodes = New SortedList
			MCAssociatedNodesEndPoints = New SortedList
		End Try
	End Sub
	''' <summary>
	''' Each removal has its own Try, so a failure on one list does not skip the other; exceptions
	''' are only logged.
	''' </summary>
	Friend Sub RemoveAssociationNode(NodeID As Byte)
		Try
			If AssociatedNodes.ContainsKey(NodeID) = True Then
				Try
					AssociatedNodes.Remove(NodeID)
				Catch ex As Exception
					Util.LogDebug("Exception in RemoveAssociationNode/AssociatedNodes for node " & NodeID.ToString & ":=" & ex.Message)
				End Try
			End If
			If MCAssociatedNodesEndPoints.ContainsKey(NodeID) = True Then
				Try
					MCAssociatedNodesEndPoints.Remove(NodeID)
				Catch ex As Exception
					Util.LogDebug("Exception in RemoveAssociationNode/MCAssociatedNodesEndPoints for node " & NodeID.ToString & ":=" & ex.Message)
				End Try
			End If
		Catch ex As Exception
			Util.LogDebug("Exception in RemoveAssociationNode for node " & NodeID.ToString & ":=" & ex.Message)
		End Try
	End Sub
	''' <summary>
	''' Empties all pending work: command-queue entries are marked failed and completed, the poll
	''' queue is swapped for a new empty one, and priority and normal thread-queue entries are
	''' marked aborted and complete. Each queue has its own Try, so a failure on one does not stop
	''' the rest.
	''' </summary>
	Friend Sub ClearZWQueues()
		Dim Q As Response_Frame_Object
		Dim Q_e As zwque_entry
		Try
			If Not zwCmdQ Is Nothing Then
				Q_e = Nothing
				Do While zwCmdQ.Count > 0
					' If TryDequeue fails because another thread took the entry first, the loop
					' just checks Count again.
					If zwCmdQ.TryDequeue(Q_e) = False Then
					Else
                        Q_e.Result = False
                        Q_e.response_boolean = False
                        Q_e.completed = True
                    End If
				Loop
			End If
		Catch ex As Exception
		End Try
		Try
            If Not zwPollDeviceQ Is Nothing Then
                zwPollDeviceQ = New Concurrent.ConcurrentQueue(Of zwque_entry)
            End If
        Catch ex As Exception
        End Try

        Try

			If Not ZWaveAPIThread_Priority Is Nothing Then
				Do While ZWaveAPIThread_Priority.Count > 0
					Q = ZWaveAPIThread_Priority.Dequeue
					If Q Is Nothing Then
					Else
						Q.Error_Abort = True
						Q.Complete = True
					End If
				Loop
			End If
		Catch ex As Exception

		End Try
		Try

			If Not ZWaveAPIThread_Queue Is Nothing Then
				Do While ZWaveAPIThread_Queue.Count > 0
					Q = ZWaveAPIThread_Queue.Dequeue
					If Q Is Nothing Then
					Else
						Q.Error_Abort = True
						Q.Complete = True
					End If
				Loop
			End If
		Catch ex As Exception

		End Try
	End Sub

	''' <summary>
	''' Formats bytes as uppercase two-digit hex joined by dashes, e.g. {1, 171} gives 01-AB;
	''' Nothing or an empty array gives an empty string.
	''' </summary>
	Friend Shared Function Debug_Frame(Frame() As Byte) As String

		If Frame Is Nothing Then Return ""
		If Frame.Length < 1 Then Return ""

		Try
			Dim I As String = ""
			For j As Integer = 0 To Frame.Length - 1
				If I.Trim = "" Then
					I = Frame(j).ToString("x2").ToUpper
				Else
					I = I & "-" & Frame(j).ToString("x2").ToUpper
				End If
			Next j
			Return I
		Catch ex As Exception
			Return "ERROR"
		End Try

	End Function

	''' <summary>
	''' A home ID counts as valid only when it is set and its four bytes are not all zero.
	''' </summary>
	Friend Function ValidHomeID() As Boolean
		If mvarCTRL_HomeID Is Nothing Then Return False
		If mvarCTRL_HomeID(0) = 0 And mvarCTRL_HomeID(1) = 0 And mvarCTRL_HomeID(2) = 0 And mvarCTRL_HomeID(3) = 0 Then Return False
		Return True
	End Function
	''' <summary>
	''' Same test for a given ID, which must also be exactly four bytes long.
	''' </summary>
	Friend Function ValidHomeID(HomeID() As Byte) As Boolean
		If HomeID Is Nothing Then Return False
		If HomeID.Length <> 4 Then Return False
		If HomeID(0) = 0 And HomeID(1) = 0 And HomeID(2) = 0 And HomeID(3) = 0 Then Return False
		Return True
	End Function

	''' <summary>
	''' Example: with a friendly name the result is ZNet_&lt;name&gt;_&lt;home ID&gt;.ZWave; without
	''' one it is ZNet_&lt;home ID&gt;.ZWave; an invalid home ID gives ZNet_INVALID_ with the
	''' current time.
	''' </summary>
	Friend Function Get_ZWave_Filename() As String
		Dim S As String = ""
		If ValidHomeID() Then
			Try
				' converts node address to standard id
				S = Globals.DM.GetFriendly(Me.CTRL_HomeID)
			Catch ex As Exception
				S = ""
			End Try
			' GetFriendly may return Nothing or blanks, and both fall back to the name made from
			' the ID alone.
			If S Is Nothing Then S = ""
			If String.IsNullOrEmpty(S.Trim) Then
				Return "ZNet_" & Me.CTRL_HomeID & ".ZWave"
			Else
				Dim sResult As String = "ZNet_" & S & "_" & Me.CTRL_HomeID & ".ZWave"

				' Only the name that includes the friendly text is cleaned of characters not
				' allowed in file names.
				For Each c As Char In System.IO.Path.GetInvalidFileNameChars
					If sResult.Contains(c) Then sResult = sResult.Replace(c, "")
				Next
				Return sResult
			End If
		Else
			Return "ZNet_INVALID_" & DateTime.Now.ToString("yyyy-MM-dd_HH.mm.ss") & ".ZWave"
		End If
	End Function
	''' <summary>
	''' Same naming as Get_ZWave_Filename plus the local date and time, with dots between the time
	''' parts because colons are not allowed in file names.
	''' </summary>
	Friend Function Get_ZWave_Filename_Append_Date() As String
		Dim S As String = ""
		If ValidHomeID() Then
			Try
				' converts node address to standard id
				S = Globals.DM.GetFriendly(Me.CTRL_HomeID)
			Catch ex As Exception
				S = ""
			End Try
			If S Is Nothing Then S = ""
			If String.IsNullOrEmpty(S.Trim) Then
				Return "ZNet_" & Me.CTRL_HomeID & "_" & DateTime.Now.ToString("yyyy-MM-dd_HH.mm.ss") & ".ZWave"
			Else
				Dim sResult As String = "ZNet_" & S & "_" & Me.CTRL_HomeID & "_" & DateTime.Now.ToString("yyyy-MM-dd_HH.mm.ss") & ".ZWave"

				For Each c As Char In System.IO.Path.GetInvalidFileNameChars
					If sResult.Contains(c) Then sResult = sResult.Replace(c, "")
				Next
				Return sResult
			End If
		Else
			Return "ZNet_INVALID_" & DateTime.Now.ToString("yyyy-MM-dd_HH.mm.ss") & ".ZWave"
		End If
	End Function

	''' <summary>
	''' Writes the network as RestoreNodeInfoFromFile reads it (CRLF lines): the home ID in 8 hex digits, this
	''' controller's node, then a line per node: id,capability,security,reserved,basic,generic,specific (decimal).
	''' </summary>
	Friend Function SaveNodeInfoToFile(fname As String, ByRef Res As ControllerFunction) As Boolean
		' The home ID goes in as CTRL_HomeID's string form and the node as decimal text; only
		' nodes that are not Nothing and that exist are written.
		Dim lines As New List(Of String) From {CTRL_HomeID, CTRL_Node.ToString}
		For Each r As clsZWaveRoot_3dot0 In LocalRoot
			If r IsNot Nothing AndAlso r.Exists Then lines.Add(String.Join(",", r.NodeID, r.Capability, r.Security, r.Reserved, r.BasicType, CByte(r.GenericType), r.SpecificType))
		Next
		' The folder in fname is created if needed before writing. There is no Try here, so I/O
		' errors reach the caller, and Res is not set.
		IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(fname))
		IO.File.WriteAllText(fname, String.Join(vbCrLf, lines) & vbCrLf)
		Return True
    End Function

    ''' <summary>
    ''' True when the controller's manufacturer, product ID and product type match one of three
    ''' fixed combinations.
    ''' </summary>
    Friend Function IsHomeSeerBrandedController() As Boolean

		If Me.CTRL_MFG = 30 And Me.CTRL_MFG_ProdID = 2 And Me.CTRL_MFG_ProdType = 5 Then Return True
		If Me.CTRL_MFG = 0 And Me.CTRL_MFG_ProdID = 1 And Me.CTRL_MFG_ProdType = 1 Then Return True
		If Me.CTRL_MFG = 22 And Me.CTRL_MFG_ProdID = 1 And Me.CTRL_MFG_ProdType = 4 Then Return True
		Return False

	End Function

End Class

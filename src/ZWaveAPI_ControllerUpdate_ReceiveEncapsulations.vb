' Handles frames that arrive from the Z-Wave controller. ProcessControllerUpdate turns a node
' information frame into the node's root record and class lists, saves the network, and then may
' queue a level request, a poll or wake-up handling for the node. ApplicationCommandHandler puts
' incoming application frames on ACH_Queue, signals ACH_MRE and starts a worker thread when none
' is running. ApplicationCommandHandler_Proc, on that thread, takes each frame and gives it a
' fresh ReceiveFlags. It lets ApplicationCommandHandler_SetReceiveEncapsulations unwrap or record
' the encapsulation, then passes any frame that comes back to ApplicationCommandHandler_Real.
' ApplicationCommandHandler_Stuffer adds a three-byte header to frames from the security layer so
' they enter the same queue.
Imports Scheduler
Imports System.Collections.Concurrent
Imports System.Threading
Imports HomeSeerAPI
Imports HSZWLib.ZWOverrides
Imports Zensys.ZWave.ApplicationClasses
Imports Zensys.ZWave.CommandClasses
Imports Zensys.ZWave
Imports Zensys.Utils
Imports Zensys.ZWave.GenericDevices

Partial Friend Class ZWaveAPI

	''' <summary>
	''' Reads frame(3) as a status, frame(4) as the node ID, frame(5) as a length, frame(6) to
	''' frame(8) as basic, generic and specific type, and frame(9) onward as command classes.
	''' Returns True once the node is processed, even if no follow-up was queued, and False for a
	''' null frame, a short &amp;H84 frame, an invalid node, status &amp;H81 or an exception.
	''' </summary>
	Private Function ProcessControllerUpdate(ByVal frame() As Byte) As Boolean
		If frame Is Nothing Then
			Util.LogDebug("Z-Wave Process Controller Update called with a bad frame.")
			Return False
		End If
		If (frame(3) = &H84) And (frame.Length < 9) Then
			Util.LogDebug("Z-Wave Process Controller Update called with a short frame.")
			Return False
		End If

		Dim NodeID As Byte = frame(4)
		If ZWave_Utils.InvalidNode(NodeID) Then
			Util.LogDebug("Z-Wave Process Controller Update called with a bad Node ID:=" & NodeID.ToString)
			Return False
		End If

		' Status &H81 is rejected; any status other than &H81 or &H84 still goes on to be
		' processed as node information.
		If frame(3) = &H84 Then
			If gDeviceDebug Then Util.LogInfo("Node info frame from node " & NodeID.ToString)
		ElseIf frame(3) = &H81 Then
			Return False
		End If

		Dim ClassesSupported As New List(Of CommandClasses.Types)
		Dim ClassesControlled As New List(Of CommandClasses.Types)
		Dim MarkFound As Boolean = False
		Dim NewNode As Boolean = False
		Dim ClassesPresent As Boolean
		Dim ClassCount As Integer
		Dim CC As CommandClasses.Types

		Try
			If ZWave_Utils.ValidNode(NodeID) Then
				NewNode = False
				' A missing root, or one whose HomeID differs from CTRL_HomeID, is replaced by a
				' fresh record so data from another network is not reused; such nodes, and ones
				' not yet marked Exists, count as new.
				If LocalRoot(NodeID) Is Nothing Then
					LocalRoot(NodeID) = New clsZWaveRoot_3dot0(NodeID, CTRL_HomeIDRaw)
					NewNode = True
				Else
					If LocalRoot(NodeID).HomeID <> CTRL_HomeID Then
						LocalRoot(NodeID) = New clsZWaveRoot_3dot0(NodeID, CTRL_HomeIDRaw)
						NewNode = True
					End If
				End If
				If Not LocalRoot(NodeID).Exists Then NewNode = True
				LocalRoot(NodeID).Exists = True
				LocalRoot(NodeID).BasicType = frame(6)
				LocalRoot(NodeID).GenericType = CType(frame(7), GenericDevices.Types)
				LocalRoot(NodeID).SpecificType = frame(8)
				' The network's table either adopts the LocalRoot object or has the same type
				' bytes copied into its existing entry.
				If MyNetwork() IsNot Nothing Then
					If MyNetwork().ZWRoot(NodeID) Is Nothing Then
						MyNetwork().ZWRoot(NodeID) = LocalRoot(NodeID)
					Else
						MyNetwork().ZWRoot(NodeID).Exists = True
						MyNetwork().ZWRoot(NodeID).BasicType = frame(6)
						MyNetwork().ZWRoot(NodeID).GenericType = CType(frame(7), GenericDevices.Types)
						MyNetwork().ZWRoot(NodeID).SpecificType = frame(8)
					End If
				End If

				' A failure in UpdateNodeList is swallowed, including the case where MyNetwork()
				' is Nothing.
				Try
					If NewNode Then
						MyNetwork().UpdateNodeList()
					End If
				Catch
				End Try

				' With no network, ClassesPresent is True, so the class list is parsed only when
				' the node is new.
				If MyNetwork() IsNot Nothing Then
					ClassesPresent = MyNetwork().Classes_Present(NodeID)
				Else
					ClassesPresent = True
				End If

				If gDeviceDebug Then
					' Only sets MarkFound, which the class-loading branch below resets; reading
					' past the frame end is swallowed here.
					ClassCount = frame(5) - 4
					Try
						For i As Integer = 0 To ClassCount
							CC = CType(frame(9 + i), CommandClasses.Types)
							If CC = &HEF Then MarkFound = True
						Next
					Catch
					End Try
				End If

				If NewNode Or Not ClassesPresent Then
					' The loop runs from 0 to ClassCount inclusive. For example, frame(5)=7 gives
					' ClassCount=3 and reads frame(9) to frame(12), so the frame needs a last
					' index of at least 12.
					ClassCount = frame(5) - 4
					If frame.Length - 1 < ClassCount + 9 Then
						Util.LogWarning("Z-Wave class information for node " & NodeID.ToString & " was incomplete in the node information frame.")
						Util.LogDebug("Z-Wave class information for node " & NodeID.ToString & " was incomplete in the node information frame.")
					Else
						MarkFound = False
						For i As Integer = 0 To ClassCount
							CC = CType(frame(9 + i), CommandClasses.Types)
							' The mark byte &HEF is itself stored as controlled, and every class
							' after it is controlled; classes before it are supported.
							If CC = &HEF Then
								Util.LogDebug("Node " & NodeID.ToString & " MARK command class encountered - NO MORE COMMAND CLASSES WILL BE LOADED")
								MarkFound = True
							End If
							If MarkFound Then
								ClassesControlled.Add(CC)
							Else
								ClassesSupported.Add(CC)
							End If
						Next
						If MyNetwork() IsNot Nothing Then
							If MyNetwork().ZWRoot(NodeID) Is Nothing Then MyNetwork().ZWRoot(NodeID) = LocalRoot(NodeID)
							' Classes_Present becomes True only when some supported class was
							' found, so a frame with only controlled classes is parsed again on
							' the next update.
							If ClassesSupported.Count > 0 Then
								MyNetwork().Classes_Supported(NodeID) = ClassesSupported.ToArray
								MyNetwork().Classes_Present(NodeID) = True
							End If
							If ClassesControlled.Count > 0 Then MyNetwork().Classes_Controlled(NodeID) = ClassesControlled.ToArray
						End If
					End If
					Try
						' The network is saved whenever this branch runs, even when the class list
						' was incomplete, and a save failure is ignored.
						DoDBConfigItem(Util.DBDoWhat.SaveZWNetwork, MyNetwork(), 0)
					Catch
					End Try
				End If
			Else
				Return False
			End If

			If MyNetwork() IsNot Nothing AndAlso ZWave_Utils.ValidNode(NodeID) Then
				Dim zd As clsZWaveDevice = Nothing
				Dim Net As clsZWNetwork_V3dot0 = MyNetwork()
				If Net IsNot Nothing AndAlso Net.gZWave IsNot Nothing Then
					Try
						zd = Net.gZWave.Find_Root_Device_Using_ZWave_NodeID(NodeID)
					Catch
						zd = Nothing
					End Try
					If zd IsNot Nothing Then
						' Controller interfaces and scene controllers get no follow-up request.
						If Not Net.gZWave.IsControllerInterface(NodeID) AndAlso Not clsZwave.IsSceneController(zd) Then
							If zd.ZWData IsNot Nothing Then
								' The follow-up runs only when Net(NodeID) is outside 1..253 or
								' equals CTRL_Node.
								If Not (Net(NodeID) > 0 And Net(NodeID) < 254) OrElse Net(NodeID) = CTRL_Node Then
									' IsPolledorGetLevelByNIFReceipt picks one of three reactions:
									' a level request, a poll, or wake-up handling only.
									If ZWave_Utils.IsPolledorGetLevelByNIFReceipt(zd) = ZW_ConstantsEnums.PollNode_or_GetLevel.Get_Level Then
										Dim QE As New zwque_entry
										QE.zd = zd
										QE.NodeID = NodeID
										QE.command_type = ZW_ConstantsEnums.command_type_values.GET_NODE_LEVEL
										' When the root reports class &H26, ExecuteAfter defers
										' the GET_NODE_LEVEL entry by three seconds.
										If zd.ZWRoot.CheckClass(CType(&H26, CommandClasses.Types)) Then QE.ExecuteAfter = Now.AddSeconds(3)
										Try
											If zd.API().MyNetwork().gLogZWPollErrors Then
												If Util.OKToLog(zd) Then Util.LogInfo(Util.DeviceName(zd) & " signal received, requesting status.")
											End If
											Util.LogDebug(Util.DeviceName(zd) & " NIF Received, issuing GET_NODE_LEVEL")
										Catch
										End Try
										Try
											' ARE.Set wakes whatever consumes zwCmdQ; the poll
											' path below enqueues to zwPollDeviceQ without
											' signalling.
											zd.API().zwCmdQ.Enqueue(QE)
											zd.API().ARE.Set()
										Catch
										End Try
									ElseIf ZWave_Utils.IsPolledorGetLevelByNIFReceipt(zd) = ZW_ConstantsEnums.PollNode_or_GetLevel.Poll_Node Then
										If Net.gZWave.IsListener(zd) Then
											Dim PE As New zwque_entry
											PE.zd = zd
											PE.NodeID = NodeID
											PE.command_type = ZW_ConstantsEnums.command_type_values.POLL_NODE
											Try
												If zd.API().MyNetwork().gLogZWPollErrors Then
													If Util.OKToLog(zd) Then Util.LogInfo(Util.DeviceName(zd) & " signal received, polling node.")
												End If
												Util.LogDebug(Util.DeviceName(zd) & " NIF Received, issuing POLL_NODE")
											Catch
											End Try
											Try
												zd.API().zwPollDeviceQ.Enqueue(PE)
											Catch
											End Try
										Else
											' For a non-listening node with commands waiting in
											' WakeUp_CQ, a WakeUp_Object stamped with Now is
											' queued and WakeUpProcessingNotify is called; the
											' wake-up queue is created on first use.
											If zd.ZWRoot.WakeUp_CQ IsNot Nothing AndAlso zd.ZWRoot.WakeUp_CQ.Count > 0 Then
												Dim WO As ZW_ConstantsEnums.WakeUp_Object = Nothing
												If Net.gZWave.zwWakeUpQ Is Nothing Then Net.gZWave.zwWakeUpQ = New ConcurrentQueue(Of ZW_ConstantsEnums.WakeUp_Object)
												WO.zd = zd
												WO.DateTime = Now
												Net.gZWave.zwWakeUpQ.Enqueue(WO)
												Net.gZWave.WakeUpProcessingNotify()
											End If
										End If
									Else
										' Nodes set for neither level request nor poll still get
										' wake-up handling when they are not listeners and have
										' pending commands.
										If Not Net.gZWave.IsListener(zd) Then
											If zd.ZWRoot.WakeUp_CQ IsNot Nothing AndAlso zd.ZWRoot.WakeUp_CQ.Count > 0 Then
												Dim WO As ZW_ConstantsEnums.WakeUp_Object = Nothing
												If Net.gZWave.zwWakeUpQ Is Nothing Then Net.gZWave.zwWakeUpQ = New ConcurrentQueue(Of ZW_ConstantsEnums.WakeUp_Object)
												WO.zd = zd
												WO.DateTime = Now
												Net.gZWave.zwWakeUpQ.Enqueue(WO)
												Net.gZWave.WakeUpProcessingNotify()
											End If
										End If
									End If
									' LastNodeInfo is cleared for every node that passed the
									' Net(NodeID) check, whichever reaction was chosen.
									Net.LastNodeInfo = 0
								End If
							End If
						End If
					End If
				End If
			End If
			Return True
		Catch ex As Exception
			' Exceptions during API startup return False without a warning.
			If Not StartingAPI Then Util.LogWarning("Exception processing node information for node " & NodeID.ToString & " :" & ex.Message)
			Return False
		End Try
	End Function

#Region "Private Application Command Handler"
	''' <summary>
	''' Example: a 5-byte short frame becomes 8 bytes, with the original at index 3,
	''' StuffedFrame(0)=8, StuffedFrame(1)=0 and StuffedFrame(2)=4.
	''' </summary>
	Friend Sub ApplicationCommandHandler_Stuffer(ShortFrame() As Byte)
		If ShortFrame Is Nothing Then Exit Sub
		If ShortFrame.Length < 4 Then Exit Sub
		Dim StuffedFrame(ShortFrame.Length + 2) As Byte
		Array.Copy(ShortFrame, 0, StuffedFrame, 3, ShortFrame.Length)
		' CByte throws OverflowException when the stuffed length exceeds 255, which happens for
		' short frames longer than 252 bytes.
		StuffedFrame(0) = CByte(StuffedFrame.Length)
		StuffedFrame(2) = 4
		Util.LogDebug("STUFFING frame from security layer into ApplicationCommandHandler: " & Debug_Frame(StuffedFrame))
		ApplicationCommandHandler(StuffedFrame)
	End Sub

	Private Sub ApplicationCommandHandler(ByVal frame() As Byte)
		Dim ThreadReset As Boolean = False
		Try
			' Queue, event and worker thread are created on demand, and a thread that has died is
			' replaced, so a worker that exits on an exception is restarted by the next call.
			If ACH_Thread Is Nothing Then
				ThreadReset = True
			Else
				If Not ACH_Thread.IsAlive Then ThreadReset = True
			End If
			If ACH_Queue Is Nothing Then ACH_Queue = New ConcurrentQueue(Of Byte())
			If ACH_MRE Is Nothing Then ACH_MRE = New ManualResetEvent(False)
			If ThreadReset Then
				ACH_Thread = New System.Threading.Thread(AddressOf ApplicationCommandHandler_Proc)
				ACH_Thread.Name = "ApplicationCommandHandler_" & IIf(String.IsNullOrEmpty(gFriendlyName), "Main", gFriendlyName).ToString & "_" & GTS()
				ACH_Thread.Start()

			End If
			' A Nothing frame still makes sure the worker thread is running, but nothing is
			' queued.
			If frame Is Nothing Then Exit Sub
			ACH_Queue.Enqueue(frame)
			ACH_MRE.Set()
		Catch ex As Exception
			Util.LogError(": Exception starting Application Command Handler: " & ex.Message)
		End Try
	End Sub

	''' <summary>
	''' Returns the unwrapped frame for CRC16, the original frame for classes it only records or
	''' does not handle, and Nothing when the frame was fully dispatched here or rejected.
	''' ReceiveFlags is ByRef so that a newly created instance reaches the caller.
	''' </summary>
	Private Function ApplicationCommandHandler_SetReceiveEncapsulations(ByRef frameIN() As Byte, ByRef ReceiveFlags As ReceiveFlags) As Byte()

		'The purpose of this function is to unravel receipt encapsulations (including repetitive ones) and record the encapsulations detected.

		If frameIN Is Nothing Then Return Nothing
		If frameIN.Length < 3 Then Return Nothing

		Dim NodeID As Byte = frameIN(4)
		Dim CC As CommandClasses.Types = 0
		Dim tFrame() As Byte = Nothing

		Try
			CC = CType(frameIN(6), CommandClasses.Types)

			If ReceiveFlags Is Nothing Then ReceiveFlags = New ReceiveFlags

			Select Case CC
				Case CommandClasses.Types.COMMAND_CLASS_CRC_16_ENCAP
					ReceiveFlags.SetCRC16()
					' The high and low CRC bytes sit at Length-3 and Length-2. For a 15-byte frame
					' they are bytes 12 and 13, and the CRC covers bytes 6 to 11 (Length-9 = 6
					' bytes).
					Dim CRCLoc1 As Byte = frameIN(frameIN.Length - 2)
					Dim CRCLoc2 As Byte = frameIN(frameIN.Length - 3)
					Dim Load(frameIN.Length - 9 - 1) As Byte
					Array.Copy(frameIN, 6, Load, 0, frameIN.Length - 3 - 6)
					Dim iCRC As Int16 = Zensys.Utils.Util.CalcCrc16(New List(Of Byte)(Load))
					If (((iCRC And &HFF00) >> 8) = CRCLoc2) And ((iCRC And &HFF) = CRCLoc1) Then
						' Output is Length-2 bytes: header bytes 0 to 4, frame(5) reduced by 4,
						' then frameIN from index 8 onward placed at index 6; for 15 bytes, source
						' bytes 8 to 14 fill indexes 6 to 12.
						ReDim tFrame(frameIN.Length - 8 + 6 - 1)
						Array.Copy(frameIN, 0, tFrame, 0, 5)
						tFrame(5) = CByte(frameIN(5) - 3 - 1)
						Array.Copy(frameIN, 8, tFrame, 6, frameIN.Length - 8)
						Return tFrame
					Else
						If gDebugLog Then Util.LogError("Bad CRC from CRC16_ENCAP frame from node " & NodeID.ToString())
						Return Nothing
					End If

				Case CommandClasses.Types.COMMAND_CLASS_MULTI_COMMAND
					ReceiveFlags.SetMultiCommand()
					Dim loc As Integer
					Dim ExtractedFrame() As Byte = Nothing
					Dim cmd As Integer
					Dim cmdCount As Byte
					Try
						' Layout: frameIN(8) holds the command count, and each command starts with
						' a length byte L followed by L bytes, beginning at index 9.
						loc = 9
						cmdCount = frameIN(8)
						For cmd = 1 To cmdCount
							If loc > frameIN.Length - 1 Then
								Util.LogError(": In processing of MULTI_CMD frame from Node " & NodeID.ToString & ", the frame reports " & cmdCount.ToString & " commands but the frame is not long enough to start processing command #" & cmd.ToString)
								Return Nothing
							End If
							' Rejects the whole frame as soon as a declared command length runs
							' past the last index.
							If (loc + frameIN(loc)) > frameIN.Length - 1 Then
								Util.LogError(": In processing of MULTI_CMD frame from Node " & NodeID.ToString & ", the frame reports " & cmdCount.ToString & " commands but the frame is not long enough to process command #" & cmd.ToString)
								Return Nothing
							End If
							' Example: L=3 at loc 9 gives a 10-byte frame with header bytes 0 to
							' 4, byte 5 = 3, payload from frameIN(10) to frameIN(12) at 6 to 8,
							' and a zero last byte; loc then moves to 13.
							ReDim ExtractedFrame(6 + frameIN(loc))
							Array.Copy(frameIN, 0, ExtractedFrame, 0, 5)
							ExtractedFrame(5) = CByte(frameIN(loc))
							Array.Copy(frameIN, loc + 1, ExtractedFrame, 6, frameIN(loc))
							loc = loc + frameIN(loc) + 1 '1 for the length
							If ExtractedFrame IsNot Nothing Then
								If ExtractedFrame.Length > 7 Then
									Dim MCCC As CommandClasses.Types = CType(ExtractedFrame(6), CommandClasses.Types)
									' A command is dispatched only if it has a nonzero command
									' byte and its class is supported or controlled per CCUse; all
									' commands share this ReceiveFlags with MultiCommand set.
									If (ExtractedFrame(7) > 0) AndAlso (CCUse.IsSupported(MCCC) Or CCUse.IsControlled(MCCC)) Then
										If gDebugLog Then Util.LogDebug(": ApplicationCommandHandler calling itself for MULTI_CMD frame " & cmd.ToString & " out of " & cmdCount.ToString & ", CC=" & MCCC.ToString & ", frame=" & Debug_Frame(ExtractedFrame))
										ApplicationCommandHandler_Real(ExtractedFrame, ReceiveFlags)
									End If
								End If
							End If
						Next
						' Nothing is returned because each command was already dispatched, so Proc
						' does not dispatch the outer frame.
						Return Nothing
					Catch ex As Exception
						Util.LogError(": Exception processing MULTI_CMD frame, Frame=" & Debug_Frame(frameIN))
						Util.LogError(": Exception processing MULTI_CMD frame, Cmd=" & cmd.ToString & " out of " & cmdCount.ToString)
						Util.LogError(": Exception processing MULTI_CMD frame, Exception=" & ex.Message)
						Return Nothing
					End Try

				Case CommandClasses.Types.COMMAND_CLASS_MULTI_CHANNEL
					' tFrame2 starts at the class byte: (0) class, (1) command, (2) source
					' endpoint, and for command 13 (3) the destination, with the payload after.
					Dim tFrame2(frameIN.Length - 7) As Byte
					Try
						Array.Copy(frameIN, 6, tFrame2, 0, frameIN.Length - 6)
					Catch : End Try
					ReceiveFlags.SetMultiChannel()
					If tFrame2 Is Nothing Then Return Nothing
					If tFrame2.Length < 3 Then Return Nothing
					' Command 9 needs only three bytes; every other command needs at least four.
					If tFrame2(1) <> 9 Then
						If tFrame2.Length < 4 Then Return Nothing
					End If

					Dim Is2GigMChanTen As Boolean = False
					' For root devices that pass the clsZwave check below, command 6 is rewritten
					' to &HD so the frame takes the command-13 path.
					If ((tFrame2(0) = CommandClasses.Types.COMMAND_CLASS_MULTI_CHANNEL) And (tFrame2(1) = 6)) Then
						'This command is the class command.
						'It will need to be separated and sent to the appropriate lower level class
						Dim RootDevice As clsZWaveDevice = Nothing
						Try
							RootDevice = gZWave.Find_Root_Device_Using_ZWave_NodeID(NodeID)
						Catch
							RootDevice = Nothing
						End Try
						If RootDevice IsNot Nothing Then
							Try
								If clsZwave.Is2GigCT100(RootDevice) Then Is2GigMChanTen = True
							Catch
							End Try
						End If
					End If

					If Is2GigMChanTen Then tFrame2(1) = &HD
					If ((tFrame2(0) = CommandClasses.Types.COMMAND_CLASS_MULTI_CHANNEL) And (tFrame2(1) = 6)) Then
						'This command is the class command.
						'It will need to be separated and sent to the appropriate lower level class
						Dim LoadFrame(tFrame2.Length - 4) As Byte
						Try
							' The payload for command 6 starts at index 3, and the endpoint is
							' tFrame2(2) unmasked.
							Array.Copy(tFrame2, 3, LoadFrame, 0, LoadFrame.Length)
						Catch ex As Exception
							Util.LogError("In ApplicationCommandHandler Creating NewLoad: " & ex.Message)
							Return Nothing
						End Try
						Try
							Dim EP As Byte = tFrame2(2)
							gZWave.NodeChangeEvent(NodeID, LoadFrame(0), mvarCTRL_Node, EP, LoadFrame, ReceiveFlags)
						Catch ex As Exception
							Util.LogError("In ApplicationCommandHandler (Multi_Instance): " & ex.Message)
						End Try
					ElseIf ((tFrame2(0) = CommandClasses.Types.COMMAND_CLASS_MULTI_CHANNEL) And (tFrame2(1) = 13)) Then
						'This command is the class command.
						'It will need to be separated and sent to the appropriate lower level class
						Dim LoadFrame(tFrame2.Length - 5) As Byte
						Try
							Array.Copy(tFrame2, 4, LoadFrame, 0, LoadFrame.Length)
						Catch ex As Exception
							Util.LogError("In ApplicationCommandHandler Creating NewLoad: " & ex.Message)
							Return Nothing
						End Try
						Try
							' The top bit is masked off, so only the low seven bits count as the
							' endpoint number.
							Dim EP As Byte = tFrame2(2) And &H7F
							gZWave.NodeChangeEvent(NodeID, LoadFrame(0), mvarCTRL_Node, EP, LoadFrame, ReceiveFlags)
						Catch ex As Exception
							Util.LogError("In ApplicationCommandHandler (Multi_Channel): " & ex.Message)
						End Try
					End If
					' Command 9 is answered with a capability report for the masked endpoint, and
					' the function then returns Nothing.
					If ((tFrame2(0) = CommandClasses.Types.COMMAND_CLASS_MULTI_CHANNEL) And (tFrame2(1) = 9)) Then
						If Not App.MULTI_CHANNEL_MULTI_CHANNEL_CAPABILITY_REPORT(NodeID, CByte(tFrame2(2) And &H7F), ReceiveFlags) Then
							Util.LogWarning("Node " & NodeID.ToString & " requested multi channel capability for endpoint " & CByte(tFrame2(2) And &H7F).ToString & " but there was an error generated in responding.")
						End If
					Else
						' Any other command, including 6 and 13 after NodeChangeEvent, returns the
						' original frame, so ApplicationCommandHandler_Real also receives it.
						Return frameIN
					End If

				Case CommandClasses.Types.COMMAND_CLASS_TRANSPORT_SERVICE
					' Transport service and security frames are only flagged here and returned
					' unchanged.
					ReceiveFlags.SetTransport()
					Return frameIN

				Case CommandClasses.Types.COMMAND_CLASS_SECURITY
					ReceiveFlags.SetSecurity()
					Return frameIN

				Case Else
					Return frameIN

			End Select

			' Reached only after the multi-channel command-9 reply.
			Return Nothing

		Catch ex As Exception
			Util.LogWarning("Exception processing received application frame for encapsulation: " & ex.Message)
		End Try

		Return Nothing

	End Function

	''' <summary>
	''' Runs until HSPI.mvarShutDown is set, handling one queued frame per pass.
	''' </summary>
	Private Sub ApplicationCommandHandler_Proc()

		Dim refFrameIN() As Byte = Nothing
		Dim refReceiveFlags As ReceiveFlags = Nothing
		Dim RefFrameOut() As Byte = Nothing

		Try


			Do Until HSPI.mvarShutDown
				If ACH_Queue IsNot Nothing Then
					If ACH_Queue.Count > 0 Then
						Try
							If Not ACH_Queue.TryDequeue(refFrameIN) Then Continue Do
						Catch
							refFrameIN = Nothing
						End Try
						If refFrameIN IsNot Nothing Then
							Try
								RefFrameOut = Nothing
								' Each frame gets its own ReceiveFlags, so flags from one frame
								' never carry over to the next.
								refReceiveFlags = New ReceiveFlags
								RefFrameOut = ApplicationCommandHandler_SetReceiveEncapsulations(refFrameIN, refReceiveFlags)
								' Frames of five bytes or fewer, and Nothing results, are dropped
								' here.
								If RefFrameOut IsNot Nothing AndAlso RefFrameOut.Length > 5 Then ApplicationCommandHandler_Real(RefFrameOut, refReceiveFlags)
							Catch ex As Exception
								Util.LogWarning("Exception handling received application frame " & Debug_Frame(refFrameIN) & ": " & ex.Message)
							End Try
						End If
					End If
				End If
				If ACH_MRE Is Nothing Then ACH_MRE = New ManualResetEvent(False)
				' When the queue is empty the event is reset and the thread waits up to 200 ms.
				' The timeout bounds the delay before shutdown is noticed, and it also covers a
				' Set that lands between the Count check and Reset.
				If ACH_Queue.Count = 0 Then
					ACH_MRE.Reset()
					ACH_MRE.WaitOne(200)
				End If
			Loop

		Catch ex As ThreadAbortException
		Catch ex As Exception
			' Any exception other than a thread abort ends the loop and the thread; the next
			' ApplicationCommandHandler call finds it dead and starts a new one.
			If gDebugLog Then
				Util.LogDebug(": Exception in Application Command Handler PROC=" & ex.Message)
			End If
		End Try
	End Sub

#End Region


End Class

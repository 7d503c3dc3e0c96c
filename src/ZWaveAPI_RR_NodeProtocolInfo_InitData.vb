' These handlers process serial frames from a Z-Wave controller for five functions: node protocol
' info, random bytes, init data, store node info, and remove or replace a failed node. Each frame
' arrives as either a Request (a callback) or a Response (a direct reply). Each handler finds the
' pending Response_Frame_Object in the shared Response table by a key of function ID and send ID,
' and drops the frame with a log line if no entry is waiting. It then fills in the frame, the
' status bytes and the Received, Complete or Error_Abort flags, and writes the object back so the
' waiting caller sees the outcome. Node data goes into LocalRoot and, when MyNetwork() returns a
' network, is also mirrored into its ZWRoot entries.
Imports Zensys.ZWave.Enums
Imports System.Web.Script.Serialization
Imports Zensys.ZWave.CommandClasses
Imports System.ComponentModel


Partial Friend Class ZWaveAPI

#Region "Callbacks"
#Region "RR_ Responses"

    ''' <summary>
    ''' Handles the controller's protocol-info reply for one node. GetNodeProtocolInfo acts as a
    ''' gate and as the send ID in the lookup key, and is cleared once a matching reply is taken.
    ''' Frame bytes 3 to 8 are read as capability, security, reserved, basic, generic and specific
    ''' type, in that order.
    ''' </summary>
    Private Sub RR_ZW_GET_NODE_PROTOCOL_INFO(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
        Try
            If GetNodeProtocolInfo = 0 Then Exit Sub
            ' The lookup key pairs this function ID with the current GetNodeProtocolInfo value.
            Dim keyResponse As ZW_ConstantsEnums.ZW_Response_Frame_Keys = ResponseKey(FUNC.ZW_GET_NODE_PROTOCOL_INFO, GetNodeProtocolInfo)
            'Response = True to indicate a response to WatchForResponse
            If Response(keyResponse) Is Nothing Then DoWait(1000)
            ' This second check follows a one-second wait, which gives the sender time to register
            ' its entry. If the entry is still missing, the frame is dropped.
            If Response(keyResponse) Is Nothing Then
                LogDebug(": ZW_GET_NODE_PROTOCOL_INFO " & RR.ToString & " received, Response not set - frame NOT processed.")
                Exit Sub
            End If

            ' Request frames for this function are only logged; only the Response branch changes
            ' any state.
            If RR = ZW_ControllerConst.RR.Request Then
                If gDebugLog Then LogDebug(": REQUEST: ZW_GET_NODE_PROTOCOL_INFO, Frame=" & Debug_Frame(Frame))
            ElseIf RR = ZW_ControllerConst.RR.Response Then
                If gDebugLog Then LogDebug(": RESPONSE: ZW_GET_NODE_PROTOCOL_INFO, Frame=" & Debug_Frame(Frame))


                Dim R As Response_Frame_Object = Response(keyResponse)
                If R IsNot Nothing Then
                    If R.FuncID = FUNC.ZW_GET_NODE_PROTOCOL_INFO Then

                        Try
                            GetNodeProtocolInfo = 0 'No more processing.
                        Catch ex As Exception
                        End Try

                        R.Frame = Frame


                        R.Received = True
                        ' The node ID comes from the pending request record, not from the received
                        ' frame.
                        Dim Node As Byte = R.Node_Affected
                        R.StatusReturn.SetNode = Node

                        ' Only a frame of at least 9 bytes holds indices 3 to 8. For a 10-byte
                        ' frame, StatusBytes receives Frame(3) through Frame(8).
                        If Frame.Length > 8 Then
                            R.StatusBytes = New Byte(5) {}
                            Array.Copy(Frame, 3, R.StatusBytes, 0, 6)
                        End If

                        ' The Try keeps a short frame from breaking processing here; only this log
                        ' line is skipped.
                        Try
                            LogDebug("ProcessNodeInfo->Node: " & Node.ToString & ", Capabilities: " & Hex(Frame(3)) & " basic: " & Frame(6).ToString & " generic: " & Frame(7).ToString)
                        Catch
                        End Try

                        ' An invalid node aborts the request. From here on, every outcome is
                        ' published under the key with send ID 0.
                        If InvalidNode(Node) Then
                            LogDebug("ProcessNodeInfo->Node: " & Node.ToString & " is invalid and is not going to be processed.")
                            R.Error_Abort = True
                            Response(ResponseKey(FUNC.ZW_GET_NODE_PROTOCOL_INFO, 0)) = R
                            Exit Sub
                        End If


                        Dim N As clsZWNetwork_V3dot0 = Nothing
                        ' If MyNetwork throws, it is treated as having no network, and only
                        ' LocalRoot is updated.
                        Try
                            N = MyNetwork()
                        Catch
                            N = Nothing
                        End Try


                        Dim validNode As Byte = Node
                        Try
                            ' If this second validity check fails, nothing is stored, yet R still
                            ' reaches Complete below.
                            If ZWave_Utils.ValidNode(validNode) Then
                                ' The root is created on demand and stamped with the controller's
                                ' home ID.
                                If LocalRoot(validNode) Is Nothing Then
                                    LocalRoot(validNode) = New clsZWaveRoot_3dot0(validNode, mvarCTRL_HomeID)
                                End If
                                If LocalRoot(validNode) Is Nothing Then
                                    LogError(": Error, ProcessNodeInfo exception - ZWRoot(Local) for " & validNode.ToString & " is Nothing.")
                                    R.Error_Abort = True
                                    Response(ResponseKey(FUNC.ZW_GET_NODE_PROTOCOL_INFO, 0)) = R
                                    Exit Sub
                                End If

                                LocalRoot(validNode).Exists = True
                                LocalRoot(validNode).Capability = Frame(3)
                                LocalRoot(validNode).Security = Frame(4)
                                LocalRoot(validNode).Reserved = Frame(5)
                                LocalRoot(validNode).BasicType = Frame(6)
                                LocalRoot(validNode).GenericType = Frame(7)
                                LocalRoot(validNode).SpecificType = Frame(8)
                                If N IsNot Nothing Then
                                    ' When the network has no root for the node, it takes the
                                    ' LocalRoot object itself. Otherwise the fields are copied
                                    ' into the existing object, so anything already holding that
                                    ' object sees the new values.
                                    If N.ZWRoot(validNode) Is Nothing Then
                                        N.ZWRoot(validNode) = LocalRoot(validNode)
                                    Else
                                        N.ZWRoot(validNode).Exists = True
                                        N.ZWRoot(validNode).Capability = LocalRoot(validNode).Capability
                                        N.ZWRoot(validNode).Security = LocalRoot(validNode).Security
                                        N.ZWRoot(validNode).Reserved = LocalRoot(validNode).Reserved
                                        N.ZWRoot(validNode).BasicType = LocalRoot(validNode).BasicType
                                        N.ZWRoot(validNode).GenericType = LocalRoot(validNode).GenericType
                                        N.ZWRoot(validNode).SpecificType = LocalRoot(validNode).SpecificType
                                    End If
                                End If

                            End If
                        Catch ex As Exception
                            LogError(": Error, ProcessNodeInfo exception - " & ex.Message)
                            R.Error_Abort = True
                            Response(ResponseKey(FUNC.ZW_GET_NODE_PROTOCOL_INFO, 0)) = R
                            Exit Sub
                        End Try

                        ' Complete is set only if R carries no abort flag, including one that may
                        ' have been left on the object before this frame.
                        If Not R.Error_Abort Then
                            R.Complete = True
                        End If

                        'Response = True to indicate a response to WatchForResponse
                        Response(ResponseKey(FUNC.ZW_GET_NODE_PROTOCOL_INFO, 0)) = R

                    End If

                End If
            End If
        Catch ex As Exception
            ' Errors outside the inner handlers are logged and swallowed. R keeps whatever flags
            ' were already set and is not written back.
            LogError(": Exception processing ZW_GET_NODE_PROTOCOL_INFO/" & RR.ToString & "=" & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Parses the random-number reply. Frame(3) is the return flag, Frame(4) the byte count N, and
    ''' Frame(5) onward the N random bytes. Every failure path clears RandomBuffer, sets Error_Abort
    ''' and publishes R.
    ''' </summary>
    Private Sub RR_ZW_GET_RANDOM(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
        Try
            'From ZW_random_api.c
            'Response Frame Format
            'Description	 Length	FuncID	Status bResult RandomNumber Checksum 
            'Value(Byte)	  5	        0x1C	Byte 1	    Byte 2	        Byte 0 	 Byte3


            If Response(ResponseKey(FUNC.ZW_GET_RANDOM, 0)) Is Nothing Then
                LogDebug(": ZW_GET_RANDOM " & RR.ToString & " received, Response not set - frame NOT processed.")
                Exit Sub
            End If

            If RR = ZW_ControllerConst.RR.Request Then
                If gDebugLog Then LogDebug(": REQUEST: ZW_GET_RANDOM, Frame=" & Debug_Frame(Frame))
            ElseIf RR = ZW_ControllerConst.RR.Response Then
                If gDebugLog Then LogDebug(": RESPONSE: ZW_GET_RANDOM, Frame=" & Debug_Frame(Frame))

                Dim R As Response_Frame_Object = Response(ResponseKey(FUNC.ZW_GET_RANDOM, 0))
                If R IsNot Nothing Then
                    If R.FuncID = FUNC.ZW_GET_RANDOM Then

                        R.Frame = Frame
                        R.Received = True

                        ' R.Frame and Received are set before this check, so a missing frame still
                        ' reads as received, but aborted.
                        If Frame Is Nothing Then
                            LogDebug("ZW_RANDOM Failed - buffer was nothing.")
                            RandomBuffer = Nothing
                            R.Error_Abort = True
                            Response(ResponseKey(FUNC.ZW_GET_RANDOM, 0)) = R
                            Exit Sub
                        End If

                        ' The header must reach index 4 so that both the return flag and the byte
                        ' count can be read.
                        If Frame.Length < 5 Then
                            'length is 5 - length, func, status, bresult, number of bytes
                            LogDebug("ZW_RANDOM Failed - buffer length was too short.")
                            RandomBuffer = Nothing
                            R.Error_Abort = True
                            Response(ResponseKey(FUNC.ZW_GET_RANDOM, 0)) = R
                            Exit Sub
                        End If
                        R.StatusReturn.Retrn = Frame(3)
                        ' The return flag comes from Retrn; a false value means the controller
                        ' declined to generate bytes.
                        If R.StatusReturn.GET_RANDOM_Return = False Then
                            LogDebug("ZW_RANDOM Failed - False indicated from controller: " & Hex(Frame(3)))
                            RandomBuffer = Nothing
                            R.Error_Abort = True
                            Response(ResponseKey(FUNC.ZW_GET_RANDOM, 0)) = R
                            Exit Sub
                        End If
                        R.StatusReturn.Status = Frame(4)
                        ' A byte count of zero is rejected before any buffer is sized from it.
                        If R.StatusReturn.GET_RANDOM_Status < 1 Then
                            LogDebug("ZW_RANDOM Failed - Number of bytes generated invalid: " & Hex(Frame(4)))
                            RandomBuffer = Nothing
                            R.Error_Abort = True
                            Response(ResponseKey(FUNC.ZW_GET_RANDOM, 0)) = R
                            Exit Sub
                        End If
                        'first 5 bytes plus the checksum isn't part of the number of bytes...
                        If Frame.Length < R.StatusReturn.GET_RANDOM_Status + 6 Then
                            'Beware of zero based frame against single based length...
                            'length should pass the checksum (with offset), 5 bytes and the N bytes.

                            LogDebug("ZW_RANDOM Failed - Number of bytes generated was not in the frame: " & Hex(Frame(4)) & " called for, frame length = " & (Frame.Length - 4).ToString)
                            RandomBuffer = Nothing
                            R.Error_Abort = True
                            Response(ResponseKey(FUNC.ZW_GET_RANDOM, 0)) = R
                            Exit Sub
                        End If

                        ReDim RandomBuffer(R.StatusReturn.GET_RANDOM_Status - 1)
                        'Copies the bytes to the buffer result at offset 5.
                        Try
                            ' The length check above guarantees Frame.Length is at least N + 6.
                            ' For N = 8, a 14-byte frame holds the header at 0 to 4, the data at 5
                            ' to 12 and the checksum at 13, so Frame(5) to Frame(12) are copied.
                            ReDim R.StatusBytes(R.StatusReturn.GET_RANDOM_Status - 1)
                            Array.Copy(Frame, &H5, R.StatusBytes, 0, R.StatusReturn.GET_RANDOM_Status)
                            ' RandomBuffer is pointed at the same array as R.StatusBytes, so both
                            ' expose identical bytes.
                            RandomBuffer = R.StatusBytes
                        Catch ex As Exception
                            LogDebug("ZW_RANDOM Failed - Copying buffer exception: " & ex.Message)
                            RandomBuffer = Nothing
                            R.Error_Abort = True
                            Response(ResponseKey(FUNC.ZW_GET_RANDOM, 0)) = R
                            Exit Sub
                        End Try

                        ' Complete is reached only after every length and status check has passed
                        ' and the copy has succeeded.
                        R.Complete = True
                        'Response = True to indicate a response to WatchForResponse
                        Response(ResponseKey(FUNC.ZW_GET_RANDOM, 0)) = R

                    End If

                End If
            End If
        Catch ex As Exception
            LogError(": Exception processing ZW_GET_RANDOM/" & RR.ToString & "=" & ex.Message)
        End Try

    End Sub

	 ''' <summary>
	 ''' Parses the init-data reply. Frame(5) is the length of a node bitmap that starts at index 6,
	 ''' and each set bit marks a node, numbered from 1. The handler marks each listed node as
	 ''' existing, resets every unlisted node, counts the nodes, and records the serial API version
	 ''' and the chip type and version.
	 ''' </summary>
	 Private Sub RR_SERIAL_API_GET_INIT_DATA(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
		 Try

			 If Response(ResponseKey(FUNC.SERIAL_API_GET_INIT_DATA, 0)) Is Nothing Then
				 LogDebug(": SERIAL_API_GET_INIT_DATA " & RR.ToString & " received, Response not set - frame NOT processed.")
				 Exit Sub
			 End If

			 If RR = ZW_ControllerConst.RR.Request Then
				 If gDebugLog Then LogDebug(": REQUEST: SERIAL_API_GET_INIT_DATA, Frame=" & Debug_Frame(Frame))
			 ElseIf RR = ZW_ControllerConst.RR.Response Then
				 If gDebugLog Then LogDebug(": RESPONSE: SERIAL_API_GET_INIT_DATA, Frame=" & Debug_Frame(Frame))


				 Dim R As Response_Frame_Object = Response(ResponseKey(FUNC.SERIAL_API_GET_INIT_DATA, 0))
				 If R IsNot Nothing Then
					 If R.FuncID = FUNC.SERIAL_API_GET_INIT_DATA Then

						 R.Frame = Frame

						 Dim N As clsZWNetwork_V3dot0 = Nothing
						 Try
							 N = MyNetwork()
						 Catch
							 N = Nothing
						 End Try

						 Dim ZWStuff As clsZWDataManager.clsZWStuff = Nothing
						 If N IsNot Nothing Then ZWStuff = N.GetStuff

						 Dim NodeBooleanNew As Boolean = False
						 Dim CTRL_AnyNodeNew As Boolean = False
						 Try


							 If Frame(5) > 0 AndAlso Frame.Length > 35 Then 'v5 only
								 If gDebugLog Then
									 LogDebug(": SerialAPI Info: " & Debug_Frame(Frame))
								 End If

								 CTRL_SerialAPIVersion = Frame(3)

								 If Frame.Length > 36 Then ' V5 only
									 mvarChipType = CType(Frame(35), ChipTypes)
									 mvarChipVersion = Frame(36)
								 End If

								 ' The count is rebuilt from scratch on every reply.
								 CTRL_NodeCountLocal = 0
								 Dim TotalBytes As Integer = Frame(5)
								 Dim Value As Byte
								 Dim Mask As Byte
								 Dim NodeN As Integer = 1
								 ' Bits are read lowest first. A first byte of &H05 marks nodes 1
								 ' and 3, and NodeN advances once per bit, across all bytes.
								 For I As Integer = 0 To TotalBytes - 1
									 Value = Frame(6 + I)
									 Mask = 1
									 For J As Integer = 0 To 7
										 Try
											 If (Value And Mask) > 0 Then
												 NodeBooleanNew = False
												 LogDebug("Node " & NodeN.ToString() & " on  exists.")

												 ' A node counts as new when its root had to be
												 ' created, or when it previously was not marked as
												 ' existing.
												 If LocalRoot(NodeN) Is Nothing Then
													 LocalRoot(NodeN) = New clsZWaveRoot_3dot0(CByte(NodeN), CTRL_HomeIDRaw)
													 NodeBooleanNew = True
												 End If
												 If LocalRoot(NodeN) IsNot Nothing Then
													 If LocalRoot(NodeN).Exists = False Then NodeBooleanNew = True
													 LocalRoot(NodeN).Exists = True
												 End If

												 CTRL_NodeCountLocal += 1
												 If NodeBooleanNew Then CTRL_AnyNodeNew = True
											 Else
												 ' A clear bit replaces any existing root with a
												 ' fresh one marked not existing, which discards what
												 ' was stored for that node. Failures are ignored.
												 Try
													 LocalRoot(NodeN) = New clsZWaveRoot_3dot0(CByte(NodeN), CTRL_HomeIDRaw)
													 LocalRoot(NodeN).Exists = False
												 Catch
												 End Try
											 End If

										 Catch ex As Exception
											 ' The per-bit Catch keeps the loop going, so NodeN
											 ' stays aligned with the bit position after a
											 ' failure.
											 LogDebug("Exception setting node " & NodeN.ToString & " to EXISTS: " & ex.Message)
										 End Try
										 NodeN += 1
										 ' The J < 7 guard stops the mask from doubling to 256,
										 ' which would overflow CByte.
										 If J < 7 Then Mask = CByte(Mask * 2)
									 Next
								 Next

								 ' The network's node list is refreshed only when at least one
								 ' node newly appeared.
								 If CTRL_AnyNodeNew Then
									 If MyNetwork() IsNot Nothing Then
										 MyNetwork().UpdateNodeList()
										 Dim Total As Integer = MyNetwork().NodeCount
									 End If
								 End If

							 Else
								 ' For a zero bitmap length or a frame of 36 bytes or fewer, chip
								 ' type and version are read from indices 6 and 7 instead.
								 If Frame.Length > 7 Then
									 mvarChipType = CType(Frame(6), ChipTypes)
									 mvarChipVersion = Frame(7)
								 End If
							 End If
						 Catch ex As Exception
							 LogError(": ----- Exception in ProcessInitData: " & ex.Message)
						 End Try

						 ' Received and Complete are set even if the parsing Try threw; this
						 ' handler never sets Error_Abort.
						 R.Received = True
						 R.Complete = True
						 'Response = True to indicate a response to WatchForResponse
						 Response(ResponseKey(FUNC.SERIAL_API_GET_INIT_DATA, 0)) = R


					 End If
				 End If
			 End If
		 Catch ex As Exception
			 LogError(": Exception processing SERIAL_API_GET_INIT_DATA/" & RR.ToString & "=" & ex.Message)
		 End Try

	 End Sub


    ''' <summary>
    ''' Handles store-node-info frames. Response frames are looked up with STORE_NODEINFO_FuncID as
    ''' the send ID, and Request frames with the byte at index 3. A Response moves R to Complete or
    ''' Error_Abort according to its return flag. A Request only records Frame(3) as the status and
    ''' marks R as received.
    ''' </summary>
    Private Sub RR_ZW_STORE_NODEINFO(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
        Try
            Dim keyResponse As ZW_ConstantsEnums.ZW_Response_Frame_Keys = Nothing
            keyResponse.FuncID = FUNC.ZW_STORE_NODEINFO
            If RR = ZW_ControllerConst.RR.Response Then
                keyResponse.SendID = STORE_NODEINFO_FuncID
            Else
                keyResponse.SendID = Frame(3)
            End If

            If Response(keyResponse) Is Nothing Then
                If gDebugLog = True Then
                    LogDebug(": STORE_NODEINFO " & RR.ToString & " received, Response not set - frame NOT processed.")
                End If
                Exit Sub
            End If

            If RR = ZW_ControllerConst.RR.Request Then
                If gDebugLog Then LogDebug(": REQUEST: STORE_NODEINFO, Frame=" & Debug_Frame(Frame))
                Dim R As Response_Frame_Object = Response(keyResponse)
                If R IsNot Nothing AndAlso R.FuncID = FUNC.ZW_STORE_NODEINFO Then
                    R.Frame = Frame
                    R.Received = True
                    ' A Request sets neither Complete nor Error_Abort, so the waiter's outcome
                    ' depends on the Response branch.
                    R.StatusReturn.Status = Frame(3)
                    Response(keyResponse) = R
                End If

			 ElseIf RR = ZW_ControllerConst.RR.Response Then

				 If gDebugLog Then LogDebug(": RESPONSE: STORE_NODEINFO, Frame=" & Debug_Frame(Frame))
				 Dim R As Response_Frame_Object = Response(keyResponse)
				 If R IsNot Nothing AndAlso R.FuncID = FUNC.ZW_STORE_NODEINFO Then

					 R.Frame = Frame

					 R.StatusReturn.Retrn = Frame(3)
					 ' A true return marks success; any other value aborts the request.
					 If R.StatusReturn.STORE_NODE_INFO_Return Then
						 R.Complete = True
						 'Response = True to indicate a response to WatchForResponse
					 Else
						 R.Error_Abort = True
					 End If
					 Response(keyResponse) = R

				End If

			 End If
        Catch ex As Exception
            LogError(": Exception processing STORE_NODEINFO/" & RR.ToString & "=" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Serves both remove-failed-node and replace-failed-node; the Replace flag chooses which
    ''' function ID forms the key. Response frames carry a return code in Frame(3), and Request
    ''' callbacks carry the progress status in Frame(4).
    ''' </summary>
    Private Sub RR_ZW_REMOVE_FAILED_NODE_ID(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte, ByVal Replace As Boolean)
		' 97 
		'From ZWCallback
        'Case &H61  '/*Callback function returns status of ZW_RemoveFailedNode() request.*/
        ' Status = func Node remove status
        'NodeID = callback Node failed ID. 
        'Name
        'ZW_REMOVE_FAILED_NODE_ID , ZW_REPLACE_FAILED_NODE_ID - ControllerChange 
        'Labels: Remove Failed Node ID, Replace Failed Node ID 
        'Request
        'Return response: True
        'Description
        'Attempts to remove a failed Z-Wave node from the routing and application layer configuration in the PC Controller. 
        ' 99
        'Note	Command class	Value Type	Id	NumBytes	From/To Controller	Reply
        '				Function ZW_REMOVE_FAILED_NODE_ID 
        'bNodeID	N/A	BYTE 	0x61 	1	To 	Yes
        'pCallback	N/A	VOID_CALLBACKFUNC 	 	 	 	 


        Try
            Dim keyResponse As ZW_ConstantsEnums.ZW_Response_Frame_Keys = Nothing
            If Replace Then
                keyResponse.FuncID = FUNC.ZW_REPLACE_FAILED_NODE
                If RR = ZW_ControllerConst.RR.Response Then
                    ' In both modes, a Response is keyed by REMOVE_FAILED_NODE_FuncID as the send
                    ' ID.
                    keyResponse.SendID = REMOVE_FAILED_NODE_FuncID
                Else
                    ' If Frame(3) cannot be read, SendID keeps its initial value, and the lookup
                    ' below decides whether the frame is processed.
                    Try
                        keyResponse.SendID = Frame(3)
                    Catch ex As Exception
                    End Try
                End If
            Else
                keyResponse.FuncID = FUNC.ZW_REMOVE_FAILED_NODE_ID
                If RR = ZW_ControllerConst.RR.Response Then
                    keyResponse.SendID = REMOVE_FAILED_NODE_FuncID
                Else
                    Try
                        keyResponse.SendID = Frame(3)
                    Catch ex As Exception
                    End Try
                End If
            End If

            If Response(keyResponse) Is Nothing Then
                LogDebug(": ZW_REMOVE_FAILED_NODE_ID " & RR.ToString & " received, Response not set - frame NOT processed.")
                Exit Sub
            End If

            Dim R As Response_Frame_Object = Response(keyResponse)
            If R IsNot Nothing Then

                If RR = ZW_ControllerConst.RR.Response Then

                    If gDebugLog Then LogDebug(": RESPONSE: ZW_REMOVE(REPLACE)_FAILED_NODE_ID, Frame=" & Debug_Frame(Frame))

                    ' Either function ID is accepted here, whichever mode built the key.
                    If R.FuncID = FUNC.ZW_REMOVE_FAILED_NODE_ID Or R.FuncID = FUNC.ZW_REPLACE_FAILED_NODE Then
                        R.Frame = Frame
                        R.StatusReturn.Retrn = Frame(3)
                        ' Return codes not listed below leave Complete and Error_Abort unchanged
                        ' and only mark R as received.
                        Select Case R.StatusReturn.REMOVE_FAILED_NODE_Return
                            ' The removal has started: R is neither completed nor aborted, so the
                            ' caller keeps waiting for the callback status.
                            Case ZW_ControllerConst.REMOVE_FAILED_NODE_return.ZW_FAILED_NODE_REMOVE_STARTED

                            Case ZW_ControllerConst.REMOVE_FAILED_NODE_return.ZW_NOT_PRIMARY_CONTROLLER
                                'The node is not a controller or has no node information
                                LogError(": Node " & R.Node_Affected.ToString & " was not removed because the interface  is not a PRIMARY CONTROLLER.")
                                R.Error_Abort = True
                            Case ZW_ControllerConst.REMOVE_FAILED_NODE_return.ZW_NO_CALLBACK_FUNCTION
                                'The command has never been called
                                LogError(": Node " & R.Node_Affected.ToString & " was not removed because the FuncID was not set.")
                                R.Error_Abort = True
                            ' A node the controller no longer knows is treated as a success, with
                            ' Status forced to 1.
                            Case ZW_ControllerConst.REMOVE_FAILED_NODE_return.ZW_FAILED_NODE_NOT_FOUND
                                'The node ID is not in the PC Z-Wave Controller
                                LogWarning("Node " & R.Node_Affected.ToString & " was not removed because the interface  does not have that node in its memory. (It may already be removed.)")
                                'Assume OK
                                R.StatusReturn.Status = 1
                                R.Complete = True
                            Case ZW_ControllerConst.REMOVE_FAILED_NODE_return.ZW_FAILED_NODE_REMOVE_PROCESS_BUSY
                                'The process of removing a node is already occurring
                                LogError(": Node " & R.Node_Affected.ToString & " was not removed because the interface  is BUSY with another removal.")
                                ' When the controller is busy, the running remove protocol is
                                ' terminated before the request is aborted.
                                RemoveProtocolTerminate()
                                R.Error_Abort = True
                            Case ZW_ControllerConst.REMOVE_FAILED_NODE_return.ZW_FAILED_NODE_REMOVE_FAIL
                                'The node ID is not in the PC Z-Wave Controller - RemoveNodeID() --ALSO-- if the node passes the NOP_Power and does not acknowledge or whatever
                                LogError(": Node " & R.Node_Affected.ToString & " was not removed because the interface  is either busy, or the node responded and is therefore no longer failing.")
                                R.Error_Abort = True
                        End Select
                        ' R is marked as received after the switch, whichever case matched.
                        R.Received = True
                        Response(keyResponse) = R
                    End If
                ElseIf RR = ZW_ControllerConst.RR.Request Then

                    If gDebugLog Then LogDebug(": REQUEST: ZW_REMOVE(REPLACE)_FAILED_NODE_ID, Frame=" & Debug_Frame(Frame))
                    If R.FuncID = FUNC.ZW_REMOVE_FAILED_NODE_ID Or R.FuncID = FUNC.ZW_REPLACE_FAILED_NODE Then
                        R.Frame = Frame
                        R.Received = True
                        ' A callback of 4 bytes or fewer carries no status; R is then only marked
                        ' as received.
                        If Frame.Length > 4 Then
                            R.StatusReturn.Status = Frame(4)
                            ' Removed, replace-waiting and replace-done complete the request. Node
                            ' OK, not removed and replace failed abort it. Other statuses leave
                            ' both flags unchanged.
                            Select Case R.StatusReturn.REMOVE_FAILED_NODE_Status
                                Case ZW_ControllerConst.REMOVE_FAILED_NODE_Status.ZW_NODE_OK
                                    LogWarning("Node " & R.Node_Affected.ToString & " was not removed because it is working properly.")
                                    R.Error_Abort = True
                                Case ZW_ControllerConst.REMOVE_FAILED_NODE_Status.ZW_FAILED_NODE_REMOVED
                                    LogInfo("Node " & R.Node_Affected.ToString & " was removed from interface " & gFriendlyName & ".")
                                    R.Complete = True
                                Case ZW_ControllerConst.REMOVE_FAILED_NODE_Status.ZW_FAILED_NODE_NOT_REMOVED
                                    LogError("Node " & R.Node_Affected.ToString & " was not removed because the removal process could not complete.")
                                    R.Error_Abort = True
                                Case ZW_ControllerConst.REMOVE_FAILED_NODE_Status.ZW_FAILED_NODE_REPLACE   'Add this new node before removing old
                                    LogInfo("Node " & R.Node_Affected.ToString & " was removed, now waiting for new node...")
                                    R.Complete = True
                                Case ZW_ControllerConst.REMOVE_FAILED_NODE_Status.ZW_FAILED_NODE_REPLACE_DONE
                                    LogInfo(": Node " & R.Node_Affected.ToString & " was replaced successfully.")
                                    R.Complete = True
                                Case ZW_ControllerConst.REMOVE_FAILED_NODE_Status.ZW_FAILED_NODE_REPLACE_FAILED
                                    LogInfo(": Node " & R.Node_Affected.ToString & " was not replaced, replace procedure failed.")
                                    R.Error_Abort = True
                            End Select
                        End If
                        ' R is published for every matching Request, whether or not a status byte
                        ' was present.
                        Response(keyResponse) = R
                    End If
                End If
            End If
        Catch ex As Exception
            LogError(": Exception processing ZW_REMOVE(REPLACE)_FAILED_NODE_ID/" & RR.ToString & "=" & ex.Message)
        End Try
    End Sub

#End Region

#End Region 'Callbacks


End Class

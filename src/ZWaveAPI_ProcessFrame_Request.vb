Partial Class ZWaveAPI
#Region "Properties"

#End Region
#Region " outgoing messages "
    ''' <summary>
    ''' This command is used to: •	Add a node to the network •	Remove a node from the network
    ''' </summary>
    Private Sub RR_ZW_SET_LEARN_MODE(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
        Try
            Dim FrameKey As New ZW_ConstantsEnums.ZW_Response_Frame_Keys
            Dim Func1 As Byte
            If Frame IsNot Nothing AndAlso Frame.Length > 3 Then
                Func1 = Frame(3)
            End If
            FrameKey = ResponseKey(Zensys.ZWave.Enums.FUNC.ZW_SET_LEARN_MODE, Func1)
            ' Frames are handled only while a pending Response entry exists for this function and
            ' callback byte. Otherwise the frame is logged and dropped.
            If Response(FrameKey) Is Nothing Then
                LogDebug(": ZW_SET_LEARN_MODE " & RR.ToString & " received, Response not set - frame NOT processed.")
                Exit Sub
            End If
            Select Case RR
                Case ZW_ControllerConst.RR.Request
                    If gDebugLog Then
                        LogDebug(": REQUEST: ZW_SET_LEARN_MODE, Frame=" & Debug_Frame(Frame))
                    End If


                    Dim FrameObject As Response_Frame_Object = Response(FrameKey)
                    If FrameObject Is Nothing Then
                        Exit Sub
                    End If
                    If FrameObject.FuncID <> Zensys.ZWave.Enums.FUNC.ZW_SET_LEARN_MODE Then
                        Exit Sub
                    End If
                    FrameObject.Frame = Frame
                    FrameObject.Received = True
                    'byte 3=function
                    'byte 4=status

                    FrameObject.StatusReturn.Status = Frame(4)

                    ' Only DONE sets Complete, with the new node id from Frame(5). Only FAILED
                    ' sets Error_Abort. DELETED and STARTED leave both flags alone, but Received
                    ' is already True.
                    Select Case FrameObject.StatusReturn.LEARN_MODE_Status
                        Case ZW_ControllerConst.LEARN_MODE_Status.LEARN_MODE_DONE
                            FrameObject.Complete = True
                            FrameObject.StatusReturn.SetNode = Frame(5)
                        Case ZW_ControllerConst.LEARN_MODE_Status.LEARN_MODE_DELETED
                        Case ZW_ControllerConst.LEARN_MODE_Status.LEARN_MODE_FAILED
                            FrameObject.Error_Abort = True
                        Case ZW_ControllerConst.LEARN_MODE_Status.LEARN_MODE_STARTED

                    End Select
                    ' Written back under the same key it was read from.
                    Response(FrameKey) = FrameObject

                Case ZW_ControllerConst.RR.Response
                    If gDebugLog Then
                        LogDebug(": RESPONSE: ZW_SET_LEARN_MODE, Frame=" & Debug_Frame(Frame))
                    End If
            End Select

        Catch ex As Exception
            LogError(": Exception processing ZW_SET_LEARN_MODE/" & RR.ToString & "=" & ex.Message)
        End Try
    End Sub
	Private Sub RR_ZW_SendSUCID(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
		Try
			Dim FrameKey As New ZW_ConstantsEnums.ZW_Response_Frame_Keys
			Dim Func1 As Byte
			If Frame IsNot Nothing AndAlso Frame.Length > 3 Then
				Func1 = Frame(3)
			End If
			FrameKey = ResponseKey(Zensys.ZWave.Enums.FUNC.ZW_SEND_SUC_ID, Func1)
			' Frames are handled only while a pending Response entry exists for this function and
			' callback byte. Otherwise the frame is logged and dropped.
			If Response(FrameKey) Is Nothing Then
				LogDebug(": ZW_SendSUCID " & RR.ToString & " received, Response not set - frame NOT processed.")
				Exit Sub
			End If
			Dim FrameObject As Response_Frame_Object = Response(FrameKey)
			If FrameObject Is Nothing Then
				Exit Sub
			End If
			Select Case RR
				Case ZW_ControllerConst.RR.Request
					If gDebugLog Then
						LogDebug(": REQUEST: ZW_SendSUCID, Frame=" & Debug_Frame(Frame))
					End If
					If FrameObject.FuncID <> Zensys.ZWave.Enums.FUNC.ZW_SEND_SUC_ID Then
						Exit Sub
					End If
					'frame byte 0=SOF
					'frame byte 1=Frame Length
					'frame byte 2=function
					'frame byte 3=sucid
					'frame byte 4=Status 

					FrameObject.Frame = Frame
					FrameObject.StatusReturn.Status = Frame(4)

					' On the callback, Received is set only on success. A failed transmit sets
					' Error_Abort alone.
					If FrameObject.StatusReturn.SendSUCID_Status = ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_OK Then
						'The sucid was successfully transmitted to the nodeId given as parameter to ZW_SendSUCID
						FrameObject.Received = True
						FrameObject.Complete = True
					Else
						FrameObject.Error_Abort = True
					End If

					' Written back under the same key it was read from.
					Response(FrameKey) = FrameObject
				Case ZW_ControllerConst.RR.Response
					'frame byte 0=SOF
					'frame byte 1=Frame Length
					'frame byte 2=function
					'frame byte 3=0=Failed, 1=SUCCESS

					If gDebugLog Then
						LogDebug(": RESPONSE: ZW_SendSUCID, Frame=" & Debug_Frame(Frame))
					End If

					If FrameObject.FuncID = Zensys.ZWave.Enums.FUNC.ZW_SEND_SUC_ID Then
						' In the immediate response, Frame(3) is the accept flag. Received is set
						' only when it reads as success, and otherwise Error_Abort is set.
						FrameObject.StatusReturn.Retrn = Frame(3)

						If FrameObject.StatusReturn.SendSUCID_Return = True Then
							FrameObject.Received = True
						Else
							FrameObject.Error_Abort = True
						End If
						Response(FrameKey) = FrameObject
					End If

			End Select

		Catch ex As Exception
			LogError(": Exception processing ZW_SendSUCID/" & RR.ToString & "=" & ex.Message)
		End Try
	End Sub

    Private Sub RR_ZW_SET_DEFAULT(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
        Try
            'NO CALLBACK
            'Close the network and reset to default
            'This command causes the controller and all devices in the network to be reset to their factory default setting, thereby being completely removed from the network.
            'This command must only be used by the primary controller.
            'The callback function is called to indicate that the new system has been established, and will not start transmission of any data until the operation is complete.

            'when resetcontroller executes, it causes this command:
            'frame byte 0=SOF
            'frame byte 1=Frame Length
            'frame byte 2=function
            'frame byte 3=69 ff

            Dim FrameObject As Response_Frame_Object

            ' The key for this function always uses the fixed value 69, not a byte from the frame.
            ' With no pending entry, ResetNodes still runs for a Request or a Response frame, and
            ' nothing else happens.
            If Response(ResponseKey(Zensys.ZWave.Enums.FUNC.ZW_SET_DEFAULT, 69)) Is Nothing Then
                ResetNodes()
                Exit Sub
            End If
            If RR = ZW_ControllerConst.RR.Request Then
                If gDebugLog Then
                    LogDebug(": REQUEST: ZW_SET_DEFAULT, Frame=" & Debug_Frame(Frame))
                End If


                FrameObject = Response(ResponseKey(Zensys.ZWave.Enums.FUNC.ZW_SET_DEFAULT, 69))
                If FrameObject Is Nothing Then
                    Exit Sub
                End If
                If FrameObject.FuncID <> Zensys.ZWave.Enums.FUNC.ZW_SET_DEFAULT Then
                    Exit Sub
                End If
                FrameObject.Frame = Frame
                FrameObject.Received = True
                FrameObject.Complete = True
                ' ResetNodes runs after the pending object is marked Received and Complete, and
                ' before it is written back.
                ResetNodes()
                Response(ResponseKey(Zensys.ZWave.Enums.FUNC.ZW_SET_DEFAULT, 69)) = FrameObject


            ElseIf RR = ZW_ControllerConst.RR.Response Then
                'no action
                If gDebugLog Then
                    LogDebug(": RESPONSE: ZW_SET_DEFAULT, Frame=" & Debug_Frame(Frame))
                End If
            End If

        Catch ex As Exception
            LogError(": Exception processing ZW_SET_DEFAULT/" & RR.ToString & "=" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Controller Change mode, used only by controller connected as a secondary to an existing network.
    ''' </summary>
    ''' <param name="RR"></param>
    ''' <param name="Frame"></param>
    ''' <remarks></remarks>
    Private Sub RR_ZW_CONTROLLER_CHANGE(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
        Try
            Dim Func1 As Byte = 0
            If Frame IsNot Nothing AndAlso Frame.Length > 3 Then Func1 = Frame(3)
            Dim FrameKey As ZW_ConstantsEnums.ZW_Response_Frame_Keys = ResponseKey(Zensys.ZWave.Enums.FUNC.ZW_CONTROLLER_CHANGE, Func1)
            ' Frames are handled only while a pending Response entry exists for this function and
            ' callback byte. Otherwise the frame is logged and dropped.
            If Response(FrameKey) Is Nothing Then
                LogDebug(": ZW_CONTROLLER_CHANGE " & RR.ToString & " received, Response not set - frame NOT processed.")
                Exit Sub
            End If
            Select Case RR
                Case ZW_ControllerConst.RR.Request
                    If gDebugLog Then
                        LogDebug(": REQUEST: ZW_CONTROLLER_CHANGE, Frame=" & Debug_Frame(Frame))
                    End If

                    Dim FrameObject As Response_Frame_Object = Response(FrameKey)
                    If FrameObject Is Nothing Then
                        Exit Sub
                    End If
                    If FrameObject.FuncID <> Zensys.ZWave.Enums.FUNC.ZW_CONTROLLER_CHANGE Then
                        Exit Sub
                    End If
                    FrameObject.Frame = Frame
                    'byte 3=function
                    'byte 4=status
                    'byte 5=node
                    'byte 6=statusbytes length
                    'byte 7-last=statusbytes

                    FrameObject.StatusReturn.Status = Frame(4)
                    ' Frame(3) is the callback byte that was also used to build FrameKey. It is
                    ' kept in Retrn next to the status from Frame(4).
                    FrameObject.StatusReturn.Retrn = Frame(3)
                    FrameObject.Received = True
                    ' Received is set for every status. Only DONE sets Complete and the affected
                    ' node from Frame(5).
                    If FrameObject.StatusReturn.CONTROLLER_CHANGE_Status = ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_DONE Then
                        FrameObject.Node_Affected = Frame(5)
                        FrameObject.StatusReturn.SetNode = Frame(5)
                        FrameObject.Complete = True
                    ElseIf FrameObject.StatusReturn.CONTROLLER_CHANGE_Status = ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_ADDING_CONTROLLER Then
                        If Frame.Length > 5 Then
                            FrameObject.StatusReturn.SetNode = Frame(5)
                            FrameObject.Node_Affected = Frame(5)
                        End If
                        If Frame.Length > 6 Then
                            If Frame(6) > 0 Then
                                Try
                                    ' StatusBytes is sized from the count in Frame(6), and the
                                    ' bytes are taken from position 7. A count of 3 copies
                                    ' Frame(7) through Frame(9). If the frame is shorter than the
                                    ' count, the copy throws and the error is ignored, so
                                    ' StatusBytes keeps its new size with zeros.
                                    ReDim FrameObject.StatusBytes(0 To Frame(6) - 1)
                                    Array.Copy(Frame, 7, FrameObject.StatusBytes, 0, Frame(6))
                                Catch ex As Exception
                                End Try
                            End If
                        End If
                        If FrameObject.StatusReturn.CONTROLLER_CHANGE_Status = ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_ADDING_CONTROLLER Then
                            FrameObject.StatusReturn.CONTROLLER_CHANGE_Adding_Controller = True
                        End If
                    ElseIf FrameObject.StatusReturn.CONTROLLER_CHANGE_Status = ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_PROTOCOL_DONE Then
                        ' Adding_Controller is set by an earlier ADDING_CONTROLLER callback on the
                        ' same object. Only then is the replication status marked started. Both
                        ' branches then call ControllerChangeProtocolWaitForFinish.
                        If FrameObject.StatusReturn.CONTROLLER_CHANGE_Adding_Controller Then
                            m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_STARTED
                            ControllerChangeProtocolWaitForFinish(Func1)
                        Else
                            ControllerChangeProtocolWaitForFinish(Func1)
                        End If
                    End If


                    ' Written back under the same key it was read from, for every status.
                    Response(FrameKey) = FrameObject


                Case ZW_ControllerConst.RR.Response
                    If gDebugLog Then
                        LogDebug(": RESPONSE: ZW_CONTROLLER_CHANGE, Frame=" & Debug_Frame(Frame))
                    End If
            End Select

        Catch ex As Exception
            LogError(": Exception processing ZW_CONTROLLER_CHANGE/" & RR.ToString & "=" & ex.Message)
        End Try
    End Sub


#End Region

#Region " incoming messages "
    Private Sub RR_ZW_GET_CONTROLLER_CAPABILITIES(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
        Try
            ' The lookup uses callback byte 0, and this handler acts only on the Response frame. A
            ' Request frame is only logged.
            If Response(ResponseKey(Zensys.ZWave.Enums.FUNC.ZW_GET_CONTROLLER_CAPABILITIES, 0)) Is Nothing Then
                LogDebug(": ZW_GET_CONTROLLER_CAPABILITIES " & RR.ToString & " received, Response not set - frame NOT processed.")
                Exit Sub
            End If
            If RR = ZW_ControllerConst.RR.Request Then
                If gDebugLog Then
                    LogDebug(": REQUEST: ZW_GET_CONTROLLER_CAPABILITIES, Frame=" & Debug_Frame(Frame))
                End If

            ElseIf RR = ZW_ControllerConst.RR.Response Then
                If gDebugLog Then
                    LogDebug(": RESPONSE: ZW_GET_CONTROLLER_CAPABILITIES, Frame=" & Debug_Frame(Frame))
                End If
                Dim FrameObject As Response_Frame_Object
                FrameObject = Response(ResponseKey(Zensys.ZWave.Enums.FUNC.ZW_GET_CONTROLLER_CAPABILITIES, 0))
                If FrameObject Is Nothing Then
                    Exit Sub
                End If
                If FrameObject.FuncID <> Zensys.ZWave.Enums.FUNC.ZW_GET_CONTROLLER_CAPABILITIES Then Exit Sub
                FrameObject.Frame = Frame
                ' frame length byte 3=CAPS value

                ' Below is a mish-mash of conflicting info...

                ' if it is false then ALL other nodes are primary controllers, if this bit is true there is only one primary
                ' It indicates whether the adding of a new node has been preceded by the backup of an SUC/SIS - if SUC/SIS has been backed up before the adding of a new node this bit will be true - else the new added node cannot know of the SUC/SIS ID in the network.

                ' The only place i can find some documentation on this is in ZW0301 and these are defined as
                ' GET_CONTROLLER_CAPABILITIES_ON_OTHER_NETWORK 0x01
                ' GET_CONTROLLER_CAPABILITIES_NODEID_SERVER_PRESENT 0x02
                ' (i.e. isSUC)
                ' GET_CONTROLLER_CAPABILITIES_IS_REAL_PRIMARY 0x04
                ' GET_CONTROLLER_CAPABILITIES_IS_SUC 0x08
                ' GET_CONTROLLER_CAPABILITIES_NODEID_NOT_ZW_SET_DEFAULT 0x10

                ' All current documnets i can find refer to a 6 bit frame first byte
                'bit 0 = GET_CONTROLLER_CAPABILITIES_ON_OTHER_NETWORK if 1, this controller is on a network that includes another primary ewen if that pimary is secondary activly
                'bit 1 = GET_CONTROLLER_CAPABILITIES_NODEID_SERVER_PRESENT - if bit 1 = on there is an existing SUC/SIS on the network
                'bit 2 = GET_CONTROLLER_CAPABILITIES_IS_REAL_PRIMARY - if 1 this controller is the real primary - i.e. it's a primary and not on another network
                'bit 3 = GET_CONTROLLER_CAPABILITIES_IS_SUC - if on, this is an SUC/SIS
                'bit 4 = GET_CONTROLLER_CAPABILITIES_WAS_RESET - if on, this node was never reset and so that know's no nodes and should use the 
                'bit 5,6 unused

                If Frame.Length > 3 Then
                    FrameObject.StatusReturn.Retrn = Frame(3)

                    If m_ControllerCaps Is Nothing Then
                        m_ControllerCaps = New ZUpdate.clsControllerCaps
                    End If

                    ' Reset runs before the new value is applied, on every response.
                    m_ControllerCaps.Reset()
                    m_ControllerCaps.SetValue = Frame(3)

                    FrameObject.Complete = True
                Else
                    FrameObject.Error_Abort = True
                End If
                FrameObject.Received = True
                Response(ResponseKey(Zensys.ZWave.Enums.FUNC.ZW_GET_CONTROLLER_CAPABILITIES, 0)) = FrameObject


            End If

        Catch ex As Exception
            LogError(": Exception processing ZW_GET_CONTROLLER_CAPABILITIES/" & RR.ToString & "=" & ex.Message)
        End Try
    End Sub
    Private Sub RR_ZW_GET_VERSION(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
        Try
            ' The lookup uses callback byte 0, and only the Response frame is parsed. A Request
            ' frame is only logged.
            If Response(ResponseKey(Zensys.ZWave.Enums.FUNC.ZW_GET_VERSION, 0)) Is Nothing Then
                LogDebug(": ZW_GET_VERSION " & RR.ToString & " received, Response not set - frame NOT processed.")
                Exit Sub
            End If
            If RR = ZW_ControllerConst.RR.Request Then
                If gDebugLog Then
                    LogDebug(": REQUEST: ZW_GET_VERSION, Frame=" & Debug_Frame(Frame))
                End If

            ElseIf RR = ZW_ControllerConst.RR.Response Then
                If gDebugLog Then
                    LogDebug(": RESPONSE: ZW_GET_VERSION, Frame=" & Debug_Frame(Frame))
                End If
                Dim FrameObject As Response_Frame_Object = Response(ResponseKey(Zensys.ZWave.Enums.FUNC.ZW_GET_VERSION, 0))
                If FrameObject Is Nothing Then
                    Exit Sub
                End If
                If FrameObject.FuncID <> Zensys.ZWave.Enums.FUNC.ZW_GET_VERSION Then
                    Exit Sub
                End If
                FrameObject.Frame = Frame
                FrameObject.Received = True

                Dim LibraryText As String = ""
                Dim LibraryFriendly As String = ""

                Try
                    ' Frame(15) is read before the text copy. A frame shorter than 16 bytes throws
                    ' here, so m_LibType keeps its previous value and CTRL_ZWLibrary is cleared by
                    ' the inner Catch.
                    m_LibType = CType(Frame(15), Zensys.ZWave.Enums.Libraries)

                    ' Thirteen elements but only 12 bytes are copied, so the last element is
                    ' always 0. The text is decoded with the system's default ANSI code page.
                    Dim LibraryArray(0 To 12) As Byte
                    Array.Copy(Frame, 3, LibraryArray, 0, 12)
                    LibraryText = System.Text.Encoding.Default.GetString(LibraryArray)

                    If (StringIsNullOrEmpty(LibraryText)) Then
                        CTRL_ZWLibrary = ""
                        LogWarning("The PC Controller Z-Wave Library Version information could not be retrieved.")
                    Else
                        ' Text of 11 characters or more is cut to its first 11, and shorter text
                        ' is trimmed. The 11-character result is not trimmed.
                        If (LibraryText.Length < 11) Then
                            LibraryText = LibraryText.Trim()
                        Else
                            LibraryText = Left(LibraryText, 11)
                        End If
                        CTRL_ZWLibrary = LibraryText
                        LibraryFriendly = ZWave_Utils.Translate_ZW_Lib(ZWave_Utils.Translate_ZW_Lib_Num(LibraryText))
                        If (StringIsNullOrEmpty(LibraryFriendly)) Then
                            LogWarning("The PC Controller Z-Wave Library Version information could not be translated: " & LibraryText)
                        Else
                            If (LibraryFriendly.ToLower.Contains("unknown")) Then
                                LogWarning("Z-Wave PC Controller Library Version: " & LibraryText & " (" & LibraryFriendly & ")")
                            Else
                                LogInfo("Z-Wave PC Controller Library Version: " & LibraryText & " (" & LibraryFriendly & ")")
                            End If
                        End If
                    End If

                Catch ex As Exception
                    CTRL_ZWLibrary = ""
                    LogWarning("The PC Controller Z-Wave Library Version information could not be retrieved due to error: " & ex.Message)
                End Try


                ' Complete is set even when the library text could not be read or translated.
                ' Those cases only log a warning.
                FrameObject.Complete = True
                Response(ResponseKey(Zensys.ZWave.Enums.FUNC.ZW_GET_VERSION, 0)) = FrameObject

            End If

        Catch ex As Exception
            LogError(": Exception processing ZW_GET_VERSION/" & RR.ToString & "=" & ex.Message)
        End Try
    End Sub
    Private Sub RR_SERIAL_API_GET_CAPABILITIES(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
        Try
            ' The lookup uses callback byte 0, and only a non-null Response frame is parsed.
            If Response(ResponseKey(Zensys.ZWave.Enums.FUNC.SERIAL_API_GET_CAPABILITIES, 0)) Is Nothing Then
                LogDebug(": SERIAL_API_GET_CAPABILITIES " & RR.ToString & " received, Response not set - frame NOT processed.")
                Exit Sub
            End If

            If RR = ZW_ControllerConst.RR.Request Then
                If gDebugLog Then
                    LogDebug(": REQUEST: SERIAL_API_GET_CAPABILITIES, Frame=" & Debug_Frame(Frame))
                End If
            ElseIf RR = ZW_ControllerConst.RR.Response Then
                If gDebugLog Then
                    LogDebug(": RESPONSE: SERIAL_API_GET_CAPABILITIES, Frame=" & Debug_Frame(Frame))
                End If

                If Not Frame Is Nothing Then

                    Dim FrameObject As Response_Frame_Object = Response(ResponseKey(Zensys.ZWave.Enums.FUNC.SERIAL_API_GET_CAPABILITIES, 0))

                    If FrameObject Is Nothing Then
                        Exit Sub
                    End If

                    If FrameObject.FuncID <> Zensys.ZWave.Enums.FUNC.SERIAL_API_GET_CAPABILITIES Then Exit Sub

                    FrameObject.Frame = Frame
                    FrameObject.Received = True

                    'byte 0=unk1
                    'byte 1=fwversion
                    'byte 2=fwversion
                    'byte 3=mfg
                    'byte 4=mfg
                    'byte 5=prodtype
                    'byte 6=prodtype
                    'byte 7=prodid
                    'byte 8=prodid
                    'byte 9-40 12 of 16 bytes used (ZW_array of 0 bits = fuction not supported, 1 bit = function supported function calls start at 1, 1=fn#0)

                    CTRL_FWVersion = CStr(Frame(3)) & "." & CStr(Frame(4))
                    'Controller Serial FW Information
                    Try
                        ' Frame positions are two more than the byte numbers listed above. Each
                        ' value is big-endian: bytes &H01 and &H02 give &H0102 = 258. Each field
                        ' has its own Try, so a short frame zeroes only the fields it lacks.
                        CTRL_MFG = CType((CInt(Frame(5)) << 8) + Frame(6), UInt16)
                    Catch ex As Exception
                        CTRL_MFG = CUShort(0)
                    End Try
                    Try
                        CTRL_MFG_ProdType = CType((CInt(Frame(7)) << 8) + Frame(8), UInt16)
                    Catch ex As Exception
                        CTRL_MFG_ProdType = 0
                    End Try
                    Try
                        CTRL_MFG_ProdID = CType((CInt(Frame(9)) << 8) + Frame(10), UInt16)
                    Catch ex As Exception
                        CTRL_MFG_ProdID = 0
                    End Try
                    Try
                        ' The manufacturer line is logged only when a non-zero id was read. An
                        ' empty or missing name is shown as UNKNOWN.
                        If (CTRL_MFG > 0) Then
                            Dim tmp As String = clsZwave.MfgIDToString(CTRL_MFG)
                            If (tmp Is Nothing) Then tmp = ""
                            If (tmp = "") Then tmp = "UNKNOWN"
                            LogInfo(": Controller Manufacturer: " & tmp & ", ID=0x" & Hex(CTRL_MFG_ProdID) & ", Type=0x" & Hex(CTRL_MFG_ProdType))
                        End If
                    Catch ex As Exception
                    End Try
                    If Frame.Length > 11 Then
                        ' The supported-function bitmap starts at frame position 11 and is capped
                        ' at 32 bytes. For example, a 50-byte frame gives 39, which is cut to 32.
                        Dim BytesLen As Integer = Frame.Length - 11
                        If BytesLen > 32 Then BytesLen = 32
                        ' The upper bound is inclusive, so CC_Array has BytesLen + 1 elements.
                        ' Only the first BytesLen are copied, and the last stays 0.
                        Dim CC_Array(0 To BytesLen) As Byte
                        Try
                            Array.Copy(Frame, 11, CC_Array, 0, BytesLen)
                            If ControllerSupports Is Nothing Then
                                ControllerSupports = New clsControllerSupports
                            End If
                            ' If the bitmap is rejected, the handler leaves without setting
                            ' Complete or writing the object back, although Received is already
                            ' True.
                            If ControllerSupports.BytesInput(CC_Array) = False Then
                                LogError(": ERROR - Controller Capabilities bytes were not accepted.  CC Length=" & CC_Array.Length.ToString)
                                Exit Sub
                            End If
                            If gDebugLog Then
                                ' Every FUNC value is tested against the bitmap. This runs only
                                ' when debug logging is on.
                                For Each Item As Zensys.ZWave.Enums.FUNC In [Enum].GetValues(GetType(Zensys.ZWave.Enums.FUNC))
                                    If ControllerSupports.Supports(Item) = True Then
                                        LogInfo(": Controller Supports: " & Item.ToString & " = 0x" & Hex(Item))
                                    End If
                                Next
                            End If

                        Catch ex As Exception
                            LogError(": ERROR - Exception copying controller capabilities array, frame.Length = " & Frame.Length.ToString & ", L=" & BytesLen.ToString & ", Ex=" & ex.Message)
                            Exit Sub
                        End Try
                    End If
                    LogInfo(": Controller firmware version: " & CTRL_FWVersion)
                    FrameObject.Complete = True
                    Response(ResponseKey(Zensys.ZWave.Enums.FUNC.SERIAL_API_GET_CAPABILITIES, 0)) = FrameObject
                End If

            End If

        Catch ex As Exception
            LogError(": Exception processing SERIAL_API_GET_CAPABILITIES/" & RR.ToString & "=" & ex.Message)
        End Try
    End Sub

    Private Sub ProcessFrame_Request(ByVal frame() As Byte)
        'Application Command
        'All frames processed here at Rev byte.
        '0=function
        '1=node sending
        '2=length of remaining data
        '3=first data byte
        'ignores checksum
        '************************************************************
        'for a request function, byte 0 will contain the function
        'to query responses for.
        '************************************************************
        If frame Is Nothing Then Exit Sub
        ' frame(2) holds the function id, so at least three bytes are needed before it can be
        ' read.
        If frame.Length < 3 Then Exit Sub

        Dim cf As Zensys.ZWave.Enums.FUNC
        ' The cast and log are in a Try so that a failure there still lets dispatch on the raw
        ' byte go ahead. The fallback log shows the byte in hex.
        Try
            cf = CType(frame(2), Zensys.ZWave.Enums.FUNC)
            If gDebugLog Then
                LogDebug("ProcessFrame_STATUS from interface " & mvarCTRL_Node.ToString & " (" & IIf(String.IsNullOrEmpty(gFriendlyName), "( )", gFriendlyName).ToString & ") Type: " & cf.ToString & ", Length: " & frame.Length.ToString & ", Frame=" & Debug_Frame(frame))
            End If
        Catch ex As Exception
            LogDebug("ProcessFrame_STATUS from interface " & mvarCTRL_Node.ToString & " (" & IIf(String.IsNullOrEmpty(gFriendlyName), "( )", gFriendlyName).ToString & ") Type: " & Hex(frame(2)) & ", Length: " & frame.Length.ToString & ", Frame=" & Debug_Frame(frame))
        End Try

        ' Dispatch uses the raw byte, so values with no case are logged as unknown and otherwise
        ' ignored.
        Select Case frame(2)
            Case &H83
                ' Stores the source node information received within a certain time frame. Should be called immediately after a ADD/REMOVE callback
                RR_ZW_STORE_NODEINFO(ZW_ControllerConst.RR.Request, frame)
            ' Both ids go to one handler, and the third argument is True only for &H63.
            Case &H61, &H63
                ' Mark a specific nodeID as failed.
                RR_ZW_REMOVE_FAILED_NODE_ID(ZW_ControllerConst.RR.Request, frame, frame(2) = &H63) ' Condition to determine if the removing node is failing
            Case &H4A
                ' This command is used to: •	Add a node to the network
                RR_ZW_ADD_NODE_TO_NETWORK(ZW_ControllerConst.RR.Request, frame)
            Case &H4B
                ' This command is used to: •	Remove a node from the network
                RR_ZW_REMOVE_NODE_FROM_NETWORK(ZW_ControllerConst.RR.Request, frame)
            Case &H49
                'outgoing command
                RR_ZW_APPLICATION_CONTROLLER_UPDATE(ZW_ControllerConst.RR.Request, frame)
            Case &H53
                'outgoing command
                RR_ZW_REQUEST_NETWORK_UPDATE(ZW_ControllerConst.RR.Request, frame)
            Case &H46
                'outgoing command
                RR_ZW_ASSIGN_RETURN_ROUTE(ZW_ControllerConst.RR.Request, frame)
            Case &H51
                'outgoing command
                RR_ZW_ASSIGN_SUC_RETURN_ROUTE(ZW_ControllerConst.RR.Request, frame)
            Case &H47
                'outgoing command
                RR_ZW_DELETE_RETURN_ROUTE(ZW_ControllerConst.RR.Request, frame)
            Case &H55
                'outgoing command
                RR_ZW_DELETE_SUC_RETURN_ROUTE(ZW_ControllerConst.RR.Request, frame)
            Case &H48
                'outgoing command
                RR_ZW_REQUEST_NODE_NEIGHBOR_UPDATE(ZW_ControllerConst.RR.Request, frame)
            ' These three SUC ids are handed to their handlers with no local checks.
            Case &H56
                RR_ZW_GET_SUC_NODE_ID(ZW_ControllerConst.RR.Request, frame)
            Case &H54
                RR_ZW_SET_SUC_NODEID(ZW_ControllerConst.RR.Request, frame)
            Case &H57
                RR_ZW_SendSUCID(ZW_ControllerConst.RR.Request, frame)
            Case &H4
                RR_APPLICATION_COMMAND_HANDLER(ZW_ControllerConst.RR.Request, frame)
            Case &HA8
                Try
                    ' Removes byte 4 and shifts every later byte down one place, then passes the
                    ' result to the same handler as &H4. The length stays the same and the last
                    ' position is left 0. If the copy throws, the error is logged and the frame
                    ' goes on to the handler unchanged.
                    Dim t(0 To frame.Length - 1) As Byte
                    Array.Copy(frame, 0, t, 0, 4)
                    Array.Copy(frame, 5, t, 4, frame.Length - 5)
                    ' ReDim without Preserve clears the array, so the contents come only from t.
                    ' The copy of Length - 1 bytes leaves the final position at 0.
                    ReDim frame(0 To frame.Length - 1)
                    Array.Copy(t, frame, frame.Length - 1)
                Catch ex As Exception
                    LogError(String.Format("Error while processing APPLICATION_COMMAND_HANDLER_BRIDGE : {0}", ex.Message))
                End Try
                RR_APPLICATION_COMMAND_HANDLER(ZW_ControllerConst.RR.Request, frame)
            Case &H13
                'outgoing command
                'The sending node is the last parameter before the callback function pointer.
                'frame byte 1=Frame Length
                'frame byte 2=function
                'frame byte 3=nodeId
                'frame byte 4=Length
                'frame byte 5=Command and parameters
                'byte data frames have callback
                RR_ZW_SEND_DATA(ZW_ControllerConst.RR.Request, frame, ZW_ControllerConst.SDMetaMulti.SendData)
            Case &H18
                'outgoing command SendDataMeta
                ' Upgrade to the ZW_SendData method for the controller. It adds additional transmission options and functionality.
                RR_ZW_SEND_DATA(ZW_ControllerConst.RR.Request, frame, ZW_ControllerConst.SDMetaMulti.SendData_Meta)
            Case &H14
                RR_ZW_SEND_DATA(ZW_ControllerConst.RR.Request, frame, ZW_ControllerConst.SDMetaMulti.SendData_Multi)
            Case &HBE
                'outgoing command
                'Send test frame to a node with node_id an ZW_TEST_NOP send as TX_OPTION. 1 to 4 Burst tests.
                'callback
                'frame byte 0=function
                'frame byte 1=node id
                'frame byte 2=tx options
                'frame byte 3=burst count (1 - 4 bursts)
                'frame byte (n) - checksum
                RR_ZW_SEND_TEST_FRAME(ZW_ControllerConst.RR.Request, frame)

            Case &H12
                'outgoing command
                'request a nodes information be sent to all the other elements in the network.
                'callback
                'frame byte 0=function
                'frame byte 1=Dest NodeId
                'frame byte 2=Transmit options=TRANSMIT_OPTIONS_ACK  0x01
                'frame byte 3=(point at what to execute after the callback is received)
                RR_ZW_SEND_NODE_INFORMATION(ZW_ControllerConst.RR.Request, frame)
            Case &H50
                'outgoing command
                'This command is used to: •	Add a node to the network
                ' •	Remove a node from the network
                'frame byte 0=function
                'frame byte 1=Adding/Removing ("true" or "1" means adding and "False" or "0" means removing)
                'frame byte 2=(readback)
                RR_ZW_SET_LEARN_MODE(ZW_ControllerConst.RR.Request, frame)
            Case &H42
                'outgoing command
                'Close the network and reset to default
                'callback
                'no parameters
                RR_ZW_SET_DEFAULT(ZW_ControllerConst.RR.Request, frame)
            Case &H4D
                RR_ZW_CONTROLLER_CHANGE(ZW_ControllerConst.RR.Request, frame)


            Case Else
                LogDebug("ProcessFrame_STATUS ---UNKNOWN--- Type: " & frame(2).ToString & ", Frame=" & Debug_Frame(frame))
        End Select
    End Sub

    Private Function ComputeCheckSum(ByVal buf() As Byte, ByVal start_offset As Integer, ByVal count As Integer) As Byte
        Dim ChkSum As Byte = &HFF
        ' The loop end is inclusive, so count works as an end index. When start_offset is 0 it is
        ' lowered by one so the loop covers exactly count bytes. For example, count=5 XORs buf(0)
        ' through buf(4), starting from &HFF. With any other offset, buf(start_offset) through
        ' buf(count) are used.
        If start_offset = 0 Then count -= 1
        ' An index past the end of buf ends the loop, and the XOR gathered so far is returned.
        Try
            For i As Integer = start_offset To count
                ChkSum = ChkSum Xor buf(i)
            Next
        Catch
        End Try
        Return ChkSum
    End Function

#End Region

End Class

Option Strict Off
Option Explicit On

Imports HSCommonClasses

Imports HomeSeerAPI
Imports Scheduler
Imports Microsoft.VisualBasic
Imports System
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Data
Imports System.Collections.Generic

Imports Zensys.ZWave.Xml.Application
Imports Zensys.ZWave.CommandClasses


Imports Command_Classes

Imports System.Text


Partial Friend Class ZWApplication
	
	Private mvarAPI As ZWaveAPI

	Friend Sub New(ByVal API As ZWaveAPI)
		mvarAPI = API
	End Sub

	
#Region "COMMAND_CLASS_ASSOCIATION_GRP_INFO"


#Region "CCs"


	''' <summary>
	''' Answers an ASSOCIATION_GROUP_INFO_GET. The request needs at least 4 bytes: class, command, a
	''' flags byte and a group ID. Bit &amp;H40 of the flags byte selects list mode. Any exception
	''' is logged and the function returns False.
	''' </summary>
	Friend Function ASSOCIATION_GRP_INFO_ASSOCIATION_GROUP_INFO_REPORT(ByVal DestID As Byte, ByVal bteIN() As Byte, ByRef ReceiveFlags As ReceiveFlags) As Boolean
		'Send an ASSOCIATION_GROUP_INFO_REPORT command.
		'This command is send out upon receiving an ASSOCIATION_GROUP GET
		' COMMAND_CLASS_ASSOCIATION_GRP_INFO

		If InvalidNode(DestID) Then Return False
		If bteIN Is Nothing Then Return False
		If bteIN.Length < 4 Then Return False
		If bteIN(0) <> COMMAND_CLASS_ASSOCIATION_GRP_INFO Then Return False
		If bteIN(1) <> ASSOCIATION_GROUP_INFO_GET Then Return False
		Dim PTR As Integer = 3

		Dim ListMode As Boolean
		Dim RC As Boolean
		Dim GroupID As Byte
		Dim bteData() As Byte = Nothing
		Dim rXData() As Byte = Nothing

		Dim CRC16 As ZWCRC16Trans = ZWCRC16Trans.Undefined
		Dim Secure As ZWSecureTrans = ZWSecureTrans.Undefined

		' The reply uses the same security and CRC16 encapsulation the request arrived with. With
		' no flags, both stay Undefined.
		If ReceiveFlags IsNot Nothing Then
			If ReceiveFlags.IsCRC16 Then
				CRC16 = ZWCRC16Trans.CRC16
			End If
			If ReceiveFlags.IsSecurity Then
				Secure = ZWSecureTrans.Secure
			End If
		End If

		Try

			GroupID = bteIN(3)

			ListMode = (bteIn(2) And 64) = 64	'&H40
			RC = (bteIn(2) And 128) = 128	'&H80

			' A single-group report is 10 bytes: class, command, count 1, then one 7-byte entry.
			' The entry starts with the group ID and repeats it at its fourth byte. All other
			' entry bytes are zero.
			If Not ListMode Then
				'they asked for a specific group, so only respond with that group info
				ReDim bteData(9)

				bteData(0) = COMMAND_CLASS_ASSOCIATION_GRP_INFO
				bteData(1) = ASSOCIATION_GROUP_INFO_REPORT
				bteData(2) = 1
				bteData(3) = GroupID
				bteData(4) = 0
				bteData(5) = 0
				bteData(6) = GroupID
				bteData(7) = 0
				bteData(8) = 0
				bteData(9) = 0

				'Send Data
				If Not mvarAPI.MASTER_Send_Data(DestID, -1, bteData, False, COMMAND_CLASS_ASSOCIATION_GRP_INFO, Nothing, rXData, False, Secure, CRC16, transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False) Then
					Return False
				End If

				Return True

			Else
				'Report the info of all groups, 4 groups per report

				Dim rc1 As Boolean = True	'we want to send all groups regardless of whether any errors occured

				' Eight reports of four groups each cover groups 1 to 32. For example, page i=7,
				' slot j=3 gives group 7*4+3+1 = 32.
				For i = 0 To 7	'page 0 thru 7 will yield up to 32 groups
					' 31 bytes: a 3-byte header plus 4 entries of 7 bytes. The last entry fills
					' indexes 24 to 30.
					ReDim bteData(30)
					bteData(0) = COMMAND_CLASS_ASSOCIATION_GRP_INFO
					bteData(1) = ASSOCIATION_GROUP_INFO_REPORT
					bteData(2) = 4
					' The count byte becomes &H84. A receiver that masks with &H3F, as the handler
					' below does, still reads a count of 4.
					bteData(2) = bteData(2) Or &H80
					For j = 0 To 3
						GroupID = CByte(i * 4 + j + 1)
						bteData(j * 7 + 3) = GroupID
						bteData(j * 7 + 4) = 0
						bteData(j * 7 + 5) = 0
						bteData(j * 7 + 6) = GroupID
						bteData(j * 7 + 7) = 0
						bteData(j * 7 + 8) = 0
						bteData(j * 7 + 9) = 0
					Next

					' A failed page marks the result False, but the remaining pages are still
					' sent.
					If mvarAPI.MASTER_Send_Data(DestID, -1, bteData, False, COMMAND_CLASS_ASSOCIATION_GRP_INFO, Nothing, rXData, False, Secure, CRC16, transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False) = False Then
						rc1 = False
					Else
						' The pause follows only a successful send and is skipped after the last
						' page.
						If i < 7 Then Util.DoWait(200)	'FLOW CONTROL, we are blasting out report after report here
					End If
				Next

				Return rc1

			End If

		Catch ex As Exception
			LogError("Exception processing ASSOCIATION_GROUP_INFO_REPORT for node " & DestID.ToString & ", Ex=" & ex.Message)
		End Try

	End Function

	''' <summary>
	''' Accepts either a clsZWaveDevice or a clsDevicesInfo. A child device is replaced by its
	''' parent, so the node ID and stored tables come from the parent. Any exception while resolving
	''' the object returns False.
	''' </summary>
	Friend Function ASSOCIATION_GRP_INFO_ASSOCIATION_GROUP_COMMAND_LIST_GET(ByRef obj As Object, ByVal GroupID As Byte, ByVal EP As Byte) As Boolean
		'This method is called to request a list of CCC's that will be reported for the group.
		'The list should be parsed and the nodes can be interviewed further if need be to get additional
		'information for the node.

		If obj Is Nothing Then Return False
		Dim Node_ID As Byte
		Dim zd As clsZWaveDevice = Nothing
		Dim zdDev As clsZWaveDevice = Nothing
		Dim dvDev As clsDevicesInfo = Nothing
		Dim rXData() As Byte
		Try
			If TypeOf (obj) Is clsZWaveDevice Then
				'default
				zdDev = obj
				If zdDev Is Nothing Then Return False
				If zdDev.PARENT Then
					zd = zdDev
				Else
					zd = zdDev.GetParent
				End If
				Node_ID = zd.Node_ID
				If zd.ZWData Is Nothing Then Return False
			ElseIf TypeOf (obj) Is clsDevicesInfo Then
				dvDev = obj
				If dvDev Is Nothing Then Return False
				Node_ID = dvDev.Node_ID
			Else
				Return False
			End If
		Catch ex As Exception
			Return False
		End Try

		If InvalidNode(Node_ID) Then Return False

		rXData = Nothing
		Try
			' The reply was already checked to be at least 5 bytes and to echo the class, the
			' report command and the group ID. Byte 3 is the list length, and the command entries
			' start at byte 4.
			rXData = ASSOCIATION_GRP_INFO_ASSOCIATION_GROUP_COMMAND_LIST_GET_Real(Node_ID, GroupID, EP)
			If rXData Is Nothing Then Return False

			Dim NBytes As Byte = rXData(3)
			Dim PTR As Integer = 4
			' An empty list counts as success and stores nothing.
			If NBytes < 1 Then Return True 'done becuase there is no data
			If rXData.Length < (NBytes + 3) Then Return False 'there is missing data, so error out
			'see if an AGI table already exists for this group
			Dim AGIT As Class_NoObfuscation.clsAssInformationV3.clsAGITable = Nothing
			If zd IsNot Nothing Then
				' An existing table for this endpoint and group is reused, so parsed commands are
				' added to what it already holds. Otherwise a new table is created.
				AGIT = zd.ZWRoot.Associations.AGIEndPoint(EP, GroupID)
				If AGIT Is Nothing Then AGIT = New Class_NoObfuscation.clsAssInformationV3.clsAGITable(GroupID)
			ElseIf dvDev IsNot Nothing Then
				AGIT = dvDev.Associations.AGIEndPoint(EP, GroupID)
				If AGIT Is Nothing Then AGIT = New Class_NoObfuscation.clsAssInformationV3.clsAGITable(GroupID)
			End If
			If AGIT Is Nothing Then Return False

			'This variable will hold the bytes to add to the AGI list
			Dim nCCC As Class_NoObfuscation.AssInfoCCCs
			Try
				Do
					nCCC = New Class_NoObfuscation.AssInfoCCCs
					' Entries vary in width. A first byte of &H20-&HEE means a 2-byte entry, e.g.
					' 25 01 is CC &H25, command 1. A first byte of &HF1-&HFF means a 3-byte entry,
					' e.g. F1 00 02. Any other byte, such as &HEF or below &H20, aborts the whole
					' list.
					Select Case rXData(PTR)
						Case &H20 To &HEE	'32-238
							'this is a normal 2-byte CC and Command
							nCCC.CC = rXData(PTR)
							nCCC.Command = rXData(PTR + 1)
							AGIT.AddCCC(nCCC)
							nCCC = Nothing 'all set
							PTR += 2
						Case &HF1 To &HFF	'241-255
							'this is an extended 3 byte CC and Command
							nCCC.CCExtended = rXData(PTR)
							nCCC.CC = rXData(PTR + 1)
							nCCC.Command = rXData(PTR + 2)
							AGIT.AddCCC(nCCC)
							nCCC = Nothing 'all set
							PTR += 3
						Case Else
							'unexpected value, so return
							LogDebug("Error processing node info commands for node " & Node_ID.ToString & ", Group " & GroupID.ToString & ", data=" & ZWaveAPI.Debug_Frame(rXData) & " with PTR at " & PTR.ToString & " a valid CC was not found.")
							Return False
					End Select

				Loop While PTR < (NBytes + 3)

			Catch ex As Exception
				' An index past the end of the reply lands here. The function returns before the
				' table is stored back or saved.
				LogDebug("Exception processing node info commands for node " & Node_ID.ToString & ", Group " & GroupID.ToString & ", data=" & ZWaveAPI.Debug_Frame(rXData) & " :=" & ex.Message)
				Return False
			End Try

			' Only the clsZWaveDevice path writes to the database. The clsDevicesInfo path updates
			' memory only.
			If zd IsNot Nothing Then
				zd.ZWRoot.Associations.AGIEndPoint(EP, GroupID) = AGIT
				DoDBConfigItem(DBDoWhat.SaveZWDevice, zd, zd.dvRef)
			ElseIf dvDev IsNot Nothing Then
				dvDev.Associations.AGIEndPoint(EP, GroupID) = AGIT
			End If

			Return True

		Catch ex As Exception
			LogError("Exception in ASSOCIATION GROUP INFO COMMAND LIST GET for Node " & Node_ID.ToString & ", Group=" & _
					 GroupID.ToString & ", Ex=" & ex.Message)
			Return False
		End Try

	End Function
	''' <summary>
	''' Sends the GET and waits for an ASSOCIATION_GROUP_COMMAND_LIST_REPORT. It returns the raw
	''' reply, or Nothing on send failure, a short or mismatched reply, or an exception.
	''' </summary>
	Function ASSOCIATION_GRP_INFO_ASSOCIATION_GROUP_COMMAND_LIST_GET_Real(ByVal Node_ID As Byte, ByVal GroupID As Byte, ByVal EP As Byte) As Byte()
		'Command
		'This command is used to request a list of Command Classes that may be reported for a given group.
		'If used, the command must be sent before sending the ASSOCIATION_GROUP_INFO_GET command

		If InvalidNode(Node_ID) Then Return Nothing
		Try
			Dim bteOUT(3) As Byte
			Dim rXData() As Byte = Nothing

			bteOUT(0) = COMMAND_CLASS_ASSOCIATION_GRP_INFO
			bteOUT(1) = ASSOCIATION_GROUP_COMMAND_LIST_GET

			bteOUT(2) = &H80	'1000 0000 is for Reply "R="

			bteOUT(3) = GroupID	'Group ID, requested, will report what is also in this field for reply

			'Send Data
			'For Reply
			Dim intEndpoint As Integer
			' Endpoint 0 is sent as -1, the value the root-level sends in this class use.
			intEndpoint = IIf(EP < 1, -1, EP)
			If mvarAPI.MASTER_Send_Data(Node_ID, intEndpoint, bteOUT, True, COMMAND_CLASS_ASSOCIATION_GRP_INFO, New Byte() {ASSOCIATION_GROUP_COMMAND_LIST_REPORT}, rXData, False, ZWSecureTrans.Undefined, ZWCRC16Trans.Undefined, transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False) = False Then
				Return Nothing
			End If

			If rXData Is Nothing Then Return Nothing
			If rXData.Length < 5 Then Return Nothing
			If rXData(0) <> COMMAND_CLASS_ASSOCIATION_GRP_INFO Then Return Nothing
			If rXData(1) <> ASSOCIATION_GROUP_COMMAND_LIST_REPORT Then Return Nothing
			If rXData(2) <> GroupID Then Return Nothing	'should be the same
			Return rXData

		Catch ex As Exception
			If gDebugLog Then
				LogDebug("Error processing association group info command list for node " & Node_ID.ToString & " group " & GroupID.ToString _
						 & ": " & ex.Message)
			End If
		End Try

	End Function

	''' <summary>
	''' Always reports an empty command list for the requested group. The frame is class, command,
	''' group ID and a length byte of 0, with nothing after it.
	''' </summary>
	Friend Function ASSOCIATION_GRP_INFO_ASSOCIATION_GROUP_COMMAND_LIST_REPORT(ByVal DestID As Byte, ByVal GroupID As Byte, ByRef ReceiveFlags As ReceiveFlags) As Boolean
		'This sends out a report on the commands supported for a given group.
		' COMMAND_CLASS_ASSOCIATION_GRP_INFO

		If InvalidNode(DestID) Then Return False

		Dim bteOUT(3) As Byte
		Dim rXData() As Byte = Nothing

		Dim CRC16 As ZWCRC16Trans = ZWCRC16Trans.Undefined
		Dim Secure As ZWSecureTrans = ZWSecureTrans.Undefined

		' The reply mirrors the request's security and CRC16 encapsulation.
		If ReceiveFlags IsNot Nothing Then
			If ReceiveFlags.IsCRC16 Then
				CRC16 = ZWCRC16Trans.CRC16
			End If
			If ReceiveFlags.IsSecurity Then
				Secure = ZWSecureTrans.Secure
			End If
		End If

		Try

			bteOUT(0) = COMMAND_CLASS_ASSOCIATION_GRP_INFO
			bteOUT(1) = ASSOCIATION_GROUP_COMMAND_LIST_REPORT
			bteOUT(2) = GroupID
			bteOUT(3) = 0	'no commands

			'Send Data
			'For Reply
			If mvarAPI.MASTER_Send_Data(DestID, -1, bteOUT, False, COMMAND_CLASS_ASSOCIATION_GRP_INFO, Nothing, rXData, False, Secure, CRC16, transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False) = False Then
				Return False
			End If

			Return True

		Catch ex As Exception
			If gDebugLog Then
				LogDebug("Error in ASSOCIATION_GRP_INFO_ASSOCIATION_GROUP_COMMAND_LIST_REPORT" & _
						 " sending to node " & DestID.ToString & ", Ex=" & ex.Message)
			End If
		End Try

	End Function

#End Region

#Region "Handlers"

	''' <summary>
	''' A frame needs at least 10 bytes: a 3-byte header plus one 7-byte group entry.
	''' </summary>
	Friend Function Handle_ASSOCIATION_GRP_INFO_ASSOCIATION_GROUP_INFO_REPORT(ByRef obj As Object, ByVal EP As Byte, ByVal bteIN() As Byte) As Boolean

		If obj Is Nothing Then Return False
		If bteIN Is Nothing Then Return False
		If bteIN.Length < 10 Then Return False
		If bteIN(0) <> COMMAND_CLASS_ASSOCIATION_GRP_INFO Then Return False
		If bteIN(1) <> ASSOCIATION_GROUP_INFO_REPORT Then Return False

		Dim Node_ID As Byte
		Dim zd As clsZWaveDevice = Nothing
		Dim zdDev As clsZWaveDevice = Nothing
		Dim dvDev As clsDevicesInfo = Nothing
		Try
			If TypeOf (obj) Is clsZWaveDevice Then
				'default
				zdDev = obj
				If zdDev Is Nothing Then Return False
				If zdDev.PARENT Then
					zd = zdDev
				Else
					zd = zdDev.GetParent
				End If
				Node_ID = zd.Node_ID
				If zd.ZWData Is Nothing Then Return False
			ElseIf TypeOf (obj) Is clsDevicesInfo Then
				dvDev = obj
				If dvDev Is Nothing Then Return False
				Node_ID = dvDev.Node_ID
			Else
				Return False
			End If
		Catch ex As Exception
			Return False
		End Try

		If InvalidNode(Node_ID) Then Return False

		Dim GroupCount As Byte = 0
		Dim PTR As Integer = 3
		Try

			' The group count is the low six bits of byte 2, so at most 63. A count of 0 is
			' rejected.
			GroupCount = bteIN(2) And &H3F
			If GroupCount = 0 Then
				If gDebugLog Then LogDebug("Handling ASSOCIATION_GRP_INFO.ASSOCIATION_GROUP_INFO_REPORT: Group Count is Zero")
				Return False
			End If

			Dim ListMode As Boolean = (bteIn(2) And &H40) = &H40
			Dim ReservedBit As Boolean = (bteIn(2) And &H80) = &H80	'should be 0

			' The declared entries must fit after the header. For example, a count of 2 needs at
			' least 14 bytes from index 3.
			If GroupCount * 7 > bteIN.Length - 3 Then
				If gDebugLog Then LogDebug("Handling ASSOCIATION_GRP_INFO.ASSOCIATION_GROUP_INFO_REPORT: Group Count is " & GroupCount.ToString & _
					", bteIN Length(-3)=" & (bteIN.Length - 3).ToString)
				Return False
			End If

			' From here GroupCount only numbers entries for the log messages. The loop walks every
			' complete 7-byte entry in the frame, not the declared count. For example, a 17-byte
			' frame gives entries at 3 and 10, and trailing bytes short of 7 are ignored.
			GroupCount = 0
			For PTR = 3 To bteIN.Length - 7 Step 7
				GroupCount += 1
				Try
					Dim GroupID As Byte = bteIN(PTR)
					If GroupID = 0 Then
						'Invalid GroupID
						If gDebugLog Then LogDebug("Handling ASSOCIATION_GRP_INFO.ASSOCIATION_GROUP_INFO_REPORT: Invalid GroupID on Group Info #" & GroupCount.ToString)
						Continue For
					End If
					Dim Properties1 As Byte = bteIN(PTR + 2)	'multiarray [4] will hold Profile MSB for Lifeline
					Dim Properties3 As Byte = bteIN(PTR + 3)	'multiarray [3] will hold Profile LSB for Lifeline
					Dim AGIT As Class_NoObfuscation.clsAssInformationV3.clsAGITable
					If zd IsNot Nothing Then
						AGIT = zd.ZWRoot.Associations.AGIEndPoint(EP, GroupID)
						If AGIT Is Nothing Then AGIT = New Class_NoObfuscation.clsAssInformationV3.clsAGITable(GroupID)
						AGIT.GIProfile_LSB = Properties3
						AGIT.GIProfile_MSB = Properties1
						zd.ZWRoot.Associations.AGIEndPoint(EP, GroupID) = AGIT
						' The device is saved once per entry.
						DoDBConfigItem(DBDoWhat.SaveZWDevice, zd, zd.dvRef)
					ElseIf dvDev IsNot Nothing Then
						AGIT = dvDev.ZWRoot.Associations.AGIEndPoint(EP, GroupID)
						If AGIT Is Nothing Then AGIT = New Class_NoObfuscation.clsAssInformationV3.clsAGITable(GroupID)
						AGIT.GIProfile_LSB = Properties3
						AGIT.GIProfile_MSB = Properties1
						dvDev.Associations.AGIEndPoint(EP, GroupID) = AGIT
					End If

				Catch ex As Exception
					' A failing entry is logged and the remaining entries are still processed.
					LogDebug("Exception Handling ASSOCIATION_GRP_INFO.ASSOCIATION_GROUP_INFO_REPORT for GC=" & _
						GroupCount.ToString & " : " & ex.Message)
				End Try

			Next

			Return True

		Catch ex As Exception
			LogError("Exception Handling ASSOCIATION_GROUP_INFO_REPORT for node " & Node_ID.ToString & ", Ex=" & ex.Message)
		End Try

	End Function

	''' <summary>
	''' Group 0 is rejected. Names are UTF-8 encoded. Group 1 gives "Lifeline" (8 bytes, so a
	''' 12-byte frame with length byte 8). Group 5 gives "General:Group 05". Groups above 32 give
	''' "Unknown NN".
	''' </summary>
	Friend Function ASSOCIATION_GRP_INFO_ASSOCIATION_GROUP_NAME_REPORT(ByVal GroupID As Byte, ByVal DestID As Byte, ByRef ReceiveFlags As ReceiveFlags) As Boolean
		'----Sends the ASSOCIATION_GROUP_NAME_REPORT
		' COMMAND_CLASS_ASSOCIATION_GRP_INFO

		If GroupID < 1 Then Return False
		If InvalidNode(DestID) Then Return False

		Dim GroupName As String = ""
		Dim GroupNameBytes() As Byte
		Dim rXData() As Byte = Nothing

		Dim CRC16 As ZWCRC16Trans = ZWCRC16Trans.Undefined
		Dim Secure As ZWSecureTrans = ZWSecureTrans.Undefined

		If ReceiveFlags IsNot Nothing Then
			If ReceiveFlags.IsCRC16 Then
				CRC16 = ZWCRC16Trans.CRC16
			End If
			If ReceiveFlags.IsSecurity Then
				Secure = ZWSecureTrans.Secure
			End If
		End If

		Try

			Select Case GroupID
				Case 1
					GroupName = "Lifeline"
				Case 2 To 32
					GroupName = "General:Group " & GroupID.ToString("00")
					'Should we loop through the nodes in the group and tell them we are the ASSOCIATED?
					'IE should we send a SET to them for our Node in this group?
				Case Else
					'should not get here.
					GroupName = "Unknown " & GroupID.ToString("00")
			End Select

			GroupNameBytes = Encoding.UTF8.GetBytes(GroupName)

			' The frame is 4 header bytes plus the name bytes. The upper bound of
			' GroupNameBytes.Length + 3 makes exactly that length.
			Dim bteData(GroupNameBytes.Length + 3) As Byte

			bteData(0) = COMMAND_CLASS_ASSOCIATION_GRP_INFO
			bteData(1) = ASSOCIATION_GROUP_NAME_REPORT	'&H2 = 2 Association Group Name Report
			bteData(2) = GroupID
			bteData(3) = Convert.ToByte(GroupNameBytes.Length)
			Array.Copy(GroupNameBytes, 0, bteData, 4, GroupNameBytes.Length)

			'Send Data
			If mvarAPI.MASTER_Send_Data(DestID, -1, bteData, False, COMMAND_CLASS_ASSOCIATION_GRP_INFO, Nothing, rXData, False, Secure, CRC16, transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False) = False Then
				'do nothing
				Return False
			End If

			Return True

		Catch ex As Exception
			LogError("Exception returning group information group name report to node " & _
				DestID.ToString & " for group " & GroupID.ToString & ", Ex=" & ex.Message)
		End Try

	End Function


	Friend Shared Function Handle_ASSOCIATION_GRP_INFO_SOMETHING(ByVal bteIN() As Byte) As Boolean


	End Function

#End Region

#End Region


#Region "COMMAND_CLASS_ASSOCIATION"

	''' <summary>
	''' Reports 0 as the specific group. Any exception is swallowed and the function returns False.
	''' </summary>
	Friend Function ASSOCIATION_ASSOCIATION_SPECIFIC_GROUP_REPORT(ByVal ToNode As Byte, ByRef ReceiveFlags As ReceiveFlags) As Boolean
		'no zwData2 structure is needed here
		Try

			Dim CRC16 As ZWCRC16Trans = ZWCRC16Trans.Undefined
			Dim Secure As ZWSecureTrans = ZWSecureTrans.Undefined

			If ReceiveFlags IsNot Nothing Then
				If ReceiveFlags.IsCRC16 Then
					CRC16 = ZWCRC16Trans.CRC16
				End If
				If ReceiveFlags.IsSecurity Then
					Secure = ZWSecureTrans.Secure
				End If
			End If

			If InvalidNode(ToNode) Then Return False

			Dim bteOUT(2) As Byte
			Dim rXData() As Byte = Nothing
			bteOUT(0) = CommandClasses.ASSOCIATION
			bteOUT(1) = ZW_ASSOCIATION.ASSOCIATION_SPECIFIC_GROUP_REPORT
			bteOUT(2) = 0

			If mvarAPI.MASTER_Send_Data(ToNode, -1, bteOUT, False, CommandClasses.ASSOCIATION, Nothing, rXData, False, Secure, CRC16, transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False) = False Then
				LogWarning(mvarAPI.gFriendlyName & ": Received ASSOCIATION SPECIFIC GROUP GET, but the response failed to be sent to " & _
				   ToNode.ToString)
				Return False
			End If

			Return True

		Catch
		End Try
	End Function

	''' <summary>
	''' Sends a reply frame to a node that asked the controller something, with the same
	''' encapsulation (security, CRC16) as the request.
	''' </summary>
	Private Function ReplyToNode(ByVal ToNode As Byte, ByRef ReceiveFlags As ReceiveFlags, ByVal bteOUT() As Byte) As Boolean
		Dim CRC16 As ZWCRC16Trans = ZWCRC16Trans.Undefined
		Dim Secure As ZWSecureTrans = ZWSecureTrans.Undefined
		If ReceiveFlags IsNot Nothing Then
			If ReceiveFlags.IsCRC16 Then CRC16 = ZWCRC16Trans.CRC16
			If ReceiveFlags.IsSecurity Then Secure = ZWSecureTrans.Secure
		End If
		If InvalidNode(ToNode) Then Return False
		Dim rXData() As Byte = Nothing
		Return mvarAPI.MASTER_Send_Data(ToNode, -1, bteOUT, False, bteOUT(0), Nothing, rXData, False, Secure, CRC16, transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False)
	End Function

	''' <summary>
	''' Node ids carried by an incoming association command: from frame(9) up to the end of the
	''' command (frame(5) is the command length, the class is at frame(6)), stopping at the
	''' multi channel marker 0.
	''' </summary>
	Private Shared Function AssociationFrameNodes(ByVal frame() As Byte, ByRef MarkerAt As Integer) As List(Of Byte)
		Dim Nodes As New List(Of Byte)
		Dim LastIx As Integer = Math.Min(frame.Length - 1, 5 + frame(5))
		MarkerAt = -1
		For i As Integer = 9 To LastIx
			If frame(i) = 0 Then MarkerAt = i : Exit For
			Nodes.Add(frame(i))
		Next
		Return Nodes
	End Function

	''' <summary>
	''' A node adds nodes to the controller's association group (the controller has one group,
	''' its lifeline). The list is kept in AssociatedNodes (node id to group) and saved.
	''' </summary>
	Friend Sub ASSOCIATION_SET(ByVal frame() As Byte, ByVal FromNode As Byte)
		Try
			If frame.Length < 10 Then Exit Sub
			For Each N As Byte In AssociationFrameNodes(frame, -1)
				mvarAPI.AssociatedNodes(N) = frame(8)
			Next
			mvarAPI.SaveAssociations()
		Catch ex As Exception
			LogWarning(mvarAPI.gFriendlyName & ": Exception handling ASSOCIATION SET from node " & FromNode.ToString & ": " & ex.Message)
		End Try
	End Sub

	''' <summary>
	''' Removes the given nodes from the controller's group; an empty list removes them all.
	''' </summary>
	Friend Sub ASSOCIATION_REMOVE(ByVal frame() As Byte, ByVal FromNode As Byte)
		Try
			Dim Nodes As List(Of Byte) = If(frame.Length > 9, AssociationFrameNodes(frame, -1), New List(Of Byte))
			If Nodes.Count = 0 Then
				mvarAPI.AssociatedNodes.Clear()
			Else
				For Each N As Byte In Nodes
					If mvarAPI.AssociatedNodes.ContainsKey(N) Then mvarAPI.AssociatedNodes.Remove(N)
				Next
			End If
			mvarAPI.SaveAssociations()
		Catch ex As Exception
			LogWarning(mvarAPI.gFriendlyName & ": Exception handling ASSOCIATION REMOVE from node " & FromNode.ToString & ": " & ex.Message)
		End Try
	End Sub

	''' <summary>
	''' Answers an ASSOCIATION GET with the controller's group 1 report.
	''' </summary>
	Friend Function ASSOCIATION_GET_REPORT(ByVal ToNode As Byte, ByRef ReceiveFlags As ReceiveFlags) As Boolean
		Try
			Dim bteOUT As New List(Of Byte) From {CommandClasses.ASSOCIATION, ZW_ASSOCIATION.ASSOCIATION_REPORT, 1, MAX_NODES_IN_GROUP, 0}
			For Each N As Byte In mvarAPI.AssociatedNodes.Keys
				bteOUT.Add(N)
			Next
			Return ReplyToNode(ToNode, ReceiveFlags, bteOUT.ToArray)
		Catch ex As Exception
			Return False
		End Try
	End Function

	''' <summary>
	''' Answers an ASSOCIATION GROUPINGS GET: the controller has one group.
	''' </summary>
	Friend Function ASSOCIATION_GROUPINGS_REPORT(ByVal ToNode As Byte, ByRef ReceiveFlags As ReceiveFlags) As Boolean
		Return ReplyToNode(ToNode, ReceiveFlags, New Byte() {CommandClasses.ASSOCIATION, ZW_ASSOCIATION.ASSOCIATION_GROUPINGS_REPORT, 1})
	End Function

	''' <summary>
	''' Multi channel SET: plain node ids go to AssociatedNodes, the node/end point pairs after the
	''' marker to MCAssociatedNodesEndPoints (node id to end point).
	''' </summary>
	Friend Sub MULTI_CHANNEL_ASSOCIATION_SET(ByVal frame() As Byte, ByVal FromNode As Byte)
		Try
			If frame.Length < 10 Then Exit Sub
			Dim MarkerAt As Integer
			For Each N As Byte In AssociationFrameNodes(frame, MarkerAt)
				mvarAPI.AssociatedNodes(N) = frame(8)
			Next
			If MarkerAt > 0 Then
				For i As Integer = MarkerAt + 1 To Math.Min(frame.Length - 1, 5 + frame(5)) - 1 Step 2
					mvarAPI.MCAssociatedNodesEndPoints(frame(i)) = frame(i + 1)
				Next
			End If
			mvarAPI.SaveAssociations()
		Catch ex As Exception
			LogWarning(mvarAPI.gFriendlyName & ": Exception handling MULTI CHANNEL ASSOCIATION SET from node " & FromNode.ToString & ": " & ex.Message)
		End Try
	End Sub

	Friend Sub MULTICHANNEL_ASSOCIATION_REMOVE(ByVal frame() As Byte, ByVal FromNode As Byte)
		Try
			Dim MarkerAt As Integer = -1
			Dim Nodes As List(Of Byte) = If(frame.Length > 9, AssociationFrameNodes(frame, MarkerAt), New List(Of Byte))
			If Nodes.Count = 0 AndAlso MarkerAt < 0 Then
				mvarAPI.ResetAssociations()
			Else
				For Each N As Byte In Nodes
					If mvarAPI.AssociatedNodes.ContainsKey(N) Then mvarAPI.AssociatedNodes.Remove(N)
				Next
				If MarkerAt > 0 Then
					For i As Integer = MarkerAt + 1 To Math.Min(frame.Length - 1, 5 + frame(5)) - 1 Step 2
						If mvarAPI.MCAssociatedNodesEndPoints.ContainsKey(frame(i)) Then mvarAPI.MCAssociatedNodesEndPoints.Remove(frame(i))
					Next
				End If
			End If
			mvarAPI.SaveAssociations()
		Catch ex As Exception
			LogWarning(mvarAPI.gFriendlyName & ": Exception handling MULTI CHANNEL ASSOCIATION REMOVE from node " & FromNode.ToString & ": " & ex.Message)
		End Try
	End Sub

	''' <summary>
	''' Answers a MULTI CHANNEL ASSOCIATION GET with group 1: node ids, the marker, then the
	''' node/end point pairs.
	''' </summary>
	Friend Function MULTI_CHANNEL_ASSOCIATION_GET_REPORT(ByVal ToNode As Byte, ByRef ReceiveFlags As ReceiveFlags) As Boolean
		Try
			Dim bteOUT As New List(Of Byte) From {CommandClasses.MULTI_CHANNEL_ASSOCIATION, ZW_MULTI_CHANNEL_ASSOCIATION.MULTI_CHANNEL_ASSOCIATION_REPORT, 1, MAX_NODES_IN_GROUP, 0}
			For Each N As Byte In mvarAPI.AssociatedNodes.Keys
				bteOUT.Add(N)
			Next
			If mvarAPI.MCAssociatedNodesEndPoints.Count > 0 Then
				bteOUT.Add(0)
				For Each N As Byte In mvarAPI.MCAssociatedNodesEndPoints.Keys
					bteOUT.Add(N)
					bteOUT.Add(CByte(mvarAPI.MCAssociatedNodesEndPoints(N)))
				Next
			End If
			Return ReplyToNode(ToNode, ReceiveFlags, bteOUT.ToArray)
		Catch ex As Exception
			Return False
		End Try
	End Function

	''' <summary>
	''' Answers a MULTI CHANNEL ASSOCIATION GROUPINGS GET: the controller has one group.
	''' </summary>
	Friend Function MULTI_CHANNEL_ASSOCIATION_REPORT(ByVal ToNode As Byte, ByRef ReceiveFlags As ReceiveFlags) As Boolean
		Return ReplyToNode(ToNode, ReceiveFlags, New Byte() {CommandClasses.MULTI_CHANNEL_ASSOCIATION, ZW_MULTI_CHANNEL_ASSOCIATION.MULTI_CHANNEL_ASSOCIATION_GROUPINGS_REPORT, 1})
	End Function

	''' <summary>
	''' Tells the nodes in the controller's group that the controller is being reset.
	''' </summary>
	Friend Sub DEVICE_RESET_LOCALLY_DEVICE_RESET_LOCALLY_NOTIFICATION()
		Try
			For Each N As Byte In mvarAPI.AssociatedNodes.Keys
				ReplyToNode(N, Nothing, New Byte() {&H5A, ZW_DEVICE_RESET_LOCALLY.DEVICE_RESET_LOCALLY_NOTIFICATION}) ' &H5A = Device Reset Locally class
			Next
		Catch ex As Exception
			LogWarning(mvarAPI.gFriendlyName & ": Exception sending DEVICE RESET LOCALLY NOTIFICATION: " & ex.Message)
		End Try
	End Sub

	''' <summary>
	''' Queues an assign-return-route from the device's node to DestNode on the interface's
	''' command queue; False when it cannot be queued.
	''' </summary>
	Friend Function AssignReturnRoutes_Queued(ByRef zd As clsZWaveDevice, ByVal DestNode As Byte) As Boolean
		If zd Is Nothing OrElse mvarAPI.zwCmdQ Is Nothing Then Return False
		Dim e As New zwque_entry With {.command_type = ZW_ConstantsEnums.command_type_values.ADD_RETURN_ROUTES, .zd = zd, .NodeID = zd.Node_ID, .dest_nodeid = DestNode, .Func_ID = Zensys.ZWave.Enums.FUNC.ASSIGN_RETURN_ROUTE}
		mvarAPI.zwCmdQ.Enqueue(e)
		mvarAPI.ARE.Set()
		Return True
	End Function

	Friend Function AssignSUCReturnRoutes_Queued(ByRef zd As clsZWaveDevice) As Boolean
		If zd Is Nothing OrElse mvarAPI.zwCmdQ Is Nothing Then Return False
		Dim e As New zwque_entry With {.command_type = ZW_ConstantsEnums.command_type_values.ADD_SUC_RETURN_ROUTES, .zd = zd, .NodeID = zd.Node_ID, .Func_ID = Zensys.ZWave.Enums.FUNC.FUNC_ID_ZW_ASSIGN_SUC_RETURN_ROUTE}
		mvarAPI.zwCmdQ.Enqueue(e)
		mvarAPI.ARE.Set()
		Return True
	End Function

	''' <summary>
	''' Returns the group count from byte 2 of the groupings report. It returns 0 when the send
	''' fails, no reply arrives, the reply is the 5 bytes "ERROR" under the system default encoding,
	''' the reply is shorter than 3 bytes, or an exception occurs.
	''' </summary>
	Private Function ASSOCIATION_ASSOCIATION_GROUPINGS_GET(ByVal Node_ID As Byte, ByVal MCA As Boolean, ByVal Priority As Boolean) As Byte

		'This command is used to interview a node for information concerning the number of
		'supported association groups. Some nodes support Multi Channel Association groups
		'along with Association groups. When MCA is set, the number of Multi Channel
		'Association groups is requested instead of the regular Association groups.

		Dim bteOUT(1) As Byte
		Dim rXData() As Byte = Nothing
		Dim ErrMsg As String = ""
		Dim SendError As Boolean = False

		If InvalidNode(Node_ID) Then Return 0

		Try
			Dim CC As Byte
			Dim Cmd1 As Byte
			Dim Cmd2 As Byte

			CC = IIf(MCA, CommandClasses.MULTI_CHANNEL_ASSOCIATION, CommandClasses.ASSOCIATION)

			Cmd1 = IIf(MCA, ZW_MULTI_CHANNEL_ASSOCIATION.MULTI_CHANNEL_ASSOCIATION_GROUPINGS_GET, ZW_ASSOCIATION.ASSOCIATION_GROUPINGS_GET)
			Cmd2 = IIf(MCA, ZW_MULTI_CHANNEL_ASSOCIATION.MULTI_CHANNEL_ASSOCIATION_GROUPINGS_REPORT, ZW_ASSOCIATION.ASSOCIATION_GROUPINGS_REPORT)
			bteOUT(0) = CC
			bteOUT(1) = Cmd1
			Try
				If mvarAPI.MASTER_Send_Data(Node_ID, -1, bteOUT, True, CC, New Byte() {Cmd2}, rXData, False, ZWSecureTrans.Undefined, ZWCRC16Trans.Undefined, transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, Priority) = True Then
					'do nothing
				Else
					SendError = True
				End If
				If rXData Is Nothing Then
					SendError = True	'No response received from node
				Else
					'Check for 'ERROR' in response.
					If rXData.Length = 5 And (System.Text.Encoding.Default.GetString(rXData) = "ERROR") Then
						SendError = True
					End If
				End If
			Catch ex As Exception
				SendError = True
			End Try

			If SendError Then Return 0	'Error occured (probably does not support versions)


			If rXData.Length > 2 Then
				Return rXData(2)
			End If

		Catch
		End Try

	End Function

	''' <summary>
	''' Result is always set before returning, except on ThreadAbortException. The frame goes to the
	''' parent node, while messages name zdFrom.
	''' </summary>
	Friend Function ASSOCIATION_ASSOCIATION_REMOVE(ByRef zdFrom As clsZWaveDevice, ByVal group As Byte, _
												   ByVal RemoveNodes() As Byte, ByRef Result As String) As Boolean
		Result = "(Unknown)"
		If zdFrom Is Nothing Then
			Result = "Error, device to remove associations from is NOTHING"
			Return False
		End If
		If zdFrom.ZWData Is Nothing Then
			Result = "Error, device to remove associations from has DATA that is NOTHING"
			Return False
		End If

		Dim zd As clsZWaveDevice = Nothing

		If zdFrom.PARENT Then
			zd = zdFrom
		Else
			zd = zdFrom.GetParent
		End If
		If zd Is Nothing Then
			Result = "Error, could not find the parent device for the device to remove associations from."
			Return False
		End If

		Dim bteOUT() As Byte
		Dim bteData() As Byte = Nothing
		Dim rXData() As Byte = Nothing

		Dim ListOfNodes As New List(Of Byte)

		Dim strNodes As String = ""
		Try
			' Either association class is accepted, but the frame below always uses the
			' ASSOCIATION class.
			If zd.ZWRoot.CheckClass(CommandClasses.ASSOCIATION) Or _
			  zd.ZWRoot.CheckClass(CommandClasses.MULTI_CHANNEL_ASSOCIATION) Then
				'OK TO CONTINUE
			Else
				Result = DeviceName(zdFrom) & " does not support associations, so node cannot be removed."
				LogWarning(Result)
				Return False
			End If
			If RemoveNodes IsNot Nothing AndAlso RemoveNodes.Length > 0 Then
				' Node ID 0 is dropped. If only zeros are given, the call becomes a whole-group
				' removal.
				For Each nd As Byte In RemoveNodes
					If nd > 0 Then
						'OK
						If ListOfNodes.Count = 0 Then
							strNodes = nd.ToString
						Else
							strNodes &= ", " & nd.ToString
						End If
						ListOfNodes.Add(nd)
					End If
				Next
			End If

			If ListOfNodes.Count = 0 Then
				'we are removing all or a group of items
				If group = 0 Then
					'can we?
					If mvarAPI.MyNetwork.CCVersion(zdFrom.Node_ID, CommandClasses.ASSOCIATION) < 2 Then
						Result = DeviceName(zdFrom) & " does not appear to support Version 2 of association and cannot have all nodes in all groups cleared in one command."
						LogWarning(Result)
						Return False
					End If
				End If
				ReDim bteOUT(2)
				bteOUT(0) = CommandClasses.ASSOCIATION
				bteOUT(1) = ZW_ASSOCIATION.ASSOCIATION_REMOVE
				bteOUT(2) = group

			Else
				'we are removing specific items
				If group = 0 Then
					'can we?
					If mvarAPI.MyNetwork.CCVersion(zdFrom.Node_ID, CommandClasses.ASSOCIATION) < 2 Then
						Result = DeviceName(zdFrom) & " does not appear to support Version 2 of association and cannot have specific nodes in all groups cleared in one command."
						LogWarning(Result)
						Return False
					End If
				End If
				' Three header bytes plus one byte per node. For example, nodes 5 and 7 in group 2
				' give class, REMOVE, 2, 5, 7 (upper bound 4).
				ReDim bteOUT(ListOfNodes.Count + 1 + 1)
				bteOUT(0) = CommandClasses.ASSOCIATION
				bteOUT(1) = ZW_ASSOCIATION.ASSOCIATION_REMOVE
				bteOUT(2) = group
				For x As Integer = 3 To ListOfNodes.Count + 2
					bteOUT(x) = ListOfNodes(x - 3)
				Next
			End If

			'Send Data
			'For Reply
			If mvarAPI.MASTER_Send_Data(zd.Node_ID, -1, bteOUT, False, Types.NO_OPERATION, Nothing, bteData, False, ZWSecureTrans.Undefined, ZWCRC16Trans.Undefined, transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False) = False Then
				Result = "Removing Association failed"
				Return False
			End If

			If ListOfNodes.Count = 0 Then
				If group > 0 Then
					Result = "All associations have been removed from " & DeviceName(zdFrom) & " group " & group.ToString
				Else
					Result = "All associations have been removed from " & DeviceName(zdFrom)
				End If
			Else
				If group > 0 Then
					Result = "Association to node(s) " & strNodes & " on group " & group.ToString & " were removed from " & DeviceName(zdFrom)
				Else
					Result = "Association to node(s) " & strNodes & " were removed from " & DeviceName(zdFrom)
				End If
			End If
			Return True

		Catch ex As ThreadAbortException
			Return False
		Catch ex As Exception
			Result = "Removing Association failed" & ex.Message
			Return False
		End Try

	End Function

#End Region

End Class

' Fills in per-node command class data while devices are being created, with one routine each for
' door lock logging, color control, central scene, irrigation and simple AV control. Each routine
' takes the device record at CDIndex from colDevicesCreate and stops if that record is missing or
' Res asks to abort. It then queries the node through the interface DM returns for it and writes
' the results into CI. Finally it stores CI back into the record and puts the record back into
' colDevicesCreate. A vByte of 255 means the class version is not yet known, and a full sync
' re-reads data that is otherwise kept from earlier scans.
#Region "Imports"
Imports System.IO.Ports
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Text
Imports System.Web
Imports System.Threading
Imports System.Timers
Imports HomeSeerAPI
Imports Scheduler
Imports System.Web.Script.Serialization

Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses
Imports Zensys.ZWave.Enums
Imports Zensys.ZWave.Firmware
Imports Zensys.ZWave.Manufacturers
Imports Zensys.ZWave.Products
Imports Zensys.ZWave.Proprietary
Imports HSCF.Communication.ScsServices.Service
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports ZWaveAPI = HSZWLib.ZWaveAPI

#End Region
Partial Friend Class clsZwave

	''' <summary>
	''' Reads the log capacity only when none is stored or the scan is full. It also reads the user
	''' code count when the node has the USER_CODE class and no count is stored yet.
	''' </summary>
	Private Sub Devices_06_XDS_NodeClassFeatures_ClassUtil_DOOR_LOCK_LOGGING(ByVal CDIndex As Integer, ByRef CI As clsZWaveDataV3dot0, ByVal ccType As Zensys.ZWave.CommandClasses.Types, ByRef vByte As Byte, ByRef NoQueue As Boolean, ByRef Instance As Integer, SyncScanType As ZW_ConstantsEnums.SyncType, ByRef Res As ControllerFunction)
		Dim CDI As clsDevicesInfo = Nothing
		Try

			' A failed cast or a bad index leaves CDI as Nothing, so the routine returns without
			' touching anything.
			CDI = CType(colDevicesCreate(CDIndex), clsDevicesInfo)
		Catch ex As Exception
			CDI = Nothing

		End Try
		If CDI Is Nothing Then Exit Sub
		If Not Res Is Nothing AndAlso Res.Abort = True Then Exit Sub

		Util.LogDebug("Devices_06_XDS_NodeClassFeatures_ClassUtil_DOOR_LOCK_LOGGING", Nothing)
		' now do the work							
		Dim devIF As ZWaveAPI = Nothing
		Try


			devIF = DM.GetNodeIF(CDI.Node_ID, myNetwork.HomeID)

			If CI.Door_Lock_Logging_Max_Records <= 0 OrElse SyncScanType = ZW_ConstantsEnums.SyncType.Full Then
				Dim MaxRecords As Short = -1
				MaxRecords = devIF.App.DOOR_LOCK_LOGGING_DOOR_LOCK_LOGGING_RECORDS_SUPPORTED_GET(CDI.Node_ID, ZW_ConstantsEnums.eWaitOrNot.Wait, Instance)

				' The call returns -1 on failure; the stored capacity then stays unchanged and
				' only a warning is logged.
				If MaxRecords > -1 Then CI.Door_Lock_Logging_Max_Records = MaxRecords Else _
				Util.LogWarning("Failed to get the maximum number of door lock logging records for Node " & CDI.Node_ID.ToString & ".  The device may not function properly.", Res)
			End If


			If vByte < 255 Then CI.CommandClass_Version = vByte

			If CDI.CheckClass(Zensys.ZWave.CommandClasses.Types.USER_CODE) Then
				' A count of 0 is treated as not yet read. A reply of 0 or less is not stored, so
				' the query repeats on later scans until the node reports users.
				If CI.User_Codes_Count = 0 Then
					Dim UserCodeCount As Integer = 0
					' Queried with the instance already recorded in CI, not with the Instance
					' argument.
					UserCodeCount = devIF.App.USER_CODE_USERS_NUMBER_GET(CDI.Node_ID, CI.CommandClass_Instance)

					If UserCodeCount > 0 Then

						CI.User_Codes_Count = UserCodeCount
					End If
				End If
			End If

			' CI is written into the record and the record into the collection so the new values
			' are kept; a failure while storing the record is ignored.
			CDI(ccType, Instance) = CI


			Try
				colDevicesCreate(CDIndex) = CDI

			Catch ex As Exception

			End Try

		Catch ex As Exception
			Util.LogError("Exception in Class SubDevice Creation for CC-DOOR_LOCK_LOGGING: " & ex.Message, Nothing)
		End Try
	End Sub


	''' <summary>
	''' Turns the node's capability bitmask into a list of color IDs and makes one sub-device per
	''' color under ccType and Instance, replacing the class-level entry. Class type, instance and
	''' version are written into CI before the early exit, so they are updated even when the stored
	''' list is reused. The node queries here are not inside a Try, so an exception from them
	''' reaches the caller.
	''' </summary>
	Private Sub Devices_06_XDS_NodeClassFeatures_ClassUtil_COLOR_CONTROL(ByVal CDIndex As Integer, ByRef CI As clsZWaveDataV3dot0, ByVal ccType As Zensys.ZWave.CommandClasses.Types, ByRef vByte As Byte, ByRef NoQueue As Boolean, ByRef Instance As Integer, SyncScanType As ZW_ConstantsEnums.SyncType, ByRef Res As ControllerFunction)
		Dim CDI As clsDevicesInfo = Nothing
		Dim CDI_Sub As clsZWaveDevice = Nothing
		Try

			CDI = CType(colDevicesCreate(CDIndex), clsDevicesInfo)
		Catch ex As Exception
			CDI = Nothing

		End Try
		If CDI Is Nothing Then Exit Sub
		If Not Res Is Nothing AndAlso Res.Abort = True Then Exit Sub

		Util.LogDebug("Devices_06_NodeClassFeatures_ClassUtil_COLOR_CONTROL", Nothing)
		' now do the work							
		Dim devIF As ZWaveAPI = Nothing
		CI.CommandClass = ccType
		CI.CommandClass_Instance = Instance
		If Not vByte = 255 Then CI.CommandClass_Version = vByte
		' A non-empty Support_Byte means capabilities were read before; only a full sync reads
		' them again.
		If CI.Support_Byte IsNot Nothing AndAlso CI.Support_Byte.Length > 0 AndAlso Not SyncScanType = ZW_ConstantsEnums.SyncType.Full Then Exit Sub

		devIF = DM.GetNodeIF(CDI.Node_ID, myNetwork.HomeID)

		Dim sRes() As Byte = devIF.App.COLOR_CONTROL_COLOR_CONTROL_CAPABILITY_GET(CDI.Node_ID, Instance)

		If sRes IsNot Nothing AndAlso sRes.Length > 2 Then
			' A reply whose bytes read as the text ERROR is a failure, and the routine returns
			' without changes.
			If System.Text.Encoding.Default.GetString(sRes) = "ERROR" Then _
				Exit Sub

			' Only a reply whose first two bytes are &H33 and &H2 is parsed; any other reply
			' leaves the record as it was.
			If sRes(0) = &H33 And sRes(1) = &H2 Then

				Dim Lbytes As New List(Of Byte)

				' Bytes 2 and 3 are bitmasks: bit r of byte 2 gives color ID r, and bit r of byte
				' 3 gives ID r + 8. For example, byte 2 = &H1C and byte 3 = &H01 set bits 2, 3 and
				' 4 and then bit 0, giving IDs 2, 3, 4 and 8.
				For i = 2 To 3
					For r As Byte = 0 To 7

						If 2 ^ r And sRes(i) Then
							Dim conv As Byte
							If i = 2 Then conv = r Else conv = r + 8

							Lbytes.Add(conv)
						End If
					Next
				Next
				' The same ID list is kept both on CI and on the device record.
				CI.Support_Byte = Lbytes.ToArray

				CDI.Support_Byte = Lbytes.ToArray

				' Clearing the plain class-and-instance entry leaves only the per-color entries
				' made below for this class.
				CDI(ccType, Instance) = Nothing

				' For manufacturer IDs 30 and 12, a single sub-device keyed as Blue is made and
				' carries the full ID list, instead of one sub-device per color.
				If CDI.Manufacturer_ID = 30 Or CDI.Manufacturer_ID = 12 Then

					Dim ccsType As ZW_ConstantsEnums.COLOR_CONTROL_CAPABILITY_ID = ZW_ConstantsEnums.COLOR_CONTROL_CAPABILITY_ID.Blue
					' An existing associated device for this node, class, instance and color is
					' reused so its stored data is kept; otherwise the record's indexer supplies
					' the data object.
					CDI_Sub = Find_Associated_Device_by_ccType_Subtype(CDI.Node_ID, ccType, Instance, 1, ccsType)

					If CDI_Sub IsNot Nothing Then
						' CI is ByRef, so each reassignment here also changes the caller's
						' variable. When the routine ends, the caller holds the last sub-device
						' written.
						CI = CDI_Sub.ZWData
					Else
						CI = CDI(ccType, Instance, 1, ccsType)
					End If
					CI.CommandClass = ccType
					If Not vByte = 255 Then CI.CommandClass_Version = vByte
					' Each sub-device gets its own copy of the ID list, because ToArray builds a
					' new array on every call.
					CI.Support_Byte = Lbytes.ToArray
					CDI(ccType, Instance, 1, ccsType) = CI

				Else

					If Lbytes.Count > 0 Then
						Dim FoundRGB(2) As Boolean
						' Each supported ID is logged and gets its own sub-device, while FoundRGB
						' tracks whether Red, Green and Blue appear.
						For Each ColorID As Byte In Lbytes
							Dim ccsType As ZW_ConstantsEnums.COLOR_CONTROL_CAPABILITY_ID = CType(ColorID, ZW_ConstantsEnums.COLOR_CONTROL_CAPABILITY_ID)

							Util.LogInfo("Node " & CDI.Node_ID.ToString & " Supports Color Capability ID " & ccsType.ToString.Replace("_", " "), Res)

							If ccsType = ZW_ConstantsEnums.COLOR_CONTROL_CAPABILITY_ID.Red Then FoundRGB(0) = True
							If ccsType = ZW_ConstantsEnums.COLOR_CONTROL_CAPABILITY_ID.Green Then FoundRGB(1) = True
							If ccsType = ZW_ConstantsEnums.COLOR_CONTROL_CAPABILITY_ID.Blue Then FoundRGB(2) = True

							CDI_Sub = Find_Associated_Device_by_ccType_Subtype(CDI.Node_ID, ccType, Instance, 1, ccsType)

							If CDI_Sub IsNot Nothing Then
								CI = CDI_Sub.ZWData
							Else
								CI = CDI(ccType, Instance, 1, ccsType)
							End If
							CI.CommandClass = ccType
							If Not vByte = 255 Then CI.CommandClass_Version = vByte
							CI.Support_Byte = Lbytes.ToArray
							CDI(ccType, Instance, 1, ccsType) = CI
						Next


						If Not (CDI.Manufacturer_ID = 30 Or CDI.Manufacturer_ID = 12) Then

							' When Red, Green and Blue are all present, an extra White_1
							' sub-device is added next to them.
							If FoundRGB(0) = True And FoundRGB(1) = True And FoundRGB(2) = True Then


								Dim ccsType As ZW_ConstantsEnums.COLOR_CONTROL_CAPABILITY_ID = ZW_ConstantsEnums.COLOR_CONTROL_CAPABILITY_ID.White_1
								CDI_Sub = Find_Associated_Device_by_ccType_Subtype(CDI.Node_ID, ccType, Instance, 1, ccsType)

								If CDI_Sub IsNot Nothing Then
									CI = CDI_Sub.ZWData
								Else
									CI = CDI(ccType, Instance, 1, ccsType)
								End If
								CI.CommandClass = ccType
								If Not vByte = 255 Then CI.CommandClass_Version = vByte
								CI.Support_Byte = Lbytes.ToArray
								CDI(ccType, Instance, 1, ccsType) = CI
							End If
						End If
					End If
				End If

				Try
					colDevicesCreate(CDIndex) = CDI
				Catch ex As Exception
				End Try
			End If
		End If
	End Sub

	''' <summary>
	''' Settles the class version first, because it decides which form of the supported-keys query
	''' is used. It then reads the scene key list when needed.
	''' </summary>
	Private Sub Devices_06_XDS_NodeClassFeatures_ClassUtil_CENTRAL_SCENE(ByVal CDIndex As Integer, ByRef CI As clsZWaveDataV3dot0, ByVal ccType As Zensys.ZWave.CommandClasses.Types, ByRef vByte As Byte, ByRef NoQueue As Boolean, ByRef Instance As Integer, SyncScanType As ZW_ConstantsEnums.SyncType, ByRef Res As ControllerFunction)
		Dim CDI As clsDevicesInfo = Nothing
		Try

			CDI = CType(colDevicesCreate(CDIndex), clsDevicesInfo)
		Catch ex As Exception
			CDI = Nothing

		End Try
		If CDI Is Nothing Then Exit Sub
		If Not Res Is Nothing AndAlso Res.Abort = True Then Exit Sub

		Util.LogDebug("Devices_06_XDS_NodeClassFeatures_ClassUtil_CENTRAL_SCENE", Nothing)
		' now do the work							
		Dim devIF As ZWaveAPI = Nothing
		Try


			devIF = DM.GetNodeIF(CDI.Node_ID, myNetwork.HomeID)

			Dim QueryVersion As Boolean = False
			Dim bSupportTiered As Boolean = False



			If vByte < 255 Then

				CI.CommandClass_Version = vByte
			Else

				'have not gotten cc version from advanced node query
				QueryVersion = True

				' With no version from earlier queries, the node is asked directly. vByte is
				' ByRef, so the caller also sees the reply, and a reply of 255 still counts as
				' unknown.
				vByte = devIF.App.VERSION_VERSION_COMMAND_CLASS_GET(CDI.Node_ID, Zensys.ZWave.CommandClasses.Types.CENTRAL_SCENE, False)
				If CInt(vByte) < 255 Then
					CI.CommandClass_Version = vByte
					QueryVersion = False
				End If
			End If
			' Tiered support is requested when the version is unknown or below 2; for example,
			' version 1 sets it and version 3 does not.
			If QueryVersion = True Or CI.CommandClass_Version < 2 Then
				bSupportTiered = True
			End If


			' The key list is read again when Support_UShort is empty or the scan is full. On
			' failure only a warning is logged, and any earlier CentralScene value stays.
			If CI.Support_UShort Is Nothing OrElse CI.Support_UShort.Length = 0 OrElse SyncScanType = ZW_ConstantsEnums.SyncType.Full Then

				Dim Keys() As clsCentralSceneKeys = Nothing

				If Not devIF.App.CENTRAL_SCENE_CENTRAL_SCENE_SUPPORTED_GET(CDI.Node_ID, Keys, bSupportTiered, Instance) Then
					Util.LogWarning("Failed to get the list of Central Scene Keys for Node " & CDI.Node_ID.ToString & ". Scene triggers may not be able to be used.", Res)
				Else
					CI.CentralScene = Keys
				End If
			End If
			CI.CommandClass = ccType
			CI.CommandClass_Instance = Instance

			' Stored under the full key built from CI's own type, subtype and scale, not just
			' class and instance.
			CDI(ccType, Instance, CI.ccs_Type, CI.ccs_SubType, CI.ccs_Scale) = CI
			Try
				colDevicesCreate(CDIndex) = CDI

			Catch ex As Exception

			End Try
		Catch ex As Exception
			Util.LogError("Exception in Class SubDevice Creation for CC-CENTRAL_SCENE: " & ex.Message, Nothing)
		End Try
	End Sub
	''' <summary>
	''' Records the class version the same way as the central scene routine, then keeps the node's
	''' raw irrigation info reply on CI.
	''' </summary>
	Private Sub Devices_06_XDS_NodeClassFeatures_ClassUtil_IRRIGATION(ByVal CDIndex As Integer, ByRef CI As clsZWaveDataV3dot0, ByVal ccType As Zensys.ZWave.CommandClasses.Types, ByRef vByte As Byte, ByRef NoQueue As Boolean, ByRef Instance As Integer, SyncScanType As ZW_ConstantsEnums.SyncType, ByRef Res As ControllerFunction)
		Dim CDI As clsDevicesInfo = Nothing
		Try

			CDI = CType(colDevicesCreate(CDIndex), clsDevicesInfo)
		Catch ex As Exception
			CDI = Nothing

		End Try
		If CDI Is Nothing Then Exit Sub
		If Not Res Is Nothing AndAlso Res.Abort = True Then Exit Sub

		Util.LogDebug("Devices_06_XDS_NodeClassFeatures_ClassUtil_IRRIGATION", Nothing)
		' now do the work							
		Dim devIF As ZWaveAPI = Nothing
		Try


			devIF = DM.GetNodeIF(CDI.Node_ID, myNetwork.HomeID)

			Dim QueryVersion As Boolean = False
			Dim bSupportTiered As Boolean = False



			If vByte < 255 Then

				CI.CommandClass_Version = vByte
			Else

				'have not gotten cc version from advanced node query
				QueryVersion = True

				vByte = devIF.App.VERSION_VERSION_COMMAND_CLASS_GET(CDI.Node_ID, ccType, False)
				If CInt(vByte) < 255 Then
					CI.CommandClass_Version = vByte
					QueryVersion = False
				End If
			End If
			If QueryVersion = True Or CI.CommandClass_Version < 2 Then
				bSupportTiered = True
			End If


			Dim Res_IrrInfo() As Byte = devIF.App.IRRIGATION_INFO_GET(CDI.Node_ID, Instance)

			' A Nothing reply ends the routine before anything is stored in the record.
			If Res_IrrInfo Is Nothing Then
				Util.LogDebug("Error getting Irrigation Info, cannot continue.", Nothing)
				Exit Sub
			End If
			CI.Support_Byte = Res_IrrInfo

			CI.CommandClass = ccType
			CI.CommandClass_Instance = Instance

			' Bytes 2 and 3 of the reply are read as counts. A reply shorter than four bytes
			' throws here and is logged by the outer Catch without the record being stored.
			Dim FlowSensors As Integer = Res_IrrInfo(3)
			Dim ValveCount As Integer = Res_IrrInfo(2)


			CDI(ccType, Instance, CI.ccs_Type, CI.ccs_SubType, CI.ccs_Scale) = CI
			Util.LogInfo("Node " & CDI.Node_ID.ToString & " supports " & FlowSensors.ToString & " valves.", Res)
			Try
				colDevicesCreate(CDIndex) = CDI

			Catch ex As Exception

			End Try
		Catch ex As Exception
			Util.LogError("Exception in Class SubDevice Creation for CC-IRRIGATION: " & ex.Message, Nothing)
		End Try
	End Sub

	''' <summary>
	''' Reads the node's supported AV control codes when none are stored or the scan is full, then
	''' records the version and stores the record.
	''' </summary>
	Private Sub Devices_06_XDS_NodeClassFeatures_ClassUtil_SIMPLE_AV_CONTROL(ByVal CDIndex As Integer, ByRef CI As clsZWaveDataV3dot0, ByVal ccType As Zensys.ZWave.CommandClasses.Types, ByRef vByte As Byte, ByRef NoQueue As Boolean, ByRef Instance As Integer, SyncScanType As ZW_ConstantsEnums.SyncType, ByRef Res As ControllerFunction)

		Dim CDI As clsDevicesInfo = Nothing
		Try

			CDI = CType(colDevicesCreate(CDIndex), clsDevicesInfo)
		Catch ex As Exception
			CDI = Nothing

		End Try
		If CDI Is Nothing Then Exit Sub
		If Not Res Is Nothing AndAlso Res.Abort = True Then Exit Sub

		Util.LogDebug("Devices_06_NodeClassFeatures_ClassUtil_SIMPLE_AV_CONTROL", Nothing)
		' now do the work							
		Dim devIF As ZWaveAPI = Nothing
		Try

			If CI.Support_UShort Is Nothing OrElse CI.Support_UShort.Length = 0 OrElse SyncScanType = ZW_ConstantsEnums.SyncType.Full Then


				devIF = DM.GetNodeIF(CDI.Node_ID, myNetwork.HomeID)

				' Keys starts as the stored list and is passed to the combined get-and-supported
				' call; it is copied into CI only when the call reports success.
				Dim Keys() As UShort = CI.Support_UShort

				If Not devIF.App.SIMPLE_AV_CONTROL_SIMPLE_AV_CONTROL_GET_and_SUPPORTED(CDI.Node_ID, Keys, Instance) Then Util.LogWarning("Failed to get the list of AV control codes for Node " & CDI.Node_ID.ToString & ".  The device may not function properly.", Res) Else _
					CI.Support_UShort = Keys
			End If

			' The version is stored only when known, since 255 marks an unknown version.
			If vByte < 255 Then CI.CommandClass_Version = vByte

			CDI(ccType, Instance, CI.ccs_Type, CI.ccs_SubType, CI.ccs_Scale) = CI
			Try
				colDevicesCreate(CDIndex) = CDI

			Catch ex As Exception

			End Try
		Catch ex As Exception
			Util.LogError("Exception in Class SubDevice Creation for CC-SIMPLE_AV_CONTROL: " & ex.Message, Nothing)
		End Try


	End Sub


End Class

Imports Zensys.ZWave.CommandClasses
Imports Zensys.ZWave
Imports HSPI_ZWaveLib.ZW_ConstantsEnums
Imports Zensys.ZWave.SerialAPI
Imports Zensys.ZWave.SerialAPI.Functions

Partial Class clsZwave
	Inherits Object

#Region "Create Devices, Sub-Devices and Associated Devices"
	''' <summary>
	''' Builds the METER children for one node or endpoint. Supported meter data comes from a stored
	''' support object when the device or its parent has one. Otherwise the node is asked: METER GET
	''' for version 1, METER SUPPORTED GET for later versions. Each supported scale is then passed
	''' to the _Util routine.
	''' </summary>
	Friend Sub Devices_06_XDS_NodeClassFeatures_ClassUtil_METER(ByVal CDIndex As Integer, ByVal ccType As Zensys.ZWave.CommandClasses.Types, ByVal NoQueue As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, ByRef Res As ControllerFunction, ByVal Instance As Integer)
		'here we are looking for the METER command class
		'if there are NO ENDPOINTS, then the CHILD could only be a SENSOR, and belong to the NODE itself
		'or a child could belong to an ENDPOINT.  The ENDPOINT that is a BUTTON may or may not have a SENSOR.  The Instance variable tells whether the ENDPOINT is
		'a SENSOR or the actual NODE


		Dim DevicesToCheckFor1 As clsMETER_SUPPORTED = Nothing

		Dim DevicesInfo As clsDevicesInfo = Nothing
		Try
			DevicesInfo = colDevicesCreate(CDIndex)
		Catch exDI As Exception
			DevicesInfo = Nothing
		End Try
		' A missing entry ends the call before anything is logged or sent to the node.
		If DevicesInfo Is Nothing Then Exit Sub

		Dim hsMyInterface As ZWaveAPI = Nothing
		If Res IsNot Nothing AndAlso Res.Abort = True Then Exit Sub


		'There is NO COMMAND CLASS specific Command Class Version, so we must use 0
		'if we do not get the version, and fall back to version==0, then we will simply use version==1
		'This is one of the few suject in the Z-Wave Library Extension that requires the use of specific
		'features of a particular version of a command class.

		Util.LogDebug("Devices_06_NodeClassFeatures_ClassUtil_METER", Nothing, "")
		Util.LogDebug("==============================================================================================================================", Nothing, "")
		Util.LogDebug(" UtilChild called to create METER children of node " & DevicesInfo.Node_ID.ToString & ", Type=" & ccType.ToString & ", EndPoint=" & Instance.ToString, Nothing, "")
		Util.LogDebug("==============================================================================================================================", Nothing, "")

		' The dispatcher only routes METER here, so this guard only catches direct misuse.
		If ccType <> Types.METER Then
			Util.LogDebug("==============================================================================================================================", Nothing, "")
			Util.LogDebug(" UtilChild called to create METER children, but the command class passed to this procedure is not METER! :=" & ccType.ToString, Nothing, "")
			Util.LogDebug("==============================================================================================================================", Nothing, "")
			Exit Sub
		End If

		Try
			Dim SuppFound As Boolean = False
			' A stored support object on the device, or on its parent for a child device, is
			' reused. The node is not asked again during this scan.
			If DevicesInfo.FoundDevice IsNot Nothing Then
				If DevicesInfo.FoundDevice.PARENT Then
					If DevicesInfo.FoundDevice.ZWData.Meter_Support_Obj IsNot Nothing Then
						DevicesToCheckFor1 = DevicesInfo.FoundDevice.ZWData.Meter_Support_Obj
						SuppFound = True
					End If
				Else

					Dim _Parent As clsZWaveDevice = DevicesInfo.FoundDevice.GetParent
					If _Parent IsNot Nothing AndAlso _Parent.ZWData.Meter_Support_Obj IsNot Nothing Then
						DevicesToCheckFor1 = _Parent.ZWData.Meter_Support_Obj
						SuppFound = True
					End If
				End If
			End If

			Dim parent_DevicesCC_Ver As Byte = 0
			Dim parent_dev As clsZWaveDevice = Nothing
			' Finds the first existing device for meter types 1 to 3 and scale bits 1, 2, 4 ... 64
			' (2^0 to 2^6). Its stored command class version is used so the node need not be
			' asked.
			For MeterType As Byte = 1 To 3
				For ScaleBit As Byte = 0 To 6
					Dim MyBitValue As Integer = 2 ^ ScaleBit
					parent_dev = Nothing
					parent_dev = Find_Associated_Device_by_ccType_Type_Scale(DevicesInfo.Node_ID, ccType, Instance, MeterType, MyBitValue)
					If parent_dev IsNot Nothing Then Exit For
				Next
				If parent_dev IsNot Nothing Then Exit For
			Next

			If parent_dev IsNot Nothing Then parent_DevicesCC_Ver = parent_dev.ZWData.CommandClass_Version

			' Version 0 means no existing device supplied a version.
			If parent_DevicesCC_Ver = 0 Then 'not yet created, so get this from the node under query
				'is the source Secure?
				Dim NodeIsSecure As Boolean = False
				If MyNetwork IsNot Nothing Then
					If MyNetwork.NodeSupportsClass(DevicesInfo.Node_ID, CType(152, Types)) Then NodeIsSecure = True 'this is the hex code for the security protocol
				End If
				hsMyInterface = DM.GetNodeIF(DevicesInfo.Node_ID, MyNetwork.HomeID)
				parent_DevicesCC_Ver = hsMyInterface.App.VERSION_VERSION_COMMAND_CLASS_GET(DevicesInfo.Node_ID, ccType, NodeIsSecure)
				' 255 is the failure result of the version query. Nothing for METER is built then.
				If parent_DevicesCC_Ver = 255 Then Exit Sub
			End If

			' SuppFound starts True here and is cleared by any check the reply fails.
			If DevicesToCheckFor1 Is Nothing Then
				hsMyInterface = DM.GetNodeIF(DevicesInfo.Node_ID, MyNetwork.HomeID)

				SuppFound = True
				Dim MySuppBytes() As Byte = Nothing

				' A valid reply starts with the METER class byte, then command 2 (METER report).
				If parent_DevicesCC_Ver = 1 Then 'this CC Version can use the older METER GET command
					MySuppBytes = hsMyInterface.App.METER_METER_GET(DevicesInfo.Node_ID, eWaitOrNot.Wait, Zensys.ZWave.FrameGenerator.Zw_MeterGetFrame(), Instance, False)
					If MySuppBytes Is Nothing OrElse MySuppBytes.Length < 2 Then SuppFound = False
					If SuppFound AndAlso MySuppBytes(0) <> Types.METER Then SuppFound = False
					If SuppFound AndAlso MySuppBytes(1) <> 2 Then SuppFound = False 'METER report
				Else 'version is teh higher one, so use the new METER_SUPPORTED_GET commands
					' A valid reply has at least 4 bytes, starting with the METER class byte and
					' command 4 (METER SUPPORTED report).
					MySuppBytes = hsMyInterface.App.METER_METER_SUPPORTED_GET(DevicesInfo.Node_ID, Instance)
					If MySuppBytes IsNot Nothing Then
						If MySuppBytes.Length < 4 Then SuppFound = False
					Else
						SuppFound = False
					End If
					If SuppFound AndAlso MySuppBytes(0) <> Types.METER Then SuppFound = False
					If SuppFound AndAlso MySuppBytes(1) <> 4 Then SuppFound = False 'METER SUPP report
				End If

				If SuppFound = True Then
					DevicesToCheckFor1 = New clsMETER_SUPPORTED
					' The indexer takes the version, so the same bytes are read by the layout of
					' that version.
					DevicesToCheckFor1(parent_DevicesCC_Ver) = MySuppBytes
					' Bytes that don't fill the object count as a failed query and are not stored
					' on DevicesInfo.
					If DevicesToCheckFor1.Populated Then
						DevicesInfo.Support_Byte = MySuppBytes
						DevicesInfo.Meter_Support_Obj = DevicesToCheckFor1
						Try
							colDevicesCreate(CDIndex) = DevicesInfo
						Catch exUpdated_DevicesInfo_0 As Exception

						End Try
					Else
						SuppFound = False
					End If
				End If
			Else
				' Copies the reused object onto DevicesInfo so the _Util routine sees a populated
				' support object.
				DevicesInfo.Meter_Support_Obj = DevicesToCheckFor1
			End If

			If SuppFound = False Or DevicesToCheckFor1 Is Nothing Then
				Util.LogWarning("Could not get the supported METER information from node " & DevicesInfo.Node_ID.ToString & ", so devices for the METER class will not be created or rebuilt.", Nothing, "")
				Util.LogDebug("Could not get the supported METER information from node " & DevicesInfo.Node_ID.ToString & ", so devices for the METER class will not be created or rebuilt.", Nothing, "")
				Exit Sub
			End If

			' -1 marks "no scale read yet" before each lookup.
			Dim meter_supported_scale As ZW_METER_SCALE_SUPPORTED_VALUES = -1 'This is the HSPI_ZWaveLib.ZW_ConstantsEnums.ZW_METER_SCALE_SUPPORTED_VALUES 
			Dim BIT_AS_BYTE As Byte = 0

			' Only electric, gas and water meters get devices. Any other type logs a warning and
			' exits without writing DevicesInfo back.
			Select Case DevicesToCheckFor1.Meter_Type
				Case = METER_REPORT_METER_TYPE.Electric_meter,
			METER_REPORT_METER_TYPE.Gas_meter,
			METER_REPORT_METER_TYPE.Water_meter
					' Version 1 passes the scale index 0 to 2 as ScaleSuppType, and only
					' ACCUMULATED scales become devices.
					If parent_DevicesCC_Ver = 1 Then 'this CC Version can use the older version of the command set, and has no specific SCALE to request, so get them all
						For w As Integer = 0 To 2 'signal for ACCUMULATED
							meter_supported_scale = -1
							meter_supported_scale = DevicesToCheckFor1.Scale_Supported(w)
							'Accumulated Scale
							If meter_supported_scale = ZW_ConstantsEnums.ZW_METER_SCALE_SUPPORTED_VALUES.ACCUMULATED Then
								Select Case DevicesToCheckFor1.Meter_Type
									Case = METER_REPORT_METER_TYPE.Electric_meter
										Dim scale_type As ZW_METER_SUPPORTED_SCALE_electric_bit = ZW_METER_SUPPORTED_SCALE_electric_bit.ELECTRIC_kWh
									Case = METER_REPORT_METER_TYPE.Gas_meter
										Dim scale_type As ZW_METER_SUPPORTED_SCALE_gas_bit = ZW_METER_SUPPORTED_SCALE_gas_bit.GAS_cuM
									Case = METER_REPORT_METER_TYPE.Water_meter
										Dim scale_type As ZW_METER_SUPPORTED_SCALE_water_bit = w
								End Select
								Devices_06_XDS_NodeClassFeatures_ClassUtil_METER_Util(CDIndex, DevicesToCheckFor1, w, NoQueue, parent_DevicesCC_Ver, SyncScanType, Instance)
							End If
						Next
					Else
						' Later versions pass the bit value (x=3 gives 8) as ScaleSuppType, and
						' both INSTANT and ACCUMULATED scales become devices. The _Util routine
						' converts either form using the version.
						For x As Integer = 0 To 6 'signal for INSTANT METER VALULES
							Dim MyBitValue As Integer = 2 ^ x
							BIT_AS_BYTE = MyBitValue
							meter_supported_scale = -1
							meter_supported_scale = DevicesToCheckFor1.Scale_Supported(MyBitValue)
							'Instant Scale
							If meter_supported_scale = ZW_ConstantsEnums.ZW_METER_SCALE_SUPPORTED_VALUES.INSTANT Or meter_supported_scale = ZW_ConstantsEnums.ZW_METER_SCALE_SUPPORTED_VALUES.ACCUMULATED Then
								Select Case DevicesToCheckFor1.Meter_Type
									Case = METER_REPORT_METER_TYPE.Electric_meter
										Dim scale_type As ZW_METER_SUPPORTED_SCALE_electric_bit = BIT_AS_BYTE
										' Instance below 1 means the node itself rather than an
										' endpoint.
										If Instance < 1 Then
											Util.LogInfo("Node " & DevicesInfo.Node_ID.ToString & " Meter is Supported for " & DevicesToCheckFor1.Meter_Type.ToString & ", Type " & scale_type.ToString & ", Scale is " & meter_supported_scale.ToString, Nothing, "")
										Else
											Util.LogInfo("Node " & DevicesInfo.Node_ID.ToString & " Meter Instance " & Instance.ToString & " is Supported for " & DevicesToCheckFor1.Meter_Type.ToString & ", Type " & scale_type.ToString & ", Scale is " & meter_supported_scale.ToString, Nothing, "")
										End If
									Case = METER_REPORT_METER_TYPE.Gas_meter
										Dim scale_type As ZW_METER_SUPPORTED_SCALE_gas_bit = BIT_AS_BYTE
										If Instance < 1 Then
											Util.LogInfo("Node " & DevicesInfo.Node_ID.ToString & " Meter is Supported for " & DevicesToCheckFor1.Meter_Type.ToString & ", Type " & scale_type.ToString & ", Scale is " & meter_supported_scale.ToString, Nothing, "")
										Else
											Util.LogInfo("Node " & DevicesInfo.Node_ID.ToString & " Meter Instance " & Instance.ToString & " is Supported for " & DevicesToCheckFor1.Meter_Type.ToString & ", Type " & scale_type.ToString & ", Scale is " & meter_supported_scale.ToString, Nothing, "")
										End If
									Case = METER_REPORT_METER_TYPE.Water_meter
										Dim scale_type As ZW_METER_SUPPORTED_SCALE_water_bit = BIT_AS_BYTE
										If Instance < 1 Then
											Util.LogInfo("Node " & DevicesInfo.Node_ID.ToString & " Meter is Supported for " & DevicesToCheckFor1.Meter_Type.ToString & ", Type " & scale_type.ToString & ", Scale is " & meter_supported_scale.ToString, Nothing, "")
										Else
											Util.LogInfo("Node " & DevicesInfo.Node_ID.ToString & " Meter Instance " & Instance.ToString & " is Supported for " & DevicesToCheckFor1.Meter_Type.ToString & ", Type " & scale_type.ToString & ", Scale is " & meter_supported_scale.ToString, Nothing, "")
										End If
								End Select

								Devices_06_XDS_NodeClassFeatures_ClassUtil_METER_Util(CDIndex, DevicesToCheckFor1, MyBitValue, NoQueue, parent_DevicesCC_Ver, SyncScanType, Instance)
							End If
						Next
					End If
				Case Else
					Util.LogWarning("Could not get the METER TYPE from node " & DevicesInfo.Node_ID.ToString & ", so devices for the METER class will not be created or rebuilt.", Res, "")
					Util.LogDebug("Could not get the METER TYPE from node " & DevicesInfo.Node_ID.ToString & ", so devices for the METER class will not be created or rebuilt.", Nothing, "")
					Exit Sub
			End Select

			' Write-back so entries added by the _Util calls stay in the list.
			Try
				colDevicesCreate(CDIndex) = DevicesInfo
			Catch exUpdateDevicesInfo_0 As Exception
			End Try
		Catch exCreate As Exception
			Util.LogError("Exception in Devices_06_XDS_NodeClassFeatures_ClassUtil_METER: " & exCreate.Message, Nothing, "")
		End Try
	End Sub
	''' <summary>
	''' Registers the data object for one meter type and scale on DevicesInfo. ScaleSuppType is a
	''' scale index for version 1 and a bit value otherwise. VScale is the report scale derived from
	''' it.
	''' </summary>
	Friend Sub Devices_06_XDS_NodeClassFeatures_ClassUtil_METER_Util(ByVal CDIndex As Integer, ByRef Supp As clsMETER_SUPPORTED, ByVal ScaleSuppType As Byte, ByVal NoQueue As Boolean, ByVal ccVer As Byte, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByVal Instance As Integer = -1)
		Dim cPropD As clsZWaveDevice = Nothing
		Dim NeedSupportObject As Boolean = False
		Dim DeviceName As String = ""
		Dim NewZWaveV3_Obj As clsZWaveDataV3dot0 = Nothing
		Dim DevicesInfo As clsDevicesInfo = Nothing
		Dim Proc_CCType As Zensys.ZWave.CommandClasses.Types = Zensys.ZWave.CommandClasses.Types.METER

		If Supp Is Nothing Then Exit Sub
		If Supp.Populated = False Then Exit Sub

		' Computed before the null checks. Supp is already known to be non-Nothing and populated
		' here.
		Dim VScale As Byte = Util.Convert_Meter_Support_to_Report(Supp.Meter_Type, ScaleSuppType, ccVer)

		Try
			DevicesInfo = colDevicesCreate(CDIndex)
		Catch exDI As Exception
			DevicesInfo = Nothing
		End Try

		Util.LogDebug("Devices_06_NodeClassFeatures_ClassUtil_METER_Util", Nothing, "")
		Try
			If DevicesInfo Is Nothing Then
				Util.LogDebug("ERROR: UtilChild_Meter_Util called with a NOTHING DevicesInfo", Nothing, "")
				Exit Sub
			End If
			If Supp Is Nothing Then
				Util.LogDebug("ERROR: UtilChild_Meter_Util called with an invalid Meter Support Object", Nothing, "")
				Exit Sub
			End If
			' An enum compared with Nothing tests for 0, so meter type 0 is rejected here.
			If Supp.Meter_Type = Nothing Then
				Util.LogDebug("ERROR: UtilChild_Meter_Util called with an UNKNOWN Meter Type", Nothing, "")
				Exit Sub
			End If
			' Rejects raw values that have no name in METER_REPORT_METER_TYPE.
			If System.Enum.IsDefined(GetType(ZW_ConstantsEnums.METER_REPORT_METER_TYPE), Supp.Meter_Type) = False Then
				Util.LogDebug("ERROR: UtilChild_Meter_Util called with an UNDEFINED Meter Type=" & Supp.Meter_Type.ToString, Nothing, "")
				Exit Sub
			End If

			'at this point, the Support_Byte object is SUPPORTED by the device.
			'by now, we know that this is SUPPORTED, so we can set the property for this device to the support byte

			DevicesInfo(Proc_CCType, Instance, -1, -1, -1) = Nothing
			' Keyed by class, instance, meter type, no subtype (-1) and report scale. The same key
			' is used when storing back below.
			NewZWaveV3_Obj = DevicesInfo(Proc_CCType, Instance, Supp.Meter_Type, -1, VScale)

			NewZWaveV3_Obj.CommandClass_Version = ccVer

			Dim hsMyInterface As ZWaveAPI = Nothing
			' CommandClass_Version was just set to ccVer, so this branch runs only when the caller
			' passed 0.
			If NewZWaveV3_Obj.CommandClass_Version = 0 And NewZWaveV3_Obj.GotCCVersion = False Then

				'is the source Secure?
				Dim NodeIsSecure As Boolean = False
				If MyNetwork IsNot Nothing Then
					If MyNetwork.NodeSupportsClass(DevicesInfo.Node_ID, CType(152, Types)) Then NodeIsSecure = True 'this is the hex code for the security protocol
				End If
				hsMyInterface = DM.GetNodeIF(DevicesInfo.Node_ID, MyNetwork.HomeID)
				ccVer = hsMyInterface.App.VERSION_VERSION_COMMAND_CLASS_GET(DevicesInfo.Node_ID, Proc_CCType, NodeIsSecure)
				' On a failed query the entry for this type and scale is removed, so no device is
				' built for it.
				If ccVer = 255 Then
					DevicesInfo(Proc_CCType, Instance, NewZWaveV3_Obj.ccs_Type, -1, NewZWaveV3_Obj.ccs_Scale) = Nothing
					Exit Sub
				End If

				NewZWaveV3_Obj.GotCCVersion = True
				NewZWaveV3_Obj.CommandClass_Version = ccVer
				DevicesInfo(Proc_CCType, Instance, NewZWaveV3_Obj.ccs_Type, -1, NewZWaveV3_Obj.ccs_Scale) = NewZWaveV3_Obj
			Else
				ccVer = NewZWaveV3_Obj.CommandClass_Version
			End If

			If Instance > 0 Then
				Util.LogDebug("BUILD Looking for Instance " & Instance.ToString & ", " & Supp.Meter_Type.ToString & " (" & Convert.ToByte(Supp.Meter_Type).ToString & "), " & Get_Meter_Supported_Scale_String(Supp.Meter_Type, ScaleSuppType), Nothing, "")
			Else
				Util.LogDebug("BUILD Looking for " & Supp.Meter_Type.ToString & " (" & Convert.ToByte(Supp.Meter_Type).ToString & "), " & Get_Meter_Supported_Scale_String(Supp.Meter_Type, ScaleSuppType), Nothing, "")
			End If

			' An existing device for this type and scale supplies its own data object. It is
			' updated instead of a second one being created.
			Dim dvTemp As clsZWaveDevice = Find_Associated_Device_by_ccType_Type_Scale(DevicesInfo.Node_ID, Types.METER, Instance, Convert.ToByte(Supp.Meter_Type), Convert.ToByte(VScale))
			If dvTemp Is Nothing Then
				NeedSupportObject = True
			End If

			If dvTemp IsNot Nothing Then
				NewZWaveV3_Obj = dvTemp.ZWData
				DevicesInfo(Types.METER, Instance, Convert.ToByte(Supp.Meter_Type), -1, Convert.ToByte(VScale)) = NewZWaveV3_Obj
			End If

			If DevicesInfo.Meter_Support_Obj IsNot Nothing AndAlso DevicesInfo.Meter_Support_Obj.Populated Then
				' If a device already exists and the support object is populated, only a Full sync
				' goes on to store the object again. The caller sets Meter_Support_Obj before each
				' call, so this exit is the usual path for known scales.
				If SyncScanType <> ZW_ConstantsEnums.SyncType.Full AndAlso NeedSupportObject = False Then Exit Sub
			End If

			' An existing support object on the device is kept. Supp only fills an empty one.
			If NewZWaveV3_Obj.Meter_Support_Obj Is Nothing Then NewZWaveV3_Obj.Meter_Support_Obj = Supp
			DevicesInfo(Types.METER, Instance, Convert.ToByte(Supp.Meter_Type), -1, Convert.ToByte(VScale)) = NewZWaveV3_Obj

			Try
				colDevicesCreate(CDIndex) = DevicesInfo
			Catch exUpdateDevicesInfo_0 As Exception

			End Try
		Catch ex As Exception
			Util.LogError("Exception in SyncNodes_Step2_ClassSubDevices_UtilCHild_Meter_Util: " & ex.Message, Nothing, "")
		End Try
	End Sub
	''' <summary>
	''' Entry point per command class. It loads the DevicesInfo entry, resolves the class version
	''' when none is stored, and dispatches to the class-specific builder.
	''' </summary>
	Friend Sub Devices_06_NodeClassFeatures_ClassUtil_Main(ByVal CDIndex As Integer, ByVal ccType As Zensys.ZWave.CommandClasses.Types, ByVal NoQueue As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, ByRef Res As ControllerFunction, Optional ByVal Instance As Integer = -1)
		'here we are giving a clsDevices and Command Class
		'this call (CMD Class Specific) will figure out which commands to execute
		Dim cPropD As clsZWaveDevice = Nothing

		Dim DevicesInfo As clsDevicesInfo = Nothing
		Try
			DevicesInfo = colDevicesCreate(CDIndex)
		Catch exDI As Exception
			DevicesInfo = Nothing
		End Try
		If DevicesInfo Is Nothing Then Exit Sub
		If Res IsNot Nothing AndAlso Res.Abort = True Then Exit Sub

		Dim hsMyInterface As ZWaveAPI = Nothing

		Util.LogDebug("Devices_06_NodeClassFeatures_ClassUtil_Main", Nothing, "")
		Util.LogDebug("==============================================================================================================================", Nothing, "")
		Util.LogDebug(" UtilChild called to create child of Node=" & DevicesInfo.Node_ID.ToString & ", Type=" & ccType.ToString & ", EndPoint=" & Instance.ToString, Nothing, "")
		Util.LogDebug("==============================================================================================================================", Nothing, "")

		Try
			If ZWave_Utils.InvalidNode(CInt(DevicesInfo.Node_ID)) Then Exit Sub

			If ccType = Types.SENSOR_ALARM Then
				' SENSOR_ALARM children are not built for nodes matched by this check.
				If IsFortrezZWaterSensor_WWA01(DevicesInfo) Then Exit Sub
			End If

			Dim NewZWaveV3_Obj As clsZWaveDataV3dot0 = Nothing
			' An existing device's data is registered under its own instance, type, subtype and
			' scale, not the defaults.
			cPropD = Find_Associated_Device_by_ccType(DevicesInfo.Node_ID, ccType, Instance)
			If cPropD Is Nothing Then
				NewZWaveV3_Obj = DevicesInfo(ccType, Instance, -1, -1, -1)
			Else
				NewZWaveV3_Obj = cPropD.ZWData
				DevicesInfo(ccType, NewZWaveV3_Obj.CommandClass_Instance, NewZWaveV3_Obj.ccs_Type, NewZWaveV3_Obj.ccs_SubType, NewZWaveV3_Obj.ccs_Scale) = NewZWaveV3_Obj
			End If
			If NewZWaveV3_Obj Is Nothing Then
				Util.LogError("Creating new Z-Wave device, Node=" & DevicesInfo.Node_ID.ToString & ", Child to create=" & ccType.ToString & ", Child was not created and is Nothing", Nothing, "")
				Exit Sub
			End If

			' This value, not the stored version, is what every handler below receives.
			Dim ccVer As Byte = NewZWaveV3_Obj.CommandClass_Version
			If NewZWaveV3_Obj.CommandClass_Version = 0 And NewZWaveV3_Obj.GotCCVersion = False Then
				' Nodes matched by this check are given version 1 without asking the node.
				If IsHSM100WithoutCCVersion(DevicesInfo) Then
					''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
					'THIS HAS BEEN VERIFIED AS OUTDATED AND NOT NEEDED ANYMORE
					''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
					ccVer = 1
					NewZWaveV3_Obj.GotCCVersion = True
					NewZWaveV3_Obj.CommandClass_Version = ccVer
					Try
						hsMyInterface.MyNetwork.CCVersion(DevicesInfo.Node_ID, NewZWaveV3_Obj.CommandClass) = ccVer
					Catch exUpdate_CCver As Exception
					End Try
					DevicesInfo(ccType, NewZWaveV3_Obj.CommandClass_Instance, NewZWaveV3_Obj.ccs_Type, NewZWaveV3_Obj.ccs_SubType, NewZWaveV3_Obj.ccs_Scale) = NewZWaveV3_Obj
				Else
					hsMyInterface = DM.GetNodeIF(DevicesInfo.Node_ID, MyNetwork.HomeID)
					' This query always passes False for security, unlike the METER routine, which
					' checks class 152 first.
					ccVer = hsMyInterface.App.VERSION_VERSION_COMMAND_CLASS_GET(DevicesInfo.Node_ID, ccType, False)
					' On 255 the stored version stays 0 and GotCCVersion stays False, so a later
					' scan asks again. The local still holds 255, and the handlers receive that
					' value.
					If ccVer <> 255 Then
						NewZWaveV3_Obj.GotCCVersion = True
						NewZWaveV3_Obj.CommandClass_Version = ccVer
						Try
							hsMyInterface.MyNetwork.CCVersion(DevicesInfo.Node_ID, NewZWaveV3_Obj.CommandClass) = ccVer
						Catch exUpdateCCversion_0 As Exception

						End Try
						DevicesInfo(ccType, NewZWaveV3_Obj.CommandClass_Instance, NewZWaveV3_Obj.ccs_Type, NewZWaveV3_Obj.ccs_SubType, NewZWaveV3_Obj.ccs_Scale) = NewZWaveV3_Obj
					End If
				End If
			End If

			' Checked again because the version query above waits on the node.
			If Res IsNot Nothing AndAlso Res.Abort = True Then Exit Sub

			Select Case ccType
				' Types with an empty Case do nothing beyond the version lookup and the
				' write-back.
				Case Types.APPLICATION_STATUS
				Case Types.BARRIER_OPERATOR '
					'Ver 3 appears complete.  A support object might have been available.  (low by 63, high by 4)
					Devices_06_XDS_NodeClassFeatures_ClassUtil_BARRIER_OPERATOR(CDIndex, NewZWaveV3_Obj, ccType, ccVer, NoQueue, Instance, SyncScanType, Res)
				Case Types.BASIC_WINDOW_COVERING
				Case Types.SCREEN_MD
				Case Types.BATTERY
				Case Types.CONTROLLER_REPLICATION
				Case Types.DOOR_LOCK
				Case Types.DOOR_LOCK_LOGGING
				Case Types.LOCK
				Case Types.METER_PULSE
				Case Types.SWITCH_BINARY
					If IsAEONEnergyPowerStrip(DevicesInfo) Then
						' Exit Sub here also skips the write-back at the end.
						If Instance > 4 Then Exit Sub
					End If
				Case Types.SWITCH_MULTILEVEL
					' The handler runs only when DevicesInfo lists SWITCH_MULTILEVEL for the node.
					If DevicesInfo.CheckClass(Types.SWITCH_MULTILEVEL) Then Devices_06_XDS_NodeClassFeatures_ClassUtil_SWITCH_MULTILEVEL(CDIndex, NewZWaveV3_Obj, ccType, ccVer, NoQueue, Instance, SyncScanType, Res)
				' The METER handler gets neither NewZWaveV3_Obj nor the version resolved here. It
				' finds its own version and support data.
				Case Types.METER
					''Ver 3 small issue but complete...
					Devices_06_XDS_NodeClassFeatures_ClassUtil_METER(CDIndex, ccType, NoQueue, SyncScanType, Res, Instance)
				Case Types.NOTIFICATION
					'Ver 4 appears complete
					Devices_06_XDS_NodeClassFeatures_ClassUtil_NOTIFICATION(CDIndex, NewZWaveV3_Obj, ccType, ccVer, NoQueue, Instance, SyncScanType, Res)
				Case Types.THERMOSTAT_MODE, Types.THERMOSTAT_OPERATING_STATE, Types.THERMOSTAT_SETPOINT, Types.THERMOSTAT_FAN_MODE, Types.THERMOSTAT_FAN_STATE, Types.CLIMATE_CONTROL_SCHEDULE, Types.THERMOSTAT_SET_BACK
					Devices_06_XDS_NodeClassFeatures_ClassUtil_THERMOSTAT(CDIndex, NewZWaveV3_Obj, ccType, ccVer, NoQueue, Instance, SyncScanType, Res)
				Case Types.SCENE_CONTROLLER_CONF
					Devices_06_XDS_NodeClassFeatures_ClassUtil_SCENE_CONTROLLER_CONF(CDIndex, NewZWaveV3_Obj, ccType, ccVer, NoQueue, Instance, SyncScanType, Res)
				Case Types.SENSOR_BINARY, Types.SENSOR_MULTILEVEL, Types.SENSOR_ALARM
					'"ProcCCObj.NodeAndClass" is a ZWSupportedCommandClass, most likely, this will be a ZWSupportedSensorBinary (of ZWSupportedCommandClasses) object.  This (the sensor multillevel of sensor binary)
					'is an object representing one single supported device for the binary or multilevel class.  For binary or multilevel, there is more
					'than one device PER interation (NODE or ENDPOINT).  This is because binary or multilevel can have more than 1 sensor
					'per endpoint or per node.  The ZWDataHas.InstanceID is to help identify the EndPoint, but not the sensor.  Binary or Multilevel may have up to 256 sub-classses. 
					'It is possible that different endpoints will have different sets of sensors.  The only way to tell is to LOOP through all endpoints,
					'and loop through all sensors for this node.  Then check for each particular endpoint to see if the sensor is supported by any given endpoint
					Devices_06_XDS_NodeClassFeatures_ClassUtil_SENSOR(CDIndex, NewZWaveV3_Obj, ccType, ccVer, NoQueue, Instance, SyncScanType, Res)
				Case Types.CENTRAL_SCENE
					Devices_06_XDS_NodeClassFeatures_ClassUtil_CENTRAL_SCENE(CDIndex, NewZWaveV3_Obj, ccType, ccVer, NoQueue, Instance, SyncScanType, Res)
				Case Zensys.ZWave.CommandClasses.Types.SIMPLE_AV_CONTROL
					Devices_06_XDS_NodeClassFeatures_ClassUtil_SIMPLE_AV_CONTROL(CDIndex, NewZWaveV3_Obj, ccType, ccVer, NoQueue, Instance, SyncScanType, Res)
				Case Zensys.ZWave.CommandClasses.Types.COLOR_SWITCH
					Devices_06_XDS_NodeClassFeatures_ClassUtil_COLOR_CONTROL(CDIndex, NewZWaveV3_Obj, ccType, ccVer, NoQueue, Instance, SyncScanType, Res)
				Case Zensys.ZWave.CommandClasses.Types.IRRIGATION
					Devices_06_XDS_NodeClassFeatures_ClassUtil_IRRIGATION(CDIndex, NewZWaveV3_Obj, ccType, ccVer, NoQueue, Instance, SyncScanType, Res)
			End Select
			' Write-back after dispatch, so changes made by the handlers stay in the list.
			Try
				colDevicesCreate(CDIndex) = DevicesInfo
			Catch exUpdateDevicesInfo_1 As Exception
			End Try
		Catch ex As Exception
			Dim x As String = ""

			' DevicesInfo can be Nothing only if the failure came before it was loaded. The node
			' part of the message is then left out.
			If DevicesInfo IsNot Nothing Then _
				x &= "Node: " & DevicesInfo.Node_ID.ToString
			x &= ", CC=" & ccType.ToString
			x &= ", EndPoint=" & Instance.ToString
			Util.LogDebug("Exception in SyncNodes_Step2_ClassSubDevices_UtilChild for " & x & " : " & ex.Message, Nothing, "")
			Util.LogError("Exception creating child Z-Wave device (" & x & " at " & Util.Erl().ToString & "): " & ex.Message, Res, "")
		End Try
	End Sub


#End Region
End Class

Option Strict Off
Option Explicit On


Imports HomeSeerAPI
Imports Scheduler
Imports System.Threading
Imports System.Web

Partial Friend Class clsZwave

	''' <summary>
	''' Builds the status text (VS) pairs and icon (VG) pairs for a multilevel sensor device. The
	''' choice depends on the command class version, on two special models, and otherwise on the
	''' reported sensor type.
	''' </summary>
	Private Sub Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL(ByRef dv As clsZWaveDevice)

		Const ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL As Byte = 49 'Real-time measurements from sensors will be implemented with command class 0x31.

		' A Nothing device is ignored with no pairs set.
		If dv Is Nothing Then Exit Sub
		' Only devices marked as parent or child get pairs. If both flags are False, the method
		' returns without changing anything.
		If (dv.PARENT = False) And (dv.CHILD = False) Then Exit Sub

		'Invoke valid standard control values
		'control values depend on the commandclass version
		If dv.ZWData.CommandClass_Version < 1 Then

			Dim vsp As VSVGPairs.VSPair
			Dim vgp As VSVGPairs.VGPair
			Dim nIdx As Integer

			nIdx = -1
			vsp = New VSVGPairs.VSPair(ePairStatusControl.Status)
			vsp.PairType = VSVGPairs.VSVGPairType.Range
			' The range spans the whole Int32 span, -2147483648 to 2147483647, so any reported
			' value matches this pair.
			vsp.RangeStart = -2147483648
			vsp.RangeEnd = 2147483647
			vsp.RangeStatusPrefix = "Sensor Value: "
			vsp.RangeStatusSuffix = ""
			vsp.IncludeValues = True
			' Shown with three decimals after the "Sensor Value: " prefix, with no zero padding.
			vsp.RangeStatusDecimals = 3
			vsp.ZeroPadding = False
			vsp.ValueOffset = 0
			Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vsp)

		Else

			'Version, represents the maximum version of the CommandClass_Version the device supports
			'the device when emitting a report message with a higher CommandClass_Version its highly likely not supported

			'    Version 1

			'Multilevel Sensor Report
			'This command is used for sending the sensor value from the supporting device
			'<empty> - The sensor does not support setting a scale.
			'Level = 0x00	Get the current value of the supported scale 1.
			'Level = 0x01	Get the current value of the supported scale 2.

			'   Version 5
			'Multilevel Sensor Supported Scale Get (v5) Command
			'This command is used to discover the supported scales.

			'Sensor Types:
			'Select which sensor type that is used when issuing a Multilevel Sensor Get Command.

			Dim ZW_Multilevel_Sensor_Type As ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type

			' The raw type is read here for the cast below. The two model checks read ccs_Type
			' directly.
			Dim nSensorType As Integer = dv.ZWData.ccs_Type

			Dim vsp As VSVGPairs.VSPair
			Dim vgp As VSVGPairs.VGPair
			Dim nIdx As Integer

			' Special case. The HomeSeer HS-MSM100 Motion Sensor Multi reports motion detection
			' as a Multilevel Sensor report, and not the Basic or Sensor Binary report.
			' We want to show this as a single Control pair that we convert to 0x00 / 0xFF.
			If dv.ZWData.ccs_Type = ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.General_Purpose _
				AndAlso IsHSM100(dv) Then
				' For this model, status 0 shows "No Motion". Any value from 1 to 255 shows
				' "Motion".
				vsp = New VSVGPairs.VSPair(ePairStatusControl.Status)
				vsp.PairType = VSVGPairs.VSVGPairType.SingleValue
				vsp.Value = 0
				vsp.Status = "No Motion"
				Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vsp)

				vsp = New VSVGPairs.VSPair(ePairStatusControl.Status)
				vsp.PairType = VSVGPairs.VSVGPairType.Range
				' IncludeValues is False, so the text is just "Motion" without the number. A value
				' above 255 or below 0 matches neither status pair.
				vsp.RangeStart = 1
				vsp.RangeEnd = 255
				vsp.RangeStatusPrefix = "Motion"
				vsp.RangeStatusSuffix = ""
				vsp.IncludeValues = False
				vsp.ValueOffset = 0
				Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vsp)

				' The icon pairs use the same split as the status pairs: 0 for no motion, 1 to 255
				' for motion.
				vgp = New VSVGPairs.VGPair
				vgp.PairType = VSVGPairs.VSVGPairType.SingleValue
				vgp.Set_Value = 0
				vgp.Graphic = "/images/HomeSeer/status/nomotion.gif"
				Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

				vgp = New VSVGPairs.VGPair
				vgp.PairType = VSVGPairs.VSVGPairType.Range
				vgp.RangeStart = 1
				vgp.RangeEnd = 255
				vgp.Graphic = "/images/HomeSeer/status/motion.gif"
				Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

				' Special case. The HomeSeer HS-MIMO Mini Multi Sensor reports the contact switch state
				' as a Multilevel Sensor report, and not the Basic or Binary Switch report.
				' We want to show this as a single Control pair that we convert to 0xFF / 0x00.
			ElseIf dv.ZWData.ccs_Type = ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.General_Purpose _
			 AndAlso IsMIMO(dv) Then
				' These pairs are Both status and control, so they are rendered as buttons as well
				' as status. Off sits in row 1, column 1 and On in row 1, column 2.
				vsp = New VSVGPairs.VSPair(ePairStatusControl.Both)
				vsp.PairType = VSVGPairs.VSVGPairType.SingleValue
				vsp.ControlUse = ePairControlUse._On
				' Only the exact values 255 and 0 have text and icons for this model. Any other
				' value matches neither single-value pair.
				vsp.Value = 255
				vsp.Status = "On"
				vsp.Render = Enums.CAPIControlType.Button
				vsp.Render_Location.Row = 1
				vsp.Render_Location.Column = 2
				Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vsp)

				vsp = New VSVGPairs.VSPair(ePairStatusControl.Both)
				vsp.PairType = VSVGPairs.VSVGPairType.SingleValue
				vsp.ControlUse = ePairControlUse._Off
				vsp.Value = 0
				vsp.Status = "Off"
				vsp.Render = Enums.CAPIControlType.Button
				vsp.Render_Location.Row = 1
				vsp.Render_Location.Column = 1
				Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vsp)

				' One icon pair per button value, matching the two status values above.
				vgp = New VSVGPairs.VGPair
				vgp.PairType = VSVGPairs.VSVGPairType.SingleValue
				vgp.Set_Value = 255
				vgp.Graphic = "/images/HomeSeer/status/on.gif"
				Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

				vgp = New VSVGPairs.VGPair
				vgp.PairType = VSVGPairs.VSVGPairType.SingleValue
				vgp.Set_Value = 0
				vgp.Graphic = "/images/HomeSeer/status/off.gif"
				Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

			Else

				' If the cast throws, the type falls back to 255. Whatever value results, a type
				' with no matching Case below adds no pairs at all, because the Select has no Case
				' Else.
				Try
					ZW_Multilevel_Sensor_Type = CType(nSensorType, ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type)
				Catch ex As Exception
					ZW_Multilevel_Sensor_Type = CType(255, ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type)
				End Try

				' Each Case sets pairs for one family of sensor types. Most call the shared
				' standard range pair helper and then add a single graphic pair that spans the
				' whole Int32 range, so every reading gets the same icon. The second argument to
				' the helper ranges from 0 to 4 and differs by type. Keep it when moving a type
				' between Cases.
				Select Case ZW_Multilevel_Sensor_Type

					Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Air_Temperature,
					 ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Dew_Point,
					 ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Water_Temperature,
					 ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Soil_Temperature,
					 ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Target_Temperature


						'Celsius	Temperature	0xFF = Unknown. Values from -273.15 to 327.67 Celsius are possible (LSB 0.01 C)
						'Fahrenheit	Temperature	0xFF = Unknown. Values from -459.67 to 620.35 Fahrenheit are possible (LSB 0.01 F)
						'##------	REAL


						Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 1)

						' The global temperature scale flag, not the device's own scale, picks the
						' icon bands. A device reporting in the other unit still gets bands for
						' the global scale.
						If gGlobalTempScaleF = True Then

							' Fahrenheit bands step by 10 degrees, e.g. 16 to 25.99999999 then 26
							' to 35.99999999. The outer bands are wider: -50 to 5 and 105 to
							' 150.99999999. A reading below -50 or above 150.99999999 matches no
							' band and gets no icon.
							vgp = New VSVGPairs.VGPair
							vgp.PairType = VSVGPairs.VSVGPairType.Range
							vgp.RangeStart = -50
							vgp.RangeEnd = 5
							vgp.Graphic = "/images/HomeSeer/status/Thermometer-00.png"
							Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

							vgp = New VSVGPairs.VGPair
							vgp.PairType = VSVGPairs.VSVGPairType.Range
							vgp.RangeStart = 5.00000001
							vgp.RangeEnd = 15.99999999
							vgp.Graphic = "/images/HomeSeer/status/Thermometer-10.png"
							Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)


							vgp = New VSVGPairs.VGPair
							vgp.PairType = VSVGPairs.VSVGPairType.Range
							vgp.RangeStart = 16.00000
							vgp.RangeEnd = 25.99999999
							vgp.Graphic = "/images/HomeSeer/status/Thermometer-20.png"
							Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

							vgp = New VSVGPairs.VGPair
							vgp.PairType = VSVGPairs.VSVGPairType.Range
							vgp.RangeStart = 26.00000
							vgp.RangeEnd = 35.99999999
							vgp.Graphic = "/images/HomeSeer/status/Thermometer-30.png"
							Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

							vgp = New VSVGPairs.VGPair
							vgp.PairType = VSVGPairs.VSVGPairType.Range
							vgp.RangeStart = 36.00000
							vgp.RangeEnd = 45.99999999
							vgp.Graphic = "/images/HomeSeer/status/Thermometer-40.png"
							Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

							vgp = New VSVGPairs.VGPair
							vgp.PairType = VSVGPairs.VSVGPairType.Range
							vgp.RangeStart = 46.00000
							vgp.RangeEnd = 55.99999999
							vgp.Graphic = "/images/HomeSeer/status/Thermometer-50.png"
							Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

							vgp = New VSVGPairs.VGPair
							vgp.PairType = VSVGPairs.VSVGPairType.Range
							vgp.RangeStart = 56.00000
							vgp.RangeEnd = 65.99999999
							vgp.Graphic = "/images/HomeSeer/status/Thermometer-60.png"
							Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

							vgp = New VSVGPairs.VGPair
							vgp.PairType = VSVGPairs.VSVGPairType.Range
							vgp.RangeStart = 66.00000
							vgp.RangeEnd = 75.99999999
							vgp.Graphic = "/images/HomeSeer/status/Thermometer-70.png"
							Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

							vgp = New VSVGPairs.VGPair
							vgp.PairType = VSVGPairs.VSVGPairType.Range
							vgp.RangeStart = 76.00000
							vgp.RangeEnd = 85.99999999
							vgp.Graphic = "/images/HomeSeer/status/Thermometer-80.png"
							Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

							vgp = New VSVGPairs.VGPair
							vgp.PairType = VSVGPairs.VSVGPairType.Range
							vgp.RangeStart = 86.00000
							vgp.RangeEnd = 95.99999999
							vgp.Graphic = "/images/HomeSeer/status/Thermometer-90.png"
							Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

							vgp = New VSVGPairs.VGPair
							vgp.PairType = VSVGPairs.VSVGPairType.Range
							vgp.RangeStart = 96.00000
							vgp.RangeEnd = 104.99999999
							vgp.Graphic = "/images/HomeSeer/status/Thermometer-100.png"
							Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)


							vgp = New VSVGPairs.VGPair
							vgp.PairType = VSVGPairs.VSVGPairType.Range
							vgp.RangeStart = 105.00000
							vgp.RangeEnd = 150.99999999
							vgp.Graphic = "/images/HomeSeer/status/Thermometer-110.png"
							Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

						Else

							' Celsius band edges are the Fahrenheit edges converted. For example,
							' (15 - 32) × 5 / 9 = -9.44 and (95 - 32) × 5 / 9 = 35, so each image
							' covers roughly the same temperatures in both units. A reading below
							' -45 or above 75 gets no icon.
							vgp = New VSVGPairs.VGPair
							vgp.PairType = VSVGPairs.VSVGPairType.Range
							vgp.RangeStart = -45
							vgp.RangeEnd = -15
							vgp.Graphic = "/images/HomeSeer/status/Thermometer-00.png"
							Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)


							' Band starts sit just above the previous end, e.g. -15 then
							' -14.999999, so adjacent bands do not overlap. Keep that gap when
							' editing an edge.
							vgp = New VSVGPairs.VGPair
							vgp.PairType = VSVGPairs.VSVGPairType.Range
							vgp.RangeStart = -14.999999
							vgp.RangeEnd = -9.44
							vgp.Graphic = "/images/HomeSeer/status/Thermometer-10.png"
							Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)


							vgp = New VSVGPairs.VGPair
							vgp.PairType = VSVGPairs.VSVGPairType.Range
							vgp.RangeStart = -9.43999999
							vgp.RangeEnd = -3.88
							vgp.Graphic = "/images/HomeSeer/status/Thermometer-20.png"
							Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

							vgp = New VSVGPairs.VGPair
							vgp.PairType = VSVGPairs.VSVGPairType.Range
							vgp.RangeStart = -3.8799999
							vgp.RangeEnd = 1.66
							vgp.Graphic = "/images/HomeSeer/status/Thermometer-30.png"
							Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

							vgp = New VSVGPairs.VGPair
							vgp.PairType = VSVGPairs.VSVGPairType.Range
							vgp.RangeStart = 1.67
							vgp.RangeEnd = 7.22
							vgp.Graphic = "/images/HomeSeer/status/Thermometer-40.png"
							Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

							vgp = New VSVGPairs.VGPair
							vgp.PairType = VSVGPairs.VSVGPairType.Range
							vgp.RangeStart = 7.23
							vgp.RangeEnd = 12.77
							vgp.Graphic = "/images/HomeSeer/status/Thermometer-50.png"
							Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)


							vgp = New VSVGPairs.VGPair
							vgp.PairType = VSVGPairs.VSVGPairType.Range
							vgp.RangeStart = 12.78
							vgp.RangeEnd = 18.33
							vgp.Graphic = "/images/HomeSeer/status/Thermometer-60.png"
							Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

							vgp = New VSVGPairs.VGPair
							vgp.PairType = VSVGPairs.VSVGPairType.Range
							vgp.RangeStart = 18.34
							vgp.RangeEnd = 23.88
							vgp.Graphic = "/images/HomeSeer/status/Thermometer-70.png"
							Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

							vgp = New VSVGPairs.VGPair
							vgp.PairType = VSVGPairs.VSVGPairType.Range
							vgp.RangeStart = 23.89
							vgp.RangeEnd = 29.44
							vgp.Graphic = "/images/HomeSeer/status/Thermometer-80.png"
							Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

							vgp = New VSVGPairs.VGPair
							vgp.PairType = VSVGPairs.VSVGPairType.Range
							vgp.RangeStart = 29.45
							vgp.RangeEnd = 35
							vgp.Graphic = "/images/HomeSeer/status/Thermometer-90.png"
							Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

							vgp = New VSVGPairs.VGPair
							vgp.PairType = VSVGPairs.VSVGPairType.Range
							vgp.RangeStart = 35.0000001
							vgp.RangeEnd = 40
							vgp.Graphic = "/images/HomeSeer/status/Thermometer-100.png"
							Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

							vgp = New VSVGPairs.VGPair
							vgp.PairType = VSVGPairs.VSVGPairType.Range
							vgp.RangeStart = 40.0000001
							vgp.RangeEnd = 75
							vgp.Graphic = "/images/HomeSeer/status/Thermometer-110.png"
							Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)
						End If

					Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.General_Purpose
						'sensor

						Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 0)

					Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Luminance
						'lux	Luminance	0xFFFFFFFE = RESERVED , 0xFFFFFFFF = Unknown. Values from 0 - 429 496 729.4 lux is possible (LSB 0.1 Lux)
						'percentage	Luminance	0xFF = Unknown. Values from 0 – 100 % is possible (LSB 1%)
						'##------	REAL

						Dim b_UseLuxSensor As Boolean = False
						' The branch choice depends only on ScaleSet and ccs_Scale. Scale 0, or no
						' scale set at all, takes the first branch. Any other scale value takes
						' the second branch. An unset scale is treated the same as scale 0.
						If dv.ZWData.ScaleSet = True Then
							If dv.ZWData.ccs_Scale = 0 Then
								b_UseLuxSensor = True
							Else
								b_UseLuxSensor = False
							End If
						Else
							b_UseLuxSensor = True
						End If

						If b_UseLuxSensor = True Then

							'lux	Luminance	0xFFFFFFFE = RESERVED , 0xFFFFFFFF = Unknown. Values from 0 - 429 496 729.4 lux is possible (LSB 0.1 Lux)
							'percentage	Luminance	0xFF = Unknown. Values from 0 – 100 % is possible (LSB 1%)
							'##------	REAL

							'Remove "lux" VSPair
							hs.DeviceVSP_ClearAll(dv.dvRef, True)

							' This Case both clears pairs and adds them, in that order. It must
							' clear first, or the clear would wipe the pairs just added. Within
							' this method, only the Luminance Case clears existing pairs. Every
							' other Case only calls the add/update helpers.
							vsp = New VSVGPairs.VSPair(ePairStatusControl.Status)
							vsp.PairType = VSVGPairs.VSVGPairType.Range
							vsp.RangeStart = -2147483648
							vsp.RangeEnd = 2147483647
							vsp.RangeStatusPrefix = ""
							' The " @S@" token in the suffix goes together with HasScale = True.
							' Change both together, or neither.
							vsp.RangeStatusSuffix = " @S@"
							vsp.IncludeValues = True
							vsp.ValueOffset = 0
							' Zero decimals, so this status shows whole numbers only, unlike the
							' generic pair for version below 1, which shows three.
							vsp.RangeStatusDecimals = 0
							vsp.ZeroPadding = False
							vsp.HasScale = True
							Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vsp)

							' Graphic pairs are cleared separately from status pairs, so both
							' clears are needed to leave no stale icon ranges.
							hs.DeviceVGP_ClearAll(dv.dvRef, True)

							' The bands in this branch cover 0 to 101 only. A negative reading or
							' one above 101 matches no band and gets no icon. Each band starts
							' 0.00000001 above the previous end, e.g. 5.0 then 5.00000001, so
							' adjacent bands never share an endpoint.
							vgp = New VSVGPairs.VGPair
							vgp.PairType = VSVGPairs.VSVGPairType.Range
							vgp.RangeStart = 0
							vgp.RangeEnd = 5.0#
							vgp.Graphic = "/images/HomeSeer/status/luminance-00.png"
							Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

							vgp = New VSVGPairs.VGPair
							vgp.PairType = VSVGPairs.VSVGPairType.Range
							vgp.RangeStart = 5.00000001
							vgp.RangeEnd = 10.0#
							vgp.Graphic = "/images/HomeSeer/status/luminance-6-25.png"
							Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

							vgp = New VSVGPairs.VGPair
							vgp.PairType = VSVGPairs.VSVGPairType.Range
							vgp.RangeStart = 10.00000001
							vgp.RangeEnd = 23.0#
							vgp.Graphic = "/images/HomeSeer/status/luminance-18-75.png"
							Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

							vgp = New VSVGPairs.VGPair
							vgp.PairType = VSVGPairs.VSVGPairType.Range
							vgp.RangeStart = 23.00000001
							vgp.RangeEnd = 26.0#
							vgp.Graphic = "/images/HomeSeer/status/luminance-25.png"
							Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

							vgp = New VSVGPairs.VGPair
							vgp.PairType = VSVGPairs.VSVGPairType.Range
							vgp.RangeStart = 26.00000001
							vgp.RangeEnd = 30.0#
							vgp.Graphic = "/images/HomeSeer/status/luminance-31-25.png"
							Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

							vgp = New VSVGPairs.VGPair
							vgp.PairType = VSVGPairs.VSVGPairType.Range
							vgp.RangeStart = 30.00000001
							vgp.RangeEnd = 47.0#
							vgp.Graphic = "/images/HomeSeer/status/luminance-43-75.png"
							Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

							vgp = New VSVGPairs.VGPair
							vgp.PairType = VSVGPairs.VSVGPairType.Range
							vgp.RangeStart = 47.00000001
							vgp.RangeEnd = 51.0#
							vgp.Graphic = "/images/HomeSeer/status/luminance-50.png"
							Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

							vgp = New VSVGPairs.VGPair
							vgp.PairType = VSVGPairs.VSVGPairType.Range
							vgp.RangeStart = 51.00000001
							vgp.RangeEnd = 57.0#
							vgp.Graphic = "/images/HomeSeer/status/luminance-56-25.png"
							Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)


							vgp = New VSVGPairs.VGPair
							vgp.PairType = VSVGPairs.VSVGPairType.Range
							vgp.RangeStart = 57.00000001
							vgp.RangeEnd = 73.0#
							vgp.Graphic = "/images/HomeSeer/status/luminance-68-75.png"
							Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

							vgp = New VSVGPairs.VGPair
							vgp.PairType = VSVGPairs.VSVGPairType.Range
							vgp.RangeStart = 73.00000001
							vgp.RangeEnd = 76.0#
							vgp.Graphic = "/images/HomeSeer/status/luminance-75.png"
							Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

							vgp = New VSVGPairs.VGPair
							vgp.PairType = VSVGPairs.VSVGPairType.Range
							vgp.RangeStart = 76.00000001
							vgp.RangeEnd = 82.0#
							vgp.Graphic = "/images/HomeSeer/status/luminance-81-25.png"
							Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)


							vgp = New VSVGPairs.VGPair
							vgp.PairType = VSVGPairs.VSVGPairType.Range
							vgp.RangeStart = 82.00000001
							vgp.RangeEnd = 94.0#
							vgp.Graphic = "/images/HomeSeer/status/luminance-93-75.png"
							Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

							vgp = New VSVGPairs.VGPair
							vgp.PairType = VSVGPairs.VSVGPairType.Range
							vgp.RangeStart = 94.00000001
							vgp.RangeEnd = 101.0#
							vgp.Graphic = "/images/HomeSeer/status/luminance-100.png"
							Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

						Else

							' The second branch also clears status pairs first, then uses the
							' standard helper instead of a custom range pair, so no " @S@" suffix
							' is set here.
							hs.DeviceVSP_ClearAll(dv.dvRef, True)

							Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 3)

							hs.DeviceVGP_ClearAll(dv.dvRef, True)

							' Unlike the first branch, these bands span from the Int32 minimum up
							' to the Int32 maximum, so every reading gets an icon. The steps grow
							' from 0.002 up to 25000 and reuse the same image names as the first
							' branch.
							vgp = New VSVGPairs.VGPair
							vgp.PairType = VSVGPairs.VSVGPairType.Range
							vgp.RangeStart = -2147483648 '(int minimum)
							vgp.RangeEnd = 0.002#
							vgp.Graphic = "/images/HomeSeer/status/luminance-00.png"
							Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

							vgp = New VSVGPairs.VGPair
							vgp.PairType = VSVGPairs.VSVGPairType.Range
							vgp.RangeStart = 0.00200000001
							vgp.RangeEnd = 0.01#
							vgp.Graphic = "/images/HomeSeer/status/luminance-6-25.png"
							Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

							vgp = New VSVGPairs.VGPair
							vgp.PairType = VSVGPairs.VSVGPairType.Range
							vgp.RangeStart = 0.0100000001
							vgp.RangeEnd = 0.27#
							vgp.Graphic = "/images/HomeSeer/status/luminance-18-75.png"
							Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

							vgp = New VSVGPairs.VGPair
							vgp.PairType = VSVGPairs.VSVGPairType.Range
							vgp.RangeStart = 0.2700000001
							vgp.RangeEnd = 1.0#
							vgp.Graphic = "/images/HomeSeer/status/luminance-25.png"
							Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

							vgp = New VSVGPairs.VGPair
							vgp.PairType = VSVGPairs.VSVGPairType.Range
							vgp.RangeStart = 1.00000001
							vgp.RangeEnd = 3.4#
							vgp.Graphic = "/images/HomeSeer/status/luminance-31-25.png"
							Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

							vgp = New VSVGPairs.VGPair
							vgp.PairType = VSVGPairs.VSVGPairType.Range
							vgp.RangeStart = 3.400000001
							vgp.RangeEnd = 50.0#
							vgp.Graphic = "/images/HomeSeer/status/luminance-43-75.png"
							Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

							vgp = New VSVGPairs.VGPair
							vgp.PairType = VSVGPairs.VSVGPairType.Range
							vgp.RangeStart = 50.00000001
							vgp.RangeEnd = 80.0#
							vgp.Graphic = "/images/HomeSeer/status/luminance-50.png"
							Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

							vgp = New VSVGPairs.VGPair
							vgp.PairType = VSVGPairs.VSVGPairType.Range
							vgp.RangeStart = 80.00000001
							vgp.RangeEnd = 100.0#
							vgp.Graphic = "/images/HomeSeer/status/luminance-56-25.png"
							Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)


							vgp = New VSVGPairs.VGPair
							vgp.PairType = VSVGPairs.VSVGPairType.Range
							vgp.RangeStart = 100.00000001
							vgp.RangeEnd = 450.0#
							vgp.Graphic = "/images/HomeSeer/status/luminance-68-75.png"
							Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

							vgp = New VSVGPairs.VGPair
							vgp.PairType = VSVGPairs.VSVGPairType.Range
							vgp.RangeStart = 450.00000001
							vgp.RangeEnd = 800.0#
							vgp.Graphic = "/images/HomeSeer/status/luminance-75.png"
							Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

							vgp = New VSVGPairs.VGPair
							vgp.PairType = VSVGPairs.VSVGPairType.Range
							vgp.RangeStart = 800.00000001
							vgp.RangeEnd = 1000.0#
							vgp.Graphic = "/images/HomeSeer/status/luminance-81-25.png"
							Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)


							vgp = New VSVGPairs.VGPair
							vgp.PairType = VSVGPairs.VSVGPairType.Range
							vgp.RangeStart = 1000.00000001
							vgp.RangeEnd = 25000.0#
							vgp.Graphic = "/images/HomeSeer/status/luminance-93-75.png"
							Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

							vgp = New VSVGPairs.VGPair
							vgp.PairType = VSVGPairs.VSVGPairType.Range
							vgp.RangeStart = 25000.00000001
							vgp.RangeEnd = 2147483647.0#
							vgp.Graphic = "/images/HomeSeer/status/luminance-100.png"
							Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

						End If

					Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Power
						'Watt	Power	0xFFFFFFFE = RESERVED, 0xFFFFFFFF = Unknown. Values from 0 to 214 748 364.6 W possible. (Value signed)
						'Btu/h	Power	0xFFFFFFFE = RESERVED, 0xFFFFFFFF = Unknown. Values from 0 to 732 881 791 Btu/h possible. (Value signed)
						'##------	REAL

						Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 3)

						' A single icon pair covering the full Int32 range: every power reading
						' shows the same image.
						vgp = New VSVGPairs.VGPair
						vgp.PairType = VSVGPairs.VSVGPairType.Range
						vgp.RangeStart = -2147483648 '(int minimum)
						vgp.RangeEnd = 2147483647 '(int maximum)
						vgp.Graphic = "/images/HomeSeer/status/electricity.gif"
						Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)


					Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Relative_Humidity,
				 ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Soil_Humidity
						'##------	Relative humidity	0xFF = Unknown. Values from 0 to 100% possible (LSB 1%)
						'##------	Soil humidity	0xFF = Unknown. Values from 0 to 55.0% possible. (LSB 0.1%)
						'##------	REAL

						Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 0)

						' Relative and soil humidity share one Case, so both get the same helper
						' argument and the same icon.
						vgp = New VSVGPairs.VGPair
						vgp.PairType = VSVGPairs.VSVGPairType.Range
						vgp.RangeStart = -2147483648 '(int minimum)
						vgp.RangeEnd = 2147483647 '(int maximum)
						vgp.Graphic = "/images/HomeSeer/status/water.gif"
						Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)


					Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Smoke_Density
						'##------	Smoke density	0xFF = Unknown. Values from 0 to 100% possible. (LSB 1%)
						'##------	REAL

						Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 0)

						vgp = New VSVGPairs.VGPair
						vgp.PairType = VSVGPairs.VSVGPairType.Range
						vgp.RangeStart = -2147483648 '(int minimum)
						vgp.RangeEnd = 2147483647 '(int maximum)
						vgp.Graphic = "/images/HomeSeer/status/smoke.png"
						Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)


					Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Velocity
						'Meter / seconds(m / s)	Velocity(motion)	0xFFFFFFFE = RESERVED, 0xFFFFFFFF = Unknown. Values from - 214 748 364.6 to 214 748 364.6 m / s possible. NOTE : Negative values indicates movement toward and positive values indicates movement away from the sensor.
						'Kilometers / hour(km / h)	Velocity(motion)	0xFFFFFFFE = RESERVED, 0xFFFFFFFF = Unknown. Values from - 773 094 113.04 to 773 094 113.04 km / h possible. NOTE : Negative values indicates movement toward and positive values indicates movement away from the sensor.
						'##------	REAL

						Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 0)

						vgp = New VSVGPairs.VGPair
						vgp.PairType = VSVGPairs.VSVGPairType.Range
						vgp.RangeStart = -2147483648 '(int minimum)
						vgp.RangeEnd = 2147483647 '(int maximum)
						vgp.Graphic = "/images/HomeSeer/status/velocity.png"
						Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

					Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Direction
						'Degree(o)	Direction	0xFF = Unknown, Values 0 – 359 (38th = 38o). 90o = East, 180o = South, 270o = West.
						'##------	BITMASK

						' Generic range pairs
						' A tolerance is used to not have overlapping pairs.
						Const strImagePrefix As String = "wind_"

						' There are 16 compass bands of 22.5 degrees each, centred on the points.
						' Each edge is half a step from a point, e.g. 11.25 = 22.5 / 2, and each
						' later start adds 22.5, e.g. 33.75 + 22.5 = 56.25.
						Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 0)

						'11.25".."33.75".."56.25".."78.75".."101.25".."123.75".."146.25".."168.75".."191
						'.25".."213.75".."236.25".."258.75".."281.25".."303.75".."326.25".."348.75"

						vgp = New VSVGPairs.VGPair
						' North is split across two bands, 0 to 11.2499999999 here and 348.75
						' upward at the end. Both use the same N image.
						vgp.PairType = VSVGPairs.VSVGPairType.Range
						vgp.RangeStart = 0
						' Ends stop at .2499999999 or .7499999999 so the next start, such as
						' 11.25, belongs to one band only.
						vgp.RangeEnd = 11.2499999999
						vgp.Graphic = "/images/HomeSeer/status/" & strImagePrefix & "N.png"
						Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

						vgp = New VSVGPairs.VGPair
						vgp.PairType = VSVGPairs.VSVGPairType.Range
						vgp.RangeStart = 11.25
						vgp.RangeEnd = 33.7499999999
						vgp.Graphic = "/images/HomeSeer/status/" & strImagePrefix & "NNE.png"
						Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

						vgp = New VSVGPairs.VGPair
						vgp.PairType = VSVGPairs.VSVGPairType.Range
						vgp.RangeStart = 33.75
						vgp.RangeEnd = 56.2499999999
						vgp.Graphic = "/images/HomeSeer/status/" & strImagePrefix & "NE.png"
						Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

						vgp = New VSVGPairs.VGPair
						vgp.PairType = VSVGPairs.VSVGPairType.Range
						vgp.RangeStart = 56.25
						vgp.RangeEnd = 78.7499999999
						vgp.Graphic = "/images/HomeSeer/status/" & strImagePrefix & "ENE.png"
						Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

						vgp = New VSVGPairs.VGPair
						vgp.PairType = VSVGPairs.VSVGPairType.Range
						vgp.RangeStart = 78.75
						vgp.RangeEnd = 101.2499999999
						vgp.Graphic = "/images/HomeSeer/status/" & strImagePrefix & "E.png"
						Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)


						vgp = New VSVGPairs.VGPair
						vgp.PairType = VSVGPairs.VSVGPairType.Range
						vgp.RangeStart = 101.25
						vgp.RangeEnd = 123.7499999999
						vgp.Graphic = "/images/HomeSeer/status/" & strImagePrefix & "ESE.png"
						Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

						vgp = New VSVGPairs.VGPair
						vgp.PairType = VSVGPairs.VSVGPairType.Range
						vgp.RangeStart = 123.75
						vgp.RangeEnd = 146.2499999999
						vgp.Graphic = "/images/HomeSeer/status/" & strImagePrefix & "SE.png"
						Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

						vgp = New VSVGPairs.VGPair
						vgp.PairType = VSVGPairs.VSVGPairType.Range
						vgp.RangeStart = 146.25
						vgp.RangeEnd = 168.7499999999
						vgp.Graphic = "/images/HomeSeer/status/" & strImagePrefix & "SSE.png"
						Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

						vgp = New VSVGPairs.VGPair
						vgp.PairType = VSVGPairs.VSVGPairType.Range
						vgp.RangeStart = 168.75
						vgp.RangeEnd = 191.2499999999
						vgp.Graphic = "/images/HomeSeer/status/" & strImagePrefix & "S.png"
						Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

						vgp = New VSVGPairs.VGPair
						vgp.PairType = VSVGPairs.VSVGPairType.Range
						vgp.RangeStart = 191.25
						vgp.RangeEnd = 213.7499999999
						vgp.Graphic = "/images/HomeSeer/status/" & strImagePrefix & "SSW.png"
						Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

						vgp = New VSVGPairs.VGPair
						vgp.PairType = VSVGPairs.VSVGPairType.Range
						vgp.RangeStart = 213.75
						vgp.RangeEnd = 236.2499999999
						vgp.Graphic = "/images/HomeSeer/status/" & strImagePrefix & "SW.png"
						Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

						vgp = New VSVGPairs.VGPair
						vgp.PairType = VSVGPairs.VSVGPairType.Range
						vgp.RangeStart = 236.25
						vgp.RangeEnd = 258.7499999999
						vgp.Graphic = "/images/HomeSeer/status/" & strImagePrefix & "WSW.png"
						Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

						vgp = New VSVGPairs.VGPair
						vgp.PairType = VSVGPairs.VSVGPairType.Range
						vgp.RangeStart = 258.75
						vgp.RangeEnd = 281.2499999999
						vgp.Graphic = "/images/HomeSeer/status/" & strImagePrefix & "W.png"
						Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

						vgp = New VSVGPairs.VGPair
						vgp.PairType = VSVGPairs.VSVGPairType.Range
						vgp.RangeStart = 281.25
						vgp.RangeEnd = 303.7499999999
						vgp.Graphic = "/images/HomeSeer/status/" & strImagePrefix & "WNW.png"
						Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

						vgp = New VSVGPairs.VGPair
						vgp.PairType = VSVGPairs.VSVGPairType.Range
						vgp.RangeStart = 303.75
						vgp.RangeEnd = 326.2499999999
						vgp.Graphic = "/images/HomeSeer/status/" & strImagePrefix & "NW.png"
						Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

						vgp = New VSVGPairs.VGPair
						vgp.PairType = VSVGPairs.VSVGPairType.Range
						vgp.RangeStart = 326.25
						vgp.RangeEnd = 348.7499999999
						vgp.Graphic = "/images/HomeSeer/status/" & strImagePrefix & "NNW.png"
						Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

						vgp = New VSVGPairs.VGPair
						vgp.PairType = VSVGPairs.VSVGPairType.Range
						vgp.RangeStart = 348.75
						' The last band runs past 360 to 360.9999999999, so a reading of exactly
						' 360 still shows north. A negative reading, or one of 361 or more, gets
						' no icon.
						vgp.RangeEnd = 360.9999999999
						vgp.Graphic = "/images/HomeSeer/status/" & strImagePrefix & "N.png"
						Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

					Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Atmospheric_Pressure,
				 ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Barometric_Pressure

						'##------	Atmospheric pressure	0xFF = Unknown. Values from 1.40 kPa to 14.04 kPa possible. LSB 0.1
						'##------	Barometric pressure	0xFF = Unknown. Values 300 to 1100 hPa possible. LSB 1 hPa
						'##------	REAL

						Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 1)

						' Atmospheric and barometric pressure share one Case and one icon over the
						' whole range.
						vgp = New VSVGPairs.VGPair
						vgp.PairType = VSVGPairs.VSVGPairType.Range
						vgp.RangeStart = -2147483648 '(int minimum)
						vgp.RangeEnd = 2147483647 '(int maximum)
						vgp.Graphic = "/images/HomeSeer/status/pressure.png"
						Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

					Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Solar_Radiation
						'Watt / square meter	Solar radiation	0xFFFFFFFE = RESERVED, 0xFFFFFFFF = Unknown. Values 0 to 21 474 836.46 W/m2 possible. LSB 0.01 W/m2
						'##------	REAL

						Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 3)
						vgp = New VSVGPairs.VGPair
						vgp.PairType = VSVGPairs.VSVGPairType.Range
						vgp.RangeStart = -2147483648 '(int minimum)
						vgp.RangeEnd = 2147483647 '(int maximum)
						vgp.Graphic = "/images/HomeSeer/status/radiation.png"
						Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)


					Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Rain_Rate
						'Millimeters / hour	Rain rate	0xFFFFFFFE = RESERVED, 0xFFFFFFFF = Unknown. Values 0 to 21 474 836.46 mm/h possible. LSB 0.01 mm/h
						'inches / hour	Rain rate	0xFFFFFFFE = RESERVED, 0xFFFFFFFF = Unknown. Values 0 to 845 662.34 in/h possible. LSB 0.01 in/h
						'##------	REAL

						Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 2)
						vgp = New VSVGPairs.VGPair
						vgp.PairType = VSVGPairs.VSVGPairType.Range
						vgp.RangeStart = -2147483648 '(int minimum)
						vgp.RangeEnd = 2147483647 '(int maximum)
						vgp.Graphic = "/images/HomeSeer/status/water.gif"
						Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)


					Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Tide_Level
						'Meter	Tide level	0xFFFFFFFE = RESERVED, 0xFFFFFFFF = Unknown. Values -214 748 364.6 to 214 748 364.6 m possible. LSB 0.1 m
						'##------	REAL

						Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 1)
						vgp = New VSVGPairs.VGPair
						vgp.PairType = VSVGPairs.VSVGPairType.Range
						vgp.RangeStart = -2147483648 '(int minimum)
						vgp.RangeEnd = 2147483647 '(int maximum)
						vgp.Graphic = "/images/HomeSeer/status/tide.gif"
						Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)


					Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Weight
						'Kilogram	Weight	0xFFFFFFFE = RESERVED, 0xFFFFFFFF = Unknown. Values 0 to 21 474 836.46 kg possible. LSB 0.01 kg
						'Pound	Weight	0xFFFFFFFE = RESERVED, 0xFFFFFFFF = Unknown. Values 0 to 47 331 433.18 lb possible. LSB 0.01 lb
						'##------	REAL

						Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 2)
						vgp = New VSVGPairs.VGPair
						vgp.PairType = VSVGPairs.VSVGPairType.Range
						vgp.RangeStart = -2147483648 '(int minimum)
						vgp.RangeEnd = 2147483647 '(int maximum)
						vgp.Graphic = "/images/HomeSeer/status/weight.png"
						Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

					Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Voltage
						'Volts (V)	Voltage	0xFFFFFFFE = RESERVED, 0xFFFFFFFF = Unknown. Values -214 748 364.6 V to +214 748 364.6 V possible. LSB 0.1 V
						'##------	REAL

						Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 1)
						vgp = New VSVGPairs.VGPair
						vgp.PairType = VSVGPairs.VSVGPairType.Range
						vgp.RangeStart = -2147483648 '(int minimum)
						vgp.RangeEnd = 2147483647 '(int maximum)
						vgp.Graphic = "/images/HomeSeer/status/electricity.gif"
						Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)


					Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Current
						'##------	Current	0xFFFFFFFE = RESERVED, 0xFFFFFFFF = Unknown. Values –214 748 364.6 A to +214 748 364.6 A possible. LSB 0.1 A
						'##------	REAL

						Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 3)
						vgp = New VSVGPairs.VGPair
						vgp.PairType = VSVGPairs.VSVGPairType.Range
						vgp.RangeStart = -2147483648 '(int minimum)
						vgp.RangeEnd = 2147483647 '(int maximum)
						vgp.Graphic = "/images/HomeSeer/status/electricity.gif"
						Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

					Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.CO2_Level
						'ppm (Carbon dioxide gas concentration)	Carbon dioxide (CO2) level	0xFFFFFFFE = RESERVED, 0xFFFFFFFF = Unknown. Values 0 to 2 147 483 646 ppm possible.
						'##------	INTEGER

						Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 1)
						vgp = New VSVGPairs.VGPair
						vgp.PairType = VSVGPairs.VSVGPairType.Range
						vgp.RangeStart = -2147483648 '(int minimum)
						vgp.RangeEnd = 2147483647 '(int maximum)
						vgp.Graphic = "/images/HomeSeer/status/CO2.gif"
						Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

					Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Air_Flow
						'Cubic_meters_hour	Air flow	0xFFFFFFFE = RESERVED, 0xFFFFFFFF = Unknown. Values 0 to 21 474 836.46 m3/h possible. LSB 0.01 m3/h
						'Cubic_feet_minute	Air flow	0xFFFFFFFE = RESERVED, 0xFFFFFFFF = Unknown. Values 0 to 12 636 731.02 CFM. possible. LSB 0.01 CFM
						'##------	REAL

						Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 1)
						vgp = New VSVGPairs.VGPair
						vgp.PairType = VSVGPairs.VSVGPairType.Range
						vgp.RangeStart = -2147483648 '(int minimum)
						vgp.RangeEnd = 2147483647 '(int maximum)
						vgp.Graphic = "/images/HomeSeer/status/airflow.png"
						Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

					Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Tank_Capacity
						'Liter	Tank capacity	0xFFFFFFFE = RESERVED, 0xFFFFFFFF = Unknown. Values 0 to 2 147 483 646 l possible.
						'Cubic meter	Tank capacity	0xFFFFFFFE = RESERVED, 0xFFFFFFFF = Unknown. Values 0 to 2 147 483 .646 m3 possible.
						'US gallon	Tank capacity	0xFFFFFFFE = RESERVED, 0xFFFFFFFF = Unknown. Values 0 to 2147483.646 USgal possible.
						'Imperial gallon	Tank capacity	0xFFFFFFFE = RESERVED, 0xFFFFFFFF = Unknown. Values 0 to 2147483 .646 imperial gal possible.
						'##------	INTEGER

						Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 2)
						vgp = New VSVGPairs.VGPair
						vgp.PairType = VSVGPairs.VSVGPairType.Range
						vgp.RangeStart = -2147483648 '(int minimum)
						vgp.RangeEnd = 2147483647 '(int maximum)
						vgp.Graphic = "/images/HomeSeer/status/tank-capacity.png"
						Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

					Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Distance
						'meter	Distance	0xFFFFFFFE = RESERVED, 0xFFFFFFFF = Unknown. Values 0 to 2 147 483 646 m. possible.
						'centimeter	Distance	0xFFFFFFFE = RESERVED, 0xFFFFFFFF =Unknown. Values 0 to 2 147 483 646 cm. possible.
						'feet	Distance	0xFFFFFFFE = RESERVED, 0xFFFFFFFF = Unknown. Values 0 to 2 147 483 646 feet. possible.
						'inch	Distance	0xFFFFFFFE = RESERVED, 0xFFFFFFFF =Unknown. Values 0 to 2 147 483 646 inches. possible.
						'##------	INTEGER

						Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 3)
						vgp = New VSVGPairs.VGPair
						vgp.PairType = VSVGPairs.VSVGPairType.Range
						vgp.RangeStart = -2147483648 '(int minimum)
						vgp.RangeEnd = 2147483647 '(int maximum)
						vgp.Graphic = "/images/HomeSeer/status/distance.png"
						Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

					Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Methane_Density_CH4
						'mg / m3	Methane gas(CH4) concentration	0xFFFFFFFE = RESERVED, 0xFFFFFFFF = Unknown. Values 0 to 2 147 483 646 of mg/m3 . Possible.
						'##------	INTEGER
						Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 4)
						vgp = New VSVGPairs.VGPair
						vgp.PairType = VSVGPairs.VSVGPairType.Range
						vgp.RangeStart = -2147483648 '(int minimum)
						vgp.RangeEnd = 2147483647 '(int maximum)
						vgp.Graphic = "/images/HomeSeer/status/methane.png"
						Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

					Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Volatile_Organic_Compound
						'mg / m3	VOC(Volatile Organic Compound)	0xFFFFFFFE = RESERVED, 0xFFFFFFFF = Unknown. Values 0 to 2 147 483 646 of mg/m3 . Possible.
						'##------	INTEGER
						Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 4)
						vgp = New VSVGPairs.VGPair
						vgp.PairType = VSVGPairs.VSVGPairType.Range
						vgp.RangeStart = -2147483648 '(int minimum)
						vgp.RangeEnd = 2147483647 '(int maximum)
						vgp.Graphic = "/images/HomeSeer/status/organic_compound.png"
						Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

					Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Carbon_Monoxide_CO_Level
						'##------	Carbon monoxide (CO)	0xFFFFFFFE = RESERVED, 0xFFFFFFFF = Unknown. Values 0 to 2 147 483 646 possible.
						'##------	INTEGER
						Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 4)
						vgp = New VSVGPairs.VGPair
						vgp.PairType = VSVGPairs.VSVGPairType.Range
						vgp.RangeStart = -2147483648 '(int minimum)
						vgp.RangeEnd = 2147483647 '(int maximum)
						vgp.Graphic = "/images/HomeSeer/status/CO.png"
						Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)


					Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Soil_Salinity
						'Millisiemens / meter	Soil salinity	0xFFFFFFFE = RESERVED, 0xFFFFFFFF = Unknown. Values 0 to 2 147 483 646 of Soil salinity possible.
						'##------	INTEGER
						Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 4)
						vgp = New VSVGPairs.VGPair
						vgp.PairType = VSVGPairs.VSVGPairType.Range
						vgp.RangeStart = -2147483648 '(int minimum)
						vgp.RangeEnd = 2147483647 '(int maximum)
						vgp.Graphic = "/images/HomeSeer/status/soil.png"
						Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

					' The four body composition types share one Case, so they get the same helper
					' argument and the same icon.
					Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Muscle_Mass,
				 ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Fat_Mass,
				 ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Bone_Mass,
				 ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Total_Body_Water
						'##------	Muscle mass	0xFFFFFFFE = RESERVED, 0xFFFFFFFF = Unknown. Values 0 to 2 147 483 646 possible.
						'##------	Fat mass	0xFFFFFFFE = RESERVED, 0xFFFFFFFF = Unknown. Values 0 to 2 147 483 646 possible.
						'##------	Bone mass	0xFFFFFFFE = RESERVED, 0xFFFFFFFF = Unknown. Values 0 to 2 147 483 646 possible.
						'##------	Total body water (TBW)	0xFFFFFFFE = RESERVED, 0xFFFFFFFF = Unknown. Values 0 to 2 147 483 646 possible.
						'##------	REAL
						Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 2)
						vgp = New VSVGPairs.VGPair
						vgp.PairType = VSVGPairs.VSVGPairType.Range
						vgp.RangeStart = -2147483648 '(int minimum)
						vgp.RangeEnd = 2147483647 '(int maximum)
						vgp.Graphic = "/images/HomeSeer/status/body.png"
						Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

					' All three acceleration axes share one Case and the same icon.
					Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Acceleration_X_Axis,
				 ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Acceleration_Y_Axis,
				 ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Acceleration_Z_Axis
						'meters / square second	Acceleration	0xFFFFFFFE = RESERVED, 0xFFFFFFFF = Unknown. Values 0 to 2 147 483 646. Possible.
						Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 3)
						vgp = New VSVGPairs.VGPair
						vgp.PairType = VSVGPairs.VSVGPairType.Range
						vgp.RangeStart = -2147483648 '(int minimum)
						vgp.RangeEnd = 2147483647 '(int maximum)
						vgp.Graphic = "/images/HomeSeer/status/angle-position.png"
						Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

					Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Rotation
						'##------	Rotation	0xFFFFFFFE = RESERVED, 0xFFFFFFFF = Unknown. Values -2,147,483,646 to 2,147,483,646. Possible.
						Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 1)
						vgp = New VSVGPairs.VGPair
						vgp.PairType = VSVGPairs.VSVGPairType.Range
						vgp.RangeStart = -2147483648 '(int minimum)
						vgp.RangeEnd = 2147483647 '(int maximum)
						vgp.Graphic = "/images/HomeSeer/status/rotate.png"
						Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

					' Intensity and magnitude share one Case, so both show the same icon.
					Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Seismic_Intensity,
				 ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Seismic_Magnitude
						'##------	Seismic intensity	0xFFFFFFFE = RESERVED, 0xFFFFFFFF = Unknown. Values 0 to 2 147 483 646. Possible.
						'##------	Seismic magnitude	0xFFFFFFFE = RESERVED, 0xFFFFFFFF = Unknown. Values 0 to 2 147 483 646. Possible.
						Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 3)
						vgp = New VSVGPairs.VGPair
						vgp.PairType = VSVGPairs.VSVGPairType.Range
						vgp.RangeStart = -2147483648 '(int minimum)
						vgp.RangeEnd = 2147483647 '(int maximum)
						vgp.Graphic = "/images/HomeSeer/status/seismic.png"
						Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

					Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Ultraviolet
						'##------	UV	0xFFFFFFFE = RESERVED, 0xFFFFFFFF = Unknown. Values returned will be between -2 147 483 646 dB to +2 147 483 646 dB
						Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 1)
						vgp = New VSVGPairs.VGPair
						vgp.PairType = VSVGPairs.VSVGPairType.Range
						vgp.RangeStart = -2147483648 '(int minimum)
						vgp.RangeEnd = 2147483647 '(int maximum)
						vgp.Graphic = "/images/HomeSeer/status/ultraviolet.png"
						Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

					Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Electrical_Resistivity
						'Ohm	Electrical resistivity	0 = RESERVED, 1 = Open Circuit, 0xFF = Unknown values 0 to 2,147,483,646 Ohm possible.
						Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 1)
						vgp = New VSVGPairs.VGPair
						vgp.PairType = VSVGPairs.VSVGPairType.Range
						vgp.RangeStart = -2147483648
						vgp.RangeEnd = 2147483647
						vgp.Graphic = "/images/HomeSeer/status/resistance.png"
						Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

					Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Electrical_Conductivity
						'Siemens / meter	Electrical conductivity	0xFF = Unknown. Values from -214 748 364.6 S/m to 214748364.6 S/m possible. LSB 0.1 S/m REAL
						Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 0)
						' The image path here uses a capital E with .png, unlike the
						' electricity.gif used for Power, Voltage and Current. These are separate
						' files.
						vgp = New VSVGPairs.VGPair
						vgp.PairType = VSVGPairs.VSVGPairType.Range
						vgp.RangeStart = -2147483648
						vgp.RangeEnd = 2147483647
						vgp.Graphic = "/images/HomeSeer/status/Electricity.png"
						Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

					Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Loudness
						'Decibel (dB)	Loudness	0xFFFFFFFE = RESERVED, 0xFFFFFFFF = Unknown. Values -2 147 483 646 to 2 147 483 646 decibel possible. (Loudness can be negative or positive signed) INTEGER
						Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 0)
						vgp = New VSVGPairs.VGPair
						vgp.PairType = VSVGPairs.VSVGPairType.Range
						vgp.RangeStart = -2147483648
						vgp.RangeEnd = 2147483647
						vgp.Graphic = "/images/HomeSeer/status/loudness.png"
						Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

					Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Moisture
						'##------	Moisture	0xFFFFFFFE = RESERVED, 0xFFFFFFFF = Unknown. Values 0 to 2 147 483 646 of moisture possible. INTEGER
						Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 3)
						vgp = New VSVGPairs.VGPair
						vgp.PairType = VSVGPairs.VSVGPairType.Range
						vgp.RangeStart = -2147483648
						vgp.RangeEnd = 2147483647
						vgp.Graphic = "/images/HomeSeer/status/water.gif"
						Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

					Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Frequency
						'##------	Frequency	0xFFFFFFFE = RESERVED, 0xFFFFFFFF = Unknown. Values 0 to 2 147 483 646, possible. INTEGER
						Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 3)
						vgp = New VSVGPairs.VGPair
						vgp.PairType = VSVGPairs.VSVGPairType.Range
						vgp.RangeStart = -2147483648
						vgp.RangeEnd = 2147483647
						vgp.Graphic = "/images/HomeSeer/status/frequency.png"
						Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

					Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Time
						'Milliseconds(ms)	Time	0xFFFFFFFE = RESERVED, 0xFFFFFFFF = Unknown. Values 0 to 2 147 483 646 milliseconds possible.
						'Timestamp(year, month, day, hour, minute)	Time	Unknown values from 2000-01-01T00:00 to 2126-04-23T19:13 . Resolution of minutes. possible.
						Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 2)
						vgp = New VSVGPairs.VGPair
						vgp.PairType = VSVGPairs.VSVGPairType.Range
						vgp.RangeStart = -2147483648
						vgp.RangeEnd = 2147483647
						vgp.Graphic = "/images/HomeSeer/status/clock.png"
						Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)


					' Only the standard status pair is set for this type. No graphic pair is
					' added.
					Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Particulate_Matter_2_5
						'Microgram / meterCubed	Particulate Matter 2.5 microns(PM 2.5)	0xFFFFFFFE = RESERVED, 0xFFFFFFFF = Unknown. Values 0 to 2.147.483.646 of Particulate Matter 2.5 microns possible.
						'##------	INTEGER
						Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 0)


					' Only the standard status pair is set for this type. No graphic pair is
					' added.
					Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Formaldehyde_CH2O_Level
						'##------	Formaldehyde (HCHO or CH2O)	0xFFFFFFFE = RESERVED, 0xFFFFFFFF = Unknown. Values 0 to 2 147 483 646 of Formaldehyde level possible.
						'##------	INTEGER
						Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 0)


					' Only the standard status pair is set for this type. No graphic pair is
					' added, for any of the three scales.
					Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Radon_Concentration
						'Coulomb / kilogram	Radon Concentration	0xFFFFFFFE = RESERVED, 0xFFFFFFFF = Unknown. Values 0 to 2 147 483 646 of Radon level possible.
						'Picocuries / liter	Radon Concentration	0xFFFFFFFE = RESERVED, 0xFFFFFFFF = Unknown. Values 0 to 2 147 483 646 of Radon level possible.
						'percentage	Radon Concentration	0xFF = Unknown. Values 0 – 100 % is possible. (LSB1 %)
						'##------	INTEGER
						Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 2)


					Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Soil_Reactivity
						'pH	Soil Reactivity	Values between 0 to 14 pH is possible. (LSB 0.1), 0xFF = Unknown. REAL
						Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 1)
						vgp = New VSVGPairs.VGPair
						vgp.PairType = VSVGPairs.VSVGPairType.Range
						vgp.RangeStart = -2147483648
						vgp.RangeEnd = 2147483647
						vgp.Graphic = "/images/HomeSeer/status/soil.png"
						Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

					Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Heart_Rate
						'HPM	Heart Rate	0xFFFFFFFE = RESERVED, 0xFFFFFFFF = Unknown. Values 0 to 2 147 483 646 of heart pulses per minute possible.
						'##------	INTEGER
						Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 0)
						vgp = New VSVGPairs.VGPair
						vgp.PairType = VSVGPairs.VSVGPairType.Range
						vgp.RangeStart = -2147483648
						vgp.RangeEnd = 2147483647
						vgp.Graphic = "/images/HomeSeer/status/heart.png"
						Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

					Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Blood_Pressure
						'kPa	Blood Pressure	values from 0.05 kPa to 7382.97 kPa possible. First value (high pressure), last value (low pressure), LSB 0.01 kPa.
						'##------	INTEGER
						Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 0)
						vgp = New VSVGPairs.VGPair
						vgp.PairType = VSVGPairs.VSVGPairType.Range
						vgp.RangeStart = -2147483648
						vgp.RangeEnd = 2147483647
						vgp.Graphic = "/images/HomeSeer/status/blood_pressure.png"
						Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

					' Shares the body.png icon with the body composition types and
					' Body_Mass_Index, but uses its own helper argument.
					Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Basic_Metabolic_Rate
						'##------	Kcal	0xFFFFFFFE = RESERVED, 0xFFFFFFFF = Unknown. Values 0 to 2 147 483 646 Kcal possible.
						'##------	Joule	0xFFFFFFFE = RESERVED, 0xFFFFFFFF = Unknown. Values 0 to 2 147 483 646 Joule possible.
						'##------	INTEGER
						Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 3)
						vgp = New VSVGPairs.VGPair
						vgp.PairType = VSVGPairs.VSVGPairType.Range
						vgp.RangeStart = -2147483648
						vgp.RangeEnd = 2147483647
						vgp.Graphic = "/images/HomeSeer/status/body.png"
						Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

					Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Body_Mass_Index
						'##------	Kg/m2	0xFF = Unknown values 0.0 to 99.9 KgM2 possible. (LSB 0.1)
						'##------	REAL
						Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 0)
						vgp = New VSVGPairs.VGPair
						vgp.PairType = VSVGPairs.VSVGPairType.Range
						vgp.RangeStart = -2147483648
						vgp.RangeEnd = 2147483647
						vgp.Graphic = "/images/HomeSeer/status/body.png"
						Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

				End Select

			End If


		End If

	End Sub

End Class

' Reads a lock's product code and firmware version from its device info, and classifies the lock
' by that version; it also gives a device its standard value/status and value/graphic pairs.
' Schlage_Lock depends on the Version result of Schlage_Decode. Devices_92_VSVG_Pairs_STANDARD
' builds each pair and hands it to Default_VS_Pairs_AddUpdateUtil or
' Default_VG_Pairs_AddUpdateUtil. Those two reconcile the pair with whatever the hs interface
' already stores for the device reference. Both utilities return quietly when the pair is Nothing,
' the reference is below 1 or the device does not exist, and they swallow any exception.
Option Explicit On

Imports HomeSeerAPI

Partial Friend Class clsZwave


	''' <summary>
	''' Schlage Lock Specific
	''' </summary>
	Friend Function Schlage_Decode(ByRef CD As clsDevicesInfo, ByVal [What] As ZW_ConstantsEnums.Schlage_Decode_Enum) As String
		If CD Is Nothing Then Return Nothing
		' Any manufacturer ID other than 59 yields Nothing for every kind of decode, so callers
		' treat such devices as undecodable.
		If Not CD.Manufacturer_ID = 59 Then Return Nothing
		If [What] = ZW_ConstantsEnums.Schlage_Decode_Enum.Product Then
			' Both IDs being zero means no product info was received, so there is nothing to
			' decode.
			If CD.Manufacturer_Prod_ID = 0 And CD.Manufacturer_Prod_Type = 0 Then Return Nothing
			' The four bytes are, in order, the high and low bytes of Prod_Type and then of
			' Prod_ID. They are read as ASCII characters, so Prod_Type &H4142 contributes the
			' first two characters "AB".
			Dim CALpha4(3) As Byte
			Try
				CALpha4(0) = CByte(CD.Manufacturer_Prod_Type \ 256)
				CALpha4(1) = CByte(CD.Manufacturer_Prod_Type And &HFF)
				CALpha4(2) = CByte(CD.Manufacturer_Prod_ID \ 256)
				CALpha4(3) = CByte(CD.Manufacturer_Prod_ID And &HFF)

				Return System.Text.ASCIIEncoding.ASCII.GetString(CALpha4)
			Catch ex As Exception
				' CByte throws when either ID is above 65535, because the high byte would then
				' exceed 255; that case ends here as Nothing.
				Return Nothing
			End Try
		ElseIf [What] = ZW_ConstantsEnums.Schlage_Decode_Enum.Version Then

			If CD.ZWRoot IsNot Nothing Then
				' A positive application version on the root device is returned as its plain
				' decimal text, without the nibble split applied further down.
				If CD.ZWRoot.Node_Version_Info._App > 0 Then
					Return CD.ZWRoot.Node_Version_Info._App.ToString
				End If
			End If
			If CD.Node_Version_Info._ZWave = 0 Then Return Nothing

			Try
				Dim sSearch As String = ""

				sSearch = CD.Node_Version_Info.ToVersionString
				sSearch = Replace(sSearch, "Lib: ", "")
				' Only text containing exactly one " App: " separator is accepted; the application
				' part after it is what gets decoded.
				Dim VersionParts() As String = Split(sSearch, " App: ")

				If VersionParts Is Nothing Then Return Nothing
				If Not VersionParts.Length = 2 Then Return Nothing
				sSearch = ""
				sSearch = VersionParts(1)
				VersionParts = Split(sSearch, ".")
				If VersionParts Is Nothing Then Return Nothing
				' The application version must have exactly one dot, such as "36.0"; only the part
				' before the dot is used.
				If Not VersionParts.Length = 2 Then Return Nothing
				Dim B As Byte

				' CByte throws for anything outside 0 to 255 or not numeric, and the Catch turns
				' that into Nothing.
				B = CByte(CInt(VersionParts(0).Trim))

				' The byte is split into nibbles: the high nibble becomes the major number and the
				' low nibble the minor. For example, 36 is &H24, so L = 2, H = 4 and the result is
				' "2.4".
				Dim L As Byte = CByte(B And &HF0)
				L = L >> 4
				Dim H As Byte = CByte(B And &HF)
				Return L.ToString & "." & H.ToString
			Catch ex As Exception
				Return Nothing
			End Try

		Else
			Return Nothing
		End If
	End Function


	''' <summary>
	''' Classifies the lock by the decoded version: no version gives Unknown, exactly "2.4" gives
	''' Version1, and any other version gives After_Version1.
	''' </summary>
	Friend Function Schlage_Lock(ByRef dv As clsZWaveDevice) As ZW_ConstantsEnums.Schlage_Lock_Enum
		If dv Is Nothing Then Return ZW_ConstantsEnums.Schlage_Lock_Enum.Unknown

		Dim VER As String = ""

		VER = Schlage_Decode(dv, ZW_ConstantsEnums.Schlage_Decode_Enum.Version)
		If String.IsNullOrEmpty(VER) Then Return ZW_ConstantsEnums.Schlage_Lock_Enum.Unknown
		' The comparison is on exact text, so a version such as "2.40" is not treated as Version1.
		If VER.Trim = "2.4" Then Return ZW_ConstantsEnums.Schlage_Lock_Enum.Version1
		Return ZW_ConstantsEnums.Schlage_Lock_Enum.After_Version1

	End Function

	''' <summary>
	''' Schlage lock
	''' </summary>
	Friend Function Schlage_Lock(ByRef CD As clsDevicesInfo) As ZW_ConstantsEnums.Schlage_Lock_Enum
		' Same classification as the clsZWaveDevice overload, applied directly to device info.
		If CD Is Nothing Then Return ZW_ConstantsEnums.Schlage_Lock_Enum.Unknown

		Dim VER As String = ""

		VER = Schlage_Decode(CD, ZW_ConstantsEnums.Schlage_Decode_Enum.Version)
		If String.IsNullOrEmpty(VER) Then Return ZW_ConstantsEnums.Schlage_Lock_Enum.Unknown
		If VER.Trim = "2.4" Then Return ZW_ConstantsEnums.Schlage_Lock_Enum.Version1
		Return ZW_ConstantsEnums.Schlage_Lock_Enum.After_Version1

	End Function

	''' <summary>
	''' DIMMER 0-99 AND ON
	''' </summary>
	Friend Sub Devices_92_VSVG_Pairs_STANDARD(ByRef zd As clsZWaveDevice, ByVal Dimmable As Boolean)
		If zd Is Nothing Then Exit Sub
		' Only devices flagged as a parent or a child get pairs; all others are left untouched.
		If zd.PARENT Or zd.CHILD Then
		Else
			Exit Sub
		End If

		Dim vsp As HomeSeerAPI.VSVGPairs.VSPair
		Dim vgp As HomeSeerAPI.VSVGPairs.VGPair

		vsp = Nothing
		vgp = Nothing

		If Dimmable Then
			' For dimmable devices, 255 is split into two pairs: a control-only "On Last Level"
			' button at row 1, column 3, and a status-only "On" text. Meanwhile 99 becomes the
			' main On button at column 2.
			vsp = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Control)
			vsp.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.SingleValue
			vsp.ControlUse = HomeSeerAPI.ePairControlUse._On_Alternate
			vsp.Value = 255
			vsp.Status = "On Last Level" ' Last Level
			vsp.Render = Enums.CAPIControlType.Button
			vsp.Render_Location.Row = 1
			vsp.Render_Location.Column = 3
			Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)

			vsp = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status)
			vsp.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.SingleValue
			vsp.Value = 255
			vsp.Status = "On"
			Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)

			vsp = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both)
			vsp.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.SingleValue
			vsp.ControlUse = HomeSeerAPI.ePairControlUse._On
			vsp.Value = 99
			vsp.Status = "On"
			vsp.Render = Enums.CAPIControlType.Button
			vsp.Render_Location.Row = 1
			vsp.Render_Location.Column = 2
			Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)
		Else
			' For devices that cannot dim, 255 is both the On button and the On status.
			vsp = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both)
			vsp.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.SingleValue
			vsp.ControlUse = HomeSeerAPI.ePairControlUse._On
			vsp.Value = 255
			vsp.Status = "On"
			vsp.Render = Enums.CAPIControlType.Button
			vsp.Render_Location.Row = 1
			vsp.Render_Location.Column = 2
			Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)
		End If

		vsp = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both)
		vsp.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.SingleValue
		vsp.ControlUse = HomeSeerAPI.ePairControlUse._Off
		vsp.Value = 0
		vsp.Status = "Off"
		vsp.Render = Enums.CAPIControlType.Button
		vsp.Render_Location.Row = 1
		vsp.Render_Location.Column = 1
		Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)

		If Dimmable Then
			' The slider covers 1 to 98, so it never overlaps the single values 0 (Off) and 99
			' (On), and it spans all three button columns on row 2.
			vsp = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both)
			vsp.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range
			vsp.ControlUse = HomeSeerAPI.ePairControlUse._Dim
			vsp.RangeStart = 1
			vsp.RangeEnd = 98
			vsp.RangeStatusPrefix = "Dim "
			vsp.RangeStatusSuffix = "%"
			vsp.Render = Enums.CAPIControlType.ValuesRangeSlider
			vsp.Render_Location.Row = 2
			vsp.Render_Location.Column = 1
			vsp.Render_Location.ColumnSpan = 3
			Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)

		End If
		If Dimmable Then
			vgp = New HomeSeerAPI.VSVGPairs.VGPair
			vgp.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.SingleValue
			vgp.Set_Value = 99
			vgp.Graphic = "/images/HomeSeer/status/on.gif"
			Default_VG_Pairs_AddUpdateUtil(zd.dvRef, vgp)

		End If

		' Values 255 and 0 always get a graphic, whether or not the device can dim.
		vgp = New HomeSeerAPI.VSVGPairs.VGPair  'required
		vgp.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.SingleValue
		vgp.Set_Value = 255
		vgp.Graphic = "/images/HomeSeer/status/on.gif"
		Default_VG_Pairs_AddUpdateUtil(zd.dvRef, vgp)

		vgp = New HomeSeerAPI.VSVGPairs.VGPair   'required
		vgp.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.SingleValue
		vgp.Set_Value = 0
		vgp.Graphic = "/images/HomeSeer/status/off.gif"
		Default_VG_Pairs_AddUpdateUtil(zd.dvRef, vgp)

		If Dimmable Then
			vgp = New HomeSeerAPI.VSVGPairs.VGPair
			' Each band ends just below the next integer, so a fractional level such as 5.5 still
			' falls in the 1 to 5.99999999 band and shows dim-00.
			vgp.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range
			vgp.RangeStart = 1
			vgp.RangeEnd = 5.99999999R
			vgp.Graphic = "/images/HomeSeer/status/dim-00.gif"
			Default_VG_Pairs_AddUpdateUtil(zd.dvRef, vgp)

			vgp = New HomeSeerAPI.VSVGPairs.VGPair
			vgp.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range
			vgp.RangeStart = 6
			vgp.RangeEnd = 15.99999999R
			vgp.Graphic = "/images/HomeSeer/status/dim-10.gif"
			Default_VG_Pairs_AddUpdateUtil(zd.dvRef, vgp)

			vgp = New HomeSeerAPI.VSVGPairs.VGPair
			vgp.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range
			vgp.RangeStart = 16
			vgp.RangeEnd = 25.99999999R
			vgp.Graphic = "/images/HomeSeer/status/dim-20.gif"
			Default_VG_Pairs_AddUpdateUtil(zd.dvRef, vgp)

			vgp = New HomeSeerAPI.VSVGPairs.VGPair
			vgp.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range
			vgp.RangeStart = 26
			vgp.RangeEnd = 35.99999999R
			vgp.Graphic = "/images/HomeSeer/status/dim-30.gif"
			Default_VG_Pairs_AddUpdateUtil(zd.dvRef, vgp)

			vgp = New HomeSeerAPI.VSVGPairs.VGPair
			vgp.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range
			vgp.RangeStart = 36
			vgp.RangeEnd = 45.99999999R
			vgp.Graphic = "/images/HomeSeer/status/dim-40.gif"
			Default_VG_Pairs_AddUpdateUtil(zd.dvRef, vgp)

			vgp = New HomeSeerAPI.VSVGPairs.VGPair
			vgp.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range
			vgp.RangeStart = 46
			vgp.RangeEnd = 55.99999999R
			vgp.Graphic = "/images/HomeSeer/status/dim-50.gif"
			Default_VG_Pairs_AddUpdateUtil(zd.dvRef, vgp)

			vgp = New HomeSeerAPI.VSVGPairs.VGPair
			vgp.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range
			vgp.RangeStart = 56
			vgp.RangeEnd = 65.99999999R
			vgp.Graphic = "/images/HomeSeer/status/dim-60.gif"
			Default_VG_Pairs_AddUpdateUtil(zd.dvRef, vgp)

			vgp = New HomeSeerAPI.VSVGPairs.VGPair
			vgp.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range
			vgp.RangeStart = 66
			vgp.RangeEnd = 75.99999999R
			vgp.Graphic = "/images/HomeSeer/status/dim-70.gif"
			Default_VG_Pairs_AddUpdateUtil(zd.dvRef, vgp)

			vgp = New HomeSeerAPI.VSVGPairs.VGPair
			vgp.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range
			vgp.RangeStart = 76
			vgp.RangeEnd = 85.99999999R
			vgp.Graphic = "/images/HomeSeer/status/dim-80.gif"
			Default_VG_Pairs_AddUpdateUtil(zd.dvRef, vgp)

			vgp = New HomeSeerAPI.VSVGPairs.VGPair
			vgp.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range
			vgp.RangeStart = 86
			vgp.RangeEnd = 95.99999999R
			vgp.Graphic = "/images/HomeSeer/status/dim-90.gif"
			Default_VG_Pairs_AddUpdateUtil(zd.dvRef, vgp)

			' The top band stops short of 99, which has its own on graphic above.
			vgp = New HomeSeerAPI.VSVGPairs.VGPair
			vgp.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range
			vgp.RangeStart = 96
			vgp.RangeEnd = 98.99999999R
			vgp.Graphic = "/images/HomeSeer/status/on.gif"
			Default_VG_Pairs_AddUpdateUtil(zd.dvRef, vgp)
		End If


	End Sub

	Friend Sub Devices_92_VSVG_Pairs(ByRef zd As clsZWaveDevice)

	End Sub

	''' <summary>
	''' Adds a value/status pair to the device, or reconciles it with the pair already stored at the
	''' same value. An existing pair is narrowed, replaced, or kept as it is when it already
	''' matches.
	''' </summary>
	Friend Sub Default_VS_Pairs_AddUpdateUtil(ByVal dvRef As Integer, ByRef Pair As VSVGPairs.VSPair)
		If Pair Is Nothing Then Exit Sub
		If dvRef < 1 Then Exit Sub
		If Not hs.DeviceExistsRef(dvRef) Then Exit Sub

		Dim vspRET As VSVGPairs.VSPair = Nothing

		Try


			vspRET = hs.DeviceVSP_Get(dvRef, Pair.Value, Pair.ControlStatus)
			If vspRET IsNot Nothing Then
				' The existing pair serves both roles while the new pair serves only one. The
				' existing pair is therefore narrowed to the other role, so both can live at the
				' same value; for example, the 255 Status pair above sits next to the 255 Control
				' pair.
				If vspRET.ControlStatus = HomeSeerAPI.ePairStatusControl.Both And (Not Pair.ControlStatus = HomeSeerAPI.ePairStatusControl.Both) Then
					If Pair.ControlStatus = ePairStatusControl.Status Then

						' If narrowing fails, every pair at this value is cleared before adding,
						' so the new pair still takes effect and any control use on the old pair
						' is lost.
						If Not hs.DeviceVSP_ChangePair(dvRef, vspRET, ePairStatusControl.Control) Then
							hs.DeviceVSP_ClearBoth(dvRef, Pair.Value)
							hs.DeviceVSP_AddPair(dvRef, Pair)
						Else
							hs.DeviceVSP_AddPair(dvRef, Pair)
						End If
					Else
						If Not hs.DeviceVSP_ChangePair(dvRef, vspRET, ePairStatusControl.Status) Then
							hs.DeviceVSP_ClearBoth(dvRef, Pair.Value)
							hs.DeviceVSP_AddPair(dvRef, Pair)
						Else
							hs.DeviceVSP_AddPair(dvRef, Pair)
						End If
					End If


				Else
					' An existing single-role pair is removed in its own role and the new pair is
					' added in its place.
					If vspRET.ControlStatus = HomeSeerAPI.ePairStatusControl.Control Then
						hs.DeviceVSP_ClearControl(dvRef, Pair.Value)
						hs.DeviceVSP_AddPair(dvRef, Pair)
					ElseIf vspRET.ControlStatus = HomeSeerAPI.ePairStatusControl.Status Then
						hs.DeviceVSP_ClearStatus(dvRef, Pair.Value)
						hs.DeviceVSP_AddPair(dvRef, Pair)
					Else
						' Both pairs serve both roles, so the stored pair is replaced only when
						' its control use differs; otherwise it is left alone and any other
						' changed fields are not applied.
						If Not vspRET.ControlUse = Pair.ControlUse Then
							hs.DeviceVSP_ClearBoth(dvRef, Pair.Value)
							hs.DeviceVSP_AddPair(dvRef, Pair)
						End If
					End If
				End If


			Else
				hs.DeviceVSP_AddPair(dvRef, Pair)
			End If


		Catch ex As Exception
		End Try

	End Sub

	''' <summary>
	''' Replaces any graphic pair stored at the pair's value by clearing it first, so each value
	''' keeps a single graphic.
	''' </summary>
	Friend Sub Default_VG_Pairs_AddUpdateUtil(ByVal dvRef As Integer, ByRef Pair As VSVGPairs.VGPair)
		If Pair Is Nothing Then Exit Sub
		If dvRef < 1 Then Exit Sub
		If Not hs.DeviceExistsRef(dvRef) Then Exit Sub
		Dim vgpRET As VSVGPairs.VGPair = Nothing

		Try
			vgpRET = hs.DeviceVGP_Get(dvRef, Pair.Value)
			If vgpRET IsNot Nothing Then
				hs.DeviceVGP_Clear(dvRef, Pair.Value)
				hs.DeviceVGP_AddPair(dvRef, Pair)


			Else
				hs.DeviceVGP_AddPair(dvRef, Pair)
			End If
		Catch ex As Exception
		End Try


	End Sub

End Class

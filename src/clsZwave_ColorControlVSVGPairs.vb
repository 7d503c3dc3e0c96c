' Builds the HomeSeer status and graphics pairs for one Z-Wave color control device from its
' stored color capability data. The routine first converts an older packed form of Support_Byte
' into a list of color ids and saves the device. It then uses ccs_Type and ccs_SubType to pick a
' layout. Sub-types below 9 get one of three layouts: an eight-button palette for manufacturer ids
' 30 and 12, On/Off buttons with a level slider, or a color index range. Sub-type 9 gets a single
' 24-bit color picker. Every pair goes to Default_VS_Pairs_AddUpdateUtil or
' Default_VG_Pairs_AddUpdateUtil, keyed by the device's dvRef.
Option Strict Off
Option Explicit On
Imports HomeSeerAPI
Imports HSZWLib
Imports ZWave_Company
Imports ZWave_Config

Partial Friend Class clsZwave

#Region "NON Specification Command Class Processing ..."

#Region "Color Control"
    ''' <summary>
    ''' zd is passed ByRef and can be changed here: its Support_Byte may be replaced and saved
    ''' before any pairs are built, so callers see the repacked array afterwards.
    ''' </summary>
    Private Sub Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_COLOR_CONTROL(ByRef zd As clsZWaveDevice)

        ' A missing device, missing ZWData or an empty Support_Byte ends the routine before
        ' anything is changed or saved.
        If zd Is Nothing Then Exit Sub

        ' Only devices with the PARENT or CHILD flag set go on to get pairs.
        If Not zd.PARENT And Not zd.CHILD Then Exit Sub

        Try
            If zd.ZWData Is Nothing Then Exit Sub

            If zd.ZWData.Support_Byte Is Nothing Then Exit Sub

            ' The repack step below reads Support_Byte(0) and (1), so an empty array must be ruled
            ' out first.
            If zd.ZWData.Support_Byte.Length < 1 Then Exit Sub

            ' Tracks which color is used in building the pairs
            Dim colorSubset As Boolean()
            ' Set from ccs_SubType by implicit conversion, which Option Strict Off allows; its
            ' enum name later becomes the text for status labels and for the Select Case checks.
            Dim colorCode As ZW_ConstantsEnums.COLOR_CONTROL_CAPABILITY_ID
            Dim colorString As String

            Dim VSP As VSVGPairs.VSPair
            Dim VGP As VSVGPairs.VGPair

            ' In Case the Initial Packed was wrong (at sometime), fix it here
            ' the support byte is suppose to be 1 to 3 bytes long and should have the bits
            ' lined up and the array for each byte should start with [n-1] instead of 0 !!!
            ' This is throwing errors on the SYNC as the wrong value was just returned as
            ' one of the supported color
            If zd.ZWData.Support_Byte.Length > 1 AndAlso zd.ZWData.Support_Byte(0) = 51 AndAlso zd.ZWData.Support_Byte(1) = 2 Then

                ' The repack runs only when the array starts with 51 then 2. Bytes 2 and 3 are
                ' then read as bitmasks, and each set bit becomes one color id in CCSB.
                Dim CCSB As New List(Of Byte)
                Dim B As Byte

                ' Math.Min keeps i inside the array. With only two bytes the loop runs from 2 to 1
                ' and never executes, so Support_Byte becomes empty. Any byte after index 3 is
                ' ignored.
                For i As Integer = 2 To Math.Min(3, zd.ZWData.Support_Byte.Length - 1)
                    For j As Byte = 0 To 7
                        ' CLng(2 ^ j) is the mask for bit j, and a nonzero And result counts as
                        ' True. Example: if byte 2 is 0x1C, bits 2, 3 and 4 are set, so ids 2, 3
                        ' and 4 are added.
                        If (CLng(2 ^ j) And zd.ZWData.Support_Byte(i)) Then
                            ' Bits in byte 2 keep their bit number as the id. Bits in byte 3 are
                            ' shifted by 8, so bit 0 of byte 3 (0x01) becomes id 8. Bytes {51, 2,
                            ' 0x1C, 0x01} therefore repack to {2, 3, 4, 8}.
                            If i = 2 Then
                                B = j
                            Else
                                B = j + 8
                            End If
                            CCSB.Add(B)
                        End If
                    Next
                Next
                ' The repacked ids replace the raw bytes and are written to the database at once.
                ' A later call no longer sees 51, 2 at the front, so the repack is not repeated.
                zd.ZWData.Support_Byte = CCSB.ToArray

                ' Save it
                DoDBConfigItem(DBDoWhat.SaveZWDevice, zd, zd.dvRef)

            End If

            ' Only ccs_Type 1 gets pairs. Sub-types above 9 are also skipped, which keeps
            ' colorCode inside the values handled below.
            If zd.ZWData.ccs_Type <> 1 Then Exit Sub

            If zd.ZWData.ccs_SubType > 9 Then Exit Sub

            ' One flag each for red, green and blue, indexed 0 to 2; only the matching channel's
            ' flag is set further down.
            colorSubset = New Boolean() {False, False, False}
            colorCode = zd.ZWData.ccs_SubType

            ' Sub-type 9 goes to the color picker branch at the end. Sub-types 0 to 8 are treated
            ' as one color channel or as the color index.
            If zd.ZWData.ccs_SubType < 9 Then
                ' For these two manufacturer ids, every sub-type below 9 gets the same eight fixed
                ' buttons. Values 0 to 7 map to Off, Red, Green, Blue, Magenta, Yellow, Cyan and
                ' White, laid out as two rows of four.
                If zd.ZWRoot.Manufacturer_ID = 30 Or zd.ZWRoot.Manufacturer_ID = 12 Then
                    VSP = New VSVGPairs.VSPair(ePairStatusControl.Both)
                    With VSP
                        .PairType = VSVGPairs.VSVGPairType.SingleValue
                        .Render_Location.Row = 1
                        .Render_Location.Column = 1
                        .Render_Location.ColumnSpan = 1
                        .Value = 0
                        .Status = "Off"
                        .Render = Enums.CAPIControlType.Button
                    End With
                    Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSP)

                    VSP = New VSVGPairs.VSPair(ePairStatusControl.Both)
                    With VSP
                        .PairType = VSVGPairs.VSVGPairType.SingleValue
                        .Render_Location.Row = 1
                        .Render_Location.Column = 2
                        .Render_Location.ColumnSpan = 1
                        .Value = 1
                        .Status = "Red"
                        .Render = Enums.CAPIControlType.Button
                    End With
                    Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSP)

                    VSP = New VSVGPairs.VSPair(ePairStatusControl.Both)
                    With VSP
                        .PairType = VSVGPairs.VSVGPairType.SingleValue
                        .Render_Location.Row = 1
                        .Render_Location.Column = 3
                        .Render_Location.ColumnSpan = 1
                        .Value = 2
                        .Status = "Green"
                        .Render = Enums.CAPIControlType.Button
                    End With
                    Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSP)

                    VSP = New VSVGPairs.VSPair(ePairStatusControl.Both)
                    With VSP
                        .PairType = VSVGPairs.VSVGPairType.SingleValue
                        .Render_Location.Row = 1
                        .Render_Location.Column = 4
                        .Render_Location.ColumnSpan = 1
                        .Value = 3
                        .Status = "Blue"
                        .Render = Enums.CAPIControlType.Button
                    End With
                    Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSP)

                    VSP = New VSVGPairs.VSPair(ePairStatusControl.Both)
                    With VSP
                        .PairType = VSVGPairs.VSVGPairType.SingleValue
                        .Render_Location.Row = 2
                        .Render_Location.Column = 1
                        .Render_Location.ColumnSpan = 1
                        .Value = 4
                        .Status = "Magenta"
                        .Render = Enums.CAPIControlType.Button
                    End With
                    Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSP)

                    VSP = New VSVGPairs.VSPair(ePairStatusControl.Both)
                    With VSP
                        .PairType = VSVGPairs.VSVGPairType.SingleValue
                        .Render_Location.Row = 2
                        .Render_Location.Column = 2
                        .Render_Location.ColumnSpan = 1
                        .Value = 5
                        .Status = "Yellow"
                        .Render = Enums.CAPIControlType.Button
                    End With
                    Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSP)

                    VSP = New VSVGPairs.VSPair(ePairStatusControl.Both)
                    With VSP
                        .PairType = VSVGPairs.VSVGPairType.SingleValue
                        .Render_Location.Row = 2
                        .Render_Location.Column = 3
                        .Render_Location.ColumnSpan = 1
                        .Value = 6
                        .Status = "Cyan"
                        .Render = Enums.CAPIControlType.Button
                    End With
                    Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSP)

                    VSP = New VSVGPairs.VSPair(ePairStatusControl.Both)
                    With VSP
                        .PairType = VSVGPairs.VSVGPairType.SingleValue
                        .Render_Location.Row = 2
                        .Render_Location.Column = 4
                        .Render_Location.ColumnSpan = 1
                        .Value = 7
                        .Status = "White"
                        .Render = Enums.CAPIControlType.Button
                    End With
                    Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSP)
                Else
                    ' The enum member name becomes label text. Underscores turn into spaces, so a
                    ' member named Warm_White would give "Warm White", which is the text the
                    ' Select Case checks below compare against.
                    colorString = colorCode.ToString.Replace("_", " ")

                    ' Any channel other than Indexed gets On (255) and Off (0) buttons in columns
                    ' 4 and 1 of row 1. Columns 2 and 3 stay free for the level slider added
                    ' below.
                    If Not colorCode = ZW_ConstantsEnums.COLOR_CONTROL_CAPABILITY_ID.Indexed Then

                        If colorCode = ZW_ConstantsEnums.COLOR_CONTROL_CAPABILITY_ID.Red Then colorSubset(0) = True
                        If colorCode = ZW_ConstantsEnums.COLOR_CONTROL_CAPABILITY_ID.Green Then colorSubset(1) = True
                        If colorCode = ZW_ConstantsEnums.COLOR_CONTROL_CAPABILITY_ID.Blue Then colorSubset(2) = True

                        ' Value 255 is the On state for this channel.
                        VSP = New VSVGPairs.VSPair(ePairStatusControl.Both)
                        With VSP
                            .PairType = VSVGPairs.VSVGPairType.SingleValue
                            .Render_Location.Row = 1
                            .Render_Location.Column = 4
                            .Render_Location.ColumnSpan = 1
                            .Value = 255
                            .Status = "On"
                            .Render = Enums.CAPIControlType.Button
                        End With
                        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSP)

                        ' Only the two white channels get a graphic tied to the On value. Other
                        ' channels get theirs from the range graphic further down.
                        Select Case colorString
                            Case "Warm White"
                                VGP = New VSVGPairs.VGPair
                                With VGP
                                    .PairType = VSVGPairs.VSVGPairType.SingleValue
                                    .Set_Value = 255
                                    .Graphic = "/images/HomeSeer/status/white-warm.png"
                                End With
                                Default_VG_Pairs_AddUpdateUtil(zd.dvRef, VGP)
                            Case "Cold White"
                                VGP = New VSVGPairs.VGPair
                                With VGP
                                    .PairType = VSVGPairs.VSVGPairType.SingleValue
                                    .Set_Value = 255
                                    .Graphic = "/images/HomeSeer/status/white-cold.png"
                                End With
                                Default_VG_Pairs_AddUpdateUtil(zd.dvRef, VGP)
                        End Select

                        ' Value 0 is the Off state and sits in column 1, to the left of the
                        ' slider.
                        VSP = New VSVGPairs.VSPair(ePairStatusControl.Both)
                        With VSP
                            .PairType = VSVGPairs.VSVGPairType.SingleValue
                            .Render_Location.Row = 1
                            .Render_Location.Column = 1
                            .Render_Location.ColumnSpan = 1
                            .Value = 0
                            .Status = "Off"
                            .Render = Enums.CAPIControlType.Button
                        End With
                        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSP)

                        ' The graphic for 0 is registered per white channel. The Cold White file
                        ' name used here differs from the one used for 255 above.
                        Select Case colorString
                            Case "Warm White"
                                VGP = New VSVGPairs.VGPair
                                With VGP
                                    .PairType = VSVGPairs.VSVGPairType.SingleValue
                                    .Set_Value = 0
                                    .Graphic = "/images/HomeSeer/status/white-warm.png"
                                End With
                                Default_VG_Pairs_AddUpdateUtil(zd.dvRef, VGP)
                            Case "Cold White"
                                VGP = New VSVGPairs.VGPair
                                With VGP
                                    .PairType = VSVGPairs.VSVGPairType.SingleValue
                                    .Set_Value = 0
                                    .Graphic = "/images/HomeSeer/status/white-cool.png"
                                End With
                                Default_VG_Pairs_AddUpdateUtil(zd.dvRef, VGP)
                        End Select

                        If zd.ZWRoot.Manufacturer_ID = 30 Or zd.ZWRoot.Manufacturer_ID = 12 Then
                        Else
                            ' Setting this at 254 will prevent LTRT for showing up in a color like RED
                            ' This seems to be a common error with GE Devices, where the 2nd byte of these VALUES is important to set to 254
                            VSP = New VSVGPairs.VSPair(ePairStatusControl.Both)
                            ' The slider takes columns 2 and 3 of row 1 (ColumnSpan 2), between
                            ' the Off and On buttons. Its status reads, for example, "Red Level
                            ' 128".
                            With VSP
                                .PairType = VSVGPairs.VSVGPairType.Range
                                .Render_Location.Row = 1
                                .Render_Location.Column = 2
                                .Render_Location.ColumnSpan = 2
                                ' The slider stops at 254, so a slider value never equals the On
                                ' button's 255. The value 0 stays with the Off button.
                                .RangeStart = 1  '  0 -  255 used to be the default
                                .RangeEnd = 254  ' There are bugs on some device using FF
                                .ValueOffset = 0
                                .IncludeValues = True
                                .RangeStatusPrefix = colorString & " Level "
                                .RangeStatusSuffix = ""
                                .Render = Enums.CAPIControlType.ValuesRangeSlider
                            End With
                            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSP)

                            ' The graphic covers 0 to 255 and therefore also applies to the On and
                            ' Off values. White and other channels get no range graphic.
                            Select Case colorString
                                Case "Green"
                                    VGP = New VSVGPairs.VGPair
                                    With VGP
                                        .PairType = VSVGPairs.VSVGPairType.Range
                                        .RangeStart = 0
                                        .RangeEnd = 255
                                        .Graphic = "/images/HomeSeer/status/green.png"
                                    End With
                                    Default_VG_Pairs_AddUpdateUtil(zd.dvRef, VGP)
                                Case "Blue"
                                    VGP = New VSVGPairs.VGPair
                                    With VGP
                                        .PairType = VSVGPairs.VSVGPairType.Range
                                        .RangeStart = 0
                                        .RangeEnd = 255
                                        .Graphic = "/images/HomeSeer/status/blue.png"
                                    End With
                                    Default_VG_Pairs_AddUpdateUtil(zd.dvRef, VGP)
                                Case "Red"
                                    VGP = New VSVGPairs.VGPair
                                    With VGP
                                        .PairType = VSVGPairs.VSVGPairType.Range
                                        .RangeStart = 0
                                        .RangeEnd = 255
                                        .Graphic = "/images/HomeSeer/status/red.png"
                                    End With
                                    Default_VG_Pairs_AddUpdateUtil(zd.dvRef, VGP)
                            End Select
                        End If
                    Else  ' now handle the Color Index
                        If zd.ZWRoot.Manufacturer_ID = 30 Or zd.ZWRoot.Manufacturer_ID = 12 Then
                        Else
                            ' For the Indexed capability, a single 0 to 255 range with status text
                            ' like "Color Index 5" is added. No On/Off buttons and no graphic are
                            ' added for it.
                            VSP = New VSVGPairs.VSPair(ePairStatusControl.Both)
                            With VSP
                                .PairType = VSVGPairs.VSVGPairType.Range
                                .Render_Location.Row = 1
                                .Render_Location.Column = 2
                                .Render_Location.ColumnSpan = 2
                                .RangeStart = 0
                                .RangeEnd = 255  '  There are bugs on some device using FF
                                .ValueOffset = 0
                                .RangeStatusPrefix = "Color Index "
                                .RangeStatusSuffix = ""
                                .Render = Enums.CAPIControlType.Values
                            End With
                            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSP)
                        End If
                    End If
                End If
            Else

                ' Sub-type 9 gets one color picker spanning six columns. Its value is a single
                ' 24-bit number holding the whole color.
                VSP = New VSVGPairs.VSPair(ePairStatusControl.Both)
                With VSP
                    .PairType = VSVGPairs.VSVGPairType.Range
                    .Render_Location.Row = 1
                    .Render_Location.Column = 1
                    .Render_Location.ColumnSpan = 6
                    .RangeStart = 0
                    ' 16777215 is 2^24 - 1, the largest value that fits in three 8-bit channels.
                    ' The range therefore covers every 24-bit color value.
                    .RangeEnd = 16777215 ' range from 000000 to FFFFFF 
                    .ValueOffset = 0
                    .IncludeValues = False
                    .RangeStatusPrefix = "Custom Color"
                    .RangeStatusSuffix = ""
                    .Render = Enums.CAPIControlType.Color_Picker
                End With
                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSP)

                ' One graphic covers the whole picker range, so every custom color shows the same
                ' image. Any exception in the Try block is caught and dropped silently, and pairs
                ' already passed on before the failure are kept.
                VGP = New VSVGPairs.VGPair
                With VGP
                    .PairType = VSVGPairs.VSVGPairType.Range
                    .RangeStart = 0
                    .RangeEnd = 16777215 ' range from 000000 to FFFFFF 
                    .Graphic = "/images/HomeSeer/status/custom-color.png"
                End With
                Default_VG_Pairs_AddUpdateUtil(zd.dvRef, VGP)

            End If

        Catch ex As Exception

        End Try

    End Sub
#End Region

#End Region


End Class

' Registers the value-to-text (status and control) and value-to-image pairs that HomeSeer uses to
' show and drive two Z-Wave device kinds: a barrier operator and a battery level. Each method
' first checks that it has a device that is a parent or a child, then builds pairs one at a time.
' Each pair goes to Default_VS_Pairs_AddUpdateUtil or Default_VG_Pairs_AddUpdateUtil, keyed by the
' device's dvRef. The barrier method also reads the device's Support_Byte list to add
' per-subsystem enable and disable buttons, each with a matching status pair.
Imports HomeSeerAPI
Imports Scheduler

Partial Class clsZwave

#Region "Device Container Builder - Non-Translated classes"

    ''' <summary>
    ''' Builds the barrier operator's pairs in this order: fixed status texts, Open and Close
    ''' buttons, subsystem buttons from Support_Byte, then the status images.
    ''' </summary>
    Private Sub Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_BARRIER_OPERATOR(ByRef zd As clsZWaveDevice)
        If zd Is Nothing Then
            Return
        End If

        ' A device that is neither parent nor child gets no pairs at all.
        If zd.PARENT = True Or zd.CHILD = True Then
            'do continue
        Else
            Return
        End If

        'Build State Pairs
        Dim VP3 As New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status)
        ' Fixed barrier states: 0 Closed, 255 Open, 252 Closing, 254 Opening and 253 Stopped.
        ' Values 1 to 99 are left to the range pair below.
        VP3.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.SingleValue
        VP3.Value = 0
        VP3.Status = "Closed"
        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VP3)
        VP3 = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status)
        VP3.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.SingleValue
        VP3.Value = 255
        VP3.Status = "Open"
        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VP3)
        VP3 = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status)
        VP3.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.SingleValue
        VP3.Value = 252
        VP3.Status = "Closing"
        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VP3)
        VP3 = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status)
        VP3.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.SingleValue
        VP3.Value = 254
        VP3.Status = "Opening"
        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VP3)
        VP3 = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status)
        VP3.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.SingleValue
        VP3.Value = 253
        VP3.Status = "Stopped"
        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VP3)
        VP3 = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status)
        ' Covers every partial position; with IncludeValues set the value sits between prefix and
        ' suffix, so 40 reads "Stopped at Position 40%".
        VP3.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range
        VP3.RangeStart = 1
        VP3.RangeEnd = 99
        VP3.RangeStatusPrefix = "Stopped at Position "
        VP3.RangeStatusSuffix = "%"
        VP3.IncludeValues = True
        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VP3)

        'Build Controls
        VP3 = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Control)
        ' Both buttons share row 1, with Open placed in column 2 and Close in column 3. Their
        ' values 0 and 255 are the same as the Closed and Open status values.
        VP3.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.SingleValue
        VP3.ControlUse = ePairControlUse._Off
        VP3.Value = 0
        VP3.Status = "Close"
        VP3.Render = Enums.CAPIControlType.Button
        VP3.Render_Location.Row = 1
        VP3.Render_Location.Column = 3
        VP3.Render_Location.ColumnSpan = 1
        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VP3)
        VP3 = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Control)
        VP3.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.SingleValue
        VP3.ControlUse = ePairControlUse._On
        VP3.Value = 255
        VP3.Status = "Open"
        VP3.Render = Enums.CAPIControlType.Button
        VP3.Render_Location.Row = 1
        VP3.Render_Location.Column = 2
        VP3.Render_Location.ColumnSpan = 1
        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VP3)

        Dim VG1 As HomeSeerAPI.VSVGPairs.VGPair
        ' With a Nothing or empty Support_Byte no subsystem buttons are added. The image pairs
        ' below are still registered.
        If zd.ZWData.Support_Byte Is Nothing Then
        ElseIf zd.ZWData.Support_Byte.Length > 0 Then
            Dim vVal As Double
            Dim SubsystemType As ZW_ConstantsEnums.BARRIER_OPERATOR_SUBSYSTEM_TYPE
            Dim ValString As String = ""
            ' Loc is raised before each use, so the first accepted subsystem lands on row 2 and
            ' the next on row 3, below the Open and Close row.
            Dim Loc As Integer = 1
            For Each vByte As Byte In zd.ZWData.Support_Byte
                ' Only bytes 1 and 2 produce pairs; 0 and anything above 2 are skipped without
                ' moving Loc.
                If vByte < 1 Then
                Else
                    If vByte > 2 Then
                    Else
                        ' Offsetting by 256 keeps subsystem values clear of the 0 to 255 state
                        ' values. Byte 1 gives 257 for Disable and 257.1 for Enable; byte 2 gives
                        ' 258 and 258.1.
                        vVal = 256 + vByte
                        SubsystemType = vByte
                        ' The button text comes from the enum member name with underscores turned
                        ' into spaces.
                        ValString = SubsystemType.ToString.Replace("_", " ")
                        Loc += 1
                        'Add Disable Pair
                        VP3 = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Control)
                        VP3.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.SingleValue
                        VP3.Value = vVal
                        VP3.Status = "Disable " & ValString
                        VP3.Render = Enums.CAPIControlType.Button
                        VP3.Render_Location.Row = Loc
                        VP3.Render_Location.Column = 3
                        ' The Disable button starts at column 3 and spans two columns, while
                        ' Enable (below) covers columns 1 and 2 of the same row.
                        VP3.Render_Location.ColumnSpan = 2
                        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VP3)
                        ' A status pair with the same value lets a device value of, say, 257 read
                        ' as "<subsystem> Disabled".
                        VP3 = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status)
                        VP3.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.SingleValue
                        VP3.Value = vVal
                        VP3.Status = ValString & " Disabled"
                        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VP3)
                        'Add Enable Pair
                        vVal += 0.1
                        VP3 = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Control)
                        VP3.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.SingleValue
                        VP3.Value = vVal
                        VP3.Status = "Enable " & ValString
                        VP3.Render = Enums.CAPIControlType.Button
                        VP3.Render_Location.Row = Loc
                        VP3.Render_Location.Column = 1
                        VP3.Render_Location.ColumnSpan = 2
                        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VP3)
                        ' Status counterpart of the Enable button, so 257.1 reads "<subsystem>
                        ' Enabled".
                        VP3 = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status)
                        VP3.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.SingleValue
                        VP3.Value = vVal
                        VP3.Status = ValString & " Enabled"
                        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VP3)
                    End If
                End If
            Next
        End If

        ' Image pairs follow the same values as the status texts: 0, 255, 252, 254 and 253 each
        ' get their own image, and 1 to 99 share the partial image. Subsystem values above 255 get
        ' no image here.
        VG1 = New HomeSeerAPI.VSVGPairs.VGPair()
        VG1.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.SingleValue
        VG1.Set_Value = 0
        VG1.Graphic = "/images/HomeSeer/status/Garage-Closed.png"
        Default_VG_Pairs_AddUpdateUtil(zd.dvRef, VG1)
        VG1 = New HomeSeerAPI.VSVGPairs.VGPair()
        VG1.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.SingleValue
        VG1.Set_Value = 255
        VG1.Graphic = "/images/HomeSeer/status/Garage-Open.png"
        Default_VG_Pairs_AddUpdateUtil(zd.dvRef, VG1)
        VG1 = New HomeSeerAPI.VSVGPairs.VGPair()
        VG1.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range
        VG1.RangeStart = 1
        VG1.RangeEnd = 99
        VG1.Graphic = "/images/HomeSeer/status/Garage-Partial.png"
        Default_VG_Pairs_AddUpdateUtil(zd.dvRef, VG1)
        VG1 = New HomeSeerAPI.VSVGPairs.VGPair()
        VG1.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.SingleValue
        VG1.Set_Value = 252
        VG1.Graphic = "/images/HomeSeer/status/Garage-Closing.png"
        Default_VG_Pairs_AddUpdateUtil(zd.dvRef, VG1)
        VG1 = New HomeSeerAPI.VSVGPairs.VGPair()
        VG1.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.SingleValue
        VG1.Set_Value = 254
        VG1.Graphic = "/images/HomeSeer/status/Garage-Opening.png"
        Default_VG_Pairs_AddUpdateUtil(zd.dvRef, VG1)
        VG1 = New HomeSeerAPI.VSVGPairs.VGPair()
        VG1.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.SingleValue
        VG1.Set_Value = 253
        VG1.Graphic = "/images/HomeSeer/status/Garage-Stopped.png"
        Default_VG_Pairs_AddUpdateUtil(zd.dvRef, VG1)
    End Sub
    ''' <summary>
    ''' Builds the battery pairs: a percentage range, an invalid band, a low-battery value and five
    ''' image bands. The same parent or child check applies.
    ''' </summary>
    Private Sub Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_BATTERY(ByRef dv As clsZWaveDevice)
        If dv Is Nothing Then
            Return
        End If

        If dv.PARENT = True Or dv.CHILD = True Then
            'do continue
        Else
            Return
        End If

        ' 0 to 100 is shown as a percentage using only a "%" suffix.
        Dim VP1 As New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status)
        VP1.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range
        VP1.RangeStart = 0
        VP1.RangeEnd = 100
        VP1.RangeStatusSuffix = "%"
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VP1)

        ' Values 101 to 254 show the fixed text "Invalid State". IncludeValues is False, so the
        ' number itself is left out.
        VP1 = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status)
        VP1.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range
        VP1.RangeStart = 101
        VP1.RangeEnd = 254
        VP1.RangeStatusPrefix = "Invalid State"
        VP1.IncludeValues = False
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VP1)


        ' 255 sits outside the percentage range and is reserved for the low-battery warning text.
        VP1 = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status)
        VP1.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.SingleValue
        VP1.Value = 255
        VP1.Status = "Battery Low Warning"
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VP1)

        ' Image bands split 0 to 100 with no gaps: 0-3, 4-36, 37-64, 65-89 and 90-100. A reading
        ' of 50 falls in 37-64 and shows battery_50.png; 3 shows battery_0.png.
        Dim VGP1 As New HomeSeerAPI.VSVGPairs.VGPair
        VGP1.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range
        VGP1.RangeStart = 0
        VGP1.RangeEnd = 3
        VGP1.Graphic = "/images/HomeSeer/status/battery_0.png"
        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGP1)
        VGP1 = New HomeSeerAPI.VSVGPairs.VGPair
        VGP1.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range
        VGP1.RangeStart = 4
        VGP1.RangeEnd = 36
        VGP1.Graphic = "/images/HomeSeer/status/battery_25.png"
        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGP1)
        VGP1 = New HomeSeerAPI.VSVGPairs.VGPair
        VGP1.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range
        VGP1.RangeStart = 37
        VGP1.RangeEnd = 64
        VGP1.Graphic = "/images/HomeSeer/status/battery_50.png"
        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGP1)
        VGP1 = New HomeSeerAPI.VSVGPairs.VGPair
        VGP1.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range
        VGP1.RangeStart = 65
        VGP1.RangeEnd = 89
        VGP1.Graphic = "/images/HomeSeer/status/battery_75.png"
        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGP1)
        VGP1 = New HomeSeerAPI.VSVGPairs.VGPair
        VGP1.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range
        VGP1.RangeStart = 90
        VGP1.RangeEnd = 100
        VGP1.Graphic = "/images/HomeSeer/status/battery_100.png"
        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGP1)
        ' 101 to 255 reuse the empty-battery image, so both the invalid band and the 255 low
        ' warning show battery_0.png.
        VGP1 = New HomeSeerAPI.VSVGPairs.VGPair
        VGP1.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range
        VGP1.RangeStart = 101
        VGP1.RangeEnd = 255
        VGP1.Graphic = "/images/HomeSeer/status/battery_0.png"
        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGP1)
    End Sub
#End Region


End Class

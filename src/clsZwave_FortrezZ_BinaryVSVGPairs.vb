' Builds the value-to-status-text (VS) and value-to-graphic (VG) pairs that HomeSeer uses to label
' and draw a Z-Wave device, one method per command class: multilevel switch, binary switch and
' binary sensor. Each method takes a clsZWaveDevice and returns at once if it is Nothing or is
' neither a parent nor a child. Otherwise it picks one branch, from the FortrezZ and Leak Gopher
' product checks or from the root node's manufacturer, product type and product ID, and hands each
' pair to Default_VS_Pairs_AddUpdateUtil or Default_VG_Pairs_AddUpdateUtil keyed by zd.dvRef.
' Branches are tested in order and the first match wins, so the order of the tests decides which
' label set a device gets. The methods share no state beyond the device passed in and the two
' add/update helpers.
#Region "Imports"
Imports System.Web
Imports HomeSeerAPI
Imports Zensys.ZWave.CommandClasses

#End Region

Partial Friend Class clsZwave

#Region "Functions Devices VSVG Pairs"

    ''' <summary>
    ''' Multilevel-switch pairs apply only to FortrezZ valves and sirens. Any other device that
    ''' reaches this method gets no pairs from it.
    ''' </summary>
    Private Sub Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SWITCH_MULTILEVEL_FortrezZ(ByRef zd As clsZWaveDevice)
        If zd Is Nothing Then
            Exit Sub
        End If
        ' A device that is neither a parent nor a child gets no pairs. The same guard opens all
        ' three methods.
        If Not (zd.PARENT Or zd.CHILD) Then
            Exit Sub
        End If

        Dim vs As VSVGPairs.VSPair
        Dim vg As VSVGPairs.VGPair

        ' The valve test runs before the siren test. A device that passed both would get only
        ' valve pairs, because this branch ends with Exit Sub.
        If Me.IsFortrezZValve_Any(zd) Then


            ' In this valve mapping 0 means open and 255 means closed. The Leak Gopher mapping in
            ' the binary-switch method is the reverse, so the two cannot be merged without
            ' flipping values.
            vs = New VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status)
            With vs
                .PairType = VSVGPairs.VSVGPairType.SingleValue
                .Value = 0
                .Status = "Opened"
            End With
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vs)

            ' This is a control-only pair, so it adds a button and no status text. The On control
            ' sends value 0, which opens the valve. It sits at row 1, column 1, and Close sits
            ' beside it at column 2.
            vs = New VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Control)
            With vs
                .PairType = VSVGPairs.VSVGPairType.SingleValue
                .ControlUse = ePairControlUse._On
                .Render_Location.Row = 1
                .Render_Location.Column = 1
                .Value = 0
                .Status = "Open"
                .Render = Enums.CAPIControlType.Button
            End With
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vs)

            vs = New VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status)
            With vs
                .PairType = VSVGPairs.VSVGPairType.SingleValue
                .Value = 255
                .Status = "Closed"
            End With
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vs)

            ' The Off control sends 255, the same value the status pair above labels "Closed", so
            ' a confirmed close shows "Closed".
            vs = New VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Control)
            With vs
                .PairType = VSVGPairs.VSVGPairType.SingleValue
                .ControlUse = ePairControlUse._Off
                .Render_Location.Row = 1
                .Render_Location.Column = 2
                .Value = 255
                .Status = "Close"
                .Render = Enums.CAPIControlType.Button
            End With
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vs)

            ' The graphics are keyed on the same 0 and 255 values as the status pairs: 0 shows the
            ' open valve and 255 the closed valve.
            vg = New VSVGPairs.VGPair
            With vg
                .PairType = VSVGPairs.VSVGPairType.SingleValue
                .Set_Value = 0
                .Graphic = "/images/HomeSeer/status/valveopen.png"
            End With
            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, vg)

            vg = New VSVGPairs.VGPair
            With vg
                .PairType = VSVGPairs.VSVGPairType.SingleValue
                .Set_Value = 255
                .Graphic = "/images/HomeSeer/status/valveclosed.png"
            End With
            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, vg)
            Exit Sub
        ElseIf Me.IsFortrezZSiren(zd) Then

            ' These siren pairs are Both, serving as status and control. 0 ("Off") and 255 ("Siren
            ' and Strobe") each take a full four-column row, and row 3 is split between the two
            ' alternate buttons below.
            vs = New VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both)
            With vs
                .PairType = VSVGPairs.VSVGPairType.SingleValue
                .ControlUse = ePairControlUse._Off
                .Value = 0
                .Render_Location.Row = 1
                .Render_Location.Column = 1
                .Render_Location.ColumnSpan = 4
                .Status = "Off"
                .Render = Enums.CAPIControlType.Button
            End With
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vs)

            vs = New VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both)
            With vs
                .PairType = VSVGPairs.VSVGPairType.SingleValue
                .ControlUse = ePairControlUse._On
                .Value = 255
                .Render_Location.Row = 2
                .Render_Location.Column = 1
                .Render_Location.ColumnSpan = 4
                .Status = "Siren and Strobe"
                .Render = Enums.CAPIControlType.Button
            End With
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vs)

            ' The Strobe button sends 1 and the Siren button sends 34. These are control-only
            ' pairs, so the text shown after they are sent comes from the range pairs below. For
            ' example, a report of 1 falls in 1–33 and shows "Strobe", and 34 falls in 34–66 and
            ' shows "Siren".
            vs = New VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Control)
            With vs
                .PairType = VSVGPairs.VSVGPairType.SingleValue
                .ControlUse = ePairControlUse._On_Alternate
                .Value = 1
                .Render_Location.Row = 3
                .Render_Location.Column = 1
                .Render_Location.ColumnSpan = 2
                .Status = "Strobe"
                .Render = Enums.CAPIControlType.Button
            End With
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vs)

            vs = New VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Control)
            With vs
                .PairType = VSVGPairs.VSVGPairType.SingleValue
                .ControlUse = ePairControlUse._On_Alternate
                .Value = 34
                .Render_Location.Row = 3
                .Render_Location.Column = 3
                .Render_Location.ColumnSpan = 2
                .Status = "Siren"
                .Render = Enums.CAPIControlType.Button
            End With
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vs)
            ' The ranges 1–33, 34–66, 67–99 and 100–254 are contiguous. Together with the single
            ' values 0 and 255 above, every byte value from 0 to 255 gets a status label. With
            ' IncludeValues False, any value inside a range shows only the prefix, so 20 and 33
            ' both read "Strobe".
            vs = New VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status)
            With vs
                .PairType = VSVGPairs.VSVGPairType.Range
                .RangeStart = 1
                .RangeEnd = 33  'See Pages 7 & 8 of Fortrezz FTZ-LST4 Strobe Speed = 1 for low
                .RangeStatusPrefix = "Strobe"
                .RangeStatusSuffix = ""
                .IncludeValues = False
                .ValueOffset = 0
            End With
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vs)

            vs = New VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status)
            With vs
                .PairType = VSVGPairs.VSVGPairType.Range
                .RangeStart = 34
                .RangeEnd = 66  'See Pages 7 & 8 of Fortrezz FTZ-LST4 Siren Speed = 34 for low to 66 for Hi
                .RangeStatusPrefix = "Siren"
                .RangeStatusSuffix = ""
                .IncludeValues = False
                .ValueOffset = 0
            End With
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vs)

            ' Values 67–99 read "Siren and Strobe", the same text as the single value 255.
            vs = New VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status)
            With vs
                .PairType = VSVGPairs.VSVGPairType.Range
                .RangeStart = 67
                .RangeEnd = 99
                .RangeStatusPrefix = "Siren and Strobe"
                .RangeStatusSuffix = ""
                .IncludeValues = False
                .ValueOffset = 0
            End With
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vs)

            ' Values 100–254 are labelled as invalid. Because IncludeValues is True here, the
            ' reported number is shown with the prefix, so a report of 120 can be told apart from
            ' a report of 200.
            vs = New VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status)
            With vs
                .PairType = VSVGPairs.VSVGPairType.Range
                .RangeStart = 100
                .RangeEnd = 254
                .RangeStatusPrefix = "INVALID STATE="
                .RangeStatusSuffix = ""
                .IncludeValues = True
                .ValueOffset = 0
            End With
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vs)

        End If

    End Sub

    ''' <summary>
    ''' Binary-switch pairs are tested in a fixed order: Leak Gopher first, then any FortrezZ valve,
    ''' then the FortrezZ siren. Every other device gets the standard pairs, plus one extra graphic
    ''' for some devices.
    ''' </summary>
    Private Sub Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SWITCH_BINARY(ByRef zd As clsZWaveDevice)
        If zd Is Nothing Then
            Exit Sub
        End If
        If Not (zd.PARENT Or zd.CHILD) Then
            Exit Sub
        End If

        Dim vs As VSVGPairs.VSPair
        Dim vg As VSVGPairs.VGPair

        ' The Leak Gopher mapping is the opposite of the FortrezZ valve: 0 is "Closed" and 255 is
        ' "Opened". Its On control sends 0 ("Close") and its Off control sends 255 ("Open").
        If Me.IsLeakGopher(zd) Then

            vs = New VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status)
            With vs
                .PairType = VSVGPairs.VSVGPairType.SingleValue
                .Value = 0
                .Status = "Closed"
            End With
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vs)

            vs = New VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status)
            With vs
                .PairType = VSVGPairs.VSVGPairType.SingleValue
                .Value = 255
                .Status = "Opened"
            End With
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vs)

            ' Unlike the valve buttons in the multilevel method, these control pairs set no
            ' Render_Location.
            vs = New VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Control)
            With vs
                .PairType = VSVGPairs.VSVGPairType.SingleValue
                .ControlUse = ePairControlUse._On
                .Value = 0
                .Status = "Close"
                .Render = Enums.CAPIControlType.Button
            End With
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vs)

            vs = New VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Control)
            With vs
                .PairType = VSVGPairs.VSVGPairType.SingleValue
                .ControlUse = ePairControlUse._Off
                .Value = 255
                .Status = "Open"
                .Render = Enums.CAPIControlType.Button
            End With
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vs)

            ' The graphics follow the Leak Gopher's reversed sense: 255 shows the open valve and 0
            ' the closed valve.
            vg = New VSVGPairs.VGPair
            With vg
                .PairType = VSVGPairs.VSVGPairType.SingleValue
                .Set_Value = 255
                .Graphic = "/images/HomeSeer/status/valveopen.png"
            End With
            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, vg)

            vg = New VSVGPairs.VGPair
            With vg
                .PairType = VSVGPairs.VSVGPairType.SingleValue
                .Set_Value = 0
                .Graphic = "/images/HomeSeer/status/valveclosed.png"
            End With
            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, vg)
            ' Exit Sub here and at the end of the valve branch stops the method, so no later
            ' branch or standard pairs run for these devices.
            Exit Sub

        ElseIf Me.IsFortrezZValve_Any(zd) Then


            ' This branch gives the same values, labels and graphics as the valve branch of the
            ' multilevel method, with 0 open and 255 closed. Only the missing Render_Location on
            ' the two buttons differs.
            vs = New VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status)
            With vs
                .PairType = VSVGPairs.VSVGPairType.SingleValue
                .Value = 0
                .Status = "Opened"
            End With
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vs)

            vs = New VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status)
            With vs
                .PairType = VSVGPairs.VSVGPairType.SingleValue
                .Value = 255
                .Status = "Closed"
            End With
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vs)

            vs = New VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Control)
            With vs
                .PairType = VSVGPairs.VSVGPairType.SingleValue
                .ControlUse = ePairControlUse._On
                .Value = 0
                .Status = "Open"
                .Render = Enums.CAPIControlType.Button
            End With
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vs)

            vs = New VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Control)
            With vs
                .PairType = VSVGPairs.VSVGPairType.SingleValue
                .ControlUse = ePairControlUse._Off
                .Value = 255
                .Status = "Close"
                .Render = Enums.CAPIControlType.Button
            End With
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vs)

            vg = New VSVGPairs.VGPair
            With vg
                .PairType = VSVGPairs.VSVGPairType.SingleValue
                .Set_Value = 0
                .Graphic = "/images/HomeSeer/status/valveopen.png"
            End With
            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, vg)

            vg = New VSVGPairs.VGPair
            With vg
                .PairType = VSVGPairs.VSVGPairType.SingleValue
                .Set_Value = 255
                .Graphic = "/images/HomeSeer/status/valveclosed.png"
            End With
            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, vg)
            Exit Sub
        ElseIf Me.IsFortrezZSiren(zd) Then

            ' The siren pairs here match the multilevel method exactly. If either copy of the
            ' layout or ranges is changed, the other must be changed too, or the same siren will
            ' show differently depending on the command class that set it up.
            vs = New VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both)
            With vs
                .PairType = VSVGPairs.VSVGPairType.SingleValue
                .ControlUse = ePairControlUse._Off
                .Value = 0
                .Render_Location.Row = 1
                .Render_Location.Column = 1
                .Render_Location.ColumnSpan = 4
                .Status = "Off"
                .Render = Enums.CAPIControlType.Button
            End With
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vs)

            vs = New VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both)
            With vs
                .PairType = VSVGPairs.VSVGPairType.SingleValue
                .ControlUse = ePairControlUse._On
                .Value = 255
                .Render_Location.Row = 2
                .Render_Location.Column = 1
                .Render_Location.ColumnSpan = 4
                .Status = "Siren and Strobe"
                .Render = Enums.CAPIControlType.Button
            End With
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vs)

            vs = New VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Control)
            With vs
                .PairType = VSVGPairs.VSVGPairType.SingleValue
                .ControlUse = ePairControlUse._On_Alternate
                .Value = 1
                .Render_Location.Row = 3
                .Render_Location.Column = 1
                .Render_Location.ColumnSpan = 2
                .Status = "Strobe"
                .Render = Enums.CAPIControlType.Button
            End With
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vs)

            vs = New VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Control)
            With vs
                .PairType = VSVGPairs.VSVGPairType.SingleValue
                .ControlUse = ePairControlUse._On_Alternate
                .Value = 34
                .Render_Location.Row = 3
                .Render_Location.Column = 3
                .Render_Location.ColumnSpan = 2
                .Status = "Siren"
                .Render = Enums.CAPIControlType.Button
            End With
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vs)
            vs = New VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status)
            With vs
                .PairType = VSVGPairs.VSVGPairType.Range
                .RangeStart = 1
                .RangeEnd = 33  'See Pages 7 & 8 of Fortrezz FTZ-LST4 Strobe Speed = 1 for low
                .RangeStatusPrefix = "Strobe"
                .RangeStatusSuffix = ""
                .IncludeValues = False
                .ValueOffset = 0
            End With
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vs)

            vs = New VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status)
            With vs
                .PairType = VSVGPairs.VSVGPairType.Range
                .RangeStart = 34
                .RangeEnd = 66  'See Pages 7 & 8 of Fortrezz FTZ-LST4 Siren Speed = 34 for low to 66 for Hi
                .RangeStatusPrefix = "Siren"
                .RangeStatusSuffix = ""
                .IncludeValues = False
                .ValueOffset = 0
            End With
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vs)

            vs = New VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status)
            With vs
                .PairType = VSVGPairs.VSVGPairType.Range
                .RangeStart = 67
                .RangeEnd = 99
                .RangeStatusPrefix = "Siren and Strobe"
                .RangeStatusSuffix = ""
                .IncludeValues = False
                .ValueOffset = 0
            End With
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vs)

            vs = New VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status)
            With vs
                .PairType = VSVGPairs.VSVGPairType.Range
                .RangeStart = 100
                .RangeEnd = 254
                .RangeStatusPrefix = "INVALID STATE="
                .RangeStatusSuffix = ""
                .IncludeValues = True
                .ValueOffset = 0
            End With
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vs)

        Else

            'Call default behavior
            Me.Devices_92_VSVG_Pairs_STANDARD(zd, False)
            ' This check runs after the standard pairs are registered. A device with manufacturer
            ' ID 266 that also reports the MultiChannelAssociation class gets one more graphic,
            ' on.gif, for value 99. Devices with other manufacturer IDs keep only the standard
            ' pairs.
            If zd.ZWRoot.Manufacturer_ID = 266 AndAlso zd.ZWRoot.CheckClass(Types.MultiChannelAssociation) Then

                vg = New VSVGPairs.VGPair
                With vg
                    .PairType = VSVGPairs.VSVGPairType.SingleValue
                    .Set_Value = 99
                    .Graphic = "/images/HomeSeer/status/on.gif"
                End With
                Default_VG_Pairs_AddUpdateUtil(zd.dvRef, vg)
            End If


        End If

    End Sub

    ''' <summary>
    ''' Binary-sensor pairs map only the values 0 and 255. The branch chosen decides the wording,
    ''' and some branches also add graphics. The parameter is named dv but holds the same
    ''' clsZWaveDevice as zd in the other two methods.
    ''' </summary>
    Private Sub Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_BINARY(ByRef dv As clsZWaveDevice)
        Dim vs As VSVGPairs.VSPair
        Dim vg As VSVGPairs.VGPair
        If dv Is Nothing Then
            Exit Sub
        End If
        If Not (dv.PARENT Or dv.CHILD) Then
            Exit Sub
        End If


        ' Each group of this condition matches one manufacturer, product type and product ID.
        ' Matching devices get Closed (0) and Opened (255) text with no graphics. In Visual Basic,
        ' And binds tighter than Or, so the last group (278, 1, 1) still forms one conjunction
        ' even without its own outer parentheses. Manufacturer 271 matches product types 1792 or
        ' 1793 with product IDs 8192 or 8193, which gives four combinations.
        If ((dv.ZWRoot.Manufacturer_ID = 96) And (dv.ZWRoot.Manufacturer_Prod_Type = 514) And (dv.ZWRoot.Manufacturer_Prod_ID = 1)) Or ((dv.ZWRoot.Manufacturer_ID = 134) And (dv.ZWRoot.Manufacturer_Prod_Type = 2) And (dv.ZWRoot.Manufacturer_Prod_ID = 3)) Or ((dv.ZWRoot.Manufacturer_ID = 112) And (dv.ZWRoot.Manufacturer_Prod_Type = 258) And (dv.ZWRoot.Manufacturer_Prod_ID = 1)) Or ((dv.ZWRoot.Manufacturer_ID = 134) And (dv.ZWRoot.Manufacturer_Prod_Type = 2) And (dv.ZWRoot.Manufacturer_Prod_ID = 4)) Or ((dv.ZWRoot.Manufacturer_ID = 271) And (dv.ZWRoot.Manufacturer_Prod_Type = 1792 Or dv.ZWRoot.Manufacturer_Prod_Type = 1793) And (dv.ZWRoot.Manufacturer_Prod_ID = 8192 Or dv.ZWRoot.Manufacturer_Prod_ID = 8193)) Or ((dv.ZWRoot.Manufacturer_ID = 330) And (dv.ZWRoot.Manufacturer_Prod_Type = 1) And (dv.ZWRoot.Manufacturer_Prod_ID = 3)) Or ((dv.ZWRoot.Manufacturer_ID = 335) And (dv.ZWRoot.Manufacturer_Prod_Type = 8193) And (dv.ZWRoot.Manufacturer_Prod_ID = 258)) Or ((dv.ZWRoot.Manufacturer_ID = 362) And (dv.ZWRoot.Manufacturer_Prod_Type = 258) And (dv.ZWRoot.Manufacturer_Prod_ID = 112)) Or ((dv.ZWRoot.Manufacturer_ID = 600) And (dv.ZWRoot.Manufacturer_Prod_Type = 3) And (dv.ZWRoot.Manufacturer_Prod_ID = 130)) Or ((dv.ZWRoot.Manufacturer_ID = 543) And (dv.ZWRoot.Manufacturer_Prod_Type = 3) And (dv.ZWRoot.Manufacturer_Prod_ID = 2)) Or (dv.ZWRoot.Manufacturer_ID = 278) And (dv.ZWRoot.Manufacturer_Prod_Type = 1) And (dv.ZWRoot.Manufacturer_Prod_ID = 1) Then


            vs = New VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status)
            With vs
                .PairType = VSVGPairs.VSVGPairType.SingleValue
                .Value = 0
                .Status = "Closed"
            End With
            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vs)

            vs = New VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status)
            With vs
                .PairType = VSVGPairs.VSVGPairType.SingleValue
                .Value = 255
                .Status = "Opened"
            End With
            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vs)
        ElseIf ((dv.ZWRoot.Manufacturer_ID = 265) And (dv.ZWRoot.Manufacturer_Prod_Type = 8220)) Or ((dv.ZWRoot.Manufacturer_ID = 543) And (dv.ZWRoot.Manufacturer_Prod_Type = 3) And (dv.ZWRoot.Manufacturer_Prod_ID = 133)) Then

            ' Manufacturer 265 matches here on product type 8220 with any product ID. Manufacturer
            ' 543 needs product ID 133, while 543 with product ID 2 was taken by the open/closed
            ' branch above, so one manufacturer can land in different branches by product ID.
            vs = New VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status)
            With vs
                .PairType = VSVGPairs.VSVGPairType.SingleValue
                .Value = 0
                .Status = "OK"
            End With
            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vs)

            vs = New VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status)
            With vs
                .PairType = VSVGPairs.VSVGPairType.SingleValue
                .Value = 255
                .Status = "Water Detected"
            End With
            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vs)
        ElseIf (dv.ZWRoot.Manufacturer_ID = 132) And (dv.ZWRoot.Manufacturer_Prod_Type = 19 Or dv.ZWRoot.Manufacturer_Prod_Type = 99 Or dv.ZWRoot.Manufacturer_Prod_Type = 97) Then


            ' Manufacturer 132 matches on product types 19, 99 or 97 with any product ID. Such a
            ' device reads "OK" at 0 and "In Alarm" at 255.
            vs = New VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status)
            With vs
                .PairType = VSVGPairs.VSVGPairType.SingleValue
                .Value = 0
                .Status = "OK"
            End With
            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vs)

            vs = New VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status)
            With vs
                .PairType = VSVGPairs.VSVGPairType.SingleValue
                .Value = 255
                .Status = "In Alarm"
            End With
            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vs)
        ElseIf ((dv.ZWRoot.Manufacturer_ID = 1) And (dv.ZWRoot.Manufacturer_Prod_Type = 18770) And (dv.ZWRoot.Manufacturer_Prod_ID = 12336)) Or ((dv.ZWRoot.Manufacturer_ID = 134) And (dv.ZWRoot.Manufacturer_Prod_Type = 2) And (dv.ZWRoot.Manufacturer_Prod_ID = 5)) Or ((dv.ZWRoot.Manufacturer_ID = 134) And (dv.ZWRoot.Manufacturer_Prod_Type = 258) And (dv.ZWRoot.Manufacturer_Prod_ID = 74)) Or ((dv.ZWRoot.Manufacturer_ID = 96) And (dv.ZWRoot.Manufacturer_Prod_Type = 257) And (dv.ZWRoot.Manufacturer_Prod_ID = 1)) Or ((dv.ZWRoot.Manufacturer_ID = 96) And (dv.ZWRoot.Manufacturer_Prod_Type = 1) And (dv.ZWRoot.Manufacturer_Prod_ID = 3)) Or ((dv.ZWRoot.Manufacturer_ID = 330) And (dv.ZWRoot.Manufacturer_Prod_Type = 1) And (dv.ZWRoot.Manufacturer_Prod_ID = 1)) Or ((dv.ZWRoot.Manufacturer_ID = 108) And (dv.ZWRoot.Manufacturer_Prod_Type = 1) And (dv.ZWRoot.Manufacturer_Prod_ID = 1)) Or ((dv.ZWRoot.Manufacturer_ID = 271) And (dv.ZWRoot.Manufacturer_Prod_Type = 2048) And (dv.ZWRoot.Manufacturer_Prod_ID = 8193 Or dv.ZWRoot.Manufacturer_Prod_ID = 4097)) Or ((dv.ZWRoot.Manufacturer_ID = 265) And (dv.ZWRoot.Manufacturer_Prod_Type = 8194)) Or ((dv.ZWRoot.Manufacturer_ID = 335) And (dv.ZWRoot.Manufacturer_Prod_Type = 8194) And (dv.ZWRoot.Manufacturer_Prod_ID = 515)) Or ((dv.ZWRoot.Manufacturer_ID = 543) And (dv.ZWRoot.Manufacturer_Prod_Type = 3) And (dv.ZWRoot.Manufacturer_Prod_ID = 131)) Or Me.IsHSM100(dv) Or Me.IsHSM101(dv) Then

            ' Devices in the motion list, and anything passing the IsHSM100 or IsHSM101 checks,
            ' read "No Motion" at 0 and "Motion" at 255. For example, 134/2/5 lands here while
            ' 134/2/3 and 134/2/4 matched the open/closed branch, and 543/3/131 lands here while
            ' 543/3/133 was taken as a water sensor.
            vs = New VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status)
            With vs
                .PairType = VSVGPairs.VSVGPairType.SingleValue
                .Value = 0
                .Status = "No Motion"
            End With
            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vs)

            vs = New VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status)
            With vs
                .PairType = VSVGPairs.VSVGPairType.SingleValue
                .Value = 255
                .Status = "Motion"
            End With
            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vs)

        ElseIf ((dv.ZWRoot.Manufacturer_ID = 134) And (dv.ZWRoot.Manufacturer_Prod_Type = 258) And (dv.ZWRoot.Manufacturer_Prod_ID = 97)) Then
            ' For 134/258/97 the sense runs opposite to the open/closed branch above: 0 is
            ' "Contact Open" and 255 is "Contact Closed". The graphics follow the same values,
            ' with zoneopened for 0 and zonerestored for 255.
            vs = New VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status)
            With vs
                .PairType = VSVGPairs.VSVGPairType.SingleValue
                .Value = 0
                .Status = "Contact Open"
            End With
            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vs)

            vs = New VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status)
            With vs
                .PairType = VSVGPairs.VSVGPairType.SingleValue
                .Value = 255
                .Status = "Contact Closed"
            End With
            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vs)

            vg = New VSVGPairs.VGPair
            With vg
                .PairType = VSVGPairs.VSVGPairType.SingleValue
                .Set_Value = 0
                .Graphic = "/images/HomeSeer/status/zoneopened.png"
            End With
            Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vg)

            vg = New VSVGPairs.VGPair
            With vg
                .PairType = VSVGPairs.VSVGPairType.SingleValue
                .Set_Value = 255
                .Graphic = "/images/HomeSeer/status/zonerestored.png"
            End With
            Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vg)
        ElseIf ((dv.ZWRoot.Manufacturer_ID = 543) And (dv.ZWRoot.Manufacturer_Prod_Type = 3) And (dv.ZWRoot.Manufacturer_Prod_ID = 260)) Then
            ' For 543/3/260, 0 reads "Not Tripped" and 255 reads "Tripped", each with a matching
            ' trap graphic.
            vs = New VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status)
            With vs
                .PairType = VSVGPairs.VSVGPairType.SingleValue
                .Value = 0
                .Status = "Not Tripped"
            End With
            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vs)

            vs = New VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status)
            With vs
                .PairType = VSVGPairs.VSVGPairType.SingleValue
                .Value = 255
                .Status = "Tripped"
            End With
            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vs)

            vg = New VSVGPairs.VGPair
            With vg
                .PairType = VSVGPairs.VSVGPairType.SingleValue
                .Set_Value = 0
                .Graphic = "/images/HomeSeer/status/mousetrap-untripped.png"
            End With
            Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vg)

            vg = New VSVGPairs.VGPair
            With vg
                .PairType = VSVGPairs.VSVGPairType.SingleValue
                .Set_Value = 255
                .Graphic = "/images/HomeSeer/status/mousetrap-tripped.png"
            End With
            Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vg)
        Else
            ' Any device not matched above gets combined labels for 0 and 255 that cover the
            ' closed, off and no-motion readings together. No graphics are added for it.
            vs = New VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status)
            With vs
                .PairType = VSVGPairs.VSVGPairType.SingleValue
                .Value = 0
                .Status = "Off-Closed-No Motion"
            End With
            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vs)

            vs = New VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status)
            With vs
                .PairType = VSVGPairs.VSVGPairType.SingleValue
                .Value = 255
                .Status = "On-Open-Motion"
            End With
            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vs)
        End If

    End Sub

#End Region

End Class

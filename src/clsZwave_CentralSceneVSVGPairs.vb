' Sets up HomeSeer status pairs for two Z-Wave command classes on the partial clsZwave class,
' working on one clsZWaveDevice at a time. Each routine first returns early unless the device is a
' parent or child with the data it needs. It then adjusts the linked HomeSeer device's MISC flags
' and registers value/status pairs, plus value/graphic pairs for central scenes, through
' Default_VS_Pairs_AddUpdateUtil and Default_VG_Pairs_AddUpdateUtil, keyed by dvRef. Central-scene
' values pack a scene or gesture group times 1000 plus a per-event offset. Climate-schedule values
' pack setback degrees behind fixed offsets of 100 and 200.
Option Strict Off
Option Explicit On

Imports System.IO.Ports
Imports HomeSeerAPI
Imports ZW_ConstantsEnums

Partial Friend Class clsZwave
    ''' <summary>
    ''' Registers one status pair and one matching graphic pair for each central-scene event the
    ''' device can report. The guard checks are ordered so each member is tested for Nothing before
    ''' it is dereferenced. Devices that fail any check get no pairs and no flag changes. zd is
    ''' passed ByRef but is never reassigned here.
    ''' </summary>
    Private Sub Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_CENTRAL_SCENE(ByRef zd As clsZWaveDevice)
        If zd Is Nothing Then Exit Sub
        ' Only devices flagged as a parent or a child get pairs. A device with neither flag set is
        ' left untouched.
        If Not (((zd.PARENT) Or (zd.CHILD))) Then Exit Sub
        If zd.ZWData Is Nothing Then Exit Sub
        If zd.ZWData.CentralScene Is Nothing Then Exit Sub
        ' The swipe branch below also sits after this check, so even a swipe device needs at least
        ' one CentralScene record before its fixed gesture table is added.
        If zd.ZWData.CentralScene.Length < 1 Then Exit Sub
        ' Makes the device status-only with values shown, and clears NO_STATUS_TRIGGER. The flags
        ' change only when HSDV exists, but the pairs below are still added through dvRef either
        ' way.
        If Not (zd.HSDV Is Nothing) Then
            zd.HSDV.MISC_Set(hs, Enums.dvMISC.STATUS_ONLY)
            zd.HSDV.MISC_Set(hs, Enums.dvMISC.SHOW_VALUES)
            zd.HSDV.MISC_Clear(hs, Enums.dvMISC.NO_STATUS_TRIGGER)
        End If

        ' Both variables get fresh instances before every add, so no value, status or graphic
        ' carries over from the previous pair.
        Dim newVSPair As VSVGPairs.VSPair
        Dim newVGPair As VSVGPairs.VGPair

        ' Swipe devices get a fixed gesture table instead of pairs built from their key bits.
        ' Values use the same offsets as the scene loop below: group times 1000, plus 0 for a
        ' single gesture, 3 for a double, 2 for a rotation start and 1 for a rotation stop. That
        ' mirrors pressed once, pressed twice, held and released.
        If IsFibaroSwipe(zd) Then
            newVSPair = New VSVGPairs.VSPair(ePairStatusControl.Status) With {.PairType = VSVGPairs.VSVGPairType.SingleValue}

            newVGPair = New VSVGPairs.VGPair With {.PairType = VSVGPairs.VSVGPairType.SingleValue}

            ' Group 1 with offset 0: a single upward swipe. Each VG pair copies Set_Value from its
            ' VS pair so the graphic lines up with the same value.
            newVSPair.Value = 1000
            newVSPair.Status = "Swipe Up"

            newVGPair.Set_Value = newVSPair.Value
            newVGPair.Graphic = "/images/HomeSeer/status/swipe-up.png"
            Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, newVSPair)
            Me.Default_VG_Pairs_AddUpdateUtil(zd.dvRef, newVGPair)

            newVSPair = New VSVGPairs.VSPair(ePairStatusControl.Status) With {.PairType = VSVGPairs.VSVGPairType.SingleValue}

            newVGPair = New VSVGPairs.VGPair With {.PairType = VSVGPairs.VSVGPairType.SingleValue}

            ' Offset 3 marks the doubled gesture, 1000 + 3. It reuses the single-swipe image, so
            ' only the status text tells the two apart.
            newVSPair.Value = 1003
            newVSPair.Status = "Swipe Up Twice"

            newVGPair.Set_Value = newVSPair.Value
            newVGPair.Graphic = "/images/HomeSeer/status/swipe-up.png"
            Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, newVSPair)
            Me.Default_VG_Pairs_AddUpdateUtil(zd.dvRef, newVGPair)

            newVSPair = New VSVGPairs.VSPair(ePairStatusControl.Status) With {.PairType = VSVGPairs.VSVGPairType.SingleValue}

            newVGPair = New VSVGPairs.VGPair With {.PairType = VSVGPairs.VSVGPairType.SingleValue}

            ' The downward, left and right swipes follow the same pattern with groups 2, 3 and 4:
            ' 2000/2003, 3000/3003 and 4000/4003.
            newVSPair.Value = 2000
            newVSPair.Status = "Swipe Down"

            newVGPair.Set_Value = newVSPair.Value
            newVGPair.Graphic = "/images/HomeSeer/status/swipe-down.png"
            Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, newVSPair)
            Me.Default_VG_Pairs_AddUpdateUtil(zd.dvRef, newVGPair)

            newVSPair = New VSVGPairs.VSPair(ePairStatusControl.Status) With {.PairType = VSVGPairs.VSVGPairType.SingleValue}

            newVGPair = New VSVGPairs.VGPair With {.PairType = VSVGPairs.VSVGPairType.SingleValue}

            newVSPair.Value = 2003
            newVSPair.Status = "Swipe Down Twice"

            newVGPair.Set_Value = newVSPair.Value
            newVGPair.Graphic = "/images/HomeSeer/status/swipe-down.png"
            Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, newVSPair)
            Me.Default_VG_Pairs_AddUpdateUtil(zd.dvRef, newVGPair)

            newVSPair = New VSVGPairs.VSPair(ePairStatusControl.Status) With {.PairType = VSVGPairs.VSVGPairType.SingleValue}

            newVGPair = New VSVGPairs.VGPair With {.PairType = VSVGPairs.VSVGPairType.SingleValue}

            newVSPair.Value = 3000
            newVSPair.Status = "Swipe Left"

            newVGPair.Set_Value = newVSPair.Value
            newVGPair.Graphic = "/images/HomeSeer/status/swipe-left.png"
            Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, newVSPair)
            Me.Default_VG_Pairs_AddUpdateUtil(zd.dvRef, newVGPair)

            newVSPair = New VSVGPairs.VSPair(ePairStatusControl.Status) With {.PairType = VSVGPairs.VSVGPairType.SingleValue}

            newVGPair = New VSVGPairs.VGPair With {.PairType = VSVGPairs.VSVGPairType.SingleValue}

            newVSPair.Value = 3003
            newVSPair.Status = "Swipe Left Twice"

            newVGPair.Set_Value = newVSPair.Value
            newVGPair.Graphic = "/images/HomeSeer/status/swipe-left.png"
            Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, newVSPair)
            Me.Default_VG_Pairs_AddUpdateUtil(zd.dvRef, newVGPair)

            newVSPair = New VSVGPairs.VSPair(ePairStatusControl.Status) With {.PairType = VSVGPairs.VSVGPairType.SingleValue}

            newVGPair = New VSVGPairs.VGPair With {.PairType = VSVGPairs.VSVGPairType.SingleValue}

            newVSPair.Value = 4000
            newVSPair.Status = "Swipe Right"

            newVGPair.Set_Value = newVSPair.Value
            newVGPair.Graphic = "/images/HomeSeer/status/swipe-right.png"
            Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, newVSPair)
            Me.Default_VG_Pairs_AddUpdateUtil(zd.dvRef, newVGPair)

            newVSPair = New VSVGPairs.VSPair(ePairStatusControl.Status) With {.PairType = VSVGPairs.VSVGPairType.SingleValue}

            newVGPair = New VSVGPairs.VGPair With {.PairType = VSVGPairs.VSVGPairType.SingleValue}

            newVSPair.Value = 4003
            newVSPair.Status = "Swipe Right Twice"

            newVGPair.Set_Value = newVSPair.Value
            newVGPair.Graphic = "/images/HomeSeer/status/swipe-right.png"
            Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, newVSPair)
            Me.Default_VG_Pairs_AddUpdateUtil(zd.dvRef, newVGPair)

            newVSPair = New VSVGPairs.VSPair(ePairStatusControl.Status) With {.PairType = VSVGPairs.VSVGPairType.SingleValue}

            newVGPair = New VSVGPairs.VGPair With {.PairType = VSVGPairs.VSVGPairType.SingleValue}

            ' Rotation start uses offset 2 (5002) and stop uses offset 1 (5001). Start is
            ' registered before stop even though its value is higher.
            newVSPair.Value = 5002
            newVSPair.Status = "Swipe Clockwise Start"

            newVGPair.Set_Value = newVSPair.Value
            newVGPair.Graphic = "/images/HomeSeer/status/clockwise-start.png"
            Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, newVSPair)
            Me.Default_VG_Pairs_AddUpdateUtil(zd.dvRef, newVGPair)

            newVSPair = New VSVGPairs.VSPair(ePairStatusControl.Status) With {.PairType = VSVGPairs.VSVGPairType.SingleValue}

            newVGPair = New VSVGPairs.VGPair With {.PairType = VSVGPairs.VSVGPairType.SingleValue}

            newVSPair.Value = 5001
            newVSPair.Status = "Swipe Clockwise Stop"

            newVGPair.Set_Value = newVSPair.Value
            newVGPair.Graphic = "/images/HomeSeer/status/clockwise-stop.png"
            Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, newVSPair)
            Me.Default_VG_Pairs_AddUpdateUtil(zd.dvRef, newVGPair)

            newVSPair = New VSVGPairs.VSPair(ePairStatusControl.Status) With {.PairType = VSVGPairs.VSVGPairType.SingleValue}

            newVGPair = New VSVGPairs.VGPair With {.PairType = VSVGPairs.VSVGPairType.SingleValue}

            ' Counter-clockwise rotation follows the clockwise layout in group 6: 6002 for start
            ' and 6001 for stop.
            newVSPair.Value = 6002
            newVSPair.Status = "Swipe Counter Clockwise Start"

            newVGPair.Set_Value = newVSPair.Value
            newVGPair.Graphic = "/images/HomeSeer/status/counter-clockwise-start.png"
            Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, newVSPair)
            Me.Default_VG_Pairs_AddUpdateUtil(zd.dvRef, newVGPair)

            newVSPair = New VSVGPairs.VSPair(ePairStatusControl.Status) With {.PairType = VSVGPairs.VSVGPairType.SingleValue}

            newVGPair = New VSVGPairs.VGPair With {.PairType = VSVGPairs.VSVGPairType.SingleValue}

            newVSPair.Value = 6001
            newVSPair.Status = "Swipe Counter Clockwise Stop"

            newVGPair.Set_Value = newVSPair.Value
            newVGPair.Graphic = "/images/HomeSeer/status/counter-clockwise-stop.png"
            Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, newVSPair)
            Me.Default_VG_Pairs_AddUpdateUtil(zd.dvRef, newVGPair)

            newVSPair = New VSVGPairs.VSPair(ePairStatusControl.Status) With {.PairType = VSVGPairs.VSVGPairType.SingleValue}

            newVGPair = New VSVGPairs.VGPair With {.PairType = VSVGPairs.VSVGPairType.SingleValue}

            ' The six custom gestures take whole groups 7 through 12 (7000 to 12000) with offset
            ' 0, each with its own image.
            newVSPair.Value = 7000
            newVSPair.Status = "Custom 1"

            newVGPair.Set_Value = newVSPair.Value
            newVGPair.Graphic = "/images/HomeSeer/status/swipe-cus-1.png"
            Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, newVSPair)
            Me.Default_VG_Pairs_AddUpdateUtil(zd.dvRef, newVGPair)

            newVSPair = New VSVGPairs.VSPair(ePairStatusControl.Status) With {.PairType = VSVGPairs.VSVGPairType.SingleValue}

            newVGPair = New VSVGPairs.VGPair With {.PairType = VSVGPairs.VSVGPairType.SingleValue}

            newVSPair.Value = 8000
            newVSPair.Status = "Custom 2"

            newVGPair.Set_Value = newVSPair.Value
            newVGPair.Graphic = "/images/HomeSeer/status/swipe-cus-2.png"
            Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, newVSPair)
            Me.Default_VG_Pairs_AddUpdateUtil(zd.dvRef, newVGPair)

            newVSPair = New VSVGPairs.VSPair(ePairStatusControl.Status) With {.PairType = VSVGPairs.VSVGPairType.SingleValue}

            newVGPair = New VSVGPairs.VGPair With {.PairType = VSVGPairs.VSVGPairType.SingleValue}

            newVSPair.Value = 9000
            newVSPair.Status = "Custom 3"

            newVGPair.Set_Value = newVSPair.Value
            newVGPair.Graphic = "/images/HomeSeer/status/swipe-cus-3.png"
            Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, newVSPair)
            Me.Default_VG_Pairs_AddUpdateUtil(zd.dvRef, newVGPair)

            newVSPair = New VSVGPairs.VSPair(ePairStatusControl.Status) With {.PairType = VSVGPairs.VSVGPairType.SingleValue}

            newVGPair = New VSVGPairs.VGPair With {.PairType = VSVGPairs.VSVGPairType.SingleValue}

            newVSPair.Value = 10000
            newVSPair.Status = "Custom 4"

            newVGPair.Set_Value = newVSPair.Value
            newVGPair.Graphic = "/images/HomeSeer/status/swipe-cus-4.png"
            Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, newVSPair)
            Me.Default_VG_Pairs_AddUpdateUtil(zd.dvRef, newVGPair)

            newVSPair = New VSVGPairs.VSPair(ePairStatusControl.Status) With {.PairType = VSVGPairs.VSVGPairType.SingleValue}

            newVGPair = New VSVGPairs.VGPair With {.PairType = VSVGPairs.VSVGPairType.SingleValue}

            newVSPair.Value = 11000
            newVSPair.Status = "Custom 5"

            newVGPair.Set_Value = newVSPair.Value
            newVGPair.Graphic = "/images/HomeSeer/status/swipe-cus-5.png"
            Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, newVSPair)
            Me.Default_VG_Pairs_AddUpdateUtil(zd.dvRef, newVGPair)

            newVSPair = New VSVGPairs.VSPair(ePairStatusControl.Status) With {.PairType = VSVGPairs.VSVGPairType.SingleValue}

            newVGPair = New VSVGPairs.VGPair With {.PairType = VSVGPairs.VSVGPairType.SingleValue}

            newVSPair.Value = 12000
            newVSPair.Status = "Custom 6"

            newVGPair.Set_Value = newVSPair.Value
            newVGPair.Graphic = "/images/HomeSeer/status/swipe-cus-6.png"
            Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, newVSPair)
            Me.Default_VG_Pairs_AddUpdateUtil(zd.dvRef, newVGPair)

            ' Returning here skips the per-scene loop. A swipe device therefore shows only the
            ' fixed table, whatever its Supported_Keys_1 bits say.
            Return
        End If

        ' For each scene record, every member of the key-attribute mask enum is tested against
        ' that record's Supported_Keys_1 byte, and each match yields one pair. For example, scene
        ' 2 with the pressed-once and released bits set gives 2000 "Scene 002 Key Pressed" and
        ' 2001 "Scene 002 Key Released".
        For Each ccs As clsCentralSceneKeys In zd.ZWData.CentralScene
            ' GetValues returns every defined member of the enum. A member with value 0 passes the
            ' mask test for any key byte, and members not named in the Select Case fall to Case
            ' Else.
            For Each sceneVal As ZW_ConstantsEnums.ZW_CENTRAL_SCENE_KEY_Byte_1_MASK In System.Enum.GetValues(GetType(ZW_ConstantsEnums.ZW_CENTRAL_SCENE_KEY_Byte_1_MASK))

                ' The AND keeps only the bits of sceneVal. Equality means all of those bits are
                ' set in the supported-keys byte.
                If (ccs.Supported_Keys_1 And sceneVal) = sceneVal Then
                    newVSPair = New VSVGPairs.VSPair(ePairStatusControl.Status) With {.PairType = VSVGPairs.VSVGPairType.SingleValue}

                    newVGPair = New VSVGPairs.VGPair With {.PairType = VSVGPairs.VSVGPairType.SingleValue}

                    ' Offsets per attribute are: pressed 0, released 1, held 2, twice 3, three
                    ' times 4, four times 5, five times 6. Because all offsets stay below 1000,
                    ' one scene's values never reach the next scene's base.
                    Select Case sceneVal
                        Case ZW_ConstantsEnums.ZW_CENTRAL_SCENE_KEY_Byte_1_MASK.Key_Held_Down
                            ' The "000" format pads the scene number to three digits, so scene 7
                            ' reads "Scene 007". Its held value is 7 * 1000 + 2 = 7002.
                            newVSPair.Value = (ccs.SceneNumber * 1000) + 2
                            newVSPair.Status = "Scene " & ccs.SceneNumber.ToString("000") & " Key Held Down"

                            newVGPair.Set_Value = newVSPair.Value
                            newVGPair.Graphic = "/images/HomeSeer/status/Scene-Held.png"
                        Case ZW_ConstantsEnums.ZW_CENTRAL_SCENE_KEY_Byte_1_MASK.Key_Pressed_1_Time
                            newVSPair.Value = (ccs.SceneNumber * 1000) + 0
                            newVSPair.Status = "Scene " & ccs.SceneNumber.ToString("000") & " Key Pressed"

                            newVGPair.Set_Value = newVSPair.Value
                            newVGPair.Graphic = "/images/HomeSeer/status/Scene-Pressed-1.png"
                        Case ZW_ConstantsEnums.ZW_CENTRAL_SCENE_KEY_Byte_1_MASK.Key_Pressed_2_Times
                            newVSPair.Value = (ccs.SceneNumber * 1000) + 3
                            newVSPair.Status = "Scene " & ccs.SceneNumber.ToString("000") & " Key Pressed Twice"

                            newVGPair.Set_Value = newVSPair.Value
                            newVGPair.Graphic = "/images/HomeSeer/status/Scene-Pressed-2.png"
                        Case ZW_ConstantsEnums.ZW_CENTRAL_SCENE_KEY_Byte_1_MASK.Key_Pressed_3_Times
                            newVSPair.Value = (ccs.SceneNumber * 1000) + 4
                            newVSPair.Status = "Scene " & ccs.SceneNumber.ToString("000") & " Key Pressed 3 Times"

                            newVGPair.Set_Value = newVSPair.Value
                            newVGPair.Graphic = "/images/HomeSeer/status/Scene-Pressed-3.png"
                        Case ZW_ConstantsEnums.ZW_CENTRAL_SCENE_KEY_Byte_1_MASK.Key_Pressed_4_Times
                            newVSPair.Value = (ccs.SceneNumber * 1000) + 5
                            newVSPair.Status = "Scene " & ccs.SceneNumber.ToString("000") & " Key Pressed 4 Times"

                            newVGPair.Set_Value = newVSPair.Value
                            newVGPair.Graphic = "/images/HomeSeer/status/Scene-Pressed-4.png"
                        Case ZW_ConstantsEnums.ZW_CENTRAL_SCENE_KEY_Byte_1_MASK.Key_Pressed_5_Times
                            newVSPair.Value = (ccs.SceneNumber * 1000) + 6
                            newVSPair.Status = "Scene " & ccs.SceneNumber.ToString("000") & " Key Pressed 5 Times"

                            newVGPair.Set_Value = newVSPair.Value
                            newVGPair.Graphic = "/images/HomeSeer/status/Scene-Pressed-5.png"
                        Case ZW_ConstantsEnums.ZW_CENTRAL_SCENE_KEY_Byte_1_MASK.Key_Released
                            newVSPair.Value = (ccs.SceneNumber * 1000) + 1
                            newVSPair.Status = "Scene " & ccs.SceneNumber.ToString("000") & " Key Released"

                            newVGPair.Set_Value = newVSPair.Value
                            newVGPair.Graphic = "/images/HomeSeer/status/Scene-Released.png"
                        Case Else
                            ' In these nested loops Continue For moves to the next sceneVal of the
                            ' inner loop. The add calls are skipped, so the pairs just created are
                            ' discarded unregistered.
                            Continue For
                    End Select
                    ' Both pairs are registered only after a listed case has filled in value,
                    ' status and graphic.
                    Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, newVSPair)
                    Me.Default_VG_Pairs_AddUpdateUtil(zd.dvRef, newVGPair)
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Registers the setback states for a climate-control-schedule device. Values are laid out as 0
    ''' for off, 3 for an error, 87.2 to 112.7 for temporary setback, and 187.2 to 212.7 for
    ''' permanent setback. Unlike the central-scene routine, only the device itself is null-checked
    ''' and ZWData is never read.
    ''' </summary>
    Private Sub Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_CLIMATE_CONTROL_SCHEDULE(ByRef zd As clsZWaveDevice)
        If zd Is Nothing Then Exit Sub
        If Not (((zd.PARENT) Or (zd.CHILD))) Then Exit Sub
        If Not (zd.HSDV Is Nothing) Then
            ' The first flag is set from a raw numeric value cast to dvMISC instead of a named
            ' member. STATUS_ONLY is then cleared, and values and a control popup are enabled, so
            ' the user can pick setbacks from the controls below.
            zd.HSDV.MISC_Set(hs, CType(&H100000, Enums.dvMISC))
            zd.HSDV.MISC_Clear(hs, Enums.dvMISC.STATUS_ONLY)
            zd.HSDV.MISC_Set(hs, Enums.dvMISC.SHOW_VALUES)
            zd.HSDV.MISC_Set(hs, Enums.dvMISC.CONTROL_POPUP)
            zd.HSDV.MISC_Clear(hs, Enums.dvMISC.NO_STATUS_TRIGGER)
        End If

        ' "Setback Off" is value 0, a button on row 1. Rows 1 to 7 stack one control per row, each
        ' spanning four columns. Status-only pairs further down get no render location.
        Dim newPair As New VSVGPairs.VSPair(ePairStatusControl.Both) With {.PairType = VSVGPairs.VSVGPairType.SingleValue}
        newPair.Value = 0
        newPair.ControlUse = ePairControlUse._Off
        newPair.Render = Enums.CAPIControlType.Button
        newPair.Render_Location.Row = 1
        newPair.Render_Location.Column = 1
        newPair.Render_Location.ColumnSpan = 4
        newPair.Status = "Setback Off"
        Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, newPair)

        ' Temporary setback is encoded as 100 plus degrees. With ValueOffset 100, the slider range
        ' 87.2 to 112 corresponds to -12.8 to 12 degrees once the offset is removed. For example,
        ' value 105.5 reads "Temporary Setback 5.5 degrees."
        newPair = New VSVGPairs.VSPair(ePairStatusControl.Both) With {.PairType = VSVGPairs.VSVGPairType.SingleRange}
        newPair.RangeStart = 87.2
        newPair.RangeEnd = 112
        newPair.RangeStatusPrefix = "Temporary Setback "
        newPair.RangeStatusSuffix = " degrees."
        newPair.IncludeValues = True
        newPair.ValueOffset = 100
        newPair.Render = Enums.CAPIControlType.ValuesRangeSlider
        newPair.Render_Location.Row = 2
        newPair.Render_Location.Column = 1
        newPair.Render_Location.ColumnSpan = 4
        Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, newPair)

        ' Special temporary modes sit just above the range end of 112, in 0.1 steps: 112.1 is
        ' frost protection and 112.2 is energy saving. They are single values so they never
        ' overlap the slider range.
        newPair = New VSVGPairs.VSPair(ePairStatusControl.Both) With {.PairType = VSVGPairs.VSVGPairType.SingleValue}
        newPair.Value = 112.1
        newPair.Status = "Temporary Setback Frost Protection"
        newPair.Render = Enums.CAPIControlType.Button
        newPair.Render_Location.Row = 3
        newPair.Render_Location.Column = 1
        newPair.Render_Location.ColumnSpan = 4
        Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, newPair)

        newPair = New VSVGPairs.VSPair(ePairStatusControl.Both) With {.PairType = VSVGPairs.VSVGPairType.SingleValue}
        newPair.Value = 112.2
        newPair.Status = "Temporary Setback Energy Saving Mode"
        newPair.Render = Enums.CAPIControlType.Button
        newPair.Render_Location.Row = 4
        newPair.Render_Location.Column = 1
        newPair.Render_Location.ColumnSpan = 4
        Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, newPair)

        ' 112.3 to 112.6 is only a status label, with no control. With IncludeValues False the
        ' prefix is shown alone, without a number, so every value in this band gets the same text.
        newPair = New VSVGPairs.VSPair(ePairStatusControl.Status) With {.PairType = VSVGPairs.VSVGPairType.SingleRange}
        newPair.RangeStart = 112.3
        newPair.RangeEnd = 112.6
        newPair.RangeStatusPrefix = "Temporary Setback (Reserved)"
        newPair.IncludeValues = False
        Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, newPair)

        ' 112.7 closes the temporary band as a status-only value. The next defined value starts at
        ' 187.2.
        newPair = New VSVGPairs.VSPair(ePairStatusControl.Status) With {.PairType = VSVGPairs.VSVGPairType.SingleValue}
        newPair.Value = 112.7
        newPair.Status = "Temporary Setback (Invalid State)"
        Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, newPair)

        ' Permanent setback mirrors the temporary block shifted by 100, with ValueOffset 200. The
        ' range 187.2 to 212 again means -12.8 to 12 degrees, so 195 reads "Permanent Setback -5
        ' degrees."
        newPair = New VSVGPairs.VSPair(ePairStatusControl.Both) With {.PairType = VSVGPairs.VSVGPairType.SingleRange}
        newPair.RangeStart = 187.2
        newPair.RangeEnd = 212
        newPair.RangeStatusPrefix = "Permanent Setback "
        newPair.RangeStatusSuffix = " degrees."
        newPair.IncludeValues = True
        newPair.ValueOffset = 200
        newPair.Render = Enums.CAPIControlType.ValuesRangeSlider
        newPair.Render_Location.Row = 5
        newPair.Render_Location.Column = 1
        newPair.Render_Location.ColumnSpan = 4
        Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, newPair)

        ' Frost protection and energy saving take 212.1 and 212.2, the same fractional steps used
        ' in the temporary block.
        newPair = New VSVGPairs.VSPair(ePairStatusControl.Both) With {.PairType = VSVGPairs.VSVGPairType.SingleValue}
        newPair.Value = 212.1
        newPair.Status = "Permanent Setback Frost Protection"
        newPair.Render = Enums.CAPIControlType.Button
        newPair.Render_Location.Row = 6
        newPair.Render_Location.Column = 1
        newPair.Render_Location.ColumnSpan = 4
        Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, newPair)

        newPair = New VSVGPairs.VSPair(ePairStatusControl.Both) With {.PairType = VSVGPairs.VSVGPairType.SingleValue}
        newPair.Value = 212.2
        newPair.Status = "Permanent Setback Energy Saving Mode"
        newPair.Render = Enums.CAPIControlType.Button
        newPair.Render_Location.Row = 7
        newPair.Render_Location.Column = 1
        newPair.Render_Location.ColumnSpan = 4
        Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, newPair)

        ' As in the temporary block, 212.3 to 212.6 is a reserved status band with no value shown,
        ' and 212.7 marks an invalid state.
        newPair = New VSVGPairs.VSPair(ePairStatusControl.Status) With {.PairType = VSVGPairs.VSVGPairType.SingleRange}
        newPair.RangeStart = 212.3
        newPair.RangeEnd = 212.6
        newPair.RangeStatusPrefix = "Permanent Setback (Reserved)"
        newPair.IncludeValues = False
        Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, newPair)

        newPair = New VSVGPairs.VSPair(ePairStatusControl.Status) With {.PairType = VSVGPairs.VSVGPairType.SingleValue}
        newPair.Value = 212.7
        newPair.Status = "Permanent Setback (Invalid State)"
        Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, newPair)


        ' Value 3 lies between off (0) and the start of the temporary range (87.2), so the error
        ' code cannot collide with any setback value. It is status-only and has no control.
        newPair = New VSVGPairs.VSPair(ePairStatusControl.Status) With {.PairType = VSVGPairs.VSVGPairType.SingleValue}
        newPair.Value = 3
        newPair.Status = "Setback State Error"
        Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, newPair)

    End Sub

End Class

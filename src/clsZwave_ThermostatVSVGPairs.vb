Option Strict Off
Option Explicit On

Imports Scheduler
Imports HomeSeerAPI

Partial Friend Class clsZwave

#Region "92 COMMAND_CLASS_THERMOSTAT_SETPOINT (Device Serial Captures Screen)"

#Region "VSVG Pairs control and JSON Presentation"

    ''' <summary>
    ''' Registers HomeSeer status/control pairs (VSPair) and status graphic pairs (VGPair) for one
    ''' thermostat-related device. Which set is registered depends on dv.ZWData.CommandClass: fan
    ''' mode, fan state, thermostat mode, operating state, setback or setpoint. Every pair is handed
    ''' to Default_VS_Pairs_AddUpdateUtil or Default_VG_Pairs_AddUpdateUtil under dv.dvRef. A value
    ''' with a VSPair but no VGPair gets status text but no icon.
    ''' </summary>
    Private Sub Devices_92_VSVG_Pairs_ZWAVE_THERM_CLASS(ByRef dv As clsZWaveDevice)

        ' Same Class handling for 64, 66, 67 and 71 (0x47, 0x45, 0x44, and 0x43 are the ONLY commandclasses for 92 Setpoints
        If dv Is Nothing Then Exit Sub
        ' Only devices flagged as PARENT or CHILD get pairs. A device with neither flag returns
        ' here with nothing registered.
        If dv.PARENT = True Or dv.CHILD = True Then
            ' OK
        Else
            ' Leaving here means the Select below is never reached, so a device that is neither
            ' PARENT nor CHILD gets no status text, icons or controls from this method. The test
            ' uses Or rather than OrElse, so both flags are read even when PARENT is already True.
            Exit Sub
        End If

        ' Add the VSVG.ref routines Here
        Dim p As HomeSeerAPI.VSVGPairs.VSPair
        ' p and g are reused by every case in the Select. Each entry is built with its own New
        ' before its properties are set, so no two registrations made by this method share one
        ' pair object.
        Dim g As HomeSeerAPI.VSVGPairs.VGPair
        ' row1 holds the column and row2 the row of the next button. row1 starts at 0 because each
        ' loop adds 1 before placing a button, so the first button lands at row 1, column 1.
        Dim row1 As Integer = 0
        ' Only the fan mode and thermostat mode cases read these counters, and both reset them to
        ' 0 and 1 before their loops. The setback and setpoint cases place their entries at fixed
        ' rows and ignore the counters.
        Dim row2 As Integer = 1

        ' A command class not listed below falls through the Select and registers no pairs at all.
        Select Case dv.ZWData.CommandClass
            ' Fan mode buttons are created only for modes in the device's support list. Two
            ' devices of this class can therefore end up with different button sets and a
            ' different number of rows.
            Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_FAN_MODE
                ' Puts the grid counters back to their starting values. Only one Case runs per
                ' call, so this matches the initial values above, and the first supported mode
                ' still lands at row 1, column 1.
                row1 = 0 : row2 = 1
                ' sl starts as Nothing and stays that way unless the support list is built below.
                ' The Nothing test after this block depends on that starting value.
                Dim sl() As ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type = Nothing
                If dv.ZWData IsNot Nothing Then
                    ' The checks are nested so that Length is read only once Support_Byte is known
                    ' not to be Nothing. Reading Length on a Nothing array would raise an
                    ' exception.
                    If dv.ZWData.Support_Byte IsNot Nothing Then
                        ' The fan mode support list is only built when Support_Byte holds more
                        ' than one byte. With zero or one byte, sl stays Nothing and no fan mode
                        ' buttons are created.
                        If dv.ZWData.Support_Byte.Length > 1 Then
                            ' The loop below places each mode in the next free cell, in the order
                            ' it comes from this array. The button order on screen therefore
                            ' follows the order this helper returns.
                            sl = ZWave_Utils.ZW_Thermostat_Fan_Mode_SupportList(dv.ZWData.Support_Byte)
                        End If
                    End If
                End If
                ' This guard covers both a short Support_Byte, which skipped the helper, and a
                ' helper that returned Nothing. Either way the device gets no fan mode buttons.
                If sl IsNot Nothing Then
                    ' A support list with only one entry also creates no buttons. At least two
                    ' supported fan modes are needed before anything is drawn.
                    If sl.Length > 1 Then
                        ' There is one pass per supported mode. Each pass moves the grid position,
                        ' whether or not a Case below matches the mode.
                        For Each ts In sl
                            ' row1 is 0 before the first increment, so the first mode goes to
                            ' column 1 and the fourth to column 4.
                            row1 += 1
                            ' Fan mode buttons are laid out four to a row. The fifth supported
                            ' mode pushes row1 to 5, which wraps it to column 1 of row 2, and the
                            ' ninth mode starts row 3. For example, six modes give row 1 columns 1
                            ' to 4 and row 2 columns 1 to 2.
                            If row1 > 4 Then
                                ' Moves down one row only when a fifth column would otherwise be
                                ' needed.
                                row2 += 1
                                ' Resets to column 1, not 0, because this pass has already done
                                ' its increment.
                                row1 = 1
                            End If
                            ' The column is advanced before this Select. A supported mode with no
                            ' Case below still uses up a grid cell, and that cell is left empty.
                            Select Case ts
                                ' Only Auto and On carry a ControlUse role (_ThermFanAuto and
                                ' _ThermFanOn). The remaining fan modes become plain buttons with
                                ' no thermostat role attached.
                                Case ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type.v1_Auto
                                    ' Both means the pair acts as a button and also supplies the
                                    ' status text when the device reports this value. The matching
                                    ' graphic below uses the same value as its Set_Value.
                                    p = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both)
                                    ' A SingleValue pair matches one exact device value, here the
                                    ' value stored in p.Value just below.
                                    p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                    ' Row takes row2 and Column takes row1. row2 counts rows and
                                    ' row1 counts columns, so swapping them would turn the grid on
                                    ' its side.
                                    p.Render_Location.Row = row2
                                    p.Render_Location.Column = row1
                                    ' Option Strict Off lets the enum member go into the numeric
                                    ' Value with no explicit conversion. The same member is used
                                    ' as Set_Value of the graphic pair below, and that shared
                                    ' value is the only thing linking the text to the icon.
                                    p.Value = ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type.v1_Auto
                                    ' This text is what the button is labelled and what the device
                                    ' status reads when it reports the Auto value.
                                    p.Status = "Auto"
                                    ' The ControlUse role lets the pair be found by its thermostat
                                    ' function instead of by its numeric value.
                                    p.ControlUse = HomeSeerAPI.ePairControlUse._ThermFanAuto
                                    ' Fan modes are drawn as separate Buttons, one per mode. The
                                    ' thermostat modes further down are drawn as Values instead.
                                    p.Render = Enums.CAPIControlType.Button
                                    ' For every fan mode that has both pairs, the status/control
                                    ' pair is registered before its graphic pair.
                                    Default_VS_Pairs_AddUpdateUtil(dv.dvRef, p)

                                    ' Set_Value must equal p.Value above. If the two drifted
                                    ' apart, this icon would appear for a different value from the
                                    ' one that shows "Auto".
                                    g = New HomeSeerAPI.VSVGPairs.VGPair With {
                                            .PairType = VSVGPairs.VSVGPairType.SingleValue,
                                            .Set_Value = ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type.v1_Auto,
                                            .Graphic = "/images/HomeSeer/status/fan-auto.png"
                                    }
                                    ' The icon is registered under the same dv.dvRef as the text,
                                    ' so both belong to the same device.
                                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, g)
                                ' Same shape as the Auto entry, with the On value, the text "On",
                                ' its own ControlUse role and the fan-on icon.
                                Case ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type.v1_On
                                    p = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both)
                                    p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                    p.Render_Location.Row = row2
                                    p.Render_Location.Column = row1
                                    p.Value = ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type.v1_On
                                    p.Status = "On"
                                    ' This is the second and last fan mode with a ControlUse role.
                                    p.ControlUse = HomeSeerAPI.ePairControlUse._ThermFanOn
                                    p.Render = Enums.CAPIControlType.Button
                                    Default_VS_Pairs_AddUpdateUtil(dv.dvRef, p)

                                    ' fan-on.png is also used by Circulation further down. Those
                                    ' two modes show the same image and differ only in their text.
                                    g = New HomeSeerAPI.VSVGPairs.VGPair With {
                                            .PairType = VSVGPairs.VSVGPairType.SingleValue,
                                            .Set_Value = ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type.v1_On,
                                            .Graphic = "/images/HomeSeer/status/fan-on.png"
                                    }
                                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, g)
                                ' From this Case down, fan mode entries have no ControlUse role,
                                ' so only their value and text identify them.
                                Case ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type.v1_Auto_High
                                    p = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both)
                                    p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                    p.Render_Location.Row = row2
                                    p.Render_Location.Column = row1
                                    p.Value = ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type.v1_Auto_High
                                    ' In the Auto High and On High texts the word "High" sets them
                                    ' apart from plain Auto and On. Each also has its own icon
                                    ' file.
                                    p.Status = "Auto High"
                                    p.Render = Enums.CAPIControlType.Button
                                    Default_VS_Pairs_AddUpdateUtil(dv.dvRef, p)

                                    g = New HomeSeerAPI.VSVGPairs.VGPair With {
                                            .PairType = VSVGPairs.VSVGPairType.SingleValue,
                                            .Set_Value = ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type.v1_Auto_High,
                                            .Graphic = "/images/HomeSeer/status/fan-auto-high.png"
                                    }
                                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, g)
                                Case ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type.v1_On_High
                                    p = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both)
                                    p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                    p.Render_Location.Row = row2
                                    p.Render_Location.Column = row1
                                    p.Value = ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type.v1_On_High
                                    p.Status = "On High"
                                    p.Render = Enums.CAPIControlType.Button
                                    Default_VS_Pairs_AddUpdateUtil(dv.dvRef, p)

                                    g = New HomeSeerAPI.VSVGPairs.VGPair With {
                                            .PairType = VSVGPairs.VSVGPairType.SingleValue,
                                            .Set_Value = ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type.v1_On_High,
                                            .Graphic = "/images/HomeSeer/status/fan-on-high.png"
                                    }
                                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, g)
                                ' Auto Medium and Medium belong to the v2 group of the fan mode
                                ' enum. They get buttons only when the support list contains them.
                                Case ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type.v2_Auto_Medium
                                    p = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both)
                                    p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                    p.Render_Location.Row = row2
                                    p.Render_Location.Column = row1
                                    p.Value = ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type.v2_Auto_Medium
                                    p.Status = "Auto Medium"
                                    p.Render = Enums.CAPIControlType.Button
                                    Default_VS_Pairs_AddUpdateUtil(dv.dvRef, p)

                                    g = New HomeSeerAPI.VSVGPairs.VGPair With {
                                            .PairType = VSVGPairs.VSVGPairType.SingleValue,
                                            .Set_Value = ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type.v2_Auto_Medium,
                                            .Graphic = "/images/HomeSeer/status/fan-auto-medium.png"
                                    }
                                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, g)
                                ' The member is v2_Medium, but its text reads "On Medium". That
                                ' matches the fan-on-medium icon here and the "On Medium" fan
                                ' state text further down.
                                Case ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type.v2_Medium
                                    p = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both)
                                    p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                    p.Render_Location.Row = row2
                                    p.Render_Location.Column = row1
                                    p.Value = ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type.v2_Medium
                                    p.Status = "On Medium"
                                    p.Render = Enums.CAPIControlType.Button
                                    Default_VS_Pairs_AddUpdateUtil(dv.dvRef, p)

                                    g = New HomeSeerAPI.VSVGPairs.VGPair With {
                                            .PairType = VSVGPairs.VSVGPairType.SingleValue,
                                            .Set_Value = ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type.v2_Medium,
                                            .Graphic = "/images/HomeSeer/status/fan-on-medium.png"
                                    }
                                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, g)
                                ' Circulation is the last fan mode with an icon. The four Cases
                                ' after it register text only.
                                Case ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type.v3_Circulation
                                    p = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both)
                                    p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                    p.Render_Location.Row = row2
                                    p.Render_Location.Column = row1
                                    p.Value = ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type.v3_Circulation
                                    p.Status = "Circulation"
                                    p.Render = Enums.CAPIControlType.Button
                                    Default_VS_Pairs_AddUpdateUtil(dv.dvRef, p)

                                    ' Circulation reuses fan-on.png, the same icon as the On fan
                                    ' mode.
                                    g = New HomeSeerAPI.VSVGPairs.VGPair With {
                                            .PairType = VSVGPairs.VSVGPairType.SingleValue,
                                            .Set_Value = ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type.v3_Circulation,
                                            .Graphic = "/images/HomeSeer/status/fan-on.png"
                                    }
                                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, g)
                                ' Humidity circulation and the three fan modes after it register
                                ' no graphic pair, so these values have no icon.
                                Case ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type.v3_Humidity_Circulation
                                    ' With no graphic pair, a reported Humidity Circulation value
                                    ' still shows "Humidity Circ", but with no image.
                                    p = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both)
                                    p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                    p.Render_Location.Row = row2
                                    p.Render_Location.Column = row1
                                    p.Value = ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type.v3_Humidity_Circulation
                                    p.Status = "Humidity Circ"
                                    p.Render = Enums.CAPIControlType.Button
                                    Default_VS_Pairs_AddUpdateUtil(dv.dvRef, p)
                                ' Left-and-Right and Up-and-Down belong to the v4 group. Their
                                ' button texts, "Left-Right Circ" and "Up-Down Circ", are shorter
                                ' than the matching fan state texts further down.
                                Case ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type.v4_Left_and_Right
                                    p = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both)
                                    p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                    p.Render_Location.Row = row2
                                    p.Render_Location.Column = row1
                                    p.Value = ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type.v4_Left_and_Right
                                    p.Status = "Left-Right Circ"
                                    p.Render = Enums.CAPIControlType.Button
                                    Default_VS_Pairs_AddUpdateUtil(dv.dvRef, p)
                                Case ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type.v4_Up_and_Down
                                    p = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both)
                                    p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                    p.Render_Location.Row = row2
                                    p.Render_Location.Column = row1
                                    p.Value = ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type.v4_Up_and_Down
                                    p.Status = "Up-Down Circ"
                                    p.Render = Enums.CAPIControlType.Button
                                    Default_VS_Pairs_AddUpdateUtil(dv.dvRef, p)
                                ' Quiet is the last of the eleven fan mode Cases. A supported mode
                                ' outside these eleven still uses up a grid cell but gets no
                                ' entry.
                                Case ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type.v4_Quiet
                                    p = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both)
                                    p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                    p.Render_Location.Row = row2
                                    p.Render_Location.Column = row1
                                    p.Value = ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type.v4_Quiet
                                    p.Status = "Quiet"
                                    p.Render = Enums.CAPIControlType.Button
                                    Default_VS_Pairs_AddUpdateUtil(dv.dvRef, p)
                            End Select
                        Next
                    End If
                End If
            ' Fan state pairs are all Status only and have no Render_Location, so nothing is drawn
            ' as a control. These pairs only turn a reported fan state into text and an icon. Off,
            ' On, On High and On Medium have icons, while the five circulation states have text
            ' only.
            Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_FAN_STATE
                ' Only has a GET for Fan State
                p = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status) With {
                    .PairType = VSVGPairs.VSVGPairType.SingleValue,
                    .Value = ZW_ConstantsEnums.ZW_Thermostat_Fan_State_Type.Idle_off,
                    .Status = "Off"
                }
                ' This case never reads Support_Byte. Every device of this class gets all nine fan
                ' state pairs, in this fixed order, whatever it supports.
                Default_VS_Pairs_AddUpdateUtil(dv.dvRef, p)

                ' Fan state icons are fan-state-*.png files, separate from the fan-*.png files
                ' used by the fan mode buttons. A state device and a mode device showing the same
                ' speed can therefore show different images.
                g = New HomeSeerAPI.VSVGPairs.VGPair With {
                        .PairType = VSVGPairs.VSVGPairType.SingleValue,
                        .Set_Value = ZW_ConstantsEnums.ZW_Thermostat_Fan_State_Type.Idle_off,
                        .Graphic = "/images/HomeSeer/status/fan-state-off.png"
                }
                Default_VG_Pairs_AddUpdateUtil(dv.dvRef, g)

                ' Running reads "On", the same text as the On fan mode. The text alone does not
                ' tell a fan state device from a fan mode device.
                p = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status) With {
                    .PairType = VSVGPairs.VSVGPairType.SingleValue,
                    .Value = ZW_ConstantsEnums.ZW_Thermostat_Fan_State_Type.Running,
                    .Status = "On"
                }
                Default_VS_Pairs_AddUpdateUtil(dv.dvRef, p)

                g = New HomeSeerAPI.VSVGPairs.VGPair With {
                        .PairType = VSVGPairs.VSVGPairType.SingleValue,
                        .Set_Value = ZW_ConstantsEnums.ZW_Thermostat_Fan_State_Type.Running,
                        .Graphic = "/images/HomeSeer/status/fan-state-on.png"
                }
                Default_VG_Pairs_AddUpdateUtil(dv.dvRef, g)

                ' Running High and Running Medium follow the Running pattern, with "On High" and
                ' "On Medium" texts and their own fan-state icons.
                p = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status) With {
                    .PairType = VSVGPairs.VSVGPairType.SingleValue,
                    .Value = ZW_ConstantsEnums.ZW_Thermostat_Fan_State_Type.Running_High,
                    .Status = "On High"
                }
                Default_VS_Pairs_AddUpdateUtil(dv.dvRef, p)

                g = New HomeSeerAPI.VSVGPairs.VGPair With {
                        .PairType = VSVGPairs.VSVGPairType.SingleValue,
                        .Set_Value = ZW_ConstantsEnums.ZW_Thermostat_Fan_State_Type.Running_High,
                        .Graphic = "/images/HomeSeer/status/fan-state-on-high.png"
                }
                Default_VG_Pairs_AddUpdateUtil(dv.dvRef, g)

                p = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status) With {
                    .PairType = VSVGPairs.VSVGPairType.SingleValue,
                    .Value = ZW_ConstantsEnums.ZW_Thermostat_Fan_State_Type.Running_Medium,
                    .Status = "On Medium"
                }
                Default_VS_Pairs_AddUpdateUtil(dv.dvRef, p)

                g = New HomeSeerAPI.VSVGPairs.VGPair With {
                        .PairType = VSVGPairs.VSVGPairType.SingleValue,
                        .Set_Value = ZW_ConstantsEnums.ZW_Thermostat_Fan_State_Type.Running_Medium,
                        .Graphic = "/images/HomeSeer/status/fan-state-on-medium.png"
                }
                Default_VG_Pairs_AddUpdateUtil(dv.dvRef, g)

                ' Each circulation state text starts with "On", like the running states above, so
                ' every non-idle fan state reads as the fan being on.
                p = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status) With {
                    .PairType = VSVGPairs.VSVGPairType.SingleValue,
                    .Value = ZW_ConstantsEnums.ZW_Thermostat_Fan_State_Type.Circulation_mode,
                    .Status = "On Circulation"
                }
                Default_VS_Pairs_AddUpdateUtil(dv.dvRef, p)

                p = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status) With {
                    .PairType = VSVGPairs.VSVGPairType.SingleValue,
                    .Value = ZW_ConstantsEnums.ZW_Thermostat_Fan_State_Type.Humidity_Circulation_mode,
                    .Status = "On Humidity Circulation"
                }
                Default_VS_Pairs_AddUpdateUtil(dv.dvRef, p)

                p = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status) With {
                    .PairType = VSVGPairs.VSVGPairType.SingleValue,
                    .Value = ZW_ConstantsEnums.ZW_Thermostat_Fan_State_Type.Right_Left_Circulation_mode,
                    .Status = "On Right-Left Circulation"
                }
                Default_VS_Pairs_AddUpdateUtil(dv.dvRef, p)

                p = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status) With {
                    .PairType = VSVGPairs.VSVGPairType.SingleValue,
                    .Value = ZW_ConstantsEnums.ZW_Thermostat_Fan_State_Type.Up_Down_Circulation_mode,
                    .Status = "On Up-Down Circulation"
                }
                Default_VS_Pairs_AddUpdateUtil(dv.dvRef, p)

                p = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status) With {
                    .PairType = VSVGPairs.VSVGPairType.SingleValue,
                    .Value = ZW_ConstantsEnums.ZW_Thermostat_Fan_State_Type.Quiet_Circulation_mode,
                    .Status = "On Quiet Circulation"
                }
                ' Quiet Circulation is the last fan state. After it control leaves the Select and
                ' reaches the Exit Sub at the end of the method.
                Default_VS_Pairs_AddUpdateUtil(dv.dvRef, p)
            ' Thermostat modes follow the same support-list and grid pattern as fan modes, using
            ' their own enum and helper and a different render type.
            Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_MODE
                ' Same reset as in the fan mode case, so the first supported mode lands at row 1,
                ' column 1.
                row1 = 0 : row2 = 1
                Dim sl() As ZW_ConstantsEnums.ZW_Thermostat_Mode_Type = Nothing
                If dv.ZWData IsNot Nothing Then
                    If dv.ZWData.Support_Byte IsNot Nothing Then
                        ' As for fan modes, a Support_Byte of one byte or less leaves sl as
                        ' Nothing, and no mode entries are registered.
                        If dv.ZWData.Support_Byte.Length > 1 Then
                            ' As with fan modes, the list order follows the order this helper
                            ' returns.
                            sl = ZWave_Utils.ZW_Thermostat_Mode_SupportList(dv.ZWData.Support_Byte)
                        End If
                    End If
                End If
                If sl IsNot Nothing Then
                    ' At least two supported thermostat modes are needed, or the mode control is
                    ' left without entries.
                    If sl.Length > 1 Then
                        Dim useExtendedControlColors As Boolean = False
                        If dv.ZWRoot.Manufacturer_ID = ZWave_Company.ZW_Company.MFG.Ecobee_Inc_139 Then
                            useExtendedControlColors = True
                        End If
                        ' Each supported mode takes one grid cell, whether or not a Case below
                        ' matches it.
                        For Each tMode In sl
                            ' The column advances before the wrap test. After the fourth mode row1
                            ' is 4, and the fifth raises it to 5.
                            row1 += 1
                            ' This gives four buttons per row, as in the fan mode grid. row1 only
                            ' ever reaches 5 by counting up from 4, so Mod 5 = 0 has the same
                            ' effect as the "> 4" test used for fan modes. For example, modes 1 to
                            ' 4 fill row 1, columns 1 to 4, and the fifth mode starts row 2 at
                            ' column 1.
                            If row1 Mod 5 = 0 Then
                                ' row1 goes back to 1, not 0, because this pass has already
                                ' counted its own cell.
                                row1 = 1 : row2 += 1
                            End If
                            ' The column is advanced before this Select. A mode with no Case below
                            ' still takes a grid cell and leaves that cell empty. Thermostat modes
                            ' are drawn as a Values list, unlike the fan modes, which are drawn as
                            ' Buttons.
                            Select Case tMode
                                ' Only Off, Heat, Cool and Auto carry a ControlUse role. All the
                                ' other thermostat modes are plain list values.
                                Case ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v1_Off
                                    ' Off is a Both pair, so it can be chosen and it also supplies
                                    ' "Off" when the device reports this mode.
                                    p = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both)
                                    p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                    p.Render_Location.Row = row2
                                    p.Render_Location.Column = row1
                                    p.Value = ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v1_Off
                                    p.Status = "Off"
                                    p.ControlUse = HomeSeerAPI.ePairControlUse._ThermModeOff
                                    ' Values renders the entry as a choice in a drop-down list
                                    ' rather than as a separate button. Every thermostat mode
                                    ' below uses the same render.
                                    p.Render = Enums.CAPIControlType.Values
                                    Default_VS_Pairs_AddUpdateUtil(dv.dvRef, p)
                                    g = New HomeSeerAPI.VSVGPairs.VGPair With {
                                                .PairType = VSVGPairs.VSVGPairType.SingleValue,
                                                .Set_Value = ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v1_Off,  ' VGVP option must be 'on', otherwise white button sets thermometers status 
                                                .Graphic = "/images/HomeSeer/status/modeoff.png"
                                    }
                                    ' The Off icon is registered under the same device as the Off
                                    ' text, keyed by the same enum value.
                                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, g)

                                ' Heat, Cool and Auto follow the Off pattern, each with its own
                                ' ControlUse role and its own icon.
                                Case ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v1_Heat
                                    p = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both)
                                    p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                    p.Render_Location.Row = row2
                                    p.Render_Location.Column = row1
                                    p.Value = ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v1_Heat
                                    p.Status = "Heat"
                                    p.ControlUse = HomeSeerAPI.ePairControlUse._ThermModeHeat
                                    p.Render = Enums.CAPIControlType.Values
                                    Default_VS_Pairs_AddUpdateUtil(dv.dvRef, p)

                                    g = New HomeSeerAPI.VSVGPairs.VGPair With {
                                               .PairType = VSVGPairs.VSVGPairType.SingleValue,
                                               .Set_Value = ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v1_Heat,
                                               .Graphic = "/images/HomeSeer/status/Heat.png"
                                    }
                                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, g)
                                ' Cool.png is also used by Energy Save Cool further down.
                                Case ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v1_Cool
                                    p = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both)
                                    p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                    p.Render_Location.Row = row2
                                    p.Render_Location.Column = row1
                                    p.Value = ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v1_Cool
                                    p.Status = "Cool"
                                    p.ControlUse = HomeSeerAPI.ePairControlUse._ThermModeCool
                                    p.Render = Enums.CAPIControlType.Values
                                    Default_VS_Pairs_AddUpdateUtil(dv.dvRef, p)

                                    g = New HomeSeerAPI.VSVGPairs.VGPair With {
                                            .PairType = VSVGPairs.VSVGPairType.SingleValue,
                                            .Set_Value = ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v1_Cool,
                                            .Graphic = "/images/HomeSeer/status/Cool.png"
                                    }
                                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, g)
                                ' Auto uses Auto-Mode.png. Auto Changeover further down uses
                                ' Auto.png, so the two auto modes get different images.
                                Case ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v1_Auto
                                    p = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both)
                                    p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                    p.Render_Location.Row = row2
                                    p.Render_Location.Column = row1
                                    p.Value = ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v1_Auto
                                    p.Status = "Auto"
                                    p.ControlUse = HomeSeerAPI.ePairControlUse._ThermModeAuto
                                    p.Render = Enums.CAPIControlType.Values
                                    Default_VS_Pairs_AddUpdateUtil(dv.dvRef, p)

                                    g = New HomeSeerAPI.VSVGPairs.VGPair With {
                                            .PairType = VSVGPairs.VSVGPairType.SingleValue,
                                            .Set_Value = ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v1_Auto,
                                            .Graphic = "/images/HomeSeer/status/Auto-Mode.png"
                                    }
                                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, g)
                                ' Aux or Emergency Heat has an icon but no ControlUse role, so it
                                ' is only a list value.
                                Case ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v1_Aux_Emerg
                                    p = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both)
                                    p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                    p.Render_Location.Row = row2
                                    p.Render_Location.Column = row1
                                    p.Value = ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v1_Aux_Emerg
                                    p.Status = "Aux or Emergency Heat"
                                    p.Render = Enums.CAPIControlType.Values
                                    Default_VS_Pairs_AddUpdateUtil(dv.dvRef, p)

                                    g = New HomeSeerAPI.VSVGPairs.VGPair With {
                                            .PairType = VSVGPairs.VSVGPairType.SingleValue,
                                            .Set_Value = ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v1_Aux_Emerg,
                                            .Graphic = "/images/HomeSeer/status/AuxHeat.png"
                                    }
                                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, g)
                                ' Resume Last is Control only. It can be chosen but is never
                                ' matched as a reported status, so no graphic is registered for
                                ' it.
                                Case ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v1_Resume
                                    ' This is Control rather than Both. The value is offered as a
                                    ' choice, but this pair gives no text to a reported value
                                    ' equal to it.
                                    p = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Control)
                                    p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                    p.Render_Location.Row = row2
                                    p.Render_Location.Column = row1
                                    p.Value = ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v1_Resume
                                    p.Status = "Resume Last"
                                    p.Render = Enums.CAPIControlType.Values
                                    Default_VS_Pairs_AddUpdateUtil(dv.dvRef, p)
                                ' Fan Only uses fanonly.png, the same file as the Fan Only
                                ' operating state further down.
                                Case ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v1_Fan_Only
                                    p = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both)
                                    p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                    p.Render_Location.Row = row2
                                    p.Render_Location.Column = row1
                                    p.Value = ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v1_Fan_Only
                                    p.Status = "Fan Only"
                                    p.Render = Enums.CAPIControlType.Values
                                    Default_VS_Pairs_AddUpdateUtil(dv.dvRef, p)

                                    g = New HomeSeerAPI.VSVGPairs.VGPair With {
                                            .PairType = VSVGPairs.VSVGPairType.SingleValue,
                                            .Set_Value = ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v1_Fan_Only,
                                            .Graphic = "/images/HomeSeer/status/fanonly.png"
                                    }
                                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, g)
                                ' Furnace reuses Heat.png, so on its icon alone it cannot be told
                                ' apart from Heat.
                                Case ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v1_Furnace
                                    ' Furnace is a Both pair without a ControlUse role, even
                                    ' though it shares its icon with Heat, which has one.
                                    p = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both)
                                    p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                    p.Render_Location.Row = row2
                                    p.Render_Location.Column = row1
                                    p.Value = ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v1_Furnace
                                    p.Status = "Furnace"
                                    p.Render = Enums.CAPIControlType.Values
                                    Default_VS_Pairs_AddUpdateUtil(dv.dvRef, p)

                                    g = New HomeSeerAPI.VSVGPairs.VGPair With {
                                            .PairType = VSVGPairs.VSVGPairType.SingleValue,
                                            .Set_Value = ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v1_Furnace,
                                            .Graphic = "/images/HomeSeer/status/Heat.png"
                                    }
                                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, g)
                                ' Dry Air and Moist Air register no graphic pair, and neither do
                                ' Away and Full Power further down, so none of these values has an
                                ' icon.
                                Case ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v1_Dry_Air
                                    ' Dry Air and Moist Air are Both pairs. They can be chosen and
                                    ' show their text when reported, only without an image.
                                    p = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both)
                                    p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                    p.Render_Location.Row = row2
                                    p.Render_Location.Column = row1
                                    p.Value = ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v1_Dry_Air
                                    p.Status = "Dry Air"
                                    p.Render = Enums.CAPIControlType.Values
                                    Default_VS_Pairs_AddUpdateUtil(dv.dvRef, p)
                                Case ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v1_Moist_Air
                                    p = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both)
                                    p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                    p.Render_Location.Row = row2
                                    p.Render_Location.Column = row1
                                    p.Value = ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v1_Moist_Air
                                    p.Status = "Moist Air"
                                    p.Render = Enums.CAPIControlType.Values
                                    Default_VS_Pairs_AddUpdateUtil(dv.dvRef, p)
                                ' Auto Changeover has no ControlUse role. The _ThermModeAuto role
                                ' is held only by the v1_Auto entry above.
                                Case ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v1_Auto_Change
                                    p = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both)
                                    p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                    p.Render_Location.Row = row2
                                    p.Render_Location.Column = row1
                                    p.Value = ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v1_Auto_Change
                                    p.Status = "Auto Changeover"
                                    p.Render = Enums.CAPIControlType.Values
                                    Default_VS_Pairs_AddUpdateUtil(dv.dvRef, p)

                                    g = New HomeSeerAPI.VSVGPairs.VGPair With {
                                            .PairType = VSVGPairs.VSVGPairType.SingleValue,
                                            .Set_Value = ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v1_Auto_Change,
                                            .Graphic = "/images/HomeSeer/status/Auto.png"
                                    }
                                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, g)
                                ' Energy Save Heat reuses Heat.png, so Heat, Furnace and Energy
                                ' Save Heat all share one image and only their text tells them
                                ' apart.
                                Case ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v2_Energy_Save_Heat
                                    p = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both)
                                    p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                    p.Render_Location.Row = row2
                                    p.Render_Location.Column = row1
                                    p.Value = ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v2_Energy_Save_Heat
                                    p.Status = "Energy Save Heat"
                                    p.Render = Enums.CAPIControlType.Values
                                    Default_VS_Pairs_AddUpdateUtil(dv.dvRef, p)

                                    g = New HomeSeerAPI.VSVGPairs.VGPair With {
                                            .PairType = VSVGPairs.VSVGPairType.SingleValue,
                                            .Set_Value = ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v2_Energy_Save_Heat,
                                            .Graphic = "/images/HomeSeer/status/Heat.png"
                                    }
                                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, g)
                                ' Energy Save Cool reuses Cool.png, the same image as the Cool
                                ' mode.
                                Case ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v2_Energy_Save_Cool
                                    p = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both)
                                    p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                    p.Render_Location.Row = row2
                                    p.Render_Location.Column = row1
                                    p.Value = ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v2_Energy_Save_Cool
                                    p.Status = "Energy Save Cool"
                                    p.Render = Enums.CAPIControlType.Values
                                    Default_VS_Pairs_AddUpdateUtil(dv.dvRef, p)

                                    g = New HomeSeerAPI.VSVGPairs.VGPair With {
                                            .PairType = VSVGPairs.VSVGPairType.SingleValue,
                                            .Set_Value = ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v2_Energy_Save_Cool,
                                            .Graphic = "/images/HomeSeer/status/Cool.png"
                                    }
                                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, g)
                                ' Away registers text only, so a device reporting Away shows
                                ' "Away" with no image.
                                Case ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v2_Away
                                    p = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both)
                                    p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                    p.Render_Location.Row = row2
                                    p.Render_Location.Column = row1
                                    p.Value = ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v2_Away
                                    p.Status = "Away"
                                    p.Render = Enums.CAPIControlType.Values
                                    Default_VS_Pairs_AddUpdateUtil(dv.dvRef, p)
                                ' Full Power is the last of the fifteen thermostat mode Cases. A
                                ' supported mode outside these fifteen still uses up a cell but
                                ' gets no entry.
                                Case ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v3_Full_Power
                                    p = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both)
                                    p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                    p.Render_Location.Row = row2
                                    p.Render_Location.Column = row1
                                    p.Value = ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v3_Full_Power
                                    p.Status = "Full Power"
                                    p.Render = Enums.CAPIControlType.Values
                                    Default_VS_Pairs_AddUpdateUtil(dv.dvRef, p)
                            End Select
                        Next
                    End If
                End If
            ' Operating state works the same way as fan state: the pairs are Status only and no
            ' control is drawn. Idle, Heating, Cooling and Fan Only have icons. Pending Heat,
            ' Pending Cool and Vent-Economizer have text only. Fan Only shares fanonly.png with
            ' the Fan Only thermostat mode.
            Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_OPERATING_STATE
                ' Only supports Get of Operating State
                p = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status) With {
                    .PairType = VSVGPairs.VSVGPairType.SingleValue,
                    .Value = ZW_ConstantsEnums.ZW_Thermostat_Operating_State_Type.Idle,
                    .Status = "Idle"
                }
                ' Like fan state, this case never reads Support_Byte. All seven operating states
                ' are registered for every device of this class, in a fixed order.
                Default_VS_Pairs_AddUpdateUtil(dv.dvRef, p)

                g = New HomeSeerAPI.VSVGPairs.VGPair With {
                        .PairType = VSVGPairs.VSVGPairType.SingleValue,
                        .Set_Value = ZW_ConstantsEnums.ZW_Thermostat_Operating_State_Type.Idle,
                        .Graphic = "/images/HomeSeer/status/idle.png"
                }
                ' Within this method, idle.png, heating.png and cooling.png are used only by this
                ' case.
                Default_VG_Pairs_AddUpdateUtil(dv.dvRef, g)

                p = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status) With {
                    .PairType = VSVGPairs.VSVGPairType.SingleValue,
                    .Value = ZW_ConstantsEnums.ZW_Thermostat_Operating_State_Type.Heating,
                    .Status = "Heating"
                }
                Default_VS_Pairs_AddUpdateUtil(dv.dvRef, p)

                g = New HomeSeerAPI.VSVGPairs.VGPair With {
                        .PairType = VSVGPairs.VSVGPairType.SingleValue,
                        .Set_Value = ZW_ConstantsEnums.ZW_Thermostat_Operating_State_Type.Heating,
                        .Graphic = "/images/HomeSeer/status/heating.png"
                }
                Default_VG_Pairs_AddUpdateUtil(dv.dvRef, g)

                p = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status) With {
                    .PairType = VSVGPairs.VSVGPairType.SingleValue,
                    .Value = ZW_ConstantsEnums.ZW_Thermostat_Operating_State_Type.Cooling,
                    .Status = "Cooling"
                }
                Default_VS_Pairs_AddUpdateUtil(dv.dvRef, p)

                g = New HomeSeerAPI.VSVGPairs.VGPair With {
                        .PairType = VSVGPairs.VSVGPairType.SingleValue,
                        .Set_Value = ZW_ConstantsEnums.ZW_Thermostat_Operating_State_Type.Cooling,
                        .Graphic = "/images/HomeSeer/status/cooling.png"
                }
                ' Cooling is the last operating state whose image is not shared with any other
                ' entry in this method. Fan Only below reuses a thermostat mode image.
                Default_VG_Pairs_AddUpdateUtil(dv.dvRef, g)

                p = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status) With {
                    .PairType = VSVGPairs.VSVGPairType.SingleValue,
                    .Value = ZW_ConstantsEnums.ZW_Thermostat_Operating_State_Type.Fan_only,
                    .Status = "Fan Only"
                }
                Default_VS_Pairs_AddUpdateUtil(dv.dvRef, p)

                g = New HomeSeerAPI.VSVGPairs.VGPair With {
                        .PairType = VSVGPairs.VSVGPairType.SingleValue,
                        .Set_Value = ZW_ConstantsEnums.ZW_Thermostat_Operating_State_Type.Fan_only,
                        .Graphic = "/images/HomeSeer/status/fanonly.png"
                }
                Default_VG_Pairs_AddUpdateUtil(dv.dvRef, g)

                p = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status) With {
                    .PairType = VSVGPairs.VSVGPairType.SingleValue,
                    .Value = ZW_ConstantsEnums.ZW_Thermostat_Operating_State_Type.Pending_heat,
                    .Status = "Pending Heat"
                }
                ' Pending Heat and Pending Cool have text only. A pending state shows no image
                ' until the device moves on to a state that has one, such as Heating or Cooling.
                Default_VS_Pairs_AddUpdateUtil(dv.dvRef, p)

                p = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status) With {
                    .PairType = VSVGPairs.VSVGPairType.SingleValue,
                    .Value = ZW_ConstantsEnums.ZW_Thermostat_Operating_State_Type.Pending_cool,
                    .Status = "Pending Cool"
                }
                Default_VS_Pairs_AddUpdateUtil(dv.dvRef, p)

                p = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status) With {
                    .PairType = VSVGPairs.VSVGPairType.SingleValue,
                    .Value = ZW_ConstantsEnums.ZW_Thermostat_Operating_State_Type.Vent_economizer,
                    .Status = "Vent-Economizer"
                }
                ' Vent-Economizer is the last operating state and also has text only.
                Default_VS_Pairs_AddUpdateUtil(dv.dvRef, p)
                ' Returns straight away. Falling out of End Select would reach the Exit Sub at the
                ' end of the method, so the result is the same either way.
                Exit Sub


            ' Setback values are packed into three bands, one per setback kind. A plain setback
            ' uses the raw value with no offset, a temporary one adds 1000 and a permanent one
            ' adds 2000. Each band has a slider for -128 to 120 tenths of a degree plus two fixed
            ' entries, Frost Protection and Energy Saving, placed at the band offset plus their
            ' enum value. For example, a temporary setback of -2.5 degrees is 1000 - 25 = 975, and
            ' a permanent setback of 1.0 degree is 2000 + 10 = 2010. The three sliders span
            ' -128..120, 872..1120 and 1872..2120, so they cannot overlap. Any new offset or wider
            ' range must keep those spans apart, or one value would match two setback kinds.
            Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_SETBACK
                ' This is a Control Range in Homeseer
                p = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both)
                ' A Range pair matches every value from RangeStart to RangeEnd instead of one
                ' value. That is what lets a single pair cover every plain setback amount.
                p.PairType = VSVGPairs.VSVGPairType.Range
                ' The setback entries take rows 1 to 9, one full-width entry per row (ColumnSpan
                ' 4). They run band by band, with each band's slider first, then Frost Protection,
                ' then Energy Saving.
                p.Render_Location.Row = 1
                ' Column 1 with ColumnSpan 4 makes each setback entry take the full width of a
                ' four-column grid, the same width the mode grids use.
                p.Render_Location.Column = 1
                p.Render_Location.ColumnSpan = 4
                ' RangeStart and RangeEnd are counted in tenths of a degree, which is why
                ' RangeStatusDivisor below is 10.
                p.RangeStart = -128 '-12.8 degrees
                p.RangeEnd = 120 '12 degrees
                ' Prefix and suffix wrap the number, so the status text begins with "Setback " and
                ' ends with " Degrees".
                p.RangeStatusPrefix = "Setback "
                p.RangeStatusSuffix = " Degrees"
                ' IncludeValues puts the numeric value into the status text, between the prefix
                ' and the suffix.
                p.IncludeValues = True
                ' The plain band has no shift, so its offset is 0. The two bands below use 1000
                ' and 2000.
                p.ValueOffset = 0
                p.RangeStatusDecimals = 0
                ' The raw value is divided by 10 before it is shown. For example, the raw RangeEnd
                ' of 120 becomes 12, which agrees with the inline note on that line.
                p.RangeStatusDivisor = 10
                ' ValuesRangeSlider draws the range as a slider. The fixed entries under it use
                ' Values instead.
                p.Render = Enums.CAPIControlType.ValuesRangeSlider
                Default_VS_Pairs_AddUpdateUtil(dv.dvRef, p)

                p = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both)
                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                ' Row 2 sits directly under the plain slider, so the band's two fixed entries
                ' follow its slider.
                p.Render_Location.Row = 2
                p.Render_Location.Column = 1
                p.Render_Location.ColumnSpan = 4
                ' The plain band uses the enum value as it stands, with nothing added.
                p.Value = ZW_ConstantsEnums.ZW_Thermostat_Setback_Type.Frost_Protection_Setback_Temp
                ' The offset, decimals and divisor match the plain slider, so all three entries in
                ' a band carry the same scaling fields.
                p.ValueOffset = 0
                p.RangeStatusDecimals = 0
                p.RangeStatusDivisor = 10
                p.Status = "Setback Frost Protection"
                p.Render = Enums.CAPIControlType.Values
                Default_VS_Pairs_AddUpdateUtil(dv.dvRef, p)

                p = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both)
                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                p.Render_Location.Row = 3
                p.Render_Location.Column = 1
                p.Render_Location.ColumnSpan = 4
                ' Energy Saving takes row 3, which closes the plain band before the temporary
                ' slider on row 4.
                p.Value = ZW_ConstantsEnums.ZW_Thermostat_Setback_Type.Energy_Saving_Setback_Temp
                p.ValueOffset = 0
                p.RangeStatusDecimals = 0
                p.RangeStatusDivisor = 10
                p.Status = "Setback Energy Saving Mode"
                p.Render = Enums.CAPIControlType.Values
                Default_VS_Pairs_AddUpdateUtil(dv.dvRef, p)

                p = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both)
                p.PairType = VSVGPairs.VSVGPairType.Range
                ' The temporary band starts at row 4, after the three rows of the plain band.
                p.Render_Location.Row = 4
                p.Render_Location.Column = 1
                p.Render_Location.ColumnSpan = 4
                ' The temporary band is the plain band shifted by 1000. ValueOffset is set to the
                ' same 1000, so the shift and the offset must always change together.
                p.RangeStart = 1000 - 128 '-12.8 degrees
                p.RangeEnd = 1000 + 120 '12 degrees
                ' Only the prefix tells a temporary setback apart in the text. The suffix, divisor
                ' and decimals are the same as the plain band's.
                p.RangeStatusPrefix = "Temporary Setback "
                p.RangeStatusSuffix = " Degrees"
                p.IncludeValues = True
                ' This matches the 1000 added to RangeStart and RangeEnd just above.
                p.ValueOffset = 1000
                p.RangeStatusDecimals = 0
                p.RangeStatusDivisor = 10
                p.Render = Enums.CAPIControlType.ValuesRangeSlider
                Default_VS_Pairs_AddUpdateUtil(dv.dvRef, p)

                p = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both)
                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                p.Render_Location.Row = 5
                p.Render_Location.Column = 1
                p.Render_Location.ColumnSpan = 4
                ' Each fixed temporary entry is the plain enum value plus the same 1000 shift used
                ' by the temporary slider, so it stays inside its own band.
                p.Value = 1000 + ZW_ConstantsEnums.ZW_Thermostat_Setback_Type.Frost_Protection_Setback_Temp
                ' The same 1000 as the temporary slider's ValueOffset is used on every entry in
                ' this band.
                p.ValueOffset = 1000
                p.RangeStatusDecimals = 0
                p.RangeStatusDivisor = 10
                p.Status = "Temporary Setback Frost Protection"
                p.Render = Enums.CAPIControlType.Values
                Default_VS_Pairs_AddUpdateUtil(dv.dvRef, p)

                p = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both)
                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                p.Render_Location.Row = 6
                p.Render_Location.Column = 1
                p.Render_Location.ColumnSpan = 4
                ' Energy Saving follows the same rule: 1000 plus its plain enum value.
                p.Value = 1000 + ZW_ConstantsEnums.ZW_Thermostat_Setback_Type.Energy_Saving_Setback_Temp
                p.ValueOffset = 1000
                p.RangeStatusDecimals = 0
                p.RangeStatusDivisor = 10
                p.Status = "Temporary Setback Energy Saving Mode"
                p.Render = Enums.CAPIControlType.Values
                Default_VS_Pairs_AddUpdateUtil(dv.dvRef, p)

                ' The permanent band starts at row 7, after the temporary band's three rows.
                p = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both)
                p.PairType = VSVGPairs.VSVGPairType.Range
                p.Render_Location.Row = 7
                p.Render_Location.Column = 1
                p.Render_Location.ColumnSpan = 4
                ' The permanent band is the plain band shifted by 2000. As with the temporary
                ' band, ValueOffset must equal that shift.
                p.RangeStart = 2000 - 128 '-12.8 degrees
                p.RangeEnd = 2000 + 120 '12 degrees
                ' As with the temporary band, only the prefix changes, here to "Permanent Setback
                ' ".
                p.RangeStatusPrefix = "Permanent Setback "
                p.RangeStatusSuffix = " Degrees"
                p.IncludeValues = True
                ' 2000 matches the shift applied to RangeStart and RangeEnd just above.
                p.ValueOffset = 2000
                p.RangeStatusDecimals = 0
                p.RangeStatusDivisor = 10
                p.Render = Enums.CAPIControlType.ValuesRangeSlider
                Default_VS_Pairs_AddUpdateUtil(dv.dvRef, p)

                p = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both)
                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                p.Render_Location.Row = 8
                p.Render_Location.Column = 1
                p.Render_Location.ColumnSpan = 4
                ' Permanent fixed entries add 2000 to the plain enum value, the same rule the
                ' temporary band uses with 1000.
                p.Value = 2000 + ZW_ConstantsEnums.ZW_Thermostat_Setback_Type.Frost_Protection_Setback_Temp
                p.ValueOffset = 2000
                p.RangeStatusDecimals = 0
                p.RangeStatusDivisor = 10
                p.Status = "Permanent Setback Frost Protection"
                p.Render = Enums.CAPIControlType.Values
                Default_VS_Pairs_AddUpdateUtil(dv.dvRef, p)

                p = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both)
                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                p.Render_Location.Row = 9
                p.Render_Location.Column = 1
                p.Render_Location.ColumnSpan = 4
                p.Value = 2000 + ZW_ConstantsEnums.ZW_Thermostat_Setback_Type.Energy_Saving_Setback_Temp
                p.ValueOffset = 2000
                p.RangeStatusDecimals = 0
                p.RangeStatusDivisor = 10
                p.Status = "Permanent Setback Energy Saving Mode"
                p.Render = Enums.CAPIControlType.Values
                ' This is the ninth and last setback entry, on row 9.
                Default_VS_Pairs_AddUpdateUtil(dv.dvRef, p)
                ' Only the setback case calls MISC_Set with SHOW_VALUES, and it does so after all
                ' nine entries are registered.
                dv.MISC_Set(Enums.dvMISC.SHOW_VALUES)
                ' Returns before End Select. Select Case runs only one Case, so the setpoint case
                ' below is not reached from here either way.
                Exit Sub


            ' A setpoint gets two separate pairs. The first is Status only and covers the whole
            ' Int32 range (-2147483648 to 2147483647), so any reported setpoint falls inside it.
            ' It is shown with one decimal and the " @S@" suffix, which works together with
            ' HasScale. The second pair, the Control below, limits what a user can enter.
            ' Narrowing the status range would leave some reported values without any text.
            Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_SETPOINT
                ' Set Range in Dev Setup for acceptable at Setpoints 
                ' This is slave handler For the DevType
                p = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status) With {
                    .PairType = VSVGPairs.VSVGPairType.Range,
                    .RangeStart = -2147483648,
                    .RangeEnd = 2147483647,
                    .RangeStatusPrefix = "",
                    .RangeStatusSuffix = " @S@",
                    .IncludeValues = True,
                    .ValueOffset = 0,
                    .RangeStatusDecimals = 1,
                    .HasScale = True
                }
                ' The status pair is registered first. The Control pair below is a separate
                ' registration with its own, much narrower range.
                Default_VS_Pairs_AddUpdateUtil(dv.dvRef, p)

                ' This pair is a Control-only number box. Its limits are 40 to 90 when
                ' gGlobalTempScaleF is set and 4 to 32 otherwise. The scale flag is read only when
                ' these pairs are built, so the limits and the icon bands reflect the setting at
                ' that moment.
                p = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Control)
                ' A Range control with a start and an end, so the number box is limited to the two
                ' values chosen below.
                p.PairType = VSVGPairs.VSVGPairType.Range
                ' Row 1 spanning four columns gives the number box the full grid width, the same
                ' as the setback entries.
                p.Render_Location.Row = 1
                p.Render_Location.Column = 1
                p.Render_Location.ColumnSpan = 4
                ' gGlobalTempScaleF is read here and again for the icon bands below. Both reads
                ' happen in the same call, so the limits and icons agree unless the flag changes
                ' in between.
                If gGlobalTempScaleF = True Then
                    ' Every value from 40 to 90 °F lies between Thermometer-40 (36 to 45.99999999)
                    ' and Thermometer-90 (86 to 95.99999999). Any setpoint a user can enter
                    ' therefore shows one of those six icons.
                    p.RangeStart = 40
                    p.RangeEnd = 90
                Else
                    ' 4 °C falls in the 1.67 to 7.22 band (Thermometer-40) and 32 °C in 29.45 to
                    ' 35 (Thermometer-90). The Celsius limits reach the same six icons as the
                    ' Fahrenheit ones.
                    p.RangeStart = 4
                    p.RangeEnd = 32
                End If
                p.RangeStatusPrefix = ""
                ' The suffix, decimals and HasScale match the status pair above, so entered values
                ' and reported values are formatted alike.
                p.RangeStatusSuffix = " @S@"
                p.IncludeValues = True
                p.ValueOffset = 0
                p.RangeStatusDecimals = 1
                p.HasScale = True
                ' TextBox_Number draws a box for typing a number rather than a slider or a list.
                p.Render = Enums.CAPIControlType.TextBox_Number
                ' Device_SubType 1 tags this control as the heat setpoint and 2 tags it as the
                ' cool setpoint. Any other subtype leaves ControlUse unset, and the control has no
                ' setpoint role.
                If dv.DeviceType.Device_SubType = 1 Then
                    p.ControlUse = HomeSeerAPI.ePairControlUse._HeatSetPoint
                ElseIf dv.DeviceType.Device_SubType = 2 Then
                    p.ControlUse = HomeSeerAPI.ePairControlUse._CoolSetPoint
                End If
                ' Registered only after ControlUse is decided, so the role is already on the pair
                ' when it is handed over.
                Default_VS_Pairs_AddUpdateUtil(dv.dvRef, p)

                ' Thermometer icons cover roughly 10-degree Fahrenheit bands, each named by its
                ' middle. For example, 72 °F falls in 66 to 75.99999999 and shows Thermometer-70.
                ' Each band ends just below the start of the next, so a whole-degree or
                ' tenth-degree value matches only one band. Values below -40 or above 150.99999999
                ' match no band and get no icon.
                If gGlobalTempScaleF = True Then
                    ' Add TEXT Graphics controls So we see graphics up to 110 Fahrenheit
                    g = New HomeSeerAPI.VSVGPairs.VGPair With {
                            .PairType = VSVGPairs.VSVGPairType.Range,
                            .RangeStart = -40,
                            .RangeEnd = 5,
                            .Graphic = "/images/HomeSeer/status/Thermometer-00.png"
                    }
                    ' Thermometer-00 covers -40 to 5 inclusive, a 45-degree span, much wider than
                    ' the bands after it.
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, g)
                    g = New HomeSeerAPI.VSVGPairs.VGPair With {
                            .PairType = VSVGPairs.VSVGPairType.Range,
                            .RangeStart = 5.00000001,
                            .RangeEnd = 15.99999999,
                            .Graphic = "/images/HomeSeer/status/Thermometer-10.png"
                    }
                    ' Starts just above 5, so 5 itself stays in the 00 band and 5.1 falls here.
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, g)
                    g = New HomeSeerAPI.VSVGPairs.VGPair With {
                            .PairType = VSVGPairs.VSVGPairType.Range,
                            .RangeStart = 16,
                            .RangeEnd = 25.99999999,
                            .Graphic = "/images/HomeSeer/status/Thermometer-20.png"
                    }
                    ' From here up to 95.99999999, each band starts on a whole number ending in 6
                    ' and stops just below the next whole number ending in 6.
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, g)
                    g = New HomeSeerAPI.VSVGPairs.VGPair With {
                            .PairType = VSVGPairs.VSVGPairType.Range,
                            .RangeStart = 26,
                            .RangeEnd = 35.99999999,
                            .Graphic = "/images/HomeSeer/status/Thermometer-30.png"
                    }
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, g)
                    g = New HomeSeerAPI.VSVGPairs.VGPair With {
                            .PairType = VSVGPairs.VSVGPairType.Range,
                            .RangeStart = 36,
                            .RangeEnd = 45.99999999,
                            .Graphic = "/images/HomeSeer/status/Thermometer-40.png"
                    }
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, g)
                    g = New HomeSeerAPI.VSVGPairs.VGPair With {
                            .PairType = VSVGPairs.VSVGPairType.Range,
                            .RangeStart = 46,
                            .RangeEnd = 55.99999999,
                            .Graphic = "/images/HomeSeer/status/Thermometer-50.png"
                    }
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, g)
                    g = New HomeSeerAPI.VSVGPairs.VGPair With {
                            .PairType = VSVGPairs.VSVGPairType.Range,
                            .RangeStart = 56,
                            .RangeEnd = 65.99999999,
                            .Graphic = "/images/HomeSeer/status/Thermometer-60.png"
                    }
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, g)
                    g = New HomeSeerAPI.VSVGPairs.VGPair With {
                            .PairType = VSVGPairs.VSVGPairType.Range,
                            .RangeStart = 66,
                            .RangeEnd = 75.99999999,
                            .Graphic = "/images/HomeSeer/status/Thermometer-70.png"
                    }
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, g)
                    g = New HomeSeerAPI.VSVGPairs.VGPair With {
                            .PairType = VSVGPairs.VSVGPairType.Range,
                            .RangeStart = 76,
                            .RangeEnd = 85.99999999,
                            .Graphic = "/images/HomeSeer/status/Thermometer-80.png"
                    }
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, g)
                    g = New HomeSeerAPI.VSVGPairs.VGPair With {
                            .PairType = VSVGPairs.VSVGPairType.Range,
                            .RangeStart = 86,
                            .RangeEnd = 95.99999999,
                            .Graphic = "/images/HomeSeer/status/Thermometer-90.png"
                    }
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, g)
                    ' This band runs from 96 to just under 105, nine degrees wide, because the
                    ' next band starts at 105.
                    g = New HomeSeerAPI.VSVGPairs.VGPair With {
                            .PairType = VSVGPairs.VSVGPairType.Range,
                            .RangeStart = 96,
                            .RangeEnd = 104.99999999,
                            .Graphic = "/images/HomeSeer/status/Thermometer-100.png"
                    }
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, g)
                    ' The last Fahrenheit band is much wider, 105 to 150.99999999, so 110 and 140
                    ' show the same icon.
                    g = New HomeSeerAPI.VSVGPairs.VGPair With {
                            .PairType = VSVGPairs.VSVGPairType.Range,
                            .RangeStart = 105,
                            .RangeEnd = 150.99999999,
                            .Graphic = "/images/HomeSeer/status/Thermometer-110.png"
                    }
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, g)
                Else
                    ' The Celsius bands use the Fahrenheit band boundaries converted to Celsius,
                    ' so up to 35 °C a setpoint shows the same thermometer in either scale. The
                    ' conversions are: 5 °F = -15 °C, 15 °F ≈ -9.44 °C, 25 °F ≈ -3.9 °C, 35 °F ≈
                    ' 1.67 °C, 45 °F ≈ 7.22 °C, 55 °F ≈ 12.78 °C, 65 °F ≈ 18.33 °C, 75 °F ≈ 23.89
                    ' °C, 85 °F ≈ 29.44 °C and 95 °F = 35 °C. For example, 21 °C falls in 18.34 to
                    ' 23.88 and shows Thermometer-70, the same icon as 70 °F (about 21.1 °C).
                    ' Above 35 °C the bands are simply 35 to 40 and 40 to 75. Values below -45 or
                    ' above 75 match no band and get no thermometer icon.
                    g = New HomeSeerAPI.VSVGPairs.VGPair With {
                            .PairType = VSVGPairs.VSVGPairType.Range,
                            .RangeStart = -45,
                            .RangeEnd = -15,
                            .Graphic = "/images/HomeSeer/status/Thermometer-00.png"
                    }
                    ' -15 belongs to this band, since the next one starts at -14.999999.
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, g)
                    g = New HomeSeerAPI.VSVGPairs.VGPair With {
                            .PairType = VSVGPairs.VSVGPairType.Range,
                            .RangeStart = -14.999999,
                            .RangeEnd = -9.44,
                            .Graphic = "/images/HomeSeer/status/Thermometer-10.png"
                    }
                    ' -9.44 is the top of this band. -9.4 lies above -9.43999999, so it falls into
                    ' the next band.
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, g)
                    g = New HomeSeerAPI.VSVGPairs.VGPair With {
                            .PairType = VSVGPairs.VSVGPairType.Range,
                            .RangeStart = -9.43999999,
                            .RangeEnd = -3.88,
                            .Graphic = "/images/HomeSeer/status/Thermometer-20.png"
                    }
                    ' -3.9 is at or below -3.88 and stays here, while -3.8 moves on to
                    ' Thermometer-30.
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, g)
                    g = New HomeSeerAPI.VSVGPairs.VGPair With {
                            .PairType = VSVGPairs.VSVGPairType.Range,
                            .RangeStart = -3.8799999,
                            .RangeEnd = 1.66,
                            .Graphic = "/images/HomeSeer/status/Thermometer-30.png"
                    }
                    ' 1.6 is the last tenth-degree value in this band. 1.7 starts the
                    ' Thermometer-40 band.
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, g)
                    g = New HomeSeerAPI.VSVGPairs.VGPair With {
                            .PairType = VSVGPairs.VSVGPairType.Range,
                            .RangeStart = 1.67,
                            .RangeEnd = 7.22,
                            .Graphic = "/images/HomeSeer/status/Thermometer-40.png"
                    }
                    ' 7.2 stays here, and 7.3 goes to the Thermometer-50 band, which starts at
                    ' 7.23.
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, g)
                    g = New HomeSeerAPI.VSVGPairs.VGPair With {
                            .PairType = VSVGPairs.VSVGPairType.Range,
                            .RangeStart = 7.23,
                            .RangeEnd = 12.77,
                            .Graphic = "/images/HomeSeer/status/Thermometer-50.png"
                    }
                    ' 12.7 stays here. 12.8 is at or above 12.78, so it starts Thermometer-60.
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, g)
                    g = New HomeSeerAPI.VSVGPairs.VGPair With {
                            .PairType = VSVGPairs.VSVGPairType.Range,
                            .RangeStart = 12.78,
                            .RangeEnd = 18.33,
                            .Graphic = "/images/HomeSeer/status/Thermometer-60.png"
                    }
                    ' 18.3 stays here, and 18.4 starts the Thermometer-70 band.
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, g)
                    g = New HomeSeerAPI.VSVGPairs.VGPair With {
                            .PairType = VSVGPairs.VSVGPairType.Range,
                            .RangeStart = 18.34,
                            .RangeEnd = 23.88,
                            .Graphic = "/images/HomeSeer/status/Thermometer-70.png"
                    }
                    ' 23.8 stays here, and 23.9 starts the Thermometer-80 band.
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, g)
                    g = New HomeSeerAPI.VSVGPairs.VGPair With {
                            .PairType = VSVGPairs.VSVGPairType.Range,
                            .RangeStart = 23.89,
                            .RangeEnd = 29.44,
                            .Graphic = "/images/HomeSeer/status/Thermometer-80.png"
                    }
                    ' 29.4 stays here, and 29.5 starts the Thermometer-90 band.
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, g)
                    g = New HomeSeerAPI.VSVGPairs.VGPair With {
                            .PairType = VSVGPairs.VSVGPairType.Range,
                            .RangeStart = 29.45,
                            .RangeEnd = 35,
                            .Graphic = "/images/HomeSeer/status/Thermometer-90.png"
                    }
                    ' 35 is the last value of the 90 band, the Celsius match for 95 °F.
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, g)
                    g = New HomeSeerAPI.VSVGPairs.VGPair With {
                            .PairType = VSVGPairs.VSVGPairType.Range,
                            .RangeStart = 35.0000001,
                            .RangeEnd = 40,
                            .Graphic = "/images/HomeSeer/status/Thermometer-100.png"
                    }
                    ' 36 °C and 40 °C both show Thermometer-100, and 40.1 moves on to
                    ' Thermometer-110.
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, g)
                    g = New HomeSeerAPI.VSVGPairs.VGPair With {
                            .PairType = VSVGPairs.VSVGPairType.Range,
                            .RangeStart = 40.0000001,
                            .RangeEnd = 75,
                            .Graphic = "/images/HomeSeer/status/Thermometer-110.png"
                    }
                    ' The Celsius control tops out at 32, so this band and the one above are
                    ' reached only by values the device itself reports.
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, g)
                End If
        End Select

        ' This final Exit Sub is reached by the fan mode, fan state, thermostat mode and setpoint
        ' cases, and by any command class that matches no Case.
        Exit Sub
        ' End 92 VSVG Pairs

    End Sub

#End Region

#End Region


End Class

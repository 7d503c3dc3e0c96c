' Builds the HTML table rows of the Z-Wave settings page for Aeon Labs meters, switches, dimmers
' and multi-sensors, choosing blocks by model checks and by whether the device reports the METER
' command class. Every setting follows the same sequence: read one configuration parameter into
' current_parm_val (or skip the read), append a description row, append a row with a Set button
' and a control filled from the read value, append a red warning row when the read failed or
' post_error is set, then flip iTR. Because current_parm_val and ret are reused, each block must
' do its own read before building its control. Meter parameter rows come from the
' ModDevice_ZWave_AeonLabs_MeterParms helpers, which receive the same shared arguments.
Imports Scheduler
Imports HomeSeerAPI

Imports Zensys.ZWave
Imports Zensys.ZWave.Libraries
Imports Zensys.ZWave.Transactions.Constants
Imports Zensys.ZWave.CommandClasses
Imports Zensys.ZWave.Transactions


Partial Public Class WebCode_Settings
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder



    ''' <summary>
    ''' Appends the configuration rows for Aeon Labs devices to st. current_parm_val is scratch
    ''' space that each CONFIGURATION_GET overwrites. DidConfig is set True whenever a model block
    ''' matches. When SkipDeviceReads is True no device is queried and every setting is treated as not
    ''' answering. post_error forces the warning row even after a successful read.
    ''' </summary>
    Private Sub ModDevice_ZWave_AeonLabs(ByRef zd As clsZWaveDevice, ByRef zNet As clsZWNetwork_V3dot0, ByRef st As System.Text.StringBuilder, ByRef current_parm_val As Integer, ByRef post_error As Boolean, ByRef DidConfig As Boolean, ByVal PageName As String, Optional ByVal SkipDeviceReads As Boolean = False)
        ' Holds the outcome of the most recent CONFIGURATION_GET (or False when reads are
        ' skipped), and decides both whether a control is drawn and whether the warning row
        ' follows.
        Dim ret As Boolean
        Dim bt2 As clsJQuery.jqButton = Nothing
        Dim dl As clsJQuery.jqDropList = Nothing
        Dim retByte As Byte

        ' AEON Home Energy Meter Gen1 / Gen2
        If clsZwave.IsAEONHomeEnergyMeterG1(zd) Or clsZwave.IsAEONHomeEnergyMeterG2(zd) Then
            DidConfig = True


            If clsZwave.IsAEONHomeEnergyMeterG1(zd) Then
                ' SkipDeviceReads skips the round trip to the device. ret False then hides the control and
                ' shows the warning.
                If SkipDeviceReads = True Then
                    ret = False
                Else
                    ' Reads parameter 1 into current_parm_val. The value is only trusted when ret
                    ' is True.
                    ret = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 1, current_parm_val, retByte, zd.ZWData.CommandClass_Instance)
                End If

                ' The full-width description cell (span 8) comes first. The control cells that
                ' follow make up the second row.
                st.Append(HTML_StartRow())
                st.Append(HTML_StartCell("tablecell", 8))
                st.Append("This setting determines the voltage being used in the electrical system.")
                st.Append("</td>")
                st.Append("</tr>" & vbNewLine)

                st.Append(HTML_StartCell("tablecell", 1))
                ' The button is emitted even when the read fails, so Set appears with no drop list
                ' beside it. Its id and the drop list id share the aeonhem_volt stem.
                bt2 = New clsJQuery.jqButton("set_aeonhem_volt", "Set", PageName, True)
                st.Append(bt2.Build())
                st.Append("</td>")
                st.Append(HTML_StartCell("tablecell", 3))
                dl = New clsJQuery.jqDropList("aeonhem_volt", PageName, False)
                If (ret = True) Then
                    ' "Unknown" submits 120 and is always added with the selected flag. The two
                    ' real options get the flag only when the read value matches exactly, e.g. a
                    ' read of 240 flags "240 Volts".
                    dl.AddItem("Unknown", "120", True)
                    dl.AddItem("120 Volts", "120", IIf(current_parm_val = 120, True, False))
                    dl.AddItem("240 Volts", "240", IIf(current_parm_val = 240, True, False))
                    st.Append("Voltage:")
                    st.Append(dl.Build)
                End If

                st.Append("</td>")
                st.Append("</tr>" & vbNewLine)

                ' The warning shows when the device did not answer, or when the caller passed
                ' post_error to report a failed earlier operation.
                If ((ret = False) Or (post_error = True)) Then
                    st.Append(HTML_StartRow())
                    st.Append(HTML_StartCell("tablecell", 8))
                    st.Append("<font color=""#FF0000"">No response from the device.  Please make sure the device is powered and operating properly.</font>")
                    st.Append("</td>")
                    st.Append("</tr>" & vbNewLine)
                End If

                ' iTR flips once per setting block, so its parity follows the number of settings
                ' emitted.
                iTR = iTR Xor 1
            End If

        End If

        ' This check is independent of the model checks above and below, so a device can get both
        ' a model block and the meter rows. Both branches call the 101–103 helper, and every METER
        ' device then also gets the 111–113 rows.
        If zd.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_METER) = True Then ' 0x32 METER

            If clsZwave.IsAEONEnergyPowerStrip(zd) Then ' AEON ENergy Strip 
                ModDevice_ZWave_AeonLabs_MeterParms_101_103(zd, zNet, st, current_parm_val, post_error, DidConfig, PageName, SkipDeviceReads)
            Else

                ModDevice_ZWave_AeonLabs_MeterParms_101_103(zd, zNet, st, current_parm_val, post_error, DidConfig, PageName, SkipDeviceReads)
            End If
            ModDevice_ZWave_AeonLabs_MeterParms_111_113(zd, zNet, st, current_parm_val, post_error, DidConfig, PageName, SkipDeviceReads)

        End If

        ' Switch and dimmer models get two settings: parameter 80 for status notifications and
        ' parameter 81 for the LED mode.
        If clsZwave.IsAEONMicroEnergySwitch(zd) Or clsZwave.IsAEONEnergyHDSwitch(zd) Or clsZwave.IsAEONSmartSwitch6(zd) Or clsZwave.IsAEONSmartDimmer6(zd) Then

            DidConfig = True

            If SkipDeviceReads = True Then
                ret = False
            Else
                ' Parameter 80 holds the notification setting.
                ret = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 80, current_parm_val, retByte, zd.ZWData.CommandClass_Instance)
            End If

            st.Append(HTML_StartRow())
            st.Append(HTML_StartCell("tablecell", 8))
            st.Append("This setting determines whether automatic notifications of switch status changes will take place.")
            st.Append("</td>")
            st.Append("</tr>" & vbNewLine)

            st.Append(HTML_StartCell("tablecell", 1))
            bt2 = New clsJQuery.jqButton("set_aeonsew_notify", "Set", PageName, True)
            st.Append(bt2.Build())
            st.Append("</td>")
            st.Append(HTML_StartCell("tablecell", 3))
            If ret = True Then
                ' Negative reads are clamped to 0 before option matching, e.g. -1 becomes 0 and
                ' only the always-flagged "Disabled" option is marked.
                If current_parm_val < 0 Then current_parm_val = 0
                dl = New clsJQuery.jqDropList("aeonsew_notify", PageName, False)
                dl.AddItem("Disabled", "0", True)
                ' "Enabled" submits 2, not 1, and is flagged only when the device reports exactly
                ' 2.
                dl.AddItem("Enabled", "2", IIf(current_parm_val = 2, True, False))
                st.Append("Notification:")
                st.Append(dl.Build)
            End If

            st.Append("</td>")
            st.Append("</tr>" & vbNewLine)

            If ((ret = False) Or (post_error = True)) Then
                st.Append(HTML_StartRow())
                st.Append(HTML_StartCell("tablecell", 8))
                st.Append("<font color=""#FF0000"">No response from the device.  Please make sure the device is powered and operating properly.</font>")
                st.Append("</td>")
                st.Append("</tr>" & vbNewLine)
            End If

            iTR = iTR Xor 1

            ' GET CURRENT VALUE OF LED MODE setting
            If SkipDeviceReads = True Then
                ret = False
            Else
                ' Parameter 81 is the LED mode. It overwrites the notification value left in
                ' current_parm_val.
                ret = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 81, current_parm_val, retByte, zd.ZWData.CommandClass_Instance)
            End If

            st.Append(HTML_StartRow())
            st.Append(HTML_StartCell("tablecell", 8))
            st.Append("This setting determines the function of the color LED")
            st.Append("</td>")
            st.Append("</tr>" & vbNewLine)

            st.Append(HTML_StartCell("tablecell", 1))
            bt2 = New clsJQuery.jqButton("set_aeon_ledmode", "Set", PageName, True)
            st.Append(bt2.Build())
            st.Append("</td>")
            st.Append(HTML_StartCell("tablecell", 3))
            If ret = True Then
                If current_parm_val < 0 Then current_parm_val = 0
                dl = New clsJQuery.jqDropList("aeon_ledmode", PageName, False)
                ' Values 0, 1 and 2 map to the three modes. Any other non-negative value flags
                ' only the always-flagged "Energy Mode" entry.
                dl.AddItem("Energy Mode", "0", True)
                dl.AddItem("Load State Mode", "1", IIf(current_parm_val = 1, True, False))
                dl.AddItem("Night Light Mode", "2", IIf(current_parm_val = 2, True, False))
                st.Append("LED Mode:")
                st.Append(dl.Build)
            End If

            st.Append("</td>")
            st.Append("</tr>" & vbNewLine)

            If ((ret = False) Or (post_error = True)) Then
                st.Append(HTML_StartRow())
                st.Append(HTML_StartCell("tablecell", 8))
                st.Append("<font color=""#FF0000"">No response from the device.  Please make sure the device is powered and operating properly.</font>")
                st.Append("</td>")
                st.Append("</tr>" & vbNewLine)
            End If

            iTR = iTR Xor 1

        ElseIf (zd.ZWRoot.Manufacturer_Prod_Type = 2) And (zd.ZWRoot.Manufacturer_Prod_ID = 5) _
            Or (zd.ZWRoot.Manufacturer_Prod_Type = 2) And (zd.ZWRoot.Manufacturer_Prod_ID = 100) _
            Or (zd.ZWRoot.Manufacturer_Prod_Type = 2) And (zd.ZWRoot.Manufacturer_Prod_ID = 74) _
            Or (zd.ZWRoot.Manufacturer_Prod_Type = 258) And (zd.ZWRoot.Manufacturer_Prod_ID = 74) _
            Or (zd.ZWRoot.Manufacturer_Prod_Type = 258) And (zd.ZWRoot.Manufacturer_Prod_ID = 100) Then

            ' Reached for product type 2 with IDs 5, 74 or 100, and type 258 with IDs 74 or 100.
            ' In VB, And binds tighter than Or, so each continuation line is one type/ID pair.
            DidConfig = True


            ' GET CURRENT VALUE OF Motion Sensor enable setting
            If SkipDeviceReads = True Then
                ret = False
            Else
                ' Parameter 4 is the motion detector enable setting.
                ret = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 4, current_parm_val, retByte, zd.ZWData.CommandClass_Instance)
            End If

            st.Append(HTML_StartRow())
            st.Append(HTML_StartCell("tablecell", 8))
            st.Append("This setting determines whether the motion detector is enabled or disabled.")
            st.Append("</td>")
            st.Append("</tr>" & vbNewLine)

            st.Append(HTML_StartCell("tablecell", 1))
            bt2 = New clsJQuery.jqButton("set_aeonms_sensor", "Set", PageName, True)
            st.Append(bt2.Build())
            st.Append("</td>")
            st.Append(HTML_StartCell("tablecell", 3))
            If ret = True Then
                ' The raw read passes through CITB before the clamp and the comparison against 1.
                current_parm_val = CITB(current_parm_val)
                If current_parm_val < 0 Then current_parm_val = 0

                dl = New clsJQuery.jqDropList("aeonms_sensor", PageName, False)
                ' "Disabled" is flagged for every value other than 1, so only an exact 1 shows the
                ' sensor as enabled.
                dl.AddItem("Disabled", "0", IIf(current_parm_val <> 1, True, False))
                dl.AddItem("Enabled", "1", IIf(current_parm_val = 1, True, False))
                st.Append("Motion Sensor:")
                st.Append(dl.Build)
            End If

            st.Append("</td>")
            st.Append("</tr>" & vbNewLine)

            If ((ret = False) Or (post_error = True)) Then
                st.Append(HTML_StartRow())
                st.Append(HTML_StartCell("tablecell", 8))
                st.Append("<font color=""#FF0000"">No response from the device.  Please make sure the device is powered and operating properly.</font>")
                st.Append("</td>")
                st.Append("</tr>" & vbNewLine)
            End If

            iTR = iTR Xor 1

            ' GET CURRENT VALUE OF Motion Sensor Timeout
            If SkipDeviceReads = True Then
                ret = False
            Else
                ' Parameter 3 is the no-motion timeout, in seconds.
                ret = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 3, current_parm_val, retByte, zd.ZWData.CommandClass_Instance)
            End If

            st.Append(HTML_StartRow())
            st.Append(HTML_StartCell("tablecell", 8))
            st.Append("This setting determines how long after motion is detected before the no-motion (Off) signal is sent.")
            st.Append("<br>" & vbNewLine & "Values over 255 will be rounded UP to the nearest minute.  e.g. 500 = 8.33 minutes, which will result in 9 minutes.")
            st.Append("</td>")
            st.Append("</tr>" & vbNewLine)

            st.Append(HTML_StartCell("tablecell", 1))
            st.Append(FormButton("set_aeonms_time", "Set", PageName, True))
            st.Append("</td>")
            st.Append(HTML_StartCell("tablecell", 3))
            If ret = True Then
                If current_parm_val < 0 Then current_parm_val = 0

                Dim timeoutText As String = ""
                ' Values below 256 are shown as seconds. From 256 up the label shows minutes
                ' rounded up. For example, 500 Mod 60 is 20, so 500 \ 60 + 1 gives 9 minutes,
                ' while 600 divides evenly and gives 10.
                If current_parm_val < 256 Then
                    timeoutText = current_parm_val.ToString & " seconds"
                Else
                    Dim timeoutMinutes As Integer
                    If current_parm_val Mod 60 = 0 Then
                        ' The division is exact in this branch, so assigning the / result to an
                        ' Integer loses nothing.
                        timeoutMinutes = current_parm_val / 60
                    Else
                        timeoutMinutes = (current_parm_val \ 60) + 1
                    End If
                    timeoutText = timeoutMinutes.ToString & " minutes"
                End If

                ' The text box is pre-filled with the raw seconds value. Only the label carries
                ' the converted minutes text.
                st.Append(FormTextBox("Motion timeout (seconds): (Current Value = " & timeoutText & ")", "aeonms_time", current_parm_val.ToString, 3, PageName, False))
            End If

            st.Append("</td>")
            st.Append("</tr>" & vbNewLine)

            If ((ret = False) Or (post_error = True)) Then
                st.Append(HTML_StartRow())
                st.Append(HTML_StartCell("tablecell", 8))
                st.Append("<font color=""#FF0000"">No response from the device.  Please make sure the device is powered and operating properly.</font>")
                st.Append("</td>")
                st.Append("</tr>" & vbNewLine)
            End If

            iTR = iTR Xor 1


            ' GET CURRENT VALUES of sensor aggregation (which sensors are sending their reports to each group)
            For AS_grp As Integer = 101 To 103

                ' Parameters 101–103 each hold a report bitmask for one association group.
                ' Subtracting 100 gives groups 1–3, which are used in the button ids and the
                ' checkbox names such as AS1_128.
                If SkipDeviceReads = True Then
                    ret = False
                Else
                    ' The read uses the loop variable as the parameter number, so each group
                    ' overwrites current_parm_val in turn.
                    ret = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, AS_grp, current_parm_val, retByte, zd.ZWData.CommandClass_Instance)
                End If

                st.Append(HTML_StartRow())
                st.Append(HTML_StartCell("tablecell", 8))
                st.Append("This setting denotes which data values are sent to the devices in group " & (AS_grp - 100).ToString & ".")
                st.Append("</td>")
                st.Append("</tr>" & vbNewLine)

                st.Append(HTML_StartCell("tablecell", 1))
                st.Append(FormButton("set_aeonhem_group_" & (AS_grp - 100).ToString, "Set", PageName, True))
                st.Append("</td>")

                st.Append(HTML_StartCell("tablecell", 3))
                If ret = True Then

                    ' Each checkbox is checked when its bit is set in the mask, e.g. 225 = 128 +
                    ' 64 + 32 + 1 checks luminance, humidity, temperature and battery. The
                    ' checkbox value is that bit's number.
                    st.Append(FormCheckBox("Luminance (Lux)", "AS" & (AS_grp - 100).ToString & "_128", "128",
                   IIf(((current_parm_val And 128) <> 0), True, False), False) & vbNewLine)


                    st.Append(FormCheckBox("Humidity (%)", "AS" & (AS_grp - 100).ToString & "_64", "64",
                        IIf(((current_parm_val And 64) <> 0), True, False), False) & vbNewLine)

                    st.Append(FormCheckBox("Temperature (F/C)", "AS" & (AS_grp - 100).ToString & "_32", "32",
                        IIf(((current_parm_val And 32) <> 0), True, False), False) & vbNewLine)

                    st.Append(FormCheckBox("Battery (%)", "AS" & (AS_grp - 100).ToString & "_1", "1",
                        IIf(((current_parm_val And 1) <> 0), True, False), False) & vbNewLine)

                    ' Additional options for model 100 only
                    If ((zd.ZWRoot.Manufacturer_Prod_Type = 258) Or (zd.ZWRoot.Manufacturer_Prod_Type = 2)) And (zd.ZWRoot.Manufacturer_Prod_ID = 100) Then

                        ' Bit 16 (ultraviolet) is offered only for product ID 100 with type 2 or
                        ' 258. On the other models in this block, a set 16 bit shows no checkbox.
                        st.Append(FormCheckBox("Ultraviolet (Index)", "AS" & (AS_grp - 100).ToString & "_16", "16",
                            IIf(((current_parm_val And 16) <> 0), True, False), False) & vbNewLine)
                    End If
                Else
                    ' A failed read leaves the control cell with a non-breaking space instead of
                    ' checkboxes.
                    st.Append(AddNBSP(1))
                End If
                st.Append("</td>")
                st.Append("</tr>" & vbNewLine)

                ' The warning is emitted per group, so three failed reads give three warning rows.
                If ((ret = False) Or (post_error = True)) Then
                    st.Append(HTML_StartRow())
                    st.Append(HTML_StartCell("tablecell", 8))
                    st.Append("<font color=""#FF0000"">No response from the device.  Please make sure the device is powered and operating properly.</font>")
                    st.Append("</td>")
                    st.Append("</tr>" & vbNewLine)
                End If

                iTR = iTR Xor 1

            Next


            ' After the three group rows, these sensor models also get the 111–113 parameter rows
            ' from the shared helper, with the same scratch value and flags.
            ModDevice_ZWave_AeonLabs_MeterParms_111_113(zd, zNet, st, current_parm_val, post_error, DidConfig, PageName, SkipDeviceReads)

        End If

    End Sub


End Class

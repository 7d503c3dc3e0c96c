' Builds settings-page HTML rows for Aeon Labs metering devices by reading Z-Wave configuration
' parameters and appending table markup to a shared StringBuilder. One method covers which meter
' values each of association groups 1 to 3 receives (parameters 101 to 103), a "report only on
' change" flag (parameter 90 or 3, depending on device family) and a reset-groups row. The other
' covers the report interval of each group (parameters 111 to 113) and a reset-times row. Both
' read each parameter into the ByRef current_parm_val, render inputs only when the read succeeded,
' and add a red warning row after a failed read or when the caller passes post_error. Each
' rendered group row and each reset row flips iTR with Xor 1.
Option Strict Off
Option Explicit On

Imports System.OperatingSystem
Imports Scheduler
Imports System.Text
Imports System.Web

Imports Scheduler.clsJQuery
Imports HomeSeerAPI
Imports System.Web.HttpUtility
Imports System.Threading.Thread
Imports Zensys.ZWave.Xml
Imports Zensys.ZWave
Imports Zensys.ZWave.Enums
Imports <xmlns:HS="uri:schemas-homeseer-com:ping-ver1-00">
Imports System.Web.Script.Serialization
Imports Zensys.ZWave.CommandClasses


Partial Public Class WebCode_Settings
    Inherits clsPageBuilder

    '*** Partial Subs Go In Here ***


    Private Sub ModDevice_ZWave_AeonLabs_MeterParms_101_103(ByRef zd As clsZWaveDevice, ByRef zNet As clsZWNetwork_V3dot0, ByRef st As StringBuilder, ByRef current_parm_val As Integer, ByRef post_error As Boolean, ByRef DidConfig As Boolean, ByVal PageName As String, Optional ByVal SkipDeviceReads As Boolean = False)

        'Maps to Manual Pg. 36 (07/21/14)

        Dim my_button As clsJQuery.jqButton = Nothing
        Dim my_jqrop As clsJQuery.jqDropList = Nothing
        Dim api_success As Boolean

        ' Devices without the meter command class get no rows at all. The method returns before
        ' anything is appended and before iTR is touched.
        If zd.ZWRoot.CheckClass(CommandClasses.Types.COMMAND_CLASS_METER) = False Then Exit Sub

        ' param_size receives the size reported by each configuration read. Nothing in this method
        ' uses it afterwards.
        Dim param_size As Byte

        ' Parameters 101, 102 and 103 map to groups 1, 2 and 3 by subtracting 100. For example,
        ' 102 gives group 2, the button id "set_aeonhem_group_2" and checkbox names that start
        ' with "AS2_".
        For item As Integer = 101 To 103

            '-------------------------------
            'Reports
            If SkipDeviceReads = False Then
                ' On success the parameter value lands in current_parm_val, and the checkboxes
                ' below test it bit by bit. Because current_parm_val is ByRef, the caller sees the
                ' last value read when the method returns.
                api_success = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, item, current_parm_val, param_size, zd.ZWData.CommandClass_Instance)
            Else
                ' With SkipDeviceReads set, the device is never queried. The checkboxes are left out and the
                ' no-response warning is always shown.
                api_success = False
            End If

            ' Each group adds a description row and then a row with the Set button cell and a cell
            ' for the checkbox or the placeholder.
            st.Append(Web_UI_Util.HTML_StartRow())

            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
            st.Append("This setting denotes which data values are sent to the devices in group " & (item - 100).ToString & ".")
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
            ' The button id carries the group number, so each group's Set button can be told apart
            ' when the page posts back.
            my_button = New clsJQuery.jqButton("set_aeonhem_group_" & (item - 100).ToString, "Set", PageName, True)
            st.Append(my_button.Build)
            st.Append("</td>")

            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))
            ' The first branch covers the switch, dimmer and power strip models, and the ElseIf
            ' covers both Home Energy Meter generations. A device that matches neither branch gets
            ' an empty checkbox cell, but the warning logic below still runs.
            If clsZwave.IsAEONMicroEnergySwitch(zd) Or clsZwave.IsAEONEnergyPowerStrip(zd) Or clsZwave.IsAEONEnergyHDSwitch(zd) Or clsZwave.IsAEONSmartSwitch6(zd) Or clsZwave.IsAEONSmartDimmer6(zd) Or clsZwave.IsAEONSmartDimmer6(zd) Then
                If api_success = True Then
                    ' These three models get four boxes, each tied to one low bit. For example,
                    ' current_parm_val = 12 (8 + 4) checks kWh and W and leaves A and V unchecked.
                    If clsZwave.IsAEONMicroEnergySwitchG2(zd) Or clsZwave.IsAEONEnergyHDSwitch(zd) Or clsZwave.IsAEONSmartSwitch6(zd) Then
                        'ZW0900A
                        st.Append(Web_UI_Util.FormCheckBox("Meter (kWh)", "AS" & (item - 100).ToString & "_kW_T", "8", Util.IIf((current_parm_val And 8) <> 0, True, False), False) & vbCrLf)
                        st.Append(Web_UI_Util.FormCheckBox("Meter (W)", "AS" & (item - 100).ToString & "_W_T", "4", Util.IIf((current_parm_val And 4) <> 0, True, False), False) & vbCrLf)
                        st.Append(Web_UI_Util.FormCheckBox("Meter (A)", "AS" & (item - 100).ToString & "_A", "2", Util.IIf((current_parm_val And 2) <> 0, True, False), False) & vbCrLf)
                        st.Append(Web_UI_Util.FormCheckBox("Meter (V)", "AS" & (item - 100).ToString & "_V", "1", Util.IIf((current_parm_val And 1) <> 0, True, False), False) & vbCrLf)
                    Else
                        'ZW31x/32x
                        If clsZwave.IsAEONEnergyPowerStrip(zd) Then
                            ' Power strip rows use bit 2 for kWh. For W, the check reads bit &H200
                            ' in group 1 and bit 32 in groups 2 and 3, so a group-1 value of &H202
                            ' checks both boxes.
                            st.Append(Web_UI_Util.FormCheckBox("Meter (kWh)", "AS" & (item - 100).ToString & "_kW_T", "2", Util.IIf((current_parm_val And 2) <> 0, True, False), False) & vbCrLf)
                            ' The Set of group 1 sends the W box's 32 as &H7E00, groups 2 and 3 send 32 as it is.
                            st.Append(Web_UI_Util.FormCheckBox("Meter (W)", "AS" & (item - 100).ToString & "_W_T", "32", Util.IIf((current_parm_val And If(item = 101, &H200, 32)) <> 0, True, False), False) & vbCrLf)
                        Else
                            ' Any remaining model in the first family takes this branch and offers
                            ' only kWh (bit 8) and W (bit 4), with no A or V boxes.
                            st.Append(Web_UI_Util.FormCheckBox("Meter (kWh)", "AS" & (item - 100).ToString & "_kW_T", "8", Util.IIf((current_parm_val And 8) <> 0, True, False), False) & vbCrLf)
                            st.Append(Web_UI_Util.FormCheckBox("Meter (W)", "AS" & (item - 100).ToString & "_W_T", "4", Util.IIf((current_parm_val And 4) <> 0, True, False), False) & vbCrLf)
                        End If
                    End If
                Else
                    ' After a failed read, the cell gets a single non-breaking space instead of
                    ' checkboxes, and the warning row below explains why.
                    st.Append(Web_UI_Util.AddNBSP(1))
                End If
            ElseIf clsZwave.IsAEONHomeEnergyMeterG1(zd) Or clsZwave.IsAEONHomeEnergyMeterG2(zd) Then
                If api_success = True Then
                    If clsZwave.IsAEONHomeEnergyMeterG2(zd) Then
                        ' Only second-generation meters add the per-clamp current and voltage
                        ' boxes. Each checkbox value is the decimal string of its bit, so &H100000
                        ' is posted as "1048576".
                        st.Append(Web_UI_Util.FormCheckBox("Meter (A) Clamp 2", "AS" & (item - 100).ToString & "_A_2", Convert.ToInt32(&H100000).ToString, Util.IIf((current_parm_val And &H100000) <> 0, True, False), False) & vbCrLf)
                        st.Append(Web_UI_Util.FormCheckBox("Meter (A) Clamp 1", "AS" & (item - 100).ToString & "_A_1", Convert.ToInt32(&H80000).ToString, Util.IIf((current_parm_val And &H80000) <> 0, True, False), False) & vbCrLf)
                        st.Append("<br>" & vbCrLf & vbCrLf)
                        st.Append(Web_UI_Util.FormCheckBox("Meter (V) Clamp 2", "AS" & (item - 100).ToString & "_V_2", Convert.ToInt32(&H20000).ToString, Util.IIf((current_parm_val And &H20000) <> 0, True, False), False) & vbCrLf)
                        st.Append(Web_UI_Util.FormCheckBox("Meter (V) Clamp 1", "AS" & (item - 100).ToString & "_V_1", Convert.ToInt32(&H10000).ToString, Util.IIf((current_parm_val And &H10000) <> 0, True, False), False) & vbCrLf)
                        st.Append("<br>" & vbCrLf & vbCrLf)
                    End If
                    ' Both meter generations show kWh and W per clamp. For example, a value of
                    ' &H900 checks "kWh Clamp 1" (&H800) and "W Clamp 1" (&H100) and leaves the
                    ' Clamp 2 boxes unchecked.
                    st.Append(Web_UI_Util.FormCheckBox("Meter (kWh) Clamp 2", "AS" & (item - 100).ToString & "_kW_2", Convert.ToInt32(&H1000).ToString, Util.IIf((current_parm_val And &H1000) <> 0, True, False), False) & vbCrLf)
                    st.Append(Web_UI_Util.FormCheckBox("Meter (kWh) Clamp 1", "AS" & (item - 100).ToString & "_kW_1", Convert.ToInt32(&H800).ToString, Util.IIf((current_parm_val And &H800) <> 0, True, False), False) & vbCrLf)
                    st.Append("<br>" & vbCrLf & vbCrLf)
                    st.Append(Web_UI_Util.FormCheckBox("Meter (W) Clamp 2", "AS" & (item - 100).ToString & "_W_2", Convert.ToInt32(&H200).ToString, Util.IIf((current_parm_val And &H200) <> 0, True, False), False) & vbCrLf)
                    st.Append(Web_UI_Util.FormCheckBox("Meter (W) Clamp 1", "AS" & (item - 100).ToString & "_W_1", Convert.ToInt32(&H100).ToString, Util.IIf((current_parm_val And &H100) <> 0, True, False), False) & vbCrLf)
                    st.Append("<br>" & vbCrLf & vbCrLf)
                Else
                    st.Append(Web_UI_Util.AddNBSP(1))
                End If
            End If

            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            '-------------------------------
            If api_success = False Or post_error = True Then
                ' This method never changes post_error, so once the caller sets it, every group
                ' row is followed by this warning, even when its read succeeded.
                st.Append(Web_UI_Util.HTML_StartRow())
                st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
                st.Append("<font color=""#FF0000"">No response from the device.  Please make sure the device is powered and operating properly.</font>")
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)
            End If
            '-------------------------------

            '-------------------------------
            iTR = (iTR Xor 1)
            '-------------------------------


        Next

        '-------------------------------
        'Manual Pg.25
        If clsZwave.IsAEONEnergyHDSwitch(zd) Or clsZwave.IsAEONSmartSwitch6(zd) Or clsZwave.IsAEONSmartDimmer6(zd) Then
            ' Parameter 90 is read only for the HD switch, Smart Switch 6 and Smart Dimmer 6. Its
            ' result does not lead to a warning row, because no check of api_success follows this
            ' block.
            If SkipDeviceReads = False Then
                api_success = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 90, current_parm_val, param_size, zd.ZWData.CommandClass_Instance)
            Else
                api_success = False
            End If

            st.Append(Web_UI_Util.HTML_StartRow())

            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
            st.Append("Enable reporting only if wattage value changes.")
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
            my_button = New clsJQuery.jqButton("set_aeonhem_reportchange_" & 90.ToString, "Set", PageName, True)
            st.Append(my_button.Build)
            st.Append("</td>")

            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))
            ' The box is checked only when the value is exactly 1, so a read of 0 or 2 leaves it
            ' unchecked. With reads skipped, the box reflects whatever current_parm_val already
            ' held.
            st.Append(Web_UI_Util.FormCheckBox("Enable", "report_change_90", "ON", Util.IIf(current_parm_val = 1, True, False), False))
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

        End If

        '-------------------------------
        'HEM Manual Pg 31

        If clsZwave.IsAEONHomeEnergyMeterG1(zd) Or clsZwave.IsAEONHomeEnergyMeterG2(zd) Then
            If SkipDeviceReads = False Then
                ' Home Energy Meters keep the same on-change flag in parameter 3 instead of 90. It
                ' is rendered with the same exactly-1 test and has no warning row of its own.
                api_success = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 3, current_parm_val, param_size, zd.ZWData.CommandClass_Instance)
            Else
                api_success = False
            End If

            st.Append(Web_UI_Util.HTML_StartRow())

            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
            st.Append("Enable reporting only if report values change.")
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
            my_button = New clsJQuery.jqButton("set_aeonhem_reportchange_" & 3.ToString, "Set", PageName, True)
            st.Append(my_button.Build)
            st.Append("</td>")

            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))
            ' The checkbox name embeds the parameter number ("report_change_3" here,
            ' "report_change_90" above), so the two device families post distinct field names.
            st.Append(Web_UI_Util.FormCheckBox("Enable", "report_change_3", "ON", Util.IIf(current_parm_val = 1, True, False), False))
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

        End If

        '-------------------------------

        'Add Reset Groups - 2013-09-02
        If SkipDeviceReads = False Then
            ' The reset rows read nothing from the device. The warning below therefore appears
            ' only for SkipDeviceReads or an earlier post_error.
            api_success = True
        Else
            api_success = False
        End If



        ' The reset row is added for every device that passed the meter check, whatever its
        ' family.
        st.Append(Web_UI_Util.HTML_StartRow())

        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
        st.Append("This will reset which reports are sent on all association groups to their default of not sending reports.")
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
        ' There is one fixed-id Reset button for all groups, unlike the per-group Set buttons
        ' above.
        my_button = New clsJQuery.jqButton("set_aeonhem_resetgroups", "Reset", PageName, True)
        st.Append(my_button.Build)
        st.Append("</td>")

        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))
        st.Append("&nbsp;")
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        '-------------------------------
        If api_success = False Or post_error = True Then
            ' Here api_success reflects only SkipDeviceReads, so a failed parameter read earlier
            ' in the method does not bring up this row.
            st.Append(Web_UI_Util.HTML_StartRow())
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
            st.Append("<font color=""#FF0000"">No response from the device.  Please make sure the device is powered and operating properly.</font>")
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
        End If
        '-------------------------------

        '-------------------------------
        iTR = (iTR Xor 1)
        '-------------------------------

    End Sub

    ''' <summary>
    ''' Builds the report-interval rows for parameters 111 to 113, which map to groups 1 to 3, plus
    ''' a reset-times row. The same rules apply as in the 101 to 103 method: SkipDeviceReads skips device
    ''' reads, a failed read hides the input, and iTR flips once per group.
    ''' </summary>
    Private Sub ModDevice_ZWave_AeonLabs_MeterParms_111_113(ByRef zd As clsZWaveDevice, ByRef zNet As clsZWNetwork_V3dot0, ByRef st As StringBuilder, ByRef current_parm_val As Integer, ByRef post_error As Boolean, ByRef DidConfig As Boolean, ByVal PageName As String, Optional ByVal SkipDeviceReads As Boolean = False)

        'Maps to Manual Pg.36

        Dim my_button As clsJQuery.jqButton = Nothing
        Dim my_jqrop As clsJQuery.jqDropList = Nothing
        Dim api_success As Boolean
        Dim param_size As Byte

        ' Parameters 111, 112 and 113 map to groups 1, 2 and 3 by subtracting 110. For example,
        ' 113 gives the button id "set_aeonhem_time_3" and the text box "aeonhem_time_3".
        For item As Integer = 111 To 113

            '-------------------------------
            'Reports
            If SkipDeviceReads = False Then
                ' This method has no meter-class or device-model check, so the three interval
                ' reads run for any device the caller passes in.
                api_success = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, item, current_parm_val, param_size, zd.ZWData.CommandClass_Instance)
            Else
                api_success = False
            End If

            st.Append(Web_UI_Util.HTML_StartRow())

            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
            st.Append("This setting determines how often the data is automatically sent to the devices in group " & (item - 110).ToString & ".")
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
            my_button = New clsJQuery.jqButton("set_aeonhem_time_" & (item - 110).ToString, "Set", PageName, True)
            st.Append(my_button.Build)
            st.Append("</td>")

            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))
            ' After a failed read, this cell stays empty. No placeholder is written, unlike the
            ' checkbox cells in the 101 to 103 method.
            If api_success = True Then
                ' A negative read is shown as 0, so the text box never starts with a minus sign.
                ' For example, -5 is displayed as "0".
                If current_parm_val < 0 Then current_parm_val = 0
                ' The text box starts with the value read from the device, in seconds, and carries
                ' the group number in its id.
                Dim my_jqt As New clsJQuery.jqTextBox("aeonhem_time_" & (item - 110).ToString, "text", current_parm_val.ToString, PageName, 3, False)
                st.Append("Automatic report rate (seconds):")
                st.Append(my_jqt.Build)
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            '-------------------------------
            If api_success = False Or post_error = True Then
                ' As in the group rows, this warning follows each interval row whose read failed,
                ' or every row when post_error is set.
                st.Append(Web_UI_Util.HTML_StartRow())
                st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
                st.Append("<font color=""#FF0000"">No response from the device.  Please make sure the device is powered and operating properly.</font>")
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)
            End If
            '-------------------------------

            '-------------------------------
            iTR = (iTR Xor 1)
            '-------------------------------


        Next

        'Add Reset Times - 2013-09-02
        If SkipDeviceReads = False Then
            ' No device read happens for the reset button, so only SkipDeviceReads or post_error triggers the
            ' warning row.
            api_success = True
        Else
            api_success = False
        End If



        ' The reset-times row is always added after the three interval rows, with a single
        ' fixed-id Reset button.
        st.Append(Web_UI_Util.HTML_StartRow())

        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
        st.Append("This will reset the time interval for sending reports automatically to their default values.")
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
        my_button = New clsJQuery.jqButton("set_aeonhem_resettime", "Reset", PageName, True)
        st.Append(my_button.Build)
        st.Append("</td>")

        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))
        st.Append("&nbsp;")
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        '-------------------------------
        If api_success = False Or post_error = True Then
            ' Only SkipDeviceReads or post_error brings up this warning. A failed interval read
            ' above does not carry over to it.
            st.Append(Web_UI_Util.HTML_StartRow())
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
            st.Append("<font color=""#FF0000"">No response from the device.  Please make sure the device is powered and operating properly.</font>")
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
        End If
        '-------------------------------

        '-------------------------------
        iTR = (iTR Xor 1)
        '-------------------------------

    End Sub

End Class

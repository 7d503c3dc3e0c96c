' Builds the HTML for a settings block for one Z-Wave sensor, appending table rows to the caller's
' StringBuilder. It covers configuration parameters 2, 3, 1, 6 and 5, in that order. For each one
' it may read the current value from the device, then writes a label row, a Set button cell and,
' when the read succeeded, a drop list preselected from that value. A red warning row follows when
' the read failed or post_error is set. The shared iTR field is flipped after each group, and
' current_parm_val is reused by every read, so each group works from what the previous step left
' in it.
Imports Scheduler
Imports System.Text
Imports System.Web
Imports HomeSeerAPI
Imports ZWaveTasks
Imports System.Web.Script.Serialization
Imports ZWaveLib
Imports ZWaveTasks.clsClassicTask
Partial Public Class WebCode_Settings
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder

#Region "Device Options Setup Code"
#Region "Device Options Setup Code"
    ''' <summary>
    ''' current_parm_val is overwritten by each configuration read, and the caller sees whatever the
    ''' last group left in it. post_error decides which warning text appears, and it forces the
    ''' warning row even when a read succeeded.
    ''' </summary>
    Private Sub ModDevice_ZWave_HSM100(ByRef zd As clsZWaveDevice, ByRef zNet As clsZWNetwork_V3dot0, ByRef st As System.Text.StringBuilder, ByRef current_parm_val As Integer, ByRef post_error As Boolean, PageName As String, Optional ByVal SkipDeviceReads As Boolean = False)
        Dim b As Integer
        Dim configured As Boolean
        Dim d As Scheduler.clsJQuery.jqDropList = Nothing
        Dim a As Byte
        ' When SkipDeviceReads is True the device is never queried, so every group renders only its label,
        ' button and warning row.
        If SkipDeviceReads = True Then
            configured = False
        Else
            ' Reads parameter 2 into current_parm_val. The Boolean result alone decides whether
            ' the drop list is emitted below.
            configured = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 2, current_parm_val, a, zd.ZWData.CommandClass_Instance)
        End If

        st.Append(Web_UI_Util.HTML_StartRow())
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
        st.Append(Globals.RM.GS("sensor_off"))
        st.Append("<br>" & vbCrLf & Globals.RM.GS("awake_sensor"))
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
        st.Append(FormButton("set_off_delay_1E", Globals.RM.GS("Set1"), PageName, True))
        st.Append("</td>")

        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))

        ' The list always gets all 256 values, 0 through 255, and is filled before CITB runs, so
        ' the selection compares against the raw read value. For example, a read of 15 preselects
        ' item "15". It is only written to the page when the read succeeded.
        d = New Scheduler.clsJQuery.jqDropList("off_delay", PageName, False)
        For b = 0 To 255
            d.AddItem(b.ToString, b.ToString, current_parm_val = b)
        Next
        If configured = True Then
            current_parm_val = Util.CITB(current_parm_val)
            st.Append("Off Delay in minutes:")
            st.Append(d.Build())
        End If

        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)
        ' Unlike the drop list, this row depends on post_error as well. When post_error is set,
        ' the "awake4hours" text wins over "try_waking" even if the read failed.
        If configured = False Or post_error Then
            st.Append(Web_UI_Util.HTML_StartRow())
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
            If post_error Then
                st.Append("<font color=""#FF0000"">" & Globals.RM.GS("awake4hours") & "</font>")
            Else
                st.Append("<font color=""#FF0000"">" & Globals.RM.GS("try_waking") & "</font>")
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
        End If

        ' Xor 1 flips the lowest bit of iTR, so it alternates between two values for each group
        ' rendered.
        iTR = iTR Xor 1
        If SkipDeviceReads = True Then
            configured = False
        Else
            ' Reads parameter 3, which the LED choice below is built from.
            configured = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 3, current_parm_val, a, zd.ZWData.CommandClass_Instance)
        End If

        st.Append(Web_UI_Util.HTML_StartRow())
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
        st.Append(Globals.RM.GS("sensor_LED"))
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)


        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
        st.Append(FormButton("set_led_enable_1E", Globals.RM.GS("Set1"), PageName, True))
        st.Append("</td>")

        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))


        ' CITB runs here whether or not the read succeeded. If the read was skipped, it acts on
        ' the value the previous group left behind.
        current_parm_val = Util.CITB(current_parm_val)

        d = New Scheduler.clsJQuery.jqDropList("led_enable_1E", PageName, False)
        ' Only an exact 255 selects "LED On". Any other value, such as 0 or 1, leaves "LED Off"
        ' selected.
        d.AddItem(("LED On"), "255", current_parm_val = 255)
        d.AddItem(("LED Off"), "0", Not current_parm_val = 255)
        If configured = True Then
            st.Append(Globals.RM.GS("Led_Enable"))
            st.Append(d.Build())
        End If

        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)
        If configured = False Or post_error Then
            st.Append(Web_UI_Util.HTML_StartRow())
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
            If post_error Then
                st.Append("<font color=""#FF0000"">" & Globals.RM.GS("awake4hours") & "</font>")
            Else
                st.Append("<font color=""#FF0000"">" & Globals.RM.GS("try_waking") & "</font>")
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
        End If

        iTR = iTR Xor 1
        If SkipDeviceReads = True Then
            configured = False
        Else
            ' Reads parameter 1. In this group the drop list is only constructed when the read
            ' succeeded.
            configured = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 1, current_parm_val, a, zd.ZWData.CommandClass_Instance)
        End If
        st.Append(Web_UI_Util.HTML_StartRow())
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
        st.Append(Globals.RM.GS("sensor_sens"))
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
        st.Append(FormButton("set_trigger_sensitivity_1E", Globals.RM.GS("Set1"), PageName, True))
        st.Append("</td>")

        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))

        If configured = True Then
            current_parm_val = Util.CITB(current_parm_val)
            d = New Scheduler.clsJQuery.jqDropList("trigger_sensitivity_1E", PageName, False)

            For b = 0 To 255
                d.AddItem(b.ToString, b.ToString, current_parm_val = b)
            Next
            st.Append(Globals.RM.GS("Sensitivity"))
            st.Append(d.Build())
        End If

        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)
        If configured = False Or post_error Then
            st.Append(Web_UI_Util.HTML_StartRow())
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
            If post_error Then
                st.Append("<font color=""#FF0000"">" & Globals.RM.GS("awake4hours") & "</font>")
            Else
                st.Append("<font color=""#FF0000"">" & Globals.RM.GS("try_waking") & "</font>")
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
        End If
        ' end first group of parameters

        iTR = iTR Xor 1
        ' A device reporting Z-Wave version 2.9 together with application version 1.1 gets no
        ' parameter 6 group at all. Because the iTR toggle sits inside the Else branch, iTR is not
        ' flipped for the skipped group.
        If zd.ZWRoot.Node_Version_Info._ZWave = 2.9 And zd.ZWRoot.Node_Version_Info._App = 1.1 Then
            'skip this one - seems to be a firmware quirk
        Else
            If SkipDeviceReads = True Then
                configured = False
            Else
                ' Reads parameter 6, the level used by the power-on choice below.
                configured = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 6, current_parm_val, a, zd.ZWData.CommandClass_Instance)
            End If
            st.Append(Web_UI_Util.HTML_StartRow())
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
            st.Append(Globals.RM.GS("set_switch2"))
            st.Append("<br>" & vbCrLf & Web_UI_Util.HTML_StartFont("#FF0000") & Globals.RM.GS("Note") & "</font>" & Globals.RM.GS("unexpected"))
            st.Append("<br>" & vbCrLf & Web_UI_Util.HTML_StartFont("#FF0000") & Globals.RM.GS("firmware_15") & "</font>")
            st.Append("<br>&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;" & Globals.RM.GS("HSM_control"))
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
            st.Append(FormButton("set_power_on_level_1E", Globals.RM.GS("Set1"), PageName, True))
            st.Append("</td>")

            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))

            If configured = True Then
                current_parm_val = Util.CITB(current_parm_val)
                d = New Scheduler.clsJQuery.jqDropList("device_act", PageName, False)
                ' "Unknown" carries value -1 and is passed as selected unconditionally, alongside
                ' whichever later item matches. Read values map as follows: 0 is Off, 255 is On
                ' and 1–99 are dim percentages, so 50 matches "Dim 50%". Values 100–254 match only
                ' "Unknown".
                d.AddItem("Unknown", "-1", True)
                d.AddItem("Off", "0", current_parm_val = 0)
                d.AddItem("On", "255", current_parm_val = 255)
                For b = 1 To 99
                    d.AddItem("Dim " & b.ToString() & "%", b.ToString, current_parm_val = b)
                Next
                st.Append(Globals.RM.GS("device_act"))
                st.Append(d.Build())
            End If

            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            If configured = False Or post_error Then
                st.Append(Web_UI_Util.HTML_StartRow())
                st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
                If post_error Then
                    st.Append("<font color=""#FF0000"">" & Globals.RM.GS("awake4hours") & "</font>")
                Else
                    st.Append("<font color=""#FF0000"">" & Globals.RM.GS("try_waking") & "</font>")
                End If
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)
            End If
            iTR = iTR Xor 1
        End If

        If SkipDeviceReads = True Then
            configured = False
        Else
            ' Reads parameter 5, which decides whether the sensor sleeps.
            configured = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 5, current_parm_val, a, zd.ZWData.CommandClass_Instance)
        End If
        st.Append(Web_UI_Util.HTML_StartRow())
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
        st.Append(Globals.RM.GS("sensor_operate1"))
        st.Append("<br>" & vbCrLf & Globals.RM.GS("sensor_operate2"))
        st.Append("<br>" & vbCrLf & Globals.RM.GS("sensor_operate3"))
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
        st.Append(FormButton("set_no_sleep_1E", Globals.RM.GS("Set1"), PageName, True))
        st.Append("</td>")

        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))

        If configured = True Then
            current_parm_val = Util.CITB(current_parm_val)
            d = New Scheduler.clsJQuery.jqDropList("no_sleep_value_1E", PageName, False)
            d.AddItem("(Unknown)", "-1", True)
            d.AddItem("Sleeps (Normal)", "0", current_parm_val = 0)
            ' Any positive read value, for example 1 or 100, matches "No-Sleep". Submitting that
            ' choice sends 100, and choosing "Sleeps" sends 0.
            d.AddItem("No-Sleep (Always On)", "100", current_parm_val > 0)
            st.Append(Globals.RM.GS("Sleep_State"))
            st.Append(d.Build())
        End If

        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)
        If configured = False Or post_error Then
            st.Append(Web_UI_Util.HTML_StartRow())
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
            If post_error Then
                st.Append("<font color=""#FF0000"">" & Globals.RM.GS("awake4hours") & "</font>")
            Else
                st.Append("<font color=""#FF0000"">" & Globals.RM.GS("try_waking") & "</font>")
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
        End If
        ' The final flip leaves iTR alternated for whatever rows the caller renders next.
        iTR = iTR Xor 1
    End Sub
#End Region
#End Region

End Class

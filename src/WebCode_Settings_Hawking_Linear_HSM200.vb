' Builds the HTML settings rows for three Z-Wave device models and appends them to the caller's
' StringBuilder. Each routine reads configuration parameters from the node with
' CONFIGURATION_CONFIGURATION_GET unless SkipDeviceReads is set. It then emits a Set button and a
' drop list of allowed values, with the item matching the read value preselected. The ByRef
' current_parm_val carries each read value back to the caller, and the Hawking routine also
' reports through DidConfig whether its read succeeded. Distinct button names tell a later post
' which setting to apply.
Option Strict Off
Option Explicit On
Imports System.Text
Imports Scheduler
Imports HomeSeerAPI

Partial Public Class WebCode_Settings
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder

    ''' <summary>
    ''' Adds the power-on state setting for one Hawking model. For any other product type and ID
    ''' combination, nothing is appended and no ByRef argument changes.
    ''' </summary>
    Private Sub ModDevice_ZWave_Hawking(ByRef zd As clsZWaveDevice, ByRef zNet As clsZWNetwork_V3dot0, ByRef st As StringBuilder, ByRef current_parm_val As Integer, ByRef post_error As Boolean, ByRef DidConfig As Boolean, ByVal PageName As String, Optional ByVal SkipDeviceReads As Boolean = False)

        Dim b As Integer

        ' Both product type 257 and product ID 1 must match, because the settings below apply only
        ' to that model.
        If zd.ZWRoot.Manufacturer_Prod_Type = 257 And zd.ZWRoot.Manufacturer_Prod_ID = 1 Then
            Dim parm_okay As Boolean
            Dim size As Byte
            Dim DL As Scheduler.clsJQuery.jqDropList = Nothing


            ' When SkipDeviceReads is True the node is not queried, so the page is built as if the device
            ' gave no answer: the error row is shown and DidConfig ends False.
            If SkipDeviceReads = True Then
                parm_okay = False
            Else
                ' Reads configuration parameter 1 into current_parm_val and size. A True result
                ' means the node answered.
                parm_okay = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 1, current_parm_val, size, zd.ZWData.CommandClass_Instance)
            End If

            st.Append(Web_UI_Util.HTML_StartRow())
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
            st.Append(RM.GS("set_switch") & "<br>" & vbCrLf & Web_UI_Util.HTML_StartFont("#FF0000") & RM.GS("note2") & "</font>" & RM.GS("last_state"))

            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
            st.Append(FormButton("set_power_on_level_3C", RM.GS("Set1"), PageName, True))
            st.Append("</td>")
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))
            DL = New clsJQuery.jqDropList("power_on_level_3C", PageName, False)

            ' DidConfig is set here only on a successful read, and the error block below can clear
            ' it again.
            If parm_okay = True Then
                DidConfig = True
                ' The conversion runs before the list is filled, so the preselected item below is
                ' chosen from the converted value.
                current_parm_val = CITB(current_parm_val)
            End If
            ' The Unknown item, with value -1, is always added with its selected flag set.
            DL.AddItem("Unknown", "-1", True)
            DL.AddItem("Off", "0", (current_parm_val = 0))
            DL.AddItem("On", "99", (current_parm_val = 99))
            ' Any value from 100 through 127 selects Last State, and choosing this item posts 127.
            ' For example, a read of 110 shows Last State.
            DL.AddItem("Last State", "127", (current_parm_val >= 100 And current_parm_val <= 127))
            ' The 1 to 98 percent items, together with 0, 99 and 100 to 127, cover every value
            ' from 0 to 127. A value outside that range matches only Unknown.
            For b = 1 To 98
                DL.AddItem("Dim " & b.ToString & "%", b.ToString, (current_parm_val = b))
            Next

            st.Append("Device Activation State:")
            st.Append(DL.Build)
            ' The extra green note is shown only when the stored value is 0, the Off item.
            If current_parm_val = 0 Then st.Append("<br>" & vbCrLf & Web_UI_Util.HTML_StartFont("#008000") & RM.GS("hawking_last"))
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            ' A failed read or a failed earlier post both add a red message row and leave
            ' DidConfig False. A post failure takes priority in the message text.
            If parm_okay = False Or post_error = True Then
                DidConfig = False
                st.Append(Web_UI_Util.HTML_StartRow())
                st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
                If post_error = True Then
                    st.Append("<font color=""#FF0000"">" & RM.GS("command_failed") & "</font>")
                Else
                    st.Append("<font color=""#FF0000"">" & RM.GS("no_response2") & "</font>")
                End If

                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)
            End If

            ' Flips the lowest bit of iTR once per call that matched this model.
            iTR = iTR Xor 1
        End If
    End Sub

    ''' <summary>
    ''' Adds the motion off-delay setting for one Linear model, identified by product type 8194 and
    ''' product ID 515. Any other model gets nothing.
    ''' </summary>
    Private Sub ModDevice_ZWave_Linear(ByRef zd As clsZWaveDevice, ByRef zNet As clsZWNetwork_V3dot0, ByRef st As StringBuilder, ByRef current_parm_val As Integer, ByRef post_error As Boolean, ByVal PageName As String, Optional ByVal SkipDeviceReads As Boolean = False)

        Dim b As Integer

        If zd.ZWRoot.Manufacturer_Prod_Type = 8194 And zd.ZWRoot.Manufacturer_Prod_ID = 515 Then
            Dim size As Byte
            Dim parm_okay As Boolean
            Dim DL As Scheduler.clsJQuery.jqDropList = Nothing

            If SkipDeviceReads = True Then
                parm_okay = False
            Else
                parm_okay = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 1, current_parm_val, size, zd.ZWData.CommandClass_Instance)
            End If

            st.Append(Web_UI_Util.HTML_StartRow())
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
            st.Append("The sensor will send an OFF command back to the system when it no longer senses motion. This delay time is set here. Use a value of 1 to 255 minutes.")

            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
            st.Append(FormButton("set_off_delay_linear_wapirz", RM.GS("Set1"), PageName, True))
            st.Append("</td>")
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))
            ' The field name off_delay is shared with the HSM200 routine, and only the button
            ' names differ.
            DL = New clsJQuery.jqDropList("off_delay", PageName, False)
            ' The list offers 1 to 255 with no zero, so a read value of 0 or above 255 leaves no
            ' item preselected.
            For b = 1 To 255
                DL.AddItem(b.ToString, b.ToString, (current_parm_val = b))
            Next

            ' The label and list are emitted only after a successful read. On failure the cell
            ' stays empty, and this routine adds no error row.
            If parm_okay = True Then
                ' This conversion runs after the list is filled, so the preselection above
                ' compared the raw read value.
                current_parm_val = CITB(current_parm_val)
                st.Append("Off Delay in minutes:")
                st.Append(DL.Build)
            End If

            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
        End If
    End Sub


    ''' <summary>
    ''' Adds three HSM200 settings, for parameters 1, 3 and 4. This routine checks no product type,
    ''' so the caller must select the model.
    ''' </summary>
    Private Sub ModDevice_ZWave_HSM200(ByRef zd As clsZWaveDevice, ByRef zNet As clsZWNetwork_V3dot0, ByRef st As StringBuilder, ByRef current_parm_val As Integer, ByRef post_error As Boolean, ByVal PageName As String, Optional ByVal SkipDeviceReads As Boolean = False)

        Dim b As Integer
        Dim parm_okay As Boolean
        Dim size As Byte
        Dim DL As Scheduler.clsJQuery.jqDropList = Nothing

        If SkipDeviceReads = True Then
            parm_okay = False
        Else
            ' Reads parameter 1, the off delay, into the shared current_parm_val.
            parm_okay = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 1, current_parm_val, size, zd.ZWData.CommandClass_Instance)
        End If

        st.Append(Web_UI_Util.HTML_StartRow())
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
        st.Append("The sensor will send an OFF command back to the system when it no longer senses motion. This delay time is set here. Use a value of 1 to 127 minutes. If the delay is set to 0, the sensor will always send an ON command to the system when it detects motion, but not more frequently than once a minute.")

        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
        st.Append(FormButton("set_off_delay_hsm200", RM.GS("Set1"), PageName, True))
        st.Append("</td>")
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))
        DL = New clsJQuery.jqDropList("off_delay", PageName, False)
        ' The list starts at 0 because, as the text above says, 0 makes the sensor send ON on
        ' every detection, at most once a minute.
        For b = 0 To 127
            DL.AddItem(b.ToString, b.ToString, (current_parm_val = b))
        Next

        ' The list is hidden when the read fails or was skipped, leaving an empty cell for that
        ' setting.
        If parm_okay = True Then
            current_parm_val = CITB(current_parm_val)

            st.Append("Off Delay in minutes:")
            st.Append(DL.Build)
        End If

        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        '*********************************************************************
        ' Light Level Report Interval parm 3
        '*********************************************************************
        If SkipDeviceReads = True Then
            parm_okay = False
        Else
            ' Parameter 3 overwrites current_parm_val, so the parameter 1 value is no longer
            ' available after this point.
            parm_okay = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 3, current_parm_val, size, zd.ZWData.CommandClass_Instance)
        End If

        st.Append(Web_UI_Util.HTML_StartRow())
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
        st.Append("The sensor will send its light level on the interval specified here, but only if the level has changed more than 5%. A value 0 disables automatic reporting.")

        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
        st.Append(FormButton("set_light_interval_hsm200", RM.GS("Set1"), PageName, True))
        st.Append("</td>")
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))
        DL = New clsJQuery.jqDropList("light_interval", PageName, False)
        ' A value of 0 disables automatic light reporting, so the list again covers 0 to 127.
        For b = 0 To 127
            DL.AddItem(b.ToString, b.ToString, (current_parm_val = b))
        Next

        If parm_okay = True Then
            current_parm_val = CITB(current_parm_val)
            st.Append("Light Level Report Interval minutes:")
            st.Append(DL.Build)
        End If

        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        '*********************************************************************
        ' Temperature Report Interval parm 4
        '*********************************************************************
        If SkipDeviceReads = True Then
            parm_okay = False
        Else
            ' Parameter 4 is read last, so when this routine returns the caller's current_parm_val
            ' holds the temperature interval.
            parm_okay = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 4, current_parm_val, size, zd.ZWData.CommandClass_Instance)
        End If

        st.Append(Web_UI_Util.HTML_StartRow())
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
        st.Append("The sensor will send its temperature on the interval specified here, but only if the temperature has changed more than .5F. A value 0 disables automatic reporting.")


        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
        st.Append(FormButton("set_temp_interval_hsm200", RM.GS("Set1"), PageName, True))
        st.Append("</td>")
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))
        DL = New clsJQuery.jqDropList("temp_interval", PageName, False)
        For b = 0 To 127
            DL.AddItem(b.ToString, b.ToString, (current_parm_val = b))
        Next

        ' As with the other two settings, the label and list appear only after a successful read.
        If parm_okay = True Then
            current_parm_val = CITB(current_parm_val)
            st.Append("Temperature Report Interval minutes:")
            st.Append(DL.Build)
        End If

        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)
    End Sub

End Class

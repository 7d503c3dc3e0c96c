' Builds the HTML settings rows for two kinds of Z-Wave devices, a siren and a water valve, as
' part of the device settings page. The rows are appended to the StringBuilder that the caller
' passes in. Each block reads a configuration parameter through the device's API and shows an
' editable control only when that read succeeds. A red failure row appears when the read fails or
' the caller reports a post error. After each block, iTR is flipped so that the following rows
' alternate.
Imports System.Web
Imports System.Text
Imports Scheduler
Imports Scheduler.clsJQuery
Imports HomeSeerAPI
Imports ZWaveJsExpando
Imports System.Exception
Imports ZWaveLib_com
Imports HSZWLib
Imports System.Math
Imports System.Web.Script.Serialization

Partial Public Class WebCode_Settings

    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder

    ''' <summary>
    ''' Adds the settings rows for a siren or a water valve (product type &amp;H213); other devices
    ''' add nothing and leave DidConfig unchanged. current_parm_val returns the last value read, and
    ''' when SkipDeviceReads is True no device reads are made.
    ''' </summary>
    Private Sub ModDevice_ZWave_FortrezZ(ByRef zd As clsZWaveDevice, ByRef zNet As clsZWNetwork_V3dot0, ByRef st As System.Text.StringBuilder, ByRef current_parm_val As Integer, ByRef post_error As Boolean, ByRef DidConfig As Boolean, ByVal PageName As String, Optional ByVal SkipDeviceReads As Boolean = False)

        ' Starts as False, so every branch that skips a read behaves as a failed read.
        Dim LastSuccess As Boolean

        If clsZwave.IsFortrezZSiren(zd) Then

            Dim current_val As Byte
            Dim jqdl As jqDropList = Nothing
            ' Set before the read, so the caller knows this device was handled even when the read
            ' fails.
            DidConfig = True
            ' With SkipDeviceReads set, LastSuccess stays False, so the delay box is left out and the red
            ' failure row is shown.
            If Not SkipDeviceReads Then LastSuccess = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 1, current_parm_val, current_val, zd.ZWData.CommandClass_Instance)

            st.Append(HTML_StartRow("", "", HTML_Align.left, "", HTML_VertAlign.middle))
            st.Append(HTML_StartCell("tablecell", 8))
            st.Append(RM.GS("siren"))
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            st.Append(HTML_StartCell("tablecell", 1))
            st.Append(FormButton("set_ssa1_mode", RM.GS("Set1"), PageName, True))
            st.Append("</td>")

            st.Append(HTML_StartCell("tablecell", 3))
            If LastSuccess Then

                ' Clamps a negative reading to zero for display, so a read of -1 shows as "0".
                If current_parm_val < 0 Then current_parm_val = 0
                st.Append(FormTextBox(RM.GS("delay2"), "ssa1_mode", current_parm_val.ToString, 2, PageName, False))

            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            ' post_error comes from the caller, so the failure row can appear even after a
            ' successful read.
            If LastSuccess = False Or post_error = True Then

                st.Append(HTML_StartRow("", "", HTML_Align.left, "", HTML_VertAlign.middle))
                st.Append(HTML_StartCell("tablecell", 8))
                st.Append("<font color=""#FF0000"">" & RM.GS("siren_fail") & "</font>")
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)

            End If

            ' Flips the low bit of iTR after each settings block.
            iTR = iTR Xor 1

        ElseIf zd.ZWRoot.Manufacturer_Prod_Type = &H213 Then

            ' Set before any read, just as in the siren branch.
            DidConfig = True

            st.Append(HTML_StartRow("", "", HTML_Align.left, "", HTML_VertAlign.middle))
            st.Append(HTML_StartCell("tablecell", 8))
            st.Append(RM.GS("alarm_set1"))
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            st.Append(HTML_StartCell("tablecell", 1))
            st.Append(FormButton("set_valve_alarm", RM.GS("Set1"), PageName, True))
            st.Append("</td>")
            st.Append(HTML_StartCell("tablecell", 3))
            st.Append(RM.GS("alarm_set2"))
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            iTR = iTR Xor 1

            Dim current_val As Byte
            Dim jqdl As jqDropList = Nothing
            ' Reads configuration parameter 0, the valve mode, into current_parm_val; the siren
            ' branch reads parameter 1 instead.
            If Not SkipDeviceReads Then LastSuccess = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 0, current_parm_val, current_val, zd.ZWData.CommandClass_Instance)

            st.Append(HTML_StartRow("", "", HTML_Align.left, "", HTML_VertAlign.middle))
            st.Append(HTML_StartCell("tablecell", 8))
            st.Append(RM.GS("water_level1"))
            st.Append("<br>" & vbCrLf)
            st.Append(RM.GS("water_level2"))
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            st.Append(HTML_StartCell("tablecell", 1))
            st.Append(FormButton("set_valve_mode", RM.GS("Set1"), PageName, True))
            st.Append("</td>")

            st.Append(HTML_StartCell("tablecell", 3))
            If LastSuccess Then

                ' The value passes through CITB before the mode test. A result of 0 selects "Water
                ' Alarm" and any other value selects "Water Level".
                current_parm_val = CITB(current_parm_val)
                jqdl = New jqDropList("valve_mode", PageName, False)
                jqdl.AddItem("Water Alarm", "0", IIf(current_parm_val = 0, True, False))
                jqdl.AddItem("Water Level", "255", IIf(current_parm_val = 0, False, True))
                st.Append(RM.GS("Mode") & jqdl.Build())

            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            ' The mode failure row, shown on a failed read or a caller-reported post error.
            If LastSuccess = False Or post_error = True Then

                st.Append(HTML_StartRow("", "", HTML_Align.left, "", HTML_VertAlign.middle))
                st.Append(HTML_StartCell("tablecell", 8))
                st.Append("<font color=""#FF0000"">" & RM.GS("valve_fail") & "</font>")
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)

            End If

            iTR = iTR Xor 1

            ' The timeout row is shown only when reads are allowed, the mode read succeeded, and
            ' the mode value after CITB is exactly 255. A value of 1, for example, gets the mode
            ' dropdown but no timeout row.
            If SkipDeviceReads = False And LastSuccess = True And current_parm_val = 255 Then

                ' Reads parameter 1 into the same ByRef current_parm_val, so the caller gets back
                ' the timeout rather than the mode.
                LastSuccess = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 1, current_parm_val, current_val, zd.ZWData.CommandClass_Instance)
                ' A failed timeout read gets its own red row. Unlike the mode failure, it does not
                ' depend on post_error.
                If LastSuccess = False Then

                    st.Append(HTML_StartRow("", "", HTML_Align.left, "", HTML_VertAlign.middle))
                    st.Append(HTML_StartCell("tablecell", 8))
                    st.Append("<font color=""#FF0000"">" & RM.GS("valve_fail") & "</font>")
                    st.Append("</td>")
                    st.Append("</tr>" & vbCrLf)

                Else

                    st.Append(HTML_StartRow("", "", HTML_Align.left, "", HTML_VertAlign.middle))
                    st.Append(HTML_StartCell("tablecell", 8))
                    st.Append(RM.GS("water_level3"))
                    st.Append("</td>")
                    st.Append("</tr>" & vbCrLf)

                    st.Append(HTML_StartCell("tablecell", 1))
                    st.Append(FormButton("set_valve_time", RM.GS("Set1"), PageName, True))
                    st.Append("</td>")
                    st.Append(HTML_StartCell("tablecell", 3))
                    st.Append(RM.GS("time_out") & "<br>" & vbCrLf)

                    ' The parameter is used as minutes. A reading of 90 becomes 1 hour 30 minutes.
                    Dim TimeSpan As New TimeSpan(0, current_parm_val, 0)
                    Dim jqTPDelay As New jqTimeSpanPicker("valve_delay", "Valve Delay", PageName, False)
                    jqTPDelay.defaultTimeSpan = TimeSpan
                    ' Days are shown so that long timeouts split cleanly. For example, 1500
                    ' minutes displays as 1 day 1 hour. Seconds are hidden because the value is
                    ' whole minutes.
                    jqTPDelay.showDays = True
                    jqTPDelay.showSeconds = False
                    st.Append(jqTPDelay.Build)
                    st.Append("</td>")
                    st.Append("</tr>" & vbCrLf)

                    ' Flipped only when the timeout row was added, so the alternation stays in
                    ' step with the rows actually written.
                    iTR = iTR Xor 1

                End If

            End If

            ' Leaves after the valve block. A device matching neither test adds nothing and leaves
            ' DidConfig as it was.
            Return

        End If

    End Sub


End Class

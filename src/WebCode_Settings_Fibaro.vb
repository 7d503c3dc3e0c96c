' Renders the settings block for one Fibaro motion-sensor model on a Z-Wave device configuration
' page by appending HTML to the caller's StringBuilder. Six sections run in a fixed order, each
' reading one configuration parameter (1, 6, 24, 20, 22, then 81) from the node. Each section then
' emits a description row, a Set button, an input filled with the read value, and a red warning
' row when the read failed or the caller flagged a post error. The sections share Success,
' current_parm_val and parm_size, so each read replaces the previous section's result, and because
' current_parm_val is ByRef the caller ends up holding the last value read. Each Set button and
' its input share a suffix, e.g. set_fibaro_led_brightness and fibaro_led_brightness.
Option Strict On
Option Explicit On
Imports System.Text
Imports System.Runtime.Serialization.Formatters.Binary
Imports HomeSeerAPI
Imports Scheduler
Imports System.Threading

Partial Public Class WebCode_Settings
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder

    ''' <summary>
    ''' Appends nothing unless the root device matches both product checks below. zd supplies the
    ''' node ID, command-class instance and API used for every read, and post_error forces every
    ''' warning row on regardless of read results.
    ''' </summary>
    Private Sub ModDevice_ZWave_Fibaro(ByRef zd As clsZWaveDevice, ByRef zNet As clsZWNetwork_V3dot0, ByRef st As StringBuilder, ByRef current_parm_val As Integer, ByRef post_error As Boolean, ByRef DidConfig As Boolean, ByVal PageName As String, Optional ByVal SkipDeviceReads As Boolean = False)
        Dim Success As Boolean
        Dim dl3 As clsJQuery.jqDropList = Nothing
        Dim parm_size As Byte
        Dim bb1 As clsJQuery.jqButton = Nothing

        ' Product type must be &H800 or &H801 and product ID &H2001 or &H1001, so four
        ' combinations reach the settings. For example, type &H801 with ID &H1001 passes, while
        ' type &H802 appends nothing at all.
        If (zd.ZWRoot.Manufacturer_Prod_Type = &H800) Or (zd.ZWRoot.Manufacturer_Prod_Type = &H801) Then
            If (zd.ZWRoot.Manufacturer_Prod_ID = &H2001) Or (zd.ZWRoot.Manufacturer_Prod_ID = &H1001) Then 'FGMS-001
                ' With SkipDeviceReads = True no parameter is read from the device. Every section then skips
                ' its input and shows the no-response warning.
                If SkipDeviceReads = True Then
                    Success = False
                Else
                    ' Reads parameter 1 for this node and command-class instance; on success the
                    ' input below is filled from current_parm_val.
                    Success = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 1, current_parm_val, parm_size, zd.ZWData.CommandClass_Instance)
                End If

                ' Every section has the same shape: a full-width text row, a button cell, an input
                ' cell, and then an optional warning row.
                st.Append(Web_UI_Util.HTML_StartRow)
                st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
                st.Append("Motion sensitivity (8-255) 8=most sensitive")
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)

                st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
                st.Append(FormButton("set_fibaro_motion_sensitivity", "Set", PageName))
                st.Append("</td>")

                st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))

                ' After a failed or skipped read, the input cell is closed empty, so no value left
                ' over from an earlier section is offered for editing.
                If Success = True Then
                    ' A negative reading is displayed as 0 (e.g. -1 shows as 0), so the text box
                    ' never starts with a negative number.
                    If current_parm_val < 0 Then current_parm_val = 0
                    Dim current_txt As String = ""
                    st.Append(FormTextBox("Motion Sensitivity: ", "fibaro_motion_sensitivity", current_parm_val.ToString, 3, PageName))
                End If
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)

                ' post_error alone is enough to show this row, so after a flagged post the warning
                ' appears even when the read succeeded. Each section tests this on its own, so up
                ' to six warnings can appear.
                If (Success = False) Or (post_error = True) Then
                    st.Append(Web_UI_Util.HTML_StartRow)
                    st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
                    st.Append("<font color=""#FF0000"">No response from the device.  Please make sure the device is powered and operating properly.</font>")
                    st.Append("</td>")
                    st.Append("</tr>" & vbCrLf)
                End If

                If SkipDeviceReads = True Then
                    Success = False
                Else
                    ' Reads parameter 6 and overwrites Success and current_parm_val from parameter
                    ' 1, which is safe only because that value was already written into the page
                    ' above.
                    Success = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 6, current_parm_val, parm_size, zd.ZWData.CommandClass_Instance)
                End If

                st.Append(Web_UI_Util.HTML_StartRow)
                st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
                st.Append("The sensor will send a NO MOTION command after this amount of time has passed with detecting motion.")
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)

                st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
                st.Append(FormButton("set_fibaro_no_motion_time", "Set", PageName))
                st.Append("</td>")

                st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))

                If Success = True Then
                    If current_parm_val < 0 Then current_parm_val = 0
                    Dim current_txt As String = ""
                    st.Append(FormTextBox("Motion timeout (seconds): (Current Value = " & current_txt & ")", "fibaro_no_motion_time", current_parm_val.ToString, 2, PageName))
                End If
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)

                If (Success = False) Or (post_error = True) Then
                    st.Append(Web_UI_Util.HTML_StartRow)
                    st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
                    st.Append("<font color=""#FF0000"">No response from the device.  Please make sure the device is powered and operating properly.</font>")
                    st.Append("</td>")
                    st.Append("</tr>" & vbCrLf)
                End If

                'Tamper mode
                If SkipDeviceReads = True Then
                    Success = False
                Else
                    ' Reads parameter 24, whose value selects an entry in the drop list rather
                    ' than filling a text box.
                    Success = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 24, current_parm_val, parm_size, zd.ZWData.CommandClass_Instance)
                End If

                st.Append(Web_UI_Util.HTML_StartRow)
                st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
                st.Append("The sensor has a4 tamper modes, each mode detects vibration at the sensor.")
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)

                st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
                st.Append(FormButton("set_fibaro_tamper_mode", "Set", PageName))
                st.Append("</td>")

                st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))
                If Success = True Then
                    ' The drop list is built only after a successful read, because which entry
                    ' starts selected depends on current_parm_val.
                    dl3 = New clsJQuery.jqDropList("fibaro_tamper_mode", PageName, False)
                    If Success = True Then
                        ' The first entry carries the raw reading as its value. A reading outside
                        ' 0, 1 and 4, such as 2, therefore still has an entry whose value is 2.
                        dl3.AddItem("Unknown", current_parm_val.ToString, True)
                        ' Util.IIf returns an Object, and Option Strict On requires the explicit
                        ' CBool. An entry is marked selected only when the reading equals that
                        ' entry's value.
                        dl3.AddItem("Send ALARM when moved, no reset", "0", CBool(Util.IIf(current_parm_val = 0, True, False)))
                        dl3.AddItem("Send ALARM when moved, reset sent after timeout", "1", CBool(Util.IIf(current_parm_val = 1, True, False)))
                        dl3.AddItem("Send ALARM when vibration detected, reset when vibration stops", "4", CBool(Util.IIf(current_parm_val = 4, True, False)))
                        st.Append("Tamper Mode:")
                        st.Append(dl3.Build())
                    End If
                End If
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)

                If (Success = False) Or (post_error = True) Then
                    st.Append(Web_UI_Util.HTML_StartRow)
                    st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
                    st.Append("<font color=""#FF0000"">No response from the device.  Please make sure the device is powered and operating properly.</font>")
                    st.Append("</td>")
                    st.Append("</tr>" & vbCrLf)
                End If

                'vibration sensitivity
                If SkipDeviceReads = True Then
                    Success = False
                Else
                    ' Reads parameter 20. The 0-121 range in the label is text only and is not
                    ' checked here.
                    Success = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 20, current_parm_val, parm_size, zd.ZWData.CommandClass_Instance)
                End If

                st.Append(Web_UI_Util.HTML_StartRow)
                st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
                st.Append("Vibration sensitivity (0-121) 0=most sensitive")
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)

                st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
                st.Append(FormButton("set_fibaro_vibration_sensitivity", "Set", PageName))
                st.Append("</td>")

                st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))

                If Success = True Then
                    ' Clamping only raises values below 0; a reading above the labelled 121 is
                    ' displayed unchanged.
                    If current_parm_val < 0 Then current_parm_val = 0
                    Dim current_txt As String = ""
                    st.Append(FormTextBox("Vibration Sensitivity: ", "fibaro_vibration_sensitivity", current_parm_val.ToString, 3, PageName))
                End If
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)

                If (Success = False) Or (post_error = True) Then
                    st.Append(Web_UI_Util.HTML_StartRow)
                    st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
                    st.Append("<font color=""#FF0000"">No response from the device.  Please make sure the device is powered and operating properly.</font>")
                    st.Append("</td>")
                    st.Append("</tr>" & vbCrLf)
                End If

                If SkipDeviceReads = True Then
                    Success = False
                Else
                    ' Reads parameter 22, shown as a delay in seconds.
                    Success = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 22, current_parm_val, parm_size, zd.ZWData.CommandClass_Instance)
                End If

                st.Append(Web_UI_Util.HTML_StartRow)
                st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
                st.Append("Time delay when tamper alarm is reset")
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)

                st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
                st.Append(FormButton("set_fibaro_tamper_reset_delay", "Set", PageName))
                st.Append("</td>")

                st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))

                If Success = True Then
                    If current_parm_val < 0 Then current_parm_val = 0
                    Dim current_txt As String = ""
                    st.Append(FormTextBox("Tamper alarm reset delay (seconds): ", "fibaro_tamper_reset_delay", current_parm_val.ToString, 2, PageName))
                End If
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)

                If (Success = False) Or (post_error = True) Then
                    st.Append(Web_UI_Util.HTML_StartRow)
                    st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
                    st.Append("<font color=""#FF0000"">No response from the device.  Please make sure the device is powered and operating properly.</font>")
                    st.Append("</td>")
                    st.Append("</tr>" & vbCrLf)
                End If

                'led brightness
                If SkipDeviceReads = True Then
                    Success = False
                Else
                    ' Reads parameter 81, the last read in the method. When it succeeds, this is
                    ' the value current_parm_val carries back to the caller.
                    Success = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 81, current_parm_val, parm_size, zd.ZWData.CommandClass_Instance)
                End If


                st.Append(Web_UI_Util.HTML_StartRow)
                st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
                st.Append("LED Brightness (0-100)")
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)

                st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
                st.Append(FormButton("set_fibaro_led_brightness", "Set", PageName))
                st.Append("</td>")

                st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))

                If Success = True Then
                    ' The same clamp applies here; a reading above the labelled 100 passes through
                    ' as read.
                    If current_parm_val < 0 Then current_parm_val = 0
                    Dim current_txt As String = ""
                    st.Append(FormTextBox("LED Brightness: ", "fibaro_led_brightness", current_parm_val.ToString, 1, PageName))
                End If
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)

                ' This warning row is the last output the method appends; nothing follows it
                ' before the two product checks close.
                If (Success = False) Or (post_error = True) Then
                    st.Append(Web_UI_Util.HTML_StartRow)
                    st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
                    st.Append("<font color=""#FF0000"">No response from the device.  Please make sure the device is powered and operating properly.</font>")
                    st.Append("</td>")
                    st.Append("</tr>" & vbCrLf)
                End If
            End If
        End If
    End Sub

End Class

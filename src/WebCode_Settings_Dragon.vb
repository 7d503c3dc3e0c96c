' Builds extra HTML settings rows for one Z-Wave device on a settings page, based on its
' manufacturer product type and product ID. For each supported setting it may read a configuration
' parameter from the node, then appends a row with a Set button and, if the read succeeded, a drop
' list or text boxes holding the current value. Output goes into the caller's StringBuilder, and
' the last value read is returned through current_parm_val.
Imports System.Web
Imports Scheduler
Imports HomeSeerAPI
Imports HSZWLib
Imports ZWaveControlLib

Partial Public Class WebCode_Settings
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder

#Region "iTR"
#End Region

#Region "Device Modifications"

    ''' <summary>
    ''' Adds settings rows for the two product types and four product IDs checked below. When SkipDeviceReads
    ''' is True the device is never queried, so each row shows only its Set button and no input.
    ''' current_parm_val ends up holding the last value read.
    ''' </summary>
    Private Sub ModDevice_ZWave_Dragon(ByRef zd As clsZWaveDevice, ByRef zNet As clsZWNetwork_V3dot0, ByRef st As System.Text.StringBuilder, ByRef current_parm_val As Integer, ByRef post_error As Boolean, PageName As String, Optional SkipDeviceReads As Boolean = False)
        ' Each read below overwrites worked before its row is built, so one failed read only hides
        ' the input of the row that depends on it.
        Dim worked As Boolean
        Dim WS As Byte
        Dim preset As clsJQuery.jqDropList = Nothing

        ' Either product type is accepted. The ID decides the rows: 12339 gets switch reverse and
        ' LED rows, 12337 gets only the LED row, 12340 gets switch reverse plus the ramp section
        ' below, and 12338 gets LED plus the ramp section.
        If (zd.ZWRoot.Manufacturer_Prod_Type = &H4447 Or zd.ZWRoot.Manufacturer_Prod_Type = &H4744) And (zd.ZWRoot.Manufacturer_Prod_ID = 12340 Or zd.ZWRoot.Manufacturer_Prod_ID = 12339 Or _
            zd.ZWRoot.Manufacturer_Prod_ID = 12337 Or zd.ZWRoot.Manufacturer_Prod_ID = 12338) Then
            If zd.ZWRoot.Manufacturer_Prod_ID = 12340 Or zd.ZWRoot.Manufacturer_Prod_ID = 12339 Then
                If SkipDeviceReads = True Then
                    worked = False
                Else
                    ' Reads configuration parameter 4 for this node and command class instance
                    ' into current_parm_val, which is passed by reference.
                    worked = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.ZWRoot.NodeID, 4, current_parm_val, WS, zd.ZWData.CommandClass_Instance)
                End If
                st.Append(HTML_StartRow())
                st.Append(HTML_StartCell("tablecell"))
                ' The Set button is appended whether or not the read worked, so a row always
                ' appears for matching devices.
                st.Append(FormButton("set_switch_reverse", "Set", PageName))
                st.Append("</td>")
                st.Append(HTML_StartCell("tablecell", 3))
                If worked = True Then
                    ' The raw value is passed through CITB before it is compared with the option
                    ' codes.
                    current_parm_val = CITB(current_parm_val)
                    preset = New clsJQuery.jqDropList("switch_reverse", PageName, False)
                    ' An option is marked selected only when the value equals its code, so a value
                    ' other than 0 or 1 leaves neither option selected.
                    preset.AddItem("Top paddle turns load On", "0", CBool(IIf((current_parm_val = 0), True, False)))
                    preset.AddItem("Bottom paddle turns load On", "1", CBool(IIf((current_parm_val = 1), True, False)))
                    st.Append("Switch Reverse:" & preset.Build())
                End If 'worked = true

                st.Append("</td>")
                st.Append("</tr>" & vbNewLine)
            End If 'zd.ZWRoot.Manufacturer_Prod_ID = 12340 Or zd.ZWRoot.Manufacturer_Prod_ID = 12339 Then

            ' 12339 also matched the block above, so that device gets both rows.
            If zd.ZWRoot.Manufacturer_Prod_ID = 12339 Or zd.ZWRoot.Manufacturer_Prod_ID = 12337 Or zd.ZWRoot.Manufacturer_Prod_ID = 12338 Then
                If SkipDeviceReads = True Then
                    worked = False
                Else
                    ' Parameter 3 drives the LED row.
                    worked = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.ZWRoot.NodeID, 3, current_parm_val, WS, zd.ZWData.CommandClass_Instance)
                End If
                st.Append(HTML_StartRow())
                st.Append(HTML_StartCell("tablecell"))
                st.Append(FormButton("set_led", "Set", PageName))
                st.Append("</td>")
                st.Append(HTML_StartCell("tablecell", 3))
                If worked = True Then
                    current_parm_val = CITB(current_parm_val)
                    ' preset is rebuilt for each row, and the field name led_always_on is paired
                    ' with the set_led button.
                    preset = New clsJQuery.jqDropList("led_always_on", PageName, False)
                    preset.AddItem("Off if controlled device is On", "0", CBool(IIf((current_parm_val = 0), True, False)))
                    preset.AddItem("On if controlled device is On", "1", CBool(IIf((current_parm_val = 1), True, False)))
                    ' Value 2 is the only code outside 0 and 1 that this list can select. Any
                    ' other value selects nothing.
                    preset.AddItem("Always Off", "2", CBool(IIf((current_parm_val = 2), True, False)))
                    st.Append("LED Mode:" & preset.Build())
                End If 'worked = true

                st.Append("</td>")
                st.Append("</tr>" & vbNewLine)
            End If 'zd.ZWRoot.Manufacturer_Prod_ID = 12339 Or zd.ZWRoot.Manufacturer_Prod_ID = 12337 Or zd.ZWRoot.Manufacturer_Prod_ID = 12338 Then
        End If


        ' Second gate, separate from the first: only 12340 and 12338 get the local and remote ramp
        ' settings.
        If (zd.ZWRoot.Manufacturer_Prod_Type = &H4447 Or zd.ZWRoot.Manufacturer_Prod_Type = &H4744) And (zd.ZWRoot.Manufacturer_Prod_ID = 12340 Or zd.ZWRoot.Manufacturer_Prod_ID = 12338) Then
            st.Append(HTML_StartRow())
            st.Append(HTML_StartCell("tablecell"))
            st.Append(FormButton("set_dimrate_local", "Set", PageName))
            st.Append("</td>")
            st.Append(HTML_StartCell("tablecell", 3))
            If SkipDeviceReads = True Then
                worked = False
            Else
                ' Parameter 9 (step) and parameter 10 (timer) are read one after the other. Both
                ' text boxes share one cell, separated by a line break.
                worked = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.ZWRoot.NodeID, 9, current_parm_val, WS, zd.ZWData.CommandClass_Instance)
            End If
            If worked = True Then
                current_parm_val = CITB(current_parm_val)
                ' The 1 to 99 range appears only in the label. Nothing here checks it, and the box
                ' is 3 characters wide.
                st.Append(FormTextBox("Ramp Rate for Local Control<br><br>Step (1-99):", "local_step", current_parm_val, 3, PageName))
            End If
            st.Append("<br>" & vbNewLine)
            If SkipDeviceReads = True Then
                worked = False
            Else
                worked = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.ZWRoot.NodeID, 10, current_parm_val, WS, zd.ZWData.CommandClass_Instance)
            End If
            If worked = True Then
                current_parm_val = CITB(current_parm_val)
                ' Per the label, the unit is 10 ms, so a value of 255 means 2.55 seconds.
                st.Append(FormTextBox("Timer (1-255)(1=10 milliseconds):", "local_timer", current_parm_val, 3, PageName))
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbNewLine)

            st.Append(HTML_StartRow())
            st.Append(HTML_StartCell("tablecell", 5))
            ' This note gets its own full-width row, placed before the remote setting it refers
            ' to.
            st.Append("The following setting requires firmware version 5.14 or later")
            st.Append("</td>")
            st.Append("</tr>" & vbNewLine)

            st.Append(HTML_StartRow())
            st.Append(HTML_StartCell("tablecell"))
            st.Append(FormButton("set_dimrate_remote", "Set", PageName))
            st.Append("</td>")
            st.Append(HTML_StartCell("tablecell", 3))
            If SkipDeviceReads = True Then
                worked = False
            Else
                ' Parameters 7 (step) and 8 (timer) mirror the local pair. The field names end in
                ' the parameter number so they differ from the local fields.
                worked = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.ZWRoot.NodeID, 7, current_parm_val, WS, zd.ZWData.CommandClass_Instance)
            End If
            If worked = True Then
                current_parm_val = CITB(current_parm_val)
                st.Append(FormTextBox("Ramp Rate for Remote Control<br><br>Step (1-99):", "local_step_7", current_parm_val, 3, PageName))
            End If
            st.Append("<br>" & vbNewLine)
            If SkipDeviceReads = True Then
                worked = False
            Else
                worked = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.ZWRoot.NodeID, 8, current_parm_val, WS, zd.ZWData.CommandClass_Instance)
            End If
            If worked = True Then
                current_parm_val = CITB(current_parm_val)
                st.Append(FormTextBox("Timer (1-255)(1=10 milliseconds):", "local_timer_8", current_parm_val, 3, PageName))
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbNewLine)
            ' Flips the lowest bit of iTR once, only after the ramp section. The rows built
            ' earlier leave it unchanged.
            iTR = iTR Xor 1
        End If 'zd.ZWRoot.Manufacturer_Prod_ID = 12340 Or zd.ZWRoot.Manufacturer_Prod_ID = 12338 Then
    End Sub

#End Region

End Class

' Builds HTML settings rows for a Z-Wave node's configuration parameters and collects error and
' status text for display. ModDevice_ZWave_Cooper picks which parameters to show from the node's
' command class and root generic type. For each one it reads the value from the device with the
' configuration-get call. It then appends a description row, a Set button cell and a drop-down
' cell to the shared StringBuilder. Each row it appends flips the low bit of the shared field iTR,
' while Append_Error and Append_Message grow the shared gLastConfigError and gLastConfigMessage
' strings, separating entries with an HTML line break.
Imports Zensys.ZWave.Devices
Imports Zensys.ZWave.CommandClasses
Imports HomeSeerAPI
Imports System.Text
Imports Scheduler
Imports System.Web
Imports System.Math

Partial Public Class WebCode_Settings

    Inherits PageBuilderAndMenu.clsPageBuilder

    ''' <summary>
    ''' Appends one settings row per configuration parameter the node supports, in the order 1, 6,
    ''' 2, 3, 7, 5. Each row gets a Set button and, only when the device read succeeded, a drop-down
    ''' preset to the reported value. When SkipDeviceReads is True no device reads are made, so no drop-downs
    ''' appear and the failure row is added. current_parm_val is ByRef, so the caller sees the last
    ''' value read.
    ''' </summary>
    Private Sub ModDevice_ZWave_Cooper(ByRef zd As clsZWaveDevice, ByRef zNet As clsZWNetwork_V3dot0, ByRef st As StringBuilder, _
                                            ByRef current_parm_val As Integer, ByRef post_error As Boolean, ByVal PageName As String, Optional ByVal SkipDeviceReads As Boolean = False)
        ' When the device or its data is missing, nothing is appended, so the caller gets neither
        ' parameter rows nor the failure row.
        If zd Is Nothing Then Exit Sub
        If zd.ZWData Is Nothing Then Exit Sub
        '   This function modifies  devices
        Dim ok As Boolean
        Dim dropD As clsJQuery.jqDropList = Nothing
        Dim ts As TimeSpan
        Dim parm_format As Byte
        Dim b_signed As Boolean = False
        ' b_signed gates parameters 1, 6, 2 and 3 and is True only for the binary and multilevel
        ' switch command classes. Because parameter 7 also needs the multilevel class, any other
        ' class can show at most parameter 5.
        Dim cc As Zensys.ZWave.CommandClasses.Types = zd.ZWData.CommandClass
        Select Case cc
            Case Zensys.ZWave.CommandClasses.Types.Switch_Binary, Zensys.ZWave.CommandClasses.Types.Switch_Multi_Level
                b_signed = True
        End Select
        If b_signed Then
            '   parameter 1
            If SkipDeviceReads = True Then
                ' With reads skipped, ok is False, so this row still gets its text and Set button
                ' but leaves the drop-down cell empty.
                ok = False
            Else
                Dim z As clsZWNetwork_V3dot0 = Nothing
                ' Reads parameter 1 into current_parm_val, and ok reports whether the read worked.
                ' Each later read overwrites both values.
                ok = zd.API(z).App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 1, current_parm_val, _
                                                                     parm_format, zd.ZWData.CommandClass_Instance)
            End If
            ' Each row is an 8-column description cell closed with </tr>, followed by a 1-column
            ' Set button cell and a 3-column drop-down cell that end with a second </tr>.
            st.Append(Web_UI_Util.HTML_StartRow())
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))

            st.Append(RM.GS("twosec_press"))
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
            ' Every row here names its button by prefixing the drop-down's name with set_.
            st.Append(FormButton("set_off_delay_1A", RM.GS("Set1"), PageName, True))
            st.Append("</td>")
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))
            If (ok = True) Then
                current_parm_val = Util.CITB(current_parm_val)
                dropD = New clsJQuery.jqDropList("off_delay_1A", PageName, False)
                ' Offers 256 choices from 0 to 255 seconds, each labelled with the formatted
                ' TimeSpan and carrying the number as its value. For example, a reading of 90
                ' becomes a 90-second TimeSpan and flags item "90" as selected. If the value after
                ' Util.CITB falls outside 0 to 255, no item is flagged.
                For hr As Integer = 0 To 255 Step 1
                    ts = New TimeSpan(0, 0, hr)
                    dropD.AddItem(Util.FormatTimeSpan(ts, True, True, False), hr.ToString(), CBool(Util.IIf(current_parm_val = hr, True, False)))
                Next
                st.Append(RM.GS("off_delay") & dropD.Build())
            End If

            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
            ' Flips the low bit of the shared iTR once per appended row, so its parity alternates
            ' from one row to the next.
            iTR = iTR Xor 1
        End If

        If b_signed Then
            '   parameter 6, Panic mode Enable
            If SkipDeviceReads = True Then
                ok = False
            Else
                Dim z As clsZWNetwork_V3dot0 = Nothing
                ok = zd.API(z).App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 6, current_parm_val, _
                                                                    parm_format, zd.ZWData.CommandClass_Instance)
            End If
            st.Append(Web_UI_Util.HTML_StartRow())
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))

            st.Append(RM.GS("panic_mode"))
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
            st.Append(FormButton("set_panic_enable_1A", RM.GS("Set1"), PageName, True))
            st.Append("</td>")
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))

            If (ok = True) Then
                current_parm_val = Util.CITB(current_parm_val)
                ' Any positive reading is reduced to 1. A reading of 5 therefore shows Enabled and
                ' comes back to the caller as 1, while zero or a negative value shows Disabled.
                If (current_parm_val > 0) Then
                    current_parm_val = 1
                End If
                dropD = New clsJQuery.jqDropList("panic_enable_1A", PageName, False)
                dropD.AddItem("Disabled", "0", CBool(Util.IIf(current_parm_val < 1, True, False)))
                dropD.AddItem("Enabled", "1", CBool(Util.IIf(current_parm_val > 0, True, False)))
                st.Append(RM.GS("Panic_mode2") & dropD.Build())
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
            iTR = iTR Xor 1
        End If

        ' panic mode ON time
        If b_signed Then
            If SkipDeviceReads = True Then
                ok = False
            Else
                Dim z As clsZWNetwork_V3dot0 = Nothing
                ok = zd.API(z).App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 2, current_parm_val, _
                                                                     parm_format, zd.ZWData.CommandClass_Instance)
            End If
            st.Append(Web_UI_Util.HTML_StartRow())
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
            st.Append("Set the ON time for this device when panic mode is enabled.")
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
            st.Append(FormButton("set_on_time_1A", "Set", PageName, True))
            st.Append("</td>")
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))
            If (ok = True) Then
                current_parm_val = Util.CITB(current_parm_val)
                dropD = New clsJQuery.jqDropList("on_time_1A", PageName, False)
                ' The 0 entry is always passed True for selected, and the loop below also flags
                ' whichever entry from 1 to 255 equals the read value.
                dropD.AddItem("Off Continuously", "0", True)
                For hr As Integer = 1 To 255 Step 1
                    ts = New TimeSpan(0, 0, hr)
                    dropD.AddItem(Util.FormatTimeSpan(ts, True, True, False), hr.ToString(), CBool(Util.IIf(current_parm_val = hr, True, False)))
                Next
                st.Append("ON Time in Panic Mode:" & dropD.Build())
            End If

            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
            iTR = iTR Xor 1

            If SkipDeviceReads = True Then
                ok = False
            Else
                Dim z As clsZWNetwork_V3dot0 = Nothing
                ' Parameter 3 is read in the same b_signed block as parameter 2, so the ON-time
                ' and OFF-time rows always appear together.
                ok = zd.API(z).App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 3, current_parm_val, _
                                                                    parm_format, zd.ZWData.CommandClass_Instance)
            End If
            st.Append(Web_UI_Util.HTML_StartRow())
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
            st.Append("Set the OFF time for this device when panic mode is enabled.")
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
            st.Append(FormButton("set_off_time_1A", "Set", PageName, True))
            st.Append("</td>")
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))
            If (ok = True) Then
                current_parm_val = Util.CITB(current_parm_val)
                dropD = New clsJQuery.jqDropList("off_time_1A", PageName, False)
                ' As with the ON time, entry 0 is always passed as selected, and the loop flags
                ' the entry matching the reading.
                dropD.AddItem("ON Continuously", "0", True)
                For hr As Integer = 1 To 255 Step 1
                    ts = New TimeSpan(0, 0, hr)
                    dropD.AddItem(Util.FormatTimeSpan(ts, True, True, False), hr.ToString(), CBool(Util.IIf(current_parm_val = hr, True, False)))
                Next
                st.Append("OFF Time in Panic Mode:" & dropD.Build())
            End If

            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
            iTR = iTR Xor 1
        End If


        ' Ramp Rate
        If (zd.ZWData.CommandClass = Zensys.ZWave.CommandClasses.Types.Switch_Multi_Level) Then
            '   parameter 7
            If SkipDeviceReads = True Then
                ok = False
            Else
                Dim z As clsZWNetwork_V3dot0 = Nothing
                ' Parameter 7 is read only for multilevel switches, which are one of the two
                ' b_signed classes.
                ok = zd.API(z).App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 7, current_parm_val, _
                                                                     parm_format, zd.ZWData.CommandClass_Instance)
            End If
            st.Append(Web_UI_Util.HTML_StartRow())
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
            st.Append("Set dimming ramp rate in seconds.")
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
            st.Append(FormButton("set_ramp_rate_1A", "Set", PageName, True))
            st.Append("</td>")
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))
            If (ok = True) Then
                current_parm_val = Util.CITB(current_parm_val)
                dropD = New clsJQuery.jqDropList("ramp_rate_1A", PageName, False)
                ' Entry 0 ("Instantly") is always passed as selected, and values from 1 to 255 are
                ' flagged only when they equal the reading.
                dropD.AddItem("Instantly", "0", True)
                For hr As Integer = 1 To 255 Step 1
                    ts = New TimeSpan(0, 0, hr)
                    dropD.AddItem(Util.FormatTimeSpan(ts, True, True, False), hr.ToString(), CBool(Util.IIf(current_parm_val = hr, True, False)))
                Next
                st.Append("Dimming ramp rate:" & dropD.Build())
            End If

            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
            iTR = iTR Xor 1
        End If

        ' power on level
        If (zd.ZWRoot.GenericType <> Zensys.ZWave.GenericDevices.Types.Switch_Remote) Then

            ' Parameter 5 depends only on the root generic type, not on the command class. It can
            ' therefore be the only row when the class is neither switch type.
            If SkipDeviceReads = True Then
                ok = False
            Else
                Dim z As clsZWNetwork_V3dot0 = Nothing
                ok = zd.API(z).App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 5, current_parm_val, _
                                                                     parm_format, zd.ZWData.CommandClass_Instance)
            End If
            st.Append(Web_UI_Util.HTML_StartRow())
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
            st.Append("Set if the switch turns ON the load when it powers on, turns OFF the load, restores the load to the last state.")
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
            st.Append(FormButton("set_power_on_level_1A", "Set", PageName, True))
            st.Append("</td>")
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))
            If (ok = True) Then
                current_parm_val = Util.CITB(current_parm_val)
                dropD = New clsJQuery.jqDropList("power_on_level_1A", PageName, False)
                ' Off (value 1) is always passed as selected, while On and Last State are flagged
                ' only for readings of 2 and 3.
                dropD.AddItem("Off", "1", True)
                dropD.AddItem("On", "2", CBool(Util.IIf(current_parm_val = 2, True, False)))
                dropD.AddItem("Last State", "3", CBool(Util.IIf(current_parm_val = 3, True, False)))
                st.Append("Power on state:" & dropD.Build())
            End If

            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
            iTR = iTR Xor 1
        End If

        ' ok holds only the result of the last read attempted. An earlier failure followed by a
        ' successful parameter 5 read therefore shows no failure row. If no parameter block runs,
        ' ok keeps its default False and the row is added, and it is also added whenever
        ' post_error is set.
        If ok = False Or post_error Then
            st.Append(Web_UI_Util.HTML_StartRow())
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
            st.Append("<font color=""#FF0000"">The command failed to be sent.</font>")
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
        End If
    End Sub
    Private Sub Append_Error(ByVal s As String)
        ' A Nothing field is first turned into an empty string so that Trim can be called on it.
        If gLastConfigError Is Nothing Then gLastConfigError = ""
        ' Content that is empty or only whitespace is replaced rather than extended. For example,
        ' adding "A" then "B" to an empty field gives "A" first, then "A<br>", a line break and
        ' "B".
        If String.IsNullOrEmpty(gLastConfigError.Trim()) Then
            gLastConfigError = s
        Else
            gLastConfigError &= "<br>" & vbNewLine & s
        End If
    End Sub

    Private Sub Append_Message(ByVal s As String)
        ' Works the same way as Append_Error but on gLastConfigMessage: a Nothing or
        ' whitespace-only value is replaced, otherwise the new entry is joined on with <br> and a
        ' line break.
        If gLastConfigMessage Is Nothing Then gLastConfigMessage = ""
        If String.IsNullOrEmpty(gLastConfigMessage.Trim()) Then
            gLastConfigMessage = s
        Else
            gLastConfigMessage &= "<br>" & vbNewLine & s
        End If
    End Sub

End Class

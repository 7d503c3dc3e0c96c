' Builds the HTML settings rows for a door lock by reading its Z-Wave configuration parameters and
' showing each reply as a pre-selected drop-list beside a Set button. One routine appends
' everything to the caller's StringBuilder, one block per parameter. Each block runs in the same
' order: read the parameter, write the description row, write the button cell, add the drop-list
' only if the read succeeded, then add a red warning row when the read failed or the caller passed
' post_error. The variables b, current_parm_val and selection are shared by all the blocks, so
' each block acts on the read made just before it. Some rows depend on the lock itself:
' three-level audio and the language row appear only for product types 1 and 2, and the re-lock
' delay row appears only when auto re-lock reads as on.
Option Strict Off
Option Explicit On

Imports HomeSeerAPI
Imports Scheduler
Imports Microsoft.VisualBasic
Imports HSPI_ZFlash.HSPI
Imports ZWPacket
Imports System.Threading

Partial Public Class WebCode_Settings
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder

    '==================================================================================================
    Private Sub ModDevice_ZWave_Yale(ByRef zd As clsZWaveDevice, ByRef zNet As clsZWNetwork_V3dot0, ByRef st As System.Text.StringBuilder, ByRef current_parm_val As Integer, ByRef post_error As Boolean, ByRef DidConfig As Boolean, PageName As String, Optional SkipDeviceReads As Boolean = False)
        '==================================================================================================
        Dim b As Boolean
        ' Renders the configuration rows for the lock, one block per Z-Wave configuration
        ' parameter: 8 operating mode, 1 audio, 5 language, 2 auto re-lock, 3 re-lock delay, 4
        ' wrong-code limit and 7 lockout period. With SkipDeviceReads True no parameter is read and b stays
        ' False, so only the descriptions and Set buttons are emitted, with no drop-lists and no
        ' warnings. current_parm_val is ByRef, so the caller is left with the last value read.
        Dim selection As Scheduler.clsJQuery.jqDropList = Nothing
        Dim iBufferSize As Byte
        Dim ts As TimeSpan

        ' b is True only when the GET gets a reply, and current_parm_val then holds the value
        ' read. When b is False the drop-list code below is skipped, so a stale current_parm_val
        ' is never used to pick a selection.
        If SkipDeviceReads = False Then b = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 8, current_parm_val, iBufferSize, zd.ZWData.CommandClass_Instance)
        ' DidConfig is set True in each block whether or not the read succeeds, so the caller sees
        ' it set even when the lock never answered.
        DidConfig = True
        st.Append(HTML_StartRow)
        st.Append(HTML_StartCell("tablecell", 8))
        st.Append("This setting determines the operating mode for the lock.")
        st.Append("<br>" & vbCrLf & HTML_StartFont("#FF0000"))
        st.Append("Be advised that changing this setting can result in you being unable to enter")
        st.Append(" the home without the door key.</font><br>" & vbCrLf)
        st.Append(AddNBSP(5) & "Vacation Mode: ALL USER codes are disabled.<br>" & vbCrLf)
        st.Append(AddNBSP(5) & "Privacy Mode: ALL codes are disabled and Z-Wave lock/unlock is disabled.")
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)
        st.Append(HTML_StartCell("tablecell", 1))
        st.Append(FormButton("set_yale_operating", "Set", PageName))
        st.Append("</td>")
        st.Append(HTML_StartCell("tablecell", 3))
        ' The cell is opened before this check, so a failed read still leaves an empty control
        ' cell and keeps the table's columns aligned.
        If b = True Then
            current_parm_val = CITB(current_parm_val)
            selection = New Scheduler.clsJQuery.jqDropList("yale_operating", PageName, False)
            ' Normal Mode is the fallback. It is flagged for every value other than 1 or 2, so 0,
            ' or an unexpected 5, shows as Normal. The three conditions exclude each other, so
            ' exactly one entry is flagged.
            selection.AddItem("Normal Mode", "0", CBool(IIf(current_parm_val >= 1 And current_parm_val <= 2, False, True)))
            selection.AddItem("Vacation Mode", "1", CBool(IIf(current_parm_val = 1, True, False)))
            selection.AddItem("Privacy Mode", "2", CBool(IIf(current_parm_val = 2, True, False)))
            st.Append("Operating Mode:" & selection.Build)
        End If
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)
        If SkipDeviceReads = False Then
            ' post_error is only read here, never changed. A caller that passes True gets this
            ' warning under every block, even when that block's own read succeeded.
            If b = False Or post_error = True Then
                st.Append(HTML_StartRow)
                st.Append(HTML_StartCell("tablecell", 8))
                st.Append("<font color=""#FF0000"">No response from the lock.  Please make sure the lock is powered, communicating and operating properly.</font>")
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)
            End If
        End If

        ' iTR's low bit flips once per emitted block. The number of blocks varies from five to
        ' seven, depending on product type and auto re-lock, so the final parity left for later
        ' code varies with it.
        iTR = iTR Xor 1

        DidConfig = True
        If SkipDeviceReads = False Then b = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 1, current_parm_val, iBufferSize, zd.ZWData.CommandClass_Instance)
        st.Append(HTML_StartRow)
        st.Append(HTML_StartCell("tablecell", 8))
        st.Append("This setting sets the audio mode for the lock.")
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)
        st.Append(HTML_StartCell("tablecell", 1))
        st.Append(FormButton("set_yale_audio", "Set", PageName))
        st.Append("</td>")
        st.Append(HTML_StartCell("tablecell", 3))
        If b = True Then
            current_parm_val = CITB(current_parm_val)
            selection = New Scheduler.clsJQuery.jqDropList("yale_audio", PageName, False)
            ' Product types 1 and 2 get three volume levels. Any other type gets a two-entry
            ' On/Off list.
            If zd.ZWRoot.Manufacturer_Prod_Type = 1 Or zd.ZWRoot.Manufacturer_Prod_Type = 2 Then
                ' Silent also catches 0, and High catches anything above 2, so one of the three
                ' entries is always flagged.
                selection.AddItem("Silent", "1", CBool(IIf(current_parm_val < 2, True, False)))
                selection.AddItem("Low", "2", CBool(IIf(current_parm_val = 2, True, False)))
                selection.AddItem("High", "3", CBool(IIf(current_parm_val > 2, True, False)))
            Else
                ' On posts 3 and is flagged for every value except 1, so a reading of 2 or 3 shows
                ' as On. Off posts 1.
                selection.AddItem("On", "3", CBool(IIf(current_parm_val = 1, False, True)))
                selection.AddItem("Off", "1", CBool(IIf(current_parm_val = 1, True, False)))
            End If
            st.Append("Audio Mode:" & selection.Build)
        End If
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)
        If SkipDeviceReads = False Then
            If b = False Or post_error = True Then
                st.Append(HTML_StartRow)
                st.Append(HTML_StartCell("tablecell", 8))
                st.Append("<font color=""#FF0000"">No response from the lock.  Please make sure the lock is powered, communicating and operating properly.</font>")
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)
            End If
        End If
        iTR = iTR Xor 1

        ' Other product types skip this whole block, including its iTR flip, so no language row
        ' and no warning appear for them.
        If zd.ZWRoot.Manufacturer_Prod_Type = 1 Or zd.ZWRoot.Manufacturer_Prod_Type = 2 Then
            If SkipDeviceReads = False Then b = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 5, current_parm_val, iBufferSize, zd.ZWData.CommandClass_Instance)
            If b = True Then current_parm_val = CITB(current_parm_val)

            DidConfig = True
            st.Append(HTML_StartRow)
            st.Append(HTML_StartCell("tablecell", 8))
            st.Append("This setting selects the language for the lock.")
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
            st.Append(HTML_StartCell("tablecell", 1))
            st.Append(FormButton("set_yale_lang", "Set", PageName))
            st.Append("</td>")
            st.Append(HTML_StartCell("tablecell", 3))
            ' Here the drop-list is created before the b check, but Build runs only when the read
            ' succeeded, so a failed read still leaves the cell empty as in the other blocks.
            selection = New Scheduler.clsJQuery.jqDropList("yale_lang", PageName, False)
            If b = True Then
                current_parm_val = CITB(current_parm_val)
                selection.AddItem("English", "1", CBool(IIf(current_parm_val < 2, True, False)))
                selection.AddItem("French", "2", CBool(IIf(current_parm_val = 2, True, False)))
                selection.AddItem("Spanish", "3", CBool(IIf(current_parm_val > 2, True, False)))
                st.Append("Language:" & selection.Build)
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
            If SkipDeviceReads = False Then
                If b = False Or post_error = True Then
                    st.Append(HTML_StartRow)
                    st.Append(HTML_StartCell("tablecell", 8))
                    st.Append("<font color=""#FF0000"">No response from the lock.  Please make sure the lock is powered, communicating and operating properly.</font>")
                    st.Append("</td>")
                    st.Append("</tr>" & vbCrLf)
                End If
            End If
            iTR = iTR Xor 1
        End If


        ' This first read of parameter 2 drives only the ON/OFF list. Whether the delay row
        ' appears is decided by the second read further down.
        If SkipDeviceReads = False Then b = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 2, current_parm_val, iBufferSize, zd.ZWData.CommandClass_Instance)
        If b = True Then current_parm_val = CITB(current_parm_val)

        DidConfig = True
        st.Append(HTML_StartRow)
        st.Append(HTML_StartCell("tablecell", 8))
        st.Append("This setting enables or disables the 'Auto Re-lock' feature.")
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)
        st.Append(HTML_StartCell("tablecell", 1))
        st.Append(FormButton("set_yale_autolock", "Set", PageName))
        st.Append("</td>")
        st.Append(HTML_StartCell("tablecell", 3))
        If b = True Then
            current_parm_val = CITB(current_parm_val)
            selection = New Scheduler.clsJQuery.jqDropList("yale_autolock", PageName, False)
            ' OFF posts 0 and ON posts 255. Any positive reading, e.g. 1 or 255, flags ON, and 0
            ' or a negative value flags OFF.
            selection.AddItem("OFF", "0", CBool(IIf(current_parm_val < 1, True, False)))
            selection.AddItem("ON", "255", CBool(IIf(current_parm_val > 0, True, False)))
            st.Append("Autolock Mode:" & selection.Build)
        End If
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)
        If SkipDeviceReads = False Then
            If b = False Or post_error = True Then
                st.Append(HTML_StartRow)
                st.Append(HTML_StartCell("tablecell", 8))
                st.Append("<font color=""#FF0000"">No response from the lock.  Please make sure the lock is powered, communicating and operating properly.</font>")
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)
            End If
        End If

        iTR = iTR Xor 1

        Dim bAutoRelockOn As Boolean = False

        ' Parameter 2 is read again here only to decide whether the delay row is shown. The delay
        ' row appears only when that read succeeds and reports auto re-lock on. If the read fails,
        ' the row and its warning are both omitted. With SkipDeviceReads True this never runs.
        If SkipDeviceReads = False Then b = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 2, current_parm_val, iBufferSize, zd.ZWData.CommandClass_Instance)
        If b = True Then current_parm_val = CITB(current_parm_val)
        ' bAutoRelockOn comes only from this second read. A lock that answered the first read but
        ' not this one hides the delay row.
        If b = True And current_parm_val > 0 Then bAutoRelockOn = True

        ' When auto re-lock is off, this block is skipped entirely: no row, no warning and no iTR
        ' flip.
        If bAutoRelockOn = True Then
            If SkipDeviceReads = False Then b = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 3, current_parm_val, iBufferSize, zd.ZWData.CommandClass_Instance)

            DidConfig = True
            st.Append(HTML_StartRow)
            st.Append(HTML_StartCell("tablecell", 8))
            st.Append("This setting determines the amount of time after the lock is unlocked, until")
            st.Append(" the automatic re-lock feture will cause the door to be re-locked.")
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
            st.Append(HTML_StartCell("tablecell", 1))
            st.Append(FormButton("set_yale_autolocktime", "Set", PageName))
            st.Append("</td>")
            st.Append(HTML_StartCell("tablecell", 3))
            If b = True Then
                current_parm_val = CITB(current_parm_val)
                selection = New Scheduler.clsJQuery.jqDropList("yale_autolocktime", PageName, False)
                ' TimeSpan(hours, minutes, seconds) takes the parameter as plain seconds. The
                ' 5-second entry is built outside the loop and is always flagged selected.
                ts = New TimeSpan(0, 0, 5)
                selection.AddItem(FormatTimeSpan(ts, True, True, False), "5", True)

                ' The entries cover 6 to 255 seconds, and each one posts its seconds count as
                ' text; for example, 90 is displayed through FormatTimeSpan as 1 minute 30
                ' seconds. A reading of 0 to 5 matches nothing in the loop, so the 5-second entry
                ' is then the only one flagged.
                For sec1 As Integer = 6 To 255
                    ts = New TimeSpan(0, 0, sec1)
                    selection.AddItem(FormatTimeSpan(ts, True, True, False), CStr(sec1), CBool(IIf(current_parm_val = sec1, True, False)))
                Next
                st.Append("Autolock Time:" & selection.Build)
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            If SkipDeviceReads = False Then
                If b = False Or post_error = True Then
                    st.Append(HTML_StartRow)
                    st.Append(HTML_StartCell("tablecell", 8))
                    st.Append("<font color=""#FF0000"">No response from the lock.  Please make sure the lock is powered, communicating and operating properly.</font>")
                    st.Append("</td>")
                    st.Append("</tr>" & vbCrLf)
                End If
            End If
            iTR = iTR Xor 1

        End If

        ' Parameter 4 is read with no dependency on earlier blocks, so this row appears for every
        ' product type.
        If SkipDeviceReads = False Then b = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 4, current_parm_val, iBufferSize, zd.ZWData.CommandClass_Instance)

        DidConfig = True
        st.Append(HTML_StartRow)
        st.Append(HTML_StartCell("tablecell", 8))
        st.Append("This setting determines how many times a wrong code can be entered on the")
        st.Append(" keypad before the lock will send a TAMPER ALARM and will go into its")
        st.Append(" shutdown mode where the lock will be disabled for a period of time.")
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)
        st.Append(HTML_StartCell("tablecell", 1))
        st.Append(FormButton("set_yale_wrongcode", "Set", PageName))
        st.Append("</td>")
        st.Append(HTML_StartCell("tablecell", 3))
        If b = True Then
            current_parm_val = CITB(current_parm_val)
            selection = New Scheduler.clsJQuery.jqDropList("yale_wrongcode", PageName, False)
            ' Once is always flagged, the way the 5-second delay entry is. A reading of 2 to 7
            ' also flags its own entry, and any other reading, e.g. 0 or 9, leaves Once as the
            ' only flagged entry.
            selection.AddItem("Once", "1", True)
            selection.AddItem("Twice", "2", CBool(IIf(current_parm_val = 2, True, False)))
            selection.AddItem("Three Times", "3", CBool(IIf(current_parm_val = 3, True, False)))
            selection.AddItem("Four Times", "4", CBool(IIf(current_parm_val = 4, True, False)))
            selection.AddItem("Five Times", "5", CBool(IIf(current_parm_val = 5, True, False)))
            selection.AddItem("Six Times", "6", CBool(IIf(current_parm_val = 6, True, False)))
            selection.AddItem("Seven Times", "7", CBool(IIf(current_parm_val = 7, True, False)))
            st.Append("Tamper Threshold:" & selection.Build)
        End If
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)
        If SkipDeviceReads = False Then
            If b = False Or post_error = True Then
                st.Append(HTML_StartRow)
                st.Append(HTML_StartCell("tablecell", 8))
                st.Append("<font color=""#FF0000"">No response from the lock.  Please make sure the lock is powered, communicating and operating properly.</font>")
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)
            End If
        End If
        iTR = iTR Xor 1

        ' Parameter 7 is read only to pre-select the lockout period. Its row and warning follow
        ' the same pattern as the wrong-code block.
        If SkipDeviceReads = False Then b = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 7, current_parm_val, iBufferSize, zd.ZWData.CommandClass_Instance)

        DidConfig = True
        st.Append(HTML_StartRow)
        st.Append(HTML_StartCell("tablecell", 8))
        st.Append("This setting determines the amount of time after the wrong code limit has been reached, until")
        st.Append(" the shutdown period ends and the lock will resume normal operation.")
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)
        st.Append(HTML_StartCell("tablecell", 1))
        st.Append(FormButton("set_yale_shutdowntime", "Set", PageName))
        st.Append("</td>")
        st.Append(HTML_StartCell("tablecell", 3))
        If b = True Then
            current_parm_val = CITB(current_parm_val)
            selection = New Scheduler.clsJQuery.jqDropList("yale_shutdowntime", PageName, False)
            ' The list offers 1 to 255 seconds, and each entry posts its seconds count, so the
            ' posted value and the parameter value share one unit.
            For sec2 As Integer = 1 To 255
                ts = New TimeSpan(0, 0, sec2)
                ' A reading of 0 has no entry of its own, so the 120-second entry, which posts
                ' 120, is flagged in its place. Any other reading flags only its matching entry,
                ' or none if it falls outside 1 to 255.
                If sec2 = 120 And current_parm_val = 0 Then
                    selection.AddItem(FormatTimeSpan(ts, True, True, False), CStr(sec2), True)
                Else
                    selection.AddItem(FormatTimeSpan(ts, True, True, False), CStr(sec2), CBool(IIf(current_parm_val = sec2, True, False)))
                End If
            Next
            st.Append("Tamper Lockout Period:" & selection.Build)
        End If
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)
        If SkipDeviceReads = False Then
            If b = False Or post_error = True Then
                st.Append(HTML_StartRow)
                st.Append(HTML_StartCell("tablecell", 8))
                st.Append("<font color=""#FF0000"">No response from the lock.  Please make sure the lock is powered, communicating and operating properly.</font>")
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)
            End If
        End If

        ' The final flip closes the lockout block. It runs even when SkipDeviceReads is True,
        ' because each block flips iTR whether or not it read the lock.
        iTR = iTR Xor 1

    End Sub

End Class

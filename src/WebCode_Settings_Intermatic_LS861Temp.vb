' Builds the HTML settings rows for two kinds of Z-Wave devices: a PE653 unit (operating mode and
' fireman timeout) and an LS861 temperature sensor. Each block reads one configuration parameter
' from the node, unless SkipDeviceReads is set. It then appends a title row, a Set button cell and
' a drop list to the shared StringBuilder, flagging the option that matches the value read. A red
' warning row follows any block whose read failed or was skipped, and every block when post_error
' is set. All blocks reuse the caller's current_parm_val as their working value, so each parameter
' overwrites what the previous one left there.
Option Strict Off
Option Explicit On

Imports System.Web
Imports Scheduler
Imports HomeSeerAPI
Imports System.Collections.Generic
Imports HomeSeerAPI.Web_UI_Util
Imports ZWave_Company
Imports HomeSeerAPI.clsZWaveDevice
Imports ZWaveLibrary.clsGeneralUtil.TraceLevel
Imports System.Text
Imports System.Timers

Imports ZWaveLibrary.clsGeneralUtil

Partial Public Class WebCode_Settings
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder

#Region "Z-Wave Device Configuration HTML"

    ''' <summary>
    ''' Appends the PE653 rows for parameter 19 and then parameter 2. DidConfig ends up reflecting
    ''' only the second block. A failed parameter 19 read sets it False, but a successful parameter
    ''' 2 read without post_error sets it True again. With post_error set, both blocks get a warning
    ''' and DidConfig finishes False.
    ''' </summary>
    Private Sub ModDevice_ZWave_Intermatic(ByRef zd As clsZWaveDevice, ByRef zNet As clsZWNetwork_V3dot0, ByRef st As StringBuilder, ByRef current_parm_val As Integer, ByRef post_error As Boolean, ByRef DidConfig As Boolean, ByVal PageName As String, Optional ByVal SkipDeviceReads As Boolean = False)
        Dim bFirstTime As Boolean
        Dim list As clsJQuery.jqDropList = Nothing
        Dim this_size As Byte

        ' Any other device appends nothing and leaves DidConfig and current_parm_val as the caller
        ' passed them.
        If (clsZwave.IsIntermaticPE653(zd)) Then

            'Parameter #19 in PE653RC's manual: HOM-19 - Operating Mode
            bFirstTime = Not SkipDeviceReads AndAlso zd.API().App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 19, current_parm_val, this_size, zd.ZWData.CommandClass_Instance)


            st.Append(Web_UI_Util.HTML_StartRow())
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
            st.Append("Set the PE653RC Operating Mode")
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
            st.Append(FormButton("set_pe653_mode", "Set", PageName, True))
            st.Append("</td>")

            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))
            list = New clsJQuery.jqDropList("pe653_mode", PageName, False)
            ' CITB runs only after a successful read. On failure the list is still rendered,
            ' compared against whatever value current_parm_val holds.
            If (bFirstTime) Then
                DidConfig = True
                current_parm_val = CITB(current_parm_val)
            End If
            ' Unknown is always added with its selected flag set, next to whichever numbered
            ' option matches. For example, a value of 3 matches none of 0 to 2, so only Unknown is
            ' flagged.
            list.AddItem("Unknown", "-1", True)
            list.AddItem("Pool Installed Only", "0", CBool(IIf(current_parm_val = 0, True, False)))
            list.AddItem("Spa Installed Only", "1", CBool(IIf(current_parm_val = 1, True, False)))
            list.AddItem("Both a Pool and Spa are Installed", "2", CBool(IIf(current_parm_val = 2, True, False)))
            st.Append("Mode:")
            st.Append(list.Build)
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
            ' A warning row appears when the read failed, when SkipDeviceReads skipped the read, or when the
            ' last post failed. The post failure message takes precedence.
            If (Not bFirstTime Or post_error) Then
                ' Any warning clears DidConfig, even though the drop list above was already
                ' emitted.
                DidConfig = False
                st.Append(Web_UI_Util.HTML_StartRow())
                st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
                If (post_error) Then
                    st.Append("<font color=""#FF0000"">" & RM.GS("command_failed") & "</font>")
                Else
                    st.Append("<font color=""#FF0000"">" & RM.GS("no_response2") & "</font>")
                End If
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)
            End If


            'Parameter #2 in PE653RC's manual: HOM-2 - Fireman Timeout
            bFirstTime = Not SkipDeviceReads AndAlso zd.API().App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 2, current_parm_val, this_size, zd.ZWData.CommandClass_Instance)
            ' The shift keeps only the bits above the low byte, and it runs even when the read
            ' failed or was skipped. For example, 1280 (0x0500) becomes 5 before CITB, matching
            ' the 5-minute option.
            current_parm_val = current_parm_val >> 8

            st.Append(Web_UI_Util.HTML_StartRow())
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
            st.Append("Set the PE653RC Fireman Timeout")
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
            st.Append(FormButton("set_pe653_fireman_timeout", "Set", PageName, True))
            st.Append("</td>")

            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))
            list = New clsJQuery.jqDropList("pe653_fireman_timeout", PageName, False)
            If (bFirstTime) Then
                DidConfig = True
                current_parm_val = CITB(current_parm_val)
            End If
            list.AddItem("Unknown", "-1", True)
            ' Disabled is the value 255, and 0 to 15 are the cool-down minutes. Any other shifted
            ' value leaves only Unknown flagged.
            list.AddItem("Disabled", "255", CBool(IIf(current_parm_val = 255, True, False)))
            list.AddItem("Enabled with no cool down period", "0", CBool(IIf(current_parm_val = 0, True, False)))
            list.AddItem("Enabled with cool down period = 1 minute", "1", CBool(IIf(current_parm_val = 1, True, False)))
            list.AddItem("Enabled with cool down period = 2 minute", "2", CBool(IIf(current_parm_val = 2, True, False)))
            list.AddItem("Enabled with cool down period = 3 minute", "3", CBool(IIf(current_parm_val = 3, True, False)))
            list.AddItem("Enabled with cool down period = 4 minute", "4", CBool(IIf(current_parm_val = 4, True, False)))
            list.AddItem("Enabled with cool down period = 5 minute", "5", CBool(IIf(current_parm_val = 5, True, False)))
            list.AddItem("Enabled with cool down period = 6 minute", "6", CBool(IIf(current_parm_val = 6, True, False)))
            list.AddItem("Enabled with cool down period = 7 minute", "7", CBool(IIf(current_parm_val = 7, True, False)))
            list.AddItem("Enabled with cool down period = 8 minute", "8", CBool(IIf(current_parm_val = 8, True, False)))
            list.AddItem("Enabled with cool down period = 9 minute", "9", CBool(IIf(current_parm_val = 9, True, False)))
            list.AddItem("Enabled with cool down period = 10 minute", "10", CBool(IIf(current_parm_val = 10, True, False)))
            list.AddItem("Enabled with cool down period = 11 minute", "11", CBool(IIf(current_parm_val = 11, True, False)))
            list.AddItem("Enabled with cool down period = 12 minute", "12", CBool(IIf(current_parm_val = 12, True, False)))
            list.AddItem("Enabled with cool down period = 13 minute", "13", CBool(IIf(current_parm_val = 13, True, False)))
            list.AddItem("Enabled with cool down period = 14 minute", "14", CBool(IIf(current_parm_val = 14, True, False)))
            list.AddItem("Enabled with cool down period = 15 minute", "15", CBool(IIf(current_parm_val = 15, True, False)))
            st.Append("Mode:")
            st.Append(list.Build)
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
            If (Not bFirstTime Or post_error) Then
                ' A failure here clears DidConfig even when parameter 19 was read successfully.
                DidConfig = False
                st.Append(Web_UI_Util.HTML_StartRow())
                st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
                If (post_error) Then
                    st.Append("<font color=""#FF0000"">" & RM.GS("command_failed") & "</font>")
                Else
                    st.Append("<font color=""#FF0000"">" & RM.GS("no_response2") & "</font>")
                End If
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Appends three LS861 blocks for parameters 1, 2 and 3, with no DidConfig output. Unlike the
    ''' PE653 method, a drop list is built only after a successful read. A failed or skipped read
    ''' therefore leaves an empty cell followed by the warning row.
    ''' </summary>
    Private Sub ModDevice_ZWave_LS861_Temp(ByRef zd As clsZWaveDevice, ByRef zNet As clsZWNetwork_V3dot0, ByRef st As StringBuilder, ByRef current_parm_val As Integer, ByRef post_error As Boolean, ByVal PageName As String, Optional ByVal SkipDeviceReads As Boolean = False)
        Dim i As Integer
        Dim bFirstTime As Boolean
        Dim rlist As clsJQuery.jqDropList = Nothing
        Dim this_size As Byte

        ' AndAlso short-circuits, so when SkipDeviceReads is True the device is never queried and every row
        ' shows its warning.
        bFirstTime = Not SkipDeviceReads AndAlso zd.API().App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 1, current_parm_val, this_size, zd.ZWData.CommandClass_Instance)

        st.Append(Web_UI_Util.HTML_StartRow())
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
        st.Append(RM.GS("sensor_update"))
        ' Both hint strings share one title cell, separated by a line break.
        st.Append("<br>" & vbCrLf & RM.GS("wake_note"))
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
        ' Each LS861 block pairs a FormButton with a drop list whose names share the 861 prefix.
        st.Append(FormButton("set_861_delta", RM.GS("Set"), PageName, True))
        st.Append("</td>")

        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))
        ' This block applies CITB even when the read failed, while the two later blocks apply it
        ' only on success.
        current_parm_val = CITB(current_parm_val)

        If (bFirstTime) Then
            rlist = New clsJQuery.jqDropList("861_delta_value", PageName, False)
            ' Option 2 is always flagged, and each of 3 to 50 is flagged when it equals the value.
            ' The list covers 2 to 50 only, so a value of 10 flags both 2 and 10, and a value of
            ' 60 flags only 2.
            rlist.AddItem("2", "2", True)
            For i = 3 To 50
                rlist.AddItem(i.ToString, i.ToString, CBool(IIf(current_parm_val = i, True, False)))
            Next
            st.Append(RM.GS("temp_report"))
            st.Append(rlist.Build)
        End If
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        ' A post failure shows wake4hours, and a failed or skipped read shows try_waking. All
        ' three LS861 blocks use this same pair.
        If (Not bFirstTime Or post_error) Then
            st.Append(Web_UI_Util.HTML_StartRow())
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
            If (post_error) Then
                st.Append("<font color=""#FF0000"">" & RM.GS("wake4hours") & "</font>")
            Else
                st.Append("<font color=""#FF0000"">" & RM.GS("try_waking") & "</font>")
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
        End If

        ' Flips the lowest bit of iTR once per block. After all three blocks it ends flipped
        ' relative to its value on entry.
        iTR = iTR Xor 1

        'Parameter #2 in  LS861 Aeon Temp Sensor User's Manual: Celsius or Fahrenheit

        bFirstTime = Not SkipDeviceReads AndAlso zd.API().App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 2, current_parm_val, this_size, zd.ZWData.CommandClass_Instance)

        st.Append(Web_UI_Util.HTML_StartRow())
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
        st.Append(RM.GS("Cels_or_Far"))
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
        ' This button is labelled with the Set1 resource rather than Set.
        st.Append(FormButton("set_861_scale", RM.GS("Set1"), PageName, True))
        st.Append("</td>")

        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))
        If (bFirstTime) Then
            current_parm_val = CITB(current_parm_val)
            rlist = New clsJQuery.jqDropList("861_scale_value", PageName, False)
            ' Celsius is flagged for a value below 1 and Fahrenheit otherwise, so exactly one of
            ' the two is flagged. For example, 0 selects Celsius and 1 selects Fahrenheit. The
            ' Fahrenheit option posts 99, not the value that was read.
            rlist.AddItem("Celsius", "0", CBool(IIf(current_parm_val < 1, True, False)))
            rlist.AddItem("Fahrenheit", "99", CBool(IIf(current_parm_val < 1, False, True)))
            st.Append(RM.GS("Scale"))
            st.Append(rlist.Build)
        End If
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        ' Same warning rule as the first block, judged on this block's read of parameter 2.
        If (Not bFirstTime Or post_error) Then
            st.Append(Web_UI_Util.HTML_StartRow())
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
            If (post_error) Then
                st.Append("<font color=""#FF0000"">" & RM.GS("wake4hours") & "</font>")
            Else
                st.Append("<font color=""#FF0000"">" & RM.GS("try_waking") & "</font>")
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
        End If

        ' Second of the three iTR toggles.
        iTR = iTR Xor 1

        ' The parameter 3 read comes before its title row is appended, so a slow or failed read
        ' delays only this block's output.
        bFirstTime = Not SkipDeviceReads AndAlso zd.API().App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 3, current_parm_val, this_size, zd.ZWData.CommandClass_Instance)

        'Parameter #3 in LS861 Aeon Temp Sensor User's Manual: Wake up/send options
        st.Append(Web_UI_Util.HTML_StartRow())
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
        st.Append(RM.GS("sensor_options"))
        st.Append("&nbsp;" & RM.GS("enable_sensor"))
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
        st.Append(FormButton("set_861_wakeup_send", RM.GS("Set"), PageName, True))
        st.Append("</td>")

        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))
        If (bFirstTime) Then
            ' Conversion happens only on success. On failure, current_parm_val keeps what the call
            ' left there, and the list is not built.
            current_parm_val = CITB(current_parm_val)
            rlist = New clsJQuery.jqDropList("861_wakeup_send", PageName, False)
            ' Zero flags Disabled, and any nonzero value, such as 1 or 5, flags Enabled. Enabled
            ' posts 99, so the submitted value can differ from the one read.
            rlist.AddItem("Disabled", "0", CBool(IIf(current_parm_val = 0, True, False)))
            rlist.AddItem("Enabled", "99", CBool(IIf(current_parm_val = 0, False, True)))
            st.Append(RM.GS("temp_wakeup"))
            st.Append(rlist.Build)
        End If
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        ' When SkipDeviceReads is True, this warning appears for all three blocks along with empty
        ' list cells.
        If (Not bFirstTime Or post_error) Then
            st.Append(Web_UI_Util.HTML_StartRow())
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
            If (post_error) Then
                st.Append("<font color=""#FF0000"">" & RM.GS("wake4hours") & "</font>")
            Else
                st.Append("<font color=""#FF0000"">" & RM.GS("try_waking") & "</font>")
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
        End If

        ' Third toggle of iTR, leaving it flipped relative to its value on entry.
        iTR = iTR Xor 1

    End Sub

#End Region

End Class

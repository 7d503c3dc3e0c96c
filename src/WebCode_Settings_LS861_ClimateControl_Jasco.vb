' Appends HTML table rows with setting controls for several kinds of Z-Wave device to a
' StringBuilder passed in by the caller. Before most blocks, a method reads one configuration
' parameter from the device. The matching drop list or text box is built only when that read
' succeeds, and SkipDeviceReads turns every such read into a failure. The two 861 methods then add
' a red hint row in place of the missing control, while the climate block builds its list from a
' value already held in zd.ZWData. Every method overwrites the caller's current_parm_val with each
' value it reads, and most blocks flip the shared iTR field once as they finish.
Imports System.Text
Imports Scheduler
Imports HomeSeerAPI
Imports vb = Microsoft.VisualBasic

Partial Public Class WebCode_Settings
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder

    ''' <summary>
    ''' Covers configuration parameters 1 and 2, each with its own read, its own header row, its own
    ''' control row and an optional hint row. The caller's current_parm_val holds parameter 2's
    ''' value afterwards, or whatever stayed in it when the reads were skipped.
    ''' </summary>
    Private Sub ModDevice_ZWave_LS861_Humidity(ByRef zd As clsZWaveDevice, ByRef zNet As clsZWNetwork_V3dot0, ByRef st As System.Text.StringBuilder, ByRef current_parm_val As Integer, ByRef post_error As Boolean, ByVal PageName As String, Optional ByVal SkipDeviceReads As Boolean = False)
        Dim hv As Integer
        Dim b_OK As Boolean
        Dim jdl As clsJQuery.jqDropList = Nothing


        'Get the current value of Humidity Reporting Threshold
        Dim bSZ As Byte
        ' When SkipDeviceReads is True, the device is not queried. b_OK stays False, so the drop list is left
        ' out and the red hint row below is shown instead.
        If SkipDeviceReads = False Then
            ' Parameter 1 is read into the caller's current_parm_val, and bSZ receives the size
            ' the call reports.
            b_OK = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 1, current_parm_val, bSZ, zd.ZWData.CommandClass_Instance)
        Else
            b_OK = False
        End If

        'Am I being Woken up
        st.Append(Web_UI_Util.HTML_StartRow("", "", 0, "", 0))
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
        st.Append(RM.GS("sensor_humid"))
        st.Append("<br>" & vbCrLf & RM.GS("wake_note"))
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)


        ' This cell and the next are appended straight after the header row's closing tag, and the
        ' Set button in it sits beside the drop list.
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
        st.Append(FormButton("set_861_delta", RM.GS("Set"), PageName, True))
        st.Append("</td>")


        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))
        ' This conversion runs even when the read failed, so current_parm_val still changes when
        ' no list is drawn.
        current_parm_val = CITB(current_parm_val)
        If b_OK = True Then
            ' The 2% entry is always added with its selected flag set to True. The loop then adds
            ' 3% to 10%, flagging only the entry equal to the value read; a value of 5 flags "5",
            ' and a value of 12 flags none of 3 to 10.
            jdl = New clsJQuery.jqDropList("861_delta_value", PageName, False)
            jdl.AddItem("2%", "2", True)
            For hv = 3 To 10
                jdl.AddItem(hv.ToString & "%", hv.ToString, IIf(current_parm_val = hv, True, False))
            Next hv
            st.Append(RM.GS("humid_report"))
            st.Append(jdl.Build)
        End If
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        ' Or evaluates both sides, and post_error decides which message appears, so wake4hours is
        ' shown whenever post_error is set, even after a good read. try_waking appears only when
        ' the read failed and post_error is False.
        If b_OK = False Or post_error Then
            st.Append(Web_UI_Util.HTML_StartRow("", "", 0, "", 0))
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
            If post_error Then
                st.Append("<font color=""#FF0000"">" & RM.GS("wake4hours") & "</font>")
            Else
                st.Append("<font color=""#FF0000"">" & RM.GS("try_waking") & "</font>")
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
        End If
        ' XOR with 1 flips only the lowest bit of iTR, so 0 becomes 1 and 1 becomes 0, and an even
        ' number of flips leaves it unchanged.
        Me.iTR = Me.iTR Xor 1

        ' Parameter 2 gets its own read, so this block can fail while the first succeeded, and
        ' each block shows its own hint row.
        If SkipDeviceReads = False Then
            b_OK = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 2, current_parm_val, bSZ, zd.ZWData.CommandClass_Instance)
        Else
            b_OK = False
        End If

        'How often do we want to wakeup the device?
        st.Append(Web_UI_Util.HTML_StartRow("", "", 0, "", 0))
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
        st.Append(RM.GS("sensor_options2"))
        st.Append("&nbsp;" & RM.GS("enable_sensor2"))
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
        st.Append(FormButton("set_861_wakeup_send_2", RM.GS("Set1"), PageName, True))
        st.Append("</td>")

        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))
        current_parm_val = CITB(current_parm_val)
        If b_OK = True Then
            ' "Disabled" sends 0 and "Enabled" sends 99. Enabled is flagged for any value of 1 or
            ' more: a value of 0 leaves only Disabled flagged, while 1 or 99 flags Enabled as
            ' well.
            jdl = New clsJQuery.jqDropList("861_wakeup_send", PageName, False)
            jdl.AddItem("Disabled", "0", True)
            jdl.AddItem("Enabled", "99", IIf(current_parm_val < 1, False, True))
            st.Append(RM.GS("humid_wakeup") & jdl.Build)
        End If
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        If b_OK = False Or post_error Then
            st.Append(Web_UI_Util.HTML_StartRow("", "", 0, "", 0))
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
            If post_error Then
                st.Append("<font color=""#FF0000"">" & RM.GS("wake4hours") & "</font>")
            Else
                st.Append("<font color=""#FF0000"">" & RM.GS("try_waking") & "</font>")
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
        End If
        Me.iTR = Me.iTR Xor 1

    End Sub

    ''' <summary>
    ''' Follows the same two-parameter layout as ModDevice_ZWave_LS861_Humidity, reading parameters
    ''' 1 and 2 into current_parm_val in the same order. It differs only in the label text it
    ''' appends.
    ''' </summary>
    Private Sub ModDevice_ZWave_LS861_VariControl(ByRef zd As clsZWaveDevice, ByRef zNet As clsZWNetwork_V3dot0, ByRef st As System.Text.StringBuilder, ByRef current_parm_val As Integer, ByRef post_error As Boolean, ByVal PageName As String, Optional ByVal SkipDeviceReads As Boolean = False)
        Dim hv As Integer
        Dim b_OK As Boolean
        Dim jdl As clsJQuery.jqDropList = Nothing


        Dim bSZ As Byte
        If SkipDeviceReads = False Then
            b_OK = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 1, current_parm_val, bSZ, zd.ZWData.CommandClass_Instance)
        Else
            b_OK = False
        End If

        'Am I being Woken up
        st.Append(Web_UI_Util.HTML_StartRow("", "", 0, "", 0))
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
        st.Append(RM.GS("sensor_dial"))
        st.Append("<br>" & vbCrLf & RM.GS("wake_note"))
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)


        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
        ' The button name and the drop-list names below are the same ones the humidity block
        ' emits, so both variants post under identical field names.
        st.Append(FormButton("set_861_delta", RM.GS("Set1"), PageName, True))
        st.Append("</td>")


        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))
        current_parm_val = CITB(current_parm_val)
        If b_OK = True Then
            jdl = New clsJQuery.jqDropList("861_delta_value", PageName, False)
            ' Here too the 2% entry is passed True unconditionally, and 3% to 10% are flagged only
            ' when they equal the value read.
            jdl.AddItem("2%", "2", True)
            For hv = 3 To 10
                jdl.AddItem(hv.ToString & "%", hv.ToString, IIf(current_parm_val = hv, True, False))
            Next hv
            st.Append(RM.GS("value_rep") & jdl.Build)
        End If
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        ' The same precedence holds as in the humidity block: post_error chooses wake4hours, and
        ' try_waking appears only for a failed read.
        If b_OK = False Or post_error Then
            st.Append(Web_UI_Util.HTML_StartRow("", "", 0, "", 0))
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
            If post_error Then
                st.Append("<font color=""#FF0000"">" & RM.GS("wake4hours") & "</font>")
            Else
                st.Append("<font color=""#FF0000"">" & RM.GS("try_waking") & "</font>")
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
        End If
        Me.iTR = Me.iTR Xor 1

        If SkipDeviceReads = False Then
            ' This second read replaces current_parm_val, so the caller sees parameter 2's value
            ' once the method returns.
            b_OK = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 2, current_parm_val, bSZ, zd.ZWData.CommandClass_Instance)
        Else
            b_OK = False
        End If

        'How often do we want to wakeup the device?
        st.Append(Web_UI_Util.HTML_StartRow("", "", 0, "", 0))
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
        st.Append(RM.GS("value_send"))
        st.Append("&nbsp;" & RM.GS("sensor_options3"))
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
        st.Append(FormButton("set_861_wakeup_send_2", RM.GS("Set1"), PageName, True))
        st.Append("</td>")

        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))
        current_parm_val = CITB(current_parm_val)
        If b_OK = True Then
            jdl = New clsJQuery.jqDropList("861_wakeup_send", PageName, False)
            jdl.AddItem("Disabled", "0", True)
            ' Any value of 1 or more flags "Enabled" (value 99), and 0 or a negative value leaves
            ' only "Disabled" flagged.
            jdl.AddItem("Enabled", "99", IIf(current_parm_val < 1, False, True))
            st.Append(RM.GS("value_wakeup") & jdl.Build)
        End If
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        If b_OK = False Or post_error Then
            st.Append(Web_UI_Util.HTML_StartRow("", "", 0, "", 0))
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
            If post_error Then
                st.Append("<font color=""#FF0000"">" & RM.GS("wake4hours") & "</font>")
            Else
                st.Append("<font color=""#FF0000"">" & RM.GS("try_waking") & "</font>")
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
        End If
        Me.iTR = Me.iTR Xor 1

    End Sub

    ''' <summary>
    ''' Reads the setback from the cached zd.ZWData value rather than querying the device. That is
    ''' why this block has no wake-up hint and ignores SkipDeviceReads and post_error.
    ''' </summary>
    Private Sub ModDevice_ZWave_Climate_Control(ByRef zd As clsZWaveDevice, ByRef zNet As clsZWNetwork_V3dot0, ByRef st As System.Text.StringBuilder, ByRef post_error As Boolean, ByVal PageName As String, Optional ByVal SkipDeviceReads As Boolean = False)
        Dim bVal As Byte
        Dim h As String
        Dim hv As Short
        Dim jdl As clsJQuery.jqDropList = Nothing


        ' Any of these three being Nothing ends the method before anything is appended, so the
        ' caller's table gets no setback row at all.
        If zd Is Nothing Then Exit Sub
        If zd.ZWData Is Nothing Then Exit Sub
        If st Is Nothing Then Exit Sub

        ' Climate_Control_Setback is read from zd.ZWData, so this block sends no configuration
        ' request and needs no wake-up hint.
        bVal = zd.ZWData.Climate_Control_Setback


        'Start Climate Control Setback
        st.Append(Web_UI_Util.HTML_StartRow("", "", 0, "", 0))
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
        st.Append(RM.GS("climate_dev"))
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
        st.Append(FormButton("set_cc_setback", RM.GS("Set1"), PageName, True))
        st.Append("</td>")


        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))

        jdl = New clsJQuery.jqDropList("set_cc_value", PageName, False)
        Try
            ' hv is a Short so the counter can step past 255 and end the loop. A Byte counter
            ' would overflow when it went from 255 to 256. Every byte value from 0 to 255 becomes
            ' one entry.
            For hv = 0 To 255
                h = Get_Climate_Control_Setback_State_String(hv)
                ' The option value is the upper-case hex form without leading zeros, so 10 is
                ' posted as "A" and 255 as "FF". Only the entry equal to the cached setback byte
                ' is flagged.
                jdl.AddItem(h, vb.Hex(hv), IIf(bVal = hv, True, False))
            Next
        Catch ex As Exception
            LogWarning("Exception processing Climate Control Setbacks for value " & vb.Hex(hv) & ": " & ex.Message, Nothing, "")
        End Try

        st.Append(RM.GS("setback") & jdl.Build())
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)
        'Now End Setback Control
        iTR = iTR Xor 1

    End Sub


    ''' <summary>
    ''' Reads parameters 3 and 4 for every device. It reads 7 to 10 only for the two product type
    ''' and ID pairs tested below, addressing the device by zd.ZWRoot.NodeID. When a read fails,
    ''' this method leaves the cell empty and adds no hint row.
    ''' </summary>
    Private Sub ModDevice_ZWave_Jasco(ByRef zd As clsZWaveDevice, ByRef zNet As clsZWNetwork_V3dot0, ByRef st As System.Text.StringBuilder, ByRef current_parm_val As Integer, ByRef post_error As Boolean, ByRef DidConfig As Boolean, ByVal PageName As String, Optional ByVal SkipDeviceReads As Boolean = False)
        Dim b_OK As Boolean
        Dim jdl As clsJQuery.jqDropList = Nothing


        Dim bSZ As Byte
        If SkipDeviceReads = False Then
            ' Parameter 3 feeds the LED mode list. Its three entries are each flagged only on an
            ' exact match, so a value outside 0 to 2 leaves none of them flagged.
            b_OK = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.ZWRoot.NodeID, 3, current_parm_val, bSZ, zd.ZWData.CommandClass_Instance)
        Else
            b_OK = False
        End If

        'Start Jasco Switch
        st.Append(Web_UI_Util.HTML_StartRow("", "", 0, "", 0))
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
        st.Append(FormButton("set_led", "Set", PageName, True))
        st.Append("</td>")


        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))
        If b_OK = True Then
            ' Here the conversion runs only after a successful read, unlike in the 861 methods.
            current_parm_val = CITB(current_parm_val)
            jdl = New clsJQuery.jqDropList("led_always_on", PageName, False)
            jdl.AddItem("On if controlled device is On", "1", IIf(current_parm_val = 1, True, False))
            jdl.AddItem("On if controlled device is Off", "0", IIf(current_parm_val = 0, True, False))
            jdl.AddItem("Always Off", "2", IIf(current_parm_val = 2, True, False))
            st.Append("LED Mode:" & jdl.Build())
        End If
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)
        'Now End Jasco Switch
        iTR = iTR Xor 1

        If SkipDeviceReads = False Then
            ' Parameter 4 feeds the paddle direction list, where 0 and 1 are the only values that
            ' flag an entry.
            b_OK = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.ZWRoot.NodeID, 4, current_parm_val, bSZ, zd.ZWData.CommandClass_Instance)
        Else
            b_OK = False
        End If

        'Start Jasco Switch
        st.Append(Web_UI_Util.HTML_StartRow("", "", 0, "", 0))
        ' Only this cell uses the "tablereven" style. Every other cell in this file uses
        ' "tablecell".
        st.Append(Web_UI_Util.HTML_StartCell("tablereven", 1))
        st.Append(FormButton("set_switch_reverse", "Set", PageName, True))
        st.Append("</td>")


        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))
        If b_OK = True Then
            current_parm_val = CITB(current_parm_val)
            jdl = New clsJQuery.jqDropList("switch_reverse", PageName, False)
            jdl.AddItem("Top paddle turns load On", "0", IIf(current_parm_val = 0, True, False))
            jdl.AddItem("Bottom paddle turns load On", "1", IIf(current_parm_val = 1, True, False))
            st.Append("Switch Reverse:" & jdl.Build())
        End If
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)
        'Now End Jasco Switch
        iTR = iTR Xor 1

        ' The extra ramp rows appear only when both Manufacturer_Prod_Type and
        ' Manufacturer_Prod_ID match one of these two exact pairs. Any other device gets just the
        ' LED and reverse rows.
        If (zd.ZWRoot.Manufacturer_Prod_Type = &H4944 And zd.ZWRoot.Manufacturer_Prod_ID = &H3031) Or (zd.ZWRoot.Manufacturer_Prod_Type = &H4457 And zd.ZWRoot.Manufacturer_Prod_ID = &H3230) Then

            st.Append(Web_UI_Util.HTML_StartRow("", "", 0, "", 0))
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
            st.Append(FormButton("set_dimrate_onoff", "Set", PageName, True))
            st.Append("</td>")

            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))
            ' Parameters 7 and 8 share one cell, separated by a line break. Each text box appears
            ' only if its own read succeeded, so one can show while the other is missing.
            If SkipDeviceReads = False Then
                b_OK = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.ZWRoot.NodeID, 7, current_parm_val, bSZ, zd.ZWData.CommandClass_Instance)
            Else
                b_OK = False
            End If
            If b_OK = True Then
                current_parm_val = CITB(current_parm_val)
                ' The step and timer ranges shown in the labels are only text: nothing here limits
                ' the values entered into the box.
                st.Append(FormTextBox("&nbsp;Ramp Rate for On Off commands<br>Step (1-99):", "onoff_step", current_parm_val, 3, PageName, False))
            End If
            st.Append("<br>" & vbCrLf)
            If SkipDeviceReads = False Then
                b_OK = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.ZWRoot.NodeID, 8, current_parm_val, bSZ, zd.ZWData.CommandClass_Instance)
            Else
                b_OK = False
            End If
            If b_OK = True Then
                current_parm_val = CITB(current_parm_val)
                st.Append(FormTextBox("&nbsp;Timer (1-255)(1=10 milliseconds):", "onoff_timer", current_parm_val, 3, PageName, False))
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            ' This second row works the same way for parameters 9 and 10, which are posted under
            ' the local_ field names.
            st.Append(Web_UI_Util.HTML_StartRow("", "", 0, "", 0))
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
            st.Append(FormButton("set_dimrate_local", "Set", PageName, True))
            st.Append("</td>")

            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))
            If SkipDeviceReads = False Then
                b_OK = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.ZWRoot.NodeID, 9, current_parm_val, bSZ, zd.ZWData.CommandClass_Instance)
            Else
                b_OK = False
            End If
            If b_OK = True Then
                current_parm_val = CITB(current_parm_val)
                st.Append(FormTextBox("&nbsp;Ramp Rate for Local Control<br>Step (1-99):", "local_step", current_parm_val, 3, PageName, False))
            End If
            st.Append("<br>" & vbCrLf)
            If SkipDeviceReads = False Then
                b_OK = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.ZWRoot.NodeID, 10, current_parm_val, bSZ, zd.ZWData.CommandClass_Instance)
            Else
                b_OK = False
            End If
            If b_OK = True Then
                current_parm_val = CITB(current_parm_val)
                st.Append(FormTextBox("&nbsp;Timer (1-255)(1=10 milliseconds):", "local_timer", current_parm_val, 3, PageName, False))
            End If
            st.Append("</td>")
            ' Unlike the blocks above, neither ramp row flips iTR.
            st.Append("</tr>" & vbCrLf)

        End If
    End Sub

End Class

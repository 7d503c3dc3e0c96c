' Two page builders for the settings page: one writes a fixed reference table of numbered
' configuration parameters, and the other writes a form for reading and setting any configuration
' parameter by number. Both only append table rows to the caller's StringBuilder, so the output
' belongs inside a table the caller opens. The form keeps gLastGenericNode, gLastGenericParmNumber
' and gLastGenericParmSize between page builds, so the last chosen parameter and size are selected
' again on the next render. When a remembered parameter exists, the form reads its current value
' from the device before drawing.
Imports System.Text
Imports HomeSeerAPI
Imports Scheduler
Imports Scheduler.PageBuilderAndMenu

Partial Public Class WebCode_Settings
    Inherits clsPageBuilder


    ''' <summary>
    ''' Appends a static table for parameters 1 to 8, with no device reads. After a title row and a
    ''' four-column header row, each parameter row holds its number, description, value range and
    ''' unit or default, all looked up through RM.GS.
    ''' </summary>
    Private Sub ModDevice_ZWave_HomeManageables_ST814_2(ByRef st As StringBuilder)
        'Row 1
        st.Append(HTML_StartRow() & HTML_StartCell("tablecell", 8) & vbCrLf)
        ' The title cell spans 8 columns, while the rows below use four single-column cells.
        st.Append(RM.GS("homemanageables") & "<br>" & vbCrLf & vbCrLf)
        st.Append("</td></tr>" & vbCrLf & vbCrLf)

        'Row 2
        st.Append(HTML_StartRow())
        ' Header cells use the "tablecolumn" class; the data rows below use "tablecell".
        st.Append(HTML_StartCell("tablecolumn", 1) & vbCrLf)
        st.Append(RM.GS("Parameter"))
        st.Append("</td>" & vbCrLf)
        st.Append(HTML_StartCell("tablecolumn", 1) & vbCrLf)
        st.Append(RM.GS("Description"))
        st.Append("</td>" & vbCrLf)
        st.Append(HTML_StartCell("tablecolumn", 1) & vbCrLf)
        st.Append(RM.GS("Value_Range"))
        st.Append("</td>" & vbCrLf)
        st.Append(HTML_StartCell("tablecolumn", 1) & vbCrLf)
        st.Append(RM.GS("Unit_Default"))
        st.Append("</td>" & vbCrLf)
        st.Append("</tr>" & vbCrLf & vbCrLf)
        'Row 3
        st.Append(HTML_StartRow())
        st.Append(HTML_StartCell("tablecell", 1) & vbCrLf)
        ' Parameter numbers are literal text and are not localized. Some text keys repeat across
        ' rows, for example ninenine_clear for parameters 2 and 3 and humid_set for 4 and 5.
        st.Append("1")
        st.Append("</td>" & vbCrLf)
        st.Append(HTML_StartCell("tablecell", 1) & vbCrLf)
        st.Append(RM.GS("Basic_set"))
        st.Append("</td>" & vbCrLf)
        st.Append(HTML_StartCell("tablecell", 1) & vbCrLf)
        st.Append(RM.GS("zero_disable"))
        st.Append("</td>" & vbCrLf)
        st.Append(HTML_StartCell("tablecell", 1) & vbCrLf)
        st.Append(RM.GS("percent_bright"))
        st.Append("</td>" & vbCrLf)
        st.Append("</tr>" & vbCrLf & vbCrLf)

        'Row 4
        st.Append(HTML_StartRow())
        st.Append(HTML_StartCell("tablecell", 1) & vbCrLf)
        st.Append("2")
        st.Append("</td>" & vbCrLf)
        st.Append(HTML_StartCell("tablecell", 1) & vbCrLf)
        st.Append(RM.GS("triggerON_value"))
        st.Append("</td>" & vbCrLf)
        st.Append(HTML_StartCell("tablecell", 1) & vbCrLf)
        st.Append(RM.GS("ninenine_clear"))
        st.Append("</td>" & vbCrLf)
        st.Append(HTML_StartCell("tablecell", 1) & vbCrLf)
        st.Append(RM.GS("factory_set"))
        st.Append("</td>" & vbCrLf)
        st.Append("</tr>" & vbCrLf & vbCrLf)
        'Row 5
        st.Append(HTML_StartRow())
        st.Append(HTML_StartCell("tablecell", 1) & vbCrLf)
        st.Append("3")
        st.Append("</td>" & vbCrLf)
        st.Append(HTML_StartCell("", 1) & vbCrLf)
        st.Append(RM.GS("triggerOFF_value"))
        st.Append("</td>" & vbCrLf)
        st.Append(HTML_StartCell("tablecell", 1) & vbCrLf)
        st.Append(RM.GS("ninenine_clear"))
        st.Append("</td>" & vbCrLf)
        st.Append(HTML_StartCell("tablecell", 1) & vbCrLf)
        st.Append(RM.GS("factory_set2"))
        st.Append("</td>" & vbCrLf)
        st.Append("</tr>" & vbCrLf & vbCrLf)
        'Row 6
        st.Append(HTML_StartRow())
        st.Append(HTML_StartCell("tablecell", 1) & vbCrLf)
        st.Append("4")
        st.Append("</td>" & vbCrLf)
        st.Append(HTML_StartCell("tablecell", 1) & vbCrLf)
        st.Append(RM.GS("humid_ON"))
        st.Append("</td>" & vbCrLf)
        st.Append(HTML_StartCell("tablecell", 1) & vbCrLf)
        st.Append(RM.GS("humid_set"))
        st.Append("</td>" & vbCrLf)
        st.Append(HTML_StartCell("tablecell", 1) & vbCrLf)
        st.Append(RM.GS("percent_humid"))
        st.Append("</td>" & vbCrLf)
        st.Append("</tr>" & vbCrLf & vbCrLf)
        'Row 7
        st.Append(HTML_StartRow())
        st.Append(HTML_StartCell("tablecell", 1) & vbCrLf)
        st.Append("5")
        st.Append("</td>" & vbCrLf)
        st.Append(HTML_StartCell("tablecell", 1) & vbCrLf)
        st.Append(RM.GS("humid_OFF"))
        st.Append("</td>" & vbCrLf)
        st.Append(HTML_StartCell("tablecell", 1) & vbCrLf)
        st.Append(RM.GS("humid_set"))
        st.Append("</td>" & vbCrLf)
        st.Append(HTML_StartCell("tablecell", 1) & vbCrLf)
        st.Append(RM.GS("percent_humid2"))
        st.Append("</td>" & vbCrLf)
        st.Append("</tr>" & vbCrLf & vbCrLf)
        'Row 8
        st.Append(HTML_StartRow())
        st.Append(HTML_StartCell("tablecell", 1) & vbCrLf)
        st.Append("6")
        st.Append("</td>" & vbCrLf)
        st.Append(HTML_StartCell("tablecell", 1) & vbCrLf)
        st.Append(RM.GS("auto_report"))
        st.Append("</td>" & vbCrLf)
        st.Append(HTML_StartCell("tablecell", 1) & vbCrLf)
        st.Append(RM.GS("time_int"))
        st.Append("</td>" & vbCrLf)
        st.Append(HTML_StartCell("tablecell", 1) & vbCrLf)
        st.Append(RM.GS("minutes"))
        st.Append("</td>" & vbCrLf)
        st.Append("</tr>" & vbCrLf & vbCrLf)
        'Row 9
        st.Append(HTML_StartRow())
        st.Append(HTML_StartCell("tablecell", 1) & vbCrLf)
        st.Append("7")
        st.Append("</td>" & vbCrLf)
        st.Append(HTML_StartCell("tablecell", 1) & vbCrLf)
        st.Append(RM.GS("auto_report2"))
        st.Append("</td>" & vbCrLf)
        st.Append(HTML_StartCell("tablecell", 1) & vbCrLf)
        st.Append(RM.GS("zero_disable2"))
        st.Append("</td>" & vbCrLf)
        st.Append(HTML_StartCell("tablecell", 1) & vbCrLf)
        st.Append(RM.GS("factory_set3"))
        st.Append("</td>" & vbCrLf)
        st.Append("</tr>" & vbCrLf & vbCrLf)
        'Row 10
        st.Append(HTML_StartRow())
        st.Append(HTML_StartCell("tablecell", 1) & vbCrLf)
        st.Append("8")
        st.Append("</td>" & vbCrLf)
        st.Append(HTML_StartCell("tablecell", 1) & vbCrLf)
        st.Append(RM.GS("auto_report3"))
        st.Append("</td>" & vbCrLf)
        st.Append(HTML_StartCell("tablecell", 1) & vbCrLf)
        st.Append(RM.GS("zero_disable3"))
        st.Append("</td>" & vbCrLf)
        st.Append(HTML_StartCell("tablecell", 1) & vbCrLf)
        st.Append(RM.GS("percent_humid3"))
        st.Append("</td>" & vbCrLf)
        st.Append("</tr>" & vbCrLf & vbCrLf)

    End Sub

    ''' <summary>
    ''' Builds the form for reading and setting one numbered configuration parameter. When a
    ''' parameter from 0 to 255 is remembered and SkipDeviceReads is False, current_parm_val is overwritten
    ''' with the value read from the device. post_error adds a failure warning row.
    ''' </summary>
    Private Sub ModDevice_ZWave_CONFIGURATION(ByRef zd As clsZWaveDevice, ByRef zNet As clsZWNetwork_V3dot0, ByRef st As StringBuilder, ByRef current_parm_val As Integer, ByRef post_error As Boolean, ByVal PageName As String, Optional ByVal SkipDeviceReads As Boolean = False)
        ' Holds the result of CONFIGURATION_CONFIGURATION_GET and decides whether the value box
        ' shows the number or "ERROR". Every branch below reassigns it, so the initial True never
        ' reaches the page.
        Dim bValueIsSigned As Boolean = True
        Dim jb As clsJQuery.jqButton = Nothing

        ' The remembered parameter belongs to one node. Opening another node resets it to -1, so
        ' the droplist shows "(Select)" and the value box stays empty.
        If zd.Node_ID <> gLastGenericNode Then
            ' if different node than last time, we zero out the parameter number
            gLastGenericNode = zd.Node_ID
            gLastGenericParmNumber = -1
        End If

        ' Only 0 to 255 counts as a real parameter number, so the -1 set after a node change skips
        ' the device read.
        If gLastGenericParmNumber >= 0 And gLastGenericParmNumber <= 255 Then
            Dim ps As Byte

            ' With SkipDeviceReads set, the device is not queried and the flag stays False. A remembered
            ' parameter then shows "ERROR" in the value box.
            If SkipDeviceReads = True Then
                bValueIsSigned = False
            Else
                ' The read fills current_parm_val and ps by reference, and its Boolean result
                ' becomes bValueIsSigned. It targets the command class instance stored in
                ' zd.ZWData; ps is not used afterwards.
                bValueIsSigned = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, gLastGenericParmNumber, current_parm_val, ps, zd.ZWData.CommandClass_Instance)
            End If
        Else
            ' undefined or invalid parameter
            bValueIsSigned = False
        End If

        ' A bold header row spanning all 8 columns, followed by localized instructions and a red
        ' warning.
        st.Append(HTML_StartRow() & vbCrLf)
        st.Append(HTML_StartCell("tableheader", 8) & vbCrLf)
        st.Append("<b>" & vbCrLf)
        st.Append("Set Configuration Parameters" & vbCrLf)
        st.Append("</b>" & vbCrLf)
        st.Append("</td>" & vbCrLf)
        st.Append("</tr>" & vbCrLf & vbCrLf)
        st.Append(HTML_StartRow())
        st.Append(HTML_StartCell("tablecell", 8))
        st.Append(RM.GS("parameters1"))
        st.Append("<br> " & RM.GS("parameters2"))
        st.Append(HTML_StartFont("#FF0000") & "<br>" & vbCrLf & "<b>" & RM.GS("own_risk") & "</b></font>")
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        st.Append(HTML_StartRow())
        st.Append(HTML_StartCell("tablecell", 8))
        st.Append(HTML_StartFont("#000080"))
        st.Append("<b>" & vbCrLf & "NOTE:" & AddNBSP(1) & "</b>" & vbCrLf)
        ' Unsigned device values must be converted before entry. For example, a one-byte value of
        ' 200 is entered as 200 - 256 = -56.
        st.Append("Values entered as a decimal value MUST be properly signed.  For example, a single byte value is in the range")
        st.Append(" of -128 to 127, not 0 to 255.  A two-byte value is in the range -32768 to 32767.")
        st.Append("</font>")
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        st.Append(HTML_StartRow())
        st.Append(HTML_StartCell("tablecell", 1))
        ' The controls set_GENERIC, parm_GENERIC, value_GENERIC and size_GENERIC are all built
        ' against PageName. Renaming any id changes what arrives with the page's post-back.
        jb = New clsJQuery.jqButton("set_GENERIC", "Set", PageName, True)
        st.Append(jb.Build)
        st.Append("</td>")

        st.Append(HTML_StartCell("tablecell", 3, Web_UI_Util.HTML_Align.LEFT))
        st.Append("Parameter&nbsp;Number:")


        ' Becomes True only when the loop below finds the remembered number, which happens only
        ' for 0 to 255. It decides whether the value box is prefilled.
        Dim bUserInputOk As Boolean = False
        ' DropList
        Dim jdl As clsJQuery.jqDropList

        jdl = New clsJQuery.jqDropList("parm_GENERIC", PageName, False)
        ' The "(Select)" value of -1 matches the sentinel stored after a node change.
        jdl.AddItem("(Select)", "-1", True)

        Dim selected As Boolean
        ' Adds 256 entries. For example, a remembered 12 marks entry "12" as selected.
        For i As Integer = 0 To 255
            selected = False
            If i = gLastGenericParmNumber Then
                selected = True
                bUserInputOk = True
            End If

            jdl.AddItem(i.ToString, i.ToString, selected)
        Next
        st.Append(jdl.Build)

        st.Append(AddNBSP(2))
        st.Append("Value&nbsp;(Decimal):")

        ' Text field
        Dim jtb As clsJQuery.jqTextBox = Nothing
        If bUserInputOk Then
            ' Trace: parameter 12 read successfully with value 5 shows "5". A failed read, or
            ' SkipDeviceReads being True, shows "ERROR" instead.
            jtb = New clsJQuery.jqTextBox("value_GENERIC", "text", IIf(bValueIsSigned, current_parm_val.ToString, "ERROR"), PageName, 4, False)
        Else
            ' empty input box
            jtb = New clsJQuery.jqTextBox("value_GENERIC", "text", "", PageName, 4, False)
        End If
        st.Append(jtb.Build)

        ' The Auto entry uses value "0", the same number gLastGenericParmSize is normalised to
        ' below.
        Dim jdlNoneString As String = "Auto (Minimum Needed)"
        Dim jdlNoneValue As String = "0"

        'dropdown selection of parameter data size 1/2/4 or auto
        jdl = New clsJQuery.jqDropList("size_GENERIC", PageName, False)
        ' The three fixed sizes are marked selected by comparing them with the remembered size
        ' directly.
        jdl.AddItem("1 Byte", "1", gLastGenericParmSize = 1)
        jdl.AddItem("2 Bytes", "2", gLastGenericParmSize = 2)
        jdl.AddItem("4 Bytes", "4", gLastGenericParmSize = 4)
        ' Any remembered size other than 1, 2 or 4 is stored back as 0, so the Auto entry is
        ' preselected. For example, a remembered 3 becomes 0. The change persists in the shared
        ' field.
        Select Case gLastGenericParmSize
            Case 1, 2, 4
            Case Else
                gLastGenericParmSize = 0
        End Select
        jdl.AddItem(jdlNoneString, jdlNoneValue, gLastGenericParmSize = 0)

        st.Append(AddNBSP(2))
        st.Append("Value&nbsp;Size:")
        st.Append(jdl.Build & vbCrLf)


        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        ' post_error comes from the caller and adds a red failure row. Nodes supporting
        ' COMMAND_CLASS_WAKE_UP get the failed1 text; all other nodes get failed2.
        If post_error = True Then
            st.Append(HTML_StartRow())
            st.Append(HTML_StartCell("tablecell", 8))
            If zd.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_WAKE_UP) = True Then
                st.Append("<font color=" & Chr(34) & "#FF0000" & Chr(34) & ">" & RM.GS("failed1") & "</font>")
            Else
                st.Append("<font color=" & Chr(34) & "#FF0000" & Chr(34) & ">" & RM.GS("failed2") & "</font>")
            End If

            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
        End If

        ' Flips the shared iTR value between 0 and 1 (for example, 0 becomes 1), so later code
        ' reading it sees the opposite parity.
        iTR = iTR Xor 1
    End Sub

End Class

' Builds the HTML for one Z-Wave interface's settings panel as a single table string, used both
' for configured interfaces and for the "NEWINTERFACE" placeholder row. ZWAPIBox_Slider reads an
' Interface_INI_Data record and its optional API object, and the API's InitCOM and InitFull flags
' decide which controls are editable or shown at all. The interface model held by the record picks
' the connection column: a network device list, IP and port boxes, a USB note, or a serial port
' list. Existing interfaces also get an operation list and manage area from GenOpList and
' GetManageHTML, and a sliding tab filled by ZWAPIBox_Slider_NodeInfo. A small helper wraps text
' in bold tags.
Imports Scheduler
Imports Scheduler.clsJQuery
Imports Scheduler.PageBuilderAndMenu
Imports HomeSeerAPI
Imports System.Text
Imports System.Web

Partial Public Class ControllersWebPage
    Inherits clsPageBuilder


    ''' <summary>
    ''' Returns the complete table markup. When ISet.IFace is Nothing it is set to a new a_NONE
    ''' interface, so the caller's record is changed as a side effect.
    ''' </summary>
    Private Function ZWAPIBox_Slider(ByRef ISet As Interface_INI_Data) As String

        ' A missing record gives an empty string rather than an empty table.
        If ISet Is Nothing Then Return ""
        Dim stb As New StringBuilder
        Dim tb As jqTextBox

        Dim l As jqDropList
        Dim tbutton As jqButton

        ' Shared selection flag used by both the model list and the serial port list. Each loop
        ' resets it before it compares.
        Dim bSelected As Boolean = False

        Dim tFace As clsZW_IFace = Nothing

        ' The table is opened at full width here and closed only at the end, so every branch below
        ' must write whole rows.
        stb.Append(HTML_StartTable(0, 0, 100) & vbCrLf)

        ' The placeholder for a new interface is recognized by its Unique key, trimmed and
        ' upper-cased. It gets Add and Cancel buttons further down instead of Delete.
        If ISet.Unique.Trim.ToUpper = "NEWINTERFACE" Then
            'don't show the select or delete buttons.
        Else
            'show the select/delete column for existing interfaces
            stb.Append(HTML_StartRow() & vbCrLf)

            ' With no API object the configuration is not running, so deletion is offered.
            If ISet.API Is Nothing Then
                tbutton = New jqButton("DELETE_" & ISet.Unique, "Delete", PageName, True)
                tbutton.imagePathNormal = "\images\HomeSeer\ui\Delete.png"
                tbutton.imagePathPressed = tbutton.imagePathNormal
                tbutton.toolTip = "Click to remove this configuration from the list of configured interfaces/controllers."
                stb.Append(HTML_StartCell("GroupSelectCell", 1, HTML_Align.LEFT, False) & vbCrLf)
                stb.Append(tbutton.Build)
                stb.Append(AddNBSP(4))
                stb.Append("</td>" & vbCrLf)
            Else
                ' While InitCOM is set, the Delete button is withheld and only a spacer cell is
                ' written. This means an interface with its connection open cannot be removed from
                ' this panel.
                If ISet.API.InitCOM Then
                    stb.Append(HTML_StartCell("GroupSelectCell", 4, HTML_Align.LEFT, False) & vbCrLf)
                    stb.Append(AddNBSP(2))
                    stb.Append("</td>" & vbCrLf)
                Else
                    tbutton = New jqButton("DELETE_" & ISet.Unique, "Delete", PageName, True)
                    tbutton.imagePathNormal = "\images\HomeSeer\ui\Delete.png"
                    tbutton.imagePathPressed = tbutton.imagePathNormal
                    tbutton.toolTip = "Click to remove this configuration from the list of configured interfaces/controllers."
                    stb.Append(HTML_StartCell("GroupSelectCell", 4, HTML_Align.LEFT, False) & vbCrLf)
                    stb.Append(tbutton.Build)
                    stb.Append(AddNBSP(4))
                    stb.Append("</td>" & vbCrLf)
                End If

            End If
            stb.Append("</tr>" & vbCrLf & vbCrLf)
        End If

        stb.Append(HTML_StartRow())
        stb.Append(HTML_StartCell("tablecell", 4, HTML_Align.RIGHT))

        ' bIsMain marks this interface as the first one for its Home ID. bNo pre-checks the
        ' make-main box.
        Dim bIsMain, bNo As Boolean
        bIsMain = False
        bNo = False

        Dim SM As clsZWDataManager.clsZWStuff = Nothing
        If Not ISet.API Is Nothing Then

            ' Any exception from the lookup is treated the same as having no data for the Home ID.
            Try
                SM = DM.IFStuff_Get(ISet.API.CTRL_HomeID)
            Catch ex As Exception
                SM = Nothing
            End Try

            If SM Is Nothing Then
                'no data for this Home ID yet, so offer this one as the main interface
                bNo = True
            Else
                'with fewer than two interfaces for this Home ID, pre-check the main interface box
                If SM.IFace_Count < 2 Then bNo = True
                ' The interface at index 0 of this Home ID's group counts as the main one. Unique
                ' keys are compared trimmed and upper-cased, so "abc " matches "ABC".
                Dim tWS As ZWaveAPI = Nothing
                Try
                    tWS = SM.IFace_Get_ByIndex(0)
                Catch ex As Exception
                    tWS = Nothing
                End Try
                If Not tWS Is Nothing Then
                    If tWS.Unique.Trim.ToUpper = ISet.API.Unique.Trim.ToUpper Then bIsMain = True
                End If
            End If
        End If
        ' The main interface gets a plain statement. Others get a checkbox only when InitFull is
        ' set, so an interface that is connected but not fully initialized shows an empty cell
        ' here.
        If bIsMain Then
            If ISet.ValidHomeID AndAlso Not ISet.API Is Nothing Then
                stb.Append("This is the MAIN interface for this Home ID of " & ISet.API.CTRL_HomeID)
            Else
                stb.Append("This is the MAIN interface for this Home ID.")
            End If
        Else
            If Not ISet.API Is Nothing Then
                If ISet.API.InitFull Then
                    ' Example: two interfaces share a Home ID and this is the second one.
                    ' SM.IFace_Count is 2, so bNo stays False and the box starts unchecked.
                    Dim l1 = New jqCheckBox("MakeMain_" & ISet.Unique, "", PageName, True, False)
                    If bNo Then
                        l1.checked = True
                    Else
                        l1.checked = False
                    End If
                    ' The checkbox is read-only unless the controller reports installer status.
                    If ISet.API.CTRL_IsInstaller Then
                        l1.enabled = True
                    Else
                        l1.enabled = False
                    End If
                    stb.Append(l1.Build)
                    If Not ISet.API Is Nothing Then
                        If ISet.API.ValidHomeID Then
                            stb.Append(" Make this the MAIN Interface for this Home ID of " & ISet.API.CTRL_HomeID)
                        Else
                            stb.Append(" Make this the MAIN Interface for this Home ID")
                        End If
                    Else
                        stb.Append(" Make this the MAIN Interface for this Home ID")
                    End If
                End If
            End If
        End If
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)

        stb.Append(HTML_StartRow() & vbCrLf)
        stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.LEFT, True) & vbCrLf)

        'show the name text box

        tb = New jqTextBox("NewName_" & ISet.Unique, "text", ISet.FriendlyName, Me.PageName, 40, True)
        tb.label = "Name:"
        ' The same InitCOM test disables each connection setting below, so none of them can be
        ' edited while the connection is open.
        If Not ISet.API Is Nothing Then
            If ISet.API.InitCOM Then
                tb.enabled = False
            End If
        End If

        stb.Append(tb.Build)


        stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.LEFT, True, 0, "", HTML_VertAlign.TOP) & vbCrLf)

        'show the dropdown for interface model:
        l = New jqDropList("IFModel_" & ISet.Unique, Me.PageName, True)
        If Not ISet.API Is Nothing Then
            If ISet.API.InitCOM Then
                l.enabled = False
            End If
        End If
        l.label = "Interface Model:"

        ' The a_NONE entry is always listed first. The loop below skips a_NONE so it is not added
        ' twice.
        tFace = New clsZW_IFace(ZW_ConstantsEnums.ZwaveInterfaceModel.a_NONE)
        If ISet.IFace Is Nothing Then ISet.IFace = New clsZW_IFace(ZW_ConstantsEnums.ZwaveInterfaceModel.a_NONE)
        ' Selection is by ZModel equality, so the model the record holds is preselected, including
        ' the a_NONE default set just above.
        If ISet.IFace.ZModel = tFace.ZModel Then bSelected = True
        l.AddItem(tFace.ZModelName, CInt(tFace.ZModel).ToString, bSelected)

        For Each imodel As ZW_ConstantsEnums.ZwaveInterfaceModel In Util.GetIFModelList()
            If imodel = ZW_ConstantsEnums.ZwaveInterfaceModel.a_NONE Then Continue For
            bSelected = False
            tFace = New clsZW_IFace(imodel)
            If ISet.IFace.ZModel = tFace.ZModel Then bSelected = True
            l.AddItem(tFace.ZModelName, CInt(tFace.ZModel).ToString, bSelected)
        Next

        stb.Append(l.Build & vbCrLf)

        stb.Append("</td>" & vbCrLf)


        ' The model is checked before the interface type, so a ZNET model gets the device list
        ' even when its type is one matched by a later branch.
        If ISet.IFace.ZModel = ZW_ConstantsEnums.ZwaveInterfaceModel.ZNET Then
            'show the dropdown list for ZNET:  Get a fresh IP List:
            Dim sResult = hs.GetURL("find.homeseer.com", "/findhomeseer/iplist.aspx", True, 80, False)
            Dim sZNETS As String()
            ' The response is split on tab characters, and each piece is expected in the form
            ' model=details.
            sZNETS = sResult.Split(Chr(9))

            Dim l2 = New jqDropList("IPAddressZNET_" & ISet.Unique, Me.PageName, True)
            Dim bSel As Boolean = False
            If ISet.ZNETName = "Auto" Then bSel = True
            ' The Auto entry is added only when the split gives at most one piece, such as an
            ' empty reply. A reply with two tab-separated entries gives two models and no Auto
            ' choice.
            If sZNETS.Count <= 1 Then
                'no models were found out there
                l2.AddItem("Auto", "Auto", bSel)
            End If
            Dim sModel As String
            For i = 0 To sZNETS.Count - 1 Step 1
                bSel = False
                sModel = ""
                ' Pieces without an equals sign are skipped. Only the text before the first equals
                ' sign is used as both label and value, and it is preselected when it matches
                ' ISet.ZNETName exactly, case included.
                If sZNETS(i).Contains("=") Then
                    '0 = model/name
                    '1= ip address ; port; Serial number
                    sModel = sZNETS(i).Split("="c)(0)

                    'this will add a drop list option to the column list:
                    If ISet.ZNETName = sModel Then bSel = True
                    l2.AddItem(sModel, sModel, bSel)

                End If

            Next
            stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.LEFT, False) & vbCrLf)
            stb.Append("Choose Interface:<br>")
            If Not ISet.API Is Nothing Then
                If ISet.API.InitCOM Then
                    l2.enabled = False
                End If
            End If
            stb.Append(l2.Build)
            If Not ISet.API Is Nothing Then
                If ISet.API.InitCOM Then
                    ' With the connection open, the address held by the API is shown under the
                    ' list.
                    stb.Append("<br>(" & ISet.API.gIPAddress & ")")
                End If
            End If
            stb.Append("</td>" & vbCrLf)
        ElseIf ISet.IFace.ZType = ZW_ConstantsEnums.ZwaveInterfaceType.ETHERNET Then
            stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.LEFT, False) & vbCrLf)
            tb = New jqTextBox("IPAddress_" & ISet.Unique, "text", ISet.IPAddress, Me.PageName, 14, True)
            If Not ISet.API Is Nothing Then
                If ISet.API.InitCOM Then
                    tb.enabled = False
                End If
            End If
            tb.label = "IP Address:"
            stb.Append(tb.Build)
            stb.Append("</td>" & vbCrLf)

            stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.LEFT, False) & vbCrLf)
            tb = New jqTextBox("IPPort_" & ISet.Unique, "text", ISet.Port.ToString, Me.PageName, 4, True)
            If Not ISet.API Is Nothing Then
                If ISet.API.InitCOM Then
                    tb.enabled = False
                End If
            End If
            tb.label = "Port Number:"
            tb.toolTip = "Z-Net=2001, iTach IP2SL=4999, LS100=6001"
            stb.Append(tb.Build)
            stb.Append("</td>" & vbCrLf)
        ElseIf ISet.IFace.ZType = ZW_ConstantsEnums.ZwaveInterfaceType.USB_HID Or ISet.IFace.ZType = ZW_ConstantsEnums.ZwaveInterfaceType.USB_FTDI_Cooper Then
            stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.LEFT, False) & vbCrLf)
            stb.Append("There are no settings for this as it is a USB device.")
            stb.Append("</td>" & vbCrLf)

        Else
            'show the Com column
            stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.LEFT, False) & vbCrLf)

            If ISet.IFace.ZModel = ZW_ConstantsEnums.ZwaveInterfaceModel.INTERNAL Then
                'the internal interface has a single fixed serial port
                stb.Append("Serial Port:<br>/dev/ttyAMA0")
            Else
                'show the dropdown list
                Dim l2 = New jqDropList("COMPort_" & ISet.Unique, Me.PageName, True)
                If Not ISet.API Is Nothing Then
                    If ISet.API.InitCOM Then
                        l2.enabled = False
                    End If
                End If
                l2.label = "Serial Port:"

                ' A blank first entry is selected when the record has no COM port saved.
                l2.AddItem(" ", "", CBool(Util.IIf(String.IsNullOrEmpty(ISet.COMPort.Trim()), True, False)))

                ' Null or blank port names are skipped. The saved port is matched trimmed and
                ' case-insensitively, so "com3" selects "COM3".
                For Each sPort2 As String In Util.GetPortNamesWrapper()
                    If sPort2 Is Nothing Then Continue For
                    If String.IsNullOrEmpty(sPort2.Trim) Then Continue For
                    bSelected = False
                    If sPort2.Trim.ToUpper = ISet.COMPort.Trim.ToUpper Then bSelected = True
                    l2.AddItem(sPort2, sPort2, bSelected)
                Next
                stb.Append(l2.Build)
            End If

            stb.Append("</td>" & vbCrLf)
        End If

        stb.Append("</tr>" & vbCrLf & vbCrLf)

        'show the manage select box
        If ISet.Unique.Trim.ToUpper <> "NEWINTERFACE" Then
            stb.Append(HTML_StartRow() & vbCrLf)
            stb.Append(HTML_StartCell("tablecell", 4))
            ' The operation list and the manage area are each wrapped in a div whose ID is
            ' suffixed with ISet.Unique.
            stb.Append(clsPageBuilder.DivStart("oplist_select_" & ISet.Unique))
            l = GenOpList(ISet, True)
            stb.Append(l.Build)
            stb.Append(clsPageBuilder.DivEnd())
            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf)

            stb.Append(HTML_StartRow())
            stb.Append(HTML_StartCell("tablecell", 4))
            stb.Append(clsPageBuilder.DivStart("manage_result_" & ISet.Unique))
            stb.Append(GetManageHTML(ISet, PageUserName))
            stb.Append(clsPageBuilder.DivEnd())
            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf)
        End If

        If ISet.Unique.Trim.ToUpper = "NEWINTERFACE" Then
            stb.Append(HTML_StartRow() & vbCrLf)

            ' The Add button's ID carries the placeholder's Unique key, while Cancel uses a fixed
            ' ID.
            tbutton = New jqButton("ADD_" & ISet.Unique, "Add", PageName, True)
            tbutton.toolTip = "Click to add this configuration to the list of configured interfaces/controllers."
            stb.Append(HTML_StartCell("", 1, HTML_Align.LEFT, False) & vbCrLf)
            stb.Append(tbutton.Build)
            tbutton = New jqButton("CANCELADD", "Cancel", PageName, False)
            tbutton.toolTip = "Cancel adding new interface."
            stb.Append(tbutton.Build)
            stb.Append("</td>" & vbCrLf)

            stb.Append(HTML_StartCell("", 12, HTML_Align.LEFT, False) & vbCrLf)
            stb.Append(AddNBSP(1))
            stb.Append("</td>" & vbCrLf)
            stb.Append("</tr>" & vbCrLf & vbCrLf)
        End If

        'show the dev line ID
        stb.Append(HTML_StartRow() & vbCrLf)

        stb.Append(HTML_StartCell("", 1, HTML_Align.LEFT, False) & vbCrLf)
        stb.Append(HTML_Font("#BDBDBD", "font-size:x-small;"))
        ' The Unique key is shown in small grey text on every panel, the placeholder included.
        stb.Append("ID: " & ISet.Unique)
        stb.Append("</font>" & vbCrLf)

        stb.Append("</td>" & vbCrLf)
        stb.Append("</tr>" & vbCrLf & vbCrLf)


        'show the node information for the existing interface
        If Not ISet.Unique = "NEWINTERFACE" Then
            Dim SS As New jqSlidingTab("IFINFO_" & ISet.Unique, PageName, False)
            With SS.tab
                .tabName.Selected = AddNBSP(2) & "Controller Node Information"
                .tabName.Unselected = "+ Controller Node Information:"
                .tabContent = ZWAPIBox_Slider_NodeInfo(ISet)
            End With
            stb.Append(HTML_StartRow() & vbCrLf)
            stb.Append(HTML_StartCell("", 4, HTML_Align.LEFT, True) & vbCrLf)
            stb.Append(SS.Build)
            stb.Append("</td>" & vbCrLf)
            stb.Append("</tr>" & vbCrLf & vbCrLf)
        End If

        'close the table
        stb.Append("</table>" & vbCrLf & vbCrLf)

        Return stb.ToString

    End Function

    ''' <summary>
    ''' Wraps text in bold tags and treats Nothing as empty, so bw(Nothing) returns
    ''' "&lt;b&gt;&lt;/b&gt;".
    ''' </summary>
    Private Function bw(ByVal s As String) As String
        If s Is Nothing Then s = ""
        Return "<b>" & s & "</b>"
    End Function

End Class

' Builds the HTML status panel and the action drop-down for one Z-Wave interface on the
' controllers web page, plus a count of installer-library interfaces used by that drop-down.
' ZWAPIBox_Slider_NodeInfo reads an Interface_INI_Data record and, when its live API object is
' present, adds rows for init status, capabilities, library, chip, queue, node list and frame
' counters to a table built with a StringBuilder. GenOpList fills a jqDropList from the
' ZW_ControllerConst.enumMM values and gates each action by this interface's role and by a scan of
' the other interfaces that share its Home ID through DM. InstallerIFCount walks every network in
' DM, and GenOpList calls it to decide whether the move-network action appears. When the API
' object is missing, the panel shows only its header row and the drop-down is disabled and empty.
Option Strict Off
Option Explicit On

Partial Public Class ControllersWebPage
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder

#Region "HTML Builders"

    ''' <summary>
    ''' Returns an empty string when no record is given; otherwise it always returns a complete
    ''' table. The cells use an eight-column grid (spans of 2+6, 1+7, 2+2+2+2 or 8), so every row
    ''' covers the same width.
    ''' </summary>
    Private Function ZWAPIBox_Slider_NodeInfo(ByRef ISet As Interface_INI_Data) As String
        If (ISet Is Nothing) Then Return ""

        Dim stb As New System.Text.StringBuilder

        stb.Append(HTML_StartTable(1, , , , , , -1, 800) & vbCrLf)
        stb.Append(HTML_StartRow & vbCrLf)
        stb.Append(HTML_StartCell("", 2) & vbCrLf)
        ' Home ID and node come from the live API when one exists, else from the stored INI
        ' values, so the header row still shows something before the port is opened.
        If (ISet.API IsNot Nothing) Then
            stb.Append(HTML_Lib("Home ID: ") & ISet.API.CTRL_HomeID)
            stb.Append(" (" & IIf(ISet.API.ValidHomeID, "Valid", "Not Valid") & ")")
        Else
            stb.Append(HTML_Lib("Home ID: ") & HomeIDRawToString(ISet.HomeIDRaw))
            stb.Append(" (" & IIf(ISet.ValidHomeID, "Valid", "Not Valid") & ")")
        End If
        stb.Append("</td>" & vbCrLf)

        stb.Append(HTML_StartCell("", 6) & vbCrLf)
        If (ISet.API IsNot Nothing) Then
            stb.Append(HTML_Lib("Node: ") & ISet.API.CTRL_Node.ToString)
        Else
            stb.Append(HTML_Lib("Node: ") & ISet.Node.ToString)
        End If
        stb.Append("</td>" & vbCrLf)

        stb.Append("</tr>" & vbCrLf & vbCrLf)

        ' Everything below needs the live API object; without it the table holds only the Home ID
        ' / Node header row.
        If (ISet.API IsNot Nothing) Then

            'INIT
            If (Not (ISet.API.InitCOM)) Then
                ' When the COM port is not initialized, one row shows PortInitStatus across the
                ' remaining seven columns, and the modes and library cells are not shown.
                stb.Append(HTML_StartRow & vbCrLf)
                stb.Append(HTML_StartCell("", 1) & vbCrLf)
                stb.Append(HTML_Lib("INIT Status"))
                stb.Append("</td>" & vbCrLf)
                stb.Append(HTML_StartCell("", 7) & vbCrLf)
                stb.Append(ISet.API.PortInitStatus)
                stb.Append("</td>" & vbCrLf)
                stb.Append("</tr>" & vbCrLf & vbCrLf)
            Else
                ' With the port initialized, a label row is followed by a value row whose four
                ' two-column cells line up with the labels.
                stb.Append(HTML_StartRow & vbCrLf)
                stb.Append(HTML_StartCell("", 2) & vbCrLf)
                stb.Append(HTML_Lib("INIT Status"))
                stb.Append("</td>" & vbCrLf)
                stb.Append(HTML_StartCell("", 2) & vbCrLf)
                stb.Append(HTML_Lib("Modes"))
                stb.Append("</td>" & vbCrLf)
                stb.Append(HTML_StartCell("", 2) & vbCrLf)
                stb.Append(HTML_Lib("Lib Version"))
                stb.Append("</td>" & vbCrLf)
                stb.Append(HTML_StartCell("", 2) & vbCrLf)
                stb.Append(HTML_Lib("Lib Type"))
                stb.Append("</td>" & vbCrLf)
                stb.Append("</tr>" & vbCrLf & vbCrLf)

                stb.Append(HTML_StartRow & vbCrLf)
                stb.Append(HTML_StartCell("", 2) & vbCrLf)
                stb.Append(ISet.API.PortInitStatus)
                stb.Append("</td>" & vbCrLf)
                stb.Append(HTML_StartCell("", 2) & vbCrLf)
                ' Capability names are joined with ", ", so two capabilities A and B give "A, B".
                ' The test is on S being blank, not on the loop index, so a blank first name
                ' leaves no leading comma.
                Dim L2 As List(Of Zensys.ZWave.Enums.ControllerCapabilities) = ISet.API.m_ControllerCaps.AllCaps
                If (L2 IsNot Nothing) AndAlso (L2.Count > 0) Then
                    Dim S As String = ""
                    For Each e As Zensys.ZWave.Enums.ControllerCapabilities In L2
                        If (String.IsNullOrEmpty(S.Trim)) Then
                            S = CapName(e)
                        Else
                            S = S & ", " & CapName(e)
                        End If
                    Next
                    stb.Append(S)
                Else
                    ' An empty or missing list is shown in one of two ways: CapsSet False means
                    ' capabilities were never retrieved, and True means they were retrieved and
                    ' none apply.
                    If (Not (ISet.API.m_ControllerCaps.CapsSet)) Then
                        stb.Append("(Capabilities Not Retrieved)")
                    Else
                        stb.Append("(No Controller Capabilities Found)")
                    End If
                End If
                stb.Append("</td>" & vbCrLf)
                stb.Append(HTML_StartCell("", 2) & vbCrLf)
                stb.Append(ISet.API.CTRL_ZWLibrary)
                stb.Append("</td>" & vbCrLf)
                stb.Append(HTML_StartCell("", 2) & vbCrLf)
                stb.Append(LibraryName(ISet.API.m_LibType))
                stb.Append("</td>" & vbCrLf)
                stb.Append("</tr>" & vbCrLf & vbCrLf)

            End If

            ' The version, chip, queue and node-list rows are added only after a full init. The
            ' frame counters further down are shown whenever the API exists.
            If (ISet.API.InitFull) Then

                stb.Append(HTML_StartRow & vbCrLf)
                stb.Append(HTML_StartCell("", 2) & vbCrLf)
                stb.Append(HTML_Lib("API Version"))
                stb.Append("</td>" & vbCrLf)
                stb.Append(HTML_StartCell("", 2) & vbCrLf)
                ' The second column is a blank spacer so the labels stay aligned with the value
                ' row below.
                stb.Append(AddNBSP(1))
                stb.Append("</td>" & vbCrLf)
                stb.Append(HTML_StartCell("", 2) & vbCrLf)
                stb.Append(HTML_Lib("Z-Wave IC"))
                stb.Append("</td>" & vbCrLf)
                stb.Append(HTML_StartCell("", 2) & vbCrLf)
                stb.Append(HTML_Lib("Transmit Queue"))
                stb.Append("</td>" & vbCrLf)
                stb.Append("</tr>" & vbCrLf & vbCrLf)

                stb.Append(HTML_StartRow & vbCrLf)
                stb.Append(HTML_StartCell("", 2) & vbCrLf)
                If (ISet.API IsNot Nothing) Then
                    stb.Append(ISet.API.CTRL_SerialAPIVersion.ToString)
                Else
                    stb.Append(AddNBSP(1))
                End If
                stb.Append("</td>" & vbCrLf)
                stb.Append(HTML_StartCell("", 2) & vbCrLf)
                stb.Append(AddNBSP(1))
                stb.Append("</td>" & vbCrLf)
                stb.Append(HTML_StartCell("", 2) & vbCrLf)
                If (ISet.API IsNot Nothing) Then
                    stb.Append(ISet.API.ZWave_Chip)
                Else
                    stb.Append(AddNBSP(1))
                End If
                stb.Append("</td>" & vbCrLf)
                stb.Append(HTML_StartCell("", 2) & vbCrLf)
                If (ISet.API IsNot Nothing) Then
                    stb.Append(ISet.API.TransmitQCount.ToString)
                Else
                    stb.Append(AddNBSP(1))
                End If
                stb.Append("</td>" & vbCrLf)
                stb.Append("</tr>" & vbCrLf & vbCrLf)

                stb.Append(HTML_StartRow & vbCrLf)
                stb.Append(HTML_StartCell("", 8) & vbCrLf)
                stb.Append(HTML_Lib("Nodes in the Controller"))
                stb.Append("</td>" & vbCrLf)
                stb.Append("</tr>" & vbCrLf & vbCrLf)
                stb.Append(HTML_StartRow & vbCrLf)
                stb.Append(HTML_StartCell("", 8) & vbCrLf)
                If (ISet.API.MyNetwork Is Nothing) Then
                    stb.Append("(Cannot list at this time)")
                Else

                    ' Asks the network to refresh its node list before LocalNodeList is read.
                    ISet.API.MyNetwork.UpdateNodeList()

                    Dim NC As Integer = ISet.API.MyNetwork.NodeCount
                    Dim NL As clsZWaveRoot_3dot0() = ISet.API.LocalNodeList
                    ' Node IDs are padded to three characters and written in lines. A line is
                    ' flushed once the buffer passes 25 entries, so each full line holds 26 IDs,
                    ' and 60 nodes give lines of 26, 26 and 8. Nothing entries are skipped and are
                    ' not counted.
                    If (NL IsNot Nothing) AndAlso (NL.Count > 0) Then
                        Dim S As New List(Of String)
                        For i = 0 To NL.Length - 1
                            If (NL(i) Is Nothing) Then Continue For
                            S.Add(NL(i).NodeID.ToString.PadLeft(3))

                            If (S.Count > 25) Then
                                stb.Append(String.Join(", ", S.ToArray))
                                stb.Append("<br>" & vbCrLf)
                                S.Clear()
                            End If
                        Next
                        ' Writes the IDs left over after the last full line; nothing is written
                        ' when the count is an exact multiple of 26.
                        If (S.Count > 0) Then
                            stb.Append(String.Join(", ", S.ToArray))
                        End If
                    Else
                        stb.Append("(List is Empty)")
                    End If

                End If
                stb.Append("</td>" & vbCrLf)
                stb.Append("</tr>" & vbCrLf & vbCrLf)

            End If


            ' A full-width centered heading starts the counters section, which appears whenever
            ' the API object exists, whatever the init state.
            stb.Append(HTML_StartRow & vbCrLf)
            stb.Append(HTML_StartCell("tablecolumn", 8, Web_UI_Util.HTML_Align.CENTER) & vbCrLf)
            stb.Append("Counters Since Startup")
            stb.Append("</td>" & vbCrLf)
            stb.Append("</tr>" & vbCrLf & vbCrLf)

            stb.Append(HTML_StartRow & vbCrLf)
            stb.Append(HTML_StartCell("", 2) & vbCrLf)
            stb.Append(HTML_Lib("Request Frames"))
            stb.Append("</td>" & vbCrLf)
            stb.Append(HTML_StartCell("", 2) & vbCrLf)
            stb.Append(HTML_Lib("Response Frames"))
            stb.Append("</td>" & vbCrLf)
            stb.Append(HTML_StartCell("", 2) & vbCrLf)
            stb.Append(HTML_Lib("App Frames Waiting"))
            stb.Append("</td>" & vbCrLf)
            stb.Append(HTML_StartCell("", 2) & vbCrLf)
            stb.Append(AddNBSP(1))
            stb.Append("</td>" & vbCrLf)
            stb.Append("</tr>" & vbCrLf & vbCrLf)

            stb.Append(HTML_StartRow & vbCrLf)
            stb.Append(HTML_StartCell("", 2) & vbCrLf)
            If (ISet.API IsNot Nothing) Then
                stb.Append(ISet.API.Frame_Request_Count.ToString)
            Else
                stb.Append(AddNBSP(1))
            End If
            stb.Append("</td>" & vbCrLf)
            stb.Append(HTML_StartCell("", 2) & vbCrLf)
            If (ISet.API IsNot Nothing) Then
                stb.Append(ISet.API.Frame_Response_Count.ToString)
            Else
                stb.Append(AddNBSP(1))
            End If
            stb.Append("</td>" & vbCrLf)
            stb.Append(HTML_StartCell("", 2) & vbCrLf)
            ' App Frames Waiting is read from gZWave.ReportBufSize; a blank cell keeps the column
            ' when gZWave is Nothing.
            If (ISet.API.gZWave IsNot Nothing) Then
                stb.Append(ISet.API.gZWave.ReportBufSize.ToString)
            Else
                stb.Append(AddNBSP(1))
            End If
            stb.Append("</td>" & vbCrLf)
            stb.Append(HTML_StartCell("", 2) & vbCrLf)
            ' The fourth column is a spacer that keeps this row at eight columns, like its label
            ' row.
            If (ISet.API IsNot Nothing) AndAlso (ISet.API.gZWave IsNot Nothing) Then
                stb.Append(AddNBSP(1))
            Else
                stb.Append(AddNBSP(1))
            End If
            stb.Append("</td>" & vbCrLf)
            stb.Append("</tr>" & vbCrLf & vbCrLf)

        End If

        ' Closes the table on every path, so the partial layouts above still return well-formed
        ' markup.
        stb.Append("</table>" & vbCrLf & vbCrLf)
        Return stb.ToString
    End Function

#End Region

    ''' <summary>
    ''' Builds the action list for one interface. Its id is "OpSelect_" plus the interface's Unique,
    ''' so several interfaces can each have their own list on one page.
    ''' </summary>
    Private Function GenOpList(ByRef ISet As Interface_INI_Data, ByRef Found As Boolean) As Scheduler.clsJQuery.jqDropList
        Dim Hits As New Scheduler.clsJQuery.jqDropList("OpSelect_" & ISet.Unique, Me.PageName, False)
        Hits.style = "width: 300px;"
        Hits.label = "Actions:"

        'Check the data in the ini info struc

        If (ISet.API IsNot Nothing) Then
            ' The list stays enabled if either the COM init or the full init has completed; it is
            ' disabled only when both are False.
            If (Not (ISet.API.InitCOM)) And (Not (ISet.API.InitFull)) Then Hits.enabled = False
        Else
            Hits.enabled = False
        End If

        ' Without an API object the list is returned with no entries at all, not even the blank
        ' first item.
        If (ISet.API Is Nothing) Then Return Hits

        Dim FoundIt As Boolean = False
        Dim ZAPI As ZWaveAPI = ISet.API
        Dim P As ZWaveAPI = Nothing
        ' The blank entry with value "0" comes first and is not selected, so no action is marked
        ' unless MyManageMode matches one below.
        Hits.AddItem("", "0", False)

        ' These flags decide whether the two synchronize actions are offered. They start False and
        ' are changed only by the role checks below.
        Dim CanSyncAll As Boolean = False
        Dim OtherInstallFound As Boolean = False

        ' Actions are listed only after a full init; with only COM init the list holds just the
        ' blank entry.
        If (ZAPI.InitFull) Then

            Dim TpCount As Integer = 0
            Dim EpCount As Integer = 0
            Dim IfCount As Integer = 0
            Dim IfShouldBe As Boolean = False
            'New thing with V3: no need to check for other primary controllers, since it can be more than one!
            'Still, for other controllers and other interfaces, we must find out if we're the primary or if one exists.

            Dim IfStuff As clsZWDataManager.clsZWStuff = Nothing
            ' For an installer-library controller, each interface on the same Home ID is scanned,
            ' this one included. TpCount counts fully initialized installers that are SUC, SIS or
            ' primary, EpCount counts fully initialized ZW050x inclusion controllers, and
            ' IfShouldBe is set only when this interface sits at index 0.
            If (ZAPI.CTRL_IsInstaller) Then
                'Check for other interfaces. At least one that qualifies as an inclusion controller.
                TpCount = 0
                EpCount = 0
                IfCount = 0

                ' DM.IFStuff_Get looks up the interfaces that share this Home ID; a Nothing result
                ' leaves both synchronize flags False.
                IfStuff = DM.IFStuff_Get(ZAPI.CTRL_HomeIDRaw)

                If (IfStuff IsNot Nothing) Then
                    ' With fewer than two interfaces on the Home ID, CanSyncAll and
                    ' OtherInstallFound stay False, so neither synchronize action is offered.
                    If (IfStuff.IFace_Count < 2) Then
                        'No other controllers. No need.
                    Else

                        For i = 0 To IfStuff.IFace_Count_MinusOne
                            P = IfStuff.IFace_Get_ByIndex(i)
                            If (P Is Nothing) Then Continue For
                            If (i = 0) Then
                                ' Unique values are compared trimmed and upper-cased, so spacing
                                ' and case differences do not matter.
                                If (P.Unique.Trim.ToUpper = ZAPI.Unique.Trim.ToUpper) Then
                                    IfShouldBe = True
                                End If
                            End If
                            If (P.InitFull) AndAlso (P.CTRL_IsInstaller) Then
                                If (P.CTRL_IsSUCorSISorPrimary) Then TpCount += 1
                            End If
                            If (P.CTRL_ChipType = Zensys.ZWave.Enums.ChipTypes.ZW050x) Then
                                If (P.InitFull) AndAlso (P.CTRL_IsInclusion) Then
                                    EpCount += 1
                                End If
                            End If
                        Next
                        ' Example: this interface at index 0 is a primary installer (TpCount 1)
                        ' and another interface is a ZW050x inclusion controller (EpCount 1). The
                        ' sum 2 exceeds 1 and IfShouldBe is True, so only CanSyncAll is set. If
                        ' this interface were at index 1 instead, OtherInstallFound would be set,
                        ' and CanSyncAll only if TpCount were above 1.
                        If (TpCount + EpCount) > 1 Then
                            If (Not (IfShouldBe)) Then
                                'This could be the secondary
                                OtherInstallFound = True
                            End If
                            If (Not (IfShouldBe)) And (TpCount > 1) Then
                                'IN case someone changed stuff by hand.
                                CanSyncAll = True
                            End If
                            If (IfShouldBe) Then
                                CanSyncAll = True
                            End If

                        End If
                    End If
                End If

            ElseIf (ZAPI.CTRL_ChipType = Zensys.ZWave.Enums.ChipTypes.ZW050x) Then
                'Look for SIS and inclusion
                If (ZAPI.CTRL_IsSUCorSIS) Or (ZAPI.CTRL_IsInclusion) Then
                    'check
                    EpCount = 0

                    ' For a ZW050x SUC/SIS or inclusion controller, only ZW050x interfaces on the
                    ' Home ID are examined, this one included. IfShouldBe is set when this
                    ' interface is itself SUC or SIS, IfCount counts fully initialized ZW050x
                    ' interfaces, and EpCount counts the inclusion controllers among them.
                    IfStuff = DM.IFStuff_Get(ZAPI.CTRL_HomeIDRaw)
                    If (IfStuff IsNot Nothing) Then
                        If (IfStuff.IFace_Count < 2) Then
                            'No other controllers. No need.
                        Else
                            For i = 0 To IfStuff.IFace_Count_MinusOne
                                P = IfStuff.IFace_Get_ByIndex(i)
                                If (P Is Nothing) Then Continue For
                                If (P.CTRL_ChipType <> Zensys.ZWave.Enums.ChipTypes.ZW050x) Then Continue For
                                If (P.Unique.Trim.ToUpper = ZAPI.Unique.Trim.ToUpper) And (P.CTRL_IsSUCorSIS) Then
                                    IfShouldBe = True
                                End If
                                If (P.InitFull) AndAlso (P.CTRL_IsInclusion) Then
                                    EpCount += 1
                                End If
                                If (P.InitFull) Then IfCount += 1
                            Next
                            ' Example: this interface is an inclusion controller and one other
                            ' initialized ZW050x interface is the SIS but not an inclusion
                            ' controller. EpCount is 1, IfShouldBe is False and IfCount is 2, so
                            ' both flags become True. If this interface were the SIS instead, only
                            ' CanSyncAll is set. With EpCount 0 neither flag changes.
                            If (EpCount > 0) Then
                                If (Not (IfShouldBe)) Then
                                    'This is NOT the SIS/PRIM and THERE IS an inclusion.
                                    OtherInstallFound = True
                                    If (IfCount > 1) Then
                                        'There are more than one!
                                        CanSyncAll = True
                                    End If
                                Else
                                    'THIS is SIS/PRIM, there is an inclusion controller.
                                    CanSyncAll = True
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            ' [Enum].GetValues returns the values ordered by their numeric value, so the menu
            ' follows that order. Each item's value is the enum's integer written as text.
            Dim MS As Array
            MS = [Enum].GetValues(GetType(ZW_ControllerConst.enumMM))
            For Each jj As ZW_ControllerConst.enumMM In MS

                FoundIt = False
                ' The entry equal to the current MyManageMode is marked selected, so the list
                ' shows the mode already in effect.
                If (MyManageMode = jj) Then FoundIt = True
                ' Enum values that have no Case here add no entry.
                Select Case jj
                    ' Separator entries still carry their own enum value as the item value.
                    Case ZW_ControllerConst.enumMM.xx_line, ZW_ControllerConst.enumMM.xx_line1, ZW_ControllerConst.enumMM.xx_line3, ZW_ControllerConst.enumMM.xx_line4
                        Hits.AddItem("---------------", Convert.ToInt32(jj).ToString, FoundIt)
                    Case ZW_ControllerConst.enumMM.bb_Import_Scan
                        Hits.AddItem("Import Node Info from Controller and Scan Devices", Convert.ToInt32(jj).ToString, FoundIt)
                    Case ZW_ControllerConst.enumMM.bb_Rescan_Light
                        Hits.AddItem("Scan Existing Devices (Light Scan)", Convert.ToInt32(jj).ToString, FoundIt)
                    Case ZW_ControllerConst.enumMM.bb_Rescan_Full
                        Hits.AddItem("Scan Existing Devices (Full Scan)", Convert.ToInt32(jj).ToString, FoundIt)
                    Case ZW_ControllerConst.enumMM.bb_Include_Button
                        Hits.AddItem("HomeSeer 'Include' Button", Convert.ToInt32(jj).ToString, FoundIt)
                    Case ZW_ControllerConst.enumMM.bb_Add_Node
                        ' Adding, non-secure adding and removing nodes are offered only when
                        ' CTRL_IsAbleToAddNode is True.
                        If (ZAPI.CTRL_IsAbleToAddNode) Then
                            Hits.AddItem("Add/Include a Node", Convert.ToInt32(jj).ToString, FoundIt)
                        End If
                    Case ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure
                        If (ZAPI.CTRL_IsAbleToAddNode) Then
                            Hits.AddItem("Add/Include a Node Non Secure", Convert.ToInt32(jj).ToString, FoundIt)
                        End If
                    Case ZW_ControllerConst.enumMM.bb_Remove_Node
                        If (ZAPI.CTRL_IsAbleToAddNode) Then
                            Hits.AddItem("Remove/Exclude a Node", Convert.ToInt32(jj).ToString, FoundIt)
                        End If
                    Case ZW_ControllerConst.enumMM.cc_Test_Connectivity
                        Hits.AddItem("Test Node Connectivity on a Network", Convert.ToInt32(jj).ToString, FoundIt)
                    Case ZW_ControllerConst.enumMM.cc_Optimize_Network
                        ' Both optimize actions need this interface to be SUC, SIS or primary, or
                        ' an inclusion controller.
                        If (ZAPI.CTRL_IsSUCorSISorPrimary) Or (ZAPI.CTRL_IsInclusion) Then
                            Hits.AddItem("Optimize a Network, No Return Route Changes", Convert.ToInt32(jj).ToString, FoundIt)
                        End If
                    Case ZW_ControllerConst.enumMM.cc_Optimize_Network_Full
                        If (ZAPI.CTRL_IsSUCorSISorPrimary) Or (ZAPI.CTRL_IsInclusion) Then
                            Hits.AddItem("Fully Optimize a Network", Convert.ToInt32(jj).ToString, FoundIt)
                        End If
                    Case ZW_ControllerConst.enumMM.dd_Replicate_Receive
                        Hits.AddItem("Receive Network from another Controller", Convert.ToInt32(jj).ToString, FoundIt)
                    Case ZW_ControllerConst.enumMM.dd_Replicate_Send
                        ' Sending, and sending while shifting the primary role, need SUC, SIS or
                        ' primary; receiving is offered in every role.
                        If (ZAPI.CTRL_IsSUCorSISorPrimary) Then
                            Hits.AddItem("Send Network Information to another Controller", Convert.ToInt32(jj).ToString, FoundIt)
                        End If
                    Case ZW_ControllerConst.enumMM.dd_Replicate_Shift_Primary
                        If (ZAPI.CTRL_IsSUCorSISorPrimary) Then
                            Hits.AddItem("Send Network Information to another Controller and make it Primary", Convert.ToInt32(jj).ToString, FoundIt)
                        End If
                    Case ZW_ControllerConst.enumMM.ee_Sync_All
                        ' CanSyncAll and OtherInstallFound are set only in the role checks above.
                        ' If InitFull is set but neither branch applies, both synchronize
                        ' actions are hidden.
                        If (CanSyncAll) Then
                            Hits.AddItem("Synchronize All Interfaces in this Network", Convert.ToInt32(jj).ToString, FoundIt)
                        End If
                    Case ZW_ControllerConst.enumMM.ee_Sync_Single_IFace
                        If (OtherInstallFound) Then
                            Hits.AddItem("Synchronize this interface with the Main Interface", Convert.ToInt32(jj).ToString, FoundIt)
                        End If
                    Case ZW_ControllerConst.enumMM.ff_Network_Backup
                        Hits.AddItem("Back Up this interface", Convert.ToInt32(jj).ToString, FoundIt)
                    Case ZW_ControllerConst.enumMM.ff_Network_Restore
                        ' Restore needs two things: the interface is HomeSeer-branded or an
                        ' installer, and it is SUC, SIS or primary.
                        If (ZAPI.IsHomeSeerBrandedController) Or (ZAPI.CTRL_IsInstaller) Then
                            If (ZAPI.CTRL_IsSUCorSISorPrimary) Then
                                Hits.AddItem("Restore a Network to this Interface", Convert.ToInt32(jj).ToString, FoundIt)
                            End If
                        End If
                    Case ZW_ControllerConst.enumMM.ff_Network_MoveNet
                        ' Not offered on ZW050x chips. Otherwise it needs more than one fully
                        ' initialized installer interface across all networks, more than one
                        ' network, and this interface being an installer.
                        If (ZAPI.CTRL_ChipType = Zensys.ZWave.Enums.ChipTypes.ZW050x) Then
                            'Can be only ONE inclusion controller!
                        Else
                            If (Me.InstallerIFCount > 1) AndAlso (DM.Network_Count > 1) Then
                                If (ZAPI.CTRL_IsInstaller) Then
                                    Hits.AddItem("Move this interface to another Network", Convert.ToInt32(jj).ToString, FoundIt)
                                End If
                            End If
                        End If
                    Case ZW_ControllerConst.enumMM.ff_Network_Create_Inclusion

                        Dim uu As String = ZAPI.gFriendlyName

                        ' Offered only for ZW050x interfaces that DM.Interface_Can_Be_Inclusion
                        ' accepts for this API.
                        If (ZAPI.CTRL_ChipType = Zensys.ZWave.Enums.ChipTypes.ZW050x) Then
                            If (DM.Interface_Can_Be_Inclusion(ZAPI)) Then
                                Hits.AddItem("Make this interface an Inclusion Controller (Secondary) on another Network", Convert.ToInt32(jj).ToString, FoundIt)
                            End If
                        End If
                    ' Erase, backup, connectivity test, scans and the three restart actions are
                    ' added with no role check.
                    Case ZW_ControllerConst.enumMM.ff_Network_Erase
                        Hits.AddItem("ERASE this Interface and Create a New Network", Convert.ToInt32(jj).ToString, FoundIt)

                    Case ZW_ControllerConst.enumMM.gg_Interface_Restart_All_Network
                        Hits.AddItem("Restart All Interfaces on this Network", Convert.ToInt32(jj).ToString, FoundIt)

                    Case ZW_ControllerConst.enumMM.gg_Interface_Restart_All
                        Hits.AddItem("Restart All Interfaces connected to HomeSeer", Convert.ToInt32(jj).ToString, FoundIt)

                    Case ZW_ControllerConst.enumMM.gg_Interface_Restart_Single
                        Hits.AddItem("Restart THIS Interface", Convert.ToInt32(jj).ToString, FoundIt)

                End Select
            Next

        End If

        Return Hits
    End Function

    ''' <summary>
    ''' Counts fully initialized interfaces whose library type is InstallerLib across every network
    ''' in DM, so two networks with one such interface each give 2. Returns 0 when DM is Nothing or
    ''' has no networks.
    ''' </summary>
    Friend Function InstallerIFCount() As Integer
        If (DM Is Nothing) Then Return 0
        If (DM.Network_Count < 1) Then Return 0

        Dim ZN As clsZWNetwork_V3dot0 = Nothing
        Dim P As ZWaveAPI = Nothing
        Dim count As Integer = 0

        ' Networks that are Nothing, have no gZWave or have no interfaces are skipped, and so are
        ' Nothing interface entries, so any of these only lowers the count.
        If (DM.Network_Get_All IsNot Nothing) Then
            For Each ZN In DM.Network_Get_All
                If (ZN Is Nothing) Then Continue For
                If (ZN.gZWave Is Nothing) Then Continue For
                If (ZN.gZWave.IFace_Count < 1) Then Continue For
                For iz As Integer = 0 To ZN.gZWave.IFace_Count_MinusOne
                    P = ZN.gZWave.IFace_Get_ByIndex(iz)
                    If (P Is Nothing) Then Continue For
                    If (Not (P.InitFull)) Then Continue For
                    ' Uses the same m_LibType that the status panel shows as Lib Type.
                    If (P.m_LibType <> Zensys.ZWave.Enums.Libraries.InstallerLib) Then Continue For
                    count += 1
                Next
            Next
        End If

        Return count
    End Function

End Class

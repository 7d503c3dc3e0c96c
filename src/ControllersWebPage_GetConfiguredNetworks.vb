Imports System.Collections.Generic
Imports Scheduler
Imports Scheduler.PageBuilderAndMenu
Imports HomeSeerAPI
Imports HSPI_ZWaveControl
Imports ZWave_Utils
Imports System.Text
Imports System.Web

Partial Public Class ControllersWebPage
    Inherits clsPageBuilder

    'to prevent "double clicking" mistakes when deleting a Z-Wave network, 
    ' I'm adding a secondary click to confirm deletion ... simply double-click
    ' the delete Z-Wave network button.


#Region "Configured Z-Wave Networks"
    ''' <summary>
    ''' Builds the sliding "Z-Wave Networks and Options" tab. It holds a ten-column table with a
    ''' row for each interface of each network, a notice row for networks whose control class is
    ''' not started, and rows for orphaned networks. Along the way it deletes devices with
    ''' invalid HomeIDs and, when gDebugLog is set, writes the orphan findings to the debug log.
    ''' </summary>
    Private Function GetConfiguredNetworks() As String

        Const ColorRed As String = "#FF0000"

        ' sbDev collects the tab content; sbDiv holds the outer div and the built slider that
        ' is returned.
        Dim sbDev As New StringBuilder
        Dim sbDiv As New StringBuilder

        sbDiv.Append(clsPageBuilder.DivStart("networks_div", "style=margin-bottom:4px"))
        Dim VPDDiv As New clsJQuery.jqSlidingTab("NetSlider", Me.PageName, False)
        With VPDDiv
            ' The slider opens or stays closed according to the page's NetworkSlider state.
            .initiallyOpen = IIf(Me.NetworkSlider = SliderState.Open, True, False)
            With .tab
                .tabName.Selected = Web_UI_Util.AddNBSP(2) & "Z-Wave Networks and Options"
                .tabName.Unselected = "+ Z-Wave Networks and Options"

                ' The table is fixed at 990 pixels wide, with a border of 1.
                sbDev.Append(Web_UI_Util.HTML_StartTable(1, -1, -1, "", "", Web_UI_Util.HTML_TableAlign.NotSet, -1, 990) & vbCrLf)

                'column jqHeaders

                'the network friendly name and HomeID are set when the device and networks are
                ' created (from the HomeSeer side) and these central values are used to initialize
                ' the "network" list held in the system.
                sbDev.Append(HTML_StartRow("", "", Web_UI_Util.HTML_Align.NotSet, "", Web_UI_Util.HTML_VertAlign.NotSet) & vbCrLf)
                sbDev.Append(HTML_StartCell("tablecolumn", 1, Web_UI_Util.HTML_Align.NotSet, False, 0, "", Web_UI_Util.HTML_VertAlign.NotSet, 0) & vbCrLf)
                sbDev.Append("Network Friendly Name")
                sbDev.Append("</td>" & vbCrLf)

                'network homeID
                sbDev.Append(HTML_StartCell("tablecolumn", 1, Web_UI_Util.HTML_Align.NotSet, False, 0, "", Web_UI_Util.HTML_VertAlign.NotSet, 0) & vbCrLf)
                sbDev.Append("HomeID")
                sbDev.Append("</td>" & vbCrLf)

                'the number of nodes in the network (useful)
                sbDev.Append(HTML_StartCell("tablecolumn", 1, Web_UI_Util.HTML_Align.NotSet, False, 0, "", Web_UI_Util.HTML_VertAlign.NotSet, 0) & vbCrLf)
                sbDev.Append("Number of Nodes")
                sbDev.Append("</td>" & vbCrLf)

                'the name of the network interface that will be used to listen and communicate
                ' with the physical network (if multiple the primary listener for the network)
                sbDev.Append(HTML_StartCell("tablecolumn", 1, Web_UI_Util.HTML_Align.NotSet, False, 0, "", Web_UI_Util.HTML_VertAlign.NotSet, 0) & vbCrLf)
                sbDev.Append("Interface Name")
                sbDev.Append("</td>" & vbCrLf)

                sbDev.Append(HTML_StartCell("tablecolumn", 1, Web_UI_Util.HTML_Align.NotSet, False, 0, "", Web_UI_Util.HTML_VertAlign.NotSet, 0) & vbCrLf)
                sbDev.Append("Interface Model")
                sbDev.Append("</td>" & vbCrLf)

                'display of the network ID
                sbDev.Append(HTML_StartCell("tablecolumn", 1, Web_UI_Util.HTML_Align.NotSet, False, 0, "", Web_UI_Util.HTML_VertAlign.NotSet, 0) & vbCrLf)
                sbDev.Append("Node ID")
                sbDev.Append("</td>" & vbCrLf)

                'network option fields
                sbDev.Append(HTML_StartCell("tablecolumn", 4, Web_UI_Util.HTML_Align.NotSet, False, 0, "", Web_UI_Util.HTML_VertAlign.NotSet, 0) & vbCrLf)
                sbDev.Append("Network&nbsp;Option(s)")
                sbDev.Append("</td>" & vbCrLf)

                sbDev.Append("</tr>" & vbCrLf & vbCrLf)

                'In this case, we *are* trying to show the user a message, so
                ' let's format a row, and if enough, add a delete confirmation note.
                If Me.NetRemoveMessage Is Nothing Then Me.NetRemoveMessage = ""
                ' Nothing is turned into an empty string first so that Trim cannot throw. The
                ' message row spans all ten header columns.
                If Not String.IsNullOrEmpty(Me.NetRemoveMessage.Trim) Then
                    sbDev.Append(HTML_StartRow("", "", Web_UI_Util.HTML_Align.NotSet, "", Web_UI_Util.HTML_VertAlign.NotSet) & vbCrLf)
                    sbDev.Append(HTML_StartCell("", 10, Web_UI_Util.HTML_Align.JUSTIFY, False, 0, "", Web_UI_Util.HTML_VertAlign.NotSet, 0) & vbCrLf)
                    sbDev.Append(HTML_StartFont(ColorRed) & vbCrLf)
                    sbDev.Append(Me.NetRemoveMessage & vbCrLf)
                    ' The message is cleared once rendered, so it shows on a single page build
                    ' only.
                    Me.NetRemoveMessage = ""
                    sbDev.Append("</font>" & vbCrLf)
                    sbDev.Append("</td>" & vbCrLf)
                    sbDev.Append("</tr>" & vbCrLf & vbCrLf)
                End If 'offering to delete a network

                Dim ZWN As clsZWNetwork_V3dot0 = Nothing
                Dim ZWNets() As clsZWNetwork_V3dot0 = Nothing
                Dim ZWS As clsZWDataManager.clsZWStuff = Nothing
                Dim Control As ZWaveAPI = Nothing

                'a flag to note that we have seen the first interface (owner of homeid and node count)
                Dim HomeIDShown As Boolean = False

                'Oy! Orphans!

                Dim NetworksWithNoStoredDevices As New SortedList
                Dim OrphanedNetworks As New SortedList
                Dim OrphanedNetworksExistInHS As New SortedList
                Dim OrphanedDevices As New SortedList
                Dim OrphanedDevicesExistInHS As New SortedList

                'so, let's try to find the orphaned networks first.
                Try
                    ' Any failure reading the networks is treated as having none. Then no
                    ' HomeID is known, and every device read below is classed as orphaned.
                    ZWNets = DM.Network_Get_All
                Catch exRead As Exception
                    ZWNets = Nothing
                End Try

                If ZWNets IsNot Nothing AndAlso ZWNets.Count > 0 Then
                    For Each ZWN In ZWNets
                        If ZWN Is Nothing Then
                            Continue For
                        End If

                        ' A network with no nodes is counted as a candidate orphan even though
                        ' it is configured.
                        If ZWN.NodeCount = 0 Then
                            If Not OrphanedNetworks.ContainsKey(ZWN.HomeID) Then
                                Try
                                    OrphanedNetworks.Add(ZWN.HomeID, ZWN.HomeID)
                                Catch exAdd As Exception

                                End Try
                            End If
                        End If

                        ' Every non-null network's HomeID goes into this list whatever its
                        ' node count. In the device pass it therefore acts as the set of
                        ' HomeIDs the data manager knows as networks. SortedList throws on a
                        ' duplicate key, so the ContainsKey test and the empty catch keep only
                        ' the first entry.
                        If Not NetworksWithNoStoredDevices.ContainsKey(ZWN.HomeID) Then
                            Try
                                NetworksWithNoStoredDevices.Add(ZWN.HomeID, ZWN.HomeID)
                            Catch exAdd As Exception

                            End Try
                        End If


                    Next
                End If

                Dim ZWDevices() As clsZWaveDevice = Nothing
                Dim ZWD As clsZWaveDevice = Nothing

                'need to determine if there is orphaned devices and networks
                Try
                    ' A failed device read is treated as no devices, which also skips the
                    ' pruning of orphaned networks further down.
                    ZWDevices = DM.Device_Get_All
                Catch exRead As Exception
                    ZWDevices = Nothing
                End Try

                'obviously we need a list of network homeids defined as normal networks
                If ZWDevices IsNot Nothing AndAlso ZWDevices.Count > 0 Then

                    'orphan? let's see if the network or a device
                    For Each ZWD In ZWDevices
                        If ZWD Is Nothing Then
                            Continue For
                        End If

                        ' A device failing ValidHomeID is deleted from the data manager and
                        ' then its stored configuration item is removed. Both calls share one
                        ' Try, so if Device_Delete throws, the configuration item is left in
                        ' place. The loop does not skip the device afterwards, so it still
                        ' goes through the orphan checks below.
                        If Not ValidHomeID(ZWD.HomeIDRaw) Then
                            Try
                                'so, this doesn't look like a device that belongs to our space. Let's remove it and its settings.
                                DM.Device_Delete(ZWD)
                                DoDBConfigItem(DBDoWhat.DeleteZWDevice, ZWD, ZWD.dvRef)
                            Catch exDeleteDevice As Exception

                            End Try
                        End If

                        ' A device whose HomeID is not a known network is sorted by whether
                        ' HomeSeer still has its reference. With a live reference it goes to
                        ' the ExistInHS lists; otherwise it goes to OrphanedNetworks and
                        ' OrphanedDevices. Only the second pair drives the orphan rows at the
                        ' end of the table; the ExistInHS lists are only logged.
                        If Not NetworksWithNoStoredDevices.ContainsKey(ZWD.HomeID) Then
                            'it is an orphaned homeid
                            If hs.DeviceExistsRef(ZWD.dvRef) Then
                                'there's a device by this reference. Let's make sure that we record the orphaned network homeid as possibly containing
                                ' a device we can use as the reference to re-create the orphan
                                If Not OrphanedNetworksExistInHS.ContainsKey(ZWD.HomeID) Then
                                    Try
                                        OrphanedNetworksExistInHS.Add(ZWD.HomeID, ZWD.HomeID)
                                    Catch exAdd As Exception

                                    End Try
                                End If
                                'and add the device to a list that remembers those devices that
                                ' have a key and references and should still exist and not be orphans
                                Try
                                    ' The key is the HomeID and the device reference joined by
                                    ' an underscore. For example, HomeID "0184F3A2" and dvRef
                                    ' 512 give "0184F3A2_512". A repeated key throws and is
                                    ' swallowed, so only the first device with that pair is
                                    ' kept.
                                    OrphanedDevicesExistInHS.Add(ZWD.HomeID & "_" & ZWD.dvRef.ToString, ZWD)
                                Catch exAddToKnownOrphans As Exception

                                End Try
                            Else
                                If Not OrphanedNetworks.ContainsKey(ZWD.HomeID) Then
                                    Try
                                        OrphanedNetworks.Add(ZWD.HomeID, ZWD.HomeID)
                                    Catch exAdd As Exception

                                    End Try
                                End If
                                'and add the device to a list that remembers those devices that
                                ' have a key and references and should still exist and not be orphans
                                Try
                                    OrphanedDevices.Add(ZWD.HomeID & "_" & ZWD.dvRef.ToString, ZWD)
                                Catch exAddToKnownOrphans As Exception

                                End Try

                            End If
                        End If
                    Next

                    'I want to process and remove, first, the orphaned networks that
                    ' also have devices in HS.
                    If OrphanedNetworks IsNot Nothing AndAlso OrphanedNetworks.Count > 0 Then
                        Dim HomeID As String = ""
                        Dim RemoveList As New List(Of String)


                        ' HomeIDs to drop are gathered first and removed after the loop.
                        ' Removing from a SortedList while walking it by index would shift the
                        ' later entries down and skip one.
                        For idxs As Integer = 0 To OrphanedNetworks.Count - 1
                            ' Values in OrphanedNetworks equal their keys, so GetByIndex
                            ' yields the HomeID.
                            HomeID = OrphanedNetworks.GetByIndex(idxs).ToString

                            If HomeID Is Nothing OrElse String.IsNullOrEmpty(HomeID.Trim) Then Continue For

                            If OrphanedNetworksExistInHS IsNot Nothing AndAlso OrphanedNetworksExistInHS.ContainsKey(HomeID) Then

                                RemoveList.Add(HomeID)

                            End If 'it is a known "orphaned" HomeID for which there are SOME devices

                        Next 'iterate OrphanedNetworks

                        If RemoveList IsNot Nothing AndAlso RemoveList.Count > 0 Then
                            For Each HomeID In RemoveList
                                Try
                                    OrphanedNetworks.Remove(HomeID)
                                Catch exRemove As Exception

                                End Try
                            Next
                        End If 'some networks exist in HomeSeer


                    End If 'has orphaned networks

                End If 'has devices, no matter what, can get better analysis of orphans that way.


                ' After the pruning above, no HomeID sits in both lists, so the sum counts
                ' each orphaned network once. When no devices were read,
                ' OrphanedNetworksExistInHS is empty and the total is just the networks with
                ' zero nodes.
                If OrphanedNetworks.Count + OrphanedNetworksExistInHS.Count > 0 Then
                    If gDebugLog Then
                        LogDebug("Found " & (OrphanedNetworks.Count + OrphanedNetworksExistInHS.Count).ToString & " orphaned networks.")
                        If OrphanedNetworks.Count > 0 Then
                            Dim oNetwork As String = ""
                            For idxStored As Integer = 0 To OrphanedNetworks.Count - 1
                                oNetwork = OrphanedNetworks.GetByIndex(idxStored).ToString
                                LogDebug("Orphan Network=" & oNetwork)
                            Next
                        End If

                        If OrphanedNetworksExistInHS.Count > 0 Then
                            Dim oNetwork As String = ""
                            For idxStored As Integer = 0 To OrphanedNetworksExistInHS.Count - 1
                                oNetwork = OrphanedNetworksExistInHS.GetByIndex(idxStored).ToString
                                LogDebug("Orphan Network=" & oNetwork & " (Devices exist in HomeSeer)")
                            Next
                        End If
                    End If
                End If


                If OrphanedDevices.Count + OrphanedDevicesExistInHS.Count > 0 Then
                    If gDebugLog Then
                        LogDebug("Found " & (OrphanedDevices.Count + OrphanedDevicesExistInHS.Count).ToString & " orphaned devices.")
                        ZWD = Nothing
                        If OrphanedDevices.Count > 0 Then
                            For idxStored As Integer = 0 To OrphanedDevices.Count - 1
                                ' GetByIndex returns Object, and this assignment to a
                                ' clsZWaveDevice relies on implicit conversion under Option
                                ' Strict Off.
                                ZWD = OrphanedDevices.GetByIndex(idxStored)
                                If ZWD Is Nothing Then
                                    Continue For
                                End If
                                LogDebug("Orphan: HID=" & ZWD.HomeID & ", NID=" & ZWD.Node_ID.ToString & ", Ref=" & ZWD.dvRef.ToString)
                            Next
                        End If

                        If OrphanedDevicesExistInHS.Count > 0 Then
                            For idxStored As Integer = 0 To OrphanedDevicesExistInHS.Count - 1
                                ZWD = OrphanedDevicesExistInHS.GetByIndex(idxStored)
                                If ZWD Is Nothing Then
                                    Continue For
                                End If
                                LogDebug("Orphan (Exists in HomeSeer): " & DeviceName(ZWD) & ", HID=" & ZWD.HomeID & ", NID=" & ZWD.Node_ID.ToString & ", Ref=" & ZWD.dvRef.ToString)
                            Next
                        End If
                    End If
                End If

                ' The notice row spans all ten header columns.
                If DM.Network_Count < 1 Then
                    sbDev.Append(HTML_StartRow("", "", Web_UI_Util.HTML_Align.NotSet, "", Web_UI_Util.HTML_VertAlign.NotSet) & vbCrLf)
                    sbDev.Append(HTML_StartCell("", 10, Web_UI_Util.HTML_Align.LEFT, False, 0, "", Web_UI_Util.HTML_VertAlign.NotSet, 0) & vbCrLf)
                    sbDev.Append("There are no networks operational at this time.")
                    sbDev.Append("</td>" & vbCrLf)
                    sbDev.Append("</tr>" & vbCrLf & vbCrLf)
                Else
                    ' The network list is read again here rather than reusing the earlier
                    ' array. Unlike the first read, this one is not inside a Try, so an
                    ' exception here leaves the method.
                    ZWNets = DM.Network_Get_All
                    If ZWNets IsNot Nothing AndAlso ZWNets.Count > 0 Then
                        For Each ZWN In ZWNets
                            If ZWN Is Nothing Then
                                Continue For
                            End If

                            ' Reset for each network, so the HomeID is printed only on that
                            ' network's first interface row and left blank on the rest.
                            HomeIDShown = False

                            ZWS = ZWN.GetStuff

                            ' Interface rows need a started control class and at least one
                            ' interface. A network with gZWave set but no interfaces falls
                            ' through both this block and the one below, so it gets no row at
                            ' all.
                            If ZWN.gZWave IsNot Nothing AndAlso ZWS IsNot Nothing AndAlso ZWS.IFace_Count > 0 Then

                                For ifNum As Integer = 0 To ZWS.IFace_Count_MinusOne

                                    Control = ZWS.IFace_Get_ByIndex(ifNum)

                                    sbDev.Append(HTML_StartRow("", "", Web_UI_Util.HTML_Align.NotSet, "", Web_UI_Util.HTML_VertAlign.NotSet) & vbCrLf)

                                    'Interface friendly name
                                    sbDev.Append(HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT, False, 0, "", Web_UI_Util.HTML_VertAlign.NotSet, 0) & vbCrLf)
                                    If Control Is Nothing Then
                                        sbDev.Append(Web_UI_Util.AddNBSP(1))
                                    Else
                                        ' Only the first interface row of a network gets the
                                        ' editable friendly name. Its id, "Friendly_" plus the
                                        ' controller HomeID, ties the posted value to the
                                        ' network rather than to the interface.
                                        If ifNum = 0 Or ZWS.IFace_Count = 1 Then
                                            Dim jqTxtFriendlyName As New clsJQuery.jqTextBox("Friendly_" & Control.CTRL_HomeID, "text", DM.GetFriendly(Control.CTRL_HomeID), Me.PageName, 20, True)
                                            sbDev.Append(jqTxtFriendlyName.Build)
                                        End If
                                    End If
                                    sbDev.Append("</td>" & vbCrLf)

                                    'HomeID value
                                    'Note: This displays the value derived from HS both as an analysis
                                    ' and debugging tool for the user.
                                    sbDev.Append(HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT, False, 0, "", Web_UI_Util.HTML_VertAlign.NotSet, 0) & vbCrLf)
                                    If Not HomeIDShown Then
                                        sbDev.Append(ZWN.HomeID)
                                    Else
                                        sbDev.Append(Web_UI_Util.AddNBSP(1))
                                    End If
                                    If Not HomeIDShown Then HomeIDShown = True
                                    sbDev.Append("</td>" & vbCrLf)

                                    'number of nodes
                                    sbDev.Append(HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT, False, 0, "", Web_UI_Util.HTML_VertAlign.NotSet, 0) & vbCrLf)
                                    'Note: This displays the value derived from HS both as an analysis
                                    ' and debugging tool for the user.
                                    If Control Is Nothing Then
                                        sbDev.Append(Web_UI_Util.AddNBSP(1))
                                    Else
                                        sbDev.Append(Control.CTRL_NodeCountLocal.ToString)
                                    End If
                                    sbDev.Append("</td>" & vbCrLf)

                                    'interface name value
                                    sbDev.Append(HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT, False, 0, "", Web_UI_Util.HTML_VertAlign.NotSet, 0) & vbCrLf)
                                    If Control Is Nothing Then
                                        sbDev.Append("(Interface is not initialized)")
                                    Else
                                        sbDev.Append(Control.gFriendlyName)
                                    End If
                                    sbDev.Append("</td>" & vbCrLf)

                                    'interface model value
                                    sbDev.Append(HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT, False, 0, "", Web_UI_Util.HTML_VertAlign.NotSet, 0) & vbCrLf)
                                    If Control Is Nothing Then
                                        sbDev.Append(Web_UI_Util.AddNBSP(1))
                                    Else
                                        sbDev.Append(Control.gInterface.ZModelName)
                                    End If
                                    sbDev.Append("</td>" & vbCrLf)

                                    sbDev.Append(HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT, False, 0, "", Web_UI_Util.HTML_VertAlign.NotSet, 0) & vbCrLf)
                                    'now let's get the controller Node
                                    If Control Is Nothing Then
                                        ' With no control object, the node ID cell shows 0
                                        ' rather than staying blank.
                                        sbDev.Append("0")
                                    Else
                                        sbDev.Append(Control.CTRL_Node.ToString)
                                    End If
                                    sbDev.Append("</td>" & vbCrLf)

                                    If ZWN IsNot Nothing Then
                                        sbDev.Append(HTML_StartCell("tablecell", 4, Web_UI_Util.HTML_Align.LEFT, False, 0, "", Web_UI_Util.HTML_VertAlign.NotSet, 0) & vbCrLf)
                                        'emit options as "tools" for the given network ID and controller
                                        If ifNum = 0 Or ZWS.IFace_Count = 1 Then
                                            ' Like the friendly-name box, the options block is
                                            ' emitted only on a network's first interface row.
                                            ' Later rows still get an empty four-column cell, so
                                            ' every row spans the ten header columns (six single
                                            ' cells plus this one of four).
                                            sbDev.Append(clsPageBuilder.DivStart("NetOptions_" & ZWN.HomeID, ""))
                                            sbDev.Append(GetOptionsDiv(ZWN))
                                            sbDev.Append(clsPageBuilder.DivEnd)
                                        End If
                                        sbDev.Append("</td>" & vbCrLf)
                                    End If
                                    sbDev.Append("</tr>" & vbCrLf & vbCrLf)
                                Next

                            End If

                            If ZWN.gZWave Is Nothing Then
                                'we are going to emit a message indicating that the network
                                ' is configured but that the interface is not enabled
                                sbDev.Append(HTML_StartRow("", "", Web_UI_Util.HTML_Align.NotSet, "", Web_UI_Util.HTML_VertAlign.NotSet) & vbCrLf)
                                sbDev.Append(HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.CENTER, False, 0, "", Web_UI_Util.HTML_VertAlign.NotSet, 0) & vbCrLf)
                                sbDev.Append(ZWN.HomeID)
                                sbDev.Append("</td>" & vbCrLf)

                                'number of nodes
                                sbDev.Append(HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.CENTER, False, 0, "", Web_UI_Util.HTML_VertAlign.NotSet, 0) & vbCrLf)
                                sbDev.Append(ZWN.NodeCount.ToString)
                                sbDev.Append("</td>" & vbCrLf)

                                ' The HomeID cell, the node-count cell and this eight-column
                                ' cell add up to the ten header columns. This row does not
                                ' depend on the interface block above, which only emits rows
                                ' when gZWave is set.
                                sbDev.Append(HTML_StartCell("tablecell", 8, Web_UI_Util.HTML_Align.LEFT, False, 0, "", Web_UI_Util.HTML_VertAlign.NotSet, 0) & vbCrLf)
                                sbDev.Append("The Z-Wave Control Class has not been started for this network.")
                                sbDev.Append("</td>" & vbCrLf)

                                sbDev.Append("</tr>" & vbCrLf & vbCrLf)

                            End If
                        Next
                    End If


                End If

                'now, if there are orphaned networks OR devices, 
                ' let's populate all of that into a section that can only
                ' be displayed when an orphan exists.
                If (OrphanedNetworks.Count > 0 Or OrphanedDevices.Count > 0) Then
                    Dim ZD As clsZWaveDevice = Nothing

                    'so, sort through the orphaned networks and find how many orphaned devices for that homeid we have orphaned networks.

                    If OrphanedNetworks.Count > 0 Then
                        ' An exception anywhere in this loop stops the remaining orphan rows.
                        ' Rows already appended stay in the table.
                        Try
                            Dim isNetworkOrphan As Boolean = False
                            Dim OrphanDeviceCount As Integer

                            Dim HomeID As String = ""
                            For idxNetworks As Integer = 0 To OrphanedNetworks.Count - 1
                                HomeID = OrphanedNetworks.GetByIndex(idxNetworks).ToString

                                If String.IsNullOrEmpty(HomeID.Trim) Then Continue For

                                isNetworkOrphan = False
                                OrphanDeviceCount = 0

                                ' For example, three entries in OrphanedDevices with this
                                ' HomeID give a count of 3 and the orphaned-devices row. No
                                ' match gives the truly-orphaned row.
                                For IDX_ZD As Integer = 0 To OrphanedDevices.Count - 1
                                    ZD = OrphanedDevices.GetByIndex(IDX_ZD)
                                    If ZD Is Nothing Then Continue For
                                    If ZD.HomeID = HomeID Then
                                        isNetworkOrphan = True
                                        OrphanDeviceCount += 1
                                    End If
                                Next

                                ' A HomeID that entered OrphanedNetworks because its network
                                ' had NodeCount 0 never matches anything in OrphanedDevices.
                                ' That list only holds devices whose HomeID is missing from
                                ' NetworksWithNoStoredDevices, so such networks always take
                                ' this first branch.
                                If Not isNetworkOrphan Then 'one of the orphans where only a network object remains and no devices.

                                    sbDev.Append(GetConfiguredNetworks_TrulyOrphanedNetwork(HomeID))

                                Else
                                    sbDev.Append(GetConfiguredNetworks_OrphanedNetworkDevices(HomeID, OrphanDeviceCount))
                                End If

                            Next
                        Catch exOrphans As Exception

                        End Try
                    End If
                End If

                sbDev.Append("</table>" & vbCrLf & vbCrLf)

                sbDev.Append(clsPageBuilder.DivEnd & vbCrLf)
                sbDev.Append("<br>")
                .tabContent = sbDev.ToString & vbCrLf
                sbDiv.Append(VPDDiv.Build & vbCrLf)
            End With
        End With
        Return sbDiv.ToString
    End Function

    ''' <summary>
    ''' Builds the row for a configured network with no active interface: friendly name, HomeID,
    ''' node count, a three-column notice, and a cell with the remove button. The cells total
    ''' seven columns. Returns an empty string for a null network.
    ''' </summary>
    Private Function GetConfiguredNetworks_MissingInterface(ByRef Net As clsZWNetwork_V3dot0) As String
        If Net Is Nothing Then Return ""
        Dim sbDev As New StringBuilder

        Try
            sbDev.Append(HTML_StartRow("", "", Web_UI_Util.HTML_Align.NotSet, "", Web_UI_Util.HTML_VertAlign.NotSet) & vbCrLf)
            sbDev.Append(HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.CENTER, False, 0, "", Web_UI_Util.HTML_VertAlign.NotSet, 0) & vbCrLf)
            sbDev.Append(DM.GetFriendly(Net.HomeID))
            sbDev.Append("</td>" & vbCrLf)

            'network homeID
            sbDev.Append(HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.CENTER, False, 0, "", Web_UI_Util.HTML_VertAlign.NotSet, 0) & vbCrLf)
            sbDev.Append(Net.HomeID)
            sbDev.Append("</td>" & vbCrLf)

            'the number of nodes in the network
            sbDev.Append(HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.CENTER, False, 0, "", Web_UI_Util.HTML_VertAlign.NotSet, 0) & vbCrLf)
            sbDev.Append(Net.NodeCount.ToString)
            sbDev.Append("</td>" & vbCrLf)

            'this is unique because a network that exists and is configured in HomeSeer does have one or MORE
            ' interfaces but does not have an interface activated to listen and/or route for it.

            'interface name value
            sbDev.Append(HTML_StartCell("tablecell", 3, Web_UI_Util.HTML_Align.LEFT, False, 0, "", Web_UI_Util.HTML_VertAlign.NotSet, 0) & vbCrLf)
            sbDev.Append(HTML_StartFont("#FF0000"))

            sbDev.Append("This network has no active interfaces enabled for it.<br>" & vbCrLf)
            sbDev.Append(" If this network will not be used again, please use<br>" & vbCrLf)
            sbDev.Append(" the functions at the end to remove this network and<br>" & vbCrLf)
            sbDev.Append(" all associated Z-Wave node and object data.")
            sbDev.Append("</td>" & vbCrLf)

            'option field
            sbDev.Append(HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.CENTER, False, 0, "", Web_UI_Util.HTML_VertAlign.NotSet, 0) & vbCrLf)

            Dim btnDeleteNetwork As New clsJQuery.jqButton("DeleteNet_" & Net.HomeID, "Remove Network", Me.PageName, True)
            ' The confirmation prompt and the Cancel button appear only once
            ' NetRemoveConfirmed contains this network's HomeID; until then only the remove
            ' button is shown. Contains is a substring test on the whole string.
            If Not NetRemoveConfirmed Is Nothing AndAlso
                NetRemoveConfirmed.Contains(Net.HomeID) Then
                'notice that there is some code in the buttonpress test that looks to strip out everything
                ' beyond the homeid from the button key value.
                sbDev.Append(HTML_StartFont("#FF0000") & "<b>" & vbCrLf)
                sbDev.Append("Click Again to Confirm<br>" & vbCrLf & vbCrLf)
                sbDev.Append("</b></font>" & vbCrLf)
            End If

            sbDev.Append(btnDeleteNetwork.Build)
            sbDev.Append(" ")
            If Not NetRemoveConfirmed Is Nothing AndAlso
                NetRemoveConfirmed.Contains(Net.HomeID) Then
                ' The HomeID follows the "CancelNet_" and "DeleteNet_" prefixes in the button
                ' ids, so each network's buttons carry distinct keys.
                Dim btnCancelRemove As New clsJQuery.jqButton("CancelNet_" & Net.HomeID, "Cancel Remove", Me.PageName, True)
                sbDev.Append(btnCancelRemove.Build)
            End If

            sbDev.Append("</td>" & vbCrLf)

            sbDev.Append("</tr>" & vbCrLf & vbCrLf)

            Return sbDev.ToString

        Catch ex As Exception
            LogError("Exception rendering information on a Z-Wave network that has no active interfaces: " & ex.Message)
            ' The partly built row is discarded and replaced by a single error row spanning
            ' the same seven columns, so no half-open row or font tag reaches the page.
            sbDev = New StringBuilder

            sbDev.Append(HTML_StartRow("", "", Web_UI_Util.HTML_Align.NotSet, "", Web_UI_Util.HTML_VertAlign.NotSet) & vbCrLf)
            sbDev.Append(HTML_StartCell("tablecell", 7, Web_UI_Util.HTML_Align.CENTER, False, 0, "", Web_UI_Util.HTML_VertAlign.NotSet, 0) & vbCrLf)
            sbDev.Append(HTML_StartFont("#FF0000") & vbCrLf)
            sbDev.Append("Exception rendering information on a Z-Wave network that has no active interfaces: " & ex.Message)
            sbDev.Append("</font>" & vbCrLf)
            sbDev.Append("</td>" & vbCrLf)
            sbDev.Append("</tr>" & vbCrLf & vbCrLf)

            Return sbDev.ToString
        End Try


    End Function


#End Region


End Class

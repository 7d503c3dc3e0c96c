' Builds the HTML options table for one Z-Wave root device on the device configuration page and
' returns it as a string. The path depends on the device and its network. A missing device returns
' an error fragment. A device with no data object gets an error row. If the network cannot be
' resolved, a parent device gets a network drop-list. Once the network is known, a device that is
' not the controller gets node-number and remote-interface choices (parent devices only) followed
' by the polling-interval editor. Control names end in the device's dvRef so each posted value can
' be matched to its device. The code reads the shared OptionsSpinnerSpinning and
' ShowAddNewPollRate fields, resets ShowAddNewPollRate after use, and may create
' zd.ZWData.PollChanges.
Imports Scheduler
Imports HomeSeerAPI
Imports HSZWLib

Partial Public Class HSPI
    Implements IPlugInAPI


#Region "Z-Wave Device Options Pages"


#Region "Z-Wave Options Web Page"


#Region "Z-Wave Device Config Page and Update Workers"


#End Region


#Region "Root Device Config Page and Updater"

    ''' <summary>
    ''' Generates the config page for the given Z-Wave Root Device
    ''' </summary>
    Private Function ConfigDevice_GenOptions(ByRef zd As clsZWaveDevice, ByRef NetID As String) As String
        'The GenOptions function updates the page with the appropriate configuration options for the device.
        'This is used for adding/displaying options for things like supported scale types. Or anything else
        'that you want the user to be able to easily configure for the device.


        Dim thePage As New System.Text.StringBuilder()
        ' Stays Nothing when NetID is blank or the lookup finds nothing, and that Nothing is what
        ' sends control to the network-choice branch.
        Dim zNetwork As clsZWNetwork_V3dot0 = Nothing
        Dim zr As clsZWaveRoot_3dot0 = Nothing

        ' Returns early with only a red font fragment and no table, unlike every other path, which
        ' returns a complete table.
        If zd Is Nothing Then Return Web_UI_Util.HTML_StartFont("#FF0000") & "ERROR - device passed to GenOptions is NOTHING</font>"

        ' NetID is ByRef, so replacing Nothing with "" also changes the caller's variable. This
        ' lets the later Trim calls run without a null check.
        If NetID Is Nothing Then NetID = ""
        ' The lookup key is trimmed and upper-cased, so " ab12 " and "AB12" find the same network.
        If Not String.IsNullOrEmpty(NetID.Trim) Then zNetwork = DM.Network_Get_30(NetID.ToUpper.Trim)


        ' Flipped with Xor 1 after each option row is added, so it alternates 0, 1, 0, 1 as rows
        ' go on.
        Dim RowNum As Byte = 0


        ' Opened here and closed at the end of the function on every path except the early return
        ' above.
        thePage.Append(Web_UI_Util.HTML_StartTable(0))


#Region "Print Table Header"

        thePage.Append(Web_UI_Util.HTML_StartRow() & vbCrLf)
        ' The header spans 8 columns. The option rows split their cells across these columns, for
        ' example a 1-column label beside a 7-column control.
        thePage.Append(Web_UI_Util.HTML_StartCell("tableheader", 8))
        thePage.Append("Options")
        thePage.Append("</td></tr>" & vbCrLf & vbCrLf)

#End Region


        ' Checked before anything else because all later branches dereference zd.ZWData, including
        ' the poll-rate section.
        If zd.ZWData Is Nothing Then

            'Something is wrong with the zData object.
            thePage.Append(Web_UI_Util.HTML_StartRow() & vbCrLf)
            thePage.Append(Web_UI_Util.HTML_StartCell("tablecell", 8, Web_UI_Util.HTML_Align.LEFT))

            thePage.Append(Web_UI_Util.HTML_StartFont("#FF0000") & vbCrLf)
            thePage.Append("Error: The device " & DeviceName(zd) & " has a data object which is NOTHING.  Options cannot be displayed.")
            thePage.Append("</font>" & vbCrLf)

            thePage.Append("</td>" & vbCrLf)

            thePage.Append("</tr>" & vbCrLf & vbCrLf)

            RowNum = RowNum Xor 1

        ElseIf zNetwork Is Nothing Then
            'Because the network is nothing, show the network select drop-list.

            If zd.PARENT = True Then

                'Add the network choice drop-list
                Dim jsNetworkChoice As New Scheduler.clsJQuery.jqDropList("Opt_Network_" & zd.dvRef.ToString, "deviceutility", True)
                Dim zNet As clsZWNetwork_V3dot0 = Nothing
                ' A blank first entry with value "00000000" is preselected so no network is picked
                ' until the user chooses one.
                jsNetworkChoice.AddItem(" ", "00000000", True)

                'Add the networks
                Dim zFound As Boolean = False
                ' Network_Count is checked before Network_Get_All, and the returned array is
                ' checked again for Nothing or empty before the loop.
                If DM.Network_Count > 0 Then
                    Dim zAvailableNetworks() As clsZWNetwork_V3dot0 = Nothing
                    zAvailableNetworks = DM.Network_Get_All

                    If zAvailableNetworks IsNot Nothing AndAlso zAvailableNetworks.Count > 0 Then
                        For Each zNet In zAvailableNetworks
                            If zNet Is Nothing Then Continue For

                            ' Records whether the requested id is among the loaded networks. The
                            ' comparison uses NetID trimmed and upper-cased against HomeID as
                            ' stored.
                            If Not String.IsNullOrEmpty(NetID.Trim) AndAlso NetID.Trim.ToUpper = zNet.HomeID Then zFound = True

                            ' Each network uses its HomeID as both the displayed text and the
                            ' posted value.
                            jsNetworkChoice.AddItem(zNet.HomeID, zNet.HomeID, False)
                        Next
                    End If
                End If

                'Add the network for the source device if it does not already exist.
                If zFound = False Then
                    ' Keeps a requested network id that is not loaded visible and selected. For
                    ' example, NetID " xyz " with no matching network adds the item "XYZ". A blank
                    ' NetID adds nothing, and the blank entry stays the choice.
                    If Not String.IsNullOrEmpty(NetID.Trim) Then jsNetworkChoice.AddItem(NetID.Trim.ToUpper, NetID.Trim.ToUpper, True)
                End If


                'Add to page
                thePage.Append(Web_UI_Util.HTML_StartRow() & vbCrLf)
                ' A label cell of 1 column plus a control cell of 7 fills the 8-column header
                ' width. Non-parent devices in this branch get no rows beyond the header.
                thePage.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT))
                thePage.Append("Choose a Network:")
                thePage.Append("</td>" & vbCrLf)

                thePage.Append(Web_UI_Util.HTML_StartCell("tablecell", 7, Web_UI_Util.HTML_Align.LEFT))
                thePage.Append(jsNetworkChoice.Build)
                thePage.Append("</td>" & vbCrLf)

                thePage.Append("</tr>" & vbCrLf & vbCrLf)
                RowNum = RowNum Xor 1

            End If 'List the available networks that have been loaded.



        Else
            'At this point, the network is known.

            'Because we need interaction with the Z-Wave stick, verify that the Z-Wave reference is correct
            zNetwork.UpdateNodeList()
            ' Captured here but not read later in this function.
            Dim NC As Integer = zNetwork.NodeCount
            ' UpdateNodeList runs first so this list reflects the network's current state.
            Dim zDevices() As clsZWaveRoot_3dot0 = zNetwork.GetNodeList


            ' With no nodes, only this error row is shown. Node-number, remote-interface and
            ' polling options are all skipped.
            If (zDevices Is Nothing OrElse zDevices.Length = 0) Then

                thePage.Append(Web_UI_Util.HTML_StartRow() & vbCrLf)
                thePage.Append(Web_UI_Util.HTML_StartCell("tablecell", 8, Web_UI_Util.HTML_Align.LEFT))

                thePage.Append(Web_UI_Util.HTML_StartFont("#FF0000") & vbCrLf)

                If zNetwork Is Nothing Then
                    thePage.Append("Error: Failed to get the node list for network " & NetID & ". Node Number options cannot be displayed.")
                Else
                    thePage.Append("Error: Failed to get the node list for network " & zNetwork.HomeID & ". Node Number options cannot be displayed.")
                End If

                thePage.Append("</font>" & vbCrLf)

                thePage.Append("</td>" & vbCrLf)

                thePage.Append("</tr>" & vbCrLf & vbCrLf)

                RowNum = RowNum Xor 1

            Else
                'Root device is known.

                'Do not allow the user to try to change the node ID of the controller.
                Dim IsController As Boolean = False
                ' A device whose node is the controller interface gets no options at all. The
                ' poll-rate section below is also inside this check.
                If zNetwork IsNot Nothing Then IsController = zNetwork.gZWave.IsControllerInterface(zd.Node_ID)


                If IsController = False Then

                    If zd.PARENT = True Then


                        'List available Node Numbers on the current network
                        Dim Ispresent(232) As Boolean
                        ' The array holds indices 0 to 232, enough for any node number up to 232.
                        ' This loop clears every slot before the present nodes are marked.
                        For n As Integer = 0 To 232
                            Ispresent(n) = False
                        Next
                        For Each zr In zDevices
                            If zr Is Nothing Then Continue For
                            ' Nodes that InvalidNode rejects are skipped before their NodeID is
                            ' used as an array index.
                            If InvalidNode(zr.NodeID) Then Continue For

                            ' Only nodes reported as existing are offered as choices.
                            If zr.Exists = False Then Continue For
                            Ispresent(zr.NodeID) = True
                        Next


                        Dim jsNodeNumber As New Scheduler.clsJQuery.jqDropList("Opt_NodeID_" & zd.dvRef.ToString, "deviceutility", True)
                        ' The value "0" stands for no node. It starts selected, but the loop below
                        ' also marks the device's current node as selected if it is present.
                        jsNodeNumber.AddItem("No Node ID", "0", True)

                        For n As Integer = 1 To 232
                            ' Node numbers are listed in ascending order. For example, if nodes 1,
                            ' 5 and 9 exist and zd.Node_ID is 5, the list shows "No Node ID", 1, 5
                            ' (selected), 9.
                            If Ispresent(n) = True Then jsNodeNumber.AddItem(n.ToString, n.ToString, (zd.Node_ID = n))
                        Next

                        'Add to page
                        thePage.Append(Web_UI_Util.HTML_StartRow() & vbCrLf)
                        thePage.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT))
                        thePage.Append("Node Number:")
                        thePage.Append("</td>" & vbCrLf)

                        thePage.Append(Web_UI_Util.HTML_StartCell("tablecell", 7, Web_UI_Util.HTML_Align.LEFT))
                        thePage.Append(jsNodeNumber.Build)
                        thePage.Append("</td>" & vbCrLf)

                        thePage.Append("</tr>" & vbCrLf & vbCrLf)

                        RowNum = RowNum Xor 1


                        ' The whole remote-interface section is wrapped so that any exception
                        ' becomes an error row with its message, and the rest of the page still
                        ' renders.
                        Try
                            If zNetwork IsNot Nothing AndAlso zd IsNot Nothing AndAlso zNetwork.gZWave IsNot Nothing Then
                                Dim zIFStuff As clsZWDataManager.clsZWStuff = Nothing
                                Try
                                    ' Interfaces are looked up by the device's own HomeID rather
                                    ' than NetID. A failed lookup is treated the same as no
                                    ' interfaces.
                                    zIFStuff = DM.IFStuff_Get(zd.HomeID)
                                Catch ex As Exception
                                    zIFStuff = Nothing
                                End Try

                                Dim zNodeNum As Byte = 0
                                Dim Selected As Boolean = False
                                Dim MainInterfaceWord As String = "(Main Interface) "

                                ' A remote-interface choice is offered only when the network has
                                ' more than one interface.
                                If zIFStuff IsNot Nothing AndAlso zIFStuff.IFace_Count > 1 Then

                                    ' zNetwork(zd.Node_ID) is the value the code compares below
                                    ' against controller node numbers, 0 and 254 to decide which
                                    ' entry is selected.
                                    LogDebug("Remote Interface for " & DeviceName(zd) & " is " & zNetwork(zd.Node_ID).ToString)
                                    Dim jsRemoteInterface As New Scheduler.clsJQuery.jqDropList("RemoteInterface_" & zd.dvRef.ToString, "deviceutility", True)
                                    ' The blank entry posts -1, the same value as the "(Auto Set
                                    ' with Optimize)" entry added later.
                                    jsRemoteInterface.AddItem(" ", "-1", True)

                                    Try
                                        ' If the main interface's controller node cannot be read,
                                        ' it is treated as 0, which is the uninitialised case
                                        ' below.
                                        zNodeNum = zNetwork.gZWave.ZWMain.CTRL_Node
                                    Catch ex As Exception
                                        zNodeNum = 0
                                    End Try

                                    Try
                                        ' The label warns the user when the main interface has not
                                        ' finished full initialisation, or when that state cannot
                                        ' be read.
                                        If zNetwork.gZWave.ZWMain.InitFull = False Then
                                            MainInterfaceWord = "(Main Interface - Not Currently Initialized)"
                                        End If
                                    Catch ex As Exception
                                        MainInterfaceWord = "(Main Interface - Not Currently Initialized)"
                                    End Try


                                    ' With the local controller node at 0, the main interface is
                                    ' selected only when the device's indexer value is also 0.
                                    If zNodeNum = 0 Then

                                        'The local interface is not initialized.

                                        Try
                                            If zNetwork(zd.Node_ID) = zNodeNum Then Selected = True

                                            ' The main interface always posts "0". If reading the
                                            ' friendly name throws, the catch lists it by
                                            ' controller node number instead and keeps any
                                            ' Selected value already set.
                                            jsRemoteInterface.AddItem(MainInterfaceWord & " " & zNetwork.gZWave.ZWMain.gFriendlyName, "0", Selected)
                                        Catch ex As Exception
                                            jsRemoteInterface.AddItem(MainInterfaceWord & " Node " & zNetwork.gZWave.ZWMain.CTRL_Node.ToString, "0", Selected)

                                        End Try

                                    Else

                                        'The local interface is initialized.

                                        Try
                                            ' When the main interface is initialised, it is
                                            ' selected if the device's value matches its
                                            ' controller node or is 0.
                                            If zNetwork(zd.Node_ID) = zNetwork.gZWave.ZWMain.CTRL_Node Then Selected = True

                                            If zNetwork(zd.Node_ID) = 0 Then Selected = True

                                            jsRemoteInterface.AddItem(MainInterfaceWord & " " & zNetwork.gZWave.ZWMain.gFriendlyName, "0", Selected)
                                        Catch ex As Exception
                                            jsRemoteInterface.AddItem(MainInterfaceWord & " Node " & zNetwork.gZWave.ZWMain.CTRL_Node.ToString, "0", Selected)

                                        End Try

                                    End If


                                    ' Selected is reset here so a main-interface match does not
                                    ' carry over to the auto entry.
                                    Selected = False
                                    ' The auto entry is selected when the device's value is 254 or
                                    ' when the root is flagged to have its remote interface set
                                    ' automatically.
                                    If zNetwork(zd.Node_ID) = 254 Then Selected = True
                                    If zd.ZWRoot.Set_Remote_Interface = True Then Selected = True
                                    jsRemoteInterface.AddItem("(Auto Set with Optimize)", "-1", Selected)

                                    Dim NotInitialized As String


                                    ' Each interface is visited by index. The main interface is
                                    ' skipped because it was already added as "0". Interfaces that
                                    ' have no existing local root for this node are also skipped.
                                    For I As Integer = 0 To zIFStuff.IFace_Count_MinusOne

                                        Dim zRemInterface = zIFStuff.IFace_Get_ByIndex(I)
                                        If zRemInterface Is Nothing Then Continue For

                                        'Do not show filler entry for main interface here
                                        If zRemInterface.Equals(zNetwork.gZWave.ZWMain) Then Continue For

                                        'Do not show interfaces w/o root device to set
                                        If zRemInterface.LocalRoot(zd.Node_ID) Is Nothing Then Continue For
                                        If zRemInterface.LocalRoot(zd.Node_ID).Exists = False Then Continue For

                                        ' A specific interface is never preselected while
                                        ' auto-setting is on, even if its controller node matches
                                        ' the device's current value.
                                        Selected = False
                                        If zd.ZWRoot.Set_Remote_Interface = False Then
                                            If zNetwork(zd.Node_ID) = zRemInterface.CTRL_Node Then Selected = True
                                        End If

                                        NotInitialized = ""
                                        If zRemInterface.InitFull = False Then NotInitialized = ", Not Currently Initialized"
                                        ' The entry posts the interface's controller node number.
                                        ' For example, an interface named "Upstairs" on node 2
                                        ' that is not fully initialised shows "Upstairs (Node 2,
                                        ' Not Currently Initialized)" and posts "2".
                                        jsRemoteInterface.AddItem(zRemInterface.gFriendlyName & " (Node " & zRemInterface.CTRL_Node.ToString & NotInitialized & ")", zRemInterface.CTRL_Node.ToString, Selected)

                                    Next 'I

                                    'Add to page
                                    thePage.Append(Web_UI_Util.HTML_StartRow() & vbCrLf)
                                    thePage.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT))
                                    thePage.Append("Remote Interface to Use:")
                                    thePage.Append("</td>" & vbCrLf)

                                    ' The columns here split 1 + 4 + 3, so the third cell can hold
                                    ' the per-device spinner.
                                    thePage.Append(Web_UI_Util.HTML_StartCell("tablecell", 4, Web_UI_Util.HTML_Align.LEFT))
                                    thePage.Append(jsRemoteInterface.Build)
                                    thePage.Append("</td>" & vbCrLf)


                                    thePage.Append(Web_UI_Util.HTML_StartCell("tablecell", 3, Web_UI_Util.HTML_Align.LEFT))
                                    ' The div is named per device and always emitted. It holds the
                                    ' "Please wait..." spinner while OptionsSpinnerSpinning is
                                    ' set, and a non-breaking space otherwise.
                                    thePage.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivStart("OptionsSpin_" & zd.dvRef.ToString, "") & vbCrLf)
                                    If OptionsSpinnerSpinning = True Then
                                        Dim jsSpinner As New Scheduler.clsJQuery.jqSpinner("options_spinner", "Please wait...", "")
                                        thePage.Append(jsSpinner.Build)
                                    Else
                                        thePage.Append(Web_UI_Util.AddNBSP(1))
                                    End If
                                    thePage.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivEnd & vbCrLf)
                                    thePage.Append("</td>" & vbCrLf)

                                    thePage.Append("</tr>" & vbCrLf & vbCrLf)

                                    RowNum = RowNum Xor 1


                                End If


                            End If

                        Catch ex As Exception

                            thePage.Append(Web_UI_Util.HTML_StartRow() & vbCrLf)
                            thePage.Append(Web_UI_Util.HTML_StartCell("tablecell", 8, Web_UI_Util.HTML_Align.LEFT))
                            thePage.Append("Exception building the selection/option for multiple Z-Wave interfaces: " & ex.Message)
                            thePage.Append("</td>" & vbCrLf)

                            thePage.Append("</tr>" & vbCrLf & vbCrLf)
                        End Try

                    End If 'PARENT-Type


#Region "Poll Rate"

                'Create the dropdown for the poll rate and options
                If zd.ZWData.PollChanges Is Nothing Then zd.ZWData.PollChanges = New List(Of PollChange)

                ' The single interval picker is shown only while there are no scheduled changes.
                ' Once changes exist, intervals are managed only through the rows below.
                If zd.ZWData.PollChanges.Count < 1 Then

                    'Add the poll rate option
                    thePage.Append(Web_UI_Util.HTML_StartRow() & vbCrLf)
                    thePage.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT))
                    thePage.Append("Polling Interval:")
                    thePage.Append("</td>" & vbCrLf)
                    thePage.Append(Web_UI_Util.HTML_StartCell("tablecell", 7, Web_UI_Util.HTML_Align.LEFT))

                    Dim jsPollRate As New Scheduler.clsJQuery.jqTimeSpanPicker("Opt_PollRate_" & zd.dvRef.ToString, "", "deviceutility", True)
                    jsPollRate.toolTip = "Set to 0 to disable polling."
                    ' PollRate is a number of seconds. For example, 3600 becomes a default of 1
                    ' hour in the picker.
                    jsPollRate.defaultTimeSpan = New TimeSpan(0, 0, zd.ZWData.PollRate)
                    jsPollRate.showDays = False
                    jsPollRate.showSeconds = True

                    thePage.Append(jsPollRate.Build())

                    thePage.Append("</td>" & vbCrLf)
                    thePage.Append("</tr>" & vbCrLf & vbCrLf)

                    RowNum = RowNum Xor 1


                End If

                ' The current-rates section appears when a default rate is set, when changes are
                ' scheduled, or both.
                If zd.ZWData.PollRate > 0 Or zd.ZWData.PollChanges.Count > 0 Then

                    Dim jsRemove As Scheduler.clsJQuery.jqButton = Nothing

                    'CURRENT POLL RATES
                    thePage.Append(Web_UI_Util.HTML_StartRow() & vbCrLf)
                    thePage.Append(Web_UI_Util.HTML_StartCell("tablecolumn", 8, Web_UI_Util.HTML_Align.LEFT))
                    thePage.Append("Current Polling Rates")
                    thePage.Append("</td>" & vbCrLf)
                    thePage.Append("</tr>" & vbCrLf & vbCrLf)


                    Dim ts As TimeSpan

                    'ROW FOR DEFAULT if it is > 0
                    If zd.ZWData.PollRate > 0 Then
                        thePage.Append(Web_UI_Util.HTML_StartRow() & vbCrLf)
                        thePage.Append(Web_UI_Util.HTML_StartCell("tablecell", 3, Web_UI_Util.HTML_Align.LEFT))

                        thePage.Append("Current Interval:")
                        thePage.Append("</td>" & vbCrLf)

                        thePage.Append(Web_UI_Util.HTML_StartCell("tablecell", 3, Web_UI_Util.HTML_Align.LEFT))
                        ' Converts seconds to a TimeSpan for display. For example, 90 is shown as
                        ' 1 minute 30 seconds, according to FormatTimeSpan's options.
                        ts = New TimeSpan(0, 0, zd.ZWData.PollRate)
                        thePage.Append(FormatTimeSpan(ts, True, True, True))
                        thePage.Append("</td>" & vbCrLf)

                        thePage.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT))
                        jsRemove = New Scheduler.clsJQuery.jqButton("PCAddNew", "", "DeviceUtility", True)
                        jsRemove.imagePathNormal = "/images/HomeSeer/ui/Add_Below.png"
                        jsRemove.toolTip = "Add a new polling interval."
                        thePage.Append(jsRemove.Build)
                        thePage.Append("</td>" & vbCrLf)

                        thePage.Append("</tr>" & vbCrLf & vbCrLf)

                        RowNum = RowNum Xor 1

                    End If


                    'ROW FOR EACH CHANGE IF ANY
                    If zd.ZWData.PollChanges.Count > 0 Then

                        thePage.Append(Web_UI_Util.HTML_StartRow() & vbCrLf)
                        thePage.Append(Web_UI_Util.HTML_StartCell("tablecolumn", 3, Web_UI_Util.HTML_Align.CENTER))
                        thePage.Append("Changes At")
                        thePage.Append("</td>" & vbCrLf)

                        thePage.Append(Web_UI_Util.HTML_StartCell("tablecolumn", 3, Web_UI_Util.HTML_Align.CENTER))
                        thePage.Append("Changes To")
                        thePage.Append("</td>" & vbCrLf)

                        thePage.Append(Web_UI_Util.HTML_StartCell("tablecolumn", 2, Web_UI_Util.HTML_Align.CENTER))
                        thePage.Append("Function")
                        thePage.Append("</td>" & vbCrLf)

                        thePage.Append("</tr>" & vbCrLf & vbCrLf)

                        'List the change rates that are changing
                        Dim zList As SortedList = Nothing
                        Dim zKey As String = ""
                        Dim zItem As PollChange

                        ' Rows are produced in the order of the sorted list returned by
                        ' PollChanges_GetListSorted, not the stored order of PollChanges.
                        zList = PollChanges_GetListSorted(zd.ZWData.PollChanges)


                        If zList IsNot Nothing AndAlso zList.Count > 0 Then
                            For I = 0 To zList.Count - 1

                                zItem = zList.GetByIndex(I)

                                'Add the hidden values to keep track of every item in the list
                                thePage.Append(Web_UI_Util.AddHidden("ChangeAt_" & I.ToString, zItem.ChangeAt.ToShortTimeString))
                                ' Hidden fields post each entry's time and interval back, so the
                                ' full list can be rebuilt from the posted values.
                                thePage.Append(Web_UI_Util.AddHidden("ChangeTo_" & I.ToString, zItem.ChangeTo.ToString))

                                thePage.Append(Web_UI_Util.HTML_StartRow() & vbCrLf)
                                thePage.Append(Web_UI_Util.HTML_StartCell("tablecell", 3, Web_UI_Util.HTML_Align.LEFT))
                                thePage.Append(zItem.ChangeAt.ToShortTimeString)
                                thePage.Append("</td>" & vbCrLf)

                                thePage.Append(Web_UI_Util.HTML_StartCell("tablecell", 3, Web_UI_Util.HTML_Align.LEFT))

                                ' ChangeTo is in seconds, just like PollRate.
                                ts = New TimeSpan(0, 0, zItem.ChangeTo)
                                thePage.Append(FormatTimeSpan(ts, True, True, True))
                                thePage.Append("</td>" & vbCrLf)

                                thePage.Append(Web_UI_Util.HTML_StartCell("tablecell", 2, Web_UI_Util.HTML_Align.LEFT))
                                ' Each remove button is named PCRemove_ plus the row's sorted
                                ' index. For example, the earliest change time gets PCRemove_0.
                                jsRemove = New Scheduler.clsJQuery.jqButton("PCRemove_" & I.ToString, "", "DeviceUtility", True)
                                jsRemove.imagePathNormal = "/images/HomeSeer/ui/Delete.png"
                                thePage.Append(jsRemove.Build)
                                thePage.Append("</td>" & vbCrLf)

                                thePage.Append("</tr>" & vbCrLf & vbCrLf)

                                RowNum = RowNum Xor 1

                            Next 'I
                        End If

                    End If

                    'ROW TO ADD A NEW POLL RATE
                    If ShowAddNewPollRate Then
                        ' The flag is consumed here, so the new-entry row renders for one build
                        ' only. It is only reached when a default rate or changes exist.
                        ShowAddNewPollRate = False
                        thePage.Append(Web_UI_Util.HTML_StartRow() & vbCrLf)
                        thePage.Append(Web_UI_Util.HTML_StartCell("tablecell", 3, Web_UI_Util.HTML_Align.LEFT))

                        ' The time picker uses AM/PM, is editable, and hides seconds, so change
                        ' times are chosen to the minute.
                        Dim jsWhen As New Scheduler.clsJQuery.jqTimePicker("New_ChangeAt", "Choose Time", "DeviceUtility", False)
                        jsWhen.ampm = True
                        jsWhen.editable = True
                        jsWhen.showSeconds = False
                        thePage.Append(jsWhen.Build)

                        thePage.Append("</td>" & vbCrLf)

                        thePage.Append(Web_UI_Util.HTML_StartCell("tablecell", 3, Web_UI_Util.HTML_Align.LEFT))
                        ' The new interval starts at 600 seconds, which is 10 minutes.
                        ts = New TimeSpan(0, 0, 600)
                        Dim jsInterval As New Scheduler.clsJQuery.jqTimeSpanPicker("New_ChangeTo", "Choose Interval", "DeviceUtility", False)
                        jsInterval.defaultTimeSpan = ts
                        jsInterval.showDays = False
                        jsInterval.showSeconds = True
                        thePage.Append(jsInterval.Build)
                        thePage.Append("</td>" & vbCrLf)

                        thePage.Append(Web_UI_Util.HTML_StartCell("tablecell", 2, Web_UI_Util.HTML_Align.LEFT))
                        ' The PCAdd button sits beside the New_ChangeAt and New_ChangeTo pickers
                        ' whose values it submits.
                        jsRemove = New Scheduler.clsJQuery.jqButton("PCAdd", "", "DeviceUtility", True)
                        jsRemove.imagePathNormal = "/images/HomeSeer/ui/Expand.png"
                        thePage.Append(jsRemove.Build)
                        thePage.Append("</td>" & vbCrLf)

                        thePage.Append("</tr>" & vbCrLf & vbCrLf)

                    End If

                End If

#End Region

                End If 'IsController

            End If


        End If 'zd.ZWData Is Nothing

        ' Closes the table opened before the header. Every path that reaches this point produces a
        ' complete table.
        thePage.Append("</table>" & vbCrLf & vbCrLf)


        Return thePage.ToString

    End Function

#End Region


#End Region


#End Region


End Class

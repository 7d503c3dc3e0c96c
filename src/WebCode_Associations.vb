' Renders the associations section of one Z-Wave device's page and carries out the retrieve, add
' and delete actions posted back from it. Manage_ZWave_Assoc works on the device's root. It reads
' or refreshes each association group and emits HTML with a group list, a destination list, an
' optional endpoint list, and the current members of every group with delete buttons.
' Manage_ZWave_Ass_Post decodes the posted form, which uses the same field names and button ids
' the page emits, sends the association commands through the root device's API and returns a text
' result. The destRef field links the two: a post stores the chosen destination so the next page
' build can preselect it and list its endpoints.
Option Explicit On
Imports System.Collections.Specialized
Imports Scheduler
Imports Scheduler.PageBuilderAndMenu
Imports HomeSeerAPI
''' <summary>
''' State is held per instance, so destRef only carries from a post to the following page build when
''' both run on the same object.
''' </summary>
Public Class WebCode_Associations
    Inherits clsPageBuilder

    Dim dvPre As Integer
    Dim HIDPre As String = ""
    Dim HomeFromPost As String = ""

    ''' <summary>
    ''' Ref of the destination picked in the latest post: a device ref, -1 for HomeSeer, or 0 for
    ''' none. Each post resets it to 0 and sets it again only when source and destination both pass
    ''' validation. A retrieve, or a delete that is carried out, returns before that point and
    ''' leaves it at 0.
    ''' </summary>
    Friend destRef As Integer = 0
    Public Sub New(ByVal pagename As String)
        MyBase.New(pagename)
    End Sub
    ''' <summary>
    ''' Build web-page for a Z-Wave network.
    ''' </summary>
    Friend Function Manage_ZWave_Assoc(ByRef zd As clsZWaveDevice) As String
        ' LastGroup starts at 0, so when existing associations are listed, the first entry from
        ' any nonzero group opens a new group block.
        Dim LastGroup As Byte
        Dim sb As New System.Text.StringBuilder
        Dim i, k As Integer
        Dim MesgBody As String = ""

        Dim SourceDrop As clsJQuery.jqDropList = Nothing
        Dim zw As ZWaveAPI = Nothing
        Dim zWaveNet As clsZWNetwork_V3dot0 = Nothing

        ' The control name zwave_destination is the key the post handler reads into ThisDestStr,
        ' so both sides must use the same name for the add action to work.
        Dim DestDrop As clsJQuery.jqDropList = New clsJQuery.jqDropList("zwave_destination", "deviceutility", False)
        DestDrop.style = "width: 300px"

        ' Posted as zwave_group and parsed into a byte by the post handler; a missing or
        ' unparsable group stays 0 there and the add is refused.
        Dim GroupDrop As clsJQuery.jqDropList = New clsJQuery.jqDropList("zwave_group", "deviceutility", False)
        ' Its id add_association is the value the post handler matches to treat a post as an add.
        Dim AddAss As clsJQuery.jqButton = New clsJQuery.jqButton("add_association", "Add Association", "deviceutility", True)

        Dim DelAss As clsJQuery.jqButton = Nothing
        Dim AssInfoButton As clsJQuery.jqButton = Nothing

        Dim EpDrop As clsJQuery.jqDropList = Nothing  'used to choose a destination endpoint
        Dim ass As New ZW_ConstantsEnums.strAssInfo
        Dim slAll As SortedList
        Dim slConfigured As SortedList
        Dim assName As String = ""
        Dim hsName As String = ""

        Dim assDevice As clsZWaveDevice = Nothing

        Dim SelectItem As Boolean = False
        Dim success As Boolean = False
        Dim asr As ZW_ConstantsEnums.Get_Associations_Return = Nothing
        ' -3 means the group count is unknown. It is raised only to a reported count above 0. A
        ' value below 1 after the query sends the page to Finish_Page with a no-response message.
        ' If an exception skipped the query, the value stays -3 and the group drop-down is left
        ' out.
        Dim AssGroup As Integer = -3
        Dim CurrentGroup As Byte
        Dim FoundDev As Boolean = False
        ' Groups that end up in the Association Group drop-down: each processed group whose
        ' MaxThisGroup is above 0, whether or not the node answered.
        Dim MyGroupQueue As New Queue
        Dim ane As Class_NoObfuscation.AssNodeEnd = Nothing
        ' Groups still to be checked against the node in the per-group loop; it is filled only
        ' when every group is already known from stored data.
        Dim AGQueue As New Queue

        Dim sd As clsZWaveDevice = Nothing
        i = 0
        Dim OneDevice As clsZWaveDevice

        Try

            ' Each of the three early exits returns only a red message, without the outer table,
            ' so the caller gets a short fragment rather than a partial table.
            If zd Is Nothing Then
                sb.Append("<br>" & vbCrLf & "<br>" & vbCrLf)
                sb.Append(HTML_StartFont("#FF0000") & "<b>")
                sb.Append("The Z-Wave device passed to the associations page is INVALID (Nothing). ")
                sb.Append("</b></font>")
                sb.Append("<br>" & vbCrLf)
                Return sb.ToString
            End If

            Try
                ' The network is found by the device's home ID; a lookup that throws is treated
                ' the same as a missing network.
                zWaveNet = DM.Network_Get_30(zd.HomeID)
            Catch ex As Exception
                zWaveNet = Nothing
            End Try

            If zWaveNet Is Nothing Then
                sb.Append("<br>" & vbCrLf & "<br>" & vbCrLf)
                sb.Append(HTML_StartFont("#FF0000") & "<b>")
                sb.Append("The Z-Wave device passed to the associations page (" & DeviceName(zd) & ") has no Z-Wave network association!")
                sb.Append("</b></font>")
                sb.Append("<br>" & vbCrLf)
                Return sb.ToString
            End If

            OneDevice = Nothing

            ' Associations are kept on the root device, so a child device is replaced by its
            ' parent; every later lookup and command uses OneDevice.
            If zd.PARENT = False Then
                OneDevice = zd.GetParent
            Else
                OneDevice = zd
            End If

            If OneDevice Is Nothing Then
                sb.Append("<br>" & vbCrLf & "<br>" & vbCrLf)
                sb.Append(HTML_StartFont("#FF0000") & "<b>")
                sb.Append("The Z-Wave device passed to the associations page is not a parent/root device and a parent/root could not be found! ")
                sb.Append("</b></font>")
                sb.Append("<br>" & vbCrLf)
                Return sb.ToString
            End If


            Dim AllMyDevices As List(Of clsZWaveDevice) = Nothing

            AllMyDevices = zWaveNet.MyDevices

            ' The outer table is closed at Finish_Page, which both the full page and the
            ' no-response jump reach.
            sb.Append(HTML_StartTable(1, -1, 100, "", "", Nothing, -1, -1) & vbCrLf)

            sb.Append(HTML_StartRow("", "", Nothing, "", Nothing) & vbCrLf)
            ' This hidden field carries the root's ref, and the post handler reads it as the
            ' source for retrieve, add and delete. The actions therefore target the root even when
            ' the page was opened from a child device.
            sb.Append(AddHidden("zwave_source", OneDevice.dvRef.ToString))

            ' Scene controllers only get a warning here; the rest of the section is still built.
            ' Scene controllers are also left out of the destination list below.
            If clsZwave.IsSceneController(OneDevice) Then
                sb.Append(HTML_StartRow("", "", Nothing, "", Nothing) & vbCrLf)
                sb.Append(HTML_StartCell("", 8, Web_UI_Util.HTML_Align.LEFT, False, 0, "", Nothing, 0) & vbCrLf)
                sb.Append("<b>" & HTML_StartFont("#FF0000"))
                sb.Append("Note: Scene controller associations are set and used by scenes. Associations should not be ")
                sb.Append("modified using this association section. Please use the 'Settings' area above ")
                sb.Append("</font>" & HTML_StartFont("#000080"))
                sb.Append("ON THE SCENE BUTTON DEVICE(S)")
                sb.Append("</font>" & HTML_StartFont("#FF0000"))
                sb.Append(" to add or change scenes.")
                sb.Append("</font></b>")
                sb.Append("<br>" & vbCrLf)
                sb.Append("<br>" & vbCrLf)
                sb.Append("</td>" & vbCrLf)
                sb.Append("</tr>" & vbCrLf & vbCrLf)

            End If

            'output the get associations button
            Dim GotLimits As Boolean = False
            Dim associations_to_get As Short = 0

            ' GotLimits is set only when the group limits were fetched and the reported group
            ' count is nonzero. Otherwise the page offers Retrieve and skips every other control.
            If OneDevice.ZWRoot.Got_Assoc_Group_Limits = True Then
                If OneDevice.ZWRoot.Associations.Num_Ass_Groups_Reported = 0 Then
                Else
                    GotLimits = True
                    associations_to_get = OneDevice.ZWRoot.Associations.Num_Ass_Groups_Reported
                End If
            End If

            If GotLimits = False Or associations_to_get < 1 Then
                sb.Append(HTML_StartRow("", "", Nothing, "", Nothing) & vbCrLf)
                sb.Append(HTML_StartCell("", 1, Web_UI_Util.HTML_Align.CENTER, False, 0, "", Nothing, 0) & vbCrLf)
                ' The button id is GetAssoc_ followed by the ref, e.g. GetAssoc_123. The post
                ' handler recognises the prefix, but the device it refreshes comes from the hidden
                ' zwave_source field.
                AssInfoButton = New clsJQuery.jqButton("GetAssoc_" & OneDevice.dvRef.ToString, "Retrieve", "deviceutility", True)
                sb.Append(AssInfoButton.Build)
                sb.Append("</td>" & vbCrLf)
                sb.Append(HTML_StartCell("", 7, Web_UI_Util.HTML_Align.LEFT, False, 0, "", Nothing, 0) & vbCrLf)
                sb.Append("There is no association information for this device.  Before associations can be changed, ")
                sb.Append("the list of associations that it supports must be updated at a minimum.  Click the button ")
                sb.Append("to the left to attempt to get this information from the node.  If the node is a battery operated ")
                sb.Append("node or one that is not always listening, please make sure to wake up the node prior to clicking the button.")
                sb.Append("<br>" & vbCrLf)
                sb.Append("<br>" & vbCrLf)
                sb.Append("</td>" & vbCrLf)
                sb.Append("</tr>" & vbCrLf & vbCrLf)

            Else

                sb.Append(HTML_StartRow("", "", Nothing, "", Nothing) & vbCrLf)
                sb.Append(HTML_StartCell("", 1, Web_UI_Util.HTML_Align.CENTER, False, 0, "", Nothing, 0) & vbCrLf)
                AssInfoButton = New clsJQuery.jqButton("GetAssoc_" & OneDevice.dvRef.ToString, "Update", "deviceutility", True)
                sb.Append(AssInfoButton.Build)
                sb.Append("</td>" & vbCrLf)
                sb.Append(HTML_StartCell("", 7, Web_UI_Util.HTML_Align.LEFT, False, 0, "", Nothing, 0) & vbCrLf)
                sb.Append("If the device was modified by another controller or if the association information displayed ")
                sb.Append("appears to be invalid, click the button to the left to retrieve the association information ")
                sb.Append("from the device. If the node is a battery operated ")
                sb.Append("node or one that is not always listening, please make sure to wake up the node prior to clicking the button.")
                sb.Append("<br>" & vbCrLf)
                sb.Append("<br>" & vbCrLf)
                sb.Append("</td>" & vbCrLf)
                sb.Append("</tr>" & vbCrLf & vbCrLf)

                ' slAll maps "name:ref" to destination info. Appending the ref keeps two devices
                ' with the same display name apart, and the SortedList orders the drop-down
                ' alphabetically by name.
                slAll = New SortedList

                If AllMyDevices IsNot Nothing AndAlso AllMyDevices.Count > 0 Then
                    'build list of possible destinations
                    Try
                        ' Only root devices become destinations, and only if they are not scene
                        ' controllers, pass DeviceCanBeAssociateDestination and are not the source
                        ' itself. A duplicate key or other exception ends the whole loop through
                        ' the surrounding Try, so later devices are not listed.
                        For Each assDevice In AllMyDevices
                            If assDevice Is Nothing Then Continue For
                            If assDevice.PARENT = False Then Continue For
                            If zWaveNet Is Nothing Then Continue For
                            If zWaveNet.gZWave Is Nothing Then Continue For
                            If clsZwave.IsSceneController(assDevice) Then Continue For
                            If DeviceCanBeAssociateDestination(assDevice) = False Then Continue For
                            If assDevice.dvRef = OneDevice.dvRef Then Continue For

                            assName = DeviceName(assDevice) & " (Node: " & assDevice.Node_ID.ToString & ")"

                            ass = New ZW_ConstantsEnums.strAssInfo
                            ass.EndPointList = Nothing
                            ass.Name = assName
                            ass.Ref = assDevice.dvRef
                            ass.Node = assDevice.Node_ID

                            ' Destinations that support multi-channel association V2 also carry
                            ' their endpoint numbers. Keys are zero-padded to three digits so the
                            ' text sort follows numeric order: endpoint 2 gets "002" and endpoint
                            ' 10 gets "010", so 2 comes first. Endpoint 0 is skipped, and a
                            ' repeated endpoint is dropped by the empty Catch.
                            If assDevice.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_MULTI_CHANNEL_ASSOCIATION_V2) Then
                                If assDevice.ZWRoot.Multi_Channel_Endpoint_Caps IsNot Nothing AndAlso assDevice.ZWRoot.Multi_Channel_Endpoint_Caps.Count > 0 Then
                                    If ass.EndPointList Is Nothing Then ass.EndPointList = New SortedList
                                    For Each mc In assDevice.ZWRoot.Multi_Channel_Endpoint_Caps
                                        If mc.EP > 0 Then
                                            Try
                                                ass.EndPointList.Add(mc.EP.ToString.PadLeft(3, "0"c), mc.EP)
                                            Catch ex As Exception
                                                'could not add the endpoint, just skip it, likely already there
                                            End Try
                                        End If

                                    Next
                                End If
                            End If

                            slAll.Add(assName & ":" & assDevice.dvRef.ToString, ass)

                        Next
                    Catch ex As Exception
                        LogError("PopupZwaveAssociate error (2), " & ex.Message, Nothing, "")
                    End Try
                End If

                Dim GotAllAssociations As Boolean

                Try
                    '=======================================================================================================================
                    'get all association information;
                    'only check for known associations; if known, does not check again
                    '=======================================================================================================================

                    With OneDevice
                        zw = .API(Net:=Nothing)
                        GotAllAssociations = False  'assume the worst

                        If OneDevice.ZWRoot.Got_Assoc_Group_Limits = False Or OneDevice.ZWRoot.Associations.Num_Ass_Groups_Reported = 0 Then
                        Else

                            'see if all associations are known
                            Dim association_groups_to_get As Integer = OneDevice.ZWRoot.Associations.AssGroupList.Length
                            ' Stored data is used as is only if every group reports that it needs
                            ' no update; a single stale group sends the whole device through the
                            ' re-query branch.
                            Dim known_associations As Integer = 0

                            'for each association group, check to see if we still need to update it
                            For Each grp In OneDevice.ZWRoot.Associations.AssGroupList()
                                If Associations_Need_Updating(OneDevice, grp) = False Then
                                    known_associations += 1
                                End If
                            Next

                            If known_associations = association_groups_to_get Then
                                GotAllAssociations = True
                            End If

                        End If

                        ' All-known path: every group is queued for the per-group loop, which
                        ' pings nodes that are not always listening and fills the group drop-down.
                        If GotAllAssociations = True Then
                            AssGroup = OneDevice.ZWRoot.Associations.Num_Ass_Groups_Reported
                            For Each grp In OneDevice.ZWRoot.Associations.AssGroupList
                                AGQueue.Enqueue(grp)
                            Next
                        Else

                            ' Re-query path: the group count is read again from the node, then
                            ' each group's members. A group's stored list is replaced only when
                            ' the reply succeeded with at least one node, so a failed or empty
                            ' reply keeps the previous members. The device record is saved once
                            ' after all groups.
                            .ZWRoot.Associations.Num_Ass_Groups_Reported = .API(Net:=Nothing).App.XDS_Get_Assoc_Groups_Count(OneDevice, False)
                            If .ZWRoot.Associations.Num_Ass_Groups_Reported > 0 Then
                                If .ZWRoot.Associations.AssGroupList IsNot Nothing Then
                                    For Each grp In .ZWRoot.Associations.AssGroupList
                                        asr = zw.App.ASSOCIATION_ASSOCIATIONS_GET(OneDevice, grp, .ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_MULTI_CHANNEL_ASSOCIATION_V2))
                                        If asr.Success AndAlso asr.NodeList IsNot Nothing AndAlso asr.NodeList.Length > 0 Then
                                            'clear out existing nodes; reload
                                            .ZWRoot.Associations(grp).ClearAssNodes()
                                            For k2 = 0 To asr.NodeList.Length - 1
                                                ane = CType(asr.NodeList(k2), Class_NoObfuscation.AssNodeEnd) 'make the object from the array
                                                .ZWRoot.Associations(grp).AddAssNode(ane) 'add a node in the list
                                            Next
                                        End If
                                    Next
                                    DoDBConfigItem(DBDoWhat.SaveZWDevice, OneDevice, OneDevice.dvRef)
                                End If
                                AssGroup = .ZWRoot.Associations.Num_Ass_Groups_Reported
                            End If
                        End If
                        ' With no positive count there is nothing to show, so the page jumps to
                        ' Finish_Page. On the re-query path AGQueue stays empty, so the loop below
                        ' does not run and the group drop-down later falls back to its single
                        ' blank entry.
                        If AssGroup < 1 Then
                            MesgBody = "No response from device, if device is battery powered please wake it up and try again."
                            GoTo Finish_Page
                        End If

                        While AGQueue.Count > 0
                            CurrentGroup = CByte(AGQueue.Dequeue)
                            ' A group is processed only if the node is always listening or answers
                            ' a no-operation frame. Otherwise the group counts as a failure
                            ' without any association request being sent.
                            If (zw.gZWave.IsListener(OneDevice) OrElse zw.App.NO_OPERATION_NO_OPERATION_SET(OneDevice.Node_ID, True)) Then
                                Try
                                    success = False

                                    ' Groups that still need an update are fetched from the node.
                                    ' The others get a reply built from the stored members, so the
                                    ' same refill code below handles both cases.
                                    If Associations_Need_Updating(OneDevice, CurrentGroup) Then
                                        asr = zw.App.ASSOCIATION_ASSOCIATIONS_GET(OneDevice, CurrentGroup, .ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_MULTI_CHANNEL_ASSOCIATION_V2))
                                    Else
                                        asr.Success = True
                                        asr.GroupID = CurrentGroup
                                        asr.MaxNodes = OneDevice.ZWRoot.Associations(CurrentGroup).MaxThisGroup
                                        asr.NodeList = OneDevice.ZWRoot.Associations(CurrentGroup).Associations.ToArray()
                                    End If

                                    success = asr.Success

                                    ' The refill replaces the group's stored members with the
                                    ' reply's nodes and saves the device; an empty node list
                                    ' leaves the stored members untouched.
                                    If asr.Success AndAlso asr.NodeList IsNot Nothing AndAlso asr.NodeList.Length > 0 Then
                                        'clear out existing nodes
                                        .ZWRoot.Associations(CurrentGroup).ClearAssNodes()
                                        For k3 = 0 To asr.NodeList.Length - 1
                                            ane = CType(asr.NodeList(k3), Class_NoObfuscation.AssNodeEnd) 'make the object from the array
                                            .ZWRoot.Associations(CurrentGroup).AddAssNode(ane) 'add a node in the list
                                        Next
                                        DoDBConfigItem(DBDoWhat.SaveZWDevice, OneDevice, OneDevice.dvRef)
                                    End If
                                Catch ex As Exception
                                    success = False
                                End Try
                            Else
                                success = False
                            End If
                            ' Both outcomes queue the group when it can hold members, so a
                            ' sleeping node still shows its last known groups. A failure on a node
                            ' that is not always listening also sets the wake-up message.
                            If success = True Then
                                If OneDevice.ZWRoot.Associations.Item(CurrentGroup).MaxThisGroup > 0 Then
                                    MyGroupQueue.Enqueue(CurrentGroup)
                                End If

                            Else
                                If OneDevice.ZWRoot.Associations.Item(CurrentGroup).MaxThisGroup > 0 Then
                                    MyGroupQueue.Enqueue(CurrentGroup) 'Add group to queue so display will show info
                                End If
                                If zWaveNet.gZWave.IsListener(OneDevice) = False Then
                                    MesgBody = "No response from device, if device is battery powered please wake it up and try again, displaying last known information."
                                End If
                            End If

                        End While
                    End With
                Catch ex As Exception
                    ' An exception here is logged and the page continues with whatever groups were
                    ' queued before it, so the section still renders.
                    LogError("Manage_ZWave error in getting all associations: " & ex.Message, Nothing, "")
                End Try

                '============================================================================================================

                EpDrop = Nothing

                FoundDev = False

                ' The endpoint drop-down exists only when the source supports multi-channel
                ' association V2. If a real device was chosen in the last post and is found in
                ' slAll, its own endpoints are listed; if it has none, no endpoint list is shown.
                ' Otherwise, including destRef -1 for HomeSeer, the source's own endpoints are
                ' offered.
                If OneDevice.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_MULTI_CHANNEL_ASSOCIATION_V2) Then
                    If destRef > 0 Then

                        If slAll IsNot Nothing AndAlso slAll.Count > 0 Then
                            For k = 0 To slAll.Count - 1
                                ass = CType(slAll.GetByIndex(k), ZW_ConstantsEnums.strAssInfo)
                                If destRef <> ass.Ref Then Continue For
                                If destRef = ass.Ref Then
                                    FoundDev = True

                                    If ass.EndPointList IsNot Nothing AndAlso ass.EndPointList.Count > 0 Then
                                        ' The name DestinationEndPoint is matched
                                        ' case-insensitively by the post handler. "(No Endpoint)"
                                        ' posts 0, which leaves the destination endpoint unchanged
                                        ' in an add.
                                        EpDrop = New clsJQuery.jqDropList("DestinationEndPoint", "deviceutility", False)
                                        EpDrop.AddItem("(No Endpoint)", "0", True)
                                        'now include all the destinations
                                        Dim endp As Byte
                                        For ind2 = 0 To ass.EndPointList.Count - 1
                                            SelectItem = False
                                            endp = Convert.ToByte(ass.EndPointList.GetByIndex(ind2))
                                            If endp < 1 Then Continue For
                                            EpDrop.AddItem("Endpoint " & endp.ToString, endp.ToString, SelectItem)
                                        Next

                                    End If
                                    Exit For
                                End If
                            Next

                        End If

                    End If
                    ' Example: with destRef -1 and a source reporting endpoints 1 and 2, the list
                    ' is "(No Endpoint)", "Endpoint 1", "Endpoint 2". This matches the note's
                    ' advice to pair source endpoint 2 with HomeSeer endpoint 2.
                    If FoundDev = False Then
                        If OneDevice.ZWRoot.Multi_Channel_Endpoint_Caps IsNot Nothing AndAlso OneDevice.ZWRoot.Multi_Channel_Endpoint_Caps.Count > 0 Then
                            EpDrop = New clsJQuery.jqDropList("DestinationEndPoint", "deviceutility", False)
                            EpDrop.AddItem("(No Endpoint)", "0", True)
                            'now include all the destinations
                            For Each epck In OneDevice.ZWRoot.Multi_Channel_Endpoint_Caps
                                If epck.EP < 1 Then Continue For
                                SelectItem = False
                                EpDrop.AddItem("Endpoint " & epck.EP.ToString, epck.EP.ToString, SelectItem)
                            Next
                        End If


                    End If
                End If

                'Select all the available HomeSeer Zwave devices.
                If slAll Is Nothing Then slAll = New SortedList

                ' A blank first entry is selected by default. HomeSeer is offered with value -1
                ' unless the network is marked gNoHSZWave, and the post handler maps -1 to node 0.
                ' A device entry is also marked selected when its ref equals destRef.
                DestDrop.AddItem(" ", " ", True)
                If zWaveNet.gNoHSZWave = False Then
                    DestDrop.AddItem("HomeSeer", "-1", destRef = -1)
                End If

                If slAll IsNot Nothing AndAlso slAll.Count > 0 Then
                    'now include all the destinations
                    For k = 0 To slAll.Count - 1
                        ass = CType(slAll.GetByIndex(k), ZW_ConstantsEnums.strAssInfo)
                        SelectItem = False
                        If destRef = ass.Ref Then
                            SelectItem = True
                        End If
                        DestDrop.AddItem(ass.Name, ass.Ref.ToString, SelectItem)
                    Next
                End If

                'OK, add in all the configured devices
                slConfigured = New SortedList
                ' slConfigured collects every current member of every group. Keys start with the
                ' zero-padded group number, so the sorted list keeps each group's entries together
                ' and in group order. For example, group 2, HomeSeer node 1, no endpoint and
                ' source ref 123 give "002:HomeSeer (ID: 1):000:123:2". An entry with a duplicate
                ' key is dropped silently.
                Try


                    If OneDevice.ZWRoot.Associations Is Nothing Then
                    ElseIf OneDevice.ZWRoot.Associations.AssGroupList Is Nothing Then
                    ElseIf OneDevice.ZWRoot.Associations.AssGroupList.Length < 1 Then
                    Else

                        Dim zdSearch() As clsZWaveDevice = Nothing
                        Dim ane2 As Class_NoObfuscation.AssNodeEnd
                        Dim mca As Class_NoObfuscation.clsAssInformationV3.clsAssDetailMultiV2 = Nothing
                        For Each grp In OneDevice.ZWRoot.Associations.AssGroupList
                            CurrentGroup = grp
                            FoundDev = False

                            mca = OneDevice.ZWRoot.Associations(CurrentGroup)
                            If mca Is Nothing Then Continue For
                            If mca.Associations Is Nothing Then Continue For
                            If mca.Associations.Count < 1 Then Continue For
                            For Each ane2 In mca.Associations
                                ' Node IDs rejected by InvalidNode are skipped and get no entry,
                                ' not even a phantom one.
                                If InvalidNode(ane2.Node) Then Continue For

                                ' A member that is the controller interface is shown as HomeSeer
                                ' with Ref -1. It also sets FoundDev, so no phantom entry is added
                                ' for it.
                                If zWaveNet.gZWave.IsControllerInterface(ane2.Node) Then

                                    FoundDev = True
                                    ass = Nothing
                                    ass = New ZW_ConstantsEnums.strAssInfo
                                    ass.EndPointList = Nothing
                                    ass.Name = "HomeSeer (ID: " & ane2.Node.ToString
                                    If ane2.Endpoint > 0 Then
                                        ass.Name &= ", Endpoint=" & ane2.Endpoint.ToString
                                        ass.Endpoint = ane2.Endpoint
                                    End If
                                    ass.Name &= ")"
                                    ass.Group = CurrentGroup
                                    ass.Ref = -1
                                    ass.Node = ane2.Node

                                    Try
                                        slConfigured.Add(ass.Group.ToString.PadLeft(3, "0"c) & ":" & ass.Name & ":" & ass.Endpoint.ToString.PadLeft(3, "0"c) & ":" & OneDevice.dvRef.ToString & ":" & CurrentGroup.ToString, ass)
                                    Catch ex As Exception
                                    End Try

                                Else
                                    sd = Nothing
                                    FoundDev = False
                                    Try
                                        ' Devices are matched by node ID. For a member with an
                                        ' endpoint, the device's CommandClass_Instance must also
                                        ' equal that endpoint. The first matching device wins, and
                                        ' a lookup that throws counts as no match.
                                        zdSearch = zWaveNet.gZWave.Find_Devices_Using_ZWave_NodeID(ane2.Node)
                                    Catch ex As Exception
                                        zdSearch = Nothing
                                    End Try

                                    If zdSearch IsNot Nothing AndAlso zdSearch.Length > 0 Then
                                        For Each sd In zdSearch
                                            If sd IsNot Nothing AndAlso sd.ZWData IsNot Nothing AndAlso sd.Node_ID = ane2.Node Then FoundDev = True
                                            If ane2.Endpoint > 0 Then
                                                If sd Is Nothing OrElse sd.ZWData Is Nothing OrElse sd.ZWData.CommandClass_Instance <> ane2.Endpoint Then
                                                    FoundDev = False
                                                End If
                                            End If
                                            If FoundDev = True Then
                                                Exit For
                                            End If
                                        Next
                                    End If

                                    ' A matched member is named after the found device, with the
                                    ' endpoint appended when nonzero, and is linked to that
                                    ' device's ref.
                                    If FoundDev = True Then
                                        'Found a device matching the node
                                        ass = Nothing
                                        ass = New ZW_ConstantsEnums.strAssInfo
                                        ass.EndPointList = Nothing
                                        assName = DeviceName(sd) & " (ID: " & sd.Node_ID.ToString
                                        If ane2.Endpoint > 0 Then
                                            assName &= ", Endpoint=" & ane2.Endpoint.ToString
                                            ass.Endpoint = ane2.Endpoint
                                        End If
                                        assName &= ")"
                                        ass.Name = assName
                                        ass.Ref = sd.dvRef
                                        ass.Group = CurrentGroup
                                        ass.Node = sd.Node_ID

                                        Try
                                            slConfigured.Add(ass.Group.ToString.PadLeft(3, "0"c) & ":" & ass.Name & ":" & ass.Endpoint.ToString.PadLeft(3, "0"c) & ":" & OneDevice.dvRef.ToString & ":" & CurrentGroup.ToString, ass)
                                        Catch ex As Exception
                                        End Try
                                    End If
                                End If
                                ' A member that matches neither the controller nor any device is
                                ' listed as "Node N" and still gets a delete button. Its key
                                ' leaves out the source ref, and its Ref stays at the default.
                                If FoundDev = False Then
                                    'Check for phantom nodes
                                    ass = Nothing
                                    ass = New ZW_ConstantsEnums.strAssInfo
                                    ass.EndPointList = Nothing
                                    ass.Name = "Node " & ane2.Node.ToString
                                    If ane2.Endpoint > 0 Then
                                        ass.Name &= ", Endpoint=" & ane2.Endpoint.ToString
                                        ass.Endpoint = ane2.Endpoint
                                    End If
                                    ass.Group = CurrentGroup
                                    ass.Node = ane2.Node
                                    Try
                                        slConfigured.Add(ass.Group.ToString.PadLeft(3, "0"c) & ":" & ass.Name & ":" & ass.Endpoint.ToString.PadLeft(3, "0"c) & ":" & CurrentGroup.ToString, ass)
                                    Catch ex As Exception
                                    End Try
                                End If

                            Next
                        Next
                    End If
                Catch ex As Exception
                    LogError("Manage_ZWave error in getting all associations: " & ex.Message, Nothing, "")
                End Try

                Dim MultiAssociations As Boolean = False
                ' A freshly built EpDrop always holds "(No Endpoint)", so MultiAssociations is
                ' true exactly when an endpoint list was created. It then adds the endpoint note
                ' and the endpoint column below.
                If EpDrop IsNot Nothing AndAlso EpDrop.items IsNot Nothing AndAlso EpDrop.items.Count > 0 Then MultiAssociations = True

                If MultiAssociations Then

                    ' The explanatory text is placed in an overlay opened by a button, which keeps
                    ' the table row to a single button.
                    Dim EpNoteButton As New clsJQuery.jqOverlay("EPNote", "deviceutility", False, "")
                    Dim EpNoteSB As New System.Text.StringBuilder
                    sb.Append(HTML_StartRow("", "", Nothing, "", Nothing) & vbCrLf)
                    sb.Append(HTML_StartCell("", 8, Web_UI_Util.HTML_Align.LEFT, False, 0, "", Nothing, 0) & vbCrLf)

                    EpNoteSB.Append(HTML_StartTable(4, 4, -1, "", "", Nothing, 4, -1) & HTML_StartRow("", "", Nothing, "", Nothing) & HTML_StartCell("", 1, Web_UI_Util.HTML_Align.LEFT, False, 0, "", Nothing, 0))
                    EpNoteSB.Append("<br>" & vbCrLf & HTML_StartFont("#FFFFFF") & "<b>")
                    EpNoteSB.Append(AddNBSP(1) & "Note:" & AddNBSP(1) & "</b>")
                    EpNoteSB.Append("This device supports multi-channel associations, which allows for notifications to be sent to a 'channel' or 'endpoint' ")
                    EpNoteSB.Append("in the destination device (or HomeSeer interface).")
                    EpNoteSB.Append("<br>" & vbCrLf & "<br>" & vbCrLf)
                    EpNoteSB.Append("Devices which support multi-channel association can control other devices which have multiple instances ")
                    EpNoteSB.Append("(channels or endpoints) of the same functionality, such as a wall switch that can control four lighting circuits.")
                    EpNoteSB.Append("<br>" & vbCrLf & "<br>" & vbCrLf)
                    EpNoteSB.Append("The destination endpoint is transmitted along with the information frame when the source node is activated to send ")
                    EpNoteSB.Append("to the nodes in the association group. ")
                    EpNoteSB.Append("If the destination is the HomeSeer interface, the endpoint is used to find the appropriate endpoint device; ")
                    EpNoteSB.Append("selecting the wrong endpoint can cause an instant status update to be applied to the wrong device.")
                    EpNoteSB.Append("<br>" & vbCrLf & "<br>" & vbCrLf)
                    EpNoteSB.Append("If, for example, you wish to have a light at endpoint 2 on a ")
                    EpNoteSB.Append("destination device turn on when button 3 of the source (this) device is pushed, then Group 3 should ")
                    EpNoteSB.Append("be selected with a destination endpoint of 2.")
                    EpNoteSB.Append("<br>" & vbCrLf & "<br>" & vbCrLf)
                    EpNoteSB.Append("For multi-channel devices supporting instant status, or the ability to send their status when they are changed, ")
                    EpNoteSB.Append("associating the endpoints with HomeSeer allows the device to be updated. ")
                    EpNoteSB.Append("Example: If the source endpoint is 2, then use group 2, and HomeSeer endpoint 2.")
                    EpNoteSB.Append("</font><br>" & vbCrLf & "<br>" & vbCrLf)
                    EpNoteSB.Append("</td></tr>" & vbCrLf & "</table>" & vbCrLf)
                    EpNoteButton.toolTip = "Note About Endpoints"
                    EpNoteButton.label = "Endpoint Note"
                    EpNoteButton.overlayHTML = EpNoteSB.ToString
                    sb.Append(EpNoteButton.Build)
                    sb.Append("<br>" & vbCrLf & "<br>" & vbCrLf)
                    sb.Append("</td>")
                    sb.Append("</tr>" & vbCrLf)

                End If

                Dim HasAGI As Boolean = False
                Dim agi_list() As Class_NoObfuscation.clsAssInformationV3.clsAGITable = Nothing

                ' AGI_All holds the association group information entries; the overlay table is
                ' built only when at least one entry exists.
                agi_list = OneDevice.ZWRoot.Associations.AGI_All
                If agi_list Is Nothing Then
                    HasAGI = False
                Else
                    If agi_list.Length > 0 Then
                        HasAGI = True
                    Else
                        HasAGI = False
                    End If
                End If

                If HasAGI Then

                    Dim AGIButton As New clsJQuery.jqOverlay("AGIInfo_" & OneDevice.dvRef.ToString, "deviceutility", False, "")
                    Dim AGISB As New System.Text.StringBuilder
                    sb.Append(HTML_StartRow("", "", Nothing, "", Nothing) & vbCrLf)
                    sb.Append(HTML_StartCell("", 8, Web_UI_Util.HTML_Align.LEFT, False, 0, "", Nothing, 0) & vbCrLf)

                    AGISB.Append(HTML_StartTable(1, 1, -1, "", "", Nothing, 0, -1) & vbCrLf)
                    AGISB.Append(HTML_StartRow("", "", Nothing, "", Nothing) & vbCrLf)
                    AGISB.Append(HTML_StartCell("", 8, Web_UI_Util.HTML_Align.LEFT, False, 0, "", Nothing, 0) & vbCrLf)
                    AGISB.Append(AddNBSP(1))
                    AGISB.Append("</td>" & vbCrLf)
                    AGISB.Append("</tr>" & vbCrLf & vbCrLf)

                    AGISB.Append(HTML_StartRow("", "", Nothing, "", Nothing) & vbCrLf)
                    AGISB.Append(HTML_StartCell("tablecolumn", 1, Web_UI_Util.HTML_Align.LEFT, False, 0, "", Nothing, 0) & vbCrLf)
                    AGISB.Append("Root / Endpoint")
                    AGISB.Append("</td>" & vbCrLf)
                    AGISB.Append(HTML_StartCell("tablecolumn", 1, Web_UI_Util.HTML_Align.LEFT, False, 0, "", Nothing, 0) & vbCrLf)
                    AGISB.Append("Group Num")
                    AGISB.Append("</td>" & vbCrLf)
                    AGISB.Append(HTML_StartCell("tablecolumn", 1, Web_UI_Util.HTML_Align.LEFT, False, 0, "", Nothing, 0) & vbCrLf)
                    AGISB.Append("Group Name")
                    AGISB.Append("</td>" & vbCrLf)
                    AGISB.Append(HTML_StartCell("tablecolumn", 1, Web_UI_Util.HTML_Align.LEFT, False, 0, "", Nothing, 0) & vbCrLf)
                    AGISB.Append("Profile")
                    AGISB.Append("</td>" & vbCrLf)
                    AGISB.Append(HTML_StartCell("tablecolumn", 4, Web_UI_Util.HTML_Align.LEFT, False, 0, "", Nothing, 0) & vbCrLf)
                    AGISB.Append("Command Class/Commands")
                    AGISB.Append("</td>" & vbCrLf)
                    AGISB.Append("</tr>" & vbCrLf & vbCrLf)


                    ' The table has one row per entry, and an endpoint below 1 is shown as Root.
                    ' The two profile bytes are cast to the profile enums and turned into text by
                    ' AGI_Profile.
                    For Each cce In agi_list
                        AGISB.Append(HTML_StartRow("", "", Nothing, "", Nothing) & vbCrLf)
                        AGISB.Append(HTML_StartCell("", 1, Web_UI_Util.HTML_Align.LEFT, False, 0, "", Nothing, 0) & vbCrLf)
                        If cce.EndPoint < 1 Then
                            AGISB.Append("Root")
                        Else
                            AGISB.Append("Endpoint " & cce.EndPoint.ToString)
                        End If
                        AGISB.Append("</td>" & vbCrLf)
                        AGISB.Append(HTML_StartCell("", 1, Web_UI_Util.HTML_Align.LEFT, False, 0, "", Nothing, 0) & vbCrLf)
                        AGISB.Append(cce.Group.ToString)
                        AGISB.Append("</td>" & vbCrLf)
                        AGISB.Append(HTML_StartCell("", 1, Web_UI_Util.HTML_Align.LEFT, False, 0, "", Nothing, 0) & vbCrLf)
                        AGISB.Append(cce.GroupName)
                        AGISB.Append("</td>" & vbCrLf)
                        AGISB.Append(HTML_StartCell("", 1, Web_UI_Util.HTML_Align.LEFT, False, 0, "", Nothing, 0) & vbCrLf)
                        AGISB.Append(AGI_Profile(CType(cce.GIProfile_MSB, ZW_ConstantsEnums.ZW_ASSOCIATION_GRP_INFO_PROFILE_MS), CType(cce.GIProfile_LSB, ZW_ConstantsEnums.ZW_ASSOCIATION_GRP_INFO_PROFILE_LS)))
                        AGISB.Append("</td>" & vbCrLf)


                        AGISB.Append(HTML_StartCell("", 4, Web_UI_Util.HTML_Align.LEFT, False, 0, "", Nothing, 0) & vbCrLf)

                        Dim L1 As List(Of Class_NoObfuscation.AssInfoCCCs) = cce.CCCs
                        Dim CC As Zensys.ZWave.CommandClasses.Types
                        Dim First As Boolean = True

                        ' Command classes are listed one per line, with a break before every item
                        ' except the first. A code with no named enum member gives a numeric
                        ' ToString, so it does not start with COMMAND_CLASS and is shown as
                        ' unknown. Known names lose the prefix and underscores:
                        ' COMMAND_CLASS_SWITCH_BINARY becomes "SWITCH BINARY", followed by the
                        ' command name when the command key is found.
                        If L1 IsNot Nothing AndAlso L1.Count > 0 Then
                            For Each lcc In L1
                                CC = CType(lcc.CC, Zensys.ZWave.CommandClasses.Types)
                                If First Then
                                    First = False
                                Else
                                    AGISB.Append("<br>" & vbCrLf & vbCrLf)
                                End If
                                If CC.ToString.StartsWith("COMMAND_CLASS") = False Then
                                    AGISB.Append("Unknown CC or Extended CC")
                                Else
                                    Dim CCClass As Zensys.ZWave.CommandClasses.CommandClass = Zensys.ZWave.CommandClasses.FindByName(CC)
                                    If CCClass IsNot Nothing Then
                                        Dim command As Zensys.ZWave.CommandClasses.Command = CCClass.FindCommandByKey(lcc.Command)
                                        If command IsNot Nothing Then
                                            AGISB.Append(CCClass.Name.Replace("COMMAND_CLASS_", "").Replace("_", " ") & " / " & command.Name)
                                        Else
                                            AGISB.Append(CCClass.Name.Replace("COMMAND_CLASS_", "").Replace("_", " "))
                                        End If
                                    End If
                                End If
                            Next


                        Else
                            AGISB.Append("(None Reported or Error)")
                        End If
                        AGISB.Append("</td>" & vbCrLf)

                        AGISB.Append("</tr>" & vbCrLf & vbCrLf)

                    Next

                    AGISB.Append("</table>" & vbCrLf & vbCrLf)
                    AGIButton.toolTip = "Association Group Information"
                    AGIButton.label = "Association Group Information"
                    AGIButton.overlayHTML = AGISB.ToString
                    sb.Append(AGIButton.Build)
                    sb.Append("<br>" & vbCrLf & "<br>" & vbCrLf)
                    sb.Append("</td>")
                    sb.Append("</tr>" & vbCrLf)


                End If

                '====================================================================================================================
                sb.Append(HTML_StartRow("", "", Nothing, "", Nothing) & vbCrLf)
                sb.Append(HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT, False, 0, "width:150px", Nothing, 0))
                Dim first2g As Boolean = True

                ' The first queued group is preselected and group 0 is skipped. With no queued
                ' groups, a single blank item keeps the drop-down non-empty. The drop-down is only
                ' emitted when AssGroup is above 0.
                If MyGroupQueue IsNot Nothing AndAlso MyGroupQueue.Count > 0 Then
                    While MyGroupQueue.Count > 0
                        CurrentGroup = CByte(MyGroupQueue.Dequeue)
                        If CurrentGroup < 1 Then Continue While
                        GroupDrop.AddItem("Group " & CurrentGroup.ToString, CurrentGroup.ToString, first2g)
                        first2g = False
                    End While
                Else
                    GroupDrop.AddItem(" ", " ", True)
                End If
                If AssGroup > 0 Then
                    sb.Append("Association Group<br>" & vbCrLf)
                    sb.Append(GroupDrop.Build)
                End If
                sb.Append("</td>")

                ' The column spans keep the row at five columns either way: with endpoints
                ' 1+2+1+1, without them 1+3+1.
                If MultiAssociations Then
                    sb.Append(HTML_StartCell("tablecell", 2, Web_UI_Util.HTML_Align.LEFT, False, 0, "width:320px", Nothing, 0))
                Else
                    sb.Append(HTML_StartCell("tablecell", 3, Web_UI_Util.HTML_Align.LEFT, False, 0, "width:320px", Nothing, 0))
                End If
                sb.Append("Device to be Controlled")
                sb.Append("<br>" & vbCrLf)
                sb.Append(DestDrop.Build & vbCrLf)
                sb.Append("</td>")

                If MultiAssociations Then
                    sb.Append(HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT, False, 0, "", Nothing, 0))
                    sb.Append("Destination Endpoint<br>" & vbCrLf)
                    sb.Append(EpDrop.Build & vbCrLf)
                    sb.Append("</td>")
                End If

                sb.Append(HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT, False, 0, "", Nothing, 0))
                sb.Append(AddAss.Build)
                ' Devices that are not always listening get a reminder to wake them before adding;
                ' listening devices get spacing only.
                If zWaveNet.gZWave.IsListener(OneDevice) = False Then
                    sb.Append(Web_UI_Util.HTML_Font("", "font-size: x-small;", ""))
                    sb.Append("(Make sure the device is awake before clicking ADD.)")
                    sb.Append("</font>")
                Else
                    sb.Append("&nbsp;&nbsp;")
                End If
                sb.Append("</td>")
                sb.Append("</tr>" & vbCrLf)

                sb.Append(HTML_StartRow("", "", Nothing, "", Nothing))
                sb.Append(HTML_StartCell("", 8, Web_UI_Util.HTML_Align.LEFT, False, 0, "", Nothing, 0))
                sb.Append("<br>" & vbCrLf)
                sb.Append(HTML_StartFont("#000080"))
                sb.Append("Existing Associations")
                sb.Append("</font>")
                sb.Append("<br>" & vbCrLf & "<br>" & vbCrLf)

                Dim GroupStarted As Boolean = False
                ' When an entry's group differs from the previous one, the open nested table is
                ' closed. A new row then starts with a "Group N" label cell and a fresh nested
                ' table for that group's members.
                If slConfigured.Count > 0 Then
                    sb.Append(HTML_StartTable(3, -1, -1, "", "", Nothing, -1, -1))

                    For k = 0 To slConfigured.Count - 1

                        Try
                            ass = CType(slConfigured.GetByIndex(k), ZW_ConstantsEnums.strAssInfo)
                        Catch ex As Exception
                            Continue For
                        End Try

                        If ass.Group <> LastGroup Then
                            LastGroup = ass.Group
                            If GroupStarted Then
                                sb.Append("</table>" & vbCrLf & vbCrLf)
                                sb.Append("</td></tr>" & vbCrLf)
                                GroupStarted = False
                            End If
                            i = i Xor 1
                            sb.Append(HTML_StartRow("", "", Nothing, "", Nothing))
                            sb.Append(HTML_StartCell("tablecell", 1, Nothing, False, 0, "", Nothing, 0))
                            sb.Append("Group " & LastGroup.ToString)
                            sb.Append("</td>")
                            sb.Append(HTML_StartCell("tablecell", 3, Nothing, False, 0, "", Nothing, 0))
                            GroupStarted = True
                            sb.Append(HTML_StartTable(0, 1, -1, "", "", Nothing, -1, -1))
                        End If
                        sb.Append(HTML_StartRow("", "", Nothing, "", Nothing))
                        sb.Append(HTML_StartCell("tablecell", 2, Nothing, False, 0, "", Nothing, 0))
                        sb.Append(ass.Name)
                        sb.Append("</td>")
                        sb.Append(HTML_StartCell("tablecell", 1, Nothing, False, 0, "", Nothing, 0))
                        ' The id format is del_<node>_<endpoint>_<group>, e.g. del_5_0_2 for node
                        ' 5, no endpoint, group 2. The post handler splits it on underscores and
                        ' reads indexes 1 to 3, so the order here must match.
                        DelAss = New clsJQuery.jqButton("del_" & ass.Node.ToString & "_" & ass.Endpoint.ToString & "_" & ass.Group.ToString, "Delete Association", "deviceutility", True)
                        DelAss.imagePathHover = "/images/HomeSeer/ui/Delete.png"
                        DelAss.imagePathNormal = "/images/HomeSeer/ui/Delete.png"
                        DelAss.imagePathPressed = "/images/HomeSeer/ui/Delete.png"
                        DelAss.toolTip = "Remove the association."
                        sb.Append(DelAss.Build)
                        sb.Append("</td>")
                        sb.Append("</tr>" & vbCrLf)
                    Next

                    ' Closes the last group's nested table and its row, then the table of existing
                    ' associations.
                    If GroupStarted Then
                        sb.Append("</table>" & vbCrLf & vbCrLf)
                    End If
                    sb.Append("</td></tr>" & vbCrLf & vbCrLf)
                    i = i Xor 1

                    sb.Append("</table>" & vbCrLf)
                Else
                    sb.Append("No associations or could not get association information from the device.")
                End If

                sb.Append("</td>")
                sb.Append("</tr>" & vbCrLf)

            End If

' Reached by falling through or by the no-response jump. It closes the outer table opened at the
' start and appends the error div only when MesgBody was set.
Finish_Page:
            sb.Append("</table>" & vbCrLf)
            sb.Append("<br>" & vbCrLf & vbCrLf)

            If MesgBody <> "" Then
                sb.Append(DivStart("zwave_errormessage", "class='errormessage'"))
                sb.Append("<br>" & MesgBody)
                sb.Append(DivEnd)
            End If

            Return sb.ToString
        Catch ex As Exception
            ' Any exception discards the partly built HTML and returns a short notice, with the
            ' details only in the log.
            LogError("Exception creating Z-Wave Associations Page: " & ex.Message, Nothing, "")
            Dim sb2 As New System.Text.StringBuilder
            sb2.Append("<br>" & vbCrLf & "<br>" & vbCrLf & HTML_StartFont("#FF0000") & "<b>")
            sb2.Append("Error creating page - see the HomeSeer log.")
            sb2.Append("</b></font><br>" & vbCrLf & "<br>" & vbCrLf)
            Return sb2.ToString
        End Try

    End Function

    ''' <summary>
    ''' Returns a result message for the action. An empty string means the post did nothing: no
    ''' valid source, no destination and no delete, or a retrieve on a non-root or unknown device.
    ''' </summary>
    Friend Function Manage_ZWave_Ass_Post(ByRef zNet As clsZWNetwork_V3dot0, ByVal Data As String) As String
        If zNet Is Nothing Then Return "Error, post called with an invalid Network"

        Dim results As String = ""
        Dim srcDev As clsZWaveDevice = Nothing
        Dim ThisSourceStr As String = ""
        Dim ThisDestStr As String = ""
        Dim thisDestEndPt As Byte
        Dim thisGroup As Byte
        Dim AddPressed As Boolean = False
        Dim DelPressed As Boolean = False
        Dim DelCommand As String = ""
        Dim DelResult As String = ""
        Dim parts As NameValueCollection
        Dim key As String = ""
        Dim value As String = ""
        Dim UpdateTime As String = ""
        Dim ReturnText As String = ""
        Dim i As Integer
        Dim SourceRef As Integer = 0
        Dim SetResult As String = ""
        Dim GetAll As Boolean = False
        Dim DestDev As clsZWaveDevice = Nothing

        ' ParseQueryString URL-decodes the posted form body into name/value pairs; a body with no
        ' pairs returns "" immediately.
        parts = System.Web.HttpUtility.ParseQueryString(Data)

        If parts Is Nothing Then Return ""
        If parts.Count < 1 Then Return ""

        Try
            ' Cleared first so a destination chosen in an earlier post does not carry into this
            ' one unless this post validates it again.
            destRef = 0


            For ind = 0 To parts.Count - 1
                key = parts.GetKey(ind)
                value = parts(key).Trim
                If key Is Nothing Then Continue For
                If String.IsNullOrEmpty(key.Trim) Then Continue For
                If key = "action" And value = "updatetime" Then Continue For

                ' Field names are matched after trimming and lower-casing. An unparsable endpoint
                ' becomes 0, and an unparsable group leaves thisGroup at its default of 0.
                Select Case key.Trim.ToLower
                    Case "zwave_source"
                        ThisSourceStr = value.Trim
                    Case "zwave_destination"
                        ThisDestStr = value.Trim
                    Case "destinationendpoint"
                        Try
                            thisDestEndPt = Convert.ToByte(value.Trim)
                        Catch ex As Exception
                            thisDestEndPt = 0
                        End Try
                    Case "zwave_group"
                        Try
                            thisGroup = Convert.ToByte(value.Trim)
                        Catch ex As Exception

                        End Try
                    Case "copy_to_cooper"
                End Select

                ' The id value tells which button caused the post. A del_ prefix, compared and
                ' stored in lower case, means delete; add_association means add; GetAssoc_,
                ' matched case-sensitively, means retrieve. Mid from position 10 takes the text
                ' after the nine-character prefix, so GetAssoc_123 gives 123.
                If key.ToLower = "id" And value.ToLower.StartsWith("del_") Then
                    DelCommand = value.ToLower
                    DelPressed = True
                ElseIf key.ToLower = "id" And value.ToLower = "add_association" Then
                    AddPressed = True
                ElseIf key.Trim.ToLower = "id" And value.Trim.StartsWith("GetAssoc_") Then
                    Try
                        i = Convert.ToInt32(Mid(value.Trim, 10))
                    Catch ex As Exception
                        i = 0
                    End Try
                    GetAll = True
                End If
            Next

            ' Retrieve first wipes the stored associations and the group count. If the node then
            ' reports no groups, the device keeps a count of 0, so the page offers Retrieve again
            ' instead of showing stale data.
            If GetAll Then

                ' SourceRef holds the source device ref here, taken from the hidden zwave_source
                ' field. A missing or non-numeric value throws and is returned as exception text.
                SourceRef = Convert.ToInt32(ThisSourceStr.Trim)

                srcDev = Nothing
                Try

                    srcDev = DM.Device_Get(SourceRef)
                Catch ex As Exception
                    srcDev = Nothing
                End Try

                If srcDev Is Nothing Then
                    Return ""
                End If
                If srcDev.PARENT = False Then Return ""

                srcDev.ZWRoot.Associations.ClearAll()
                srcDev.ZWRoot.Associations.Num_Ass_Groups_Reported = 0
                srcDev.ZWRoot.Associations.Num_Ass_Groups_Reported = srcDev.API(Net:=Nothing).App.XDS_Get_Assoc_Groups_Count(srcDev, False)
                If srcDev.ZWRoot.Associations.Num_Ass_Groups_Reported > 0 Then
                    ' With a count above 0, all groups are fetched. The outcome is only logged,
                    ' and "Completed Successfully" is returned either way.
                    If srcDev.API(Net:=Nothing).App.ASSOCIATION_ASSOCIATION_GET_All_Associations(srcDev, False) Then
                        LogInfo("Retrieved association information for device " & DeviceName(srcDev) & " successfully.  It supports " & srcDev.ZWRoot.Associations.Num_Ass_Groups_Reported.ToString & " association groups.", Nothing, "")
                    Else
                        LogWarning("Failed to get the Association information for " & DeviceName(srcDev), Nothing, "")
                    End If
                Else
                    LogWarning("Failed to get Association Group Count information for device " & DeviceName(srcDev), Nothing, "")
                    Return "Failed to get Association Group Count information for device"

                End If

                Return "Completed Successfully"

            End If


            ' A source is required. With a positive source but no destination and no delete
            ' command, nothing is done. A non-numeric source throws and comes back as exception
            ' text.
            If String.IsNullOrEmpty(ThisSourceStr.Trim) = False Then
                If Convert.ToInt32(ThisSourceStr.Trim) > 0 Then

                    If ThisDestStr.Trim = "" And DelCommand = "" Then
                        Return ""
                    End If

                End If
            Else
                Return ""
            End If

            Dim RootDev As clsZWaveDevice = Nothing


            ' Delete runs only if Add was not also pressed and the id splits into at least four
            ' parts. For example, "del_5_2_3" yields node 5, endpoint 2 and group 3. Node 0 stands
            ' for HomeSeer, group 0 is refused, and the source ref is resolved to its root.
            If DelPressed And AddPressed = False Then
                If DelCommand.Contains("_") Then
                    Dim parts2() As String = Split(DelCommand, "_")
                    If parts2.Length > 3 Then
                        Dim node As Byte = Convert.ToByte(parts2(1))
                        Dim endpt As Byte = Convert.ToByte(parts2(2))
                        Dim grp As Byte = Convert.ToByte(parts2(3))

                        If node = 0 And grp = 0 Then
                            Return "The source and the destination cannot both be HomeSeer"
                        End If
                        If grp = 0 Then
                            Return "Must select an association group that is not zero."
                        End If
                        If IsNumeric(ThisSourceStr) Then
                            Try
                                srcDev = DM.Device_Get(Convert.ToInt32(ThisSourceStr))
                            Catch ex As Exception
                                srcDev = Nothing
                            End Try
                            If srcDev Is Nothing Then
                                Return "Error, could not find source device to remove association."
                            Else
                                If srcDev.PARENT = True Then
                                    RootDev = srcDev
                                Else
                                    RootDev = srcDev.GetParent
                                End If
                                If RootDev Is Nothing Then
                                    Return "Error, could not find source device parent device to remove association."
                                End If

                                Dim RemoveResult As String = ""

                                ' HomeSeer removal goes through the source device with the group
                                ' and endpoint. For other nodes, a root that supports
                                ' multi-channel association V2 uses the multi-channel remove when
                                ' an endpoint is given, and the plain node remove for endpoint 0.
                                ' Without V2 the plain remove is used and the endpoint is ignored.
                                If node = 0 Then 'remove, from homeseer (0)
                                    DelResult = RootDev.API(Net:=Nothing).App.ASSOCIATION_ASSOCIATION_SET_Remove_HomeSeer(srcDev, grp, endpt)
                                    RemoveResult = "Remove " & DeviceName(srcDev) & "<br>" & vbCrLf & " HomeSeer " & IIf(endpt > 0, "endpoint " & endpt.ToString, "") & " association " & "<br>" & vbCrLf & " from group " & grp.ToString & "<br>" & vbCrLf & "Result: " & DelResult
                                Else
                                    'here we need to check if both the said devices support multi-channel associations

                                    If RootDev.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_MULTI_CHANNEL_ASSOCIATION_V2) Then
                                        Dim ANE(0) As Class_NoObfuscation.AssNodeEnd
                                        ANE(0).Node = node
                                        ANE(0).Endpoint = endpt
                                        If endpt = 0 Then
                                            Dim nodes(0) As Byte
                                            nodes(0) = node
                                            If RootDev.API(Net:=Nothing).App.ASSOCIATION_ASSOCIATION_REMOVE(srcDev, grp, nodes, RemoveResult) Then
                                            End If
                                        Else
                                            If RootDev.API(Net:=Nothing).App.MULTI_CHANNEL_ASSOCIATION_ASSOCIATION_REMOVE(srcDev, grp, ANE, RemoveResult) Then
                                            End If
                                        End If
                                    Else
                                        Dim nodes(0) As Byte
                                        nodes(0) = node
                                        If RootDev.API(Net:=Nothing).App.ASSOCIATION_ASSOCIATION_REMOVE(srcDev, grp, nodes, RemoveResult) Then
                                        End If
                                    End If
                                End If

                                ' Associations are read back only for roots that are always
                                ' listening and not FLiRS; other nodes are not queried now. Errors
                                ' in the read-back are swallowed so the removal message is still
                                ' returned.
                                Try
                                    If RootDev.API(Net:=Nothing).gZWave.IsListener(RootDev) And RootDev.API(Net:=Nothing).gZWave.IsFLiRS(RootDev) = False Then
                                        RootDev.API(Net:=Nothing).App.ASSOCIATION_ASSOCIATION_GET_All_Associations(RootDev, False)
                                    End If
                                Catch ex As Exception
                                End Try

                                Return RemoveResult
                            End If
                        Else
                            Return "Must select a source device"
                        End If
                    End If
                End If
            End If

            Dim ResultMsg As String = ""
            Dim DestNode As Byte
            Dim DestDevRef As Integer

            Dim BadDevices As Boolean = False


            ' BadDevices collects validation failures: a source of 0 or a destination of 0. Any
            ' destination value starting with "-1" counts as HomeSeer.
            If IsNumeric(ThisSourceStr) = False Then BadDevices = True

            If Convert.ToInt32(ThisSourceStr) = 0 Then BadDevices = True

            ' DestDevRef holds the destination device ref, or -1 for HomeSeer, matching the "-1"
            ' dropdown value. A non-numeric value throws, and the outer catch returns the
            ' exception text.
            If ThisDestStr.Trim = "-1" Then
                DestDevRef = -1
            ElseIf ThisDestStr.StartsWith("-1") Then
                DestDevRef = -1
            Else
                DestDevRef = Convert.ToInt32(ThisDestStr)
            End If

            If DestDevRef = 0 Then
                BadDevices = True
            End If

            ' A valid pair is stored in destRef even when Add was not pressed, so the next page
            ' build preselects the destination and lists its endpoints. Such a post itself still
            ' returns the "Bad devices selected" message below.
            If BadDevices = False Then
                destRef = DestDevRef
            End If

            ' On the add path the source is resolved to its root. A HomeSeer destination uses node
            ' 0, while a device destination uses its Node_ID, which must be at least 1.
            If BadDevices = False And AddPressed = True Then

                Try
                    srcDev = DM.Device_Get(Convert.ToInt32(ThisSourceStr.Trim))
                Catch ex As Exception
                    Return "Could not find source device at reference ID " & ThisSourceStr
                End Try

                RootDev = Nothing

                If srcDev.PARENT = True Then
                    RootDev = srcDev
                Else
                    RootDev = srcDev.GetParent
                End If
                If RootDev Is Nothing Then
                    Return "Could not find parent for source device at reference ID " & ThisSourceStr
                End If

                If DestDevRef = -1 Then
                    DestNode = 0 'HomeSeer has a node ID of zero
                Else
                    Try
                        DestDev = DM.Device_Get(DestDevRef)
                    Catch ex As Exception
                        Return "Could not find the destination device at reference ID " & DestDevRef.ToString & IIf(thisDestEndPt > 0, ", Endpoint " & thisDestEndPt.ToString, "")
                    End Try
                    DestNode = DestDev.Node_ID

                    If DestNode < 1 Then
                        Return "Could not find the destination device at Node ID " & DestNode.ToString
                    End If
                End If


                ' A group of 0, whether missing or unparsable, is refused before any command is
                ' sent.
                If thisGroup < 1 Then Return "Error - To add an association, a group number is required. Make sure your device supports association groups."

                ResultMsg = ""

                If DestNode > 0 Then
                    Dim destANE As Class_NoObfuscation.AssNodeEnd = Nothing

                    ' GetDestANE supplies the destination's node and endpoint pair. An endpoint
                    ' chosen in the form replaces that endpoint, while 0 keeps the supplied one.
                    destANE = ZWave_Utils.GetDestANE(DestDev)
                    If thisDestEndPt > 0 Then
                        destANE.Endpoint = thisDestEndPt
                    End If
                    ' The set is sent through the root's API with the source device, and the
                    ' returned text is embedded in the result message.
                    SetResult = RootDev.API(Net:=Nothing).App.ASSOCIATION_ASSOCIATION_SET(srcDev, destANE, thisGroup, False)

                    ResultMsg = "Associate " & DeviceName(srcDev) & "<br>" & vbCrLf & " with " & DeviceName(DestDev) & IIf(thisDestEndPt > 0, " at Endpoint " & thisDestEndPt.ToString, "") & "<br>" & vbCrLf & " at group " & thisGroup.ToString & "<br>" & vbCrLf & "Result: " & SetResult
                    Try
                        If RootDev.API(Net:=Nothing).gZWave.IsListener(RootDev) And RootDev.API(Net:=Nothing).gZWave.IsFLiRS(RootDev) = False Then
                            RootDev.API(Net:=Nothing).App.ASSOCIATION_ASSOCIATION_GET_All_Associations(RootDev, False)
                        End If
                    Catch ex As Exception
                    End Try
                    ' A result starting with ERROR queues an ASSOCIATION_SET item on the root's
                    ' wake-up queue, creating the queue on first use. The item holds the same
                    ' destination, source node ID and group. The message tells the user the
                    ' command has been queued and will be set when the device wakes up.
                    If SetResult.StartsWith("ERROR") Then
                        If RootDev.ZWRoot.WakeUp_CQ Is Nothing Then RootDev.ZWRoot.WakeUp_CQ = New Queue
                        Dim wq As New clsWakeUp_Queue_Item
                        wq.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.ASSOCIATION_SET
                        wq.assoc_dest = destANE
                        wq.assoc_source = srcDev.Node_ID
                        wq.assoc_group = thisGroup
                        RootDev.ZWRoot.WakeUp_CQ.Enqueue(wq)
                        ResultMsg &= " (Command has been queued and will be set when device wakes up)"
                    End If

                    Return ResultMsg
                ElseIf DestNode = 0 Then
                    ' For a HomeSeer destination, the add uses the HomeSeer-specific call with the
                    ' chosen endpoint. Unlike device destinations, an error result here is not
                    ' queued for wake-up.
                    SetResult = RootDev.API(Net:=Nothing).App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(srcDev, thisGroup, False, thisDestEndPt)
                    ResultMsg = "Associate " & DeviceName(srcDev) & "<br>" & vbCrLf & " with HomeSeer " & IIf(thisDestEndPt > 0, "at Endpoint " & thisDestEndPt.ToString, "") & "<br>" & vbCrLf & " at group " & thisGroup.ToString & "<br>" & vbCrLf & "Result: " & SetResult
                    Try
                        If RootDev.API(Net:=Nothing).gZWave.IsListener(RootDev) And RootDev.API(Net:=Nothing).gZWave.IsFLiRS(RootDev) = False Then
                            RootDev.API(Net:=Nothing).App.ASSOCIATION_ASSOCIATION_GET_All_Associations(RootDev, False)
                        End If
                    Catch ex As Exception
                    End Try
                    Return ResultMsg
                End If


            Else
                ' Reached for invalid devices and also for valid posts that were not an add, such
                ' as a post that only chose a destination.
                Return "Bad devices selected. To add an association, select a source, destination, and group."
            End If

        Catch ex As Exception
            ' Conversion failures and any other exception return their message after this prefix
            ' instead of propagating to the caller.
            Return "Exception in Post for Associations[]:" & ex.Message
        End Try

        Return ""


    End Function

    ''' <summary>
    ''' Hands posts straight to the base page builder; association posts are handled by
    ''' Manage_ZWave_Ass_Post, which this method does not call.
    ''' </summary>
    Public Overrides Function postBackProc(page As String, data As String, user As String, userRights As Integer) As String
        Return MyBase.postBackProc(page, data, user, userRights)
    End Function
    ''' <summary>
    ''' Build the Association Page.
    ''' </summary>
    ''' <param name="pageName">Name of the page you want to create.</param>
    ''' <param name="user">Current user on the web.</param>
    ''' <param name="queryString">Query string provided by web server.</param>
    Public Function GetPagePlugin(ByVal pageName As String, ByVal user As String, ByVal userRights As Integer, ByVal queryString As String) As String
        ' All parameters are ignored; the page content comes entirely from the base BuildPage.
        Return MyBase.BuildPage()
    End Function
End Class

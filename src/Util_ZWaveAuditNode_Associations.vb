' Persists settings through the hs host object, turns command class enum names into display names,
' decides whether a node's cached association data is stale, removes associations that point at
' the wrong controller interface, and builds an HTML audit report for a node. Both association
' routines first resolve the parent device, because association data and classes are read from the
' parent's ZWRoot. Remove_Wrong_Interface_Node_Associations calls Associations_Need_Updating for
' every group to choose between cached group data and live queries. ZWave_Audit_Node writes each
' report line through WriteTerm into one shared StringBuilder and returns it as a string.
Option Strict Off
Option Explicit On

Imports System.Text
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports System.Collections.Generic
Imports HomeSeerAPI
Imports Scheduler
Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses
Imports System.Text.RegularExpressions

Partial Module Util

#Region "Main_Util"

#Region "Small_Main_Util_Functions"

    ''' <summary>
    ''' Returns True only when every step succeeds: the section and key are usable, hs exists, the
    ''' save does not throw, and the target file exists afterwards.
    ''' </summary>
    Friend Function SaveINISetting(ByVal Section As String, ByVal Key As String, ByVal Value As String, Optional ByVal Filename As String = "") As Boolean

        ' A Nothing or whitespace-only filename falls back to Z-Wave.ini, so callers can leave the
        ' argument out.
        If Filename Is Nothing Then
            Filename = "Z-Wave.ini"
        Else
            If String.IsNullOrEmpty(Filename.Trim) Then
                Filename = "Z-Wave.ini"
            End If
        End If

        ' When the target file is missing, the Config folder under gExePath is created first. Any
        ' failure here is swallowed, so a folder that could not be made only shows up later as a
        ' False result from the existence check.
        Try
            If Not IO.File.Exists(FixPath(Filename)) Then
                If Not IO.Directory.Exists(FixPath(gExePath & "\Config")) Then
                    IO.Directory.CreateDirectory(FixPath(gExePath & "\Config"))
                End If
            End If
        Catch ex As Exception

        End Try

        ' A null or blank section or key returns False before anything is written. A null value is
        ' stored as an empty string instead of being rejected.
        If Section Is Nothing Then
            Return False
        Else
            If Key Is Nothing Then
                Return False
            Else
                If String.IsNullOrEmpty(Section.Trim) Then
                    Return False
                Else
                    If String.IsNullOrEmpty(Key.Trim) Then
                        Return False
                    End If
                End If
            End If
        End If

        If Value Is Nothing Then Value = ""

        If hs Is Nothing Then
            Return False
        End If

        ' An exception from the host save becomes a False result rather than reaching the caller.
        Try
            hs.SaveINISetting(Section, Key, Value, Filename)
        Catch ex As Exception
            Return False
        End Try

        ' A save that raised no error still counts as failed if the file is absent afterwards,
        ' checked through the same FixPath mapping as above.
        If Not IO.File.Exists(FixPath(Filename)) Then
            Return False
        End If
        Return True

    End Function

    Friend Function CreateHomeSeerDevice(ByVal Name As String) As Integer
        ' Hands out the next value of the module-level counter ref. Each call raises it by one and
        ' returns the new value.
        ref += 1
        Return ref
    End Function

    'Just a little function so we can deal with the issue of multiple command classes containing the same command, since the names of the command class get pushed out in the enum name
    Friend Function CleanZWCommandClass(ByVal ZWCC As Zensys.ZWave.CommandClasses.Types) As String
        Dim s As String = ""

        ' The obsolete and the current notification enum members map to one name, so both display
        ' the same way.
        If ZWCC = Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_NOTIFICATION_OBSOLETE Or ZWCC = Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_NOTIFICATION Then
            s = "COMMAND_CLASS_NOTIFICATION"
        Else
            s = ZWCC.ToString
        End If

        ' Any value whose name lacks COMMAND_CLASS returns "Unknown". This includes an undefined
        ' enum value, whose ToString is just its number.
        If Not s.Contains("COMMAND_CLASS") Then Return "Unknown"

        ' The thermostat prefix is stripped before the general prefix. In the other order,
        ' COMMAND_CLASS_THERMOSTAT_MODE would leave THERMOSTAT_MODE instead of MODE.
        s = Replace(s, "COMMAND_CLASS_THERMOSTAT_", "", 1, -1, vbBinaryCompare)
        s = Replace(s, "COMMAND_CLASS_", "", 1, -1, vbBinaryCompare)
        s = Replace(s, "SCENE_CONTROLLER_CONF", "SCENE_CONTROLLER", 1, -1, vbBinaryCompare)

        ' Version suffixes _V1 to _V9 are removed so that versioned members share one name. For
        ' example, ASSOCIATION_V2 becomes ASSOCIATION.
        If s.Contains("_V") Then
            s = Replace(s, "_V1", "", 1, -1, vbBinaryCompare)
            s = Replace(s, "_V2", "", 1, -1, vbBinaryCompare)
            s = Replace(s, "_V3", "", 1, -1, vbBinaryCompare)
            s = Replace(s, "_V4", "", 1, -1, vbBinaryCompare)
            s = Replace(s, "_V5", "", 1, -1, vbBinaryCompare)
            s = Replace(s, "_V6", "", 1, -1, vbBinaryCompare)
            s = Replace(s, "_V7", "", 1, -1, vbBinaryCompare)
            s = Replace(s, "_V8", "", 1, -1, vbBinaryCompare)
            s = Replace(s, "_V9", "", 1, -1, vbBinaryCompare)
        End If

        ' Worked example: COMMAND_CLASS_MULTI_CHANNEL_ASSOCIATION_V2 becomes
        ' MULTI_CHANNEL_ASSOCIATION, then MULTI CHANNEL ASSOCIATION, then "Multi Channel
        ' Association" after proper-casing.
        s = Replace(s, "_", " ", 1, -1, vbBinaryCompare)

        s = StrConv(s, VbStrConv.ProperCase)

        Return s

    End Function

    ''' <summary>
    ''' Returns True when the cached association data for Group cannot be relied on and should be
    ''' fetched again. Returns False when the node cannot hold associations at all, or when its data
    ''' was modified less than 20 minutes ago.
    ''' </summary>
    Friend Function Associations_Need_Updating(ByRef zdx As clsZWaveDevice, ByVal Group As Byte) As Boolean

        Dim zd As clsZWaveDevice = Nothing
        ' A missing device, parent or ZWData is treated as stale (True), so callers fall back to
        ' querying the node.
        If zdx Is Nothing Then Return True

        If zdx.PARENT Then
            zd = zdx
        Else
            zd = zdx.GetParent
        End If
        If zd Is Nothing Then Return True

        If zd.ZWData Is Nothing Then Return True

        ' Nodes without either association class return False, because there is nothing to
        ' refresh.
        If zd.ZWRoot.CheckClass(Types.COMMAND_CLASS_ASSOCIATION_V2) Or zd.ZWRoot.CheckClass(Types.COMMAND_CLASS_MULTI_CHANNEL_ASSOCIATION_V2) Then
            'OK, we can work with this one
        Else
            'can't have associations on the node anyway
            Return False
        End If

        ' No association object, a reported group count of zero, group limits not yet fetched, or
        ' a group missing from AssGroupList each mean the cache is incomplete.
        If zd.ZWRoot.Associations Is Nothing Then Return True

        If zd.ZWRoot.Associations.Num_Ass_Groups_Reported = 0 Then Return True

        If Not zd.ZWRoot.Got_Assoc_Group_Limits Then Return True

        If Not zd.ZWRoot.Associations.AssGroupList.Contains(Group) Then Return True

        ' Comparing with Nothing tests against the default DateTime value, which means the data
        ' has never been stamped.
        If zd.ZWRoot.Associations.Last_Modified = Nothing Then Return True

        ' Worked example: data modified 19 minutes ago gives 19 < 20.0000001, so False (fresh).
        ' Data modified 25 minutes ago falls through to True. The tiny fraction keeps exactly 20
        ' minutes counted as fresh.
        If DateTime.Now.Subtract(zd.ZWRoot.Associations.Last_Modified).TotalMinutes < 20.0000001 Then Return False
        Return True

    End Function

    ''' <summary>
    ''' Finds controller-interface nodes in the parent's association groups, keeps the one interface
    ''' the node should report to, and sends remove commands for the rest. Every error is logged
    ''' rather than thrown.
    ''' </summary>
    Friend Sub Remove_Wrong_Interface_Node_Associations(ByRef zd As clsZWaveDevice)

        Try
            If zd Is Nothing Then Exit Sub
            If zd.API() Is Nothing Then Exit Sub
            If zd.API.MyNetwork Is Nothing Then Exit Sub
            If zd.API.MyNetwork.gZWave Is Nothing Then Exit Sub

            Dim ZD_Parent As clsZWaveDevice = Nothing
            If zd.PARENT Then
                ZD_Parent = zd
            Else
                ZD_Parent = zd.GetParent
            End If
            If ZD_Parent Is Nothing Then Exit Sub

            ' Only parents supporting association or multi-channel association are processed.
            If ZD_Parent.ZWRoot.CheckClass(Types.COMMAND_CLASS_ASSOCIATION_V2) Then
                'ok
            Else
                If ZD_Parent.ZWRoot.CheckClass(Types.COMMAND_CLASS_MULTI_CHANNEL_ASSOCIATION_V2) Then
                    'ok
                Else
                    Exit Sub
                End If
            End If

            Dim Wrong_Associations As New List(Of Class_NoObfuscation.AssNodeEnd)
            Dim Ass_Node_End As Class_NoObfuscation.AssNodeEnd = Nothing
            Dim x As ZW_ConstantsEnums.Get_Associations_Return
            ' A group count below 1 is first filled in through XDS_Get_Assoc_Groups_Count, so the
            ' freshness check and loops below have groups to work on.
            If ZD_Parent.ZWRoot.Associations.Num_Ass_Groups_Reported < 1 Then ZD_Parent.ZWRoot.Associations.Num_Ass_Groups_Reported = ZD_Parent.API.App.XDS_Get_Assoc_Groups_Count(ZD_Parent, False)

            ' updated_check becomes True only when every group in AssGroupList is fresh. Example:
            ' with 3 groups of which 2 are fresh, ag_updated is 2, not 3, so every group is
            ' queried live. With a count of 0 it stays False.
            Dim updated_check As Boolean = False
            If ZD_Parent.ZWRoot.Associations.Num_Ass_Groups_Reported > 0 Then
                Dim ag_len As Integer = ZD_Parent.ZWRoot.Associations.AssGroupList.Length
                Dim ag_updated As Integer = 0
                For Each grp_ass As Byte In ZD_Parent.ZWRoot.Associations.AssGroupList
                    If Associations_Need_Updating(ZD_Parent, grp_ass) = False Then
                        ag_updated = ag_updated + 1
                    End If
                Next
                If ag_updated = ag_len Then updated_check = True
            End If

            For Each grp_ag As Byte In ZD_Parent.ZWRoot.Associations.AssGroupList
                ' Resetting x clears every field, so a previous group's NodeList or Success cannot
                ' leak into a group that is filled from the cache.
                x = Nothing
                If updated_check Then
                    x.Success = True
                    x.GroupID = grp_ag
                    x.MaxNodes = ZD_Parent.ZWRoot.Associations.Item(grp_ag).MaxThisGroup
                    x.NodeList = ZD_Parent.ZWRoot.Associations.Item(grp_ag).Associations.ToArray()
                Else
                    ' Live query; the multi-channel flag is passed when the parent supports
                    ' multi-channel association.
                    x = ZD_Parent.API.App.ASSOCIATION_ASSOCIATIONS_GET(ZD_Parent, grp_ag, ZD_Parent.ZWRoot.CheckClass(Types.COMMAND_CLASS_MULTI_CHANNEL_ASSOCIATION_V2))
                End If
                If x.Success Then
                    If x.NodeList IsNot Nothing Then
                        If x.NodeList.Length > 0 Then
                            For i As Integer = 0 To x.NodeList.Length - 1
                                Ass_Node_End = x.NodeList(i)
                                ' Only valid node IDs that are controller interfaces are
                                ' collected. The endpoint recorded is zd's CommandClass_Instance,
                                ' not the endpoint reported in the group. Duplicates are skipped
                                ' because Contains compares node and endpoint values.
                                If ValidNode(Ass_Node_End.Node) Then
                                    If ZD_Parent.API.gZWave.IsControllerInterface(Ass_Node_End.Node) Then
                                        Dim aen As New Class_NoObfuscation.AssNodeEnd
                                        aen.Node = Ass_Node_End.Node
                                        If zd.ZWData.CommandClass_Instance > 0 Then
                                            aen.Endpoint = zd.ZWData.CommandClass_Instance
                                        End If
                                        If Not Wrong_Associations.Contains(aen) Then
                                            Wrong_Associations.Add(aen)
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
            Next

            ' The interface the node should keep is the remote interface mapped to the parent's
            ' node ID when that ID is valid. Otherwise it is the main controller node. That entry,
            ' built with the same endpoint rule, is dropped from the removal list.
            If Wrong_Associations.Count > 0 Then
                If ZD_Parent.ZWRoot IsNot Nothing Then
                    Dim Valid_Ass_Node As Byte = 255
                    If ValidNode(ZD_Parent.API.MyNetwork.Remote_Interface_ID(ZD_Parent.Node_ID)) Then
                        Valid_Ass_Node = ZD_Parent.API.MyNetwork.Remote_Interface_ID(ZD_Parent.Node_ID)
                    Else
                        Valid_Ass_Node = ZD_Parent.API.gZWave.ZWMain.CTRL_Node
                    End If
                    Ass_Node_End = Nothing
                    Ass_Node_End.Node = Valid_Ass_Node
                    If zd.ZWData.CommandClass_Instance > 0 Then
                        Ass_Node_End.Endpoint = zd.ZWData.CommandClass_Instance
                    End If
                    If Wrong_Associations.Contains(Ass_Node_End) Then Wrong_Associations.Remove(Ass_Node_End)
                End If
            End If

            ' If only the correct interface was found, no remove command is sent.
            If Wrong_Associations.Count < 1 Then Exit Sub

            If ZD_Parent.ZWRoot.Associations.Num_Ass_Groups_Reported > 0 Then
                If ZD_Parent.ZWRoot.Associations.AssGroupList IsNot Nothing Then
                    ' This pass walks the associations stored on the parent, not the query results
                    ' above. A stored entry is removed only when both its node and its endpoint
                    ' equal a collected entry.
                    For Each ZD_Ass_Grp As Byte In ZD_Parent.ZWRoot.Associations.AssGroupList
                        If ZD_Parent.ZWRoot.Associations.AssGroup_GetAssociationCount(ZD_Ass_Grp) > 0 Then
                            For Each Grp_Node_End As Class_NoObfuscation.AssNodeEnd In ZD_Parent.ZWRoot.Associations.AssGroup_GetAssociations(ZD_Ass_Grp)
                                If Wrong_Associations.Contains(Grp_Node_End) Then
                                    ' An endpoint device on a multi-channel parent is removed with
                                    ' a node-and-endpoint list through the multi-channel command.
                                    ' Every other case removes by node ID alone through the plain
                                    ' association command.
                                    If zd.ZWData.CommandClass_Instance > 0 AndAlso ZD_Parent.ZWRoot.CheckClass(Types.COMMAND_CLASS_MULTI_CHANNEL_ASSOCIATION_V2) Then
                                        LogWarning("Removing Z-Wave controller node " & Grp_Node_End.Node.ToString & " from association group " & ZD_Ass_Grp.ToString & " for " & DeviceName(zd))
                                        Dim nodelist(0) As Class_NoObfuscation.AssNodeEnd
                                        nodelist(0).Node = Grp_Node_End.Node
                                        nodelist(0).Endpoint = zd.ZWData.CommandClass_Instance
                                        Dim err As String = ""
                                        ZD_Parent.API.App.MULTI_CHANNEL_ASSOCIATION_ASSOCIATION_REMOVE(ZD_Parent, ZD_Ass_Grp, nodelist, err)
                                    Else
                                        LogWarning("Removing Z-Wave controller node " & Grp_Node_End.Node.ToString & " from association group " & ZD_Ass_Grp.ToString & " for " & DeviceName(zd))
                                        Dim nodelist(0) As Byte
                                        nodelist(0) = Grp_Node_End.Node
                                        Dim err As String = ""
                                        ZD_Parent.API.App.ASSOCIATION_ASSOCIATION_REMOVE(ZD_Parent, ZD_Ass_Grp, nodelist, err)
                                    End If
                                End If
                            Next
                        End If
                    Next
                End If
            End If

        Catch ex As Exception
            ' Removals already sent before an exception are not undone; the exception is only
            ' logged.
            LogError("Error - exception in Remove Wrong Interface Node: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Appends one HTML line to BUP. Leading whitespace becomes non-breaking spaces so HTML does
    ''' not collapse it, an optional font color wraps the text, and a line break follows unless
    ''' NoNewLine is set.
    ''' </summary>
    Private Sub WriteTerm(ByVal Text As String, ByRef BUP As StringBuilder, Optional ByVal Color As String = "", Optional ByVal NoNewLine As Boolean = False)

        If BUP Is Nothing Then Exit Sub
        If Color Is Nothing Then Color = ""
        If Text Is Nothing Then Text = ""

        ' Worked example: "   abc" has length 6 and trimmed length 3. So AddNBSP(3) is appended,
        ' followed by "abc".
        If Not Text.TrimStart.Length = Text.Length Then
            Dim NumNbsp As Integer = 0
            NumNbsp = Text.Length - Text.TrimStart.Length
            If NumNbsp > 0 Then
                BUP.Append(AddNBSP(NumNbsp))
                Text = Text.TrimStart
            End If
        End If

        ' A blank or whitespace-only color writes the text unwrapped.
        If Not String.IsNullOrEmpty(Color.Trim) Then
            BUP.Append(HTML_StartFont(Color))
            BUP.Append(Text)
            BUP.Append("</font>")
        Else
            BUP.Append(Text)
        End If
        If Not NoNewLine Then
            BUP.Append("<br>" & vbCrLf)
        End If

    End Sub

    ''' <summary>
    ''' Builds an HTML report on one node in sections: a send test, a two-way query, neighbor rating
    ''' and list, association groups with interface checks, and scene controller data. Early exits
    ''' and jumps still return whatever text was gathered up to that point.
    ''' </summary>
    Friend Function ZWave_Audit_Node(ByRef zd As clsZWaveDevice) As String

        If zd Is Nothing Then Return "Z-Wave device passed to the Audit function was NOTHING."
        Dim sb As New StringBuilder
        Dim result As Boolean = False
        Dim Result_String As String = ""
        Dim neighbor As String = ""
        Dim foundNeighbors As Boolean = False
        Dim zNetwork As clsZWNetwork_V3dot0 = Nothing
        Dim ZD_Parent As clsZWaveDevice = Nothing

        ' Association checks use the parent device, while the send test, listener checks and
        ' neighbor checks use zd itself.
        If zd.PARENT Then
            ZD_Parent = zd
        Else
            ZD_Parent = zd.GetParent
        End If
        If ZD_Parent Is Nothing Then Return "Could not find Parent for Z-Wave device passed to the Audit function."

        sb.Append("<br>" & vbCrLf)
        sb.Append(HTML_StartFont("#000080") & "<b>")
        sb.Append("Auditing node " & zd.Node_ID.ToString & " (" & DeviceName(zd) & ") ..." & "<br>" & vbCrLf)
        sb.Append("</b></font>")
        sb.Append("<br>" & vbCrLf)

        Try
            ' An invalid node or home ID ends the audit after the heading with a one-line reason.
            If InvalidNode(zd.Node_ID) Then
                sb.Append(DeviceName(zd) & " has an invalid Node ID so it cannot be audited." & "<br>" & vbCrLf)
                Return sb.ToString
            End If

            If ValidHomeID(zd.HomeIDRaw) Then
                'OK
            Else
                sb.Append(DeviceName(zd) & " has an invalid Home ID (network) so it cannot be audited." & "<br>" & vbCrLf)
                Return sb.ToString
            End If

            ' A lookup that throws is handled the same way as a network that was not found.
            Try
                zNetwork = DM.Network_Get_30(zd.HomeID)
            Catch ex As Exception
                zNetwork = Nothing
            End Try

            If zNetwork Is Nothing Then
                sb.Append(DeviceName(zd) & " cannot be audited because its Z-Wave Network (" & zd.HomeID & ") could not be found." & "<br>" & vbCrLf)
                Return sb.ToString
            End If

            result = False
            ' Both branches send the same no-operation frame. Only the failure wording differs: a
            ' non-listening node may be asleep, so its failure is not shown in red.
            If zNetwork.gZWave.IsListener(zd) Then
                result = zd.API.App.NO_OPERATION_NO_OPERATION_SET(zd.Node_ID, True)
                If result Then
                    WriteTerm("HomeSeer was able to send a frame to the node.", sb)
                Else
                    WriteTerm("HomeSeer was NOT able to send a frame to the node.", sb, "#FF0000")
                End If
            Else
                result = zd.API.App.NO_OPERATION_NO_OPERATION_SET(zd.Node_ID, True)
                If result Then
                    WriteTerm("HomeSeer was able to send a frame to the node.", sb)
                Else
                    WriteTerm("HomeSeer was not able to send a frame to the node because it is a non-listening node and " & _
                              "may be asleep.", sb)
                End If
            End If

            ' The first applicable method, in this order, tests two-way traffic. Non-listening
            ' nodes are skipped, then manufacturer data, then version data (a _ZWave of 0 counts
            ' as no reply), then association group 1 on the parent. A node whose BasicType is 3 is
            ' reported as a device node.
            Dim wayStr As String = ""
            result = False
            If Not zNetwork.gZWave.IsListener(zd) Then
                wayStr = "None - Non-Listening Node"
                result = False
            ElseIf zd.ZWRoot.CheckClass(Types.COMMAND_CLASS_MANUFACTURER_SPECIFIC) Then
                wayStr = "MFG Information"
                result = zd.API.App.MANUFACTURER_SPECIFIC_MANUFACTURER_SPECIFIC_GET_Boolean(zd.Node_ID)
            ElseIf zd.ZWRoot.CheckClass(Types.COMMAND_CLASS_VERSION) Then
                wayStr = "Version Information"
                Dim vers As Class_NoObfuscation.ZWaveVersionInfo = zd.API.App.VERSION_VERSION_GET_Real(zd, False)
                If vers._ZWave = 0.0 Then
                    result = False
                Else
                    result = True
                End If
            ElseIf ZD_Parent.ZWRoot.CheckClass(Types.COMMAND_CLASS_ASSOCIATION_V2) Then
                wayStr = "Association Information"
                result = ZD_Parent.API.App.ASSOCIATION_ASSOCIATIONS_GET(ZD_Parent, 1, False).Success
            ElseIf ZD_Parent.ZWRoot.CheckClass(Types.COMMAND_CLASS_MULTI_CHANNEL_ASSOCIATION_V2) Then
                wayStr = "Association Information"
                result = ZD_Parent.API.App.ASSOCIATION_ASSOCIATIONS_GET(ZD_Parent, 1, True).Success
            ElseIf (zNetwork.gZWave.ZWMain IsNot Nothing) AndAlso (zNetwork.gZWave.ZWMain.LocalRoot(zd.Node_ID) IsNot Nothing) AndAlso
                (zNetwork.gZWave.ZWMain.LocalRoot(zd.Node_ID).BasicType = 3S) Then
                wayStr = "None - Device Node"
                result = False
            Else
                wayStr = "None"
                result = False
            End If

            ' A failed query for a non-listening node, or a failed real query, jumps to nextPart.
            ' This skips the neighbor, association and scene sections and the closing "Finished!"
            ' text. The device-node and "none" cases continue with the rest of the audit.
            If result Then
                WriteTerm("HomeSeer was able to query the node and receive information back from it.", sb)
            Else
                If String.IsNullOrEmpty(wayStr) Then
                    WriteTerm("HomeSeer encountered an error in attempting to transmit and receive from the node.", sb, "#FF0000")
                    GoTo nextPart
                ElseIf wayStr.ToLower.Contains("non-listening node") Then
                    WriteTerm("HomeSeer cannot test two-way communication with the node because it is a non-listening node.", sb)
                    GoTo nextPart
                ElseIf wayStr.ToLower.Contains("device node") Then
                    WriteTerm("HomeSeer could not find a command class that should have returned " & _
                              "information from the node, so node routing could not be tested - the node is a slave.", sb, "#FF0000")
                ElseIf wayStr.ToLower.Trim = "none" Then
                    WriteTerm("HomeSeer could not find a command class that should have returned " & _
                              "information from the node, so node routing could not be tested.", sb, "#FF0000")
                Else
                    WriteTerm("HomeSeer attempted two-way communication with the node to test routing and was NOT successful " & _
                              "- method used: " & wayStr, sb, "#FF0000")
                    GoTo nextPart
                End If
            End If

            Dim NeighborRating As New ZW_ConstantsEnums.strNeighbor_Rating
            Dim numNeighbors As Integer = 0
            Dim numNeighborsString As String = ""
            ' Nodes whose BasicType is Controller or ControllerStatic get a not-applicable rating,
            ' and their neighbor list is skipped.
            If zNetwork.gZWave IsNot Nothing AndAlso zNetwork.gZWave.ZWMain IsNot Nothing AndAlso _
            zNetwork.gZWave.ZWMain.LocalRoot(zd.Node_ID) IsNot Nothing AndAlso _
            (zNetwork.gZWave.ZWMain.LocalRoot(zd.Node_ID).BasicType = eBasicNodeType.Controller OrElse _
            zNetwork.gZWave.ZWMain.LocalRoot(zd.Node_ID).BasicType = eBasicNodeType.ControllerStatic) Then
                numNeighborsString = "Neighbor Information is not Applicable for this node type."
                WriteTerm("The node's neighbor rating is: " & numNeighborsString, sb)
            Else

                Try
                    numNeighbors = 0
                    ' If the rating call throws, the rating is set to Unknown and the count to -1.
                    ' A rating outside the four handled cases prints no rating line.
                    NeighborRating = Neighbor_Count_Rating(zd, numNeighbors)
                Catch ex As Exception
                    numNeighbors = -1
                    NeighborRating.Rating = ZW_ConstantsEnums.eNeighbor_Rating.Unknown
                End Try
                Select Case NeighborRating.Rating
                    Case ZW_ConstantsEnums.eNeighbor_Rating.Unknown
                        numNeighborsString = "Unknown"
                        WriteTerm("The node's neighbor rating is: " & numNeighborsString, sb, "#FF0000")
                    Case ZW_ConstantsEnums.eNeighbor_Rating.Poor
                        numNeighborsString = "Poor"
                        WriteTerm("The node's neighbor rating is: " & numNeighborsString & " with " & numNeighbors.ToString & _
                                  IIf(numNeighbors = 1, " neighbor.", " neighbors."), sb, "#FF0000")
                    Case ZW_ConstantsEnums.eNeighbor_Rating.Acceptable
                        numNeighborsString = "Acceptable"
                        WriteTerm("The node's neighbor rating is: " & numNeighborsString & " with " & numNeighbors.ToString & _
                                  IIf(numNeighbors = 1, " neighbor.", " neighbors."), sb)
                    Case ZW_ConstantsEnums.eNeighbor_Rating.Excellent
                        numNeighborsString = "Excellent"
                        WriteTerm("The node's neighbor rating is: " & numNeighborsString & " with " & numNeighbors.ToString & _
                                  IIf(numNeighbors = 1, " neighbor.", " neighbors."), sb)

                End Select

                foundNeighbors = False
                Dim neighbors() As Byte = Nothing
                ' A null or empty neighbor list prints nothing. Each valid neighbor is resolved to
                ' a name, and the heading is written once before the first resolved name. Names
                ' marked INVALID/MISSING are shown in red and the rest in green.
                neighbors = zd.API.App.Get_Neighbor_List_Array(zd)
                If neighbors Is Nothing Then
                    'can't get the neighbor list
                Else
                    If neighbors.Count() < 1 Then
                        'List empty
                    Else
                        For Each b As Byte In neighbors
                            If ValidNode(b) Then
                                neighbor = ""
                                neighbor = zNetwork.gZWave.Get_ZWave_Node_Reference(b)
                                If Not String.IsNullOrEmpty(neighbor) Then
                                    If Not foundNeighbors Then
                                        WriteTerm("Neighboring nodes to " & DeviceName(zd) & ":", sb)
                                        foundNeighbors = True
                                    End If
                                    If neighbor.ToUpper.Contains("INVALID/MISSING") Then
                                        WriteTerm(AddNBSP(6) & neighbor, sb, "#FF0000")
                                    Else
                                        WriteTerm(AddNBSP(6) & neighbor, sb, "#008000")
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
            End If

            ' Every reported group is queried live here rather than read from cache.
            ' foundNeighbors is reused as a per-group flag so that each group heading prints once.
            If ZD_Parent.ZWRoot.CheckClass(Types.COMMAND_CLASS_ASSOCIATION_V2) Or ZD_Parent.ZWRoot.CheckClass(Types.COMMAND_CLASS_MULTI_CHANNEL_ASSOCIATION_V2) Then
                Dim Ass_Node_End As Class_NoObfuscation.AssNodeEnd = Nothing
                Dim found_atleast_one_ass As Boolean = False
                Dim Ass_backup As ZW_ConstantsEnums.Get_Associations_Return
                WriteTerm("This node supports associations on the following groups:", sb)
                Dim ctrl_node_as_ass As New List(Of Byte)

                If ZD_Parent.ZWRoot.Associations.Num_Ass_Groups_Reported > 0 Then
                    If ZD_Parent.ZWRoot.Associations.AssGroupList IsNot Nothing Then
                        For Each ZD_Ass_Grp As Byte In ZD_Parent.ZWRoot.Associations.AssGroupList
                            foundNeighbors = False
                            found_atleast_one_ass = False
                            Ass_backup = ZD_Parent.API.App.ASSOCIATION_ASSOCIATIONS_GET(ZD_Parent, ZD_Ass_Grp, ZD_Parent.ZWRoot.CheckClass(Types.COMMAND_CLASS_MULTI_CHANNEL_ASSOCIATION_V2))
                            If Ass_backup.Success AndAlso Ass_backup.NodeList IsNot Nothing AndAlso Ass_backup.NodeList.Length > 0 Then
                                For i As Integer = 0 To Ass_backup.NodeList.Length - 1
                                    Ass_Node_End = Ass_backup.NodeList(i)
                                    If ValidNode(Ass_Node_End.Node) Then
                                        ' Controller interfaces are recorded once each, whether or
                                        ' not their name resolves. They drive the interface
                                        ' warnings after the loop.
                                        If zNetwork.gZWave.IsControllerInterface(Ass_Node_End.Node) Then
                                            If Not ctrl_node_as_ass.Contains(Ass_Node_End.Node) Then ctrl_node_as_ass.Add(Ass_Node_End.Node)
                                        End If
                                        neighbor = ""
                                        neighbor = zNetwork.gZWave.Get_ZWave_Node_Reference(Ass_Node_End.Node)
                                        ' An endpoint above zero is appended to the name. For
                                        ' example, endpoint 2 adds " (EP 2)".
                                        If Not String.IsNullOrEmpty(neighbor) AndAlso Ass_Node_End.Endpoint > 0 Then
                                            neighbor = neighbor & " (EP " & Ass_Node_End.Endpoint.ToString & ")"
                                        End If
                                        If Not String.IsNullOrEmpty(neighbor) Then
                                            If Not foundNeighbors Then
                                                WriteTerm(AddNBSP(6) & "Group " & ZD_Ass_Grp.ToString & ":", sb)
                                                foundNeighbors = True
                                            End If
                                            found_atleast_one_ass = True

                                            If neighbor.ToUpper.Contains("INVALID/MISSING") Then
                                                WriteTerm(AddNBSP(12) & neighbor, sb, "#FF0000")
                                            Else
                                                WriteTerm(AddNBSP(12) & neighbor, sb, "#008000")
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                            ' A group whose query failed, or whose entries all failed to resolve,
                            ' is reported as having no associated nodes.
                            If Not found_atleast_one_ass Then
                                WriteTerm(AddNBSP(6) & "Group " & ZD_Ass_Grp.ToString & " - No nodes are associated to this group.", sb)
                            End If
                        Next
                    Else
                        WriteTerm(AddNBSP(6) & "Node is missing Association Groups information.", sb, "#FF0000")
                    End If
                Else
                    WriteTerm(AddNBSP(6) & "Node is missing Association Groups information.", sb, "#FF0000")
                End If
                ' The expected interface is chosen the same way as in the removal routine.
                ' Example: interfaces {5} with expected 1 warn only that the main interface is
                ' missing. Interfaces {1, 5} with expected 1 warn only about redundant traffic.
                If ctrl_node_as_ass.Count > 0 Then
                    If zd.ZWRoot IsNot Nothing Then
                        Dim Valid_Ass_Node As Byte = 255
                        If ValidNode(zNetwork.Remote_Interface_ID(zd.Node_ID)) Then
                            Valid_Ass_Node = zNetwork.Remote_Interface_ID(zd.Node_ID)
                        Else
                            Valid_Ass_Node = zNetwork.gZWave.ZWMain.CTRL_Node
                        End If
                        Dim ctrl_found As Boolean = False
                        If ctrl_node_as_ass.Contains(Valid_Ass_Node) Then ctrl_found = True
                        If ctrl_found = False Then
                            WriteTerm(AddNBSP(6) & "Node supports associations but is not associated with its main interface - " & _
                                      "if the node supports instant status notification, it may not be set up properly.", sb, "#D58000")
                            If ctrl_node_as_ass.Count > 1 Then
                                WriteTerm(AddNBSP(6) & "This node is associated with Z-Wave interfaces in the system which are " & _
                                          "not its primary interface, which may cause redundant and unnecessary Z-Wave traffic.", sb, "#D58000")

                            End If
                        Else
                            If ctrl_node_as_ass.Count > 1 Then
                                WriteTerm(AddNBSP(6) & "This node is associated with more than one Z-Wave interface in the system, " & _
                                          "which may cause redundant and unnecessary Z-Wave traffic.", sb, "#D58000")
                            End If
                        End If
                    End If
                End If
            End If

            ' Scene data is written straight into sb by LoadSceneControllerInfo_ForAudit. An
            ' exception there adds a red line, and the audit still finishes.
            If zd.ZWRoot.CheckClass(Types.COMMAND_CLASS_SCENE_CONTROLLER_CONF) Then
                WriteTerm("This node is a Scene Controller - Scene configuration information is as follows:", sb)
                Try
                    zNetwork.gZWave.LoadSceneControllerInfo_ForAudit(zd, sb, False)
                    WriteTerm(" ", sb)
                Catch ex As Exception
                    WriteTerm("Exception getting scene controller information for " & DeviceName(zd) & ": " & ex.Message, sb, "#FF0000")
                End Try
            End If

            ' This closing text is reached only when no jump to nextPart happened.
            sb.Append("<br>" & vbCrLf & vbCrLf)
            sb.Append("<b>" & vbCrLf)
            sb.Append("Finished!")
            sb.Append("</b>" & vbCrLf)
            sb.Append("<br>" & vbCrLf & vbCrLf)

' The label sits at the end of the Try block, so a jump here goes straight to returning the
' partial report.
nextPart:
        Catch ex As Exception
            ' An unexpected exception appends a red error after whatever was already written and
            ' logs it. The partial report is still returned.
            sb.Append("<br>" & vbCrLf & vbCrLf)
            sb.Append("<br>" & vbCrLf & vbCrLf)

            sb.Append(HTML_StartFont("#FF0000"))
            sb.Append("Error, exception creating Z-Wave network audit - cannot continue: ()=" & ex.Message)

            LogError("Exception creating Z-Wave network audit - cannot continue: ()=" & ex.Message)
            sb.Append("</font>")

            sb.Append("<br>" & vbCrLf & vbCrLf)

            sb.Append("<br>" & vbCrLf & vbCrLf)
        End Try

        Return sb.ToString

    End Function

#End Region

#End Region

End Module

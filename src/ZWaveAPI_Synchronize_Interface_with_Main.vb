' Copies the node table held by the network's MAIN Z-Wave interface into this secondary
' installer-library interface, then removes nodes that this interface still has but MAIN does not.
' Synchronize_This_Interface_with_Main first checks the preconditions. It then walks node IDs 1 to
' 232, writing MAIN's node information into this controller wherever the two differ, and after
' that walks the same range again to remove stale nodes. A soft reset and a controller re-read
' follow only if something was written. Results and progress go back through the caller's
' ControllerFunction, both as Result/ErrorString and as lines appended to Status.
' Find_New_Controller_Node separately scans a network for the first free node ID.
Imports Zensys.ZWave
Imports Zensys.ZWave.Enums
Imports Zensys.ZWave.ZWApi


Imports Zensys.ZWave.Devices
Imports Zensys.ZWave.Library
Imports Zensys.ZWave.Library.Command

Partial Friend Class ZWaveAPI

#Region "Members"

#Region "Main Interfaces"

#End Region

#Region "Controller Information"

    ' Track whether or not we have run the InitFull process.

#End Region

#Region "Sub Classes"

    ' List of Interface Local Root Nodes

#End Region

#End Region

#Region "Properties"

#Region "To Duplicate"

    ''' <summary>
    ''' Synchronizes this interface with the Main interface
    ''' </summary>
    ''' <returns>True upon success and false on failure.</returns>
    ''' <remarks></remarks>
    Friend Function Synchronize_This_Interface_with_Main(ByRef Res As ControllerFunction) As Boolean

        ' Without a result object there is nowhere to report, so the function fails silently;
        ' every later failure path sets Res.ErrorString and Res.Result = False before returning
        ' False.
        If Res Is Nothing Then Return False

        ' Main is set only after gZWave.ZWMain is confirmed non-null, and from then on it is the
        ' source of truth for every node comparison.
        Dim Main As ZWaveAPI = Nothing
        ' Becomes True once any node information is written to this controller; it alone decides
        ' whether the interface is soft-reset at the end.
        Dim NetInitReq As Boolean = False

        ' Reused for each serial request: node-info store, failed-node removal and capability
        ' query; WaitForFinish and Response are looked up by it.
        Dim key As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim Resp As Response_Frame_Object = Nothing

        ' Make sure we can actually do the thing
        If gZWave Is Nothing Then
            ' The guards run in this order because each later check dereferences the object
            ' validated by the earlier one (gZWave, then ZWMain, then Main.InitFull).
            Res.ErrorString = "Could not synchronize Z-Wave interface " & gFriendlyName & " (" & CTRL_Node.ToString & ") as the Z-Wave Class Object is invalid."
            Util.LogError(Res.ErrorString, Nothing, "")
            Res.Result = False
            Return False
        End If

        If gZWave.ZWMain Is Nothing Then
            Res.ErrorString = "Could not synchronize Z-Wave interface " & gFriendlyName & " (" & CTRL_Node.ToString & ") as the network's MAIN interface is invalid."
            Util.LogError(Res.ErrorString, Nothing, "")
            Res.Result = False
            Return False
        Else
            Main = gZWave.ZWMain
        End If

        If Not Main.InitFull Then
            Res.ErrorString = "Could not synchronize Z-Wave interface " & gFriendlyName & " (" & CTRL_Node.ToString & ") as the MAIN interface is not initialized."
            Util.LogError(Res.ErrorString, Nothing, "")
            Res.Result = False
            Return False
        End If

        ' Only installer-library controllers are accepted here; any other library type is rejected
        ' before any node is touched.
        If Not m_LibType = Zensys.ZWave.Enums.Libraries.InstallerLib Then
            Res.ErrorString = "Could not synchronize Z-Wave interface " & gFriendlyName & " (" & CTRL_Node.ToString & ") as the interface is not an installer library interface and cannot be modified outside of replication."
            Util.LogError(Res.ErrorString, Nothing, "")
            Res.Result = False
            Return False
        End If

        ' Both MAIN and this interface must have completed InitFull, since the node roots compared
        ' below are populated by that process.
        If Not InitFull Then
            Res.ErrorString = "Could not synchronize Z-Wave interface " & gFriendlyName & " (" & CTRL_Node.ToString & ") as the interface is not in an initialized state."
            Util.LogError(Res.ErrorString, Nothing, "")
            Res.Result = False
            Return False
        End If

        Dim MainNetwork As clsZWNetwork_V3dot0 = Nothing
        Try
            ' MyNetwork() is read from this instance; a throw is treated the same as a null result
            ' and ends the call with an error.
            MainNetwork = MyNetwork()
        Catch ex As Exception
            MainNetwork = Nothing
        End Try

        If MainNetwork Is Nothing Then
            Res.ErrorString = "Could not synchronize Z-Wave interface " & gFriendlyName & " (" & CTRL_Node.ToString & ") as the main network object could not be found."
            Util.LogError(Res.ErrorString, Nothing, "")
            Res.Result = False
            Return False
        End If

        ' Replaces a null friendly name with an empty string for the status and log messages built
        ' below.
        If gFriendlyName Is Nothing Then gFriendlyName = ""


        ' Main can be the same as this if this is the primary interface
        If Main.Equals(Me) Then
            ' Comparing an interface with itself would find no differences and could only remove
            ' nodes, so the primary interface is refused.
            Res.ErrorString = "Could not synchronize Z-Wave interface " & gFriendlyName & " (" & CTRL_Node.ToString & ") as it is the MAIN interface and cannot be synchronized with itself."
            Util.LogError(Res.ErrorString, Nothing, "")
            Res.Result = False
            Return False
        End If


        ' Set the information
        Dim ThisRoot As clsZWaveRoot_3dot0 = Nothing
        Dim changed As Boolean = False
        Dim Value As Integer = 0
        ' One Try covers the whole 1..232 pass; any exception not caught by an inner Try aborts
        ' synchronization and returns False.
        Try
            ' Set the information
            For ThisNodeId As Byte = 1 To 232

                ' Now set the information
                If ThisNodeId = CTRL_Node Then
                    ' This block runs only for this interface's own node ID when MAIN has no
                    ' existing root for it, so MAIN learns of this controller before the tables
                    ' are compared.
                    If Main.LocalRoot(ThisNodeId) Is Nothing OrElse
                            Not (Main.LocalRoot(ThisNodeId)).Exists Then
                        Dim Chg As clsZWaveRoot_3dot0 = Nothing
                        ' The candidate root is taken from Root first, then from LocalRoot, and
                        ' only if its BasicType is non-zero; if neither qualifies, the slot falls
                        ' through to the normal comparison.
                        If Root IsNot Nothing AndAlso Root.BasicType > 0 Then
                            Chg = Root
                        ElseIf LocalRoot(ThisNodeId) IsNot Nothing AndAlso LocalRoot(ThisNodeId).BasicType > 0 Then
                            Chg = LocalRoot(ThisNodeId)
                        End If
                        If Chg IsNot Nothing Then
                            ' Synchronize it with the other interface.
                            If Main.Add_Node_to_Installer_Interface(Chg) Then
                                ' On success MAIN's table is updated directly and the jump to
                                ' ContinueWith skips the comparison and store step for this slot.
                                Main.LocalRoot(ThisNodeId) = Chg
                                GoTo ContinueWith
                            Else
                                Try
                                    ' A failed add is retried exactly once after a soft reset of
                                    ' MAIN, waiting SOFT_RESET_TIME plus one more second so MAIN
                                    ' is ready before the retry.
                                    Main.FUNC_ID_SERIAL_API_SOFT_RESET()
                                    Util.DoWait(Main.SOFT_RESET_TIME)
                                    Util.DoWait(1000)
                                    If Main.Add_Node_to_Installer_Interface(Chg) Then
                                        Main.LocalRoot(ThisNodeId) = Chg
                                        GoTo ContinueWith
                                    Else
                                        ' A second failure, or an exception during the reset and
                                        ' retry, aborts the whole synchronization rather than
                                        ' moving on.
                                        Res.ErrorString = "Could not synchronize Z-Wave interface " & gFriendlyName & " (" & CTRL_Node.ToString & ") as the node for this interface could not be added to the MAIN interface successfully."
                                        Util.LogError(Res.ErrorString, Res, "#FF0000")
                                        Res.Result = False
                                        Return False
                                    End If
                                Catch ex As Exception
                                    Res.ErrorString = "Could not synchronize Z-Wave interface " & gFriendlyName & " (" & CTRL_Node.ToString & ") as there was an exception adding the node for this interface to the MAIN interface: " & ex.Message
                                    Util.LogError(Res.ErrorString, Res, "#FF0000")
                                    Res.Result = False
                                    Return False
                                End Try
                            End If
                        End If
                    End If
                End If

                ' When MAIN has no root object for a slot, nothing is written for it in this pass;
                ' the empty branch only documents why.
                If Main.LocalRoot(ThisNodeId) Is Nothing Then
                    ' We have never received a call from this node, now it must be populated.
                    ' We will do our best here to find out what is going on.
                    '
                    ' The problem here is if us and the controller do not see eye to eye about 
                    ' what is and isnt in the network, there is not much we can do to fix the problem
                    ' other than rebuild the network.

                    ' We may be missing an Adding or Removing Node Event of a node because the 
                    ' network was turned off when one occured. 
                Else
                    ' A root that MAIN marks as not existing is skipped, so absent nodes never
                    ' overwrite this controller.
                    If Not (Main.LocalRoot(ThisNodeId)).Exists Then Continue For

                    ' The six descriptive fields are summed only to test whether any is non-zero.
                    ' For example, BasicType 2, GenericType 16 and SpecificType 1 give 19, so the
                    ' slot is processed; all zeros give 0 and the slot is skipped.
                    Value = 0
                    Value += (Main.LocalRoot(ThisNodeId)).Capability
                    Value += (Main.LocalRoot(ThisNodeId)).Security
                    Value += (Main.LocalRoot(ThisNodeId)).Reserved
                    Value += (Main.LocalRoot(ThisNodeId)).BasicType
                    Value += CInt(Main.LocalRoot(ThisNodeId).GenericType)
                    Value += (Main.LocalRoot(ThisNodeId)).SpecificType

                    If Value = 0 Then Continue For

                    ' We have a card in this slot, populate it
                    changed = False

                    ' A missing local root is created with MAIN's home ID, so the comparisons
                    ' below always have two objects to compare.
                    If LocalRoot(ThisNodeId) Is Nothing Then LocalRoot(ThisNodeId) = New clsZWaveRoot_3dot0(ThisNodeId, Main.CTRL_HomeIDRaw)

                    ' The ElseIf chain stops at the first difference found: existence, Capability,
                    ' Security, BasicType, GenericType, then SpecificType. Reserved is included in
                    ' the sum above but not compared here.
                    If (Main.LocalRoot(ThisNodeId)).Exists And Not LocalRoot(ThisNodeId).Exists Then
                        changed = True
                    ElseIf (Not (Main.LocalRoot(ThisNodeId)).Capability = LocalRoot(ThisNodeId).Capability) Then
                        changed = True
                    ElseIf (Not (Main.LocalRoot(ThisNodeId)).Security = LocalRoot(ThisNodeId).Security) Then
                        changed = True
                    ElseIf (Not (Main.LocalRoot(ThisNodeId)).BasicType = LocalRoot(ThisNodeId).BasicType) Then
                        changed = True
                    ElseIf (Not (Main.LocalRoot(ThisNodeId)).GenericType = LocalRoot(ThisNodeId).GenericType) Then
                        changed = True
                    ElseIf (Not (Main.LocalRoot(ThisNodeId)).SpecificType = LocalRoot(ThisNodeId).SpecificType) Then
                        changed = True
                    Else
                        ' Check the command classes
                        If Main.MyNetwork Is Nothing OrElse MyNetwork() Is Nothing Then
                            ' Can't determine - maybe this happens during InitFull
                            changed = True

                        Else

                            ' Supported command-class lists are compared only when both sides have
                            ' one. A length mismatch, or the first differing byte at the same
                            ' index, jumps straight to the update step.
                            If Main.MyNetwork.Classes_Supported(ThisNodeId) IsNot Nothing AndAlso
                                   MyNetwork.Classes_Supported(ThisNodeId) IsNot Nothing Then

                                If Not (Main.MyNetwork.Classes_Supported(ThisNodeId).Length = MyNetwork.Classes_Supported(ThisNodeId).Length) Then
                                    changed = True
                                    GoTo ONTO_THE_NEXT_ONE
                                Else
                                    For CCCount As Integer = 0 To Main.MyNetwork.Classes_Supported(ThisNodeId).Length - 1
                                        If Not (Main.MyNetwork.Classes_Supported(ThisNodeId)(CCCount) = MyNetwork.Classes_Supported(ThisNodeId)(CCCount)) Then
                                            changed = True
                                            GoTo ONTO_THE_NEXT_ONE
                                        End If
                                    Next
                                End If

                            End If

                            ' Check the command classes
                            If Main.MyNetwork Is Nothing OrElse MyNetwork() Is Nothing Then
                                ' Can't determine - maybe this happens during InitFull
                                changed = True

                            Else

                                ' Controlled command classes get the same length-then-element
                                ' check. Reaching this point means all header fields and the
                                ' supported lists matched.
                                If Main.MyNetwork.Classes_Controlled(ThisNodeId) IsNot Nothing AndAlso
                                    MyNetwork.Classes_Controlled(ThisNodeId) IsNot Nothing Then

                                    If Not (Main.MyNetwork.Classes_Controlled(ThisNodeId).Length = MyNetwork.Classes_Controlled(ThisNodeId).Length) Then
                                        changed = True
                                        GoTo ONTO_THE_NEXT_ONE
                                    Else
                                        For CCCount As Integer = 0 To Main.MyNetwork.Classes_Controlled(ThisNodeId).Length - 1
                                            If Not (Main.MyNetwork.Classes_Controlled(ThisNodeId)(CCCount) = MyNetwork.Classes_Controlled(ThisNodeId)(CCCount)) Then
                                                changed = True
                                                GoTo ONTO_THE_NEXT_ONE
                                            End If
                                        Next
                                    End If

                                End If
                                ' If no difference was found in either list, the slot is already
                                ' in step and nothing is sent; when either network is missing,
                                ' changed stays True and the slot is written anyway.
                                If Not changed Then Continue For
                            End If

                        End If


                    End If

' Every path that decided an update lands here. MAIN's root is re-read and re-tested for all-zero
' fields, and any exception simply cancels the update for this slot.
ONTO_THE_NEXT_ONE:

                    ' THIS NODE IS WORTTH UPDATING
                    Try
                        ThisRoot = Main.LocalRoot(ThisNodeId)

                        If ThisRoot Is Nothing Then
                            changed = False
                        Else
                            ' Check to see if this device has any information, if not, no need to update it
                            Value = 0
                            Value += ThisRoot.Capability
                            Value += ThisRoot.Security
                            Value += ThisRoot.Reserved
                            Value += ThisRoot.BasicType
                            Value += CInt(ThisRoot.GenericType)
                            Value += ThisRoot.SpecificType
                            If Value = 0 Then changed = False
                        End If
                    Catch ex As Exception
                        changed = False
                    End Try

                    If Not changed Then Continue For

                    Try
                        ' FUNC_ID_ZW_StoreNodeInfo writes MAIN's view of the node into this
                        ' controller. NetInitReq is set before the wait result is known, so a
                        ' later restart is requested once any store is attempted.
                        key = Me.FUNC_ID_ZW_StoreNodeInfo(ThisNodeId, ThisRoot.Capability, ThisRoot.Security, ThisRoot.Reserved, ThisRoot.BasicType, CByte(ThisRoot.GenericType), ThisRoot.SpecificType, True)
                        NetInitReq = True
                        ' A timeout or failure of the store ends the whole call with False, while
                        ' the short wait after a success spaces out consecutive serial writes.
                        If Not WaitForFinish(key, "Synchronize_Interface_2", False, False) Then

                            Util.LogError(": Sending controller node information for " & ThisNodeId.ToString & " to interface (RNIFCD)", Nothing, "")

                            Res.ErrorString = "<b>Error, failed to send controller node information to " & gFriendlyName & " for node " & ThisNodeId.ToString & "</b>"
                            Res.Status.Add(Res.ErrorString)
                            Res.Result = False
                            Return False
                        Else
                            Res.Status.Add("Sent information for node " & ThisNodeId.ToString & " to " & gFriendlyName & " successfully.")
                            Util.DoWait(100)
                        End If
                    Catch ex As Exception
                        ' An exception on one node's store is logged and sets Res.Result to False,
                        ' but the loop continues with the next ID instead of returning.
                        Util.LogError(": Exception sending controller node information to interface(" & Util.Erl().ToString & ") (RNIFCD) : " & ex.Message, Nothing, "")
                        Res.ErrorString = "<b>Error, exception sending controller node information to interface " & gFriendlyName & ": </b>" & ex.Message
                        Res.Result = False
                        Continue For
                    End Try
                End If

ContinueWith:
            Next
        Catch ex As Exception
            ' This catch covers the update pass only; the removal pass below has its own Try.
            Util.LogError(": Sending controller node information to interface(" & Util.Erl().ToString & ") (RNIFCD): " & ex.Message, Nothing, "")
            Res.ErrorString = "<b>Error Sending controller node information to interface (RNIFCD): </b>" & ex.Message
            Res.Result = False
            Return False
        End Try

        ' Determine if any nodes have been removed
        Dim RemoveNode As Boolean = False
        ' Sized 234 so that node IDs 1..232 can be used directly as indexes; entries stay False
        ' unless MAIN's node list holds a valid node with that ID.
        Dim ValidNodes(233) As Boolean
        Try
            Dim NodeList As clsZWaveRoot_3dot0() = Nothing
            Try
                ' An empty or missing node list triggers one simple controller-info refresh on
                ' MAIN before it is read again; if it is still empty, the removal pass cannot run
                ' and the call fails.
                NodeList = Main.MyNetwork.GetNodeList
                If NodeList Is Nothing OrElse NodeList.Count <= 0 Then
                    Main.GetControllerInfo_SimpleUpdate(True, 0)
                    NodeList = Main.MyNetwork.GetNodeList
                End If

                If NodeList IsNot Nothing AndAlso NodeList.Count > 0 Then
                    For Each node As clsZWaveRoot_3dot0 In NodeList
                        If node Is Nothing Then Continue For
                        If Not ZWave_Utils.ValidNode(CInt(node.NodeID)) Then Continue For
                        ValidNodes(CInt(node.NodeID)) = True
                    Next
                End If

            Catch ex As Exception
                NodeList = Nothing
            End Try
            If NodeList Is Nothing OrElse NodeList.Count <= 0 Then
                Res.ErrorString = "<b>Error, failed to get network node information to synchronize interfaces.</b>"
                Util.LogError(Res.ErrorString, Res, "#FF0000")    ' Sends to the log and the event viewer
                Res.Status.Add(Res.ErrorString)
                Res.Result = False
                Return False
            End If

            ' Only slots where this interface holds an existing root are candidates, since there
            ' is nothing to remove elsewhere.
            For ThisNodeId As Byte = 1 To 232
                RemoveNode = False

                Dim Found As Boolean = False
                ' Null and non-existing local roots are free slots and are skipped without
                ' contacting the device.
                If LocalRoot(ThisNodeId) Is Nothing Then
                    ' Nothing here, can use this node
                    Continue For
                Else
                    ' Only nodes that exist locally go on. Below, a node is removed only when it
                    ' has no existing entry in Main's node list and Main has no existing root for
                    ' it.
                    If Not LocalRoot(ThisNodeId).Exists Then
                        ' Not here, can use this node
                        Continue For
                    End If
                End If

                ' We need to check 
                If ValidNodes(ThisNodeId) Then
                    ' ValidNodes only narrows the search. The node counts as present in MAIN only
                    ' if the matching list entry also has Exists set.
                    For CheckCount As Integer = 0 To NodeList.Length - 1
                        If NodeList(CheckCount) Is Nothing Then Continue For
                        If NodeList(CheckCount).NodeID = ThisNodeId Then
                            If NodeList(CheckCount).Exists Then
                                Found = True
                                Exit For
                            End If
                        End If
                    Next
                End If
                If Found Then Continue For

                ' We will see if there is a device in this slot.
                If Main.LocalRoot(ThisNodeId) Is Nothing Then RemoveNode = True Else If Not (Main.LocalRoot(ThisNodeId)).Exists Then RemoveNode = True

                ' A node is removed only when it is absent from MAIN's node list and MAIN's own
                ' root for it is missing or non-existing.
                If Not RemoveNode Then Continue For

                ' The node needs to be removed - try to remove it.
                Dim bRemoveResetOnce As Boolean = False
                ' The Do loop exists for one retry. It repeats only on status 99, and only once,
                ' guarded by bRemoveResetOnce.
                Dim RemoveNodeRes As ZW_ControllerConst.REMOVE_FAILED_NODE_Status
                Do
                    Res.Status.Add("Attempting to remove node " & ThisNodeId.ToString & " from interface: " & gFriendlyName)

                    ' The device is pinged with NO_OPERATION first. A reply means it is still
                    ' reachable, so Continue For abandons removal and moves to the next node ID.
                    If App.NO_OPERATION_NO_OPERATION_SET(ThisNodeId, True) Then
                        Util.LogWarning("Node " & ThisNodeId.ToString & " does not exist in the main network and received a response to a NULL OPERATION from interface: " & gFriendlyName & ", thus it is not being removed.", Nothing, "")
                        Res.Status.Add("<b>Warning, Node " & ThisNodeId.ToString & " does not exist in the main interface and received a response to a NULL OPERATION from interface: " & gFriendlyName & ", thus it is not being removed.")
                        Continue For
                    Else
                        ' With no reply, two more NO_OPERATION frames are sent and their results
                        ' are not examined before the removal request goes out.
                        App.NO_OPERATION_NO_OPERATION_SET(ThisNodeId, True)
                        App.NO_OPERATION_NO_OPERATION_SET(ThisNodeId, True)
                    End If

                    ' The status is reset on each pass of the Do loop so a value from an earlier
                    ' attempt cannot be reused.
                    RemoveNodeRes = ZW_ControllerConst.REMOVE_FAILED_NODE_Status._Undefined_

                    key = New ZW_ConstantsEnums.ZW_Response_Frame_Keys
                    key = FUNC_ID_ZW_RemoveFailedNode(ThisNodeId)
                    ' A failed wait presets NOT_REMOVED, but if a response frame is stored under
                    ' the key, its status replaces that value; with no stored frame the result
                    ' becomes FAILURE_Unknown.
                    If Not WaitForFinish(key, "Synchronize_Interface of " & gFriendlyName, False, False) Then
                        RemoveNodeRes = ZW_ControllerConst.REMOVE_FAILED_NODE_Status.ZW_FAILED_NODE_NOT_REMOVED
                    End If

                    Resp = Nothing
                    Resp = Me.Response.Item(key)

                    If Not (Resp Is Nothing) Then
                        RemoveNodeRes = Resp.StatusReturn.REMOVE_FAILED_NODE_Status
                    Else
                        RemoveNodeRes = ZW_ControllerConst.REMOVE_FAILED_NODE_Status.FAILURE_Unknown
                    End If
                    ' ZW_NODE_OK, NOT_REMOVED and REMOVED each end the attempt with a logged
                    ' message; only REMOVED means the slot was actually cleared on this
                    ' controller.
                    If RemoveNodeRes = ZW_ControllerConst.REMOVE_FAILED_NODE_Status.ZW_NODE_OK Then
                        Util.LogWarning("Node " & ThisNodeId.ToString & " Could not be removed from " & gFriendlyName & " as it reports that it is operational. Does the device still exist in the network?", Nothing, "")
                        Res.Status.Add("<b>Node " & ThisNodeId.ToString & " Could not be removed from " & gFriendlyName & " as it reports that it is operational. Does the device still exist in the network?</b>")
                        Exit Do
                    ElseIf RemoveNodeRes = ZW_ControllerConst.REMOVE_FAILED_NODE_Status.ZW_FAILED_NODE_NOT_REMOVED Then
                        Util.LogWarning("Node " & ThisNodeId.ToString & " does not exist in the main interface and failed to be removed from interface: " & gFriendlyName & ". Does the device still exist in the network?", Nothing, "")
                        Res.Status.Add("<b>Warning, Node " & ThisNodeId.ToString & " does not exist in the main interface and failed to be removed from interface: " & gFriendlyName & ". Does the device still exist in the network?</b>")
                        Exit Do
                    ElseIf RemoveNodeRes = ZW_ControllerConst.REMOVE_FAILED_NODE_Status.ZW_FAILED_NODE_REMOVED Then
                        Util.LogInfo(": Node " & ThisNodeId.ToString & " was removed from interface " & gFriendlyName, Nothing, "")
                        Res.Status.Add("Node " & ThisNodeId.ToString & " was removed from interface " & gFriendlyName)
                        Exit Do
                    ElseIf Convert.ToInt32(RemoveNodeRes) = 99 Then

                        ' Status code 99 is handled as a controller in a bad state. The first
                        ' time, this interface is soft-reset and the removal is retried; the
                        ' second time the loop gives up.
                        Util.LogWarning("Warning, Node " & ThisNodeId.ToString & " was attempted to be removed from interface " & gFriendlyName & ", and received an unknown result: " & RemoveNodeRes.ToString & ", which indicates the controller is in a bad state - restarting the controller and will try again.", Nothing, "")
                        Res.Status.Add("<b>Warning, Node " & ThisNodeId.ToString & " was attempted to be removed from interface " & gFriendlyName & ", and received an unknown result: " & RemoveNodeRes.ToString & ", which indicates the controller is in a bad state - restarting the controller and will try again.</b>")

                        If bRemoveResetOnce Then
                            Exit Do
                        Else
                            bRemoveResetOnce = True

                            ' Only this interface is reset here, not MAIN, followed by the
                            ' standard SOFT_RESET_TIME wait before the retry.
                            FUNC_ID_SERIAL_API_SOFT_RESET()
                            Util.DoWait(SOFT_RESET_TIME)
                        End If
                        Continue Do

                    Else

                        ' Any other status is reported as unknown and the node is left in place;
                        ' the Exit Do after the If chain ends the attempt.
                        Util.LogWarning("Warning, Node " & ThisNodeId.ToString & " was attempted to be removed from interface " & gFriendlyName & ", and received an unknown result: " & RemoveNodeRes.ToString, Nothing, "")
                        Res.Status.Add("<b>Warning, Node " & ThisNodeId.ToString & " was attempted to be removed from interface " & gFriendlyName & ", and received an unknown result: " & RemoveNodeRes.ToString & "</b>")

                    End If
                    Exit Do
                Loop

            Next

        Catch ex As Exception
            ' An exception anywhere in the removal pass aborts the call with False, even after
            ' nodes were already stored or removed.
            Util.LogError(": Checking " & gFriendlyName & " for nodes to be removed(" & Util.Erl().ToString & "): " & ex.Message, Nothing, "")
            Res.ErrorString = "<b>Error Checking " & gFriendlyName & " for nodes to be removed: </b>" & ex.Message
            Res.Result = False
            Return False
        End Try

        ' The restart runs only if node information was written; removals alone do not set
        ' NetInitReq. The 2-second wait before the soft reset lets the last writes settle.
        If NetInitReq Then
            Util.DoWait(2000)
            Res.Status.Add("Interface " & gFriendlyName & " is being restarted... Please wait.")

            FUNC_ID_SERIAL_API_SOFT_RESET()
            Util.DoWait(Me.SOFT_RESET_TIME)

        Else
            Res.Status.Add("Interface " & gFriendlyName & " was not changed and does not need to be restarted.")
        End If

        Res.Status.Add("Retrieving controller data from interface " & gFriendlyName & "... Please wait.")
        ' After a restart on the two listed USB interface models, GetControllerInfo is skipped; in
        ' every other case the controller data is re-read so this object matches the device.
        If NetInitReq AndAlso (gInterface.ZModel = ZW_ConstantsEnums.ZwaveInterfaceModel.COOPER_ASPIRE_USB Or gInterface.ZModel = ZW_ConstantsEnums.ZwaveInterfaceModel.SIGMA_UZB) Then

        Else
            GetControllerInfo(False, True)
        End If

        ' A fixed one-second pause separates the controller re-read from the capability query that
        ' may follow.
        Util.DoWait(1000)

        ' Serial API version 4 and above also gets a capabilities query. Its WaitForFinish result
        ' is ignored, so a failure here does not change the return value.
        If CTRL_SerialAPIVersion >= 4 Then
            ' Get the Serial API Capabilities for Extended Nodes
            key = New ZW_ConstantsEnums.ZW_Response_Frame_Keys
            key = FUNC_ID_SERIAL_API_GET_CAPABILITIES()
            WaitForFinish(key, "Sync_This_With_Main", True, False)
        End If

        Res.Status.Add("<b>FINISHED Synchronizing interface " & gFriendlyName & ".</b>")

        ' True means the passes completed; Res.Result may still be False if a single node's store
        ' threw an exception and the loop continued.
        Return True

    End Function

#End Region

    ''' <summary>
    ''' Returns the lowest node ID from 1 to 232 that is neither a controller interface, nor an
    ''' existing root in ThisNet, nor listed in ThisNet's node list. It returns -1 if a precondition
    ''' fails, no ID is free, or an exception occurs.
    ''' </summary>
    Private Function Find_New_Controller_Node(ByRef ThisNet As clsZWNetwork_V3dot0, ByRef Res As ControllerFunction) As Short
        Try
            ' This subroutine finds an unused node ID in a network 

            If ThisNet Is Nothing Then Return -1
            ' Each link from network to MAIN is checked so that a partially built network returns
            ' -1 instead of throwing.
            If ThisNet.gZWave Is Nothing Then Return -1
            If ThisNet.gZWave.ZWMain Is Nothing Then Return -1

            Dim Main As ZWaveAPI = ThisNet.gZWave.ZWMain

            ' MAIN must be fully initialized, though the node list and roots examined below come
            ' from ThisNet, not from MAIN.
            If Not Main.InitFull Then Return -1

            Dim NodeList As clsZWaveRoot_3dot0() = Nothing
            ' As in the removal pass, one GetControllerInfo_SimpleUpdate on MAIN is allowed if the
            ' list is empty, and a second empty read gives up with -1.
            NodeList = ThisNet.GetNodeList
            If NodeList IsNot Nothing AndAlso NodeList.Count > 0 Then
            Else
                Main.GetControllerInfo_SimpleUpdate(True, 0)
                NodeList = ThisNet.GetNodeList
                If NodeList IsNot Nothing AndAlso NodeList.Count > 0 Then
                Else
                    Return -1
                End If
            End If

            ' Indexed directly by node ID; entries outside ZWave_Utils.ValidNode are never set, so
            ' those IDs depend only on the two other checks.
            Dim ValidNodes(233) As Boolean
            For Each node As clsZWaveRoot_3dot0 In NodeList
                If node Is Nothing Then Continue For
                If Not ZWave_Utils.ValidNode(CInt(node.NodeID)) Then Continue For
                ValidNodes(CInt(node.NodeID)) = True
            Next

            ' See if any node is missing
            For ThisNodeId As Byte = 1 To 232
                ' A slot is taken if it fails all three checks. Example: if IDs 1 and 2 are in the
                ' node list and ID 3 is neither a controller interface nor an existing root, the
                ' scan returns 3.
                If ThisNet.gZWave.IsControllerInterface(ThisNodeId) Then Continue For
                If ThisNet.ZWRoot(ThisNodeId) IsNot Nothing AndAlso ThisNet.ZWRoot(ThisNodeId).Exists Then Continue For
                If ValidNodes(ThisNodeId) Then Continue For
                Return ThisNodeId
            Next

        Catch ex As Exception
            ' The exception is logged through Res with a red colour code, and execution falls
            ' through to the -1 return.
            Util.LogError("Exception looking for an available node ID: " & ex.Message, Res, "#FF0000")

        End Try
        ' Reached when all IDs from 1 to 232 are in use or after an exception; callers must treat
        ' -1 as no free node ID.
        Return -1
    End Function

#End Region

End Class

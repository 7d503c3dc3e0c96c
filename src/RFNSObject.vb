''' <summary>
''' Removes or replaces a failed Z-Wave node on every interface of one network, using a background
''' thread and reporting progress through Status, StatusHistory and a shared JSON status text.
''' RemoveFailedNode and ReplaceFailedNode check the node number and the network, set Replacing, and
''' start RemoveFailedNode_Proc. That worker walks the network's interfaces, sends the
''' remove-failed-node command to each interface that knows the node, waits for the callback, and
''' acts on its status. The counters iTotal, iAttempted and iFail tally the interfaces and drive the
''' closing summary; in remove mode the node's devices are also deleted. Callers watch Running,
''' Complete and Error_Abort, and ReplaceFailedNodeAbort can flag the pending response from another
''' thread.
''' </summary>
Class RFNSObject
    Inherits Object
    Private interfaceDone As ZWaveAPI = Nothing
    Private mvarNet As clsZWNetwork_V3dot0 = Nothing

    ''' <summary>
    ''' Both references are kept as given. The history list is created here, so StatusHistory is
    ''' never Nothing once the object exists.
    ''' </summary>
    Public Sub New(ByRef Net As clsZWNetwork_V3dot0, Optional ByRef IFDone As ZWaveAPI = Nothing)
        MyBase.New()
        mvarNet = Net
        interfaceDone = IFDone
        mvarStatHist = New List(Of String)
    End Sub

    Private mvarStatus As String = ""
    Public Property Status() As String
        Get
            Return mvarStatus
        End Get
        Set(value As String)
            ' Nothing or whitespace-only values are dropped without touching Status or the
            ' history. Every accepted value, repeats included, is appended in the order it was
            ' set, so setting "  " changes neither.
            If value Is Nothing Then Exit Property
            If String.IsNullOrEmpty(value.Trim) Then Exit Property
            mvarStatus = value
            mvarStatHist.Add(value)
        End Set
    End Property

    Private mvarStatHist As List(Of String)
    ''' <summary>
    ''' Returns the same list the setter appends to, so a caller holding it sees later entries as
    ''' the worker adds them.
    ''' </summary>
    Public ReadOnly Property StatusHistory() As List(Of String)
        Get
            Return mvarStatHist
        End Get
    End Property

    ''' <summary>
    ''' Running becomes True when a worker starts and False when it ends or an early check fails.
    ''' Complete is set only when the worker reaches its summary without an exception.
    ''' </summary>
    Public Running As Boolean = False
    Public Complete As Boolean = False
    Public Error_Abort As Boolean = False
    ''' <summary>
    ''' iTotal counts interfaces where the node exists, iAttempted counts waits that finished
    ''' successfully, and iFail counts each failed outcome. None of them is reset between runs of
    ''' the same object.
    ''' </summary>
    Public iTotal As Integer = 0
    Public iFail As Integer = 0
    Public iAttempted As Integer = 0
    Private mvarNodeID As Byte
    ''' <summary>
    ''' ReplaceAPI and ReplaceRet are written by the worker right after the command is sent; this is
    ''' how ReplaceFailedNodeAbort locates the pending response.
    ''' </summary>
    Private ReplaceRet As ZW_ConstantsEnums.ZW_Response_Frame_Keys = Nothing
    ''' <summary>
    ''' Replacing selects replace or remove: it is passed to the controller command, makes a failed
    ''' wait terminate the protocol operation, and skips device deletion in the summary.
    ''' </summary>
    Private Replacing As Boolean = False
    Private ReplaceAPI As ZWaveAPI = Nothing
    Public Sub ReplaceFailedNodeAbort()
        Try
            Dim resp As Response_Frame_Object = Nothing
            ' Before the worker has sent a command, ReplaceAPI is Nothing, so this call throws,
            ' the exception is swallowed and Running stays as it was. Afterwards it marks the
            ' response Error_Abort, which the worker reports as a failure after its wait.
            resp = ReplaceAPI.Response(ReplaceRet)
            If resp IsNot Nothing Then resp.Error_Abort = True
            Running = False
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Starts the same worker as RemoveFailedNode but with Replacing set, so the replacement
    ''' branches of the status handling apply.
    ''' </summary>
    Public Sub ReplaceFailedNode(NodeID As Byte)
        ' An invalid node number or a missing network sets Error_Abort and returns without
        ' starting a thread.
        If ZWave_Utils.InvalidNode(NodeID) Then
            Error_Abort = True
            Exit Sub
        End If

        If mvarNet Is Nothing Then
            Error_Abort = True
            Exit Sub
        End If

        Running = True
        Replacing = True
        mvarNodeID = NodeID

        ' The thread name carries the HomeID, the node and the GTS() value, so concurrent workers
        ' can be told apart.
        Dim myThrd As New System.Threading.Thread(AddressOf RemoveFailedNode_Proc)
        myThrd.Name = "RemoveFailedNode_Proc_Net_" & mvarNet.HomeID & "_Node_" & NodeID.ToString & "_" & GTS()
        myThrd.Start()
    End Sub

    ''' <summary>
    ''' Unlike the replace entry point, the early exits here also clear Running.
    ''' </summary>
    Public Sub RemoveFailedNode(NodeID As Byte)
        If ZWave_Utils.InvalidNode(NodeID) Then
            Error_Abort = True
            Running = False
            Exit Sub
        End If

        If mvarNet Is Nothing Then
            Error_Abort = True
            Running = False
            Exit Sub
        End If

        Running = True
        Replacing = False
        mvarNodeID = NodeID

        Dim myThrd As New System.Threading.Thread(AddressOf RemoveFailedNode_Proc)
        myThrd.Name = "RemoveFailedNode_Proc_Net_" & mvarNet.HomeID & "_Node_" & NodeID.ToString & "_" & GTS()
        myThrd.Start()
    End Sub

    ''' <summary>
    ''' Appends the text plus CRLF to MyHSPI.ZwaveFunctionStatus, but only while
    ''' MyHSPI.RemoveFailedNodeObjectFromJSON is set. Otherwise messages reach only Status and its
    ''' history.
    ''' </summary>
    Private Sub UpdateJSONStatus(Status As String)
        If MyHSPI.RemoveFailedNodeObjectFromJSON Is Nothing Then Exit Sub
        MyHSPI.ZwaveFunctionStatus &= Status & vbCrLf
    End Sub

    Private Sub RemoveFailedNode_Proc()
        Dim iStuff As clsZWDataManager.clsZWStuff = Nothing
        Try
            ' An exception from this lookup is treated like a Nothing result, and both end the run
            ' with Error_Abort set before any counter changes.
            iStuff = DM.IFStuff_Get(mvarNet.HomeID)
        Catch ex As Exception
            iStuff = Nothing
        End Try
        If iStuff Is Nothing Then
            Error_Abort = True
            Running = False
            Exit Sub
        End If
        ' An entry with no interfaces also aborts here, with every counter still untouched.
        If iStuff.IFace_Count < 1 Then
            Error_Abort = True
            Running = False
            Exit Sub
        End If

        Dim zIf As ZWaveAPI = Nothing
        Dim respf As Response_Frame_Object = Nothing
        Dim ret As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim myStopWatch As New Stopwatch
        Dim CheckIfSuccess As Boolean = False

        Dim i As Integer
        Dim XCounter As Integer = 0
        Dim sleepCount As Integer
        Try
            'Find all interfaces on this network.
            For i = 0 To iStuff.IFace_Count_MinusOne
                'Get a handle on an interface.
                zIf = iStuff.IFace_Get_ByIndex(i)
                ' Interfaces that are missing or belong to another HomeID are skipped without any
                ' message and without counting toward iTotal.
                If zIf Is Nothing Then GoTo NextInterface

                If zIf.CTRL_HomeID <> mvarNet.HomeID Then GoTo NextInterface

                ' An interface counts only if its local root for the node exists. Otherwise a
                ' message is posted, the interface is skipped, and it stays out of iTotal.
                If zIf.LocalRoot(mvarNodeID) IsNot Nothing Then
                    If zIf.LocalRoot(mvarNodeID).Exists = True Then
                        Status = "Removing node " & mvarNodeID.ToString & " from interface " & zIf.gFriendlyName
                        UpdateJSONStatus(Status)
                    Else
                        'node not found here...
                        Status = "Node " & mvarNodeID.ToString & " does not exist in interface " & zIf.gFriendlyName
                        UpdateJSONStatus(Status)
                        GoTo NextInterface
                    End If
                Else
                    'node not found here...
                    Status = "Node " & mvarNodeID.ToString & " does not exist in interface " & zIf.gFriendlyName
                    UpdateJSONStatus(Status)
                    GoTo NextInterface
                End If
                ' Because iTotal grows only here, the summary's "out of" figure is the number of
                ' interfaces that know the node, not all interfaces on the network.
                iTotal += 1

                ' An interface that is not fully initialised is counted as a failure before any
                ' attempt, so iAttempted can end below iTotal.
                If zIf.InitFull = False Then
                    iFail += 1
                    Status = "Cannot remove node " & mvarNodeID.ToString & " from interface " & zIf.gFriendlyName & " as it is not currently initialized."
                    UpdateJSONStatus(Status)
                    GoTo NextInterface
                End If

                ' The node's entry in the interface's network table is forced to the controller
                ' node value before the command is sent.
                If zIf.MyNetwork()(mvarNodeID) <> zIf.CTRL_Node Then
                    'this would likely cause problems if pointing to wrong network...
                    zIf.MyNetwork()(mvarNodeID) = zIf.CTRL_Node
                End If

                ' Replacing is passed as the last argument, which lets one worker serve both
                ' remove and replace.
                ret = zIf.Public_FUNC_ID_ZW_RemoveFailedNode(mvarNodeID, True, True, Replacing)

                ' Published for ReplaceFailedNodeAbort, which runs on another thread.
                ReplaceAPI = zIf
                ReplaceRet = ret

                ' The loop repeats only when the DONE status clears Complete and writes the
                ' response back. Every other path leaves it through Exit Do or a jump.
                Do 'loop while not removed

                    zIf.WaitForFinish(ret, "Remove Failed Node", True, True)
                    ' Only this second WaitForFinish call's result is tested. A False result
                    ' counts a failure before iAttempted is incremented, and in replace mode it
                    ' first terminates the protocol operation.
                    If zIf.WaitForFinish(ret, "Remove Failed Node", True, False) = False Then
                        iFail += 1
                        If Replacing Then zIf.Public_FUNC_ID_ZW_RemoveProtocolTerminate()
                        Status = "Cannot remove node " & mvarNodeID.ToString & " from interface " & zIf.gFriendlyName & " as the interface reported a failure with the operation."
                        UpdateJSONStatus(Status)
                        GoTo NextInterface
                    End If
                    ' iAttempted counts each completed wait, including the re-wait after a DONE
                    ' status, so a replacement that loops once adds 2 for a single interface.
                    iAttempted += 1

                    ' The response is fetched under the same key returned by the command; a
                    ' missing response fails this interface.
                    respf = zIf.Response(ret)
                    If respf Is Nothing Then
                        iFail += 1
                        Status = "Cannot remove node " & mvarNodeID.ToString & " from interface " & zIf.gFriendlyName & " as the interface failed to produce a response object."
                        UpdateJSONStatus(Status)
                        GoTo NextInterface
                    End If

                    'check response code
                    If respf Is Nothing Then
                        iFail += 1
                        Status = "Failed to remove node " & mvarNodeID.ToString & " from interface " & zIf.gFriendlyName & " as the response object is empty."
                        UpdateJSONStatus(Status)
                        GoTo NextInterface
                    End If

                    ' The immediate return code is screened first. NOT_FOUND sets
                    ' StatusReturn.Status to 2 and, like STARTED or any unlisted code, goes on to
                    ' the callback status. The busy, remove-fail, missing-callback and not-primary
                    ' codes each fail this interface.
                    Select Case respf.StatusReturn.REMOVE_FAILED_NODE_Return
                        Case ZW_ControllerConst.REMOVE_FAILED_NODE_return.ZW_FAILED_NODE_NOT_FOUND
                            respf.StatusReturn.Status = 2
                        Case ZW_ControllerConst.REMOVE_FAILED_NODE_return.ZW_FAILED_NODE_REMOVE_FAIL
                            iFail += 1
                            Status = "Failed to remove node " & mvarNodeID.ToString & " from interface " & zIf.gFriendlyName & " as the interface reported an operation failure."
                            UpdateJSONStatus(Status)
                            GoTo NextInterface
                        Case ZW_ControllerConst.REMOVE_FAILED_NODE_return.ZW_FAILED_NODE_REMOVE_PROCESS_BUSY
                            iFail += 1
                            Status = "Failed to remove node " & mvarNodeID.ToString & " from interface " & zIf.gFriendlyName & " as the node removal process is busy."
                            UpdateJSONStatus(Status)
                            GoTo NextInterface
                        Case ZW_ControllerConst.REMOVE_FAILED_NODE_return.ZW_FAILED_NODE_REMOVE_STARTED
                            'started...
                        Case ZW_ControllerConst.REMOVE_FAILED_NODE_return.ZW_NO_CALLBACK_FUNCTION
                            iFail += 1
                            Status = "Failed to remove node " & mvarNodeID.ToString & " from interface " & zIf.gFriendlyName & " as a callback function was not provided. (Bad Programmer?)"
                            UpdateJSONStatus(Status)
                            GoTo NextInterface
                        Case ZW_ControllerConst.REMOVE_FAILED_NODE_return.ZW_NOT_PRIMARY_CONTROLLER
                            iFail += 1
                            Status = "Failed to remove node " & mvarNodeID.ToString & " from interface " & zIf.gFriendlyName & " as the interface is not a primary controller."
                            UpdateJSONStatus(Status)
                            GoTo NextInterface
                    End Select

                    ' Assigning the callback status to Status records it as text in StatusHistory;
                    ' the Select below compares that text with the status enum values.
                    Status = respf.StatusReturn.REMOVE_FAILED_NODE_Status

                    ' An Error_Abort flag on the response, such as one set by
                    ' ReplaceFailedNodeAbort, fails the interface before its status is
                    ' interpreted.
                    If respf.Error_Abort Then
                        iFail += 1
                        Status = "Failed to remove node " & mvarNodeID.ToString & " from interface " & zIf.gFriendlyName & " as the response object indicated a failure, possibly a timeout from the interface."
                        UpdateJSONStatus(Status)
                        GoTo NextInterface
                    End If

                    ' Each error status posts a message, counts one failure and moves to the next
                    ' interface. The remaining cases drive the replace and remove paths.
                    Select Case Status
                        Case ZW_ControllerConst.REMOVE_FAILED_NODE_status.ZW_FAILED_REMOVE_UNKNOWN_ERROR
                            Status = "Failed to remove node " & mvarNodeID.ToString & " from interface " & zIf.gFriendlyName & " for an unknown reason."
                            UpdateJSONStatus(Status)
                            iFail += 1
                            GoTo NextInterface
                        Case ZW_ControllerConst.REMOVE_FAILED_NODE_status.ZW_FAIL_NOT_PRIMARY_CONTROLLER
                            'Failed to remove node 62 from interface COM1 as the node removal process failed to start in the interface.
                            Status = "Failed to remove node " & mvarNodeID.ToString & " from interface " & zIf.gFriendlyName & " as the node removal process failed to start in the interface."
                            UpdateJSONStatus(Status)
                            iFail += 1
                            GoTo NextInterface
                        Case ZW_ControllerConst.REMOVE_FAILED_NODE_status.ZW_FAIL_REMOVE_PROCESS_STARTED_BUT_NO_ACK
                            'Failed to remove node 62 from interface COM1 as the node removal process in the interface started but reported a failure.
                            Status = "Failed to remove node " & mvarNodeID.ToString & " from interface " & zIf.gFriendlyName & " as the node removal process in the interface started but reported a failure."
                            UpdateJSONStatus(Status)
                            iFail += 1
                            GoTo NextInterface
                        Case ZW_ControllerConst.REMOVE_FAILED_NODE_status.ZW_FAILED_REMOVE_NODE_NOT_FOUND
                            'Failed to remove node 62 from interface COM1 for an unknown reason.
                            Status = "Failed to remove node " & mvarNodeID.ToString & " from interface " & zIf.gFriendlyName & " for an unknown reason."
                            UpdateJSONStatus(Status)
                            iFail += 1
                            GoTo NextInterface
                        Case ZW_ControllerConst.REMOVE_FAILED_NODE_status.ZW_FAILED_REMOVE_BUSY, ZW_ControllerConst.REMOVE_FAILED_NODE_status.ZW_FAILED_REMOVE_NODE_IN_USE
                            'Failed to remove node 62 from interface COM1. The node may be communicating.
                            Status = "Failed to remove node " & mvarNodeID.ToString & " from interface " & zIf.gFriendlyName & ". The node may be communicating."
                            UpdateJSONStatus(Status)
                            iFail += 1
                            GoTo NextInterface
                        ' Complete is cleared and the response is written back under the same key,
                        ' so Continue Do waits again for the following callback on this interface.
                        Case ZW_ControllerConst.REMOVE_FAILED_NODE_status.ZW_REMOVE_NODE_STATUS_DONE
                            Status = "Old node removed, now start the inclusion (Add) process on the new node, waiting..."
                            UpdateJSONStatus(Status)
                            'we wait for another callback to respond...
                            respf.Complete = False
                            zIf.Response(ret) = respf
                            Continue Do
                        ' The code treats this status as the successful end of a replacement: node
                        ' data is reset and node info is requested, then command classes are
                        ' awaited before the security check and the rescan.
                        Case ZW_ControllerConst.REMOVE_FAILED_NODE_status.ZW_REMOVE_NODE_STATUS_FAILED
                            'removed, successful.
                            Try
                                'update things...
                                zIf.MyNetwork.NodeReplaceResetData(mvarNodeID)
                                Dim classesPresent As Boolean = zIf.MyNetwork.Classes_Present(mvarNodeID)
                                zIf.App.DS_Get_Protocol_NodeInfo(mvarNodeID)

                                ' Polls up to 50 times at 100 ms, at most 5 s, for command
                                ' classes, then pauses a fixed 3 s, so this step blocks between 3
                                ' s and about 8 s.
                                sleepCount = 0
                                Do
                                    System.Threading.Thread.Sleep(100)
                                    sleepCount += 1
                                Loop While zIf.MyNetwork.Classes_Present(mvarNodeID) = False And sleepCount < 50

                                System.Threading.Thread.Sleep(3000)

                                ' If the new node lists the Security class, its scheme flag is
                                ' reset and secure inclusion is run. A failed negotiation counts
                                ' one failure and jumps to NextLoop.
                                If zIf.MyNetwork.NodeSupportsClass(mvarNodeID, Zensys.ZWave.CommandClasses.Types.Security) Then
                                    'replacement node supports security... we need to add again.
                                    Status = "Adding node securely..."
                                    zIf.LocalRoot(mvarNodeID).SecuritySchemeDone = False
                                    If zIf.gZWave.XDS_Security_Add_Node(mvarNodeID) = False Then
                                        Status = "Could not add new node securely, a security scheme could not be negotiated."
                                        UpdateJSONStatus(Status)
                                        ' NextLoop skips clearing respf; this outcome is
                                        ' added to iFail.
                                        iFail += 1
                                        GoTo NextLoop
                                    End If
                                End If

                                ' Without the security path, Status still holds the callback
                                ' status text at this point, so that text is what gets posted
                                ' here.
                                UpdateJSONStatus(Status)

                                ' The full sync that follows is limited to this node's ID.
                                Status = "Scanning device..."
                                UpdateJSONStatus(Status)

                                'resync everything
                                zIf.gZWave.Devices_00_Start(False, Nothing, ZW_ConstantsEnums.SyncType.Full, Nothing, mvarNodeID)

                                Status = "Successfully replaced node " & mvarNodeID.ToString & " in interface " & zIf.gFriendlyName & "."
                                UpdateJSONStatus(Status)
                            Catch ex As Exception
                                ' Any exception in the replacement steps counts one failure; the
                                ' branch then ends the loop normally through Exit Do.
                                iFail += 1
                                Status = "Failed to replace node " & mvarNodeID.ToString & " in interface " & zIf.gFriendlyName & ": " & ex.Message
                                UpdateJSONStatus(Status)
                            End Try
                        ' This status is handled as a completed removal. The steps below refresh
                        ' the controller and blank the node's records, and any error in them is
                        ' swallowed without counting a failure.
                        Case ZW_ControllerConst.REMOVE_FAILED_NODE_status.ZW_REMOVE_NODE_STATUS_LEARN_READY
                            Status = "Successfully removed node " & mvarNodeID.ToString & " from interface " & zIf.gFriendlyName & "."
                            UpdateJSONStatus(Status)
                            'need to update the node removed
                            Try
                                If zIf.CTRL_SupportsExplorer = False Then
                                    'Z-Compat
                                    'Soft reset module
                                    zIf.FUNC_ID_SERIAL_API_SOFT_RESET()
                                    ' After the soft reset the code waits SOFT_RESET_TIME before
                                    ' talking to the module again, and it skips re-reading
                                    ' controller info for the two listed interface models.
                                    Util.DoWait(zIf.SOFT_RESET_TIME)
                                    If zIf.gInterface.ZModel = ZW_ConstantsEnums.ZwaveInterfaceModel.COOPER_ASPIRE_USB Or zIf.gInterface.ZModel = ZW_ConstantsEnums.ZwaveInterfaceModel.SIGMA_UZB Then
                                        'we do not want to do this.
                                    Else
                                        zIf.GetControllerInfo(True, True)
                                    End If


                                Else
                                    'Z-Explorer
                                    zIf.GetControllerInfo(True, True)
                                End If

                                'need to do some manual/ additional updates with the network and routes...
                                zIf.LocalRoot(mvarNodeID) = New clsZWaveRoot_3dot0(mvarNodeID, zIf.MyNetwork.HomeIDRaw)
                                ' A fresh root marked non-existent replaces the node's local
                                ' entry, so the existence check on a later run skips this
                                ' interface.
                                zIf.LocalRoot(mvarNodeID).Exists = False

                                If zIf.MyNetwork IsNot Nothing Then
                                    If zIf.MyNetwork.ZWRoot(mvarNodeID) IsNot Nothing Then
                                        zIf.MyNetwork.ZWRoot(mvarNodeID) = New clsZWaveRoot_3dot0(mvarNodeID, zIf.MyNetwork.HomeIDRaw)
                                        zIf.MyNetwork.ZWRoot(mvarNodeID).Exists = False
                                    End If
                                    Try
                                        ' Errors from NodeRemovedCheckData are ignored, so the
                                        ' network is still saved below.
                                        zIf.MyNetwork.NodeRemovedCheckData(mvarNodeID)
                                    Catch ex As Exception
                                    End Try
                                    ' The network entry is replaced only where one already
                                    ' existed, and the network is saved whenever MyNetwork is
                                    ' present.
                                    DoDBConfigItem(Util.DBDoWhat.SaveZWNetwork, zIf.MyNetwork, 0)
                                End If
                            Catch ex As Exception
                            End Try
                        ' These three in-progress statuses jump to NextLoop, which moves straight
                        ' on to the next interface without clearing respf; this interface is not
                        ' waited on again.
                        Case ZW_ControllerConst.REMOVE_FAILED_NODE_status.ZW_REMOVE_NODE_STATUS_NODE_FOUND
                            'I don't really know what to do with this...
                            'keep waiting...
                            GoTo NextLoop
                        Case ZW_ControllerConst.REMOVE_FAILED_NODE_status.ZW_REMOVE_NODE_STATUS_REMOVING_CONTROLLER
                            'I don't really know what to do with this...
                            'keep waiting...
                            GoTo NextLoop
                        Case ZW_ControllerConst.REMOVE_FAILED_NODE_status.ZW_REMOVE_NODE_STATUS_REMOVING_END_NODE
                            'I don't really know what to do with this...
                            'keep waiting...
                            GoTo NextLoop
                        ' A node still reported as operational counts as a failure and then leaves
                        ' the loop.
                        Case ZW_ControllerConst.REMOVE_FAILED_NODE_status.ZW_NODE_OK
                            'Failed to remove node 62 from interface COM1 as the node is valid and operational.
                            iFail += 1
                            Status = "Failed to remove node " & mvarNodeID.ToString & " from interface " & zIf.gFriendlyName & " as the node is valid and operational."
                            UpdateJSONStatus(Status)
                    End Select
                    ' Statuses not listed above, along with the handled success and failure cases
                    ' that do not jump, leave the loop here and reach NextInterface.
                    Exit Do
                Loop
NextInterface:
                ' NextInterface clears respf before the next interface; jumps to NextLoop bypass
                ' this clear.
                respf = Nothing
NextLoop:
            Next i

            'Did at least i attempt a addrem?
            If iTotal = 0 Then
                'no nets match
            ElseIf iAttempted > 0 And iFail = 0 Then
                'yes...
                'Was it successful
                'set progress bar to 100%
                MyHSPI.SpinnerSpinning = False
                ' This branch needs at least one completed wait and zero failures, and it is the
                ' only place the spinner flag is cleared. Replace mode does nothing more here,
                ' while remove mode deletes devices and posts a summary.
                If Replacing Then
                    'successfull
                Else
                    'At least one succeeded and no errors
                    'Potential Issue: If two netorks exist and remove was allowed in both, then two devices will be removed...
                    '  this part of the sub checks to ensure sanity.

                    Try
                        ' The root device for the node is found and moved up to its parent if it
                        ' is a child. Its associated devices are deleted, the network is saved,
                        ' and then the root is deleted. For example, three associated devices plus
                        ' the root report a count of 4.
                        Dim ndev1 As clsZWaveDevice = Nothing
                        Dim ndev2 As clsZWaveDevice = Nothing
                        Dim removedCount As Integer = 0
                        Try
                            ' The device is looked up through mvarNet's gZWave, not through any
                            ' one interface.
                            ndev1 = mvarNet.gZWave.Find_Root_Device_Using_ZWave_NodeID(mvarNodeID)
                            If ndev1 IsNot Nothing Then
                                'found!
                                If ndev1.CHILD Then
                                    'find base node...
                                    ndev2 = ndev1.GetParent
                                    If ndev2 IsNot Nothing Then ndev1 = ndev2
                                End If
                                If ndev1 IsNot Nothing Then
                                    Dim devs() As clsZWaveDevice = Nothing
                                    devs = ZWave_Utils.Find_Associated_Devices_Device(ndev1.Node_ID, ndev1)
                                    If devs IsNot Nothing Then
                                        If devs.Count > 0 Then
                                            ' Associated devices are deleted before the root, and
                                            ' removedCount counts each one for the message below.
                                            For Each hsdev1 As clsZWaveDevice In devs
                                                If hsdev1 Is Nothing Then Continue For
                                                'delete the device...
                                                DM.Device_Delete(hsdev1)
                                                removedCount += 1
                                            Next
                                        End If
                                    End If

                                    Try
                                        ' The device's own network is saved before its root is
                                        ' deleted; any error in the save is ignored.
                                        DoDBConfigItem(Util.DBDoWhat.SaveZWNetwork, ndev1.API(Nothing).MyNetwork, 0)
                                    Catch ex As Exception
                                    End Try
                                    DM.Device_Delete(ndev1) 'remove the root
                                    removedCount += 1
                                End If

                                ' If no root device was found, removedCount stays 0 and no
                                ' deletion message is posted.
                                If removedCount > 0 Then
                                    Status = removedCount.ToString & " HomeSeer devices were removed that were associated with node " & mvarNodeID.ToString & "."
                                    UpdateJSONStatus(Status)
                                End If
                            End If
                        Catch ex As Exception
                            ' A deletion error is only logged as a warning, and the removal
                            ' summary below is still posted.
                            LogWarning("Failed to remove device(s) associated with node number " & mvarNodeID.ToString & ". Ex=" & ex.Message, Nothing, "")
                        End Try
                    Catch ex As Exception
                    End Try

                    ' With one matching interface a short message is posted. Otherwise iAttempted
                    ' is reported against iTotal, and iAttempted can exceed iTotal after a DONE
                    ' re-wait.
                    If iTotal = 1 Then
                        Status = "Node " & mvarNodeID.ToString & " was removed successfully."
                        UpdateJSONStatus(Status)
                    Else
                        Status = "Node " & mvarNodeID.ToString & " was removed from " & iAttempted.ToString & " out of " & iTotal.ToString & " interfaces, there were no reported failures."
                        UpdateJSONStatus(Status)
                    End If
                End If
            Else
                Dim iSuccess As Integer
                ' With 3 interfaces, 3 attempts and 1 failure, success is 3 - 1 = 2. With 3
                ' interfaces, 1 attempt and 2 failures, 1 - 2 = -1 is clamped to 0.
                If iAttempted = iTotal Then
                    iSuccess = iTotal - iFail
                Else
                    iSuccess = iAttempted - iFail
                    If iSuccess < 0 Then iSuccess = 0
                End If
                'no...
                If iSuccess = 0 Then
                    Status = "Node " & mvarNodeID.ToString & " was not removed from any interface in the system, it may still be communicating or function aborted."
                    UpdateJSONStatus(Status)
                Else
                    Status = "Node " & mvarNodeID.ToString & " was removed from " & iSuccess.ToString & " out of " & iTotal.ToString & " interfaces, there were " & iFail.ToString & " failures."
                    UpdateJSONStatus(Status)
                End If
            End If

            ' Complete is set for every summary branch, including an iTotal of 0, where no message
            ' is posted.
            Complete = True
        Catch ex As Exception
            ' An unexpected exception sets Error_Abort and is logged. Complete stays False, but
            ' Running is still cleared below.
            Error_Abort = True
            LogError("Exception in RemoveFailedNode for node " & mvarNodeID.ToString & ": " & ex.Message, Nothing, "")
        End Try
        ' Running is cleared on both the normal and the exception paths; the early exits above
        ' clear it themselves.
        Running = False
    End Sub

End Class

' Runs a network optimization (neighbor update, optionally followed by return-route assignment)
' for one Z-Wave node, and pushes a single node's information to an installer-library interface.
' Optimize_Node first checks that the node is an initialized root device, and by default a
' listening one. It then either calls the neighbor-update processing directly or queues a command
' on zwCmdQ, signals ARE and polls the entry for up to 105 seconds. Afterwards it logs the
' outcome, then re-reads routing info and saves the device. Add_Node_to_Installer_Interface waits
' briefly for pending transmissions to drain, then sends the node info with one retry.
Imports System.Collections.Concurrent
Imports System.Threading
Imports Zensys.ZWave.Enums

Partial Class ZWaveAPI

    ''' <summary>
    ''' Returns an RNNU_ARR_Returns code for the optimization result; any failed precondition
    ''' returns Invalid_Environment before anything is sent or queued.
    ''' </summary>
    Friend Function Optimize_Node(ByVal nodeid As Byte, ByVal SkipARR As Boolean, Optional ByVal Quietly As Boolean = False, Optional ByVal DoNonListener As Boolean = False, Optional ByVal NoQueue As Boolean = False) As RNNU_ARR_Returns
        Try
            Dim zd As clsZWaveDevice = Nothing
            zd = gZWave.Find_Root_Device_Using_ZWave_NodeID(nodeid)
            If zd Is Nothing Then Return RNNU_ARR_Returns.Invalid_Environment
            If zd.ZWData Is Nothing Then Return RNNU_ARR_Returns.Invalid_Environment
            If zd.API Is Nothing Then Return RNNU_ARR_Returns.Invalid_Environment
            If Not zd.API.InitFull Then Return RNNU_ARR_Returns.Invalid_Environment
            If zd.Node_ID <> nodeid Then Return RNNU_ARR_Returns.Invalid_Environment
            If zd.CHILD Then Return RNNU_ARR_Returns.Invalid_Environment
            ' The listener checks are bypassed only when DoNonListener is True, so non-listening
            ' nodes are refused by default.
            If Not DoNonListener Then
                If Not gZWave.IsListener(zd) Then Return RNNU_ARR_Returns.Invalid_Environment
                If zd.API.LocalRoot(nodeid) Is Nothing Then Return RNNU_ARR_Returns.Invalid_Environment
                If zd.ZWRoot.IgnorantNonListener Then Return RNNU_ARR_Returns.Invalid_Environment
            End If
            If ZWave_Utils.InvalidNode(CInt(nodeid)) Then Return RNNU_ARR_Returns.Invalid_Environment
            ' The 105-second limit caps the polling loop in the queued path and is also passed to
            ' the direct call when NoQueue is set.
            Dim timeout As TimeSpan = New TimeSpan(0, 0, 105)
            ' Nodes whose LocalRoot generic type equals 1 or 2 always skip the add-route step,
            ' even when the caller asked for it.
            If Not SkipARR AndAlso zd.API.LocalRoot(zd.Node_ID) IsNot Nothing Then If zd.API.LocalRoot(zd.Node_ID).GenericType = CType(2, Zensys.ZWave.GenericDevices.Types) Or zd.API.LocalRoot(zd.Node_ID).GenericType = CType(1, Zensys.ZWave.GenericDevices.Types) Then SkipARR = True

            Dim FUNC_ID_ZW_REQUEST_NODE_NEIGHBOR_UPDATE As Boolean = False
            Dim FUNC_ID_ZW_REQUEST_NODE_NEIGHBOR_UPDATE_process As Boolean = False
            Dim OK As Boolean = True
            Dim errmsg As String = ""
            Dim retval As RNNU_ARR_Returns

            ' With NoQueue, processing runs on the caller's thread; SkipARR is passed as 1 or 0,
            ' and any exception becomes Invalid_Environment.
            If NoQueue Then
                Try
                    retval = DS_RequestNodeNeighborUpdate_ProcessNode(zd, errmsg, OK, FUNC_ID_ZW_REQUEST_NODE_NEIGHBOR_UPDATE, FUNC_ID_ZW_REQUEST_NODE_NEIGHBOR_UPDATE_process, timeout, CInt(IIf(SkipARR, 1, 0)), Quietly, Nothing)
                Catch ex As Exception
                    retval = RNNU_ARR_Returns.Invalid_Environment
                End Try
            Else
                ' The two flags choose one of four command types, so the queued entry carries both
                ' the quiet and the skip-route choices.
                Dim zwq As New zwque_entry() With {.zd = zd}
                If Quietly Then
                    If SkipARR Then
                        zwq.command_type = command_type_values.REQUEST_NEIGHBOR_UPDATE_NoARR_PROCESS_Quietly
                    Else
                        zwq.command_type = command_type_values.REQUEST_NEIGHBOR_UPDATE_FULL_PROCESS_Quietly
                    End If
                Else
                    If SkipARR Then
                        zwq.command_type = command_type_values.REQUEST_NEIGHBOR_UPDATE_NoARR_PROCESS
                    Else
                        zwq.command_type = command_type_values.REQUEST_NEIGHBOR_UPDATE_FULL_PROCESS
                    End If
                End If

                ' returned_level starts at 0, so if the entry never completes before the timeout,
                ' the result is whatever 0 maps to in RNNU_ARR_Returns.
                zwq.response_boolean = False
                zwq.response_string = ""
                zwq.returned_level = 0
                ' Logging is wrapped so that a failure while building the message cannot stop the
                ' entry from being queued.
                Try
                    LogDebug("Thread zwQ: " & Thread.CurrentThread.Name & " (" & Thread.CurrentThread.ManagedThreadId.ToString & ") is adding the " & zwq.command_type.ToString & " command from Optimize_Node for node " & zwq.NodeID.ToString & " to the zwCmdQ, which now has " & zwCmdQ.Count.ToString & " entries.", Nothing, "")
                Catch
                End Try
                zwCmdQ.Enqueue(zwq)
                ' ARE is signalled only after Enqueue, so anything woken by it finds the entry
                ' already in the queue.
                ARE.Set()
                Dim startt As Date = Date.Now
                ' Polls every 100 ms. A timeout only ends the loop; it is not reported separately,
                ' and the result is read from returned_level as it stands.
                Do
                    If zwq.completed Then Exit Do
                    DoWait(100)
                Loop While Date.Now.Subtract(startt) < timeout
                retval = CType(CInt(zwq.returned_level), RNNU_ARR_Returns)
                ' An undefined level returns Unknown at once, which also skips the result logging
                ' and the routing-info refresh below.
                If Not [Enum].IsDefined(GetType(RNNU_ARR_Returns), Convert.ToInt32(zwq.returned_level)) Then
                    LogError("Device " & DeviceName(zd.dvRef) & " Optimization and Add Route result could not be determined.", Nothing, "")
                    Return RNNU_ARR_Returns.Unknown
                End If
            End If
            ' Each known result code is logged at a fixed severity: info for success or a benign
            ' skip, warning for no route or a bad environment, error for failures.
            If Not Quietly Then
                Select Case retval
                    Case RNNU_ARR_Returns.RNNU_Cannot_Reach
                        LogInfo(": Device " & DeviceName(zd.dvRef) & " Optimization not executed, the node cannot be reached.", Nothing, "")
                    Case RNNU_ARR_Returns.RNNU_Success_ARR_Not_Applicable
                        LogInfo(": Device " & DeviceName(zd.dvRef) & " Optimization succeeded, Add Route is not applicable for this node.", Nothing, "")
                    Case RNNU_ARR_Returns.Controller_No_Function
                        LogInfo(": Optimization of " & DeviceName(zd.dvRef) & " was not done. (Controller)", Nothing, "")
                    Case RNNU_ARR_Returns.Invalid_Environment
                        LogWarning(DeviceName(zd.dvRef) & " optimization was not done due to an invalid environment problem.", Nothing, "")
                    Case RNNU_ARR_Returns.RNNU_Error_ARR_Not_Done
                        LogError("Device " & DeviceName(zd.dvRef) & " Optimization encountered an error, Add Route was not attempted.", Nothing, "")
                    Case RNNU_ARR_Returns.RNNU_NoStart_ARR_Not_Done
                        LogError("Device " & DeviceName(zd.dvRef) & " Optimization did NOT start successfully, Add Route was not attempted.", Nothing, "")
                    Case RNNU_ARR_Returns.RNNU_Success_ARR_Error
                        LogError("Device " & DeviceName(zd.dvRef) & " Optimization succeeded, Add Route experienced a failure.", Nothing, "")
                    Case RNNU_ARR_Returns.RNNU_Success_ARR_NoRoute
                        LogWarning("Device " & DeviceName(zd.dvRef) & " Optimization succeeded, Add Route could not find a return route.", Nothing, "")
                    Case RNNU_ARR_Returns.RNNU_Success_ARR_Not_Done
                        LogInfo(": Device " & DeviceName(zd.dvRef) & " Optimization succeeded, Add Return Route was not done.", Nothing, "")
                    Case RNNU_ARR_Returns.Successful
                        LogInfo(": Device " & DeviceName(zd.dvRef) & " Optimization and Add Route completed successfully.", Nothing, "")
                    Case Else
                        LogError("Device " & DeviceName(zd.dvRef) & " Optimization and Add Route result could not be determined.", Nothing, "")
                End Select
            End If
            ' Routing info is re-read whatever the result, but it is stored only when more than 28
            ' bytes come back. For example, a 29-byte array is saved and a 28-byte one is
            ' discarded. Errors here never change retval.
            Try
                Dim niret() As Byte = GetRoutingInfo(zd.Node_ID, True, True, False)
                If niret IsNot Nothing Then
                    If niret.Length > 28 Then
                        zd.ZWRoot.Neighbor_Info = niret
                        zd.ZWRoot.Neighbor_Info_Updated = Date.Now
                        Try
                            DoDBConfigItem(DBDoWhat.SaveZWDevice, zd, zd.dvRef)
                        Catch
                        End Try
                    End If
                End If
            Catch
            End Try
            Return retval
        Catch ex As Exception
            LogError("In optimize: " & ex.Message, Nothing, "")
            Return RNNU_ARR_Returns.Unknown
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when the interface confirms the StoreNodeInfo request. It does nothing
    ''' unless the interface runs the installer library.
    ''' </summary>
    Friend Function Add_Node_to_Installer_Interface(ByRef Node As clsZWaveRoot_3dot0) As Boolean
        If Node Is Nothing Then Return False
        If InvalidNode(CInt(Node.NodeID)) Then Return False
        If Not m_LibType = Libraries.Installer_Library Then Return False
        Dim nodeadded As Boolean = False

        Dim nw As clsZWNetwork_V3dot0 = Nothing
        Try
            ' A lookup error is treated the same as a missing network.
            nw = DM.Network_Get(Node.HomeIDRaw)
        Catch
            nw = Nothing
        End Try

        If nw Is Nothing Then Return False

        Dim nodeid As Byte = Node.NodeID
        Try
            ' Waits, polling every 50 ms, for both TransmitQ and the API queue to empty, but gives
            ' up after just over 4 seconds and sends anyway.
            If (TransmitQ IsNot Nothing AndAlso TransmitQ.Count > 0) Or APIQueueCount > 0 Then
                Dim startt As Date = vblib.Now
                Dim okg As Boolean
                Do
                    DoWait(50)
                    okg = (TransmitQ Is Nothing OrElse TransmitQ.Count < 1) AndAlso APIQueueCount < 1
                Loop Until okg Or vblib.Now.Subtract(startt).TotalMilliseconds > 3999
            End If
            ' The node's capability, security, reserved byte and device types are sent as they
            ' are; only GenericType needs conversion to a byte.
            Dim retkey As ZW_ConstantsEnums.ZW_Response_Frame_Keys = FUNC_ID_ZW_StoreNodeInfo(nodeid, Node.Capability, Node.Security, Node.Reserved, Node.BasicType, CByte(Node.GenericType), Node.SpecificType, True)
            ' A first failure is retried exactly once after a 1-second pause; a second failure
            ' logs an error and returns False.
            If Not WaitForFinish(retkey, "Add_Node_to_Installer_Interface", False, False) Then
                DoWait(1000)
                retkey = Nothing
                retkey = FUNC_ID_ZW_StoreNodeInfo(nodeid, Node.Capability, Node.Security, Node.Reserved, Node.BasicType, CByte(Node.GenericType), Node.SpecificType, True)
                If Not WaitForFinish(retkey, "Add_Node_to_Installer_Interface", False, False) Then
                    LogError(": Send of node information for " & nodeid.ToString & " to interface " & gFriendlyName & " failed.", Nothing, "")
                    Return False
                Else
                    LogInfo(": Sent information for node " & nodeid.ToString & " to " & gFriendlyName & " successfully.", Nothing, "")
                End If
            Else
                LogInfo(": Sent information for node " & nodeid.ToString & " to " & gFriendlyName & " successfully.", Nothing, "")
            End If
            ' The 500 ms pause runs on both success paths before True is returned.
            DoWait(500)
            Return True
        Catch ex As Exception
            ' Util.Erl is included so the log shows where in this method the exception was raised.
            LogError(": Exception sending single node information to interface(" & Util.Erl.ToString & ") (" & gFriendlyName & ") : " & ex.Message, Nothing, "")
            Return False
        End Try
    End Function

End Class

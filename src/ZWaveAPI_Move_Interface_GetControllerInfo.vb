Imports System.Threading
Imports ZUpdate.ZW_ConstantsEnums
Imports Scheduler
Imports System.Web

Partial Friend Class ZWaveAPI

    ''' <summary>
    ''' Each failed check sets Res.ErrorString and Res.Result = False and returns False. All
    ''' validation runs before EraseController, so a rejected request leaves the controller
    ''' untouched. The Finally block calls StopParentDeviceActions on every exit path.
    ''' </summary>
    Friend Function Move_This_Interface_to_Network(ByRef Res As ControllerFunction, MoveToNewNetHID As String) As Boolean
        Try

            'SAFETY STEP 1: Check for invalid input variables from the user page.
            If Res Is Nothing Then Return False
            If MoveToNewNetHID Is Nothing Then Return False
            If String.IsNullOrEmpty(MoveToNewNetHID.Trim) Then Return False

            Dim DidCancelOp As Boolean = False
            'SAFETY STEP 2: Check for an initialized controller interface.
            If InitFull = False Then
                Res.ErrorString = "Could not synchronize Z-Wave interface to " & gFriendlyName & " (" & CTRL_Node.ToString & ") as the interface is not initialized."
                Util.LogError(Res.ErrorString)
                Res.Result = False
                Return False
            End If

            'SAFETY STEP 3: Check that this is an installer Z-Wave interface
            If CTRL_IsInstaller = False Then
                Res.ErrorString = "Could not synchronize Z-Wave interface " & gFriendlyName & " (" & CTRL_Node.ToString & ") as the interface is not an installer library interface and cannot be modified outside of replication."
                Util.LogError(Res.ErrorString)
                Res.Result = False
                Return False
            End If

            'SAFETY STEP 4: Check that the data manager recognizes the main network.
            Dim NLRNet As clsZWNetwork_V3dot0 = Nothing
            Try
                NLRNet = MyNetwork()
            Catch ex As Exception
                NLRNet = Nothing
            End Try
            If NLRNet Is Nothing Then
                Util.LogError(": Could not restore Z-Wave network information for HomeID " & Util.HomeIDRawToString(mvarCTRL_HomeID) & " as the main Home Network object was not found.")
                Res.ErrorString = "Could not restore Z-Wave network information for HomeID " & Util.HomeIDRawToString(mvarCTRL_HomeID) & " as the main Home Network object was not found."
                Res.Result = False
                Return False
            End If

            'SAFETY STEP 5: Make sure we have a valid Friendly Name
            If gFriendlyName Is Nothing Then gFriendlyName = ""

            'SAFETY STEP 6: Load up the new network
            Dim NewNetwork As clsZWNetwork_V3dot0 = Nothing
            Try
                NewNetwork = Globals.DM.Network_Get_30(MoveToNewNetHID)
            Catch ex As Exception
                NewNetwork = Nothing
            End Try

            If NewNetwork Is Nothing Then
                Res.ErrorString = "Could not move Z-Wave interface " & gFriendlyName & " (" & CTRL_Node.ToString & ") to network " & MoveToNewNetHID & " as the new network could not be found."
                Util.LogError(Res.ErrorString)
                Res.Result = False
                Return False
            End If

            If NewNetwork.HomeID = NLRNet.HomeID Then
                Res.ErrorString = "Could not move Z-Wave interface " & gFriendlyName & " (" & CTRL_Node.ToString & ") to network " & MoveToNewNetHID & " as it is already a part of that network."
                Util.LogError(Res.ErrorString)
                Res.Result = False
                Return False
            End If

            'SAFETY STEP 7: Load up the new network and check to make sure the Z-Wave classes are in-place on the new network
            '               The network's Z-Wave class should exist, contain a MAIN interface (if its the initialization network)
            '               and the main interface should be in an initialized state.
            If NewNetwork.gZWave Is Nothing Then
                Res.ErrorString = "Could not move Z-Wave interface " & gFriendlyName & " (" & CTRL_Node.ToString & ") to network " & MoveToNewNetHID & " as the new network's Z-Wave class object is not initialized."
                Util.LogError(Res.ErrorString)
                Res.Result = False
                Return False
            End If
            If NewNetwork.gZWave.ZWMain Is Nothing Then
                Res.ErrorString = "Could not move Z-Wave interface " & gFriendlyName & " (" & CTRL_Node.ToString & ") to network " & MoveToNewNetHID & " as the new network's MAIN interface is NOTHING."
                Util.LogError(Res.ErrorString)
                Res.Result = False
                Return False
            End If
            If NewNetwork.gZWave.ZWMain.InitFull = False Then
                Res.ErrorString = "Could not move Z-Wave interface " & gFriendlyName & " (" & CTRL_Node.ToString & ") to network " & MoveToNewNetHID & " as the MAIN interface on the new network is not initialized."
                Util.LogError(Res.ErrorString)
                Res.Result = False
                Return False
            End If

            'SAFETY STEP 9: Get the current Z-Wave command class interface
            Dim CurInterface As ZWaveAPI = Nothing
            Dim CurReplicate As Byte = 0
            CurInterface = NewNetwork.gZWave.ZWMain


            'SAFETY STEP 10: Find the newly added node on the current main interface
            Dim NewNID As Int16 = Find_New_Controller_Node(NewNetwork, Res)
            ' A result below 1 means the node search failed. The value is then narrowed to a Byte
            ' and checked again by InvalidNode.
            If NewNID < 1 Then
                Res.ErrorString = "Could not move Z-Wave interface " & gFriendlyName & " (" & CTRL_Node.ToString & ") to network " & MoveToNewNetHID & " as a search for a node number on the new network failed."
                Util.LogError(Res.ErrorString)
                Res.Result = False
                Return False
            End If
            CurReplicate = NewNID
            If ZWave_Utils.InvalidNode(CurReplicate) = True Then
                Res.ErrorString = "Could not move Z-Wave interface " & gFriendlyName & " (" & CTRL_Node.ToString & ") to network " & MoveToNewNetHID & " as a node number on the new network could not be found."
                Util.LogError(Res.ErrorString)
                Res.Result = False
                Return False
            End If

            'CRITICAL SAFETY STEP: Begin setting the new network HomeID and Node ID on the Z-Wave controller, this will overwrite the HomeID, Node and Network keys.
            Util.LogInfo("Erasing " & gFriendlyName & " and setting its new HomeID and Node to " & NewNetwork.HomeID & " and " & CurReplicate.ToString & ".", Res)
            'Before we can set the new network HomeID and Node ID on the Z-Wave controller we must erase it, then reset it.
            If EraseController(True, False, False, Res) = False Then
                Res.ErrorString = "<b>Error, failed to send the ERASE CONTROLLER command to " & gFriendlyName & "</b>"
                Res.Result = False
                Return False
            End If
            ' OperationTime is stamped on both sides of the 7000 wait so the post-erase pause
            ' shows up as activity rather than an idle gap.
            Res.OperationTime = Date.Now
            Util.DoWait(7000)
            Res.OperationTime = Date.Now
            'IMPORT STEP: Now set the new HomeID and Node ID on the Z-Wave controller, this will overwrite the HomeID, Node and Network keys.
            Dim REQ As ZW_Response_Frame_Keys = FUNC_ID_ZW_StoreHomeID(NewNetwork.HomeIDRaw, CurReplicate)
            DidCancelOp = True
            If WaitForFinish(REQ, "Synchronize_Interface", False, False) = False Then
                Util.LogError(": Sending controller HomeID and Node information to interface (RNIFCD)")
                Res.ErrorString = "<b>Error, failed to send controller HomeID and Node information to " & gFriendlyName & "</b>"
                Res.Result = False
                Return False
            End If

            'SUCCESS STEP: We now have a new network HomeID and NODE ID on this interface, reset it to make the change-over. 
            '              The old network HomeID and NODE ID are still held in the network nodeSERVER because we have not loaded a new network yet.
            Util.DoWait(4000)
            FUNC_ID_SERIAL_API_SOFT_RESET()
            Util.DoWait(SOFT_RESET_TIME)
            Dim DidSucceed As Boolean = False

            ' These two models skip the first read here. Their controller info is still re-read
            ' after synchronization.
            If gInterface.ZModel = ZwaveInterfaceModel.COOPER_ASPIRE_USB Or gInterface.ZModel = ZwaveInterfaceModel.SIGMA_UZB Then
                DidSucceed = True
            Else
                DidSucceed = GetControllerInfo(True, True)
            End If

            ' One retry after a 1000 pause. A second failure ends the move with the new HomeID
            ' already written.
            If DidSucceed = False Then
                Util.DoWait(1000)
                DidSucceed = GetControllerInfo(True, True) 'RE-READ CONTROLLER array, this may be a version change, make sure we get new version and capability info and so forth.
            End If
            If DidSucceed = False Then
                Util.LogError(": Failed to get Controller Info after setting the new network parameters.")
                Res.ErrorString = "<b>Error, Failed to get Controller Info after setting the new network parameters.</b>"
                Res.Result = False
                Return False
            End If

            'BE SURE NOT TO CHANGE THIS TO THE MAIN INTERFACE ROOT - IT'S THIS INTERFACE ROOT WE WANT.
            Dim SingleNode As clsZWaveRoot_3dot0 = Nothing
            ' This interface's own Root is preferred, falling back to LocalRoot(CTRL_Node). Any
            ' exception leaves SingleNode as Nothing, and then the add to the main interface is
            ' skipped.
            Try
                SingleNode = Root
                If SingleNode Is Nothing Then SingleNode = LocalRoot(CTRL_Node)
            Catch

            End Try

            'First, now that this interface is reset it will be a new main interface on the matching Z-Wave class object of the new network.
            'Then we add the node to the current maintained root object of the new home.
            If SingleNode IsNot Nothing AndAlso CurInterface IsNot Nothing Then
                Try
                    ' The main interface is soft reset and re-read only when the add succeeds, so
                    ' it reloads its node list with the new node.
                    If CurInterface.Add_Node_to_Installer_Interface(SingleNode) = False Then
                        Util.LogDebug("Newly Erased Controller (" & gFriendlyName & ") failed to be added to the main interface.")
                    Else
                        CurInterface.FUNC_ID_SERIAL_API_SOFT_RESET()
                        Util.DoWait(CurInterface.SOFT_RESET_TIME)
                        CurInterface.GetControllerInfo(True, True)
                    End If
                Catch
                End Try
            End If

            'SUCCESS STEP 2: Now, we will add it to the new network and controller.
            'We would prefer to keep the root to match the main interface because the controller object would conflict 
            'in the main interface and primary network otherwise.  This gets complicated and could be avoided if you designate a controller as a load balancer
            'and it can hold the controller object for every Z-Wave interface in the data base.  If you don't, the last interface single node object can be
            'added to the network for management purposes, but only if the controller object is kept the same as the main interface controller (that interfaces
            'root will have the controller property on the current network we work with).


            If Synchronize_This_Interface_with_Main(Res) = False Then
                Util.LogError(": Synchronization with the main interface failed.")
                Res.ErrorString = "<b>Error, Synchronization of " & gFriendlyName & " with the main interface failed.</b>"
                Res.Result = False
                Return False
            End If

            'SUCCESS STEP 3:  Now we assign this interface to its new home (it's new HomeID Controller Data)
            Res.Result = True

            GetControllerInfo(True, True)
            Util.DoWait(3000)

            If CTRL_SerialAPIVersion >= 4 Then
                REQ = Nothing
                REQ = FUNC_ID_SERIAL_API_GET_CAPABILITIES() 'Recollect the API capabilities for the parent network of this operation.
                WaitForFinish(REQ, "Move_This_To_Network", True)
            End If

            Try
                'Add the node to the installer interface so we can manage it.
                If CurInterface IsNot Nothing Then
                    ' The root object is chosen in this order: the new network's root for the
                    ' node, then this interface's Root if its NodeID matches, then LocalRoot.
                    ' Errors are swallowed because the move itself has already succeeded.
                    With NewNetwork
                        If .ZWRoot(CurReplicate) IsNot Nothing Then
                            CurInterface.Add_Node_to_Installer_Interface(.ZWRoot(CurReplicate))
                        Else
                            If Root IsNot Nothing Then
                                If Root.NodeID = CurReplicate Then
                                    CurInterface.Add_Node_to_Installer_Interface(Root)
                                Else
                                    If LocalRoot(CurReplicate) IsNot Nothing Then
                                        CurInterface.Add_Node_to_Installer_Interface(LocalRoot(CurReplicate))
                                    End If
                                End If
                            Else
                                If LocalRoot(CurReplicate) IsNot Nothing Then
                                    CurInterface.Add_Node_to_Installer_Interface(LocalRoot(CurReplicate))
                                End If
                            End If
                        End If
                    End With
                End If


            Catch
            End Try

            Res.Status.Add("<b>FINISHED moving interface " & gFriendlyName & ".</b>")
            Return True


        Catch ex As Exception
            Res.Status.Add("Error, moving interface " & gFriendlyName & " to a new Z-Wave network: " & ex.Message)
            Res.ErrorString = "Error, moving interface " & gFriendlyName & " to a new Z-Wave network: " & ex.Message
            Res.Result = False
            Return False
        Finally
            StopParentDeviceActions()

        End Try
    End Function

    ''' <summary>
    ''' Ends the device actions still queued on this interface for the network it was moved from:
    ''' queued commands are completed as failed and dropped.
    ''' </summary>
    Private Sub StopParentDeviceActions()
        ClearZWQueues()
    End Sub

    Private Sub GetControllerInfo_CheckNodeInMain()
    End Sub

    Private ReadOnly GetControllerInfoLock As New Object

    Friend Function GetControllerInfo(ByVal RecheckNetwork As Boolean, ByVal ResetAllNodes As Boolean) As Boolean

        Dim CurInfoNode As Byte

        ' Waits for another GetControllerInfo call to finish, polling every 50 ms for up to 3000
        ' ms. If that call is still running, this one returns False without touching inCGI or
        ' InitFull, because the flag belongs to the running call.
        SyncLock GetControllerInfoLock
            If inCGI = True Then
                'We'll give this three seconds to finish, or we let it fail.
                Dim qt As Stopwatch = New Stopwatch
                qt.Start()
                Do
                    Util.DoWait(50)
                Loop Until (inCGI = False Or qt.ElapsedMilliseconds > 3000)
                If inCGI = True Then Return False
            End If
            ' Set before the Try. Both exit labels clear it, so every path out of the Try has to end
            ' at EXIT_FUNCTIONOK or LEAVE, or later callers will wait out the three seconds and fail.
            inCGI = True
        End SyncLock

        Util.LogDebug(" ")
        Util.LogDebug("PROCEDURE: GetControllerInfo - START")
        Util.LogDebug(" ")

        Try
            Dim iHasWaited As Boolean = False
            ' initTime is Nothing until the interface has started. iHasWaited is True when it
            ' never started or started less than 2000 ago, and then a 2000 pause follows. A
            ' never-started interface still leaves at the next check, after the pause.
            If initTime = Nothing Then
                'The interface has never started yet.
                iHasWaited = True
            Else
                If (Date.Now.Subtract(initTime)).TotalMilliseconds < 2000 Then
                    iHasWaited = True
                End If
            End If

            If HSPI.mvarShutDown = True Then GoTo LEAVE
            If iHasWaited = True Then Util.DoWait(2000) 'Let the interface init a little first.

            If initTime = Nothing Then GoTo LEAVE

            ' Waits up to 99 polls of 20 (about 1980) for the frame queue to exist, stopping early
            ' on shutdown.
            If FramesQ Is Nothing Then
                Dim zx As Integer = 0
                While FramesQ Is Nothing
                    Util.DoWait(20)
                    zx += 1
                    If HSPI.mvarShutDown = True Then GoTo LEAVE
                    If zx > 98 Then Exit While
                End While
            End If
            If FramesQ Is Nothing Then GoTo LEAVE

            ' The integer Count is tested as a Boolean, so the loop runs while any frames are
            ' queued. It gives up after 99 polls of 10 (about 990) and continues even if frames
            ' remain.
            If FramesQ.Count > 0 Then
                Dim zx As Integer = 0
                While FramesQ.Count
                    Util.DoWait(10)
                    If HSPI.mvarShutDown = True Then GoTo LEAVE
                    zx += 1
                    If zx > 98 Then Exit While
                End While
            End If

            'ALERT: We must get the controller's Home ID and NODE as a PRIORITY through ZW_GET_CONTROLLER_ID() as FUNC_ID_MEMORY_GET_ID
            '       You should perform this call before calling any FLASH_AUTO_PROG commands.
            InitFull = False


            Dim REQ As ZW_Response_Frame_Keys = Nothing
            Util.LogDebug("PROCEDURE: GetControllerInfo - MEMORY_GET_ID")
            ' One retry after a 3000 sleep. Without a HomeID and node, nothing after this can be
            ' matched to a network.
            REQ = FUNC_ID_MEMORY_GET_ID(True)
            If WaitForFinish(REQ, "GetControllerInfo", True) = False Then
                Util.LogDebug(": The " & gFriendlyName & " interface did not respond to the request for the HomeID and Node - it may be disconnected or malfunctioning (1), retrying...")
                System.Threading.Thread.Sleep(3000)
                REQ = FUNC_ID_MEMORY_GET_ID(True)
                If WaitForFinish(REQ, "GetControllerInfo", True) = False Then
                    Util.LogError(": The " & gFriendlyName & " interface did not respond to the request for the HomeID and Node - it may be disconnected or malfunctioning (2).")
                    System.Threading.Thread.Sleep(1000)
                    GoTo LEAVE
                End If
            End If

            'Make a reference to the network so we can compare and use it.

            Dim NLRNet As clsZWNetwork_V3dot0 = Nothing
            Try
                NLRNet = MyNetwork()
            Catch ex As Exception
                NLRNet = Nothing
            End Try

            Dim GotStuff As clsZWDataManager.clsZWStuff = Nothing
            If NLRNet IsNot Nothing Then GotStuff = NLRNet.GetStuff

            'Get the controllers capabilities - how many nodes and all that.
            REQ = FUNC_ID_ZW_GetControllerCapabilities(True)
            ' Capabilities get the same single retry with a 3000 pause as the identity read.
            If WaitForFinish(REQ, "GetControllerInfo_1", True) = False Then
                'The interface did not respond to the info request.
                System.Threading.Thread.Sleep(3000)
                REQ = FUNC_ID_ZW_GetControllerCapabilities(True)
                If WaitForFinish(REQ, "GetControllerInfo_1", True) = False Then
                    Util.LogError(": The " & gFriendlyName & " interface did not respond to the request for the controller capabilities - it may be disconnected or malfunctioning (3).")
                    GoTo LEAVE
                End If
            End If


            ' Every node's Exists flag is cleared before GET_INIT_DATA, so only nodes the
            ' controller reports are marked present again. The Try skips entries that are Nothing
            ' or out of range.
            If ResetAllNodes = True Then
                For CurInfoNode = 1 To 232
                    Try
                        If LocalRoot(CurInfoNode) IsNot Nothing Then LocalRoot(CurInfoNode).Exists = False
                    Catch

                    End Try
                Next
            End If
            If HSPI.mvarShutDown = True Then GoTo LEAVE

            'ALERT: THE SERIAL API GETS INIT DATA SETS THE STATE OF EACH ROOT OBJECT
            '       TO EXIST OR NOT EXIST AFTER A SOFT RESET OF THE INTERFACE.
            Util.LogDebug("PROCEDURE: GetControllerInfo - FUNC_ID_SERIAL_API_GET_INIT_DATA")
            REQ = FUNC_ID_SERIAL_API_GET_INIT_DATA()
            If WaitForFinish(REQ, "GetControllerInfo_2") = False Then
                Util.LogWarning("In Z-Wave init(A), no response getting initialization information.")
                GoTo LEAVE
            End If

            'This needs to be read AFTER the FUNC_ID_SERIAL_API_GET_INIT_DATA() as this function will set it 
            'to zero if used before the init data is gotten.
            If CTRL_SerialAPIVersion >= 4 Then
                Util.LogDebug("PROCEDURE: GetControllerInfo - FUNC_ID_SERIAL_API_GET_CAPABILITIES")
                REQ = Nothing
                REQ = FUNC_ID_SERIAL_API_GET_CAPABILITIES() 'Collect the API capabilities for the parent network of this operation.
                If WaitForFinish(REQ, gFriendlyName & " InitProc", True) = False Then
                    Util.LogWarning(" Warning - no response in time for the CAPABILITIES list for this controller.")
                End If
            End If

            If RecheckNetwork = True Then
                Try
                    Globals.DM.Network_Check_Change()
                Catch

                End Try
            End If


            ' The network is fetched again because Network_Check_Change may have switched which
            ' network this interface belongs to.
            NLRNet = Nothing
            GotStuff = Nothing
            Try
                NLRNet = MyNetwork()
            Catch ex As Exception
                NLRNet = Nothing
            End Try
            If NLRNet IsNot Nothing Then GotStuff = NLRNet.GetStuff

            If NLRNet Is Nothing OrElse GotStuff Is Nothing Then GoTo LEAVE

            'Create the root nodes from our nodeserver object if they don't already exist.
            Dim CurReplicate As Byte = 1
            ' Covers node IDs 1 through 232 inclusive. The Byte counter stops at 233, so it never
            ' overflows.
            Do
                If HSPI.mvarShutDown = True Then GoTo LEAVE
                Try
                    ' Only the controller's own node gets a root created here: the network's copy
                    ' if one exists, otherwise a new one from this controller's HomeID.
                    If CurReplicate = CTRL_Node Then
                        If MyNetwork().ZWRoot(CurReplicate) IsNot Nothing Then
                            If LocalRoot(CurReplicate) Is Nothing Then LocalRoot(CurReplicate) = MyNetwork().ZWRoot(CurReplicate)
                        End If
                        If LocalRoot(CurReplicate) Is Nothing Then
                            LocalRoot(CurReplicate) = New clsZWaveRoot_3dot0(CTRL_Node, CTRL_HomeIDRaw)
                        End If
                    End If
                Catch ex As Exception
                End Try

                If LocalRoot(CurReplicate) IsNot Nothing Then
                    ' Protocol info is requested only for nodes the init data marked as existing,
                    ' plus the controller itself. A missing reply for one node does not stop the
                    ' loop.
                    If (LocalRoot(CurReplicate).Exists) Or (CurReplicate = CTRL_Node) Then
                        Util.LogDebug("PROCEDURE: GetControllerInfo - FUNC_ID_ZW_GET_NODE_PROTOCOL_INFO for node " & CurReplicate.ToString)
                        REQ = FUNC_ID_ZW_GetNodeProtocolInfo(CurReplicate, True)
                        WaitForFinish(REQ, "GetControllerInfo Node=" & CurReplicate.ToString)
                    End If
                End If
                CurReplicate += 1
            Loop Until CurReplicate > 232


            Try
                NLRNet.UpdateNodeList()
                Dim zx As Integer = NLRNet.NodeCount
            Catch

            End Try

            If HSPI.mvarShutDown = True Then GoTo LEAVE

            If gZWave IsNot Nothing Then
                If gZWave.ZWMain IsNot Nothing Then
                    ' Security is only initialized for serial API versions above 2. InitFull is
                    ' still False at this point, so a failure is always logged as a warning and
                    ' the sequence continues.
                    If CTRL_SerialAPIVersion > 2 Then
                        Try
                            Init_ZWSecurity()
                        Catch ex As Exception

                            If InitFull = False Then
                                Util.LogWarning("Z-Wave Security failed Init(A): " & ex.Message)
                                Util.LogWarning("Your Z-Wave interface library version could not be determined so HomeSeer attempted to initialize security services for communication with nodes using the secure command class, but was unsuccessful.  Communication with devices using secure command classes will not be successful.")

                            End If
                        End Try
                    End If

                End If
            End If

            GetControllerInfo_CheckNodeInMain()

            Util.LogDebug(": PROCEDURE: GetControllerInfo - FINISHED OK")
            InitFull = True
        Catch ex As Exception
            Util.LogDebug(": PROCEDURE: GetControllerInfo - FINISHED (ERROR): " & ex.Message)
            GoTo LEAVE
        End Try

' Reached by falling out of the Try after InitFull is set True.
EXIT_FUNCTIONOK:
        inCGI = False
        Return True

' Every failure path ends here, releasing the re-entry flag and leaving InitFull False.
LEAVE:
        inCGI = False
        Util.LogDebug(": PROCEDURE: GetControllerInfo - FINISHED (ERROR)")
        InitFull = False


        Return False

    End Function


End Class

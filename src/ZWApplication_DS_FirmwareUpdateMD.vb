Imports Enums = Zensys.ZWave.Enums
Imports Zensys.Utils
Imports Zensys.ZWave
Imports Zensys.ZWave.Devices.Settings
Imports Zensys.ZWave.CommandClasses
Imports HomeSeerAPI
Imports Scheduler
Imports System.Text
Imports System.Threading
Imports System.Runtime.InteropServices
Imports Zensys.ZWave.Enums
Imports System.IO

Partial Friend Class ZWApplication

#Region " ZWave Command Wrappers For Commmand Classes"

    ''' <summary>
    ''' Routes are always assigned from the root device's node. Without Priority they are only
    ''' queued, and the result reports whether queuing went through.
    ''' </summary>
    Friend Function DS_AssignRoutesForAllDestNodes(ByRef zd As clsZWaveDevice, Priority As Boolean) As ZW_ConstantsEnums.ARR_Returns
        ' Use Get All Nodes for All Groups instead of collect from known routes, as we need
        ' a return route to/from nodes to which Zwave.dll may *know* a route since it told
        ' the device to set a route.  Checking for a known return route would check if Zwave.dll
        ' *thought* the device knew about a route, true or not, instead of getting a list of all nodes
        ' and issuing AssignReturnRoute to all of them - some of that is needed even if there was 
        ' already a route (for some reason) that apparently response, as apparently the command succeded even
        ' though the return route was not added.  This may be a bug in the SDK/controller side.

        If zd Is Nothing Then Return ZW_ConstantsEnums.ARR_Returns.Invalid_Environment
        If zd.API(Nothing) Is Nothing Then Return ZW_ConstantsEnums.ARR_Returns.Invalid_Environment

        Dim pZWDevice As clsZWaveDevice = Nothing
        If zd.PARENT Then
            pZWDevice = zd
        Else
            pZWDevice = zd.GetParent
        End If
        If pZWDevice Is Nothing Then Return ZW_ConstantsEnums.ARR_Returns.Invalid_Environment

        Dim myReturn As ZW_ConstantsEnums.ARR_Returns = ZW_ConstantsEnums.ARR_Returns.Successful
        Dim bLogMsg As String
        Dim bNAP As List(Of Byte) = Nothing
        Dim bFoundController As Boolean = False

        Try
            ' Source types 1 and 2 end with Controller_No_Function and type 3 with
            ' ARR_Not_Applicable. An exception while reading the type is logged and assignment
            ' continues.
            If pZWDevice.ZWRoot.BasicType = 2 Or _
            pZWDevice.ZWRoot.BasicType = 1 Then
                bLogMsg = "AddRoutesForAllDestNodes is exiting " & _
                          "as the source node " & _
                          Util.DeviceName(zd) & _
                          " is a Controller"
                Util.LogDebug(bLogMsg, Nothing, "")
                Return ZW_ConstantsEnums.ARR_Returns.Controller_No_Function
            End If
        Catch ex As Exception
            bLogMsg = "ERROR in AddRoutesForAllDestNodes for node " & _
                      Util.DeviceName(zd) & ": " & ex.Message
            Util.LogDebug(bLogMsg, Nothing, "")

        End Try

        Try
            If pZWDevice.ZWRoot.BasicType = 3 Then
                Return ZW_ConstantsEnums.ARR_Returns.ARR_Not_Applicable
            End If
        Catch ex As Exception

        End Try

        bNAP = GetAllNodesForAllGroups(pZWDevice)

        ' No association destinations means no routes are assigned at all, not even the one to the
        ' controller.
        If bNAP Is Nothing OrElse bNAP.Count < 1 Then
            bLogMsg = "AddRoutesForAllDestNodes for node " & Util.DeviceName(zd) & " cannot complete - no node list available."
            Util.LogDebug(bLogMsg, Nothing, "")
            Return ZW_ConstantsEnums.ARR_Returns.ARR_Not_Done
        End If

        Try
            ' If a controller interface is already among the destinations, the separate route to
            ' HomeSeer's controller at the end is skipped.
            For Each bN As Byte In bNAP
                If Me.mvarAPI.gZWave.IsControllerInterface(bN) Then
                    bFoundController = True
                End If

                ' With Priority each route is assigned directly, with a 150 ms pause between
                ' calls, and the first failure ends with ARR_Error. Otherwise each route is
                ' queued.
                If Priority Then
                    bLogMsg = "Assigning return route from node " & bN.ToString & " to " & Util.DeviceName(zd)
                    Util.LogInfo(bLogMsg, Nothing, "")

                    If Not pZWDevice.API(Nothing).Friend_FUNC_ID_ZW_AssignReturnRoute(pZWDevice.Node_ID(), bN, True) Then
                        Return ZW_ConstantsEnums.ARR_Returns.ARR_Error
                    End If

                    ':TRC: Friend_FUNC_ID_ZW_AssignReturnRoute() called. At this point the controller will try to find 5 best routes in ROM from the source node taking them in order. The Assign Return Route frame is sent to the first node of the routes until it is successful or if there is no route the frame is then sent from the controller to the destination node. Timeout is ACK duration of 1h second for each route tried on the source node - typically 5 seconds. Max timeout is 4 x5 = 20 seconds.

                    Util.DoWait(150)


                Else
                    If Not pZWDevice.API(Nothing).App.AssignReturnRoutes_Queued(pZWDevice, bN) Then
                        ' A refused queue request leaves the Try early with ARR_Error as the
                        ' result.
                        myReturn = ZW_ConstantsEnums.ARR_Returns.ARR_Error
                        Exit Try
                    End If

                End If
            Next

            ' The SUC/SIS return route is added only when the network has a SIS node and the
            ' controller supports that function.
            If Me.mvarAPI.gZWave.MyNetwork.SISNodeID > 0 AndAlso Me.mvarAPI.ControllerSupports.Supports(FUNC.FUNC_ID_ZW_ASSIGN_SUC_RETURN_ROUTE) Then
                If Priority Then
                    bLogMsg = "Assigning SIS return route for " & Util.DeviceName(pZWDevice)
                    Util.LogInfo(bLogMsg, Nothing, "")


                    ' A failed SUC return route does not change the result.
                    If Not pZWDevice.API(Nothing).Friend_FUNC_ID_ZW_AssignSUCReturnRoute(pZWDevice.Node_ID(), True) Then
                    End If

                    Util.DoWait(150)

                Else
                    If Not pZWDevice.API(Nothing).App.AssignSUCReturnRoutes_Queued(pZWDevice) Then
                        Exit Try
                    End If

                End If
            End If

            If Not bFoundController Then
                'at the end, assign the route for the primary controller
                If Priority Then
                    bLogMsg = "Assigning return route from " & Util.DeviceName(pZWDevice) & " to HomeSeer."
                    Util.LogInfo(bLogMsg, Nothing, "")

                    If Not pZWDevice.API(Nothing).Friend_FUNC_ID_ZW_AssignReturnRoute(pZWDevice.Node_ID(), pZWDevice.API(Nothing).CTRL_Node, True) Then
                        Return ZW_ConstantsEnums.ARR_Returns.ARR_Error
                    End If

                    ':TRC: Friend_FUNC_ID_ZW_AssignReturnRoute() called. At this point the controller will try to find 5 best routes in ROM from the source node taking them in order. The Assign Return Route frame is sent to the first node of the routes until it is successful or if there is no route the frame is then sent from the controller to the destination node. Timeout is ACK duration of 1h second for each route tried on the source node - typically 5 seconds. Max timeout is 4 x5 = 20 seconds.

                    Util.DoWait(150)

                Else
                    If Not pZWDevice.API(Nothing).App.AssignReturnRoutes_Queued(pZWDevice, pZWDevice.API(Nothing).CTRL_Node) Then
                        myReturn = ZW_ConstantsEnums.ARR_Returns.ARR_Error
                        Exit Try
                    End If

                End If
            End If

            myReturn = ZW_ConstantsEnums.ARR_Returns.Successful

        Catch ex As Exception
            Util.LogError("Adding return routes for all destination nodes of a device: " & ex.Message, Nothing, "")
            Util.LogDebug("Z-Wave Error Adding return routes for all destination nodes of a device: " & ex.Message, Nothing, "")
            myReturn = ZW_ConstantsEnums.ARR_Returns.Unknown
        End Try

        Return myReturn

    End Function

    Friend Function DS_Get_Protocol_NodeInfo(nodeid As System.Int32) As Boolean

        Util.LogDebug("Get_Protocol_NodeInfo, nodeid: " & nodeid.ToString, Nothing, "")

        If mvarAPI Is Nothing Then
            Util.LogDebug("HomeSeer cannot handle a Z-Wave command (Get Protocol Node Info) because the requested Z-Wave interface is not operational.", Nothing, "")
            Util.LogError("HomeSeer cannot handle a Z-Wave command (Get Protocol Node Info) because the requested Z-Wave interface is not operational.", Nothing, "")
            Return False
        End If

        ' The node info request is sent through the main interface regardless of which interface
        ' owns the node.
        Return Me.mvarAPI.Public_FUNC_ID_ZW_REQUEST_NODE_INFO(nodeid, False, True)

    End Function

    ''' <summary>
    ''' Sends an Alarm frame to a list of nodes
    ''' </summary>
    ''' <param name="NodeList">List of nodes to send to, if more than 1 node will send a multicast command</param>
    ''' <param name="Enabled">Alarm enabled (1) or disabled (0)</param>
    ''' <return>Return 0 if Alarm frame sent ok</return>
    ''' <return>Return 1 if NodeList parameter is invalid/missing</return>
    ''' <return>Return -1 (255) on error sending frame</return>
    ''' <remarks></remarks>
    Friend Function DS_Send_Alarm_Report(ByVal NodeList() As Byte, ByVal Enabled As Boolean, Optional Broadcast As Boolean = False) As Integer

        ' An empty or missing node list returns 1 before any IgnoreHAIL flag is changed.
        If NodeList Is Nothing Then Return 1

        If NodeList.Length < 1 Then Return 1

        ' The fourth byte is 255 when Enabled and 0 when disabled. The first three bytes are the
        ' same for both.
        Dim Command() As Byte = New Byte(3) {}
        Command(0) = 113
        Command(1) = 5
        Command(2) = 1
        Command(3) = CByte(Util.IIf(Enabled, 255, 0))

        ' Enabling marks only the listed nodes with IgnoreHAIL. Disabling clears the flag for
        ' every node ID from 1 to 233, not just the listed ones.
        For Each nd As Byte In NodeList
            If Enabled Then
                Try
                    Me.mvarAPI.gZWave.IgnoreHAIL(nd) = True
                Catch ex As Exception
                End Try
            End If
        Next

        If Not Enabled Then 'at least for now only after disable
            For nodecnt As Integer = 1 To 233
                Me.mvarAPI.gZWave.IgnoreHAIL(nodecnt) = False
            Next
        End If

        Dim tAPI As ZWaveAPI = Nothing
        Dim bResponse() As Byte = Nothing
        Dim MCastResult As Boolean = False

        Dim bLogData As String
        ' The broadcast goes to node 255 once per interface that owns at least one listed node.
        ' MCastResult, and so the log line, reflects only the last interface sent to.
        If Broadcast Then
            Dim bZAPIs As ZW_ConstantsEnums.ZWAPINodes()
            bZAPIs = Me.mvarAPI.gZWave.MatchNodesToZWAPI(NodeList)
            If bZAPIs IsNot Nothing Then
                If bZAPIs.Length > 0 Then
                    For n As Integer = 0 To bZAPIs.Length - 1
                        If bZAPIs(n).ZWAPI IsNot Nothing Then
                            If bZAPIs(n).colNodes.Count > 0 Then
                                'no CRC16 otherwise need to create the CRC send message seperately, so it's different and does 6 addl bytes
                                MCastResult = bZAPIs(n).ZWAPI.MASTER_Send_Data(255, -1, Command, False, Zensys.ZWave.CommandClasses.Types.NONE, Nothing, bResponse, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False)
                            End If
                        End If
                    Next
                End If
            End If
            bLogData = "Broadcast ALARM_SET sent to " & NodeList.Count.ToString & " nodes, transmission " & Util.IIf(MCastResult, "was completed successfully.", "failed.").ToString
            Util.LogDebug(bLogData, Nothing, "")

        Else
            ' Multicast is used only when more than one node is listed. A single node goes only
            ' through the per-node loop below.
            If NodeList.Length > 1 Then
                Dim bZAPIs As ZW_ConstantsEnums.ZWAPINodes()
                bZAPIs = Me.mvarAPI.gZWave.MatchNodesToZWAPI(NodeList)
                If bZAPIs IsNot Nothing Then
                    If bZAPIs.Length > 0 Then
                        For n As Integer = 0 To bZAPIs.Length - 1
                            If bZAPIs(n).ZWAPI IsNot Nothing Then
                                If bZAPIs(n).colNodes.Count > 0 Then
                                    Dim mcres As Boolean = bZAPIs(n).ZWAPI.MASTER_Send_Multicast(CByte(bZAPIs(n).colNodes.Count), bZAPIs(n).colNodes.ToArray, Command, ZW_ControllerConst.transmit_options_values.TRANSMIT_OPTION_AUTO_ROUTE, True)
                                End If
                            End If
                        Next
                    End If
                End If
            End If
        End If

        Dim bNFNodes As String = ""
        Dim SendErrors As Integer = 0
        Dim NodeErrors As Integer = 0

        ' Every listed node also gets its own singlecast after any broadcast or multicast. A node
        ' with no interface returns -1 at once and skips the nodes after it.
        For Each nd As Byte In NodeList

            tAPI = Nothing

            'Kludge to avoid busy crash when shutting down
            Try
                tAPI = Me.mvarAPI.gZWave.GetInterfaceZWAPI(nd)
            Catch ex As Exception
                tAPI = Nothing
            End Try
            'end kludge

            If tAPI Is Nothing Then
                Util.LogDebug("HomeSeer cannot handle a Z-Wave command (SEND NOTIFICATION REPORT) because the requested Z-Wave interface is not operational.", Nothing, "")
                Util.LogError("HomeSeer cannot handle a Z-Wave command (SEND NOTIFICATION REPORT) because the requested Z-Wave interface is not operational.", Nothing, "")
                Return -1
            End If

            If Not tAPI.MASTER_Send_Data(nd, -1, Command, False, Zensys.ZWave.CommandClasses.Types.NONE, Nothing, bResponse, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False) Then
                ' SendErrors counts downward, so any value below zero means at least one node
                ' failed. The names of failed nodes are collected for the log.
                SendErrors -= 1
                If bNFNodes.Trim = "" Then
                    bNFNodes = nd.ToString
                Else
                    bNFNodes &= ", " & nd.ToString
                End If
            End If

        Next

        If SendErrors < 0 Then
            Util.LogError("Failed sending Z-Wave command to some nodes of a multi-node Notification command.  Failed to send to: " & bNFNodes, Nothing, "")
            If Enabled = False Then
                'no sense checking for new nodes when trying to disable protocol command
                Return -1
            End If
        End If
        ' Any failed node makes the result -1, whether enabling or disabling. 0 means every
        ' singlecast was sent.
        If SendErrors < 0 Then
            Return -1
        End If

        Return 0

    End Function

    ''' <summary>
    ''' Errors come back as text starting with "ERROR - ". Any other text is the result of
    ''' ASSOCIATION_ASSOCIATION_SET.
    ''' </summary>
    Friend Function DS_Set_Association_Add_SingleNode(ByVal source_id As Byte, ByVal dest_id As Class_NoObfuscation.AssNodeEnd, ByVal group As Byte, Optional Priority As Boolean = False) As String

        Dim dv As clsZWaveDevice = Nothing

        If InvalidNode(source_id) Then
            Return "ERROR - Invalid source node id " & source_id.ToString
        End If
        If InvalidNode(dest_id.Node) Then
            Return "ERROR - Invalid destination node id " & dest_id.ToString
        End If

        Try
            ' The association is set on the root device of the source node. A failed lookup is
            ' reported as no association support.
            dv = (Me.mvarAPI.gZWave.Find_Root_Device_Using_ZWave_NodeID(source_id))
        Catch
            dv = Nothing
        End Try

        If dv Is Nothing Then
            Return "ERROR - node " & source_id.ToString & " does not support Associations."
        End If

        Return ASSOCIATION_ASSOCIATION_SET(dv, dest_id, group, Priority)

    End Function


    Friend Function FIRMWARE_UPDATE_MD_FIRMWARE_GET(nodeid As System.Byte) As Byte()

        'The Firmware MD Get command does not take any parameters and is returned a Firmware MD report.
        Dim bResponse() As Byte = Nothing
        ' The failure result is the five ASCII bytes of "ERROR", not Nothing. Callers tell failure
        ' apart by comparing against those bytes.
        Dim rptERROR() As Byte = System.Text.Encoding.ASCII.GetBytes("ERROR")
        Dim Command() As Byte
        Command = FrameGenerator.Zw_FirmwareMdGetFrame()
        If mvarAPI.MASTER_Send_Data(nodeid, -1, Command, True, Zensys.ZWave.CommandClasses.Types.FIRMWARE_UPDATE, New Byte() {2}, bResponse, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False) Then

            'now check the incoming data in bResponse, this returns the ASCII for "ERROR"
            'instead of a Byte() on error, so handle accordingly.
            If bResponse Is Nothing Then
                Return rptERROR
            ElseIf bResponse.Length < 6 Then
                Return rptERROR
            ElseIf bResponse(0) <> Zensys.ZWave.CommandClasses.Types.FIRMWARE_UPDATE Then
                Return rptERROR
            ElseIf bResponse(1) <> 2 Then
                Return rptERROR
            End If
            Return bResponse
        Else
            Return rptERROR
        End If

    End Function

    ''' <summary>
    ''' Handler to process a Reporting of the Firmware details
    ''' </summary>
    ''' <param name="NodeID"></param>
    ''' <param name="Payload">The three Bytes of Payload data for the Firmware Report (not the Class ID, Command Byte or Length Bytes that make up a frame)</param>
    ''' <return>Returns True on success, False on error</return>
    ''' <remarks></remarks>
    Friend Function FIRMWARE_UPDATE_MD_FIRMWARE_UPDATE_MD_REPORT(NodeID As System.Byte, Payload() As System.Byte) As Boolean

        If Payload Is Nothing Then Return False
        If Payload(0) <> Zensys.ZWave.CommandClasses.Types.FIRMWARE_UPDATE Then Return False
        If Payload(1) <> 2 Then Return False

        Dim ZWRoot As clsZWaveDevice = Nothing
        Try
            ZWRoot = (Me.mvarAPI.gZWave.Find_Root_Device_Using_ZWave_NodeID(NodeID))
        Catch
            ZWRoot = Nothing
        End Try
        If ZWRoot Is Nothing Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Request the node begin an update of the firmware filename
    ''' </summary>
    ''' <param name="nodeid"></param>
    ''' <param name="MFGID">2 bytes for Manu ID of complete device, in Big-Endian format</param>
    ''' <param name="FirmwareID">2 bytes for Firmware ID of the complete firmware, in Big-Endian format</param>
    ''' <param name="Checksum">2 bytes for Checksum of complete firmware image, in Big-Endian format and the complete firmware image CRC16</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function FIRMWARE_UPDATE_MD_FIRMWARE_UPDATE_REQUEST_GET(nodeid As System.Byte, ByVal MFGID() As System.Byte, ByVal FirmwareID() As System.Byte, ByVal Checksum() As System.Byte) As ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS

        'not a big fan of enums for return values and such but prob need better to build the error messages
        Dim Command() As Byte = New Byte(7) {}
        Dim bResponse() As Byte = Nothing

        Dim DENIED As ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS = ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS.BAD_ERROR

        Command(0) = Zensys.ZWave.CommandClasses.Types.FIRMWARE_UPDATE
        Command(1) = 3

        If MFGID Is Nothing Then
            Return DENIED
        End If
        If MFGID.Length <> 2 Then
            Return DENIED
        End If
        If FirmwareID Is Nothing Then
            Return DENIED
        End If
        If FirmwareID.Length <> 2 Then
            Return DENIED
        End If
        If Checksum Is Nothing Then
            Return DENIED
        End If
        If Checksum.Length <> 2 Then
            Return DENIED
        End If

        Command(2) = MFGID(0)
        Command(3) = MFGID(1)

        ' MFGID is copied in the order given, but FirmwareID and Checksum are written with their
        ' two bytes swapped. FirmwareID {&H12, &H34} goes out as &H34, &H12.
        Command(4) = FirmwareID(1)
        Command(5) = FirmwareID(0)

        Command(6) = Checksum(1)
        Command(7) = Checksum(0)

        ' The node must answer with command 4. Its third byte is returned as the status, and every
        ' send or format failure is returned as BAD_ERROR.
        If Not mvarAPI.MASTER_Send_Data(nodeid, -1, Command, True, Zensys.ZWave.CommandClasses.Types.FIRMWARE_UPDATE, New Byte() {4}, bResponse, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False) Then
            Return DENIED
        End If

        If bResponse Is Nothing Then
            Return DENIED
        ElseIf bResponse.Length < 3 Then
            Return DENIED
        ElseIf bResponse(0) <> Zensys.ZWave.CommandClasses.Types.FIRMWARE_UPDATE Then
            Return DENIED
        ElseIf bResponse(1) <> 4 Then
            Return DENIED
        End If

        Return CType(bResponse(2), ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS)

    End Function

    ''' <summary>
    ''' Handler to process a Frimware Update Request/Report frame
    ''' </summary>
    ''' <param name="NodeID"></param>
    ''' <param name="Payload">The one Byte of Payload data for the Firmware Update Request Report (not the Class ID, Command Byte or Length Bytes that make up a frame)</param>
    ''' <return>Returns True on success, False on error</return>
    ''' <remarks></remarks>
    Friend Function FIRMWARE_UPDATE_MD_FIRMWARE_UPDATE_REQUEST_REPORT(NodeID As System.Byte, Payload() As System.Byte) As Boolean

        If Payload Is Nothing Then Return False
        If Payload(0) <> Zensys.ZWave.CommandClasses.Types.FIRMWARE_UPDATE Then Return False
        If Payload(1) <> 4 Then Return False

        Dim ZWRoot As clsZWaveDevice = Nothing
        Try
            ZWRoot = (Me.mvarAPI.gZWave.Find_Root_Device_Using_ZWave_NodeID(NodeID))
        Catch
            ZWRoot = Nothing
        End Try
        If ZWRoot Is Nothing Then Return False

        ' Payload holds class and command in its first two bytes, so the status is the third byte.
        ZWRoot.Firmware_Status = CType(Payload(2), ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS)

        Return True
    End Function

    ''' <summary>
    ''' Handler to process the Frimware Update Status report frame
    ''' </summary>
    ''' <param name="NodeID"></param>
    ''' <param name="Payload">The one Byte of Payload data for the Firmware Update Status report (not the Class ID, Command Byte or Length Bytes that make up a frame)</param>
    ''' <return>Returns True on success, False on error</return>
    ''' <remarks></remarks>
    Friend Function FIRMWARE_UPDATE_MD_FIRMWARE_UPDATE_STATUS_REPORT(NodeID As System.Byte, Payload() As System.Byte) As Boolean

        If Payload Is Nothing Then Return False
        If Payload(0) <> Zensys.ZWave.CommandClasses.Types.FIRMWARE_UPDATE Then Return False
        If Payload(1) <> 7 Then Return False

        Dim ZWRoot As clsZWaveDevice = Nothing
        Try
            ZWRoot = (Me.mvarAPI.gZWave.Find_Root_Device_Using_ZWave_NodeID(NodeID))
        Catch
            ZWRoot = Nothing
        End Try
        If ZWRoot Is Nothing Then Return False

        ' Payload holds class and command in its first two bytes, so the completion status is the
        ' third byte.
        ZWRoot.Firmware_Completion_Status = CType(Payload(2), ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_STATUS_REPORT_STATUS)

        Return True
    End Function

    ''' <summary>
    ''' Handler to process a Firmware Update MD Get frame
    ''' </summary>
    ''' <param name="NodeID"></param>
    ''' <param name="Payload">The three Bytes of Payload data for the Firmware Report Get (not the Class ID, Command Byte or Length Bytes that make up a frame)</param>
    ''' <return>Returns True on success, False on error</return>
    ''' <remarks></remarks>
    Friend Function FIRMWARE_UPDATE_MD_FIRMWARE_UPDATE_MD_REPORT(NodeID As System.Byte, Payload() As System.Byte, ByRef ReceiveFlags As ReceiveFlags) As Boolean

        If Payload Is Nothing Then Return False
        If Payload.Length < 5 Then Return False
        If Payload(0) <> Zensys.ZWave.CommandClasses.Types.FIRMWARE_UPDATE Then Return False
        If Payload(1) <> 5 Then Return False

        ' The reply is sent with the same CRC16 and security encapsulation that the device used
        ' for its request.
        Dim CRC16 As ZW_ConstantsEnums.ZWCRC16Trans = ZW_ConstantsEnums.ZWCRC16Trans.Undefined
        Dim ZWSecure As ZW_ConstantsEnums.ZWSecureTrans = ZW_ConstantsEnums.ZWSecureTrans.Undefined

        If ReceiveFlags IsNot Nothing Then
            If ReceiveFlags.IsCRC16 Then
                CRC16 = ZW_ConstantsEnums.ZWCRC16Trans.CRC16
            End If
            If ReceiveFlags.IsSecurity Then
                ZWSecure = ZW_ConstantsEnums.ZWSecureTrans.Secure
            End If
        End If

        Dim ZWRoot As clsZWaveDevice = Nothing
        Try
            ZWRoot = (Me.mvarAPI.gZWave.Find_Root_Device_Using_ZWave_NodeID(NodeID))
        Catch
            ZWRoot = Nothing
        End Try
        If ZWRoot Is Nothing Then Return False

        Dim ReportsRequested As Byte
        Dim hi_runbool_ReportNumber As Byte
        Dim lo_ReportNumber As Byte
        Dim wReportNumber As UInt16

        Dim FragmentSize As Integer = ZWRoot.Firmware_Max_Frag_Size
        Dim doCRC As Boolean = False
        ' The frame is FragmentSize + 6 bytes: class, command 6, report number high and low, the
        ' firmware data, then two checksum bytes. With a fragment size of 40 that is 46 bytes,
        ' indices 0 to 45. Version 1 of the class has no checksum, so for such a node the frame
        ' is cut after the data before it is sent.
        Dim OutFrame() As Byte = New Byte(FragmentSize + 5) {}
        Dim bResponse() As Byte = Nothing

        Dim FrameStart As Integer = 0
        Dim sFirmwUpdateFile As String = ""
        Dim sFileName As String = ""

        Dim FragSize As Integer

        ' The checksum covers the four header bytes plus the data but not the two checksum bytes
        ' themselves, so this buffer is two bytes shorter than OutFrame.
        Dim CRCRPlayload() As Byte = New Byte(FragmentSize + 3) {}

        Try
            ' An abort set on the device stops the reply before any file is read. It is checked
            ' again before every record in the loop below.
            If ZWRoot.Firmware_Abort Then
                Return False
            End If
            ' Any array longer than 1000 bytes counts as already loaded, so the file is read only
            ' once per device. A file of 1000 bytes or fewer is rejected below and re-read on
            ' every request.
            If ZWRoot.FIRMWARE_UPDATE IsNot Nothing AndAlso ZWRoot.FIRMWARE_UPDATE.Length > 1000 Then
                'this array has been loaded or is in the process of being loaded.
            Else
                'load the firmware file into this array

                sFileName = ZWRoot.ZWRoot.HomeID & "_" & NodeID.ToString
                ' The file path comes from section Firmware_Update, key HomeID_NodeID. A missing
                ' or blank entry means no update is set up for this node, and the request is
                ' refused.
                sFirmwUpdateFile = Util.GetINISetting("Firmware_Update", sFileName, "").Trim

                If sFirmwUpdateFile Is Nothing Then sFirmwUpdateFile = ""
                'no update file name, so return false
                If String.IsNullOrEmpty(sFirmwUpdateFile.Trim) Then
                    Return False
                End If

                'load file name doesn't exist
                If Not File.Exists(Util.FixPath(sFirmwUpdateFile)) Then
                    Return False
                End If

                Try
                    ZWRoot.FIRMWARE_UPDATE = My.Computer.FileSystem.ReadAllBytes(Util.FixPath(sFirmwUpdateFile))
                Catch ex As Exception
                    ZWRoot.FIRMWARE_UPDATE = Nothing
                    'continue on to check for problems with the array after the loading attempt
                End Try
                If ZWRoot.FIRMWARE_UPDATE IsNot Nothing AndAlso ZWRoot.FIRMWARE_UPDATE.Length > 1000 Then
                    'success on loading the firmware
                Else
                    Return False  'something went wrong and the array isn't loaded
                End If

            End If

            ReportsRequested = Payload(2)

            hi_runbool_ReportNumber = Payload(3)
            lo_ReportNumber = Payload(4)

            ' A request for zero reports cannot be answered and ends with False.
            If ReportsRequested < 1 Then
                Util.LogError("Error, FIRMWARE_UPDATE_MD_GET received that is requesting 0 reports.  Can not continue, too confused.", Nothing, "")
                Return False
            End If

            Try
                ' The version check fails quietly. Any exception leaves doCRC at its initial
                ' value.
                If ZWRoot.API(Nothing).MyNetwork.CCVersion(ZWRoot.Node_ID, CommandClasses.Types.FIRMWARE_UPDATE) > 1 Then
                    doCRC = True
                Else
                    'Zensys CR6806 Workaround
                    Try
                        Dim MaxVer As Byte = VERSION_VERSION_COMMAND_CLASS_GET(NodeID, CommandClasses.Types.FIRMWARE_UPDATE, False)
                        If MaxVer > 1 Then
                            doCRC = True
                        End If
                        ' The version learned by the query is stored in CCVersion, so later
                        ' requests from this node take the first branch and skip the query.
                        ZWRoot.API(Nothing).MyNetwork.CCVersion(ZWRoot.Node_ID, CommandClasses.Types.FIRMWARE_UPDATE) = MaxVer
                    Catch ex As Exception
                        'do nothing
                    End Try
                End If
            Catch ex As Exception
                'do nothing
            End Try

            'The combination of the runbool and the lower 7 bits make up the first (or only) report number to send

            wReportNumber = CType((hi_runbool_ReportNumber And &H7F) << 8, UInt16)
            ' The report number is the low 7 bits of Payload(3) as the high byte and Payload(4) as
            ' the low byte. Payload(3) = &H81 and Payload(4) = &H02 give (&H01 << 8) Or &H02 =
            ' 258; the top bit of Payload(3) is dropped.
            wReportNumber = wReportNumber Or lo_ReportNumber

            If wReportNumber < 1 Then
                'Stop because we can't send RecordNumber 0!
                Return False
            End If

            'this is looking forward to dealing with complex multiple number reports, but
            'apparently hard to find a HomeSeer Z-Wave device that requests more than
            'one record in a composite bundle, most every device seems to request 1-by-1.
            For i As Integer = wReportNumber To wReportNumber + (ReportsRequested - 1)

                If ZWRoot.Firmware_Abort Then
                    Util.LogWarning("Received a request for a firmware record to be sent to " & Util.DeviceName(ZWRoot) & " but the firmware upload has been ABORTED.", Nothing, "")
                    Return False
                End If

                'wReportNumber - 1 since even HomeSeer's number records from 1 to N but wants to address them from 0 to N-1
                'so Report 1 is frame 0 etc.
                FrameStart = (wReportNumber - 1) * FragmentSize

                ' Records are numbered from 1, so report 3 with a fragment size of 40 starts at
                ' offset 80. A request that starts past the end of the image ends the reply with
                ' False.
                If FrameStart > ZWRoot.FIRMWARE_UPDATE.Length - 1 Then
                    Return False
                End If

                FragSize = FragmentSize

                ZWRoot.Firmware_Byte_Count = FrameStart

                ' This is the last fragment, either short or an exact fit, because of >=. With a
                ' 1030 byte image and fragment size 40, report 26 starts at 1000 and carries 30
                ' bytes. OutFrame then shrinks to 36 bytes, and bit 15 of the report number marks
                ' it as the last record.
                If FrameStart + FragmentSize >= ZWRoot.FIRMWARE_UPDATE.Length Then
                    FragSize = ZWRoot.FIRMWARE_UPDATE.Length - FrameStart
                    ' ReDim discards the old contents. That is harmless only because every header,
                    ' data and checksum byte is written again below.
                    ReDim OutFrame(FragSize + 5)
                    wReportNumber = wReportNumber Or &H8000
                End If

                OutFrame(0) = Zensys.ZWave.CommandClasses.Types.FIRMWARE_UPDATE
                OutFrame(1) = 6
                ' The report number goes out high byte first, including the last-record flag in
                ' bit 15 when it is set.
                OutFrame(2) = CType(((wReportNumber And &HFF00) >> 8), Byte)
                OutFrame(3) = CType(wReportNumber And &HFF, Byte)
                ' The checksum buffer must match the shorter frame, or the checksum would also
                ' cover stale bytes from the previous full fragment.
                If FragSize <> FragmentSize Then ReDim CRCRPlayload(FragSize + 3)

                Try
                    Array.Copy(ZWRoot.FIRMWARE_UPDATE, FrameStart, OutFrame, 4, FragSize)
                Catch ex As Exception
                    Util.LogError("Exception copying firmware data for firmware update to node " & NodeID.ToString & ", Report=" & wReportNumber.ToString & ", O=" & FrameStart.ToString & ", S=" & FragSize.ToString & ", L=" & ZWRoot.FIRMWARE_UPDATE.Length.ToString & " Ex=" & ex.Message, Nothing, "")
                    Return False
                End Try

                If doCRC Then
                    Try
                        ' FragSize + 4 bytes are copied so the checksum covers header and data.
                        ' The result is stored high byte first in the last two bytes of OutFrame.
                        Array.Copy(OutFrame, 0, CRCRPlayload, 0, FragSize + 4)
                    Catch ex As Exception
                        Util.LogError("Exception copying firmware output for CRC calculation for node " & NodeID.ToString & ", Out=" & OutFrame.Length.ToString & ", S=" & (FragSize + 4).ToString & ", L=" & CRCRPlayload.Length.ToString & " Ex=" & ex.Message, Nothing, "")
                        Return False
                    End Try

                    Dim CRCMsg As New List(Of Byte)(CRCRPlayload)
                    Dim FragCrc16 As Int16 = 0
                    FragCrc16 = Zensys.Utils.Util.CalcCrc16(CRCMsg)
                    Dim CrcB As Byte = CByte((FragCrc16 And &HFF00) >> 8)
                    OutFrame(OutFrame.Length - 2) = CrcB
                    CrcB = CByte(FragCrc16 And &HFF)
                    OutFrame(OutFrame.Length - 1) = CrcB
                Else
                    ReDim Preserve OutFrame(FragSize + 3)
                End If

                ' A failed send stops the remaining records of this request. The device has to ask
                ' again for them.
                If Not mvarAPI.MASTER_Send_Data(NodeID, -1, OutFrame, False, Zensys.ZWave.CommandClasses.Types.FIRMWARE_UPDATE, Nothing, bResponse, False, ZWSecure, CRC16, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False) Then
                    Return False
                End If

                'no reason to abort an upgrade if they won't tell us how many frames they received at the end
                Try
                    ' Any failure while recording progress is ignored, so it cannot turn an
                    ' already sent frame into a failed reply.
                    ZWRoot.Firmware_Record_Sent = CType(wReportNumber, Int16)
                Catch ex As Exception

                End Try
                ' The record sent is chosen by wReportNumber, not by the loop counter i. It
                ' advances here at the end of each pass, so a multi-report request walks through
                ' consecutive records.
                wReportNumber += 1
            Next

            Return True

        Catch ex As Exception
            Util.LogError("Exception sending firmware report #" & wReportNumber.ToString & " for node " & NodeID.ToString & ", Ex=" & ex.Message, Nothing, "")
            Return False
        End Try

    End Function
    Friend Function ASSOCIATION_ASSOCIATION_GET_All_Associations(ByRef zd As clsZWaveDevice, Priority As Boolean) As Boolean

        If zd Is Nothing Then Return False
        If InvalidNode(zd.Node_ID) Then Return False

        Dim zParent As clsZWaveDevice = Nothing

        If zd.PARENT Then
            zParent = zd
        Else
            zParent = zd.GetParent
        End If


        If zParent Is Nothing Then Return False

        Util.LogInfo("Getting association information for " & Util.DeviceName(zd), Nothing, "")

        ' This device type gets a fixed single association group 1 without being queried.
        If clsZwave.IsDanfossRETBZ(zParent) Then
            zParent.ZWRoot.Associations.Num_Ass_Groups_Reported = 1
            zParent.ZWRoot.Associations.AddGroup(1)
            Return True
        End If

        Try

            ' The device is saved only when all associations were read. A failed read leaves the
            ' stored record unchanged.
            Dim gRes As Boolean = XDS_Get_All_Associations(zParent, Priority)

            If gRes Then
                Globals.DoDBConfigItem(Util.DBDoWhat.SaveZWDevice, zParent, zParent.dvRef)
                Try
                    Globals.DoDBConfigItem(Util.DBDoWhat.SaveZWDevice, zParent, zParent.dvRef)
                Catch ex As Exception
                End Try
            End If

            Return gRes


        Catch ex As Exception

            Return False
        End Try

    End Function

    Friend Function VERSION_VERSION_CLASS_GET_CD(ByRef CD As clsDevicesInfo, CC2Get As Types) As Byte

        ' A device without the VERSION class returns 0, so 0 also means the version is unknown.
        If Not CD.CheckClass(Types.VERSION) Then Return 0 'Only if this device handles the command class does it support the version class

        Dim bSendSecure = False

        ' Manufacturer_ID 59 makes the version query run with bSendSecure set.
        If CD.Manufacturer_ID = 59 Then
            'Kludge
            bSendSecure = True
        End If


        Return VERSION_VERSION_COMMAND_CLASS_GET(CD.Node_ID, CC2Get, bSendSecure)

    End Function

    Friend Function VERSION_VERSION_CLASS_GET_Device(ByRef zd As clsZWaveDevice, CC2Get As Types, Optional NoQueue As Boolean = False) As Byte

        If Not zd.ZWRoot.CheckClass(Types.VERSION) Then Return 0 'Only if this device handles the command class does it support the version class

        Dim bSendSecure = False

        ' Manufacturer_ID 59 makes the version query run with bSendSecure set, the same as the
        ' clsDevicesInfo overload.
        If zd.ZWRoot.Manufacturer_ID = 59 Then
            'Kludge
            bSendSecure = True
        End If


        Return VERSION_VERSION_COMMAND_CLASS_GET(zd.Node_ID, CC2Get, bSendSecure)

    End Function
#End Region

End Class

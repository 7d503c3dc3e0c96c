' Builds Z-Wave association and barrier-operator command frames as byte arrays, sends them through
' mvarAPI.MASTER_Send_Data and interprets the replies. The association functions first resolve the
' root (parent) device and check which association command classes it reports. They then choose
' between a multi-channel frame built by hand and a plain association frame from
' Zensys.ZWave.FrameGenerator. The two GET functions parse a report into a list of node/endpoint
' pairs, and the device-based one also writes that list into the device's association table and
' saves the device. The barrier functions reduce a target level to closed (0) or open (255), send
' it at once or queue it for wake-up, request the current state, and turn a reported state byte
' into text.
Imports System
Imports System.Web
Imports System.Array
Imports System.Diagnostics.Process
Imports System.Text
Imports System.Threading
Imports HomeSeerAPI
Imports Scheduler
Imports Zensys.ZWave
Imports Zensys.ZWave.Enums
Imports Zensys.ZWave.CommandClasses
Imports System.Collections.Generic
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Runtime.InteropServices
Imports HSZWLib.Class_NoObfuscation
Imports HSZWLib.Class_NoObfuscation.clsAssInformationV3
Imports HSZWLib.Class_NoObfuscation.clsDefaultDeviceSettings


Partial Friend Class ZWApplication

    ''' <summary>
    ''' Removes association targets from one group of the root device and returns True on success,
    ''' with a readable message in Result. An empty or Nothing RemoveNodes, or group 0, sends the
    ''' short three-byte remove frame, which the success message reports as removing every
    ''' association in the group, or on the device when group is 0.
    ''' </summary>
    Friend Function MULTI_CHANNEL_ASSOCIATION_ASSOCIATION_REMOVE(ByRef zdFrom As clsZWaveDevice, ByVal group As Byte, ByVal RemoveNodes() As AssNodeEnd, ByRef Result As String) As Boolean
        Dim Data() As Byte = Nothing
        Dim retData() As Byte = Nothing
        Dim zdParent As clsZWaveDevice
        Dim strTemp As String = ""
        Dim intTemp As Integer = 0
        If zdFrom Is Nothing Then
            Result = "Error, device to remove associations from is NOTHING"
            Return False
        End If
        If zdFrom.ZWData Is Nothing Then
            Result = "Error, device to remove associations from has DATA that is NOTHING"
            Return False
        End If
        ' Endpoint devices carry no association capability of their own, so the class check and
        ' the send both go to the parent (root) node.
        zdParent = Nothing
        If zdFrom.PARENT Then
            zdParent = zdFrom
        Else
            zdParent = zdFrom.GetParent()
        End If
        If zdParent Is Nothing Then
            Result = "Error, could not find the parent device for the device to remove associations from."
            Return False
        End If

        If zdParent.ZWRoot.CheckClass(Types.COMMAND_CLASS_MULTI_CHANNEL_ASSOCIATION) = False Then
            Result = "Node " & DeviceName(zdParent) & " does not support Multi-Channel Association."
            Return False
        End If

        ' Only entries with a non-zero Node are kept. While collecting them, intTemp counts the
        ' entries that have an endpoint and strTemp builds the comma-separated list used in the
        ' success message, written as node or node(endpoint).
        Dim aryNodeList As New List(Of AssNodeEnd)
        Try
            If RemoveNodes IsNot Nothing Then
                If RemoveNodes.Length > 0 Then
                    For Each anend As AssNodeEnd In RemoveNodes
                        If anend.Node > 0 Then
                            ' The first kept entry starts strTemp without a leading comma.
                            ' Checking the list count instead of the loop position means skipped
                            ' zero-node entries never leave a stray separator.
                            If aryNodeList.Count = 0 Then
                                If anend.Endpoint > 0 Then
                                    intTemp += 1
                                    strTemp = anend.Node.ToString & "(" & anend.Endpoint.ToString & ")"
                                Else
                                    strTemp = anend.Node.ToString
                                End If
                            Else
                                If anend.Endpoint > 0 Then
                                    intTemp += 1
                                    strTemp = strTemp & ", " & anend.Node.ToString & "(" & anend.Endpoint.ToString & ")"
                                Else
                                    strTemp = strTemp & ", " & anend.Node.ToString
                                End If
                            End If
                            aryNodeList.Add(anend)
                        End If
                    Next
                End If
            End If
            If (aryNodeList.Count = 0) Or (group = 0) Then
                ReDim Data(2)
                Data(0) = CByte(Types.COMMAND_CLASS_MULTI_CHANNEL_ASSOCIATION)
                Data(1) = &H4 ' COMMAND_REMOVE
                Data(2) = group
            Else
                ' The frame layout is three header bytes, then the plain node ids, then a single 0
                ' marker, then two bytes per endpoint target. For 2 plain nodes and 1 endpoint
                ' target: intTemp2 = 2 and intTemp3 = 3, so ReDim Data(7) gives 8 bytes = 3 + 2 +
                ' 1 + 2.
                If intTemp > 0 Then
                    Dim intTemp2 As Integer = aryNodeList.Count - intTemp
                    Dim intTemp3 As Integer = (intTemp * 2) + 1
                    ReDim Data(intTemp2 + intTemp3 + 2)
                Else
                    ' With no endpoint targets there is no marker, so the array needs 3 header
                    ' bytes plus one byte per node. ReDim's upper bound of Count + 2 gives exactly
                    ' that.
                    ReDim Data(aryNodeList.Count + 2)
                End If
                Data(0) = CByte(Types.COMMAND_CLASS_MULTI_CHANNEL_ASSOCIATION)
                Data(1) = &H4 ' COMMAND_REMOVE
                Data(2) = group
                Dim intCounter As Integer = 3
                ' Plain nodes must come before the marker. The list is therefore walked twice,
                ' first for entries without an endpoint and then for entries with one, whatever
                ' their order in RemoveNodes.
                For Each anend As AssNodeEnd In aryNodeList
                    If anend.Endpoint = 0 Then
                        Data(intCounter) = anend.Node
                        intCounter += 1
                    End If
                Next
                If intTemp > 0 Then
                    Data(intCounter) = CByte(0)
                    intCounter += 1
                    For Each anend As AssNodeEnd In aryNodeList
                        If anend.Endpoint > 0 Then
                            Data(intCounter) = anend.Node
                            intCounter += 1
                            ' The high bit is cleared so the byte is read as a single endpoint
                            ' number. In the reports parsed below, a set high bit marks a bit mask
                            ' of endpoints.
                            Data(intCounter) = CByte(anend.Endpoint And &H7F)
                            intCounter += 1
                        End If
                    Next
                End If
            End If

            ' The frame is sent to the root node with endpoint -1 and without waiting for a
            ' report, so success means only that the send call returned True, not that the device
            ' confirmed the removal.
            If Not (mvarAPI.MASTER_Send_Data(zdParent.Node_ID, -1, Data, False, 0, Nothing, retData, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False)) Then
                Result = "Removing Association failed"
                Return False
            End If

            ' The result text follows the same test that chose the frame shape. Group 0 is
            ' reported as a device-wide removal even when specific nodes were passed, because
            ' those nodes were never put into the frame.
            If ((aryNodeList.Count = 0) Or (group = 0)) Then
                If group = 0 Then
                    Result = "All associations have been removed from " & DeviceName(zdFrom)
                    Util.LogInfo(Result)
                    Return True
                Else
                    Result = "All associations have been removed from group " & group.ToString & " on " & DeviceName(zdFrom)
                    Util.LogInfo(Result)
                    Return True
                End If
            Else
                Result = "Associations " & strTemp & " have been removed from group " & group.ToString & " on " & DeviceName(zdFrom)
                Util.LogInfo(Result)
                Return True
            End If
        Catch abortException As ThreadAbortException
            Result = "Aborted"
            Return False
        Catch ex As Exception
            Result = "Removing Association failed" & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds one association target to a group and returns a status string. Failures start with
    ''' "ERROR - ", and success returns "Association set successfully". Supported classes are
    ''' checked on the parent device, while the frame itself is sent to zd.Node_ID.
    ''' </summary>
    Friend Function ASSOCIATION_ASSOCIATION_SET(ByRef zd As clsZWaveDevice, ByVal dest_id As AssNodeEnd, ByVal group As Byte, Optional ByVal Priority As Boolean = False) As String

        Dim data() As Byte
        Dim stuff As String = ""
        Dim returnMessage As String = ""
        Dim dataRet() As Byte = Nothing
        Dim api As ZWaveAPI = Nothing
        Dim pzd As clsZWaveDevice = Nothing
        Dim Try_mc As Boolean = False
        Try
            If zd Is Nothing Then
                Return "ERROR - Invalid source node provided to add association command."
            End If
            ' dest_id.Node is checked for validity, but dest_id.Endpoint is checked only to decide
            ' whether the multi-channel frame is needed.
            If ZWave_Utils.InvalidNode(dest_id.Node) Then
                Return "ERROR - Invalid destination node id " & dest_id.ToString
            End If
            pzd = Nothing
            If zd.PARENT Then
                pzd = zd
            Else
                pzd = zd.GetParent
            End If
            If pzd Is Nothing Then
                Return "ERROR - Could not find parent device for " & DeviceName(zd)
            End If

            ' check for correct association class
            If pzd.ZWRoot.CheckClass(Types.COMMAND_CLASS_MULTI_CHANNEL_ASSOCIATION) = True Or _
               pzd.ZWRoot.CheckClass(Types.COMMAND_CLASS_ASSOCIATION) = True Then ' check if the source node supports associations
            Else
                Return "ERROR - node " & zd.Node_ID.ToString & " (" & DeviceName(zd.dvRef) & ") does not support Associations."
            End If
            ' A target with an endpoint can only be expressed by the multi-channel class. Both
            ' branches that set Try_mc therefore amount to "the root supports multi-channel
            ' association". A target without an endpoint always uses the plain association frame,
            ' even on multi-channel devices.
            If dest_id.Endpoint > 0 Then
                If pzd.ZWRoot.CheckClass(Types.COMMAND_CLASS_MULTI_CHANNEL_ASSOCIATION) = True AndAlso pzd.ZWRoot.CheckClass(Types.COMMAND_CLASS_ASSOCIATION) = True Then
                    Try_mc = True
                ElseIf pzd.ZWRoot.CheckClass(Types.COMMAND_CLASS_MULTI_CHANNEL_ASSOCIATION) Then
                    Try_mc = True
                Else
                    Return "ERROR - node " & zd.Node_ID.ToString & " (" & DeviceName(zd.dvRef) & ") does not support Multi_Channel_Associations and an Endpoint was specified."
                End If
            End If

            If mvarAPI Is Nothing Then
                Util.LogError("HomeSeer cannot handle a Z-Wave command (SET ASSOCIATION) because the requested Z-Wave interface is not operational.")
                Return "ERROR - HomeSeer cannot handle a Z-Wave command (SET ASSOCIATION) because the requested Z-Wave interface is not operational."
            End If

            Dim IsSucessful As Boolean = False
            If Try_mc = True Then
                ' Multi-channel SET layout: class, command 1, group, a 0 marker meaning no plain
                ' node ids follow, then one node/endpoint pair. For node 5 endpoint 2 in group 1
                ' the payload after the class byte is 1, 1, 0, 5, 2.
                ReDim data(5)
                data(0) = CByte(Types.COMMAND_CLASS_MULTI_CHANNEL_ASSOCIATION)
                data(1) = 1
                data(2) = group
                data(3) = 0
                data(4) = dest_id.Node
                data(5) = CByte(&H7F And dest_id.Endpoint)
            Else
                Dim nodes(0) As Byte
                nodes(0) = dest_id.Node
                data = Zensys.ZWave.FrameGenerator.Zw_AssociationSetFrame(group, nodes)
            End If
            Try
                If Not (mvarAPI.MASTER_Send_Data(zd.Node_ID, -1, data, False, 0, Nothing, dataRet, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False)) Then
                    Return "ERROR - Association failed. Device may not support associations or could not be contacted."
                End If
            Catch ex As Exception
                Return "ERROR - Association failed. " & ex.Message
            End Try
            Util.LogDebug("SET ASSOCIATION FROM " & zd.Node_ID.ToString & " TO " & dest_id.Node.ToString & "/" & dest_id.Endpoint.ToString & " FOR GROUP " & group.ToString)

            ' The reply buffer is decoded as text only to detect the literal "ERROR" that the send
            ' layer can leave in it. Any decoding exception is ignored and the set is still
            ' treated as sent.
            Try
                If dataRet Is Nothing Then
                    stuff = ""
                Else
                    stuff = Encoding.Default.GetString(dataRet)
                End If
                If stuff Is Nothing Then stuff = ""
                If stuff = "ERROR" Then
                    Return "ERROR - Association failed. Device may not support associations or could not be contacted."
                End If
            Catch ex As Exception
            End Try
            ' Devices with manufacturer id 64 get a 2.5 s pause, and devices recognised as Cooper
            ' scene controllers get a 1 s pause, before the return route is reset.
            If zd IsNot Nothing Then
                If zd.ZWRoot.Manufacturer_ID = 64 Then
                    DoWait(2500)
                End If
                If clsZwave.IsCooperSceneController(pzd) Then
                    DoWait(1000)
                End If
            End If
            Try
                ' After a new association, the parent's return routes are reset so it can reach
                ' the new target. Priority is passed through to that call, and a failure there
                ' does not change the success result.
                mvarAPI.DS_Set_Reset_Return_Route(pzd, Priority)
            Catch ex As Exception
            End Try
            Return "Association set successfully"
        Catch abortException As ThreadAbortException
        Catch ex As Exception
            returnMessage = "Association failed. " & ex.Message
        End Try
        Return returnMessage
    End Function

    ''' <summary>
    ''' Reads one association group from a node given only by id, using either the multi-channel GET
    ''' (command 2) or the plain association GET. On any failure it returns a structure with Success
    ''' False. Unlike the device-based overload, it does not store the result anywhere.
    ''' </summary>
    Friend Function ASSOCIATION_ASSOCIATIONS_GET_Node(ByVal NodeID As Byte, ByVal group As Byte, ByVal MultiChannel As Boolean) As ZW_ConstantsEnums.Get_Associations_Return


        Dim data() As Byte
        Dim retVal() As Byte = Nothing
        Dim stuff As String = ""
        Dim s As ZW_ConstantsEnums.Get_Associations_Return

        ' s is the return structure. It is reset and given GroupID and Success = False before any
        ' check, so every early return carries at least the group number.
        s = Nothing

        Dim multiAssoc As Byte


        If MultiChannel = True Then
            ReDim data(2)
            data(0) = CByte(Types.COMMAND_CLASS_MULTI_CHANNEL_ASSOCIATION)
            data(1) = CByte(&H2)
            data(2) = group
            multiAssoc = CByte(Types.COMMAND_CLASS_MULTI_CHANNEL_ASSOCIATION)
        Else
            data = Zensys.ZWave.FrameGenerator.Zw_AssociationGetFrame(group)
            multiAssoc = CByte(Types.COMMAND_CLASS_ASSOCIATION)
        End If
        s.GroupID = group
        s.Success = False

        If ZWave_Utils.InvalidNode(NodeID) Then
            Return s
        End If
        If mvarAPI Is Nothing Then
            Return s
        ElseIf mvarAPI.LocalRoot(NodeID) Is Nothing Then
            Return s
        ElseIf Not (mvarAPI.LocalRoot(NodeID).Exists) Then
            Return s
        End If

        Try
            Dim bSuccess As Boolean = True
            ' The send waits for a reply of the same class whose leading bytes match {3, group},
            ' that is the report command for this group. The reply bytes come back in retVal.
            bSuccess = mvarAPI.MASTER_Send_Data(NodeID, -1, data, True, multiAssoc, New Byte() {3, group}, retVal, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False)
            If (Not bSuccess) Or (retVal Is Nothing) Then
                stuff = "ERROR"
            Else
                stuff = Encoding.Default.GetString(retVal)
            End If
            If stuff = "ERROR" Then
                Return s
            End If
        Catch ex As Exception
            retVal = Nothing
        End Try
        ' A usable report needs at least five bytes: class, report command 3, group, maximum
        ' nodes, and one more header byte that is skipped. Target data starts at index 5.
        If retVal Is Nothing Then
            Return s
        ElseIf (retVal.Length < 5) Then
            Return s
        ElseIf Not (retVal(1) = CByte(3)) Then
            Return s
        ElseIf Not (retVal(2) = group) Then
            Return s
        End If

        Dim assocNodes As New List(Of AssNodeEnd)
        s.MaxNodes = retVal(3)
        ' A group that reports a capacity of 0 is treated as a failed read, not as an empty group.
        If s.MaxNodes = 0 Then
            s.NodeList = Nothing
            s.Success = False
            Return s
        End If
        Dim inEndpointPairs As Boolean = False

        Dim addSeq As AssNodeEnd
        Dim i As Integer = 5
        ' In multi-channel mode a 0 byte switches parsing from single node ids to node/endpoint
        ' pairs. i -= 1 followed by the step of 2 lands on the byte right after the marker. For
        ' example, bytes from index 5 of 2, 3, 0, 4, 1, 6, &H85 give nodes 2 and 3, then (4,1),
        ' then (6,1) and (6,3).
        Do
            If (MultiChannel) AndAlso (retVal(i) = 0) Then
                inEndpointPairs = True
                i -= 1
            Else
                addSeq = New AssNodeEnd

                Try
                    addSeq.Node = retVal(i)
                Catch ex As Exception
                    addSeq.Node = CByte(0)
                End Try
                If inEndpointPairs Then
                    Try
                        Dim j As Integer = 0
                        ' Endpoint byte with the high bit clear: it is a single endpoint number.
                        ' High bit set: bits 0 to 6 are a mask, and each set bit j adds endpoint j
                        ' + 1 for the same node, so &H85 gives endpoints 1 and 3.
                        If ((retVal(i + 1) And &H80) = 0) Then
                            addSeq.Endpoint = CByte(retVal(i + 1) And CByte(&H7F))
                            assocNodes.Add(addSeq)
                        Else
                            Do
                                If (retVal(i + 1) And CShort(Math.Pow(2, j))) <> 0 Then
                                    Dim addEndpoint As New AssNodeEnd
                                    addEndpoint.Node = addSeq.Node
                                    addEndpoint.Endpoint = CByte(j + 1)
                                    assocNodes.Add(addEndpoint)
                                End If
                                j += 1
                            Loop While (j <= 6)
                        End If
                    Catch ex As Exception
                    End Try
                Else
                    assocNodes.Add(addSeq)
                End If

            End If
            ' The loop advances two bytes per pair and one byte per plain node. It stops once i
            ' reaches Length - 1, so the last byte of the reply is read only as the endpoint half
            ' of a pair.
            i += Util.IIf(inEndpointPairs, 2, 1)
        Loop Until i >= retVal.Length - 1
        s.NodeList = assocNodes.ToArray
        s.Success = True
        Return s
    End Function

    ''' <summary>
    ''' Device-based version of the association read above. It resolves the parent device, applies a
    ''' per-manufacturer override, parses the report in the same way, and on success copies the
    ''' parsed list into the parent's stored association table for that group.
    ''' </summary>
    Friend Function ASSOCIATION_ASSOCIATIONS_GET(ByRef zdx As clsZWaveDevice, ByVal group As Byte, ByVal MultiChannel As Boolean) As ZW_ConstantsEnums.Get_Associations_Return
        Dim data() As Byte
        Dim retVal() As Byte = Nothing
        Dim stuff As String = ""
        Dim s As ZW_ConstantsEnums.Get_Associations_Return

        s = Nothing
        Dim MainDeviceReq As clsZWaveDevice = Nothing
        If zdx Is Nothing Then
            Return s
        End If

        ' The request is sent to zdx.Node_ID. The parent is used only for the manufacturer check
        ' and for storing the result, and the request is abandoned when no parent with data is
        ' found.
        If ZWave_Utils.InvalidNode(zdx.Node_ID) Then
            Return s
        End If

        MainDeviceReq = Nothing
        If zdx.PARENT Then
            MainDeviceReq = zdx
        Else
            MainDeviceReq = zdx.GetParent()
        End If
        If MainDeviceReq Is Nothing OrElse MainDeviceReq.ZWData Is Nothing Then
            Return s
        End If

        If MainDeviceReq.ZWRoot.Manufacturer_ID = 271 Then      ' multichannel_strobe siren nodes do not support requesting group 3 via
            If group = 3 Then                                   ' multi_channel associations.
                MultiChannel = False
            End If
        End If
        Dim multiAssoc As Byte


        ' The GET frame is chosen after the manufacturer override, so for manufacturer 271 group 3
        ' is always read with the plain association class and the parser never looks for the 0
        ' endpoint marker.
        If MultiChannel = True Then
            ReDim data(2)
            data(0) = CByte(Types.COMMAND_CLASS_MULTI_CHANNEL_ASSOCIATION)
            data(1) = CByte(&H2)
            data(2) = group
            multiAssoc = CByte(Types.COMMAND_CLASS_MULTI_CHANNEL_ASSOCIATION)
        Else
            data = Zensys.ZWave.FrameGenerator.Zw_AssociationGetFrame(group)
            multiAssoc = CByte(Types.COMMAND_CLASS_ASSOCIATION)
        End If
        s.GroupID = group
        s.Success = False

        If mvarAPI Is Nothing Then
            Return s
        ElseIf mvarAPI.LocalRoot(zdx.Node_ID) Is Nothing Then
            Return s
        ElseIf Not (mvarAPI.LocalRoot(zdx.Node_ID).Exists) Then
            Return s
        End If

        Try
            Dim bSuccess As Boolean = True
            ' Same request and expected reply prefix as in ASSOCIATION_ASSOCIATIONS_GET_Node:
            ' report command 3 for this group, returned in retVal.
            bSuccess = mvarAPI.MASTER_Send_Data(zdx.Node_ID, -1, data, True, multiAssoc, New Byte() {3, group}, retVal, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False)
            If (Not bSuccess) Or (retVal Is Nothing) Then
                stuff = "ERROR"
            Else
                stuff = Encoding.Default.GetString(retVal)
            End If
            If stuff = "ERROR" Then
                Return s
            End If
        Catch ex As Exception
            retVal = Nothing
        End Try
        If retVal Is Nothing Then
            Return s
        ElseIf (retVal.Length < 5) Then
            Return s
        ElseIf Not (retVal(1) = CByte(3)) Then
            Return s
        ElseIf Not (retVal(2) = group) Then
            Return s
        End If

        Dim assocNodes As New List(Of AssNodeEnd)
        s.MaxNodes = retVal(3)
        If s.MaxNodes = 0 Then
            s.NodeList = Nothing
            s.Success = False
            Return s
        End If
        Dim inEndpointPairs As Boolean = False

        Dim addSeq As AssNodeEnd
        Dim i As Integer = 5
        ' Same marker and pair parsing as in ASSOCIATION_ASSOCIATIONS_GET_Node: a 0 byte in
        ' multi-channel mode starts node/endpoint pairs, and an endpoint byte with the high bit
        ' set expands into one entry per set bit.
        Do
            If (MultiChannel) AndAlso (retVal(i) = 0) Then
                inEndpointPairs = True
                i -= 1
            Else
                addSeq = New AssNodeEnd

                Try
                    addSeq.Node = retVal(i)
                Catch ex As Exception
                    addSeq.Node = CByte(0)
                End Try
                If inEndpointPairs Then
                    Try
                        Dim j As Integer = 0
                        If ((retVal(i + 1) And &H80) = 0) Then
                            addSeq.Endpoint = CByte(retVal(i + 1) And CByte(&H7F))
                            assocNodes.Add(addSeq)
                        Else
                            Do
                                If (retVal(i + 1) And CShort(Math.Pow(2, j))) <> 0 Then
                                    Dim addEndpoint As New AssNodeEnd
                                    addEndpoint.Node = addSeq.Node
                                    addEndpoint.Endpoint = CByte(j + 1)
                                    assocNodes.Add(addEndpoint)
                                End If
                                j += 1
                            Loop While (j <= 6)
                        End If
                    Catch ex As Exception
                    End Try
                Else
                    assocNodes.Add(addSeq)
                End If

            End If
            i += Util.IIf(inEndpointPairs, 2, 1)
        Loop Until i >= retVal.Length - 1
        ' The stored table entry is replaced only if the group already exists in the parent's
        ' Associations, so groups unknown to the device record are not created here. The device is
        ' saved to the database in either case, and any error while storing is ignored without
        ' affecting the returned list.
        If MainDeviceReq IsNot Nothing Then
            Try
                Dim x As Class_NoObfuscation.clsAssInformationV3.clsAssDetailMultiV2 = Nothing
                x = MainDeviceReq.ZWRoot.Associations(group)
                If x IsNot Nothing Then
                    x.ClearAssNodes()
                    x.Associations = assocNodes
                    MainDeviceReq.ZWRoot.Associations(group) = x
                End If
                DoDBConfigItem(Util.DBDoWhat.SaveZWDevice, MainDeviceReq, MainDeviceReq.dvRef)
            Catch ex As Exception
            End Try
        End If
        s.NodeList = assocNodes.ToArray
        s.Success = True
        Return s
    End Function

    ''' <summary>
    ''' Sends a barrier SET straight to the node's command-class instance and returns whether the
    ''' send call succeeded. No state report is awaited.
    ''' </summary>
    Friend Function BARRIER_OPERATOR_BARRIER_OPERATOR_SET(ByVal Node As clsZWaveDevice, ByVal Target_Value As Byte) As Boolean
        If Node Is Nothing Then Return False
        If Node.ZWData Is Nothing Then Return False
        If ZWave_Utils.InvalidNode(Node.Node_ID) Then Return False
        Dim data(2) As Byte
        Dim retData() As Byte = Nothing
        Try
            data(0) = CByte(CommandClasses.Types.COMMAND_CLASS_BARRIER_OPERATOR)
            data(1) = &H1 ' COMMAND_SET
            ' The target is reduced to two values: 0 stays 0 (close), 1 to 49 becomes 0, and 50 to
            ' 255 becomes 255 (open). For example, 30 sends 0 and 75 sends 255. The second test
            ' sees the value already changed by the first, which cannot move it above 49.
            If CInt(Target_Value) > 0 And CInt(Target_Value) < 50 Then Target_Value = CByte(0)
            If CInt(Target_Value) > 49 Then Target_Value = CByte(255)
            data(2) = Target_Value
            If Not (mvarAPI.MASTER_Send_Data(Node.Node_ID, Node.ZWData.CommandClass_Instance, data, False, CommandClasses.Types.COMMAND_CLASS_BARRIER_OPERATOR, Nothing, retData, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False)) Then
                Util.LogWarning("Error setting BARRIER for " & DeviceName(Node) & ", Send failed.")
                Return False
            End If
            Return True
        Catch ex As Exception
            Util.LogError("Exception sending BARRIER SET command for " & DeviceName(Node) & ":=" & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the same SET frame as BARRIER_OPERATOR_BARRIER_OPERATOR_SET, but puts it on the root
    ''' device's wake-up command queue instead of sending it. True means only that the frame was
    ''' queued.
    ''' </summary>
    Friend Function BARRIER_OPERATOR_BARRIER_OPERATOR_SET_WakeUp(ByVal Node As clsZWaveDevice, ByVal Target_Value As Byte) As Boolean
        If Node Is Nothing Then Return False
        If Node.ZWData Is Nothing Then Return False
        If ZWave_Utils.InvalidNode(Node.Node_ID) Then Return False
        Dim data(2) As Byte
        Dim retData() As Byte = Nothing
        Try
            data(0) = CByte(CommandClasses.Types.COMMAND_CLASS_BARRIER_OPERATOR)
            data(1) = &H1 ' COMMAND_SET
            If CInt(Target_Value) > 0 And CInt(Target_Value) < 50 Then Target_Value = CByte(0)
            If CInt(Target_Value) > 49 Then Target_Value = CByte(255)
            data(2) = Target_Value
            ' The queue is created on first use, so callers do not need to set it up before
            ' queueing barrier commands.
            If Node.ZWRoot.WakeUp_CQ Is Nothing Then
                Node.ZWRoot.WakeUp_CQ = New Queue()
            End If
            Dim qitem As New clsWakeUp_Queue_Item
            qitem.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.GENERIC_SEND_BYTES
            qitem.send_bytes = data
            Node.ZWRoot.WakeUp_CQ.Enqueue(qitem)
            ' The log text says Close only for a final value of 0. Any other value has been turned
            ' into 255 and is logged as Open.
            Util.LogInfo(Node.API.gFriendlyName & ": Barrier Command " & Util.IIf(Target_Value = 0, "Close", "Open") & " has been added to the Wake-Up queue for " & DeviceName(Node))
            Return True
        Catch ex As Exception
            Util.LogError("Exception sending BARRIER SET Wake-Up command for " & DeviceName(Node) & ":=" & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Requests the barrier state. With eWait = Wait, True is returned only for a reply of at least
    ''' three bytes that starts with the barrier class and report command 3, and the state byte
    ''' follows those two. With DoNotWait, True means only that the request was sent, and bteReturn
    ''' is not checked.
    ''' </summary>
    Friend Function BARRIER_OPERATOR_BARRIER_OPERATOR_GET(ByVal Node As clsZWaveDevice, ByRef bteReturn() As Byte, ByVal eWait As ZW_ConstantsEnums.eWaitOrNot) As Boolean
        If Node Is Nothing Then Return False
        If Node.ZWData Is Nothing Then Return False
        If ZWave_Utils.InvalidNode(Node.Node_ID) Then Return False
        Dim data(1) As Byte
        Try
            data(0) = CByte(CommandClasses.Types.COMMAND_CLASS_BARRIER_OPERATOR)
            data(1) = &H2 ' COMMAND_GET
            If Not (mvarAPI.MASTER_Send_Data(Node.Node_ID, Node.ZWData.CommandClass_Instance, data, Util.IIf(eWait = ZW_ConstantsEnums.eWaitOrNot.Wait, True, False), CommandClasses.Types.COMMAND_CLASS_BARRIER_OPERATOR, New Byte() {&H3}, bteReturn, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False)) Then Return False
            If eWait = ZW_ConstantsEnums.eWaitOrNot.DoNotWait Then Return True
            If bteReturn Is Nothing Then Return False
            If bteReturn.Length < 3 Then Return False
            If (bteReturn(0) = CByte(CommandClasses.Types.COMMAND_CLASS_BARRIER_OPERATOR)) And (bteReturn(1) = &H3) Then
                Return True
            End If
            Return False
        Catch ex As Exception
            Util.LogError("Exception sending or processing BARRIER_GET for " & DeviceName(Node) & ":=" & ex.Message)
            ' bteReturn is cleared on an exception so the caller does not read a partial or stale
            ' reply.
            bteReturn = Nothing
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Turns a barrier report state byte into its enum value and a display string in Text. Values
    ''' the enum does not define, and any exception, give Text "ERROR" and the value 250.
    ''' </summary>
    Friend Function Handle_BARRIER_OPERATOR_REPORT(ByVal State As Byte, ByRef Text As String) As ZW_ConstantsEnums.BARRIER_OPERATOR_STATE
        Try
            Dim barrierState As ZW_ConstantsEnums.BARRIER_OPERATOR_STATE = CType(State, ZW_ConstantsEnums.BARRIER_OPERATOR_STATE)
            If Not ([Enum].IsDefined(GetType(ZW_ConstantsEnums.BARRIER_OPERATOR_STATE), barrierState)) Then
                Text = "ERROR"
                Return CType(250, ZW_ConstantsEnums.BARRIER_OPERATOR_STATE)
            End If
            ' The named states are matched first. A defined value that matches none of them but
            ' lies between 1 and 99 is shown as a stop position, so a State of 40, if defined,
            ' gives "Stopped at Position 40%".
            Select Case barrierState
                Case ZW_ConstantsEnums.BARRIER_OPERATOR_STATE.Closed
                    Text = "Closed"
                Case ZW_ConstantsEnums.BARRIER_OPERATOR_STATE.Closing
                    Text = "Closing"
                Case ZW_ConstantsEnums.BARRIER_OPERATOR_STATE.Open
                    Text = "Open"
                Case ZW_ConstantsEnums.BARRIER_OPERATOR_STATE.Opening
                    Text = "Opening"
                Case ZW_ConstantsEnums.BARRIER_OPERATOR_STATE.Stopped
                    Text = "Stopped"
                Case 1 To 99
                    Text = "Stopped at Position " & State.ToString & "%"
                Case Else
                    Text = "INVALID State"
            End Select
            Return barrierState
        Catch ex As Exception
            Util.LogError("Error processing BARRIER REPORT, State=" & State.ToString & " :=" & ex.Message)
            Text = "ERROR"
            Return CType(250, ZW_ConstantsEnums.BARRIER_OPERATOR_STATE)
        End Try
    End Function

End Class

Partial Friend Class clsZwave

#Region "Device Finders"
    'Find all devices with identical node ID and CommandClass.
    Friend Function Find_Devices_Using_NodeID_and_Class(nodeid As Byte, ByVal CC As Zensys.ZWave.CommandClasses.Types) As clsZWaveDevice()
        ' Returns every match, an empty array when none match, and Nothing only after a logged
        ' exception; callers must handle both.
        Dim drs As New List(Of clsZWaveDevice)

        Dim ndev As clsZWaveDevice = Nothing
        Try
            Dim devList As List(Of clsZWaveDevice) = MyNetwork.MyDevices
            For Each ndev In devList
                If ndev Is Nothing Then Continue For
                ' Both enum codes are compared as bytes. And evaluates both sides, so ZWData is
                ' read for every non-null device. A code above 255 makes Convert.ToByte throw,
                ' which ends the whole search in the catch.
                If (ndev.Node_ID = nodeid And Convert.ToByte(ndev.ZWData.CommandClass) = Convert.ToByte(CC)) Then
                    drs.Add(ndev)
                End If
            Next
            Return drs.ToArray
        Catch ex As Exception
            Util.LogError("Find_Devices_Using_NodeID_and_Class: " & ex.Message)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Finds the associated device(s) from the node, device's Command Class and Instance
    ''' </summary>
    ''' <param name="NodeID"></param>
    ''' <param name="ccType"></param>
    ''' <param name="Instance"></param>
    ''' <returns></returns>
    Friend Function Find_Associated_Device_by_ccType(NodeID As Byte, ccType As Zensys.ZWave.CommandClasses.Types, Instance As Integer) As clsZWaveDevice
        ' Any exception from the search is logged only when gDebugLog is set, and is returned as
        ' Nothing, the same as no match.
        Try
            Return Find_Associated_Device_by_ccType_Real(NodeID, ccType, Instance)
        Catch ex As Exception
            If gDebugLog Then Util.LogDebug("Exception in Find Associated Device by ccType: " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Finds the associated device(s) from the node, device's Command Class, Instance, AND Type code
    ''' </summary>
    ''' <param name="NodeID"></param>
    ''' <param name="ccType"></param>
    ''' <param name="Instance"></param>
    ''' <param name="xType"></param>
    ''' <returns></returns>
    Friend Function Find_Associated_Device_by_ccType_Type(NodeID As Byte, ccType As Zensys.ZWave.CommandClasses.Types, Instance As Integer, xType As Integer) As clsZWaveDevice
        Return Find_Associated_Device_by_ccType_Real(NodeID, ccType, Instance, xType)
    End Function

    ''' <summary>
    ''' Finds the associated device(s) from the node, device's Command Class, Instance, Type code, and Subtype
    ''' </summary>
    ''' <param name="NodeID"></param>
    ''' <param name="ccType"></param>
    ''' <param name="Instance"></param>
    ''' <param name="xType"></param>
    ''' <param name="xSubType"></param>
    ''' <returns></returns>
    Friend Function Find_Associated_Device_by_ccType_Subtype(NodeID As Byte, ccType As Zensys.ZWave.CommandClasses.Types, Instance As Integer, xType As Integer, xSubType As Integer) As clsZWaveDevice
        Return Find_Associated_Device_by_ccType_Real(NodeID, ccType, Instance, xType, xSubType)
    End Function

    ''' <summary>
    ''' Finds the associated device(s) from the node, device's Command Class, Instance, Type code, and Scale
    ''' </summary>
    ''' <param name="NodeID"></param>
    ''' <param name="ccType"></param>
    ''' <param name="Instance"></param>
    ''' <param name="xType"></param>
    ''' <param name="xScale"></param>
    ''' <returns></returns>
    Friend Function Find_Associated_Device_by_ccType_Type_Scale(NodeID As Byte, ccType As Zensys.ZWave.CommandClasses.Types, Instance As Integer, xType As Integer, xScale As Integer) As clsZWaveDevice
        ' The empty argument leaves xSubType at -1, so only type and scale are filtered.
        Return Find_Associated_Device_by_ccType_Real(NodeID, ccType, Instance, xType, , xScale)
    End Function

    ''' <summary>
    ''' Finds the associated device(s) from the node, device's Command Class, Instance AND maybe Command Class Type
    ''' </summary>
    ''' <param name="NodeID"></param>
    ''' <param name="ccType"></param>
    ''' <param name="Instance"></param>
    ''' <param name="xScale"></param>
    ''' <returns></returns>
    Friend Function Find_Associated_Device_by_ccType_Real(NodeID As Byte, ccType As Zensys.ZWave.CommandClasses.Types, Instance As Integer, Optional xType As Integer = -1, Optional xSubType As Integer = -1, Optional xScale As Integer = -1) As clsZWaveDevice
        ' A value of -1 for xType, xSubType or xScale, or an Instance of 0 or below, turns that
        ' filter off. Nothing is returned when the network or its home ID is not set, when the
        ' node has no devices, or on any exception.
        Try
            If (MyNetwork() Is Nothing) Then Return Nothing
            If (MyNetwork.HomeIDRaw Is Nothing) Then Return Nothing

            Dim zrets() As clsZWaveDevice = Find_Devices_Using_ZWave_NodeID(NodeID)
            If zrets Is Nothing Then Return Nothing
            If (zrets.Length < 1) Then Return Nothing

            For zi = 0 To zrets.Length - 1
                ' A device flagged CCBasic also answers a Basic request, whatever its own command
                ' class. = binds tighter than And, so this reads CCBasic And (ccType = Basic).
                ' Matching devices fall through to the filters below.
                If ((zrets(zi).ZWData.CommandClass = ccType) Or (zrets(zi).ZWData.CCBasic And ccType = Zensys.ZWave.CommandClasses.Types.Basic)) Then
                Else
                    Continue For
                End If
                If (Instance > 0) Then
                    If (zrets(zi).ZWData.CommandClass_Instance <> Instance) Then Continue For
                End If
                If (xSubType > -1) Then
                    If (zrets(zi).ZWData.ccs_SubType <> xSubType) Then Continue For
                End If
                If (xType > -1) Then
                    If (zrets(zi).ZWData.ccs_Type <> xType) Then Continue For
                End If
                If (xScale > -1) Then
                    If (zrets(zi).ZWData.ccs_Scale <> xScale) Then Continue For
                End If
                ' The first device that passes every filter wins, so the order from
                ' Find_Devices_Using_ZWave_NodeID decides between duplicates.
                Return zrets(zi)
            Next
        Catch ex As Exception
            If gDebugLog Then Util.LogDebug("Exception in Find Associated Device by ccType(R) (" & Erl().ToString & "): " & ex.Message)
            Return Nothing
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Finds the associated Button device(s) from the node and Button ID
    ''' </summary>
    ''' <param name="NodeID"></param>
    ''' <param name="Button"></param>
    ''' <returns></returns>
    Friend Function Find_Associated_Button_Device(NodeID As Integer, Button As Byte) As clsZWaveDevice
        Dim ndev As clsZWaveDevice = Nothing
        ' The device manager count is checked before the network list is read; either one being
        ' empty returns Nothing.
        If DM.Device_Count() < 1 Then Return Nothing
        Dim DevList As List(Of clsZWaveDevice) = MyNetwork.MyDevices
        If DevList Is Nothing Then Return Nothing
        If DevList.Count < 1 Then Return Nothing 'DevList 0

        Try
            For Each ndev In DevList
                If ndev Is Nothing Then
                Else
                    If (ndev.Node_ID = NodeID) Then
                        ' Only child devices are considered; the first child of the node whose
                        ' Scene_Button equals Button is returned.
                        If (ndev.CHILD = True) Then
                            If Not (ndev.ZWData Is Nothing) Then
                                If (ndev.ZWData.Scene_Button = Button) Then Return ndev
                            End If
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            Util.LogError("Error, exception in Find Button Device for node " & NodeID.ToString & ", Button " & Button.ToString & " = " & ex.Message)
        End Try
        Return Nothing
    End Function

#End Region

End Class

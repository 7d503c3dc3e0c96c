' Pushes a device's stored name and location down to the physical Z-Wave node in the background. A
' caller sets dvRef and calls Start, which queues Process on the thread pool. Process waits seven
' seconds, then looks the device up. It goes on only if the device is a valid parent node flagged
' as needing the update, supports node naming, and belongs to a known network.
Imports HomeSeerAPI
Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses
Imports Zensys.ZWave.Xml.Application

Friend Class NodeNameChangeCheck
    Friend dvRef As Integer

    Public Sub New()

    End Sub

    Friend Sub Start()
        Try
            ' Device references below 1 are ignored, so nothing is queued.
            If dvRef < 1 Then Exit Sub
            Threading.ThreadPool.QueueUserWorkItem(AddressOf Process, Me)
        Catch ex As Exception
            If gDebugLog Then
                LogDebug("Exception starting NodeNameChangeCheck for " & dvRef.ToString & ": " & ex.Message)
            End If
        End Try
    End Sub

    Private Sub Process()
        Threading.Thread.Sleep(7000)
        Dim ZD As clsZWaveDevice = Nothing
        Try
            ZD = DM.Device_Get(dvRef)
        Catch ex As Exception
            ZD = Nothing
        End Try
        Try
            If ZD Is Nothing Then Exit Sub
            If InvalidNode(ZD.Node_ID) Then Exit Sub
            If Not ZD.PARENT Then Exit Sub
            If Not ZD.NameLocUpdateNeeded Then Exit Sub
            If hs Is Nothing Then Exit Sub
            If ZD.ZWData Is Nothing Then Exit Sub
            If Not ZD.ZWRoot.CheckClass(Types.Node_Naming) Then Exit Sub
            Dim Int As clsZWNetwork_V3dot0 = Nothing
            Try
                Int = DM.Network_Get_30(ZD.HomeID)
            Catch ex As Exception
                Int = Nothing
            End Try
            If Int Is Nothing Then Exit Sub
            Dim Loc As String = ""
            Loc = ZD.Location
            If Loc Is Nothing Then Loc = ""
            Dim CmdOKs As Byte = 0
            Dim ND As String = ""
            ND = ZD.Name
            If ND Is Nothing Then ND = ""
            ' Location is sent before name; each call that returns True adds one to CmdOKs.
            If ZD.API.App.NODE_NAMING_NODE_LOCATION_SET(ZD.Node_ID, Loc, True) Then
                CmdOKs += 1
            End If
            If ZD.API.App.NODE_NAMING_NODE_NAME_SET(ZD.Node_ID, ND, True) Then
                CmdOKs += 1
            End If
            LogInfo("The node location/name for " & DeviceName(ZD) & " has been updated on the node.")
            ' The pending flag is cleared only when both commands succeeded, so a partial success
            ' leaves it set for a later attempt, while any success still saves the device record.
            If CmdOKs = 2 Then
                ZD.NameLocUpdateNeeded = False
            End If
            If CmdOKs > 0 Then
                DoDBConfigItem(DBDoWhat.SaveZWDevice, ZD, ZD.dvRef)
            End If
        Catch ex As Exception
            If gDebugLog Then
                LogDebug("Exception processing node name/location update for " & DeviceName(dvRef) & ": " & ex.Message)
            End If
        End Try
        Me.Finalize()
    End Sub

End Class

' Builds HomeSeer devices for the nodes gathered in colDevicesCreate during a Z-Wave scan.
' Devices_10_CreateRootDevice walks every entry in order and passes each index to
' Devices_10_CreateRootDevice_Util. That helper reuses or creates the root device, copies the
' scanned node data onto it, saves it and then creates the child devices. A False result is logged
' as a failed root creation. The Switch Multilevel helper works by index on the same shared
' collection: it settles the class version, asks nodes at version 3 or later for their supported
' switch types, and writes the results back into colDevicesCreate.
Imports Scheduler
Imports HomeSeerAPI
Imports ZWave_Company
Imports Zensys.ZWave
Imports Zensys.ZWave.Xml
Imports Zensys.ZWave.CommandClasses
Imports System.Web
Imports System.Xml.Serialization

Partial Friend Class clsZwave


    ''' <summary>
    ''' Fills in Switch Multilevel support data for entry CDIndex. vByte holds the known class
    ''' version, and 255 means it is not yet known. vByte is ByRef, so a version learned here
    ''' reaches the caller. Versions 1 and 2 return at once, because the supported-types request is
    ''' used only from version 3 on.
    ''' </summary>
    Private Sub Devices_06_XDS_NodeClassFeatures_ClassUtil_SWITCH_MULTILEVEL(ByVal CDIndex As Integer, ByRef CI As clsZWaveDataV3dot0, ByVal ccType As Types, ByRef vByte As Byte, ByRef Priority As Boolean, ByRef Instance As Integer, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, ByRef Res As ControllerFunction)
        Dim tD As clsDevicesInfo = Nothing
        Try
            ' If the index cannot be read, the entry counts as missing and the method returns
            ' without logging.
            tD = DirectCast(colDevicesCreate.Item(CDIndex), clsDevicesInfo)
        Catch ex As Exception
            tD = Nothing
        End Try
        If tD Is Nothing Then Return
        If ccType <> Types.SWITCH_MULTILEVEL Then Return
        If vByte < 3 AndAlso vByte <> 255 Then Return
        If Res IsNot Nothing AndAlso Res.Abort Then Return
        Util.LogDebug("Devices_06_NodeClassFeatures_ClassUtil_SWITCH_MULTILEVEL", Nothing, "")

        ' When CI already has version 3 or later data with at least two support bytes, only a Full
        ' sync asks the node again. Other sync types keep the stored data.
        If CI.CommandClass = Types.SWITCH_MULTILEVEL AndAlso CI.CommandClass_Version > 2 AndAlso CI.CommandClass_Version <> 255 AndAlso (CI.Support_Byte IsNot Nothing) AndAlso (CI.Support_Byte.Length > 1) AndAlso (SyncScanType <> ZW_ConstantsEnums.SyncType.Full) Then
            Return
        End If

        Dim N As ZWaveAPI = Nothing
        Try
            N = Globals.DM.GetNodeIF(tD.Node_ID, MyNetwork.HomeID)

            ' An unknown version is first asked of the node. On success it is written to CI, to
            ' the network version table and to the entry. Each write ignores its own failure, so
            ' one failing write does not stop the others.
            If vByte = 255 Then
                vByte = N.App.VERSION_VERSION_CLASS_GET_CD(tD, Types.SWITCH_MULTILEVEL)
                If vByte <> 255 Then
                    CI.CommandClass_Version = vByte

                    Try
                        MyNetwork.CCVersion(tD.Node_ID, Types.SWITCH_MULTILEVEL) = vByte
                    Catch ex As Exception

                    End Try
                    Try
                        tD(ccType, Instance, -1, -1, -1) = CI
                    Catch ex As Exception
                    End Try
                End If
            End If

            ' A value still at 255 means the version query failed too. A version below 3 falls to
            ' the final Else and returns after the version was already stored.
            If vByte = 255 Then
                Util.LogWarning("Could not get the SWITCH" & " command class version for node " & tD.Node_ID.ToString & " " & Util.IIf(Instance > 0, " at endpoint " & Instance.ToString, "") & ".", Res, "")
                Return
            ElseIf vByte >= 3 Then

                Dim vBytes() As Byte = Nothing
                vBytes = N.App.SWITCH_MULTILEVEL_SWITCH_MULTILEVEL_SUPPORTED_GET(tD.Node_ID, Instance, Priority)
                ' At least four bytes are needed because indexes 2 and 3 are read. Byte 0 must
                ' echo the class and byte 1 must equal 7; any other reply is treated as invalid.
                If vBytes IsNot Nothing AndAlso vBytes.Length > 3 Then
                    If vBytes(0) = Types.SWITCH_MULTILEVEL AndAlso vBytes(1) = 7 Then
                        Dim Bytes(1) As Byte
                        ' Only the low five bits of each byte are kept; for example, a reply byte
                        ' of &H23 becomes &H03.
                        Bytes(0) = CByte(vBytes(2) And &H1F)
                        Bytes(1) = CByte(vBytes(3) And &H1F)

                        ' The same two-byte array is given to both the entry and CI.
                        tD.Support_Byte = Bytes
                        CI.support_byte_switch_multilevel = Bytes
                    Else
                        Util.LogWarning("Received an invalid response from node " & tD.Node_ID.ToString & " to the Switch Multilevel Supported Get request" & Util.IIf(Instance > 0, " for endpoint " & Instance.ToString, "") & ".", Res, "")
                        Return
                    End If
                Else
                    Util.LogWarning("Node " & tD.Node_ID.ToString & " did not respond to the Switch Multilevel Supported Get request" & Util.IIf(Instance > 0, " for endpoint " & Instance.ToString, "") & ".", Res, "")
                    Return
                End If
            Else
                Return
            End If

            ' CI is stored under this class and instance, and then the entry is written back at
            ' its index so later steps see the update.
            Try
                tD(ccType, Instance, -1, -1, -1) = CI
            Catch ex As Exception
            End Try
            Try
                colDevicesCreate.Item(CDIndex) = tD
            Catch ex As Exception
            End Try

        Catch ex As Exception
            ' Writes that finished before an exception stay in place; only the log records the
            ' failure.
            Util.LogError("Exception in Class SubDevice for CC-SWITCH_MULTILEVEL (> V3): " & ex.Message, Nothing, "")
        End Try
    End Sub
    ''' <summary>
    ''' Runs root creation over every queued entry. NoQueue and SyncScanType are only passed on to
    ''' the helper.
    ''' </summary>
    Friend Sub Devices_10_CreateRootDevice(ByVal NoQueue As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, ByRef Res As ControllerFunction)
        If colDevicesCreate Is Nothing Then Return
        If colDevicesCreate.Count < 1 Then Return

        Dim j As Integer
        Dim DidRunAlready As Boolean

        Dim tD As clsDevicesInfo = Nothing
        Dim Instance As Integer
        Dim Endpoint As Integer

        Dim bNoAdd As Boolean = False

        Try

            For j = 0 To colDevicesCreate.Count - 1

                DidRunAlready = False
                bNoAdd = False

                ' True covers both a root that was set up and the controller's own node. Only
                ' False reaches the error log below.
                If Devices_10_CreateRootDevice_Util(j, NoQueue, SyncScanType, Res, DidRunAlready) Then
                    Continue For
                End If
                Try
                    ' The entry is read again only to put its node ID in the message. If it cannot
                    ' be read, a generic message is logged.
                    tD = CType(colDevicesCreate.Item(j), clsDevicesInfo)
                Catch ex As Exception
                    tD = Nothing
                End Try
                If tD Is Nothing Then
                    Util.LogError("Creation of a root device in HomeSeer failed.  Make sure the newly added node is awake and try again.", Res, "")
                Else
                    Util.LogError("Creation of the root device in HomeSeer for node " & tD.Node_ID.ToString & " failed.  Make sure the device is awake and try again.", Res, "")
                End If

            Next   'for j = 0 to colDevicesCreate.Count-1
        Catch ex As Exception
            ' An exception here ends the whole loop, so the remaining entries are not processed.
            Util.LogError("Exception Creating Root Devices: " & ex.Message, Res, "")
        End Try
    End Sub

    ''' <summary>
    ''' Makes sure node entry CDIndex of colDevicesCreate has its root (parent) device: a stored
    ''' root found by Devices_01 is reused (DidRunAlready True), otherwise a new one is created and
    ''' added to the data manager. The node data gathered by the scan is copied onto the root, and
    ''' then the child devices are created. Returns False when the root cannot be had; True for the
    ''' controller's own node, which the scan skips on purpose and which gets no root device.
    ''' </summary>
    Friend Function Devices_10_CreateRootDevice_Util(ByVal CDIndex As Integer, ByVal NoQueue As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, ByRef Res As ControllerFunction, ByRef DidRunAlready As Boolean) As Boolean
        Dim CD As clsDevicesInfo = Nothing
        Try
            CD = CType(colDevicesCreate.Item(CDIndex), clsDevicesInfo)
        Catch ex As Exception
            CD = Nothing
        End Try
        ' The controller check comes before the StopCreate test, so the controller node returns
        ' True even when StopCreate is set.
        If CD IsNot Nothing AndAlso IsControllerInterface(CD.Node_ID) Then Return True
        If CD Is Nothing OrElse CD.StopCreate Then Return False

        Dim zd As clsZWaveDevice = CD.FoundDevice
        ' A root is reused only when Found is set and FoundDevice is not Nothing. If either is
        ' missing, a new device is created.
        DidRunAlready = CD.Found AndAlso zd IsNot Nothing
        If Not DidRunAlready Then
            If CD.Node_Name_Retrieved Is Nothing Then CD.Node_Name_Retrieved = ""
            Dim RootName As String = CD.Node_Name_Retrieved.Trim
            ' An empty or all-blank retrieved name falls back to the node number, for example
            ' "Node 12" for node 12.
            If RootName = "" Then RootName = "Node " & CD.Node_ID.ToString
            Dim DeviceReal As Integer = Util.CreateHomeSeerDevice(RootName)
            ' A device reference below 1 from CreateHomeSeerDevice counts as a failed creation.
            If DeviceReal < 1 Then Return False
            zd = New clsZWaveDevice(MyNetwork.HomeIDRaw, CD.Node_ID, DeviceReal)
            Util.DeviceParentDataSet(zd)
            ' If the data manager rejects the device, the HomeSeer device just created is deleted
            ' so no orphan is left. A failed delete is ignored.
            If Not DM.Device_Add(zd) Then
                Try
                    hs.DeleteDevice(DeviceReal)
                Catch ex As Exception
                End Try
                Return False
            End If
            ' Setting Found and FoundDevice sends a later run on this entry down the reuse path.
            ' LastCreatedRootDeviceRef keeps the newest root reference.
            CD.FoundDevice = zd
            CD.Found = True
            LastCreatedRootDeviceRef = DeviceReal
            Util.LogInfo("Created the root device for node " & CD.Node_ID.ToString & " (" & RootName & ").", Res, "")
        End If
        ' This check applies to reused roots as well as new ones.
        If zd.ZWRoot Is Nothing Then Return False

        ' Node data the scan keeps on the entry is copied where the root has none.
        If zd.ZWRoot.Manufacturer_ID = 0 AndAlso CD.Manufacturer_ID > 0 Then
            zd.ZWRoot.Manufacturer_ID = CD.Manufacturer_ID
            zd.ZWRoot.Manufacturer_Prod_ID = CD.Manufacturer_Prod_ID
            zd.ZWRoot.Manufacturer_Prod_Type = CD.Manufacturer_Prod_Type
        End If
        If zd.ZWRoot.Node_Version_Info._ZWave = 0 And CD.Node_Version_Info._ZWave <> 0 Then
            zd.ZWRoot.Node_Version_Info.CopyFrom(CD.Node_Version_Info)
        End If
        ' These fields are copied only when the scan marked them valid. Unlike the manufacturer
        ' and version fields above, they overwrite whatever the root already holds.
        If CD.Got_Assoc_Group_Limits Then zd.ZWRoot.Associations = CD.Associations
        If CD.ZWPlusInfo.Populated_Valid Then zd.ZWRoot.ZWPlusInfo = CD.ZWPlusInfo
        If CD.WakeUp_Support.ValidData Then zd.ZWRoot.WakeUp_Support = CD.WakeUp_Support
        If CD.SecuritySchemeDone Then zd.ZWRoot.SecuritySchemeDone = True
        If Not String.IsNullOrEmpty(CD.Node_Name_Retrieved) Then zd.ZWRoot.Node_Name_Retrieved = CD.Node_Name_Retrieved
        If Not String.IsNullOrEmpty(CD.Node_Location_Retrieved) Then zd.ZWRoot.Node_Location_Retrieved = CD.Node_Location_Retrieved

        ' DidRunAlready tells the polling and image step whether the root was reused or just
        ' created.
        Devices_96_SetPolling_and_Images(zd, DidRunAlready)
        Devices_98_SaveHSDeviceData(zd)
        Try
            ' A failed save is logged, but child creation still goes ahead.
            DoDBConfigItem(Util.DBDoWhat.SaveZWDevice, zd, zd.dvRef)
        Catch ex As Exception
            Util.LogError("Error, Exception saving root device " & Util.DeviceName(zd.dvRef) & ": " & ex.Message, Res, "")
        End Try

        Dim Successful As Integer = 0
        Dim Total As Integer = 0
        ' The Successful and Total counts are filled in by the child helper. This function returns
        ' True whatever they report.
        Devices_20_CreateChildDevices_Util(CD, NoQueue, SyncScanType, Res, Successful, Total)
        Try
            colDevicesCreate.Item(CDIndex) = CD
        Catch ex As Exception
        End Try
        Return True
    End Function
End Class 'clsZwave

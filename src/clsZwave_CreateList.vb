' Builds the working list colDevicesCreate with one clsDevicesInfo entry for each existing node
' the Z-Wave network reports, matching each node against devices already stored and copying their
' saved root and child data into the entry. The node list is read first; an empty list is re-read
' once after a controller refresh, except for an import sync without a target device. Each node is
' matched by a root lookup, then by a fallback search over all devices with that node id. A
' matched root then has its child devices folded into the entry by command class key.
' CreatingDevices is True while the node loop runs, and the return value counts nodes left
' unmatched during an import sync.
Imports System.Threading
Imports HomeSeerAPI
Imports HSZWLib
Imports Scheduler
Imports Util = ZUpdate.Util
Imports Enums = HomeSeerAPI.Enums
Imports Zensys.ZWave

Partial Friend Class clsZwave

    Friend Function Devices_01_CreateList(ByRef Res As ControllerFunction, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef ThisOne As clsZWaveDevice = Nothing) As Integer

        ' A missing Res is only logged. The method continues, and the progress timestamp and abort
        ' checks further down are skipped while Res is Nothing.
        If Res Is Nothing Then
            Util.LogDebug("Devices_CreateList called with a Res = NOTHING", Nothing, "")
        End If

        ' The list is built once as a synchronized wrapper around colWrapper, so both fields refer
        ' to the same storage. Later calls clear it, so entries from an earlier run never mix with
        ' this one.
        If Me.colDevicesCreate Is Nothing Then
            Me.colWrapper = New Collections.ArrayList
            Me.colDevicesCreate = Collections.ArrayList.Synchronized(Me.colWrapper)
        Else
            Me.colDevicesCreate.Clear()
        End If

        Dim OneDevice As clsDevicesInfo = Nothing
        Dim devs() As clsZWaveDevice = Nothing
        Dim ADEV3 As clsZWaveDataV3dot0 = Nothing
        Dim ExpectedNodeType As Zensys.ZWave.GenericDevices.Types

        ' The null-conditional lets this message be built even when MyNetwork is Nothing, in which
        ' case the home id part is empty.
        Util.LogInfo("Getting Z-Wave node list for network " & Me.MyNetwork?.HomeID & "...", Res, "")

        Util.LogDebug(" ", Nothing, "")
        Util.LogDebug("PROCEDURE: Devices_Createlist - Started", Nothing, "")
        Util.LogDebug(" ", Nothing, "")

        Dim ZWNodes() As clsZWaveRoot_3dot0 = Nothing

        If Me.MyNetwork Is Nothing Then
            ZWNodes = Nothing
        Else
            ' A controller refresh and a second read happen when a single device is targeted or
            ' the sync is not an import. An import sync with no target only reads the list already
            ' held.
            If ThisOne IsNot Nothing OrElse SyncScanType <> ZW_ConstantsEnums.SyncType.From_Import Then
                ZWNodes = Me.MyNetwork.GetNodeList
                If ZWNodes Is Nothing OrElse ZWNodes.Count < 1 Then
                    'then try again

                    Me.MyNetwork.gZWave.ZWMain.GetControllerInfo_SimpleUpdate(True, 0)

                    ZWNodes = Me.MyNetwork.GetNodeList
                End If
            Else
                ZWNodes = Me.MyNetwork.GetNodeList 'do not re-load
            End If
        End If

        ' Processing needs at least one node. With none, the method returns 0 and leaves
        ' CreatingDevices False without touching the device list.
        If ZWNodes IsNot Nothing AndAlso ZWNodes.Count > 0 Then
            'Create device relationship list
        Else
            Util.LogWarning("No nodes were found in the Z-Wave interface.", Res, "")
            Devices_01_CreateList = 0
            CreatingDevices = False
            Exit Function
        End If

        ' The count includes slots that are Nothing or flagged as not existing, so it can be
        ' larger than the number of entries added below.
        Util.LogInfo("Found " & ZWNodes.Length.ToString & " Z-Wave nodes", Res, "")

        CreatingDevices = True

        Util.LogInfo("Syncing Z-Wave nodes with device list...", Res, "")

        Dim DeviceCount As Integer = 0

        Dim nIndex1 As Integer

        Dim ANode As clsZWaveRoot_3dot0 = Nothing
        Dim hsDev As clsZWaveDevice = Nothing

        Try

            ' The parent list is read once before the loop. Only its emptiness is tested, to
            ' decide whether a root lookup by node id is worth trying.
            Dim MyParentDevices As List(Of clsZWaveDevice) = MyNetwork.MyDevicesParents()

            For nIndex1 = 0 To ZWNodes.Length - 1

                ANode = ZWNodes(nIndex1)

                If ANode Is Nothing Then
                    Continue For
                End If

                ' Nodes flagged as not existing get no entry at all, so they never reach
                ' colDevicesCreate.
                If ANode.Exists = False Then
                    Continue For
                End If

                hsDev = Nothing

                ' A fresh entry is built for each node that passes the checks, so no data carries
                ' over from the previous node.
                OneDevice = New clsDevicesInfo

                If Res IsNot Nothing Then
                    ' The timestamp is refreshed on every node as a progress marker. A user abort
                    ' leaves the loop but keeps the entries already added.
                    Res.OperationTime = System.DateTime.Now
                    If Res.Abort = True Then

                        Util.LogWarning("Z-Wave Node Sync was aborted early by the user.", Res, "")
                        Exit For

                    End If
                End If

                'If this is a normal sync, then use the preexisting object.
                'If this is a specific lookup command, then seek the device object
                'based on node id
                If ThisOne IsNot Nothing Then
                    ' With a target device, every node whose id differs is skipped. If no node
                    ' matches, the list stays empty and the method returns 0.
                    If ThisOne.Node_ID <> ANode.NodeID Then
                        Continue For
                    End If
                    If ThisOne.Node_ID = ANode.NodeID Then
                        OneDevice.Node_ID = ANode.NodeID
                        OneDevice.ZWRoot = ANode
                        OneDevice.FoundDevice = ThisOne
                        OneDevice.Found = True
                        ' Any failure while copying leaves the remaining fields at their defaults,
                        ' but the entry is still added below.
                        Try
                            Try
                                ' Associations are read in their own Try, so a failure here does
                                ' not stop the other fields from being copied.
                                OneDevice.Associations = ThisOne.ZWRoot.Associations
                            Catch ex As Exception
                            End Try
                            OneDevice.Got_Assoc_Group_Limits = ThisOne.ZWRoot.Got_Assoc_Group_Limits
                            OneDevice.Manufacturer_ID = ThisOne.ZWRoot.Manufacturer_ID
                            OneDevice.Manufacturer_Prod_ID = ThisOne.ZWRoot.Manufacturer_Prod_ID
                            OneDevice.Manufacturer_Prod_Type = ThisOne.ZWRoot.Manufacturer_Prod_Type
                            OneDevice.Node_Location_Retrieved = ThisOne.ZWRoot.Node_Location_Retrieved
                            OneDevice.Node_Name_Retrieved = ThisOne.ZWRoot.Node_Name_Retrieved
                            OneDevice.Node_Version_Info.CopyFrom(ThisOne.ZWRoot.Node_Version_Info)
                            OneDevice.WakeUp_Support = ThisOne.ZWRoot.WakeUp_Support

                            OneDevice.Notification_Types = ThisOne.ZWData.Alarm_Types
                            If ThisOne.PARENT Then
                                'only add meter support object if the device has no parent... because multiple meter types can coexist in a device, resulting in incorrect set of choices here when used for a child device
                                If ThisOne.ZWData.Meter_Support_Obj IsNot Nothing Then
                                    OneDevice.Meter_Support_Obj = ThisOne.ZWData.Meter_Support_Obj
                                End If
                            End If
                            OneDevice.Support_UShort = ThisOne.ZWData.Support_UShort
                            OneDevice.Sensor_Multilevel_Types = ThisOne.ZWData.Sensor_Multilevel_Types
                            OneDevice.Sensor_Alarm_Types = ThisOne.ZWData.Sensor_Alarm_Types

                            OneDevice.Multi_Channel_Endpoint_Caps = ThisOne.ZWRoot.Multi_Channel_Endpoint_Caps

                            OneDevice.Multi_Instance_Info = ThisOne.ZWRoot.Multi_Instance_Info

                            OneDevice.SecuritySchemeDone = ThisOne.ZWRoot.SecuritySchemeDone

                            OneDevice.ZWPlusInfo = ThisOne.ZWRoot.ZWPlusInfo

                            Try
                                ' SecurityDevice is only ever set to True here. A failed class
                                ' check leaves it as it was.
                                If ThisOne.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.Security) = True Then
                                    OneDevice.SecurityDevice = True
                                End If
                            Catch ex As Exception
                            End Try
                        Catch ex As Exception
                            'no op
                        End Try

                        Me.colDevicesCreate.Add(OneDevice)
                        ' Exit Try leaves the outer Try around the loop, not just this block.
                        ' Control jumps to clearing CreatingDevices, so a targeted call yields
                        ' exactly one entry and returns 0.
                        Exit Try
                    End If
                End If

                ' The node id is kept as a Byte and used as the key for both lookups below.
                Dim node_id As Byte = ANode.NodeID
                OneDevice.Node_ID = ANode.NodeID
                OneDevice.ZWRoot = ANode

                Dim is_root_of_an_existing_root_device_by_nodeid As Boolean = False

                ' The root lookup is attempted only when the device manager holds devices, a
                ' network exists and its parent list is not empty. Otherwise the fallback search
                ' below runs.
                If Globals.DM.Device_Count < 1 Then
                Else
                    If MyNetwork Is Nothing Then
                    Else
                        If MyParentDevices Is Nothing Then
                        Else
                            If MyParentDevices.Count < 1 Then
                            Else
                                Try
                                    ' A root found here is only accepted if the Node_Type check
                                    ' below passes.
                                    hsDev = Find_Root_Device_Using_ZWave_NodeID(node_id)

                                    If hsDev IsNot Nothing Then
                                        ' ExpectedNodeType is never assigned in this method, so it
                                        ' holds the enum's default value. A stored root counts as
                                        ' found here only when its Node_Type differs from that value.
                                        If hsDev.ZWRoot.Node_Type <> ExpectedNodeType Then
                                            'this is a root-type device
                                            is_root_of_an_existing_root_device_by_nodeid = True
                                        End If
                                    Else
                                        'keep looking
                                    End If

                                Catch ex As Exception
                                    ' Any lookup error treats the node as unmatched, which sends
                                    ' it to the node id search below.
                                    is_root_of_an_existing_root_device_by_nodeid = False
                                End Try

                                ' This copies the same saved root and data fields as the targeted
                                ' path, taken from the root device found by node id.
                                If is_root_of_an_existing_root_device_by_nodeid = True And hsDev IsNot Nothing Then
                                    OneDevice.FoundDevice = hsDev
                                    OneDevice.Found = True
                                    Try
                                        If OneDevice.ZWRoot Is Nothing Then
                                            OneDevice.ZWRoot = hsDev.ZWRoot
                                        End If
                                        Try
                                            OneDevice.Associations = hsDev.ZWRoot.Associations
                                        Catch ex As Exception
                                        End Try
                                        OneDevice.Got_Assoc_Group_Limits = hsDev.ZWRoot.Got_Assoc_Group_Limits
                                        OneDevice.Manufacturer_ID = hsDev.ZWRoot.Manufacturer_ID
                                        OneDevice.Manufacturer_Prod_ID = hsDev.ZWRoot.Manufacturer_Prod_ID
                                        OneDevice.Manufacturer_Prod_Type = hsDev.ZWRoot.Manufacturer_Prod_Type
                                        OneDevice.Node_Location_Retrieved = hsDev.ZWRoot.Node_Location_Retrieved
                                        OneDevice.Node_Name_Retrieved = hsDev.ZWRoot.Node_Name_Retrieved
                                        OneDevice.Node_Version_Info.CopyFrom(hsDev.ZWRoot.Node_Version_Info)
                                        OneDevice.WakeUp_Support = hsDev.ZWRoot.WakeUp_Support

                                        OneDevice.Notification_Types = hsDev.ZWData.Alarm_Types
                                        ' PARENT being True is what marks hsDev as a root here, so
                                        ' the meter support object is copied only for root
                                        ' devices.
                                        If hsDev.PARENT Then
                                            'only add meter support object if the device has no parent... because multiple meter types can coexist in a device, resulting in incorrect set of choices here when used for a child device
                                            If hsDev.ZWData.Meter_Support_Obj IsNot Nothing Then
                                                OneDevice.Meter_Support_Obj = hsDev.ZWData.Meter_Support_Obj
                                            End If
                                        End If
                                        OneDevice.Support_UShort = hsDev.ZWData.Support_UShort
                                        OneDevice.Sensor_Multilevel_Types = hsDev.ZWData.Sensor_Multilevel_Types
                                        OneDevice.Sensor_Alarm_Types = hsDev.ZWData.Sensor_Alarm_Types

                                        OneDevice.Multi_Channel_Endpoint_Caps = hsDev.ZWRoot.Multi_Channel_Endpoint_Caps

                                        OneDevice.Multi_Instance_Info = hsDev.ZWRoot.Multi_Instance_Info

                                        OneDevice.SecuritySchemeDone = hsDev.ZWRoot.SecuritySchemeDone
                                        Try
                                            If hsDev.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.Security) = True Then
                                                OneDevice.SecurityDevice = True
                                            End If
                                        Catch ex As Exception
                                        End Try

                                    Catch ex As Exception
                                        'no op
                                    End Try
                                End If
                            End If
                        End If
                    End If
                End If

                ' Fallback search: every stored device carrying this node id is examined, and a
                ' root is accepted only when exactly one candidate is a parent.
                If is_root_of_an_existing_root_device_by_nodeid = False Then

                    Dim hsdevs() As clsZWaveDevice = Nothing

                    Dim nodeidrootdevices As New List(Of clsZWaveDevice)

                    hsdevs = Find_Devices_Using_ZWave_NodeID(node_id)

                    ' With no stored devices for the node, it stays unmatched and will count as
                    ' new during an import.
                    If hsdevs Is Nothing OrElse hsdevs.Count < 1 Then
                        'there are no hs devices that match the node
                    Else
                        'there are one or more hs devices that match the node... test them
                        Dim sDeviceList As String = ""
                        For Each d As clsZWaveDevice In hsdevs
                            If d Is Nothing Then
                                Continue For
                            End If
                            ' Only devices with a positive reference and an attached HSDV are
                            ' considered. Parents among them become root candidates, and all of
                            ' them are listed for the warning below.
                            If d.dvRef > 0 AndAlso d.HSDV IsNot Nothing Then
                                'this (possibly) is a device
                                If d.PARENT Then
                                    nodeidrootdevices.Add(d)
                                End If
                                If String.IsNullOrEmpty(sDeviceList) Then
                                    ' No separator precedes Type, so two devices give, for
                                    ' example, "[ID=12Type=A Name=X], [ID=13Type=B Name=Y]".
                                    sDeviceList = "[ID=" & d.dvRef.ToString & "Type=" & d.ZWRoot.Node_Type.ToString & " Name=" & Util.DeviceName(d) & "]"
                                Else
                                    sDeviceList = sDeviceList & ", " & "[ID=" & d.dvRef.ToString & "Type=" & d.ZWRoot.Node_Type.ToString & " Name=" & Util.DeviceName(d) & "]"
                                End If
                            Else
                                ' Records with a positive reference but no HSDV are removed
                                ' through the device manager and are neither candidates nor
                                ' listed.
                                If d.dvRef > 0 Then
                                    'delete HS device, standalone ZW device does not exist
                                    Globals.DM.Device_Delete(d)
                                End If
                            End If
                        Next

                        ' A single root candidate is adopted. This path copies fewer fields than
                        ' the two above; notification, meter, sensor and channel data are not
                        ' taken from it.
                        If nodeidrootdevices.Count = 1 Then
                            is_root_of_an_existing_root_device_by_nodeid = True
                            hsDev = nodeidrootdevices.Item(0)
                            OneDevice.FoundDevice = hsDev
                            OneDevice.Found = True
                            Try
                                Try
                                    OneDevice.Associations = hsDev.ZWRoot.Associations
                                Catch ex As Exception
                                End Try
                                OneDevice.Got_Assoc_Group_Limits = hsDev.ZWRoot.Got_Assoc_Group_Limits
                                OneDevice.Manufacturer_ID = hsDev.ZWRoot.Manufacturer_ID
                                OneDevice.Manufacturer_Prod_ID = hsDev.ZWRoot.Manufacturer_Prod_ID
                                OneDevice.Manufacturer_Prod_Type = hsDev.ZWRoot.Manufacturer_Prod_Type
                                OneDevice.Node_Location_Retrieved = hsDev.ZWRoot.Node_Location_Retrieved
                                OneDevice.Node_Name_Retrieved = hsDev.ZWRoot.Node_Name_Retrieved
                                OneDevice.Node_Version_Info.CopyFrom(hsDev.ZWRoot.Node_Version_Info)
                                OneDevice.WakeUp_Support = hsDev.ZWRoot.WakeUp_Support

                                ' Unlike the other paths, the entry's root is replaced by the
                                ' stored device's root instead of keeping the live node from the
                                ' network list.
                                OneDevice.ZWRoot = hsDev.ZWRoot

                                Try
                                    If hsDev.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.Security) = True Then
                                        OneDevice.SecurityDevice = True
                                    End If
                                Catch ex As Exception
                                End Try

                            Catch ex As Exception
                                'no op
                            End Try
                        ElseIf nodeidrootdevices.Count > 1 Then
                            If String.IsNullOrEmpty(sDeviceList.Trim) Then
                                Util.LogInfo("Multiple devices were found indicating that they were for node " & node_id.ToString & " but they were eliminated as not having a corresponding HomeSeer device.", Nothing, "")
                            Else
                                ' Several root candidates make the node unmatched, so it stays not
                                ' found and is counted as new during an import.
                                Util.LogWarning("Multiple devices were found indicating that they were for node " & node_id.ToString & ", and some may have been eliminated as not having a corresponding HomeSeer device...", Nothing, "")

                                Util.LogWarning("... However, more than one indicated they were ROOT (Parent) nodes, and so these devices can NOT be used - new devices will be created for node " & node_id.ToString, Nothing, "")

                                Util.LogWarning("... Devices found include: " & sDeviceList, Nothing, "")
                            End If
                        End If
                    End If
                End If
                ' Found is reset from the flag so it always agrees with the match decision made
                ' above, whichever path set it.
                OneDevice.Found = is_root_of_an_existing_root_device_by_nodeid

                ' Children are gathered only for a matched root that is itself flagged PARENT.
                If is_root_of_an_existing_root_device_by_nodeid = True AndAlso Not OneDevice.FoundDevice Is Nothing AndAlso OneDevice.FoundDevice.PARENT = True Then

                    'Now that the root device has been established via hsdev, get all the child devices
                    Try
                        ' A lookup failure is treated as having no children, so the entry keeps
                        ' only its root data.
                        devs = ZWave_Utils.Find_Associated_Devices_Device(OneDevice.Node_ID, OneDevice.FoundDevice)
                    Catch ex As Exception
                        devs = Nothing
                    End Try
                    If devs IsNot Nothing Then
                        If devs.Count > 0 Then
                            For Each anhsdev As clsZWaveDevice In devs
                                Try
                                    If anhsdev Is Nothing Then
                                        Continue For
                                    End If
                                    ' Parents are skipped because only child devices are folded in
                                    ' by command class key.
                                    If anhsdev.PARENT Then
                                        Continue For
                                    End If
                                    ' The key used below comes entirely from ZWData, so devices
                                    ' without it cannot be placed.
                                    If anhsdev.ZWData Is Nothing Then
                                        Continue For
                                    End If

                                    ' The entry's five-part indexer (command class, instance,
                                    ' type, subtype, scale) returns the slot object. The slot is
                                    ' filled here and stored back below.
                                    ADEV3 = OneDevice(anhsdev.ZWData.CommandClass, anhsdev.ZWData.CommandClass_Instance, anhsdev.ZWData.ccs_Type, anhsdev.ZWData.ccs_SubType, anhsdev.ZWData.ccs_Scale)
                                    ADEV3.Alarm_Types = anhsdev.ZWData.Alarm_Types
                                    Try
                                        OneDevice.Associations = anhsdev.ZWRoot.Associations
                                    Catch ex As Exception
                                    End Try
                                    ADEV3.CCBasic = anhsdev.ZWData.CCBasic
                                    ADEV3.ccs_Type = anhsdev.ZWData.ccs_Type
                                    If anhsdev.ZWData.Notification_Event_Types IsNot Nothing AndAlso anhsdev.ZWData.Notification_Event_Types.Count > 0 Then
                                        ' Event types are stored under the notification type just
                                        ' copied, and only when the child has at least one.
                                        ADEV3.Set_Notification_Event_Types(ADEV3.ccs_Type) = anhsdev.ZWData.Notification_Event_Types.ToArray
                                    End If
                                    ADEV3.ccs_SubType = anhsdev.ZWData.ccs_SubType
                                    ADEV3.ccs_Scale = anhsdev.ZWData.ccs_Scale
                                    ADEV3.ScaleSet = anhsdev.ZWData.ScaleSet
                                    ' Every slot filled from a stored device is marked as a child
                                    ' relationship.
                                    ADEV3.Relationship = Enums.eRelationship.Child
                                    ADEV3.CommandClass = anhsdev.ZWData.CommandClass
                                    ADEV3.CommandClass_Instance = anhsdev.ZWData.CommandClass_Instance
                                    ADEV3.CommandClass_Version = anhsdev.ZWData.CommandClass_Version
                                    ADEV3.GotCCVersion = anhsdev.ZWData.GotCCVersion
                                    ' These root-level fields are overwritten from each child in
                                    ' turn, so the last child processed supplies the final values.
                                    OneDevice.Manufacturer_ID = anhsdev.ZWRoot.Manufacturer_ID
                                    OneDevice.Manufacturer_Prod_ID = anhsdev.ZWRoot.Manufacturer_Prod_ID
                                    OneDevice.Manufacturer_Prod_Type = anhsdev.ZWRoot.Manufacturer_Prod_Type
                                    ADEV3.Meter_Support_Obj = anhsdev.ZWData.Meter_Support_Obj
                                    OneDevice.Multi_Channel_Endpoint_Caps = anhsdev.ZWRoot.Multi_Channel_Endpoint_Caps
                                    OneDevice.Multi_Instance_Info = anhsdev.ZWRoot.Multi_Instance_Info
                                    OneDevice.Node_Location_Retrieved = anhsdev.ZWRoot.Node_Location_Retrieved
                                    OneDevice.Node_Name_Retrieved = anhsdev.ZWRoot.Node_Name_Retrieved
                                    OneDevice.Node_Version_Info.CopyFrom(anhsdev.ZWRoot.Node_Version_Info)
                                    ADEV3.Scene_Button = anhsdev.ZWData.Scene_Button
                                    ADEV3.Sensor_Alarm_Types = anhsdev.ZWData.Sensor_Alarm_Types
                                    ADEV3.Sensor_Multilevel_Types = anhsdev.ZWData.Sensor_Multilevel_Types
                                    ADEV3.Support_UShort = anhsdev.ZWData.Support_UShort
                                    OneDevice.WakeUp_Support = anhsdev.ZWRoot.WakeUp_Support
                                    ADEV3.Door_Lock_Logging_Max_Records = anhsdev.ZWData.Door_Lock_Logging_Max_Records
                                    ADEV3.User_Codes_Count = anhsdev.ZWData.User_Codes_Count

                                    ' The filled object is written back under the same five-part
                                    ' key it was read from.
                                    OneDevice(anhsdev.ZWData.CommandClass, anhsdev.ZWData.CommandClass_Instance, anhsdev.ZWData.ccs_Type, anhsdev.ZWData.ccs_SubType, anhsdev.ZWData.ccs_Scale) = ADEV3
                                Catch ex As Exception
                                    If anhsdev IsNot Nothing Then
                                        Try
                                            ' On a failure the slot is cleared, so a half-filled
                                            ' child does not remain in the entry. Errors while
                                            ' clearing are ignored.
                                            OneDevice(anhsdev.ZWData.CommandClass, anhsdev.ZWData.CommandClass_Instance, anhsdev.ZWData.ccs_Type, anhsdev.ZWData.ccs_SubType, anhsdev.ZWData.ccs_Scale) = Nothing
                                        Catch exx As Exception
                                        End Try
                                    End If
                                End Try
                            Next
                        End If
                    End If
                End If

                ' The controller interface node is flagged as not listening.
                If IsControllerInterface(OneDevice.Node_ID) Then
                    OneDevice.NotListening = True
                End If

                ' Every non-targeted node that passed the checks reaches this point, whether
                ' matched or not.
                Me.colDevicesCreate.Add(OneDevice)

                ' Only unmatched nodes during an import are counted. For example, three nodes with
                ' one matched root return 2.
                If is_root_of_an_existing_root_device_by_nodeid = False And SyncScanType = ZW_ConstantsEnums.SyncType.From_Import Then
                    DeviceCount += 1
                End If
            Next

        Catch ex1 As System.Threading.ThreadAbortException

        Catch ex1 As Exception

            ' Any other error ends the loop and is logged with the tracked error position. Entries
            ' added before it stay in the list.
            Util.LogError("Exception synchronizing nodes (" & Util.Erl.ToString & "), error is: " & ex1.Message, Res, "")

        End Try

        ' Cleared after every loop exit, whether normal, by abort, by the targeted Exit Try or
        ' after a logged exception.
        CreatingDevices = False

        ' Non-import syncs and targeted calls always return 0, because the counter only grows
        ' during an import.
        Return DeviceCount
    End Function

End Class

' Builds a creation record (clsDevicesInfo) for one newly added Z-Wave node in the shared
' colDevicesCreate list, then gathers command-class information for the records in that list.
' Devices_01_CreateList_ImportNewNode clears the list, reads the node's root from the local
' interface, and tries to match an existing device. It copies that device's cached data, and its
' children's per-class data, into the record before appending it. Devices_02_Classes then walks
' the list and hands each record that needs classes to Devices_02_CDS_Classes_Util, which pings
' the node, requests node info and writes the updated record back by index. Devices_01 must run
' first, because Devices_02_Classes exits when the list is empty.
Imports ZWaveLib = Zensys.ZWave
Imports Zensys.ZWave
Imports Zensys.ZWave.Xml
Imports Zensys.ZWave.IO

Imports System.Threading
Imports HomeSeerAPI


Partial Class clsZwave

#Region "Creating and Removing devices"

    ''' <summary>
    ''' Fills colDevicesCreate with a single record for TheNode, replacing whatever the list held.
    ''' Returns 1 when no existing root device was matched to the node. Returns 0 when one was
    ''' matched, when the node is invalid or missing, on abort, or when an exception occurs before
    ''' the count is taken.
    ''' </summary>
    Friend Function Devices_01_CreateList_ImportNewNode(ByRef Res As ControllerFunction, ByVal TheNode As Byte) As Integer

        ' Res is optional here: a missing one is only logged, and the direct uses of Res below are
        ' behind null checks.
        If (Res Is Nothing) Then
            Util.LogDebug("Devices_CreateList called with a Res = NOTHING")
        End If

        'Make sure the new node is a valid entry.
        If ZWave_Utils.InvalidNode(TheNode) Then
            Util.LogError("Sync/Import was called with an invalid node number of the new node to be added.  Cannot continue.", Res)
            Globals.CreatingDevices = False
            Return 0
        End If

        ' The first call wraps a new ArrayList with ArrayList.Synchronized, and colWrapper keeps
        ' the underlying list. Later calls clear the list, so after this method it holds at most
        ' the one record for TheNode.
        If (Me.colDevicesCreate Is Nothing) Then
            Me.colWrapper = New ArrayList
            Me.colDevicesCreate = ArrayList.Synchronized(Me.colWrapper)
        Else
            Me.colDevicesCreate.Clear()
        End If

        Dim R As clsDevicesInfo = Nothing
        Dim RZW As clsZWNetwork_V3dot0 = Nothing
        Dim CSD As clsZWaveDevice() = Nothing
        Dim ZWD As clsZWaveDataV3dot0 = Nothing
        Dim NodeIdentification As Byte

        Util.LogDebug(" ")
        Util.LogDebug("PROCEDURE: Devices_Createlist - Started")
        Util.LogDebug(" ")

        ' This flag is set here and cleared on every exit below, including the abort jump to
        ' Leave_Create_List.
        Globals.CreatingDevices = True

        Dim CC As Integer = 0

        Dim TheRoot As clsZWaveRoot_3dot0

        TheRoot = Nothing
        ' The root must come from the local interface and report Exists. A node the controller
        ' does not know ends the method with 0, and no record is added.
        TheRoot = Me.ZWMain.LocalRoot(TheNode)
        If (TheRoot Is Nothing OrElse Not TheRoot.Exists) Then
            Util.LogWarning("The new node (" & TheNode.ToString & ") was not found in the Z-Wave interface.", Res)
            Globals.CreatingDevices = False
            Return 0
        End If

        Dim MyDevcies As List(Of clsZWaveDevice) = Nothing

        ' This device list is only used below to decide whether looking up an existing root is
        ' worthwhile.
        MyDevcies = MyNetwork.MyDevices

        Dim FD As clsZWaveDevice = Nothing

        Try
            FD = Nothing
            R = New clsDevicesInfo

            'here we want to make sure that the devices array contains every single node in the Z-Wave Network.
            If Not (Res Is Nothing) Then
                Res.OperationTime = Date.Now
                'If the user has aborted this process on a previous loop, drop out now.
                If (Res.Abort) Then
                    Util.LogWarning("Z-Wave Node Sync was aborted early by the user.", Res)
                    GoTo Leave_Create_List
                End If
            End If

            NodeIdentification = TheRoot.NodeID

            R.Node_ID = TheRoot.NodeID
            R.ZWRoot = TheRoot


            'if this device is marked as found by the network config, then there is
            'a matching device record already created, so skip to next listing.

            Dim Have_Root As Boolean = False

            ' Each empty branch skips the root lookup: no HomeSeer devices, no network, or no
            ' known Z-Wave devices. Have_Root then stays False, so the node-ID scan below runs.
            If Globals.DM.Device_Count() < 1 Then
            ElseIf Me.MyNetwork Is Nothing Then
            ElseIf MyDevcies Is Nothing Then
            ElseIf (MyDevcies.Count < 1) Then
            Else
                Try
                    ' A failed lookup counts as no root. Have_Root only becomes True when the
                    ' found device's root Node_Type equals its default value.
                    FD = Me.Find_Root_Device_Using_ZWave_NodeID(NodeIdentification)
                    If FD IsNot Nothing Then
                        If FD.ZWRoot.Node_Type = Nothing Then
                            Have_Root = True
                        End If
                    End If
                Catch ex As Exception
                    Have_Root = False
                End Try

                'now set the default value...
                If Have_Root Then
                    ' Copies the matched device's cached root and data fields into R. Each group
                    ' is inside a Try, so a failure part-way leaves the earlier fields set and the
                    ' rest at R's defaults.
                    If (FD IsNot Nothing) Then

                        R.FoundDevice = FD
                        R.Found = True

                        Try

                            ' R.ZWRoot was already set from the interface root above, so this only
                            ' fills it when that root was Nothing.
                            If (R.ZWRoot Is Nothing) Then R.ZWRoot = FD.ZWRoot

                            Try
                                R.Associations = FD.ZWRoot.Associations
                            Catch ex As Exception
                            End Try

                            R.Got_Assoc_Group_Limits = FD.ZWRoot.Got_Assoc_Group_Limits
                            R.Manufacturer_ID = FD.ZWRoot.Manufacturer_ID

                            R.Manufacturer_Prod_ID = FD.ZWRoot.Manufacturer_Prod_ID
                            R.Manufacturer_Prod_Type = FD.ZWRoot.Manufacturer_Prod_Type
                            R.Node_Location_Retrieved = FD.ZWRoot.Node_Location_Retrieved
                            R.Node_Name_Retrieved = FD.ZWRoot.Node_Name_Retrieved

                            ' Node_Version_Info is filled through CopyFrom on R's own object
                            ' rather than assigned like the other fields.
                            R.Node_Version_Info.CopyFrom(FD.ZWRoot.Node_Version_Info)


                            R.WakeUp_Support = FD.ZWRoot.WakeUp_Support
                            R.ZWPlusInfo = FD.ZWRoot.ZWPlusInfo


                            ' R's Notification_Types comes from the device data's Alarm_Types.
                            R.Notification_Types = FD.ZWData.Alarm_Types
                            R.Meter_Support_Obj = FD.ZWData.Meter_Support_Obj
                            R.Support_UShort = FD.ZWData.Support_UShort
                            R.Sensor_Multilevel_Types = FD.ZWData.Sensor_Multilevel_Types
                            R.Sensor_Alarm_Types = FD.ZWData.Sensor_Alarm_Types

                            R.Multi_Channel_Endpoint_Caps = FD.ZWRoot.Multi_Channel_Endpoint_Caps

                            R.Multi_Instance_Info = FD.ZWRoot.Multi_Instance_Info


                            'Check for Security mode.
                            Try
                                ' SecurityDevice is only ever set True here, never cleared, so R
                                ' stays non-secure unless the root lists the Security class.
                                If (FD.ZWRoot.CheckClass(ZWaveLib.CommandClasses.Types.Security) = True) Then
                                    R.SecurityDevice = True
                                End If
                            Catch ex As Exception
                            End Try

                        Catch ex As Exception

                        End Try
                    End If
                End If
            End If


            'FOR SPEED...check if devices exists before creating a new one
            'check for Devices with this NodeID.
            If Not Have_Root Then

                ' This is the fallback when the root lookup did not match. It scans every device
                ' carrying this node ID and keeps those with both a reference and a HomeSeer
                ' device, putting parents into LCDS. Devices that have a reference but no HomeSeer
                ' device are deleted.
                Dim NodeDevices As clsZWaveDevice() = Nothing

                Dim LCDS As New List(Of clsZWaveDevice)

                NodeDevices = Me.Find_Devices_Using_ZWave_NodeID(NodeIdentification)

                If Not (NodeDevices Is Nothing) Then

                    If (NodeDevices.Length > 0) Then

                        Dim roots As String = ""

                        For Each FEN As clsZWaveDevice In NodeDevices

                            If (FEN Is Nothing) Then
                                'do nothing..
                                'not actually found...
                            ElseIf (FEN.dvRef > 0) AndAlso (FEN.HSDV IsNot Nothing) Then

                                'Nah, this is not an error.  Just finding a pre-existing ID does not mean anything.
                                If FEN.PARENT Then
                                    LCDS.Add(FEN)
                                End If

                                ' roots describes every kept device, parent or not, and is used
                                ' only in the warning below.
                                If String.IsNullOrEmpty(roots) Then
                                    roots = "[ID=" & FEN.dvRef.ToString & " Type=" & FEN.ZWRoot.Node_Type.ToString & " Name=" & Util.DeviceName(FEN) & "]"
                                Else
                                    roots &= ", [ID=" & FEN.dvRef.ToString & " Type=" & FEN.ZWRoot.Node_Type.ToString & " Name=" & Util.DeviceName(FEN) & "]"
                                End If

                            Else
                                ' Entries with a reference of 0 are neither kept nor deleted.
                                If (FEN.dvRef > 0) Then
                                    Globals.DM.Device_Delete(FEN)
                                End If
                            End If
                        Next

                        ' Exactly one parent is accepted as the node's root. For example, kept
                        ' devices [parent 12, child 13, child 14] give LCDS = {12} and a match.
                        ' Two or more parents leave Have_Root False, so the node is counted for
                        ' creation.
                        If (LCDS.Count = 1) Then
                            Have_Root = True
                            FD = LCDS(0)
                            R.FoundDevice = FD
                            R.Found = True

                            Try
                                Try
                                    R.Associations = FD.ZWRoot.Associations
                                Catch ex As Exception
                                End Try
                                ' This branch copies fewer fields than the root-lookup branch
                                ' above. Per-class data is filled from the child devices further
                                ' down.
                                R.Got_Assoc_Group_Limits = FD.ZWRoot.Got_Assoc_Group_Limits
                                R.Manufacturer_ID = FD.ZWRoot.Manufacturer_ID
                                R.Manufacturer_Prod_ID = FD.ZWRoot.Manufacturer_Prod_ID
                                R.Manufacturer_Prod_Type = FD.ZWRoot.Manufacturer_Prod_Type

                                R.Node_Location_Retrieved = FD.ZWRoot.Node_Location_Retrieved
                                R.Node_Name_Retrieved = FD.ZWRoot.Node_Name_Retrieved

                                R.Node_Version_Info.CopyFrom(FD.ZWRoot.Node_Version_Info)

                                R.WakeUp_Support = FD.ZWRoot.WakeUp_Support

                                'Check for Security mode.
                                Try
                                    If (FD.ZWRoot.CheckClass(ZWaveLib.CommandClasses.Types.Security) = True) Then
                                        R.SecurityDevice = True
                                    End If
                                Catch ex As Exception
                                End Try

                            Catch ex As Exception

                            End Try
                        ElseIf (LCDS.Count > 1) Then
                            ' Both branches leave Have_Root False; only the log output differs.
                            If String.IsNullOrEmpty(roots.Trim) Then
                                Util.LogInfo("Multiple devices were found indicating that they were for node " & NodeIdentification.ToString & " but they were eliminated as not having a corresponding HomeSeer device.")
                            Else
                                Util.LogWarning("Multiple devices were found indicating that they were for node " & NodeIdentification.ToString & ", and some may have been eliminated as not having a corresponding HomeSeer device...")
                                Util.LogWarning("... However, more than one indicated they were ROOT (Parent) nodes, and so these devices can NOT be used - new devices will be created for node " & NodeIdentification.ToString)
                                Util.LogWarning("... Devices found include: " & roots)
                            End If
                        End If

                    End If
                End If

            End If


            'Run through the compiled R.ZWRoot stuff to pull everything that is possible from it in preparation
            'for the next stage...

            'now have R.ZWRoot which is the REAL information...

            R.Found = Have_Root

            ' Children are gathered only when the matched device is a parent. Each child's data is
            ' copied into R's entry keyed by command class, instance, type, subtype and scale.
            If (Have_Root) AndAlso (R.FoundDevice IsNot Nothing) AndAlso (R.FoundDevice.PARENT) Then
                Try
                    ' A failing child lookup is treated as having no children.
                    CSD = ZWave_Utils.Find_Associated_Devices_Device(R.Node_ID, R.FoundDevice)
                Catch ex As Exception
                    CSD = Nothing
                End Try

                If CSD IsNot Nothing Then
                    If (CSD.Count > 0) Then

                        For Each CD As clsZWaveDevice In CSD
                            Try
                                ' Other parent devices and children without ZWData are skipped.
                                If (CD Is Nothing) Then
                                    'Nothing to do
                                ElseIf (CD.PARENT) Then
                                    'Don't set the data of another ROOT device...
                                ElseIf (CD.ZWData Is Nothing) Then
                                    'Nothing to get.
                                Else
                                    ' R's indexer gives the entry for this five-part key. ZWD is
                                    ' then filled field by field and stored back under the same
                                    ' key at the end. Any exception in these steps lands in the
                                    ' Catch below.
                                    ZWD = R(CD.ZWData.CommandClass, CD.ZWData.CommandClass_Instance, CD.ZWData.ccs_Type, CD.ZWData.ccs_SubType, CD.ZWData.ccs_Scale)
                                    ZWD.Alarm_Types = CD.ZWData.Alarm_Types
                                    Try
                                        ' Root-level fields of R (associations, manufacturer,
                                        ' endpoint caps, version, wake-up) are reassigned from
                                        ' every child in turn, so after the loop they hold the
                                        ' last child's values.
                                        R.Associations = CD.ZWRoot.Associations
                                    Catch ex As Exception
                                    End Try
                                    ZWD.CCBasic = CD.ZWData.CCBasic
                                    ZWD.ccs_Type = CD.ZWData.ccs_Type

                                    If Not (CD.ZWData.Notification_Event_Types Is Nothing) Then
                                        If (CD.ZWData.Notification_Event_Types.Count > 0) Then
                                            ' Event types are stored in ZWD under its ccs_Type
                                            ' cast to a notification type, and only when the
                                            ' child's list is non-empty.
                                            ZWD(CType(ZWD.ccs_Type, ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE)) = CD.ZWData.Notification_Event_Types.ToArray
                                        End If
                                    End If

                                    ZWD.ccs_SubType = CD.ZWData.ccs_SubType
                                    ZWD.ccs_Scale = CD.ZWData.ccs_Scale
                                    ZWD.ScaleSet = CD.ZWData.ScaleSet
                                    ' Every entry copied here is marked with a child relationship
                                    ' to the root.
                                    ZWD.Relationship = HomeSeerAPI.Enums.eRelationship.Child


                                    ZWD.CommandClass = CD.ZWData.CommandClass
                                    ZWD.CommandClass_Instance = CD.ZWData.CommandClass_Instance
                                    ZWD.CommandClass_Version = CD.ZWData.CommandClass_Version
                                    ZWD.GotCCVersion = CD.ZWData.GotCCVersion

                                    'the following are cached more in clsDevicescreate than in the clsZWaveRoot, and so they are important here.
                                    R.Manufacturer_ID = CD.ZWRoot.Manufacturer_ID
                                    R.Manufacturer_Prod_ID = CD.ZWRoot.Manufacturer_Prod_ID
                                    R.Manufacturer_Prod_Type = CD.ZWRoot.Manufacturer_Prod_Type

                                    'Getting information from the root, and so setting from the CD, while mapping ZWD to specific facets in ZWD.
                                    ZWD.Meter_Support_Obj = CD.ZWData.Meter_Support_Obj
                                    R.Multi_Channel_Endpoint_Caps = CD.ZWRoot.Multi_Channel_Endpoint_Caps

                                    R.Multi_Instance_Info = CD.ZWRoot.Multi_Instance_Info

                                    R.Node_Location_Retrieved = CD.ZWRoot.Node_Location_Retrieved
                                    R.Node_Name_Retrieved = CD.ZWRoot.Node_Name_Retrieved

                                    R.Node_Version_Info.CopyFrom(CD.ZWRoot.Node_Version_Info)

                                    ZWD.Scene_Button = CD.ZWData.Scene_Button

                                    ZWD.Sensor_Alarm_Types = CD.ZWData.Sensor_Alarm_Types
                                    ZWD.Sensor_Multilevel_Types = CD.ZWData.Sensor_Multilevel_Types
                                    ZWD.Support_UShort = CD.ZWData.Support_UShort
                                    R.WakeUp_Support = CD.ZWRoot.WakeUp_Support

                                    ZWD.Door_Lock_Logging_Max_Records = CD.ZWData.Door_Lock_Logging_Max_Records
                                    ZWD.User_Codes_Count = CD.ZWData.User_Codes_Count


                                    'set everything re-found here...
                                    R(CD.ZWData.CommandClass, CD.ZWData.CommandClass_Instance, CD.ZWData.ccs_Type, CD.ZWData.ccs_SubType, CD.ZWData.ccs_Scale) = ZWD

                                End If
                            Catch ex As Exception
                                ' When a child fails, its key's entry is set to Nothing so no
                                ' half-filled entry remains. A failure while building the key
                                ' itself, such as missing ZWData, is swallowed.
                                If (CD IsNot Nothing) Then
                                    Try
                                        R(CD.ZWData.CommandClass, CD.ZWData.CommandClass_Instance, CD.ZWData.ccs_Type, CD.ZWData.ccs_SubType, CD.ZWData.ccs_Scale) = Nothing
                                    Catch exx As Exception
                                    End Try
                                End If
                            End Try

                        Next
                    End If
                End If

            End If

            ' The controller interface's own node is marked NotListening, which makes both passes
            ' of Devices_02_Classes skip it.
            If Me.IsControllerInterface(R.Node_ID) Then
                R.NotListening = True
            End If

            'we never really want to delete this information here, retaining this adds to the level of commandclass extraction in the JSON to occur.  This info may be good for other purposes.

            Me.colDevicesCreate.Add(R)

            ' CC becomes 1 only when no existing root was matched. A matched node still adds its
            ' record but contributes 0.
            If Not Have_Root Then
                'This now only records when the root was Not found based on a found existing HS device mapped to node...
                CC = CC + 1

            End If

        Catch ta As System.Threading.ThreadAbortException
        Catch ex As Exception
            ' CC is still 0 when this is reached, because its increment is the last step inside
            ' the Try.
            Util.LogError("Exception synchronizing nodes (" & Util.Erl & "), error is: " & ex.Message, Res)
        End Try


Leave_Create_List:

        ' The result is set before the flag is cleared, so both the normal path and the abort path
        ' return CC with CreatingDevices reset.
        Devices_01_CreateList_ImportNewNode = CC

        Globals.CreatingDevices = False

    End Function

    ''' <summary>
    ''' Makes two passes over colDevicesCreate. The first counts eligible records (MS) and those
    ''' missing class info (NeedClasses). The second runs only when NeedClasses is above 0 and
    ''' fetches classes per record through Devices_02_CDS_Classes_Util, writing updated records back
    ''' by index.
    ''' </summary>
    Friend Sub Devices_02_Classes(ByVal NoQueue As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, ByRef Res As ControllerFunction, ByVal Force As Boolean)

        ' There is nothing to do without a network or with no records, so Devices_01 must have
        ' filled the list first.
        If Me.MyNetwork Is Nothing Then
            Exit Sub
        ElseIf (Me.colDevicesCreate Is Nothing) Then
            Exit Sub
        ElseIf (Me.colDevicesCreate.Count < 1) Then
            Exit Sub
        End If

        Dim j As Integer

        Dim CDS As clsDevicesInfo = Nothing

        Dim MS As Integer = 0
        Dim NeedsClassInfo As Boolean

        Dim NeedClasses As Integer = 0

        ' The first pass skips records that are Nothing, already Found during an import, or
        ' NotListening. MS counts the rest before the StopCreate check, so stopped records are
        ' still counted.
        For j = 0 To (Me.colDevicesCreate.Count - 1)

            Try
                CDS = CType(Me.colDevicesCreate(j), clsDevicesInfo)
            Catch ex As Exception
                CDS = Nothing
            End Try
            If (CDS Is Nothing) Then GoTo Create_CDS1
            If (CDS.Found) AndAlso (SyncScanType = ZW_ConstantsEnums.SyncType.From_Import) Then GoTo Create_CDS1
            If (CDS.NotListening) Then GoTo Create_CDS1
            MS = MS + 1


            If (CDS.StopCreate) Then GoTo Create_CDS1

            ' Only From_Import and Full scans count missing classes. Other scan types leave
            ' NeedClasses at 0, so the second pass never runs.
            If (SyncScanType = ZW_ConstantsEnums.SyncType.From_Import OrElse SyncScanType = ZW_ConstantsEnums.SyncType.Full) Then

                NeedsClassInfo = False
                If Not Me.MyNetwork.Classes_Present(CDS.Node_ID) Then NeedsClassInfo = True
                If (Me.MyNetwork.Classes_Supported(CDS.Node_ID) Is Nothing) Then
                    NeedsClassInfo = True
                Else
                    ' A node needs class info when its classes are not present, its supported list
                    ' is Nothing, or the list holds fewer than two entries. For example, a list
                    ' with one class still triggers a fetch.
                    If (Me.MyNetwork.Classes_Supported(CDS.Node_ID).Count < 2) Then NeedsClassInfo = True
                End If
                If (NeedsClassInfo) Then NeedClasses += 1
            End If


Create_CDS1:
        Next


        'First one to get nodeinfo from
        If (NeedClasses = 1) Then
            Util.LogInfo("Device synchronization needs to get Z-Wave class information for one node.", Res)
        ElseIf (NeedClasses > 1) Then
            Util.LogInfo("Device synchronization needs to get Z-Wave class information for " & NeedClasses.ToString & " nodes.", Res)
        End If

        If (NeedClasses > 0) Then
            For j = 0 To (Me.colDevicesCreate.Count - 1)

                Try
                    CDS = CType(Me.colDevicesCreate(j), clsDevicesInfo)
                Catch ex As Exception
                    CDS = Nothing
                End Try
                If (CDS Is Nothing) Then GoTo Create_CDS1a


                'Force security complaint devices to stay...
                Try
                    ' Marks security devices from classes already known before any fetch.
                    ' Exceptions, such as a missing supported list, are swallowed.
                    If (Me.MyNetwork.Classes_Present(CDS.Node_ID)) Then
                        If (Me.MyNetwork.Classes_Supported(CDS.Node_ID).Contains(ZWaveLib.CommandClasses.Types.Security)) Then
                            CDS.SecurityDevice = True
                            Me.colDevicesCreate(j) = CDS
                        End If
                    End If
                Catch ex As Exception
                End Try


                ' Found records whose classes are present are skipped regardless of scan type, and
                ' StopCreate records are skipped too. NotListening records are not filtered out in
                ' this pass.
                If (CDS.Found) AndAlso Me.MyNetwork.Classes_Present(CDS.Node_ID) Then GoTo Create_CDS1a
                If (CDS.StopCreate) Then GoTo Create_CDS1a

                NeedsClassInfo = False

                If Not Me.MyNetwork.Classes_Present(CDS.Node_ID) Then NeedsClassInfo = True
                If (Me.MyNetwork.Classes_Supported(CDS.Node_ID) Is Nothing) Then
                    NeedsClassInfo = True
                Else
                    If (Me.MyNetwork.Classes_Supported(CDS.Node_ID).Count < 2) Then NeedsClassInfo = True
                End If
                ' For From_Import and Full scans, any record that reaches this point is fetched
                ' even when its classes look complete. For example, an unfound node with eight
                ' known classes under a Full scan is still refreshed.
                If (Not NeedsClassInfo) Then
                    If (SyncScanType = ZW_ConstantsEnums.SyncType.From_Import) Then NeedsClassInfo = True
                    If (SyncScanType = ZW_ConstantsEnums.SyncType.Full) Then NeedsClassInfo = True
                End If
                If (NeedsClassInfo) Then

                    Util.LogInfo("Getting class information for node " & CDS.Node_ID.ToString & "...")

                    ' On failure, a micro-controller root with basic type 1 is only marked
                    ' NotListening. Any other node is marked NotListening when IsListener says no,
                    ' always gets StopCreate, and, if it is a found wake-up device, gets a wake-up
                    ' sync queued.
                    If Not Me.Devices_02_CDS_Classes_Util(j, SyncScanType, NoQueue) Then
                        'NotListening as soon as we know...
                        If (CDS.ZWRoot.BasicType = 1) And
                            (CDS.ZWRoot.GenericType = ZWaveLib.GenericDevices.Types.Z_WMicro_Controller) Then
                            CDS.NotListening = True
                        Else
                            If Not Me.IsListener(CDS.Node_ID) Then
                                CDS.NotListening = True
                            End If


                            CDS.StopCreate = True

                            'for WakeUpSync
                            If CDS.Found AndAlso CDS.FoundDevice IsNot Nothing AndAlso CDS.FoundDevice.ZWRoot.CheckClass(CommandClasses.Types.WakeUp) Then
                                Me.Devices_80_QueueWakeUpSync(CDS.FoundDevice)
                            End If
                        End If


                        Try
                            Me.colDevicesCreate(j) = CDS
                        Catch ex As Exception
                        End Try


                        If Not IsControllerInterface(CDS.Node_ID) Then
                        End If

                    End If
                    ' After the fetch, finding Security either in the network's supported list or
                    ' in the record's own classes marks the node as a security device. Both checks
                    ' swallow exceptions.
                    Try
                        If (Me.MyNetwork.Classes_Present(CDS.Node_ID)) Then
                            If (Me.MyNetwork.Classes_Supported(CDS.Node_ID).Contains(ZWaveLib.CommandClasses.Types.Security)) Then
                                CDS.SecurityDevice = True
                                Me.colDevicesCreate(j) = CDS
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                    Try
                        If (CDS.CheckClass(ZWaveLib.CommandClasses.Types.Security)) Then
                            CDS.SecurityDevice = True
                        End If
                    Catch ex As Exception
                    End Try
                    Me.colDevicesCreate(j) = CDS

                    ' OperationTime is refreshed after each fetched node unless an abort was
                    ' requested; the loop continues either way.
                    If (Res IsNot Nothing) Then
                        If (Not Res.Abort) Then
                            Res.OperationTime = Date.Now
                        End If
                    End If

                Else
                    'We don't need to do anything on this one since it already has been sync'ed and we have the class info we need.
                End If


Create_CDS1a:
            Next

        End If

        'on a freshly set up running, the first device will not respond to the ListAssociationGroups command, but
        'the PortApp will timeout and thus record that the device is NOT listening...
        'for a freshly set up system this issue is being addressed with these lines...
        If (MS = 1) Then
            ' With exactly one counted record during an unsecure add-node manage mode, the secure
            ' state on that record's root is cleared. CDS here still holds whatever the last loop
            ' iteration assigned.
            If (Globals.MyHSPI IsNot Nothing) Then
                If (Globals.MyHSPI.ControllerPage IsNot Nothing) Then
                    If (Globals.MyHSPI.ControllerPage.MyManageModeInProgress AndAlso Globals.MyHSPI.ControllerPage.MyManageMode = ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure) Then
                        CDS.ZWRoot.ClearSecure()
                    End If
                End If
            End If


        End If

    End Sub

    ''' <summary>
    ''' Ensures one record has class info. The record comes from colDevicesCreate by index, or from
    ''' CDIn when the index is negative. Returns True when the interface then has classes for the
    ''' node, or when the node-info request returned True.
    ''' </summary>
    Private Function Devices_02_CDS_Classes_Util(ByVal CDIndex As Integer, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByVal NoQueue As Boolean = False, Optional ByRef CDIn As clsDevicesInfo = Nothing) As Boolean

        Dim CDS As clsDevicesInfo = Nothing

        Dim ZAPI As ZWaveAPI

        ' With a negative index, CDIn is used. Every later write-back by CDIndex then throws and
        ' is swallowed, so only CDS itself carries the changes.
        If CDIndex < 0 Then
            If (CDIn Is Nothing) Then
                Return False
            End If
            CDS = CDIn
        Else
            Try
                CDS = CType(colDevicesCreate(CDIndex), clsDevicesInfo)
            Catch ex As Exception
                CDS = Nothing
            End Try
        End If

        If (CDS Is Nothing) Then
            Return False
        End If
        If (CDS.ZWRoot Is Nothing) Then
            Return False
        End If

        Devices_02_CDS_Classes_Util = False

        Dim V As Boolean = False
        Dim Have_Class As Boolean = False

        ZAPI = Nothing
        ' Gets the interface for this node and the network's HomeID; without one the result is
        ' False.
        ZAPI = Globals.DM.GetNodeIF(CDS.Node_ID, MyNetwork.HomeID)

        Util.LogDebug("Devices_01_Classes_Util STARTING for node " & CDS.Node_ID.ToString & ", SyncScanType=" & SyncScanType.ToString)

        Try

            If ZAPI Is Nothing Then
                Devices_02_CDS_Classes_Util = False
                Exit Function
            End If
            ' Classes the interface already holds mean no node-info request is sent below.
            If ZAPI.MyNetwork IsNot Nothing AndAlso ZAPI.MyNetwork.Classes_Present(CDS.Node_ID) Then
                Util.LogDebug("Devices_01_Classes_Util for node " & CDS.Node_ID.ToString & ", have_class_info is already TRUE")
                Have_Class = True
            End If

            ' A non-listener, or the controller interface itself, is dropped here only if its root
            ' is basic type 1 or 2 with generic type basic device or micro controller. Other
            ' non-listeners still go on to the ping.
            If Not IsListener(CDS.Node_ID) Or IsControllerInterface(CDS.Node_ID) Then
                If ((CDS.ZWRoot.BasicType = 1) Or (CDS.ZWRoot.BasicType = 2)) And
                    ((CDS.ZWRoot.GenericType = ZWaveLib.GenericDevices.Types.Basic_Device) Or (CDS.ZWRoot.GenericType = ZWaveLib.GenericDevices.Types.Z_WMicro_Controller)) Then
                    CDS.NotListening = True
                    Try
                        Me.colDevicesCreate(CDIndex) = CDS
                    Catch ex As Exception
                    End Try
                    Devices_02_CDS_Classes_Util = False
                    Exit Function
                End If
            End If


            'This is a new node..need to get it's info.
            If Not ZAPI.App.NO_OPERATION_NO_OPERATION_SET(CDS.Node_ID, True) Then
                'NotListening as soon as we know...
                Util.LogInfo("Cannot reach node " & CDS.Node_ID.ToString & ", will not import any information about this node.")

                CDS.NotListening = True
                Try
                    Me.colDevicesCreate(CDIndex) = CDS
                Catch ex As Exception
                End Try
                Devices_02_CDS_Classes_Util = False

                Exit Function
            End If
            'Need to pull in the classes...
            If Not Have_Class Then

                Util.LogDebug("Devices_01_Classes_Util for node " & CDS.Node_ID.ToString & ", REQUESTING NODEINFO")
                ' V holds the request's own result, and the check below may still override it.
                V = ZAPI.App.DS_Get_Protocol_NodeInfo(CDS.Node_ID)
            Else
                V = True
            End If

            ' Once the interface has the node's classes, the record's root is replaced with the
            ' interface's local root and the result becomes True.
            If (ZAPI.MyNetwork IsNot Nothing) AndAlso ZAPI.MyNetwork.Classes_Present(CDS.Node_ID) Then

                Util.LogDebug("Devices_01_Classes_Util for node " & CDS.Node_ID.ToString & ", Setting classes from ZWInterface.")

                CDS.ZWRoot = ZAPI.LocalRoot(CDS.Node_ID)
                V = True
            Else
                'NotListening as soon as we know...
                If (CDS.ZWRoot.BasicType = 1) And (CDS.ZWRoot.GenericType = ZWaveLib.GenericDevices.Types.Z_WMicro_Controller) Then
                    CDS.NotListening = True
                End If
                ' Assigning back to the ByRef CDIn hands the record to the caller on the
                ' negative-index path.
                If (CDIndex < 0) Then
                    If (CDIn IsNot Nothing) Then
                        CDIn = CDS
                    End If
                End If

            End If


            ' This write-back throws and is swallowed when CDIndex is negative.
            Try
                Me.colDevicesCreate(CDIndex) = CDS
            Catch ex As Exception
            End Try


        Catch ex As Exception

            Util.LogDebug("ERROR: Exception in Devices_01_Classes_Util: " & ex.Message)

        End Try


        ' This line is also reached after an exception, returning whatever V held when the
        ' exception was thrown.
        Devices_02_CDS_Classes_Util = V



    End Function


#End Region


End Class

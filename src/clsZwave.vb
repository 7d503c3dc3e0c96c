' Holds the Z-Wave state for the one network object given at construction, and provides helpers
' the rest of the class uses to reach its controller interfaces, build node lists and format data.
' Interface lookups go through the network's interface data and turn any lookup exception into an
' empty answer, so callers get zero or Nothing instead of an error. Changes to the fixed report
' buffer take its own lock object, and the set-level queue is used through a synchronized wrapper.
' The node-list builders walk devices sorted by node number or by name, keep one device per node
' ID, and leave out controller interfaces.
Imports ZensysAPI
Imports ZWave_Company
Imports System.Text
Imports System.Collections.Concurrent
Imports System.Threading
Imports IO = System.IO
Imports System.Web.HttpUtility
Imports System.ComponentModel
Imports Z_Flash
Imports Zensys.ZWave
Imports Zensys.ZWave.GenericDevices
Imports Zensys.ZWave.Enums

<Serializable()> _
Partial Friend Class clsZwave

    ''' <summary>
    ''' Set by the constructor, which rejects Nothing; the accessors below still check for Nothing
    ''' before using it.
    ''' </summary>
    Private mvarMyNetwork As clsZWNetwork_V3dot0 = Nothing
    Friend Function MyNetwork() As clsZWNetwork_V3dot0
        Return mvarMyNetwork
    End Function

    Public LastCreatedRootDeviceRef As Integer

    ''' <summary>
    ''' 51 slots (0 to 50); an empty slot is Nothing, and ReportQAdd fills the lowest empty one.
    ''' </summary>
    Public report_buf(50) As ReportData
    ''' <summary>
    ''' Lock object that ReportQReset and ReportQAdd hold while changing report_buf.
    ''' </summary>
    Public report_buf_lock As New Object

    ''' <summary>
    ''' Counts occupied slots by scanning all 51 entries, so empty slots anywhere in the array are
    ''' skipped rather than assuming the used slots are packed at the front.
    ''' </summary>
    Friend Function ReportBufSize() As Integer
        ReportBufSize = 0
        For ri = 0 To report_buf.Count - 1
            If report_buf(ri) IsNot Nothing Then ReportBufSize += 1
        Next
    End Function

    Friend Sub ReportQReset()
        SyncLock (report_buf_lock)
            For ri = 0 To report_buf.Count - 1
                report_buf(ri) = Nothing
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Stores rd in the lowest empty slot. When all 51 are full, every earlier entry is discarded
    ''' and rd becomes the only entry, at index 0, so older unread reports are lost rather than the
    ''' new one.
    ''' </summary>
    Friend Sub ReportQAdd(ByRef rd As ReportData)
        SyncLock (report_buf_lock)
            'find first empty spot
            For ri = 0 To report_buf.Count - 1
                If report_buf(ri) Is Nothing Then
                    report_buf(ri) = rd
                    Exit Sub
                End If
            Next
            'if we made it here, the buffer is full, so wipe it and reinsert
            'this avoids the OutofMemory or NullRef exception we were getting
            'when trying to Array.Copy it
            For ri = 0 To report_buf.Count - 1
                report_buf(ri) = Nothing
            Next
            report_buf(0) = rd
        End SyncLock
    End Sub

    ''' <summary>
    ''' A missing network, a missing data object, or any exception from GetStuff yields 0 rather
    ''' than an error; the next two functions follow the same pattern.
    ''' </summary>
    Friend Function IFace_Count() As Integer
        If MyNetwork() Is Nothing Then Return 0

        Dim stuff As clsZWDataManager.clsZWStuff = Nothing
        Try
            stuff = MyNetwork.GetStuff
        Catch ex As Exception
            stuff = Nothing
        End Try
        If stuff Is Nothing Then Return 0

        Return stuff.IFace_Count
    End Function

    Friend Function IFace_Count_MinusOne() As Integer
        If MyNetwork() Is Nothing Then Return 0
        Dim stuff As clsZWDataManager.clsZWStuff = Nothing
        Try
            stuff = MyNetwork.GetStuff
        Catch ex As Exception
            stuff = Nothing
        End Try
        If stuff Is Nothing Then Return 0

        Return stuff.IFace_Count_MinusOne
    End Function

    ''' <summary>
    ''' Returns Nothing under the same conditions as IFace_Count; handling of an out-of-range Index
    ''' is left to IFace_Get_ByIndex.
    ''' </summary>
    Friend Function IFace_Get_ByIndex(ByVal Index As Integer) As ZWaveAPI
        If MyNetwork() Is Nothing Then Return Nothing
        Dim stuff As clsZWDataManager.clsZWStuff = Nothing
        Try
            stuff = MyNetwork.GetStuff
        Catch ex As Exception
            stuff = Nothing
        End Try
        If stuff Is Nothing Then Return Nothing

        Return stuff.IFace_Get_ByIndex(Index)
    End Function

    ''' <summary>
    ''' Returns the first non-Nothing interface in index order. Unlike the functions above, it reads
    ''' the interface data through DM, keyed by the network HomeID. Example: with three interfaces
    ''' where slot 0 is Nothing and slot 1 is set, slot 1 is returned.
    ''' </summary>
    Friend ReadOnly Property ZWMain As ZWaveAPI
        Get
            If MyNetwork() Is Nothing Then Return Nothing

            If DM Is Nothing Then Return Nothing
            Dim stuff As clsZWDataManager.clsZWStuff = Nothing
            Try
                stuff = DM.IFStuff_Get(MyNetwork.HomeID)
            Catch ex As Exception
                stuff = Nothing
            End Try
            If stuff Is Nothing Then Return Nothing

            Dim zw As ZWaveAPI = Nothing

            If stuff.IFace_Count < 1 Then Return Nothing
            zw = stuff.IFace_Get_ByIndex(0)
            If zw IsNot Nothing Then Return zw
            ' The fallback loop runs only when there is more than one interface, checking indexes
            ' 1 through count minus one.
            If stuff.IFace_Count > 1 Then
                For i As Integer = 1 To stuff.IFace_Count_MinusOne
                    zw = stuff.IFace_Get_ByIndex(i)
                    If zw Is Nothing Then Continue For
                    Return zw
                Next
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Resolves the interface for NodeID within this network's HomeID. No Nothing checks are made
    ''' here, so MyNetwork must already be set.
    ''' </summary>
    Friend Function GetInterfaceZWAPI(ByVal NodeID As Byte) As ZWaveAPI
        Return DM.GetNodeIF(NodeID, MyNetwork.HomeID)
    End Function

    ''' <summary>
    ''' Per-node timestamps indexed by node ID (0 to 255), read and updated by GetAllLevels_CheckOK.
    ''' They start at DateTime.MinValue, so a node's first check passes.
    ''' </summary>
    Private GetAllLevels_Check(255) As DateTime
    Friend IgnoreHAIL(233) As Boolean
    Private ZHStatLong(255) As ZW_ConstantsEnums.ZHealthStat
    Friend zwNonListenerFail(233) As Date

    Private LastSceneLevel As Byte, LastSceneSet As Byte

    'report stuff

    Private AREV_NodeChangeEvent As New AutoResetEvent(False)
    ''' <summary>
    ''' ConcurrentQueue allows enqueue and dequeue from different threads without extra locking.
    ''' </summary>
    Private NodeChangeEvent_Queue As New ConcurrentQueue(Of strNodeChangeEvent)
    Private NodeChangeEvent_Thread As Thread

    Friend PollingSuspended As Boolean = False

    'polling stuff
    Friend PollThread As Thread
    Friend PollThread_MREV As New ManualResetEvent(False)


    Friend OptomizeAllStatus As ZW_ConstantsEnums.enumOptomizeAllStatus

    'set level stuff
    Private Set_New_Level_MRE As New ManualResetEvent(False)
    Private Set_New_Level_Thread As Thread

    ''' <summary>
    ''' Synchronized wrapper around SetLevelQ_real, created in the constructor. Both names refer to
    ''' the same queue contents; going through SetLevelQ is what gives thread-safe access.
    ''' </summary>
    Private SetLevelQ As Queue
    Private SetLevelQ_real As Queue

    Friend ZHealthThread As Thread

    Friend zwWakeUp_OK As Boolean = False
    Friend zwWakeUp_Start As DateTime = DateTime.MinValue
    Friend zwWakeUpQ As ConcurrentQueue(Of ZW_ConstantsEnums.WakeUp_Object)

    Private DelayedExecute_Queue As Queue
    Private DelayedExecute_Threads As List(Of Thread)

    Private initDone As Boolean = False   'true after startup completed-- used in setlevel code

    Private WakeUpProcessingThread As Thread
    Friend WakeUpProcessingARE As AutoResetEvent

    Private AeonFlawNote As Boolean = False

    ''' <summary>
    ''' Per-node arrays indexed 0 to 233.
    ''' </summary>
    Private CentralSceneSequence(233) As Byte
    Private CentralSceneButtonTime(233) As System.DateTime

    ''' <summary>
    ''' Throws if Network is Nothing, so every constructed instance has a network. The wake-up queue
    ''' and the set-level queue pair are also created here.
    ''' </summary>
    Public Sub New(ByRef Network As clsZWNetwork_V3dot0)
        If Network Is Nothing Then
            Throw New Exception("When initializing clsZWave, a Network object (clsHomeRoot) is required.")
        End If
        mvarMyNetwork = Network

        'needs some initialization for me since it is null in DM StartUp now.
        zwWakeUpQ = New ConcurrentQueue(Of ZW_ConstantsEnums.WakeUp_Object)
        SetLevelQ_real = New Queue
        SetLevelQ = Queue.Synchronized(SetLevelQ_real)

    End Sub

    ''' <summary>
    ''' Accepts an interface only when its controller node ID is valid and has an existing local
    ''' root entry. A generic or static controller type then passes, and an installer-library
    ''' interface passes even with another type. Everything else, including Nothing, returns False.
    ''' </summary>
    Friend Function ValidZWAPI(ByRef zwapi As ZWaveAPI) As Boolean
        If zwapi Is Nothing Then Return False
        If InvalidNode(zwapi.CTRL_Node) Then Return False
        If zwapi.LocalRoot(zwapi.CTRL_Node) Is Nothing Then Return False
        If Not zwapi.LocalRoot(zwapi.CTRL_Node).Exists Then Return False
        If zwapi.LocalRoot(zwapi.CTRL_Node).GenericType = Types.GenericController Or zwapi.LocalRoot(zwapi.CTRL_Node).GenericType = Types.StaticController Then Return True
        'Added on version 7.8.12.1 for Sigma Designs Dev080Dev controller
        If zwapi.m_LibType = Enums.Libraries.InstallerLib Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Concatenates two frames into a new array, Frame1 first. Example: a 3-byte Frame1 and a
    ''' 2-byte Frame2 give 5 bytes, with Frame2 starting at index 3. If one argument is Nothing, the
    ''' other array itself is returned; if both are Nothing, the result is Nothing.
    ''' </summary>
    Friend Function Append_Frames(ByVal Frame1() As Byte, ByVal Frame2() As Byte) As Byte()
        'both frames cannot be 'Nothing'
        If Frame1 Is Nothing Then
            If Frame2 Is Nothing Then Return Nothing
            Return Frame2
        Else
            If Frame2 Is Nothing Then Return Frame1
        End If

        Dim Full_Len As Integer = Frame1.Length + Frame2.Length
        Dim full(Full_Len - 1) As Byte
        Array.Copy(Frame1, full, Frame1.Length)
        Array.Copy(Frame2, 0, full, Frame1.Length, Frame2.Length)
        Return full
    End Function

    ''' <summary>
    ''' Keeps only bytes 32 through 126 of the text encoded with Encoding.Default, dropping control
    ''' characters and any byte of 127 or more. Example: "A" &amp; vbTab &amp; "B" gives "AB".
    ''' Nothing or whitespace-only input returns "".
    ''' </summary>
    Friend Function FilterCharacters(ByVal sIn As String) As String
        If sIn Is Nothing Then sIn = ""
        If sIn.Trim = "" Then Return ""

        Dim sOut As String = ""
        Dim InBytes() As Byte = Encoding.Default.GetBytes(sIn)
        For i As Integer = 0 To InBytes.Length - 1
            If InBytes(i) > 31 And InBytes(i) < 127 Then sOut &= Encoding.Default.GetString(InBytes, i, 1)
        Next
        Return sOut
    End Function

    '******** Get_Node_List **********
    '*
    '*   SortOrder = By_Name (below version 6) or By of By_Name or By_NodeNumber (version 6 and higher)
    '*      
    '*   Creates a list of Z-Wave nodes (only) in a SortedList object for use
    '*     in one of several comboboxes in UI.  It will be sorted by name if
    '*      SortOrder = ByName or by Z-Wave Node Number.
    '*****************************************
    Friend Function Get_Node_List(ByVal SortOrder As ZW_ConstantsEnums.enum_Get_Node_List) As SortedList
        ' SortedList orders its keys as strings, so the key format decides the final order.
        Dim Node_List As New SortedList
        Dim Nodes_Used(255) As Boolean   'since nodes start at 1, node 0 = not used

        Try
            If DM.Device_Count() < 1 Then Return Node_List

            Dim dev As clsZWaveDevice = Nothing

            Dim Devices As List(Of clsZWaveDevice)

            ' The sort order also decides which device is kept when several share a node ID,
            ' because only the first one seen for each node is added.
            If SortOrder = ZW_ConstantsEnums.enum_Get_Node_List.By_NodeNumber Then
                Devices = MyNetwork.MyDevicesSortedNode(True)
            Else
                Devices = MyNetwork.MyDevicesSortedName(True)
            End If

            If Devices Is Nothing OrElse Devices.Count < 1 Then Return Node_List
            For Each dev In Devices
                If dev Is Nothing Then Continue For
                ' Only parent devices are listed.
                If Not dev.PARENT Then Continue For
                If InvalidNode(dev.Node_ID) Then
                    ' Example: pre-store devices don't have a node ID
                    Continue For
                End If
                If Not Nodes_Used(dev.Node_ID) Then
                    Nodes_Used(dev.Node_ID) = True
                    If SortOrder = ZW_ConstantsEnums.enum_Get_Node_List.By_NodeNumber Then
                        Try
                            ' Zero-padding to three digits keeps string order equal to numeric
                            ' order; for example, node 7 becomes "K007" and sorts before "K012". A
                            ' duplicate key would throw, and the empty Catch drops that entry.
                            Node_List.Add("K" & dev.Node_ID.ToString("000"), dev)
                        Catch ex As Exception
                        End Try
                    Else
                        Dim sName As String = ""
                        Dim sNameB As String = ""
                        Dim iCount As Integer = 0
                        Try

                            sName = Util.DeviceName(dev.dvRef)
                            sNameB = sName
                            iCount = 0
                            ' Name collisions get a numbered suffix. If "Lamp" is taken, "Lamp_0"
                            ' is tried, then "Lamp_1", and so on until a free key is found.
                            If Node_List.ContainsKey(sNameB) Then
                                Do
                                    sNameB = sName & "_" & iCount.ToString
                                    If Not Node_List.ContainsKey(sNameB) Then Exit Do
                                    iCount += 1
                                Loop
                            End If

                            Node_List.Add(sNameB, dev)
                        Catch ex As Exception
                        End Try
                    End If
                End If
            Next

        Catch ex As Exception
            ' Any exception ends the scan, but devices already added are still returned.
            Util.LogError("Exception building node list: " & ex.Message, Nothing, "")
        End Try

        Return Node_List
    End Function

    ''' <summary>
    ''' Builds a queue, in node-number order, of root devices that do not listen and whose basic
    ''' type is routing slave, skipping controller nodes. Unlike Get_Optimize_Node_List, it logs
    ''' nothing per device and reports no skip list.
    ''' </summary>
    Friend Function Get_Optimize_NonListeners_ARR_List() As Queue
        Dim dev As clsZWaveDevice = Nothing
        Dim SortedNodeList As New Queue
        Dim Nodes_Used(255) As Boolean    'used to test if node is already in queue.
        ' Keys are "K" plus the controller node ID, collected from the fully initialized
        ' interfaces of this network.
        Dim ControllerNodes As New SortedList

        Dim stuff As clsZWDataManager.clsZWStuff = Nothing
        ' Failures while collecting controller nodes are ignored, which can leave the set empty;
        ' the device scan still runs.
        Try
            Try
                stuff = DM.IFStuff_Get(MyNetwork.HomeID)
            Catch ex As Exception
                stuff = Nothing
            End Try
            If stuff IsNot Nothing Then
                For i As Integer = 0 To stuff.IFace_Count_MinusOne
                    Dim zw As ZWaveAPI = stuff.IFace_Get_ByIndex(i)
                    If zw IsNot Nothing AndAlso zw.InitFull Then
                        If ControllerNodes.ContainsKey("K" & zw.CTRL_Node.ToString) Then Continue For
                        Try
                            ControllerNodes.Add("K" & zw.CTRL_Node.ToString, zw.CTRL_Node)
                        Catch ex As Exception
                        End Try
                    End If
                Next
            End If
        Catch ex As Exception
        End Try

        Dim Node_Type As Byte
        Try
            If DM.Device_Count() < 1 Then Return SortedNodeList
            Dim Devices = MyNetwork.MyDevicesSortedNode(True)
            If Devices Is Nothing OrElse Devices.Count < 1 Then Return SortedNodeList


            For Each dev In Devices
                If dev Is Nothing Then Continue For
                If dev.ZWData Is Nothing Then Continue For
                If dev.CHILD Then Continue For    'only create ROOT devices
                If InvalidNode(dev.Node_ID) Then Continue For
                If ControllerNodes.Count > 0 Then
                    If ControllerNodes.Contains("K" & dev.Node_ID.ToString) Then Continue For
                End If

                ' Also checks the controller list of the interface data for the device's own
                ' HomeID, which may differ from this network's.
                Dim stuff2 As clsZWDataManager.clsZWStuff = Nothing
                Try
                    stuff2 = DM.IFStuff_Get(dev.HomeID)
                Catch ex As Exception
                    stuff2 = Nothing
                End Try
                If stuff2 IsNot Nothing Then
                    If stuff2.ControllerNodes_Contains(dev.Node_ID) Then Continue For
                End If
                ' Listening devices are excluded here, the reverse of Get_Optimize_Node_List.
                If IsListener(dev) Then Continue For   'device is a listener
                Node_Type = 0
                ' When the device has no Root, the basic type is read from the network's root
                ' entry for that node instead.
                If dev.API(Nothing).Root Is Nothing Then
                    If dev.API(Nothing).MyNetwork() IsNot Nothing AndAlso dev.API(Nothing).MyNetwork().ZWRoot(dev.Node_ID) IsNot Nothing Then
                        Node_Type = dev.API(Nothing).MyNetwork().ZWRoot(dev.Node_ID).BasicType
                    End If
                Else
                    Node_Type = dev.API(Nothing).Root.BasicType
                End If
                ' Only routing slaves are queued. A device whose basic type cannot be read from
                ' either root is left out.
                If Node_Type <> Enums.BasicTypes.RoutingSlave Then Continue For
                If Not Nodes_Used(CInt(dev.Node_ID)) Then
                    Nodes_Used(CInt(dev.Node_ID)) = True
                    SortedNodeList.Enqueue(dev)
                End If

            Next
        Catch ex As Exception
            Util.LogError("Exception building optimization node list: " & ex.Message, Nothing, "")
        End Try
        Return SortedNodeList
    End Function

    ''' <summary>
    ''' Queues listening root devices, in node-number order, for optimization. Each skipped device
    ''' (controller, controller interface or non-listener) has its node ID and a space appended to
    ''' SkipList; skipping nodes 1 and 5 appends "1 5 ". Existing SkipList content is kept. Quietly
    ''' suppresses the warning logs but not the SkipList updates.
    ''' </summary>
    Friend Function Get_Optimize_Node_List(ByRef SkipList As String, ByVal Quietly As Boolean) As Queue
        Dim dev As clsZWaveDevice = Nothing
        Dim SortedNodeList As New Queue
        Dim Nodes_Used(255) As Boolean    'used to test if node is already in queue.
        Dim ControllerNodes As New SortedList
        Dim z As ZWaveAPI = Nothing

        Dim stuff As clsZWDataManager.clsZWStuff = Nothing
        Try
            Try
                stuff = DM.IFStuff_Get(MyNetwork.HomeID)
            Catch ex As Exception
                stuff = Nothing
            End Try
            If stuff IsNot Nothing Then
                For i As Integer = 0 To stuff.IFace_Count_MinusOne
                    z = stuff.IFace_Get_ByIndex(i)
                    If z IsNot Nothing AndAlso z.InitFull Then
                        If ControllerNodes.ContainsKey("K" & z.CTRL_Node.ToString) Then Continue For
                        Try
                            ControllerNodes.Add("K" & z.CTRL_Node.ToString, z.CTRL_Node)
                        Catch ex As Exception
                        End Try
                    End If
                Next
            End If
        Catch ex As Exception
        End Try
        Try
            If DM.Device_Count() < 1 Then Return SortedNodeList
            Dim Devices = MyNetwork.MyDevicesSortedNode(True)

            If Devices Is Nothing OrElse Devices.Count < 1 Then Return SortedNodeList

            For Each dev In Devices
                If dev Is Nothing Then Continue For
                If dev.ZWData Is Nothing Then Continue For
                If dev.CHILD Then Continue For   'only create ROOT devices
                If InvalidNode(dev.Node_ID) Then Continue For


                If ControllerNodes.Count > 0 Then
                    If ControllerNodes.ContainsKey("K" & dev.Node_ID.ToString) Then   'this device is a HomeSeer Controller Device 
                        If Not Quietly Then
                            Util.LogWarning("Device " & Util.DeviceName(dev.dvRef) & " (" & dev.Node_ID.ToString & ") will not be optimized because it is a HomeSeer controller.", Nothing, "")
                        End If
                        SkipList &= dev.Node_ID.ToString & " "
                        Continue For
                    End If
                End If

                Dim stuff2 As clsZWDataManager.clsZWStuff = Nothing
                Try
                    stuff2 = DM.IFStuff_Get(dev.HomeID)
                Catch ex As Exception
                    stuff2 = Nothing
                End Try
                If stuff2 IsNot Nothing Then
                    If stuff2.ControllerNodes_Contains(dev.Node_ID) Then
                        If Not Quietly Then Util.LogWarning("Device " & Util.DeviceName(dev.dvRef) & " (" & dev.Node_ID.ToString & ") will not be optimized because it is a HomeSeer controller interface.", Nothing, "")
                        SkipList &= dev.Node_ID.ToString & " "
                        Continue For
                    End If
                End If

                If Not IsListener(dev) Then 'device is non-listener
                    If Not Quietly Then Util.LogWarning("Device " & Util.DeviceName(dev.dvRef) & " (" & dev.Node_ID.ToString & ") will not be optimized because it is a non-listening device.  Please use Optimize from the device properties for this device after placing the node in an awake state.", Nothing, "")
                    SkipList &= dev.Node_ID.ToString & " "
                    Continue For
                Else
                    ' A node ID already queued is not queued again.
                    If Not Nodes_Used(CInt(dev.Node_ID)) Then
                        Nodes_Used(CInt(dev.Node_ID)) = True
                        SortedNodeList.Enqueue(dev)
                    End If
                End If
            Next
        Catch ex As Exception
            Util.LogError("Exception building optimization node list: " & ex.Message, Nothing, "")
        End Try
        Return SortedNodeList
    End Function

    ''' <summary>
    ''' Per-node throttle. It returns True only if more than 9 seconds have passed since the
    ''' previous call for that node, and it records the current time on every call, including those
    ''' that return False. Example: calls at 0 s (first ever, True), 5 s (False), 12 s (7 s since
    ''' the last call, False) and 22 s (10 s, True). Invalid node IDs return False without recording
    ''' a time.
    ''' </summary>
    Private Function GetAllLevels_CheckOK(ByVal NodeID As Integer) As Boolean
        If InvalidNode(NodeID) Then Return False
        Dim d As DateTime = GetAllLevels_Check(NodeID)
        GetAllLevels_Check(NodeID) = DateTime.Now

        Try
            Dim DiffTime As Double = DateTime.Now.Subtract(d).TotalSeconds
            If DiffTime > 9.0 Then Return True
        Catch ex As Exception
            Return False
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Returns Unknown when no root device is found for NodeID (a lookup exception, including one
    ''' from CByte on values above 255, counts as not found), when NodeID is invalid, or when the
    ''' interface has no existing local root entry. Otherwise the speed comes from NodeSpeed applied
    ''' to that entry's Capability and Reserved fields.
    ''' </summary>
    Friend Function GetNodeSpeed(ByVal NodeID As Integer) As ZW_ConstantsEnums.ZWave_Node_Speed
        Dim Rt As clsZWaveDevice = Nothing
        Try
            Rt = Find_Root_Device_Using_ZWave_NodeID(CByte(NodeID))
        Catch ex As Exception
            Rt = Nothing
        End Try
        If Rt Is Nothing Then Return ZW_ConstantsEnums.ZWave_Node_Speed.Unknown
        If InvalidNode(NodeID) Then Return ZW_ConstantsEnums.ZWave_Node_Speed.Unknown
        If Rt.API(Nothing).LocalRoot(NodeID) Is Nothing Then Return ZW_ConstantsEnums.ZWave_Node_Speed.Unknown
        If Not Rt.API(Nothing).LocalRoot(NodeID).Exists Then Return ZW_ConstantsEnums.ZWave_Node_Speed.Unknown


        Return NodeSpeed(Rt.API(Nothing).LocalRoot(NodeID).Capability, Rt.API(Nothing).LocalRoot(NodeID).Reserved)


    End Function

    ''' <summary>
    ''' Maps a generic device type to a display label. For binary switches and wall controllers, the
    ''' second argument goes to a helper check that can replace the label with a more specific one.
    ''' Any type not listed yields its numeric value, for example "(Unknown Dev Type 99)".
    ''' </summary>
    Friend Function GetNodeTypeString(ByRef node_type As Zensys.ZWave.GenericDevices.Types, ByVal CD As clsDevicesInfo) As String
        On Error Resume Next
        Select Case node_type
            Case Zensys.ZWave.GenericDevices.Types.AvControlPoint : Return "A/V Controller"
            Case Zensys.ZWave.GenericDevices.Types.Display : Return "Display Device"
            Case Zensys.ZWave.GenericDevices.Types.EntryControl : Return "Entry Control"
            Case Zensys.ZWave.GenericDevices.Types.GenericController : Return "Generic Controller"  '2.54 was Remote Controller
            Case Zensys.ZWave.GenericDevices.Types.Meter : Return "Meter"
            Case Zensys.ZWave.GenericDevices.Types.PulseMeter : Return "Pulse Meter"
            Case Zensys.ZWave.GenericDevices.Types.zNotInteroperable : Return "Non-Interoperable Device"
            Case Zensys.ZWave.GenericDevices.Types.zNeighbor : Return "Repeater Slave"
            Case Zensys.ZWave.GenericDevices.Types.SecurityPanel : Return "Security Panel"
            Case Zensys.ZWave.GenericDevices.Types.zSemiInteroperable : Return "Semi-Interoperable Device"
            Case Zensys.ZWave.GenericDevices.Types.SensorAlarm : Return "Sensor Alarm"
            Case Zensys.ZWave.GenericDevices.Types.BinarySensor : Return "On/Off Sensor"
            Case Zensys.ZWave.GenericDevices.Types.MultilevelSensor : Return "Multilevel Sensor"
            Case Zensys.ZWave.GenericDevices.Types.StaticController : Return "Static Controller"
            Case Zensys.ZWave.GenericDevices.Types.SwitchBinary
                If IsLeakGopher(CD) Then Return "Water Valve" '12/18/2010
                Return "Switch Binary"
            Case Zensys.ZWave.GenericDevices.Types.SwitchMultilevel : Return "Switch Multilevel"
            Case Zensys.ZWave.GenericDevices.Types.SwitchRemote : Return "Remote Switch"
            Case Zensys.ZWave.GenericDevices.Types.SwitchToggle : Return "Toggle Switch"
            Case Zensys.ZWave.GenericDevices.Types.Thermostat : Return "Thermostat"
            Case Zensys.ZWave.GenericDevices.Types.Ventilation : Return "Ventilation Device"
            Case Zensys.ZWave.GenericDevices.Types.WindowCovering : Return "Window Covering"
            Case Zensys.ZWave.GenericDevices.Types.ZipNode : Return "Z/IP Node"
            Case Types.WallController
                If IsFibaroSwipe(CD) Then Return "Swipe Controller" '11/6/2012 added ability to get the device CD from the caller (CD was not provided by caller and as such the following always assumed device was not a Fibaro Swipe)
                Return "Wall Controller" '11/2011 added GENERIC_TYPE_WALL_CONTROLLER
            Case Zensys.ZWave.GenericDevices.Types.NetworkExtender : Return "Network Extender"
            Case Zensys.ZWave.GenericDevices.Types.Appliance : Return "Appliance"
            Case Zensys.ZWave.GenericDevices.Types.NotificationSensor : Return "Notification Sensor"
            Case Else : Return ("(Unknown Dev Type " & Convert.ToInt32(node_type).ToString & ")")
        End Select
    End Function

    ''' <summary>
    ''' Returns 0 when there is no network object.
    ''' </summary>
    Friend Function GetNumberOfNodes() As Integer
        If MyNetwork() Is Nothing Then Return 0
        Return MyNetwork.NodeCount
    End Function

    Private LastZHealthChange As DateTime = DateTime.Now.AddMinutes(-2)
    Friend ZHealthRunning As Boolean = False
    Private Last_ZHealth_Start_Check As DateTime = DateTime.MinValue

    Private colWrapper As New ArrayList
    Friend colDevicesCreate As ArrayList

    ''' <summary>
    ''' Returns the first child device, scanning in node order, whose node ID is NodeID and whose
    ''' scene button number equals ButtonID. Returns Nothing if no device matches or there are no
    ''' devices.
    ''' </summary>
    Private Function GetZWaveSceneDevice(ByVal NodeID As Integer, ByVal ButtonID As Integer) As clsZWaveDevice
        If Globals.DM.Device_Count() < 1 Then Return Nothing

        Dim Devices = MyNetwork().MyDevicesSortedNode(False)
        If Devices IsNot Nothing AndAlso Devices.Count > 0 Then
            For Each dev As clsZWaveDevice In Devices
                If dev Is Nothing Then Continue For
                If Not dev.CHILD Then Continue For    'only child devices hold scene buttons
                If dev.Node_ID = NodeID Then
                    If dev.ZWData IsNot Nothing AndAlso dev.ZWData.Scene_Button = ButtonID Then Return dev
                End If
            Next
        End If
        Return Nothing
    End Function
End Class

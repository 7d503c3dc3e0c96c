' Holds the state for one Z-Wave controller connection: identity read from the controller (home
' ID, node ID, library string, chip type, capability flags), command and transmit queues, serial,
' TCP and HID transport fields, and security key material. Capability properties combine the
' cached clsControllerCaps answers with the library version parsed by CTRL_ZWLibrary. Several of
' them also check the network record that MyNetwork fetches or creates in the data manager DM. The
' constructor validates the interface node and the four-byte home ID, and Root is readable only
' when both checks pass. Init_ZWSecurity does nothing until InitCOM is set; it then seeds the
' random buffer, builds a shared AES engine, and generates and saves a network key or loads a
' saved one.
Imports System.Threading.Thread
Imports ZWave_Utils
Imports ZUpdate.ZW_Message
Imports System.Security.Cryptography
Imports Zensys.ZWave
<Serializable()> _
Partial Friend Class ZWaveAPI

    Public NetworkKeyVerifyReceived As Boolean

    Public NetworkKeySecuritySchemeInheritReportRecieved As Boolean

    ''' <summary>
    ''' Sixteen-byte network key. Init_ZWSecurity either fills it in place from two 8-byte PRNG
    ''' outputs or replaces the array with the 16 bytes read back from the saved setting.
    ''' </summary>
    Private networkKey(15) As Byte

    Private encKey(15) As Byte

    Private authKey(15) As Byte

    Private temporaryOctalExchangeKey(19) As Byte
    Private temporaryExchangeKey(15) As Byte
    Private temporaryExchangeNodeId As Byte
    ''' <summary>
    ''' Created in Init_ZWSecurity with a 3-second auto-reset interval, but left stopped there.
    ''' </summary>
    Private temporaryExchangeKey_Timer As System.Timers.Timer

    Private m_supportedCommandClasses() As Byte

    Friend m_AddedSecurely As Boolean = False


    ''' <summary>
    ''' Replaced on each full Init_ZWSecurity pass by a new array filled from the platform random
    ''' number generator.
    ''' </summary>
    Friend RandomBuffer() As Byte ' 32bytes

    Private m_securityScheme As Byte = 0



    ''' <summary>
    ''' Shared by every ZWaveAPI instance, so one instance running Init_ZWSecurity replaces the
    ''' engine for all the others too. A Nothing engine is one of the conditions that makes that
    ''' method run its setup again.
    ''' </summary>
    Private Shared AESEngine As Classes_Other_Security.ZWaveAES

    ''' <summary>
    ''' Recreated, with a reference back to this instance, each time Init_ZWSecurity gets past its
    ''' early exit.
    ''' </summary>
    Friend Nonces As Classes_Other_Security.ZWaveNonces


    ''' <summary>
    ''' These six buffers are each allocated at 16 bytes in Init_ZWSecurity just before PRNGUpdate
    ''' is called, so they are Nothing until security setup has run.
    ''' </summary>
    Private innerState() As Byte
    Private K1() As Byte
    Private K2() As Byte
    Private H0() As Byte
    Private H1() As Byte
    Private H2() As Byte


    Friend Response As Response_Manager = Nothing

    Friend ControllerResetState As ZW_ControllerConst.Controller_Reset_States

    ''' <summary>
    ''' Concurrent queues created in the constructor, so they are never Nothing on a constructed
    ''' instance.
    ''' </summary>
    Friend zwCmdQ As System.Collections.Concurrent.ConcurrentQueue(Of zwque_entry)
    Friend zwPollDeviceQ As System.Collections.Concurrent.ConcurrentQueue(Of zwque_entry)

    Friend Frame_Request_Count As Long

    Friend Frame_Response_Count As Long

    Private ExecThread As System.Threading.Thread
    Private SSNR_MRE As New System.Threading.ManualResetEvent(False)
    Friend SSNR_Queue As New Queue
    Private SSNR_Thread As System.Threading.Thread

    Friend AssociatedNodes As New SortedList
    Friend MCAssociatedNodesEndPoints As New SortedList

    Friend SimpleAVSeqNumber As Byte = 0

#Region "Important SubSystem Timers"
    ''' <summary>
    ''' Cache behind the property below; Date.MinValue means nothing has been loaded or set yet.
    ''' </summary>
    Private mvarLast_Network_Update As Date = Date.MinValue
    Friend Property Last_Network_Update As Date
        Get
            ' For a Date, Nothing equals Date.MinValue, so the cache is returned only once a value
            ' other than MinValue has been loaded or set. A stored MinValue causes a fresh
            ' settings read on every call.
            If mvarLast_Network_Update <> Nothing Then Return mvarLast_Network_Update
            If hs Is Nothing Then Return Date.MinValue
            If Unique Is Nothing Then Return Date.MinValue
            If String.IsNullOrEmpty(Unique.Trim) Then Return Date.MinValue
            ' The constructor sets Unique to "NEW", so an instance without its real identifier
            ' never reads the INI entry and reports MinValue.
            If Unique.Trim.ToLower.StartsWith("new") Then Return Date.MinValue
            ' Once shutdown has begun, no settings read is attempted.
            If HSPI.mvarShutDown Then Return Date.MinValue
            Try
                ' The entry is keyed by the upper-cased Unique under Last_Network_Update; a value
                ' that cannot be parsed falls to the Catch and becomes MinValue.
                mvarLast_Network_Update = Convert.ToDateTime(Globals.hs.GetINISetting("Last_Network_Update", Unique.ToUpper, Date.MinValue.ToString, "Z-Wave.ini"))
            Catch ex As Exception
                mvarLast_Network_Update = Date.MinValue
            End Try
            Return mvarLast_Network_Update
        End Get
        Set(value As Date)
            ' Only a changed value is persisted, so setting the same time again costs no INI
            ' write. The in-memory value is updated even when the checks below skip the save.
            Dim mvarChanged As Boolean = mvarLast_Network_Update <> value
            mvarLast_Network_Update = value
            If mvarChanged Then
                If hs Is Nothing Then Return
                If Unique Is Nothing Then Return
                If String.IsNullOrEmpty(Unique.Trim) Then Return
                If Unique.Trim.ToLower.StartsWith("new") Then Return
                Try
                    ' Write failures are swallowed, leaving only the in-memory value updated.
                    hs.SaveINISetting("Last_Network_Update", Unique.ToString, mvarLast_Network_Update.ToString, "Z-Wave.ini")
                Catch ex As Exception
                End Try
            End If
        End Set
    End Property
#End Region

    Friend zwCooperIndicatorQ As System.Collections.Concurrent.ConcurrentQueue(Of clsZWCI_Data)

    Friend NormalTX As ZW_ControllerConst.transmit_options_values = ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK

    Private mvarFN As String = ""
    Friend Unique As String = ""
    ''' <summary>
    ''' Never returns Nothing; a Nothing assigned here reads back as an empty string.
    ''' </summary>
    Friend Property gFriendlyName As String
        Get
            If mvarFN Is Nothing Then mvarFN = ""
            Return mvarFN
        End Get
        Set(value As String)
            mvarFN = value
        End Set
    End Property
    Private mvarDisabled As Boolean = False
    Friend Property Disabled As Boolean
        Get
            Return mvarDisabled
        End Get
        Set(ByVal value As Boolean)
            ' Only the change from enabled to disabled asks the receive thread to exit;
            ' re-enabling leaves ExitReceiveThread as it was.
            If value = True And mvarDisabled = False Then
                Me.ExitReceiveThread = True
            End If
            mvarDisabled = value
        End Set
    End Property

    Friend App As ZWApplication
    Friend gInterface As clsZW_IFace
    Friend gEthernetPort As Integer
    Friend gIPAddress As String

    Friend SupportsSecurity As Boolean = False
    Friend m_ControllerCaps As New clsControllerCaps
    Friend m_replicationStatus As ZW_ControllerConst.HOMESEER_REPLICATION_Status = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_NOT_STARTED
    Friend m_LibType As Zensys.ZWave.Enums.Libraries
    Friend ControllerSupports As New clsControllerSupports
    Friend SOFT_RESET_TIME As Integer = 4000
#Region "SerialComm"
    Friend CTRL_FWVersion As String
    Friend CTRL_MFG As UInt16
    Friend CTRL_MFG_ProdID As UInt16
    Friend CTRL_MFG_ProdType As UInt16

    Private mvarCOMPort As String = ""
    Private rs232 As IO.Ports.SerialPort
    Private FrameBuffer As New List(Of Byte)
    Private FramesQReal As New Queue
    Private FramesQ As Queue
    Private initTime As Date = Date.MinValue
    Private rcount As Integer
    Private GotAck As Boolean
    Private GotNak As Boolean
    Private GotSOF As Boolean
    Private GotCount As Boolean
    Private RThread As System.Threading.Thread
    Private ExitReceiveThread As Boolean
    Public PortInitStatus As String = ""
    Private inCheck_Devices As Boolean = False
    ' Controller and command frame of the controller-information send in progress (ApplicationNodeInformation).
    Private gControllerBeingSent As String = ""
    Private gControllerCommandBeingSent As Byte()
    Private mvarZWLib As String = ""
    Private mvarZDK As Single = 0

    ''' <summary>
    ''' Assigning Nothing to an Integer gives 0, so the version reads 0 until it is set.
    ''' </summary>
    Friend CTRL_SerialAPIVersion As Integer = Nothing
    Friend CTRL_NodeCountLocal As Integer
    Private mvarChipType As Zensys.ZWave.Enums.ChipTypes
    Private mvarChipVersion As Byte

    ''' <summary>
    ''' Four-byte home ID. The constructor stores the caller's four-byte array itself here, so the
    ''' two share one array.
    ''' </summary>
    Private mvarCTRL_HomeID() As Byte = New Byte(3) {}
    Private mvarCTRL_Node As Byte

    Friend InitCOM As Boolean = False
    Friend InitFull As Boolean = False
    Private FirstInit As Boolean = True
    Private RootSet As Boolean = False

    ''' <summary>
    ''' Indexed directly by node ID. Slots 0 to 233 exist, but the node loops below only visit IDs 1
    ''' to 232.
    ''' </summary>
    Friend LocalRoot(233) As clsZWaveRoot_3dot0
    Private mvarRoot As clsZWaveRoot_3dot0

#Region "Expansion"
    Private ReceiveTimeout As System.Diagnostics.Stopwatch
    Private client As System.Net.Sockets.TcpClient
    Private zstream As System.Net.Sockets.NetworkStream
#End Region

    Private TransmitQ As New System.Collections.Concurrent.ConcurrentQueue(Of transmitq_item)
    Private HidDevice As USBHID.HIDAccess
    Private AREV_ProcessFrame As New System.Threading.AutoResetEvent(False)
    Private ProcessFrame_Thread As System.Threading.Thread

    Private bSecurityDone As Boolean = False

#End Region

#Region "Set in Device Methods for the recieve thread"

    Private PortWentAway As Boolean = False
    Private GotByte As Boolean = False

    Private ZW_RequestNetworkUpdate_FuncID As Byte = &H1

    Private GetNodeProtocolInfo As Byte

    Private ZW_RFPowerLevelSet_ReturnNormal_Date As Date = Date.MinValue

    Private SendTestFrame_FuncID As Byte

    Friend Test_Results As Class_NoObfuscation.clsSendTestNode = Nothing

    Private SetSUCNodeID_FuncID As Byte
    Private SetSUCNodeID_Node As Byte

    Private ADD_NODE_TO_NETWORK_FuncID As Byte = 0
    Private CONTROLLER_CHANGE_FuncID As Byte = 0
    Private REMOVE_NODE_FROM_NETWORK_FuncID As Byte = 0
    Private REQUEST_NODE_NEIGHBOR_UPDATE_FuncID As Byte = 0
    Private REMOVE_FAILED_NODE_FuncID As Byte = 0
    Private ASSIGN_RETURN_ROUTE_FuncID As Byte = 0
    Private ASSIGN_SUC_RETURN_ROUTE_FuncID As Byte = 0
    Private DELETE_RETURN_ROUTE_FuncID As Byte = 0
    Private DELETE_SUC_RETURN_ROUTE_FuncID As Byte = 0
    Private SET_LEARN_MODE_FuncID As Byte = 0

    Private SendSUCID_FuncID As Byte = 0

    Private Const zw_SetDefault_FuncID As Byte = 69
    Private STORE_NODEINFO_FuncID As Byte = 0

    Private zw_Send_ID As Byte
    Private SendLock As New Object
    Private SEND_NODE_INFORMATION_FuncID As Byte = 0

#End Region



    Private MASTER_Send_Data_REAL_Busy As Boolean
    Private rdReportNode As Byte
    Private rdReportFunction As Byte
    Private rdReportBuffLen As Integer

    Private rdInterfaceNode As Byte

    Private ACH_Thread As System.Threading.Thread
    Private ACH_Queue As System.Collections.Concurrent.ConcurrentQueue(Of Byte())
    Private ACH_MRE As System.Threading.ManualResetEvent

    Private inCGI As Boolean = False

    Private ZWaveAPIThread As System.Threading.Thread
    Private ZWaveAPIThread_MRE As System.Threading.ManualResetEvent = Nothing
    ' Commands are queued from several threads (scans, InitProc, the keep-alive, frame handlers) and taken by the
    ' API command thread, so both queues are synchronized, as FramesQ is.
    Private ZWaveAPIThread_Queue As Queue = Queue.Synchronized(New Queue)
    Private ZWaveAPIThread_Priority As Queue = Queue.Synchronized(New Queue)
    Friend APIQueueCount As Integer
    Private TransmitInterval As Integer

    Public ARE As New System.Threading.AutoResetEvent(False)

#Region "COOPER Replication"
    Private CooperReplication_DataValid As Boolean
    Private CooperReplication_Started As Boolean
    Private CooperReplication_LocStat As Boolean
    Private CooperReplication_Awake As Boolean
    Private CooperReplication_ProtocolVer As ZW_ConstantsEnums.CooperReplication_VersionEnum
    Private CooperReplication_Version As Integer
    Private CooperReplication_Sync_Count As Integer
    Private CooperReplication_Sync_Prior As Integer
    Private CooperReplication_Ack_Count As Integer
    Private CooperReplication_Ack_Prior As Integer
    Private CooperReplication_NewStartReceived As Boolean
    Private CooperReplication_OldStartReceived As Boolean
    Private CooperReplication_LocTherm As Boolean
    Private CooperReplication_OldStartReceivedTime As Date

    Private CooperReplication_Thermostats As List(Of Cooper_Therm_Obj)
    Private Cooper_NumDevices As Integer
    Private Cooper_NumEvents As Integer
    Private Cooper_NumScenes As Integer
    Private Cooper_devices As Collection
    Private Cooper_Scenes As Collection
    Private Cooper_SceneDevices As Collection
    Private Cooper_Events As Collection
    Private Cooper_Locations(75) As String
#End Region

    ''' <summary>
    ''' Manual-reset, so once it is set every waiting thread and every later waiter passes until
    ''' something resets it.
    ''' </summary>
    Friend InitProcDone As New System.Threading.ManualResetEvent(False)

    Private MemID As Integer
    Private MemoryBuffer(31) As Byte

    ''' <summary>
    ''' One Date per node ID, covering the same 0 to 233 range as LocalRoot.
    ''' </summary>
    Private WUN_Time(233) As Date


    Private securitySequenceList As New Dictionary(Of Byte, Byte())

    Private securitySequence As Byte = 0

    Private m_secureNodelist As New List(Of Byte)


    Private PIS_Instance As Integer = 1

    ' Security
    Private sequenceCounter As Integer = 0

    Friend Property CTRL_ZWLibrary As String
        Get
            If mvarZWLib Is Nothing Then mvarZWLib = ""
            Return mvarZWLib
        End Get
        Set(value As String)
            mvarZWLib = value
            If mvarZWLib Is Nothing Then mvarZWLib = ""
            ' A blank library string returns here and leaves the previous ZDK value in place.
            If String.IsNullOrEmpty(mvarZWLib.Trim) Then Return
            ' Strips the literal Z-WAVE and all spaces before parsing. For example, "Z-Wave 4.54"
            ' becomes "4.54" and gives ZDK 4.54, while "4.54 beta" becomes "4.54BETA", fails to
            ' parse and gives 0. The invariant culture makes "." the decimal separator whatever
            ' the system locale.
            Dim mvarVersion As String = value.ToUpper.Trim.Replace("Z-WAVE", "").Replace(" ", "")
            Dim mvarZDKVersion As Single = 0
            Try
                mvarZDKVersion = Convert.ToSingle(mvarVersion, Globalization.CultureInfo.InvariantCulture)
            Catch ex As Exception
                mvarZDKVersion = 0
            End Try
            mvarZDK = mvarZDKVersion
        End Set
    End Property

    Friend ReadOnly Property CTRL_ZDKVersion As Single
        Get
            Return mvarZDK
        End Get
    End Property

    Friend ReadOnly Property CTRL_SupportsNWI As Boolean
        Get
            ' Versions above 2.95 report support, except exactly 3.28. Everything at or below
            ' 2.95, including the 2.74 to 2.95 band, reports none: 4.05 gives True, 3.28 False,
            ' 2.80 False, and an unparsed 0 False.
            If mvarZDK < 2.74 Then
                Return False
            ElseIf mvarZDK = 3.28F Then
                Return False
            ElseIf mvarZDK > 2.95F Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Friend ReadOnly Property CTRL_SupportsExplorer As Boolean
        Get
            ' Explorer support uses the same version test as NWI.
            Return CTRL_SupportsNWI
        End Get
    End Property

    Friend ReadOnly Property CTRL_IsInstaller As Boolean
        Get
            If m_LibType = Zensys.ZWave.Enums.Libraries.InstallerLib Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Friend ReadOnly Property CTRL_IsAbleToAddNode As Boolean
        Get
            ' Caps are only consulted once CapsSet is True. Any one of node-ID server present,
            ' real primary or SUC is enough to allow adding nodes.
            If m_ControllerCaps.CapsSet And ControllerSupports IsNot Nothing Then
                If m_ControllerCaps(Zensys.ZWave.Enums.ControllerCapabilities.NODEID_SERVER_PRESENT) = clsControllerCaps.CapResult.Yes Then Return True
                If m_ControllerCaps(Zensys.ZWave.Enums.ControllerCapabilities.IS_REAL_PRIMARY) = clsControllerCaps.CapResult.Yes Then Return True
                If m_ControllerCaps(Zensys.ZWave.Enums.ControllerCapabilities.IS_SUC) = clsControllerCaps.CapResult.Yes Then Return True
            End If
            Return False
        End Get
    End Property

    Friend ReadOnly Property CTRL_IsInclusion As Boolean
        Get
            If m_ControllerCaps.CapsSet And ControllerSupports IsNot Nothing Then
                ' Inclusion here means a node-ID server is present but this controller is neither
                ' the SUC nor the real primary.
                If m_ControllerCaps(Zensys.ZWave.Enums.ControllerCapabilities.NODEID_SERVER_PRESENT) = clsControllerCaps.CapResult.Yes Then
                    If m_ControllerCaps(Zensys.ZWave.Enums.ControllerCapabilities.IS_SUC) = clsControllerCaps.CapResult.Yes Then Return False
                    If m_ControllerCaps(Zensys.ZWave.Enums.ControllerCapabilities.IS_REAL_PRIMARY) = clsControllerCaps.CapResult.Yes Then Return False
                    Return True
                End If
            End If
            Return False
        End Get
    End Property

    Friend ReadOnly Property CTRL_IsSecondaryOrInclusion As Boolean
        Get
            If m_ControllerCaps.CapsSet And ControllerSupports IsNot Nothing Then
                ' With a node-ID server present, the answer is True unless the network record
                ' names this controller's node as its SIS. Without one, only the IS_SECONDARY cap
                ' decides. MyNetwork may create a network record as a side effect.
                If m_ControllerCaps(Zensys.ZWave.Enums.ControllerCapabilities.NODEID_SERVER_PRESENT) = clsControllerCaps.CapResult.Yes Then
                    Dim mvarNetwork As clsZWNetwork_V3dot0 = MyNetwork()
                    If mvarNetwork IsNot Nothing AndAlso mvarNetwork.SISNodeID = CTRL_Node Then Return False
                    Return True
                End If
                If m_ControllerCaps(Zensys.ZWave.Enums.ControllerCapabilities.IS_SECONDARY) = clsControllerCaps.CapResult.Yes Then Return True
            End If
            Return False
        End Get
    End Property

    Friend ReadOnly Property CTRL_IsSUCorSISorPrimary As Boolean
        Get
            ' Only the IS_SUC and IS_REAL_PRIMARY caps are consulted.
            If m_ControllerCaps.CapsSet And ControllerSupports IsNot Nothing Then
                If m_ControllerCaps(Zensys.ZWave.Enums.ControllerCapabilities.IS_SUC) = clsControllerCaps.CapResult.Yes Then Return True
                If m_ControllerCaps(Zensys.ZWave.Enums.ControllerCapabilities.IS_REAL_PRIMARY) = clsControllerCaps.CapResult.Yes Then Return True
            End If
            Return False
        End Get
    End Property

    Friend ReadOnly Property CTRL_IsSUCorSIS As Boolean
        Get
            If m_ControllerCaps.CapsSet And ControllerSupports IsNot Nothing Then
                If m_ControllerCaps(Zensys.ZWave.Enums.ControllerCapabilities.IS_SUC) = clsControllerCaps.CapResult.Yes Then Return True
            End If
            Return False
        End Get
    End Property

    Friend ReadOnly Property CTRL_SecondaryGetUpdates As Boolean
        Get
            ' All of these must hold: caps loaded, an explorer-capable library version, the static
            ' controller library, a node-ID server present, and this node not named as the
            ' network's SIS.
            If m_ControllerCaps.CapsSet And ControllerSupports IsNot Nothing Then
                If CTRL_SupportsExplorer Then
                    If m_LibType = Zensys.ZWave.Enums.Libraries.ControllerStaticLib Then
                        If m_ControllerCaps(Zensys.ZWave.Enums.ControllerCapabilities.NODEID_SERVER_PRESENT) = clsControllerCaps.CapResult.Yes Then
                            Dim mvarNetwork As clsZWNetwork_V3dot0 = MyNetwork()
                            If mvarNetwork IsNot Nothing AndAlso mvarNetwork.SISNodeID = CTRL_Node Then Return False
                            Return True
                        End If
                    End If
                End If
            End If
            Return False
        End Get
    End Property

    Friend ReadOnly Property CTRL_ChipType As Zensys.ZWave.Enums.ChipTypes
        Get
            Return mvarChipType
        End Get
    End Property

    Friend Property gCOMPort As String
        Get
            If mvarCOMPort Is Nothing Then mvarCOMPort = ""
            Return mvarCOMPort
        End Get
        Set(value As String)
            If value Is Nothing Then
                mvarCOMPort = ""
            Else
                mvarCOMPort = value.Trim
            End If
        End Set
    End Property

    Friend ReadOnly Property CTRL_ChipInfo As String
        Get
            ' Returns the same text as ZWave_Chip.
            Return ZWave_Chip
        End Get
    End Property

    Friend ReadOnly Property CTRL_HomeIDRaw As Byte()
        Get
            Return mvarCTRL_HomeID
        End Get
    End Property

    Friend ReadOnly Property CTRL_HomeID As String
        Get
            Return Util.HomeIDRawToString(mvarCTRL_HomeID)
        End Get
    End Property

    Friend ReadOnly Property CTRL_Node As Byte
        Get
            Return mvarCTRL_Node
        End Get
    End Property

    ''' <summary>
    ''' Lets other code record the controller's node ID behind the read-only CTRL_Node property.
    ''' </summary>
    Friend Sub SetCTRL_Node(ByVal nodeID As Byte)
        mvarCTRL_Node = nodeID
    End Sub

    Friend ReadOnly Property ZWave_Chip As String
        Get
            ' Any chip type not listed below maps to UNKNOWN.
            Select Case mvarChipType
                Case Zensys.ZWave.Enums.ChipTypes.ZW010x
                    Return "ZW0102"
                Case Zensys.ZWave.Enums.ChipTypes.ZW020x
                    Return "ZW0201"
                Case Zensys.ZWave.Enums.ChipTypes.ZW030x
                    Return "ZW0301"
                Case Zensys.ZWave.Enums.ChipTypes.ZW040x
                    Return "ZM0401/ZM4102/SD3402"
                Case Zensys.ZWave.Enums.ChipTypes.ZW050x
                    Return "ZW050x"
                Case Else
                    Return "UNKNOWN"
            End Select
        End Get
    End Property

    Friend ReadOnly Property InterfaceModelName As String
        Get
            Dim mvarModel As String
            ' A missing interface object throws here and yields the placeholder text instead of an
            ' exception.
            Try
                mvarModel = gInterface.ZModelName
            Catch ex As Exception
                mvarModel = "(Error retrieving model)"
            End Try
            Return mvarModel
        End Get
    End Property

    Friend ReadOnly Property LocalNodeList As clsZWaveRoot_3dot0()
        Get
            ' Scans node IDs 1 to 232 and skips slots that are empty or whose Exists flag is
            ' False. The array can therefore be shorter than the node range, and it is empty when
            ' no node exists.
            Dim mvarList = New List(Of clsZWaveRoot_3dot0)
            For I As Byte = 1 To 232
                If LocalRoot(I) Is Nothing Then Continue For
                If Not LocalRoot(I).Exists Then Continue For
                mvarList.Add(LocalRoot(I))
            Next
            Return mvarList.ToArray
        End Get
    End Property

    Friend ReadOnly Property BeamingNodeCount As Integer
        Get
            Dim mvarCount As Integer = 0
            ' Uses the same filtering as LocalNodeList, then counts only the nodes that
            ' IsBeamingNode accepts.
            For I As Byte = 1 To 232
                If LocalRoot(I) Is Nothing Then Continue For
                If Not LocalRoot(I).Exists Then Continue For
                If IsBeamingNode(I) Then mvarCount += 1
            Next
            Return mvarCount
        End Get
    End Property

    Friend Property Root As clsZWaveRoot_3dot0
        Get
            ' Returns Nothing whenever RootSet is False, even if mvarRoot still holds an object.
            ' The constructor relies on this by overwriting RootSet after it assigns Root.
            If Not RootSet Then Return Nothing
            Return mvarRoot
        End Get
        Set(ByVal value As clsZWaveRoot_3dot0)
            If value Is Nothing Then
                mvarRoot = Nothing
                RootSet = False
            Else
                mvarRoot = value
                RootSet = True
            End If
        End Set
    End Property

#Region "ALL ZWAVE DATA (NETWORKS,DEVICES,INSTANCES,ETC)"

    Friend ReadOnly Property gZWave As clsZwave
        Get
            ' Needs both a valid home ID and the data manager DM; without either it returns
            ' Nothing.
            If Not ValidHomeID(CTRL_HomeIDRaw) Then Return Nothing
            If DM Is Nothing Then Util.LogError(": ZWaveAPI/gZWave: DM is NOTHING.", Nothing, "") : Return Nothing
            Dim clsZWStuffMy As clsZWDataManager.clsZWStuff = Nothing
            Dim clsZWStuffMyCount As Integer = 0
            ' Tries DM.IFStuff_Get up to four times. Misses at counts 0, 1 and 2 each wait 100 ms
            ' and retry; the fourth miss finds the count at 3 and returns Nothing, after about 300
            ' ms of waiting.
            Do
                Try
                    clsZWStuffMy = DM.IFStuff_Get(CTRL_HomeID)
                Catch ex As Exception
                    clsZWStuffMy = Nothing
                End Try
                If clsZWStuffMy Is Nothing Then
                    If clsZWStuffMyCount > 2 Then Return Nothing
                    clsZWStuffMyCount += 1
                    Util.DoWait(100)
                Else
                    Exit Do
                End If
            Loop
            Return clsZWStuffMy.gZWave
        End Get
    End Property

    Friend Function MyNetwork() As clsZWNetwork_V3dot0
        Try
            Dim mvarNetwork As clsZWNetwork_V3dot0 = Nothing
            ' Returns Nothing without touching DM when the home ID is not valid.
            If ValidHomeID() Then
                Try
                    mvarNetwork = DM.Network_Get(mvarCTRL_HomeID)
                Catch ex As Exception
                    mvarNetwork = Nothing
                End Try
                If mvarNetwork Is Nothing Then
                    ' An unknown home ID gets a new network record. If creation reports failure,
                    ' or the record still cannot be read back, the function returns Nothing.
                    If DM.Network_Add_New(mvarCTRL_HomeID) Then
                        Try
                            mvarNetwork = DM.Network_Get(mvarCTRL_HomeID)
                        Catch ex As Exception
                            mvarNetwork = Nothing
                        End Try
                        If mvarNetwork Is Nothing Then Return Nothing
                    Else
                        Return Nothing
                    End If
                End If
                ' For a network without its gZWave, the per-home-ID container is fetched from DM
                ' (created on demand) and Init_clsZWave is called on it. Failures there are
                ' ignored and the network is still returned.
                If mvarNetwork.gZWave Is Nothing Then
                    Dim clsZWStuffMy As clsZWDataManager.clsZWStuff = Nothing
                    Try
                        clsZWStuffMy = DM.IFStuff_Get(mvarNetwork.HomeID)
                    Catch ex As Exception
                        clsZWStuffMy = Nothing
                    End Try
                    If clsZWStuffMy Is Nothing Then
                        DM.IFStuff_Create(mvarNetwork.HomeID)
                        clsZWStuffMy = DM.IFStuff_Get(mvarNetwork.HomeID)
                    End If
                    If Not clsZWStuffMy Is Nothing Then
                        Try
                            clsZWStuffMy.gZWave.Init_clsZWave()
                        Catch ex As Exception

                        End Try
                    End If
                End If
                Return mvarNetwork
            End If
        Catch ex As Exception
            Return Nothing
        End Try
        Return Nothing
    End Function

#End Region

    Friend ReadOnly Property TransmitQCount As Integer
        Get
            If TransmitQ Is Nothing Then Return 0
            Return TransmitQ.Count
        End Get
    End Property

    Public Sub New(ByVal InterfaceNode As Byte, ByVal HomeIDRawIn() As Byte)
        MyBase.New()
        Response = New Response_Manager
        App = New ZWApplication(Me)
        ' Marks the instance as new, so Last_Network_Update neither reads nor writes settings
        ' until Unique is replaced.
        Unique = "NEW"

        zwCmdQ = New System.Collections.Concurrent.ConcurrentQueue(Of zwque_entry)
        zwPollDeviceQ = New System.Collections.Concurrent.ConcurrentQueue(Of zwque_entry)
        zwCooperIndicatorQ = New System.Collections.Concurrent.ConcurrentQueue(Of clsZWCI_Data)

        ' Gathers the validation results. The flag is applied to RootSet at the end instead of
        ' aborting construction.
        Dim mvarOK As Boolean = True
        ' Node &HFF is rejected explicitly before InvalidNode is consulted.
        If InterfaceNode = &HFF Then
            mvarOK = False
        ElseIf InvalidNode(InterfaceNode) Then
            mvarOK = False
        End If
        Dim mvarNetwork As clsZWNetwork_V3dot0 = Nothing
        If HomeIDRawIn Is Nothing Then
            mvarOK = False
        ElseIf Not HomeIDRawIn.Length = 4 Then
            mvarOK = False
        Else
            ' When ValidHomeID accepts the ID, a network record must already exist in DM;
            ' otherwise construction is marked failed. No record is created here, unlike in
            ' MyNetwork.
            mvarCTRL_HomeID = HomeIDRawIn
            If ValidHomeID() Then
                Try
                    mvarNetwork = DM.Network_Get(HomeIDRawIn)
                Catch ex As Exception
                    mvarNetwork = Nothing
                End Try
                If mvarNetwork Is Nothing Then
                    mvarOK = False
                End If
            End If
        End If
        Try
            ' Root is built even when earlier checks failed. Its setter turns RootSet on, and the
            ' final step below may turn it off again.
            Root = New clsZWaveRoot_3dot0(InterfaceNode, HomeIDRawIn)
            Root.Exists = True
        Catch ex As Exception
            mvarOK = False
        End Try
        ' Overrides the setter's flag, so Root reads as Nothing when the node, the home ID, the
        ' network lookup or the root construction failed.
        RootSet = mvarOK

    End Sub

    Friend Sub Init_ZWSecurity()
        Try
            ' Does nothing until the communication layer has been initialised.
            If Not InitCOM Then Exit Sub
            ' After a successful run, setup repeats only when the shared AES engine is Nothing,
            ' the key array is Nothing, its bytes sum to zero, or Nonces is Nothing. Otherwise the
            ' method returns with the existing state.
            If bSecurityDone Then
                If AESEngine Is Nothing Then
                    ' Proceed     
                Else
                    If networkKey Is Nothing Then GoTo Proceed
                    Dim mtotal As Integer = 0
                    For i As Integer = 0 To networkKey.Length - 1
                        mtotal += Convert.ToInt32(networkKey(i))
                    Next
                    If mtotal = 0 Then GoTo Proceed
                    If Nonces Is Nothing Then GoTo Proceed
                    Exit Sub
                End If
            End If
Proceed:
            Nonces = New Classes_Other_Security.ZWaveNonces(Me)


            ' Fills RandomBuffer with 32 bytes from the platform cryptographic generator. This
            ' happens before the AES engine is built, so it does not depend on PRNGUpdate.
            Dim rng = RandomNumberGenerator.Create()
            Dim randomblock As Byte() = Nothing
            ReDim randomblock(31)
            rng.GetBytes(randomblock)
            RandomBuffer = randomblock

            Try
                AESEngine = New Classes_Other_Security.ZWaveAES()
                K1 = New Byte(15) {}
                K2 = New Byte(15) {}
                H0 = New Byte(15) {}
                H1 = New Byte(15) {}
                H2 = New Byte(15) {}
                innerState = New Byte(15) {}

                ' The six 16-byte buffers must be allocated before PRNGUpdate runs. A
                ' not-supported error is rethrown as SecurityAPIException, which the outer Catch
                ' then logs, so this method never throws to its caller.
                PRNGUpdate()
            Catch grnaext As Classes_Other_Security.ApplicationLayerNotSupportedException
                Throw New Classes_Other_Security.SecurityAPIException("Hardware Random Number Generator not supported", grnaext)
            End Try
            Dim KeySetting As String = ""

            ' A missing, Nothing or blank Key setting in the Z-Wave section is normalised to
            ' NOTHING, which selects the branch that generates a new key.
            KeySetting = Util.GetINISetting("Z-Wave", "Key", "NOTHING")
            If KeySetting Is Nothing Then KeySetting = "NOTHING"
            If String.IsNullOrEmpty(KeySetting.Trim) Then KeySetting = "NOTHING"

            If KeySetting.Trim.ToUpper = "NOTHING" Then

                Dim nextBlock As [Byte]() = New [Byte](7) {}
                Dim nextBlock2 As [Byte]() = New [Byte](7) {}
                PRNGOutput(nextBlock)
                PRNGOutput(nextBlock2)

                ' Builds the 16-byte key from two 8-byte PRNG outputs: indexes 0 to 7 take
                ' nextBlock(0..7) and indexes 8 to 15 take nextBlock2(0..7). For example, i = 10
                ' copies nextBlock2(2).
                For i As Integer = 0 To 15
                    If i > 7 Then
                        networkKey(i) = nextBlock2(i - 8)
                    Else
                        networkKey(i) = nextBlock(i)
                    End If
                Next

                KeySetting = ""

                If networkKey Is Nothing Then Throw New Exception("A new network key failed to be generated.")
                If Not networkKey.Length = 16 Then Throw New Exception("A new network key was not generated at the proper length.")

                ' SaveKey is called only in the generation branch; a loaded key is not saved
                ' again.
                SaveKey()
            Else
                ' A loaded key must come back as exactly 16 bytes. Anything else throws and is
                ' logged by the outer Catch, leaving bSecurityDone False so the next call tries
                ' again.
                Dim tmp As Byte() = ExtractSavedNetworkKey(KeySetting)
                If tmp Is Nothing Then Throw New Exception("LoadKey returned a NOTHING expression.")
                If Not tmp.Length = 16 Then Throw New Exception("LoadKey returned a key that was of an invalid length = " & tmp.Length.ToString)
                networkKey = tmp
            End If

            ' LoadKeys runs after networkKey holds its final value in either branch.
            LoadKeys()

            'More Initialization for the security variables of this class
            temporaryExchangeKey_Timer = New System.Timers.Timer
            ' After this sequence the timer is stopped, with a 3-second auto-reset interval and
            ' its Elapsed handler attached, so the handler fires only once something enables the
            ' timer again. Each full setup pass creates a new timer and attaches the handler to
            ' it.
            temporaryExchangeKey_Timer.Enabled = False
            temporaryExchangeKey_Timer.AutoReset = True
            AddHandler temporaryExchangeKey_Timer.Elapsed, AddressOf temporaryExchangeKey_Timer_Elapsed
            temporaryExchangeKey_Timer.Interval = 3000 '(3 secs)
            temporaryExchangeKey_Timer.Enabled = True
            temporaryExchangeKey_Timer.Start()
            temporaryExchangeKey_Timer.Enabled = False


            ' Set last, so any exception above leaves it False and the next call repeats the whole
            ' setup.
            bSecurityDone = True


        Catch ex As Exception
            Util.LogError("Exception initializing Security interface for Z-Wave: " & ex.Message, Nothing, "")
        End Try
    End Sub

End Class

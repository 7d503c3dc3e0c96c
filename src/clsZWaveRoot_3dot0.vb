' Holds what is known about one Z-Wave node: identity and type bytes, manufacturer and version
' details, neighbor bytes, a wake-up command queue, association groups and configuration
' parameters keyed by parameter number. Command-class lists are not kept on the node itself. The
' CheckClass functions, the *_Present properties and ClearSecure read and rewrite per-node arrays
' on the network object that MyNetwork finds through Globals.DM by the hex HomeID. MyNetwork
' caches that object in a field that is not serialized. Each of those members returns False or
' does nothing when no network is found or InvalidNode rejects NodeID. Several getters create
' their backing object on first read, so they do not hand back Nothing.
Option Strict On
Option Explicit On

Imports System.Collections.Concurrent
Imports Zensys

''' <summary>
''' Every field except mvarZWNet is serialized with the node. After deserialization, mvarZWNet is
''' Nothing and MyNetwork looks the network up again.
''' </summary>
<Serializable>
Friend Class clsZWaveRoot_3dot0

    Friend NodeID As Byte
    ''' <summary>
    ''' HomeID formats these bytes, and MyNetwork uses that string as its lookup key. Changing them
    ''' makes the next MyNetwork call look up a different network.
    ''' </summary>
    Public HomeIDRaw(0 To 3) As Byte
    Public Capability As Byte
    Public Security As Byte
    Public Reserved As Byte
    Public BasicType As Byte
    Public SpecificType As Byte
    Public GenericType As Zensys.ZWave.GenericDevices.Types

    Public ReadOnly Property Version As Double
        Get
            ' Fixed at 3.0 for every instance, while clsZWaveRoot returns 2.4.
            Return 3.0
        End Get
    End Property

    Public Sub New(ByVal Node As Byte, ByVal HomeIDInput As Byte())
        mvarExists = False
        ' Unlike the 2.4 constructor, the node number is taken without an InvalidNode check. Only
        ' the home ID is validated here.
        NodeID = Node
        If HomeIDInput Is Nothing Then Throw New Exception("New Constructor of Z-Wave Root Object was given an invalid Home ID.")
        If HomeIDInput.Length <> 4 Then Throw New Exception("New Constructor of Z-Wave Root Object was given an invalid Home ID.")
        Dim HID As String = Util.HomeIDRawToString(HomeIDInput)
        ' When the helper's string form equals "00000000", the copy is skipped and HomeIDRaw keeps
        ' the values it was created with.
        If HID = "00000000" Then

        Else
            If Not SetHomeIDFromRaw(HomeIDInput) Then Throw New Exception("New Constructor of Z-Wave Root Object was given an invalid Home ID.")
        End If
        mvarCCVersions = New Hashtable()

        ' Associations and configs start empty. Their getters also recreate them whenever the
        ' fields are Nothing.
        mvarAssociations = New Class_NoObfuscation.clsAssInformationV3
        mvarConfigs = New ConcurrentDictionary(Of Byte, Class_NoObfuscation.clsConfigParameter)
    End Sub

    Private Function SetHomeIDFromRaw(ByVal HomeRaw() As Byte) As Boolean
        If HomeRaw Is Nothing Then Return False
        If HomeRaw.Length <> 4 Then Return False

        For i As Integer = 0 To 3
            HomeIDRaw(i) = HomeRaw(i)
        Next i
        Return True
    End Function

    '=====================================================================================
    '=====================================================================================
    '
    ' Readable Node Properties
    '
    '=====================================================================================
    '=====================================================================================
    Public ReadOnly Property HomeID As String
        Get
            Dim CurrPart As String = ""
            Dim RetStr As String = ""

            CurrPart = Hex(HomeIDRaw(0))
            CurrPart = CurrPart.PadLeft(2, "0"c)
            RetStr = CurrPart
            CurrPart = Hex(HomeIDRaw(1))
            CurrPart = CurrPart.PadLeft(2, "0"c)
            RetStr &= CurrPart
            CurrPart = Hex(HomeIDRaw(2))
            CurrPart = CurrPart.PadLeft(2, "0"c)
            RetStr &= CurrPart
            CurrPart = Hex(HomeIDRaw(3))
            CurrPart = CurrPart.PadLeft(2, "0"c)
            RetStr &= CurrPart
            Return RetStr
        End Get
    End Property

    Private mvarExists As Boolean

    Public Property Exists As Boolean
        Set(ByVal value As Boolean)

            mvarExists = value
            ' Unlike the 2.4 class, the network is looked up by the hex string from HomeID rather
            ' than by the raw bytes. The flag is stored even when no network is found.
            Dim MyNetwork As clsZWNetwork_V3dot0 = Globals.DM.Network_Get_30(Me.HomeID)
            If MyNetwork Is Nothing Then Exit Property

            'Make sure the node list is clean
            MyNetwork.UpdateNodeList()
            Dim N As Integer = MyNetwork.NodeCount

        End Set
        Get
            Return mvarExists

        End Get
    End Property

    Private mvarConfigs As ConcurrentDictionary(Of Byte, Class_NoObfuscation.clsConfigParameter) = Nothing

    ''' <summary>
    ''' Reading creates entries. An unknown parameter number gets a new clsConfigParameter with
    ''' Parameter set; it is stored and returned, so reading parameter 5 twice gives the same
    ''' object. Since Parm is a Byte, the Case &lt; 1 test matches only 0, and 0 returns Nothing.
    ''' </summary>
    Default Friend Property ConfigParameter(ByVal Parm As Byte) As Class_NoObfuscation.clsConfigParameter
        Get
            'Zero is not allowed
            Select Case Parm
                Case < 1
                    Return Nothing

            End Select

            Dim RVal As Class_NoObfuscation.clsConfigParameter = Nothing

            ' A freshly created dictionary is empty, so the new entry is added without the
            ' ContainsKey check below.
            If mvarConfigs Is Nothing Then
                mvarConfigs = New ConcurrentDictionary(Of Byte, Class_NoObfuscation.clsConfigParameter)

                RVal = New Class_NoObfuscation.clsConfigParameter
                RVal.Parameter = Parm
                Try
                    ' TryAdd returns False when the key is already present, for example when
                    ' another thread added it first. The failure is logged, and the new object is
                    ' returned without being stored.
                    If Not mvarConfigs.TryAdd(Parm, RVal) Then
                        Util.LogDebug("Failed (A) adding config parameter " & Parm.ToString & " to node " & NodeID.ToString, Nothing, "")
                    Else
                    End If

                Catch ex As Exception
                    Util.LogDebug("Exception (B) adding config parameter " & Parm.ToString & " to node " & NodeID.ToString & ":=" & ex.Message, Nothing, "")
                    ' An exception during the add is logged, and the caller gets Nothing instead
                    ' of a new parameter.
                    Return Nothing
                End Try

                Return RVal
            End If

            If Not mvarConfigs.ContainsKey(Parm) Then
                RVal = New Class_NoObfuscation.clsConfigParameter
                RVal.Parameter = Parm
                Try
                    ' Another thread can add the same key between ContainsKey and TryAdd. In that
                    ' case the log line is written and the unstored RVal is still returned.
                    If Not mvarConfigs.TryAdd(Parm, RVal) Then
                        Util.LogDebug("Failed (C) adding config parameter " & Parm.ToString & " to node " & NodeID.ToString, Nothing, "")
                    Else

                    End If
                Catch ex As Exception
                    Util.LogDebug("Exception (D) adding config parameter " & Parm.ToString & " to node " & NodeID.ToString & ":=" & ex.Message, Nothing, "")
                    Return Nothing
                End Try

                Return RVal
            Else
                Return mvarConfigs(Parm)
            End If
        End Get
        Set(ByVal value As Class_NoObfuscation.clsConfigParameter)
            ' Parameter 0 is ignored. Assigning Nothing removes the entry; any other value
            ' replaces an existing entry or adds a new one.
            Select Case Parm
                Case < 1
                    Exit Property

            End Select

            If mvarConfigs Is Nothing Then mvarConfigs = New ConcurrentDictionary(Of Byte, Class_NoObfuscation.clsConfigParameter)
            Try
                If value Is Nothing Then
                    ' TryRemove writes the removed item into value through its out argument; value
                    ' is not read afterwards.
                    mvarConfigs.TryRemove(Parm, value)
                Else
                    If mvarConfigs.ContainsKey(Parm) Then
                        mvarConfigs(Parm) = value
                    Else
                        If Not mvarConfigs.TryAdd(Parm, value) Then
                            Util.LogDebug("Failed (E) adding config parameter " & Parm.ToString & " to node " & NodeID.ToString, Nothing, "")
                        Else

                        End If
                    End If
                End If
            Catch ex As Exception
                Util.LogDebug("Exception updating config parameter " & Parm.ToString & " to node " & NodeID.ToString & ":=" & ex.Message, Nothing, "")
            End Try

        End Set
    End Property

    ''' <summary>
    ''' Takes a snapshot with ToList and returns the values in dictionary enumeration order, not
    ''' sorted. Returns Nothing rather than an empty array when there are no parameters or when the
    ''' copy throws, for example if mvarConfigs is Nothing.
    ''' </summary>
    Friend ReadOnly Property ConfigParametersAll() As Class_NoObfuscation.clsConfigParameter()
        Get
            Dim ConfigList As New List(Of Class_NoObfuscation.clsConfigParameter)

            Dim myProps As List(Of KeyValuePair(Of Byte, Class_NoObfuscation.clsConfigParameter)) = Nothing
            Try
                myProps = mvarConfigs.ToList
            Catch ex As Exception
                myProps = Nothing
            End Try
            If myProps Is Nothing Then Return Nothing
            If myProps.Count < 1 Then Return Nothing
            For Each Prop In myProps
                ConfigList.Add(Prop.Value)
            Next Prop

            Return ConfigList.ToArray

        End Get
    End Property


    ''' <summary>
    ''' Stores and returns the caller's array reference as given.
    ''' </summary>
    Public Property Neighbor_Info() As Byte()
        Get
            Neighbor_Info = mvarNeighborInfo
        End Get
        Set(ByVal value() As Byte)
            mvarNeighborInfo = value
        End Set
    End Property
    Private mvarNeighborInfo() As Byte
    ''' <summary>
    ''' Starts at DateTime.MinValue until a caller sets it.
    ''' </summary>
    Friend Neighbor_Info_Updated As DateTime = DateTime.MinValue

    Public Property Manufacturer_ID As Integer
        Get
            Manufacturer_ID = mvarMFGID
        End Get
        Set(ByVal value As Integer)
            mvarMFGID = value
        End Set
    End Property
    Private mvarMFGID As Integer

    Public Property Manufacturer_Prod_ID As UInt16
        Get
            Manufacturer_Prod_ID = mvarProdID
        End Get
        Set(ByVal value As UInt16)
            mvarProdID = value
        End Set
    End Property
    Private mvarProdID As UInt16

    Public Property Manufacturer_Prod_Type As UInt16
        Get
            Manufacturer_Prod_Type = mvarProdType
        End Get
        Set(ByVal value As UInt16)
            mvarProdType = value
        End Set
    End Property
    Private mvarProdType As UInt16

    Public Property Node_Version As String
        Get
            ' Never returns Nothing: a missing value reads as "" and assigning Nothing stores "".
            If mvarZWave_Node_Version Is Nothing Then mvarZWave_Node_Version = ""
            Node_Version = mvarZWave_Node_Version
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then
                mvarZWave_Node_Version = ""
            Else
                mvarZWave_Node_Version = value
            End If
        End Set
    End Property
    Private mvarZWave_Node_Version As String = ""

    Public Property Node_Version_Info As Class_NoObfuscation.ZWaveVersionInfo
        Get
            If mvarNVI Is Nothing Then mvarNVI = New Class_NoObfuscation.ZWaveVersionInfo
            Return mvarNVI
        End Get
        Set(ByVal value As Class_NoObfuscation.ZWaveVersionInfo)
            ' Assigning Nothing resets to a new empty instance. Otherwise the held instance is
            ' kept and filled through CopyFrom instead of storing value itself.
            If value Is Nothing Then
                mvarNVI = New Class_NoObfuscation.ZWaveVersionInfo
            Else
                If mvarNVI Is Nothing Then mvarNVI = New Class_NoObfuscation.ZWaveVersionInfo
                mvarNVI.CopyFrom(value)
            End If
        End Set
    End Property
    Private mvarNVI As Class_NoObfuscation.ZWaveVersionInfo

    Public ReadOnly Property Node_Type As Zensys.ZWave.GenericDevices.Types
        Get
            ' Returns the GenericType field as it stands; nothing in this class sets it.
            Return GenericType
        End Get
    End Property
    Friend Node_Name_Retrieved As String = ""
    Friend Node_Location_Retrieved As String = ""

    Public Multi_Channel_Endpoint_Caps As List(Of Class_NoObfuscation.MCPacket)
    Public Multi_Instance_Info As Class_NoObfuscation.MIPacket
    Friend WakeUp_Support As New ZW_ConstantsEnums.strWakeUp_Supported
    Private mvarWakeUp_CQ As New Queue

    Public ZWPlusInfo As Class_NoObfuscation.ZWavePlusInfo

    'Not used as data, only a reference
    <NonSerialized> Private mvarZWNet As clsZWNetwork_V3dot0 = Nothing

    ''' <summary>
    ''' Returns the cached network while its HomeID still matches this node's, and otherwise looks
    ''' it up again. A failed lookup caches Nothing, so the next call tries again.
    ''' </summary>
    Private Function MyNetwork() As clsZWNetwork_V3dot0
        If mvarZWNet IsNot Nothing Then
            If mvarZWNet.HomeID = Me.HomeID Then Return mvarZWNet
        End If
        'Looks up network by Home ID; fast
        mvarZWNet = Globals.DM.Network_Get_30(HomeID)
        'Can get Nothing
        Return mvarZWNet
    End Function

    ''' <summary>
    ''' True when Find appears in either the plain or the secure supported array for NodeID. A null
    ''' or empty array counts as not found, and each array is fetched from the network again on
    ''' every access.
    ''' </summary>
    Friend Function CheckClass(ByVal Find As Zensys.ZWave.CommandClasses.Types) As Boolean
        'Is this class supported by this device
        'Protect against no network
        If MyNetwork() Is Nothing Then Return False
        'Protect against no node ID
        'Does the Node ID exist
        If ZWave_Utils.InvalidNode(NodeID) Then Return False
        'Check both secure and non-secure class libraries
        If MyNetwork.Classes_Supported(NodeID) IsNot Nothing Then
            If MyNetwork.Classes_Supported(NodeID).Length > 0 Then
                'Clases present
                If MyNetwork.Classes_Supported(NodeID).Contains(Find) Then Return True
            Else
                'Don't seem to have any classes
            End If
        Else
            'Don't seem to have any classes
        End If
        'Check Secure class collection
        If MyNetwork.Classes_Supported_Secure(NodeID) IsNot Nothing Then
            If MyNetwork.Classes_Supported_Secure(NodeID).Length > 0 Then
                'Clases present
                If MyNetwork.Classes_Supported_Secure(NodeID).Contains(Find) Then Return True
            Else
                'Don't seem to have any classes
            End If
        Else
            'Don't seem to have any classes
        End If
        Return False

    End Function
    ''' <summary>
    ''' Same test as CheckClass, but on the controlled arrays rather than the supported ones.
    ''' </summary>
    Friend Function CheckClass_Controlled(ByVal Find As Zensys.ZWave.CommandClasses.Types) As Boolean
        'Is this class supported by this device
        'Protect against no network
        If MyNetwork() Is Nothing Then Return False
        'Protect against no node ID
        'Does the Node ID exist
        If ZWave_Utils.InvalidNode(NodeID) Then Return False
        'Check both secure and non-secure class libraries
        If MyNetwork.Classes_Controlled(NodeID) IsNot Nothing Then
            If MyNetwork.Classes_Controlled(NodeID).Length > 0 Then
                'Clases present
                If MyNetwork.Classes_Controlled(NodeID).Contains(Find) Then Return True
            Else
                'Don't seem to have any classes
            End If
        Else
            'Don't seem to have any classes
        End If
        'Check Secure class collection
        If MyNetwork.Classes_Controlled_Secure(NodeID) IsNot Nothing Then
            If MyNetwork.Classes_Controlled_Secure(NodeID).Length > 0 Then
                'Clases present
                If MyNetwork.Classes_Controlled_Secure(NodeID).Contains(Find) Then Return True
            Else
                'Don't seem to have any classes
            End If
        Else
            'Don't seem to have any classes
        End If
        Return False

    End Function
    ''' <summary>
    ''' Checks only the plain supported array, so a class listed only as secure returns False.
    ''' </summary>
    Friend Function CheckClass_NonSecure(ByVal Find As Zensys.ZWave.CommandClasses.Types) As Boolean
        'Is this class supported by this device
        'Protect against no network
        If MyNetwork() Is Nothing Then Return False
        'Protect against no node ID
        'Does the Node ID exist
        If ZWave_Utils.InvalidNode(NodeID) Then Return False
        'Check both secure and non-secure class libraries

        If MyNetwork.Classes_Supported(NodeID) IsNot Nothing Then
            If MyNetwork.Classes_Supported(NodeID).Length > 0 Then
                'Clases present
                If MyNetwork.Classes_Supported(NodeID).Contains(Find) Then Return True
            Else
                'Don't seem to have any classes
            End If
        Else
            'Don't seem to have any classes
        End If

        Return False

    End Function
    ''' <summary>
    ''' Checks only the secure supported array.
    ''' </summary>
    Friend Function CheckClass_Secure(ByVal Find As Zensys.ZWave.CommandClasses.Types) As Boolean
        'Is this class supported by this device
        'Protect against no network
        If MyNetwork() Is Nothing Then Return False
        'Protect against no node ID
        'Does the Node ID exist
        If ZWave_Utils.InvalidNode(NodeID) Then Return False
        'Check Secure class collection
        If MyNetwork.Classes_Supported_Secure(NodeID) IsNot Nothing Then
            If MyNetwork.Classes_Supported_Secure(NodeID).Length > 0 Then
                'Clases present
                If MyNetwork.Classes_Supported_Secure(NodeID).Contains(Find) Then Return True
            Else
                'Don't seem to have any secure classes
            End If
        Else
            'Don't seem to have any secure classes
        End If
        Return False

    End Function

    Public ReadOnly Property Classes_Present() As Boolean
        Get
            'Protect against no network
            If MyNetwork() Is Nothing Then Return False
            'Protect against no node ID
            'Does the Node ID exist
            If ZWave_Utils.InvalidNode(NodeID) Then Return False
            ' Delegates to the network's per-node flag after the same network and node guards.
            Return MyNetwork.Classes_Present(NodeID)

        End Get
    End Property
    Public ReadOnly Property Secure_Classes_Present() As Boolean
        Get
            'Protect against no network
            If MyNetwork() Is Nothing Then Return False
            'Protect against no node ID
            'Does the Node ID exist
            If ZWave_Utils.InvalidNode(NodeID) Then Return False
            Return MyNetwork.Secure_Classes_Present(NodeID)
        End Get
    End Property

    ''' <summary>
    ''' Rebuilds each of the four per-node arrays (controlled, controlled secure, supported,
    ''' supported secure) without the Security class. A null array is left untouched. For example,
    ''' supported [Basic, Security, Version] becomes [Basic, Version].
    ''' </summary>
    Public Sub ClearSecure()
        'Protect against no network
        If MyNetwork() Is Nothing Then Exit Sub
        'Protect against no node ID
        'Does the Node ID exist
        If ZWave_Utils.InvalidNode(NodeID) Then Exit Sub
        Try

            Dim classList() As Zensys.ZWave.CommandClasses.Types = Nothing
            Dim ClearedList As List(Of Byte) = Nothing
            classList = MyNetwork.Classes_Controlled(Me.NodeID)
            If classList IsNot Nothing Then

                ClearedList = New List(Of Byte)
                For idx As Integer = 0 To classList.Length - 1
                    If classList(idx) <> Zensys.ZWave.CommandClasses.Types.Security Then
                        ClearedList.Add(classList(idx))
                    End If
                Next idx
                ' Each array is written back before the next one is read. An exception partway
                ' leaves the earlier arrays rewritten, and it is only written to the console.
                MyNetwork.Classes_Controlled(Me.NodeID) = CType(ClearedList.ToArray, Zensys.ZWave.CommandClasses.Types())
            End If
            classList = MyNetwork.Classes_Controlled_Secure(Me.NodeID)
            If classList IsNot Nothing Then

                ClearedList = New List(Of Byte)
                For idx As Integer = 0 To classList.Length - 1
                    If classList(idx) <> Zensys.ZWave.CommandClasses.Types.Security Then
                        ClearedList.Add(classList(idx))
                    End If
                Next idx
                MyNetwork.Classes_Controlled_Secure(Me.NodeID) = CType(ClearedList.ToArray, Zensys.ZWave.CommandClasses.Types())

            End If

            classList = MyNetwork.Classes_Supported(Me.NodeID)
            If classList IsNot Nothing Then

                ClearedList = New List(Of Byte)
                For idx As Integer = 0 To classList.Length - 1
                    If classList(idx) <> Zensys.ZWave.CommandClasses.Types.Security Then
                        ClearedList.Add(classList(idx))
                    End If
                Next idx
                MyNetwork.Classes_Supported(Me.NodeID) = CType(ClearedList.ToArray, Zensys.ZWave.CommandClasses.Types())

            End If
            classList = MyNetwork.Classes_Supported_Secure(Me.NodeID)
            If classList IsNot Nothing Then

                ClearedList = New List(Of Byte)
                For idx As Integer = 0 To classList.Length - 1
                    If classList(idx) <> Zensys.ZWave.CommandClasses.Types.Security Then
                        ClearedList.Add(classList(idx))
                    End If
                Next idx
                MyNetwork.Classes_Supported_Secure(Me.NodeID) = CType(ClearedList.ToArray, Zensys.ZWave.CommandClasses.Types())

            End If
            ' Cleared whenever the network and node checks pass and no exception has occurred,
            ' even when every array was null.
            MyNetwork.Secure_Classes_Present(Me.NodeID) = False
        Catch ex As Exception
            Console.WriteLine("Error in ClearSecure: " & ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' True only when at least one group was reported and every group in AssGroupList has a detail
    ''' object with MaxThisGroup of 1 or more. A missing group, or a lookup that throws, counts as
    ''' not yet known.
    ''' </summary>
    Friend ReadOnly Property Got_Assoc_Group_Limits As Boolean
        Get
            Dim Ass As Class_NoObfuscation.clsAssInformationV3.clsAssDetailMultiV2 = Nothing
            If Associations.Num_Ass_Groups_Reported < 1 Then Return False
            For Each GrpNum As Byte In Associations.AssGroupList
                Try
                    Ass = Associations(GrpNum)
                Catch ex As Exception
                    Ass = Nothing
                End Try
                If Ass Is Nothing Then Return False
                If Ass.MaxThisGroup < 1 Then Return False
            Next GrpNum
            Return True
        End Get
    End Property

    ''' <summary>
    ''' The getter recreates the queue if it is Nothing, so callers can enqueue on it directly. The
    ''' setter accepts Nothing, which the next read replaces.
    ''' </summary>
    Friend Property WakeUp_CQ As Queue
        Get
            If mvarWakeUp_CQ Is Nothing Then
                mvarWakeUp_CQ = New Queue
            End If
            Return mvarWakeUp_CQ
        End Get
        Set(ByVal value As Queue)
            mvarWakeUp_CQ = value
        End Set
    End Property

    '=====================================================================================
    '==========================================================
    '                   ASSOCIATIONS
    '==========================================================
    '=====================================================================================
    'Holds Association Info
    Private mvarAssociations As Class_NoObfuscation.clsAssInformationV3
    ''' <summary>
    ''' The getter creates an empty clsAssInformationV3 if the field is Nothing, so
    ''' Got_Assoc_Group_Limits can read it without a null check.
    ''' </summary>
    Friend Property Associations() As Class_NoObfuscation.clsAssInformationV3
        Set(ByVal value As Class_NoObfuscation.clsAssInformationV3)
            mvarAssociations = value
        End Set
        Get
            If mvarAssociations Is Nothing Then mvarAssociations = New Class_NoObfuscation.clsAssInformationV3
            Return mvarAssociations
        End Get
    End Property

    ''' <summary>
    ''' Reads return -1 for every class and assigned values are dropped. Unlike the 2.4 class, this
    ''' is not the default indexer, because ConfigParameter holds that role.
    ''' </summary>
    Friend Property CCVersion(ByVal CC As Zensys.ZWave.CommandClasses.Types) As Short
        Set(ByVal value As Short)
            Exit Property
        End Set
        Get
            Return -1
        End Get
    End Property

    Public SecuritySchemeDone As Boolean = False
    Public Set_Remote_Interface As Boolean = False

    Public IgnorantNonListener As Boolean

    Private mvarCCVersions As Hashtable

End Class

' Holds the identity of one Z-Wave node: its node number, the four raw bytes of its home network
' ID, and type and capability bytes that callers fill in directly. The constructor checks the node
' number and the home ID before copying the ID bytes in. HomeID turns those bytes into an
' eight-digit hex string. Setting Exists stores the flag and, when Globals.DM finds a network for
' these raw bytes, asks that network to refresh its node list. The command-class version indexer
' keeps no data.
Option Strict On
Option Explicit On

Imports System.Runtime.CompilerServices
Imports Zensys
Imports Zensys.ZWave

<Serializable>
Friend Class clsZWaveRoot

    Friend NodeID As Byte
    ''' <summary>
    ''' Always four bytes long. SetHomeIDFromRaw copies into it byte by byte, so this array instance
    ''' is kept and never replaced.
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
            ' Fixed at 2.4 for every instance, while clsZWaveRoot_3dot0 returns 3.0.
            Return 2.4
        End Get
    End Property

    Public Sub New(ByVal Node As Byte, ByVal HomeIDInput As Byte())
        mvarExists = False
        If ZWave_Utils.InvalidNode(Node) Then
            ' Node 255 is accepted even when InvalidNode rejects it. Any other rejected number
            ' throws before NodeID or the home ID is set.
            If Node <> 255 Then Throw New Exception("New Constructor of Z-Wave Root Object was given an invalid Node ID: " & Node.ToString)
        End If
        NodeID = Node
        ' A null or wrong-length home ID throws here, so SetHomeIDFromRaw only ever sees four-byte
        ' input from this constructor.
        If HomeIDInput Is Nothing Then Throw New Exception("New Constructor of Z-Wave Root Object was given an invalid Home ID.")
        If HomeIDInput.Length <> 4 Then Throw New Exception("New Constructor of Z-Wave Root Object was given an invalid Home ID.")
        If Not SetHomeIDFromRaw(HomeIDInput) Then Throw New Exception("New Constructor of Z-Wave Root Object was given an invalid Home ID.")
        mvarCCVersions = New Hashtable()
    End Sub

    ''' <summary>
    ''' Returns False without touching HomeIDRaw when the input is null or not exactly four bytes;
    ''' otherwise copies all four and returns True.
    ''' </summary>
    Private Function SetHomeIDFromRaw(ByVal HomeRaw() As Byte) As Boolean
        If HomeRaw Is Nothing Then Return False
        If HomeRaw.Length <> 4 Then Return False

        For Index As Integer = 0 To 3
            HomeIDRaw(Index) = HomeRaw(Index)
        Next Index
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

            ' Each byte becomes two uppercase hex digits, left-padded with zero, in array order.
            ' For example, bytes 1, 171, 0, 255 give "01AB00FF".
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

            ' The flag is stored before the lookup, so it changes even when Network_Get finds no
            ' network for these bytes and the refresh is skipped.
            mvarExists = value
            Dim MyNetwork As clsZWNetwork_V3dot0 = Globals.DM.Network_Get(Me.HomeIDRaw)
            If MyNetwork Is Nothing Then Exit Property

            'Make sure the node list is clean
            MyNetwork.UpdateNodeList()
            Dim N As Integer = MyNetwork.NodeCount

        End Set
        Get
            Return mvarExists

        End Get
    End Property

    Private mvarCCVersions As Hashtable

    ''' <summary>
    ''' Default indexer keyed by command class. Reads return -1 for every class and assigned values
    ''' are dropped.
    ''' </summary>
    Default Friend Property CCVersion(ByVal CC As Zensys.ZWave.CommandClasses.Types) As Short
        Set(ByVal value As Short)
            Exit Property
        End Set
        Get
            Return -1
        End Get
    End Property


End Class

''' <summary>
''' Holds small helper types for Z-Wave node handling: plain records, bit-flag decoders, report
''' parsers and thread wrappers. clsControllerCaps and clsControllerSupports must be loaded with
''' bytes first and are queried afterwards, answering Unknown or False until then.
''' clsCommandClassUse is a fixed table, filled in its constructor, that gives each command class
''' number a set of use flags and a version. clsLast_Working_Route and clsMETER_SUPPORTED parse
''' report byte arrays into properties and ignore arrays that are too short.
''' clsSmallProcInterfaceReassign runs one clsZwave call on its own thread, clsZWave_Optimize binds
''' a clsZwave object so network optimizing starts from a parameterless call, and clsGetZWaveAPI
''' resolves a device reference or node and home ID to a ZWaveAPI, falling back to the network's
''' main interface.
''' </summary>
Friend Class clsSimpleAVCommandRec

    Public CommandNo As Int32
    Public Label As String = ""
    Public Description As String = ""

End Class

''' <summary>
''' Plain data holder with one scene number and three key bytes; the Serializable attribute lets it
''' be persisted with .NET binary serialization along with any object that holds it.
''' </summary>
<Serializable> Class clsCentralSceneKeys
    Public SceneNumber As Byte
    Public Supported_Keys_1 As Byte
    Public Supported_Keys_2 As Byte
    Public Supported_Keys_3 As Byte
End Class

''' <summary>
''' Wraps one capability byte whose bits are tested against ControllerCapabilities flags, with a
''' separate flag that tells "all bits clear" apart from "never set".
''' </summary>
Friend Class clsControllerCaps
    Private mvarCap As Byte
    ''' <summary>
    ''' Stays False until SetValue runs, so Has and AllCaps can answer Unknown or an empty list
    ''' instead of reading a zero byte as "no capabilities".
    ''' </summary>
    Private mvarCapSet As Boolean = False
    Friend ReadOnly Property CapsSet() As Boolean
        Get
            Return mvarCapSet
        End Get
    End Property
    ''' <summary>
    ''' Returns the object to the never-set state, so later Has queries give Unknown until SetValue
    ''' is called again.
    ''' </summary>
    Friend Sub Reset()
        mvarCap = 0
        mvarCapSet = False
    End Sub
    ''' <summary>
    ''' Storing any byte, zero included, marks the capabilities as known.
    ''' </summary>
    Friend WriteOnly Property SetValue() As Byte
        Set(ByVal Value As Byte)
            mvarCap = Value
            mvarCapSet = True
        End Set
    End Property
    Friend Enum CapResult As Int32
        Yes
        No
        Unknown
    End Enum
    ''' <summary>
    ''' Default property, so callers can write caps(flag). A flag counts as present only when all of
    ''' its bits are set in the stored byte; a flag value of zero therefore always gives Yes once a
    ''' value is set.
    ''' </summary>
    Default Friend ReadOnly Property Has(ByVal What As Zensys.ZWave.Enums.ControllerCapabilities) As CapResult
        Get
            If Not (mvarCapSet) Then Return CapResult.Unknown
            If (Me.mvarCap And What) = What Then Return CapResult.Yes
            Return CapResult.No
        End Get
    End Property
    ''' <summary>
    ''' Walks every member of ControllerCapabilities and keeps those that Has reports as Yes. It
    ''' returns an empty list both when no value was set and when no flag matches, so callers that
    ''' must tell these apart should check CapsSet.
    ''' </summary>
    Friend Function AllCaps() As List(Of Zensys.ZWave.Enums.ControllerCapabilities)
        Dim Caps As New List(Of Zensys.ZWave.Enums.ControllerCapabilities)
        If Not (mvarCapSet) Then Return Caps
        For Each cap As Zensys.ZWave.Enums.ControllerCapabilities In [Enum].GetValues(GetType(Zensys.ZWave.Enums.ControllerCapabilities))
            If Me.Has(cap) = CapResult.Yes Then Caps.Add(cap)
        Next
        Return Caps
    End Function
    Public Sub New()
        mvarCapSet = False
    End Sub
End Class
''' <summary>
''' Treats a byte array as a bitmap of FUNC numbers, where function n is bit (n-1) counted from the
''' low bit of byte 0 upward.
''' </summary>
Friend Class clsControllerSupports
    ''' <summary>
    ''' Holds the caller's array itself, not a copy, so later changes made by the caller to that
    ''' array show up in Supports.
    ''' </summary>
    Private DataBytes() As Byte

    ''' <summary>
    ''' True once BytesInput has accepted a non-empty array.
    ''' </summary>
    Friend ReadOnly Property Loaded() As Boolean
        Get
            If DataBytes Is Nothing Then Return False
            If DataBytes.Length < 1 Then Return False
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Rejects Nothing and empty arrays and returns False for them, leaving any previously stored
    ''' bitmap in place.
    ''' </summary>
    Friend Function BytesInput(ByVal BIn() As Byte) As Boolean
        If BIn Is Nothing Then Return False
        If BIn.Length < 1 Then Return False
        DataBytes = BIn
        Return True
    End Function

    ''' <summary>
    ''' Example: function 1 gives BitIndex 0, byte 0 and mask &amp;H01; function 8 gives BitIndex 7,
    ''' still byte 0, mask &amp;H80; function 9 moves on to byte 1, mask &amp;H01.
    ''' </summary>
    Friend Function Supports(ByVal Func As Zensys.ZWave.Enums.FUNC) As Boolean
        ' Function 0 has no bit in the bitmap, so it is always reported as unsupported.
        If CInt(Func) = 0 Then Return False
        Dim Bytex As Int32
        Dim BitX As Int32
        Dim BitMask As Byte
        ' Function numbers start at 1, so BitIndex is the zero-based position across the whole array.
        ' For example, function 10 gives BitIndex 9, which selects byte 1 with remainder 1.
        Dim BitIndex As Int32 = CInt(Func) - 1
        Try
            ' BitIndex / 8 is a floating-point division; Fix truncates it toward zero to get the
            ' whole byte index.
            Bytex = vblib.Fix(BitIndex / 8)
        Catch ex As Exception
            Bytex = -1
        End Try
        If Bytex < 0 Then Return False
        'The original code says the byte starts at 1, but it appears by testing that it 0 based i.e., the first byte is index 0, offset 0.
        BitX = Bytex * 8
        ' Subtracting the start bit of the chosen byte leaves the bit position inside it, always 0
        ' to 7, so the shift below fits in a Byte.
        BitX = BitIndex - BitX
        BitMask = CByte(1 << BitX)
        ' A function number beyond the end of the stored array is reported as unsupported rather
        ' than read out of range.
        If Bytex > DataBytes.Length - 1 Then Return False
        If (DataBytes(Bytex) And BitMask) > 0 Then Return True
        Return False

    End Function

End Class
''' <summary>
''' Fixed lookup table indexed by command class number: one array of CCUseType flags and one of
''' versions, both filled in the constructor and never changed afterwards.
''' </summary>
Friend Class clsCommandClassUse

#Region "Public Properties"

#Region "Property: Version - By Class"
    ''' <summary>
    ''' Default property, so callers can write use(cc) to get the version. Classes the constructor
    ''' does not list return 0.
    ''' </summary>
    Default Public ReadOnly Property Version(ByVal CC As Zensys.ZWave.CommandClasses.Types) As Byte
        Get
            Return mvarVersion(CC)
        End Get
    End Property
#End Region

#Region "Property: Report Buffer - By Class"
    ''' <summary>
    ''' Each Is* property masks one CCUseType bit; the Try turns an index outside the 0 to 256 range
    ''' into False.
    ''' </summary>
    Public ReadOnly Property IsDevice(ByVal CC As Zensys.ZWave.CommandClasses.Types) As Boolean
        Get
            Try
                Return (mvarData(CC) And CCUseType.Device) > 0
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    Public ReadOnly Property IsReportQ(ByVal CC As Zensys.ZWave.CommandClasses.Types) As Boolean
        Get
            Try
                Return (mvarData(CC) And CCUseType.ReportBuf) > 0
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property
#End Region

#Region "Property: Node Change Event - By Class"
    Public ReadOnly Property IsNodeChangeEvent(ByVal CC As Zensys.ZWave.CommandClasses.Types) As Boolean
        Get
            Try
                Return (mvarData(CC) And CCUseType.NodeChangeEvent) > 0
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property
#End Region

#Region "Supported (Reported) Flags"
    Public ReadOnly Property IsSupported(ByVal CC As Zensys.ZWave.CommandClasses.Types) As Boolean
        Get
            Try
                Return (mvarData(CC) And CCUseType.Supported) > 0
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Builds a list of every enumerated command class whose Supported bit is set, in enum order.
    ''' </summary>
    Public ReadOnly Property GetSupported() As List(Of Byte)
        Get
            Dim Resp As New List(Of Byte)
            For Each cc As Zensys.ZWave.CommandClasses.Types In [Enum].GetValues(GetType(Zensys.ZWave.CommandClasses.Types))
                ' Class 0 is left out even though the constructor sets its Supported flag.
                If CType(cc, Byte) = 0 Then Continue For
                ' The Contains check keeps one entry per numeric value, since several enum names
                ' may share a value; cc is widened to Byte when added.
                If Me.IsSupported(cc) Then If Not Resp.Contains(cc) Then Resp.Add(cc)
            Next
            Return Resp
        End Get
    End Property
#End Region

#Region "Controlled Flags"
    Public ReadOnly Property IsControlled(ByVal CC As Zensys.ZWave.CommandClasses.Types) As Boolean
        Get
            Try
                Return (mvarData(CC) And CCUseType.Controlled) > 0
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Same walk as GetSupported, but on the Controlled bit.
    ''' </summary>
    Public ReadOnly Property GetControlled() As List(Of Byte)
        Get
            Dim Resp As New List(Of Byte)
            For Each cc As Zensys.ZWave.CommandClasses.Types In [Enum].GetValues(GetType(Zensys.ZWave.CommandClasses.Types))
                If CType(cc, Byte) = 0 Then Continue For
                If Me.IsControlled(cc) Then If Not Resp.Contains(cc) Then Resp.Add(cc)
            Next
            Return Resp
        End Get
    End Property
#End Region

#End Region

    ''' <summary>
    ''' Single-bit values that are added together to form each class's entry; since each bit is used
    ''' at most once per entry, the sums behave as bitwise Or.
    ''' </summary>
    Public Enum CCUseType As Int32
        ReportBuf = 1
        Device = 2
        NodeChangeEvent = 4
        Supported = 8
        Controlled = 16
    End Enum

    ''' <summary>
    ''' Arrays declared with upper bound 256 have 257 slots (0 to 256), enough for every byte-valued
    ''' class number.
    ''' </summary>
    Private mvarData(256) As UInt16
    Private mvarVersion(256) As Byte
    ''' <summary>
    ''' Example: class 133 gets 1 + 8 + 16 = 25, so IsReportQ, IsSupported and IsControlled are True
    ''' and IsDevice and IsNodeChangeEvent are False; its version is 2.
    ''' </summary>
    Public Sub New()
        mvarData(34) = CCUseType.Device + CCUseType.NodeChangeEvent + CCUseType.Supported
        mvarVersion(34) = 1
        mvarData(133) = CCUseType.ReportBuf + CCUseType.Supported + CCUseType.Controlled
        mvarVersion(133) = 2
        mvarData(155) = CCUseType.ReportBuf
        mvarVersion(155) = 0
        mvarData(89) = CCUseType.ReportBuf + CCUseType.Supported + CCUseType.Controlled
        mvarVersion(89) = 2
        mvarData(102) = CCUseType.ReportBuf + CCUseType.Device + CCUseType.NodeChangeEvent + CCUseType.Controlled
        mvarVersion(102) = 1
        mvarData(32) = CCUseType.ReportBuf + CCUseType.NodeChangeEvent + CCUseType.Supported + CCUseType.Controlled
        mvarVersion(32) = 1
        mvarData(80) = CCUseType.Device
        mvarVersion(80) = 1
        mvarData(128) = CCUseType.ReportBuf + CCUseType.Device + CCUseType.NodeChangeEvent + CCUseType.Controlled
        mvarVersion(128) = 1
        mvarData(91) = CCUseType.ReportBuf + CCUseType.Device + CCUseType.Controlled
        mvarVersion(91) = 2
        mvarData(51) = CCUseType.ReportBuf + CCUseType.Device + CCUseType.NodeChangeEvent + CCUseType.Controlled
        mvarVersion(51) = 1
        mvarData(70) = CCUseType.ReportBuf + CCUseType.Device + CCUseType.NodeChangeEvent + CCUseType.Controlled
        mvarVersion(70) = 1
        mvarData(129) = CCUseType.ReportBuf + CCUseType.Controlled
        mvarVersion(129) = 1
        mvarData(112) = CCUseType.ReportBuf + CCUseType.Controlled
        mvarVersion(112) = 1
        mvarData(33) = CCUseType.ReportBuf + CCUseType.Supported + CCUseType.Controlled
        mvarVersion(33) = 1
        mvarData(86) = CCUseType.ReportBuf + CCUseType.Supported + CCUseType.Controlled
        mvarVersion(86) = 1
        mvarData(90) = CCUseType.Supported + CCUseType.Controlled
        mvarVersion(90) = 1
        mvarData(98) = CCUseType.ReportBuf + CCUseType.Device + CCUseType.NodeChangeEvent + CCUseType.Controlled
        mvarVersion(98) = 1
        mvarData(76) = CCUseType.ReportBuf + CCUseType.Device + CCUseType.NodeChangeEvent + CCUseType.Controlled
        mvarVersion(76) = 1
        mvarData(122) = CCUseType.ReportBuf + CCUseType.Controlled
        mvarVersion(122) = 2
        mvarData(130) = CCUseType.NodeChangeEvent + CCUseType.Controlled
        mvarVersion(130) = 1
        mvarData(135) = CCUseType.ReportBuf + CCUseType.Controlled
        mvarVersion(135) = 1
        mvarData(118) = CCUseType.Device + CCUseType.NodeChangeEvent + CCUseType.Controlled
        mvarVersion(118) = 1
        mvarData(145) = CCUseType.ReportBuf + CCUseType.Controlled
        mvarVersion(145) = 1
        mvarData(114) = CCUseType.ReportBuf + CCUseType.Supported + CCUseType.Controlled
        mvarVersion(114) = 1
        mvarData(50) = CCUseType.ReportBuf + CCUseType.Device + CCUseType.NodeChangeEvent + CCUseType.Controlled
        mvarVersion(50) = 4
        mvarData(53) = CCUseType.ReportBuf + CCUseType.Device + CCUseType.NodeChangeEvent + CCUseType.Controlled
        mvarVersion(53) = 1
        ' Class 81 is written out as zero flags and version 0, which is the same result as leaving
        ' it out.
        mvarData(81) = 0
        mvarVersion(81) = 0
        mvarData(96) = CCUseType.ReportBuf + CCUseType.Controlled
        mvarVersion(96) = 4
        mvarData(142) = CCUseType.ReportBuf + CCUseType.Supported + CCUseType.Controlled
        mvarVersion(142) = 2
        mvarData(143) = CCUseType.ReportBuf + CCUseType.Controlled
        mvarVersion(143) = 1
        mvarData(96) = CCUseType.ReportBuf + CCUseType.Controlled
        mvarVersion(96) = 2
        mvarData(0) = CCUseType.ReportBuf + CCUseType.Supported + CCUseType.Controlled
        mvarVersion(0) = 1
        mvarData(119) = CCUseType.ReportBuf + CCUseType.Controlled
        mvarVersion(119) = 1
        mvarData(113) = CCUseType.ReportBuf + CCUseType.Device + CCUseType.NodeChangeEvent + CCUseType.Controlled
        mvarVersion(113) = 5
        mvarData(115) = CCUseType.ReportBuf + CCUseType.Supported + CCUseType.Controlled
        mvarVersion(115) = 1
        mvarData(117) = CCUseType.ReportBuf + CCUseType.Controlled
        mvarVersion(117) = 1
        mvarData(43) = CCUseType.NodeChangeEvent + CCUseType.Controlled
        mvarVersion(43) = 1
        mvarData(44) = CCUseType.ReportBuf + CCUseType.NodeChangeEvent + CCUseType.Controlled
        mvarVersion(44) = 1
        mvarData(45) = CCUseType.ReportBuf + CCUseType.Device + CCUseType.NodeChangeEvent + CCUseType.Controlled
        mvarVersion(45) = 1
        mvarData(146) = CCUseType.ReportBuf + CCUseType.Controlled
        mvarVersion(146) = 1
        mvarData(152) = CCUseType.ReportBuf + CCUseType.Supported + CCUseType.Controlled
        mvarVersion(152) = 1
        mvarData(156) = CCUseType.ReportBuf + CCUseType.Device + CCUseType.NodeChangeEvent + CCUseType.Controlled
        mvarVersion(156) = 1
        mvarData(48) = CCUseType.ReportBuf + CCUseType.Device + CCUseType.NodeChangeEvent + CCUseType.Controlled
        mvarVersion(48) = 2
        mvarData(49) = CCUseType.ReportBuf + CCUseType.Device + CCUseType.NodeChangeEvent + CCUseType.Controlled
        mvarVersion(49) = 7
        mvarData(148) = CCUseType.ReportBuf + CCUseType.Device + CCUseType.Controlled
        mvarVersion(148) = 4
        mvarData(39) = CCUseType.ReportBuf + CCUseType.Controlled
        mvarVersion(39) = 1
        mvarData(37) = CCUseType.ReportBuf + CCUseType.Device + CCUseType.NodeChangeEvent + CCUseType.Controlled
        mvarVersion(37) = 1
        mvarData(51) = CCUseType.ReportBuf + CCUseType.Device + CCUseType.Controlled
        mvarVersion(51) = 1
        mvarData(38) = CCUseType.ReportBuf + CCUseType.Device + CCUseType.NodeChangeEvent + CCUseType.Controlled
        mvarVersion(38) = 3
        mvarData(68) = CCUseType.ReportBuf + CCUseType.Device + CCUseType.NodeChangeEvent + CCUseType.Controlled
        mvarVersion(68) = 4
        mvarData(69) = CCUseType.ReportBuf + CCUseType.Device + CCUseType.NodeChangeEvent + CCUseType.Controlled
        mvarVersion(69) = 2
        mvarData(64) = CCUseType.ReportBuf + CCUseType.Device + CCUseType.NodeChangeEvent + CCUseType.Controlled
        mvarVersion(64) = 2
        mvarData(66) = CCUseType.ReportBuf + CCUseType.Device + CCUseType.NodeChangeEvent + CCUseType.Controlled
        mvarVersion(66) = 1
        mvarData(71) = CCUseType.ReportBuf + CCUseType.Device + CCUseType.NodeChangeEvent + CCUseType.Controlled
        mvarVersion(71) = 1
        mvarData(67) = CCUseType.ReportBuf + CCUseType.Device + CCUseType.NodeChangeEvent + CCUseType.Controlled
        mvarVersion(67) = 2
        mvarData(138) = CCUseType.ReportBuf + CCUseType.Controlled
        mvarVersion(138) = 2
        mvarData(139) = CCUseType.ReportBuf + CCUseType.Controlled
        mvarVersion(139) = 1
        mvarData(99) = CCUseType.ReportBuf + CCUseType.Controlled
        mvarVersion(99) = 1
        mvarData(134) = CCUseType.ReportBuf + CCUseType.Supported + CCUseType.Controlled
        mvarVersion(134) = 2
        mvarData(132) = CCUseType.ReportBuf + CCUseType.Controlled
        mvarVersion(132) = 2
        mvarData(94) = CCUseType.ReportBuf + CCUseType.Supported + CCUseType.Controlled
        mvarVersion(94) = 2
        mvarData(107) = CCUseType.ReportBuf + CCUseType.Device + CCUseType.Supported + CCUseType.Controlled
        mvarVersion(107) = 1
    End Sub
End Class

''' <summary>
''' Runs one notification-enable call for a single device on a background thread; the caller starts
''' it and then polls Running and Result.
''' </summary>
Friend Class clsSmallProcInterfaceReassign

    Private mvarZD As clsZWaveDevice = Nothing
    Private mvargZWave As clsZwave = Nothing

    ''' <summary>
    ''' Replaced on each Start, so only the most recent thread is tracked by Running.
    ''' </summary>
    Private ProcThread As Threading.Thread = Nothing
    Private mvarNameNode As String = ""
    Private mvarResult As Boolean = False

    ''' <summary>
    ''' False before Start, after a failed Start, and once the thread has finished.
    ''' </summary>
    Friend ReadOnly Property Running As Boolean
        Get
            If ProcThread Is Nothing Then Return False
            If Not (ProcThread.IsAlive) Then Return False
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Stays False while the thread is running, so it is only meaningful once Running has turned
    ''' False.
    ''' </summary>
    Friend ReadOnly Property Result As Boolean
        Get
            Return mvarResult
        End Get
    End Property

    ''' <summary>
    ''' Both arguments must be non-null; the display name is built here, once, and is used both for
    ''' the thread name and in error messages.
    ''' </summary>
    Public Sub New(ByRef zd As clsZWaveDevice, ByRef gZW As clsZwave)
        If zd Is Nothing Then Throw New Exception("The Z-Wave device provided to the interface reassign object is null.")
        If gZW Is Nothing Then Throw New Exception("The Z-Wave management class object provided to the interface reassign object is null.")
        mvarNameNode = Util.DeviceName(zd) & " (Node " & zd.Node_ID.ToString & ")"

        mvarZD = zd
        mvargZWave = gZW
    End Sub

    ''' <summary>
    ''' If creating or starting the thread throws, the exception is swallowed and ProcThread is
    ''' cleared, so Running reports False and Result keeps its previous value.
    ''' </summary>
    Friend Sub Start()
        Try
            ProcThread = New Threading.Thread(AddressOf TheProc)
            ProcThread.Name = "Node_Reassign_" & mvarNameNode
            ProcThread.Start()
        Catch ex As Exception
            ProcThread = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Thread body: Result becomes True only if the call returns without throwing; any exception is
    ''' logged with the node's name and sets Result to False.
    ''' </summary>
    Private Sub TheProc()

        Dim Res As ControllerFunction

        Try
            Res = Nothing
            mvargZWave.Devices_94_EnableNotifications(mvarZD, 3, True, Res)
            mvarResult = True
        Catch ex As Exception
            Dim msg As String = "Failed to re-assign controller interface for " & mvarNameNode & ": " & ex.Message
            Res = Nothing
            Util.LogError(msg, Res, "")
            mvarResult = False
        End Try

    End Sub

End Class

''' <summary>
''' Parses a stored route record of at least 7 bytes: node ID in byte 0, up to four route bytes in
''' bytes 2 to 5, and route speed in the low 3 bits of byte 6.
''' </summary>
<Serializable> Class clsLast_Working_Route

    Private mvarData() As Byte = Nothing
    Private mvarDataSet As Boolean = False

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Arrays shorter than 7 bytes, or Nothing, are ignored without error and leave any previous
    ''' data in place; an accepted array is kept by reference.
    ''' </summary>
    Public Sub SetData(ByVal Data() As Byte)
        If Data Is Nothing Then Exit Sub
        If Data.Length < 7 Then Exit Sub
        mvarDataSet = True
        mvarData = Data
    End Sub

    ''' <summary>
    ''' Returns 0 whenever no valid record is held.
    ''' </summary>
    Public ReadOnly Property NodeID() As Byte
        Get
            Try
                If Not (mvarDataSet) Then Return 0
                If mvarData Is Nothing Then Return 0
                If mvarData.Length < 7 Then Return 0
                Return mvarData(0)
            Catch ex As Exception
                Return 0
            End Try
        End Get
    End Property

    Public ReadOnly Property RouteSpeed() As ZW_ConstantsEnums.LWR_Route_Speed
        Get
            ' With no valid record this returns 255 cast to the speed enum, a value outside the 0
            ' to 7 range a real record can give.
            If Not (mvarDataSet) Then Return 255
            If mvarData Is Nothing Then Return 255
            If mvarData.Length < 7 Then Return 255
            ' Example: a byte 6 of &H0B keeps only the low bits, giving speed 3.
            Return CType(mvarData(6) And 7, ZW_ConstantsEnums.LWR_Route_Speed)
        End Get
    End Property

    ''' <summary>
    ''' Returns route bytes up to and including the first zero. Example: bytes 2 to 5 of 7, 12, 0, 9
    ''' give {7, 12, 0}; with no zero all four are returned.
    ''' </summary>
    Public ReadOnly Property RouteList() As Byte()
        Get
            If Not (mvarDataSet) Then Return Nothing
            If mvarData Is Nothing Then Return Nothing
            If mvarData.Length < 7 Then Return Nothing
            Dim myList As New List(Of Byte)
            For ByteX As Int32 = 2 To 5
                myList.Add(mvarData(ByteX))
                If mvarData(ByteX) = 0 Then Exit For
            Next
            Return myList.ToArray
        End Get
    End Property

    Public ReadOnly Property Direct() As Boolean
        Get
            If Not (mvarDataSet) Then Return False
            If mvarData Is Nothing Then Return False
            If mvarData.Length < 7 Then Return False
            ' A zero in the first route slot means no repeaters were used, which is what Direct
            ' reports.
            If mvarData(2) = 0 Then Return True
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Applies the same three checks as the other properties, so True here means they will read
    ''' real data.
    ''' </summary>
    Public ReadOnly Property GotData() As Boolean
        Get
            If Not (mvarDataSet) Then Return False
            If mvarData Is Nothing Then Return False
            If mvarData.Length < 7 Then Return False
            Return True
        End Get
    End Property
End Class
''' <summary>
''' Holds a clsZwave object and result holder so that a full-network optimize can be started through
''' a parameterless method, such as a thread start routine.
''' </summary>
Friend Class clsZWave_Optimize

    Private mvarRes As ControllerFunction = Nothing

#Region "Code to run the full-optimize in a thread."

    Private mvargZWave As clsZwave = Nothing

    ''' <summary>
    ''' Passes mode 0 to Optimize_All_Nodes_Real; the other method differs only by passing mode 1.
    ''' </summary>
    Friend Sub Optimize_All_Nodes_Full()
        mvargZWave.Optimize_All_Nodes_Real(0, mvarRes, True)
    End Sub

    Friend Sub Optimize_All_Nodes_NoARR()
        mvargZWave.Optimize_All_Nodes_Real(1, mvarRes, True)
    End Sub

#End Region

#Region "New"
    ''' <summary>
    ''' Only the clsZwave argument is checked; Res may be Nothing and is passed as is to every
    ''' optimize call.
    ''' </summary>
    Public Sub New(ByRef gZWave As clsZwave, ByRef Res As ControllerFunction)
        If gZWave Is Nothing Then Throw New Exception("New instances of the clsZWave_Optimize class are required to be passed a valid clsZWave object.")
        mvarRes = Res
        mvargZWave = gZWave
    End Sub
#End Region

End Class
''' <summary>
''' Resolves which ZWaveAPI interface should be used to talk to a given device or node.
''' </summary>
Friend Class clsGetZWaveAPI

    ''' <summary>
    ''' Device references below 1 and references not found by the device manager both give Nothing.
    ''' </summary>
    Public Function GetIF(ByVal dvRef As Int32) As ZWaveAPI
        If dvRef < 1 Then Return Nothing
        Dim ZD As clsZWaveDevice = Nothing
        ZD = Globals.DM.Device_Get(dvRef)
        If ZD Is Nothing Then Return Nothing
        Return ZD.API(Nothing)
    End Function

    ''' <summary>
    ''' Nothing means the node number is invalid or no network could be found; once a network is
    ''' found, the answer falls back to that network's main interface whenever a per-node interface
    ''' is unavailable.
    ''' </summary>
    Public Function GetIF(ByVal Node As Byte, ByVal HomeID As String) As ZWaveAPI

        If ZWave_Utils.InvalidNode(Node) Then Return Nothing
        ' Nothing is treated like a blank home ID.
        If HomeID Is Nothing Then HomeID = ""

        Dim ZN As clsZWNetwork_V3dot0 = Nothing

        ' A blank home ID is accepted only when exactly one network exists; with zero or several
        ' networks, ZN stays Nothing and the call returns Nothing.
        If HomeID.Trim = "" Then
            If Globals.DM.Network_Count = 1 Then ZN = Globals.DM.Network_Get_One()
        Else
            ' Home IDs are trimmed and upper-cased before lookup, so " abcd1234 " and "ABCD1234"
            ' find the same network.
            ZN = Globals.DM.Network_Get_30(HomeID.Trim.ToUpper)
        End If

        If ZN Is Nothing Then Return Nothing

        ' The network's default property maps a node to the interface instance that reaches it.
        Dim DevInst As Byte = ZN(Node)

        ' An instance of 0, 254 or one that fails the node check is not used for a per-interface
        ' lookup; the network's own main interface is returned instead.
        If DevInst = 0 Or CInt(DevInst) = 254 Or ZWave_Utils.InvalidNode(DevInst) Then
            If ZN.gZWave Is Nothing Then Return Nothing
            Return ZN.gZWave.ZWMain
        End If

        Dim ZS As clsZWDataManager.clsZWStuff = Nothing

        ZS = ZN.GetStuff
        If ZS Is Nothing Then Return Nothing

        If ZS.gZWave Is Nothing Then Return Nothing

        Dim Res As ZWaveAPI = Nothing
        ' An interface that is missing, or present but not fully initialised, is not returned; the
        ' main interface from the same data set is used in its place.
        Res = ZS.IFace_Get(DevInst, True)
        If Res Is Nothing Then Return ZS.gZWave.ZWMain

        If Not (Res.InitFull) Then Return ZS.gZWave.ZWMain

        Return Res

    End Function

End Class
''' <summary>
''' Decodes the two-byte supported frame of a meter report and then answers, per scale, whether the
''' meter supports it and whether its value is accumulated or instant.
''' </summary>
<Serializable> Class clsMETER_SUPPORTED

#Region "Private variables and constants"
    Private _populated As Boolean
    ''' <summary>
    ''' Set only by the VersionGT2 setter.
    ''' </summary>
    Private mvarVerSet As Boolean = False
    Private _VerGT2 As Boolean = False
    ''' <summary>
    ''' Starts as a two-byte buffer that a longer input is copied into; a two-byte input replaces it
    ''' with a clone of that input.
    ''' </summary>
    Private _frame2 As Byte() = New Byte(1) {}
    Private _Scale_Supported As Byte
    Private _Version As Byte = 0
    Private _Reset_Supported As ZW_ConstantsEnums.ZW_METER_RESET_SUPPORTED = ZW_ConstantsEnums.ZW_METER_RESET_SUPPORTED.UNKNOWN
    Private _Meter_Type As ZW_ConstantsEnums.METER_REPORT_METER_TYPE = 0
#End Region

#Region "Constructors"
    Public Sub New()
        _populated = False
    End Sub
#End Region

#Region "Public methods and properties"

#Region "Populated property"
    Public ReadOnly Property Populated() As Boolean
        Get
            Return _populated
        End Get
    End Property
#End Region

#Region "VersionGT2 property"

    ''' <summary>
    ''' Setting this property, whatever the value, also records that it has been set.
    ''' </summary>
    Public Property VersionGT2() As Boolean
        Get
            Return _VerGT2
        End Get
        Set(ByVal value As Boolean)
            _VerGT2 = value
            mvarVerSet = True
        End Set
    End Property

#End Region

#Region "Populate Method"
    ''' <summary>
    ''' This method populates the state of the corresponding meter state properties. 
    ''' </summary>
    ''' <param name="Version">The version of the meter command class.</param>
    ''' <param name="value">(supported frame) from the report where:
    ''' bits 0-4 = Meter Type
    ''' bit 5-6 = reserved
    ''' bit 7 = meter reset supported.
    ''' byte #2:
    ''' if Version is 1: bits 3-4 = scale supported
    ''' if Version is 2: bits 0-3 = scale supported
    ''' if Version is > 2: the whole byte = Scale Supported
    ''' </param>
    Default Public WriteOnly Property Populate(ByVal Version As Byte) As Byte()
        Set(ByVal value As Byte())
            Dim Res As ControllerFunction
            ' Usage is meter(version) = bytes. Nothing and arrays shorter than 2 bytes are logged
            ' and ignored, leaving all earlier state unchanged.
            If value Is Nothing Then
                Res = Nothing
                Util.LogDebug("METER SUPPORTED class populate was passed an empty array.", Res, "")
                Exit Property
            End If

            If value.Length < 2 Then
                Res = Nothing
                Util.LogDebug("METER SUPPORTED class populate was passed an invalid length (" & value.Length.ToString & ") array.", Res, "")
                Exit Property
            End If

            ' The version is stored before parsing, so even when parsing then throws,
            ' Scale_Supported already uses the new version while the other fields keep their
            ' earlier values.
            _Version = Version
            Try
                ' A 2-byte array is copied to become the frame. A longer array is read
                ' from offset 2, so it needs at least 4 bytes. A 3-byte array makes Array.Copy
                ' throw, which the Catch only logs.
                If value.Length = 2 Then
                    _frame2 = CType(value.Clone(), Byte())
                Else
                    Array.Copy(value, 2, _frame2, 0, 2)
                End If
                ' Example: a first byte of &H81 gives meter type &H81 And &H1F = 1 and, below,
                ' reset supported YES.
                _Meter_Type = CType(CByte(_frame2(0) And &H1F), ZW_ConstantsEnums.METER_REPORT_METER_TYPE)
                ' A meter type number the enum does not define is stored as 0, so the Select
                ' blocks in Scale_Supported fall to their default case.
                If Not [Enum].IsDefined(GetType(ZW_ConstantsEnums.METER_REPORT_METER_TYPE), _Meter_Type) Then _Meter_Type = 0

                If (_frame2(0) And &H80) <> 0 Then
                    _Reset_Supported = ZW_ConstantsEnums.ZW_METER_RESET_SUPPORTED.YES
                Else
                    _Reset_Supported = ZW_ConstantsEnums.ZW_METER_RESET_SUPPORTED.NO
                End If

                ' Example with a second byte of &H2D (binary 00101101): version 3 keeps &H2D,
                ' version 2 keeps the low nibble &H0D, version 1 keeps bits 3 and 4, giving 1.
                If _Version > 2 Then
                    _Scale_Supported = _frame2(1)
                Else
                    If Version = 1 Then
                        _Scale_Supported = CType(((_frame2(1) >> 3) And &H3UI), Byte)
                    Else
                        _Scale_Supported = CType((_frame2(1) And &HFUI), Byte)
                    End If
                End If
                ' Only reached when parsing finished, so Populated stays False, or keeps an
                ' earlier True, after an exception.
                _populated = True
            Catch ex As Exception
                Res = Nothing
                Util.LogError("Exception populating METER SUPPORTED class: " & ex.Message, Res, "")
                Res = Nothing
                Util.LogDebug("Exception populating METER SUPPORTED class: " & ex.Message, Res, "")
            End Try
        End Set
    End Property

#End Region

#Region "Reset_Supported property"
    ''' <summary>
    ''' Reads as UNKNOWN until a Populate has succeeded.
    ''' </summary>
    Public ReadOnly Property Reset_Supported() As ZW_ConstantsEnums.ZW_METER_RESET_SUPPORTED
        Get
            If Not _populated Then Return ZW_ConstantsEnums.ZW_METER_RESET_SUPPORTED.UNKNOWN
            Return _Reset_Supported
        End Get
    End Property
#End Region

#Region "Meter_Type property"
    ''' <summary>
    ''' Reads as 0 until a Populate has succeeded.
    ''' </summary>
    Public ReadOnly Property Meter_Type() As ZW_ConstantsEnums.METER_REPORT_METER_TYPE
        Get
            If Not _populated Then Return 0
            Return _Meter_Type
        End Get
    End Property
#End Region

#Region "Scale_Supported property"
    ''' <summary>
    ''' Answers from the stored version, meter type and scale field without checking Populated;
    ''' before any Populate the version is 0, so the bit-mask branch runs against a meter type of 0.
    ''' </summary>
    Public ReadOnly Property Scale_Supported(ByVal Scale As Byte) As ZW_ConstantsEnums.ZW_METER_SCALE_SUPPORTED_VALUES
        Get
            ' Version 1 holds a single scale number rather than a bitmask, so it is compared, not
            ' masked.
            If _Version = 1 Then
                Select Case _Meter_Type
                    Case ZW_ConstantsEnums.METER_REPORT_METER_TYPE.Electric_meter
                        ' For electric and gas meters in version 1, the Scale argument is not
                        ' examined: any scale counts as ACCUMULATED when the stored field is 0 and
                        ' as unsupported otherwise.
                        If _Scale_Supported = 0 Then Return ZW_ConstantsEnums.ZW_METER_SCALE_SUPPORTED_VALUES.ACCUMULATED
                    Case ZW_ConstantsEnums.METER_REPORT_METER_TYPE.Gas_meter
                        If _Scale_Supported = 0 Then Return ZW_ConstantsEnums.ZW_METER_SCALE_SUPPORTED_VALUES.ACCUMULATED
                    Case ZW_ConstantsEnums.METER_REPORT_METER_TYPE.Water_meter
                        ' Water meters in version 1 compare the requested scale with the stored
                        ' number, so with a stored value of 1 only Scale 1 is ACCUMULATED.
                        Select Case Scale
                            Case 0
                                If _Scale_Supported = 0 Then Return ZW_ConstantsEnums.ZW_METER_SCALE_SUPPORTED_VALUES.ACCUMULATED
                            Case 1
                                If _Scale_Supported = 1 Then Return ZW_ConstantsEnums.ZW_METER_SCALE_SUPPORTED_VALUES.ACCUMULATED
                            Case 2
                                If _Scale_Supported = 2 Then Return ZW_ConstantsEnums.ZW_METER_SCALE_SUPPORTED_VALUES.ACCUMULATED
                        End Select
                End Select
                Return ZW_ConstantsEnums.ZW_METER_SCALE_SUPPORTED_VALUES.NOT_SUPPORTED
            Else
                Select Case _Meter_Type
                    Case ZW_ConstantsEnums.METER_REPORT_METER_TYPE.Electric_meter
                        ' A Scale that is not a member of the per-type bit enum is rejected before
                        ' any bit test.
                        If Not [Enum].IsDefined(GetType(ZW_ConstantsEnums.ZW_METER_SUPPORTED_SCALE_electric_bit), Scale) Then
                            Return ZW_ConstantsEnums.ZW_METER_SCALE_SUPPORTED_VALUES.NOT_SUPPORTED
                        End If
                        ' Example: a stored &H05 gives Scale 1 as ACCUMULATED, Scale 4 as INSTANT
                        ' and Scale 2 as NOT_SUPPORTED.
                        Select Case Scale
                            Case 1 'KVAH
                                If (_Scale_Supported And &H1UI) <> 0 Then Return ZW_ConstantsEnums.ZW_METER_SCALE_SUPPORTED_VALUES.ACCUMULATED
                                Return ZW_ConstantsEnums.ZW_METER_SCALE_SUPPORTED_VALUES.NOT_SUPPORTED
                            Case 2 'KVAR
                                If (_Scale_Supported And &H2UI) <> 0 Then Return ZW_ConstantsEnums.ZW_METER_SCALE_SUPPORTED_VALUES.ACCUMULATED
                                Return ZW_ConstantsEnums.ZW_METER_SCALE_SUPPORTED_VALUES.NOT_SUPPORTED
                            Case 4 'W
                                If (_Scale_Supported And &H4UI) <> 0 Then Return ZW_ConstantsEnums.ZW_METER_SCALE_SUPPORTED_VALUES.INSTANT
                                Return ZW_ConstantsEnums.ZW_METER_SCALE_SUPPORTED_VALUES.NOT_SUPPORTED

                            Case 8 'Phase Angle
                                If (_Scale_Supported And &H8) <> 0 Then Return ZW_ConstantsEnums.ZW_METER_SCALE_SUPPORTED_VALUES.ACCUMULATED
                                Return ZW_ConstantsEnums.ZW_METER_SCALE_SUPPORTED_VALUES.NOT_SUPPORTED

                            Case 16 'Power Factor
                                If (_Scale_Supported And &H10) <> 0 Then Return ZW_ConstantsEnums.ZW_METER_SCALE_SUPPORTED_VALUES.INSTANT
                                Return ZW_ConstantsEnums.ZW_METER_SCALE_SUPPORTED_VALUES.NOT_SUPPORTED

                            Case 32 'Voltage
                                If (_Scale_Supported And &H20) <> 0 Then Return ZW_ConstantsEnums.ZW_METER_SCALE_SUPPORTED_VALUES.INSTANT
                                Return ZW_ConstantsEnums.ZW_METER_SCALE_SUPPORTED_VALUES.NOT_SUPPORTED

                            Case 64 'Current
                                If (_Scale_Supported And &H40) <> 0 Then Return ZW_ConstantsEnums.ZW_METER_SCALE_SUPPORTED_VALUES.INSTANT
                                Return ZW_ConstantsEnums.ZW_METER_SCALE_SUPPORTED_VALUES.NOT_SUPPORTED

                            Case Else
                                Return ZW_ConstantsEnums.ZW_METER_SCALE_SUPPORTED_VALUES.NOT_SUPPORTED

                        End Select
                    Case ZW_ConstantsEnums.METER_REPORT_METER_TYPE.Gas_meter
                        If Not [Enum].IsDefined(GetType(ZW_ConstantsEnums.ZW_METER_SUPPORTED_SCALE_gas_bit), Scale) Then
                            Return ZW_ConstantsEnums.ZW_METER_SCALE_SUPPORTED_VALUES.NOT_SUPPORTED
                        End If
                        Select Case Scale
                            Case 2 'Standard M3
                                If (_Scale_Supported And &H2UI) <> 0 Then Return ZW_ConstantsEnums.ZW_METER_SCALE_SUPPORTED_VALUES.ACCUMULATED
                                Return ZW_ConstantsEnums.ZW_METER_SCALE_SUPPORTED_VALUES.NOT_SUPPORTED
                            Case 1 'M3
                                If (_Scale_Supported And &H1UI) <> 0 Then Return ZW_ConstantsEnums.ZW_METER_SCALE_SUPPORTED_VALUES.ACCUMULATED
                                Return ZW_ConstantsEnums.ZW_METER_SCALE_SUPPORTED_VALUES.NOT_SUPPORTED
                            Case 8 'M3/h
                                If (_Scale_Supported And &H8) <> 0 Then Return ZW_ConstantsEnums.ZW_METER_SCALE_SUPPORTED_VALUES.ACCUMULATED
                                Return ZW_ConstantsEnums.ZW_METER_SCALE_SUPPORTED_VALUES.NOT_SUPPORTED

                            Case Else
                                Return ZW_ConstantsEnums.ZW_METER_SCALE_SUPPORTED_VALUES.NOT_SUPPORTED

                        End Select
                    Case ZW_ConstantsEnums.METER_REPORT_METER_TYPE.Water_meter
                        If Not [Enum].IsDefined(GetType(ZW_ConstantsEnums.ZW_METER_SUPPORTED_SCALE_water_bit), Scale) Then
                            Return ZW_ConstantsEnums.ZW_METER_SCALE_SUPPORTED_VALUES.NOT_SUPPORTED
                        End If
                        Select Case Scale
                            Case 2 'Standard ft3
                                If (_Scale_Supported And &H2UI) <> 0 Then Return ZW_ConstantsEnums.ZW_METER_SCALE_SUPPORTED_VALUES.ACCUMULATED
                                Return ZW_ConstantsEnums.ZW_METER_SCALE_SUPPORTED_VALUES.NOT_SUPPORTED
                            Case 1 'M3
                                If (_Scale_Supported And &H1UI) <> 0 Then Return ZW_ConstantsEnums.ZW_METER_SCALE_SUPPORTED_VALUES.ACCUMULATED
                                Return ZW_ConstantsEnums.ZW_METER_SCALE_SUPPORTED_VALUES.NOT_SUPPORTED
                            Case 8 'GAL
                                If (_Scale_Supported And &H8) <> 0 Then Return ZW_ConstantsEnums.ZW_METER_SCALE_SUPPORTED_VALUES.ACCUMULATED
                                Return ZW_ConstantsEnums.ZW_METER_SCALE_SUPPORTED_VALUES.NOT_SUPPORTED
                            Case 4
                                If (_Scale_Supported And &H4UI) <> 0 Then Return ZW_ConstantsEnums.ZW_METER_SCALE_SUPPORTED_VALUES.ACCUMULATED
                                Return ZW_ConstantsEnums.ZW_METER_SCALE_SUPPORTED_VALUES.NOT_SUPPORTED
                            Case Else
                                Return ZW_ConstantsEnums.ZW_METER_SCALE_SUPPORTED_VALUES.NOT_SUPPORTED
                        End Select
                    ' Meter types other than electric, gas and water never report any scale as
                    ' supported.
                    Case Else
                        Return ZW_ConstantsEnums.ZW_METER_SCALE_SUPPORTED_VALUES.NOT_SUPPORTED
                End Select
            End If
            Return ZW_ConstantsEnums.ZW_METER_SCALE_SUPPORTED_VALUES.NOT_SUPPORTED
        End Get
    End Property
#End Region
#End Region

End Class

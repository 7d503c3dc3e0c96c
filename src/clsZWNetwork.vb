' Keeps the Z-Wave state of one network, identified by its four-byte home ID, in arrays indexed by
' node id: supported and controlled command class lists, class versions, multi-channel flags,
' remote interface ids and cached node roots. Most per-node setters compare the old and new value
' and, unless SkipSave is on, save the whole network through DoDBConfigItem; switching SkipSave
' back to False saves once. Node roots and the node list are copied on demand from the interfaces
' that GetStuff finds or creates in DM by HomeID, so HomeIDRaw has to be set before any of them
' can work. It also holds a scene store keyed by name and lists of DM devices filtered by HomeID,
' cached until DM raises DevicesChanged or the device count changes.
Option Explicit On
Option Strict On

Imports Zensys.ZWave.CommandClasses
Imports ZW_ConstantsEnums

Friend Class clsZWNetwork
    Friend gZHealth As Boolean
    Friend gZHealth_Start As Date
    Friend gZHealth_Stop As Date
    Friend gZHealth_Quiet As Boolean

    Friend ZWSceneTest(256) As Boolean

    Friend LastComm(256) As Date 'should hold the time of EVERY node's last action (0 = controller)
    Friend LastNodeInfo As Byte
    Friend gLogZWPollErrors As Boolean = False
    Friend gZwavePollFailures As Int16 = 3 'number of missed polls before marked nonfunctional

    Friend gNoHSZWave As Boolean 'THIS IS A WORKAROUND setting that people with older versions of HS3 can use the most modern zw_update drivers
    Friend AlwaysAllowNonSceneDevices As Boolean

    Friend bCooperPanic As Boolean = False
    Friend bProtection As Boolean = False
    Friend bMeter As Boolean = False
    Friend bScene As Boolean = False
    Friend bIndicator As Boolean = False
    Friend bSwitchAll As Boolean = False
    Friend bUserCodes As Boolean = False
    Friend Optimizing As Boolean = False


    Public ReadOnly Property Version() As Double
        Get
            Return 2.1
        End Get
    End Property


    Friend colMD As SortedList

    Friend Modified As Boolean = True 'we want to make sure every zwnetwork gets saved at least once.

    ''' <summary>
    ''' Poll seconds already handed out; within this class only GetNextPollSecondAndAdd adds to it,
    ''' so repeated calls to GetNextPollSecond alone keep returning the same value.
    ''' </summary>
    Friend PollTimes As New List(Of Integer)
    'This function is used by devices to grab a poll time.  It makes sure each requested poll second is different... so we're not all doing it at the same second
    Friend Function GetNextPollSecond() As Integer
        ' Recreates the list if it is Nothing, so Contains cannot throw.
        If PollTimes Is Nothing Then PollTimes = New List(Of Integer)
        Dim i As Integer = 1200

        If Not PollTimes.Contains(i) Then
            Return i
        Else
            Do
                i += 2
                If Not PollTimes.Contains(i) Then
                    Return i
                End If
            Loop
        End If
    End Function
    ''' <summary>
    ''' Same search as GetNextPollSecond, but records the chosen second so the next caller gets the
    ''' following value: on an empty list, successive calls return 1200, 1202, 1204.
    ''' </summary>
    Friend Function GetNextPollSecondAndAdd() As Integer
        If PollTimes Is Nothing Then PollTimes = New List(Of Integer)
        Dim i As Integer = 1200

        If Not PollTimes.Contains(i) Then
            PollTimes.Add(i)
            Return i
        Else
            Do
                i += 2
                If Not PollTimes.Contains(i) Then
                    PollTimes.Add(i)
                    Return i
                End If
            Loop
        End If
    End Function
    ''' <summary>
    ''' Batching switch: while True, the per-node setters skip their database save; turning it off
    ''' saves once so the batched changes are written together.
    ''' </summary>
    Friend Property SkipSave() As Boolean
        Get
            Return mvarSkipSave
        End Get
        Set(ByVal value As Boolean)
            Dim bDoSave As Boolean = False
            ' A save happens only on a True-to-False change; setting False when it is already
            ' False, or setting True, just stores the flag.
            If Value = False Then
                If Not mvarSkipSave = Value Then bDoSave = True
            End If
            ' The flag is stored before the save runs, and any exception from the save is
            ' swallowed, so the caller gets no sign of a failed write.
            Me.mvarSkipSave = Value
            Try
                If bDoSave Then DoDBConfigItem(DBDoWhat.SaveZWNetwork, Me, 0)
            Catch ex As Exception

            End Try
        End Set
    End Property
    Private mvarSkipSave As Boolean

    ''' <summary>
    ''' Per-node remote interface id; the constructor fills nodes 1 to 232 with 254, while
    ''' NodeRemovedCheckData resets a node to 0.
    ''' </summary>
    Private mvarRID(233) As Byte
    ''' <summary>
    ''' Default property, so the network object can be indexed directly by node id; invalid node ids
    ''' read as 0 and writes to them are ignored.
    ''' </summary>
    Default Friend Property [Remote_Interface_ID](ByVal NodeID As Byte) As Byte
        Get
            If ZWave_Utils.InvalidNode(NodeID) Then Return 0
            Return mvarRID(NodeID)
        End Get
        Set(ByVal value As Byte)
            If ZWave_Utils.InvalidNode(NodeID) Then Exit Property
            ' 254 and 0 are stored as given; any other value has to pass InvalidNode itself or it
            ' is replaced by 254. For example, 5 is kept when InvalidNode(5) is False.
            If value = 254 Or value = 0 Then
            Else
                If ZWave_Utils.InvalidNode(value) Then value = 254
            End If
            ' bDoSave is True only when the value really changes, so repeated assignments of the
            ' same id cause no database write.
            Dim bDoSave As Boolean = CBool(Util.IIf(mvarRID(NodeID) = value, False, True))
            Me.mvarRID(NodeID) = value
            Try
                ' Unlike the class-list setters, this one does not set Modified.
                If bDoSave And Not Me.SkipSave Then DoDBConfigItem(DBDoWhat.SaveZWNetwork, Me, 0)
            Catch ex As Exception

            End Try
            If bDoSave Then
                Try
                    Dim zws As clsZWDataManager.clsZWStuff = Nothing
                    zws = GetStuff
                    If zws IsNot Nothing Then
                        Dim zw As ZWaveAPI = Nothing
                        Dim j As Integer = zws.IFace_Count_MinusOne
                        For i As Integer = 0 To j
                            zw = zws.IFace_Get_ByIndex(i)
                        Next
                    End If
                Catch ex As Exception

                End Try
            End If
        End Set
    End Property

    Private mvarMC(233) As Multi_Channel_Status
    ''' <summary>
    ''' Multi-channel status per node; invalid node ids read as Unknown and writes to them are
    ''' ignored.
    ''' </summary>
    Friend Property Multi_Channel(ByVal NodeID As Byte) As Multi_Channel_Status
        Get
            If ZWave_Utils.InvalidNode(NodeID) Then Return Multi_Channel_Status.Unknown
            Return mvarMC(NodeID)
        End Get
        Set(ByVal value As Multi_Channel_Status)
            If ZWave_Utils.InvalidNode(NodeID) Then Exit Property
            ' Same compare-then-save pattern as the other per-node setters: a write to the
            ' database happens only on change and only while SkipSave is off.
            Dim bDoSave As Boolean = CBool(Util.IIf(mvarMC(NodeID) = value, False, True))
            Me.mvarMC(NodeID) = value
            Try
                If bDoSave And Not Me.SkipSave Then DoDBConfigItem(DBDoWhat.SaveZWNetwork, Me, 0)
            Catch ex As Exception

            End Try
        End Set
    End Property

    'Since many devices don't tell us any Endpoints if they end up active as a multi-channel device, they have to be "flagged" to flag themselves as multichannel
    'and since we have to flag them, we may as well store how may endpoints there are too, although we don't currently use that variable

    Private mvarEP(233) As Byte
    ''' <summary>
    ''' Endpoint count per node, stored and saved like Multi_Channel; invalid node ids read as 0.
    ''' </summary>
    Friend Property Multi_Channel_Endpoints(ByVal NodeID As Byte) As Byte
        Get
            If ZWave_Utils.InvalidNode(NodeID) Then Return 0
            Return mvarEP(NodeID)
        End Get
        Set(ByVal value As Byte)
            If ZWave_Utils.InvalidNode(NodeID) Then Exit Property
            Dim bDoSave As Boolean = CBool(Util.IIf(mvarEP(NodeID) = value, False, True))
            Me.mvarEP(NodeID) = value
            Try
                If bDoSave And Not Me.SkipSave Then DoDBConfigItem(DBDoWhat.SaveZWNetwork, Me, 0)
            Catch ex As Exception

            End Try
        End Set
    End Property

    ''' <summary>
    ''' Set through Classes_Present; read by that getter together with the supported class list.
    ''' </summary>
    Private mvarCP(233) As Boolean 'will be set to TRUE once we see the required data (Class List) 
    ''' <summary>
    ''' The getter does not trust the stored flag alone: True needs the flag and a supported class
    ''' list with more than one entry. Flag True with one entry gives False; flag False gives False
    ''' whatever the list holds.
    ''' </summary>
    Friend Property [Classes_Present](ByVal NodeID As Byte) As Boolean
        Get
            If ZWave_Utils.InvalidNode(NodeID) Then Return False

            If mvarCP(NodeID) Then 'need to make sure it is REALLY there!
                If mvarCS(NodeID) IsNot Nothing AndAlso mvarCS(NodeID).Count > 1 Then Return True Else Return False
            Else
                Return mvarCP(NodeID)
            End If
        End Get
        Set(ByVal value As Boolean)
            If ZWave_Utils.InvalidNode(NodeID) Then Exit Property
            ' A real change saves the network (unless SkipSave) and sets Modified.
            Dim bDoSave As Boolean = CBool(Util.IIf(mvarCP(NodeID) = value, False, True))
            Me.mvarCP(NodeID) = value
            Try
                If bDoSave And Not Me.SkipSave Then DoDBConfigItem(DBDoWhat.SaveZWNetwork, Me, 0)
                If bDoSave Then Modified = True
            Catch ex As Exception

            End Try
        End Set
    End Property

    Private mvarSCP(233) As Boolean 'is this a secure node?
    ''' <summary>
    ''' Secure flag per node, handled like Classes_Present but without the list cross-check on read.
    ''' </summary>
    Friend Property [Secure_Classes_Present](ByVal NodeID As Byte) As Boolean
        Get
            If ZWave_Utils.InvalidNode(NodeID) Then Return False
            Return mvarSCP(NodeID)
        End Get
        Set(ByVal value As Boolean)
            If ZWave_Utils.InvalidNode(NodeID) Then Exit Property
            Dim bDoSave As Boolean = CBool(Util.IIf(mvarSCP(NodeID) = value, False, True))
            Me.mvarSCP(NodeID) = value
            Try
                If bDoSave And Not Me.SkipSave Then DoDBConfigItem(DBDoWhat.SaveZWNetwork, Me, 0)
                If bDoSave Then Modified = True
            Catch ex As Exception

            End Try
        End Set
    End Property

    'this is how we track command class version numbers instead of that messy sloppy collection
    Friend mvarCCVer(233) As List(Of Class_NoObfuscation.strCCVer)
    ''' <summary>
    ''' Version per node and command class; reads give 0 for an invalid node, an empty or missing
    ''' list, class number 0, or a class that has no entry.
    ''' </summary>
    Friend Property CCVersion(ByVal NodeID As Byte, ByVal CC As Zensys.ZWave.CommandClasses.Types) As Byte
        Get
            If ZWave_Utils.InvalidNode(NodeID) Then Return 0
            If mvarCCVer(NodeID) Is Nothing Then Return 0
            If mvarCCVer(NodeID).Count < 1 Then Return 0
            Dim cc_num As Int16 = Convert.ToInt16(CC)
            If cc_num = 0 Then Return 0
            ' Linear search comparing numeric class values; the first matching entry wins.
            For Each tmp As Class_NoObfuscation.strCCVer In mvarCCVer(NodeID)
                If Convert.ToInt16(tmp.CC) = cc_num Then Return tmp.CCVer
            Next
            Return 0
        End Get
        Set(ByVal value As Byte)
            If ZWave_Utils.InvalidNode(NodeID) Then Exit Property
            ' Values that are not defined in the command class enum are dropped, so stray numbers
            ' are never stored.
            If Not System.Enum.IsDefined(GetType(Zensys.ZWave.CommandClasses.Types), CC) Then Exit Property
            Dim cc_num As Int16 = Convert.ToInt16(CC)
            If cc_num = 0 Then Exit Property

            ' Creates the list if the slot is Nothing; NodeRemovedCheckData only clears the lists,
            ' so this mostly matters for slots set to Nothing elsewhere.
            If mvarCCVer(NodeID) Is Nothing Then mvarCCVer(NodeID) = New List(Of Class_NoObfuscation.strCCVer)

            ' Removes any existing entry for the same class so each class appears once; Exit For
            ' right after Remove matters because a List changed during For Each makes the next
            ' MoveNext throw InvalidOperationException.
            If mvarCCVer(NodeID).Count > 0 Then
                For Each tmp As Class_NoObfuscation.strCCVer In mvarCCVer(NodeID)
                    If Convert.ToInt16(tmp.CC) = cc_num Then
                        mvarCCVer(NodeID).Remove(tmp)
                        Exit For
                    End If
                Next
            End If
            ' The new entry is appended, so an updated class moves to the end of the list. This
            ' setter neither saves nor sets Modified; the versions reach the database only with a
            ' save started elsewhere.
            Dim tmp2 As New Class_NoObfuscation.strCCVer
            tmp2.Node = NodeID
            tmp2.CC = CByte(cc_num)
            tmp2.CCVer = value
            mvarCCVer(NodeID).Add(tmp2)
        End Set
    End Property

    ''' <summary>
    ''' Supported (non-secure) command classes per node; NodeSupportsClass and Classes_Present read
    ''' this list.
    ''' </summary>
    Private mvarCS(233) As List(Of Zensys.ZWave.CommandClasses.Types)
    ''' <summary>
    ''' The getter returns a new array from ToArray, so callers cannot change the stored list
    ''' through it; a node whose list was never set gives Nothing.
    ''' </summary>
    Friend Property [Classes_Supported](ByVal NodeID As Byte) As Zensys.ZWave.CommandClasses.Types()
        Get
            If ZWave_Utils.InvalidNode(NodeID) Then Return Nothing
            If mvarCS(NodeID) Is Nothing Then Return Nothing
            Return mvarCS(NodeID).ToArray
        End Get
        Set(ByVal value() As Zensys.ZWave.CommandClasses.Types)
            If ZWave_Utils.InvalidNode(NodeID) Then Exit Property
            ' Nothing is ignored, so the list cannot be cleared this way; an empty array does
            ' store an empty list.
            If value Is Nothing Then Exit Property

            Dim bDoSave As Boolean
            ' The input is copied into a new list, so later changes to the caller's array do not
            ' reach the stored data.
            Dim tmp As New List(Of Zensys.ZWave.CommandClasses.Types)
            For Each tmp2 As Zensys.ZWave.CommandClasses.Types In value
                tmp.Add(tmp2)
            Next

            bDoSave = True 'always save the CS list

            ' The list is replaced and Modified set even when the content is unchanged.
            Me.mvarCS(NodeID) = tmp
            Try
                If bDoSave And Not Me.SkipSave Then DoDBConfigItem(DBDoWhat.SaveZWNetwork, Me, 0)
                If bDoSave Then Modified = True
            Catch ex As Exception

            End Try
        End Set
    End Property

    Private mvarCC(233) As List(Of Zensys.ZWave.CommandClasses.Types)
    ''' <summary>
    ''' Controlled (non-secure) command classes per node, stored and saved like Classes_Supported;
    ''' NodeSupportsClass does not consult it.
    ''' </summary>
    Friend Property [Classes_Controlled](ByVal NodeID As Byte) As Zensys.ZWave.CommandClasses.Types()
        Get
            If ZWave_Utils.InvalidNode(NodeID) Then Return Nothing
            If mvarCC(NodeID) Is Nothing Then Return Nothing
            Return mvarCC(NodeID).ToArray
        End Get
        Set(ByVal value() As Zensys.ZWave.CommandClasses.Types)
            If ZWave_Utils.InvalidNode(NodeID) Then Exit Property
            If value Is Nothing Then Exit Property

            Dim bDoSave As Boolean
            Dim tmp As New List(Of Zensys.ZWave.CommandClasses.Types)
            For Each tmp2 As Zensys.ZWave.CommandClasses.Types In value
                tmp.Add(tmp2)
            Next

            bDoSave = True 'always save the CC list

            Me.mvarCC(NodeID) = tmp
            Try
                If bDoSave And Not Me.SkipSave Then DoDBConfigItem(DBDoWhat.SaveZWNetwork, Me, 0)
                If bDoSave Then Modified = True
            Catch ex As Exception

            End Try
        End Set
    End Property

    Private mvarCSS(233) As List(Of Zensys.ZWave.CommandClasses.Types)
    ''' <summary>
    ''' Supported secure command classes per node; NodeSupportsClass checks this list after the
    ''' non-secure one.
    ''' </summary>
    Friend Property [Classes_Supported_Secure](ByVal NodeID As Byte) As Zensys.ZWave.CommandClasses.Types()
        Get
            If ZWave_Utils.InvalidNode(NodeID) Then Return Nothing
            If mvarCSS(NodeID) Is Nothing Then Return Nothing
            Return mvarCSS(NodeID).ToArray
        End Get
        Set(ByVal value() As Zensys.ZWave.CommandClasses.Types)
            If ZWave_Utils.InvalidNode(NodeID) Then Exit Property
            If value Is Nothing Then Exit Property

            Dim bDoSave As Boolean
            Dim tmp As New List(Of Zensys.ZWave.CommandClasses.Types)
            For Each tmp2 As Zensys.ZWave.CommandClasses.Types In value
                tmp.Add(tmp2)
            Next

            bDoSave = True 'always save the CS list

            Me.mvarCSS(NodeID) = tmp
            Try
                If bDoSave And Not Me.SkipSave Then DoDBConfigItem(DBDoWhat.SaveZWNetwork, Me, 0)
                If bDoSave Then Modified = True
            Catch ex As Exception

            End Try
        End Set
    End Property

    Private mvarCCS(233) As List(Of Zensys.ZWave.CommandClasses.Types)
    ''' <summary>
    ''' Controlled secure command classes per node, stored and saved like the other three lists.
    ''' </summary>
    Friend Property [Classes_Controlled_Secure](ByVal NodeID As Byte) As Zensys.ZWave.CommandClasses.Types()
        Get
            If ZWave_Utils.InvalidNode(NodeID) Then Return Nothing
            If mvarCCS(NodeID) Is Nothing Then Return Nothing
            Return mvarCCS(NodeID).ToArray
        End Get
        Set(ByVal value() As Zensys.ZWave.CommandClasses.Types)
            If ZWave_Utils.InvalidNode(NodeID) Then Exit Property
            If value Is Nothing Then Exit Property

            Dim bDoSave As Boolean
            Dim tmp As New List(Of Zensys.ZWave.CommandClasses.Types)
            For Each tmp2 As Zensys.ZWave.CommandClasses.Types In value
                tmp.Add(tmp2)
            Next

            bDoSave = True 'always save and always assume changes were made

            Me.mvarCCS(NodeID) = tmp
            Try
                If bDoSave And Not Me.SkipSave Then DoDBConfigItem(DBDoWhat.SaveZWNetwork, Me, 0)
                If bDoSave Then Modified = True
            Catch ex As Exception

            End Try
        End Set
    End Property

    ''' <summary>
    ''' Convenience overload: a Nothing device gives False; otherwise it looks up the device's
    ''' Node_ID.
    ''' </summary>
    Friend Function NodeSupportsClass(ByRef zd As clsZWaveDevice, ByVal [zwclass] As Types) As Boolean
        If zd Is Nothing Then Return False
        Return NodeSupportsClass(zd.Node_ID, [zwclass])
    End Function

    ''' <summary>
    ''' True if the class is in the node's non-secure or secure supported list, compared by numeric
    ''' value; missing or empty lists and invalid node ids give False, and the controlled lists are
    ''' not checked.
    ''' </summary>
    Friend Function NodeSupportsClass(ByVal NodeID As Byte, ByVal [zwclass] As Types) As Boolean
        If ZWave_Utils.InvalidNode(NodeID) Then Return False

        If mvarCS(NodeID) IsNot Nothing AndAlso mvarCS(NodeID).Count > 0 Then
            For Each tmp As Types In mvarCS(NodeID)
                If Convert.ToInt16(tmp) = Convert.ToInt16([zwclass]) Then Return True
            Next
        End If

        If mvarCSS(NodeID) IsNot Nothing AndAlso mvarCSS(NodeID).Count > 0 Then
            For Each tmp As Types In mvarCSS(NodeID)
                If Convert.ToInt16(tmp) = Convert.ToInt16([zwclass]) Then Return True
            Next
        End If

        Return False
    End Function

    ''' <summary>
    ''' List of node information frames.  Not entirely sure why we need to keep these... they are pulled on the fly from the hiddeninterface.
    ''' </summary>
    ''' <remarks></remarks>
    Private mvarZWRoot(233) As clsZWaveRoot
    ''' <summary>
    ''' The getter fills the cache on first use by copying the interface's LocalRoot for the node,
    ''' field by field, into a clsZWaveRoot.
    ''' </summary>
    Friend Property [ZWRoot](ByVal NodeID As Byte) As clsZWaveRoot
        Get
            Dim zw2 As clsZWDataManager.clsZWStuff = Nothing
            Dim t2 As clsZWaveRoot_3dot0 = Nothing

            If ZWave_Utils.InvalidNode(NodeID) Then Return Nothing

            ' A fetch happens only while nothing is cached; once filled, later LocalRoot changes
            ' are not picked up unless the setter is given Nothing or NodeRemovedCheckData
            ' replaces the entry.
            If mvarZWRoot(NodeID) Is Nothing Then
                zw2 = GetStuff
                If zw2 IsNot Nothing = True Then
                    ' Needs a fully initialized interface; otherwise Nothing is returned and the
                    ' next read tries again.
                    If zw2.gZWave IsNot Nothing AndAlso zw2.gZWave.ZWMain IsNot Nothing AndAlso zw2.gZWave.ZWMain.InitFull Then
                        If zw2.gZWave.ZWMain.LocalRoot(NodeID) IsNot Nothing Then
                            t2 = zw2.gZWave.ZWMain.LocalRoot(NodeID)
                            mvarZWRoot(NodeID) = New clsZWaveRoot(NodeID, t2.HomeIDRaw)
                            mvarZWRoot(NodeID).BasicType = t2.BasicType
                            mvarZWRoot(NodeID).Capability = t2.Capability
                            mvarZWRoot(NodeID).Exists = t2.Exists
                            mvarZWRoot(NodeID).GenericType = t2.GenericType
                            mvarZWRoot(NodeID).Reserved = t2.Reserved
                            mvarZWRoot(NodeID).Security = t2.Security
                            mvarZWRoot(NodeID).SpecificType = t2.SpecificType
                        End If
                    End If
                End If
            End If
            Return mvarZWRoot(NodeID)
        End Get
        Set(ByVal value As clsZWaveRoot)
            Dim zw2 As clsZWDataManager.clsZWStuff = Nothing
            Dim t2 As clsZWaveRoot_3dot0 = Nothing

            If ZWave_Utils.InvalidNode(NodeID) Then
                If ZWave_Utils.InvalidNode(value.NodeID) Then
                    Exit Property
                Else
                    NodeID = value.NodeID
                End If
            End If

            ' Assigning Nothing asks for a fresh copy from the interface; if none is available,
            ' execution falls through and Nothing is stored.
            If value Is Nothing Then
                zw2 = GetStuff
                If zw2 IsNot Nothing = True Then
                    If zw2.gZWave IsNot Nothing AndAlso zw2.gZWave.ZWMain IsNot Nothing AndAlso zw2.gZWave.ZWMain.InitFull Then
                        If zw2.gZWave.ZWMain.LocalRoot(NodeID) IsNot Nothing Then
                            t2 = zw2.gZWave.ZWMain.LocalRoot(NodeID)
                            mvarZWRoot(NodeID) = New clsZWaveRoot(NodeID, t2.HomeIDRaw)
                            mvarZWRoot(NodeID).BasicType = t2.BasicType
                            mvarZWRoot(NodeID).Capability = t2.Capability
                            mvarZWRoot(NodeID).Exists = t2.Exists
                            mvarZWRoot(NodeID).GenericType = t2.GenericType
                            mvarZWRoot(NodeID).Reserved = t2.Reserved
                            mvarZWRoot(NodeID).Security = t2.Security
                            mvarZWRoot(NodeID).SpecificType = t2.SpecificType
                            Exit Property
                        End If
                    End If
                End If
            End If
            mvarZWRoot(NodeID) = value
        End Set
    End Property

    ''' <summary>
    ''' Raw four-byte home ID. The getter hands out this internal array itself, so writing into it
    ''' changes the stored bytes without rebuilding the HomeID string.
    ''' </summary>
    Private mvarHomeIDRaw(3) As Byte
    Public Property [HomeIDRaw]() As Byte()
        Get
            Return mvarHomeIDRaw
        End Get
        Set(ByVal value As Byte())
            ' Nothing or any length other than 4 zeroes the bytes and marks the ID unset, so
            ' HomeID then returns an empty string.
            If value Is Nothing Then
                mvarHomeIDSet = False
                mvarHomeID = ""
                For intCounter As Integer = 0 To 3
                    mvarHomeIDRaw(intCounter) = 0
                Next
            Else
                If Not value.Length = 4 Then
                    mvarHomeIDSet = False
                    mvarHomeID = ""
                    For intCounter As Integer = 0 To 3
                        mvarHomeIDRaw(intCounter) = 0
                    Next
                Else
                    ' The bytes are copied rather than keeping the caller's array, then the text
                    ' form is rebuilt.
                    For intCounter As Integer = 0 To 3
                        mvarHomeIDRaw(intCounter) = value(intCounter)
                    Next
                    mvarHomeIDSet = True
                    SetHomeID()
                End If
            End If
        End Set
    End Property

    Private mvarHomeIDSet As Boolean = False
    Private mvarHomeID As String = ""
    ''' <summary>
    ''' Builds the HomeID text: each byte goes through vblib.Hex, is padded to two characters and
    ''' appended in order, then the result is uppercased. Bytes 01, AB, 00, 10 give "01AB0010";
    ''' without padding the first byte would give "1" and the string would lose its fixed length of
    ''' 8.
    ''' </summary>
    Private Sub SetHomeID()
        Dim byteHex As String = ""
        Dim homeIdHex As String = ""
        If mvarHomeIDRaw Is Nothing Then mvarHomeID = "" : Exit Sub
        If Not mvarHomeIDRaw.Length = 4 Then mvarHomeID = "" : Exit Sub

        byteHex = vblib.Hex(mvarHomeIDRaw(0))
        byteHex = byteHex.PadLeft(2, "0"c)
        homeIdHex = byteHex
        byteHex = vblib.Hex(mvarHomeIDRaw(1))
        byteHex = byteHex.PadLeft(2, "0"c)
        homeIdHex &= byteHex
        byteHex = vblib.Hex(mvarHomeIDRaw(2))
        byteHex = byteHex.PadLeft(2, "0"c)
        homeIdHex &= byteHex
        byteHex = vblib.Hex(mvarHomeIDRaw(3))
        byteHex = byteHex.PadLeft(2, "0"c)
        homeIdHex &= byteHex

        mvarHomeID = homeIdHex.ToUpper
    End Sub

    Friend ReadOnly Property HomeID() As String
        Get
            If Me.mvarHomeID Is Nothing Then Me.mvarHomeID = ""
            ' Lazy fill: if the raw bytes exist but the text was never built, the array is fed
            ' back through the HomeIDRaw setter, which copies it onto itself and calls SetHomeID.
            If Not Me.mvarHomeIDSet AndAlso Not mvarHomeIDRaw Is Nothing AndAlso mvarHomeIDRaw.Length = 4 Then Me.HomeIDRaw = Me.mvarHomeIDRaw
            If Not Me.mvarHomeIDSet Then Return ""
            Return Me.mvarHomeID
        End Get
    End Property

    ''' <summary>
    ''' Scenes keyed by trimmed, uppercased name, so the SortedList keeps them in name order.
    ''' </summary>
    Private gZWScenes As New SortedList

    ''' <summary>
    ''' Returns False for Nothing, a blank name or a name already present; True once the scene is
    ''' stored.
    ''' </summary>
    Friend Function Scene_Add(ByRef ZWS As clsZWScene) As Boolean
        If gZWScenes Is Nothing Then gZWScenes = New SortedList
        If ZWS Is Nothing Then Return False
        If ZWS.SceneName Is Nothing Then Return False
        If String.IsNullOrEmpty(ZWS.SceneName.Trim) Then Return False

        ' Matching ignores case and surrounding spaces: " Porch" and "PORCH" share the key
        ' "PORCH", so the second add fails.
        If gZWScenes.ContainsKey(ZWS.SceneName.Trim.ToUpper) Then Return False

        Try
            ' The key check above is outside the lock, so a concurrent add of the same key shows
            ' up as an exception from Add, which the Catch turns into False.
            SyncLock gZWScenes.SyncRoot
                gZWScenes.Add(ZWS.SceneName.Trim.ToUpper, ZWS)
            End SyncLock
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Does nothing unless Confirm is True, so clearing every scene needs an explicit request.
    ''' </summary>
    Friend Sub Scene_ClearAll(ByVal Confirm As Boolean)
        If Confirm = False Then Exit Sub
        If gZWScenes Is Nothing Then gZWScenes = New SortedList : Exit Sub

        SyncLock gZWScenes.SyncRoot
            gZWScenes.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Uses the same trim and uppercase form of the name as Scene_Add.
    ''' </summary>
    Friend Function Scene_Exists(ByVal SceneName As String) As Boolean
        If gZWScenes Is Nothing Then Return False
        If gZWScenes.Count < 1 Then Return False
        If SceneName Is Nothing Then Return False
        If String.IsNullOrEmpty(SceneName.Trim) Then Return False

        Return gZWScenes.ContainsKey(SceneName.Trim.ToUpper)
    End Function

    ''' <summary>
    ''' Returns True when nothing is left to remove, including an empty store or an unknown name;
    ''' False only for a blank name or an exception from Remove.
    ''' </summary>
    Friend Function Scene_Remove(ByVal SceneName As String) As Boolean
        If gZWScenes Is Nothing Then Return True
        If gZWScenes.Count < 1 Then Return True
        If SceneName Is Nothing Then Return False
        If String.IsNullOrEmpty(SceneName.Trim) Then Return False
        If Not gZWScenes.ContainsKey(SceneName.Trim.ToUpper) Then Return True

        Try
            SyncLock gZWScenes.SyncRoot
                gZWScenes.Remove(SceneName.Trim.ToUpper)
            End SyncLock
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    Friend Function Scene_Get(ByVal SceneName As String) As clsZWScene
        If gZWScenes Is Nothing Then Return Nothing
        If gZWScenes.Count < 1 Then Return Nothing
        If SceneName Is Nothing Then Return Nothing
        If String.IsNullOrEmpty(SceneName.Trim) Then Return Nothing

        Dim tmp As clsZWScene = Nothing
        Try
            ' The SortedList indexer gives Nothing for a missing key, so an unknown name returns
            ' Nothing; the Catch covers other failures.
            tmp = CType(gZWScenes(SceneName.Trim.ToUpper), clsZWScene)
        Catch ex As Exception
            tmp = Nothing
        End Try

        Return tmp
    End Function

    ''' <summary>
    ''' Finds a scene by its HomeScene or AspireScene number; a zero in either field never matches,
    ''' and the first match in name order wins.
    ''' </summary>
    Friend Function Scene_Get(ByVal SceneID As Byte) As clsZWScene
        If SceneID < 1 Then Return Nothing
        If SceneID > 255 Then Return Nothing
        If gZWScenes Is Nothing Then Return Nothing
        If gZWScenes.Count < 1 Then Return Nothing

        Dim tmp As clsZWScene = Nothing
        Dim i As Integer
        Dim j As Integer = gZWScenes.Count - 1
        For i = 0 To j
            tmp = CType(gZWScenes.GetByIndex(i), clsZWScene)
            If tmp Is Nothing Then Continue For
            If tmp.HomeScene > 0 AndAlso tmp.HomeScene = SceneID Then Return tmp
            If tmp.AspireScene > 0 AndAlso tmp.AspireScene = SceneID Then Return tmp
        Next

        Return Nothing
    End Function

    Friend Function Scene_Count() As Integer
        If gZWScenes Is Nothing Then Return 0
        Return gZWScenes.Count
    End Function

    ''' <summary>
    ''' Used as a loop upper bound; an empty store gives -1, so a For 0 To -1 loop runs no
    ''' iterations.
    ''' </summary>
    Friend Function Scene_Count_MinusOne() As Integer
        If gZWScenes Is Nothing Then Return 0
        Return gZWScenes.Count - 1
    End Function

    ''' <summary>
    ''' Index is the position in name order; anything outside 0 to Count - 1 gives Nothing.
    ''' </summary>
    Friend Function Scene_Get_ByIndex(ByVal Index As Integer) As clsZWScene
        If gZWScenes Is Nothing Then Return Nothing
        If gZWScenes.Count < 1 Then Return Nothing
        If Index < 0 Then Return Nothing
        If Index > Scene_Count_MinusOne() Then Return Nothing

        Dim tmp As clsZWScene = Nothing
        Try
            tmp = CType(gZWScenes.GetByIndex(Index), clsZWScene)
        Catch ex As Exception
            tmp = Nothing
        End Try
        Return tmp
    End Function

    ''' <summary>
    ''' When True, the next GetNodeList or NodeCount read rebuilds the list; only a successful
    ''' rebuild clears it.
    ''' </summary>
    Private NodeListDirty As Boolean = False

    Private mvarNodeList() As clsZWaveRoot
    ''' <summary>
    ''' Returns the cached array itself, rebuilding first when it is missing, empty or dirty.
    ''' </summary>
    Public ReadOnly Property GetNodeList() As clsZWaveRoot()
        Get
            If mvarNodeList Is Nothing OrElse mvarNodeList.Count < 1 Then
                UpdateNodeList_Real()
            ElseIf NodeListDirty Then
                UpdateNodeList_Real()
            End If
            Return (mvarNodeList)
        End Get
    End Property

    ''' <summary>
    ''' Follows the same rebuild rule as GetNodeList so the count matches the list; a Byte holds the
    ''' most nodes the rebuild can find, 232.
    ''' </summary>
    Friend ReadOnly Property NodeCount() As Byte
        Get
            If mvarNodeList Is Nothing OrElse mvarNodeList.Count < 1 Then
                UpdateNodeList_Real()
            ElseIf NodeListDirty Then
                UpdateNodeList_Real()
            End If
            Return (mvarNodeCount)
        End Get
    End Property
    ''' <summary>
    ''' Forces a rebuild whatever the dirty flag says.
    ''' </summary>
    Friend Sub UpdateNodeList()
        UpdateNodeList_Real()
    End Sub
    ''' <summary>
    ''' Set while a rebuild runs so a second caller waits instead of starting at once.
    ''' </summary>
    Private inUpdateNodeList As Boolean
    Private mvarNodeCount As Byte
    'given a huge amount of data to deal with, we need to be EXTREMELY selective what we keep in memory.
    'This function was written to go straight for the data instead of any properties in hopes that we can set "read" events.
    Private Sub UpdateNodeList_Real()
        ' If a rebuild is already running, polls every 10 ms for up to 2 seconds, then carries on
        ' either way.
        If inUpdateNodeList Then
            Dim sw As New Stopwatch
            sw.Start()
            Do
                DoWait(10)
            Loop Until inUpdateNodeList = False Or sw.ElapsedMilliseconds > 2000
        End If

        inUpdateNodeList = True
        ' The list and count are reset first, so after an early exit or an exception the list is
        ' Nothing, the count is 0, and the next read of GetNodeList tries again.
        mvarNodeCount = 0
        mvarNodeList = Nothing
        Dim roots As New List(Of clsZWaveRoot)
        Dim ztmp As clsZWDataManager.clsZWStuff = Nothing
        Try
            ztmp = GetStuff
        Catch ex As Exception
            ztmp = Nothing
        End Try

        ' The busy flag is cleared on every early exit so later callers do not sit out the
        ' 2-second wait.
        If ztmp Is Nothing Then inUpdateNodeList = False : Exit Sub
        If ztmp.IFace_Count < 1 Then inUpdateNodeList = False : Exit Sub

        ' Node ids already taken; a node reported by several interfaces is listed once, copied
        ' from the first interface in index order.
        Dim zFound As New List(Of Byte)
        Dim zwt As ZWaveAPI = Nothing

        Try
            Dim j As Integer = ztmp.IFace_Count_MinusOne
            Dim i As Integer
            For i = 0 To j
                zwt = ztmp.IFace_Get_ByIndex(i)
                If zwt Is Nothing Then Continue For
                ' Interfaces that are not fully initialized are skipped, so their nodes are
                ' missing until a later rebuild.
                If Not zwt.InitFull Then Continue For
                Dim nodeNum As Byte
                ' Scans node ids 1 to 232; index 0 is never checked.
                For nodeNum = 1 To 232
                    If zFound.Contains(nodeNum) = False Then
                        If zwt.LocalRoot(nodeNum) IsNot Nothing AndAlso zwt.LocalRoot(nodeNum).Exists = True Then
                            Dim t2 As clsZWaveRoot_3dot0 = zwt.LocalRoot(nodeNum)
                            ' Each existing node gets its own clsZWaveRoot copy, so the list does
                            ' not share objects with the interfaces.
                            Dim r As New clsZWaveRoot(nodeNum, t2.HomeIDRaw)
                            r.BasicType = t2.BasicType
                            r.Capability = t2.Capability
                            r.Exists = t2.Exists
                            r.GenericType = t2.GenericType
                            r.Reserved = t2.Reserved
                            r.Security = t2.Security
                            r.SpecificType = t2.SpecificType
                            roots.Add(r)
                            zFound.Add(nodeNum)
                        End If
                    End If
                Next nodeNum
            Next

            ' The new list is published, and the dirty flag cleared, only when the whole scan
            ' succeeds.
            mvarNodeList = roots.ToArray
            mvarNodeCount = CByte(roots.Count)

            inUpdateNodeList = False
            NodeListDirty = False
        Catch ex As Exception
            ' On an exception the list stays Nothing and the error is logged with the home ID and
            ' Erl; NodeListDirty keeps its old value.
            inUpdateNodeList = False
            LogError("Exception in HomeRoot (" & Me.HomeID & ") at " & Erl().ToString & " :" & ex.Message, Nothing, "")
            LogDebug("Exception in HomeRoot (" & Me.HomeID & ") at " & Erl().ToString & " :" & ex.Message, Nothing, "")
        End Try
    End Sub

    ''' <summary>
    ''' Last result of MyDevices; the two fields below decide when it must be rebuilt.
    ''' </summary>
    Private colout_cache As List(Of clszwavedevice)
    Private devices_dirty As Boolean

    Private colout_count As Integer
    'returns all zwavedevics (children too) that belong to this network
    Friend Function MyDevices() As List(Of clsZWaveDevice)
        Dim colout As New List(Of clsZWaveDevice)

        ' These early returns give a fresh empty list and leave the cache untouched.
        If DM Is Nothing Then Return colout
        If DM.Device_Count < 1 Then Return colout

        ' Rebuilds when there is no cache, when DevicesChangedEvent marked it dirty, or when DM's
        ' device count differs from the last build; the count test catches additions and removals,
        ' while a change that keeps the count needs the event.
        If colout_cache Is Nothing Or devices_dirty Or Not colout_count = DM.Device_Count Then
            devices_dirty = False
            Dim zd As clsZWaveDevice = Nothing
            Dim zds() As clsZWaveDevice = Nothing
            zds = DM.Device_Get_All()
            If zds IsNot Nothing AndAlso zds.Count > 0 Then
                For Each zd In zds
                    If zd Is Nothing Then Continue For
                    If zd.HomeID Is Nothing Then Continue For
                    ' Membership is plain string equality of HomeID, so a network whose HomeID is
                    ' empty matches only devices with an empty HomeID.
                    If zd.HomeID = HomeID Then colout.Add(zd)
                Next
            End If

            colout_cache = colout
            colout_count = DM.Device_Count
            Return colout
        Else
            ' The cached list itself is returned, so a caller that changes it changes what later
            ' callers get.
            Return colout_cache
        End If
    End Function

    ''' <summary>
    ''' Hooked to DM.DevicesChanged in the constructor; it only sets the flag, and the rebuild waits
    ''' for the next MyDevices call.
    ''' </summary>
    Public Sub DevicesChangedEvent()
        devices_dirty = True 'mark it as dirty
    End Sub
    'returns ONLY parent devices
    Friend Function MyDevicesParents() As List(Of clsZWaveDevice)
        Dim colout As New List(Of clsZWaveDevice)

        If DM Is Nothing Then Return colout
        If DM.Device_Count < 1 Then Return colout

        Dim zd As clsZWaveDevice = Nothing
        Dim zds() As clsZWaveDevice = Nothing
        zds = DM.Device_Get_All()
        If zds Is Nothing OrElse zds.Count < 1 Then Return colout

        For Each zd In zds
            If zd Is Nothing Then Continue For
            If zd.HomeID Is Nothing Then Continue For
            If Not zd.PARENT Then Continue For
            If zd.HomeID = HomeID Then colout.Add(zd)
        Next

        Return colout
    End Function
    'short circuits the obvious way to do it to give us a sorted list.  The net result is a list of zwavedevices, but it is 
    'sorted by name
    'useful for making user pretty lists
    Friend Function MyDevicesSortedName(Optional ParentOnly As Boolean = False) As List(Of clsZWaveDevice)
        Dim colout As New List(Of clsZWaveDevice)

        Dim colSort As New Collections.SortedList 'useful to give us a chilled out way of doing this

        If DM Is Nothing Then Return colout
        If DM.Device_Count < 1 Then Return colout


        Dim zd As clsZWaveDevice = Nothing
        Dim zds() As clsZWaveDevice = Nothing
        zds = DM.Device_Get_All()
        If zds Is Nothing OrElse zds.Count < 1 Then Return colout

        'possible issue with devices with the same name???  We'll use refid to zero that predicament but add an underscore to it
        'the sortedlist won't let us add duplicate keys, so a duplicate name gets the ref appended
        For Each zd In zds
            If zd Is Nothing Then Continue For
            If zd.HomeID Is Nothing Then Continue For
            If zd.HomeID = HomeID Then

                If ParentOnly = False Or (ParentOnly = True And zd.PARENT = True) Then
                    ' A name already used gets "_" and the device's dvRef added: two devices named
                    ' "Lamp" with refs 12 and 40, in that array order, give keys "Lamp" and
                    ' "Lamp_40". If the suffixed key also exists, Add throws, the Catch swallows
                    ' it and that device is left out.
                    If colSort.ContainsKey(DeviceName(zd)) Then
                        Try
                            colSort.Add(DeviceName(zd) & "_" & zd.dvRef.ToString, zd)
                        Catch
                        End Try
                    Else
                        Try
                            colSort.Add(DeviceName(zd), zd)
                        Catch
                        End Try
                    End If
                End If

            End If

        Next

        If colSort Is Nothing Then Return colout
        If colSort.Count < 1 Then Return colout

        ' Values come out of the SortedList in key order, which is the order of the returned list.
        For i As Integer = 0 To colSort.Count - 1
            zd = CType(colSort.GetByIndex(i), clsZWaveDevice)
            colout.Add(zd)
        Next

        Return colout
    End Function

    'Sorted by node = able to use in a drop-down reliably.
    Friend Function MyDevicesSortedNode(Optional ParentOnly As Boolean = False) As List(Of clsZWaveDevice)
        Dim colout As New List(Of clsZWaveDevice)

        Dim colSort As New Collections.SortedList 'useful to give us a chilled out way of doing this

        If DM Is Nothing Then Return colout
        If DM.Device_Count < 1 Then Return colout


        Dim zd As clsZWaveDevice = Nothing
        Dim zds() As clsZWaveDevice = Nothing
        zds = DM.Device_Get_All()
        If zds Is Nothing OrElse zds.Count < 1 Then Return colout

        'possible issue with devices with the same key???  We'll use refid to zero that predicament but add an underscore to it
        'the sortedlist won't let us add duplicate keys, so a duplicate key gets the ref appended
        Dim key As String
        For Each zd In zds
            If zd Is Nothing Then Continue For
            If zd.HomeID Is Nothing Then Continue For
            If zd.HomeID = HomeID Then
                ' Node 5 gives "005-" followed by its Address; padding to three digits makes text
                ' order follow node order ("012" before "100"), whereas unpadded "100" would sort
                ' before "12".
                key = zd.Node_ID.ToString("000") & "-" & zd.Address

                If ParentOnly = False Or (ParentOnly = True And zd.PARENT = True) Then
                    ' Duplicate keys are handled as in MyDevicesSortedName: dvRef is added, and a
                    ' second collision drops the device.
                    If colSort.ContainsKey(key) Then
                        Try
                            colSort.Add(key & "_" & zd.dvRef.ToString, zd)
                        Catch
                        End Try
                    Else
                        Try
                            colSort.Add(key, zd)
                        Catch
                        End Try
                    End If
                End If

            End If

        Next

        If colSort Is Nothing Then Return colout
        If colSort.Count < 1 Then Return colout

        For i As Integer = 0 To colSort.Count - 1
            zd = CType(colSort.GetByIndex(i), clsZWaveDevice)
            colout.Add(zd)
        Next

        Return colout
    End Function

    'If we detect a node is gone, we need to highly consider deleting ANYTHING and EVERYTHING linked
    Friend Sub NodeRemovedCheckData(ByVal NodeID As Byte)
        If ZWave_Utils.InvalidNode(NodeID) Then Exit Sub
        Dim ZS As clsZWDataManager.clsZWStuff = GetStuff
        If ZS Is Nothing Then Exit Sub
        If ZS.IFace_Count < 1 Then Exit Sub


        Dim bUpdated As Boolean = False
        Dim zw As ZWaveAPI = Nothing

        Dim j As Integer = ZS.IFace_Count_MinusOne
        Dim i As Integer
        For i = 0 To j
            zw = ZS.IFace_Get_ByIndex(i)
            If zw Is Nothing Then Continue For
            ' Each interface that still reports the node gets a fresh root marked as not existing,
            ' built with that interface's network home ID.
            If zw.LocalRoot(NodeID) IsNot Nothing AndAlso zw.LocalRoot(NodeID).Exists = True Then
                zw.LocalRoot(NodeID) = New clsZWaveRoot_3dot0(NodeID, zw.MyNetwork.HomeIDRaw)
                zw.LocalRoot(NodeID).Exists = False
            End If
        Next
        ' The fields are reset directly instead of through the properties, so no save runs per
        ' field; the lists are emptied, not set to Nothing.
        If Not mvarCCVer(NodeID) Is Nothing Then mvarCCVer(NodeID).Clear()
        If Not mvarCC(NodeID) Is Nothing Then mvarCC(NodeID).Clear()
        If Not mvarCCS(NodeID) Is Nothing Then mvarCCS(NodeID).Clear()
        mvarCP(NodeID) = False
        If Not mvarCS(NodeID) Is Nothing Then mvarCS(NodeID).Clear()
        If Not mvarCSS(NodeID) Is Nothing Then mvarCSS(NodeID).Clear()
        mvarEP(NodeID) = 0
        mvarMC(NodeID) = Multi_Channel_Status.Unknown
        ' The remote interface id goes back to 0, not the 254 the constructor uses.
        mvarRID(NodeID) = 0
        mvarSCP(NodeID) = False
        ' A placeholder marked as not existing replaces the cached root; the ZWRoot getter fetches
        ' only when the slot is Nothing, so it will not copy the old data back.
        mvarZWRoot(NodeID) = New clsZWaveRoot(NodeID, HomeIDRaw)
        mvarZWRoot(NodeID).Exists = False

        ' One save follows whatever SkipSave says; it is not inside a Try, so a failing save
        ' reaches the caller.
        DoDBConfigItem(DBDoWhat.SaveZWNetwork, Me, 0)
    End Sub

    ''' <summary>
    ''' Finds this network's entry in DM by HomeID and creates it on a miss; an invalid raw home ID,
    ''' a missing DM or a failed lookup or create gives Nothing.
    ''' </summary>
    Friend ReadOnly Property GetStuff() As clsZWDataManager.clsZWStuff
        Get
            Dim zws As clsZWDataManager.clsZWStuff = Nothing

            ' Node lists, node roots and the remote-id setter all depend on this, so they return
            ' nothing useful until HomeIDRaw holds a valid ID.
            If Not ZWave_Utils.ValidHomeID(Me.HomeIDRaw) Then Return Nothing

            If DM Is Nothing Then Return Nothing

            Try
                zws = DM.IFStuff_Get(HomeID)
            Catch ex As Exception
                zws = Nothing
            End Try

            If zws IsNot Nothing Then
                If zws.HomeID = Me.HomeID Then Return zws
            End If

            If zws Is Nothing Then
                Try
                    ' On a miss the entry is created and then looked up again; if creation reports
                    ' failure, Nothing is returned.
                    If Not DM.IFStuff_Create(HomeID) Then Return Nothing
                    zws = DM.IFStuff_Get(HomeID)
                    If zws IsNot Nothing Then
                        If zws.gZWave Is Nothing Then
                        End If
                    End If
                Catch ex As Exception
                    zws = Nothing
                End Try
            End If

            Return zws
        End Get
    End Property

    ''' <summary>
    ''' Uses the same lookup-or-create path as GetStuff but returns the entry's gZWave object, or
    ''' Nothing when no entry can be found.
    ''' </summary>
    Friend ReadOnly Property gZWave() As clsZwave
        Get
            Dim zws As clsZWDataManager.clsZWStuff = Nothing

            If Not ZWave_Utils.ValidHomeID(Me.HomeIDRaw) Then Return Nothing

            If DM Is Nothing Then Return Nothing

            Try
                zws = DM.IFStuff_Get(HomeID)
            Catch ex As Exception
                zws = Nothing
            End Try

            If zws Is Nothing Then
                Try
                    If Not DM.IFStuff_Create(HomeID) Then Return Nothing
                    zws = DM.IFStuff_Get(HomeID)
                    If zws IsNot Nothing Then
                        If zws.gZWave Is Nothing Then
                        End If
                    End If
                Catch ex As Exception
                    zws = Nothing
                End Try

            End If

            If zws Is Nothing Then Return Nothing

            Return zws.gZWave
        End Get
    End Property

    ''' <summary>
    ''' DM has to exist before construction: AddHandler on a Nothing DM throws
    ''' NullReferenceException.
    ''' </summary>
    Public Sub New()
        For j As Integer = 0 To 255
            ' The midnight literal equals Date's default value; all 257 entries, 0 to 256, start
            ' with it.
            LastComm(j) = #12:00:00 AM#
        Next

        ' Every node slot gets an empty version list up front, so CCVersion reads and writes find
        ' a list.
        For i As Integer = 0 To mvarCCVer.Length - 1
            mvarCCVer(i) = New List(Of Class_NoObfuscation.strCCVer)
        Next

        ' Nodes 1 to 232 start at 254; slots 0 and 233 keep 0.
        For i As Integer = 1 To 232
            mvarRID(i) = 254
        Next i
        ' Any device change in DM marks the MyDevices cache dirty.
        AddHandler DM.DevicesChanged, AddressOf DevicesChangedEvent
    End Sub

End Class

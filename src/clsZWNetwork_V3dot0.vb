' Holds the state of one Z-Wave network, keyed by the four HomeID bytes. It keeps per-node arrays
' of command class lists, class versions, multi-channel data, remote interface ids and root
' objects, a table of scenes keyed by name, cached node and device lists, and a pool of poll
' seconds. Most node setters compare the old and new value and, on a change, save the whole
' network through DoDBConfigItem unless SkipSave is set, ignoring any save failure. HomeID must be
' set before GetStuff, gZWave, the node list or the device filters can reach the controller data
' held by DM for this network. The node list is rebuilt on demand from each interface's LocalRoot
' table, and the device list cache is cleared by the DevicesChanged handler hooked up in the
' constructor.
Imports Scheduler
Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses

Friend Class clsZWNetwork_V3dot0

    Public ReadOnly Property Version As Double
        Get
            Return 3.0
        End Get
    End Property

    Friend gZHealth As Boolean
    Friend gZHealth_Start As Date
    Friend gZHealth_Stop As Date
    Friend gZHealth_Quiet As Boolean
    ''' <summary>
    ''' Both arrays are declared with upper bound 256, so they hold indexes 0 through 256 and any
    ''' Byte node id fits without a range check.
    ''' </summary>
    Friend ZWSceneTest(256) As Boolean
    Friend LastComm(256) As Date
    Friend LastNodeInfo As Byte
    Friend gLogZWPollErrors As Boolean = False 'Logging
    ''' <summary>
    ''' Starts at 3 and is not changed anywhere in this class.
    ''' </summary>
    Friend gZwavePollFailures As Int16 = 3 'Commandline setting
    Friend gNoHSZWave As Boolean 'SuppliedAtStartup
    Friend AlwaysAllowNonSceneDevices As Boolean 'Hidden setting
    Friend bCooperPanic As Boolean = False 'Logging
    Friend bProtection As Boolean = False 'Logging
    Friend bConfigSet As Boolean = False 'Logging
    Friend bMeter As Boolean = False 'Logging
    Friend bScene As Boolean = False 'Logging
    Friend bIndicator As Boolean = False 'Logging
    Friend bSwitchAll As Boolean = False 'Logging
    Friend bSimpleAV As Boolean = False 'Logging
    Friend bUserCodes As Boolean = False 'Logging

    ''' <summary>
    ''' Returns the first free poll second without reserving it. The search starts at 1200 and steps
    ''' by 2. For example, with 1200 and 1202 already taken it returns 1204. Two calls with no Add
    ''' in between return the same value, so use GetNextPollSecondAndAdd when the slot must be
    ''' claimed.
    ''' </summary>
    Friend Function GetNextPollSecond() As Integer
        If PollTimes Is Nothing Then PollTimes = New List(Of Integer)
        Dim sec As Integer = 1200
        If PollTimes.Contains(sec) = False Then
            Return sec
        Else
            While True
                sec += 2
                If PollTimes.Contains(sec) = False Then Return sec
            End While
        End If
    End Function
    ''' <summary>
    ''' Uses the same 1200-then-step-2 search as GetNextPollSecond, but adds the chosen second to
    ''' PollTimes before returning it. Each call therefore hands out a different value, for example
    ''' 1200, then 1202, then 1204.
    ''' </summary>
    Friend Function GetNextPollSecondAndAdd() As Integer
        If PollTimes Is Nothing Then PollTimes = New List(Of Integer)
        Dim sec As Integer = 1200
        If PollTimes.Contains(sec) = False Then
            PollTimes.Add(sec)
            Return sec
        Else
            While True
                sec += 2
                If PollTimes.Contains(sec) = False Then
                    PollTimes.Add(sec)
                    Return sec
                End If
            End While
        End If
    End Function
    Friend Optimizing As Boolean = False
    Friend colMD As SortedList 'Job List eventually.
    ''' <summary>
    ''' Starts as True. The class-list setters set it again on each change they treat as real;
    ''' nothing in this class clears it.
    ''' </summary>
    Friend Modified As Boolean = True
#Region "Save File/DB"
    ''' <summary>
    ''' Seconds already handed out by GetNextPollSecondAndAdd. The Nothing checks in the poll
    ''' functions only matter if outside code sets this field to Nothing.
    ''' </summary>
    Friend PollTimes As New List(Of Integer)
    Private mvarSkipSave As Boolean
    ''' <summary>
    ''' While True, the node setters skip their database saves. A save happens only when the value
    ''' goes from True to False, so a batch of changes made under SkipSave is written once when it
    ''' is cleared. Setting False when it is already False, or setting True, saves nothing.
    ''' </summary>
    Friend Property SkipSave() As Boolean
        Get
            Return mvarSkipSave
        End Get
        Set(ByVal Value As Boolean)
            Dim doSave As Boolean
            doSave = False
            If Value = False Then
                If mvarSkipSave = Value Then
                    'done nothing
                Else
                    doSave = True
                End If
            End If
            mvarSkipSave = Value
            Try
                ' Any exception from the save is swallowed, so the property change stands even
                ' when the write fails.
                If doSave = True Then DoDBConfigItem(DBDoWhat.SaveZWNetwork, Me, 0)
            Catch ex As Exception
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Indexed by node id, 0 through 233. The constructor fills ids 1 to 232 with 254, and removing
    ''' or resetting a node sets its entry to 0.
    ''' </summary>
    Private mvarRID(233) As Byte 'Remote Interface ID (e.g., A460881A)
    ''' <summary>
    ''' This is the class's default property, so network(nodeId) reads or writes this value. An
    ''' invalid node id reads as 0 and its writes are ignored.
    ''' </summary>
    Default Friend Property Remote_Interface_ID(ByVal NodeID As Byte) As Byte
        Get
            If InvalidNode(NodeID) Then Return 0
            Return mvarRID(NodeID)
        End Get
        Set(ByVal Value As Byte)
            If InvalidNode(NodeID) Then Exit Property
            ' 254 and 0 are stored as given. Any other value must itself pass InvalidNode, or it
            ' is replaced with 254. For example, a value that InvalidNode rejects is saved as 254.
            If Value = 254 Or Value = 0 Then
                'device now has its own controller
            Else
                If InvalidNode(Value) Then Value = 254
            End If
            Dim doSave As Boolean = False
            If mvarRID(NodeID) = Value Then
                doSave = False
            Else
                doSave = True
            End If
            mvarRID(NodeID) = Value
            Try
                ' The save runs only when the stored byte actually changed and SkipSave is off.
                ' Any failure is ignored.
                If doSave = True Then If SkipSave = False Then DoDBConfigItem(DBDoWhat.SaveZWNetwork, Me, 0)
            Catch ex As Exception
            End Try
            If doSave = True Then
                Try
                    Dim zwstuff As clsZWDataManager.clsZWStuff = Nothing
                    zwstuff = GetStuff()
                    If zwstuff IsNot Nothing Then
                        Dim ZWA As ZWaveAPI = Nothing
                        For i As Integer = 0 To zwstuff.IFace_Count_MinusOne
                            ZWA = zwstuff.IFace_Get_ByIndex(i)
                        Next
                    End If
                Catch ex As Exception

                End Try
            End If
        End Set
    End Property
    Private mvarMC(233) As Multi_Channel_Status 'Multi Channel capable
    ''' <summary>
    ''' An invalid node id reads as Unknown. NodeRemovedCheckData and NodeReplaceResetData put
    ''' Unknown back.
    ''' </summary>
    Friend Property Multi_Channel(ByVal NodeID As Byte) As Multi_Channel_Status
        Get
            If InvalidNode(NodeID) Then Return Multi_Channel_Status.Unknown
            Return mvarMC(NodeID)
        End Get
        Set(ByVal Value As Multi_Channel_Status)
            If InvalidNode(NodeID) Then Exit Property
            Dim doSave As Boolean = False
            If mvarMC(NodeID) = Value Then
                doSave = False
            Else
                doSave = True
            End If
            mvarMC(NodeID) = Value
            Try
                If doSave = True Then If SkipSave = False Then DoDBConfigItem(DBDoWhat.SaveZWNetwork, Me, 0)
            Catch ex As Exception
            End Try
        End Set
    End Property
    Private mvarEP(233) As Byte 'Multi Channel end points
    ''' <summary>
    ''' Number of multi-channel end points per node. It reads 0 for invalid ids and is reset to 0
    ''' when a node is removed or replaced.
    ''' </summary>
    Friend Property Multi_Channel_Endpoints(ByVal NodeID As Byte) As Byte
        Get
            If InvalidNode(NodeID) Then Return 0
            Return mvarEP(NodeID)
        End Get
        Set(ByVal Value As Byte)
            If InvalidNode(NodeID) Then Exit Property
            Dim doSave As Boolean = False
            If mvarEP(NodeID) = Value Then
                doSave = False
            Else
                doSave = True
            End If
            mvarEP(NodeID) = Value
            Try
                If doSave = True Then If SkipSave = False Then DoDBConfigItem(DBDoWhat.SaveZWNetwork, Me, 0)
            Catch ex As Exception
            End Try
        End Set
    End Property
    Private mvarCP(233) As Boolean 'Class Present (not root)
    ''' <summary>
    ''' The stored flag is not enough on its own. When it is True, the getter also needs the node's
    ''' supported-class list to hold more than one entry. For example, a True flag with a one-entry
    ''' list reads False. A False flag reads False.
    ''' </summary>
    Friend Overloads Property Classes_Present(ByVal NodeID As Byte) As Boolean
        Get
            If InvalidNode(NodeID) Then Return False
            If mvarCP(NodeID) = True Then
                If mvarCS(NodeID) IsNot Nothing AndAlso mvarCS(NodeID).Count > 1 Then
                    Return True
                Else
                    Return False
                End If
            End If
            Return mvarCP(NodeID)
        End Get
        Set(ByVal Value As Boolean)
            If InvalidNode(NodeID) Then Exit Property
            Dim doSave As Boolean = False
            If mvarCP(NodeID) = Value Then
                doSave = False
            Else
                doSave = True
            End If
            mvarCP(NodeID) = Value
            Try
                If doSave = True Then If SkipSave = False Then DoDBConfigItem(DBDoWhat.SaveZWNetwork, Me, 0)
                ' Modified is raised only on a real change, after the save attempt inside the same
                ' Try. If the save throws, this line is skipped.
                If doSave = True Then Modified = True
            Catch ex As Exception
            End Try
        End Set
    End Property
    Private mvarSCP(233) As Boolean 'Secure Class Present (not root)
    Friend Overloads Property Secure_Classes_Present(ByVal NodeID As Byte) As Boolean
        Get
            If InvalidNode(NodeID) Then Return False
            Return mvarSCP(NodeID)
        End Get
        Set(ByVal Value As Boolean)
            If InvalidNode(NodeID) Then Exit Property
            Dim doSave As Boolean = False
            If mvarSCP(NodeID) = Value Then
                doSave = False
            Else
                doSave = True
            End If
            mvarSCP(NodeID) = Value
            Try
                If doSave = True Then If SkipSave = False Then DoDBConfigItem(DBDoWhat.SaveZWNetwork, Me, 0)
                If doSave = True Then Modified = True
            Catch ex As Exception
            End Try
        End Set
    End Property

    ''' <summary>
    ''' This field is Friend, unlike the other per-node arrays, so outside code can reach the lists
    ''' directly without going through CCVersion. The constructor fills every slot with an empty
    ''' list.
    ''' </summary>
    Friend mvarCCVer(233) As List(Of Class_NoObfuscation.strCCVer) 'Class Version
    ''' <summary>
    ''' Each node keeps a list of version entries with at most one entry per command class number.
    ''' Reads return 0 when there is no list, no entries, a class number of 0, or no matching entry.
    ''' </summary>
    Friend Property CCVersion(ByVal NodeID As Byte, ByVal CC As Zensys.ZWave.CommandClasses.Types) As Byte
        Get
            If InvalidNode(NodeID) Then Return 0
            If mvarCCVer(NodeID) Is Nothing Then Return 0
            If mvarCCVer(NodeID).Count < 1 Then Return 0
            Dim ccNum As Int16 = System.Convert.ToInt16(CC)
            If ccNum = 0 Then Return 0
            For Each ccv As Class_NoObfuscation.strCCVer In mvarCCVer(NodeID)
                ' Classes are matched by numeric value, not by enum identity.
                If System.Convert.ToInt16(ccv.CC) = ccNum Then
                    Return ccv.CCVer
                End If
            Next
            Return 0
        End Get
        Set(ByVal Value As Byte)
            If InvalidNode(NodeID) Then Exit Property
            ' Only defined enum values with a non-zero number are stored. Others are dropped
            ' without any error.
            If System.Enum.IsDefined(GetType(Types), CC) = False Then Exit Property
            Dim ccNum As Int16 = System.Convert.ToInt16(CC)
            If ccNum = 0 Then Exit Property
            If mvarCCVer(NodeID) Is Nothing Then mvarCCVer(NodeID) = New List(Of Class_NoObfuscation.strCCVer)
            Dim newCCV As Class_NoObfuscation.strCCVer
            If mvarCCVer(NodeID).Count > 0 Then
                For Each ccv As Class_NoObfuscation.strCCVer In mvarCCVer(NodeID)
                    If System.Convert.ToInt16(ccv.CC) = ccNum Then
                        ' The For Each stops right after Remove. Going on enumerating a List after
                        ' changing it would throw.
                        mvarCCVer(NodeID).Remove(ccv)
                        Exit For
                    End If
                Next
            End If
            ' The new entry goes at the end of the list, so updating a class's version moves it to
            ' the end. Unlike the other setters, this one never saves or sets Modified.
            newCCV = New Class_NoObfuscation.strCCVer
            newCCV.Node = NodeID
            newCCV.CC = CByte(ccNum)
            newCCV.CCVer = Value
            mvarCCVer(NodeID).Add(newCCV)
        End Set
    End Property
    ''' <summary>
    ''' Per-node list of supported (non-secure) command classes. It stays Nothing until the first
    ''' assignment, and its getter then returns Nothing rather than an empty array.
    ''' </summary>
    Private mvarCS(233) As List(Of Types)
    Friend Overloads Property Classes_Supported(ByVal NodeID As Byte) As Types()
        Get
            If InvalidNode(NodeID) Then Return Nothing
            If mvarCS(NodeID) Is Nothing Then Return Nothing
            ' ToArray returns a new array, so changes the caller makes to it do not touch the
            ' stored list.
            Return mvarCS(NodeID).ToArray
        End Get
        Set(ByVal Value As Types())
            If InvalidNode(NodeID) Then Exit Property
            ' A Nothing value leaves the stored list as it was. An empty array is stored as an
            ' empty list.
            If Value Is Nothing Then Exit Property 'should never happen
            Dim temp As New List(Of Types)
            For Each zc As Types In Value
                temp.Add(zc)
            Next
            ' temp is a list built just above, so it is never the same reference as the stored
            ' list. This flag is therefore always True, and every non-Nothing assignment saves
            ' (unless SkipSave is on) and sets Modified.
            Dim doSave As Boolean = Not (mvarCS(NodeID) Is temp)
            mvarCS(NodeID) = temp
            Try
                If doSave = True Then If SkipSave = False Then DoDBConfigItem(DBDoWhat.SaveZWNetwork, Me, 0)
                If doSave = True Then Modified = True
            Catch ex As Exception
            End Try
        End Set
    End Property
    Private mvarCC(233) As List(Of Types)
    ''' <summary>
    ''' Per-node controlled command classes. It has the same copy-in and copy-out behaviour and the
    ''' same save-on-every-assignment behaviour as Classes_Supported.
    ''' </summary>
    Friend Overloads Property Classes_Controlled(ByVal NodeID As Byte) As Types()
        Get
            If InvalidNode(NodeID) Then Return Nothing
            If mvarCC(NodeID) Is Nothing Then Return Nothing
            Return mvarCC(NodeID).ToArray
        End Get
        Set(ByVal Value As Types())
            If InvalidNode(NodeID) Then Exit Property
            If Value Is Nothing Then Exit Property 'should never happen
            Dim temp As New List(Of Types)
            For Each zc As Types In Value
                temp.Add(zc)
            Next
            ' Always True for the same reason as in Classes_Supported: the comparison is against a
            ' freshly built list.
            Dim doSave As Boolean = Not (mvarCC(NodeID) Is temp)
            mvarCC(NodeID) = temp
            Try
                If doSave = True Then If SkipSave = False Then DoDBConfigItem(DBDoWhat.SaveZWNetwork, Me, 0)
                If doSave = True Then Modified = True
            Catch ex As Exception
            End Try
        End Set
    End Property
    Private mvarCSS(233) As List(Of Types)
    ''' <summary>
    ''' Per-node command classes supported under security. NodeSupportsClass checks this list after
    ''' the non-secure one.
    ''' </summary>
    Friend Overloads Property Classes_Supported_Secure(ByVal NodeID As Byte) As Types()
        Get
            If InvalidNode(NodeID) Then Return Nothing
            If mvarCSS(NodeID) Is Nothing Then Return Nothing
            Return mvarCSS(NodeID).ToArray
        End Get
        Set(ByVal Value As Types())
            If InvalidNode(NodeID) Then Exit Property
            If Value Is Nothing Then Exit Property 'should never happen
            Dim temp As New List(Of Types)
            For Each zc As Types In Value
                temp.Add(zc)
            Next
            ' Always True here too, so each assignment saves and raises Modified.
            Dim doSave As Boolean = Not (mvarCSS(NodeID) Is temp)
            mvarCSS(NodeID) = temp
            Try
                If doSave = True Then If SkipSave = False Then DoDBConfigItem(DBDoWhat.SaveZWNetwork, Me, 0)
                If doSave = True Then Modified = True
            Catch ex As Exception
            End Try
        End Set
    End Property
    Private mvarCCS(233) As List(Of Types)
    ''' <summary>
    ''' Per-node command classes controlled under security. It works like the other class-list
    ''' properties, and NodeSupportsClass does not consult it.
    ''' </summary>
    Friend Overloads Property Classes_Controlled_Secure(ByVal NodeID As Byte) As Types()
        Get
            If InvalidNode(NodeID) Then Return Nothing
            If mvarCCS(NodeID) Is Nothing Then Return Nothing
            Return mvarCCS(NodeID).ToArray
        End Get
        Set(ByVal Value As Types())
            If InvalidNode(NodeID) Then Exit Property
            If Value Is Nothing Then Exit Property 'should never happen
            Dim temp As New List(Of Types)
            For Each zc As Types In Value
                temp.Add(zc)
            Next
            ' Always True for the same fresh-list reason as the other class-list setters.
            Dim doSave As Boolean = Not (mvarCCS(NodeID) Is temp)
            mvarCCS(NodeID) = temp
            Try
                If doSave = True Then If SkipSave = False Then DoDBConfigItem(DBDoWhat.SaveZWNetwork, Me, 0)
                If doSave = True Then Modified = True
            Catch ex As Exception
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Device overload: it hands off to the node-id version using the device's Node_ID. A Nothing
    ''' device is treated as not supporting anything.
    ''' </summary>
    Friend Overloads Function NodeSupportsClass(ByRef zd As clsZWaveDevice, ByVal zwclass As Types) As Boolean
        If zd Is Nothing Then Return False
        Return NodeSupportsClass(zd.Node_ID, zwclass)
    End Function
    ''' <summary>
    ''' The class counts as supported if its number appears in either the non-secure or the secure
    ''' supported list. Controlled lists are not checked. For example, a class found only in the
    ''' secure list still returns True.
    ''' </summary>
    Friend Overloads Function NodeSupportsClass(ByVal NodeID As Byte, ByVal zwclass As Types) As Boolean
        If InvalidNode(NodeID) Then Return False
        If mvarCS(NodeID) IsNot Nothing AndAlso mvarCS(NodeID).Count > 0 Then
            For Each zc As Types In mvarCS(NodeID)
                If Convert.ToInt16(zc) = Convert.ToInt16(zwclass) Then Return True
            Next
        End If
        If mvarCSS(NodeID) IsNot Nothing AndAlso mvarCSS(NodeID).Count > 0 Then
            For Each zc As Types In mvarCSS(NodeID)
                If Convert.ToInt16(zc) = Convert.ToInt16(zwclass) Then Return True
            Next
        End If
        Return False
    End Function
    Private mvarZWRoot(233) As clsZWaveRoot_3dot0
    ''' <summary>
    ''' The getter fills an empty slot from the main interface's LocalRoot, but only once that
    ''' interface reports InitFull and has a root for the node. Otherwise it returns whatever is
    ''' stored, which may be Nothing.
    ''' </summary>
    Friend Property ZWRoot(ByVal NodeID As Byte) As clsZWaveRoot_3dot0
        Get
            Dim zwstuff As clsZWDataManager.clsZWStuff = Nothing
            If InvalidNode(NodeID) Then Return Nothing
            If mvarZWRoot(NodeID) Is Nothing Then
                zwstuff = GetStuff()
                If zwstuff IsNot Nothing Then
                    If zwstuff.gZWave IsNot Nothing AndAlso zwstuff.gZWave.ZWMain IsNot Nothing AndAlso zwstuff.gZWave.ZWMain.InitFull = True Then
                        If zwstuff.gZWave.ZWMain.LocalRoot(NodeID) IsNot Nothing Then mvarZWRoot(NodeID) = zwstuff.gZWave.ZWMain.LocalRoot(NodeID)
                    End If
                End If
            End If
            Return mvarZWRoot(NodeID)
        End Get
        Set(ByVal Value As clsZWaveRoot_3dot0)
            ' When the index is not a valid node, the id is taken from the assigned root instead.
            ' The write is dropped if that id is also invalid or there is no root.
            If InvalidNode(NodeID) Then
                If Value Is Nothing OrElse InvalidNode(Value.NodeID) Then
                    Exit Property
                Else
                    NodeID = Value.NodeID
                End If
            End If
            ' Assigning Nothing first tries to copy the live LocalRoot for the node from the fully
            ' initialised main interface. Only when that is not available does the slot become
            ' Nothing.
            If Value Is Nothing Then
                Dim zwstuff As clsZWDataManager.clsZWStuff = Nothing
                zwstuff = GetStuff()
                If zwstuff IsNot Nothing Then
                    If zwstuff.gZWave IsNot Nothing AndAlso zwstuff.gZWave.ZWMain IsNot Nothing AndAlso zwstuff.gZWave.ZWMain.InitFull = True Then
                        If zwstuff.gZWave.ZWMain.LocalRoot(NodeID) IsNot Nothing Then
                            mvarZWRoot(NodeID) = zwstuff.gZWave.ZWMain.LocalRoot(NodeID)
                            Exit Property
                        End If
                    End If
                End If
            End If
            mvarZWRoot(NodeID) = Value
        End Set
    End Property
    ''' <summary>
    ''' The four raw HomeID bytes. They also decide, through HomeID, which controller data and
    ''' devices belong to this network.
    ''' </summary>
    Private mvarHomeIDRaw(3) As Byte 'Home ID, as reported by the controller. Note: Not the command class Home ID info.
    Private mvarHomeIDSet As Boolean = False 'not stored, set if mvarHomeIDRaw is set.
    Private mvarHomeID As String = "" 'ascii string of Raw
    ''' <summary>
    ''' The getter returns the internal array itself, so writing into it changes the stored bytes
    ''' without updating the HomeID string. The setter takes only a 4-byte array. Nothing or any
    ''' other length zeroes the bytes and marks the HomeID as unset, so HomeID reads as an empty
    ''' string.
    ''' </summary>
    Public Property HomeIDRaw() As Byte()
        Get
            Return mvarHomeIDRaw
        End Get
        Set(ByVal Value() As Byte)
            If Value Is Nothing Then
                mvarHomeIDSet = False
                mvarHomeID = ""
                For i As Integer = 0 To 3
                    mvarHomeIDRaw(i) = Nothing
                Next
            Else
                If Value.Length <> 4 Then
                    mvarHomeIDSet = False
                    mvarHomeID = ""
                    For i As Integer = 0 To 3
                        mvarHomeIDRaw(i) = Nothing
                    Next
                Else
                    For i As Integer = 0 To 3
                        mvarHomeIDRaw(i) = Value(i)
                    Next
                    mvarHomeIDSet = True
                    SetHomeID()
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' Builds the text HomeID as two uppercase hex digits per byte, in array order. For example,
    ''' bytes 10, 27, 2, 255 become "0A" "1B" "02" "FF", giving "0A1B02FF". PadLeft supplies the
    ''' leading zero that Hex leaves off.
    ''' </summary>
    Private Sub SetHomeID()
        Dim mybyte As String = ""
        Dim mystring As String = ""
        If mvarHomeIDRaw Is Nothing Then
            mvarHomeID = ""
        Else
            If mvarHomeIDRaw.Length <> 4 Then
                mvarHomeID = ""
            Else
                mybyte = Hex(mvarHomeIDRaw(0))
                mybyte = mybyte.PadLeft(2, "0"c)
                mystring = mybyte
                mybyte = Hex(mvarHomeIDRaw(1))
                mybyte = mybyte.PadLeft(2, "0"c)
                mystring &= mybyte
                mybyte = Hex(mvarHomeIDRaw(2))
                mybyte = mybyte.PadLeft(2, "0"c)
                mystring &= mybyte
                mybyte = Hex(mvarHomeIDRaw(3))
                mybyte = mybyte.PadLeft(2, "0"c)
                mystring &= mybyte
                mvarHomeID = mystring.ToUpper
            End If
        End If
    End Sub
    ''' <summary>
    ''' While the bytes are not marked as set, reading HomeID runs them back through the HomeIDRaw
    ''' setter. That formats the text and marks it set, so the string always reflects the four bytes
    ''' held at the moment of the first read.
    ''' </summary>
    Friend ReadOnly Property HomeID() As String
        Get
            If mvarHomeID Is Nothing Then mvarHomeID = ""
            If mvarHomeIDSet = False Then
                If mvarHomeIDRaw IsNot Nothing Then
                    If mvarHomeIDRaw.Length = 4 Then
                        HomeIDRaw = mvarHomeIDRaw
                    End If
                End If
            End If
            If mvarHomeIDSet = False Then Return ""
            Return mvarHomeID
        End Get
    End Property
    ''' <summary>
    ''' Scene table keyed by the scene name, trimmed and uppercased, so names match regardless of
    ''' case and surrounding spaces. It is sorted by that key.
    ''' </summary>
    Private gZWScenes As SortedList
    ''' <summary>
    ''' Returns False for a Nothing scene, a blank name, a name that is already taken under the
    ''' normalised key, or an Add that throws. The stored key is fixed when the scene is added, so
    ''' renaming the scene object afterwards does not move it.
    ''' </summary>
    Friend Function Scene_Add(ByRef ZWS As clsZWScene) As Boolean
        If gZWScenes Is Nothing Then gZWScenes = New SortedList
        If ZWS Is Nothing Then Return False
        If ZWS.SceneName Is Nothing Then Return False
        If String.IsNullOrEmpty(ZWS.SceneName.Trim) = True Then Return False
        If gZWScenes.ContainsKey(ZWS.SceneName.Trim.ToUpper) = True Then
            Return False
        Else
            Try
                SyncLock gZWScenes.SyncRoot
                    gZWScenes.Add(ZWS.SceneName.Trim.ToUpper, ZWS)
                End SyncLock
            Catch ex As Exception
                Return False
            End Try
            Return True
        End If
    End Function
    ''' <summary>
    ''' Does nothing unless Confirm is True. Otherwise it empties the table, creating it if missing.
    ''' </summary>
    Friend Sub Scene_ClearAll(ByVal Confirm As Boolean)
        If Confirm = False Then Exit Sub
        If gZWScenes Is Nothing Then
            gZWScenes = New SortedList
        Else
            SyncLock gZWScenes.SyncRoot
                gZWScenes.Clear()
            End SyncLock
        End If
    End Sub
    Friend Function Scene_Exists(ByVal SceneName As String) As Boolean
        If gZWScenes Is Nothing Then Return False
        If gZWScenes.Count < 1 Then Return False
        If SceneName Is Nothing Then Return False
        If String.IsNullOrEmpty(SceneName.Trim) = True Then Return False
        If gZWScenes.ContainsKey(SceneName.Trim.ToUpper) = True Then Return True
        Return False
    End Function
    ''' <summary>
    ''' Reports success whenever the name ends up absent, including when the table is missing or
    ''' empty or the name was never there. False comes only from a Nothing or blank name, or from a
    ''' Remove that throws.
    ''' </summary>
    Friend Function Scene_Remove(ByVal SceneName As String) As Boolean
        If gZWScenes Is Nothing Then Return True
        If gZWScenes.Count < 1 Then Return True
        If SceneName Is Nothing Then Return False
        If String.IsNullOrEmpty(SceneName.Trim) = True Then Return False
        If gZWScenes.ContainsKey(SceneName.Trim.ToUpper) = False Then
            Return True
        Else
            Try
                SyncLock gZWScenes.SyncRoot
                    gZWScenes.Remove(SceneName.Trim.ToUpper)
                End SyncLock
            Catch ex As Exception
                Return False
            End Try
            Return True
        End If
    End Function
    ''' <summary>
    ''' Looks the scene up by its normalised key. A missing key makes SortedList.Item return
    ''' Nothing, so an unknown name returns Nothing.
    ''' </summary>
    Friend Overloads Function Scene_Get(ByVal SceneName As String) As clsZWScene
        If gZWScenes Is Nothing Then Return Nothing
        If gZWScenes.Count < 1 Then Return Nothing
        If SceneName Is Nothing Then Return Nothing
        If String.IsNullOrEmpty(SceneName.Trim) = True Then Return Nothing
        Dim tZWScene As clsZWScene = Nothing
        Try
            tZWScene = CType(gZWScenes.Item(SceneName.Trim.ToUpper), clsZWScene)
        Catch ex As Exception
            tZWScene = Nothing
        End Try
        Return tZWScene
    End Function
    ''' <summary>
    ''' Walks the scenes in sorted-name order and returns the first one whose non-zero HomeScene or
    ''' AspireScene equals SceneID. HomeScene is checked first for each scene. An id of 0 returns
    ''' Nothing.
    ''' </summary>
    Friend Overloads Function Scene_Get(ByVal SceneID As Byte) As clsZWScene
        If SceneID < 1 Then Return Nothing
        If SceneID > 255 Then Return Nothing
        If gZWScenes Is Nothing Then Return Nothing
        If gZWScenes.Count < 1 Then Return Nothing
        Dim tZWScene As clsZWScene = Nothing
        For i As Integer = 0 To gZWScenes.Count - 1
            tZWScene = CType(gZWScenes.GetByIndex(i), clsZWScene)
            If tZWScene Is Nothing Then Continue For
            If tZWScene.HomeScene > 0 Then
                If tZWScene.HomeScene = SceneID Then Return tZWScene
            End If
            If tZWScene.AspireScene > 0 Then
                If tZWScene.AspireScene = SceneID Then Return tZWScene
            End If
        Next
        Return Nothing
    End Function
    Friend Function Scene_Count() As Integer
        If gZWScenes Is Nothing Then Return 0
        Return gZWScenes.Count
    End Function
    ''' <summary>
    ''' Returns 0 when the table is missing but -1 when it exists and is empty. A loop from 0 to
    ''' this value therefore runs once on a missing table.
    ''' </summary>
    Friend Function Scene_Count_MinusOne() As Integer
        If gZWScenes Is Nothing Then Return 0
        Return gZWScenes.Count - 1
    End Function
    ''' <summary>
    ''' Index refers to the sorted-name position, so the same index can point to a different scene
    ''' after scenes are added or removed.
    ''' </summary>
    Friend Function Scene_Get_ByIndex(ByVal Index As Integer) As clsZWScene
        If gZWScenes Is Nothing Then Return Nothing
        If gZWScenes.Count < 1 Then Return Nothing
        If Index < 0 Then Return Nothing
        If Index > Scene_Count_MinusOne() Then Return Nothing
        Dim tZWScene As clsZWScene = Nothing
        Try
            tZWScene = CType(gZWScenes.GetByIndex(Index), clsZWScene)
        Catch ex As Exception
            tZWScene = Nothing
        End Try
        Return tZWScene
    End Function
#End Region 'End Contained Stuff
    Friend SISNodeID As Byte
    Friend SISNodeIDRetrieved As Boolean = False
    ''' <summary>
    ''' Builds the node list on first use, when it is empty, or when it is flagged dirty. The list
    ''' holds one root per node id across all interfaces.
    ''' </summary>
    Public ReadOnly Property GetNodeList() As clsZWaveRoot_3dot0()
        Get
            If mvarNodeList Is Nothing OrElse mvarNodeList.Count < 1 Then
                UpdateNodeList_Real()
            Else
                If NodeListDirty Then UpdateNodeList_Real()
            End If
            Return mvarNodeList
        End Get
    End Property
    ''' <summary>
    ''' Runs the same lazy rebuild as GetNodeList, so the count matches the list just returned.
    ''' </summary>
    Friend ReadOnly Property NodeCount() As Byte
        Get
            If mvarNodeList Is Nothing OrElse mvarNodeList.Count < 1 Then
                UpdateNodeList_Real()
            Else
                If NodeListDirty Then UpdateNodeList_Real()
            End If
            Return mvarNodeCount
        End Get
    End Property
    Private mvarNodeCount As Byte
    Private inUpdateNodeList As Boolean
    Private NodeListDirty As Boolean = False
    Private mvarNodeList() As clsZWaveRoot_3dot0
    ''' <summary>
    ''' Forces a rebuild even when the cached list is neither empty nor dirty.
    ''' </summary>
    Friend Sub UpdateNodeList()
        UpdateNodeList_Real()
    End Sub
    Private Sub UpdateNodeList_Real()
        ' If another rebuild is running, this waits by polling every 10 ms. After 2 seconds it
        ' goes ahead anyway, even if that rebuild has not finished.
        If inUpdateNodeList = True Then
            Dim sw As New Stopwatch
            sw.Start()
            Do
                DoWait(10)
            Loop Until inUpdateNodeList = False Or sw.ElapsedMilliseconds > 2000
        End If
        inUpdateNodeList = True

        ' The list is cleared before the rebuild. A caller that reads it while this runs, or after
        ' an early exit or exception below, sees Nothing and a count of 0.
        mvarNodeCount = 0
        mvarNodeList = Nothing

        Dim tList As New List(Of clsZWaveRoot_3dot0)

        Dim zwstuff As clsZWDataManager.clsZWStuff = Nothing
        Try
            zwstuff = GetStuff()
        Catch ex As Exception
            zwstuff = Nothing
        End Try
        ' With no controller data or no interfaces, the list stays Nothing. The next GetNodeList
        ' or NodeCount call will then try again.
        If zwstuff Is Nothing Then
            inUpdateNodeList = False
            Exit Sub
        End If
        If zwstuff.IFace_Count < 1 Then
            inUpdateNodeList = False
            Exit Sub
        End If

        Dim tListB As New List(Of Byte)

        Dim ZWA As ZWaveAPI = Nothing
        Try
            For i As Integer = 0 To zwstuff.IFace_Count_MinusOne
                ZWA = zwstuff.IFace_Get_ByIndex(i)
                If ZWA Is Nothing Then Continue For
                If ZWA.InitFull = False Then Continue For
                ' Interfaces that have not finished full init are skipped. Node ids 1 to 232 are
                ' scanned, and tListB keeps only the first interface's root for each id. For
                ' example, if interfaces 0 and 1 both report node 5, only interface 0's root for
                ' node 5 is listed.
                For j As Byte = 1 To 232
                    If tListB.Contains(j) = False Then
                        If ZWA.LocalRoot(j) IsNot Nothing AndAlso ZWA.LocalRoot(j).Exists = True Then
                            tList.Add(ZWA.LocalRoot(j))
                            tListB.Add(j)
                        End If
                    End If
                Next
            Next
            mvarNodeList = tList.ToArray
            ' The count fits in a Byte because at most 232 distinct node ids can be added.
            mvarNodeCount = CByte(tList.Count)
            inUpdateNodeList = False
            NodeListDirty = False
        Catch ex As Exception
            ' On failure the list and count stay cleared and the dirty flag is left as it was. The
            ' error is logged along with this network's HomeID.
            inUpdateNodeList = False
            LogError("Exception in HomeRoot (" & HomeID & ") at " & Erl().ToString & " :" & ex.Message, Nothing, "")
            LogDebug("Exception in HomeRoot (" & HomeID & ") at " & Erl().ToString & " :" & ex.Message, Nothing, "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns the devices whose HomeID matches this network. The result is cached and rebuilt when
    ''' there is no cache yet, when DevicesChangedEvent has fired, or when DM's device count has
    ''' changed. The cached list itself is returned, so callers share one instance and should not
    ''' change it.
    ''' </summary>
    Friend Function MyDevices() As List(Of clsZWaveDevice)
        Dim tList As New List(Of clsZWaveDevice)
        If DM Is Nothing Then Return tList
        If DM.Device_Count < 1 Then Return tList
        If colout_cache Is Nothing Or devices_dirty = True Or colout_count <> DM.Device_Count() Then
            devices_dirty = False
            Dim zd As clsZWaveDevice = Nothing
            Dim allDevices() As clsZWaveDevice = Nothing
            allDevices = DM.Device_Get_All
            ' An empty result from DM still replaces the cache and records the current count, so
            ' an empty list is cached as well.
            If allDevices Is Nothing Then GoTo doMyDevices
            If allDevices.Count < 1 Then GoTo doMyDevices
            For Each zd In allDevices
                If zd Is Nothing Then Continue For
                If zd.HomeID Is Nothing Then Continue For
                If zd.HomeID = Me.HomeID Then
                    tList.Add(zd)
                End If
            Next
doMyDevices:
            colout_cache = tList
            colout_count = DM.Device_Count()
            Return tList
        Else
            Return colout_cache
        End If
    End Function
    Private colout_cache As List(Of clsZWaveDevice)
    Private devices_dirty As Boolean
    Private colout_count As Integer

    ''' <summary>
    ''' Hooked to DM.DevicesChanged in the constructor. It only flags the cache, so the rebuild
    ''' waits until the next MyDevices call.
    ''' </summary>
    Public Sub DevicesChangedEvent()
        devices_dirty = True
    End Sub

    ''' <summary>
    ''' Not cached: each call scans all of DM's devices and keeps those that are marked PARENT and
    ''' share this network's HomeID.
    ''' </summary>
    Friend Function MyDevicesParents() As List(Of clsZWaveDevice)
        Dim tList As New List(Of clsZWaveDevice)
        If DM Is Nothing Then Return tList
        If DM.Device_Count < 1 Then Return tList
        Dim zd As clsZWaveDevice = Nothing
        Dim allDevices() As clsZWaveDevice = Nothing
        allDevices = DM.Device_Get_All
        If allDevices Is Nothing Then GoTo doMyDevicesP
        If allDevices.Count < 1 Then GoTo doMyDevicesP
        For Each zd In allDevices
            If zd Is Nothing Then Continue For
            If zd.HomeID Is Nothing Then Continue For
            If zd.PARENT = False Then Continue For
            If zd.HomeID = Me.HomeID Then
                tList.Add(zd)
            End If
        Next
        Return tList
doMyDevicesP:
        Return tList
    End Function
    ''' <summary>
    ''' Orders this network's devices by DeviceName, optionally keeping only PARENT devices. A name
    ''' that is already in the list gets "_" and the device's dvRef added to its key. If the Add
    ''' still fails, the device is left out without any error.
    ''' </summary>
    Friend Function MyDevicesSortedName(Optional ByVal ParentOnly As Boolean = False) As List(Of clsZWaveDevice)
        Dim tList As New List(Of clsZWaveDevice)
        Dim sList As New SortedList
        If DM Is Nothing Then Return tList
        If DM.Device_Count < 1 Then Return tList
        Dim zd As clsZWaveDevice = Nothing
        Dim allDevices() As clsZWaveDevice = Nothing
        allDevices = DM.Device_Get_All
        If allDevices Is Nothing Then GoTo doMyDevicesSN
        If allDevices.Count < 1 Then GoTo doMyDevicesSN
        For Each zd In allDevices
            If zd Is Nothing Then Continue For
            If zd.HomeID Is Nothing Then Continue For
            If zd.HomeID = Me.HomeID Then
                If ParentOnly = False Or (ParentOnly = True And zd.PARENT = True) Then
                    If sList.ContainsKey(DeviceName(zd)) = True Then
                        Try
                            sList.Add(DeviceName(zd) & "_" & zd.dvRef.ToString, zd)
                        Catch ex As Exception

                        End Try
                    Else
                        Try
                            sList.Add(DeviceName(zd), zd)
                        Catch ex As Exception

                        End Try
                    End If
                End If
            End If
        Next
doMyDevicesSN:
        If sList Is Nothing Then Return tList
        If sList.Count < 1 Then Return tList
        For i As Integer = 0 To sList.Count - 1
            zd = CType(sList.GetByIndex(i), clsZWaveDevice)
            tList.Add(zd)
        Next
        Return tList
    End Function
    ''' <summary>
    ''' Orders this network's devices by node, optionally keeping only PARENT devices. The key is
    ''' the node id padded to three digits, a dash, then the Address. For example, node 7 gives
    ''' "007-" plus its Address, so it sorts before node 12 ("012-..."), where an unpadded "7" would
    ''' sort after "12". Key clashes are handled as in MyDevicesSortedName.
    ''' </summary>
    Friend Function MyDevicesSortedNode(Optional ByVal ParentOnly As Boolean = False) As List(Of clsZWaveDevice)
        Dim tList As New List(Of clsZWaveDevice)
        Dim sList As New SortedList
        If DM Is Nothing Then Return tList
        If DM.Device_Count < 1 Then Return tList
        Dim zd As clsZWaveDevice = Nothing
        Dim allDevices() As clsZWaveDevice = Nothing
        allDevices = DM.Device_Get_All
        If allDevices Is Nothing Then GoTo doMyDevicesSNode
        If allDevices.Count < 1 Then GoTo doMyDevicesSNode
        Dim tName As String = ""
        For Each zd In allDevices
            If zd Is Nothing Then Continue For
            If zd.HomeID Is Nothing Then Continue For
            If zd.HomeID = Me.HomeID Then
                tName = zd.Node_ID.ToString("000") & "-" & zd.Address
                If ParentOnly = False Or (ParentOnly = True And zd.PARENT = True) Then
                    If sList.ContainsKey(tName) = True Then
                        Try
                            sList.Add(tName & "_" & zd.dvRef.ToString, zd)
                        Catch ex As Exception

                        End Try
                    Else
                        Try
                            sList.Add(tName, zd)
                        Catch ex As Exception

                        End Try
                    End If
                End If
            End If
        Next
doMyDevicesSNode:
        If sList Is Nothing Then Return tList
        If sList.Count < 1 Then Return tList
        For i As Integer = 0 To sList.Count - 1
            zd = CType(sList.GetByIndex(i), clsZWaveDevice)
            tList.Add(zd)
        Next
        Return tList
    End Function

    ''' <summary>
    ''' Forgets a node everywhere. On each interface that still shows it as existing, the root is
    ''' replaced by a fresh one marked as not existing. Then every per-node class, version and
    ''' multi-channel entry here is reset, and the network is saved straight away without checking
    ''' SkipSave.
    ''' </summary>
    Friend Sub NodeRemovedCheckData(ByVal NodeID As Byte)
        If InvalidNode(NodeID) Then Exit Sub
        Dim zwstuff As clsZWDataManager.clsZWStuff = GetStuff()
        If zwstuff Is Nothing Then Exit Sub
        If zwstuff.IFace_Count < 1 Then Exit Sub
        Dim ZWA As ZWaveAPI = Nothing
        For i As Integer = 0 To zwstuff.IFace_Count_MinusOne
            ZWA = zwstuff.IFace_Get_ByIndex(i)
            If ZWA Is Nothing Then Continue For
            If ZWA.LocalRoot(NodeID) IsNot Nothing AndAlso ZWA.LocalRoot(NodeID).Exists = True Then
                ' The replacement root is built with the interface's own network HomeID bytes, so
                ' it belongs to that interface's network.
                ZWA.LocalRoot(NodeID) = New clsZWaveRoot_3dot0(NodeID, ZWA.MyNetwork.HomeIDRaw)
                ZWA.LocalRoot(NodeID).Exists = False
            End If
        Next
        If mvarCCVer(NodeID) IsNot Nothing Then
            mvarCCVer(NodeID).Clear()
        End If
        If mvarCC(NodeID) IsNot Nothing Then
            mvarCC(NodeID).Clear()
        End If
        If mvarCCS(NodeID) IsNot Nothing Then
            mvarCCS(NodeID).Clear()
        End If
        mvarCP(NodeID) = False 'Class Present (not root)
        If mvarCS(NodeID) IsNot Nothing Then
            mvarCS(NodeID).Clear()
        End If
        If mvarCSS(NodeID) IsNot Nothing Then
            mvarCSS(NodeID).Clear()
        End If
        mvarEP(NodeID) = 0 'Multi Channel end points
        mvarMC(NodeID) = Multi_Channel_Status.Unknown 'Multi Channel capable
        ' The remote interface id goes back to 0, not to the 254 set by the constructor.
        mvarRID(NodeID) = 0 'Remote Interface ID (e.g., A460881A)
        mvarSCP(NodeID) = False 'Secure Class Present (not root)
        mvarZWRoot(NodeID) = New clsZWaveRoot_3dot0(NodeID, HomeIDRaw)
        mvarZWRoot(NodeID).Exists = False
        DoDBConfigItem(DBDoWhat.SaveZWNetwork, Me, 0)
    End Sub
    ''' <summary>
    ''' Clears the same per-node class, version, multi-channel and remote interface data as
    ''' NodeRemovedCheckData. It leaves the roots on the interfaces and in this class as they are,
    ''' then saves the network without checking SkipSave.
    ''' </summary>
    Friend Sub NodeReplaceResetData(ByVal NodeID As Byte)
        If InvalidNode(NodeID) Then Exit Sub
        If mvarCCVer(NodeID) IsNot Nothing Then
            mvarCCVer(NodeID).Clear()
        End If
        If mvarCC(NodeID) IsNot Nothing Then
            mvarCC(NodeID).Clear()
        End If
        If mvarCCS(NodeID) IsNot Nothing Then
            mvarCCS(NodeID).Clear()
        End If
        mvarCP(NodeID) = False 'Class Present (not root)
        If mvarCS(NodeID) IsNot Nothing Then
            mvarCS(NodeID).Clear()
        End If
        If mvarCSS(NodeID) IsNot Nothing Then
            mvarCSS(NodeID).Clear()
        End If
        mvarEP(NodeID) = 0 'Multi Channel end points
        mvarMC(NodeID) = Multi_Channel_Status.Unknown 'Multi Channel capable
        mvarRID(NodeID) = 0 'Remote Interface ID (e.g., A460881A)
        mvarSCP(NodeID) = False 'Secure Class Present (not root)
        DoDBConfigItem(DBDoWhat.SaveZWNetwork, Me, 0)
    End Sub

    ''' <summary>
    ''' Gets DM's controller data for this HomeID, creating it when none exists. It returns Nothing
    ''' when the HomeID bytes fail ValidHomeID, when DM is missing, or when creation fails or
    ''' throws.
    ''' </summary>
    Friend ReadOnly Property GetStuff() As clsZWDataManager.clsZWStuff
        Get
            If ValidHomeID(HomeIDRaw) = False Then Return Nothing
            If DM Is Nothing Then Return Nothing
            Dim zwstuff As clsZWDataManager.clsZWStuff = Nothing
            Try
                zwstuff = DM.IFStuff_Get(HomeID)
            Catch ex As Exception
                zwstuff = Nothing
            End Try
            If zwstuff IsNot Nothing Then
                If zwstuff.HomeID = HomeID Then
                    Return zwstuff
                End If
            End If
            If zwstuff Is Nothing Then
                Try
                    If DM.IFStuff_Create(HomeID) = False Then Return Nothing
                    zwstuff = DM.IFStuff_Get(HomeID)
                    If zwstuff IsNot Nothing Then
                        If zwstuff.gZWave Is Nothing Then
                        End If
                    End If
                Catch ex As Exception
                    zwstuff = Nothing
                End Try
            End If
            Return zwstuff
        End Get
    End Property

    ''' <summary>
    ''' Follows the same lookup-or-create path as GetStuff and returns the gZWave object from that
    ''' data, or Nothing when the data cannot be obtained.
    ''' </summary>
    Public ReadOnly Property gZWave() As clsZwave
        Get
            If ValidHomeID(HomeIDRaw) = False Then Return Nothing
            If DM Is Nothing Then Return Nothing
            Dim zwstuff As clsZWDataManager.clsZWStuff = Nothing
            Try
                zwstuff = DM.IFStuff_Get(HomeID)
            Catch ex As Exception
                zwstuff = Nothing
            End Try
            If zwstuff Is Nothing Then
                Try
                    If DM.IFStuff_Create(HomeID) = False Then Return Nothing
                    zwstuff = DM.IFStuff_Get(HomeID)
                    If zwstuff IsNot Nothing Then
                        If zwstuff.gZWave Is Nothing Then
                        End If
                    End If
                Catch ex As Exception
                    zwstuff = Nothing
                End Try
            End If
            If zwstuff Is Nothing Then Return Nothing
            Return zwstuff.gZWave
        End Get
    End Property

    ''' <summary>
    ''' The constructor sets up the scenes, the LastComm times, empty version lists and the default
    ''' remote interface id of 254 for nodes 1 to 232. DM is dereferenced here to subscribe to its
    ''' DevicesChanged event, so it must exist before this class is created.
    ''' </summary>
    Public Sub New()
        gZWScenes = New SortedList
        For i As Integer = 0 To 255
            LastComm(i) = Date.MinValue
        Next
        For i As Integer = 0 To mvarCCVer.Length - 1
            mvarCCVer(i) = New List(Of Class_NoObfuscation.strCCVer)
        Next
        For i As Integer = 1 To 232
            mvarRID(i) = 254
        Next
        ' This subscription is what sets devices_dirty, so that MyDevices rebuilds its cache after
        ' DM's devices change.
        AddHandler DM.DevicesChanged, AddressOf DevicesChangedEvent
    End Sub
End Class

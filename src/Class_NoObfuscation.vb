' Holds the data types a Z-Wave node record keeps, plus a small schedule of poll-rate changes. The
' PollChanges_ routines all work on a caller-owned List(Of PollChange) passed ByRef, so a Nothing
' list is replaced by an empty one in the caller's variable. Add and Remove keep at most one entry
' per hour:minute. GetListSorted orders the entries by time of day, and GetCurrent and GetNext use
' that order to find the rate in force now and the next change. The three association classes
' store groups in a SortedList keyed "G" plus the group number, and clsAssInformationV3 adds two
' more keyed tables for group information at the root and on endpoints.
Imports ZWaveLib.ZW_ConstantsEnums
Imports ZWaveLib.ZW_Utils
Imports Zensys.ZWave


Public Module Class_NoObfuscation
    ''' <summary>
    ''' Stamps the change with today's date at its own hour and minute, with seconds at zero. It
    ''' then deletes every existing entry with the same hour and minute and appends the new one.
    ''' After an Add the list holds exactly one entry for that minute, so a second Add at 07:30
    ''' replaces the first rather than duplicating it.
    ''' </summary>
    Public Sub PollChanges_Add(ByVal NewChange As PollChange, ByRef mvarPollChanges As List(Of PollChange))
        Dim Dest As New DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day, NewChange.ChangeAt.Hour, NewChange.ChangeAt.Minute, 0)
        NewChange.ChangeAt = Dest
        ' ByRef lets a Nothing list be replaced with a new one that the caller then keeps.
        If mvarPollChanges Is Nothing Then mvarPollChanges = New List(Of PollChange)
        Dim Rec As PollChange
        Dim p As Integer = 0
        If mvarPollChanges.Count > 0 Then
            ' The index only advances when nothing is removed, because RemoveAt shifts the next
            ' element into slot p. With entries [07:30, 07:30, 09:00] and a new 07:30, both 07:30
            ' entries are removed at p = 0, then p steps past 09:00.
            Do
                Rec = mvarPollChanges(p)
                If Rec.ChangeAt.Hour = Dest.Hour AndAlso Rec.ChangeAt.Minute = Dest.Minute Then
                    mvarPollChanges.RemoveAt(p)
                Else
                    p += 1
                End If
                ' This also ends the loop when removals empty the list: Count - 1 becomes -1 and p
                ' = 0 exceeds it.
                If p > mvarPollChanges.Count - 1 Then Exit Do
            Loop
        End If
        ' The list order is insertion order, not time order; callers that need time order go
        ' through PollChanges_GetListSorted.
        mvarPollChanges.Add(NewChange)
    End Sub

    ''' <summary>
    ''' Deletes every entry whose hour and minute match ChangeAt; the date and seconds of ChangeAt
    ''' are ignored. If nothing matches, the list is left as it was.
    ''' </summary>
    Friend Sub PollChanges_Remove(ByVal ChangeAt As DateTime, ByRef mvarPollChanges As List(Of PollChange))
        If mvarPollChanges Is Nothing Then mvarPollChanges = New List(Of PollChange)
        Dim Rec As PollChange
        Dim p As Integer = 0
        If mvarPollChanges.Count < 1 Then Return
        ' Same remove-or-advance loop as PollChanges_Add, so consecutive matches are all removed
        ' without skipping any.
        Do
            Rec = mvarPollChanges(p)
            If Rec.ChangeAt.Hour = ChangeAt.Hour AndAlso Rec.ChangeAt.Minute = ChangeAt.Minute Then
                mvarPollChanges.RemoveAt(p)
            Else
                p += 1
            End If
            If p > mvarPollChanges.Count - 1 Then Exit Do
        Loop
    End Sub

    ''' <summary>
    ''' Builds a new SortedList keyed by the entry's time as "HH:mm". Because the format is
    ''' zero-padded 24-hour time, string order equals chronological order: "06:00" sorts before
    ''' "18:00". The caller's list is not reordered.
    ''' </summary>
    Friend Function PollChanges_GetListSorted(ByRef mvarPollChanges As List(Of PollChange)) As SortedList
        If mvarPollChanges Is Nothing Then mvarPollChanges = New List(Of PollChange)
        Dim SL As SortedList = New SortedList
        If mvarPollChanges.Count < 1 Then Return SL
        For Each PC As PollChange In mvarPollChanges
            ' A second entry with the same "HH:mm" makes SortedList.Add throw; the exception is
            ' swallowed, so the first entry for that minute is kept and later ones are dropped.
            Try
                SL.Add(PC.ChangeAt.ToString("HH:mm"), PC)
            Catch ex As Exception

            End Try
        Next
        Return SL
    End Function

    ''' <summary>
    ''' Returns the rate from the latest change whose time of day is already past; PollRate is the
    ''' default when no change qualifies. With changes 06:00→30 and 18:00→300: at 12:00 it returns
    ''' 30, at 20:00 it returns 300, and at 05:00 it returns PollRate. It does not carry over the
    ''' 18:00 rate from the previous evening.
    ''' </summary>
    Friend Function PollChanges_GetCurrent(ByRef mvarPollChanges As List(Of PollChange), ByRef PollRate As Integer) As Integer
        If mvarPollChanges Is Nothing Then mvarPollChanges = New List(Of PollChange)
        ' Returns the current point on the schedule
        Dim RecTemp As PollChange
        Dim PCLastFound As PollChange
        If mvarPollChanges.Count < 1 Then Return PollRate
        ' Start at midnight 
        PCLastFound.ChangeAt = New DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day, 0, 0, 0)
        ' bFound stays False until a change that has passed today is found; until then the
        ' midnight placeholder's PollRate applies.
        Dim bFound As Boolean = False

        ' Seeds the placeholder with the default rate so it has a value before any entry is
        ' checked.
        PCLastFound.ChangeTo = PollRate
        Dim Lst = PollChanges_GetListSorted(mvarPollChanges)
        If Lst Is Nothing Then Return PollRate
        If Lst.Count < 1 Then Return PollRate
        ' Entries arrive in ascending time order, so each qualifying entry replaces the last one.
        ' The >= test against the midnight start lets an entry at exactly 00:00 count once the
        ' clock has passed midnight.
        For A As Integer = 0 To Lst.Count - 1
            RecTemp = Lst.GetByIndex(A)
            ' Only changes already passed today count; keep the latest of them
            If RecTemp.ChangeAt.TimeOfDay < DateTime.Now.TimeOfDay Then
                If RecTemp.ChangeAt.TimeOfDay >= PCLastFound.ChangeAt.TimeOfDay Then
                    bFound = True
                    PCLastFound.ChangeAt = RecTemp.ChangeAt
                    PCLastFound.ChangeTo = RecTemp.ChangeTo
                End If
            End If
        Next
        ' bFound separates "nothing has passed yet today" from a real match, so the default rate
        ' is returned in the first case.
        If Not bFound Then Return PollRate

        Return PCLastFound.ChangeTo
    End Function

    ''' <summary>
    ''' Gets the next rate change in the day - could be tomorrow
    ''' </summary>
    Friend Function PollChanges_GetNext(ByRef PCNext As PollChange, ByRef mvarPollChanges As List(Of PollChange), ByRef PollRate As Integer) As Boolean
        If mvarPollChanges Is Nothing Then mvarPollChanges = New List(Of PollChange)
        ' Returns the current point on the schedule
        Dim PCLastFound As PollChange, Rec As PollChange
        Dim PCIndex As Integer = -1
        If mvarPollChanges.Count < 1 Then Return False
        ' Start at midnight - find the latest change already passed
        PCLastFound.ChangeAt = New DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day, 0, 0, 0)
        Dim dChangesAt = PCLastFound.ChangeAt

        PCLastFound.ChangeTo = PollRate
        Dim Lst = PollChanges_GetListSorted(mvarPollChanges)
        If Lst Is Nothing Then Return False
        If Lst.Count < 1 Then Return False
        For A As Integer = 0 To Lst.Count - 1
            Rec = Lst.GetByIndex(A)
            ' Strict less-than: a change at 12:00 is still "next" when the clock reads exactly
            ' 12:00:00.000.
            If Rec.ChangeAt.TimeOfDay < DateTime.Now.TimeOfDay Then
                If Rec.ChangeAt.TimeOfDay >= PCLastFound.ChangeAt.TimeOfDay Then
                    PCIndex = A
                    PCLastFound.ChangeAt = Rec.ChangeAt
                    PCLastFound.ChangeTo = Rec.ChangeTo
                End If
            End If
        Next
        ' now get the next listing after
        PCIndex += 1
        If PCIndex > Lst.Count - 1 Then PCIndex = 0
        Try
            ' PCNext is returned exactly as stored, so its date part stays the date it was given
            ' in PollChanges_Add and is not moved forward to tomorrow on wrap.
            PCNext = Lst.GetByIndex(PCIndex)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function


    <Serializable()>
    Public Class ZWaveVersionInfo
        Public _LibType As Zensys.ZWave.Enums.Libraries = Nothing
        Public _ZWave As Single
        Public _App As Single
        Public _AppString As String

        Public _Hardware As Byte
        Public _Firm_Sub_0 As Single
        Public _Firm_Sub_1 As Single
        Public _Firm_Sub_2 As Single

        ''' <summary>
        ''' Copies every field from Source onto this instance, so existing references to this object
        ''' see the new values. A Nothing source leaves the object unchanged.
        ''' </summary>
        Sub CopyFrom(ByRef Source As ZWaveVersionInfo)
            If Source Is Nothing Then Return
            With Me
                ._LibType = Source._LibType
                ._ZWave = Source._ZWave
                ._App = Source._App
                ._AppString = Source._AppString
                ._Hardware = Source._Hardware
                ._Firm_Sub_0 = Source._Firm_Sub_0
                ._Firm_Sub_1 = Source._Firm_Sub_1
                ._Firm_Sub_2 = Source._Firm_Sub_2

            End With
        End Sub

        ''' <summary>
        ''' A zero _ZWave value is read as "not yet known". Otherwise the text has the form "Lib:
        ''' &lt;ZWave&gt; App: &lt;AppString&gt;".
        ''' </summary>
        Public Function ToVersionString() As String
            If _ZWave = 0 Then Return "(Unknown)"
            Return "Lib: " & _ZWave.ToString & " App: " & _AppString.ToString
        End Function

        ''' <summary>
        ''' _AppString starts empty rather than Nothing, so ToVersionString can call ToString on it
        ''' directly after construction.
        ''' </summary>
        Public Sub New()
            _AppString = ""
        End Sub
    End Class

    <Serializable()>
    Friend Class clsSendTestNode
        Public NodeID As Byte
        Public PowerLevel As ZW_POWERLEVEL_Level
        Public Count As UShort
        Public Success As UShort
        Public Start As DateTime
        Public Complete As DateTime
        Public Status As ZW_POWERLEVEL_TEST_NODE_RESULT
        Public Priority As Boolean
        Public Sub New()
            NodeID = 0
            Count = 0
            Success = 0
            ' Start and Complete stay at DateTime.MinValue until they are assigned.
            Start = DateTime.MinValue
            Complete = DateTime.MinValue
            Status = &HFE
            Priority = False
        End Sub
    End Class

    <Serializable()>
    Public Structure PollChange
        Public ChangeAt As DateTime
        Public ChangeTo As Integer
    End Structure

    <Serializable()>
    Public Class clsConfigParameter
        Public Parameter As Byte
        Public Size As Byte ' Value size in bytes

        ''' <summary>
        ''' Shared backing value for every Value property below; writing through one view changes
        ''' what all the others read.
        ''' </summary>
        Private mvarValue As UInt32
        ''' <summary>
        ''' LastRead and LastWrite stay at DateTime.MinValue until they are assigned.
        ''' </summary>
        Public LastRead As DateTime = DateTime.MinValue
        Public LastWrite As DateTime = DateTime.MinValue

        Public Property Value4 As Integer
            Get
                ' Convert is range-checked, so the conversion succeeds only while the stored value
                ' fits in an Int32.
                Return Convert.ToInt32(mvarValue)
            End Get
            Set(value As Integer)
                mvarValue = Convert.ToUInt32(value)
            End Set
        End Property
        Public Property Value4Unsigned As UInteger
            Get
                Return mvarValue
            End Get
            Set(value As UInteger)
                mvarValue = value
            End Set
        End Property
        ''' <summary>
        ''' The 16-bit signed view clamps instead of truncating: a stored 40000 reads back as 32767,
        ''' not as the low 16 bits.
        ''' </summary>
        Public Property Value2 As Short
            Get
                If Convert.ToInt32(mvarValue) > Short.MaxValue Then
                    Return Short.MaxValue
                Else
                    Return Convert.ToInt16(mvarValue)
                End If
            End Get
            Set(value As Short)
                mvarValue = Convert.ToUInt32(value)
            End Set
        End Property
        ''' <summary>
        ''' The 16-bit unsigned view clamps a stored 70000 to 65535.
        ''' </summary>
        Public Property Value2Unsigned As UShort
            Get
                If Convert.ToUInt32(mvarValue) > UInt16.MaxValue Then
                    Return UInt16.MaxValue
                Else
                    Return Convert.ToUInt16(mvarValue)
                End If
            End Get
            Set(value As UShort)
                mvarValue = Convert.ToUInt32(value)
            End Set
        End Property
        ''' <summary>
        ''' The 8-bit signed view clamps anything above 127 to 127: a stored 200 reads as 127.
        ''' </summary>
        Public Property Value As SByte
            Get
                If Convert.ToInt32(mvarValue) > SByte.MaxValue Then
                    Return SByte.MaxValue
                Else
                    Return Convert.ToSByte(mvarValue)
                End If
            End Get
            Set(value As SByte)
                mvarValue = Convert.ToUInt32(value)
            End Set
        End Property
        ''' <summary>
        ''' The 8-bit unsigned view clamps anything above 255 to 255.
        ''' </summary>
        Public Property ValueUnsigned As Byte
            Get
                If Convert.ToUInt32(mvarValue) > Byte.MaxValue Then
                    Return Byte.MaxValue
                Else
                    Return Convert.ToByte(mvarValue)
                End If
            End Get
            Set(value As Byte)
                mvarValue = Convert.ToUInt32(value)
            End Set
        End Property

        ''' <summary>
        ''' Returns the 2-byte value most significant byte first. BitConverter gives host byte
        ''' order, which is least significant byte first on little-endian hosts, so the two bytes
        ''' are swapped. Because it reads Value2, a value is clamped before conversion: 0x1234 gives
        ''' {0x12, 0x34}, and a stored 40000 gives {0x7F, 0xFF}.
        ''' </summary>
        Public ReadOnly Property Value2Bytes As Byte()
            Get
                Dim Ret(1) As Byte
                Dim Byt() As Byte = BitConverter.GetBytes(Me.Value2)
                Ret(0) = Byt(1)
                Ret(1) = Byt(0)
                Return Ret
            End Get
        End Property
        ''' <summary>
        ''' Reverses the four bytes from BitConverter so the most significant byte comes first: a
        ''' Value4 of 0x01020304 on a little-endian host gives {0x01, 0x02, 0x03, 0x04}.
        ''' </summary>
        Public ReadOnly Property Value4Bytes As Byte()
            Get
                Dim Ret(3) As Byte
                Dim Byt() As Byte = BitConverter.GetBytes(Me.Value4)
                For a As Integer = 0 To 3
                    If a <= Byt.Length - 1 Then Ret(a) = Byt(3 - a)
                Next
                Return Ret
            End Get
        End Property
    End Class

    <Serializable()>
    Public Class clsAssInformation
        ''' <summary>
        ''' Group count as reported by the device, kept separately from the number of groups
        ''' actually stored.
        ''' </summary>
        Public Num_Ass_Groups_Reported As Byte ' Total reported by node 
        Private AssGroups As SortedList = New SortedList

        ''' <summary>
        ''' The count is masked to a byte, so 256 stored groups would read as 0.
        ''' </summary>
        ReadOnly Property Num_Ass_Groups_Added As Byte
            Get
                If AssGroups Is Nothing Then Return 0
                Return AssGroups.Count And 255
            End Get
        End Property
        ''' <summary>
        ''' Returns the larger of the highest stored group number and the reported count. With
        ''' stored groups 1, 2 and 7: a reported count of 5 gives 7, and a reported count of 9 gives
        ''' 9. With no groups stored, it returns the reported count.
        ''' </summary>
        ReadOnly Property Highest_Ass_Group As Byte
            Get
                If Me.Num_Ass_Groups_Added > 0 Then
                    Dim HiGroup As Byte = 0
                    Dim AG As clsAssDetail
                    For A As Integer = 0 To AssGroups.Count - 1
                        AG = AssGroups.GetByIndex(A)
                        If AG Is Nothing Then Continue For
                        If AG.Group > HiGroup Then HiGroup = AG.Group
                    Next
                    If HiGroup > Me.Num_Ass_Groups_Reported Then Return HiGroup

                    Return Me.Num_Ass_Groups_Reported
                Else
                    Return Me.Num_Ass_Groups_Reported
                End If
            End Get
        End Property
        Public Sub ClearAll()
            If AssGroups Is Nothing Then Return
            SyncLock AssGroups.SyncRoot
                AssGroups.Clear()
            End SyncLock
        End Sub

        ''' <summary>
        ''' Reading a group returns the stored clsAssDetail, or Nothing for group 0 or a missing
        ''' key, since the SortedList indexer yields Nothing for an unknown key. Only when the
        ''' collection is empty does a read create the requested group first, so reading group 5
        ''' from an empty collection adds an empty group 5.
        ''' </summary>
        Default Public Property AssGroup(ByVal Group As Byte) As clsAssDetail
            Get
                If Group < 1 Then Return Nothing
                Dim AGI As clsAssDetail = Nothing
                If AssGroups Is Nothing Then
                    AddGroup(Group)
                End If
                If AssGroups.Count < 1 Then AddGroup(Group)
                Try
                    SyncLock AssGroups.SyncRoot
                        AGI = AssGroups("G" & Group.ToString)
                    End SyncLock
                Catch ex As Exception
                    AGI = Nothing
                End Try
                Return AGI
            End Get
            Set(value As clsAssDetail)
                If Group < 1 Then Return
                Dim AGI As clsAssDetail = Nothing

                Try
                    SyncLock AssGroups.SyncRoot
                        AGI = AssGroups("G" & Group.ToString)
                    End SyncLock
                Catch ex As Exception
                    AGI = Nothing
                End Try
                ' A new group is created first so that the lookup below finds an entry and the
                ' assignment path is taken.
                If AGI Is Nothing And value IsNot Nothing Then AddGroup(Group)
                Try
                    SyncLock AssGroups.SyncRoot
                        AGI = AssGroups("G" & Group.ToString)
                    End SyncLock
                Catch ex As Exception
                    AGI = Nothing
                End Try
                If AGI Is Nothing Then Return
                If value Is Nothing Then
                    ' Clear
                    RemoveGroup(Group)
                    AddGroup(Group)
                Else
                    Try
                        SyncLock AssGroups.SyncRoot
                            AssGroups("G" & Group.ToString) = value
                        End SyncLock
                    Catch ex As Exception

                    End Try
                End If

            End Set
        End Property

        ''' <summary>
        ''' Adds an empty clsAssDetail for the group only if the key is not already present, so
        ''' existing associations are never overwritten.
        ''' </summary>
        Public Sub AddGroup(ByVal Group As Byte)
            If AssGroups Is Nothing Then Return
            If Group < 1 Then Return
            ' The ContainsKey check runs outside the lock; the Try around Add absorbs the
            ' duplicate-key exception if another thread adds the same group in between.
            If AssGroups.ContainsKey("G" & Group.ToString) Then Return
            Dim AGN As New clsAssDetail(Group)
            AGN.Group = Group
            SyncLock AssGroups.SyncRoot
                Try
                    AssGroups.Add("G" & Group.ToString, AGN)
                Catch ex As Exception

                End Try
            End SyncLock
        End Sub

        ''' <summary>
        ''' Removes the group entry entirely; a missing group or group 0 is ignored.
        ''' </summary>
        Public Sub RemoveGroup(ByVal Group As Byte)
            If AssGroups Is Nothing Then Return
            If Group < 1 Then Return
            If Not AssGroups.ContainsKey("G" & Group.ToString) Then Return
            SyncLock AssGroups.SyncRoot
                Try
                    AssGroups.Remove("G" & Group.ToString)
                Catch ex As Exception

                End Try
            End SyncLock
        End Sub
        ''' <summary>
        ''' Empties the group's node list but keeps the group entry and its MaxThisGroup value. This
        ''' differs from assigning Nothing through the indexer, which also resets MaxThisGroup.
        ''' </summary>
        Public Sub ClearGroup(ByVal Group As Byte)
            If AssGroups Is Nothing Then Return
            If Group < 1 Then Return
            If Not AssGroups.ContainsKey("G" & Group.ToString) Then Return
            Dim AGN As clsAssDetail = Nothing
            Try
                AGN = AssGroups("G" & Group.ToString)
            Catch ex As Exception
                AGN = Nothing
            End Try
            If AGN Is Nothing Then Return
            AGN.ClearAssNodes()
            SyncLock AssGroups.SyncRoot
                Try
                    ' Stores the same object back under its key; the clearing itself was already
                    ' done in place by ClearAssNodes.
                    AssGroups("G" & Group.ToString) = AGN
                Catch ex As Exception

                End Try
            End SyncLock
        End Sub

        ''' <summary>
        ''' Returns the stored group numbers in key order, which is string order (1, 10, 2), not
        ''' numeric order.
        ''' </summary>
        Public Function AssGroupList() As Byte()
            Dim R As New List(Of Byte)
            If AssGroups Is Nothing Then Return R.ToArray
            If AssGroups.Count < 1 Then Return R.ToArray
            Dim AGN As clsAssDetail = Nothing
            SyncLock AssGroups.SyncRoot
                For A As Integer = 0 To AssGroups.Count - 1
                    AGN = AssGroups.GetByIndex(A)
                    R.Add(AGN.Group)
                Next
            End SyncLock
            Return R.ToArray
        End Function

        ''' <summary>
        ''' Builds a comma-separated list such as "1, 10, 2" in the same string key order. An empty
        ''' collection gives "".
        ''' </summary>
        Public Function AssGroupListString() As String
            If AssGroups Is Nothing Then Return ""
            If AssGroups.Count < 1 Then Return ""
            Dim AGN As clsAssDetail = Nothing
            Dim R As String = ""
            SyncLock AssGroups.SyncRoot
                For A As Integer = 0 To AssGroups.Count - 1
                    AGN = AssGroups.GetByIndex(A)
                    If AGN Is Nothing Then Continue For
                    If String.IsNullOrEmpty(R.Trim) Then
                        R = AGN.Group.ToString
                    Else
                        R = R & ", " & AGN.Group.ToString
                    End If

                Next
            End SyncLock
            Return R
        End Function

        ''' <summary>
        ''' Returns a new array copied from the group's list, so changing the array does not alter
        ''' the stored associations. Group 0, a missing group or an empty collection gives an empty
        ''' array.
        ''' </summary>
        Public Function AssGroup_GetAssociations(ByVal Group As Byte) As Byte()
            Dim R As New List(Of Byte)
            If AssGroups Is Nothing Then Return R.ToArray

            If AssGroups.Count < 1 Then Return R.ToArray
            If Group < 1 Then Return R.ToArray
            ' clsAssDetail
            Dim AGN As clsAssDetail = Nothing
            Try
                AGN = AssGroups("G" & Group.ToString)
            Catch ex As Exception
                AGN = Nothing
            End Try
            If AGN Is Nothing Then Return R.ToArray
            R = AGN.Associations
            If R Is Nothing Then
                R = New List(Of Byte)
                Return R.ToArray
            Else
                Return R.ToArray
            End If
        End Function

        ''' <summary>
        ''' Number of associated nodes in the group, masked to a byte; a missing group or group 0
        ''' gives 0.
        ''' </summary>
        Public Function AssGroup_GetAssociationCount(ByVal Group As Byte) As Byte
            If AssGroups Is Nothing Then Return 0

            If AssGroups.Count < 1 Then Return 0
            If Group < 1 Then Return 0
            ' clsAssDetail
            Dim AGN As clsAssDetail = Nothing
            Dim R As List(Of Byte)
            Try
                AGN = AssGroups("G" & Group.ToString)
            Catch ex As Exception
                AGN = Nothing
            End Try
            If AGN Is Nothing Then Return 0
            R = AGN.Associations
            If R Is Nothing Then
                Return 0
            Else
                Return R.Count And 255
            End If
        End Function

        ''' <summary>
        ''' Reading gives 0 for a missing group. Writing creates the group when it is missing and
        ''' then sets its maximum, so setting a maximum alone is enough to make a group appear in
        ''' AssGroupList.
        ''' </summary>
        Public Property Max_For_Group(ByVal Group As Byte) As Byte
            Get
                If AssGroups Is Nothing Then Return 0

                If AssGroups.Count < 1 Then Return 0
                If Group < 1 Then Return 0
                ' clsAssDetail
                Dim AGN As clsAssDetail = Nothing
                Try
                    AGN = AssGroups("G" & Group.ToString)
                Catch ex As Exception
                    AGN = Nothing
                End Try
                If AGN Is Nothing Then Return 0
                Return AGN.MaxThisGroup
            End Get
            Set(value As Byte)
                If Group < 1 Then Return
                If AssGroups Is Nothing OrElse AssGroups.Count < 1 Then AddGroup(Group)
                If AssGroups Is Nothing Then Return
                If Not AssGroups.ContainsKey("G" & Group.ToString) Then AddGroup(Group)

                Dim AGN As clsAssDetail = Nothing
                Try
                    AGN = AssGroups("G" & Group.ToString)
                Catch ex As Exception
                    AGN = Nothing
                End Try
                If AGN Is Nothing Then Return
                AGN.MaxThisGroup = value
                SyncLock AssGroups.SyncRoot
                    Try
                        AssGroups("G" & Group.ToString) = AGN
                    Catch ex As Exception
                        Util.LogWarning("Max_For_Group SET__=" & Group.ToString & ", EXCEPTION=" & ex.Message, Nothing, "")
                    End Try
                End SyncLock
            End Set
        End Property

        <Serializable()>
        Public Class clsAssDetail
            Public Group As Byte
            Public MaxThisGroup As Byte
            Public Associations As List(Of Byte)

            ''' <summary>
            ''' Adds a node only once; a second AddAssNode for the same ID leaves the list
            ''' unchanged.
            ''' </summary>
            Public Sub AddAssNode(ByVal Node As Byte)
                If Associations Is Nothing Then
                    Associations = New List(Of Byte)
                    Associations.Add(Node)
                Else
                    If Not Associations.Contains(Node) Then
                        Associations.Add(Node)
                    End If
                End If
            End Sub

            ''' <summary>
            ''' Removing from a Nothing list just creates an empty list; removing an ID that is not
            ''' present does nothing.
            ''' </summary>
            Public Sub RemoveAssNode(ByVal Node As Byte)
                If Associations Is Nothing Then
                    Associations = New List(Of Byte)
                Else
                    If Not Associations.Contains(Node) Then Return
                    Try
                        Associations.Remove(Node)
                    Catch ex As Exception

                    End Try
                End If
            End Sub

            Public Sub ClearAssNodes()
                If Associations IsNot Nothing Then Associations.Clear()
            End Sub

            ''' <summary>
            ''' The constructor always creates the list, so Associations is only Nothing if a caller
            ''' assigns Nothing to it.
            ''' </summary>
            Public Sub New(ByVal GroupIn As Byte)
                Group = GroupIn
                Associations = New List(Of Byte)
            End Sub
        End Class


    End Class

    <Serializable()>
    Public Structure CCVersion
        Public CC As Zensys.ZWave.CommandClasses.Types
        Public CCVer As Byte
    End Structure

    <Serializable()>
    Public Structure strCCVer
        Public Node As Byte
        Public CC As Byte
        Public CCVer As Byte
    End Structure

    <Serializable()>
    Public Structure MCPacket
        Public EP As Byte ' Zensys.ZWave.MultiChannelDevices.EndPointInfo.End_Point
        Public Generic As GenericDevices.Types ' Zensys.ZWave.MultiChannelDevices.EndPointInfo.Generic_Device_Class
        Public Specific As GenericDevices.SpecificDeviceTypes ' Zensys.ZWave.MultiChannelDevices.EndPointInfo.Specific_Device_Class
        Public CC As List(Of Zensys.ZWave.CommandClasses.Types)
    End Structure

    <Serializable()>
    Public Structure MCPacketSTORAGE
        Public EP As Byte
        Public Generic As Byte
        Public Specific As Integer
        Public CC As List(Of Byte)
    End Structure

    <Serializable()>
    Public Structure MIPacket
        Public MICC As Zensys.ZWave.CommandClasses.Types
        Public MICCCount As Byte
    End Structure

    <Serializable()>
    Public Structure MIPacketSTORAGE
        Public MICC As Byte
        Public MICCCount As Byte
    End Structure

    <Serializable()>
    Public Structure AssNodeEnd
        Public Node As Byte
        Public Endpoint As Byte
    End Structure

    <Serializable()>
    Public Class clsAssInformationV2
        Public Num_Ass_Groups_Reported As Byte ' Total reported by node 
        Public Last_Modified As DateTime = DateTime.MinValue
        Private AssGroups As SortedList = New SortedList

        ReadOnly Property Num_Ass_Groups_Added As Byte
            Get
                If AssGroups Is Nothing Then Return 0
                Return AssGroups.Count And 255
            End Get
        End Property
        ReadOnly Property Highest_Ass_Group As Byte
            Get
                If Me.Num_Ass_Groups_Added > 0 Then
                    Dim HiGroup As Byte = 0
                    Dim AG As clsAssDetailMulti
                    For A As Integer = 0 To AssGroups.Count - 1
                        AG = AssGroups.GetByIndex(A)
                        If AG Is Nothing Then Continue For
                        If AG.Group > HiGroup Then HiGroup = AG.Group
                    Next
                    If HiGroup > Me.Num_Ass_Groups_Reported Then Return HiGroup

                    Return Me.Num_Ass_Groups_Reported
                Else
                    Return Me.Num_Ass_Groups_Reported
                End If
            End Get
        End Property
        ''' <summary>
        ''' Resets Last_Modified only when the list exists, so the timestamp and the cleared
        ''' contents change together.
        ''' </summary>
        Public Sub ClearAll()
            If AssGroups IsNot Nothing Then
                SyncLock AssGroups.SyncRoot
                    AssGroups.Clear()
                End SyncLock
                Me.Last_Modified = DateTime.MinValue
            End If
        End Sub

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Same read and write rules as clsAssInformation.AssGroup. A non-Nothing write also stamps
        ''' Last_Modified with the current time, while a Nothing write clears the group and resets
        ''' the stamp.
        ''' </summary>
        Default Public Property AssGroup(ByVal Group As Byte) As clsAssDetailMulti
            Get
                If Group < 1 Then Return Nothing
                Dim AGI As clsAssDetailMulti = Nothing
                If AssGroups Is Nothing Then
                    AddGroup(Group)
                End If
                If AssGroups.Count < 1 Then AddGroup(Group)
                Try
                    SyncLock AssGroups.SyncRoot
                        AGI = AssGroups("G" & Group.ToString)
                    End SyncLock
                Catch ex As Exception
                    AGI = Nothing
                End Try
                Return AGI
            End Get
            Set(value As clsAssDetailMulti)
                If Group < 1 Then Return
                Dim AGI As clsAssDetailMulti = Nothing

                Try
                    SyncLock AssGroups.SyncRoot
                        AGI = AssGroups("G" & Group.ToString)
                    End SyncLock
                Catch ex As Exception
                    AGI = Nothing
                End Try
                If AGI Is Nothing And value IsNot Nothing Then AddGroup(Group)
                Try
                    SyncLock AssGroups.SyncRoot
                        AGI = AssGroups("G" & Group.ToString)
                    End SyncLock
                Catch ex As Exception
                    AGI = Nothing
                End Try
                If AGI Is Nothing Then Return
                If value Is Nothing Then
                    ' Clear
                    Me.Last_Modified = DateTime.MinValue
                    RemoveGroup(Group)
                    AddGroup(Group)
                Else
                    Try
                        SyncLock AssGroups.SyncRoot
                            AssGroups("G" & Group.ToString) = value
                        End SyncLock
                        ' The stamp is set inside the Try after the store, so it is left unchanged
                        ' if the store throws.
                        Me.Last_Modified = DateTime.Now
                    Catch ex As Exception

                    End Try
                End If

            End Set
        End Property

        Public Sub AddGroup(ByVal Group As Byte)
            If AssGroups Is Nothing Then Return
            If Group < 1 Then Return
            If AssGroups.ContainsKey("G" & Group.ToString) Then Return
            Dim AGN As New clsAssDetailMulti(Group)
            AGN.Group = Group
            SyncLock AssGroups.SyncRoot
                Try
                    AssGroups.Add("G" & Group.ToString, AGN)
                Catch ex As Exception

                End Try
            End SyncLock
        End Sub

        Public Sub RemoveGroup(ByVal Group As Byte)
            If AssGroups Is Nothing Then Return
            If Group < 1 Then Return
            If Not AssGroups.ContainsKey("G" & Group.ToString) Then Return
            SyncLock AssGroups.SyncRoot
                Try
                    AssGroups.Remove("G" & Group.ToString)
                Catch ex As Exception

                End Try
            End SyncLock
        End Sub
        ''' <summary>
        ''' Clears the node/endpoint pairs in place and resets Last_Modified, but keeps
        ''' MaxThisGroup.
        ''' </summary>
        Public Sub ClearGroup(ByVal Group As Byte)
            If AssGroups Is Nothing Then Return
            If Group < 1 Then Return
            If Not AssGroups.ContainsKey("G" & Group.ToString) Then Return
            Dim AGN As clsAssDetailMulti = Nothing
            Try
                AGN = AssGroups("G" & Group.ToString)
            Catch ex As Exception
                AGN = Nothing
            End Try
            If AGN Is Nothing Then Return
            Me.Last_Modified = DateTime.MinValue
            AGN.ClearAssNodes()
            SyncLock AssGroups.SyncRoot
                Try
                    AssGroups("G" & Group.ToString) = AGN
                Catch ex As Exception

                End Try
            End SyncLock
        End Sub

        Public Function AssGroupList() As Byte()
            Dim R As New List(Of Byte)
            If AssGroups Is Nothing Then Return R.ToArray
            If AssGroups.Count < 1 Then Return R.ToArray
            Dim AGN As clsAssDetailMulti = Nothing
            SyncLock AssGroups.SyncRoot
                For A As Integer = 0 To AssGroups.Count - 1
                    AGN = AssGroups.GetByIndex(A)
                    R.Add(AGN.Group)
                Next
            End SyncLock
            Return R.ToArray
        End Function

        Public Function AssGroupListString() As String
            If AssGroups Is Nothing Then Return ""
            If AssGroups.Count < 1 Then Return ""
            Dim AGN As clsAssDetailMulti = Nothing
            Dim R As String = ""
            SyncLock AssGroups.SyncRoot
                For A As Integer = 0 To AssGroups.Count - 1
                    AGN = AssGroups.GetByIndex(A)
                    If AGN Is Nothing Then Continue For
                    If String.IsNullOrEmpty(R.Trim) Then
                        R = AGN.Group.ToString
                    Else
                        R = R & ", " & AGN.Group.ToString
                    End If

                Next
            End SyncLock
            Return R
        End Function
        ' V2 
        Public Function AssGroup_GetAssociations(ByVal Group As Byte) As AssNodeEnd()
            Dim R As New List(Of AssNodeEnd)
            If AssGroups Is Nothing Then Return R.ToArray

            If AssGroups.Count < 1 Then Return R.ToArray
            If Group < 1 Then Return R.ToArray
            ' clsAssDetail
            Dim AGN As clsAssDetailMulti = Nothing
            Try
                AGN = AssGroups("G" & Group.ToString)
            Catch ex As Exception
                AGN = Nothing
            End Try
            If AGN Is Nothing Then Return R.ToArray
            R = AGN.Associations
            If R Is Nothing Then
                R = New List(Of AssNodeEnd)
                Return R.ToArray
            Else
                Return R.ToArray
            End If
        End Function

        Public Function AssGroup_GetAssociationCount(ByVal Group As Byte) As Byte
            If AssGroups Is Nothing Then Return 0

            If AssGroups.Count < 1 Then Return 0
            If Group < 1 Then Return 0
            ' clsAssDetail
            Dim AGN As clsAssDetailMulti = Nothing
            Dim R As List(Of AssNodeEnd)
            Try
                AGN = AssGroups("G" & Group.ToString)
            Catch ex As Exception
                AGN = Nothing
            End Try
            If AGN Is Nothing Then Return 0
            R = AGN.Associations
            If R Is Nothing Then
                Return 0
            Else
                Return R.Count And 255
            End If
        End Function
        ''' <summary>
        ''' As in clsAssInformation, writing a maximum creates the group if needed, and it also
        ''' updates Last_Modified.
        ''' </summary>
        Public Property Max_For_Group(ByVal Group As Byte) As Byte
            Get
                If AssGroups Is Nothing Then Return 0

                If AssGroups.Count < 1 Then Return 0
                If Group < 1 Then Return 0
                ' clsAssDetail
                Dim AGN As clsAssDetailMulti = Nothing
                Try
                    AGN = AssGroups("G" & Group.ToString)
                Catch ex As Exception
                    AGN = Nothing
                End Try
                If AGN Is Nothing Then Return 0
                Return AGN.MaxThisGroup
            End Get
            Set(value As Byte)
                If Group < 1 Then Return
                If AssGroups Is Nothing OrElse AssGroups.Count < 1 Then AddGroup(Group)
                If AssGroups Is Nothing Then Return
                If Not AssGroups.ContainsKey("G" & Group.ToString) Then AddGroup(Group)

                Dim AGN As clsAssDetailMulti = Nothing
                Try
                    AGN = AssGroups("G" & Group.ToString)
                Catch ex As Exception
                    AGN = Nothing
                End Try
                If AGN Is Nothing Then Return
                Me.Last_Modified = DateTime.Now
                AGN.MaxThisGroup = value
                SyncLock AssGroups.SyncRoot
                    Try
                        AssGroups("G" & Group.ToString) = AGN
                    Catch ex As Exception
                        Util.LogWarning("Max_For_Group SET__=" & Group.ToString & ", EXCEPTION=" & ex.Message, Nothing, "")
                    End Try
                End SyncLock
            End Set
        End Property

        <Serializable()>
        Public Class clsAssDetailMulti
            Public Group As Byte
            Public MaxThisGroup As Byte
            Public Associations As List(Of AssNodeEnd)
            ' Version 2 
            Public GroupName As String = ""
            Public GIMode As Byte = 0
            Public GIProfile As UInt16 = 0
            Public GIReserved As Byte = 0
            Public GIEventCode As UInt16 = 0
            ''' <summary>
            ''' Pairs whose node ID ZWave_Utils.InvalidNode rejects are ignored, and a pair already
            ''' present is not added again.
            ''' </summary>
            Public Sub AddAssNode(ByVal Node As AssNodeEnd)
                If ZWave_Utils.InvalidNode(Node.Node) Then Return
                If Associations Is Nothing Then
                    Associations = New List(Of AssNodeEnd)
                    Associations.Add(Node)
                Else
                    If Not Associations.Contains(Node) Then
                        Associations.Add(Node)
                    End If
                End If
            End Sub

            Public Sub RemoveAssNode(ByVal Node As AssNodeEnd)
                If Associations Is Nothing Then
                    Associations = New List(Of AssNodeEnd)
                Else
                    If Not Associations.Contains(Node) Then Return
                    Try
                        Associations.Remove(Node)
                    Catch ex As Exception

                    End Try
                End If
            End Sub

            Public Sub ClearAssNodes()
                If Associations IsNot Nothing Then Associations.Clear()
            End Sub

            Public Sub New(ByVal GroupIn As Byte)
                Group = GroupIn
                Associations = New List(Of AssNodeEnd)
            End Sub
        End Class


    End Class

    <Serializable()>
    Public Class clsAssInformationV3
        Public Num_Ass_Groups_Reported As Byte ' Total reported by node 
        Public Last_Modified As DateTime = DateTime.MinValue
        ''' <summary>
        ''' Field initializers leave all three lists Nothing; the constructor is what creates them.
        ''' </summary>
        Private AssGroups As SortedList = Nothing
        Private AGITableRoot As SortedList = Nothing
        Private AGITableEPs As SortedList = Nothing

        ReadOnly Property Num_Ass_Groups_Added As Byte
            Get
                If AssGroups Is Nothing Then Return 0
                Return AssGroups.Count And 255
            End Get
        End Property
        ReadOnly Property Highest_Ass_Group As Byte
            Get
                If Me.Num_Ass_Groups_Added > 0 Then
                    Dim HiGroup As Byte = 0
                    Dim AG As clsAssDetailMultiV2
                    For A As Integer = 0 To AssGroups.Count - 1
                        AG = AssGroups.GetByIndex(A)
                        If AG Is Nothing Then Continue For
                        If AG.Group > HiGroup Then HiGroup = AG.Group
                    Next
                    If HiGroup > Me.Num_Ass_Groups_Reported Then Return HiGroup

                    Return Me.Num_Ass_Groups_Reported
                Else
                    Return Me.Num_Ass_Groups_Reported
                End If
            End Get
        End Property

        Public Sub New()
            AssGroups = Nothing
            AGITableRoot = Nothing
            AGITableEPs = Nothing
            AssGroups = New SortedList
            AGITableEPs = New SortedList
            AGITableRoot = New SortedList
        End Sub

        ''' <summary>
        ''' Clears all three tables; only the association groups reset Last_Modified.
        ''' </summary>
        Public Sub ClearAll()
            If AssGroups IsNot Nothing Then
                SyncLock AssGroups.SyncRoot
                    AssGroups.Clear()
                End SyncLock
                Me.Last_Modified = DateTime.MinValue
            End If
            If AGITableRoot IsNot Nothing Then
                SyncLock AGITableRoot.SyncRoot
                    AGITableRoot.Clear()
                End SyncLock
            End If
            If AGITableEPs IsNot Nothing Then
                SyncLock AGITableEPs.SyncRoot
                    AGITableEPs.Clear()
                End SyncLock
            End If
        End Sub

        ''' <summary>
        ''' Same read and write rules as the V2 indexer. The only difference is that an
        ''' empty-collection check is made only when the list exists.
        ''' </summary>
        Default Public Property Item(ByVal Group As Byte) As clsAssDetailMultiV2
            Get
                If Group < 1 Then Return Nothing
                Dim AGI As clsAssDetailMultiV2 = Nothing
                If AssGroups Is Nothing Then
                    AddGroup(Group)
                Else
                    If AssGroups.Count < 1 Then AddGroup(Group)
                End If
                Try
                    SyncLock AssGroups.SyncRoot
                        AGI = AssGroups("G" & Group.ToString)
                    End SyncLock
                Catch ex As Exception
                    AGI = Nothing
                End Try
                Return AGI
            End Get
            Set(value As clsAssDetailMultiV2)
                If Group < 1 Then Return
                Dim AGI As clsAssDetailMultiV2 = Nothing

                Try
                    SyncLock AssGroups.SyncRoot
                        AGI = AssGroups("G" & Group.ToString)
                    End SyncLock
                Catch ex As Exception
                    AGI = Nothing
                End Try
                If AGI Is Nothing And value IsNot Nothing Then AddGroup(Group)
                Try
                    SyncLock AssGroups.SyncRoot
                        AGI = AssGroups("G" & Group.ToString)
                    End SyncLock
                Catch ex As Exception
                    AGI = Nothing
                End Try
                If AGI Is Nothing Then Return
                If value Is Nothing Then
                    ' Clear
                    Me.Last_Modified = DateTime.MinValue
                    RemoveGroup(Group)
                    AddGroup(Group)
                Else
                    Try
                        SyncLock AssGroups.SyncRoot
                            AssGroups("G" & Group.ToString) = value
                        End SyncLock
                        Me.Last_Modified = DateTime.Now
                    Catch ex As Exception

                    End Try
                End If

            End Set
        End Property

        Public Sub AddGroup(ByVal Group As Byte)
            If AssGroups Is Nothing Then Return
            If Group < 1 Then Return
            If AssGroups.ContainsKey("G" & Group.ToString) Then Return
            Dim AGN As New clsAssDetailMultiV2(Group)
            AGN.Group = Group
            SyncLock AssGroups.SyncRoot
                Try
                    AssGroups.Add("G" & Group.ToString, AGN)
                Catch ex As Exception

                End Try
            End SyncLock
        End Sub

        Public Sub RemoveGroup(ByVal Group As Byte)
            If AssGroups Is Nothing Then Return
            If Group < 1 Then Return
            If Not AssGroups.ContainsKey("G" & Group.ToString) Then Return
            SyncLock AssGroups.SyncRoot
                Try
                    AssGroups.Remove("G" & Group.ToString)
                Catch ex As Exception

                End Try
            End SyncLock
        End Sub
        Public Sub ClearGroup(ByVal Group As Byte)
            If AssGroups Is Nothing Then Return
            If Group < 1 Then Return
            If Not AssGroups.ContainsKey("G" & Group.ToString) Then Return
            Dim AGN As clsAssDetailMultiV2 = Nothing
            Try
                AGN = AssGroups("G" & Group.ToString)
            Catch ex As Exception
                AGN = Nothing
            End Try
            If AGN Is Nothing Then Return
            Me.Last_Modified = DateTime.MinValue
            AGN.ClearAssNodes()
            SyncLock AssGroups.SyncRoot
                Try
                    AssGroups("G" & Group.ToString) = AGN
                Catch ex As Exception

                End Try
            End SyncLock
        End Sub

        Public Function AssGroupList() As Byte()
            Dim R As New List(Of Byte)
            If AssGroups Is Nothing Then Return R.ToArray
            If AssGroups.Count < 1 Then Return R.ToArray
            Dim AGN As clsAssDetailMultiV2 = Nothing
            SyncLock AssGroups.SyncRoot
                For A As Integer = 0 To AssGroups.Count - 1
                    AGN = AssGroups.GetByIndex(A)
                    R.Add(AGN.Group)
                Next
            End SyncLock
            Return R.ToArray
        End Function

        Public Function AssGroupListString() As String
            If AssGroups Is Nothing Then Return ""
            If AssGroups.Count < 1 Then Return ""
            Dim AGN As clsAssDetailMultiV2 = Nothing
            Dim R As String = ""
            SyncLock AssGroups.SyncRoot
                For A As Integer = 0 To AssGroups.Count - 1
                    AGN = AssGroups.GetByIndex(A)
                    If AGN Is Nothing Then Continue For
                    If String.IsNullOrEmpty(R.Trim) Then
                        R = AGN.Group.ToString
                    Else
                        R = R & ", " & AGN.Group.ToString
                    End If

                Next
            End SyncLock
            Return R
        End Function
        ' V3
        Public Function AssGroup_GetAssociations(ByVal Group As Byte) As AssNodeEnd()
            Dim R As New List(Of AssNodeEnd)
            If AssGroups Is Nothing Then Return R.ToArray

            If AssGroups.Count < 1 Then Return R.ToArray
            If Group < 1 Then Return R.ToArray
            ' clsAssDetail
            Dim AGN As clsAssDetailMultiV2 = Nothing
            Try
                AGN = AssGroups("G" & Group.ToString)
            Catch ex As Exception
                AGN = Nothing
            End Try
            If AGN Is Nothing Then Return R.ToArray
            R = AGN.Associations
            If R Is Nothing Then
                R = New List(Of AssNodeEnd)
                Return R.ToArray
            Else
                Return R.ToArray
            End If
        End Function

        Public Function AssGroup_GetAssociationCount(ByVal Group As Byte) As Byte
            If AssGroups Is Nothing Then Return 0

            If AssGroups.Count < 1 Then Return 0
            If Group < 1 Then Return 0
            ' clsAssDetail
            Dim AGN As clsAssDetailMultiV2 = Nothing
            Dim R As List(Of AssNodeEnd)
            Try
                AGN = AssGroups("G" & Group.ToString)
            Catch ex As Exception
                AGN = Nothing
            End Try
            If AGN Is Nothing Then Return 0
            R = AGN.Associations
            If R Is Nothing Then
                Return 0
            Else
                Return R.Count And 255
            End If
        End Function
        ''' <summary>
        ''' Writing creates the group if needed and stamps Last_Modified before the maximum is
        ''' stored.
        ''' </summary>
        Public Property Max_For_Group(ByVal Group As Byte) As Byte
            Get
                If AssGroups Is Nothing Then Return 0

                If AssGroups.Count < 1 Then Return 0
                If Group < 1 Then Return 0
                ' clsAssDetail
                Dim AGN As clsAssDetailMultiV2 = Nothing
                Try
                    AGN = AssGroups("G" & Group.ToString)
                Catch ex As Exception
                    AGN = Nothing
                End Try
                If AGN Is Nothing Then Return 0
                Return AGN.MaxThisGroup
            End Get
            Set(value As Byte)
                If Group < 1 Then Return
                If AssGroups Is Nothing OrElse AssGroups.Count < 1 Then AddGroup(Group)
                If AssGroups Is Nothing Then Return
                If Not AssGroups.ContainsKey("G" & Group.ToString) Then AddGroup(Group)

                Dim AGN As clsAssDetailMultiV2 = Nothing
                Try
                    AGN = AssGroups("G" & Group.ToString)
                Catch ex As Exception
                    AGN = Nothing
                End Try
                If AGN Is Nothing Then Return
                Me.Last_Modified = DateTime.Now
                AGN.MaxThisGroup = value
                SyncLock AssGroups.SyncRoot
                    Try
                        AssGroups("G" & Group.ToString) = AGN
                    Catch ex As Exception
                        Util.LogWarning("Max_For_Group SET__=" & Group.ToString & ", EXCEPTION=" & ex.Message, Nothing, "")
                    End Try
                End SyncLock
            End Set
        End Property


        <Serializable()>
        Public Class clsAssDetailMultiV2
            Public Group As Byte
            Public MaxThisGroup As Byte
            Public Associations As List(Of AssNodeEnd)

            Public Sub AddAssNode(ByVal Node As AssNodeEnd)
                If ZWave_Utils.InvalidNode(Node.Node) Then Return
                If Associations Is Nothing Then
                    Associations = New List(Of AssNodeEnd)
                    Associations.Add(Node)
                Else
                    If Not Associations.Contains(Node) Then
                        Associations.Add(Node)
                    End If
                End If
            End Sub

            Public Sub RemoveAssNode(ByVal Node As AssNodeEnd)
                If Associations Is Nothing Then
                    Associations = New List(Of AssNodeEnd)
                Else
                    If Not Associations.Contains(Node) Then Return
                    Try
                        Associations.Remove(Node)
                    Catch ex As Exception

                    End Try
                End If
            End Sub

            Public Sub ClearAssNodes()
                If Associations IsNot Nothing Then Associations.Clear()
            End Sub

            Public Sub New(ByVal GroupIn As Byte)
                Group = GroupIn
                Associations = New List(Of AssNodeEnd)
            End Sub
        End Class

        ''' <summary>
        ''' Removes every group-information entry for one endpoint from the endpoint table. Keys are
        ''' collected first and removed afterwards, because removing while walking by index would
        ''' shift later entries and skip some. Each key is rebuilt from the entry's own EndPoint and
        ''' Group fields, which match the key they were stored under by the AGIEndPoint setter.
        ''' Endpoint 0 is ignored here; ClearAGI_Root handles the root table.
        ''' </summary>
        Public Sub ClearAGI_for_EP(ByVal EP As Byte)
            If AGITableEPs Is Nothing Then Return
            If AGITableEPs.Count < 1 Then Return
            If EP < 1 Then Return
            Dim AGI As clsAGITable = Nothing
            Dim L As New List(Of String)
            Dim G As String = ""
            For A As Integer = 0 To AGITableEPs.Count - 1
                AGI = AGITableEPs.GetByIndex(A)
                If AGI Is Nothing Then Continue For
                If AGI.EndPoint = EP Then
                    G = Me.AGIKey(AGI.EndPoint, AGI.Group)
                    L.Add(G)

                End If
            Next
            If L IsNot Nothing AndAlso L.Count > 0 Then
                SyncLock AGITableEPs.SyncRoot
                    For Each G In L
                        Try
                            AGITableEPs.Remove(G)
                        Catch ex As Exception

                        End Try
                    Next
                End SyncLock
            End If
        End Sub

        ''' <summary>
        ''' Replaces the endpoint table with a new empty list instead of clearing it under a lock.
        ''' </summary>
        Public Sub ClearAGI_All_EPs()
            AGITableEPs = New SortedList
        End Sub

        Public Sub ClearAGI_Root()
            AGITableRoot = New SortedList
        End Sub

        ''' <summary>
        ''' Two-digit padding keeps groups and endpoints 1 to 99 in numeric order within the string
        ''' sort: group 5 on endpoint 2 becomes "G05EP02", which sorts before "G05EP10" and
        ''' "G06EP01".
        ''' </summary>
        Private Function AGIKey(ByVal EP As Byte, ByVal Group As Byte) As String
            Return "G" & Group.ToString("00") & "EP" & EP.ToString("00")
        End Function

        ''' <summary>
        ''' Endpoint 0 means the root and uses the "Gnn" key in AGITableRoot; any other endpoint
        ''' uses AGIKey in AGITableEPs. Reading gives Nothing for group 0 or a missing entry.
        ''' </summary>
        Public Property AGIEndPoint(ByVal EP As Byte, ByVal Group As Byte) As clsAGITable
            Get
                ' The getter recreates missing tables so the lookups below never run against
                ' Nothing.
                If AGITableEPs Is Nothing Then AGITableEPs = New SortedList
                If AGITableRoot Is Nothing Then AGITableRoot = New SortedList
                If Group < 1 Then Return Nothing
                Dim R As clsAGITable = Nothing
                Dim K As String = ""
                If EP < 1 Then  ' If zero
                    If AGITableRoot Is Nothing Then Return Nothing
                    If AGITableRoot.Count < 1 Then Return Nothing
                    K = "G" & Group.ToString("00")
                    Try
                        R = AGITableRoot(K)
                    Catch ex As Exception
                        R = Nothing
                    End Try
                    Return R
                Else
                    K = AGIKey(EP, Group)
                    Try
                        R = AGITableEPs(K)
                    Catch ex As Exception
                        R = Nothing
                    End Try
                    Return R
                End If
            End Get
            Set(value As clsAGITable)
                Dim K As String = ""
                If EP < 1 Then  ' If zero
                    K = "G" & Group.ToString("00")
                    If value Is Nothing Then
                        ' Removing
                        Try
                            AGITableRoot.Remove(K)
                        Catch ex As Exception

                        End Try
                    Else
                        If value.Group <> Group Then
                            If value.Group < 1 Then
                                value.Group = Group
                                value.EndPoint = EP
                            Else
                                K = "G" & value.Group.ToString("00")
                            End If
                        End If

                        If AGITableRoot.ContainsKey(K) Then
                            Try
                                AGITableRoot(K) = value
                            Catch ex As Exception

                            End Try
                        Else
                            Try
                                AGITableRoot.Add(K, value)
                            Catch ex As Exception

                            End Try
                        End If
                    End If
                Else
                    ' For endpoints, if either the value's Group or EndPoint is 0, both are
                    ' overwritten from the index. If both are nonzero but differ, the key comes
                    ' from the value's own fields: AGIEndPoint(2, 3) = value with Group 4 and
                    ' EndPoint 1 is stored under "G04EP01".
                    K = AGIKey(EP, Group)
                    If value Is Nothing Then
                        ' Removing
                        Try
                            AGITableEPs.Remove(K)
                        Catch ex As Exception
                        End Try
                    Else
                        If value.Group <> Group Or value.EndPoint <> EP Then
                            If value.Group < 1 Or value.EndPoint < 1 Then
                                value.Group = Group
                                value.EndPoint = EP
                            Else
                                K = AGIKey(value.EndPoint, value.Group)
                            End If
                        End If
                        ' Replaces an existing entry or adds a new one, so each key holds at most
                        ' one table object.
                        If AGITableEPs.ContainsKey(K) Then
                            Try
                                AGITableEPs(K) = value
                            Catch ex As Exception
                            End Try
                        Else
                            Try
                                AGITableEPs.Add(K, value)
                            Catch ex As Exception
                            End Try
                        End If
                    End If
                End If
            End Set
        End Property

        ''' <summary>
        ''' Concatenates root entries, then endpoint entries, each in key order. The helpers return
        ''' Nothing when a table is empty, so the result is an empty array when both are.
        ''' </summary>
        Public Function AGI_All() As clsAGITable()
            Dim ARoot As clsAGITable() = AGIRoot_All()
            Dim Eps As clsAGITable() = AGIEndPoints_All()
            Dim L As New List(Of clsAGITable)
            If ARoot IsNot Nothing Then
                For Each AGI As clsAGITable In ARoot
                    L.Add(AGI)
                Next
            End If
            If Eps IsNot Nothing Then
                For Each AGI As clsAGITable In Eps
                    L.Add(AGI)
                Next
            End If
            Return L.ToArray
        End Function
        ''' <summary>
        ''' Returns Nothing, not an empty array, when the root table is missing or empty.
        ''' </summary>
        Public Function AGIRoot_All() As clsAGITable()
            If AGITableRoot Is Nothing Then Return Nothing
            If AGITableRoot.Count < 1 Then Return Nothing
            Dim L As New List(Of clsAGITable)
            Dim AGI As clsAGITable
            For A As Integer = 0 To AGITableRoot.Count - 1
                AGI = AGITableRoot.GetByIndex(A)
                L.Add(AGI)
            Next
            Return L.ToArray
        End Function
        Public Function AGIEndPoints_All() As clsAGITable()
            If AGITableEPs Is Nothing Then Return Nothing
            If AGITableEPs.Count < 1 Then Return Nothing
            Dim L As New List(Of clsAGITable)
            Dim AGI As clsAGITable
            For A As Integer = 0 To AGITableEPs.Count - 1
                AGI = AGITableEPs.GetByIndex(A)
                L.Add(AGI)
            Next
            Return L.ToArray
        End Function
        ''' <summary>
        ''' Endpoint 0 is answered from the root table through AGIRoot_All. For other endpoints, the
        ''' endpoint table is filtered by each entry's EndPoint field, in "GnnEPnn" key order. That
        ''' order is by group first, so the result is in ascending group order.
        ''' </summary>
        Public Function AGIEndPoints_EP(ByVal EP As Byte) As clsAGITable()
            If AGITableEPs Is Nothing AndAlso EP > 0 Then Return Nothing
            If EP > 0 AndAlso AGITableEPs.Count < 1 Then Return Nothing
            Dim AGI As clsAGITable = Nothing
            If EP < 1 Then
                Return AGIRoot_All()
            Else
                Dim L As New List(Of clsAGITable)
                For A As Integer = 0 To AGITableEPs.Count - 1
                    AGI = AGITableEPs.GetByIndex(A)
                    If AGI Is Nothing Then Continue For
                    If AGI.EndPoint = EP Then L.Add(AGI)

                Next
                Return L.ToArray
            End If

        End Function


        <Serializable()>
        Public Class clsAGITable
            Public Group As Byte
            Public EndPoint As Byte
            Public GroupName As String = ""
            Public GIMode As Byte = 0
            Public GIProfile_MSB As Byte
            Public GIProfile_LSB As Byte
            Public GIReserved As Byte = 0
            Public GIEventCode As UInt16 = 0
            Public CCCs As List(Of AssInfoCCCs)
            ''' <summary>
            ''' Joins the two profile bytes most significant first: MSB 0x12 and LSB 0x34 give
            ''' 0x1234, or 4660.
            ''' </summary>
            ReadOnly Property GIProfile As UInt16
                Get
                    Dim V As UInt16 = CUShort(GIProfile_MSB) << 8
                    V = V Or GIProfile_LSB
                    Return V
                End Get
            End Property
            ''' <summary>
            ''' AssInfoCCCs is a structure, so Contains compares all three bytes and an identical
            ''' entry is not added twice.
            ''' </summary>
            Public Sub AddCCC(ByVal CCC As AssInfoCCCs)
                If CCCs Is Nothing Then
                    CCCs = New List(Of AssInfoCCCs)
                    CCCs.Add(CCC)
                Else
                    If Not CCCs.Contains(CCC) Then
                        CCCs.Add(CCC)
                    End If
                End If
            End Sub

            ''' <summary>
            ''' Removing from a Nothing list only creates an empty list; an entry that is not
            ''' present is ignored.
            ''' </summary>
            Public Sub RemoveCCC(ByVal CCC As AssInfoCCCs)
                If CCCs Is Nothing Then
                    CCCs = New List(Of AssInfoCCCs)
                Else
                    If Not CCCs.Contains(CCC) Then Return
                    Try
                        CCCs.Remove(CCC)
                    Catch ex As Exception

                    End Try
                End If
            End Sub

            Public Sub ClearAllCCCs()
                If CCCs IsNot Nothing Then CCCs.Clear()
            End Sub

            ''' <summary>
            ''' Only Group and the empty CCCs list are set; EndPoint starts at 0 until the
            ''' AGIEndPoint setter or a caller assigns it.
            ''' </summary>
            Public Sub New(ByVal GroupIn As Byte)
                Group = GroupIn
                CCCs = New List(Of AssInfoCCCs)
            End Sub
        End Class
    End Class


    <Serializable()>
    Public Structure AssInfoCCCs
        Public CCExtended As Byte
        Public CC As Byte
        Public Command As Byte
    End Structure

    <Serializable()>
    Public Structure ZWavePlusInfo
        Public ZWP_Version As Byte
        Public ZWP_Role_Type As Byte
        Public ZWP_Node_Type As Byte
        Public ZWP_Installer_Icon_MSB As Byte
        Public ZWP_Installer_Icon_LSB As Byte
        Public ZWP_User_Icon_MSB As Byte
        Public ZWP_User_Icon_LSB As Byte
        Public Populated_Valid As Boolean
    End Structure

    <Serializable()>
    Public Structure COLOR_CONTROL_CAPABILITY_PAIR
        Public Capability_ID As Byte
        Public Capability_State As Byte
    End Structure
End Module

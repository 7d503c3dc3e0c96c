''' <summary>
''' Holds the members of one Z-Wave scene, which is tied to a four-byte home ID, and lets callers
''' look up, add and remove members by device reference or by node ID. Members are clsZWSceneData
''' objects kept in an untyped ArrayList. Every search skips Nothing entries and stops at the first
''' match, so when duplicates exist, only the earliest one is found or removed. The constructor
''' requires exactly four bytes and copies them into the scene's own array. HomeIDRaw returns that
''' array itself, so writing to the returned array changes the scene's home ID.
''' </summary>
<System.Serializable()>
Friend Class clsZWScene

    Private mvar_HomeID(3) As Byte 'This homeid contains the HomeSeerID, which is REQUIRED.
    Private colData As New ArrayList
    Private mvarSceneName As String = ""
    Public RampRate As Integer 'This is the Master Scene setting, it is not related to the Level, Time or Cooper Scene variable.
    Public IncludeHS As Boolean
    Public AspireScene As Integer
    Public HomeScene As Integer
    Public InController As Boolean 'If it's False, then whatever direction the scene is moving is is unknown!


    Public ReadOnly Property Version() As Double 'Whenever scene properties are changed, the Version number should change also.
        Get
            Return 1.2
        End Get
    End Property
    ''' <summary>
    ''' True only when the name is "ManualScene_" followed by a number of at least 1 and
    ''' DM.Device_Get returns a device for that number. For example, "ManualScene_ 7" leaves " 7"
    ''' after the prefix, which trims to node 7. Any parse or lookup exception yields False instead
    ''' of propagating.
    ''' </summary>
    Public ReadOnly Property IsManual() As Boolean
        Get
            If mvarSceneName Is Nothing Then Return False
            If String.IsNullOrEmpty(mvarSceneName.Trim) Then Return False
            If Not mvarSceneName.StartsWith("ManualScene_") Then Return False
            Dim NodeID As Integer
            Try
                ' Substring(12) skips exactly the twelve characters of "ManualScene_". An empty or
                ' non-numeric remainder throws, and the catch turns that into node 0, which is
                ' rejected below.
                NodeID = Convert.ToInt32(mvarSceneName.Substring(12).Trim)
            Catch ex As Exception
                NodeID = 0
            End Try
            If NodeID < 1 Then Return False
            Dim Dev As clsZWaveDevice = Nothing
            Try
                Dev = DM.Device_Get(NodeID)
            Catch ex As Exception
                Dev = Nothing
            End Try
            If Dev Is Nothing Then Return False
            Return True
        End Get
    End Property

    Public Property SceneName() As String
        Get
            ' Replaces a stored Nothing with an empty string, so callers never receive Nothing
            ' from this property.
            If mvarSceneName Is Nothing Then mvarSceneName = ""
            Return mvarSceneName
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = ""
            mvarSceneName = value
        End Set
    End Property

    ''' <summary>
    ''' Because this is the default property, scene(dvRef) can be written directly. It returns the
    ''' first member with that device reference, or Nothing if there is none.
    ''' </summary>
    Default Public ReadOnly Property GetSceneDevice(ByVal dvRef As Integer) As clsZWSceneData
        Get
            If colData.Count = 0 Then Return Nothing
            Dim wrk As clsZWSceneData
            For canidx As Integer = 0 To colData.Count - 1
                wrk = colData.Item(canidx)
                If wrk Is Nothing Then Continue For
                If wrk.dvRef = dvRef Then
                    Return wrk
                End If
            Next
            Return Nothing
        End Get
    End Property

    Friend Function DeleteSceneDevice(ByVal dvRef As Integer) As Boolean
        If colData.Count = 0 Then Return False
        Dim wrk As clsZWSceneData
        For canidx As Integer = 0 To colData.Count - 1
            wrk = colData.Item(canidx)
            If wrk Is Nothing Then Continue For
            If wrk.dvRef = dvRef Then
                wrk = Nothing
                ' Removing inside the loop is harmless because the function returns immediately
                ' afterwards. Only the first matching entry is removed.
                colData.RemoveAt(canidx)
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns Nothing rather than an empty array when the scene has no members. The array is new,
    ''' but its elements are the same objects held in the list.
    ''' </summary>
    Public ReadOnly Property AllSceneData_Array() As clsZWSceneData()
        Get
            Dim ReturnAry As clsZWSceneData() = Nothing
            If colData.Count = 0 Then Return ReturnAry
            ReDim ReturnAry(colData.Count - 1)
            For canidx As Integer = 0 To colData.Count - 1
                ReturnAry(canidx) = colData.Item(canidx)
            Next
            Return ReturnAry
        End Get
    End Property

    Friend Function AllSceneData_Set_Array(ByVal value() As clsZWSceneData) As Boolean
        ' Nothing or empty input is rejected before Clear runs, so the existing members survive
        ' those calls.
        If value Is Nothing Then Return False
        If value.Length < 1 Then Return False
        colData.Clear()
        Try
            For AryIdx As Integer = 0 To value.Length - 1
                ' Nothing elements are dropped, so Count can end up smaller than value.Length.
                If value(AryIdx) Is Nothing Then Continue For
                colData.Add(value(AryIdx))
            Next
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    Friend Function NodeDataDelete(ByVal NodeID As Integer) As Boolean
        ' Returns False without searching when ZWave_Utils.InvalidNode rejects the ID.
        If ZWave_Utils.InvalidNode(NodeID) Then Return False
        If colData.Count = 0 Then Return False
        Dim wrk As clsZWSceneData
        For canidx As Integer = 0 To colData.Count - 1
            wrk = colData.Item(canidx)
            If wrk Is Nothing Then Continue For
            If wrk.NodeID = NodeID Then
                colData.RemoveAt(canidx)
                wrk = Nothing
                Return True
            End If
        Next
        Return False
    End Function

    Friend Function AddDevice(ByVal Data As clsZWSceneData) As Boolean
        If Data Is Nothing Then Return False

        Dim wrk As clsZWSceneData
        Dim exists As Boolean = False
        For canidx As Integer = 0 To colData.Count - 1
            wrk = colData.Item(canidx)
            If wrk Is Nothing Then Continue For
            ' Duplicates are judged only by dvRef, so two members may still share a NodeID.
            If wrk.dvRef = Data.dvRef Then
                exists = True
                Exit For
            End If
        Next
        If exists Then Return False

        colData.Add(Data)
        Return True
    End Function

    ''' <summary>
    ''' The setter removes the first member whose NodeID equals the index and then appends value at
    ''' the end of the list. The value's own NodeID is not compared with the index. For example,
    ''' assigning data for node 9 to NodeData(5) removes node 5's member and adds node 9's. If no
    ''' member matches, the value is simply appended.
    ''' </summary>
    Public Property NodeData(ByVal NodeID As Byte) As clsZWSceneData
        Get
            If ZWave_Utils.InvalidNode(NodeID) Then Return Nothing
            If colData.Count = 0 Then Return Nothing
            Dim wrk As clsZWSceneData
            For canidx As Integer = 0 To colData.Count - 1
                wrk = colData.Item(canidx)
                If wrk Is Nothing Then Continue For
                If wrk.NodeID = NodeID Then
                    Return wrk
                End If
            Next
            Return Nothing
        End Get
        Set(ByVal value As clsZWSceneData)
            If value Is Nothing Then Exit Property
            If ZWave_Utils.InvalidNode(value.NodeID) Then Exit Property
            If ZWave_Utils.InvalidNode(NodeID) Then Exit Property

            Dim wrk As clsZWSceneData
            For canidx As Integer = 0 To colData.Count - 1
                wrk = colData.Item(canidx)
                If wrk Is Nothing Then Continue For
                If wrk.NodeID = NodeID Then
                    colData.RemoveAt(canidx)
                    wrk = Nothing
                    Exit For
                End If
            Next
            colData.Add(value)
        End Set
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return colData.Count
        End Get
    End Property

    ''' <summary>
    ''' Removes only the members; the name, ramp rate and other scene settings are left unchanged.
    ''' </summary>
    Friend Sub Clear()
        colData.Clear()
    End Sub

    Friend ReadOnly Property HomeIDRaw() As Byte()
        Get
            Return mvar_HomeID
        End Get
    End Property

    Friend ReadOnly Property HomeID() As String
        Get
            ' The string is rebuilt from the raw bytes on every call, so it always reflects the
            ' current contents of mvar_HomeID.
            Return ZUpdate.Util.HomeIDRawToString(mvar_HomeID)
        End Get
    End Property

    ''' <summary>
    ''' Throws unless exactly four bytes are supplied. The bytes are copied one at a time, so later
    ''' changes to the caller's array do not affect the scene.
    ''' </summary>
    Public Sub New(ByVal HomeIDRawIn() As Byte)
        Dim AbortConstruction As Boolean = False
        If HomeIDRawIn Is Nothing Then
            AbortConstruction = True
        ElseIf HomeIDRawIn.Length <> 4 Then
            AbortConstruction = True
        End If
        If AbortConstruction Then
            MyBase.Finalize()
            Throw New System.Exception("Initialization of the ZWave Scene class requires a HomeID argument.")
        End If

        For lpintCT As Integer = 0 To 3
            mvar_HomeID(lpintCT) = HomeIDRawIn(lpintCT)
        Next

    End Sub

End Class

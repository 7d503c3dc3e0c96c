' Builds Z-Wave set frames for scene activation, Basic, binary switch and multilevel switch
' values, and hands each frame with its target list to Send_To_Collection or Send_To_NodeList_Real
' for delivery. Each set command has one overload over ZWExecSet entries and one over ScenePair
' entries. The ScenePair overloads return -1 for a null list and 0 for an empty one, and first
' store the expected value in each entry's SetValueIfSuccess. Requested values are normalised
' before framing: binary to 0 or 255, multilevel to 0–98, 99 or 255. The multilevel methods group
' their targets by whether they take a duration byte, send one frame per group, and combine the
' integer results so that any negative result is returned instead of a sum.
Partial Friend Class clsZwave

    ''' <summary>
    ''' Activates a scene across the nodes named in NodeList; the result is whatever
    ''' Send_To_NodeList_Real reports, or 0 when no node could be parsed from the string.
    ''' </summary>
    Friend Function Set_Scene_Activate(NodeList As String, scene_id As Integer, dimming_duration As Integer, No_Queue As Boolean) As Integer
        Dim rFrame As Byte()
        ' Convert.ToByte throws an OverflowException for a scene_id or dimming_duration outside
        ' 0–255, before anything is logged or sent.
        rFrame = Zensys.ZWave.FrameGenerator.Zw_SceneActivationSetFrame(Convert.ToByte(scene_id), Convert.ToByte(dimming_duration))

        Util.LogInfo("Control: HomeSeer issued a Z-Wave Scene Activation command for scene ID " &
        scene_id.ToString & " which will be multicast and sent to scene nodes from the list: " & NodeList)

        Dim zNl As List(Of Byte) = ZWave_Utils.Convert_NodeList_String_to_Byte_List(NodeList)
        ' A null or empty parse result ends the call with 0 and sends nothing, so a caller cannot
        ' tell "no nodes" from a send that reached none.
        If (zNl Is Nothing) Then Return 0
        If (zNl.Count = 0) Then Return 0
        Return Send_To_NodeList_Real(zNl.ToArray, rFrame, False)

    End Function

#Region "Base CC Set Commands"

    ''' <summary>
    ''' Sets the basic Real
    ''' </summary>
    ''' <param name="SetValue"></param>
    ''' <param name="NodeList"></param>
    ''' <returns></returns>
    Friend Function Set_Basic_Real(SetValue As Byte, ByRef NodeList As List(Of ZW_ConstantsEnums.ZWExecSet), noqueue As Boolean) As Integer
        Dim rFrame As Byte()
        rFrame = Zensys.ZWave.FrameGenerator.Zw_BasicSetFrame(SetValue)
        ' The Basic frame carries SetValue unchanged, so any byte from 0 to 255 is passed through
        ' without clamping.
        Return Send_To_Collection(NodeList, rFrame, noqueue)
    End Function

    ''' <summary>
    ''' Sets the basic Real, Block of zwave nodes
    ''' </summary>
    ''' <param name="SetValue"></param>
    ''' <param name="NodeList"></param>
    ''' <returns></returns>
    Friend Function Set_Basic_Real(ByVal SetValue As Byte,
       ByRef NodeList As List(Of ZW_ConstantsEnums.ScenePair), noqueue As Boolean
       ) As Integer
        If (NodeList Is Nothing) Then Return -1
        If (NodeList.Count < 1) Then Return 0 'DevList 0

        ' The loop variable gets SetValueIfSuccess, and that element is collected into newList.
        ' The send uses newList, not NodeList, so the sent elements are the ones that carry the
        ' value.
        Dim newList As New List(Of ZW_ConstantsEnums.ScenePair)
        For Each devR In NodeList
            devR.SetValueIfSuccess = SetValue
            newList.Add(devR)
        Next

        Dim rFrame As Byte()
        rFrame = Zensys.ZWave.FrameGenerator.Zw_BasicSetFrame(SetValue)
        Return Send_To_Collection(newList, rFrame, noqueue)

    End Function

    ''' <summary>
    ''' Sets the switchBinary on or off
    ''' </summary>
    ''' <param name="SetValue"></param>
    ''' <param name="NodeList"></param>
    ''' <returns></returns>
    Friend Function Set_SwitchBinary_Real(SetValue As Integer, NodeList As List(Of ZW_ConstantsEnums.ZWExecSet), noqueue As Boolean) As Integer
        Dim rFrame As Byte()
        Dim SVr As Byte
        ' Any value of 1 or more, including values above 255, becomes 255 (on), and 0 or any
        ' negative value becomes 0 (off). For example, 42 gives 255 and -3 gives 0.
        If (SetValue < 1) Then SVr = 0 Else SVr = 255
        rFrame = Zensys.ZWave.FrameGenerator.Zw_SwitchBinarySetFrame(SVr)
        Return Send_To_Collection(NodeList, rFrame, noqueue)
    End Function

    ''' <summary>
    ''' Sets the switchBinary  Real, Block scene of zwave nodes on or off
    ''' </summary>
    ''' <param name="SetValue"></param>
    ''' <param name="NodeList"></param>
    ''' <returns></returns>
    Friend Function Set_SwitchBinary_Real(ByVal SetValue As Integer, NodeList As List(Of ZW_ConstantsEnums.ScenePair), noqueue As Boolean) As Integer
        If (NodeList Is Nothing) Then Return -1
        If (NodeList.Count < 1) Then Return 0 'DevList 0

        Dim rFrame As Byte()
        Dim SVr As Byte
        If (SetValue < 1) Then SVr = 0 Else SVr = 255
        Dim newList As New List(Of ZW_ConstantsEnums.ScenePair)
        For Each devR In NodeList
            ' IIf applies the same test as SVr, so the stored value matches the byte in the frame.
            devR.SetValueIfSuccess = IIf((SetValue < 1), 0, 255)
            newList.Add(devR)
        Next
        rFrame = Zensys.ZWave.FrameGenerator.Zw_SwitchBinarySetFrame(SVr)
        Return Send_To_Collection(newList, rFrame, noqueue)
    End Function

    ''' <summary>
    ''' Sets the switchMultilevel and maybe set DimminDuration
    ''' </summary>
    ''' <param name="SetValue"></param>
    ''' <param name="NodeList"></param>
    ''' <returns></returns>
    Friend Function Set_SwitchMultilevel_Real(SetValue As Integer, NodeList As List(Of ZW_ConstantsEnums.ZWExecSet), Priority As Boolean) As Integer
        Dim rFrame As Byte()
        Dim SVr As Byte
        ' Mapping: values below 1 become 0; 1–98 and exactly 255 pass through; everything else
        ' becomes 99. For example, 150 gives 99, 255 stays 255, 99 gives 99 and 50 stays 50.
        If (SetValue < 1) Then
            SVr = 0
        Else
            If ((SetValue < 99) Or (SetValue = 255)) Then SVr = Convert.ToByte(SetValue) Else SVr = 99
        End If

        Dim withoutDime As New List(Of ZW_ConstantsEnums.ZWExecSet)
        Dim withDime As New List(Of ZW_ConstantsEnums.ZWExecSet)
        Dim ListOfDurations As New List(Of Byte)
        ' Splits the targets into two groups. withDime takes Switch_Multilevel entries with a
        ' command class version from 2 to 254, and their distinct DimmingDuration values are
        ' collected. withoutDime takes everything else, including entries with null data, and is
        ' sent the short frame with no duration byte.
        For Each devR In NodeList
            If (Not (devR.zd Is Nothing)) Then
                If (Not (devR.zd.ZWData Is Nothing)) Then
                    If ((devR.zd.ZWData.CommandClass = Zensys.ZWave.CommandClasses.Types.Switch_Multilevel) _
                        AndAlso (devR.zd.ZWData.CommandClass_Version > 1) _
                        AndAlso (devR.zd.ZWData.CommandClass_Version < 255)) Then
                        If Not ListOfDurations.Contains(devR.zd.ZWData.DimmingDuration) Then
                            ListOfDurations.Add(devR.zd.ZWData.DimmingDuration)
                        End If
                        withDime.Add(devR)
                    Else
                        withoutDime.Add(devR)
                    End If
                Else
                    withoutDime.Add(devR)
                End If
            Else
                withoutDime.Add(devR)
            End If
        Next
        Dim withoutDimeReturn As Integer = 0
        Dim withDimeReturn As Integer = 0
        Dim groupReturn As Integer = 0
        ' withoutDimeReturn holds the result for withoutDime and withDimeReturn the result for withDime.
        If (withoutDime.Count > 0) Then
            rFrame = New Byte(2) {38, 1, SVr}
            withoutDimeReturn = Send_To_Collection(withoutDime, rFrame, Priority)
        End If
        If ((withDime.Count > 0) AndAlso (ListOfDurations.Count = 1)) Then
            rFrame = New Byte(3) {38, 1, SVr, ListOfDurations(0)}
            withDimeReturn = Send_To_Collection(withDime, rFrame, Priority)
        ElseIf (withDime.Count > 0) Then
            Dim templist As List(Of ZW_ConstantsEnums.ZWExecSet)()
            Dim dimtime As Byte
            ReDim templist(ListOfDurations.Count - 1)
            ' Builds one bucket per distinct duration, in first-seen order. A target whose data
            ' cannot be read is left out by the empty Catch and is then never sent.
            For i = 0 To ListOfDurations.Count - 1
                dimtime = ListOfDurations(i)
                templist(i) = New List(Of ZW_ConstantsEnums.ZWExecSet)
                For Each item In withDime
                    Try
                        If (item.zd.ZWData.DimmingDuration = dimtime) Then
                            templist(i).Add(item)
                        End If
                    Catch ex As Exception
                    End Try
                Next
            Next
            For i = 0 To ListOfDurations.Count - 1
                dimtime = ListOfDurations(i)
                ' Buckets stay empty only when every member's lookup failed. Those buckets are
                ' skipped, so no frame goes to an empty list.
                If (templist(i) Is Nothing) OrElse (templist(i).Count <= 0) Then Continue For
                rFrame = New Byte(3) {38, 1, SVr, dimtime}
                groupReturn = Send_To_Collection(templist(i), rFrame, Priority)
                ' A negative send result replaces the running total; non-negative results are
                ' added to it while no failure has been recorded.
                If (groupReturn < 0) Then
                    withDimeReturn = groupReturn
                ElseIf (withDimeReturn >= 0) Then
                    withDimeReturn = withDimeReturn + groupReturn
                End If
            Next
        End If
        ' A failure in the no-duration send is reported before a failure in the duration sends. If
        ' neither failed, the two results are summed, so 2 and 5 give 7.
        If (withoutDimeReturn < 0) Then Return withoutDimeReturn
        If (withDimeReturn < 0) Then Return withDimeReturn
        Return withoutDimeReturn + withDimeReturn
    End Function

    ''' <summary>
    ''' Sets the switchMultilevel and maybe set DimminDuration  Real, Block scene of zwave nodes
    ''' </summary>
    ''' <param name="SetValue"></param>
    ''' <param name="NodeList"></param>
    ''' <returns></returns>
    Friend Function Set_SwitchMultilevel_Real(ByVal SetValue As Integer,
        NodeList As List(Of ZW_ConstantsEnums.ScenePair), Priority As Boolean
        ) As Integer
        If (NodeList Is Nothing) Then Return -1
        If (NodeList.Count < 1) Then Return 0 'DevList 0
        Dim rFrame As Byte()
        Dim SVr As Byte
        ' FullValue mirrors SVr as a Double, so 255 is stored as 255 and 150 is stored as 99.
        Dim FullValue As Double = 0
        If (SetValue < 1) Then
            SVr = 0
            FullValue = 0
        Else
            If ((SetValue < 99) Or (SetValue = 255)) Then
                SVr = Convert.ToByte(SetValue)
                FullValue = SetValue
            Else
                SVr = 99
                FullValue = 99
            End If
        End If

        Dim withoutDime As New List(Of ZW_ConstantsEnums.ScenePair)
        Dim withDime As New List(Of ZW_ConstantsEnums.ScenePair)
        Dim ListOfDurations As New List(Of Byte)
        For Each devR In NodeList
            ' The value is stored on every entry before the split, so both the duration and
            ' no-duration groups carry the same expected value.
            devR.SetValueIfSuccess = FullValue
            If (Not (devR.zd Is Nothing)) Then
                If (Not (devR.zd.ZWData Is Nothing)) Then
                    ' Here command class versions 2 to 254 take the duration byte.
                    If ((devR.zd.ZWData.CommandClass = Zensys.ZWave.CommandClasses.Types.Switch_Multilevel) _
                        AndAlso (devR.zd.ZWData.CommandClass_Version > 1) _
                        AndAlso (devR.zd.ZWData.CommandClass_Version < 255)) Then
                        If Not ListOfDurations.Contains(devR.zd.ZWData.DimmingDuration) Then
                            ListOfDurations.Add(devR.zd.ZWData.DimmingDuration)
                        End If
                        withDime.Add(devR)
                    Else
                        withoutDime.Add(devR)
                    End If
                Else
                    withoutDime.Add(devR)
                End If
            Else
                withoutDime.Add(devR)
            End If
        Next
        Dim withoutDimeReturn As Integer = 0
        Dim withDimeReturn As Integer = 0
        Dim groupReturn As Integer = 0
        If (withoutDime.Count > 0) Then
            rFrame = New Byte(2) {38, 1, SVr}
            withoutDimeReturn = Send_To_Collection(withoutDime, rFrame, Priority)
        End If
        ' From here on the grouping, frame layout and result combining match the ZWExecSet
        ' overload. With durations 10, 10 and 20, two frames are sent: one with duration 10 to two
        ' entries and one with duration 20 to one entry.
        If ((withDime.Count > 0) AndAlso (ListOfDurations.Count = 1)) Then
            rFrame = New Byte(3) {38, 1, SVr, ListOfDurations(0)}
            withDimeReturn = Send_To_Collection(withDime, rFrame, Priority)
        ElseIf (withDime.Count > 0) Then
            Dim templist As List(Of ZW_ConstantsEnums.ScenePair)()
            Dim dimtime As Byte
            ReDim templist(ListOfDurations.Count - 1)
            For i = 0 To ListOfDurations.Count - 1
                dimtime = ListOfDurations(i)
                templist(i) = New List(Of ZW_ConstantsEnums.ScenePair)
                For Each item In withDime
                    Try
                        If (item.zd.ZWData.DimmingDuration = dimtime) Then
                            templist(i).Add(item)
                        End If
                    Catch ex As Exception
                    End Try
                Next
            Next
            For i = 0 To ListOfDurations.Count - 1
                dimtime = ListOfDurations(i)
                If (templist(i) Is Nothing) OrElse (templist(i).Count <= 0) Then Continue For
                rFrame = New Byte(3) {38, 1, SVr, dimtime}
                ' Each duration bucket is sent separately, and a negative result replaces the
                ' running total as in the other overload.
                groupReturn = Send_To_Collection(templist(i), rFrame, Priority)
                If (groupReturn < 0) Then
                    withDimeReturn = groupReturn
                ElseIf (withDimeReturn >= 0) Then
                    withDimeReturn = withDimeReturn + groupReturn
                End If
            Next
        End If
        If (withoutDimeReturn < 0) Then Return withoutDimeReturn
        If (withDimeReturn < 0) Then Return withDimeReturn
        Return withoutDimeReturn + withDimeReturn
    End Function

#End Region


End Class

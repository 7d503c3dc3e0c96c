' Turns HomeSeer CAPI control requests into Z-Wave work, either deferred or immediate. Exec_ZWave
' wraps a batch of controls in a zwque_entry, pushes it onto zwCmdQ and signals ARE so the
' consumer of that queue can pick it up. ExecNow_ZWave resolves each control's device into a
' ZWExecSet. It splits the sets into groups that share a command class, then into subgroups that
' share the same control value and type, and passes each subgroup to ExecNow_ZWave_Util.
' ConvertColorControlValueForHSM200 maps a small integer to three on/off capability pairs.
Imports Hst = HomeSeerAPI
Imports System.Collections.Concurrent
Imports System.Threading
Imports ZWave_Company
Imports HomeSeerAPI
Imports HSZWLib
Imports Zensys.ZWave.CommandClasses

Partial Friend Class ZWaveAPI

#Region "Variables"
#End Region

    ''' <summary>
    ''' Ignores a null or empty list, and all other work happens under the instance lock. The
    ''' controls are copied into a new list, so later changes to the caller's colZ do not alter the
    ''' queued entry. Exceptions are logged rather than rethrown, so the caller cannot tell whether
    ''' the entry was queued.
    ''' </summary>
    Friend Sub Exec_ZWave(ByVal colZ As List(Of Hst.CAPI.CAPIControl))
        'This routine queues a Send command 
        If colZ Is Nothing Then Exit Sub
        If colZ.Count < 1 Then Exit Sub
        SyncLock Me
            Try
                If gDebugLog Then LogDebug("Exec with " & colZ.Count.ToString & " CAPI Control objects for Z-Wave interface " & gFriendlyName & " (" & CTRL_Node.ToString & ")", Nothing, "")

                Dim zq As New zwque_entry
                zq.command_type = command_type_values.EXEC_DEVICE
                zq.CAPIControl = New List(Of CAPI.CAPIControl)
                For Each ctrl As Hst.CAPI.CAPIControl In colZ
                    zq.CAPIControl.Add(ctrl)
                Next
                ' The entry is enqueued before ARE is set, so whatever wakes on that signal
                ' already finds it in zwCmdQ.
                zwCmdQ.Enqueue(zq)
                ARE.Set()
            Catch ex As Exception
                LogError("Z-Wave Exec error, command not queued properly for Z-Wave interface " & gFriendlyName & " (Node " & CTRL_Node.ToString & ")-(" & Erl.ToString & "): " & ex.Message, Nothing, "")
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Does nothing unless InitCOM is true and colZ has at least one entry. A single control takes
    ''' a short path. Larger lists are grouped so that each call to ExecNow_ZWave_Util receives
    ''' controls with the same command class, value and type.
    ''' </summary>
    Friend Sub ExecNow_ZWave(ByRef colZ As List(Of Hst.CAPI.CAPIControl), No_Queue As Boolean)
        If Not InitCOM Then Exit Sub
        If colZ Is Nothing Then Exit Sub
        If colZ.Count < 1 Then Exit Sub
        If colZ.Count = 1 Then
            Dim ctrl As Hst.CAPI.CAPIControl = colZ(0)
            If ctrl IsNot Nothing Then
                Dim zs As clsZWaveDevice = Nothing
                Try
                    ' A lookup that throws is treated like an unknown reference, and the request
                    ' is dropped without logging.
                    zs = Globals.DM.Device_Get(ctrl.Ref)
                Catch ex As Exception
                    zs = Nothing
                End Try
                If zs Is Nothing Then Exit Sub
                Dim zes As New ZWExecSet
                zes.Do_Update = True
                zes.zd = zs
                zes.CC = zs.ZWData.CommandClass
                zes.Node = zs.Node_ID
                zes.Instance = zs.ZWData.CommandClass_Instance
                If gDebugLog Then LogDebug("Device=" & DeviceName(zs) & ", Ref=" & zs.dvRef.ToString & ", CC=" & zes.CC.ToString & ", Node=" & zes.Node.ToString & ", EndPoint=" & zs.ZWData.CommandClass_Instance.ToString & ", CAPI=" & ctrl.ControlType.ToString, Nothing, "")
                ' The node check runs after the debug line, so rejected devices still appear in
                ' the debug log.
                If InvalidNode(zs.Node_ID) Then Exit Sub
                zes.CAPI = ctrl
                Dim zeslist As New List(Of ZWExecSet)
                zeslist.Add(zes)
                ExecNow_ZWave_Util(zeslist, No_Queue)
            End If
        Else
            ' 1. Organize a list of each device in colZ, sorted by CommandClass
            Dim log As String = ""
            Dim outerList As New List(Of List(Of ZWExecSet))
            Dim CC_List As New List(Of ZWExecSet)
            Dim Other_CC As New List(Of ZWExecSet)
            Dim zs As clsZWaveDevice = Nothing
            Dim zes As ZWExecSet = Nothing
            Dim zeslist As New List(Of ZWExecSet)
            ' sort by CC
            For Each ctrl As Hst.CAPI.CAPIControl In colZ
                ' Null controls, unresolved devices and invalid nodes are skipped one by one
                ' rather than aborting the whole batch.
                If ctrl Is Nothing Then
                    Continue For
                End If
                zs = Nothing
                Try
                    zs = Globals.DM.Device_Get(ctrl.Ref)
                Catch ex As Exception
                    zs = Nothing
                End Try
                If zs Is Nothing Then
                    Continue For
                End If
                zes = New ZWExecSet
                zes.Do_Update = True
                zes.zd = zs
                zes.CC = zs.ZWData.CommandClass
                If gDebugLog Then LogDebug("Device=" & DeviceName(zs) & ", Ref=" & zs.dvRef.ToString & ", CC=" & zes.CC.ToString & ", Node=" & zs.Node_ID.ToString & ", EndPoint=" & zs.ZWData.CommandClass_Instance.ToString & ", CAPI=" & ctrl.ControlType.ToString, Nothing, "")
                ' Unlike the single-control path, Node and Instance are filled in only after the
                ' node check passes.
                If InvalidNode(zs.Node_ID) Then Continue For
                zes.Node = zs.Node_ID
                zes.Instance = zs.ZWData.CommandClass_Instance
                zes.CAPI = ctrl
                zeslist.Add(zes)
            Next
            ' Each pass takes the first remaining entry's CC as the key, using 1 as the "no key
            ' yet" marker. Matching entries form one group and the rest carry into the next pass.
            ' For example, CCs A,B,A,C give [A,A], [B], [C], keeping the original order within
            ' each group.
            Do
                Dim mycc As Types = CType(1, Types)
                CC_List = Nothing
                CC_List = New List(Of ZWExecSet)
                Other_CC = Nothing
                Other_CC = New List(Of ZWExecSet)
                For Each zes In zeslist
                    If mycc = CType(1, Types) Then
                        mycc = zes.CC
                        CC_List.Add(zes)
                    Else
                        If mycc = zes.CC Then
                            CC_List.Add(zes)
                        Else
                            Other_CC.Add(zes)
                        End If
                    End If
                Next
                ' If every control was skipped above, one empty group is still added here and
                ' later passed to ExecNow_ZWave_Util.
                outerList.Add(CC_List)
                zeslist = Nothing
                zeslist = New List(Of ZWExecSet)
                If Other_CC.Count < 1 Then Exit Do
                For Each zes In Other_CC
                    zeslist.Add(zes)
                Next
                If zeslist.Count < 1 Then Exit Do
            Loop
            ' sort by control value

            Dim outerList_SortByCAPI As New List(Of List(Of ZWExecSet))
            zeslist = Nothing
            Dim capival As Double = -1
            Dim capiType As Enums.CAPIControlType = CType(-1, Enums.CAPIControlType)
            ' Each CC group is split again by equal ControlValue and ControlType, with -1 meaning
            ' "no key yet". For example, values 0,255,0 with the same type give [0,0] and [255].
            For Each zeslist In outerList
                capival = -1
                capiType = CType(-1, Enums.CAPIControlType)
                Do
                    Other_CC = Nothing
                    Other_CC = New List(Of ZWExecSet)
                    CC_List = Nothing
                    CC_List = New List(Of ZWExecSet)
                    For Each zes In zeslist
                        If capival = -1 Then
                            Try
                                ' If reading ControlValue throws, that entry goes into neither
                                ' list, so it is dropped from all later passes.
                                capival = zes.CAPI.ControlValue
                            Catch ex As Exception
                                capival = -1
                                Continue For
                            End Try
                            capiType = zes.CAPI.ControlType
                            CC_List.Add(zes)
                        Else
                            ' Both the value and the type must match. Two controls with value 255
                            ' but different control types land in separate subgroups.
                            If capival = zes.CAPI.ControlValue And capiType = zes.CAPI.ControlType Then
                                CC_List.Add(zes)
                            Else
                                Other_CC.Add(zes)
                            End If
                        End If
                    Next
                    outerList_SortByCAPI.Add(CC_List)
                    If Other_CC.Count > 0 Then
                        zeslist = Nothing
                        zeslist = New List(Of ZWExecSet)
                        For Each zes In Other_CC
                            zeslist.Add(zes)
                        Next
                        capival = -1
                        capiType = CType(-1, Enums.CAPIControlType)
                    Else
                        Exit Do
                    End If
                Loop
            Next
            zeslist = Nothing
            Dim any_retries As Boolean = False
            Dim cnt As Integer = 0
            Dim cnt_successful As Integer = 0
            Dim cnt_failures As Integer = 0
            ' ExecNow_ZWave_Util returns how many entries succeeded. cnt_successful is reset for
            ' each subgroup, so the comparison below measures only the current one.
            For Each zeslist In outerList_SortByCAPI
                cnt = 0
                cnt_successful = 0
                If zeslist Is Nothing Then Continue For
                cnt = zeslist.Count
                cnt_successful += Me.ExecNow_ZWave_Util(zeslist, No_Queue)
                If cnt_successful < cnt Then any_retries = True
                ' For example, a subgroup of 3 with 2 successes sets any_retries and adds 1 to
                ' cnt_failures.
                cnt_failures += (cnt - cnt_successful)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns three pairs that always cover capability IDs 2, 3 and 4, with the ones set to 255
    ''' listed first and the ones set to 0 after them. Value 1 lights ID 2, 2 lights ID 3 and 3
    ''' lights ID 4. Value 4 lights 2 and 4, 5 lights 2 and 3, 6 lights 3 and 4, and 7 lights all
    ''' three. For any other value, including fractions, no case matches and r is returned without
    ''' these assignments.
    ''' </summary>
    Private Function ConvertColorControlValueForHSM200(ByVal dValue As Double) As Class_NoObfuscation.COLOR_CONTROL_CAPABILITY_PAIR()
        Dim r(2) As Class_NoObfuscation.COLOR_CONTROL_CAPABILITY_PAIR
        Select Case dValue
            ' Value 0 sets all three IDs to 0.
            Case 0
                r(0).Capability_State = 0
                r(0).Capability_ID = 2
                r(1).Capability_State = 0
                r(1).Capability_ID = 3
                r(2).Capability_State = 0
                r(2).Capability_ID = 4
            Case 1
                r(0).Capability_State = 255
                r(0).Capability_ID = 2
                r(1).Capability_State = 0
                r(1).Capability_ID = 3
                r(2).Capability_State = 0
                r(2).Capability_ID = 4
            Case 2
                r(0).Capability_State = 255
                r(0).Capability_ID = 3
                r(1).Capability_State = 0
                r(1).Capability_ID = 2
                r(2).Capability_State = 0
                r(2).Capability_ID = 4
            Case 3
                r(0).Capability_State = 255
                r(0).Capability_ID = 4
                r(1).Capability_State = 0
                r(1).Capability_ID = 2
                r(2).Capability_State = 0
                r(2).Capability_ID = 3
            Case 4
                r(0).Capability_State = 255
                r(0).Capability_ID = 2
                r(1).Capability_State = 255
                r(1).Capability_ID = 4
                r(2).Capability_State = 0
                r(2).Capability_ID = 3
            Case 5
                r(0).Capability_State = 255
                r(0).Capability_ID = 2
                r(1).Capability_State = 255
                r(1).Capability_ID = 3
                r(2).Capability_State = 0
                r(2).Capability_ID = 4
            Case 6
                r(0).Capability_State = 255
                r(0).Capability_ID = 3
                r(1).Capability_State = 255
                r(1).Capability_ID = 4
                r(2).Capability_State = 0
                r(2).Capability_ID = 2
            Case 7
                r(0).Capability_State = 255
                r(0).Capability_ID = 2
                r(1).Capability_State = 255
                r(1).Capability_ID = 3
                r(2).Capability_State = 255
                r(2).Capability_ID = 4
        End Select
        Return r
    End Function

End Class

' Configures Z-Wave nodes from several manufacturers so they report status to HomeSeer on their
' own. Each routine picks its work from the node's Manufacturer_Prod_Type and Manufacturer_Prod_ID
' or from its command classes, then adds HomeSeer to association groups, writes configuration
' parameters, or sets the wake-up interval through zd.API(Nothing).App. When a command to a
' sleeping node does not go through, a clsWakeUp_Queue_Item goes into the root node's WakeUp_CQ,
' which is created on first use and shared by every routine touching that root. Where both steps
' run, association always comes before the wake-up interval. Each routine catches its own
' exceptions and logs them to Res, so one failed device does not stop the caller.
#Region "Imports"
Imports System
Imports System.IO.Ports
Imports System.Threading
Imports HomeSeerAPI
Imports Scheduler
Imports HSZWLib
Imports System.Math

#End Region

Partial Class clsZwave

    ''' <summary>
    ''' Handles Everspring nodes in up to three independent steps: a forced association for one
    ''' product set, the AN158 report period, and a check-then-set association plus wake-up interval
    ''' for a second product set. A product matching none of the tested pairs falls through every
    ''' step and sends nothing.
    ''' </summary>
    Friend Sub Devices_94_EnableNotifications_EverSpring(ByRef zd As clsZWaveDevice, ByVal NoQueue As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef Res As ControllerFunction = Nothing)
        If zd Is Nothing Then
            Call LogDebug("EnableNotifications_EverSpring called and passed a device that is NOTHING", Nothing, "")
            Exit Sub
        End If

        Dim Set_Association_Required As Boolean = False
        Dim Set_Wake_Up_Required As Boolean = False
        Dim SwitchAssRes As String = ""

        Try
            Dim res1 As String = ""
            ' For these three type/ID pairs the association is sent without first asking whether
            ' HomeSeer is already in group 1.
            If (zd.ZWRoot.Manufacturer_Prod_Type = 13 And zd.ZWRoot.Manufacturer_Prod_ID = 1) Or
               (zd.ZWRoot.Manufacturer_Prod_Type = 7 And zd.ZWRoot.Manufacturer_Prod_ID = 1) Or
               (zd.ZWRoot.Manufacturer_Prod_Type = 2 And zd.ZWRoot.Manufacturer_Prod_ID = 1) Then
                res1 = zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, NoQueue, 0)
                ' Success is recognised only by this exact text, so any other reply counts as
                ' failure. Trim drops any surrounding whitespace before the compare.
                If res1.Trim <> "Association set successfully" Then
                    If zd.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_WAKE_UP) Then

                        Call LogWarning("Node " & CStr(zd.Node_ID) & " failed to be associated with HomeSeer - the command is being queued for the next time it wakes up.", Res, "")
                        ' The queue is created lazily, so a root that never had a failed command
                        ' carries no queue object.
                        If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue
                        Dim lwuqi As New clsWakeUp_Queue_Item
                        ' The item records only the group number. Nothing checks whether an equal
                        ' item is already queued, so repeated failures can stack copies.
                        lwuqi.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.ASSOCIATION_SET_HOMESEER
                        lwuqi.assoc_group = 1
                        zd.ZWRoot.WakeUp_CQ.Enqueue(lwuqi)

                    Else

                        ' Without the wake-up class there is no later moment to retry, so the
                        ' failure is only logged.
                        Call LogWarning("Node " & CStr(zd.Node_ID) & " failed to be associated with HomeSeer and the node does not support the Wake-Up class - the association must be done manually after waking up the device.", Res, "")
                    End If
                End If
            ElseIf (zd.ZWRoot.Manufacturer_Prod_Type = 4 And zd.ZWRoot.Manufacturer_Prod_ID = 2) Then
                'AN158/AN159
                Call LogInfo("Enabling instant status for AN158 " & DeviceName(zd) & " (" & CStr(zd.Node_ID) & ")", Res, "")

                ' The reply is discarded. The meter-period setup below runs whether or not the
                ' association succeeded.
                zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, NoQueue, 0)

                Dim timeout As Integer
                Dim reserve_byte As Byte
                ' Reads configuration parameter 3. The code treats timeout as the value read back
                ' and goes on only when the call returns True.
                If zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 3, timeout, reserve_byte, zd.ZWData.CommandClass_Instance) Then

                    ' The code treats the raw parameter as a count of 10-second units. A stored 3
                    ' gives 30 seconds, and a stored 400 gives 4000 seconds.
                    timeout *= 10
                    Dim ts As New TimeSpan(0, 0, timeout)

                    ' Only the exact default is changed. Writing 30 as a 2-byte value gives 30 ×
                    ' 10 = 300 seconds, the 5 minutes named in the log, and any other period is
                    ' left as the user set it.
                    If timeout = 30 Then
                        Call LogInfo("AN158 Instant meter report period is at the default value of 30 seconds - setting the reporting period to 5 minutes.", Res, "")
                        zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 3, 30, 2)
                    Else
                        Dim ts_str As String = ""
                        ' Picks the largest unit present for the log text. 4000 seconds has
                        ' TotalHours of about 1.11, so it prints as 1 Hours, 6 Minutes, & 40
                        ' Seconds, while 90 seconds prints as 1 Minutes, & 30 Seconds.
                        If ts.TotalHours >= 1 Then
                            ts_str = ts.Hours.ToString & " Hours, " & ts.Minutes.ToString & " Minutes, & " & ts.Seconds.ToString & " Seconds."
                        ElseIf ts.TotalMinutes >= 1 Then
                            ts_str = ts.Minutes.ToString & " Minutes, & " & ts.Seconds.ToString & " Seconds."
                        Else
                            ts_str = ts.Seconds.ToString & " Seconds."
                        End If

                        Call LogInfo("AN158 Instant meter report period is set to " & ts_str, Res, "")
                    End If
                Else
                    Call LogWarning("Unable to read the current value of the instant status interval for AN158: " & DeviceName(zd), Res, "")
                End If

            End If

            ' Only these product types with ID 1 get the association check below and the
            ' wake-up interval step. Set_Association_Required and Set_Wake_Up_Required are set nowhere else
            ' in this method.
            If (zd.ZWRoot.Manufacturer_Prod_Type = 257 Or zd.ZWRoot.Manufacturer_Prod_Type = 514 Or
                zd.ZWRoot.Manufacturer_Prod_Type = 11 Or
                zd.ZWRoot.Manufacturer_Prod_Type = 6) And zd.ZWRoot.Manufacturer_Prod_ID = 1 Then
                Set_Wake_Up_Required = True
                Set_Association_Required = True
            End If

            If Set_Association_Required = True Then
                ' Asks the node whether group 1 already holds HomeSeer and sends the set only when
                ' it does not, so a rescan of an associated node sends no association traffic.
                If zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(zd, 1, NoQueue, False) = False Then

                    Call LogInfo("Enabling instant status for Z-Wave device " & DeviceName(zd) & " (" & CStr(zd.Node_ID) & ")", Res, "")

                    SwitchAssRes = zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, NoQueue, 0)
                    ' Unlike the first branch, this compare is not trimmed, and the failure is
                    ' queued without checking for the wake-up class.
                    If SwitchAssRes <> "Association set successfully" Then

                        Call LogWarning("Instant status for Z-Wave device " & DeviceName(zd) & " (" & CStr(zd.Node_ID) & ") failed.  The command will be queued and sent when it next wakes up.", Res, "")

                        If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue
                        Dim lwuqi As New clsWakeUp_Queue_Item
                        lwuqi.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.ASSOCIATION_SET_HOMESEER
                        ' This item also records the source node, which the first branch's item
                        ' leaves unset.
                        lwuqi.assoc_source = zd.Node_ID
                        lwuqi.assoc_group = 1
                        zd.ZWRoot.WakeUp_CQ.Enqueue(lwuqi)

                    End If

                End If
            End If

            If Set_Wake_Up_Required Then
                ' The code treats -1 as a sign that the current interval could not be read, and
                ' takes the Else path for it.
                Dim wui As Integer = zd.API(Nothing).App.WAKE_UP_WAKE_UP_INTERVAL_GET(zd.Node_ID, NoQueue)
                If wui <> -1 Then

                    Call LogInfo("Programming device " & DeviceName(zd) & " (" & CStr(zd.Node_ID) & ") to send wake-up notifications to HomeSeer.", Res, "")

                    ' Intervals of 360 seconds or less are raised to 1200. A device reporting 300
                    ' gets 1200, while one reporting 3600 gets 3600 sent back unchanged.
                    If wui <= (60 * 6) Then
                        wui = 1200
                    End If

                    Dim res2 As ZW_ConstantsEnums.eWakeUp_Interval_Set_Result = zd.API(Nothing).App.WAKE_UP_WAKE_UP_INTERVAL_SET(zd, wui, zd.ZWData.CommandClass_Instance)
                    ' A retry is queued on Failure, or on Queued_Result_Unknown when IsListener
                    ' says the node does not listen. The queued item carries 3600, not the wui
                    ' just sent.
                    If res2 = ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Failure OrElse
                       (res2 = ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Queued_Result_Unknown And
                       Not IsListener(zd)) Then
                        If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue
                        Dim lwuqi As New clsWakeUp_Queue_Item
                        lwuqi.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.WAKEUP_INTERVAL
                        lwuqi.config_value = 3600
                        zd.ZWRoot.WakeUp_CQ.Enqueue(lwuqi)
                    End If

                Else 'can not know what is the time interval so just set it

                    Call LogInfo("Programming device " & DeviceName(zd) & " (" & CStr(zd.Node_ID) & ") to send wake-up notifications to HomeSeer.", Res, "")

                    ' When the interval cannot be read, nothing is sent now. A 3600-second
                    ' interval is queued for the node's next wake-up.
                    If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue
                    Dim lwuqi As New clsWakeUp_Queue_Item
                    lwuqi.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.WAKEUP_INTERVAL
                    lwuqi.config_value = 3600
                    zd.ZWRoot.WakeUp_CQ.Enqueue(lwuqi)
                End If
            End If
        Catch ex As Exception
            ' Any exception ends the remaining steps for this device. Steps already sent before it
            ' are not undone.
            Call LogError("Error, Exception enabling notifications for Everspring device (" & DeviceName(zd) & "):=" & ex.Message, Res, "")
        End Try
    End Sub

    ''' <summary>
    ''' Adds HomeSeer to association group 1 on the node that owns the associations. A failed set on
    ''' a sleeping node is queued once on that node's wake-up queue.
    ''' </summary>
    Friend Sub Devices_94_EnableNotifications_Evolve(ByRef zd As clsZWaveDevice, ByVal Priority As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef Res As ControllerFunction = Nothing)
        If zd Is Nothing Then
            Call LogDebug("EnableNotifications_Evolve called and passed a device that is NOTHING", Nothing, "")
            Exit Sub
        End If

        Dim Set_Association_Required As Boolean = False

        Dim SwitchAssRes As String = ""

        Dim ParentNode As clsZWaveDevice = Nothing

        Try

            ' Either the plain or the multi-instance association class is enough to attempt the
            ' association step.
            If zd.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_ASSOCIATION) _
                Or zd.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_MULTI_INSTANCE_ASSOCIATION) Then
                Set_Association_Required = True
            End If

            If Set_Association_Required Then
                ' A node that is not PARENT has its associations handled through its parent,
                ' so queries and sets go to ParentNode.
                If zd.PARENT Then
                    ParentNode = zd
                Else
                    ParentNode = zd.GetParent()
                End If

                ' The step is dropped when no parent is found, when the parent has no association
                ' data, or when it reported no groups. This keeps the later calls from reaching a
                ' Nothing Associations object.
                If ParentNode Is Nothing Then
                    Set_Association_Required = False
                End If

                If Set_Association_Required Then
                    If ParentNode.ZWRoot.Associations Is Nothing Then
                        Set_Association_Required = False
                    Else
                        If ParentNode.ZWRoot.Associations.Num_Ass_Groups_Reported < 1 Then
                            Set_Association_Required = False
                        End If
                    End If
                End If
            End If

            If Set_Association_Required Then
                Dim ToCheck As Byte = 1
                ' Only group 1 is tried, and only when the parent's reported group list contains
                ' it.
                If ParentNode.ZWRoot.Associations.AssGroupList().Contains(ToCheck) Then
                    If ParentNode.API(Nothing).App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(ParentNode, ToCheck, Priority, False) = False Then

                        ' The log names the child device zd, while the commands go to ParentNode.
                        Call LogInfo("Enabling instant status for Z-Wave device " & DeviceName(zd) & " (" & CStr(zd.Node_ID) & ") on Group " & ToCheck.ToString, Res, "")

                        SwitchAssRes = ParentNode.API(Nothing).App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(ParentNode, ToCheck, Priority, 0)
                        If SwitchAssRes <> "Association set successfully" Then
                            ' A node that IsListener reports as listening gets only a warning
                            ' asking for a rescan, and nothing is queued for it.
                            If IsListener(ParentNode) = True Then
                                Call LogWarning("Instant status for Z-Wave device " & DeviceName(zd) & " (" & CStr(zd.Node_ID) & ") on Group " & ToCheck.ToString & " failed.  Please rescan this device when communications are working better to try again.", Res, "")
                            Else
                                ' A non-listening parent without the wake-up class gets neither a
                                ' log line nor a queued retry.
                                If ParentNode.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_WAKE_UP) = True Then
                                    If ParentNode.ZWRoot.WakeUp_CQ Is Nothing Then ParentNode.ZWRoot.WakeUp_CQ = New Queue
                                    Dim lwuqi As New clsWakeUp_Queue_Item
                                    lwuqi.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.ASSOCIATION_SET_HOMESEER
                                    lwuqi.assoc_group = ToCheck
                                    ' The item is enqueued only when Contains finds no equal item
                                    ' already in the queue.
                                    If ParentNode.ZWRoot.WakeUp_CQ.Contains(lwuqi) = False Then
                                        ParentNode.ZWRoot.WakeUp_CQ.Enqueue(lwuqi)
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Call LogError("Error, Exception enabling notifications for Evolve device (" & DeviceName(zd) & "):=" & ex.Message, Res, "")
        End Try
    End Sub

    ''' <summary>
    ''' Handles only product type 2 with ID 1, using the same forced group-1 association and wake-up
    ''' fallback as the first Everspring branch. This routine has no Nothing guard on zd.
    ''' </summary>
    Friend Sub Devices_94_EnableNotifications_Chromagic(ByRef zd As clsZWaveDevice, ByVal NoQueue As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef Res As ControllerFunction = Nothing)
        Try
            Dim res1 As String = ""

            If (zd.ZWRoot.Manufacturer_Prod_Type = 2 And zd.ZWRoot.Manufacturer_Prod_ID = 1) Then
                res1 = zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, NoQueue, 0)
                If res1.Trim <> "Association set successfully" Then
                    If zd.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_WAKE_UP) Then

                        Call LogWarning("Node " & CStr(zd.Node_ID) & " failed to be associated with HomeSeer - the command is being queued for the next time it wakes up.", Res, "")

                        If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue
                        Dim lwuqi As New clsWakeUp_Queue_Item
                        lwuqi.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.ASSOCIATION_SET_HOMESEER
                        lwuqi.assoc_group = 1
                        zd.ZWRoot.WakeUp_CQ.Enqueue(lwuqi)

                    Else

                        Call LogWarning("Node " & CStr(zd.Node_ID) & " failed to be associated with HomeSeer and the node does not support the Wake-Up class - the association must be done manually after waking up the device.", Res, "")

                    End If
                End If
            End If
        Catch ex As Exception
            Call LogError("Error, Exception enabling notifications for Chromagic device (" & DeviceName(zd) & "):=" & ex.Message, Res, "")
        End Try
    End Sub

    Friend Sub Devices_94_EnableNotifications_RCS(ByRef zd As clsZWaveDevice, ByVal NoQueue As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef Res As ControllerFunction = Nothing)
        If zd Is Nothing Then
            Call LogDebug("EnableNotifications_RCS called and passed a device that is NOTHING", Nothing, "")
            Exit Sub
        End If

        Dim SwitchAssRes As String = ""
        Dim Set_Association_Required As Boolean = False

        Try
            ' Thermostat generic type alone decides the association step, except for the product
            ' override below.
            If zd.ZWRoot.Node_Type = Zensys.ZWave.GenericDevices.Types.THERMOSTAT Then
                Set_Association_Required = True
            End If
            ' For this one type/ID pair, parameter 23 is written as a 2-byte value of 8319 before
            ' any association work. The log line is written whatever the set returned.
            If zd.ZWRoot.Manufacturer_Prod_Type = 21570 And zd.ZWRoot.Manufacturer_Prod_ID = 21553 Then
                SwitchAssRes = ""
                SwitchAssRes = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 23, 8319, 2)
                Call LogInfo("Enabling auto send for thermostat status updates for device " & DeviceName(zd), Res, "")
            End If
            ' Product 1/1 never gets the association step, even when it is a thermostat, because
            ' this test runs after the node-type test.
            If zd.ZWRoot.Manufacturer_Prod_Type = 1 And zd.ZWRoot.Manufacturer_Prod_ID = 1 Then
                Set_Association_Required = False
            End If

            If Set_Association_Required Then
                ' Checks group 1 first, so a node already pointing at HomeSeer is left alone.
                If zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(zd, 1, NoQueue, False) = False Then

                    Call LogInfo("Enabling instant status for Z-Wave device " & DeviceName(zd) & " (" & CStr(zd.Node_ID) & ")", Res, "")

                    SwitchAssRes = zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, NoQueue, 0)
                    If SwitchAssRes <> "Association set successfully" Then
                        ' A failure is only logged, and nothing is queued for a later wake-up.
                        Call LogWarning("Instant status for Z-Wave device " & DeviceName(zd) & " (" & CStr(zd.Node_ID) & ") failed.  Please rescan this device when communications are working better to try again.", Res, "")
                    End If
                End If
            End If

        Catch ex As Exception
            Call LogError("Error, Exception enabling notifications for RCS device (" & DeviceName(zd) & "):=" & ex.Message, Res, "")
        End Try
    End Sub

    ''' <summary>
    ''' Writes only the same parameter-23 value used for the matching RCS product, with no
    ''' association work. Any other product passes through doing nothing.
    ''' </summary>
    Friend Sub Devices_94_EnableNotifications_Linear(ByRef zd As clsZWaveDevice, ByVal NoQueue As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef Res As ControllerFunction = Nothing)
        If zd Is Nothing Then
            Call LogDebug("EnableNotifications_Linear called and passed a device that is NOTHING", Nothing, "")
            Exit Sub
        End If

        Dim SwitchAssRes As String = ""

        Try
            If zd.ZWRoot.Manufacturer_Prod_Type = 21570 And zd.ZWRoot.Manufacturer_Prod_ID = 21553 Then
                SwitchAssRes = ""
                SwitchAssRes = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 23, 8319, 2)
                Call LogInfo("Enabling auto send for thermostat status updates for device " & DeviceName(zd), Res, "")
            End If
        Catch ex As Exception
            Call LogError("Error, Exception enabling notifications for Linear device (" & DeviceName(zd) & "):=" & ex.Message, Res, "")
        End Try
    End Sub

    ''' <summary>
    ''' Only product 32768 with ID 2 is associated to group 1, without a prior check. A failure is
    ''' only logged, with no queued retry.
    ''' </summary>
    Friend Sub Devices_94_EnableNotifications_Remotec(ByRef zd As clsZWaveDevice, ByVal NoQueue As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef Res As ControllerFunction = Nothing)
        If zd Is Nothing Then
            Call LogDebug("EnableNotifications_Remotec called and passed a device that is NOTHING", Nothing, "")
            Exit Sub
        End If

        Dim SwitchAssRes As String = ""
        Dim Set_Association_Required As Boolean = False
        Dim Set_Wake_Up_Required As Boolean = False

        Try
            If zd.ZWRoot.Manufacturer_Prod_Type = 32768 And zd.ZWRoot.Manufacturer_Prod_ID = 2 Then
                SwitchAssRes = zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, NoQueue, 0)
                If SwitchAssRes.Trim <> "Association set successfully" Then
                    Call LogWarning("Node " & CStr(zd.Node_ID) & " failed to be associated with HomeSeer.", Res, "")
                End If
            End If
        Catch ex As Exception
            Call LogError("Error, Exception enabling notifications for Remotec device (" & DeviceName(zd) & "):=" & ex.Message, Res, "")
        End Try
    End Sub

    Friend Sub Devices_94_EnableNotifications_Trane(ByRef zd As clsZWaveDevice, ByVal NoQueue As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef Res As ControllerFunction = Nothing)
        If zd Is Nothing Then
            Call LogDebug("EnableNotifications_Trane called and passed a device that is NOTHING", Nothing, "")
            Exit Sub
        End If

        Dim SwitchAssRes As String = ""
        Dim Set_Association_Required As Boolean = False

        Try
            If zd.ZWRoot.Node_Type = Zensys.ZWave.GenericDevices.Types.THERMOSTAT Then
                Set_Association_Required = True
            End If
        Catch ex As Exception
            Call LogError("Error, Exception enabling notifications for Trane device (" & DeviceName(zd) & "):=" & ex.Message, Res, "")
        End Try
    End Sub

    ''' <summary>
    ''' Handles Fibaro nodes in two separately guarded parts: an optional configuration write, then
    ''' association of groups 1 to 5 and wake-up interval programming. Failure in the first part
    ''' does not skip the second.
    ''' </summary>
    Friend Sub Devices_94_EnableNotifications_Fibaro(ByRef zd As clsZWaveDevice, ByVal Priority As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef Res As ControllerFunction = Nothing)
        ' ZWData is also required, because the wake-up set later reads
        ' zd.ZWData.CommandClass_Instance.
        If zd Is Nothing OrElse zd.ZWData Is Nothing Then
            Call LogDebug("EnableNotifications_Fibaro called and passed a device that is NOTHING", Nothing, "")
            Exit Sub
        End If

        Dim SwitchAssRes As String = ""
        Dim Set_Association_Required As Boolean = False
        Dim Set_Wake_Up_Required As Boolean = False
        Dim ParentNode As clsZWaveDevice = Nothing

        Try
            ' Only this type/ID pair gets parameter 10 written as a 1-byte value of 63, and the
            ' reply is not checked.
            If zd.ZWRoot.Manufacturer_Prod_Type = 3329 And zd.ZWRoot.Manufacturer_Prod_ID = 8192 Then
                SwitchAssRes = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 10, 63, 1)
            End If
        Catch ex As Exception
            Call LogError("Error, Exception setting configuration parameter 10 for Fibaro device (" & DeviceName(zd) & "):=" & ex.Message, Res, "")
        End Try

        Try
            If zd.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_ASSOCIATION) Or zd.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_MULTI_INSTANCE_ASSOCIATION) Then
                Set_Association_Required = True
            End If
            ' Wake-up programming is limited to nodes IsListener reports as not listening and that
            ' carry the wake-up class.
            If IsListener(zd) = False Then
                If zd.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_WAKE_UP) Then
                    Set_Wake_Up_Required = True
                End If
            End If

            ' Parent lookup and guards follow the same rules as the Evolve routine, so ParentNode
            ' is non-Nothing with at least one reported group whenever the loop runs.
            If Set_Association_Required Then
                If zd.PARENT Then
                    ParentNode = zd
                Else
                    ParentNode = zd.GetParent()
                End If

                If ParentNode Is Nothing Then Set_Association_Required = False

                If Set_Association_Required Then
                    If ParentNode.ZWRoot.Associations Is Nothing Then
                        Set_Association_Required = False
                    Else
                        If ParentNode.ZWRoot.Associations.Num_Ass_Groups_Reported < 1 Then
                            Set_Association_Required = False
                        End If
                    End If
                End If
            End If

            If Set_Association_Required Then
                ' Each group from 1 to 5 gets its own check, set and retry. A group missing from
                ' the parent's list is skipped, and groups above 5 are never touched.
                For ToCheck As Byte = 1 To 5
                    If ParentNode.ZWRoot.Associations.AssGroupList().Contains(ToCheck) Then
                        If ParentNode.API(Nothing).App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(ParentNode, ToCheck, Priority, False) = False Then

                            Call LogInfo("Enabling instant status for Z-Wave device " & DeviceName(zd) & " (" & CStr(zd.Node_ID) & ") on Group " & ToCheck.ToString, Res, "")

                            SwitchAssRes = ParentNode.API(Nothing).App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(ParentNode, ToCheck, Priority, 0)
                            If SwitchAssRes <> "Association set successfully" Then
                                If IsListener(ParentNode) = True Then
                                    Call LogWarning("Instant status for Z-Wave device " & DeviceName(zd) & " (" & CStr(zd.Node_ID) & ") on Group " & ToCheck.ToString & " failed.  Please rescan this device when communications are working better to try again.", Res, "")
                                Else
                                    If ParentNode.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_WAKE_UP) = True Then
                                        If ParentNode.ZWRoot.WakeUp_CQ Is Nothing Then ParentNode.ZWRoot.WakeUp_CQ = New Queue
                                        Dim lwuqi As New clsWakeUp_Queue_Item
                                        lwuqi.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.ASSOCIATION_SET_HOMESEER
                                        lwuqi.assoc_group = ToCheck
                                        If ParentNode.ZWRoot.WakeUp_CQ.Contains(lwuqi) = False Then
                                            ParentNode.ZWRoot.WakeUp_CQ.Enqueue(lwuqi)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            End If
            If Set_Wake_Up_Required Then

                ' Starts at Failure, so the variable holds a defined value before the set call
                ' assigns it.
                Dim Enum_wakeup As ZW_ConstantsEnums.eWakeUp_Interval_Set_Result = ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Failure
                Dim wui As Integer = zd.API(Nothing).App.WAKE_UP_WAKE_UP_INTERVAL_GET(zd.Node_ID, Priority)
                If wui <> -1 Then

                    Call LogInfo("Programming device " & DeviceName(zd) & " (" & CStr(zd.Node_ID) & ") to send wake-up notifications to HomeSeer.", Res, "")

                    ' Uses the same floor as the Everspring routine: 360 seconds or less becomes
                    ' 1200.
                    If wui <= (60 * 6) Then
                        wui = 1200
                    End If
                    Enum_wakeup = zd.API(Nothing).App.WAKE_UP_WAKE_UP_INTERVAL_SET(zd, wui, zd.ZWData.CommandClass_Instance)
                    ' Both Failure and Queued_Result_Unknown queue a retry. Set_Wake_Up_Required already limits
                    ' this step to non-listening nodes.
                    If (Enum_wakeup = ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Failure) OrElse
                       (Enum_wakeup = ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Queued_Result_Unknown) Then
                        If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue
                        Dim lwuqi As New clsWakeUp_Queue_Item
                        lwuqi.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.WAKEUP_INTERVAL
                        ' Unlike the Everspring routine, the retry carries the interval actually
                        ' attempted. A device reporting 300 queues 1200, and one reporting 3600
                        ' queues 3600.
                        lwuqi.config_value = wui
                        If zd.ZWRoot.WakeUp_CQ.Contains(lwuqi) = False Then
                            zd.ZWRoot.WakeUp_CQ.Enqueue(lwuqi)
                        End If
                    End If
                Else 'can not know what is the time interval so just set it
                    Call LogInfo("Programming device " & DeviceName(zd) & " (" & CStr(zd.Node_ID) & ") to send wake-up notifications to HomeSeer.", Res, "")
                    If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue
                    Dim lwuqi As New clsWakeUp_Queue_Item
                    lwuqi.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.WAKEUP_INTERVAL
                    ' An unreadable interval queues 1200 for the next wake-up, and only when no
                    ' equal item is already present.
                    lwuqi.config_value = 1200
                    If zd.ZWRoot.WakeUp_CQ.Contains(lwuqi) = False Then
                        zd.ZWRoot.WakeUp_CQ.Enqueue(lwuqi)
                    End If
                End If
            End If
        Catch ex As Exception
            Call LogError("Error, Exception enabling notifications for Fibaro device (" & DeviceName(zd) & "):=" & ex.Message, Res, "")
        End Try
    End Sub

    ''' <summary>
    ''' Only product 1 with ID 1 is associated to group 1, without a prior check. A failure is only
    ''' logged.
    ''' </summary>
    Friend Sub Devices_94_EnableNotifications_FirstAlert(ByRef zd As clsZWaveDevice, ByVal NoQueue As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef Res As ControllerFunction = Nothing)
        If zd Is Nothing Then
            Call LogDebug("EnableNotifications_FirstAlert called and passed a device that is NOTHING", Nothing, "")
            Exit Sub
        End If

        Dim SwitchAssRes As String = ""
        Dim Set_Association_Required As Boolean = False
        Dim Set_Wake_Up_Required As Boolean = False

        Try
            If zd.ZWRoot.Manufacturer_Prod_Type = 1 And zd.ZWRoot.Manufacturer_Prod_ID = 1 Then
                SwitchAssRes = zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, NoQueue, 0)
                If SwitchAssRes.Trim <> "Association set successfully" Then
                    Call LogWarning("Node " & CStr(zd.Node_ID) & " failed to be associated with HomeSeer.", Res, "")
                End If
            End If
        Catch ex As Exception
            Call LogError("Error, Exception enabling notifications for First Alert device (" & DeviceName(zd) & "):=" & ex.Message, Res, "")
        End Try
    End Sub

    ''' <summary>
    ''' Every device passed in gets the association, with no product or class test.
    ''' </summary>
    Friend Sub Devices_94_EnableNotifications_Vision(ByRef zd As clsZWaveDevice, ByVal NoQueue As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef Res As ControllerFunction = Nothing)
        If zd Is Nothing Then
            Call LogDebug("EnableNotifications_Vision called and passed a device that is NOTHING", Nothing, "")
            Exit Sub
        End If

        Dim SwitchAssRes As String = ""

        Try

            'This is an instant status device.  Turn on instant status to HomeSeer.
            Call LogInfo("Enabling instant status for Vision device " & DeviceName(zd) & " (" & CStr(zd.Node_ID) & ")", Res, "")

            ' The reply is not read, so a failed association leaves no warning and queues nothing.
            zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, NoQueue, 0)
        Catch ex As Exception
            Call LogError("Error, Exception enabling notifications for Vision device (" & DeviceName(zd) & "):=" & ex.Message, Res, "")
        End Try
    End Sub

End Class

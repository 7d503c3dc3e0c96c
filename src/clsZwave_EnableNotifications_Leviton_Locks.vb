Option Strict Off
Option Explicit On

Imports HomeSeerAPI.Enums
Imports System.IO.Ports
Imports System.Threading
Imports Zensys.ZWave.Library
Imports hspi
Imports Zensys.ZWave
Imports Zensys.ZWave.Serial
Imports Zensys_ZWave_Application
Imports System.Data.SqlTypes
Imports HomeSeerAPI
Imports System.Reflection.Emit
Imports HomeSeerAPI.Functions
Imports HomeSeerAPI.HSPI
Imports ZUpdate.ZW_ConstantsEnums

Partial Friend Class clsZwave


#Region "Association Group Utilities"
    'Merten
    Friend Sub Devices_94_EnableNotifications_Merten(ByRef zd As clsZWaveDevice, ByVal NoQueue As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef Res As ControllerFunction = Nothing)
        ' Picks the association groups by Merten product type and ID, in two ways. If the root
        ' supports multi-instance association, up to four groups are set; otherwise group 1 alone
        ' is set.
        If zd Is Nothing Then Util.LogDebug("EnableNotifications_Merten called and passed a device that is NOTHING", Nothing, "") : Exit Sub

        Dim SetResult As String = ""

        Try
            If (zd.ZWRoot.CheckClass(CommandClasses.Types.COMMAND_CLASS_MULTI_INSTANCE_ASSOCIATION)) Then

                If (zd.ZWRoot.Manufacturer_Prod_Type = 2) And (zd.ZWRoot.Manufacturer_Prod_ID = 1) Then
                    Util.LogInfo("Enabling instant status for Merten Z-Wave device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ")", Res, "")
                    ' Unlike the other manufacturers, Merten devices get no association GET first,
                    ' so the set is sent on every call. In this multi-instance branch the last
                    ' argument equals the group number. The non-multi-instance branch below passes
                    ' 0.
                    zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, NoQueue, 1) 'Changes on node are signaled to the central controller using a Basic Report. 
                End If

                If (zd.ZWRoot.Manufacturer_Prod_Type = 1) And (zd.ZWRoot.Manufacturer_Prod_ID = 2) Then
                    Util.LogInfo("Enabling instant status for Merten Z-Wave device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ")", Res, "")
                    zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, NoQueue, 1) 'Changes on node are signaled to the central controller using a Basic Report.
                    zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 2, NoQueue, 2) 'Changes on node are signaled to the central controller using a Basic Report.
                End If

                If (zd.ZWRoot.Manufacturer_Prod_Type = 1) And (zd.ZWRoot.Manufacturer_Prod_ID = 4) Then
                    Util.LogInfo("Enabling instant status for Merten Z-Wave device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ")", Res, "")
                    zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, NoQueue, 1) 'Changes on node are signaled to the central controller using a Basic Report.
                    zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 2, NoQueue, 2) 'Changes on node are signaled to the central controller using a Basic Report.
                    zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 3, NoQueue, 3) 'Changes on node are signaled to the central controller using a Basic Report.
                    zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 4, NoQueue, 4) 'Changes on node are signaled to the central controller using a Basic Report.
                End If
            Else

                ' And binds tighter than Or in VB, so this reads as three separate (product type,
                ' product ID) pairs, the same three handled one by one above.
                If (zd.ZWRoot.Manufacturer_Prod_Type = 2) And (zd.ZWRoot.Manufacturer_Prod_ID = 1) Or
                    (zd.ZWRoot.Manufacturer_Prod_Type = 1) And (zd.ZWRoot.Manufacturer_Prod_ID = 2) Or
                    (zd.ZWRoot.Manufacturer_Prod_Type = 1) And (zd.ZWRoot.Manufacturer_Prod_ID = 4) Then
                    Util.LogInfo("Enabling instant status for Merten Z-Wave device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ")", Res, "")
                    zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, NoQueue, 0) 'Changes on node are signaled to the central controller using a Basic Report.
                End If

            End If

        Catch ex As Exception
            Util.LogError("Error, Exception enabling notifications for Merten device (" & Util.DeviceName(zd) & "):=" & ex.Message, Res, "")
        End Try

    End Sub

    ''' <summary>
    ''' Adds HomeSeer to groups 2, 3 and 4 of product type 1 / ID 1, checking and setting each group
    ''' on its own. There is no Nothing guard and no Try block, so zd must be set and any exception
    ''' reaches the caller.
    ''' </summary>
    Friend Sub Devices_94_EnableNotifications_Goap(ByRef zd As clsZWaveDevice, ByVal NoQueue As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef Res As ControllerFunction = Nothing)


        If (zd.ZWRoot.Manufacturer_Prod_Type = 1) And (zd.ZWRoot.Manufacturer_Prod_ID = 1) Then
            If Not zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(zd, 2, NoQueue, False) Then
                Util.LogInfo("Enabling instant status for Z-Wave device (group 2) " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ")", Res, "")
                zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 2, NoQueue, 0) 'Changes on node are signaled to the central controller using a Basic Report.
            End If

            If Not zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(zd, 3, NoQueue, False) Then
                Util.LogInfo("Enabling instant status for Z-Wave device (group 3) " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ")", Res, "")
                zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 3, NoQueue, 0) 'Changes on node are signaled to the central controller using a Basic Report.
            End If

            If Not zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(zd, 4, NoQueue, False) Then
                Util.LogInfo("Enabling instant status for Z-Wave device (group 4) " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ")", Res, "")
                zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 4, NoQueue, 0) 'Changes on node are signaled to the central controller using a Basic Report.
            End If
        End If

    End Sub

    'Intermatic
    Friend Sub Devices_94_EnableNotifications_Intermatic(ByRef zd As clsZWaveDevice, ByVal NoQueue As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef Res As ControllerFunction = Nothing)
        ' Sets group 1 to HomeSeer on newer product types, sets polling on older ones, and
        ' programs a wake-up interval for product type 17217 / ID 36864.
        If zd Is Nothing Then Util.LogDebug("EnableNotifications_Intermatic called and passed a device that is NOTHING", Nothing, "") : Exit Sub

        'run associations
        Dim SetResult As String = ""
        Dim rc As eWakeUp_Interval_Set_Result
        Dim lAddAssociations As Boolean = False
        Dim lMoveWakeupToSetWakeup As Boolean = False

        Try


            ' Only product types above 18496 get an association. All others fall back to polling.
            If zd.ZWRoot.Manufacturer_Prod_Type > 18496 Then
                'setup association to homeseer

                If Not zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(zd, 1, NoQueue, False) Then
                    Util.LogInfo("Enabling instant status for Z-Wave device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ")", Res, "")
                    zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, NoQueue, 0) 'Changes on node are signaled to the central controller using a Basic Report.
                    ' Leaving here skips the wake-up interval handling for this call. It runs only
                    ' when the association already existed, or when the product type is at or
                    ' below the threshold.
                    Exit Sub
                End If

            Else
                'instant status is not possible, so fall back to polling.
                If zd.ZWData.PollRate < 1 Then
                    Util.LogInfo("Instant status is not supported for Intermatic Z-Wave device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & "), polling is being set to 10 minutes.", Res, "")
                    zd.ZWData.PollRate = 600 '10 * 60
                End If
            End If


            'test if we have to move the wake-up interval
            If (zd.ZWRoot.Manufacturer_Prod_Type = 17217 And zd.ZWRoot.Manufacturer_Prod_ID = 36864) Then
                lMoveWakeupToSetWakeup = True
            End If


            If lAddAssociations Then
                If Not zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(zd, 1, NoQueue, False) Then
                    Util.LogInfo("Enabling instant status for Z-Wave device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ")", Res, "")
                    SetResult = zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, NoQueue, 0) 'Changes on node are signaled to the central controller using a Basic Report.
                    If SetResult <> "Association set successfully" Then 'maybe a sleeping node
                        'this needs to be queued to set when the device wakes up
                        Util.LogInfo("Instant status for Z-Wave device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") failed.  The command will be queued and sent when it next wakes up.", Res, "")

                        If zd.ZWRoot.WakeUp_CQ Is Nothing Then
                            zd.ZWRoot.WakeUp_CQ = New Queue
                        End If

                        Dim wu As New clsWakeUp_Queue_Item
                        wu.item_type = enumWakeUp_Queue_Item_Types.ASSOCIATION_SET_HOMESEER
                        wu.assoc_source = zd.Node_ID
                        wu.assoc_group = 1
                        zd.ZWRoot.WakeUp_CQ.Enqueue(wu)

                    End If
                End If
            End If

            'the 3004 doesn't support WakeUp and it fails to report multichannel support
            'so these two statements allow wakeup interval set to move through immediately
            If lMoveWakeupToSetWakeup Then
                Dim WakeSeconds As Integer = zd.API(Nothing).App.WAKE_UP_WAKE_UP_INTERVAL_GET(zd.Node_ID, NoQueue)
                ' Per the existing comment, -1 is what comes back when the device gives no
                ' interval. In that case the Else branch queues the interval for the next wake-up
                ' instead of sending it now.
                If WakeSeconds <> -1 Then ' Intermatic 3004 doesn't seem to return, making a -1, but we're not in wakeup in interval command
                    Util.LogInfo("Programming device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") to send wake-up notifications to HomeSeer.", Res, "")
                    ' The empty Then branch keeps any interval above 360 seconds as reported. An
                    ' interval of 360 or less is replaced by 1200; for example, 300 becomes 1200,
                    ' while 3600 stays 3600.
                    If WakeSeconds > 360 Then
                    Else
                        WakeSeconds = 1200
                    End If

                    rc = zd.API(Nothing).App.WAKE_UP_WAKE_UP_INTERVAL_SET(zd, WakeSeconds, zd.ZWData.CommandClass_Instance)
                    ' And binds tighter than OrElse. The wake-up item is queued on outright
                    ' failure, or when the result is unknown and the device does not listen
                    ' continuously. The queued item always carries 3600 seconds, not the
                    ' WakeSeconds value computed above.
                    If rc = eWakeUp_Interval_Set_Result.Failure OrElse (rc = eWakeUp_Interval_Set_Result.Queued_Result_Unknown And Not IsListener(zd)) Then
                        If zd.ZWRoot.WakeUp_CQ Is Nothing Then
                            zd.ZWRoot.WakeUp_CQ = New Queue
                        End If

                        Dim wu As New clsWakeUp_Queue_Item
                        wu.item_type = enumWakeUp_Queue_Item_Types.WAKEUP_INTERVAL
                        wu.config_value = 3600
                        zd.ZWRoot.WakeUp_CQ.Enqueue(wu)
                    End If
                Else
                    Util.LogInfo("Programming device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") to send wake-up notifications to HomeSeer.", Res, "")
                    If zd.ZWRoot.WakeUp_CQ Is Nothing Then
                        zd.ZWRoot.WakeUp_CQ = New Queue
                    End If

                    Dim wu As New clsWakeUp_Queue_Item
                    wu.item_type = enumWakeUp_Queue_Item_Types.WAKEUP_INTERVAL
                    wu.config_value = 3600
                    zd.ZWRoot.WakeUp_CQ.Enqueue(wu)
                End If

            End If

        Catch ex As Exception
            Util.LogError("Error, Exception enabling notifications for Intermatic device (" & Util.DeviceName(zd) & "):=" & ex.Message, Res, "")
        End Try
    End Sub

    'Leviton
    Friend Sub Devices_94_EnableNotifications_Leviton(ByRef zdx As clsZWaveDevice, ByVal NoQueue As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef Res As ControllerFunction = Nothing)
        ' Sets group 1 to HomeSeer for Leviton families that support instant status. Wall
        ' controllers instead get every reported group pointed at HomeSeer.
        If zdx Is Nothing Then Util.LogDebug("EnableNotifications_Leviton called and passed a device that is NOTHING", Nothing, "") : Exit Sub

        Dim zd As clsZWaveDevice = Nothing
        ' Associations are set on the parent device. A child entry is swapped for its parent
        ' before any check is made.
        If zdx.PARENT Then
            zd = zdx
        Else
            zd = zdx.GetParent
        End If

        Dim SetResult As String = ""

        Try

            ' Masking with 65280 keeps only the high byte of the product type, so all models in
            ' one family match; for example, a product type of 515 becomes 512.
            Dim TestModel As Integer = zd.ZWRoot.Manufacturer_Prod_Type And 65280
            If TestModel = 256 Or _
                TestModel = 512 Or _
                TestModel = 768 Or _
                TestModel = 1024 Or _
                TestModel = 1280 Or _
                TestModel = 1536 Or _
                TestModel = 3584 Or _
                TestModel = 3840 Or _
                TestModel = 4096 Then
                'these devices support instant status
                If Not zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(zd, 1, NoQueue, False) Then
                    Util.LogInfo("Enabling instant status for Z-Wave device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ")", Res, "")
                    zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, NoQueue, 0) 'Changes on node are signaled to the central controller using a Basic Report.
                    ' Leaving here skips the wall-controller pass. If group 1 already pointed at
                    ' HomeSeer, execution falls through to it.
                    Exit Sub 'all done
                End If
            End If

            If IsLevitonWallController(zd) Then
                Dim res2 As String = ""
                'wall controllers don't set instant status
                If zd.ZWRoot.Associations.Num_Ass_Groups_Reported > 0 Then
                    ' Each reported association group is treated as a button. Only groups that do
                    ' not already point at HomeSeer are set.
                    For Each btn As Byte In zd.ZWRoot.Associations.AssGroupList
                        If Not zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(zd, btn, NoQueue, False) Then
                            Util.LogInfo("Setting association for device " & Util.DeviceName(zd) & ", Button " & btn.ToString & ", to HomeSeer (" & zd.Node_ID.ToString & ").", Res, "")
                            res2 = ""
                            res2 = zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, btn, NoQueue, 0) 'Changes on node are signaled to the central controller using a Basic Report.
                            ' Success is recognised only by this exact text after trimming. Any
                            ' other result is logged as a warning, and the loop goes on to the
                            ' next button.
                            If res2.Trim <> "Association set successfully" Then
                                Util.LogWarning("Associating scene button to HomeSeer failed - result is: " & res2, Res, "")
                            End If
                        End If
                    Next
                End If
            End If


        Catch ex As Exception
            Util.LogError("Error, Exception enabling notifications for Leviton device (" & Util.DeviceName(zd) & "):=" & ex.Message, Res, "")
        End Try
    End Sub

    Friend Sub Devices_94_EnableNotifications_ACT(ByRef zd As clsZWaveDevice, ByVal NoQueue As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef Res As ControllerFunction = Nothing)
        ' Sets group 1 to HomeSeer only for the five ACT product pairs in the ElseIf. The fan
        ' controller and the X544 relay are matched on purpose and left without any association.
        If zd Is Nothing Then Util.LogDebug("EnableNotifications_ACT called and passed a device that is NOTHING", Nothing, "") : Exit Sub

        'run associations
        Dim SetResult As String = ""

        Try
            If (zd.ZWRoot.Manufacturer_Prod_Type = 17485) And (zd.ZWRoot.Manufacturer_Prod_ID = 12342) Then
                'ACT SF2023 Slimline Fan Controller (the device works as a separate device without being associated with anything)
            End If

            If (zd.ZWRoot.Manufacturer_Prod_Type = 21072) And (zd.ZWRoot.Manufacturer_Prod_ID = 12336) Then
                'ACT X544 40A Smart On/Off Relay Switch --> Automation settings are defined with Parameters
            ElseIf (zd.ZWRoot.Manufacturer_Prod_Type = 17495) And (zd.ZWRoot.Manufacturer_Prod_ID = 12848) Or
                (zd.ZWRoot.Manufacturer_Prod_Type = 17495) And (zd.ZWRoot.Manufacturer_Prod_ID = 12339) Or
                (zd.ZWRoot.Manufacturer_Prod_Type = 21079) And (zd.ZWRoot.Manufacturer_Prod_ID = 13619) Or
                (zd.ZWRoot.Manufacturer_Prod_Type = 18770) And (zd.ZWRoot.Manufacturer_Prod_ID = 12336) Or
                (zd.ZWRoot.Manufacturer_Prod_Type = 21079) And (zd.ZWRoot.Manufacturer_Prod_ID = 12339) Then
                If Not zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(zd, 1, NoQueue, False) Then
                    Util.LogInfo("Enabling instant status for Z-Wave device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ")", Res, "")
                    zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, NoQueue, 0) 'Changes on node are signaled to the central controller using a Basic Report.
                    Exit Sub
                Else
                    ' The 600-second poll default is applied only when the HomeSeer association
                    ' already exists and no poll rate is set.
                    If zd.ZWData.PollRate < 1 Then zd.ZWData.PollRate = 600
                End If
            End If

        Catch ex As Exception
            Util.LogError("Error, Exception enabling notifications for ACT device (" & Util.DeviceName(zd) & "):=" & ex.Message, Res, "")
        End Try
    End Sub

    Friend Sub Devices_94_EnableNotifications_Cooper_Wiring(ByRef zd As clsZWaveDevice, ByVal NoQueue As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef Res As ControllerFunction = Nothing)
        ' The guard also covers a missing ZWData, which the Select below reads.
        If (zd Is Nothing) OrElse (zd.ZWData Is Nothing) Then Util.LogDebug("EnableNotifications_Cooper_Wiring called and passed a device that is NOTHING") : Exit Sub

        'run associations
        Dim SetResult As String = ""
        Dim GroupNum As Byte = 1

        Try


            ' A non-listening device gets a group 1 association queued for its next wake-up and
            ' nothing else. The group 255 selection below never applies to it.
            If Not IsListener(zd) Then
                If zd.ZWRoot.WakeUp_CQ Is Nothing Then
                    zd.ZWRoot.WakeUp_CQ = New Queue
                End If

                Dim wu As New clsWakeUp_Queue_Item
                wu.item_type = enumWakeUp_Queue_Item_Types.ASSOCIATION_SET_HOMESEER
                wu.assoc_source = zd.Node_ID
                wu.assoc_group = 1
                zd.ZWRoot.WakeUp_CQ.Enqueue(wu)
                Exit Sub
            Else


                ' Scene controllers get no association from this method.
                If IsCooperSceneController(zd) Then
                    Exit Sub
                End If

                If zd.ZWRoot.Associations IsNot Nothing Then
                    If zd.ZWRoot.Associations.AssGroupList IsNot Nothing Then
                        If zd.ZWRoot.Associations.AssGroupList.Contains(CByte(1)) Then
                            'this device wants status updates with multi-channel, check if it supports it or if I want to change to a different group number.

                            If (zd.ZWRoot.Manufacturer_ID = 26) Or
                            (zd.ZWRoot.Manufacturer_ID = 121) Then

                                ' This applies only to manufacturers 26 and 121. When group 1
                                ' exists but reports a maximum of 0 members, flag value 255 is
                                ' used as the group number instead of 1.
                                If (zd.ZWRoot.Associations.Item(1) IsNot Nothing) AndAlso (zd.ZWRoot.Associations.Item(1).MaxThisGroup = 0) Then
                                    'need to use flag setting for eGo devices if the eGo device doens't claim Multi-Channel
                                    GroupNum = 255
                                Else
                                    GroupNum = 1
                                End If

                            End If
                        End If
                    End If
                End If

                Select Case zd.ZWData.CommandClass
                    Case CommandClasses.Types.COMMAND_CLASS_MULTI_CHANNEL
                        ' A device entry whose command class is multi-channel never keeps 255; it
                        ' goes back to group 1.
                        If GroupNum = 255 Then
                            'multi-channel on a non-multi-channel device
                            GroupNum = 1
                        End If
                End Select

                If Not zd.API.App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(zd, GroupNum, NoQueue) Then
                    Util.LogInfo("Enabling instant status for Z-Wave device " & Util.DeviceName(zd) & " (Node " & zd.Node_ID.ToString & ", Group " & GroupNum.ToString & ")", Res)
                    zd.API.App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, GroupNum, NoQueue, 0) 'Changes on node are signaled to the central controller using a Basic Report.
                    ' One association command is enough, so the method stops after sending it.
                    Exit Sub 'only need 1 command sent to the device
                End If
            End If


        Catch ex As Exception
            Util.LogError("Error, Exception enabling notifications for Cooper_Wiring device (" & Util.DeviceName(zd) & "):=" & ex.Message, Res)
        End Try
    End Sub

    ''' <summary>
    ''' Sets group 1 for product type 1 with product ID 1 or 2; other Ecolink products are left
    ''' unchanged.
    ''' </summary>
    Friend Sub Devices_94_EnableNotifications_Ecolink(ByRef zd As clsZWaveDevice, ByVal NoQueue As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef Res As ControllerFunction = Nothing)
        Dim SetResult As String = ""
        Try

            If ((zd.ZWRoot.Manufacturer_Prod_ID = 2) Or (zd.ZWRoot.Manufacturer_Prod_ID = 1)) And (zd.ZWRoot.Manufacturer_Prod_Type = 1) Then
                ' The existence check always passes False for the queue flag, whatever NoQueue is.
                ' Only the set call honours NoQueue.
                If Not zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(zd, 1, False, False) Then
                    Util.LogInfo("Enabling status update for Schlage Ecolink device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ")", Res, "")
                    zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, NoQueue, 0) 'Changes on node are signaled to the central controller using a Basic Report.
                End If
            End If

        Catch ex As Exception
            Util.LogError("Error, Exception enabling notifications for Schlage Ecolink device (" & Util.DeviceName(zd) & "):=" & ex.Message, Res, "")
        End Try
    End Sub

    'Assa Abloy (Yale)
    Friend Sub Devices_94_EnableNotifications_Assa_Abloy_Yale(ByRef zd As clsZWaveDevice, ByVal NoQueue As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef Res As ControllerFunction = Nothing)
        If zd Is Nothing Then Util.LogDebug("EnableNotifications_Assa_Abloy_Yale called and passed a device that is NOTHING", Nothing, "") : Exit Sub

        'run associations
        Dim SetResult As String = ""

        Try

            ' Group 1 is set on every call with no prior existence check.
            Util.LogInfo("Enabling Lock status for Assa Abloy (Yale) device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ")", Res, "")
            zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, NoQueue, 0) 'Changes on node are signaled to the central controller using a Basic Report.

        Catch ex As Exception
            Util.LogError("Error, Exception enabling notifications for Assa_Abloy [Yale] device (" & Util.DeviceName(zd) & "):=" & ex.Message, Res, "")
        End Try
    End Sub


    'Black_n_Decker
    Friend Sub Devices_94_EnableNotifications_Black_n_Decker_Kwikset(ByRef zd As clsZWaveDevice, ByVal NoQueue As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef Res As ControllerFunction = Nothing)
        If zd Is Nothing Then Util.LogDebug("EnableNotifications_Black_n_Decker called and passed a device that is NOTHING", Nothing, "") : Exit Sub
        'run associations
        Dim SetResult As String = ""
        Try
            ' Group 1 is set on every call with no prior existence check.
            Util.LogInfo("Enabling Lock status for Kwikset device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ")", Res, "")
            zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, NoQueue, 0) 'Changes on node are signaled to the central controller using a Basic Report.

            'the Kwikset locks also have batteries.  want to give permission to capture this battery level data automatically.
            Dim zdb As clsZWaveDevice = Nothing

            Try
                ' Any exception during the lookup is treated the same as finding no battery
                ' device.
                zdb = Find_Associated_Device_by_ccType(zd.Node_ID, CommandClasses.Types.COMMAND_CLASS_BATTERY, -1)
            Catch
                zdb = Nothing
            End Try

            If zdb IsNot Nothing Then
                If zdb.ZWData IsNot Nothing Then
                    If zdb.ZWData.PollRate < 1 Then
                        Util.LogInfo("Setting the polling rate on device " & Util.DeviceName(zdb) & " to once per day.", Nothing, "")
                        ' 60 * 60 * 24 = 86400 seconds, once per day. It is applied only when no
                        ' poll rate is set.
                        zdb.ZWData.PollRate = 1 * (60 * 60 * 24)
                    End If
                End If
            End If

        Catch ex As Exception
            Util.LogError("Error, Exception enabling notifications for Black_n_Decker device (" & Util.DeviceName(zd) & "):=" & ex.Message, Res, "")
        End Try
    End Sub


#End Region

    ''' <summary>
    ''' Chooses groups 1 and 2 or group 1 alone, based on manufacturer and product IDs or on the
    ''' decoded Schlage product code.
    ''' </summary>
    Friend Sub Devices_94_EnableNotifications_IR_Safe_Secure_Schlage(ByRef zd As clsZWaveDevice, ByVal NoQueue As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef Res As ControllerFunction = Nothing)
        If zd Is Nothing Then Util.LogDebug("EnableNotifications_IR_Safe_Secure called and passed a device that is NOTHING", Nothing, "") : Exit Sub

        'run associations
        Dim SetResult As String = ""

        Try
            ' if it's an IR BPS110, then set reports
            If zd.ZWRoot.Manufacturer_ID = 287 AndAlso zd.ZWRoot.Manufacturer_Prod_ID = 1 AndAlso zd.ZWRoot.Manufacturer_Prod_Type = 1 Then
                'Devices provide AGI reports for basic set  -- Group 1 and 2
                zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, NoQueue, 0) 'Changes on node are signaled to the central controller using a Basic Report.
                zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 2, NoQueue, 0) 'Changes on node are signaled to the central controller using a Basic Report.
                Util.LogInfo("Enabling instant status for Schlage motion device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ")", Res, "")
            Else


                Dim ProductCode As String = ""

                ProductCode = Schlage_Decode(zd, Schlage_Decode_Enum.Product)
                ' A Nothing result is treated as empty. An empty code gets group 1 only, and the
                ' method stops.
                If ProductCode Is Nothing Then ProductCode = ""
                If String.IsNullOrEmpty(ProductCode.Trim) Then
                    Util.LogInfo("Enabling instant status for Z-Wave device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ")", Res, "")
                    zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, NoQueue, 0) 'Changes on node are signaled to the central controller using a Basic Report.
                    Exit Sub
                End If
                ' The code is matched after Trim and ToUpper, so case and padding do not matter.
                ' Codes not listed here get no association at all.
                Select Case ProductCode.Trim.ToUpper
                    Case "CKPL", "CKPD", "CAPD"

                        'Devices provide AGI reports for basic set  -- Group 1 and 2
                        Util.LogInfo("Enabling Lock and System status for Schlage device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ")", Res, "")
                        zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, NoQueue, 0) 'Changes on node are signaled to the central controller using a Basic Report.
                        zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 2, NoQueue, 0) 'Changes on node are signaled to the central controller using a Basic Report.
                End Select
            End If

        Catch ex As Exception
            Util.LogError("Error, Exception enabling notifications for IR_Safe_Secure device (" & Util.DeviceName(zd) & "):=" & ex.Message, Res, "")
        End Try
    End Sub

End Class

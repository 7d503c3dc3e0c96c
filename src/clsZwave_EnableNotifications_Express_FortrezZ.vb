#Region "Imports"

Imports HSZW.clsZWNetwork
Imports HSZW.Consts
Imports HSZW.ZWNetworkFunctions
Imports Scheduler
Imports Zensys.ZWave
Imports Zensys.ZWave.Xml


Imports System.Threading

#End Region
Partial Class clsZwave


    ''' <summary>
    ''' Per-device setup for Express Controls and HomeSeer Technologies nodes. It points association
    ''' group 1 at HomeSeer and programs a wake-up interval, queuing whatever the node cannot take
    ''' now. Other manufacturer IDs fall through with both flags False, so the method does nothing
    ''' for them.
    ''' </summary>
    Friend Sub Devices_94_EnableNotifications_Express_Controls(ByRef zd As clsZWaveDevice, ByVal Priority As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef Res As ControllerFunction = Nothing)
        'this is designed to do ALL inititailization specific to this device type (node 
        'This is presently called from both the addnode code and from the initialize node from node code (which is called for all devices except during a the start up scan process)
        'It is also called from ZWNet_Scan_Device_V3Dot0 during the scan process (after all of the nodes have been set up.
        Dim resa As String
        Dim Set_Wake_Up_Required As Boolean
        Dim Set_Association_Required As Boolean

        If zd Is Nothing Then
            Util.LogDebug("EnableNotifications_Express_Controls called and passed a device that is NOTHING", Nothing, "")
            Exit Sub
        End If

        resa = ""
        Set_Wake_Up_Required = False
        Set_Association_Required = False

        ' Returns silently with no log when MyNetwork is Nothing, unlike the Nothing-device case
        ' above.
        If MyNetwork Is Nothing Then Exit Sub


        ' Any exception is logged and swallowed. Items already enqueued before the exception stay
        ' in the queue.
        Try
            Select Case zd.ZWRoot.Manufacturer_ID
                Case ZW_ConstantsEnums.Manufacturer_ID.Express_Controls
                    Set_Wake_Up_Required = True
                    Set_Association_Required = True
                    ' Product ID 1 with product type 4 keeps the association but skips wake-up
                    ' programming.
                    If zd.ZWRoot.Manufacturer_Prod_ID = 1 And zd.ZWRoot.Manufacturer_Prod_Type = 4 Then Set_Wake_Up_Required = False
                Case ZW_ConstantsEnums.Manufacturer_ID.HomeSeer_Technologies
                    ' An HSM200 gets the association only, never a wake-up interval.
                    If Not IsHSM200(zd) Then
                        Set_Wake_Up_Required = True
                    End If
                    Set_Association_Required = True
            End Select


            If Set_Association_Required Then
                ' The existing association is checked first, so a node that already reports
                ' HomeSeer in group 1 is not sent another set.
                If zd.API.App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(zd, 1, Priority, False) = False Then
                    'it is not set 
                    Util.LogInfo("Enabling instant status for Z-Wave device " & Util.DeviceName(zd) & " (" & CStr(zd.Node_ID) & ")", Res, "")
                    resa = zd.API.App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, Priority, 0)

                    ' Success is detected only by this exact text. Any other return, including an
                    ' empty string, queues the association for the next wake-up, so the message in
                    ' the set routine and this literal must stay identical.
                    If resa <> "Association set successfully" Then
                        Util.LogInfo("Instant status for Z-Wave device " & Util.DeviceName(zd) & " (" & CStr(zd.Node_ID) & ") failed.  The command will be queued and sent when it next wakes up.", Res, "")
                        ' The queue lives on ZWRoot and is created on first use. Nothing here
                        ' looks for an item already queued, so each failing call adds another
                        ' entry.
                        If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue
                        Dim QI As New clsWakeUp_Queue_Item
                        ' The queued item records the node and group 1, so the association can be
                        ' replayed when the node next wakes.
                        QI.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.ASSOCIATION_SET_HOMESEER
                        QI.assoc_source = zd.Node_ID
                        QI.assoc_group = 1
                        zd.ZWRoot.WakeUp_CQ.Enqueue(QI)
                    End If
                End If
            End If

            If Set_Wake_Up_Required Then
                Dim WKUP As Integer
                WKUP = zd.API.App.WAKE_UP_WAKE_UP_INTERVAL_GET(zd.Node_ID, Priority)
                ' A return of -1 means no interval was reported. That case goes to the Else
                ' branch, which only queues.
                If WKUP <> -1 Then
                    Dim resZz As ZW_ConstantsEnums.eWakeUp_Interval_Set_Result
                    'we must set the wake up to a programmed value so the alarm powers us up
                    Util.LogInfo("Programming device " & Util.DeviceName(zd) & " (" & CStr(zd.Node_ID) & ") to send wake-up notifications to HomeSeer.", Res, "")
                    ' Intervals of 360 or less are raised to 1200. For example, 300 becomes 1200,
                    ' while 361 and anything above is written back exactly as read.
                    If WKUP <= 360 Then
                        WKUP = 1200 ' 20 minutes (the fastest allowed by the Alarm  (360 is 6 mintes
                    End If
                    resZz = zd.API.App.WAKE_UP_WAKE_UP_INTERVAL_SET(zd, WKUP, zd.ZWData.CommandClass_Instance)
                    ' A wake-up item is queued on Failure, or on Queued_Result_Unknown only for a
                    ' device that IsListener reports as not listening. A listening device with an
                    ' unknown result is not queued. The queued value is always 3600, not WKUP, so
                    ' a read of 300 tries 1200 now but replays 3600 on the next wake.
                    If resZz = ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Failure OrElse (resZz = ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Queued_Result_Unknown And IsListener(zd) = False) Then
                        If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue
                        Dim QI As New clsWakeUp_Queue_Item
                        QI.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.WAKEUP_INTERVAL
                        QI.config_value = 3600
                        zd.ZWRoot.WakeUp_CQ.Enqueue(QI)
                    End If
                Else
                    'no return for wakeup timer.  This is normally the case for a device that has never been configured to wake up
                    'therefor we will, by default, set the wakeuptimer to 3600 secondsedt the code to require setup

                    Util.LogInfo("Programming device " & Util.DeviceName(zd) & " (" & CStr(zd.Node_ID) & ") to send wake-up notifications to HomeSeer.", Res, "")

                    ' When no interval could be read, nothing is sent now. Only a 3600 interval is
                    ' queued for the next wake-up.
                    If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue
                    Dim QI As New clsWakeUp_Queue_Item
                    QI.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.WAKEUP_INTERVAL
                    QI.config_value = 3600
                    zd.ZWRoot.WakeUp_CQ.Enqueue(QI)

                End If

            End If
        Catch ex As Exception
            ' Only this method's error log includes the stack trace.
            Util.LogError("Error, Exception enabling notifications for Express_Controls device (" & Util.DeviceName(zd) & "):=" & ex.Message & " Trace:" & ex.StackTrace, Res, "")
        End Try

    End Sub
    ''' <summary>
    ''' Despite the name, this covers several manufacturers, matched partly by raw numeric IDs. The
    ''' association and wake-up steps that follow are the same as in the Express Controls method.
    ''' </summary>
    Friend Sub Devices_94_EnableNotifications_FortrezZ(ByRef zd As clsZWaveDevice, ByVal Priority As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef Res As ControllerFunction = Nothing)
        'this is designed to do ALL inititailization specific to this device type (node 
        'This is presently called from both the addnode code and from the initialize node from node code (which is called for all devices except during a the start up scan process)
        'It is also called from ZWNet_Scan_Device_V3Dot0 during the scan process (after all of the nodes have been set up.
        Dim resa As String
        Dim Set_Wake_Up_Required As Boolean
        Dim Set_Association_Required As Boolean

        If zd Is Nothing Then
            Util.LogDebug("EnableNotifications_FortrezZ called and passed a device that is NOTHING", Nothing, "")
            Exit Sub
        End If

        resa = ""
        Set_Wake_Up_Required = False
        Set_Association_Required = False

        If MyNetwork Is Nothing Then Exit Sub


        Try

            Select Case zd.ZWRoot.Manufacturer_ID
                Case 2
                    Set_Wake_Up_Required = True
                    Set_Association_Required = True
                Case ZW_ConstantsEnums.Manufacturer_ID.FortrezZ
                    ' Only these three FortrezZ product types get a wake-up interval. Other
                    ' FortrezZ types get neither flag set.
                    If zd.ZWRoot.Manufacturer_Prod_Type = 19 Or zd.ZWRoot.Manufacturer_Prod_Type = 99 Or zd.ZWRoot.Manufacturer_Prod_Type = 97 Then
                        Set_Wake_Up_Required = True
                        Set_Association_Required = False
                    End If
                    ' The siren check runs for any FortrezZ product type, independent of the flags
                    ' above. Both notification requests are sent only when the node supports
                    ' NotificationAlarm, and their results are not used.
                    If IsFortrezZSiren(zd) Then
                        'it is a WSE_SIREN
                        If MyNetwork.NodeSupportsClass(zd, Zensys.ZWave.CommandClasses.Types.NotificationAlarm) Then
                            'antitamper by notification
                            zd.API.App.NOTIFICATION_NOTIFICATION_GET_V2_Boolean(zd, 8, 5, Priority) 'anti-tamper
                            'intruder alarm by notification
                            zd.API.App.NOTIFICATION_NOTIFICATION_GET_V2_Boolean(zd, 8, 1, Priority)  'alarm level 1
                        End If
                    End If
                ' Unlike the dedicated Express Controls method, there is no product exception
                ' here, so product ID 1 with type 4 also gets a wake-up interval.
                Case ZW_ConstantsEnums.Manufacturer_ID.Express_Controls
                    Set_Wake_Up_Required = True
                    Set_Association_Required = True
                Case 113
                    ' Both the product ID and one of the three product types must match.
                    If zd.ZWRoot.Manufacturer_Prod_ID = 861 Then
                        If zd.ZWRoot.Manufacturer_Prod_Type = 2 Or zd.ZWRoot.Manufacturer_Prod_Type = 4 Or zd.ZWRoot.Manufacturer_Prod_Type = 5 Then
                            Set_Wake_Up_Required = True
                            Set_Association_Required = False
                        End If
                    End If
                Case 5
                    If zd.ZWRoot.Manufacturer_Prod_Type = 17217 And zd.ZWRoot.Manufacturer_Prod_ID = 36864 Then
                        Set_Wake_Up_Required = True
                    End If
                Case 96
                    ' The parentheses make product ID 1 a requirement for all four product types.
                    If (zd.ZWRoot.Manufacturer_Prod_Type = 257 Or zd.ZWRoot.Manufacturer_Prod_Type = 514 Or zd.ZWRoot.Manufacturer_Prod_Type = 11 Or zd.ZWRoot.Manufacturer_Prod_Type = 6) And zd.ZWRoot.Manufacturer_Prod_ID = 1 Then
                        Set_Wake_Up_Required = True
                        Set_Association_Required = True
                    End If
                ' Aeotec product type 2 always gets the association. Wake-up is programmed only
                ' when the node lists the WakeUp class.
                Case ZW_ConstantsEnums.Manufacturer_ID.Aeotec
                    If zd.ZWRoot.Manufacturer_Prod_Type = 2 Then
                        Set_Association_Required = True
                        If zd.ZWRoot.CheckClass(CommandClasses.Types.WakeUp) Then
                            Set_Wake_Up_Required = True
                        End If
                    End If
            End Select

            ' This runs after the Select, so a CT100 loses the association whatever case set it.
            ' The poll rate is set to 1800 (30 * 60) even when no wake-up is programmed. The 2GIG
            ' method does the opposite and sets the association for a CT100.
            If Is2GigCT100(zd) Then
                Set_Association_Required = False
                zd.ZWData.PollRate = 30 * 60 'default to 30 minutes
            End If


            If Set_Association_Required Then
                If zd.API.App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(zd, 1, Priority, False) = False Then
                    'it is not set 
                    Util.LogInfo("Enabling instant status for Z-Wave device " & Util.DeviceName(zd) & " (" & CStr(zd.Node_ID) & ")", Res, "")
                    resa = zd.API.App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, Priority, 0)

                    If resa <> "Association set successfully" Then
                        Util.LogInfo("Instant status for Z-Wave device " & Util.DeviceName(zd) & " (" & CStr(zd.Node_ID) & ") failed.  The command will be queued and sent when it next wakes up.", Res, "")
                        If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue
                        Dim QI As New clsWakeUp_Queue_Item
                        QI.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.ASSOCIATION_SET_HOMESEER
                        QI.assoc_source = zd.Node_ID
                        QI.assoc_group = 1
                        zd.ZWRoot.WakeUp_CQ.Enqueue(QI)
                    End If
                End If
            End If

            If Set_Wake_Up_Required Then
                Dim WKUP As Integer
                WKUP = zd.API.App.WAKE_UP_WAKE_UP_INTERVAL_GET(zd.Node_ID, Priority)
                If WKUP <> -1 Then
                    Dim resZz As ZW_ConstantsEnums.eWakeUp_Interval_Set_Result
                    'we must set the wake up to a programmed value so the alarm powers us up
                    Util.LogInfo("Programming device " & Util.DeviceName(zd) & " (" & CStr(zd.Node_ID) & ") to send wake-up notifications to HomeSeer.", Res, "")
                    If WKUP <= 360 Then
                        WKUP = 1200 ' 20 minutes (the fastest allowed by the Alarm  (360 is 6 mintes
                    End If
                    resZz = zd.API.App.WAKE_UP_WAKE_UP_INTERVAL_SET(zd, WKUP, zd.ZWData.CommandClass_Instance)
                    If resZz = ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Failure OrElse (resZz = ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Queued_Result_Unknown And IsListener(zd) = False) Then
                        If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue
                        Dim QI As New clsWakeUp_Queue_Item
                        QI.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.WAKEUP_INTERVAL
                        QI.config_value = 3600
                        zd.ZWRoot.WakeUp_CQ.Enqueue(QI)
                    End If
                Else
                    'no return for wakeup timer.  This is normally the case for a device that has never been configured to wake up
                    'therefor we will, by default, set the wakeuptimer to 3600 secondsedt the code to require setup

                    Util.LogInfo("Programming device " & Util.DeviceName(zd) & " (" & CStr(zd.Node_ID) & ") to send wake-up notifications to HomeSeer.", Res, "")

                    If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue
                    Dim QI As New clsWakeUp_Queue_Item
                    QI.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.WAKEUP_INTERVAL
                    QI.config_value = 3600
                    zd.ZWRoot.WakeUp_CQ.Enqueue(QI)

                End If

            End If
        Catch ex As Exception
            Util.LogError("Error, Exception enabling notifications for FortrezZ device (" & Util.DeviceName(zd) & "):=" & ex.Message, Res, "")
        End Try

    End Sub

    ''' <summary>
    ''' Only a CT100 is handled here, and only by association. The second argument is passed where
    ''' the other methods pass Priority.
    ''' </summary>
    Friend Sub Devices_94_EnableNotifications_2GIG(ByRef zd As clsZWaveDevice, ByVal NoQueue As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef Res As ControllerFunction = Nothing)
        'this is designed to do ALL inititailization specific to this device type (node
        'This is presently called from both the addnode code and from the initialize node from node code (which is called for all devices except during a the start up scan process)
        'It is also called from ZWNet_Scan_Device_V3Dot0 during the scan process (after all of the nodes have been set up.
        Dim resa As String
        Dim Set_Wake_Up_Required As Boolean
        Dim Set_Association_Required As Boolean

        If zd Is Nothing Then
            Util.LogDebug("EnableNotifications_2GIG called and passed a device that is NOTHING", Nothing, "")
            Exit Sub
        End If

        resa = ""
        Set_Wake_Up_Required = False
        Set_Association_Required = False


        Try

            If Is2GigCT100(zd) Then
                Set_Association_Required = True
            End If

            If Set_Association_Required Then
                If zd.API.App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(zd, 1, NoQueue, False) = False Then
                    'it is not set 
                    Util.LogInfo("Enabling instant status for Z-Wave device " & Util.DeviceName(zd) & " (" & CStr(zd.Node_ID) & ")", Res, "")
                    resa = zd.API.App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, NoQueue, 0)

                    If resa <> "Association set successfully" Then
                        Util.LogInfo("Instant status for Z-Wave device " & Util.DeviceName(zd) & " (" & CStr(zd.Node_ID) & ") failed.  The command will be queued and sent when it next wakes up.", Res, "")
                        If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue
                        Dim QI As New clsWakeUp_Queue_Item
                        QI.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.ASSOCIATION_SET_HOMESEER
                        QI.assoc_source = zd.Node_ID
                        QI.assoc_group = 1
                        zd.ZWRoot.WakeUp_CQ.Enqueue(QI)
                    End If
                End If
            End If

            If Set_Wake_Up_Required Then
                Dim WKUP As Integer
                WKUP = zd.API.App.WAKE_UP_WAKE_UP_INTERVAL_GET(zd.Node_ID, NoQueue)
                If WKUP <> -1 Then
                    Dim resZz As ZW_ConstantsEnums.eWakeUp_Interval_Set_Result
                    'we must set the wake up to a programmed value so the alarm powers us up
                    Util.LogInfo("Programming device " & Util.DeviceName(zd) & " (" & CStr(zd.Node_ID) & ") to send wake-up notifications to HomeSeer.", Res, "")
                    If WKUP <= 360 Then
                        WKUP = 1200 ' 20 minutes (the fastest allowed by the Alarm  (360 is 6 mintes
                    End If
                    resZz = zd.API.App.WAKE_UP_WAKE_UP_INTERVAL_SET(zd, WKUP, zd.ZWData.CommandClass_Instance)
                    If resZz = ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Failure OrElse (resZz = ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Queued_Result_Unknown And IsListener(zd) = False) Then
                        If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue
                        Dim QI As New clsWakeUp_Queue_Item
                        QI.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.WAKEUP_INTERVAL
                        QI.config_value = 3600
                        zd.ZWRoot.WakeUp_CQ.Enqueue(QI)
                    End If
                Else
                    'no return for wakeup timer.  This is normally the case for a device that has never been configured to wake up
                    'therefor we will, by default, set the wakeuptimer to 3600 secondsedt the code to require setup

                    Util.LogInfo("Programming device " & Util.DeviceName(zd) & " (" & CStr(zd.Node_ID) & ") to send wake-up notifications to HomeSeer.", Res, "")

                    If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue
                    Dim QI As New clsWakeUp_Queue_Item
                    QI.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.WAKEUP_INTERVAL
                    QI.config_value = 3600
                    zd.ZWRoot.WakeUp_CQ.Enqueue(QI)

                End If

            End If
        Catch ex As Exception
            Util.LogError("Error, Exception enabling notifications for 2GIG device (" & Util.DeviceName(zd) & "):=" & ex.Message, Res, "")
        End Try

    End Sub
    ''' <summary>
    ''' Danfoss nodes always get wake-up programming. The association is set only when the node
    ''' lists command class 133 or 142.
    ''' </summary>
    Friend Sub Devices_94_EnableNotifications_Danfoss(ByRef zd As clsZWaveDevice, ByVal NoQueue As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef Res As ControllerFunction = Nothing)
        'this is designed to do ALL inititailization specific to this device type (node
        'This is presently called from both the addnode code and from the initialize node from node code (which is called for all devices except during a the start up scan process)
        'It is also called from ZWNet_Scan_Device_V3Dot0 during the scan process (after all of the nodes have been set up.
        Dim resa As String
        Dim Set_Wake_Up_Required As Boolean
        Dim Set_Association_Required As Boolean

        If zd Is Nothing Then
            Util.LogDebug("EnableNotifications_Danfoss called and passed a device that is NOTHING", Nothing, "")
            Exit Sub
        End If

        resa = ""
        Set_Wake_Up_Required = False
        Set_Association_Required = False


        Try

            Set_Wake_Up_Required = True
            ' Or evaluates both CheckClass calls, not stopping after the first True.
            Set_Association_Required = zd.ZWRoot.CheckClass(CommandClasses.Types.COMMAND_CLASS_ASSOCIATION) Or zd.ZWRoot.CheckClass(CommandClasses.Types.COMMAND_CLASS_MULTI_CHANNEL_ASSOCIATION)

            If Set_Association_Required Then
                If zd.API.App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(zd, 1, NoQueue, False) = False Then
                    'it is not set 
                    Util.LogInfo("Enabling instant status for Z-Wave device " & Util.DeviceName(zd) & " (" & CStr(zd.Node_ID) & ")", Res, "")
                    resa = zd.API.App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, NoQueue, 0)

                    If resa <> "Association set successfully" Then
                        Util.LogInfo("Instant status for Z-Wave device " & Util.DeviceName(zd) & " (" & CStr(zd.Node_ID) & ") failed.  The command will be queued and sent when it next wakes up.", Res, "")
                        If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue
                        Dim QI As New clsWakeUp_Queue_Item
                        QI.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.ASSOCIATION_SET_HOMESEER
                        QI.assoc_source = zd.Node_ID
                        QI.assoc_group = 1
                        zd.ZWRoot.WakeUp_CQ.Enqueue(QI)
                    End If
                End If
            End If

            If Set_Wake_Up_Required Then
                Dim WKUP As Integer
                WKUP = zd.API.App.WAKE_UP_WAKE_UP_INTERVAL_GET(zd.Node_ID, NoQueue)
                If WKUP <> -1 Then
                    Dim resZz As ZW_ConstantsEnums.eWakeUp_Interval_Set_Result
                    'we must set the wake up to a programmed value so the alarm powers us up
                    Util.LogInfo("Programming device " & Util.DeviceName(zd) & " (" & CStr(zd.Node_ID) & ") to send wake-up notifications to HomeSeer.", Res, "")
                    ' The threshold here is below 600, so exactly 600 is kept. For example, 599
                    ' becomes 1800. Values of 600 and above are sent as read, with no rounding to
                    ' a multiple of 600.
                    If WKUP < 600 Then
                        WKUP = 1800 ' must be a multiple of 600 per the documentation
                    End If
                    resZz = zd.API.App.WAKE_UP_WAKE_UP_INTERVAL_SET(zd, WKUP, zd.ZWData.CommandClass_Instance)
                    If resZz = ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Failure OrElse (resZz = ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Queued_Result_Unknown And IsListener(zd) = False) Then
                        If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue
                        Dim QI As New clsWakeUp_Queue_Item
                        QI.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.WAKEUP_INTERVAL
                        ' The queued fallback for Danfoss is 1800, not the 3600 used by the other
                        ' manufacturers.
                        QI.config_value = 1800
                        zd.ZWRoot.WakeUp_CQ.Enqueue(QI)
                    End If
                Else
                    ' No interval was read, so only an 1800 interval is queued for the next
                    ' wake-up.
                    Util.LogInfo("Programming device " & Util.DeviceName(zd) & " (" & CStr(zd.Node_ID) & ") to send wake-up notifications to HomeSeer.", Res, "")

                    If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue
                    Dim QI As New clsWakeUp_Queue_Item
                    QI.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.WAKEUP_INTERVAL
                    QI.config_value = 1800
                    zd.ZWRoot.WakeUp_CQ.Enqueue(QI)
                End If

            End If
        Catch ex As Exception
            Util.LogError("Error, Exception enabling notifications for Danfoss device (" & Util.DeviceName(zd) & "):=" & ex.Message, Res, "")
        End Try

    End Sub

    ''' <summary>
    ''' HAI nodes of generic type 8 get the association only. A failed set is logged but not queued,
    ''' so it is retried only by a rescan.
    ''' </summary>
    Friend Sub Devices_94_EnableNotifications_HAI(ByRef zd As clsZWaveDevice, ByVal NoQueue As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef Res As ControllerFunction = Nothing)
        'this is designed to do ALL inititailization specific to this device type (node
        'This is presently called from both the addnode code and from the initialize node from node code (which is called for all devices except during a the start up scan process)
        'It is also called from ZWNet_Scan_Device_V3Dot0 during the scan process (after all of the nodes have been set up.
        Dim resa As String

        Dim Set_Association_Required As Boolean

        If zd Is Nothing Then
            Util.LogDebug("EnableNotifications_HAI called and passed a device that is NOTHING", Nothing, "")
            Exit Sub
        End If

        resa = ""
        Set_Association_Required = False


        Try

            If zd.ZWRoot.Node_Type = Zensys.ZWave.GenericDevices.Types.THERMOSTAT Then
                Set_Association_Required = True
            End If

            If Set_Association_Required Then
                If zd.API.App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(zd, 1, NoQueue, False) = False Then
                    'it is not set 
                    Util.LogInfo("Enabling instant status for Z-Wave device " & Util.DeviceName(zd) & " (" & CStr(zd.Node_ID) & ")", Res, "")
                    resa = zd.API.App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, NoQueue, 0)

                    If resa <> "Association set successfully" Then
                        Util.LogInfo("Instant status for Z-Wave device " & Util.DeviceName(zd) & " (" & CStr(zd.Node_ID) & ") failed.  Please rescan this device when communications are working better to try again.", Res, "")
                    End If
                End If
            End If


        Catch ex As Exception
            Util.LogError("Error, Exception enabling notifications for HAI device (" & Util.DeviceName(zd) & "):=" & ex.Message, Res, "")
        End Try

    End Sub

    ''' <summary>
    ''' The association is set on every call, with no prior get. The result is not checked and
    ''' nothing is queued on failure.
    ''' </summary>
    Friend Sub Devices_94_EnableNotifications_Home_Manageables(ByRef zd As clsZWaveDevice, ByVal NoQueue As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef Res As ControllerFunction = Nothing)
        'this is designed to do ALL inititailization specific to this device type (node (Home Manageables is not device class dependant.
        'This is presently called from both the addnode code and from the initiailze node from node code (which is called for all devices except during a the start up scan process)
        'It is also called from ZWNet_Scan_Device_V3Dot0 during the scan process (after all of the nodes have been set up.
        Dim resa As String

        If zd Is Nothing Then
            Util.LogDebug("EnableNotifications_Home_Manageables called and passed a device that is NOTHING", Nothing, "")
            Exit Sub
        End If

        resa = ""
        Try

            ' Only product type &H102 with product ID 1 is set up. All other products from this
            ' manufacturer are left unchanged.
            If zd.ZWRoot.Manufacturer_Prod_Type = &H102 And zd.ZWRoot.Manufacturer_Prod_ID = 1 Then
                Util.LogInfo("Enabling instant status for Homemangeables Z-Wave device " & Util.DeviceName(zd) & " (" & CStr(zd.Node_ID) & ")", Res, "")
                'this is required because the Door Sensors (Window/Door/Garage) that have a tilt sensor have to wake up after the state change in order to send the state update.  During an alarm this is not a good thing.
                'also true for the Mortion Sensor product
                zd.API.App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, NoQueue, 0)
            End If
        Catch ex As Exception
            Util.LogError("Error, Exception enabling notifications for Home_Manageables device (" & Util.DeviceName(zd) & "):=" & ex.Message, Res, "")
        End Try

    End Sub
    ''' <summary>
    ''' Same logic as the HAI method: generic type 8 only, no wake-up programming, and no queuing
    ''' when the set fails.
    ''' </summary>
    Friend Sub Devices_94_EnableNotifications_Honeywell(ByRef zd As clsZWaveDevice, ByVal NoQueue As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef Res As ControllerFunction = Nothing)
        'this is designed to do ALL inititailization specific to this device type (node
        'This is presently called from both the addnode code and from the initialize node from node code (which is called for all devices except during a the start up scan process)
        'It is also called from ZWNet_Scan_Device_V3Dot0 during the scan process (after all of the nodes have been set up.
        Dim resa As String

        Dim Set_Association_Required As Boolean

        If zd Is Nothing Then
            Util.LogDebug("EnableNotifications_Honeywell called and passed a device that is NOTHING", Nothing, "")
            Exit Sub
        End If

        resa = ""
        Set_Association_Required = False


        Try

            If zd.ZWRoot.Node_Type = Zensys.ZWave.GenericDevices.Types.THERMOSTAT Then
                Set_Association_Required = True
            End If

            If Set_Association_Required Then
                If zd.API.App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(zd, 1, NoQueue, False) = False Then
                    'it is not set 
                    Util.LogInfo("Enabling instant status for Z-Wave device " & Util.DeviceName(zd) & " (" & CStr(zd.Node_ID) & ")", Res, "")
                    resa = zd.API.App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, NoQueue, 0)

                    If resa <> "Association set successfully" Then
                        Util.LogInfo("Instant status for Z-Wave device " & Util.DeviceName(zd) & " (" & CStr(zd.Node_ID) & ") failed.  Please rescan this device when communications are working better to try again.", Res, "")
                    End If
                End If
            End If


        Catch ex As Exception
            Util.LogError("Error, Exception enabling notifications for Honeywell device (" & Util.DeviceName(zd) & "):=" & ex.Message, Res, "")
        End Try

    End Sub


End Class

' Configures one Aeon Labs/Aeotec Z-Wave node so that its status changes and reports reach the
' HomeSeer controller. It picks a configuration path through a series of model tests on the
' device. Each configuration step calls CONFIGURATION_SET with a parameter number, a value and a
' byte size, and treats an empty reply as success; most steps run as chains that stop at the first
' non-empty reply. Nodes that may be asleep get their commands appended to the node's WakeUp_CQ
' queue, to be sent when the node wakes. After the model-specific part, two shared flags decide
' whether a group 1 association and a wake-up interval are set, and failures there also fall back
' to the wake-up queue.
Imports Zensys.ZWave.CommandClasses
Imports Zensys.ZWave


Imports ZWave_Company
Imports HomeSeerAPI
Imports Scheduler
Imports System.Threading

Partial Class clsZwave

#Region "Public_functions_which_can_be_called_by_this_module_(not_defined_in_interfaces_it_supports)"

#Region "Device_Setups"

#Region "Aeon_Labs"
    'Called to set Aeon Labs devices to send instant notification status changes
    '	<Parameter Name="zd" Type="clsZWaveDevice">The Aeon device to be configured</Parameter>
    '	<Parameter Name="Res" Type="ControllerFunction" Optional="True">A log item which can be used to log status about the device.</Parameter>
    Friend Sub Devices_94_EnableNotifications_AeonLabs_Aeotec(ByRef zd As ZUpdate.clsZWaveDevice, ByVal NoQueue As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef Res As ControllerFunction = Nothing)

        ' A null device is logged and the method returns at once, so every later step can assume
        ' zd is set.
        If zd Is Nothing Then
            LogDebug("EnableNotifications_AeonLabs_Aeotec called and passed a device that is NOTHING")
            Exit Sub
        End If

        ' resp holds the string returned by each configuration or association call; throughout, an
        ' empty or Nothing reply counts as success and any text counts as a failure message.
        Dim resp As String = ""
        ' The model branches below set these flags, and the shared association and wake-up steps
        ' near the end read them; SetAssociation and SetWakeUp start False, so a model that
        ' matches none of the tests skips those steps.
        Dim DeviceAssociatedBefore As Boolean = False
        Dim SetAssociation As Boolean = False
        Dim SetWakeUp As Boolean = False

        Try

            ' Doorbell: parameter 80 is set to 2 as a 1-byte value. The reply is not checked, and
            ' this test is independent of the tests that follow, so a device can also enter later
            ' branches.
            If IsAeonDoorBell(zd) Then
                resp = ""
                resp = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 80, 2, 1)
            End If

            ' Panic button and key fob share one path: parameter 250 is set to 1 as a 1-byte
            ' value, then the HomeSeer device flags are changed. resp is never inspected here, so
            ' the FINISHED message is logged whether or not the set succeeded.
            If IsAeonPanicButton(zd) Or IsAeonKeyFob(zd) Then
                resp = ""
                resp = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 250, 1, 1)
                LogInfo("FINISHED enabling instant status on Aeon Labs panic button (Node " & zd.Node_ID.ToString() & ").")
                ' STATUS_ONLY and the &H20000 bit are cleared and AUTO_VOICE_COMMAND is set on the
                ' linked HomeSeer device. The same four flag changes follow the Minimote setup,
                ' and both places call Devices_92_VSVG_Pairs after them.
                zd.HSDV.MISC_Clear(hs, HomeSeerAPI.Enums.dvMISC.STATUS_ONLY)
                zd.HSDV.MISC_Clear(hs, CType(&H20000, HomeSeerAPI.Enums.dvMISC))
                zd.HSDV.MISC_Set(hs, HomeSeerAPI.Enums.dvMISC.AUTO_VOICE_COMMAND)
                zd.HSDV.Can_Dim(hs) = True
                Devices_92_VSVG_Pairs(zd)
            End If

            ' Minimote: a batch of configuration settings, then one command for each of eight
            ' buttons. One no-operation probe decides whether all of it is sent now or queued.
            If IsAeonMinimote(zd) Then

                ' The device may be sleepy, so the entire set of commands should be added to the wake-up queue and
                ' sent all at once...
                'so, we'll do a NO_OPERATION_SET first, and use its return value to see if the device is awake.
                If zd.API() Is Nothing Then Exit Sub
                ' Both guards leave the whole method and not just this branch, so no later model,
                ' association or wake-up step runs when the API is missing or not fully
                ' initialised.
                If Not zd.API.InitFull Then Exit Sub
                Dim ForceQueue As Boolean = False
                ' A False reply to the no-operation probe is taken to mean the node is asleep.
                ' ForceQueue then sends every Minimote command, including the eight button
                ' commands, to the wake-up queue.
                If Not zd.API.App.NO_OPERATION_NO_OPERATION_SET(zd.Node_ID, True) Then
                    ForceQueue = True
                End If

                If ForceQueue Then
                    LogInfo("The Minimote is asleep - the series of commands will be added to the wake-up queue and will be sent when the node wakes up.")
                Else
                    LogInfo("Setting buttons on Aeon Labs Minimote (Node " & zd.Node_ID.ToString() & ") to Scene Mode.")
                End If

                Dim cq_item As clsWakeUp_Queue_Item

                ' Queued path: the queue is created on first use, then six items are appended in
                ' order: the HomeSeer association for group 1, parameters 241 to 244 set to 1, and
                ' parameter 250 set to 0, all 1-byte. Queue is first-in first-out, so within this
                ' batch the association goes out before the configuration items.
                If ForceQueue Then
                    ' add setting the ASSN (at the start of the queue)
                    If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue
                    cq_item = New clsWakeUp_Queue_Item
                    cq_item.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.ASSOCIATION_SET_HOMESEER
                    cq_item.assoc_source = zd.Node_ID
                    cq_item.assoc_group = 1
                    zd.ZWRoot.WakeUp_CQ.Enqueue(cq_item)

                    cq_item = New clsWakeUp_Queue_Item
                    cq_item.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.CONFIG_COMMAND
                    cq_item.config_number = 241
                    cq_item.config_value = 1
                    cq_item.config_size = 1
                    zd.ZWRoot.WakeUp_CQ.Enqueue(cq_item)
                    cq_item = New clsWakeUp_Queue_Item
                    cq_item.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.CONFIG_COMMAND
                    cq_item.config_number = 242
                    cq_item.config_value = 1
                    cq_item.config_size = 1
                    zd.ZWRoot.WakeUp_CQ.Enqueue(cq_item)
                    cq_item = New clsWakeUp_Queue_Item
                    cq_item.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.CONFIG_COMMAND
                    cq_item.config_number = 243
                    cq_item.config_value = 1
                    cq_item.config_size = 1
                    zd.ZWRoot.WakeUp_CQ.Enqueue(cq_item)
                    cq_item = New clsWakeUp_Queue_Item
                    cq_item.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.CONFIG_COMMAND
                    cq_item.config_number = 244
                    cq_item.config_value = 1
                    cq_item.config_size = 1
                    zd.ZWRoot.WakeUp_CQ.Enqueue(cq_item)

                    cq_item = New clsWakeUp_Queue_Item
                    cq_item.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.CONFIG_COMMAND
                    cq_item.config_number = 250
                    cq_item.config_value = 0
                    cq_item.config_size = 1
                    zd.ZWRoot.WakeUp_CQ.Enqueue(cq_item)
                Else

                    ' Awake path: the same five parameters are set directly. Each set runs only
                    ' when the reply before it was empty, so the first failure leaves its message
                    ' in resp and skips the rest.
                    resp = ""
                    ' note: the ASSN needs to already be added and working
                    resp = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 241, 1, 1)
                    If Util.StringIsNullOrEmpty(resp) Then
                        resp = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 242, 1, 1)
                    End If
                    If Util.StringIsNullOrEmpty(resp) Then
                        resp = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 243, 1, 1)
                    End If
                    If Util.StringIsNullOrEmpty(resp) Then
                        resp = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 244, 1, 1)
                    End If
                    If Util.StringIsNullOrEmpty(resp) Then
                        resp = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 250, 0, 1)
                    End If
                    ' This failure leaves the whole method through Exit Sub. That also skips
                    ' button programming, the HomeSeer flag changes, and the shared association
                    ' and wake-up steps further down.
                    If Not Util.StringIsNullOrEmpty(resp) Then
                        LogWarning("FAILED to configure Aeon Labs device " & DeviceName(zd) & " (" & zd.Node_ID.ToString() & ") to send instant status changes to HomeSeer (Part 1) - Check the log for more details.", Res)
                        Exit Sub    'one failure group = quit doing the rest of it
                    End If

                End If

                'program the command sent by each button group (Basic Set with a level)
                Dim GroupID As Byte = 0
                ' New Byte(7) creates 8 bytes, indices 0 to 7. Bytes 0 and 1 stay the same through
                ' the loop, and bytes 2, 3 and 7 are rewritten for each button.
                Dim myCmd As Byte() = New Byte(7) {}
                myCmd(0) = &H9B
                myCmd(1) = &H3
                Dim button_index As Byte = 0

                ' button_index runs from 0 to 7, one pass per button.
                While button_index < 8 '(8 groups for 8 buttons)
                    ' This gives group identifiers 1 to 8 for buttons 1 to 8.
                    GroupID = button_index + 1

                    ' Byte 2 is the group number and byte 3 is the controller's own node ID from
                    ' zd.API.CTRL_Node; bytes 4 to 6 are constants.
                    myCmd(2) = GroupID
                    myCmd(3) = zd.API.CTRL_Node
                    myCmd(4) = &H3
                    myCmd(5) = &H20
                    myCmd(6) = 1
                    ' The level is ten times the button number: button 1 gives 10, button 3 gives
                    ' 30 and button 8 gives 80, so the largest result still fits in a Byte.
                    myCmd(7) = (button_index + 1) * 10

                    LogInfo("Programming Aeon Labs Minimote (Node " & zd.Node_ID.ToString() & "), Button " & (button_index + 1).ToString() & " to Level " & myCmd(7).ToString())

                    If ForceQueue Then

                        cq_item = New clsWakeUp_Queue_Item
                        cq_item.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.GENERIC_SEND_BYTES

                        ' send_bytes gets its own 8-element array holding a copy of myCmd, because
                        ' the next pass overwrites myCmd; storing myCmd itself would leave every
                        ' queued item holding the last button's bytes.
                        ReDim cq_item.send_bytes(myCmd.Length - 1)
                        Array.Copy(myCmd, cq_item.send_bytes, myCmd.Length)

                        zd.ZWRoot.WakeUp_CQ.Enqueue(cq_item)

                    Else

                        Dim response As Byte() = Nothing

                        ' A failed send is ignored and an exception is logged. The loop moves on to
                        ' the next button and nothing is queued for the failed one.
                        Try
                            ' The Boolean result is not acted on, so a False return passes
                            ' silently; only an exception reaches the log, through the Catch
                            ' below.
                            If Not zd.API.MASTER_Send_Data(zd.Node_ID, zd.ZWData.CommandClass_Instance, myCmd, False, Nothing, Nothing, response, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False) Then
                                'note: can add ones which failed (if real fail - not queued) to a wake-up queue here if desired.

                            End If
                        Catch myEx As Exception
                            ' The warning names the button whose send threw, and the loop goes on
                            ' to the next button.
                            LogWarning("FAILED to program Aeon Labs Minimote (Node " & zd.Node_ID.ToString() & "), Button " & (button_index + 1).ToString() & ":=" & myEx.Message, Res)
                        End Try

                    End If

                    ' The index advances after the queued path, after the direct path and after a
                    ' caught exception, so one failed button does not stop the others.
                    button_index += 1
                End While
                LogInfo("FINISHED enabling instant status on Aeon Labs Minimote (Node " & zd.Node_ID.ToString() & ").")

                ' These flag changes run in both queued and direct modes, because they act on the
                ' HomeSeer device and not on the node.
                zd.HSDV.MISC_Clear(hs, HomeSeerAPI.Enums.dvMISC.STATUS_ONLY)
                zd.HSDV.MISC_Clear(hs, CType(&H20000, HomeSeerAPI.Enums.dvMISC))
                zd.HSDV.MISC_Set(hs, HomeSeerAPI.Enums.dvMISC.AUTO_VOICE_COMMAND)
                zd.HSDV.Can_Dim(hs) = True  ' sets this so when tied to a button, a button tap turns on to recent or dim
                Devices_92_VSVG_Pairs(zd)
            End If

            ' A water sensor enters this empty branch, which ends the ElseIf chain, so none of the
            ' switch, meter, multisensor or power strip setups run for it.
            If IsAEONWaterSensor(zd) Then
            ElseIf IsAEONMicroEnergySwitch(zd) Or IsAEONEnergyHDSwitch(zd) Or IsAEONSmartSwitch6(zd) Or IsAEONSmartDimmer6(zd) Then
                'Energy Switch G1 and G2
                ' 1. Associate with group 1 - lifeline
                ' 2. Enable direct association set reports (parameter 80 set to 2)
                ' 3. Set what is reported in each reporting group and how often

                Dim ConfigurationValue As Integer = -1
                ' DirectReportsEnabled and ConfigurationValue are filled only when the node
                ' already has the HomeSeer association; together they decide whether the
                ' reconfiguration below can be skipped.
                Dim DirectReportsEnabled As Boolean = False
                Dim p3 As Byte

                ' The group 1 association is checked before anything is changed, so a node that is
                ' already set up can skip reconfiguration entirely.
                DeviceAssociatedBefore = zd.API.App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(zd, 1, NoQueue, False)

                If DeviceAssociatedBefore Then						'config value 80 = 0x50 set to 2 for group reports to also go direct to lifeline
                    ' This reads parameter 80 into ConfigurationValue; only a value of 2 counts
                    ' as direct reports being enabled.
                    zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 80, ConfigurationValue, p3, -1)
                    If ConfigurationValue = 2 Then DirectReportsEnabled = True
                    ConfigurationValue = -1
                    ' Example: the node is associated, parameter 80 reads 2 and parameter 101
                    ' reads 8, so setup is skipped. If 101 reads 0, or 80 reads anything other
                    ' than 2, the full setup runs.
                    zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 101, ConfigurationValue, p3, -1)
                End If

                ' The reconfiguration runs unless the node was already associated, parameter 80
                ' read back as 2, and parameter 101 read back as at least 1. ConfigurationValue
                ' is reset to -1 before reading 101, so a failed or skipped read also forces
                ' reconfiguration.
                If Not DeviceAssociatedBefore Or Not DirectReportsEnabled Or ConfigurationValue < 1 Then

                    ' The association is checked again rather than reusing DeviceAssociatedBefore,
                    ' and group 1 is added only when it is missing; the reply from the add call is
                    ' not checked.
                    If Not zd.API.App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(zd, 1, NoQueue, False) Then
                        LogInfo("Associating Aeon Labs device " & DeviceName(zd) & " (" & zd.Node_ID.ToString() & ") to HomeSeer", Res)
                        zd.API.App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, NoQueue, 0)
                    End If
                    ' now, setup reporting
                    ' First, make any reports to device association groups go to the lifeline

                    resp = ""

                    ' Parameter 80 is written as a 4-byte value of 2. A failure is logged but does
                    ' not stop the steps that follow.
                    resp = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 80, 2, 4)
                    ' Turning Nothing into an empty string keeps resp.Trim from throwing; most of
                    ' the sets below use the same two-line pattern.
                    If String.IsNullOrEmpty(resp) Then resp = ""
                    If (resp.Trim <> "") Then
                        LogWarning("FAILED to configure Aeon Labs device " & DeviceName(zd) & " (" & zd.Node_ID.ToString() & ") to send instant status changes to HomeSeer - Check the log for more details.", Res)
                    End If
                    Dim Group1BitMap As Integer
                    ' Only the MicroEnergySwitch G2 gets &H9 for group 1, and every other model in
                    ' this branch gets &H8. Group 2 gets &H6 in both cases, and group 3 gets 0.
                    If IsAEONMicroEnergySwitchG2(zd) Then
                        Group1BitMap = &H9
                    Else
                        Group1BitMap = &H8
                    End If
                    Dim Group2BitMap As Integer
                    If IsAEONMicroEnergySwitchG2(zd) Then
                        Group2BitMap = &H6
                    Else
                        Group2BitMap = &H6
                    End If
                    Dim Group3BitMap As Integer = 0
                    LogInfo("Configuring Aeon Labs device " & DeviceName(zd) & " (" & zd.Node_ID.ToString() & ") to report Meter and Sensor data in Groups 1-3 to HomeSeer.", Res)
                    ' Parameters 101, 102 and 103 form a chain: 102 is set only if 101 succeeded,
                    ' and 103 only if 102 succeeded.
                    resp = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 101, Group1BitMap, 4)
                    If String.IsNullOrEmpty(resp) Then resp = ""
                    If (resp.Trim <> "") Then
                        LogWarning("FAILED to configure Aeon Labs device " & DeviceName(zd) & " (" & zd.Node_ID.ToString() & ") to report Meter and Sensor data (101) in Group 1 - Check the log for more details.", Res)
                    Else
                        resp = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 102, Group2BitMap, 4)
                        If String.IsNullOrEmpty(resp) Then resp = ""
                        If (resp.Trim <> "") Then
                            LogWarning("FAILED to configure Aeon Labs device " & DeviceName(zd) & " (" & zd.Node_ID.ToString() & ") to report Meter and Sensor data (102) in Group 2 - Check the log for more details.", Res)
                        Else
                            ' Resetting resp discards the reply for 103, so a failure there never
                            ' blocks the interval steps. A failure at 101 or 102 leaves resp
                            ' non-empty and skips them.
                            resp = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 103, Group3BitMap, 4)	'103
                            resp = ""

                        End If
                    End If
                    ' These three values are written to parameters 111, 112 and 113 as 4-byte
                    ' counts of seconds.
                    Dim Group1ReportSeconds As Integer = 1200        'config 111 - group 1 report interval (seconds)
                    Dim Group2ReportSeconds As Integer = 120          'config 112 - group 2 report interval (seconds)
                    Dim Group3ReportSeconds As Integer = 65460   'config 113 - group 3 report interval (seconds)

                    ' The intervals are set only if the bitmap chain ended with an empty resp.
                    ' They are then set one after another, each only when the previous one
                    ' succeeded; the reply for 113 is not checked.
                    If resp.Trim = "" Then

                        LogInfo("Configuring Aeon Labs device " & DeviceName(zd) & " (" & zd.Node_ID.ToString() & ") to report Group 1 data at 10 minute intervals.", Res)
                        resp = ""

                        resp = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 111, Group1ReportSeconds, 4)
                        If String.IsNullOrEmpty(resp) Then resp = ""
                        If (resp.Trim <> "") Then
                            LogWarning("FAILED to configure Aeon Labs device " & DeviceName(zd) & " (" & zd.Node_ID.ToString() & ") to report Group 1 data at 10 minute intervals - Check the log for more details.", Res)
                        Else
                            LogInfo("Configuring Aeon Labs device " & DeviceName(zd) & " (" & zd.Node_ID.ToString() & ") to report Group 2 data at 5 minute intervals.", Res)
                            resp = ""

                            resp = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 112, Group2ReportSeconds, 4)
                            If String.IsNullOrEmpty(resp) Then resp = ""
                            If (resp.Trim <> "") Then
                                LogWarning("FAILED to configure Aeon Labs device " & DeviceName(zd) & " (" & zd.Node_ID.ToString() & ") to report Group 2 data at 5 minute intervals - Check the log for more details.", Res)
                            Else
                                resp = ""
                                resp = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 113, Group3ReportSeconds, 4)
                            End If
                        End If
                    End If
                End If
            ElseIf IsAEONHomeEnergyMeterG1(zd) Or IsAEONHomeEnergyMeterG2(zd) Then
                ' Home Energy Meter G1 and G2 - all reports go to the lifeline (association group 1)

                Dim G1Enabled As Boolean = False

                ' Home Energy Meters are reconfigured every time, with no read-back check as in
                ' the switch branch; the group 1 association is added only when it is missing.
                If Not zd.API.App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(zd, 1, NoQueue, False) Then
                    LogInfo("Associating Aeon Labs device " & DeviceName(zd) & " (" & zd.Node_ID.ToString() & ") to HomeSeer", Res)
                    zd.API.App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, NoQueue, 0)
                End If
                If IsAEONHomeEnergyMeterG1(zd) Then
                    Dim G1Setting As Integer = 0
                    Dim p3 As Byte

                    ' Only G1 meters read parameter 20. G1Enabled becomes True for any value other
                    ' than 1, including the initial 0, and stays False on G2 meters. It affects
                    ' only the group 3 log lines further down.
                    zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 20, G1Setting, p3, -1)

                    resp = ""
                    If G1Setting = 1 Then
                    Else
                        G1Enabled = True
                    End If
                End If

                ' Both meter generations get &H300 for parameter 101 and &H1800 for parameter 102.
                ' Parameter 103 gets 1 on G1 meters and 0 on G2 meters.
                Dim PrimaryGroupEnabling As Integer
                If IsAEONHomeEnergyMeterG2(zd) Then
                    PrimaryGroupEnabling = &H300

                Else
                    PrimaryGroupEnabling = &H300
                End If

                Dim SecondaryGroupEnabling As Integer
                If IsAEONHomeEnergyMeterG2(zd) Then
                    SecondaryGroupEnabling = &H1800

                Else
                    SecondaryGroupEnabling = &H1800
                End If

                Dim Parameter103Value As Integer = 0
                If IsAEONHomeEnergyMeterG1(zd) Then
                    Parameter103Value = 1
                End If

                LogInfo("Configuring Aeon Labs device " & DeviceName(zd) & " (" & zd.Node_ID.ToString() & ") to report Meter and Sensor data in Groups 1-3.", Res)

                ' Meter chain: 101, then 102 only if 101's reply was empty, then 103 only if 102's
                ' reply was empty.
                resp = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 101, PrimaryGroupEnabling, 4)
                If String.IsNullOrEmpty(resp) Then resp = ""
                If (resp.Trim <> "") Then
                    LogWarning("FAILED to configure Aeon Labs device " & DeviceName(zd) & " (" & zd.Node_ID.ToString() & ") to report Meter and Sensor data (101) in Group 1 - Check the log for more details.", Res)
                Else
                    resp = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 102, SecondaryGroupEnabling, 4)
                    If String.IsNullOrEmpty(resp) Then resp = ""
                    If (resp.Trim <> "") Then
                        LogWarning("FAILED to configure Aeon Labs device " & DeviceName(zd) & " (" & zd.Node_ID.ToString() & ") to report Meter and Sensor data (102) in Group 2 - Check the log for more details.", Res)
                    Else
                        resp = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 103, Parameter103Value, 4)
                        If String.IsNullOrEmpty(resp) Then resp = ""
                        ' A failed 103 set is logged only when the value written was above 0, so
                        ' on G2 meters (value 0) the failure is not reported.
                        If (resp.Trim <> "") AndAlso Parameter103Value > 0 Then
                            LogWarning("FAILED to configure Aeon Labs device " & DeviceName(zd) & " (" & zd.Node_ID.ToString() & ") to report battery level (103) in Group 3 - Check the log for more details.", Res)
                        End If
                    End If
                End If

                ' On G2 meters resp is replaced by the parameter 3 result, so the interval gate
                ' below depends only on this step. On G1 meters the gate depends on the outcome of
                ' the 101 to 103 chain.
                If IsAEONHomeEnergyMeterG2(zd) Then
                    LogInfo("Configuring Aeon Labs device " & DeviceName(zd) & " (" & zd.Node_ID.ToString() & ") to always report values.", Res)
                    resp = ""
                    resp = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 3, 0, 1)
                    If String.IsNullOrEmpty(resp) Then resp = ""
                    If (resp.Trim <> "") Then
                        LogWarning("FAILED to configure Aeon Labs device " & DeviceName(zd) & " (" & zd.Node_ID.ToString() & ") to always report values - Check the log for more details.", Res)
                    End If
                End If
                ' Intervals in seconds: 10 for group 1 and 120 for groups 2 and 3. They are
                ' written as 4-byte values to 111, 112 and 113 in that order, each only after the
                ' previous one succeeded.
                Dim Group1ReportSeconds As Integer = 10          'config 111 - group 1 report interval (seconds)
                Dim Group2ReportSeconds As Integer = 120         'config 112 - group 2 report interval (seconds)
                Dim Group3ReportSeconds As Integer = 120     'config 113 - group 3 report interval (seconds)

                If resp.Trim = "" Then
                    LogInfo("Configuring Aeon Labs device " & DeviceName(zd) & " (" & zd.Node_ID.ToString() & ") to report Group 1 (watts) data at 10 second intervals.", Res)
                    resp = ""

                    resp = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 111, Group1ReportSeconds, 4)
                    If String.IsNullOrEmpty(resp) Then resp = ""
                    If (resp.Trim <> "") Then
                        LogWarning("FAILED to configure Aeon Labs device " & DeviceName(zd) & " (" & zd.Node_ID.ToString() & ") to report Group 1 data at 10 second intervals - Check the log for more details.", Res)
                    Else
                        LogInfo("Configuring Aeon Labs device " & DeviceName(zd) & " (" & zd.Node_ID.ToString() & ") to report Group 2 (kwh) data at 2 minute intervals.", Res)
                        resp = ""
                        resp = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 112, Group2ReportSeconds, 4)
                        If String.IsNullOrEmpty(resp) Then resp = ""
                        If (resp.Trim <> "") Then
                            LogWarning("FAILED to configure Aeon Labs device " & DeviceName(zd) & " (" & zd.Node_ID.ToString() & ") to report Group 2 data at 2 minute intervals - Check the log for more details.", Res)
                        Else
                            If G1Enabled Then
                                LogInfo("Configuring Aeon Labs device " & DeviceName(zd) & " (" & zd.Node_ID.ToString() & ") to report Group 3 data at 24 hour intervals.", Res)
                            End If
                            resp = ""

                            ' Parameter 113 is written on both generations, but its log lines
                            ' appear only when G1Enabled is set.
                            resp = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 113, Group3ReportSeconds, 4)
                            If String.IsNullOrEmpty(resp) Then resp = ""
                            If (resp.Trim <> "") And G1Enabled Then
                                LogWarning("FAILED to configure Aeon Labs device " & DeviceName(zd) & " (" & zd.Node_ID.ToString() & ") to report Group 3 data - Check the log for more details.", Res)
                            End If
                        End If
                    End If
                End If
            ElseIf IsAEONMultiSensor(zd) Then
                ' &HE0 is written to parameter 101 and &H1 to parameter 102, both as 4-byte
                ' values.
                Const FirstGroupEnabling_Param101 As Integer = &HE0
                Const SecondGroupEnabling As Integer = &H1
                Dim ConfigureDevice As Boolean = False
                ' The value starts at -1, so when the read is skipped because the node was not
                ' associated, or the value stays at -1, the sensor counts as not configured.
                Dim Sensor_Group1_Value As Integer = -1
                Dim p3 As Byte

                DeviceAssociatedBefore = zd.API.App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(zd, 1, NoQueue, False)
                If DeviceAssociatedBefore Then
                    zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 101, Sensor_Group1_Value, p3, -1)
                End If


                ' Reconfiguration runs when the node had no association or parameter 101 read back
                ' below 1. Example: an associated node whose 101 reads &HE0 skips everything
                ' below.
                If Not DeviceAssociatedBefore Or Sensor_Group1_Value < 1 Then
                    If Not zd.API.App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(zd, 1, NoQueue, False) Then
                        LogInfo("Associating Aeon Labs device " & DeviceName(zd) & " (" & zd.Node_ID.ToString() & ") to HomeSeer", Res)
                        zd.API.App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, NoQueue, 0)
                    End If
                    ConfigureDevice = True

                    LogInfo("Configuring Aeon Labs device " & DeviceName(zd) & " (" & zd.Node_ID.ToString() & ") to report data in Groups 1-3.", Res)
                    ' From here the steps form a single chain on resp. Each later block runs only
                    ' when the previous reply was empty, so the first failed set logs its own
                    ' warning and stops all the remaining ones.
                    resp = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 101, FirstGroupEnabling_Param101, 4)

                    If String.IsNullOrEmpty(resp) Then resp = ""
                    If (resp.Trim <> "") Then
                        LogWarning("FAILED to configure Aeon Labs device " & DeviceName(zd) & " (" & zd.Node_ID.ToString() & ") to report Temperature, Humidity, and Luminance data (101) in Group 1 - Check the log for more details.", Res)
                    Else
                        resp = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 102, SecondGroupEnabling, 4)
                        If String.IsNullOrEmpty(resp) Then resp = ""
                        If (resp.Trim <> "") Then
                            LogWarning("FAILED to configure Aeon Labs device " & DeviceName(zd) & " (" & zd.Node_ID.ToString() & ") to report Battery Level (102) in Group 2 - Check the log for more details.", Res)
                        End If
                    End If

                    If resp.Trim = "" Then

                        LogInfo("Configuring Aeon Labs device " & DeviceName(zd) & " (" & zd.Node_ID.ToString() & ") to report Group 1 data at 30 minute intervals.", Res)
                        resp = ""

                        ' Group 1 gets 1800 seconds, which is 30 minutes. Group 2 gets 43200
                        ' seconds at 443, which is 12 hours, giving the twice-a-day battery
                        ' report.
                        resp = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 111, 1800, 4)
                        If String.IsNullOrEmpty(resp) Then resp = ""
                        If (resp.Trim <> "") Then
                            LogWarning("FAILED to configure Aeon Labs device " & DeviceName(zd) & " (" & zd.Node_ID.ToString() & ") to report Group 1 data at 30 minute intervals - Check the log for more details.", Res)
                        Else
                            LogInfo("Configuring Aeon Labs device " & DeviceName(zd) & " (" & zd.Node_ID.ToString() & ") to report Group 2 data twice a day.", Res)
                            resp = ""
                            resp = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 112, 43200, 4)
                            If String.IsNullOrEmpty(resp) Then resp = ""
                            If (resp.Trim <> "") Then
                                LogWarning("FAILED to configure Aeon Labs device " & DeviceName(zd) & " (" & zd.Node_ID.ToString() & ") to report Battery Level twice a day - Check the log for more details.", Res)
                            End If
                        End If
                    End If
                    ' The remaining settings are small values: parameter 2 to 1, parameter 4 to 1
                    ' and parameter 5 to 2, each in 1 byte, and parameter 3 to 180 in 2 bytes.
                    If resp.Trim = "" Then
                        LogInfo("Configuring Aeon Labs device " & DeviceName(zd) & " (" & zd.Node_ID.ToString() & ") to Wake-Up for 10 minutes when the batteries are inserted.", Res)
                        resp = ""
                        resp = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 2, 1, 1)
                        If String.IsNullOrEmpty(resp) Then resp = ""
                        If (resp.Trim <> "") Then
                            LogWarning("FAILED to configure Aeon Labs device " & DeviceName(zd) & " (" & zd.Node_ID.ToString() & ") to wake up for 10 minutes when the batteries are inserted - Check the log for more details.", Res)
                        End If
                    End If
                    If resp.Trim = "" Then
                        LogInfo("Configuring Aeon Labs device " & DeviceName(zd) & " (" & zd.Node_ID.ToString() & ") to enable motion detector.", Res)
                        resp = ""
                        resp = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 4, 1, 1)
                        If String.IsNullOrEmpty(resp) Then resp = ""
                        If (resp.Trim <> "") Then
                            LogWarning("FAILED to configure Aeon Labs device " & DeviceName(zd) & " (" & zd.Node_ID.ToString() & ") to enable the motion detector - Check the log for more details.", Res)
                        End If
                    End If
                    If resp.Trim = "" Then
                        LogInfo("Configuring Aeon Labs device " & DeviceName(zd) & " (" & zd.Node_ID.ToString() & ") for motion detection timeout period.", Res)
                        resp = ""
                        resp = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 3, 180, 2)
                        If String.IsNullOrEmpty(resp) Then resp = ""
                        If (resp.Trim <> "") Then
                            LogWarning("FAILED to configure Aeon Labs device " & DeviceName(zd) & " (" & zd.Node_ID.ToString() & ") for motion detection timeout period - Check the log for more details.", Res)
                        End If
                    End If
                    If resp.Trim = "" Then
                        LogInfo("Configuring Aeon Labs device " & DeviceName(zd) & " (" & zd.Node_ID.ToString() & ") to send a sensor binary report when motion is detected.", Res)
                        resp = ""
                        resp = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 5, 2, 1)
                        If String.IsNullOrEmpty(resp) Then resp = ""
                        If (resp.Trim <> "") Then
                            LogWarning("FAILED to configure Aeon Labs device " & DeviceName(zd) & " (" & zd.Node_ID.ToString() & ") to send a sensor binary report when motion is detected - Check the log for more details.", Res)
                        End If
                    End If
                End If
            ElseIf IsAEONEnergyPowerStrip(zd) Then
                LogInfo("Configuring Aeon Labs device " & DeviceName(zd) & " (" & zd.Node_ID.ToString() & ") to report watts and power used every 10 seconds.")
                ' Power strip: parameter 101 gets &H7F7F and parameter 111 gets 10 seconds. Both
                ' replies are ignored, and this branch adds no association.
                resp = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 101, &H7F7F, 4)
                resp = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 111, 10, 4)
            End If

            ' This marks panic buttons, key fobs, any node with product type &H2, and the node
            ' with product type &H102 and product ID &H59 for the shared group 1 association. They
            ' are also marked for a wake-up interval when they support the Wake Up command class.
            If IsAeonPanicButton(zd) Or IsAeonKeyFob(zd) Or (zd.ZWRoot.Manufacturer_Prod_Type = &H2 Or (zd.ZWRoot.Manufacturer_Prod_Type = &H102 And zd.ZWRoot.Manufacturer_Prod_ID = &H59)) Then
                SetAssociation = True
                ' If Class ID 0x84 is supported, then send wake-up notifications to the HomeSeer node.
                If zd.ZWRoot.CheckClass(COMMAND_CLASS_WAKE_UP) Then
                    SetWakeUp = True
                End If
            End If

            ' The WallMote clears SetAssociation, so the group 1 step below is skipped for it even
            ' if the test above matched. Instead the controller node is added for each endpoint:
            ' endpoint n goes to groups 2n and 2n+1, so endpoint 3 goes to groups 6 and 7.
            If IsAEONWallMote(zd) Then
                SetAssociation = False

                'adds associations for endpoints 1 to 4
                Dim AssocTo As New Class_NoObfuscation.AssNodeEnd

                AssocTo.Node = zd.API.CTRL_Node
                AssocTo.Endpoint = 1

                LogInfo("Adding association for Z-Wave device " & DeviceName(zd) & " (" & zd.Node_ID.ToString() & ") (group 2)", Res)
                ' Each add passes False as the last argument, and its result is not checked.
                zd.API.App.DS_Set_Association_Add_SingleNode(zd.Node_ID, AssocTo, 2, False)

                LogInfo("Adding association for Z-Wave device " & DeviceName(zd) & " (" & zd.Node_ID.ToString() & ") (group 3)", Res)
                zd.API.App.DS_Set_Association_Add_SingleNode(zd.Node_ID, AssocTo, 3, False)

                AssocTo.Endpoint = 2

                LogInfo("Adding association for Z-Wave device " & DeviceName(zd) & " (" & zd.Node_ID.ToString() & ") (group 4)", Res)
                zd.API.App.DS_Set_Association_Add_SingleNode(zd.Node_ID, AssocTo, 4, False)

                LogInfo("Adding association for Z-Wave device " & DeviceName(zd) & " (" & zd.Node_ID.ToString() & ") (group 5)", Res)
                zd.API.App.DS_Set_Association_Add_SingleNode(zd.Node_ID, AssocTo, 5, False)

                AssocTo.Endpoint = 3

                LogInfo("Adding association for Z-Wave device " & DeviceName(zd) & " (" & zd.Node_ID.ToString() & ") (group 6)", Res)
                zd.API.App.DS_Set_Association_Add_SingleNode(zd.Node_ID, AssocTo, 6, False)

                LogInfo("Adding association for Z-Wave device " & DeviceName(zd) & " (" & zd.Node_ID.ToString() & ") (group 7)", Res)
                zd.API.App.DS_Set_Association_Add_SingleNode(zd.Node_ID, AssocTo, 7, False)

                AssocTo.Endpoint = 4

                LogInfo("Adding association for Z-Wave device " & DeviceName(zd) & " (" & zd.Node_ID.ToString() & ") (group 8)", Res)
                zd.API.App.DS_Set_Association_Add_SingleNode(zd.Node_ID, AssocTo, 8, False)

                LogInfo("Adding association for Z-Wave device " & DeviceName(zd) & " (" & zd.Node_ID.ToString() & ") (group 9)", Res)
                zd.API.App.DS_Set_Association_Add_SingleNode(zd.Node_ID, AssocTo, 9, False)

            End If

            ' The association is looked up first, so an existing group 1 entry is left alone.
            If SetAssociation Then
                If Not zd.API.App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(zd, 1, NoQueue, False) Then

                    LogInfo("Enabling instant status for Z-Wave device " & DeviceName(zd) & " (" & zd.Node_ID.ToString() & ")", Res)

                    resp = zd.API.App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, NoQueue, 0)
                    ' Success here means this exact reply text. Any other string, including an
                    ' empty one, queues an ASSOCIATION_SET_HOMESEER item for group 1 on the
                    ' wake-up queue.
                    If resp <> "Association set successfully" Then
                        LogWarning("Instant status for Z-Wave device " & DeviceName(zd) & " (" & zd.Node_ID.ToString() & ") failed.  The command will be queued and sent when it next wakes up.", Res)
                        ' this command will be sent before any other commands on the queue
                        If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue
                        Dim cq_item As New clsWakeUp_Queue_Item

                        cq_item.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.ASSOCIATION_SET_HOMESEER
                        cq_item.assoc_source = zd.Node_ID
                        cq_item.assoc_group = 1
                        zd.ZWRoot.WakeUp_CQ.Enqueue(cq_item)
                    End If
                End If
            End If

            If SetWakeUp Then
                ' A reply of -1 is treated as no answer from the node, and the Else branch queues
                ' a wake-up interval instead of setting one.
                Dim WakeUpInterval As Integer = zd.API.App.WAKE_UP_WAKE_UP_INTERVAL_GET(zd.Node_ID, NoQueue)
                If WakeUpInterval <> -1 Then
                    LogInfo("Programming device " & DeviceName(zd) & " (" & zd.Node_ID.ToString() & ") to send wake-up notifications to HomeSeer.", Res)

                    ' Example: a node reporting 300 seconds is raised to 1200, and one reporting
                    ' 3600 keeps it. The node with product type &H102 and ID &H59 gets 43200
                    ' whatever was read.
                    If WakeUpInterval <= 360 Then WakeUpInterval = 1200

                    If zd.ZWRoot.Manufacturer_Prod_Type = &H102 And zd.ZWRoot.Manufacturer_Prod_ID = &H59 Then
                        WakeUpInterval = 43200
                    End If

                    Dim resp2 As ZW_ConstantsEnums.eWakeUp_Interval_Set_Result = zd.API.App.WAKE_UP_WAKE_UP_INTERVAL_SET(zd, WakeUpInterval, zd.ZWData.CommandClass_Instance)
                    ' And binds tighter than OrElse, so this reads as Failure OrElse
                    ' (Queued_Result_Unknown And Not IsListener). A failure always queues, and an
                    ' unknown queued result queues only for nodes that are not listeners.
                    If resp2 = ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Failure OrElse resp2 = ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Queued_Result_Unknown And Not IsListener(zd) Then
                        If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue
                        Dim cq_item As New clsWakeUp_Queue_Item
                        cq_item.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.WAKEUP_INTERVAL
                        ' The queued item carries 3600, not the interval computed above.
                        cq_item.config_value = 3600
                        zd.ZWRoot.WakeUp_CQ.Enqueue(cq_item)
                    End If
                Else
                    LogInfo("Programming device " & DeviceName(zd) & " (" & zd.Node_ID.ToString() & ") to send wake-up notifications to HomeSeer.", Res)
                    If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue
                    Dim cq_item As New clsWakeUp_Queue_Item
                    cq_item.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.WAKEUP_INTERVAL

                    ' Here too 3600 is queued, because the current interval could not be read.
                    cq_item.config_value = 3600
                    zd.ZWRoot.WakeUp_CQ.Enqueue(cq_item)
                End If
            End If

        Catch ex As Exception
            ' One handler covers every step, so an exception anywhere leaves all the remaining
            ' configuration, association and wake-up steps undone.
            LogError("Error, Exception enabling notifications for Aeon/Aeotec device (" & DeviceName(zd) & "):=" & ex.Message, Res)
        End Try


    End Sub


#End Region


#End Region

#End Region

End Class

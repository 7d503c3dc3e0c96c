' Builds Z-Wave command frames and either sends them to devices now or holds them for later
' delivery. Most functions follow one pattern: check the device and its node ID, build a byte
' frame (through FrameGenerator or by hand as command class, command, then parameters), create the
' root's WakeUp_CQ queue if it does not exist, add a GENERIC_SEND_BYTES item to it and log a
' readable form of the value, returning False on any failure. The association helpers find the
' parent device and target the controller's own node. Indicator commands go through the API
' command queue and wait for completion. Notification sets are grouped by type so that one frame
' goes out per group.
Imports System.Threading
Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses
Imports Zensys.ZWave.Enums
Imports Zensys.Util
Imports HomeSeerAPI

Partial Class ZWApplication

#Region "Classes and Product ID"

    ''' <summary>
    ''' Associates a group on the device with the HomeSeer interface node. It returns the string
    ''' from ASSOCIATION_ASSOCIATION_SET, or an error message if a check fails.
    ''' </summary>
    Friend Function ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(ByRef zd As clsZWaveDevice, group As Byte, _
                                                             Optional ByVal Priority As Boolean = False, Optional ByVal DestEndPoint As Byte = 0) As String
        ' The function name serves as the result variable. It starts empty and is overwritten only
        ' by a successful call to ASSOCIATION_ASSOCIATION_SET.
        ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer = ""
        Dim AN As New Class_NoObfuscation.AssNodeEnd

        If zd Is Nothing Then Return "Association Failed - invalid source device."
        If zd.ZWData Is Nothing Then Return "Association Failed - invalid source device."

        If InvalidNode(zd.Node_ID) Then Return "Association Failed - invalid Node ID in " & DeviceName(zd.dvRef)
        Dim pd As clsZWaveDevice = Nothing
        ' Association commands go to the parent (root) device. An endpoint child is first resolved
        ' through GetParent, and a missing parent ends the call with an error string.
        If zd.PARENT = True Then
            pd = zd
        Else
            pd = zd.GetParent()
        End If

        If pd Is Nothing Then Return "Association Failed - could not find parent for " & DeviceName(zd)

        ' Support for either multi-channel association or plain association on the root is enough
        ' to continue; the empty branches let both through. A root with neither class is refused
        ' before anything is sent.
        If pd.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.MULTI_CHANNEL_ASSOCIATION) = True Then
            'OKAY
        ElseIf pd.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.ASSOCIATION) = True Then
        Else
            Return "Association Failed - " & DeviceName(zd.dvRef) & " does not support Associations."
        End If

        ' The association target is the controller's own node ID, taken from the parent's API
        ' interface. It is checked separately because a bad interface node gets its own message.
        AN.Node = pd.API.CTRL_Node
        If InvalidNode(AN.Node) Then Return "Association failed, bad interface node ID."
        ' An explicit DestEndPoint takes priority. Otherwise the device's CommandClass_Instance is
        ' used when it is above zero. For example, a device on instance 2 with DestEndPoint 0
        ' gives endpoint 2, and instance 0 leaves the endpoint at 0, meaning a plain node
        ' association.
        If DestEndPoint > 0 Then
            AN.Endpoint = DestEndPoint
        Else
            If zd.ZWData IsNot Nothing Then
                If zd.ZWData.CommandClass_Instance > 0 Then AN.Endpoint = zd.ZWData.CommandClass_Instance
            End If
        End If

        ' IIf adds the endpoint text only when the endpoint is above zero.
        LogDebug("Association Add to HomeSeer: Associating node " & zd.Node_ID.ToString & ", with HomeSeer interface at node " & AN.Node.ToString & IIf(AN.Endpoint > 0, ", EP: " & AN.Endpoint.ToString, ""))

        Try

            ' Any exception except a thread abort is turned into "Association failed." followed by
            ' the exception message.
            ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer = ASSOCIATION_ASSOCIATION_SET(pd, AN, group, Priority)

        Catch ex As Threading.ThreadAbortException
        Catch ex As Exception
            Return "Association failed. " & ex.Message
        End Try
        Return ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer
    End Function

#End Region

#Region "Association Command Class"
    ''' <summary>
    ''' Builds and sends the following Association Command: ASSOCIATION_ASSOCIATION_SET_REMOVE
    ''' </summary>
    ''' <param name="zd"></param>
    ''' <param name="group"></param>
    ''' <param name="EndPoint"></param>
    ''' <remarks></remarks>
    Friend Function ASSOCIATION_ASSOCIATION_SET_Remove_HomeSeer(zd As clsZWaveDevice, group As Integer, _
                                                               Optional ByVal EndPoint As Byte = 0) As String
        ' Removes the HomeSeer interface node from a device's association group. Most failures
        ' return the bare string "ERROR"; only an invalid controller node gets a specific message.
        Dim ControllerNode As Byte
        If zd Is Nothing Then Return "ERROR"
        If InvalidNode(zd.Node_ID) Then Return "ERROR"
        Dim pd As clsZWaveDevice = Nothing
        If zd.PARENT = True Then
            pd = zd
        Else
            pd = zd.GetParent()
        End If
        If pd Is Nothing Then Return "ERROR"

        ControllerNode = pd.API.CTRL_Node
        If InvalidNode(ControllerNode) Then Return "Association_Remove failed, invalid interface Node ID"

        ' ZWData is needed only here, in the endpoint fallback. An explicit EndPoint of 1 or more
        ' works even when the device has no ZWData.
        If EndPoint < 1 Then
            If zd.ZWData Is Nothing Then Return "ERROR"
            If zd.ZWData.CommandClass_Instance > 0 Then EndPoint = zd.ZWData.CommandClass_Instance
        End If
        Dim res As String = ""
        ' On a multi-channel root, the controller is removed as a node and endpoint pair.
        ' Otherwise plain association removes it by node alone, so the endpoint has no effect. In
        ' both cases res is returned as the called routine leaves it.
        If pd.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.MULTI_CHANNEL_ASSOCIATION) = True Then
            Dim newass(0) As Class_NoObfuscation.AssNodeEnd
            newass(0).Node = ControllerNode
            newass(0).Endpoint = EndPoint
            MULTI_CHANNEL_ASSOCIATION_ASSOCIATION_REMOVE(pd, group, newass, res)
            Return res
        Else
            Dim newass(0) As Byte
            newass(0) = ControllerNode
            ASSOCIATION_ASSOCIATION_REMOVE(pd, group, newass, res)
            Return res
        End If

    End Function


#End Region

    ''' <summary>
    ''' Queues a window-covering start-level-change frame built from SetValue, to be delivered when
    ''' the sleeping device next wakes up. True means only that the item was queued, not that the
    ''' device acted on it.
    ''' </summary>
    Friend Shared Function BASICWINDOW_BASICWINDOW_SET_Wakeup(ByVal SetValue As Byte, ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False
        If InvalidNode(zd.Node_ID) Then Return False

        Dim data_to_send As Byte()
        data_to_send = Zensys.ZWave.FrameGenerator.Zw_BasicWindowCoveringStartLevelChangeFrame(SetValue)

        ' The queue is created only on first use on ZWRoot, so later calls add to the same queue.
        If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue

        Dim wq As New clsWakeUp_Queue_Item
        ' GENERIC_SEND_BYTES marks the item as a ready-made frame that is sent as it stands.
        wq.item_type = enumWakeUp_Queue_Item_Types.GENERIC_SEND_BYTES
        wq.send_bytes = data_to_send

        ' Both the Enqueue and the log call are inside the Try. An exception from either one
        ' returns False, including a logging failure after the item was already queued.
        Try
            zd.ZWRoot.WakeUp_CQ.Enqueue(wq)
            LogInfo(zd.API.gFriendlyName & ": Basic Set Value " & SetValue.ToString & " has been added to the Wake-Up queue for " & DeviceName(zd))
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Queues a Basic Set frame carrying SetValue for delivery at the next wake-up.
    ''' </summary>
    Friend Shared Function BASIC_BASIC_SET_Wakeup(ByVal SetValue As Byte, ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False
        If InvalidNode(zd.Node_ID) Then Return False

        Dim data_to_send As Byte()
        data_to_send = Zensys.ZWave.FrameGenerator.Zw_BasicSetFrame(SetValue)

        If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue

        Dim wq As New clsWakeUp_Queue_Item
        wq.item_type = enumWakeUp_Queue_Item_Types.GENERIC_SEND_BYTES
        wq.send_bytes = data_to_send

        Try
            zd.ZWRoot.WakeUp_CQ.Enqueue(wq)
            Dim StrSetValue As String = ""
            ' This Select only formats the log text; the frame byte is already fixed. Values 100
            ' to 254 fall to Case Else and are printed as plain numbers.
            Select Case SetValue
                Case 0
                    StrSetValue = "0 (Off)"
                Case 1 To 98
                    StrSetValue = SetValue.ToString
                Case 99
                    StrSetValue = "99 (On Full)"
                Case 255
                    StrSetValue = "255 (On)"
                Case Else
                    StrSetValue = SetValue.ToString
            End Select
            LogInfo(zd.API.gFriendlyName & ": Basic Set Value " & StrSetValue & " has been added to the Wake-Up queue for " & DeviceName(zd))
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Queues a door lock operation set frame for the next wake-up. The log labels 0 as unlocked
    ''' and 255 as locked, and shows any other value as a number.
    ''' </summary>
    Friend Shared Function DOOR_LOCK_DOOR_LOCK_SET_Wakeup(ByVal SetValue As Byte, ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False
        If InvalidNode(zd.Node_ID) Then Return False

        Dim data_to_send As Byte()
        data_to_send = Zensys.ZWave.FrameGenerator.Zw_DoorLockOperationSetFrame(SetValue)

        If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue

        Dim wq As New clsWakeUp_Queue_Item
        wq.item_type = enumWakeUp_Queue_Item_Types.GENERIC_SEND_BYTES
        wq.send_bytes = data_to_send

        Try
            zd.ZWRoot.WakeUp_CQ.Enqueue(wq)
            Dim StrSetValue As String = ""
            Select Case SetValue
                Case 0
                    StrSetValue = "0 (Unlocked)"
                Case 255
                    StrSetValue = "255 (Locked)"
                Case Else
                    StrSetValue = SetValue.ToString
            End Select
            LogInfo(zd.API.gFriendlyName & ": Value " & StrSetValue & " has been added to the Wake-Up queue for " & DeviceName(zd))
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Sets an indicator value on a node. With DoNotQueueCommand set, it calls
    ''' INDICATOR_INDICATOR_SET directly; otherwise it hands the command to the API command queue
    ''' and blocks until the queue reports completion.
    ''' </summary>
    Friend Function INDICATOR_INDICATOR_SET_Queued(nodeid As Integer, ByVal value As Byte, ByVal DoNotQueueCommand As Boolean) As Boolean
        LogDebug("Set_Indicator_Real, nodeid: " & nodeid.ToString & " DoNotQ=" & DoNotQueueCommand.ToString)
        If DoNotQueueCommand = True Then
            Return INDICATOR_INDICATOR_SET(nodeid, value)
        End If

        Dim entry As New zwque_entry
        Dim data(0) As Byte

        Try
            entry.command_type = command_type_values.SET_INDICATOR
            data(0) = value
            entry.NodeID = nodeid
            entry.data_bytes = data
            ' The entry carries only the node ID and the one value byte: no wait flag, no device
            ' object and function ID 0.
            entry.wait = False
            entry.zd = Nothing
            entry.Func_ID = 0
            mvarAPI.zwCmdQ.Enqueue(entry)
            ' ARE is signalled after the Enqueue so that whatever waits on it picks up the new
            ' entry.
            mvarAPI.ARE.Set()

            ' Checks entry.completed every 50 ms for up to 120000 ms, which is two minutes. On
            ' timeout, response_boolean is returned as it stands, without checking completed.
            Dim sw As New Stopwatch
            sw.Start()
            Do
                If entry.completed = True Then Exit Do
                DoWait(50)
            Loop Until sw.ElapsedMilliseconds >= 120000
            Return entry.response_boolean
        Catch ex As Threading.ThreadAbortException
        Catch ex As Exception
            ' After an exception, the code falls through to Return False.
            LogError("Z-Wave Set_Indicator_Real failed, " & ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Queues a Lock command class set frame for the next wake-up, using the same 0 unlocked and
    ''' 255 locked labels in the log.
    ''' </summary>
    Friend Shared Function LOCK_LOCK_SET_Wakeup(ByVal SetValue As Byte, ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False
        If InvalidNode(zd.Node_ID) Then Return False

        Dim data_to_send As Byte()
        data_to_send = Zensys.ZWave.FrameGenerator.Zw_LockSetFrame(SetValue)
        If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue

        Dim wq As New clsWakeUp_Queue_Item
        wq.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.GENERIC_SEND_BYTES
        wq.send_bytes = data_to_send

        Try
            zd.ZWRoot.WakeUp_CQ.Enqueue(wq)
            Dim StrSetValue As String = ""
            Select Case SetValue
                Case 0
                    StrSetValue = "0 (Unlocked)"
                Case 255
                    StrSetValue = "255 (Locked)"
                Case Else
                    StrSetValue = SetValue.ToString
            End Select
            LogInfo(zd.API.gFriendlyName & ": Lock Value " & StrSetValue & " has been added to the Wake-Up queue for " & DeviceName(zd))
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Queues a thermostat fan mode set frame for the next wake-up. The enum Mode is converted to
    ''' the byte that goes into the frame.
    ''' </summary>
    Friend Shared Function THERMOSTAT_FAN_MODE_THERMOSTAT_FAN_MODE_SET_Wakeup(ByVal Mode As ZW_Thermostat_Fan_Mode_Type, ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False
        If InvalidNode(zd.Node_ID) Then Return False

        Dim data_to_send As Byte()
        data_to_send = Zensys.ZWave.FrameGenerator.Zw_ThermostatFanModeSetFrame(Convert.ToByte(Mode))
        If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue

        Dim wq As New clsWakeUp_Queue_Item
        wq.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.GENERIC_SEND_BYTES
        wq.send_bytes = data_to_send

        Try
            zd.ZWRoot.WakeUp_CQ.Enqueue(wq)
            ' The log text drops the first three characters of the enum member name and turns
            ' underscores into spaces. For example, a name of the form XX_Auto_Low becomes "Auto
            ' Low".
            Dim ModeString As String = Mode.ToString.Substring(3).Replace("_", " ")
            LogInfo(zd.API.gFriendlyName & ": Thermostat Fan Mode " & ModeString & " has been added to the Wake-Up queue for " & DeviceName(zd))
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Same as the fan mode variant, but builds a thermostat mode set frame from Mode.
    ''' </summary>
    Friend Shared Function THERMOSTAT_MODE_THERMOSTAT_MODE_SET_Wakeup(ByVal Mode As ZW_Thermostat_Mode_Type, ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False
        If InvalidNode(zd.Node_ID) Then Return False

        Dim data_to_send As Byte()
        data_to_send = Zensys.ZWave.FrameGenerator.Zw_ThermostatModeSetFrame(Convert.ToByte(Mode))
        If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue

        Dim wq As New clsWakeUp_Queue_Item
        wq.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.GENERIC_SEND_BYTES
        wq.send_bytes = data_to_send

        Try
            zd.ZWRoot.WakeUp_CQ.Enqueue(wq)
            Dim ModeString As String = Mode.ToString.Substring(3).Replace("_", " ")
            LogInfo(zd.API.gFriendlyName & ": Thermostat Mode " & ModeString & " has been added to the Wake-Up queue for " & DeviceName(zd))
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Sends NOTIFICATION_SET with AlarmStatus to each device in the list, one frame per
    ''' notification type. It returns -1 for a null or empty list, and otherwise 0 unless any send
    ''' reports a negative result.
    ''' </summary>
    Friend Function NOTIFICATION_NOTIFICATION_SET(ByVal AlarmStatus As Byte, ByRef NodeList As List(Of ZWExecSet), Optional noqueue As Boolean = False) As Integer
        If NodeList Is Nothing Then Return -1
        If NodeList.Count < 1 Then Return -1
        Dim alarmtype As Byte
        Dim data(3) As Byte
        Dim res As Integer
        Dim errs As Integer = 0
        Dim nl As List(Of ZWExecSet) = Nothing
        Dim ol As List(Of ZWExecSet) = Nothing
        Dim cn As New List(Of ZWExecSet)
        ' Entries without a device or without ZWData are dropped before grouping.
        For Each zws As ZWExecSet In NodeList
            If zws.zd Is Nothing Then Continue For
            If zws.zd.ZWData Is Nothing Then Continue For
            cn.Add(zws)
        Next

        ' Each pass takes the type of the first remaining entry. Entries of that type move to nl
        ' and all others stay in cn for the next pass. For example, types A, B, A send one frame
        ' to the two A devices, then a second frame to the B device.
        Do
            Try
                ' If every entry was dropped, cn is empty and cn(0) throws. The Catch then leaves
                ' the loop and the function returns 0 without sending anything.
                alarmtype = cn(0).zd.ZWData.ccs_Type
            Catch ex As Exception
                Exit Do
            End Try

            ' nl and ol are reused across passes and cleared at the start of each pass, so no
            ' group carries entries from an earlier one.
            If nl Is Nothing Then nl = New List(Of ZWExecSet) Else nl.Clear()
            If ol Is Nothing Then ol = New List(Of ZWExecSet) Else ol.Clear()
            For Each zws As ZWExecSet In cn
                ol.Add(zws)
            Next
            cn.Clear()
            For Each zws As ZWExecSet In ol
                If zws.zd.ZWData.ccs_Type = alarmtype Then
                    nl.Add(zws)
                Else
                    cn.Add(zws)
                End If
            Next

            If Not nl Is Nothing AndAlso nl.Count > 0 Then
                ' The frame layout is notification class, NOTIFICATION_SET, notification type,
                ' status.
                data(0) = Convert.ToByte(Types.NOTIFICATION)
                data(1) = NOTIFICATION_Command.NOTIFICATION_SET
                data(2) = alarmtype
                data(3) = AlarmStatus
                res = mvarAPI.gZWave.Send_To_Collection(nl, data, noqueue)
                ' Once any group fails, errs stays at -1, but later groups are still sent.
                If res < 0 Then errs = -1
            End If
        Loop While (Not cn Is Nothing) AndAlso cn.Count > 0
        Return errs
    End Function

    ''' <summary>
    ''' Queues a NOTIFICATION_SET frame for the next wake-up, using the device's ccs_Type as the
    ''' notification type. Unlike the other wake-up helpers, it returns False when the root does not
    ''' report the WAKE_UP class.
    ''' </summary>
    Friend Shared Function NOTIFICATION_NOTIFICATION_SET_Wakeup(ByVal AlarmStatus As Byte, ByRef zd As clsZWaveDevice) As Boolean
        Dim data_to_send(3) As Byte
        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False
        If zd.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.WAKE_UP) = False Then Return False
        If InvalidNode(zd.Node_ID) Then Return False

        data_to_send(0) = Convert.ToByte(Types.NOTIFICATION)
        data_to_send(1) = NOTIFICATION_Command.NOTIFICATION_SET
        data_to_send(2) = zd.ZWData.ccs_Type
        data_to_send(3) = AlarmStatus

        If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue

        Dim wq As New clsWakeUp_Queue_Item
        wq.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.GENERIC_SEND_BYTES
        wq.send_bytes = data_to_send

        Try
            zd.ZWRoot.WakeUp_CQ.Enqueue(wq)
            ' The type byte is shown by its enum name when the enum defines it; otherwise it is
            ' shown as "(Unknown=n)".
            Dim NotifType As ZW_NOTIFICATION_TYPE = data_to_send(2)
            Dim EventString As String = NotifType.ToString.Replace("_", " ")
            If Not [Enum].IsDefined(GetType(ZW_NOTIFICATION_TYPE), data_to_send(2)) Then EventString = "(Unknown=" & data_to_send(2).ToString & ")"

            LogInfo(zd.API.gFriendlyName & ": Notification Type " & EventString & ", Status " & AlarmStatus.ToString & " has been added to the Wake-Up queue for " & DeviceName(zd))
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Queues a binary switch set frame for the next wake-up.
    ''' </summary>
    Friend Shared Function SWITCH_BINARY_SWITCH_BINARY_SET_Wakeup(ByVal SetValue As Byte, ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False
        If InvalidNode(zd.Node_ID) Then Return False
        ' Only 0 and 255 are accepted; any other value returns False before anything is queued.
        If SetValue = 0 Or SetValue = 255 Then
            'OK
        Else
            Return False
        End If

        Dim data_to_send As Byte()
        data_to_send = Zensys.ZWave.FrameGenerator.Zw_SwitchBinarySetFrame(SetValue)

        If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue

        Dim wq As New clsWakeUp_Queue_Item
        wq.item_type = enumWakeUp_Queue_Item_Types.GENERIC_SEND_BYTES
        wq.send_bytes = data_to_send

        Try
            zd.ZWRoot.WakeUp_CQ.Enqueue(wq)
            Dim StrSetValue As String = ""
            Select Case SetValue
                Case 0
                    StrSetValue = "0 (Off)"
                Case 255
                    StrSetValue = "255 (On)"
                Case Else
                    StrSetValue = SetValue.ToString
            End Select

            LogInfo(zd.API.gFriendlyName & ": Switch Binary Value " & StrSetValue & " has been added to the Wake-Up queue for " & DeviceName(zd))
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

#Region "Switch Multilevel Command Class"

    ''' <summary>
    ''' Queues a multilevel switch set frame, built by hand, for the next wake-up. The frame gets a
    ''' dimming duration byte only when the device supports version 2 or later of the class.
    ''' </summary>
    Friend Shared Function SWITCH_MULTILEVEL_SWITCH_MULTILEVEL_SET_Wakeup(ByVal SetValue As Byte, ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False
        If InvalidNode(zd.Node_ID) Then Return False

        Dim data_to_send As Byte()
        Dim SupportsDimDuration As Boolean = False
        ' Duration support requires that the device's own command class is SWITCH_MULTILEVEL and
        ' that either its recorded version or the network's CCVersion for the node is above 1. Any
        ' exception leaves the flag False, which gives the shorter frame.
        Try
            If zd.ZWData.CommandClass = Types.SWITCH_MULTILEVEL Then
                If zd.ZWData.CommandClass_Version > 1 Then
                    SupportsDimDuration = True
                ElseIf zd.API.MyNetwork.CCVersion(zd.Node_ID, Types.SWITCH_MULTILEVEL) > 1 Then
                    SupportsDimDuration = True
                End If
            End If
        Catch ex As Exception

        End Try

        ' A version 2 or later frame has four bytes, with DimmingDuration last; a version 1 frame
        ' has three. For example, value 50 on a version 1 device gives class, SET, 50.
        If SupportsDimDuration = True Then
            ReDim data_to_send(3)
        Else
            ReDim data_to_send(2)
        End If

        data_to_send(0) = Convert.ToByte(Types.SWITCH_MULTILEVEL)
        data_to_send(1) = Switch_Multilevel_Command.SWITCH_MULTILEVEL_SET
        data_to_send(2) = SetValue
        If SupportsDimDuration = True Then data_to_send(3) = zd.ZWData.DimmingDuration

        If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue

        Dim wq As New clsWakeUp_Queue_Item
        wq.item_type = enumWakeUp_Queue_Item_Types.GENERIC_SEND_BYTES
        wq.send_bytes = data_to_send

        Try
            zd.ZWRoot.WakeUp_CQ.Enqueue(wq)
            Dim StrSetValue As String = ""
            ' The log text shows 1 to 98 as, for example, "50(Dim 50%)", 99 as full on and 255 as
            ' on at the last level. Other values print as plain numbers.
            Select Case SetValue
                Case 0
                    StrSetValue = "0 (Off)"
                Case 1 To 98
                    StrSetValue = SetValue.ToString & "(Dim " & SetValue.ToString & "%)"
                Case 99
                    StrSetValue = "99 (On Full)"
                Case 255
                    StrSetValue = "255 (On Last Level)"
                Case Else
                    StrSetValue = SetValue.ToString
            End Select
            LogInfo(zd.API.gFriendlyName & ": Switch Multilevel Value " & StrSetValue & " has been added to the Wake-Up queue for " & DeviceName(zd))
        Catch ex As Exception
            Return False
        End Try

        Return True

    End Function


#End Region


End Class

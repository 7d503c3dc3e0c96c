' Polls Z-Wave devices for their current values and decodes a few incoming reports. GetAllLevels
' chooses which devices to poll: a standalone device on its own, or every valid child found
' through the parent. It passes each one to GetAllLevels_Process, which sends the get for that
' device's command class. GetAllLevels_Process also keeps a per-device poll failure count and
' marks the device invalid after enough consecutive failed waited polls. Helpers collect
' association group 1 node IDs, convert climate control schedule override reports to and from a
' structured form, store manufacturer data from a report frame, and remove a node that reports a
' local reset.
Option Explicit On
Imports System.Threading
Imports Scheduler
Imports HomeSeerAPI
Imports Translation
Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses
Imports ZUpdate.ZWave_Utils
Imports System.Text
Imports ZUpdate.ZW_ConstantsEnums
Imports System.Xml.Serialization

Partial Friend Class ZWApplication
    ''' <summary>
    ''' Res, when passed, receives the warnings and errors logged here. A device whose HSDV
    ''' relationship is Standalone is polled directly if its command class is valid. Any other
    ''' device is expanded: every child returned by Find_Associated_Devices_Device for its node is
    ''' polled, not only zd itself.
    ''' </summary>
    Friend Sub GetAllLevels(ByRef zd As clsZWaveDevice, ByVal eWait As eWaitOrNot, Optional ByVal Priority As Boolean = False, Optional ByVal SkipHSM100Motion As Boolean = False, Optional ByRef Res As ControllerFunction = Nothing)
        If zd Is Nothing Then Exit Sub
        Dim Parent As clsZWaveDevice = Nothing
        Dim isHSM100Motion As Boolean = False
        Dim AllChildren() As clsZWaveDevice
        Try
            ' An invalid node ID ends the call before any polling, and an exception while reading
            ' it is logged and also ends the call.
            If InvalidNode(zd.Node_ID) Then
                LogWarning("Could not poll " & DeviceName(zd) & " as the parent Node ID could not be determined.", Res)
                Exit Sub
            End If
        Catch ex As Exception
            LogError("In GetAllLevels for " & DeviceName(zd) & ", Exception getting parent and/or Node ID: " & ex.Message, Res)
            Exit Sub
        End Try
        ' A device with no HSDV takes the child-expansion path in the Else branch.
        If zd.HSDV() IsNot Nothing AndAlso zd.HSDV.Relationship(hs) = Enums.eRelationship.Standalone Then
            Try
                If mvarAPI.gZWave.Valid_Device_Command_Class(zd.ZWData.CommandClass) Then
                    GetAllLevels_Process(zd, eWait, Priority)
                End If
            Catch ex As Exception
                LogError("In GetAllLevels for " & DeviceName(zd) & ", Exception getting level for same device: " & ex.Message, Res)
            End Try
        Else
            Try
                ' Only a device not flagged PARENT looks up its parent. A failed lookup leaves
                ' Parent as Nothing, so zd itself is used as the reference below.
                If Not zd.PARENT Then Parent = zd.GetParent
            Catch ex As Exception
                Parent = Nothing
            End Try
            ' Computed once from zd, so the HSM100 exclusion below applies to every child of that
            ' node.
            isHSM100Motion = clsZwave.IsHSM100(zd) Or clsZwave.IsHSM101(zd)
            Try
                Try
                    ' The parent is passed when it was found, otherwise zd. A failure here is
                    ' logged and then treated the same as finding no devices.
                    AllChildren = Find_Associated_Devices_Device(zd.Node_ID, IIf((Not Parent Is Nothing), Parent, zd))
                Catch ex As Exception
                    LogError("Exception in Get All Levels while retrieving child devices: " & ex.Message, Res)
                    AllChildren = Nothing
                End Try
                If AllChildren Is Nothing Then
                    LogDebug("Get_All_Levels called for " & DeviceName(zd) & ", but no child devices were found.")
                Else
                    If AllChildren.Length < 1 Then
                        LogDebug("Get_All_Levels called for " & DeviceName(zd) & ", but no child devices were found.")
                    End If
                End If
            Catch ex As Exception
                LogError("In GetAllLevels for " & DeviceName(zd) & ", Exception getting child devices: " & ex.Message, Res)
                Exit Sub
            End Try
            ' Both Nothing and an empty array end the call here, after the debug messages above.
            If AllChildren Is Nothing OrElse AllChildren.Length <= 0 Then Exit Sub 'Nothing to do here...

            Dim ZW_Child As clsZWaveDevice = Nothing
            Try
                ' Entries are skipped when they are Nothing, not flagged CHILD, or hold a command
                ' class that is not valid.
                For Each ZW_Child In AllChildren
                    If ZW_Child Is Nothing Then Continue For
                    If Not ZW_Child.CHILD Then Continue For
                    If Not mvarAPI.gZWave.Valid_Device_Command_Class(ZW_Child.ZWData.CommandClass) Then Continue For
                    ' Children with ccs_Type 2 are skipped only when the node is an HSM100 or
                    ' HSM101 and the caller also passed SkipHSM100Motion. The non-short-circuit
                    ' And evaluates all three terms.
                    If isHSM100Motion And SkipHSM100Motion And ZW_Child.ZWData.ccs_Type = 2 Then
                        If gDebugLog Then LogDebug("NOT Getting level for command class " & ZW_Child.ZWData.CommandClass.ToString & _
                                                ", on Node " & zd.Node_ID.ToString & _
                                                " (" & DeviceName(ZW_Child) & ")" & _
                                                ", EndPoint=" & ZW_Child.ZWData.CommandClass_Instance.ToString & _
                                                " due to HSM100 exclusion.")
                        Continue For
                    End If
                    If gDebugLog Then LogDebug("Getting level for command class " & ZW_Child.ZWData.CommandClass.ToString & _
                                            ", on Node " & zd.Node_ID.ToString & _
                                            " (" & DeviceName(ZW_Child) & ")" & _
                                            ", EndPoint=" & ZW_Child.ZWData.CommandClass_Instance.ToString)
                    GetAllLevels_Process(ZW_Child, eWait, Priority)
                Next
            Catch ex As Exception
                ' An exception on one child ends the loop, so the children after it are not polled
                ' in this call.
                LogError("In GetAllLevels for " & DeviceName(zd) & ", Exception getting level for child " & IIf(ZW_Child IsNot Nothing, DeviceName(ZW_Child), "") & ": " & ex.Message, Res)
                Exit Sub
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Sends the get that matches zd's command class and reduces the outcome to a Boolean Result,
    ''' which drives the poll failure counter. A Nothing device, missing ZWData or command class 0
    ''' returns without polling and without touching the counter.
    ''' </summary>
    Friend Sub GetAllLevels_Process(ByRef zd As clsZWaveDevice, ByVal eWait As eWaitOrNot, ByVal Priority As Boolean)
        If zd Is Nothing Then Exit Sub
        If zd.ZWData Is Nothing Then Exit Sub
        If zd.ZWData.CommandClass = 0& Then Exit Sub
        Dim ZD_Name As String = DeviceName(zd)
        Dim Result As Boolean = False
        Dim Response() As Byte = Nothing
        Try
            mvarAPI.gZWave.CheckPairs(zd)
            Select Case zd.ZWData.CommandClass
                Case Types.IrrigationSystem
                    Result = IRRIGATION_SYSTEM_STATUS_GET_Boolean(zd, eWait, Priority, Nothing)
                Case Types.Notification
                    If zd IsNot Nothing Then
                        ' Version 1 devices use the V1 get with ccs_Type as the type. For version
                        ' 2 and above, ccs_Type is passed for both type arguments of the V2 get. A
                        ' ccs_Type of 0 sends nothing and leaves Result False.
                        If zd.ZWData.CommandClass_Version < 2 Then
                            If zd.ZWRoot.Manufacturer_ID = 59 Then 'Schlage
                                Dim DecodedDeviceType As String = ""
                                DecodedDeviceType = mvarAPI.gZWave.Schlage_Decode(zd, Schlage_Decode_Enum.Product)
                                If Not String.IsNullOrEmpty(DecodedDeviceType) Then
                                    ' For these two product codes four V1 gets are sent, each one
                                    ' even if an earlier one failed, and Result ends False if any
                                    ' of them failed. Exit Select skips the rest of this case;
                                    ' other products from this manufacturer send nothing and leave
                                    ' Result False.
                                    If DecodedDeviceType.Trim = "cKPD" Or DecodedDeviceType.Trim = "cKPL" Then 'Schlage touchscreen deadbolt
                                        Dim GR As Boolean = False
                                        Result = True
                                        GR = NOTIFICATION_NOTIFICATION_GET_V1_Boolean(zd, 144, Priority)
                                        If GR = False Then Result = False
                                        GR = NOTIFICATION_NOTIFICATION_GET_V1_Boolean(zd, 48, Priority)
                                        If GR = False Then Result = False
                                        GR = NOTIFICATION_NOTIFICATION_GET_V1_Boolean(zd, 96, Priority)
                                        If GR = False Then Result = False
                                        GR = NOTIFICATION_NOTIFICATION_GET_V1_Boolean(zd, 112, Priority)
                                        If GR = False Then Result = False
                                        Exit Select
                                    End If

                                End If
                            Else
                                If zd.ZWData.ccs_Type > 0 Then Result = NOTIFICATION_NOTIFICATION_GET_V1_Boolean(zd, zd.ZWData.ccs_Type, Priority)
                            End If
                        Else
                            If zd.ZWData.ccs_Type > 0 Then Result = NOTIFICATION_NOTIFICATION_GET_V2_Boolean(zd, zd.ZWData.ccs_Type, zd.ZWData.ccs_Type, Priority)
                        End If
                    End If
                Case Types.BarrierOperator
                    Result = BARRIER_OPERATOR_BARRIER_OPERATOR_GET(zd, Nothing, eWait)
                Case Types.Battery
                    ' A negative return means failure; zero and above count as success.
                    If BATTERY_BATTERY_GET(zd, eWait, Priority) < 0 Then Result = False Else Result = True
                Case Types.ClimateControlSchedule
                    ' A non-empty response counts as success, while Nothing or an empty array
                    ' counts as failure.
                    Response = CLIMATE_CONTROL_SCHEDULE_SCHEDULE_OVERRIDE_GET(zd, Priority, True)
                    If Response IsNot Nothing Then
                        If Response.Length > 0 Then
                            Result = True
                        Else
                            Result = False
                        End If
                    Else
                        Result = False
                    End If
                Case Types.DoorLock
                    ' Same rule as the battery get: only a negative return is a failure.
                    If DOOR_LOCK_DOOR_LOCK_OPERATION_GET_Branch(zd, eWait, Priority) < 0 Then Result = False Else Result = True
                Case Types.DoorLock_Logging
                    Response = DOOR_LOCK_LOGGING_DOOR_LOCK_LOGGING_GET(zd, eWait, 0, Priority)
                    If Response IsNot Nothing Then
                        ' A 5-byte reply whose ASCII text is ERROR, in any letter case, is the
                        ' failure marker. Any other non-null reply, including an empty one, counts
                        ' as success.
                        If Response.Length = 5 Then
                            If Encoding.ASCII.GetString(Response).ToUpper = "ERROR" Then
                                Result = False
                            Else
                                Result = True
                            End If
                        Else
                            'GOOD!
                            Result = True
                        End If
                    Else
                        Result = False
                    End If
                Case Types.Lock
                    Result = LOCK_LOCK_GET_Boolean(zd, eWait, Priority, Nothing)
                Case Types.Meter
                    Result = METER_METER_GET_Boolean(zd, eWait, Priority)
                Case Types.Meter_Pulse
                    Response = METER_PULSE_METER_PULSE_GET(zd, eWait, Priority)
                    If Response IsNot Nothing Then
                        ' Same ERROR-marker rule as the door lock logging case.
                        If Response.Length = 5 Then
                            If Encoding.ASCII.GetString(Response).ToUpper = "ERROR" Then
                                Result = False
                            Else
                                Result = True
                            End If
                        Else
                            'GOOD!
                            Result = True
                        End If
                    Else
                        Result = False
                    End If
                Case Types.Sensor_Alarm
                    ' ccs_Type is cast to the sensor alarm type enum to choose which alarm to ask
                    ' for.
                    Result = SENSOR_ALARM_SENSOR_ALARM_GET_Boolean(zd, CType(zd.ZWData.ccs_Type, ZW_SENSOR_ALARM_TYPES), Priority, Nothing)
                Case Types.Sensor_Binary
                    Result = SENSOR_BINARY_SENSOR_BINARY_GET_Boolean(zd, eWait, Priority, Nothing)
                Case Types.Sensor_Multilevel
                    Result = SENSOR_MULTILEVEL_SENSOR_MULTILEVEL_GET_Boolean(zd, eWait, Priority)
                Case Types.Switch_Binary
                    ' Binary and multilevel switches share one get routine.
                    Result = SWITCH_SWITCH_MULTILEVEL_BINARY_GET_Boolean(zd, eWait, Priority, Nothing)
                Case Types.Switch_Multilevel
                    Result = SWITCH_SWITCH_MULTILEVEL_BINARY_GET_Boolean(zd, eWait, Priority, Nothing)
                Case Types.Thermostat_Setpoint
                    Result = THERMOSTAT_THERMOSTAT_SETPOINT_GET_Boolean(zd, eWait, Priority)
                Case Types.Thermostat_Mode
                    Result = THERMOSTAT_THERMOSTAT_MODE_GET_Boolean(zd, eWait, Priority)
                Case Types.Thermostat_Setback
                    Result = THERMOSTAT_THERMOSTAT_SETBACK_GET_Boolean(zd, eWait, Priority, Nothing)
                Case Types.Thermostat_Operating_State
                    Result = THERMOSTAT_THERMOSTAT_OPERATING_STATE_GET_Boolean(zd, eWait, Priority, Nothing)
                Case Types.Thermostat_Fan_Mode
                    Result = THERMOSTAT_THERMOSTAT_FAN_MODE_GET_Boolean(zd, eWait, Priority, Nothing)
                Case Types.Thermostat_Fan_State
                    Result = THERMOSTAT_THERMOSTAT_FAN_STATE_GET_Boolean(zd, eWait, Priority, Nothing)
                Case Else  'Device that we don't support polling for in this release.
                    ' Reporting success here resets the failure counter, so an unsupported class
                    ' is never set invalid by this method.
                    Result = True
            End Select
            Dim MyNetwork As clsZWNetwork_V3dot0 = Nothing
            Dim ZWPollErrors As Boolean = False
            MyNetwork = zd.API.MyNetwork
            If MyNetwork IsNot Nothing Then
                ' Poll failure warnings are logged only when the network's gLogZWPollErrors flag
                ' is set and OKToLog allows this device.
                If MyNetwork.gLogZWPollErrors Then ZWPollErrors = True
            End If
            ' Only a failed waited poll counts against the device. A failed call without waiting
            ' falls into the Else branch and resets the counter, just like a success. Example with
            ' gZwavePollFailures = 3: three failed waited polls in a row take the count to 1, 2
            ' and 3. The third marks the device invalid and sets the count back to 0. A success
            ' after two failures resets it to 0.
            If Not Result AndAlso eWait = eWaitOrNot.Wait Then   'Some sort of error fell here
                If OKToLog(zd) And ZWPollErrors Then LogWarning("Get Level (Poll) for " & DeviceName(zd) & " failed to get a response.")
                zd.ZWData.Poll_Failures += 1
                ' Without a network object the count keeps growing and the device is never marked
                ' invalid here.
                If MyNetwork IsNot Nothing AndAlso zd.ZWData.Poll_Failures >= MyNetwork.gZwavePollFailures Then
                    'Set the device to invalid value
                    Try
                        If gDebugLog Then LogDebugExec("Device being set to Invalid in GetAllLevels: " & DeviceName(zd))
                        ' Errors from marking the device invalid are swallowed, so the counter
                        ' below is still reset.
                        SetDeviceInvalidValue(zd.dvRef)
                    Catch ex As Exception
                    End Try
                    zd.ZWData.Poll_Failures = 0
                End If
            Else       'No error, so reset the counter.
                zd.ZWData.Poll_Failures = 0
            End If
        Catch ex As Exception
            LogError("Exception in Getting Level (Process), Device=" & ZD_Name & ", Ex=" & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Only association group 1 is read. A returned list holds each distinct nonzero node ID once
    ''' and always contains the controller node. Nothing is returned when the parent device, its
    ''' ZWData or its API is missing, when its node ID is invalid, or when an exception occurs.
    ''' </summary>
    Private Function GetAllNodesForAllGroups(ByRef zd As clsZWaveDevice) As List(Of Byte)
        If zd Is Nothing Then Return Nothing
        Try
            Dim ResString As String = ""
            Dim Nodes As New List(Of Byte)
            Dim i As Integer
            Dim G As Get_Associations_Return
            Dim DeviceToUse As clsZWaveDevice = Nothing

            ' Associations are read from the parent device, so a child is resolved to its parent
            ' first.
            If zd.PARENT Then DeviceToUse = zd Else DeviceToUse = zd.GetParent
            If DeviceToUse Is Nothing Then Return Nothing
            If DeviceToUse.ZWData Is Nothing Then Return Nothing
            If DeviceToUse.API Is Nothing Then Return Nothing
            If InvalidNode(DeviceToUse.Node_ID) Then Return Nothing
            ' When the stored group 1 associations need updating, the device is queried, using the
            ' multi-instance form if the root supports that class. Otherwise a result is built
            ' from the cached list with Success set, so both paths go through the same filtering
            ' below.
            If Associations_Need_Updating(DeviceToUse, 1) Then
                G = New Get_Associations_Return
                G = DeviceToUse.API.App.ASSOCIATION_ASSOCIATIONS_GET(DeviceToUse, 1, DeviceToUse.ZWRoot.CheckClass(Types.Multi_Instance_Association))
            Else
                G.Success = True
                G.GroupID = 1
                G.MaxNodes = DeviceToUse.ZWRoot.Associations(1).MaxThisGroup
                G.NodeList = DeviceToUse.ZWRoot.Associations(1).Associations.ToArray
            End If
            ' A group reporting MaxNodes of 0 contributes no nodes, even if its list has entries.
            If G.Success AndAlso (G.MaxNodes > 0) Then
                If G.NodeList IsNot Nothing AndAlso G.NodeList.Count > 0 Then
                    For i = 0 To (G.NodeList.Length - 1)
                        ' Node 0 entries are dropped, and a node listed more than once is added
                        ' only once.
                        If G.NodeList(i).Node <> 0 Then
                            Try
                                If Not Nodes.Contains(G.NodeList(i).Node) Then Nodes.Add(G.NodeList(i).Node)
                            Catch
                            End Try
                        End If
                    Next
                End If
            End If
            ' The controller node is appended last unless the group already listed it.
            If Not Nodes.Contains(zd.API.CTRL_Node) Then Nodes.Add(zd.API.CTRL_Node)
            Return Nodes
        Catch ex As Exception
            LogError("Getting all nodes for all association groups(): " & ex.Message)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Decodes a climate control schedule override report. Byte 0 must be the command class and
    ''' byte 1 the override report marker; byte 2 holds the type in its low two bits and byte 3 the
    ''' setback state. Any failed check, or an exception, returns the object with ValidReport False.
    ''' </summary>
    Friend Function Handle_Climate_Control_Override_Report(ByRef Data As Byte()) As ZW_CLIMATE_CONTROL_SCHEDULE_SETBACK_REPORT
        Dim T As ZW_CLIMATE_CONTROL_SCHEDULE_SETBACK_REPORT
        T = New ZW_CLIMATE_CONTROL_SCHEDULE_SETBACK_REPORT
        T.ValidReport = False
        Try
            If Data Is Nothing Then Return T
            If Data.Length < 4 Then Return T
            If Data(0) <> Types.ClimateControlSchedule Then Return T
            If Data(1) <> Markers.ScheduleOverrideReport Then Return T
            ' Masking with 3 keeps values 0 to 3, so for example 0x06 gives 2.
            Dim SBType As Byte = CType(Data(2) And &H3, Byte)
            T.SBType = CType(SBType, ZW_CLIMATE_CONTROL_SCHEDULE_Type)
            T.Setback = Get_Climate_Control_Setback_State_String(Data(3))
            ' Byte 3 is read as a signed value: 0xF6 (246) becomes 246 − 256 = −10, while 0x14
            ' stays 20.
            If Data(3) > &H7F Then
                T.SetbackValue = Convert.ToSByte(Data(3) - 256)
            Else
                T.SetbackValue = Convert.ToSByte(Data(3))
            End If

            T.ValidReport = True
        Catch ex As Exception
        End Try
        Return T
    End Function
    ''' <summary>
    ''' Converts a device value that encodes the override as a base plus an offset back into a
    ''' report. 100 plus or minus the offset means temporary, 200 plus or minus the offset means
    ''' permanent, and 0 means off. The offset is in degrees with one decimal place and is stored in
    ''' tenths as SetbackValue.
    ''' </summary>
    Friend Function Convert_Device_Value_to_Climate_Control_Schedule_Override_Report(ByVal Value As Double) As ZW_CLIMATE_CONTROL_SCHEDULE_SETBACK_REPORT
        Dim T As ZW_CLIMATE_CONTROL_SCHEDULE_SETBACK_REPORT = New ZW_CLIMATE_CONTROL_SCHEDULE_SETBACK_REPORT
        T.ValidReport = False
        Dim tempval As Double
        Dim Base As Short = 0
        Dim SettingText As String = ""
        Try
            ' This first pass only decides whether the value falls in an accepted band. Anything
            ' outside 87.2–112.7, outside 187.2–212.7, and not exactly 0 returns a Reserved,
            ' invalid report at once.
            If Value >= 87.2 And Value <= 112.7 Then
                T.ValidReport = True
                Base = 100
                SettingText = "Temporary"
            ElseIf Value >= 187.2 And Value <= 212.7 Then
                T.ValidReport = True
                Base = 200
                SettingText = "Permanent"
            ElseIf Value = 0 Then 'Off - acceptable, but need to write to the controller 0x00 no matter what the previous state.
                T.ValidReport = True
            End If
            If T.ValidReport = False Then
                T.Setback = "Setback Invalid Value"
                T.SBType = ZW_CLIMATE_CONTROL_SCHEDULE_Type.Reserved
                T.SetbackValue = 0
                Return T
            End If
            Select Case Value
                Case 0
                    T.ValidReport = True
                    T.Setback = "Setback Off"
                    T.SBType = ZW_CLIMATE_CONTROL_SCHEDULE_Type.No_Setback
                    T.SetbackValue = 0
                ' Offsets from −12.8 to +12.0 degrees are plain setbacks. Example: 102.5 gives
                ' tempval 2.5, the text Temporary Setback 2.5 degrees, Temp_Setback and
                ' SetbackValue 25. Likewise 187.2 gives −12.8 and −128.
                Case 87.2 To 112.0, 187.2 To 212.0
                    T.ValidReport = True
                    tempval = Value - Base
                    T.Setback = SettingText & " Setback " & tempval.ToString & " degrees"
                    ' Values above 112 can only be in the 200 band here, so this test picks
                    ' permanent versus temporary.
                    If Value > 112.0 Then
                        T.SBType = ZW_CLIMATE_CONTROL_SCHEDULE_Type.Perm_Setback
                    Else
                        T.SBType = ZW_CLIMATE_CONTROL_SCHEDULE_Type.Temp_Setback
                    End If
                    T.SetbackValue = Convert.ToSByte(tempval * 10)
                ' An offset of 12.1 maps to a named state and stores 121; the next case does the
                ' same for 12.2, storing 122.
                Case 112.1, 212.1
                    T.ValidReport = True
                    tempval = Value - Base
                    T.Setback = SettingText & " Setback Frost Protection"
                    If Value > 112.0 Then
                        T.SBType = ZW_CLIMATE_CONTROL_SCHEDULE_Type.Perm_Setback
                    Else
                        T.SBType = ZW_CLIMATE_CONTROL_SCHEDULE_Type.Temp_Setback
                    End If
                    T.SetbackValue = Convert.ToSByte(tempval * 10)
                Case 112.2, 212.2
                    T.ValidReport = True
                    tempval = Value - Base
                    T.Setback = SettingText & " Setback Energy Saving Mode"
                    If Value > 112.0 Then
                        T.SBType = ZW_CLIMATE_CONTROL_SCHEDULE_Type.Perm_Setback
                    Else
                        T.SBType = ZW_CLIMATE_CONTROL_SCHEDULE_Type.Temp_Setback
                    End If
                    T.SetbackValue = Convert.ToSByte(tempval * 10)
                ' Offsets 12.3 to 12.7 stay valid but are typed Reserved, storing 123 to 127.
                Case 112.3 To 112.6, 212.3 To 212.6
                    T.ValidReport = True
                    tempval = Value - Base
                    T.Setback = SettingText & " Setback (Reserved)"
                    T.SBType = ZW_CLIMATE_CONTROL_SCHEDULE_Type.Reserved
                    T.SetbackValue = Convert.ToSByte(tempval * 10)
                Case 112.7, 212.7
                    T.ValidReport = True
                    tempval = Value - Base
                    T.Setback = SettingText & " Setback (Invalid State)"
                    T.SBType = ZW_CLIMATE_CONTROL_SCHEDULE_Type.Reserved
                    T.SetbackValue = Convert.ToSByte(tempval * 10)
                ' Values inside an accepted band but between the listed cases, such as 112.05,
                ' land here and are returned invalid.
                Case Else
                    T.ValidReport = False
                    T.Setback = "(Invalid Value)"
                    T.SBType = ZW_CLIMATE_CONTROL_SCHEDULE_Type.Reserved
            End Select
            Return T
        Catch ex As Exception
            LogError("Exception in Conversion of device value to Climate Control Schedule Override Report: " & ex.Message)
            T.ValidReport = False
            T.SBType = ZW_CLIMATE_CONTROL_SCHEDULE_Type.Reserved
            T.Setback = ex.Message
            Return T
        End Try
    End Function
    ''' <summary>
    ''' Stores manufacturer data from a raw report frame. The reporting node is at index 4 and eight
    ''' bytes starting at index 6 are copied, so frames shorter than 14 bytes are ignored.
    ''' </summary>
    Friend Sub Handle_MANUFACTURER_SPECIFIC_MANUFACTURER_SPECIFIC_REPORT(ByVal frame() As Byte)
        If frame Is Nothing Then Exit Sub
        If frame.Length < 14 Then Exit Sub
        Dim NR As Byte = frame(4)       'Node Reporting
        If InvalidNode(NR) Then Exit Sub
        ' S has frame.Length − 5 elements, more than the eight bytes copied. A 14-byte frame, for
        ' example, gives 9 elements, and the last one is left 0.
        Dim S(frame.Length - 6) As Byte
        ' A thread abort is caught separately and is not logged; any other exception is logged.
        Try
            If gDebugLog Then LogDebug("Z-Wave Manufacturer report for node " & NR.ToString)
            Array.Copy(frame, 6, S, 0, 8)
            Dim Root As clsZWaveDevice = Nothing
            Root = mvarAPI.gZWave.Find_Root_Device_Using_ZWave_NodeID(NR)
            ' Reports from nodes that have no root device are dropped.
            If Root Is Nothing Then Exit Sub
            Root.API.App.SaveManufacID(Root, S)
        Catch ex As ThreadAbortException
        Catch ex As Exception
            LogError("Z-Wave manufacturer report experienced an error: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Handles a node announcing that it was reset locally. It logs a warning and, when a local
    ''' root entry exists, runs failed-node removal for the node and waits for the outcome. It then
    ''' replaces the entry with a fresh one marked as not existing.
    ''' </summary>
    Friend Sub Handle_DEVICE_RESET_LOCALLY_DEVICE_RESET_LOCALLY_NOTIFICATION(ByVal NR As Byte)
        Dim zd As clsZWaveDevice = Nothing
        Try
            If InvalidNode(NR) Then Exit Sub
            zd = mvarAPI.gZWave.Find_Root_Device_Using_ZWave_NodeID(NR)
            If zd IsNot Nothing Then
                LogWarning("Device Reset Locally Notification received for device " & DeviceName(zd) & " - DEVICE IS BEING REMOVED FROM THE SYSTEM.")
            Else
                ' When no root device is found, the warning is logged only if the network still
                ' has an existing root entry for the node.
                If mvarAPI.MyNetwork.ZWRoot(NR) IsNot Nothing AndAlso mvarAPI.MyNetwork.ZWRoot(NR).Exists Then LogWarning("Device Reset Locally Notification received for node " & NR.ToString & " - NODE IS BEING REMOVED FROM THE SYSTEM.")
            End If
            Try
                If ValidNode(NR) Then
                    If mvarAPI.LocalRoot(CInt(NR)) IsNot Nothing Then
                        Dim w As RFNSObject = New RFNSObject(mvarAPI.MyNetwork, mvarAPI)
                        Thread.Sleep(3000)
                        w.RemoveFailedNode(NR)
                        Dim stwRFNS As New Stopwatch
                        Dim RFNSStatus As String = ""
                        stwRFNS.Start()
                        ' Polls every 20 ms and logs each status text once when it changes, until
                        ' the removal object reports Complete or Error_Abort or becomes Nothing.
                        Do
                            DoWait(20)
                            If w IsNot Nothing Then
                                If Not RFNSStatus = w.Status Then
                                    RFNSStatus = w.Status
                                    LogInfo(RFNSStatus)
                                End If
                            End If
                        Loop Until w Is Nothing OrElse w.Complete OrElse w.Error_Abort
                        If w Is Nothing Then
                            LogInfo("DEVICE RESET LOCALLY: Node removal process object is nothing - node removal likely failed. (Node " & NR.ToString & ")")
                        Else
                            ' Error_Abort is checked before Complete, so an object reporting both
                            ' is logged as failed.
                            If w.Error_Abort Then
                                LogInfo("DEVICE RESET LOCALLY: Node removal process reported an abnormal ending - node removal failed. (Node " & NR.ToString & ")")
                            ElseIf w.Complete Then
                                LogInfo("DEVICE RESET LOCALLY: Node removal process completed. (Node " & NR.ToString & ")")
                            Else
                                LogInfo("DEVICE RESET LOCALLY: Node removal process ended with an abnormal condition - node removal likely failed. (Node " & NR.ToString & ")")
                            End If
                        End If
                        ' The local root entry is replaced whatever the removal outcome was, so
                        ' the node is marked as not existing from then on.
                        mvarAPI.LocalRoot(CInt(NR)) = New clsZWaveRoot_3dot0(NR, mvarAPI.MyNetwork.HomeIDRaw)
                        mvarAPI.LocalRoot(CInt(NR)).Exists = False
                        If mvarAPI.MyNetwork IsNot Nothing Then mvarAPI.MyNetwork.NodeRemovedCheckData(NR)
                    End If
                End If
            Catch ex As Exception
                LogError("Exception removing node " & NR.ToString & " from the system after DEVICE RESET LOCALLY - please remove the node using the UI.  Ex=" & ex.Message)
            End Try
        Catch ex As Exception
            ' Errors inside the inner try are logged there, so this message is logged only for
            ' failures before removal starts.
            LogError("Exception removing node " & NR.ToString & " from the system after DEVICE RESET LOCALLY - please remove the node using the UI.  Ex=" & ex.Message)
        End Try
    End Sub
End Class

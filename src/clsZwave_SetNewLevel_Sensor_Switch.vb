#Region "Imports"
Imports System.Threading
Imports HomeSeerAPI
Imports Scheduler
Imports ZWaveLib
Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses
#End Region

Partial Friend Class clsZwave

#Region "Command Classes Handling"

#Region "Command Class Support"

#Region "SENSOR ALARM"
    ''' <summary>
    ''' Turns a sensor alarm report into a device value and status. A rejected frame, a failed
    ''' parse or an unlisted severity marks the device invalid, but a missing sibling device
    ''' only logs.
    ''' </summary>
    Private Sub Set_New_Level_Real_CC_SENSOR_ALARM(ByRef SLD As SetLevelData, ByRef dvChild As clsZWaveDevice, _
                                           ByRef dvParent As clsZWaveDevice)
        Dim fError As Boolean = False
        Dim severity As Integer
        Dim alarmLevel As Integer
        Dim alarmType As ZW_ConstantsEnums.ZW_SENSOR_ALARM_TYPES = Nothing
        Try
            fError = False

            If SLD.Frame Is Nothing Then
                fError = True
            Else
                If SLD.Frame.Length < 4 Then
                    fError = True
                Else
                    ' The frame is parsed only when it has at least 4 bytes and begins with
                    ' 156 followed by 2. Any other frame marks the device invalid without
                    ' calling the report parser.
                    If (SLD.Frame(0) = 156) AndAlso (SLD.Frame(1) = 2) Then
                    Else
                        fError = True
                    End If
                End If
            End If

            If Not fError Then
                Dim AlarmState As String = ""
                If ZWApplication.Handle_SensorAlarm_Report(SLD.Frame, alarmType, severity, alarmLevel) Then
                    ' good
                    AlarmState = Get_Alarm_Sensor_Type_String(alarmType, Nothing)

                    ' When the alarm type byte of the report differs from this child's type,
                    ' the report is handled by the child of the same node, class and instance
                    ' that has that type. SLD and dvChild are ByRef, so the caller also sees
                    ' the device it was redirected to.
                    If Not SLD.Frame(3) = dvChild.ZWData.ccs_Type Then
                        Dim dvAlt As clsZWaveDevice = Nothing
                        Dim nid As Byte = SLD.zd.Node_ID
                        If InvalidNode(nid) Then
                            LogError(
                                "Alarm Sensor Report for type " & AlarmState &
                                " received, but the corresponding device Node ID cannot be found. (1)")
                            If gDebugLog Then LogDebugSNL("Set_New_Level FINISHING(G-1) " & SLD.ccType.ToString)
                            ' These early returns only log; they skip the invalid-value
                            ' marking below, so the device state is left untouched.
                            Return
                        End If
                        dvAlt = Nothing
                        Try
                            dvAlt = Find_Associated_Device_by_ccType_Type(nid, Types.COMMAND_CLASS_SENSOR_ALARM,
                                                                          SLD.Instance, SLD.Frame(3))
                        Catch ex As Exception
                            dvAlt = Nothing
                        End Try
                        If dvAlt Is Nothing Then
                            LogError(
                                "Alarm Sensor Report for type " & AlarmState &
                                " received, but the corresponding device Node ID cannot be found. (2)")
                            If gDebugLog Then LogDebugSNL("Set_New_Level FINISHING(G-2) " & SLD.ccType.ToString)
                            Return
                        End If
                        SLD.zd = dvAlt
                        dvChild = dvAlt
                    Else
                    End If

                    If String.IsNullOrEmpty(AlarmState) Then AlarmState = "Z-Wave (Unknown) Alarm Sensor"
                    If alarmType = ZW_ConstantsEnums.ZW_SENSOR_ALARM_TYPES.GENERAL_PURPOSE_ALARM Then
                    End If

                    ' Severity mapping: 0 stores 0 as NO ALARM, 100 and 255 both store 255 as
                    ' IN ALARM, and 1 to 99 store the raw number as a percentage. For example,
                    ' severity 100 stores 255 with "IN ALARM (100)" and severity 40 stores 40
                    ' with "IN ALARM, SEVERITY=40%". Any other value makes the device invalid.
                    Select Case severity
                        Case 0
                            UpdateValueMarkChange(dvChild, 0, "NO ALARM (" & severity.ToString & ")")
                            ResetPoll(dvChild)
                        Case 255, 100
                            UpdateValueMarkChange(dvChild, 255, "IN ALARM (" & severity.ToString & ")")
                            ResetPoll(dvChild)
                        Case 1 To 99
                            UpdateValueMarkChange(dvChild, severity, "IN ALARM, SEVERITY=" & severity.ToString & "%")
                            ResetPoll(dvChild)
                        Case Else
                            fError = True
                    End Select
                Else
                    fError = True
                End If
            End If

            ' Because of the flag check, a repeated invalid report on an already flagged
            ' device is neither logged nor marked again.
            If fError Then
                If Not DeviceInvalidValue(dvChild.dvRef) Then
                    If OKToLog(dvChild) Then LogDevice(dvChild, "INVALID VALUE", "#000080", "#FF0000")
                    SetDeviceInvalidValue(dvChild.dvRef)
                End If
            End If
            If gDebugLog Then LogDebugSNL("Set_New_Level FINISHING(G) " & SLD.ccType.ToString)
        Catch ex As ThreadAbortException
        Catch ex As Exception
            Dim sMsg As String = "Set_New_Level (SENSOR ALARM) Exception: " & ex.Message
            LogError(sMsg)
            LogDebugSNL(sMsg)
        End Try
    End Sub
#End Region


#Region "SENSOR BINARY"
    Private Sub Set_New_Level_Real_CC_SENSOR_BINARY(ByRef SLD As SetLevelData, ByRef dvChild As clsZWaveDevice, _
                                            ByRef dvParent As clsZWaveDevice)
        Dim fError As Boolean = False

        ' Sensor Binary Report
        ' - V1!, V2
        'Message format:
        ' Size   Description                       Field Name     Value(HEX)
        ' 1         Command Class                   COMMAND_CLASS   0x30
        ' 1         Command                             REPORT      0x03
        ' 1          Sensor Value                   Sensor Value    0x00/FF
        ' (2         Sensor type                                    0x01 - Entry control
        ' (3        reserved

        Dim ccver As Byte = Nothing
        Try
            Dim SensorVal As Byte = Nothing
            Dim SensorType As Byte = Nothing

            If Not dvChild Is Nothing Then
                If Not dvChild.ZWData Is Nothing Then
                    If dvChild.ZWData.CommandClass = Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SENSOR_BINARY Then
                        ccver = dvChild.ZWData.CommandClass_Version
                    End If
                End If
            End If
            ' The parent's version is used only when the child did not provide one, for
            ' example when the child is not a binary sensor device.
            If Not dvParent Is Nothing AndAlso ccver = 0 Then
                If Not dvParent.ZWData Is Nothing Then
                    If dvParent.ZWData.CommandClass = Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SENSOR_BINARY Then
                        ccver = dvParent.ZWData.CommandClass_Version
                    End If
                End If
            End If

            If Not SLD.Frame Is Nothing AndAlso SLD.Frame.Length > 2 Then
                SensorVal = SLD.Frame(2)
            Else
                fError = True
            End If

            ' The sensor type byte is read only for version 2 or later.
            If ccver > 1 AndAlso Not fError Then
                If SLD.Frame.Length > 3 Then
                    SensorType = SLD.Frame(3)
                End If
            End If

            ' Actually, for COMMAND_CLASS_SENSOR_BINARY Reports, 0x00 is OFF
            ' and 0xFF is ON

            Select Case SensorVal
                Case 0, 255
                    ' expected values
                Case Else
                    If dvChild.ZWData.CCBasic Then
                        SensorVal = 255
                    End If
            End Select

            If Not fError AndAlso SensorVal = 0 Then
                ' not present, alarm cleared:
                UpdateValueMarkChange(dvChild, 0, "Off/Closed/No Motion")

                ' mark the change with a time stamp, record last change
                ' before updating the level
                ResetPoll(dvChild)
            ElseIf Not fError AndAlso SensorVal = 255 Then
                ' Present, Alarm is ON!
                UpdateValueMarkChange(dvChild, 255, "On/Open/Motion")

                ' mark the change with a time stamp, record last change
                ' before updating the level
                ResetPoll(dvChild)
            Else
                If Not DeviceInvalidValue(dvChild.dvRef) Then
                    If OKToLog(dvChild) Then LogDevice(dvChild, "INVALID VALUE", "#000080", "#FF0000")
                    SetDeviceInvalidValue(dvChild.dvRef)
                End If
            End If

            If gDebugLog Then LogDebugSNL("Set_New_Level FINISHING(K) " & SLD.ccType.ToString)

        Catch ex As ThreadAbortException
        Catch ex As Exception
            Dim sMsg As String = "Set_New_Level (SENSOR BINARY) Exception: " & ex.Message
            LogError(sMsg)
            LogDebugSNL(sMsg)
        End Try
    End Sub
#End Region

#Region "SENSOR MULTILEVEL"
    Private Sub Set_New_Level_Real_CC_SENSOR_MULTILEVEL(ByRef SLD As SetLevelData, ByRef dvChild As clsZWaveDevice, _
                                            ByRef dvParent As clsZWaveDevice)
        Dim fError As Boolean = False
        Dim fOkay As Boolean = False
        Try
            'class com.zensys.zwavecc.cc.sensor.MultilevelReport extends MultilevelSensorCommandClass
            ' input: type, value, scale, precision, size, src
            Dim dvTPN As String = ""

            ' Message Format:
            ' Size      Description                                                Field Name         Value(HEX)
            ' 1         Command Class                                           COMMAND_CLASS             0x31
            ' 1         Command                                                        REPORT                 0x05
            ' 1          Sensor Type                                          Sensor Type   0xXX
            ' 1         2 bits for Precision(see next line)
            ' 			  3 bits for Scale(see next line)
            ' 			  3 bits for Size(see next line)                         Sensor Value Info
            ' 2 or 4  Sensor Value defined by Precision/Scale/Size Sensor Value    0xXX/XX
            ' If Report is succesffully filled with all the information and send out, controlled node will set Return Flag in transmit complete field in Application Command Handler: Return Flag = Sensor Value Field.

            fError = False

            Dim gsV As Double
            Dim gsP As Byte
            Dim gsT As ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type
            ' A null frame, or one of 2 bytes or fewer, jumps straight to CheckError and marks
            ' the device invalid.
            If Not SLD.Frame Is Nothing AndAlso SLD.Frame.Length > 2 Then
            Else
                fError = True
                GoTo CheckError
            End If

            'If the HSM-100 has Bad firmware  and we asked it "What is your temperature scale?
            ' and the Actual temperature scale is Celcius, it returns "degrees Fahrenheit".
            ' Then, when we ask it for the Actual temperature scale is Celcius, it returns "degrees 
            ' Fahrenheit" because that is the "Configuration" we set.
            ' Phony Sensor Type "2", Configuration Scale "A", temperature reading 21.0 C =
            ' from actual device: 31 05 22 2A 82 0D 8A
            ' we need to check for it and return "degrees Celcius" if the node was set to 
            ' "Celcius" because we want the Home Automation System to think it is Celcius 
            ' so we can still Change Events, etc.
            ' based on changes in temperature in Celcius

            '  means type 0x22, Precision 0, Scale 1, Size 2; value is 0x2A82 in F=21.3 deg C

            If IsHSM100(dvChild) AndAlso dvChild.ZWData.ccs_Type = 2 Then
                ' For an HSM100 child of type 2, the third frame byte is used directly as a
                ' motion state: 0 means No Motion and anything else means Motion. The generic
                ' multilevel parser is not called on this path.
                Try
                    gsV = SLD.Frame(2)
                Catch ex As Exception
                    fError = True
                End Try
                ' This is a phony sensor type used for a motion sensor
                If (gsV = 0) Then
                    dvTPN = "No Motion"
                Else
                    dvTPN = "Motion"
                End If
            Else
                ' regular handling:
                If IsHSM100(dvChild) Then
                    ' check for bad bytes
                    Fix_Bad_3_dot_5_HSM100(SLD.Frame)
                End If
                ' The HSM100 frame repair above must run before this parse. The parse fills in
                ' the value, scale, scale text and sensor type that everything below relies
                ' on.
                If Handle_Sensor_Multilevel_Report(SLD.Frame, gsV, gsP, dvTPN, gsT) Then
                    ' The sensor type in the frame does not match this child, so the child for
                    ' that type under the same node and instance is used instead. Only dvChild
                    ' is replaced here, and it is ByRef, so the caller receives the new
                    ' device.
                    If Not dvChild.ZWData.ccs_Type = Convert.ToByte(gsT) Then
                        ' hmm, somthings wrong; the ccs_Type and the frame's ccs_Type 
                        ' do not match.
                        ' execute fallback plan and try to find the correct device Child 
                        ' (there should be one or more children devices)
                        Dim dvAlt As clsZWaveDevice = Nothing
                        Dim nid As Byte = SLD.zd.Node_ID
                        If InvalidNode(nid) Then
                            LogError(
                                "(1) Sensor Multilevel Report for type " & gsT.ToString &
                                " received, but the corresponding device Node ID cannot be found. (1)")
                            If gDebugLog Then LogDebugSNL("Set_New_Level FINISHING(L-1) " & SLD.ccType.ToString)
                            Return
                        End If
                        dvAlt = Nothing
                        Try
                            dvAlt = Find_Associated_Device_by_ccType_Type(nid, Types.COMMAND_CLASS_SENSOR_MULTILEVEL,
                                                                          SLD.Instance, Convert.ToInt32(gsT))
                        Catch ex As Exception
                            dvAlt = Nothing
                        End Try
                        If dvAlt Is Nothing Then
                            LogError(
                                "(2) Sensor Multilevel Report for type " & gsT.ToString &
                                " received, but the corresponding device Node ID cannot be found.(2)" & " Node/Instance=" &
                                nid.ToString & "/" & SLD.Instance.ToString)
                            If gDebugLog Then LogDebugSNL("Set_New_Level FINISHING(L-2) " & SLD.ccType.ToString)
                            Return
                        End If
                        dvChild = dvAlt
                    End If
                    ' fOkay is reused here to record a scale change. On the first report, or
                    ' when the scale differs from the stored one, the value/status pairs are
                    ' cleared and rebuilt so pairs from the old scale do not remain. Failures
                    ' in either step are ignored and the value is still updated.
                    fOkay = False
                    dvChild.ZWData.ScaleText = dvTPN
                    If Not dvChild.ZWData.ccs_Scale = gsP Then
                        fOkay = True
                    End If
                    dvChild.ZWData.ccs_Scale = gsP
                    If (Not dvChild.ZWData.ScaleSet) Or fOkay Then
                        dvChild.ZWData.ScaleSet = True
                        Try
                            ' gets rid of values set earlier if a scale change
                            hs.DeviceVSP_ClearAll(dvChild.dvRef, True)
                        Catch ex As Exception

                        End Try

                        Try
                            Devices_92_VSVG_Pairs(dvChild)
                            ' Set the ZWScale decriptor here 
                        Catch ex As Exception

                        End Try
                    End If
                Else
                    fError = True
                End If
            End If
            If Not fError Then
                ' If the HS system is set to Fahrenheit and the Z-Wave device is in Celcius
                ' convert Celcius to Fahrenheit
                ' or, if HS is in Celcius and Z-Wave device is in Fahrenheit
                ' convert Fahrenheit to Celcius
                Select Case gsT
                    Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Air_Temperature, _
                        ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Dew_Point, _
                        ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Water_Temperature, _
                        ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Soil_Temperature, _
                        ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Target_Temperature
                        ' Conversion applies only to the five temperature types, and only when
                        ' the scale text is exactly "c" or "f" after trimming and lowercasing.
                        ' For example, 21.0 with scale "C" while the controller uses
                        ' Fahrenheit becomes 69.8. Any other scale text leaves the value
                        ' unconverted.
                        If gGlobalTempScaleF And dvTPN.Trim.ToLower = "c" Then
                            ' HS at Fahrenheit setting but the device is set as celcius
                            gsV = Convert_C_to_F(gsV, dvTPN)
                        ElseIf Not gGlobalTempScaleF And dvTPN.Trim.ToLower = "f" Then
                            ' HS set to Celcius but the device is in Fahrenheit
                            gsV = Convert_F_to_C(gsV, dvTPN)
                        End If
                    Case Else
                        ' do nothing different
                End Select
                ' set Scale string for HS
                Try
                    If Not StringIsNullOrEmpty(dvTPN) Then
                        If Not dvChild.HSDV Is Nothing Then
                            dvChild.HSDV().ScaleText(hs) = dvTPN
                        End If
                    End If
                Catch Ex As Exception
                    LogDebugSNL("Exception setting ScaleText for " & DeviceName(dvChild) & " to " & dvTPN & ": " & Ex.Message)
                End Try
                fOkay = True
                UpdateValueMarkChange(dvChild, gsV, gsV.ToString & " (" & dvTPN & ")")

                If gsT = ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Time Then
                    ' Devices marked with a device type:
                    '   (ZWaveBasedDeviceType = "Clock")
                    'have their device strings set to a more 
                    'human-readable/HS3-standard time string 
                    'format (similar to X10 timers)
                    Dim fFail As Boolean = False
                    Dim o As System.TimeSpan
                    Try
                        ' For the Time type the value is taken as whole seconds; for example,
                        ' 3725 becomes 1 hour 2 minutes 5 seconds. CInt rounds fractions and
                        ' throws for values beyond the Int32 range, and in that case the
                        ' device string is cleared instead.
                        o = New System.TimeSpan(0, 0, CInt(gsV))
                    Catch ex As Exception
                        fFail = True
                    End Try
                    If Not fFail Then
                        Try
                            hs.SetDeviceString(dvChild.dvRef, FormatTimeSpan(o, True, True, False), True)
                        Catch ex As Exception
                        End Try
                    Else
                        Try
                            hs.SetDeviceString(dvChild.dvRef, "", False)
                        Catch ex As Exception
                        End Try
                    End If
                End If

                ' The poll reset happens only after a value has been accepted. Invalid reports
                ' leave the poll state unchanged.
                ResetPoll(dvChild)
            End If

' The early jump for a short frame lands here, so dvChild must already be set when this label is
' reached.
CheckError:
            If fError Then
                If Not DeviceInvalidValue(dvChild.dvRef) Then
                    If OKToLog(dvChild) Then LogDevice(dvChild, "INVALID VALUE", "#000080", "#FF0000")
                    SetDeviceInvalidValue(dvChild.dvRef)
                End If
            End If
            If gDebugLog Then LogDebugSNL("Set_New_Level FINISHING(L) " & SLD.ccType.ToString)
        Catch ex As ThreadAbortException
        Catch ex As Exception
            Dim sMsg As String = "Set_New_Level (SENSOR MULTILEVEL) Exception: " & ex.Message
            LogError(sMsg)
            LogDebugSNL(sMsg)
        End Try
    End Sub
#End Region

#Region "SWITCH BINARY"
    Private Sub Set_New_Level_Real_CC_SWITCH_BINARY(ByRef SLD As SetLevelData, ByRef dvChild As clsZWaveDevice, _
                                            ByRef dvParent As clsZWaveDevice)
        Dim fError As Boolean = False
        Try
            Dim CC_Val As Byte = Nothing

            If Not SLD.Frame Is Nothing AndAlso SLD.Frame.Length > 2 Then
                ' Only response (1) and report (3) commands are processed for the binary
                ' switch class, and only report (3) for the toggle class. Any other command or
                ' class returns silently without marking the device invalid.
                Select Case SLD.ccType
                    Case Types.COMMAND_CLASS_SWITCH_BINARY
                        If SLD.Frame(1) = 1 Or SLD.Frame(1) = 3 Then
                            ' valid report
                            CC_Val = SLD.Frame(2)
                        Else
                            Return  ' Report should show 0x01 or 0x03 (1 for a response; 3 for a report)
                        End If
                    Case Types.COMMAND_CLASS_SWITCH_TOGGLE_BINARY
                        If SLD.Frame(1) = 3 Then
                            CC_Val = SLD.Frame(2)
                        Else
                            Return ' Report should show 0x03 for a report
                        End If
                    Case Else
                        Return
                End Select
            Else
                Try
                    If MyNetwork.gLogZWPollErrors Then LogWarning("Probable Invalid (BINARY) Frame Received from Node " & dvChild.Node_ID.ToString & " = " & ZWaveAPI.Debug_Frame(SLD.Frame))
                    If gDebugLog Then LogDebugSNL("Probable Invalid (BINARY) Frame Received from Node " & dvChild.Node_ID.ToString & " = " & ZWaveAPI.Debug_Frame(SLD.Frame))
                Catch ex As Exception
                End Try
                fError = True
            End If

            If fError Then
                ' nothing
            Else
                If gDebugLog Then LogDebugSNL("Set_New_Level_Real_SWITCH_BINARY: for " & DeviceName(dvChild.dvRef) & " TO " & CC_Val.ToString)
                ' The same byte means different things per device. For the leak device, 255 is
                ' OPEN and 0 is CLOSED. For the valve the mapping is reversed: 0 is OPEN and
                ' 255 is CLOSED. Both store the raw byte.
                If IsLeakGopher(dvChild) Then
                    If CC_Val = 255 Then
                        UpdateValueMarkChange(dvChild, CC_Val, "OPEN (" & CC_Val.ToString & ")")
                        ResetPoll(dvChild)
                    ElseIf CC_Val = 0 Then
                        UpdateValueMarkChange(dvChild, CC_Val, "CLOSED (" & CC_Val.ToString & ")")
                        ResetPoll(dvChild)
                    Else
                        fError = True
                    End If
                ElseIf IsFortrezZValve_Any(dvChild) Then
                    If CC_Val = 0 Then
                        ' valve open:
                        UpdateValueMarkChange(dvChild, CC_Val, "OPEN (" & CC_Val.ToString & ")")
                        ResetPoll(dvChild)
                    ElseIf CC_Val = 255 Then
                        ' valve closed:
                        UpdateValueMarkChange(dvChild, CC_Val, "CLOSED (" & CC_Val.ToString & ")")
                        ResetPoll(dvChild)
                    Else
                        fError = True
                    End If
                Else
                    ' On a generic switch, 255 and 1 to 99 are all stored as 255 "ON". Values
                    ' from 100 to 254 are invalid.
                    If CC_Val = 255 OrElse (CC_Val > 0 And CC_Val < 100) Then
                        UpdateValueMarkChange(dvChild, 255, "ON")
                        ResetPoll(dvChild)
                    ElseIf CC_Val = 0 Then
                        ' mark the change with a time stamp, record last change
                        ' before updating the level
                        ResetPoll(dvChild)
                        UpdateValueMarkChange(dvChild, 0, "OFF")
                    Else
                        fError = True
                        LogDebugSNL("Set_New_Level_Real_SWITCH_BINARY:  ELSE FALL-THROUGH")
                    End If
                End If
            End If

            If fError Then
                If Not DeviceInvalidValue(dvChild.dvRef) Then
                    If OKToLog(dvChild) Then LogDevice(dvChild, "INVALID VALUE", "#000080", "#FF0000")
                    SetDeviceInvalidValue(dvChild.dvRef)
                End If
            End If
            LogDebugSNL("Set_New_Level_SWITCH_BINARY FINISHING(H) " & SLD.ccType.ToString)
        Catch ex As Exception
            LogError("Set_New_Level (SWITCH BINARY) Exception: " & ex.Message)
        End Try
    End Sub
#End Region

#Region "SWITCH MULTILEVEL"
    Private Sub Set_New_Level_Real_CC_SWITCH_MULTILEVEL(ByRef SLD As SetLevelData, ByRef dvChild As clsZWaveDevice, _
                                            ByRef dvParent As clsZWaveDevice)
        Dim fError As Boolean = False
        Try
            Dim CC_Val As Byte

            If Not SLD.Frame Is Nothing AndAlso SLD.Frame.Length > 2 Then
                Select Case SLD.ccType
                    Case Types.COMMAND_CLASS_SWITCH_MULTILEVEL
                        ' good
                        If SLD.Frame(1) = 1 Or SLD.Frame(1) = 3 Then
                            ' valid report
                            CC_Val = SLD.Frame(2)
                        Else
                            Return ' Report should show 0x01 or 0x03 (1 for a response; 3 for a report)
                        End If
                    Case Types.COMMAND_CLASS_SWITCH_TOGGLE_MULTILEVEL
                        If SLD.Frame(1) = 3 Then
                            CC_Val = SLD.Frame(2)
                        Else
                            Return ' Report should show 0x03 for a report
                        End If
                    Case Else
                        Return
                End Select
            Else
                Try
                    If MyNetwork.gLogZWPollErrors Then LogWarning("Probable Invalid (MULTILEVEL) Frame Received from Node " & dvChild.Node_ID.ToString & " = " & ZWaveAPI.Debug_Frame(SLD.Frame))
                    If gDebugLog Then LogDebugSNL("Probable Invalid (MULTILEVEL) Frame Received from Node " & dvChild.Node_ID.ToString & " = " & ZWaveAPI.Debug_Frame(SLD.Frame))
                Catch ex As Exception
                End Try
                fError = True
            End If

            If fError Then
                ' nothing
            Else
                If gDebugLog Then LogDebugSNL("Set_New_Level_Real_SWITCH_MULTILEVEL: for " & DeviceName(dvChild.dvRef) & " TO " & CC_Val.ToString)
                ' Siren bands on the raw value: 1 to 33 is STROBE, 34 to 66 is SIREN, 67 to 99
                ' and 255 are SIREN and STROBE, and 0 is OFF. Values from 100 to 254 are
                ' invalid. The raw byte is stored in every case.
                If IsFortrezZSiren(dvChild) Then
                    ' Fortrez HSMZ
                    ' Siren = 34 to 66
                    ' Strobe = 1 to 33
                    ' Siren & Strobe = 67 to 99

                    ' (withZ-Wave Lib 2.1.53633.0)
                    ' Set(0), Turn OFF 1
                    If CC_Val = 0 Then
                        UpdateValueMarkChange(dvChild, CC_Val, "OFF (" & CC_Val.ToString & ")")
                        ResetPoll(dvChild)
                        ' Set(255), Full Open/On 1
                    ElseIf CC_Val = 255 Then
                        UpdateValueMarkChange(dvChild, CC_Val, "SIREN and STROBE (" & CC_Val.ToString & ")")
                        ResetPoll(dvChild)
                        ' Set(1..33), Move To 1 Percent 1 Percent (Actually I am guessing here about the exact percent of its actual range
                    ElseIf CC_Val >= 1 And CC_Val <= 33 Then
                        ' value 1 to 33 is "STROBE" value
                        UpdateValueMarkChange(dvChild, CC_Val, "STROBE (" & CC_Val.ToString & ")")
                        ResetPoll(dvChild)
                        ' Set(34..66), Move To 34 Percent 34 Percent
                    ElseIf CC_Val >= 34 And CC_Val <= 66 Then
                        UpdateValueMarkChange(dvChild, CC_Val, "SIREN (" & CC_Val.ToString & ")")
                        ResetPoll(dvChild)
                        ' Set(67..99), Move To 67 Percent 67 Percent
                    ElseIf CC_Val >= 67 And CC_Val <= 99 Then
                        UpdateValueMarkChange(dvChild, CC_Val, "SIREN and STROBE (" & CC_Val.ToString & ")")
                        ResetPoll(dvChild)
                    Else
                        fError = True
                    End If
                Else
                    'receives (Version 1 and Version 2), 0x00 is OFF, 0x01~0x63 is ON 1%~99%, 0x64/0x255 is ON. So a dimmer will create an event each 4 seconds when you press the bright/dim button for a while.(0.2 seconds 0xFF frame, 3.8 seconds 0x64 frame or vice versa)
                    'so 99, 100 and 255 are all ON Values
                    If CC_Val = 99 Or CC_Val = 100 Or CC_Val = 255 Then
                        UpdateValueMarkChange(dvChild, 99, "ON")
                        ResetPoll(dvChild)
                    ElseIf CC_Val = 0 Then
                        ' mark the change with a time stamp, record last change
                        ' before updating the level
                        ResetPoll(dvChild)
                        UpdateValueMarkChange(dvChild, 0, "OFF")
                    ElseIf CC_Val > 0 And CC_Val < 99 Then
                        Dim sV As String = ""
                        Dim sVSP As String = ""
                        Try
                            sVSP = hs.DeviceVSP_GetStatus(dvChild.dvRef, CC_Val, ePairStatusControl.Status)
                            ' A null result is turned into an empty string so that Trim below
                            ' can run. An exception from either lookup falls back to the
                            ' default text.
                            If sVSP Is Nothing Then
                                sVSP = ""
                            End If
                            If String.IsNullOrEmpty(sVSP.Trim) Then
                                sVSP = hs.DeviceVSP_GetStatus(dvChild.dvRef, CC_Val, ePairStatusControl.Both)
                                If sVSP Is Nothing Then
                                    sVSP = ""
                                End If
                            End If
                        Catch ex As Exception
                            sVSP = ""
                        End Try
                        If String.IsNullOrEmpty(sVSP.Trim) Then
                            sV = "DIM " & CC_Val.ToString & "%"
                        Else
                            sV = sVSP
                        End If
                        UpdateValueMarkChange(dvChild, CC_Val, sV)
                        ResetPoll(dvChild)
                    ElseIf CC_Val = 254 AndAlso dvChild.ZWData.CommandClass_Version > 2 AndAlso dvChild.ZWData.CommandClass_Version < 255 Then
                        ' Then SwitchMultilevelReport of 254.
                        ' Weird: (3 In Zwave Line, cc=38=hex 26 for board v2.0.B1)
                        ' should only be on specific
                        ' multi-level device Command Classes...
                        UpdateValueMarkChange(dvChild, CC_Val, "Unknown State/Position", "", "#FF0000")
                        ResetPoll(dvChild)
                    Else
                        fError = True
                        If gDebugLog Then LogDebugSNL("Set_New_Level_Real_SWITCH_MULTILEVEL:  ELSE FALL-THROUGH")
                    End If
                End If
            End If

            If fError Then
                If Not DeviceInvalidValue(dvChild.dvRef) Then
                    If OKToLog(dvChild) Then LogDevice(dvChild, "INVALID VALUE", "#000080", "#FF0000")
                    SetDeviceInvalidValue(dvChild.dvRef)
                End If
            End If
            If gDebugLog Then LogDebugSNL("Set_New_Level_SWITCH_MULTILEVEL FINISHING(H) " & SLD.ccType.ToString)
        Catch ex As ThreadAbortException
        Catch ex As Exception
            Dim sMsg As String = "Set_New_Level (SWITCH MULTILEVEL) Exception: " & ex.Message
            LogError(sMsg)
            LogDebugSNL(sMsg)
        End Try
    End Sub
#End Region
#End Region

#End Region

End Class

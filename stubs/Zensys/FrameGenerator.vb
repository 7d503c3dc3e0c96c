' Stand-in for the Zensys Z-Wave library frame builders (Zensys.ZWave.FrameGenerator): each builds
' the command frame of a command class (class id, command id, parameters in the order of the
' Z-Wave command class specification), ready to be sent with ZW_SEND_DATA.
Namespace Zensys.ZWave

    Public NotInheritable Class FrameGenerator

        Private Sub New()
        End Sub

        ''' <summary>Class id, command id, then the given parameters; byte arrays are appended whole.</summary>
        Private Shared Function Frame(ByVal cc As Byte, ByVal cmd As Byte, ByVal ParamArray params As Object()) As Byte()
            Dim L As New System.Collections.Generic.List(Of Byte) From {cc, cmd}
            For Each p As Object In params
                If p Is Nothing Then Continue For
                If TypeOf p Is Byte() Then L.AddRange(DirectCast(p, Byte())) Else L.Add(Convert.ToByte(p))
            Next
            Return L.ToArray
        End Function

        ' Association (0x85)
        Public Shared Function Zw_AssociationSetFrame(ByVal groupingIdentifier As Byte, ByVal nodeIds As Byte()) As Byte()
            Return Frame(&H85, &H1, groupingIdentifier, nodeIds)
        End Function
        Public Shared Function Zw_AssociationGetFrame(ByVal groupingIdentifier As Byte) As Byte()
            Return Frame(&H85, &H2, groupingIdentifier)
        End Function

        ' Basic (0x20)
        Public Shared Function Zw_BasicSetFrame(ByVal value As Byte) As Byte()
            Return Frame(&H20, &H1, value)
        End Function
        Public Shared Function Zw_BasicGetFrame() As Byte()
            Return Frame(&H20, &H2)
        End Function
        Public Shared Function Zw_BasicReportFrame(ByVal value As Byte) As Byte()
            Return Frame(&H20, &H3, value)
        End Function

        ' Basic Window Covering (0x50): level byte, bit 6 = open (0) / close (1)
        Public Shared Function Zw_BasicWindowCoveringStartLevelChangeFrame(ByVal level As Byte) As Byte()
            Return Frame(&H50, &H1, level)
        End Function

        ' Battery (0x80)
        Public Shared Function Zw_BatteryGetFrame() As Byte()
            Return Frame(&H80, &H2)
        End Function

        ' Configuration (0x70): SET carries the size in bits 0-2 of the level byte
        Public Shared Function Zw_ConfigurationSetFrame(ByVal parameterNumber As Byte, ByVal size As Byte, ByVal value As Byte()) As Byte()
            ' The Default flag (bit 7 of the level byte) is always 0 here. Nothing checks that
            ' value holds size bytes, although the Z-Wave specification uses sizes 1, 2 and 4. For
            ' example, size 2 with value {&H01, &H2C} for parameter n gives 70 04 n 02 01 2C.
            Return Frame(&H70, &H4, parameterNumber, CByte(size And &H7), value)
        End Function
        Public Shared Function Zw_ConfigurationGetFrame(ByVal parameterNumber As Byte) As Byte()
            Return Frame(&H70, &H5, parameterNumber)
        End Function

        ' Door Lock (0x62)
        Public Shared Function Zw_DoorLockOperationSetFrame(ByVal doorLockMode As Byte) As Byte()
            Return Frame(&H62, &H1, doorLockMode)
        End Function
        Public Shared Function Zw_DoorLockOperationGetFrame() As Byte()
            Return Frame(&H62, &H2)
        End Function
        Public Shared Function Zw_DoorLockOperationReportFrame(ByVal doorLockMode As Byte, ByVal handlesMode As Byte, ByVal doorCondition As Byte, ByVal lockTimeoutMinutes As Byte, ByVal lockTimeoutSeconds As Byte) As Byte()
            Return Frame(&H62, &H3, doorLockMode, handlesMode, doorCondition, lockTimeoutMinutes, lockTimeoutSeconds)
        End Function

        ' Firmware Update Meta Data (0x7A)
        Public Shared Function Zw_FirmwareMdGetFrame() As Byte()
            Return Frame(&H7A, &H1)
        End Function

        ' Indicator (0x87)
        Public Shared Function Zw_IndicatorSetFrame(ByVal value As Byte) As Byte()
            Return Frame(&H87, &H1, value)
        End Function
        Public Shared Function Zw_IndicatorGetFrame() As Byte()
            Return Frame(&H87, &H2)
        End Function

        ' Irrigation (0x6B)
        Public Shared Function Zw_IrrigationSystemStatusGetFrame() As Byte()
            Return Frame(&H6B, &H3)
        End Function
        Public Shared Function Zw_IrrigationValveInfoGetFrame(ByVal master As Byte, ByVal valveId As Byte) As Byte()
            Return Frame(&H6B, &H8, CByte(master And &H1), valveId)
        End Function
        Public Shared Function Zw_IrrigationValveRunFrame(ByVal master As Byte, ByVal valveId As Byte, ByVal durationMsb As Byte, ByVal durationLsb As Byte) As Byte()
            Return Frame(&H6B, &HD, CByte(master And &H1), valveId, durationMsb, durationLsb)
        End Function

        ' Lock (0x76)
        Public Shared Function Zw_LockSetFrame(ByVal lockState As Byte) As Byte()
            Return Frame(&H76, &H1, lockState)
        End Function
        Public Shared Function Zw_LockGetFrame() As Byte()
            Return Frame(&H76, &H2)
        End Function

        ' Manufacturer Specific (0x72)
        Public Shared Function Zw_ManufacturerSpecificGetFrame() As Byte()
            Return Frame(&H72, &H4)
        End Function

        ' Meter (0x32), Meter Pulse (0x35)
        Public Shared Function Zw_MeterGetFrame() As Byte()
            Return Frame(&H32, &H1)
        End Function
        Public Shared Function Zw_MeterPulseGetFrame() As Byte()
            Return Frame(&H35, &H4)
        End Function

        ' Multi Instance (0x60)
        Public Shared Function Zw_MultiInstanceGetFrame(ByVal commandClass As Byte) As Byte()
            Return Frame(&H60, &H4, commandClass)
        End Function

        ' Security S0 (0x98)
        Public Shared Function Zw_SecurityCommandsSupportedGetFrame() As Byte()
            Return Frame(&H98, &H2)
        End Function
        Public Shared Function Zw_SecuritySchemeReportFrame(ByVal supportedSecuritySchemes As Byte) As Byte()
            Return Frame(&H98, &H5, supportedSecuritySchemes)
        End Function
        Public Shared Function Zw_NetworkKeySetFrame(ByVal networkKey As Byte()) As Byte()
            ' The key is appended at whatever length it has; nothing checks it against the 16
            ' bytes that S0 Network Key Set carries in the Z-Wave specification.
            Return Frame(&H98, &H6, networkKey)
        End Function
        Public Shared Function Zw_NetworkKeyVerifyFrame() As Byte()
            Return Frame(&H98, &H7)
        End Function
        Public Shared Function Zw_SecuritySchemeInheritFrame(ByVal supportedSecuritySchemes As Byte) As Byte()
            Return Frame(&H98, &H8, supportedSecuritySchemes)
        End Function
        Public Shared Function Zw_SecurityNonceGetFrame() As Byte()
            Return Frame(&H98, &H40)
        End Function
        Public Shared Function Zw_SecurityNonceReportFrame(ByVal nonce As Byte()) As Byte()
            ' The nonce is appended at any length; nothing checks it against the 8 bytes that S0
            ' defines for a nonce.
            Return Frame(&H98, &H80, nonce)
        End Function

        ' Node Naming and Location (0x77): char presentation (0 ASCII, 1 extended ASCII, 2 UTF-16), then up to 16 bytes
        Public Shared Function Zw_NodeNamingNodeNameSetFrame(ByVal charPresentation As Byte, ByVal name As Byte()) As Byte()
            Return Frame(&H77, &H1, CByte(charPresentation And &H7), First16(name))
        End Function
        Public Shared Function Zw_NodeNamingNodeNameGetFrame() As Byte()
            Return Frame(&H77, &H2)
        End Function
        Public Shared Function Zw_NodeNamingNodeLocationSetFrame(ByVal charPresentation As Byte, ByVal location As Byte()) As Byte()
            Return Frame(&H77, &H4, CByte(charPresentation And &H7), First16(location))
        End Function
        Public Shared Function Zw_NodeNamingNodeLocationGetFrame() As Byte()
            Return Frame(&H77, &H5)
        End Function
        Private Shared Function First16(ByVal b As Byte()) As Byte()
            If b Is Nothing Then Return New Byte() {}
            If b.Length <= 16 Then Return b
            Dim r(15) As Byte
            Array.Copy(b, r, 16)
            Return r
        End Function

        ' Protection (0x75)
        Public Shared Function Zw_ProtectionSetFrame(ByVal protectionState As Byte) As Byte()
            Return Frame(&H75, &H1, protectionState)
        End Function

        ' Scene Activation (0x2B), Scene Actuator Configuration (0x2C)
        Public Shared Function Zw_SceneActivationSetFrame(ByVal sceneId As Byte, ByVal dimmingDuration As Byte) As Byte()
            Return Frame(&H2B, &H1, sceneId, dimmingDuration)
        End Function
        Public Shared Function Zw_SceneActuatorConfGetFrame(ByVal sceneId As Byte) As Byte()
            Return Frame(&H2C, &H2, sceneId)
        End Function
        Public Shared Function Zw_SceneActuatorConfReportFrame(ByVal sceneId As Byte, ByVal level As Byte, ByVal dimmingDuration As Byte) As Byte()
            Return Frame(&H2C, &H3, sceneId, level, dimmingDuration)
        End Function

        ' Climate Control Schedule (0x46): schedule override
        Public Shared Function Zw_ScheduleOverrideSetFrame(ByVal overrideType As Byte, ByVal overrideState As Byte) As Byte()
            Return Frame(&H46, &H6, CByte(overrideType And &H3), overrideState)
        End Function
        Public Shared Function Zw_ScheduleOverrideGetFrame() As Byte()
            Return Frame(&H46, &H7)
        End Function

        ' Screen Meta Data (0x92)
        Public Shared Function Zw_ScreenMdGetFrame(ByVal numberOfReports As Byte, ByVal nodeId As Byte) As Byte()
            Return Frame(&H92, &H1, numberOfReports, nodeId)
        End Function

        ' Sensor Alarm (0x9C)
        Public Shared Function Zw_SensorAlarmGetFrame(ByVal sensorType As Byte) As Byte()
            Return Frame(&H9C, &H1, sensorType)
        End Function
        Public Shared Function Zw_SensorAlarmSupportedGetFrame() As Byte()
            Return Frame(&H9C, &H3)
        End Function

        ' Silence Alarm (0x9D): SENSOR_ALARM_SET mode, duration MSB/LSB, number of bit masks, bit masks
        Public Shared Function Zw_SensorAlarmSetFrame(ByVal mode As Byte, ByVal durationMsb As Byte, ByVal durationLsb As Byte, ByVal numberOfBitMasks As Byte, ByVal bitMasks As Byte()) As Byte()
            ' numberOfBitMasks is written as given; nothing derives it from the length of bitMasks
            ' or checks it against that length.
            Return Frame(&H9D, &H1, mode, durationMsb, durationLsb, numberOfBitMasks, bitMasks)
        End Function

        ' Sensor Binary (0x30)
        Public Shared Function Zw_SensorBinaryGetFrame() As Byte()
            Return Frame(&H30, &H2)
        End Function
        Public Shared Function Zw_SensorBinaryReportFrame(ByVal sensorValue As Byte) As Byte()
            Return Frame(&H30, &H3, sensorValue)
        End Function

        ' Switch All (0x27)
        Public Shared Function Zw_SwitchAllSetFrame(ByVal mode As Byte) As Byte()
            Return Frame(&H27, &H1, mode)
        End Function
        Public Shared Function Zw_SwitchAllGetFrame() As Byte()
            Return Frame(&H27, &H2)
        End Function
        Public Shared Function Zw_SwitchAllOnFrame() As Byte()
            Return Frame(&H27, &H4)
        End Function
        Public Shared Function Zw_SwitchAllOffFrame() As Byte()
            Return Frame(&H27, &H5)
        End Function

        ' Switch Binary (0x25), Switch Multilevel (0x26)
        Public Shared Function Zw_SwitchBinarySetFrame(ByVal value As Byte) As Byte()
            Return Frame(&H25, &H1, value)
        End Function
        Public Shared Function Zw_SwitchBinaryGetFrame() As Byte()
            Return Frame(&H25, &H2)
        End Function
        Public Shared Function Zw_SwitchMultilevelGetFrame() As Byte()
            Return Frame(&H26, &H2)
        End Function

        ' Thermostat Mode (0x40)
        Public Shared Function Zw_ThermostatModeSetFrame(ByVal mode As Byte) As Byte()
            Return Frame(&H40, &H1, CByte(mode And &H1F))
        End Function
        Public Shared Function Zw_ThermostatModeGetFrame() As Byte()
            Return Frame(&H40, &H2)
        End Function
        Public Shared Function Zw_ThermostatModeSupportedGetFrame() As Byte()
            Return Frame(&H40, &H4)
        End Function

        ' Thermostat Operating State (0x42)
        Public Shared Function Zw_ThermostatOperatingStateGetFrame() As Byte()
            Return Frame(&H42, &H2)
        End Function

        ' Thermostat Setpoint (0x43): SET type, precision/scale/size byte, value bytes
        Public Shared Function Zw_ThermostatSetpointSetFrame(ByVal setpointType As Byte, ByVal precisionScaleSize As Byte, ByVal value As Byte()) As Byte()
            ' precisionScaleSize is passed whole, and nothing checks the count of value bytes
            ' against its size field in bits 0-2.
            Return Frame(&H43, &H1, CByte(setpointType And &HF), precisionScaleSize, value)
        End Function
        Public Shared Function Zw_ThermostatSetpointGetFrame(ByVal setpointType As Byte) As Byte()
            Return Frame(&H43, &H2, CByte(setpointType And &HF))
        End Function
        Public Shared Function Zw_ThermostatSetpointSupportedGetFrame() As Byte()
            Return Frame(&H43, &H4)
        End Function

        ' Thermostat Fan Mode (0x44), Thermostat Fan State (0x45)
        Public Shared Function Zw_ThermostatFanModeSetFrame(ByVal fanMode As Byte) As Byte()
            Return Frame(&H44, &H1, CByte(fanMode And &HF))
        End Function
        Public Shared Function Zw_ThermostatFanModeGetFrame() As Byte()
            Return Frame(&H44, &H2)
        End Function
        Public Shared Function Zw_ThermostatFanModeSupportedGetFrame() As Byte()
            Return Frame(&H44, &H4)
        End Function
        Public Shared Function Zw_ThermostatFanStateGetFrame() As Byte()
            Return Frame(&H45, &H2)
        End Function

        ' Thermostat Setback (0x47)
        Public Shared Function Zw_ThermostatSetbackSetFrame(ByVal setbackType As Byte, ByVal setbackState As Byte) As Byte()
            Return Frame(&H47, &H1, CByte(setbackType And &H3), setbackState)
        End Function
        Public Shared Function Zw_ThermostatSetbackGetFrame() As Byte()
            Return Frame(&H47, &H2)
        End Function

        ' User Code (0x63)
        Public Shared Function Zw_UserCodeSetFrame(ByVal userIdentifier As Byte, ByVal userIdStatus As Byte, ByVal userCode As Byte()) As Byte()
            ' userCode is appended unchecked, although the Z-Wave specification asks for 4 to 10
            ' ASCII digits.
            Return Frame(&H63, &H1, userIdentifier, userIdStatus, userCode)
        End Function
        Public Shared Function Zw_UserCodeGetFrame(ByVal userIdentifier As Byte) As Byte()
            Return Frame(&H63, &H2, userIdentifier)
        End Function
        Public Shared Function Zw_UsersNumberGetFrame() As Byte()
            Return Frame(&H63, &H4)
        End Function

        ' Wake Up (0x84)
        Public Shared Function Zw_WakeUpIntervalGetFrame() As Byte()
            Return Frame(&H84, &H5)
        End Function
        Public Shared Function Zw_WakeUpNoMoreInformationFrame() As Byte()
            Return Frame(&H84, &H8)
        End Function

    End Class

End Namespace

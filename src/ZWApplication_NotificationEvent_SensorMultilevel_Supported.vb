' Decodes two Z-Wave "supported" reports, each a bitmask in which every set bit names one
' supported value, and turns each into an array of those values. The notification handler checks
' the report header and the notification type it expects, reads a bitmask length byte, and keeps
' only the event numbers defined for that type. The multilevel sensor handler reads every byte
' after its two-byte header as bitmask and keeps only the sensor types that parse to a known enum
' member. Both return Nothing rather than an empty array when the input is malformed, nothing
' qualifies or an exception is caught.
Imports HomeSeerAPI
Imports HSZWLib

Partial Class ZWApplication

    ''' <summary>
    ''' Command Class NOTIFICATION report handler
    ''' </summary>
    Friend Shared Function Handle_Notification_Event_Supported_Report(Notify_Type As ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE, bteIN() As Byte) As Byte()

        'format is: 0x71 0x02 (Notification Type) (Bitmask Length) Bitmask
        Dim lstBytes As New List(Of Byte)

        ' Header checks run in order, so the index reads in the later checks stay within the array
        ' once the length test has passed.
        If bteIN Is Nothing Then Return Nothing
        If bteIN.Length < 4 Then Return Nothing
        ' Byte 0 must be 113 (0x71) and byte 1 must be 2, matching the format described in the
        ' comment above.
        If Not (bteIN(0) = 113) Then Return Nothing    'NOTIFICATION COMMAND CLASS
        If Not bteIN(1) = 2 Then Return Nothing 'All notifications are SUPPORTED_REPORT

        ' The report's own type byte must equal the type the caller asked about, because the
        ' bitmask meaning depends on that type.
        If Not (bteIN(2)) = Notify_Type Then
            Util.LogError("Notification Events Supported by Notification Type " & _
                        Notify_Type.ToString & " do not match that notification type.", Nothing, "")
            Return Nothing
        End If

        ' Only the low five bits of byte 3 are the bitmask length, so at most 31 bitmask bytes are
        ' read, e.g. 0xE2 gives 2.
        Dim BitMaskCount As Integer = bteIN(3) And 31
        ' The header is 4 bytes, so a length of 2 needs at least 6 bytes in total; a shorter
        ' report is logged and dropped.
        If bteIN.Length < BitMaskCount + 4 Then
            Util.LogWarning("Notification Events Supported report received is short for notification type " & Notify_Type.ToString, Nothing, "")
            Return Nothing
        End If

        Try

            ' Event number taken from a bit's position across the whole bitmask.
            Dim lngBit As Integer
            Dim Report_Value As Byte

            '7.3.3.2.2 each bit position within a byte
            '7.3.3.2.3 each bitmask position within the Event_Notification_BitMask for the current notification type. 

            'for each byte in bitmask
            For index_bitMask As Integer = 4 To 3 + BitMaskCount

                'for each bit in the byte
                For index_Bit_byte As Integer = 0 To 7

                    'check if bitflag is set
                    If ((1 << index_Bit_byte) And bteIN(index_bitMask)) <> 0 Then
                        'if so, then figure out the notification type from byte # and bit#
                        lngBit = ((index_bitMask - 4) * 8) + (index_Bit_byte)
                        ' With at most 31 bytes the largest position is 30*8+7 = 247, which fits
                        ' in a byte; any failed conversion is turned into 0 and skipped below.
                        Try
                            Report_Value = Convert.ToByte(lngBit)
                        Catch ex As Exception
                            Report_Value = &H0
                        End Try

                        ' Position 0 (bit 0 of the first bitmask byte) is never reported. The GoTo
                        ' jumps to the inner Next and moves on to the next bit.
                        If lngBit = 0 OrElse Report_Value = &H0 Then
                            GoTo SkipBit
                        Else

                            ' Worked example: bitmask bytes 0x06, 0x01 set bits 1 and 2 of byte 4
                            ' and bit 0 of byte 5, giving event numbers 1, 2 and 8 before the type
                            ' filter.
                            Select Case Notify_Type

                                ' For this type the bits list notification types, not events, so
                                ' every set position is kept without an enum check.
                                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.First
                                    'Always returns list of all Notification Types Supported
                                    lstBytes.Add(Report_Value)

                                ' For each specific type, a position is kept only if it is a
                                ' defined value of that type's event enum. Types without a Case
                                ' here add nothing and end up returning Nothing.
                                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Access_Control
                                    If [Enum].IsDefined(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_ACCESS_CONTROL), Report_Value) Then
                                        lstBytes.Add(Report_Value)
                                    End If

                                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Appliance
                                    If [Enum].IsDefined(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_APPLIANCE), Report_Value) Then
                                        lstBytes.Add(Report_Value)
                                    End If

                                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Clock
                                    If [Enum].IsDefined(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_CLOCK), Report_Value) Then
                                        lstBytes.Add(Report_Value)
                                    End If

                                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.CO
                                    If [Enum].IsDefined(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_CO_ALARM), Report_Value) Then
                                        lstBytes.Add(Report_Value)
                                    End If

                                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.CO2
                                    If [Enum].IsDefined(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_CO2_ALARM), Report_Value) Then
                                        lstBytes.Add(Report_Value)
                                    End If

                                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Emergency
                                    If [Enum].IsDefined(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_EMERGENCY_ALARM), Report_Value) Then
                                        lstBytes.Add(Report_Value)
                                    End If

                                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Heat
                                    If [Enum].IsDefined(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_HEAT_ALARM), Report_Value) Then
                                        lstBytes.Add(Report_Value)
                                    End If

                                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Home_Health
                                    If [Enum].IsDefined(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_HOME_HEALTH), Report_Value) Then
                                        lstBytes.Add(Report_Value)
                                    End If

                                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Home_Security
                                    If [Enum].IsDefined(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_HOME_SECURITY), Report_Value) Then
                                        lstBytes.Add(Report_Value)
                                    End If

                                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Power_Management
                                    If [Enum].IsDefined(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_POWER_MANAGEMENT), Report_Value) Then
                                        lstBytes.Add(Report_Value)
                                    End If

                                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Smoke
                                    If [Enum].IsDefined(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_SMOKE_ALARM), Report_Value) Then
                                        lstBytes.Add(Report_Value)
                                    End If

                                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.System
                                    If [Enum].IsDefined(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_SYSTEM), Report_Value) Then
                                        lstBytes.Add(Report_Value)
                                    End If

                                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Water
                                    If [Enum].IsDefined(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_WATER_ALARM), Report_Value) Then
                                        lstBytes.Add(Report_Value)
                                    End If

                                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Siren
                                    If [Enum].IsDefined(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_SIREN), Report_Value) Then
                                        lstBytes.Add(Report_Value)
                                    End If

                                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Water_Valve
                                    If [Enum].IsDefined(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_WATER_VALVE), Report_Value) Then
                                        lstBytes.Add(Report_Value)
                                    End If

                                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Weather_Alarm
                                    If [Enum].IsDefined(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_WEATHER_ALARM), Report_Value) Then
                                        lstBytes.Add(Report_Value)
                                    End If

                                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Irrigation
                                    If [Enum].IsDefined(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_IRRIGATION), Report_Value) Then
                                        lstBytes.Add(Report_Value)
                                    End If

                                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Gas_Alarm
                                    If [Enum].IsDefined(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_GAS_ALARM), Report_Value) Then
                                        lstBytes.Add(Report_Value)
                                    End If

                                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Pest_Control
                                    If [Enum].IsDefined(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_PEST_CONTROL), Report_Value) Then
                                        lstBytes.Add(Report_Value)
                                    End If

                            End Select

                        End If
                    End If

' Target of the GoTo above; execution falls through to the inner loop's Next.
SkipBit:
                Next
            Next

            ' An empty list yields Nothing, so callers see no difference between "none supported"
            ' and a rejected report.
            If lstBytes.Count > 0 Then
                Return lstBytes.ToArray
            End If

        Catch ex As Exception

            ' Any exception inside the loop is logged at debug level and the partial list is
            ' thrown away.
            Util.LogDebug("Exception in Notification_Event_Supported_Report: " & ex.Message, Nothing, "")
            Return Nothing

        End Try

        ' Reached when the list is empty.
        Return Nothing

    End Function

    ''' <summary>
    ''' This function handles the SensorMultilevel_Supported_Report message and returns a numerical list by ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.
    ''' </summary>
    ''' <param name="bteIN">Byte array of a SensorMultilevel_Supported_Report message.</param>
    ''' <returns>Numerical list of sensor types or Nothing.</returns>
    ''' <remarks>Response to COMMAND_CLASS_SENSOR_MULTILEVEL command</remarks>
    Friend Shared Function Handle_SensorMultilevel_Supported_Report(bteIN() As Byte) As ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type()

        'Handles the SensorMultilevel_Supported_Report message and returns a List of ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type

        Dim SensorKind As ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type
        Dim sensor As Int32
        ' Collects each recognised sensor type in bit order.
        Dim lstSensors As New List(Of ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type)

        If bteIN Is Nothing Then Return Nothing
        ' At least one bitmask byte must follow the two header bytes.
        If bteIN.Length < 3 Then Return Nothing
        ' Byte 0 must be 49 (0x31) and byte 1 must be 2. There is no length byte, so every
        ' remaining byte is treated as bitmask.
        If Not (bteIN(0) = 49) Then Return Nothing      'SENSOR MULTILEVEL
        If Not (bteIN(1) = 2) Then Return Nothing       'All notifications are SUPPORTED_REPORT

        'cycle through bitmask (bytes 2-n) and figure out which move types ar supported.
        Try

            ' Sensor type number for a bit. The +1 means bit 0 of byte 2 is type 1, e.g. byte 2 =
            ' 0x05 sets bits 0 and 2 and gives types 1 and 3, and bit 0 of byte 3 is type 9.
            Dim lngBit As Int32

            'for each byte in bitmask
            For index_bitMask As Int32 = 2 To bteIN.Length - 1

                'for each bit in the byte
                For index_Bit_byte As Int32 = 0 To 7

                    'check if bitflag is set
                    If ((2 ^ index_Bit_byte) And bteIN(index_bitMask)) Then

                        'if so, then figure out the cc3 type from byte # and bit#
                        lngBit = (((index_bitMask - 2) * 8) + (index_Bit_byte) + 1)
                        ' Resets to the enum's zero value so an earlier bit's type cannot carry
                        ' over.
                        SensorKind = Nothing

                        ' Enum.Parse accepts a number that is not a defined member and returns it
                        ' unchanged, so IsDefined is checked as well. A parse failure goes to the
                        ' Catch.
                        Try

                            'this wil throw an execption if the sensor type not defined by Z-Wave.
                            SensorKind = [Enum].Parse(GetType(ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type), lngBit)
                            ' Both undefined numbers and parse failures end as Unknown_Type, which
                            ' the check below uses as the single "reject" marker.
                            If Not [Enum].IsDefined(GetType(ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type), SensorKind) Then SensorKind = ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Unknown_Type

                        Catch ex As Exception
                            SensorKind = ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Unknown_Type

                        End Try

                        ' Unknown types are dropped, not returned.
                        If Not SensorKind = ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Unknown_Type Then
                            lstSensors.Add(SensorKind)
                        End If

                    End If
                Next
            Next

            ' As in the notification handler, an empty result is returned as Nothing.
            If lstSensors.Count > 0 Then
                Return lstSensors.ToArray
            End If

        Catch ex As Exception

            ' Exceptions are logged at debug level and discard any sensors found so far.
            Util.LogDebug("Exception in Handle_SensorMultilevel_Supported_Report: " & ex.Message, Nothing, "")
            Return Nothing

        End Try

        ' Reached when no set bit mapped to a known sensor type.
        Return Nothing

    End Function

End Class

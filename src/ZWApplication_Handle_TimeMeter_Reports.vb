Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic.ControlChars
Imports System.Text
Imports HomeSeerAPI
Imports System.Threading.Thread
Imports Zensys.ZWave.Library


Partial Friend Class ZWApplication

    Friend Function XDS_Get_Assoc_Groups_Count(ByRef zd As clsZWaveDevice, ByVal Priority As Boolean) As Byte
        If zd Is Nothing Then Return 0
        If zd.ZWData Is Nothing Then Return 0

        Dim ParentNode As clsZWaveDevice = Nothing

        ' Association counts live on the root of the parent node, so a child device is redirected
        ' to its parent before querying.
        If zd.PARENT Then
            ParentNode = zd
        Else
            ParentNode = zd.GetParent
        End If

        If ParentNode Is Nothing Then Return 0
        If ParentNode.ZWData Is Nothing Then Return 0

        ' Returns a fixed count of 1 without sending any query or saving anything.
        If (clsZwave.IsAeonMinimote(ParentNode)) Then
            Return 1 ' The Aeon Minimote (NOT THE MINIMOTE+) does not support asscociation grouping get
        End If

        Dim FoundCount As Byte = 0, GrpCount2 As Byte = 0

        Dim CS142cls As Boolean = ParentNode.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_MULTI_INSTANCE_ASSOCIATION)

        FoundCount = ASSOCIATION_ASSOCIATION_GROUPINGS_GET(ParentNode.Node_ID, CS142cls, Priority)
        ' If a count is already stored and this query returns 0, the stored count is kept and
        ' nothing is saved, but the caller still receives 0.
        If (ParentNode.ZWRoot.Associations.Num_Ass_Groups_Reported > 0) And FoundCount = 0 Then
        Else

            ' For manufacturer ID &H10F with multi-instance association support, the plain
            ' association query is sent as well and the larger of the two counts is kept.
            If ParentNode.ZWRoot.Manufacturer_ID = &H10F And CS142cls = True Then
                GrpCount2 = ASSOCIATION_ASSOCIATION_GROUPINGS_GET(ParentNode.Node_ID, False, Priority)
                If (GrpCount2 > FoundCount) Then FoundCount = GrpCount2
            End If

            ParentNode.ZWRoot.Associations.Num_Ass_Groups_Reported = FoundCount

            DoDBConfigItem(DBDoWhat.SaveZWDevice, ParentNode, ParentNode.dvRef)
        End If

        Return FoundCount
    End Function

    Friend Shared Function Handle_TIME_Report(ByVal bteIN() As Byte, ByVal FromNode As Byte, ByRef RTCFail As Boolean, ByRef LocalTime As DateTime) As Boolean
        'COMMAND_CLASS_TIME = 0X8A
        ' DATE_REPORT = 0X04
        ' TIME_REPORT = 0X02
        ' TIME_OFFSET_REPORT = 0X07

        If bteIN Is Nothing Then Return False
        If bteIN.Length < 5 Then Return False
        If bteIN(0) <> 138 Then Return False
        If bteIN(1) <> 2 Then Return False

        ' Bit 7 of byte 2 flags a failed real-time clock. It is set even if the time below turns
        ' out to be invalid.
        If (bteIN(2) And 128) > 0 Then  'CHECK MS BIT for RTC FAIL
            RTCFail = True
        Else
            RTCFail = False
        End If

        Dim h, m, s As Integer
        Try
            ' Only bits 4-0 carry the hour. The date is today's local date, e.g. bytes 0x8E 30 15
            ' give 14:30:15 today with RTCFail set.
            h = (bteIN(2) And 31)
            m = bteIN(3)
            s = bteIN(4)
            ' An hour, minute or second out of range throws, and the method returns False.
            LocalTime = New Date(Date.Now.Year, Date.Now.Month, Date.Now.Day, h, m, s)
            Return True
        Catch ex As Exception
            Util.LogWarning("Exception handling TIME REPORT from Node " & FromNode.ToString & ": " & ex.Message, Nothing, "")
            Return False
        End Try

    End Function

    Friend Shared Function Handle_DATE_Report(ByVal bteIN() As Byte, ByVal FromNode As Byte, ByRef LocalDate As DateTime) As Boolean
        'COMMAND_CLASS_TIME = 0X8A
        ' DATE_REPORT = 0X04
        ' TIME_REPORT = 0X02
        ' TIME_OFFSET_REPORT = 0X07
        '      Byte 2 Year 1 (e.g. 2012 MSB)
        '      Byte 3 Year 2 (e.g. 2012 LSB)
        '      Byte 4 Month (e.g. 12 (December))
        '      Byte 5 Day (Day of the Month)

        If bteIN Is Nothing Then Return False
        If bteIN.Length < 6 Then Return False
        If bteIN(0) <> 138 Then Return False
        If bteIN(1) <> 4 Then Return False

        Dim u16 As UInt16, y, m, d As Integer
        Try
            ' Year is big-endian across bytes 2-3, e.g. 0x07 0xDC gives 2012. A month or day of 0
            ' throws and the method returns False.
            u16 = bteIN(2) * 256
            u16 = u16 Or bteIN(3)
            y = CInt(u16)
            m = bteIN(4)
            d = bteIN(5)
            LocalDate = New Date(y, m, d)
            Return True
        Catch ex As Exception
            Util.LogWarning("Exception handling DATE REPORT from Node " & FromNode.ToString & ": " & ex.Message, Nothing, "")
            Return False
        End Try

    End Function

    Friend Shared Function Handle_TIME_OFFSET_Report(ByVal bteIN() As Byte, ByVal FromNode As Byte, ByRef DeviceOffset As TimeSpan, ByRef OffsetsMatch As Boolean, ByRef DST_Start As DateTime, ByRef DST_End As DateTime, ByRef DST_Start_End_Match As Boolean, ByRef DST_Minutes_Offset As Integer) As Boolean
        'COMMAND_CLASS_TIME = 0X8A
        ' DATE_REPORT = 0X04
        ' TIME_REPORT = 0X02
        ' TIME_OFFSET_REPORT = 0X07


        '        2: Sign bit (most significant bit) "Sign" (0: Positive UTC offset, 1: Negative UTC offset).
        '        6 to 0: Hour Local Time Zone Offset 
        '        Byte 3 Minute Local Time Zone Offset (0-59(dec))
        '        1: Sign bit (most significant bit) "Sign" (0: Positive DST offset, 1: Negative DST offset).
        '        6 to 0: Hour Standard Daylight Savings Time (DST) Offset
        '        Byte 5: Stand Daylight Savings Time (DST) Month Start (1-12, (0=Not Defined))
        '        Byte 6: Stand Daylight Savings Time (DST) Day Start (1-31, (0=Not Defined))
        '        Byte 7: Stand Daylight Savings Time (DST) Hour Start (0-23, (0=Not Defined))
        '        Byte 8: Stand Daylight Savings Time (DST) Month End (1-12, (0=Not Defined))
        '        Byte 9: Stand Daylight Savings Time (DST) Day End (1-31, (0=Not Defined))
        '        Byte 10 Stand Daylight Savings Time (DST) Hour End (0-23, (0=Not Defined))


        If bteIN Is Nothing Then Return False
        If bteIN.Length < 11 Then Return False
        If bteIN(0) <> 138 Then Return False
        If bteIN(1) <> 7 Then Return False

        Try
            Dim LocalTimeZone As TimeZone = TimeZone.CurrentTimeZone
            Dim UTCOffset As TimeSpan = LocalTimeZone.GetUtcOffset(Date.Now)
            Dim DaylightTime As Globalization.DaylightTime = LocalTimeZone.GetDaylightChanges(Date.Now.Year)
            If LocalTimeZone.IsDaylightSavingTime(Date.Now) Then UTCOffset = UTCOffset.Subtract(DaylightTime.Delta)

            Dim sg As Integer
            ' Bit 7 is the sign and bits 6-0 the hour magnitude, e.g. 0x85 gives -5 hours. The
            ' minute byte takes the same sign.
            If (bteIN(2) And 128) > 0 Then  'CHECK MS BIT for Sign
                sg = (bteIN(2) And 127)
                sg *= -1
            Else
                sg = (bteIN(2) And 127)
            End If

            Dim hUTCOffset, mUTCOffset As Integer
            hUTCOffset = sg
            mUTCOffset = bteIN(3)
            '           Byte 4: Value hhhhhhhh (0-127) Value m1111111 (0-1 Sign, (0-127 Dst Offset) Standard Daylight Savings Time (DST) Minute Offset (0-59(dec))

            If (bteIN(4) And 128) > 0 Then  'CHECK MS BIT for Sign
                DST_Minutes_Offset = (bteIN(4) And 127)
                DST_Minutes_Offset *= -1
            Else
                DST_Minutes_Offset = (bteIN(4) And 127)
            End If

            Dim mthStart, dayStart, hourStart, mthEnd, dayEnd, hourEnd As Integer

            mthStart = bteIN(5)
            dayStart = bteIN(6)
            hourStart = bteIN(7)
            mthEnd = bteIN(8)
            dayEnd = bteIN(9)
            hourEnd = bteIN(10)

            DeviceOffset = New TimeSpan(hUTCOffset, If((bteIN(2) And 128) > 0, -mUTCOffset, mUTCOffset), 0)

            If DeviceOffset.TotalMinutes = UTCOffset.TotalMinutes Then
                OffsetsMatch = True
            Else
                OffsetsMatch = False
            End If

            Dim tmp As Boolean
            ' Compared against the local time zone's DST rules for the current year, to month, day
            ' and hour only.
            If DaylightTime.Start.Month = mthStart AndAlso DaylightTime.Start.Day = dayStart AndAlso DaylightTime.Start.Hour = hourStart AndAlso DaylightTime.End.Month = mthEnd AndAlso DaylightTime.End.Day = dayEnd AndAlso DaylightTime.End.Hour = hourEnd Then
                tmp = True
            Else
                tmp = False
            End If

            If tmp Then
                DST_Start_End_Match = True
            Else
                DST_Start_End_Match = False
            End If


            ' A month or day of 0 ("not defined") makes this constructor throw. The method then
            ' returns False, but the offset, match and DST minute outputs above have already been
            ' written.
            DST_Start = New Date(Date.Now.Year, mthStart, dayStart, hourStart, 0, 0)
            DST_End = New Date(Date.Now.Year, mthEnd, dayEnd, hourEnd, 0, 0)

            Return True
        Catch ex As Exception
            Util.LogWarning("Exception handling TIME OFFSET REPORT from Node " & FromNode.ToString & ": " & ex.Message, Nothing, "")
            Return False
        End Try

    End Function
    Friend Shared Function Handle_TIME_PARAMETERS_Report(ByVal bteIN() As Byte, ByVal FromNode As Byte, ByRef UTCTime As DateTime) As Boolean


        '       Byte 0: COMMAND_CLASS_TIME_PARAMETERS (0x8B)
        '       Byte 1: TIME_PARAMETERS_REPORT (0x03)
        '       Byte 2: Value1 (0..255) Year 1 (MSB)
        '       Byte 3: Value (0..255) Year 2 (LSB)
        '       Byte 4: Value (0=Not defined, 1=Jan..12=December) Month
        '       Byte 5: Value (1..31) Day
        '       Byte 6: Value (0..23) Hour
        '       Byte 7: Value (0..59) Minute
        '       Byte 8: Value (0..59) Second

        If bteIN Is Nothing Then Return False
        If bteIN.Length < 9 Then Return False
        If bteIN(0) <> 139 Then Return False
        If bteIN(1) <> 3 Then Return False

        Dim u16 As UInt16, y, mo, d, h, m, s As Integer
        Try

            ' Big-endian year, as in the date report. The result is treated as UTC, and a month of
            ' 0 ("not defined") makes the method return False.
            u16 = bteIN(2) * 256
            u16 = u16 Or bteIN(3)
            y = CInt(u16)
            mo = bteIN(4)
            d = bteIN(5)
            h = bteIN(6)
            m = bteIN(7)
            s = bteIN(8)
            UTCTime = New Date(y, mo, d, h, m, s)
            Return True
        Catch ex As Exception
            Util.LogWarning("Exception handling TIME PARAMETERS REPORT from Node " & FromNode.ToString & ": " & ex.Message, Nothing, "")
            Return False
        End Try

    End Function

    Friend Shared Function Handle_SensorAlarm_Report(ByVal bteIN() As Byte, ByRef SensorType As ZW_ConstantsEnums.ZW_SENSOR_ALARM_TYPES, ByRef SensorState As Byte, ByRef Seconds As Integer) As Boolean
        Dim err As String
        If bteIN Is Nothing Then Return False
        If bteIN.Length < 5 Then
            Return False
        End If
        If bteIN(0) <> 156 Then Return False
        If bteIN(1) <> 2 Then Return False


        ' Byte 2 is not read. The type and state are written before the seconds are parsed.
        SensorType = bteIN(3)
        SensorState = bteIN(4)

        Try
            ' Seconds are big-endian in bytes 5-6, e.g. 0x01 0x2C gives 300. The length check
            ' admits 5-byte frames, and for those the Catch sets 0 seconds.
            Seconds = bteIN(5) * 256
            Seconds += CInt(bteIN(6))
        Catch ex As Exception
            Seconds = 0
        End Try

        err = "SensorAlarm Report: Type=" & SensorType.ToString & ", State=" & vbLib.Hex(SensorState) & ", Seconds=" & Seconds.ToString


        Util.LogDebug(err, Nothing, "")

        Return True

    End Function
    Friend Shared Function Handle_Door_Lock_Logging_Record_Report(ByVal DataIn() As Byte, ByRef NoRecord As Boolean, ByRef RecordNumber As Byte, ByRef TimeStamp As Date, ByRef EventType As ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT, ByRef UserID As Byte, ByRef UserCodeLength As Byte, ByRef UserCode() As Byte) As Boolean

        ' All outputs are reset first, so every early False leaves the defaults: NoRecord True and
        ' TimeStamp Nothing.
        NoRecord = True
        RecordNumber = 0 : TimeStamp = Nothing : EventType = 0 : UserID = 0 : UserCodeLength = 0 : UserCode = Nothing

        If DataIn Is Nothing Then Return False
        If DataIn.Length < 12 Then Return False
        If DataIn(0) <> 76 Then Return False
        If DataIn(1) <> 4 Then Return False
        '·         Byte 0: COMMAND_CLASS_DOOR_LOCK_LOGGING (0x4C)
        '·         Byte 1: DOOR_LOCK_LOGGING_RECORD_REPORT (0x04)
        '·         Byte 2: Record Number
        '·         Byte 3: Year part 1 High byte
        '·         Byte 4: Year part 2 Low byte
        '·         Byte 5: Month
        '·         Byte 6: Day of month
        '·         Byte 7: Bits 4-0: Hour, Bits 7-5: Record status (0 = no record)
        '·         Byte 8: Minute
        '·         Byte 9: Second
        '·         Byte 10: Event Type
        '·         Byte 11: User ID

        Dim m1, m2, m3, m4, m5, m6 As Integer
        Dim invalidDate As Boolean = False
        Dim u16 As Short = 0
        Try

            RecordNumber = DataIn(2)
            '      Year, Month, Day, Hour, Minute, Second


            u16 = DataIn(3)
            u16 <<= 8
            ' And binds tighter than Or, so the low byte is masked before merging, e.g. 0x07 0xE0
            ' gives year 2016.
            u16 = u16 Or &HFF And DataIn(4)
            m1 = CInt(u16)
            m2 = DataIn(5)
            m3 = DataIn(6)
            m4 = DataIn(7) And 31
            m5 = DataIn(8)
            m6 = DataIn(9)

            Dim minYear, maxYear As Integer
            minYear = Date.Now.Year - 1
            maxYear = Date.Now.Year + 1

            ' All-zero date and time fields mean no timestamp and are not an error. A year outside
            ' the current year ±1 also leaves TimeStamp Nothing.
            If m1 + m2 + m3 + m4 + m5 + m6 = 0 Then

            ElseIf m1 >= minYear And m1 <= maxYear Then
                Try
                    TimeStamp = New Date(m1, m2, m3, m4, m5, m6)
                Catch ex As Exception
                    invalidDate = True
                    TimeStamp = Nothing
                End Try

            Else

            End If


            ' Bits 7-5 of byte 7: a value of zero means no record.

            u16 = DataIn(7) >> 5
            u16 = u16 And 7
            If u16 = 0 Then
                NoRecord = True
            Else
                NoRecord = False
            End If

            EventType = DataIn(10)
            UserID = DataIn(11)
            '      Byte 12: !!! if byte 2 is zero, this byte is excluded from the report frame. 
            ' Value (0) – Reserved for User Code Length. 
            '      Byte 13-xx: !!! if byte 2 is zero, this is excluded from the report frame. 
            ' Value - Reserved for User Code


            If DataIn.Length > 12 Then
                UserCodeLength = DataIn(12)
                If UserCodeLength > 0 Then
                    ReDim UserCode(UserCodeLength - 1)
                    Try
                        Array.Copy(DataIn, 13, UserCode, 0, UserCodeLength)
                    Catch ex As Exception
                        UserCodeLength = 0
                        UserCode = Nothing
                    End Try
                End If
            End If

        Catch ex As Exception
            Util.LogWarning("Exception handling Door Lock Logging Record: " & ex.Message, Nothing, "")
            Return False
        End Try

        Return True
    End Function

    Friend Shared Function Handle_Meter_Pulse(ByVal dataIN() As Byte, ByRef V As Double) As Boolean
        Try
            If dataIN Is Nothing OrElse dataIN.Length < 6 Then Return False

            ' The value is 4 bytes starting at byte 2 of the frame, which must begin 53 5.
            If (Encoding.ASCII.GetString(dataIN) = "ERROR") Then Return False
            If dataIN(0) = 53 And dataIN(1) = 5 Then

                Dim tb() As Byte
                ReDim tb(3)
                Array.Copy(dataIN, 2, tb, 0, 4)
                If ZWave_Utils.ZWave_Bytes_to_Value(tb, 4, V) = False Then Return False
            Else
                Return False
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Friend Shared Function Handle_Meter_Report(ByVal Version As Byte, ByVal DataIn() As Byte, ByRef Value As Double, ByRef Prev_Value As Double, ByRef Delta As Integer, ByRef ScaleText As String, ByRef ScaleReportType As Byte, ByRef MeterType As ZW_ConstantsEnums.METER_REPORT_METER_TYPE, ByRef RateType As ZW_ConstantsEnums.ZW_METER_RATES, ByRef dvChild As clsZWaveDevice) As Boolean

        ' Buttonreport Node:14 Value:ByteData: 53 5 1 177 0 0 1 0.0 W 
        '                                               Value:ByteData: 53 5 1 177 0 0 17 -16.0 W 
        ' Buttonreport Node:11 Value:ByteData: 32 2 64 32 2 0 0 
        ' Buttonreport Node:12 Value:ByteData: 50 2 33 38 195 2 0 
        ' Buttonreport Node:14 Value:ByteData: 50 2 161 46 0 9 0

        ' Meter Report V1:  byte 0:  MeteR Type: 0x50=27: Meter Report & Command class  byte 1: Report type = Meter_Report. 
        ' Byte 2: Bit 4-0: Meter Type: 1 electric, 2 gas, 3 water.  Bit 7-5: Rate type - 1: import consumed, 2: export produced, 3 not supported
        ' Byte 3: bit 7-5 Precision, bit 4-3 Scale (kWh, kVah, pulses, $) bit 0-2 size. 
        ' following bytes are the VALUE in order least significant bytes to most significant, 

        ' Buttonreport Node:9 Value:Meter Report: Value:           Byte Data: 50 2 33 14 226 20 2 0 
        '  Meter Report V1:  Byte 0: MeteR Type: 0x50=27 , Meter Report & Command class  Byte 1: Report type = Meter_Report 
        ' Byte 2: Bit 4-0: Meter Type: 1 electric, 2 gas, 3 water.  Bit 7-5: Rate type - 1: import consumed, 2: export produced, 3 not supported
        ' Byte 3: bit 7-5 Precision, bit 4-3 Scale (kWh, kVah, pulses, $) bit 0-2 size.
        ' following bytes the VALUE in order least significant bytes to most significant, 

        ' Buttonreport Node:9 Value:Meter Report: Value:           Byte Data: 49 125 33 180 226 0 142 210 155 1 92 2 181 99 138 11 231 150 16 229 20 0 0 0 0 

        ' Meter Report V2&3:  Byte 0: Meter Type: 0x32=49 Meter Report & Command Class. Byte 1: Report type = Meter_Report 
        ' Byte 2: Bit 4-0:  Meter Type Only Electric and gas will be valid 0x01 electric 0x02 gas
        'Bit 5-7: Rate type: meter works with different tariffs. (0x00 = UNDEFINED , 0x01 = IMPORT_CONSUMED (import), (0x02 = = EXPORT_PRODUCED (export))
        ' Byte 3: Precision of the meter value is stored in 3 bits 7-5. The scale is stored in 2 bits 4- the size in 3 bits 2-0.
        ' Precision: high nibble/3 bits. Counts the decimal point from the righthand side. 
        ' Scale: middle nibble/ 2 bits. The scale indicates the type of meter reading for electric the scale values are 0: kWh, 1: kVAh 2: W (power) 
        ' for gas the Scale values are : 0: m3 1: feet3 ? safe to assume is cubic feet (1 foot equals 12 inches or 30.48 cm) but is is usually referred to as cubic feet or ft3. 
        ' Feet cubed is a volume (cubic) measurement.
        ' Size: low nibble/3 bits. This is in bytes. 4 bytes of size gives a very big range of values.
        ' For v2 and v3  the next two bytes are reserved for delta time
        ' Delta time: Size 2 bytes in seconds. Represents delta time between the current meter value and the previous meter value. THIS MUST WAIT FOR THE VALUES
        ' FOR VERSION 2-3 THE NEXT GROUP OF BYTES WILL BE 2: the Current Value of the meter 3. The Previous Value of the meter.

        ' FOR VERSION 4+ THE FORMAT IS ONLY DIFFERENT WITH REGARDS TO SCALE_2 THE EXTENDED SCALE for non conventional metering, 
        ' All versions of this document is valid. This CC 

        'SO: Zensys Library #1
        'Buttonreport Node:9 Value:ByteData: 50 2 65 2 0 184 194 11 b0 51 1 0  ZW51
        'Buttonreport Node:9 Value:ByteData: 50 2 65 2 0 24 225 12 b0 51 1 0 ZW51 -- v3
        ' Zensys Library #2
        'Buttonreport Node:9 Value:ByteData: 50 2 33 38 195 2 0 ZW51
        'Buttonreport Node:9 Value:ByteData: 50 2 65 8 2 140 129 10 130 50 4 0
        ' Buttonreport Node:14 Value:ByteData: 53 5 1 177 0 0 17 -16.0 W --- flag = true flaf=0 inverted = 1.

        If DataIn Is Nothing Then Return False
        If DataIn.Length < 5 Then Return False
        If DataIn(0) <> 50 Then Return False
        If DataIn(1) <> 2 Then Return False

        Dim PrevStack As Boolean = False

        Value = 0 : MeterType = Nothing : ScaleText = "" : ScaleReportType = 15 : RateType = ZW_ConstantsEnums.ZW_METER_RATES.UNKNOWN

        Try


            ' Meter type is bits 4-0 of byte 2. The rate type is taken from bits 6-5 only, via the
            ' mask &H60.
            MeterType = Convert.ToInt32(DataIn(2) And &H1F)
            RateType = Convert.ToInt32((DataIn(2) And &H60) >> 5)

            Dim PS As New ZWSensor_PrecisionScaleSize
            If Version >= 2 Then
                PS.Decode3(DataIn(2), DataIn(3))            'Source: Zensys Library
            Else
                PS.Decode = DataIn(3)
            End If


            Select Case MeterType
                Case ZW_ConstantsEnums.METER_REPORT_METER_TYPE.Electric_meter
                    ' Electric scales 0-6 are kept on version 2 and later; version 1 always
                    ' reports scale 0. 15 marks a scale outside the accepted set.
                    If Version > 1 Then
                        Select Case PS.Scale
                            Case = 0
                                ScaleReportType = 0
                            Case = 1
                                ScaleReportType = 1
                            Case = 2
                                ScaleReportType = 2
                            Case = 3
                                ScaleReportType = 3
                            Case = 4
                                ScaleReportType = 4
                            Case = 5
                                ScaleReportType = 5
                            Case = 6
                                ScaleReportType = 6
                            Case Else
                                ScaleReportType = 15
                        End Select
                    Else
                        ScaleReportType = 0
                    End If
                Case ZW_ConstantsEnums.METER_REPORT_METER_TYPE.Gas_meter
                    If Version > 1 Then
                        Select Case PS.Scale
                            Case = 0
                                ScaleReportType = 0
                            Case = 1
                                ScaleReportType = 1
                            Case = 2
                                ScaleReportType = 2
                            Case = 3
                                ScaleReportType = 3
                            Case Else
                                ScaleReportType = 15
                        End Select
                    Else
                        ScaleReportType = 0
                    End If

                ' Unlike electric and gas meters, water meter scales are taken from the frame
                ' whatever the version.
                Case ZW_ConstantsEnums.METER_REPORT_METER_TYPE.Water_meter
                    Select Case PS.Scale
                        Case = 0
                            ScaleReportType = 0
                        Case = 1
                            ScaleReportType = 1
                        Case = 2
                            ScaleReportType = 2
                        Case = 3
                            ScaleReportType = 3
                        Case Else
                            ScaleReportType = 15
                    End Select

                ' An unrecognised meter type is reported as type 0 with scale 15.
                Case Else
                    MeterType = 0
                    ScaleReportType = 15
            End Select

            ScaleText = ZWave_Utils.Get_Meter_Report_Scale_String(MeterType, ScaleReportType)

            Dim tmpBytes() As Byte

            ' The value starts at byte 4 and is PS.Size bytes long.
            ReDim tmpBytes(PS.Size)
            Try
                Array.Copy(DataIn, 4, tmpBytes, 0, PS.Size)
                If ZWave_Utils.ZWave_Bytes_to_Value(tmpBytes, PS.Size, Value) = False Then Return False
            Catch ex As Exception
                Util.LogDebug("Exception converting VALUE for METER_REPORT: " & ex.Message, Nothing, "")
                Return False
            End Try
            If Version >= 2 Then
                Try
                    ' On version 2 and later, a 2-byte big-endian delta in seconds follows the
                    ' value, then the previous value of the same size. If the frame is too short
                    ' for either, PrevStack switches to the dvChild fallback below.
                    Delta = DataIn(4 + PS.Size)
                    Delta <<= 8
                    Delta = Delta Or DataIn(5 + PS.Size)
                    ' A delta of 65535 is returned as -1, not as a number of seconds.
                    If Delta = 65535 Then
                        Delta = -1
                    End If
                Catch ex As Exception
                    PrevStack = True
                    Delta = 0
                End Try
                Try
                    Array.Copy(DataIn, 6 + PS.Size, tmpBytes, 0, PS.Size)
                    If ZWave_Utils.ZWave_Bytes_to_Value(tmpBytes, PS.Size, Prev_Value) = False Then Return False
                Catch ex As Exception
                    PrevStack = True
                    Prev_Value = 0
                End Try
            End If

            ' The precision gives the number of decimal places, e.g. raw 12345 with precision 2
            ' becomes 123.45. Zero values are skipped because dividing them changes nothing.
            If PS.Precision > 0 Then
                If Not Value = 0 Then
                    Value /= 10 ^ PS.Precision
                End If
                If Not Prev_Value = 0 Then
                    Prev_Value /= 10 ^ PS.Precision
                End If
            End If

            'Stack to old for this info.
            If PrevStack = True And dvChild IsNot Nothing Then
                ' When delta and previous value could not be read from the frame, the reading and
                ' time stored on dvChild stand in for them; a stored value of 0 means this is the
                ' first report, which only seeds dvChild.
                If dvChild.EnergyPrevValue = 0 Then
                    dvChild.EnergyPrevValue = Value
                    dvChild.EnergyLastReportTime = vbLib.Now
                Else
                    Prev_Value = dvChild.EnergyPrevValue
                    dvChild.EnergyPrevValue = Value
                    Delta = CInt((Date.Now - dvChild.EnergyLastReportTime).TotalSeconds)
                    dvChild.EnergyLastReportTime = vbLib.Now
                    If Delta < 0 Then
                        Delta = 0
                        Prev_Value = 0
                    End If
                End If
            End If

            ' With no interval and no previous value, the previous value is set equal to the
            ' current one, so the pair shows no change.
            If Delta = 0 And Prev_Value = 0 Then Prev_Value = Value

            If RateType = ZW_ConstantsEnums.ZW_METER_RATES.IMPORT_CONSUMED Then
                ' Import-consumed meters never report a negative value: it is clamped to 0 along
                ' with the previous value and the stored fallback value.
                If Value < 0 Then
                    Value = 0
                    Prev_Value = 0
                    If PrevStack = True And dvChild IsNot Nothing Then dvChild.EnergyPrevValue = 0
                End If
            End If

        Catch ex As Exception
            Util.LogError("Exception in Z-Wave Meter Report: " & ex.Message, Nothing, "")
            Return False
        End Try
        Return True
    End Function

    Friend Shared Function Handle_Notification_Supported_Report(ByVal bteIN() As Byte, ByRef ImplementsV1 As Boolean, Optional ByVal FortrezZSpecial As Boolean = False) As ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE()
        ' · Byte 0: COMMAND_CLASS_Notification (0x71) 'SAME AS NotificationGet
        ' · Byte 1: NOTIFICATION_SUPPORTED_REPORT (0x08)  
        ' · Byte 2: Value last Supported V1 alarm Type supported
        ' · Byte 3 to 34: Value (234 consecutive bits)(26 bytes) ready NotificationReport Command V1 Details
        ' NotificationÅreport V1 
        ' Alarm Type: 
        ' 1 (0x01) 
        ' Smoke Alarm 
        ' 2 (0x02) 
        ' Co2   Alarm 
        ' 3 (0x03) 
        ' CO Alarm 
        ' 4 (0x04) 
        ' Heat Alarm 
        ' 5 (0x05) 
        ' Water Alarm 
        ' 6 (0x06) 
        ' Access Control Alarm 
        ' 7 (0x07) 
        ' Home Security Alarm. 
        ' 130 Alarm Node 1 
        ' 129 Alarm Node 2 
        Dim ia As New List(Of ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE)
        If bteIN Is Nothing Then Return Nothing
        If bteIN.Length < 3 Then Return Nothing
        If bteIN(0) <> 113 Then Return Nothing
        If bteIN(1) <> 8 Then Return Nothing

        ' Bit 7 of byte 2 says whether V1 alarm types are supported; bits 4-0 give how many
        ' bitmask bytes follow.
        If (bteIN(2) And 128) = 0 Then
            ImplementsV1 = False
        Else
            ImplementsV1 = True
        End If

        ' Nothing, not an empty array, is returned when no bitmask bytes are announced or no type
        ' is found.
        If (bteIN(2) And 31) = 0 Then Return Nothing

        Dim TotalV1 As Integer = bteIN(2) And 31
        Try

            ' With this flag set and a first bitmask byte of 8, the bitmask is not expanded and
            ' only type 8 is considered.
            If (FortrezZSpecial = True And (bteIN(3) = 8)) Then
                Dim lngVal As Integer = 8
                Dim alm As ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE = Nothing
                Try
                    alm = System.Enum.Parse(GetType(ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE), lngVal)
                Catch ex As Exception
                    alm = ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.First
                End Try
                If Not alm = ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.First Then ia.Add(alm)
            Else
                ' If bits 4-0 of byte 2 announce more bitmask bytes than the frame holds, the
                ' indexing throws and the whole result is discarded as Nothing.
                For i As Integer = 3 To 2 + TotalV1
                    For v As Integer = 0 To 7
                        If ((2 ^ v) And bteIN(i)) = 0 Then
                        Else
                            Dim alm As ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE

                            ' Bit v of byte i maps to type (i-3)*8+v, e.g. byte 3 = 0x06 gives
                            ' types 1 and 2. Bit 0 of the first byte (type 0) is skipped.
                            Dim lngVal As Integer = (i - 3) * 8 + v

                            If lngVal = 0 Then Continue For

                            alm = Nothing
                            Try
                                alm = System.Enum.Parse(GetType(ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE), lngVal)
                            Catch ex As Exception
                                alm = ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Reserved
                            End Try
                            If alm = 0 Then
                            Else
                                ' Types that parse but are not defined members of the enum are
                                ' dropped.
                                If Not [Enum].IsDefined(GetType(ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE), alm) Then
                                Else
                                    ia.Add(alm)
                                End If
                            End If
                        End If
                    Next
                Next
            End If

            If ia.Count > 0 Then Return ia.ToArray

        Catch ex As Exception
            Util.LogDebug("Exception in Notification_Supported_Report: " & ex.Message, Nothing, "")
            Return Nothing
        End Try

        Return Nothing
    End Function

End Class

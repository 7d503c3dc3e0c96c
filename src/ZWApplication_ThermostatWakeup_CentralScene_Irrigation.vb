Imports System.IO.Ports
Imports Microsoft.Win32
Imports Scheduler
Imports HomeSeerAPI

Imports HSZWLib
Imports System.Reflection
Imports Zensys.ZWave.CommandClasses
Imports Zensys.ZWave
Imports Zensys.ZWave.Windows
Imports System.Threading.Thread
Imports System.Diagnostics.CodeAnalysis
Imports HSZWLib.ZWave_Utils
Imports HSZWLib.vblib
Imports HSZWLib.clsZwave


Partial Friend Class ZWApplication


    Public Shared LastValveSet() As Byte

    ''' <summary>
    ''' Builds a Thermostat Setback Set frame and queues it for the device's next wake-up instead of
    ''' sending it now. SetValue carries the setback type in its thousands: -128..122 is type 0, the
    ''' same range plus 1000 is type 1, and plus 2000 is type 2. Example: 1005 gives type 1, level
    ''' 5.
    ''' </summary>
    Friend Shared Function THERMOSTAT_SETBACK_THERMOSTAT_SETBACK_SET_Wakeup(ByVal SetValue As Short, ByRef zd As clsZWaveDevice) As Boolean

        ' Special inclusion for thermostat setback
        '   CC:0047.01.00.11.x23 Inclusion of Thermostat Setback Command Class is ALLOWED.
        '   CC:0047.01.00.12.014 - The Thermostat Setback Command Class MUST be implemented according to [Ref 23]
        '   DEV REF: [Ref 23]: Z-Wave Application Client Interface Specification - Thermostat Setback ZW050x - November 2011


        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False
        If InvalidNode(zd.Node_ID) Then Return False

        '#### DATA IN
        '   SetValue  = An integer stating of the TYPE of state AND the STATE to use.
        '       Type will be 1-24, 1=Economy, 2-24 negative temp offset 1 to -23
        '       Economy state will always be type 1, simply specify "1"
        '       For negative offsets to 23 Degrees, specify "2" to "24"
        '       State will be -128 to 122 (integer) in this latter case corresponding to a decimal value of -127 to 12.3. Please convert value to degrees C to get back to a decimal value (always multiply by 10 and send as integer!).

        'Parse Value to Setting and Level
        '   If Setting = 0 then it is Economy mode
        '   For setting <> 0, set up 0 for Unused State, or negative temp offset setting +1000.

        Dim ts As Byte
        Dim tlvl As Byte

        Select Case SetValue
            Case -128 To 122
                'All legal forms.
            Case 872 To 1122
                'All legal forms.
            Case 1872 To 2122
                'All legal forms.
            Case Else
                ' Values outside the three bands return False and queue nothing.
                Return False
        End Select

        ' The bands are 1000 apart, so the thresholds 200 and 1200 fall in the gaps between them.
        ' Subtracting 1000 or 2000 below brings every band back to -128..122 before the level is
        ' encoded.
        If SetValue < 200 Then
            'A standard temp final value
            ts = 0  'Economy Mode
            '   For setting <> 0, set up 0 for Unused State, or negative temp offset setting +1000.
            Select Case SetValue
                Case -128 'Set to Unused State
                    tlvl = &H80
                Case Is < 0
                    'Set to Negative Temp offset. Ensure use proper signage.
                    SetValue = SetValue * -1
                    tlvl = Convert.ToByte(SetValue)
                    tlvl = Not (tlvl)
                    tlvl += 1
                Case Else
                    tlvl = Convert.ToByte(SetValue)
            End Select

        ElseIf SetValue < 1200 Then
            '1x.0 value, dealt with below.
            SetValue -= 1000
            ts = 1  'Negative Temp Offset
            '   For setting <> 0, set up 0 for Unused State, or negative temp offset setting +1000.
            Select Case SetValue
                Case -128 'Set to Unused State
                    tlvl = &H80
                Case Is < 0
                    'Set to Negative Temp offset. Ensure use proper signage.
                    SetValue = SetValue * -1
                    tlvl = Convert.ToByte(SetValue)
                    tlvl = Not (tlvl)
                    tlvl += 1
                Case Else
                    tlvl = Convert.ToByte(SetValue)
            End Select
        Else
            '2x.0 value, dealt with below.
            SetValue -= 2000
            ts = 2  'Positive Temp Offset
            '   For setting <> 0, set up 0 for Unused State, or negative temp offset setting +1000.
            Select Case SetValue
                Case -128 'Set to Unused State
                    tlvl = &H80
                Case Is < 0
                    'Set to Negative Temp offset. Ensure use proper signage.
                    SetValue = SetValue * -1
                    tlvl = Convert.ToByte(SetValue)
                    tlvl = Not (tlvl)
                    tlvl += 1
                Case Else
                    tlvl = Convert.ToByte(SetValue)
            End Select
        End If

        Dim sbString As Byte()
        sbString = Zensys.ZWave.FrameGenerator.Zw_ThermostatSetbackSetFrame(ts, tlvl)

        Dim rcs As ZW_ConstantsEnums.THERMOSTAT_SETBACK_REPORT_SETBACK_TYPE
        rcs = CType(ts, ZW_ConstantsEnums.THERMOSTAT_SETBACK_REPORT_SETBACK_TYPE)
        Dim rcString As String
        rcString = rcs.ToString.Replace("_", " ")
        If Not [Enum].IsDefined(GetType(ZW_ConstantsEnums.THERMOSTAT_SETBACK_REPORT_SETBACK_TYPE), ts) Then
            rcString = "(Unknown)"
        End If

        Dim st As ZW_ConstantsEnums.THERMOSTAT_SETBACK_REPORT_SETBACK_STATE
        st = CType(tlvl, ZW_ConstantsEnums.THERMOSTAT_SETBACK_REPORT_SETBACK_STATE)
        Dim statestring As String
        statestring = st.ToString.Replace("_", " ")

        If Not [Enum].IsDefined(GetType(ZW_ConstantsEnums.THERMOSTAT_SETBACK_REPORT_SETBACK_STATE), tlvl) Then
            'If tlvl is not a defined key (somewhere betwee 1 to 98, actual degrees)
            'Make into a generic string.
            Dim iTemp As SByte = CSByte(If(tlvl > 127, CInt(tlvl) - 256, CInt(tlvl)))
            If iTemp >= -128 And iTemp <= 120 Then
                Dim Offset As Double
                Offset = iTemp / 10
                statestring = "Setback " + iTemp.ToString + " Degrees"
            Else
                statestring = "(Unknown)"
            End If
        Else
            If statestring.ToLower.StartsWith("x12") Then
                '   Setback between x1.2 and x96 (8 to 60C equivalent) are illegal, set as Economy/Unused
                statestring = "(Reserved/Unused State)"
            End If
        End If


        '#### DATA OUT
        '   **BOOL** = True if successful, False if not

        If zd.ZWRoot.WakeUp_CQ Is Nothing Then
            ' The queue is created on first use. Items stay in it until the device wakes up.
            zd.ZWRoot.WakeUp_CQ = New Queue
        End If

        Dim wuqi As New clsWakeUp_Queue_Item
        wuqi.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.GENERIC_SEND_BYTES
        wuqi.send_bytes = sbString
        Try
            zd.ZWRoot.WakeUp_CQ.Enqueue(wuqi)

            Call LogInfo(zd.API.gFriendlyName & ": Thermostat Setback Mode: " & rcString & ", State: " & statestring & " has been added to the Wake-Up queue for " & DeviceName(zd))

        Catch ex As Exception
            Return False

        End Try

        Return True

    End Function

    ''' <summary>
    ''' Queues a Thermostat Setpoint Set frame for the next wake-up. It returns False unless the
    ''' device data is the setpoint class with a setpoint type of 1..13, or if building the frame
    ''' throws.
    ''' </summary>
    Friend Shared Function THERMOSTAT_SETPOINT_THERMOSTAT_SETPOINT_SET_Wakeup(ByVal ToValue As Double, ByVal Scale As Byte, ByRef zd As clsZWaveDevice) As Boolean

        'IMPORTANT: V2 of this function expects temp in F or C as determined by user program 
        ' to be ALREADY CONVERTED to the type/scale already in use by the Thermostat, if necessary.
        ' Previous behavior was to change based on the CURRENT POLICY for the network.

        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False
        If InvalidNode(zd.Node_ID) Then Return False
        If zd Is Nothing Then Return False
        If zd.ZWData.CommandClass <> CommandClasses.Types.THERMOSTAT_SETPOINT Then Return False

        If zd.ZWData.ccs_Type < 1 Or zd.ZWData.ccs_Type > 13 Then Return False

        Dim sbString As Byte()

        Try

            'Convert to C?
            Dim cvt As String
            cvt = ""
            ' The value is converted only when the global scale and the Scale argument differ.
            ' Scale 0 is paired with Convert_F_to_C and 1 with Convert_C_to_F, so 0 is treated as
            ' Celsius and 1 as Fahrenheit.
            If gGlobalTempScaleF = True And Scale = 0 Then
                ToValue = Convert_F_to_C(ToValue, cvt)
            ElseIf gGlobalTempScaleF = False And Scale = 1 Then
                ToValue = Convert_C_to_F(ToValue, cvt)
            End If

            'Determine Decimal Value for Sending:
            '   Steps
            '       1) First - Convert the value to XXX.xx.
            '       2) Then - Use the Manufacturer ID and Product info to assure the correct precision.
            '       3) Finally - Parse to the string, then to the bytestring.

            '   XXX.XX convert
            ' Determine if Precision should be 0 (one byte) or 2 (two bytes)
            Dim bPrec0 As Boolean = False
            Dim SSS As New ZWSensor_PrecisionScaleSize
            'Line is next functioning setting ZWData.ccs_PrecisionScale -- Setting the Precision and Scale!
            Select Case zd.ZWRoot.Manufacturer_ID
                Case 0
                    'UNKNOWN Manufacturer
                    'Unknown Manufacturer or Unknown 
                    bPrec0 = True
                Case 16
                    'Intermatic
                    If zd.ZWRoot.Manufacturer_Prod_Type = 21570 And zd.ZWRoot.Manufacturer_Prod_ID = 21553 Then
                        'PE653
                    Else
                        bPrec0 = True

                    End If
                Case 91
                    'Ecocomfort
                    If zd.ZWRoot.Manufacturer_Prod_ID = 1 And zd.ZWRoot.Manufacturer_Prod_Type = 1 Then
                        bPrec0 = True
                    End If
                Case 34   '&H22
                    If zd.ZWRoot.Manufacturer_Prod_ID = 12336 And zd.ZWRoot.Manufacturer_Prod_Type = 21588 Then
                        bPrec0 = True
                    End If
                Case 26
                    If zd.ZWRoot.Manufacturer_Prod_Type = 21576 Then
                        ' HS5Z-HUM model seen in Apr '13 where thermostat setpoint returns as 0d. 
                        bPrec0 = True
                    End If
                Case 8
                    If zd.ZWRoot.Manufacturer_Prod_ID = 32 And zd.ZWRoot.Manufacturer_Prod_Type = 7 Then
                        bPrec0 = True
                    End If
                Case 139
                    bPrec0 = True
                    '07/24/15 per product listing, 275 (ZWN-RTM Evolve) would control a GeoTherm radiator. 
                    'Did not require use of a heater heating code. Was hot/cold only system. SetPoint Precision 1.
                Case 275
                    If clsZwave.IsEvolveThermostat(zd) Then bPrec0 = True
                    '   GeoTherm Heater does require heater heating code.

            End Select

            Dim ArgOnly As Integer
            If bPrec0 Then
                ' Math.Round rounds halves to even by default. So 20.5 sends as 20 and 21.5 as 22.
                ArgOnly = Convert.ToInt32(Math.Round(ToValue, 0))
                SSS.Precision = 0
                SSS.Size = 1
            Else
                ' Example: 21.456 rounds to 21.46 and is sent as 2146.
                ArgOnly = Convert.ToInt32(Math.Round(ToValue, 2) * 100)
                SSS.Precision = 2
                SSS.Size = 4
            End If

            'Update for new model 05/06/10
            If clsZwave.IsHorstmann_HRT4ZW_Transmitter(zd) Then
                ArgOnly = Convert.ToInt32(Math.Round(ToValue, 1) * 10)
                SSS.Precision = 1
                SSS.Size = 2
            ElseIf zd.ZWRoot.Manufacturer_ID = 328 Then
                'FCResma
                ArgOnly = Convert.ToInt32(Math.Round(ToValue, 1) * 10)
                SSS.Precision = 1
                SSS.Size = 2
            End If


            '   Parse to the string
            ' Based on the Value determined to be sent, parse out and send based on the determined size.
            Dim VtoS() As Byte
            ' Bytes are packed most significant first. Example: 2146 in four bytes is 00 00 08 62.
            Select Case SSS.Size
                Case 1
                    ReDim VtoS(0)
                    ' Only the low byte is kept. A negative whole degree such as -5 goes out as
                    ' 251 (&HFB).
                    VtoS(0) = (ArgOnly And 255)
                Case 2
                    ReDim VtoS(1)
                    VtoS(0) = (ArgOnly And 65280) >> 8
                    VtoS(1) = (ArgOnly And 255)
                Case 4
                    ReDim VtoS(3)
                    VtoS(0) = (ArgOnly >> 24) And &HFF
                    VtoS(1) = (ArgOnly And &HFF0000) >> 16
                    VtoS(2) = (ArgOnly And &HFF00) >> 8
                    VtoS(3) = (ArgOnly And &HFF)
                Case Else
                    'Impossible to reach this point!
                    ReDim VtoS(0)
                    VtoS(0) = (ArgOnly And 255)
            End Select

            '   And check the VtoS array -needed to be fixed 05/06/10
            Dim ValueToSend As String
            ValueToSend = ""
            ' The hyphenated hex string is built only for the debug log line.
            For i = 0 To VtoS.Length - 1
                If i = VtoS.Length - 1 Then
                    ValueToSend = ValueToSend & vblib.Hex(VtoS(i))
                Else
                    ValueToSend = ValueToSend & vblib.Hex(VtoS(i)) & "-"
                End If
            Next

            SSS.Scale = Scale
            ' The frame takes the setpoint type from the device data, the precision/scale/size
            ' byte from SSS, and the value bytes.
            sbString = Zensys.ZWave.FrameGenerator.Zw_ThermostatSetpointSetFrame(zd.ZWData.ccs_Type, SSS.SetpointConfigByte, VtoS)

            If gDebugLog Then
                LogDebug("Z-Wave Thermostat - Setting setpoint FOR WAKEUP on SP Type " & zd.ZWData.ccs_Type.ToString & " to value " & ToValue.ToString & ", Converted=" & ArgOnly.ToString & ", Send as " & ValueToSend & ", Scale=" & Scale.ToString & ", FRAME=" & ZWaveAPI.Debug_Frame(sbString))
            End If

        Catch ex As Exception
            LogError("Exception setting thermostat setpoint for WAKEUP on device " & DeviceName(zd) & ":=" + ex.Message)
            Return False
        End Try

        'Prepare or update the Wake-Up Queue for later message sending:
        If zd.ZWRoot.WakeUp_CQ Is Nothing Then
            zd.ZWRoot.WakeUp_CQ = New Queue
        End If

        Dim wuqi As New clsWakeUp_Queue_Item
        wuqi.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.GENERIC_SEND_BYTES
        wuqi.send_bytes = sbString
        Try
            zd.ZWRoot.WakeUp_CQ.Enqueue(wuqi)

            Dim tS As String
            Dim str As ZW_ConstantsEnums.ZW_Thermostat_Setpoint_Set_Type = CType(zd.ZWData.ccs_Type, ZW_ConstantsEnums.ZW_Thermostat_Setpoint_Set_Type)
            tS = str.ToString.Substring(3).Replace("_", " ")
            LogInfo(zd.API.gFriendlyName & ": Thermostat Setpoint " & tS & " value " & ToValue.ToString & " has been added to the Wake-Up queue for " & DeviceName(zd))

        Catch ex As Exception
            Return False
        End Try


        Return True



    End Function

    ''' <summary>
    ''' Sends the host's time zone settings to a node right away, without queuing and without
    ''' waiting for a reply.
    ''' </summary>
    Friend Function TIME_OFFSET_TIME_OFFSET_SET_by_PC_Real(ByVal NodeID As Byte, ByVal Endpoint As Integer) As Boolean

        If InvalidNode(NodeID) Then Return False

        Dim sendcmd(10) As Byte
        Dim mData() As Byte = Nothing

        Try

            '   TIME_OFFSET_SET 
            '   A Z-Wave Primary Controller (or Master Controller)
            '   MAY issue the COMMAND_TIME_OFFSET_SET command to configure the time offset in e.g. a central heating system.

            '   Issue command COMMAND_TIME_OFFSET_SET:
            '       COMMAND_CLASS_TIME, TIME_OFFSET_SET, <HOSTHOUR>, <HOSTMINUTE>, <STDOFFSETSIGN>, <STDOFFSET-1054>, <DSTOFFSET-1054>
            '           <MONTHSTART>, <DAYSTART>, <HOURSTART>, <MONTHEND>, <DAYEND>, <HOUREND>
            Dim tzi As TimeZone = TimeZone.CurrentTimeZone
            ' This is the offset for the current moment, so it includes daylight saving time when
            ' that is in effect. The delta is then taken out to leave the standard offset.
            Dim offset As TimeSpan = tzi.GetUtcOffset(DateTime.Now)
            Dim dlt As System.Globalization.DaylightTime = tzi.GetDaylightChanges(DateTime.Now.Year)
            If tzi.IsDaylightSavingTime(DateTime.Now) Then offset = offset.Subtract(dlt.Delta)

            ' Frame layout: class, command, offset hours, offset minutes, DST delta in minutes,
            ' then DST start month/day/hour and end month/day/hour.
            sendcmd(0) = CommandClasses.Types.Time
            sendcmd(1) = ZW_ConstantsEnums.ZW_TIME_V2.TIME_OFFSET_SET
            ' Each signed field is sent as a magnitude in bits 0-6 with bit 7 set when negative.
            ' Example: UTC-5 gives &H85.
            If offset.Hours < 0 Then
                sendcmd(2) = Convert.ToByte((offset.Hours * -1) And &H7F)
                sendcmd(2) = Convert.ToByte(sendcmd(2) Or &H80)
            Else
                sendcmd(2) = Convert.ToByte((offset.Hours) And &H7F)
            End If
            If offset.Minutes < 0 Then
                ' TimeSpan parts share the sign of the whole span. So -3:30 gives Hours -3 and
                ' Minutes -30, sent as &H83 and &H9E.
                sendcmd(3) = Convert.ToByte((offset.Minutes * -1) And &H7F)
                sendcmd(3) = Convert.ToByte(sendcmd(3) Or &H80)
            Else
                sendcmd(3) = Convert.ToByte(offset.Minutes)
            End If
            ' Example: a one-hour daylight saving shift is 60 minutes, sent as &H3C.
            If dlt.Delta.TotalMinutes < 0 Then
                sendcmd(4) = Convert.ToByte((dlt.Delta.TotalMinutes * -1) And &H7F)
                sendcmd(4) = Convert.ToByte(sendcmd(4) Or &H80)
            Else
                sendcmd(4) = Convert.ToByte((dlt.Delta.TotalMinutes) And &H7F)
            End If
            ' In a zone without daylight saving time, Start and End are DateTime.MinValue and
            ' Delta is zero. Both dates then go out as January 1, hour 0, with a zero delta.
            sendcmd(5) = Convert.ToByte(dlt.Start.Month())
            sendcmd(6) = Convert.ToByte(dlt.Start.Day())
            sendcmd(7) = Convert.ToByte(dlt.Start.Hour())
            sendcmd(8) = Convert.ToByte(dlt.End.Month())
            sendcmd(9) = Convert.ToByte(dlt.End.Day())
            sendcmd(10) = Convert.ToByte(dlt.End.Hour())

            If Not (mvarAPI.MASTER_Send_Data(NodeID, Endpoint, sendcmd, False, CommandClasses.Types.Time, Nothing, mData, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False)) Then
                LogWarning("Error setting TIME OFFSET information for node " + NodeID.ToString + ", Send failed.")
                Return False
            End If

            Return True

        Catch ex As Exception
            LogDebug("Exception setting TIME OFFSET information (Node " & NodeID.ToString & "): " & ex.Message)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Returns the result string of the inner call, or "ERROR" in these cases: no device, a scene
    ''' outside 1..255, a device that is not a parent, no network, a node without class &amp;H2B, or
    ''' an exception.
    ''' </summary>
    Friend Function SCENE_ACTUATOR_CONF_SCENE_ACTUATOR_CONF_SET_to_Device(ByRef zd As clsZWaveDevice, SceneID As Integer, ByVal Duration As Integer, ByVal Level As Integer) As String

        If zd Is Nothing Then Return "ERROR"
        If SceneID < 1 Or SceneID > 255 Then Return "ERROR"

        Dim sResult As String = "ERROR"
        If zd.PARENT Then

            If mvarAPI.MyNetwork IsNot Nothing Then
                If mvarAPI.MyNetwork.NodeSupportsClass(zd, CType(&H2B, CommandClasses.Types)) Then

                    'Action is needed!
                    LogInfo("Programming " & DeviceName(zd) & " for scene " & SceneID.ToString & ", Level " & Level.ToString)
                    Try
                        sResult = SCENE_ACTUATOR_CONF_SCENE_ACTUATOR_CONF_SET(zd, SceneID, Duration, Level)
                        LogDebug("PROGRAMMING " & DeviceName(zd) & " FOR SCENE " & SceneID.ToString)
                    Catch ex As Exception
                        Return "ERROR"
                    End Try
                    Return sResult

                End If
            End If
        End If
        Return "ERROR"

    End Function

    ''' <summary>
    ''' Asks a node which scenes and keys it supports and fills SceneKeys with one entry per scene,
    ''' numbered from 1. Returns False on no reply, a reply under 3 bytes, a different report, a
    ''' short frame or zero scenes.
    ''' </summary>
    Friend Function CENTRAL_SCENE_CENTRAL_SCENE_SUPPORTED_GET(
                         ByVal NodeID As Byte,
                         ByRef SceneKeys As clsCentralSceneKeys(),
                         ByVal GetVer1 As Boolean,
                         Optional ByVal Instance As Integer = -1
                     ) As Boolean

        If InvalidNode(NodeID) Then
            LogDebug("CENTRAL_SCENE_CENTRAL_SCENE_SUPPORTED_GET ERROR: dv has an invalid Node ID.")
            Return False
        End If

        Dim sendcmd As Byte()
        ReDim sendcmd(1)
        Dim mData() As Byte = Nothing

        sendcmd(0) = CommandClasses.Types.Central_Scene
        sendcmd(1) = ZW_ConstantsEnums.ZW_CENTRAL_SCENE.CENTRAL_SCENE_SUPPORTED_GET

        Try

            'setup listenerref
            If Not (mvarAPI.MASTER_Send_Data(NodeID, Instance, sendcmd, True, CommandClasses.Types.Central_Scene, New Byte() {ZW_ConstantsEnums.ZW_CENTRAL_SCENE.CENTRAL_SCENE_SUPPORTED_REPORT}, mData, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False)) Then
                mData = Nothing
            End If
        Catch ex As Exception
            mData = Nothing
        End Try

        If mData Is Nothing Then
            LogDebug("CENTRAL_SCENE_CENTRAL_SCENE_SUPPORTED_GET ERROR: Data from GET is Nothing.")
            Return False
        End If

        ' A reply needs at least the class, the command and the scene count.
        If mData.Length < 3 Then
            LogDebug("CENTRAL_SCENE_CENTRAL_SCENE_SUPPORTED_GET ERROR: Data from GET is < 3 in Length.")
            Return False
        End If

        If Not (mData(0) = CommandClasses.Types.Central_Scene) Or Not (mData(1) = ZW_ConstantsEnums.ZW_CENTRAL_SCENE.CENTRAL_SCENE_SUPPORTED_REPORT) Then
            LogDebug("CENTRAL_SCENE_CENTRAL_SCENE_SUPPORTED_GET ERROR: Data from GET is not SCENE_SUPPORTED_REPORT.")
            Return False
        End If

        Dim SceneKeyList As New List(Of clsCentralSceneKeys)()
        Dim SKs As clsCentralSceneKeys = Nothing

        Dim SupportedScenes As Byte = mData(2)
        Dim Identical As Boolean = False
        Dim NumberOfKeyAttributes As Byte

        ' Attribute bytes are parsed only when version 1 is not forced and the frame has more than
        ' the header and flags byte. Otherwise every scene gets the version 1 defaults below.
        If (GetVer1 = False) And mData.Length > 4 Then
            If gDebugLog Then LogDebug("Central Scene SCENE_SUPPORTED_REPORT from node " & NodeID.ToString & "=: " & ZWaveAPI.Debug_Frame(mData))
            Try
                'Parse data. Can be done by two methods:
                'Byte 3 bit 1 = 1: All scenes use the same Supported Key Attributes.
                '                      In this case, 4th byte is first supported key attribute for ALL SCENES.
                '                      The ByteCount is the number of subsequent Key Attribute Bytes to the 5th byte.
                'Byte 3 bit 1 = 0: Each scene has a set of Supported Key Attributes.
                '                  In this case, the # of bytes following the # of scenes is 
                '                      parsed as a series of ByteSets.  

                If (mData(3) And &H1) = &H1 Then Identical = True
                ' Bits 1-2 of byte 3 give the number of key attribute bytes per scene, 0 to 3.
                NumberOfKeyAttributes = ((mData(3) And &H6) >> 1)


                If Identical Then

                    ' When all scenes share attributes, every entry copies the same bytes starting
                    ' at index 4.
                    For i = 1 To SupportedScenes

                        SKs = New clsCentralSceneKeys()
                        SKs.SceneNumber = i

                        If mData.Length < (4 + NumberOfKeyAttributes) Then
                            LogDebug("For Node " & NodeID.ToString & ", Central Scene " & i.ToString & " encountered a short data frame. (Bytes per key=" & NumberOfKeyAttributes.ToString & ")")
                            Return False
                        End If

                        SKs.Supported_Keys_1 = mData(4)

                        If NumberOfKeyAttributes > 1 Then
                            SKs.Supported_Keys_2 = mData(5)
                        End If

                        If NumberOfKeyAttributes > 2 Then
                            SKs.Supported_Keys_3 = mData(6)
                        End If

                        SceneKeyList.Add(SKs)

                    Next

                Else
                    'Each Scene's attributes are different, so parse accordingly

                    For i = 1 To SupportedScenes

                        SKs = New clsCentralSceneKeys()
                        SKs.SceneNumber = i
                        ' Each scene's bytes follow the previous one's. Example: 3 scenes with 2
                        ' bytes each start at 4, 6 and 8, so the frame must be at least 10 long.
                        Dim c As Integer = ((i - 1) * NumberOfKeyAttributes) + 4

                        If mData.Length < (c + NumberOfKeyAttributes) Then
                            LogDebug("For Node " & NodeID.ToString & ", Central Scene " & i.ToString & " encountered a short data frame. (Bytes per key=" & NumberOfKeyAttributes.ToString & ")")
                            Return False
                        End If

                        SKs.Supported_Keys_1 = mData(c)

                        If NumberOfKeyAttributes > 1 Then
                            SKs.Supported_Keys_2 = mData(c + 1)
                        End If

                        If NumberOfKeyAttributes > 2 Then
                            SKs.Supported_Keys_3 = mData(c + 2)
                        End If

                        SceneKeyList.Add(SKs)

                    Next
                End If

            Catch ex As Exception

            End Try
        Else
            'NOTE: Z-Stick Gen 5 does not currently support read back of V1 DEVICES.

            If gDebugLog Then LogDebug("Central Scene SCENE_SUPPORTED_REPORT (V1) from node " & NodeID.ToString & "=: " & ZWaveAPI.Debug_Frame(mData))
            Try

                For i = 1 To SupportedScenes

                    SKs = New clsCentralSceneKeys()
                    SKs.SceneNumber = i

                    ' With no attribute bytes to read, every scene gets the fixed mask &H7 in the
                    ' first key byte and none in the others.
                    SKs.Supported_Keys_1 = &H7
                    SKs.Supported_Keys_2 = &H0
                    SKs.Supported_Keys_3 = &H0

                    SceneKeyList.Add(SKs)

                Next

            Catch ex As Exception

            End Try

        End If

        Try
            SceneKeys = SceneKeyList.ToArray
        Catch ex As Exception
            LogDebug("Central Scene Supported Get (Node " & NodeID.ToString & ") exception copying Scenes to SceneKeys array for return: " & ex.Message)
            Return False
        End Try

        If SceneKeys Is Nothing Then
            LogDebug("CENTRAL_SCENE_CENTRAL_SCENE_SUPPORTED_GET ERROR: Scene list is empty.")
            Return False
        End If

        ' Zero supported scenes returns False. SceneKeys has already been replaced with the empty
        ' array.
        If SceneKeys.Length < 1 Then
            LogDebug("CENTRAL_SCENE_CENTRAL_SCENE_SUPPORTED_GET ERROR: Scene list is empty.")
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Returns the raw IRRIGATION_INFO_REPORT, or Nothing when the send fails or throws.
    ''' </summary>
    Friend Function IRRIGATION_INFO_GET(ByVal NodeID As Integer, Optional ByVal Instance As Integer = -1) As Byte()
        Dim sendcmd(1) As Byte
        Dim mData() As Byte = Nothing

        sendcmd(0) = CommandClasses.Types.Irrigation
        sendcmd(1) = ZW_ConstantsEnums.ZW_IRRIGATION.IRRIGATION_SYSTEM_INFO_GET

        Try

            'Setup listener ref
            If Not (mvarAPI.MASTER_Send_Data(NodeID, Instance, sendcmd, True, CommandClasses.Types.Irrigation, New Byte() {ZW_ConstantsEnums.ZW_IRRIGATION.IRRIGATION_SYSTEM_INFO_REPORT}, mData, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False)) Then
                mData = Nothing
            End If
        Catch ex As Exception
            mData = Nothing
        End Try
        Return mData
    End Function

    ''' <summary>
    ''' Starts a valve, or stops the last valve started on that node when the valve ID is 0.
    ''' valve_data packs the valve ID in the low byte and the run time in minutes above it.
    ''' </summary>
    Friend Function IRRIGATION_VALVE_RUN(ByVal valve_data As Integer, ByRef zd As clsZWaveDevice, ByVal noqueue As Boolean, Optional UpdateOnError As Boolean = False) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False
        If InvalidNode(zd.Node_ID) Then Return False

        Dim mCmd() As Byte
        Dim mPercentage As Byte = 0                 '(Currently, not used)
        Dim mValve As Integer = valve_data And &HFF     'BYTE A: Valve ID
        ' The minutes are turned into seconds. Example: &H0A03 is valve 3 for 10 minutes, which is
        ' 600 seconds, sent as MSB 2 and LSB 88 (&H58).
        Dim mMinutes As Integer = (valve_data >> 8) * 60    'BYTE B: Number of Minutes (in seconds)
        Dim mDurationMSB As Byte
        Dim mDurationLSB As Byte

        If mValve > 0 Then
            ' Only the low 16 bits of the seconds count are sent, so the longest run is 65535
            ' seconds (1092 minutes).
            mDurationMSB = (mMinutes And 65280) >> 8    'A | B Number of Minutes
            mDurationLSB = mMinutes And &HFF            'A | B Number of Minutes
            ' The valve is remembered per node here, before the send, so that a later call with
            ' valve 0 can name it.
            LastValveSet(zd.Node_ID) = mValve
        Else
            mDurationMSB = 0    'A | B Number of Minutes
            mDurationLSB = 0    'A | B Number of Minutes
            ' A valve ID of 0 sends a zero duration to the last valve recorded for this node.
            mValve = LastValveSet(zd.Node_ID)
        End If


        mCmd = Zensys.ZWave.FrameGenerator.Zw_IrrigationValveRunFrame(mPercentage, mValve, mDurationMSB, mDurationLSB)

        'Send the Command
        Dim mData() As Byte = Nothing
        ' The frame is sent without waiting for a report. Only the send result decides the return
        ' value.
        If mvarAPI.MASTER_Send_Data(zd.Node_ID, zd.ZWData.CommandClass_Instance, mCmd, False, CommandClasses.Types.NO_CLASS, Nothing, mData, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False) = False Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Data receives the raw IRRIGATION_VALVE_INFO_REPORT. On failure Data is Nothing and the
    ''' result is False.
    ''' </summary>
    Friend Function IRRIGATION_VALVE_INFO_GET(ByVal NodeID As Byte, ByVal valve As Byte, ByVal IsMaster As Boolean, ByRef Data() As Byte) As Boolean

        '   IRRIGATION_VALVE_INFO_GET 
        '   A Z-Wave node 
        '   MAY issue IRRIGATION_VALVE_INFO_GET command frames to Destination node
        '   Command structure:    COMMAND_CLASS_IRRIGATION, IRRIGATION_VALVE_INFO_GET, <Bit7 Master Valve> | <Bits0-6 Valve ID>


        Dim master_byte As Byte
        If IsMaster Then
            ' master_byte stays 0 unless IsMaster is set.
            master_byte = &H1
        End If
        Dim SendCommand As Byte() = Zensys.ZWave.FrameGenerator.Zw_IrrigationValveInfoGetFrame(master_byte, valve)

        Try

            'set listener ref
            If Not (mvarAPI.MASTER_Send_Data(NodeID, -1, SendCommand, True, CommandClasses.Types.Irrigation, New Byte() {ZW_ConstantsEnums.ZW_IRRIGATION.IRRIGATION_VALVE_INFO_REPORT}, Data, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False)) Then
                Data = Nothing
                Return False
            End If
        Catch ex As Exception
            Data = Nothing
            Return False
        End Try
        Return True

    End Function

    Friend Function IRRIGATION_SYSTEM_STATUS_GET(ByVal NodeID As Byte, ByRef Data() As Byte) As Boolean

        '   IRRIGATION_SYSTEM_STATUS_GET 
        '   A Z-Wave node 
        '   MAY issue IRRIGATION_SYSTEM_STATUS_GET command frames to Destination node
        '   Command structure:    COMMAND_CLASS_IRRIGATION, IRRIGATION_SYSTEM_STATUS_GET 

        Dim SendCommand As Byte() = Zensys.ZWave.FrameGenerator.Zw_IrrigationSystemStatusGetFrame()

        Try

            If Not (mvarAPI.MASTER_Send_Data(NodeID, -1, SendCommand, True, CommandClasses.Types.Irrigation, New Byte() {ZW_ConstantsEnums.ZW_IRRIGATION.IRRIGATION_SYSTEM_STATUS_REPORT}, Data, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False)) Then
                Data = Nothing
                Return False
            End If
        Catch ex As Exception
            Data = Nothing
            Return False
        End Try
        Return True

    End Function

    ''' <summary>
    ''' Returns True when a status reply of at least 3 bytes is present. A Data argument that
    ''' already holds 3 or more bytes is accepted without querying the node.
    ''' </summary>
    Friend Function IRRIGATION_SYSTEM_STATUS_GET_Boolean(ByRef zd As clsZWaveDevice, ByVal eWait As ZW_ConstantsEnums.eWaitOrNot, ByVal Priority As Boolean, Optional ByVal Data As Byte() = Nothing) As Boolean

        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False

        Dim bClearToQuery As Boolean = False
        Dim iNode As Integer
        Try

            'Validate route to node
            If Data IsNot Nothing Then
                ' A Data argument shorter than 3 bytes counts as missing and triggers a fresh
                ' query.
                If Data.Length < 3 Then bClearToQuery = True
            Else
                'Send this directly to the node, even if it is a device with Always on Capability . . . there are some irrigation systems out there that ARE always on. Yeesh!
                bClearToQuery = True
            End If

            iNode = (zd.Node_ID)
            ' The node ID is checked only when a query will actually be sent.
            If bClearToQuery And InvalidNode(iNode) Then
                LogDebug("IRRIGATION_SYSTEM_STATUS_GET_Boolean called for " & DeviceName(zd.dvRef) & " but the Node ID could not be found.")
                Return False
            End If


            ' The Boolean result is ignored here. A failed query leaves Data as Nothing, which
            ' falls through to the "incomplete" return below.
            If bClearToQuery Then IRRIGATION_SYSTEM_STATUS_GET(iNode, Data)

            ' Data is passed ByVal, so a reply fetched here is only checked for length and is not
            ' handed back to the caller.
            If Data IsNot Nothing Then
                If Data.Length < 3 Then
                    LogDebug("IRRIGATION_SYSTEM_STATUS_GET_Boolean called for " & DeviceName(zd.dvRef) & ", the request was made but the return was Nothing.")
                    Return False
                Else
                    Return True
                End If

            End If

            LogDebug("IRRIGATION_SYSTEM_STATUS_GET_Boolean called for " & DeviceName(zd.dvRef) & ", the request was made but the return was incomplete.")
            Return False

        Catch ex As Exception
            LogError("Exception getting IRRIGATION_SYSTEM_STATUS for " & DeviceName(zd.dvRef) & " (" & iNode.ToString & ") Ex=" & ex.Message)
            LogDebug("Exception getting IRRIGATION_SYSTEM_STATUS for " & DeviceName(zd.dvRef) & " (" & iNode.ToString & ") Ex=" & ex.Message)
            Return False
        End Try

    End Function

End Class

' Builds Z-Wave frames for thermostat mode, setpoint and state queries, color control and time
' parameters, and sends them through mvarAPI.MASTER_Send_Data or
' mvarAPI.gZWave.Send_To_Collection. Get methods pass a frame from FrameGenerator, or one built
' inline, and return the reply bytes the send leaves behind. The thermostat state Gets return
' Nothing on failure, while the supported, capability and time Gets return the bytes of the text
' "ERROR". Set methods either fan one frame out to a node list and return the collection send's
' Int32, or send to one clsZWaveDevice and then record the new value with UpdateValueMarkChange.
' The setpoint Set converts temperature scale, chooses an encoding width per manufacturer and
' packs the value big-endian, and the color wake-up variant only enqueues bytes on the device
' root's WakeUp_CQ.
Imports System.Text
Imports Scheduler
Imports Zensys
Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses

Partial Friend Class ZWApplication

    ''' <summary>
    ''' The IIf turns eWait into the wait flag, and the send's Boolean result is discarded. The
    ''' caller sees only rByte: Nothing when no reply was stored or when an exception was swallowed.
    ''' The same shape repeats in the mode, operating state, setback and setpoint Gets, with only
    ''' the frame and the class number differing.
    ''' </summary>
    Friend Function THERMOSTAT_THERMOSTAT_FAN_STATE_GET(NodeID As Integer, eWait As ZW_ConstantsEnums.eWaitOrNot, Instance As Integer, Priority As Boolean) As Byte()
        Dim rByte() As Byte = Nothing

        Try
            Dim Frame() As Byte = FrameGenerator.Zw_ThermostatFanStateGetFrame()
            mvarAPI.MASTER_Send_Data(NodeID, Instance, Frame, CBool(IIf(eWait = ZW_ConstantsEnums.eWaitOrNot.Wait, True, False)), 69, {3}, rByte, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, Priority)
            Return rByte
        Catch ex As Exception
        End Try
        Return rByte
    End Function
    ''' <summary>
    ''' Same pattern as the fan state Get, with the mode Get frame and 64 passed as the reply class.
    ''' A failed or unanswered request still returns Nothing rather than an error marker.
    ''' </summary>
    Friend Function THERMOSTAT_THERMOSTAT_MODE_GET(NodeID As Integer, eWait As ZW_ConstantsEnums.eWaitOrNot, Instance As Integer, Priority As Boolean) As Byte()
        Dim rByte() As Byte = Nothing

        Try
            Dim Frame() As Byte = FrameGenerator.Zw_ThermostatModeGetFrame()
            mvarAPI.MASTER_Send_Data(NodeID, Instance, Frame, CBool(IIf(eWait = ZW_ConstantsEnums.eWaitOrNot.Wait, True, False)), 64, {3}, rByte, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, Priority)
            Return rByte
        Catch ex As Exception
        End Try
        Return rByte
    End Function

    ''' <summary>
    ''' Return codes: -1 for a mode outside the enum or a Nothing list, 0 for an empty list,
    ''' otherwise whatever Send_To_Collection returns. The mode is checked first, so an undefined
    ''' mode with an empty list gives -1, not 0.
    ''' </summary>
    Friend Function THERMOSTAT_THERMOSTAT_MODE_SET(Mode As ZW_ConstantsEnums.ZW_Thermostat_Mode_Type, ByRef NodeList As List(Of ZW_ConstantsEnums.ZWExecSet), noqueue As Boolean) As Int32
        If Not System.Enum.IsDefined(GetType(ZW_ConstantsEnums.ZW_Thermostat_Mode_Type), Mode) Then
            Return -1
        End If


        If NodeList Is Nothing Then
            Return -1
        End If
        If NodeList.Count < 1 Then
            Return 0
        End If

        ' The enum's numeric value is the single mode byte in the frame. Convert.ToByte would
        ' throw for a value above 255, and nothing in this method catches that.
        Dim Frame() As Byte = FrameGenerator.Zw_ThermostatModeSetFrame(Convert.ToByte(Mode))
        Return mvarAPI.gZWave.Send_To_Collection(NodeList, Frame, noqueue)

    End Function

    ''' <summary>
    ''' Single-device form. The frame goes to the device's CommandClass_Instance without waiting for
    ''' a reply (wait False, class 0, no expected commands). On success the device value becomes the
    ''' mode's numeric value, and on any send failure the device is marked invalid.
    ''' </summary>
    Friend Function THERMOSTAT_THERMOSTAT_MODE_SET(Mode As ZW_ConstantsEnums.ZW_Thermostat_Mode_Type, ByRef zd As clsZWaveDevice, noqueue As Boolean, Optional UpdateOnError As Boolean = False) As Boolean
        If zd Is Nothing Then
            Return False
        End If


        If zd.ZWData Is Nothing Then
            Return False
        End If

        ' InvalidNode is checked after the null checks because it reads zd.Node_ID.
        If InvalidNode(zd.Node_ID) Then
            Return False
        End If

        If Not System.Enum.IsDefined(GetType(ZW_ConstantsEnums.ZW_Thermostat_Mode_Type), Mode) Then
            Return False
        End If


        Dim Frame() As Byte = FrameGenerator.Zw_ThermostatModeSetFrame(Convert.ToByte(Mode))
        Dim rdata() As Byte = Nothing

        If (mvarAPI.MASTER_Send_Data(zd.Node_ID, zd.ZWData.CommandClass_Instance, Frame, False, 0, Nothing, rdata, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK)) Then
            UpdateValueMarkChange(zd, Mode, "")

            Return True
        Else
            SetDeviceInvalidValue(zd.dvRef)
            Return False
        End If

    End Function
    ''' <summary>
    ''' Always waits for a reply, matched on class 64 and command 5. CByte(node_id) throws for IDs
    ''' above 255, and the Catch turns that into the "ERROR" result like a failed send.
    ''' </summary>
    Friend Function THERMOSTAT_THERMOSTAT_MODE_SUPPORTED_GET(node_id As Integer, Optional Instance As Integer = -1) As Byte()
        Dim Result() As Byte = Nothing
        ' The "ERROR" bytes are the failure marker callers compare against. A successful send
        ' returns Result as the send left it.
        Dim rByte() As Byte = System.Text.Encoding.Default.GetBytes("ERROR")

        Try
            Dim sData() As Byte
            sData = FrameGenerator.Zw_ThermostatModeSupportedGetFrame()
            If (Not mvarAPI.MASTER_Send_Data(CByte(node_id), Instance, sData, True, 64, {5}, Result, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK)) Then
                Return rByte
            Else
                Return Result
            End If
        Catch ex As Exception
            Return rByte
        End Try

    End Function
    ''' <summary>
    ''' Same shape as the fan state Get, with the operating state frame and 66 as the reply class.
    ''' </summary>
    Friend Function THERMOSTAT_THERMOSTAT_OPERATING_STATE_GET(NodeID As Integer, eWait As ZW_ConstantsEnums.eWaitOrNot, Instance As Integer, Priority As Boolean) As Byte()
        Dim rByte() As Byte = Nothing
        Try
            Dim Frame() As Byte = FrameGenerator.Zw_ThermostatOperatingStateGetFrame()
            mvarAPI.MASTER_Send_Data(NodeID, Instance, Frame, CBool(IIf(eWait = ZW_ConstantsEnums.eWaitOrNot.Wait, True, False)), 66, {3}, rByte, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, Priority)
            Return rByte
        Catch ex As Exception
        End Try
        Return rByte
    End Function

    ''' <summary>
    ''' Same shape again, with the setback frame and 71 as the reply class.
    ''' </summary>
    Friend Function THERMOSTAT_THERMOSTAT_SETBACK_GET(NodeID As Integer, eWait As ZW_ConstantsEnums.eWaitOrNot, Instance As Integer, Priority As Boolean) As Byte()
        Dim rByte() As Byte = Nothing

        Try
            Dim Frame() As Byte = FrameGenerator.Zw_ThermostatSetbackGetFrame()
            mvarAPI.MASTER_Send_Data(NodeID, Instance, Frame, CBool(IIf(eWait = ZW_ConstantsEnums.eWaitOrNot.Wait, True, False)), 71, {3}, rByte, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, Priority)
            Return rByte
        Catch ex As Exception
        End Try
        Return rByte
    End Function

    ''' <summary>
    ''' Shared helper, so a caller can build the setpoint Get frame once and reuse it. Any exception
    ''' from FrameGenerator becomes Nothing, which THERMOSTAT_THERMOSTAT_SETPOINT_GET rejects.
    ''' </summary>
    Friend Shared Function THERMOSTAT_THERMOSTAT_SETPOINT_GET_Frame(WhichSetPoint As Byte) As Byte()
        Try

            Return FrameGenerator.Zw_ThermostatSetpointGetFrame(WhichSetPoint)
        Catch ex As Exception
        End Try

        Return Nothing

    End Function
    Friend Function THERMOSTAT_THERMOSTAT_SETPOINT_GET(NodeID As Integer, Frame() As Byte, eWait As ZW_ConstantsEnums.eWaitOrNot, Instance As Integer, Priority As Boolean) As Byte()
        Dim rByte() As Byte = Nothing

        ' A Nothing frame, for example from a failed THERMOSTAT_THERMOSTAT_SETPOINT_GET_Frame
        ' call, returns immediately without sending.
        If (Frame Is Nothing) Then
            Return Nothing
        End If

        Try
            mvarAPI.MASTER_Send_Data(NodeID, Instance, Frame, CBool(IIf(eWait = ZW_ConstantsEnums.eWaitOrNot.Wait, True, False)), 67, {3}, rByte, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, Priority)
            Return rByte
        Catch ex As Exception
        End Try
        Return rByte

    End Function
    ''' <summary>
    ''' Sends a setpoint to one device and returns the send result. The value is converted to the
    ''' device's scale, turned into an integer with 0, 1 or 2 decimal places, and packed into 1, 2
    ''' or 4 bytes. On success the stored device value is the unconverted input, and on failure the
    ''' device is marked invalid only when UpdateOnError is True.
    ''' </summary>
    Friend Function THERMOSTAT_THERMOSTAT_SETPOINT_SET(ToValue As Double, Scale As Byte, zd As clsZWaveDevice, noqueue As Boolean, Optional UpdateOnError As Boolean = False) As Boolean
        If zd Is Nothing Then
            Return False
        End If

        ' Only devices whose ZWData carries command class 67, the same class the setpoint Get
        ' waits on, are accepted.
        If zd.ZWData.CommandClass <> 67 Then
            Return False
        End If

        ' ccs_Type becomes the setpoint type byte at the head of the frame, so only 1 to 13 is
        ' allowed.
        If zd.ZWData.ccs_Type < 1 Or zd.ZWData.ccs_Type > 13 Then
            Return False
        End If

        Try

            Dim sUnits As String = ""
            ' ToValue may be rewritten below, and hsValue keeps the caller's number for
            ' UpdateValueMarkChange.
            Dim hsValue As Double = ToValue
            ' Conversion happens only when the controller's global scale and the Scale argument
            ' disagree (Scale 0 for Celsius, 1 for Fahrenheit, per the comments below). When they
            ' agree, the value is sent as given.
            If (gGlobalTempScaleF And Scale = 0) Then
                'data is celcius, hs is in fahrenheit
                ToValue = Convert_F_to_C(ToValue, sUnits)
            ElseIf (Not gGlobalTempScaleF And Scale = 1) Then
                'data is fahrenheit, hs is in celcius
                ToValue = Convert_C_to_F(ToValue, sUnits)
            End If

            ' VeryOldDevice selects the one-byte whole-number encoding. Because Case Else sets it
            ' too, only these combinations get the four-byte hundredths form: manufacturer 16 with
            ' type &H5442 and ID &H5431; 91, 34, 26 and 8 except their listed type/ID pairs; and
            ' 275 when IsEvolveThermostat is False. Manufacturers 0 and 139 always use one byte.
            Dim VeryOldDevice As Boolean = False
            ' sps gathers precision, size and scale, and SetpointConfigByte packs them into the
            ' frame's configuration byte.
            Dim sps As New ZWSensor_PrecisionScaleSize

            Select Case zd.ZWRoot.Manufacturer_ID
                Case 0 : VeryOldDevice = True
                Case 16 '- Vision
                    If zd.ZWRoot.Manufacturer_Prod_Type = &H5442S And zd.ZWRoot.Manufacturer_Prod_ID = &H5431S Then
                        'Evolve Thermostat can handle 12 bit floats
                    Else
                        VeryOldDevice = True
                    End If
                Case 91 '- GoControl
                    If zd.ZWRoot.Manufacturer_Prod_ID = &H1S And zd.ZWRoot.Manufacturer_Prod_Type = &H1S Then VeryOldDevice = True
                Case 34 '- Compose Technology Ltd.
                    If zd.ZWRoot.Manufacturer_Prod_ID = &H3030S And zd.ZWRoot.Manufacturer_Prod_Type = &H5454S Then VeryOldDevice = True
                Case 26
                    If zd.ZWRoot.Manufacturer_Prod_Type = &H5448S Then VeryOldDevice = True
                Case 8 ' -Danfoss
                    'Danfoss living connect doesn't handle 2bytes precision +12bits mesurment
                    '           it works fine when doing 0 byte precision+1 byte size(16bit)
                    '           it fails when doing 2 byte precision+ 2byte size(32bit) it will decrese the setpoint by 0.2C after we changed it
                    If zd.ZWRoot.Manufacturer_Prod_ID = &H20S And zd.ZWRoot.Manufacturer_Prod_Type = &H7S Then
                        VeryOldDevice = True
                    End If
                Case 139 ' GE Interlogic
                    VeryOldDevice = True
                Case 275 'NEXIA - 3M
                    If clsZwave.IsEvolveThermostat(zd) Then VeryOldDevice = True
                Case Else

                    'see RC-519 and RC-399 the osram versions
                    VeryOldDevice = True
            End Select

            Dim iValue As Integer

            ' Old encoding example: 21.6 rounds to 22 and is sent as 16. Math.Round uses banker's
            ' rounding, so 22.5 also gives 22. Newer encoding example: 21.57 gives 2157, and
            ' Convert.ToInt32 rounds the floating product, so 2156.9999 still becomes 2157.
            If VeryOldDevice = True Then
                'most new devices will handle 12bits
                'some won't

                iValue = Convert.ToInt32(Math.Round(ToValue, 0))
                sps.Precision = 0
                sps.Size = 1
            Else

                iValue = Convert.ToInt32(Math.Round(ToValue, 2) * 100.0R)
                sps.Precision = 2
                sps.Size = 4

            End If
            ' Both branches here run after the old/new choice and override it with tenths in two
            ' bytes, whatever VeryOldDevice was. Example: 21.57 rounds to 21.6, giving 216, which
            ' is sent as 00-D8.
            If clsZwave.IsHorstmann_HRT4ZW_Transmitter(zd) Then

                iValue = Convert.ToInt32(Math.Round(ToValue, 1) * 10.0)
                sps.Precision = 1
                sps.Size = 2

            ElseIf zd.ZWRoot.Manufacturer_ID = &H148S Then   'UEI (PTI) Smart Set Thermostat 
                'this device fails setpoint checking when using 2 byte data and ff sign
                'it seems to interfer when trying to make a positive Celcius value into a hi bit set Farenheit value
                'ei. -4.9C = 23.18F = (hex)17 07
                '    4.9C = 40.58F = (hex)28 3A
                '    sending 17 07 works fine (23.18F)
                '    sending 55.188F (hex)FF 37 fails, it shows 40.46 F (why?)

                iValue = Convert.ToInt32(Math.Round(ToValue, 1) * 10.0)
                sps.Precision = 1
                sps.Size = 2

            End If

            Dim bytVal() As Byte


            ' Bytes are written most significant first, and negatives come out as two's
            ' complement. In two bytes, -4.9 becomes -49, sent as FF-CF. Bits above the chosen
            ' size are dropped, so 300 in one byte is sent as 2C.
            Select Case sps.Size
                Case 1
                    ReDim bytVal(0)
                    bytVal(0) = CByte(iValue And &HFF)

                Case 2
                    ReDim bytVal(1)
                    bytVal(0) = CByte((iValue And &HFF00) >> 8)
                    bytVal(1) = CByte(iValue And &HFF)
                Case 4
                    ReDim bytVal(3)
                    bytVal(0) = CByte((iValue >> 24) And &HFF)
                    bytVal(1) = CByte((iValue And &HFF0000) >> 16)
                    bytVal(2) = CByte((iValue And &HFF00) >> 8)
                    bytVal(3) = CByte(iValue And &HFF)

                ' Sizes set above are only 1, 2 or 4, and this branch repeats the one-byte
                ' packing.
                Case Else
                    ReDim bytVal(0)
                    bytVal(0) = CByte(iValue And &HFF)
            End Select

            ' Hex does not pad, so 2157 in four bytes is logged as 0-0-8-6D.
            Dim sT As String = ""
            For i As Integer = 0 To bytVal.Length - 1
                If i = bytVal.Length - 1 Then
                    sT &= Hex(bytVal(i))
                Else
                    sT &= Hex(bytVal(i)) & "-"
                End If
            Next

            LogDebug("Z-Wave Thermostat - Setting setpoint " & zd.ZWData.ccs_Type.ToString & " to value " & ToValue.ToString & ", Converted=" & iValue.ToString & ", Send as " & sT & ", Scale=" & Scale.ToString)
            ' Scale must be set before SetpointConfigByte is read on the next statement. Otherwise
            ' the configuration byte would carry no scale.
            sps.Scale = Scale

            Dim Frame() As Byte = FrameGenerator.Zw_ThermostatSetpointSetFrame(zd.ZWData.ccs_Type, sps.SetpointConfigByte, bytVal)


            ' Node validity is checked only after the frame is built. An invalid node returns
            ' False without marking the device invalid.
            If InvalidNode(zd.Node_ID) Then
                Return False
            End If

            Dim v As Boolean = False
            Dim rValue() As Byte = Nothing

            ' No reply is awaited, so v reports only whether the send succeeded.
            v = mvarAPI.MASTER_Send_Data(zd.Node_ID, zd.ZWData.CommandClass_Instance, Frame, False, 0, Nothing, rValue, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK)
            If v Then
                Try
                    ' A ResetPoll failure is swallowed so it cannot stop the value update that
                    ' follows a successful send.
                    clsZwave.ResetPoll(zd)
                Catch ex As Exception
                End Try

                ' The stored value is the one passed in, in the controller's scale.
                UpdateValueMarkChange(zd, hsValue, hsValue.ToString)
            Else
                If UpdateOnError Then
                    SetDeviceInvalidValue(zd.dvRef)
                End If
            End If
            Return v

        Catch ex As Exception
            ' The debug line appears only with gDebugLog set, while the error line is always
            ' logged. Either way the method returns False.
            If gDebugLog Then
                LogDebug("Exception in Set_ThermostatSetPoint for " & DeviceName(zd) & ": " & ex.Message)
            End If
            LogError("Exception assembling Thermostat Setpoint frame for " & DeviceName(zd) & " : " & ex.Message)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Same contract as the mode supported Get: always waits, matches class 67 and command 5, and
    ''' returns "ERROR" bytes on send failure or exception.
    ''' </summary>
    Friend Function THERMOSTAT_THERMOSTAT_SETPOINT_SUPPORTED_GET(node_id As Integer, Optional Instance As Integer = -1) As Byte()
        Dim Result() As Byte = Nothing
        Dim rByte() As Byte = System.Text.Encoding.Default.GetBytes("ERROR")

        Try
            Dim sData() As Byte
            sData = FrameGenerator.Zw_ThermostatSetpointSupportedGetFrame()
            If (Not mvarAPI.MASTER_Send_Data(CByte(node_id), Instance, sData, True, 67, {5}, Result, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK)) Then
                Return rByte
            Else
                Return Result
            End If
        Catch ex As Exception
            Return rByte
        End Try

    End Function

    ''' <summary>
    ''' Two-byte frame: class 51, then command 1. The method waits for command 2 of the same class
    ''' and returns "ERROR" bytes on failure or exception.
    ''' </summary>
    Friend Function COLOR_CONTROL_COLOR_CONTROL_CAPABILITY_GET(node_id As Integer, Optional Instance As Integer = -1) As Byte()
        Dim sData(1) As Byte
        Dim Result() As Byte = Nothing

        Dim rByte() As Byte = System.Text.Encoding.Default.GetBytes("ERROR")

        Try
            sData(0) = 51 'cc
            sData(1) = 1 'capability get command

            If (Not mvarAPI.MASTER_Send_Data(CByte(node_id), Instance, sData, True, 51, {2}, Result, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK)) Then
                Return rByte
            Else
                Return Result
            End If
        Catch ex As Exception
            Return rByte
        End Try

    End Function

    ''' <summary>
    ''' Frame layout: 51, 5, pair count, then an ID and state byte for each pair. Two pairs (0,255)
    ''' and (2,128) give 51 5 2 0 255 2 128, seven bytes, which matches the array bound count*2+2.
    ''' The list is checked before Capabilities, so an empty list returns 0 even when Capabilities
    ''' is Nothing.
    ''' </summary>
    Friend Function COLOR_CONTROL_COLOR_CONTROL_STATE_SET(Capabilities As Class_NoObfuscation.COLOR_CONTROL_CAPABILITY_PAIR(), ByRef NodeList As List(Of ZW_ConstantsEnums.ZWExecSet), noqueue As Boolean) As Int32
        If NodeList Is Nothing Then
            Return -1
        End If
        If NodeList.Count < 1 Then
            Return 0
        End If
        If Capabilities Is Nothing Then
            Return -1
        End If
        If Capabilities.Length < 1 Then
            Return -1
        End If

        ' CByte throws for more than 255 pairs, and this method has no Catch.
        Dim CapabilityCount As Byte = CByte(Capabilities.Length)

        Dim sData((CapabilityCount * 2) + 2) As Byte

        sData(0) = 51 'cc
        sData(1) = 5  'set command short form
        sData(2) = CapabilityCount

        Dim i As Integer = 3
        For x As Integer = 0 To CapabilityCount - 1
            sData(i) = Capabilities(x).Capability_ID
            sData(i + 1) = Capabilities(x).Capability_State
            i += 2
        Next

        Return mvarAPI.gZWave.Send_To_Collection(NodeList, sData, noqueue)

    End Function
    ''' <summary>
    ''' Queues a color control command in the Wake-Up Queue
    ''' </summary>
    ''' <param name="Capabilities">COLOR_CONTROL_CAPABILITY_PAIR() the capability-state array of color</param>
    ''' <param name="zd">clsZWaveDevice the device</param>
    ''' <returns>Returns True if successful</returns>
    Friend Function COLOR_CONTROL_COLOR_CONTROL_STATE_SET_WakeUp(Capabilities As Class_NoObfuscation.COLOR_CONTROL_CAPABILITY_PAIR(), ByRef zd As clsZWaveDevice) As Boolean
        ' Null and node checks return False before any bytes are built. Only a Nothing zd.ZWRoot
        ' would fail later, inside the Try.
        If zd Is Nothing Then
            Return False
        End If

        If zd.ZWData Is Nothing Then
            Return False
        End If

        If InvalidNode(zd.Node_ID) Then
            Return False
        End If

        If Capabilities Is Nothing Then
            Return False
        End If
        If Capabilities.Length < 1 Then
            Return False
        End If

        Try
            ' Builds the same byte layout as COLOR_CONTROL_COLOR_CONTROL_STATE_SET, so the queued
            ' command matches what a direct send would carry.
            Dim CapabilityCount As Byte = CByte(Capabilities.Length)
            Dim sData((CapabilityCount * 2) + 2) As Byte

            sData(0) = 51 'cc
            sData(1) = 5  'set command short form
            sData(2) = CapabilityCount

            Dim i As Integer = 3
            For x As Integer = 0 To CapabilityCount - 1
                sData(i) = Capabilities(x).Capability_ID
                sData(i + 1) = Capabilities(x).Capability_State
                i += 2
            Next


            ' The queue is created on first use and lives on the device root. Items are stored as
            ' GENERIC_SEND_BYTES, and nothing is sent here, so True means only that the bytes were
            ' queued.
            If zd.ZWRoot.WakeUp_CQ Is Nothing Then
                zd.ZWRoot.WakeUp_CQ = New Queue()
            End If

            Dim wCQI As New clsWakeUp_Queue_Item
            wCQI.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.GENERIC_SEND_BYTES
            wCQI.send_bytes = sData
            zd.ZWRoot.WakeUp_CQ.Enqueue(wCQI)

            Return True

        Catch ex As Exception
            LogError("Exception putting color control command in the wake-up queue for " & DeviceName(zd) & ":=" & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' An invalid node, a failed send, a missing reply and an exception all return the ASCII bytes
    ''' of "ERROR". Only a failed send logs a warning, and exceptions go to the debug log.
    ''' </summary>
    Friend Function TIME_DATE_GET(NodeID As Byte, Optional Endpoint As Int32 = -1) As Byte()
        If InvalidNode(NodeID) Then
            Return System.Text.Encoding.ASCII.GetBytes("ERROR")
        End If

        Dim rdata(1) As Byte
        Dim rbyte() As Byte = Nothing
        Try
            rdata(0) = 138 'time command class
            rdata(1) = 3   'date get

            ' Waits for command 4 of class 138, one above the Get command 3, on the given
            ' endpoint.
            If (Not mvarAPI.MASTER_Send_Data(NodeID, Endpoint, rdata, True, 138, {4}, rbyte, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK)) Then
                LogWarning("Error getting DATE information for node " & NodeID.ToString & ", Send failed.")
                Return System.Text.Encoding.ASCII.GetBytes("ERROR")
            End If

            If rbyte Is Nothing Then
                Return System.Text.Encoding.ASCII.GetBytes("ERROR")
            End If

            Return rbyte

        Catch ex As Exception
            LogDebug("Exception getting DATE information (Node " & NodeID.ToString & "): " & ex.Message)
            Return System.Text.Encoding.ASCII.GetBytes("ERROR")
        End Try

    End Function

    ''' <summary>
    ''' Same error handling as TIME_DATE_GET; the Get is command 2 of class 139, and the method
    ''' waits for command 3.
    ''' </summary>
    Friend Function TIME_PARAMETERS_TIME_PARAMETERS_GET(NodeID As Byte, Optional Endpoint As Int32 = -1) As Byte()
        If InvalidNode(NodeID) Then
            Return System.Text.Encoding.ASCII.GetBytes("ERROR")
        End If

        Dim rdata(1) As Byte
        Dim rbyte() As Byte = Nothing
        Try
            rdata(0) = 139 'time parameters command class
            rdata(1) = 2   'time parameters get
            If (Not mvarAPI.MASTER_Send_Data(NodeID, Endpoint, rdata, True, 139, {3}, rbyte, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK)) Then
                LogWarning("Error getting TIME PARAMETERS information for node " & NodeID.ToString & ", Send failed.")
                Return System.Text.Encoding.ASCII.GetBytes("ERROR")
            End If

            If rbyte Is Nothing Then
                Return System.Text.Encoding.ASCII.GetBytes("ERROR")
            End If

            Return rbyte

        Catch ex As Exception
            LogDebug("Exception getting TIME PARAMETERS information (Node " & NodeID.ToString & "): " & ex.Message)
            Return System.Text.Encoding.ASCII.GetBytes("ERROR")
        End Try

    End Function

    ''' <summary>
    ''' Pushes the controller's current UTC time to the node with no reply awaited, always at
    ''' endpoint -1. It returns False on an invalid node, a failed send or an exception.
    ''' </summary>
    Friend Function TIME_PARAMETERS_TIME_PARAMETERS_REPORT(NodeID As Byte) As Boolean
        If InvalidNode(NodeID) Then
            Return False
        End If

        Dim rdata(8) As Byte
        Dim rbyte() As Byte = Nothing
        Dim dtUTC As DateTime = Nothing
        Try
            dtUTC = DateTime.Now.ToUniversalTime
            Dim year As UShort = Convert.ToUInt16(dtUTC.Year)
            rdata(0) = 139 'time parameters command class
            rdata(1) = 3   'time parameters report
            ' The year takes two bytes, high then low. Because year is a UShort, shifting it right
            ' by 8 already fits in a byte.
            rdata(2) = Convert.ToByte((year >> 8))         'year
            rdata(3) = Convert.ToByte(year And &HFF)     'year
            rdata(4) = Convert.ToByte(dtUTC.Month)   'month
            rdata(5) = Convert.ToByte(dtUTC.Day)     'day
            rdata(6) = Convert.ToByte(dtUTC.Hour)           'hour
            rdata(7) = Convert.ToByte(dtUTC.Minute)         'minute
            rdata(8) = Convert.ToByte(dtUTC.Second)         'second

            If (Not mvarAPI.MASTER_Send_Data(NodeID, -1, rdata, False, 138, Nothing, rbyte, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK)) Then
                LogWarning("Error Sending TIME_PARAMETERS_REPORT information to node " & NodeID.ToString & ", Send failed.")
                Return False
            Else
                Return True
            End If

        Catch ex As Exception
            LogDebug("Exception Sending TIME PARAMETERS REPORT (Node " & NodeID.ToString & "): " & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' The fields of UTCTime are sent exactly as given, with no time-zone conversion here. The
    ''' caller must pass a UTC value to get UTC on the device.
    ''' </summary>
    Friend Function TIME_PARAMETERS_TIME_PARAMETERS_SET(NodeID As Byte, Endpoint As Int32, UTCTime As DateTime) As Boolean
        If InvalidNode(NodeID) Then
            Return False
        End If

        Dim rdata(8) As Byte
        Dim rbyte() As Byte = Nothing
        Try
            '0x8B 0x01 YYYY MM DD hh mm ss
            rdata(0) = 139
            rdata(1) = 1
            Dim year As UShort = Convert.ToUInt16(UTCTime.Year)
            rdata(2) = Convert.ToByte((year >> 8) And &HFF)         'year
            rdata(3) = Convert.ToByte(year And &HFF)     'year
            rdata(4) = Convert.ToByte(UTCTime.Month)   'month
            rdata(5) = Convert.ToByte(UTCTime.Day)     'day
            rdata(6) = Convert.ToByte(UTCTime.Hour)           'hour
            rdata(7) = Convert.ToByte(UTCTime.Minute)         'minute
            rdata(8) = Convert.ToByte(UTCTime.Second)         'second

            ' No reply is awaited; True means only that the send succeeded.
            If (Not mvarAPI.MASTER_Send_Data(NodeID, Endpoint, rdata, False, 139, Nothing, rbyte, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK)) Then
                LogWarning("Error setting TIME PARAMETERS information for node " & NodeID.ToString & ", Send failed.")
                Return False
            End If

            Return True

        Catch ex As Exception
            LogDebug("Exception setting TIME PARAMETERS information (Node " & NodeID.ToString & "): " & ex.Message)
            Return False
        End Try

    End Function

End Class

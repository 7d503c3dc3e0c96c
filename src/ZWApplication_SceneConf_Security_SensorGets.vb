' Builds Z-Wave command frames for meter reset, scene actuator and scene controller configuration,
' screen, security, sensor alarm, binary sensor and multilevel sensor commands, and sends them
' through mvarAPI.MASTER_Send_Data, a device's own API, an interface looked up per node and home
' ID, or the gZWave list senders. Get methods pass the frame together with the expected command
' class and report command bytes, then return whatever report is left in the ByRef buffer. The
' form that signals failure varies by method: Nothing, the bytes of "ERROR", False, the string
' "ERROR", or -1, so each caller must test for the form its method uses. Parsing here covers the
' manufacturer report fields, the security scheme reply and the binary sensor supported bitmask.
' Multilevel sensor reads are split into a shared frame builder and a sender that takes the built
' frame.
Imports System.Text
Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses
Imports Zensys.ZWave.FrameGenerator
Imports Zensys.ZWave.CommandClasses.Meter
Imports ZW_ConstantsEnums
Imports ZW_ControllerConst
Partial Friend Class ZWApplication

    ''' <summary>
    ''' Sends a two-byte meter reset to every execution entry in NodeList in one collection send. It
    ''' returns -1 for a Nothing list or an exception, 0 for an empty list, and otherwise whatever
    ''' Send_To_Collection returns. NoQueue is passed through unchanged.
    ''' </summary>
    Friend Function METER_METER_RESET(ByRef NodeList As List(Of ZWExecSet), ByVal NoQueue As Boolean) As Int32
        If NodeList Is Nothing Then Return -1
        If NodeList.Count() < 1 Then Return 0

        Try

            Dim Data(1) As Byte
            Data(0) = Zensys.ZWave.CommandClasses.Types.Meter
            Data(1) = Zensys.ZWave.CommandClasses.Meter.Commands.Meter_Reset 'reset the meter

            Return mvarAPI.gZWave.Send_To_Collection(NodeList, Data, NoQueue)

        Catch ex As Exception
            Util.LogError("Command to reset meter device(s) failed - exception: " & ex.Message)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Stores manufacturer, product type and product ID from a manufacturer specific report whose
    ''' first two bytes are the header. Each value is a big-endian pair read from bytes 2 to 7, so
    ''' mf needs at least 8 entries. For example, mf(2)=&amp;H01 and mf(3)=&amp;H0F give 15 + 1*256
    ''' = 271.
    ''' </summary>
    Friend Sub SaveManufacID(ByRef zd As clsZWaveDevice, ByRef mf() As Byte)
        If zd Is Nothing Then Exit Sub

        '*************************************************************************************
        ' MANUFACTURER SPECIFIC REPORT
        ' byte     contents                 class        implementation
        ' -----    -------------------      ---------    ----------------------------------------
        ' Root        HIGH BYTE of MANUFAC     Reference    (Manufacturer_ID >> 8) & 0x00FF;
        ' Root        LOW BYTE of MANUFAC      Reference    (Manufacturer_ID) & 0x00FF;
        ' Root        HIGH BYTE of PROD TYPE   Reference    (Manufacturer_Prod_Type >> 8) & 0x00FF;
        ' Root        LOW BYTE of PROD TYPE    Reference    (Manufacturer_Prod_Type) & 0x00FF;
        ' Root        HIGH BYTE of PROD ID     Reference    (Manufacturer_Prod_ID >> 8)  & 0x00FF;
        ' Root        LOW BYTE of PROD ID      Reference    (Manufacturer_Prod_ID)       & 0x00FF;
        '*************************************************************************************

        zd.ZWRoot.Manufacturer_ID = mf(3) + (mf(2) * 256)
        zd.ZWRoot.Manufacturer_Prod_Type = mf(5) + (mf(4) * 256)
        zd.ZWRoot.Manufacturer_Prod_ID = mf(7) + (mf(6) * 256)

        ' A Nothing or empty name from the lookup is logged as UNKNOWN, so the log line always has
        ' text inside the brackets.
        Dim sManuf As String = clsZwave.MfgIDToString(zd.ZWRoot.Manufacturer_ID)
        If sManuf Is Nothing Then sManuf = ""
        If sManuf = "" Then sManuf = "UNKNOWN"

        Util.LogInfo("Manufacturer information for node " & zd.Node_ID.ToString _
            & ", ID: " & zd.ZWRoot.Manufacturer_ID.ToString & "=" & Hex(zd.ZWRoot.Manufacturer_ID) & "H (" & sManuf & ")" _
            & ", Type: " & zd.ZWRoot.Manufacturer_Prod_Type.ToString() & "=" & Hex(zd.ZWRoot.Manufacturer_Prod_Type) & "H" _
            & ", ID: " & zd.ZWRoot.Manufacturer_Prod_ID.ToString() & "=" & Hex(zd.ZWRoot.Manufacturer_Prod_ID) & "H")

    End Sub
    ''' <summary>
    ''' Reads one scene's actuator configuration. It sends through the interface that Globals.DM
    ''' returns for this node and home ID rather than through mvarAPI. It returns the report bytes,
    ''' or Nothing for an invalid node, an unknown interface, an exception or no report.
    ''' </summary>
    Friend Function SCENE_ACTUATOR_CONF_SCENE_ACTUATOR_CONF_GET(ByVal Node_ID As Byte, ByVal HomeID As String, ByVal scene_id As Integer) As Byte()
        Dim frame() As Byte
        Dim rpt() As Byte = Nothing
        Dim msg As String = ""

        If ZWave_Utils.InvalidNode(Node_ID) Then Return Nothing

        Dim api As ZWaveAPI = Nothing

        ' Convert.ToByte runs before the Try, so a scene_id outside 0 to 255 throws
        ' OverflowException to the caller instead of returning Nothing.
        frame = Zw_SceneActuatorConfGetFrame(Convert.ToByte(scene_id))
        Try
            api = Globals.DM.GetNodeIF(Node_ID, HomeID)
            If api Is Nothing Then Return Nothing

            ' The wait flag is True and the Scene_Actuator_Conf class is passed with its Report
            ' command, so rpt ends up holding the reply, or stays Nothing if none arrives.
            api.MASTER_Send_Data(Node_ID, -1, frame,
                            True, Types.Scene_Actuator_Conf, _
                            New Byte() {Scene_Actuator_Conf_Commands.Scene_Actuator_Conf_Report}, rpt, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False)
        Catch ex As Exception
            rpt = Nothing
        End Try
        If rpt Is Nothing Then Return Nothing
        Return rpt
    End Function
    ''' <summary>
    ''' Sends a scene actuator configuration Set built from scene_id, duration, a dimming byte and
    ''' level. It returns "" on success with no report, the report decoded with Encoding.Default if
    ''' one came back, or "ERROR" on a failed send or an exception.
    ''' </summary>
    Friend Function SCENE_ACTUATOR_CONF_SCENE_ACTUATOR_CONF_SET(ByVal dv As clsZWaveDevice, ByVal scene_id As Integer, ByVal duration As Integer, ByVal level As Integer) As String
        ' level definitions:
        '   0 is 0%
        '   FF is 100%
        '   or 1 to 99 for dimming (100% "dims'), only the controlling nodes will understand this (end devices might not), so if needed you can trick HS into sending this using a plain slider control (VSP), not a special "dim slider"

        Dim SceneCmd(5) As Byte
        Dim rpt() As Byte = Nothing
        Dim msg As String = ""

        SceneCmd(0) = Types.Scene_Actuator_Conf
        SceneCmd(1) = Scene_Actuator_Conf_Commands.Scene_Actuator_Conf_Set
        ' CByte, and the implicit conversion of level below, happen outside the Try, so values
        ' outside 0 to 255 raise an exception to the caller rather than producing "ERROR".
        SceneCmd(2) = CByte(scene_id)
        SceneCmd(3) = CByte(duration)
        ' Byte 4 is chosen as follows. Level 255 on a device whose root node type is Switch_Binary
        ' gets &H80. Level 255 on any other node type gets &H0. Every other level gets &H80. For
        ' example, level 50 always sends &H80 followed by 50.
        If level = 255 Then
            If dv.ZWRoot.Node_Type = Zensys.ZWave.GenericDevices.Types.Switch_Binary Then
                SceneCmd(4) = &H80 'dimming request, level as above is used
            Else
                SceneCmd(4) = &H0 'switch on, max value
            End If
        Else
            SceneCmd(4) = &H80 'dimming request, level as above is used
        End If
        SceneCmd(5) = level

        Try

            ' No report is requested here (wait False, class 0, no expected command), so success
            ' normally leaves rpt Nothing and the method returns "".
            If dv.API.MASTER_Send_Data(dv.Node_ID, -1, SceneCmd, False, 0, Nothing, rpt, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False) Then
                If rpt Is Nothing Then
                    msg = ""
                Else
                    msg = (System.Text.Encoding.Default.GetString(rpt))
                End If
            Else
                msg = "ERROR"
            End If

        Catch ex As Exception
            msg = "ERROR"
        End Try
        Return msg

    End Function
    ''' <summary>
    ''' Asks a scene controller which scene and duration are tied to a group. It sends through the
    ''' device's own API and returns the report, or Nothing when zd is Nothing, the node is invalid,
    ''' an exception occurs or no reply comes back.
    ''' </summary>
    Friend Function SCENE_CONTROLLER_CONF_SCENE_CONTROLLER_CONF_GET(ByVal zd As clsZWaveDevice, ByVal group As Byte) As Byte()
        If zd Is Nothing Then Return Nothing
        If ZWave_Utils.InvalidNode(zd.Node_ID) Then Return Nothing

        Dim frame(2) As Byte
        Dim rpt() As Byte = Nothing
        Dim msg As String = ""

        frame(0) = Types.Scene_Controller_Conf
        frame(1) = Scene_Controller_Conf_Commands.Scene_Controller_Conf_Get
        frame(2) = group
        Try
            zd.API.MASTER_Send_Data(zd.Node_ID, -1, frame,
                        True, Types.Scene_Controller_Conf, _
                        New Byte() {Scene_Controller_Conf_Commands.Scene_Controller_Conf_Report}, rpt, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False)
        Catch ex As Exception
            rpt = Nothing
        End Try

        Return rpt
    End Function
    ''' <summary>
    ''' Assigns scene_id and duration to a controller button at nodeid. The frame starts with two
    ''' fixed header bytes followed by button, scene and duration. It returns "" when
    ''' MASTER_Send_Data reports success and "ERROR" otherwise.
    ''' </summary>
    Friend Function SCENE_CONTROLLER_CONF_SCENE_CONTROLLER_CONF_SET(ByVal nodeid As Integer, ByVal scene_id As Integer, ByVal duration As Integer, ByVal button_number As Integer) As String
        'HS3 will call the SETTER
        Dim SceneCmd(4) As Byte
        Dim rpt() As Byte = Nothing
        Dim msg As String = "ERROR"

        SceneCmd(0) = 45
        SceneCmd(1) = 1
        ' The three CByte conversions run before the Try, so values above 255 or below 0 throw to
        ' the caller.
        SceneCmd(2) = CByte(button_number)
        SceneCmd(3) = CByte(scene_id)
        SceneCmd(4 + 0) = CByte(duration)


        Util.LogDebug("SET SCENE CONFIG IN CONTROLLER AT NODE " & nodeid.ToString & " FOR SCENE " & scene_id.ToString & " ON BUTTON " & button_number.ToString)

        Try

            If mvarAPI.MASTER_Send_Data(nodeid, -1, SceneCmd, False, 0, Nothing, rpt, False, ZWSecureTrans.Undefined, ZWCRC16Trans.Undefined, transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False) = False Then
                Return "ERROR"
            Else
                Return ""
            End If
        Catch ex As Exception
            ' msg was set to "ERROR" at declaration and never changed, so the exception path also
            ' ends by returning "ERROR".
            GoTo DoneError
        End Try
DoneError:
        Return msg
    End Function
    ''' <summary>
    ''' Requests a screen report from NodeID, optionally for one Instance, and waits only when eWait
    ''' is Wait. It returns rpt whatever the send result is, so Nothing covers both no reply and an
    ''' exception.
    ''' </summary>
    Friend Function SCREEN_MD_SCREEN_MD_GET(ByVal NodeID As Int32, ByVal eWait As eWaitOrNot, Optional ByVal Instance As Int32 = -1) As Byte()
        Dim frame() As Byte
        Dim rpt() As Byte = Nothing

        Try

            'NOTE: need to return ALL readings (current value), otherwise incomplete data
            frame = Zw_ScreenMdGetFrame(1, 0)

            mvarAPI.MASTER_Send_Data(NodeID, Instance,
                            frame,
                            Util.IIf(eWait = eWaitOrNot.Wait, True, False), Types.Screen_MD, _
                            New Byte() {6}, rpt, False, ZWSecureTrans.Undefined, ZWCRC16Trans.Undefined, transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False)

            Return rpt

        Catch ex As Exception
            rpt = Nothing
            GoTo DoneError
        End Try
DoneError:
        Return rpt
    End Function
    ''' <summary>
    ''' Sends a security commands supported Get without waiting. It returns True whenever
    ''' MASTER_Send_Data reports success and False on failure or exception. Any report left in rpt
    ''' is discarded, so True only means the send went through.
    ''' </summary>
    Friend Function SECURITY_SECURITY_COMMANDS_SUPPORTED_GET(ByVal node_id As Integer, Optional ByVal Instance As Integer = -1) As Boolean

        Dim frame() As Byte
        Dim rpt() As Byte = Nothing

        Try

            frame = Zw_SecurityCommandsSupportedGetFrame()

            If mvarAPI.MASTER_Send_Data(node_id, Instance,
                            frame,
                            False, Types.Security, _
                            New Byte() {Security.Commands.SecurityCommandsSupportedReport}, rpt, False, ZWSecureTrans.Undefined, ZWCRC16Trans.Undefined, transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False) = False Then
                Return False

            End If
            Return True
        Catch ex As Exception
            Return False

        End Try

    End Function
    ''' <summary>
    ''' Asks a node for its security schemes, sending the request with ZWSecureTrans.UnSecured, and
    ''' waits for a scheme report. It returns False for an invalid node, a failed send, an
    ''' exception, no report, or a report that is too short or has the wrong class or command.
    ''' </summary>
    Friend Function SECURITY_SECURITY_SCHEME_GET(ByVal NodeID As Int32) As Boolean
        'supports only the correct type

        Dim frame(2) As Byte
        Dim rpt() As Byte = Nothing
        Dim SupportedSecuritySchemesrpt As Byte
        Dim SupportedSecuritySchemesreq As Byte

        If ZWave_Utils.InvalidNode(NodeID) Then Return False
        ' The requested scheme byte is 0, and the check further down tests the reported byte
        ' against this same value.
        SupportedSecuritySchemesreq = &H0

        frame(0) = Types.Security
        frame(1) = Security.Commands.SecuritySchemeGet
        frame(2) = SupportedSecuritySchemesreq
        Try

            If mvarAPI.MASTER_Send_Data(NodeID, -1,
                                  frame, True, Types.Security,
                                  New Byte() {Security.Commands.SecuritySchemeReport}, rpt, False, ZW_ConstantsEnums.ZWSecureTrans.UnSecured, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False) = False Then
                Return False
            End If
            If rpt Is Nothing Then Return False

        Catch ex As Exception
            Return False
        End Try


        ' The guards run in order so rpt(2) is only read after the length and header have been
        ' confirmed.
        If rpt.Length < 3 Then Return False
        If rpt(0) <> Types.Security Then Return False
        If rpt(1) <> Security.Commands.SecuritySchemeReport Then Return False

        SupportedSecuritySchemesrpt = rpt(2)
        ' Because the requested mask is 0, rpt(2) And 0 is always 0. So any report that passes the
        ' header checks returns True whatever scheme bits it carries; for example, rpt(2)=&H01
        ' gives 0 = 0.
        If (SupportedSecuritySchemesrpt And SupportedSecuritySchemesreq) = SupportedSecuritySchemesreq Then Return True
        Return False


    End Function
    ''' <summary>
    ''' Sends a sensor alarm Get for SensorType, waits, and passes Priority through to
    ''' MASTER_Send_Data. It returns the report on success, or the Encoding.Default bytes of "ERROR"
    ''' on a failed send or an exception. A successful send can still return Nothing if no report
    ''' was stored.
    ''' </summary>
    Friend Function SENSOR_ALARM_SENSOR_ALARM_GET(ByVal node_id As Integer,
                              ByVal SensorType As ZW_ConstantsEnums.ZW_SENSOR_ALARM_TYPES,
                              ByVal Instance As Integer,
                              ByVal Priority As Boolean) As Byte()
        '*******************************************************************************************
        'INPUT VARS  : SensorType - [0x00=All; 0x01=General; 0x02=Smoke; 0x03=CO; 0x04=CO2; 
        '                           0x05=Heat; 0x06=Water; Access = READ ONLY]
        '*************************************************************************************
        Dim frame() As Byte, ret() As Byte = Nothing
        Dim retnorpt() As Byte = System.Text.Encoding.Default.GetBytes("ERROR")
        Try
            frame = Zw_SensorAlarmGetFrame(SensorType)
            If mvarAPI.MASTER_Send_Data(node_id, Instance,
                            frame, True, 156, New Byte() {SENSOR_ALARM_REPORT}, ret, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, Priority) = False Then
                Return retnorpt
            Else
                Return ret
            End If
        Catch ex As Exception
            Return retnorpt
        End Try

    End Function
    ''' <summary>
    ''' Builds a sensor alarm Set from a mode, a single silence mask byte and a silence duration in
    ''' seconds, then sends it to every node in the comma-style NodeList string through
    ''' Send_To_NodeList_Real. It returns 0 when the list converts to Nothing or to no nodes.
    ''' </summary>
    Friend Function SENSOR_ALARM_SENSOR_ALARM_SET(ByVal AlarmMode As ZW_ConstantsEnums.ZW_SENSOR_ALARM_MODE,
                                                  ByVal AlarmSilenceMASK As ZW_ConstantsEnums.ZW_SENSOR_ALARM_MASKS,
                                                  ByVal SilenceDurationSec As UInt16,
                                                  ByVal NodeList As String, ByVal noqueue As Boolean) As Int32

        Dim Data() As Byte
        Dim bAlarmSilenceMaskList(0) As Byte
        Dim bSilenceDuration(1) As Byte

        'Alarm Silence Duration is Uint16 in seconds,
        'Convert into " Alarm Silence Duration MSB", " Alarm Silence Duration LSB"
        bSilenceDuration(0) = (SilenceDurationSec And &HFF00) >> 8
        bSilenceDuration(1) = SilenceDurationSec And &HFF

        ' Convert.ToByte throws OverflowException for an enum value above 255. There is no Try
        ' here, so that exception reaches the caller.
        Dim bAlarmMode As Byte = Convert.ToByte(AlarmMode)

        'Convert into One Byte Lis
        bAlarmSilenceMaskList(0) = Convert.ToByte(AlarmSilenceMASK)

        'Build Frame.

        Data = Zw_SensorAlarmSetFrame(
                                    bAlarmMode,
                                    bSilenceDuration(0),
                                    bSilenceDuration(1),
                                    1,
                                    bAlarmSilenceMaskList
                                    )


        ' The frame is built before the node list is checked, so an empty list still costs the
        ' frame build but sends nothing.
        Dim nodes = ZWave_Utils.Convert_NodeList_String_to_Byte_List(NodeList)
        If nodes Is Nothing Then Return 0
        If nodes.Count() = 0 Then Return 0

        Return mvarAPI.gZWave.Send_To_NodeList_Real(nodes.ToArray(), Data, noqueue)

    End Function
    ''' <summary>
    ''' Asks a node which alarm types it supports and waits for the supported report. It returns the
    ''' report on success and the "ERROR" bytes on a failed send or an exception.
    ''' </summary>
    Friend Function SENSOR_ALARM_SENSOR_ALARM_SUPPORTED_GET(ByVal node_id As Integer,
                                              Optional ByVal Instance As Integer = -1) As Byte()
        '*************************************************************************************
        'INPUT VARS  : node_id        - Node ID
        '*************************************************************************************
        Dim frame() As Byte, ret() As Byte = Nothing
        Dim retnorpt() As Byte = System.Text.Encoding.Default.GetBytes("ERROR")
        Try
            frame = Zw_SensorAlarmSupportedGetFrame()
            If mvarAPI.MASTER_Send_Data(node_id, Instance,
                            frame, True, 156, New Byte() {SENSOR_ALARM_SUPPORTED_REPORT}, ret, False, ZWSecureTrans.Undefined, ZWCRC16Trans.Undefined, transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False) = False Then
                Return retnorpt
            Else
                Return ret
            End If

        Catch ex As Exception
            Return retnorpt
        End Try
    End Function
    ''' <summary>
    ''' Plain binary sensor read with no sensor type byte. The node ID is narrowed with CByte, so
    ''' IDs above 255 throw and are caught, returning Nothing. The report is returned regardless of
    ''' the send result.
    ''' </summary>
    Friend Function SENSOR_BINARY_SENSOR_BINARY_GET(ByVal node_id As Integer, ByVal eWait As eWaitOrNot,
                                                    ByVal Instance As Integer, ByVal Priority As Boolean) As Byte()

        Dim frame(1) As Byte
        Dim rpt() As Byte = Nothing
        Try

            'Sensor binary: SENSOR_BINARY_SENSOR_BINARY_GET
            frame(0) = &H30
            frame(1) = &H2

            mvarAPI.MASTER_Send_Data(CByte(node_id), Instance, frame, Util.IIf(eWait = eWaitOrNot.Wait, True, False), &H30, New Byte() {&H3}, rpt, False, ZWSecureTrans.Undefined, ZWCRC16Trans.Undefined, transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, Priority)

            Return rpt


        Catch ex As Exception
            rpt = Nothing
        End Try
        Return rpt

    End Function
    ''' <summary>
    ''' Binary sensor read for one sensor type. A reply counts only if it has at least four bytes
    ''' and byte 3 matches the requested type. A shorter report, or one for another type, returns
    ''' Nothing, as do no reply and an exception. Nothing therefore cannot tell these cases apart.
    ''' </summary>
    Friend Function SENSOR_BINARY_SENSOR_BINARY_GET_V2(ByVal node_id As Integer, ByVal Sensor As SENSOR_BINARY_SENSOR_TYPE, ByVal eWait As eWaitOrNot, ByVal Instance As Integer, ByVal Priority As Boolean) As Byte()
        Dim frame(2) As Byte
        Dim rpt() As Byte = Nothing

        Try

            'SENSOR_BINARY_SENSOR_BINARY_GET [0x30][0x02][SENSOR_TYPE]
            frame(0) = 48
            frame(1) = 2
            frame(2) = Sensor

            mvarAPI.MASTER_Send_Data(CByte(node_id), Instance, frame, Util.IIf(eWait = eWaitOrNot.Wait, True, False), 48, New Byte() {3}, rpt, False, ZWSecureTrans.Undefined, ZWCRC16Trans.Undefined, transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, Priority)

            'no V2 report for this sensor, return nothing
            If rpt Is Nothing Then Return Nothing
            If rpt.Length < 4 Then Return Nothing
            If rpt(3) <> Sensor Then Return Nothing

            'else: is a V2 report, return it
            Return rpt

        Catch ex As Exception
            rpt = Nothing
        End Try
        Return rpt

    End Function
    ''' <summary>
    ''' Requests the list of supported binary sensor types. It returns the raw report for
    ''' Handle_SENSOR_BINARY_SUPPORTED_SENSOR_REPORT to decode, or Nothing after an exception.
    ''' </summary>
    Friend Function SENSOR_BINARY_SUPPORTED_GET_SENSOR(ByVal node_id As Integer, ByVal eWait As eWaitOrNot, ByVal Instance As Integer, ByVal Priority As Boolean) As Byte()
        Dim frame(1) As Byte
        Dim rpt() As Byte = Nothing

        Try

            'Sensor binary: SENSOR_BINARY_SUPPORTED_GET_SENSOR
            frame(0) = &H30
            frame(1) = &H1

            mvarAPI.MASTER_Send_Data(CByte(node_id), Instance, frame, Util.IIf(eWait = eWaitOrNot.Wait, True, False), &H30, New Byte() {&H4}, rpt, False, ZWSecureTrans.Undefined, ZWCRC16Trans.Undefined, transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, Priority)

            Return rpt


        Catch ex As Exception
            rpt = Nothing
        End Try
        Return rpt
    End Function
    ''' <summary>
    ''' Decodes a binary sensor supported report into the list of sensor type numbers whose bits are
    ''' set. It stores the whole raw report in Data.Support_Byte. It returns False for Nothing
    ''' arguments, fewer than 3 bytes, a wrong header or an exception.
    ''' </summary>
    Friend Function Handle_SENSOR_BINARY_SUPPORTED_SENSOR_REPORT(ByVal bte() As Byte, ByRef Data As clsZWaveDataV3dot0, ByRef Sensors() As ZW_ConstantsEnums.SENSOR_BINARY_SENSOR_TYPE) As Boolean

        If Data Is Nothing Then Return False
        If bte Is Nothing Then Return False

        If bte.Length < 3 Then Return False


        Dim Sensorlist As New List(Of ZW_ConstantsEnums.SENSOR_BINARY_SENSOR_TYPE)
        Dim CurSensor As ZW_ConstantsEnums.SENSOR_BINARY_SENSOR_TYPE = 253 'just init to an "unknown" sensor type
        Try

            If bte(0) = SENSOR_BINARY And bte(1) = SENSOR_BINARY_SUPPORTED_SENSOR_REPORT Then
                'valid sensor report
            Else
                'not a sensor sensor report
                Return False
            End If

            ' Sensors is cleared before decoding, so after an exception it stays Nothing rather
            ' than keeping an earlier list.
            Sensors = Nothing
            Data.Support_Byte = bte

            Dim BitCnr As Byte
            Dim SensorNum As Byte
            For x As Integer = 2 To bte.Length - 1
                For c As Byte = 0 To 7
                    ' The bit number is (byte index - 2) * 8 + bit, counting from the first mask
                    ' byte. For example, bte(2)=&H06 sets bits 1 and 2, giving sensors 1 and 2,
                    ' and bte(3)=&H01 gives sensor 8. A report with a 35th byte makes the bit
                    ' number 256, so CByte throws and the method returns False.
                    BitCnr = CByte((x - 2) * 8 + c)
                    SensorNum = BitCnr
                    ' Number 0, bit 0 of the first mask byte, is skipped even when set, so it
                    ' never appears in Sensors.
                    If SensorNum = 0 Then Continue For 'All

                    Dim Value As Byte = CByte(2 ^ c)
                    If (bte(x) And Value) Then
                        Sensorlist.Add(SensorNum)
                    End If
                Next
            Next

            Sensors = Sensorlist.ToArray()
            Return True


        Catch ex As Exception
            Util.LogError("Exception handling SENSOR BINARY SUPPORTED SENSOR REPORT: " & ex.Message)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Builds a multilevel sensor Get frame from the command class version, sensor type and
    ''' requested scale. Versions below 5 get the two-byte form with no type or scale. Version 5 and
    ''' above add the type byte and a scale byte, with the scale held in bits 3 and up.
    ''' </summary>
    Friend Shared Function SENSOR_MULTILEVEL_SENSOR_MULTILEVEL_GET_Frame(ByVal CCVer As Byte,
                                                              ByVal SensorType As Byte, ByVal SensorScale As Byte) As Byte()
        Try


            If CCVer < 5 Then
                'old school
                Return New Byte() {&H31, &H4}
            End If

            Dim frm() As Byte = {&H31, &H4, 0, 0}

            frm(2) = SensorType
            Dim newscale As Byte = 0
            ' Scale selection: Luminance always uses 1. Temperatures and the velocity-to-air-flow
            ' group use 1 only when SensorScale is nonzero and gGlobalTempScaleF is True. Tank
            ' capacity and distance use 2 under the same two conditions. Every other type uses 0.
            Select Case CType(SensorType, ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type)

                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Luminance
                    newscale = 1
                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Air_Temperature,
                     ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Water_Temperature,
                     ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Soil_Temperature
                    'hard force to "F" scale...
                    If SensorScale And -1 Then
                        If Globals.gGlobalTempScaleF = True Then newscale = 1 'F
                    End If


                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Velocity,
                     ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Atmospheric_Pressure,
                     ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Barometric_Pressure,
                     ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Dew_Point,
                     ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Rain_Rate,
                     ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Tide_Level,
                     ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Weight,
                     ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Air_Flow
                    If SensorScale And -1 Then
                        If Globals.gGlobalTempScaleF = True Then newscale = 1
                    End If

                    'ft
                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Tank_Capacity,
                     ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Distance
                    If SensorScale And -1 Then
                        If Globals.gGlobalTempScaleF = True Then newscale = 2
                    End If

            End Select
            ' Shifting left by 3 places the scale in bits 3 to 4. For example, Air_Temperature
            ' with SensorScale 1 while gGlobalTempScaleF is True gives newscale 1 and frm(3) = 8.
            ' With the flag False it gives 0.
            frm(3) = newscale << 3

            SENSOR_MULTILEVEL_SENSOR_MULTILEVEL_GET_Frame = frm
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Sends a frame built by SENSOR_MULTILEVEL_SENSOR_MULTILEVEL_GET_Frame. It returns the report
    ''' on success and the "ERROR" bytes when Frame is Nothing, the send fails or an exception
    ''' occurs.
    ''' </summary>
    Friend Function SENSOR_MULTILEVEL_SENSOR_MULTILEVEL_GET(ByVal node_id As Integer, ByVal eWait As eWaitOrNot, ByVal Instance As Integer, ByVal Frame() As Byte, ByVal Priority As Boolean) As Byte()
        Dim mfr() As Byte = Nothing
        Dim rptnorpt() As Byte = System.Text.Encoding.Default.GetBytes("ERROR")

        If Frame Is Nothing Then Return rptnorpt
        Try
            ' Get unit defined in the frame header
            ' SENSOR_MULTILEVEL_REPORT, sensor_type, unit<<3
            Dim expectFrame() As Byte
            ' A two-byte frame (the pre-version-5 form) expects only the report command. A longer
            ' frame also puts its sensor type, Frame(2), into the expected bytes passed to
            ' MASTER_Send_Data.
            If Frame.Length < 3 Then
                ReDim expectFrame(0)
                expectFrame(0) = ZW_ConstantsEnums.ZW_SENSOR_MULTILEVEL.SENSOR_MULTILEVEL_REPORT
            Else
                ReDim expectFrame(1)
                expectFrame(0) = ZW_ConstantsEnums.ZW_SENSOR_MULTILEVEL.SENSOR_MULTILEVEL_REPORT
                expectFrame(1) = Frame(2)
            End If


            Try
                If mvarAPI.MASTER_Send_Data(node_id, Instance, Frame, Util.IIf(eWait = eWaitOrNot.Wait, True, False), Types.Sensor_Multilevel, _
                                            expectFrame, mfr, False, ZWSecureTrans.Undefined, ZWCRC16Trans.Undefined, transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, Priority) = False Then
                    Return rptnorpt
                End If

            Catch ex As Exception
                Return rptnorpt
            End Try

            SENSOR_MULTILEVEL_SENSOR_MULTILEVEL_GET = mfr


        Catch ex As Exception
            Return rptnorpt
        End Try
    End Function
    ''' <summary>
    ''' Asks which scales a node supports for one multilevel sensor type. The type is both appended
    ''' to the Get and placed after the report command in the expected bytes. The method returns the
    ''' report, or "ERROR" bytes on failure or exception.
    ''' </summary>
    Friend Function SENSOR_MULTILEVEL_SENSOR_MULTILEVEL_SUPPORTED_GET_SCALE(ByVal node_id As Integer, ByVal SensorType As Byte, Optional ByVal Instance As Integer = -1) As Byte()
        Dim rpt() As Byte = Nothing
        Dim FrameData(2) As Byte
        Dim rptnorpt() As Byte = System.Text.Encoding.Default.GetBytes("ERROR")

        Try
            Dim expectrpts(1) As Byte
            expectrpts(0) = &H6
            expectrpts(1) = SensorType


            FrameData(0) = &H31
            FrameData(1) = &H3
            FrameData(2) = SensorType 'use as "sensor type"


            ' Comparing the Boolean result with 0 treats False as a failed send. A node ID above
            ' 255 makes CType throw, and that path also returns "ERROR".
            If mvarAPI.MASTER_Send_Data(CType(node_id, System.Byte), Instance, FrameData, _
                                        True, Types.Sensor_Multilevel, expectrpts, rpt, False, ZWSecureTrans.Undefined, ZWCRC16Trans.Undefined, transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False) = 0 Then
                Return rptnorpt
            End If

            Return rpt
        Catch ex As Exception
            Return rptnorpt
        End Try
    End Function
    ''' <summary>
    ''' Requests the supported multilevel sensor types with a two-byte Get and waits for the
    ''' supported report. It returns that report on success and the "ERROR" bytes on a failed send
    ''' or an exception, including a node ID that does not fit in a byte.
    ''' </summary>
    Friend Function SENSOR_MULTILEVEL_SENSOR_MULTILEVEL_SUPPORTED_GET_SENSOR(ByVal node_id As Integer, Optional ByVal Instance As Integer = -1) As Byte()
        Dim rpt() As Byte = Nothing
        Dim FrameData(1) As Byte
        Dim rptnorpt() As Byte = System.Text.Encoding.Default.GetBytes("ERROR")


        Try
            FrameData(0) = &H31
            FrameData(1) = &H1

            If mvarAPI.MASTER_Send_Data(CType(node_id, System.Byte), Instance, FrameData, _
                                        True, Types.Sensor_Multilevel, New Byte() {Sensor_Multilevel_Commands.Sensor_Multilevel_Supported_Report}, rpt, False, ZWSecureTrans.Undefined, ZWCRC16Trans.Undefined, transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False) = False Then
                Return rptnorpt
            End If

            Return rpt
        Catch ex As Exception
            Return rptnorpt
        End Try
    End Function
End Class

#Region "Imports"
Imports System.IO.Ports
Imports System.Text
Imports System.Threading
Imports System.Web
Imports Scheduler
Imports Zensys.ZWave
Imports Zensys.ZWave.Glob
Imports Zensys.ZWave.CommandClasses
#End Region ' Imports

Partial Friend Class ZWApplication

    '==========================================================================
    ' NAME                   : NODE_NAMING_NODE_LOCATION_GET
    '
    ' DESCRIPTION            : 
    '
    ' INPUTS                 : node id (integer)
    '                          
    ' RETURNS                : Location (string)
    '                        : 
    '========================================================================== 

    Friend Function NODE_NAMING_NODE_LOCATION_GET(ByVal nodeid As Integer) As String

        ' We return a bytearray. Will hold the Application Frame that we declared and got back from SendData. 
        Dim frame As Byte() = Nothing
        ' Get a frame that will ask the specified node for its LOCATION.
        Dim NAME_frame As Byte() = FrameGenerator.Zw_NodeNamingNodeLocationGetFrame()

        ' strRC is used only to test the reply for the "ERROR" text.
        Dim strRC As String
        strRC = ""

        Try
            ' Send Data
            If (Not mvarAPI.MASTER_Send_Data(CType(nodeid, Byte), -1, NAME_frame, True, Types.COMMAND_CLASS_NODE_NAMING_V2, New Byte() {6}, frame, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False)) Then
                ' Send Data failed.
                NODE_NAMING_NODE_LOCATION_GET = ""
                Exit Function
            End If

            If (frame Is Nothing) Then      ' Frame is 'null' when the packet is re-assembled.
                NODE_NAMING_NODE_LOCATION_GET = ""
                Exit Function
            End If

            ' Check incoming commmand ... in this case, is it a false alarm?
            strRC = System.Text.Encoding.Default.GetString(frame)
            ' The Default-encoded text is used only to test for the literal "ERROR" reply. The
            ' name itself is decoded from the raw bytes further down.
            If (strRC = "ERROR") Then
                NODE_NAMING_NODE_LOCATION_GET = ""
                Exit Function
            End If

        Catch ex As Exception
            ' Exception when calling SendData to Send the Application Frame.
        End Try

        ' This check also covers an exception thrown inside the Try before frame was filled. In
        ' that case a warning is logged instead of returning silently.
        If (frame Is Nothing) Then
            Call LogWarning("No response to Get Location request for node " & nodeid.ToString, Nothing, "")
            Return ""
        End If

        Try
            ' Any conversion exception is logged and turned into "". Every failure path of this
            ' method returns "", so callers cannot tell a failure from an empty location.
            NODE_NAMING_NODE_LOCATION_GET = Convert_ZWave_Name(frame)
        Catch ex As Exception
            Call LogError("Exception converting Z-Wave name for Location: " & ex.Message, Nothing, "")
            Return ""
        End Try

    End Function

    '==========================================================================
    ' NAME                   : NODE_NAMING_NODE_LOCATION_SET
    '
    ' DESCRIPTION            : 
    '
    ' INPUTS                 : node id (integer), location (string), ASCII (boolean)
    '                          
    ' RETURNS                : True when the frame was sent (boolean)
    '                        : 
    '========================================================================== 

    Friend Function NODE_NAMING_NODE_LOCATION_SET(ByVal nodeid As Integer, ByVal location As String, ByVal ASCII As Boolean) As Boolean

        ' Create a Application Frame to send..
        ' We return a bytearray. Will hold the Application Frame that we declared and got back from SendData. 
        Dim rcv_frame As Byte() = Nothing

        ' The text is cut to 16 characters before Trim, so the stored text can be shorter than 16.
        ' For example "Kitchen  Ceiling Light" becomes "Kitchen  Ceiling" after the cut, then
        ' loses nothing to Trim. location must not be Nothing, or .Length throws before the Try.
        If (location.Length > 16) Then location = Left(location, 16)
        location = location.Trim

        Call LogDebug("Changing location name for node " & nodeid.ToString & " to /" & location & "/", Nothing, "")

        Dim NAME_frame As Byte()
        Dim cc As Byte

        Dim data As Byte()

        ' cc must agree with how data is encoded: 0 goes with ASCII bytes and 2 with UTF-16 bytes.
        ' In ASCII, characters outside that range become "?". In Unicode, each character takes two
        ' bytes, so the text is cut to 8 characters to keep it within 16 bytes.
        If (ASCII) Then
            cc = Convert.ToByte(0)
            data = System.Text.Encoding.ASCII.GetBytes(location)
        Else
            cc = Convert.ToByte(2)
            If (location.Length > 8) Then location = Left(location, 8)
            data = System.Text.Encoding.Unicode.GetBytes(location)
        End If

        NAME_frame = FrameGenerator.Zw_NodeNamingNodeLocationSetFrame(cc, data)


        Try
            ' Send Data
            If (Not mvarAPI.MASTER_Send_Data(CType(nodeid, Byte), -1, NAME_frame, False, 0, Nothing, rcv_frame, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False)) Then
                ' Send Data failed.
                NODE_NAMING_NODE_LOCATION_SET = False
                Exit Function
            End If

            ' True means only that MASTER_Send_Data accepted the frame. No reply is awaited, so
            ' the node may still not have stored the location.
            NODE_NAMING_NODE_LOCATION_SET = True

        Catch ex As Exception

            ' Exception when calling SendData to Send the Application Frame.

            NODE_NAMING_NODE_LOCATION_SET = False

        End Try


    End Function


    '==========================================================================
    ' NAME                   : NODE_NAMING_NODE_NAME_GET
    '
    ' DESCRIPTION            : 
    '
    ' INPUTS                 : node id (integer)
    '                          
    ' RETURNS                : Node Name (string)
    '                        : 
    '==========================================================================
    Friend Function NODE_NAMING_NODE_NAME_GET(ByVal nodeid As Integer) As String

        ' We return a bytearray. Will hold the Application Frame that we declared and got back from SendData. 
        Dim frame As Byte() = Nothing

        ' Get a frame that will ask the specified node for its NAME.
        Dim NAME_frame As Byte() = FrameGenerator.Zw_NodeNamingNodeNameGetFrame()

        Dim strRC As String

        strRC = ""
        Try
            ' Send Data
            If (Not mvarAPI.MASTER_Send_Data(CType(nodeid, Byte), -1, NAME_frame, True, Types.COMMAND_CLASS_NODE_NAMING_V2, New Byte() {3}, frame, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False)) Then
                ' Send Data failed.
                NODE_NAMING_NODE_NAME_GET = ""
                Exit Function
            End If

            If (frame Is Nothing) Then      ' Frame is 'null' when the packet is re-assembled.

                NODE_NAMING_NODE_NAME_GET = ""
                Exit Function
            End If

            ' Check incoming commmand ... in this case, is it a false alarm?
            strRC = System.Text.Encoding.Default.GetString(frame)
            If (strRC = "ERROR") Then

                NODE_NAMING_NODE_NAME_GET = ""

                Exit Function
            End If

        Catch ex As Exception

            ' Exception when calling SendData to Send the Application Frame.

        End Try

        If (frame Is Nothing) Then
            Call LogWarning("No response to Get Location request for node " & nodeid.ToString, Nothing, "")
            Return ""
        End If

        Try
            ' As with the location, every failure returns "". Conversion errors are logged rather
            ' than thrown.
            NODE_NAMING_NODE_NAME_GET = Convert_ZWave_Name(frame)
        Catch ex As Exception
            Call LogError("Exception converting Z-Wave name for Name: " & ex.Message, Nothing, "")
            Return ""
        End Try

    End Function

    '==========================================================================
    ' NAME                   : NODE_NAMING_NODE_NAME_SET
    '
    ' DESCRIPTION            : 
    '
    ' INPUTS                 : node id (integer), name (string), ASCII (boolean)
    '                          
    ' RETURNS                : True when the frame was sent (boolean)
    '                        : 
    '==========================================================================
    Friend Function NODE_NAMING_NODE_NAME_SET(ByVal nodeid As Integer, ByVal name As String, ByVal ASCII As Boolean) As Boolean

        Dim rcv_frame As Byte()
        Dim NAME_frame As Byte()
        Dim data As Byte()
        Dim cc As Byte

        ' Create a Application Frame to send..
        ' We return a bytearray. Will hold the Application Frame that we declared and got back from SendData. 
        rcv_frame = Nothing

        ' The same 16-character cut happens before Trim as for the location. name must not be
        ' Nothing.
        If (name.Length > 16) Then name = Left(name, 16)
        name = name.Trim

        Call LogDebug("Changing name of node " & nodeid.ToString & " to /" & name & "/", Nothing, "")

        ' cc 0 pairs with ASCII bytes and cc 2 with UTF-16 bytes. Changing one without the other
        ' makes the node misread the name.
        If (ASCII) Then
            data = System.Text.Encoding.ASCII.GetBytes(name)
            cc = Convert.ToByte(0)
        Else
            If (name.Length > 8) Then name = Left(name, 8)
            data = System.Text.Encoding.Unicode.GetBytes(name)
            cc = Convert.ToByte(2)
        End If

        NAME_frame = FrameGenerator.Zw_NodeNamingNodeNameSetFrame(cc, data)

        Try
            ' Send Data
            If (Not mvarAPI.MASTER_Send_Data(CType(nodeid, Byte), -1, NAME_frame, False, 0, Nothing, rcv_frame, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False)) Then
                ' Send Data failed.
                NODE_NAMING_NODE_NAME_SET = False
                Exit Function
            End If

            ' True means only that the frame was sent. No reply filter is given, so nothing
            ' confirms the node stored the name.
            NODE_NAMING_NODE_NAME_SET = True

        Catch ex As Exception

            ' Exception when calling SendData to Send the Application Frame.

            NODE_NAMING_NODE_NAME_SET = False

        End Try

    End Function

    '--------------------------------------------------------------------------
    ' Notification Command Class
    '--------------------------------------------------------------------------
    ' The inclusion controller (or SIS) can send a Notification Event Supported Get Command to retrieve
    ' the Notification Event/State (Sensor Event State) mappings supported. Furthermore the inclusion
    ' controller (or SIS) can send a Notification Event Supported Get Command to retrieve the Node
    ' Status(es) supported. The requested (reporting) node issues a Notification Event Supported Report
    ' Command advertising its Notification Event/State (Sensor Event State) mappings supported and its
    ' Node Status supported.
    ' A Node Status refers to general Node related state(s). A Sensor Event State refers to state(s) of
    ' sensors that belongs to the Notification Alarm Class. Each Node Status as well as Node Status type
    ' and its states is referred as a Notification Event/State. Each Sensor Event State, Sensor Event type
    ' and its event types is referred as a Notification Event/State. Each Notification Event/State refers to
    ' unique key. A key is a Notification Type Id and Event state. A Notification Type Id refers to a unique Node Status/Sensor Event type. A key is unique in the same Command Class version, but can have different meaning across another
    ' Command Class versions. An implementer has to pay attention to this when supporting different
    ' versions of Command Classes

    Friend Function NOTIFICATION_EVENT_SUPPORTED_GET(ByVal node_id As Integer, ByVal Notify_Type As ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE, _
                                                     Optional ByVal Instance As Integer = -1) As Byte()

        Dim fr(2) As Byte
        Dim rcv_frame As Byte() = Nothing
        ' The bytes of "ERROR" are returned on every failure, including exceptions. Callers detect
        ' failure by comparing against that text, not by Nothing.
        Dim bResponse As Byte() = System.Text.Encoding.Default.GetBytes("ERROR")
        Dim success As Boolean

        Try

            ' ReplyCmd is the command byte the reply must carry. It is used both in the reply
            ' filter and in the check at the end.
            Dim ReplyCmd As Byte = &H2

            ' Create a Command Frame to send..
            fr(0) = CByte(Types.COMMAND_CLASS_NOTIFICATION_V4)
            fr(1) = 1                                      ' Event Supported Get
            fr(2) = CByte(Notify_Type)

            ' The reply filter carries the expected command byte followed by Notify_Type.
            success = Me.mvarAPI.MASTER_Send_Data(CType(node_id, Byte), Instance, fr, True, Types.COMMAND_CLASS_NOTIFICATION_V4, New Byte() {ReplyCmd, Notify_Type}, _
                                  rcv_frame, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False)

            If success = False Then
                Return bResponse
            End If

            If rcv_frame Is Nothing Then
                Return bResponse
            End If

            ' The reply needs at least 3 bytes before bytes 0 and 1 are compared.
            If rcv_frame.Length < 3 Then
                Return bResponse
            End If
            ' The reply is accepted only if both the command class and the command byte match.
            ' Anything else returns the "ERROR" bytes.
            If rcv_frame(0) = CByte(Types.COMMAND_CLASS_NOTIFICATION_V4) AndAlso rcv_frame(1) = ReplyCmd Then Return rcv_frame
            ' did not get the correct response
            Return bResponse


        Catch ex As Exception

            Return bResponse
        End Try

    End Function

    ''' <summary>
    ''' CByte throws OverflowException when Alarm_Type is outside 0 to 255. The Catch turns that
    ''' into Nothing, which the matching send method rejects.
    ''' </summary>
    Friend Shared Function NOTIFICATION_NOTIFICATION_GET_V1_Frame(ByVal Alarm_Type As Integer) As Byte()

        ' Create a Command Frame to send a Notification Get for a specific device
        Dim TxBuffer(2) As Byte
        Try

            ' Assign Command Class, Command and Node
            TxBuffer(0) = Types.COMMAND_CLASS_NOTIFICATION
            TxBuffer(1) = &H4       ' Notification Get..
            ' Add in the Alarm Type alone.. The Z-Wave device will send me and Notification Report
            ' with the Notification Status, the Source and the Event Parameter.
            TxBuffer(2) = CByte(Alarm_Type)
            Return TxBuffer
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The boolean returned by MASTER_Send_Data plays no part here. The result is Nothing whenever
    ''' the node is invalid, the frame is Nothing, no reply came, or an exception occurred.
    ''' </summary>
    Friend Function NOTIFICATION_NOTIFICATION_GET_V1(ByVal NodeID As Integer, ByVal Frame As Byte(), ByVal Instance As Integer,
                                                       ByVal Priority As Boolean) As Byte()

        Dim bResponse As Byte() = Nothing

        If ZWave_Utils.InvalidNode(NodeID) Then Return Nothing
        ' Frame normally comes from NOTIFICATION_NOTIFICATION_GET_V1_Frame, which can return
        ' Nothing.
        If Frame Is Nothing Then Return Nothing

        ' Send Data
        Try
            Dim Cmd As Byte = &H5       ' Notification Report
            ' Send Data
            Me.mvarAPI.MASTER_Send_Data(CType(NodeID, Byte), Instance, Frame, True, Types.COMMAND_CLASS_NOTIFICATION, New Byte() {Cmd}, bResponse,
                 False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, Priority)


            Return bResponse
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' The frame is four bytes: class, Get, Alarm_Type, then ZWave_Alarm_Type. This is one byte
    ''' longer than the V1 frame.
    ''' </summary>
    Friend Shared Function NOTIFICATION_NOTIFICATION_GET_V2_Frame(ByVal Alarm_Type As Byte, ByVal ZWave_Alarm_Type As Byte) As Byte()

        ' Create a Command Frame to send a Notification Get for a specific device
        Dim TxBuffer(3) As Byte
        Try

            ' Assign Command Class, Command and Node
            TxBuffer(0) = Types.COMMAND_CLASS_NOTIFICATION
            TxBuffer(1) = &H4       ' Notification Get..
            ' Add in the Alarm Type alone.. The Z-Wave device will send me and Notification Report
            ' with the Notification Status, the Source and the Event Parameter.
            TxBuffer(2) = Alarm_Type
            TxBuffer(3) = ZWave_Alarm_Type

            Return TxBuffer
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' This follows the same rules as V1. Nothing means a bad node, no frame, no reply or an
    ''' exception.
    ''' </summary>
    Friend Function NOTIFICATION_NOTIFICATION_GET_V2(ByVal NodeID As Integer, ByVal Frame As Byte(), ByVal Instance As Integer,
                                                    ByVal Priority As Boolean) As Byte()

        If Frame Is Nothing Then Return Nothing
        Dim bResponse As Byte() = Nothing

        If ZWave_Utils.InvalidNode(NodeID) Then Return Nothing

        ' Send Data
        Try
            Dim Cmd As Byte = &H5       ' Notification Report
            ' Send Data
            Me.mvarAPI.MASTER_Send_Data(CType(NodeID, Byte), Instance, Frame, True, Types.COMMAND_CLASS_NOTIFICATION, New Byte() {Cmd}, bResponse,
                 False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, Priority)
        Catch ex As Exception
            Return Nothing
        End Try
        Return bResponse
    End Function


    ' Notification event, real time push from device
    Friend Function NOTIFICATION_NOTIFICATION_SET(ByVal AlarmType As Byte, ByVal AlarmStatus As Byte, ByRef zd As clsZWaveDevice, Optional ByVal noqueue As Boolean = False) As Boolean

        Dim bData(3) As Byte            ' Data buffer to the Z-Wave Network

        If (zd Is Nothing) Then Return False
        ' ZWData is needed for the instance passed to the send below.
        If (zd.ZWData Is Nothing) Then Return False
        If ZWave_Utils.InvalidNode(zd.Node_ID) Then Return False

        ' Assign Application Command Class
        bData(0) = Convert.ToByte(Types.COMMAND_CLASS_NOTIFICATION)


        bData(1) = &H6          ' Notification Report (for device)
        bData(2) = AlarmType
        bData(3) = AlarmStatus

        Dim rcv_frame As Byte() = Nothing
        ' No reply filter is given, so the result reports only whether the send succeeded.
        Return Me.mvarAPI.MASTER_Send_Data(zd.Node_ID, zd.ZWData.CommandClass_Instance, bData, False, Types.COMMAND_CLASS_NOTIFICATION, Nothing, rcv_frame, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False)

    End Function

    Friend Function NOTIFICATION_NOTIFICATION_SUPPORTED_GET(ByVal node_id As Byte, Optional ByVal Instance As Integer = -1) As Byte()

        Dim fr(1) As Byte
        Dim rcv_frame As Byte() = Nothing
        Dim bResponse As Byte() = System.Text.Encoding.Default.GetBytes("ERROR")
        Dim success As Boolean

        Try

            ' 8 is the command byte expected in the reply to the get sent with fr(1) = 7. It
            ' serves as the filter and as the final check.
            Dim ReplyCmd As Byte = 8

            ' Create a Command Frame to send..
            fr(0) = CByte(Types.COMMAND_CLASS_NOTIFICATION)
            fr(1) = 7                                      ' Notification Supported Get


            success = Me.mvarAPI.MASTER_Send_Data(node_id, Instance, fr, True, Types.COMMAND_CLASS_NOTIFICATION, New Byte() {ReplyCmd}, _
                                  rcv_frame, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False)

            If success = False Then
                Return bResponse
            End If

            If rcv_frame Is Nothing Then
                Return bResponse
            End If

            ' At least 3 bytes are required before bytes 0 and 1 are compared.
            If rcv_frame.Length < 3 Then
                Return bResponse
            End If
            ' A mismatched class or command is treated like no reply and returns the "ERROR"
            ' bytes.
            If rcv_frame(0) = CByte(Types.COMMAND_CLASS_NOTIFICATION) AndAlso rcv_frame(1) = ReplyCmd Then Return rcv_frame
            ' did not get the correct response
            Return bResponse


        Catch ex As Exception

            Return bResponse
        End Try

    End Function

    '==========================================================================
    ' NAME                   : POWERLEVEL_POWERLEVEL_GET
    '
    ' DESCRIPTION            : 
    '
    ' INPUTS                 : device, power level (out), timeout (out)
    '                          
    ' RETURNS                : True when a valid report was received (boolean)
    '                        : 
    '========================================================================== 
    Friend Function POWERLEVEL_POWERLEVEL_GET(ByRef zd As clsZWaveDevice, ByRef PowerLevel As Byte, ByRef Timeout As Byte) As Boolean

        If (zd Is Nothing) Then Return False
        If ZWave_Utils.InvalidNode(zd.Node_ID) Then Return False
        If (zd.ZWData Is Nothing) Then Return False

        ' Out Buffer 
        Dim fr(1) As Byte

        ' We return a bytearray. Will hold the Application Frame that we declared and got back from SendData. 
        Dim rcv_frame As Byte() = Nothing

        ' The out values are preset first, so every False return leaves PowerLevel = &HFF and
        ' Timeout = 0.
        PowerLevel = &HFF
        Timeout = 0
        ' Create a Application Frame to send..
        fr(0) = Types.COMMAND_CLASS_POWERLEVEL
        ' The expected reply command 3 is passed as the filter and checked again after the send.
        fr(1) = &H2

        ' Send Data
        If (Not Me.mvarAPI.MASTER_Send_Data(zd.Node_ID, -1, fr, True, Types.COMMAND_CLASS_POWERLEVEL, New Byte() {3},
                                            rcv_frame, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False)) Then
            ' Send Data failed.
            Return False
        End If


        If rcv_frame Is Nothing Then
            Return False
        End If

        ' parse frame
        If (rcv_frame(0) = Types.COMMAND_CLASS_POWERLEVEL) And (rcv_frame(1) = 3) Then
            ' ok
        Else
            Return False
        End If

        ' The report must reach byte 3 to supply level and timeout. Shorter replies return False
        ' with the preset values.
        If rcv_frame.Length < 4 Then Return False

        PowerLevel = rcv_frame(2)
        Timeout = rcv_frame(3)

        Return True

    End Function

    '==========================================================================
    ' NAME                   : POWERLEVEL_POWERLEVEL_SET
    '
    ' DESCRIPTION            : 
    '
    ' INPUTS                 : device, power level, timeout
    '                          
    ' RETURNS                : True when the frame was sent (boolean)
    '                        : 
    '========================================================================== 
    Friend Function POWERLEVEL_POWERLEVEL_SET(ByRef zd As clsZWaveDevice, ByRef PowerLevel As ZW_ConstantsEnums.ZW_POWERLEVEL_Level, ByRef Timeout As Byte) As Boolean

        If (zd Is Nothing) Then Return False
        If ZWave_Utils.InvalidNode(zd.Node_ID) Then Return False
        If (zd.ZWData Is Nothing) Then Return False

        ' Out Buffer 
        Dim fr(3) As Byte

        ' We return a bytearray. Will hold the Application Frame that we declared and got back from SendData. 
        Dim rcv_frame As Byte() = Nothing

        ' Create a Application Frame to send..
        fr(0) = Types.COMMAND_CLASS_POWERLEVEL
        fr(1) = &H1
        ' The enum value is written as a single byte.
        fr(2) = PowerLevel
        fr(3) = Timeout

        ' Send Data
        If (Not Me.mvarAPI.MASTER_Send_Data(zd.Node_ID, -1, fr, False, Types.COMMAND_CLASS_POWERLEVEL, Nothing,
                                            rcv_frame, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False)) Then
            ' Send Data failed.
            Return False
        End If


        ' True means only that the set was sent. Reading it back needs POWERLEVEL_POWERLEVEL_GET.
        Return True

    End Function


    '==========================================================================
    ' NAME                   : POWERLEVEL_POWERLEVEL_TEST_NODE_GET
    '
    ' DESCRIPTION            : 
    '
    ' INPUTS                 : device, test node, status (out), frames acknowledged (out)
    '                          
    ' RETURNS                : True when a valid report was received (boolean)
    '                        : 
    '========================================================================== 
    Friend Function POWERLEVEL_POWERLEVEL_TEST_NODE_GET(ByRef zd As clsZWaveDevice, ByVal TestNode As Byte, ByRef Status As Byte, ByRef FramesAck As UInt16) As Boolean

        ' Out Buffer 
        Dim fr(1) As Byte

        ' We return a bytearray. Will hold the Application Frame that we declared and got back from SendData. 
        Dim rcv_frame As Byte() = Nothing

        ' Status and FramesAck are not preset. On any False return they keep the caller's values.
        If (zd Is Nothing) Then Return False
        If ZWave_Utils.InvalidNode(zd.Node_ID) Then Return False
        If (zd.ZWData Is Nothing) Then Return False

        ' Create a Application Frame to send..
        fr(0) = Types.COMMAND_CLASS_POWERLEVEL
        ' The reply must carry command 6. That value is both the filter and the parse check.
        fr(1) = &H5

        ' Send Data
        If (Not Me.mvarAPI.MASTER_Send_Data(zd.Node_ID, -1, fr, True, Types.COMMAND_CLASS_POWERLEVEL, New Byte() {6},
                                            rcv_frame, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False)) Then
            ' Send Data failed.
            Return False
        End If


        If rcv_frame Is Nothing Then
            Return False
        End If

        ' parse frame
        If (rcv_frame(0) = Types.COMMAND_CLASS_POWERLEVEL) And (rcv_frame(1) = 6) Then
            ' ok
        Else
            Return False
        End If

        ' The report must be 6 bytes long and must name the same TestNode. A report about another
        ' node returns False.
        If rcv_frame.Length < 6 Then Return False
        If Not (rcv_frame(2) = TestNode) Then Return False

        Status = rcv_frame(3)
        ' The count arrives big-endian, high byte in byte 4 and low byte in byte 5. For example
        ' 0x01, 0x2C gives 256 + 44 = 300 acknowledged frames.
        FramesAck = (CUShort(CInt(rcv_frame(4)) << 8)) Or rcv_frame(5)

        Return True

    End Function

    '==========================================================================
    ' NAME                   : POWERLEVEL_POWERLEVEL_TEST_NODE_SET
    '
    ' DESCRIPTION            : 
    '
    ' INPUTS                 : device, test node, power level, frame count
    '                          
    ' RETURNS                : True when the frame was sent (boolean)
    '                        : 
    '========================================================================== 
    Friend Function POWERLEVEL_POWERLEVEL_TEST_NODE_SET(ByRef zd As clsZWaveDevice, ByVal TestNode As Byte, ByVal PowerLevel As ZW_ConstantsEnums.ZW_POWERLEVEL_Level, ByVal FrameCount As UInt16) As Boolean

        ' Out Buffer 
        Dim fr(5) As Byte

        ' We return a bytearray. Will hold the Application Frame that we declared and got back from SendData. 
        Dim rcv_frame As Byte() = Nothing

        If (zd Is Nothing) Then Return False
        If ZWave_Utils.InvalidNode(zd.Node_ID) Then Return False
        If (zd.ZWData Is Nothing) Then Return False
        ' Both the device running the test and the node it tests must be valid node ids.
        If ZWave_Utils.InvalidNode(TestNode) Then Return False

        ' Create a Application Frame to send..
        fr(0) = Types.COMMAND_CLASS_POWERLEVEL
        fr(1) = &H4
        fr(2) = TestNode
        fr(3) = PowerLevel
        ' FrameCount is split big-endian to match the order the test-node get reads it back. For
        ' example 300 gives fr(4) = 1 and fr(5) = 44.
        fr(4) = FrameCount >> 8
        fr(5) = FrameCount And &HFF

        ' Send Data
        If (Not Me.mvarAPI.MASTER_Send_Data(zd.Node_ID, -1, fr, False, Types.COMMAND_CLASS_POWERLEVEL, Nothing,
                                            rcv_frame, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False)) Then
            ' Send Data failed.
            Return False
        End If

        Return True

    End Function

    '==========================================================================
    ' NAME                   : POWERLEVEL_POWERLEVEL_TEST_NODE_REPORT_Send
    '
    ' DESCRIPTION            : Sends the last test results (or a failed result) to a node
    ' INPUTS                 : destination node, receive flags
    '                          
    '========================================================================== 
    Friend Sub POWERLEVEL_POWERLEVEL_TEST_NODE_REPORT_Send(ByVal SendTo As Byte, ByRef ReceiveFlags As ReceiveFlags)

        If ZWave_Utils.InvalidNode(SendTo) Then Exit Sub

        ' With no stored results, a report with status ZW_TEST_FAILED naming SendTo is sent
        ' instead. This way the requester always gets an answer.
        If Me.mvarAPI.Test_Results Is Nothing Then

            ' register the test
            Dim fake_result As New Class_NoObfuscation.clsSendTestNode
            fake_result.NodeID = SendTo
            fake_result.Status = ZW_ConstantsEnums.ZW_POWERLEVEL_TEST_NODE_RESULT.ZW_TEST_FAILED

            POWERLEVEL_POWERLEVEL_TEST_NODE_REPORT(SendTo, fake_result, ReceiveFlags)
            Exit Sub
        End If
        POWERLEVEL_POWERLEVEL_TEST_NODE_REPORT(SendTo, Me.mvarAPI.Test_Results, ReceiveFlags)

    End Sub


    '==========================================================================
    ' NAME                   : POWERLEVEL_POWERLEVEL_TEST_NODE_REPORT
    '
    ' DESCRIPTION            : 
    '
    ' INPUTS                 : destination node, test result, receive flags
    '                          
    ' RETURNS                : True when the frame was sent (boolean)
    '                        : 
    '========================================================================== 
    Friend Function POWERLEVEL_POWERLEVEL_TEST_NODE_REPORT(ByVal ToNode As Byte, ByVal Result As Class_NoObfuscation.clsSendTestNode, ByRef ReceiveFlags As ReceiveFlags) As Boolean

        ' Out Buffer 
        Dim fr(5) As Byte

        ' We return a bytearray. Will hold the Application Frame that we declared and got back from SendData. 
        Dim rcv_frame As Byte() = Nothing

        If ZWave_Utils.InvalidNode(ToNode) Then Return False
        ' A Nothing result sends nothing and returns False.
        If Result Is Nothing Then Return False

        ' check the capabilities
        Dim my_crc16 As ZW_ConstantsEnums.ZWCRC16Trans = ZW_ConstantsEnums.ZWCRC16Trans.Undefined
        Dim my_secure As ZW_ConstantsEnums.ZWSecureTrans = ZW_ConstantsEnums.ZWSecureTrans.Undefined

        ' The report copies the CRC16 and security choice of the received frame. With no flags,
        ' both stay Undefined.
        If ReceiveFlags Is Nothing = False Then
            If ReceiveFlags.IsCRC16 Then my_crc16 = ZW_ConstantsEnums.ZWCRC16Trans.CRC16
            If ReceiveFlags.IsSecurity Then my_secure = ZW_ConstantsEnums.ZWSecureTrans.Secure
        End If

        ' Create a Application Frame to send..
        fr(0) = Types.COMMAND_CLASS_POWERLEVEL
        fr(1) = &H6
        fr(2) = Result.NodeID
        fr(3) = Result.Status
        ' Success is written high byte first, the same big-endian order used for FrameCount and
        ' FramesAck, so 300 goes out as 1, 44.
        fr(4) = Convert.ToByte(Result.Success >> 8)
        fr(5) = Convert.ToByte(Result.Success And &HFF)

        ' Send Data
        If (Not Me.mvarAPI.MASTER_Send_Data(ToNode, -1, fr, False, Types.COMMAND_CLASS_POWERLEVEL, Nothing,
                                            rcv_frame, False, my_secure, my_crc16, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False)) Then
            ' Send Data failed.
            Return False
        End If

        Return True

    End Function

    '==========================================================================
    ' NAME                   : PROTECTION_PROTECTION_GET
    '
    ' DESCRIPTION            : 
    '
    ' INPUTS                 : device
    '                          
    ' RETURNS                : True when a valid report was received (boolean)
    '                        : 
    '========================================================================== 
    Friend Function PROTECTION_PROTECTION_GET(ByRef zd As clsZWaveDevice) As Boolean

        If (zd Is Nothing) Then Return False
        If ZWave_Utils.InvalidNode(zd.Node_ID) Then Return False
        If (zd.ZWData Is Nothing) Then Return False

        ' Out Buffer 
        Dim fr(1) As Byte

        ' We return a bytearray. Will hold the Application Frame that we declared and got back from SendData. 
        Dim rcv_frame As Byte() = Nothing

        ' Create a Application Frame to send..
        fr(0) = Types.COMMAND_CLASS_PROTECTION
        ' Reply command 3 is the filter, and the instance comes from zd.ZWData.
        fr(1) = &H2

        ' Send Data
        If (Not Me.mvarAPI.MASTER_Send_Data(zd.Node_ID, zd.ZWData.CommandClass_Instance, fr, True, Types.COMMAND_CLASS_PROTECTION, New Byte() {3},
                                            rcv_frame, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False)) Then
            ' Send Data failed.
            Return False
        End If


        If rcv_frame Is Nothing Then
            Return False
        End If

        ' parse frame
        If (rcv_frame(0) = Types.COMMAND_CLASS_PROTECTION) And (rcv_frame(1) = 3) Then
            ' ok
        Else
            Return False
        End If

        Dim Local_Protection_State As Byte
        Dim RF_Protection_State As Byte

        ' Only the low four bits carry the state. For example 0x12 gives 2.
        Local_Protection_State = (rcv_frame(2) And &HF)

        ' A report without a fourth byte leaves RF_Protection_State at 0.
        If rcv_frame.Length > 3 Then
            RF_Protection_State = (rcv_frame(3) And &HF)
        End If


        Return True

    End Function

    '==========================================================================
    ' NAME                   : PROTECTION_PROTECTION_SET
    '
    ' DESCRIPTION            : Sends the protection state to a single device
    '
    ' INPUTS                 : device, node id (integer), protection, channel
    '                          
    ' RETURNS                : Response frame as text, or ERROR (string)
    '                        : 
    '========================================================================== 
    Friend Function PROTECTION_PROTECTION_SET(ByRef zd As clsZWaveDevice, ByVal nodeid As Integer, ByVal Protection As Integer, _
                                Optional ByVal Channel As Integer = -1) As String

        If (zd Is Nothing) Then Return ("ERROR")
        ' nodeid is validated and used as the destination. zd is used only for the device name in
        ' the log.
        If ZWave_Utils.InvalidNode(nodeid) Then Return ("ERROR")

        ' Out variable
        Dim rcv_frame As Byte() = Nothing
        Dim sresponse As String = ""
        Dim ptype As String = ""
        Dim frame As Byte()

        ' Only 0, 1 and 2 get a label. Other values are logged with empty text but still sent.
        Select Case Protection
            Case 0
                ptype = "Off"
            Case 1
                ptype = "Child Protection"
            Case 2
                ptype = "No Local Control"
        End Select

        Call LogInfo("Setting protection for device " & DeviceName(zd.dvRef) & " to " & ptype, Nothing, "")

        ' Protection must be 0 to 255. Convert.ToByte sits outside the Try, so an out-of-range
        ' value throws to the caller.
        frame = FrameGenerator.Zw_ProtectionSetFrame(Convert.ToByte(Protection))

        Try

            ' Send Data
            If (Not Me.mvarAPI.MASTER_Send_Data(CType(nodeid, Byte), Channel, frame, False, 0, Nothing,
                                                rcv_frame, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False)) Then
                ' Send Data failed.
                Return ("ERROR")
            End If

            If rcv_frame Is Nothing Then      ' Frame is 'null' when the packet is re-assembled.
                Return ("ERROR")
            End If

            ' Check incoming commmand ... in this case, is it a false alarm?
            sresponse = System.Text.Encoding.Default.GetString(rcv_frame)

        Catch ex As Exception
            ' Exception when calling SendData to Send the Application Frame.
            Return ("ERROR")
        End Try

        ' The result is the reply decoded with the Default encoding. Every failure path returns
        ' "ERROR" instead.
        PROTECTION_PROTECTION_SET = sresponse

    End Function

    '==========================================================================
    ' NAME                   : PROTECTION_PROTECTION_SET
    '
    ' DESCRIPTION            : Send MULTI commands to a set of devices
    '
    ' INPUTS                 : node list, protection mode, broadcast
    '                          
    ' RETURNS                : Result code (integer)
    '                        : 
    '========================================================================== 
    Friend Function PROTECTION_PROTECTION_SET(ByVal NodeList As Byte(), ByVal Protection_Mode As Integer, Optional ByVal Broadcast As Boolean = False) As Integer

        ' 0 = Success
        ' -1 = unspecified failure
        ' 1 = Device not ready ( do not add to the Q )
        ' 2 = Failed to add to the Q

        If NodeList Is Nothing Then Return 1

        ' An empty list returns 1, the same code as a Nothing list, so nothing is queued.
        If NodeList.Length < 1 Then Return 1        ' there are no nodes

        ' Create a Command Frame to send..
        ' We return a bytearray. Will hold the Application Frame that we declared and got back from SendData. 
        Dim rcv_frame As Byte()
        ' One frame is built and reused for the broadcast, the multicast and every direct send.
        ' Protection_Mode must be 0 to 255, or Convert.ToByte throws OverflowException before
        ' anything is sent.
        Dim frame As Byte() = FrameGenerator.Zw_ProtectionSetFrame(Convert.ToByte(Protection_Mode))
        Dim ip As ZWaveAPI = Nothing

        ' rcv_frame is shared by all sends. No reply is awaited in this method, so it is never
        ' read.
        rcv_frame = Nothing

        ' A broadcast goes to node &HFF once on each interface that owns at least one listed node.
        ' Interfaces with no matching nodes are skipped.
        If Broadcast Then

            ' send the broadcast command out each of the networks.
            Dim hid As ZW_ConstantsEnums.ZWAPINodes() = Me.mvarAPI.gZWave.MatchNodesToZWAPI(NodeList)
            Dim success As Boolean
            If Not hid Is Nothing AndAlso hid.Length > 0 Then

                For i As Integer = 0 To hid.Length() - 1
                    If hid(i).ZWAPI Is Nothing = False Then
                        If hid(i).colNodes.Count > 0 Then

                            success = hid(i).ZWAPI.MASTER_Send_Data(&HFF, -1, frame, False, 0, Nothing,
                                                                    rcv_frame, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False)

                        End If
                    End If
                Next
            End If
            ' success holds only the result of the last interface sent on. If no interface
            ' matched, it stays False and the log reports a failure.
            Call LogDebug("Broadcast PROTECTION_SET sent to " & NodeList.Length.ToString & " nodes, transmission " & Util.IIf(success, "was completed successfully.", "failed."), Nothing, "")

        Else
            'Send the multicast to the specified set of device.  We try to do this as best we can.

            If NodeList.Length > 1 Then
                ' send the multicast command out each of the networks.
                Dim hid As ZW_ConstantsEnums.ZWAPINodes() = Me.mvarAPI.gZWave.MatchNodesToZWAPI(NodeList)

                If Not hid Is Nothing AndAlso hid.Length > 0 Then
                    For i As Integer = 0 To hid.Length - 1		  ' to handle multiple network systems for a single call on a single system do this.
                        If Not hid(i).ZWAPI Is Nothing Then
                            If hid(i).colNodes.Count > 0 Then
                                ' API takes bytes for nodeList()
                                hid(i).ZWAPI.MASTER_Send_Multicast(CByte(hid(i).colNodes.Count), hid(i).colNodes.ToArray(), frame, ZW_ControllerConst.transmit_options_values.TRANSMIT_OPTION_AUTO_ROUTE, False)
                            End If
                        End If

                    Next
                End If

            End If

        End If

        'Send the asynch action to the nodes in the list one after another.

        ' Send Data
        Dim failure_string As String = ""
        ' failure_count starts at 0 and only ever decreases.
        Dim failure_count As Integer = 0

        ' Every listed node gets a direct send here, even after a broadcast or multicast above. A
        ' missing interface for any node stops the loop with -1. Nodes earlier in the list have
        ' already been sent to, and later ones are not.
        For Each NodeID As Byte In NodeList
            ip = Nothing
            Try
                ip = (Me.mvarAPI.gZWave.GetInterfaceZWAPI(NodeID))
            Catch ex As Exception
                ip = Nothing
            End Try
            If ip Is Nothing Then
                Call LogDebug("HomeSeer cannot handle a Z-Wave command (SET PROTECTION) because the requested Z-Wave interface is not operational.", Nothing, "")
                Call LogError("HomeSeer cannot handle a Z-Wave command (SET PROTECTION) because the requested Z-Wave interface is not operational.", Nothing, "")
                Return -1
            End If
            If Not ip.MASTER_Send_Data(NodeID, -1, frame, False, 0, Nothing,
                                                rcv_frame, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False) Then
                ' The counter runs negative, one step per failed node, which is why the test below
                ' uses < 0. Two failures leave -2 and a failure_string like "5, 12".
                failure_count -= 1
                If failure_string.Trim = "" Then
                    failure_string = NodeID.ToString
                Else
                    failure_string &= ", " & NodeID.ToString
                End If
                ' Send Data failed.  ' record the Node and move on.  
            End If

        Next

        ' Any single failed node makes the whole call return -1, even when the other nodes were
        ' sent to.
        If failure_count < 0 Then
            Call LogError("Failed sending Z-Wave command to some nodes of a multi-node ""Protection"" command.  Failed to send to: " & failure_string, Nothing, "")
            Return -1
        End If

        Return 0
    End Function


End Class

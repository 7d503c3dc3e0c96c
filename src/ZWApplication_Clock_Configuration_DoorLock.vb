#Region "Imports"

Imports System.Threading
Imports Zensys
Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses
Imports Zensys.ZWave.FrameGenerator
Imports HomeSeerAPI
#End Region

Partial Friend Class ZWApplication

    Dim ConfigNode As Byte
    Dim ConfigNodeWhen As DateTime

#Region "CLOCK Command Class Methods"

    ''' <summary>
    ''' Get the current clock.
    ''' </summary>
    ''' <param name="NodeID">The Z-Wave Assigned Node ID.</param>
    ''' <param name="Endpoint">An optional device instance/endpoint number.</param>
    ''' <remarks>Uses CLOCK Command Class v1.
    ''' NOTE: This command is SYNCHRONOUS</remarks>
    Friend Function CLOCK_CLOCK_GET(ByVal NodeID As Byte, Optional ByVal Endpoint As Integer = -1) As Byte()
        ' Failures return the ASCII bytes of "ERROR" rather than Nothing. Callers must test for
        ' that five-byte marker before parsing a report.
        If ZWave_Utils.InvalidNode(NodeID) Then
            Return System.Text.Encoding.ASCII.GetBytes("ERROR")
        End If
        Dim cmd(0 To 1) As Byte
        Dim rtn_cmd As Byte() = Nothing
        Try
            cmd(0) = COMMAND_CLASS_CLOCK
            cmd(1) = CLOCK_GET
            ' Waits for a CLOCK_REPORT; its frame is returned as received.
            If Not mvarAPI.MASTER_Send_Data(NodeID, Endpoint, cmd, True, Types.COMMAND_CLASS_CLOCK, New Byte() {CLOCK_REPORT}, rtn_cmd) Then
                Util.LogWarning("Error getting CLOCK information for node " & NodeID.ToString & ", Send failed.")
                Return System.Text.Encoding.ASCII.GetBytes("ERROR")
            Else 'send was OK
                If rtn_cmd Is Nothing Then Return System.Text.Encoding.ASCII.GetBytes("ERROR")
                Return rtn_cmd
            End If
        Catch ex As Exception
            Util.LogDebug("Exception getting CLOCK information (Node " & NodeID.ToString & "): " & ex.Message)
            Return System.Text.Encoding.ASCII.GetBytes("ERROR")
        End Try
    End Function

    ''' <summary>
    ''' Handles CLOCK REPORT commands, storing the information in memory.
    ''' </summary>
    ''' <param name="NodeID">The Z-Wave Assigned Node ID.</param>
    ''' <param name="ReceiveFlags">This tell us if the incoming command was secured and has a CRC16 field.</param>
    ''' <returns>Boolean: True if successful.</returns>
    ''' <remarks>Uses CLOCK Command Class v1.
    ''' </remarks>
    Friend Function CLOCK_CLOCK_REPORT(ByVal NodeID As Byte, ByRef ReceiveFlags As ReceiveFlags) As Boolean
        If ZWave_Utils.InvalidNode(NodeID) Then
            Return False
        End If
        Dim cmd(0 To 3) As Byte
        Dim rtn_cmd As Byte() = Nothing
        Dim zd As clsZWaveDevice = Nothing
        Dim CRC16 As ZW_ConstantsEnums.ZWCRC16Trans = ZW_ConstantsEnums.ZWCRC16Trans.Undefined
        Dim Security As ZW_ConstantsEnums.ZWSecureTrans = ZW_ConstantsEnums.ZWSecureTrans.Undefined
        ' Without receive flags, security and CRC16 stay Undefined.
        If ReceiveFlags IsNot Nothing Then
            If ReceiveFlags.IsCRC16 Then
                CRC16 = ZW_ConstantsEnums.ZWCRC16Trans.CRC16
            End If
            If ReceiveFlags.IsSecurity Then
                Security = ZW_ConstantsEnums.ZWSecureTrans.Secure
            End If
        End If
        Try
            cmd(0) = COMMAND_CLASS_CLOCK
            cmd(1) = CLOCK_REPORT
            Try
                ' A lookup exception is treated the same as no root device found.
                zd = mvarAPI.gZWave.Find_Root_Device_Using_ZWave_NodeID(NodeID)
            Catch ex As Exception
                zd = Nothing
            End Try
            Dim CurrentDayOfWeek As Byte
            ' .NET numbers Sunday as 0, but this field uses 7 for Sunday; Monday..Saturday keep
            ' 1..6.
            Select Case DateTime.Now.DayOfWeek
                Case DayOfWeek.Sunday
                    CurrentDayOfWeek = 7
                Case Else
                    CurrentDayOfWeek = DateTime.Now.DayOfWeek
            End Select
            ' Day goes in bits 5-7 and hour in bits 0-4. Wednesday 14:05 gives (3 << 5) Or 14 =
            ' 110 (0x6E), with cmd(3) = 5.
            cmd(2) = Convert.ToByte(CurrentDayOfWeek << 5)
            cmd(2) = cmd(2) Or Convert.ToByte(DateTime.Now.Hour)
            cmd(3) = Convert.ToByte(DateTime.Now.Minute)
            ' For a non-listening node the frame is queued on the root device's wake-up queue,
            ' which is created on first use. True then means queued, not delivered. Without a root
            ' device the call fails.
            If Not mvarAPI.gZWave.IsListener(NodeID) Then
                If zd IsNot Nothing Then
                    If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue
                    Dim CQItem As New clsWakeUp_Queue_Item
                    CQItem.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.GENERIC_SEND_BYTES
                    CQItem.send_bytes = cmd
                    zd.ZWRoot.WakeUp_CQ.Enqueue(CQItem)
                Else
                    Util.LogDebug("Cannot send CLOCK.CLOCK_REPORT to node " & NodeID.ToString & " as it is a non-listening node.")
                    Return False
                End If
            Else
                ' Nothing is awaited. The Security and CRC16 values copy the incoming
                ' ReceiveFlags, so the answer uses the same encapsulation as the request.
                If Not mvarAPI.MASTER_Send_Data(NodeID, -1, cmd, False, [Types].COMMAND_CLASS_CLOCK, Nothing, rtn_cmd, False, Security, CRC16) Then
                    Util.LogWarning("Error Sending CLOCK.CLOCK_REPORT information to node " & NodeID.ToString & ", Send failed.")
                    Return False
                End If
            End If
            Return True
        Catch ex As Exception
            Util.LogDebug("Exception Sending CLOCK.CLOCK_REPORT (Node " & NodeID.ToString & "): " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Set the current clock.
    ''' </summary>
    ''' <param name="NodeID">The Z-Wave Assigned Node ID.</param>
    ''' <param name="SetDate">The date to set the clock to.</param>
    ''' <param name="Clock24Hour">If True, the clock will be set in 24-hour format. False for 12-Hour format.</param>
    ''' <param name="Endpoint">An optional device instance/endpoint number.</param>
    ''' <returns>Boolean: True if successful.</returns>
    ''' <remarks>Uses CLOCK Command Class v1
    '''Byte 2, bits 5-7: Current day of the week (variable value, range 0-7)
    '''Byte 2, bits 0-4: Current hour (variable value, range 0-23)
    '''Byte 3 (8 bits): The minutes of the current clock (range 0-59)</remarks>
    Friend Function CLOCK_CLOCK_SET(ByVal NodeID As Byte, ByVal SetDate As DateTime, ByVal Clock24Hour As Boolean, Optional ByVal Endpoint As Integer = -1) As Boolean
        If ZWave_Utils.InvalidNode(NodeID) Then
            Return False
        End If
        Dim cmd(0 To 3) As Byte
        Dim rtn_cmd As Byte() = Nothing
        Try
            cmd(0) = COMMAND_CLASS_CLOCK
            cmd(1) = CLOCK_SET
            ' When Clock24Hour is True, only the hour is written and the weekday bits stay 0. The
            ' weekday is encoded only in the False branch.
            If Clock24Hour Then
                cmd(2) = CType(SetDate.Hour, Byte)
            Else
                cmd(2) = CType(SetDate.Hour, Byte)
                Dim tb As Byte
                Select Case SetDate.DayOfWeek
                    Case DayOfWeek.Sunday
                        ' 224 is 7 << 5, so Sunday is written as day 7 in bits 5-7. Tuesday 09:30
                        ' instead gives (2 << 5) Or 9 = 73.
                        cmd(2) = cmd(2) Or CType(224, Byte)
                    Case Else
                        tb = CType(SetDate.DayOfWeek, Byte)
                        tb = tb << 5
                        cmd(2) = cmd(2) Or tb
                End Select
            End If
            cmd(3) = CType(SetDate.Minute, Byte)
            If Not mvarAPI.MASTER_Send_Data(NodeID, Endpoint, cmd, False, Types.COMMAND_CLASS_CLOCK, Nothing, rtn_cmd) Then
                Util.LogWarning("Error setting CLOCK for node " & NodeID.ToString & ", Send failed.")
                Return False
            End If
            Return True
        Catch ex As Exception
            Util.LogDebug("Exception setting CLOCK (Node " & NodeID.ToString & "): " & ex.Message)
            Return False
        End Try
    End Function

#End Region

#Region "CONFIGURATION Command Class Methods"

    ''' <summary>
    ''' Sends a query for the setting of a particular configuration parameter to a Z-Wave node 
    ''' </summary>
    ''' <param name="nodeid">The Z-Wave Node ID of the device.</param>
    ''' <param name="parameter_number">The parameter number of the Configuration CC to query.</param>
    ''' <param name="Value">The returned value of the parameter. See the Note below for information on value conversion.</param>
    ''' <param name="SizeGot">The size of the returned value, either 1, 2 or 4.</param>
    ''' <param name="Channel">The Z-Wave channel of the node to send the command to, or -1 for none.</param>
    ''' <returns>Boolean: True for success.</returns>
    ''' <remarks>NOTE: The underlying Z-Wave protocol mandates the return of a Signed Value. Be sure to convert from a Signed Value as appropriate
    ''' to convert a negative value into a negative number, or values > 127 into a positive number. This function attempts to convert the properly, but
    ''' this did not work for all values when tested.</remarks>
    Friend Function CONFIGURATION_CONFIGURATION_GET(ByVal nodeid As Byte, ByVal parameter_number As Byte, ByRef Value As Integer, ByRef SizeGot As Byte, Optional ByVal Channel As Integer = -1) As Boolean
        Dim rtn_cmd As Byte() = Nothing
        Dim cmd() As Byte = Zensys.ZWave.FrameGenerator.Zw_ConfigurationGetFrame(parameter_number)
        Try
            mvarAPI.gZWave.ReportQReset()

            ' A cached version of 0 means unknown. The device is asked once; if it gives no
            ' answer, version 1 is assumed. The result is saved with the network, so later calls
            ' skip the query.
            Dim CCVersion As Byte = mvarAPI.MyNetwork.CCVersion(nodeid, Types.COMMAND_CLASS_CONFIGURATION)
            If CCVersion = 0 Then
                CCVersion = VERSION_VERSION_COMMAND_CLASS_GET(nodeid, Types.COMMAND_CLASS_CONFIGURATION)
                If CCVersion = 0 Then
                    CCVersion = 1
                End If
                mvarAPI.MyNetwork.CCVersion(nodeid, Types.COMMAND_CLASS_CONFIGURATION) = CCVersion
                Globals.DoDBConfigItem(Util.DBDoWhat.SaveZWNetwork, mvarAPI.MyNetwork, 0)
            End If

            ' The reply must be a CONFIGURATION_REPORT for this parameter number. One retry is
            ' made after one second.
            If Not mvarAPI.MASTER_Send_Data(nodeid, Channel, cmd, True, Types.COMMAND_CLASS_CONFIGURATION, {CONFIGURATION_REPORT, parameter_number}, rtn_cmd) Then
                Thread.Sleep(1000)
                If Not mvarAPI.MASTER_Send_Data(nodeid, Channel, cmd, True, Types.COMMAND_CLASS_CONFIGURATION, {CONFIGURATION_REPORT, parameter_number}, rtn_cmd) Then
                    Return False
                End If
            End If
            If rtn_cmd Is Nothing Then Return False
            ' Five bytes may be the "ERROR" marker text rather than a report.
            If rtn_cmd.Length = 5 Then
                Dim resp As String = System.Text.Encoding.Default.GetString(rtn_cmd)
                If resp = "ERROR" Then Return False
            End If

        Catch ex As Exception
            Return False
        End Try

        ' Report layout: byte 0 class, 1 command, 2 parameter number, 3 size in its low three
        ' bits, 4 onward the value, most significant byte first. At least one value byte is
        ' required.
        If rtn_cmd.Length < 5 Then
            SizeGot = 0
            Return False
        End If
        ' Only sizes 1, 2 and 4 decode. Size 0 fails here, and 3, 5, 6 or 7 fall to Case Else.
        ' SizeGot keeps the reported size even when a later length check fails.
        SizeGot = CType((rtn_cmd(3) And 7), Byte)
        If SizeGot < 1 Then Return False
        Select Case SizeGot
            Case 1
                Try
                    ' Convert.ToSByte throws OverflowException for bytes above 127, so the Catch
                    ' returns the raw unsigned value. A one-byte 0xFF therefore comes back as 255,
                    ' not -1; only 0..127 pass through the signed path.
                    Dim ret_sbyte As SByte = Convert.ToSByte(rtn_cmd(4))
                    Value = Convert.ToInt32(ret_sbyte)
                    Return True
                Catch ex As Exception
                    Value = rtn_cmd(4)
                    Return True
                End Try
            Case 2
                If rtn_cmd.Length < 6 Then
                    Return False
                End If
                Try
                    Dim tarr(0 To 1) As Byte
                    Dim ret_w As Short
                    ' The value arrives big-endian, and BitConverter reads it in host order after
                    ' the reverse. 0x01 0x2C gives 300; 0xFF 0xFE gives -2.
                    Array.Copy(rtn_cmd, 4, tarr, 0, 2)
                    Array.Reverse(tarr)
                    ret_w = BitConverter.ToInt16(tarr, 0)
                    Value = CType(ret_w, Integer)
                    Return True
                Catch ex As Exception
                    Value = 0
                    Return False
                End Try
            Case 4
                If rtn_cmd.Length < 8 Then
                    Return False
                End If
                Try
                    Dim tarr(0 To 3) As Byte
                    Array.Copy(rtn_cmd, 4, tarr, 0, 4)
                    Array.Reverse(tarr)
                    ' 0x00 0x00 0x01 0x00 gives 256; 0xFF 0xFF 0xFF 0xFF gives -1.
                    Value = BitConverter.ToInt32(tarr, 0)
                    Return True
                Catch ex As Exception
                    Value = 0
                    Return False
                End Try
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Sends a command to set the value of a configuration parameter in a Z-Wave node
    ''' </summary>
    ''' <param name="zd">The root Z-Wave device. This cannot be a Scene Device or a Scene Controller Association ZWaveChild.</param>
    ''' <param name="parameter_number">The parameter number of the Configuration CC value to set.</param>
    ''' <param name="parameter_value">The new value</param>
    ''' <param name="ForceBytes">If passed in as 1, 2 or 4, this will force the number of bytes sent to represent the number that is being set.
    ''' Otherwise the function will automatically determine the byte size by the size of the value:
    ''' If the value is less than will fit into 1 byte, it will send only 1 byte.
    ''' If the value is bigger than will fit into 1 byte but less than or equal to 2 bytes, it will send the value using 2 bytes.
    ''' If the value is bigger than will fit into 2 bytes but less than or equal to 4 bytes, it will send the value using 4 bytes.
    ''' </param>
    ''' <returns>Returns a Blank string "" if the send operation succeeds, otherwise a string describing the error.</returns>
    Friend Function CONFIGURATION_CONFIGURATION_SET(ByRef zd As clsZWaveDevice, ByVal parameter_number As Byte, ByVal parameter_value As Integer, Optional ByVal ForceBytes As Byte = 0) As String
        'If zd is nothing - return an error
        If zd Is Nothing Then Return "ERROR - Z-Wave device passed to Set_Configuration is NOTHING"

        If zd.ZWData Is Nothing Then Return "ERROR - Z-Wave device data passed to Set_Configuration is NOTHING"

        If ZWave_Utils.InvalidNode(zd.Node_ID) Then Return "ERROR - node ID for " & Util.DeviceName(zd) & " is invalid."

        ' Spaces consecutive sets to the same node. If the previous set to this node was within
        ' 750 ms, it waits a full 750 ms, not just the remainder. A new node resets the tracking
        ' without waiting.
        If zd.Node_ID = ConfigNode Then
            ' A DateTime compared to Nothing is DateTime.MinValue, meaning no set has been timed
            ' yet for this node; that case waits 500 ms first.
            If ConfigNodeWhen = Nothing Then
                Util.DoWait(500)
                ConfigNodeWhen = DateTime.Now
            Else
                If DateTime.Now.Subtract(ConfigNodeWhen).TotalMilliseconds > 750 Then
                    ConfigNodeWhen = DateTime.Now
                Else
                    Util.DoWait(750)
                    ConfigNodeWhen = DateTime.Now
                End If
            End If
        Else
            ConfigNode = zd.Node_ID
            ConfigNodeWhen = DateTime.Now
        End If

        Dim cmd() As Byte
        Dim result As Byte() = Nothing
        Dim bs(0 To 3) As Byte
        Dim b() As Byte

        'GET COMMAND CLASS VERSION
        Dim CCVersion As Byte = mvarAPI.MyNetwork.CCVersion(zd.Node_ID, Types.COMMAND_CLASS_CONFIGURATION)
        If CCVersion = 0 Then
            CCVersion = VERSION_VERSION_COMMAND_CLASS_GET(zd.Node_ID, Types.COMMAND_CLASS_CONFIGURATION)
            If CCVersion = 0 Then
                CCVersion = 1
            End If
            mvarAPI.MyNetwork.CCVersion(zd.Node_ID, Types.COMMAND_CLASS_CONFIGURATION) = CCVersion
            Globals.DoDBConfigItem(Util.DBDoWhat.SaveZWNetwork, mvarAPI.MyNetwork, 0)
        End If

        'try to figure out the value
        Try
            ' Any ForceBytes other than 1, 2 or 4 is auto-sized: -128..127 uses 1 byte,
            ' -32768..32767 uses 2, and everything else uses 4. For example, 200 uses 2 bytes.
            Select Case ForceBytes
                Case 1, 2, 4
                    Exit Select
                Case Else
                    If parameter_value >= -128 AndAlso parameter_value <= 127 Then
                        ForceBytes = 1
                    ElseIf parameter_value >= -32768 AndAlso parameter_value <= 32767 Then
                        ForceBytes = 2
                    Else
                        ForceBytes = 4
                    End If
                    Exit Select
            End Select
            Select Case ForceBytes
                Case 1
                    Dim val_byte As Byte
                    Dim ForceAsUnsignedByte As Boolean
                    ForceAsUnsignedByte = False
                    ' This branch is reachable only when the caller passes ForceBytes = 1, because
                    ' auto-sizing already chose 2 bytes for values above 127. For manufacturer
                    ' 271, values 128..254 are sent as one unsigned byte; 255 is not included and
                    ' takes the signed path.
                    If zd.ZWRoot.Manufacturer_ID = 271 AndAlso parameter_value > 127 AndAlso parameter_value < 255 Then
                        ForceAsUnsignedByte = True
                    End If
                    If ForceAsUnsignedByte Then
                        Try
                            val_byte = Convert.ToByte(parameter_value)
                        Catch ex As Exception
                            Return "Error converting value " & parameter_value.ToString & " to a single signed byte: " & ex.Message
                        End Try
                        ReDim bs(0 To 0)
                        bs(0) = val_byte
                    Else
                        Dim val_sbyte As SByte
                        Try
                            ' Hex of an Integer gives the two's-complement form, so keeping the
                            ' last two digits keeps the low byte. -2 gives "FFFFFFFE", then "FE",
                            ' then SByte -2; a forced 300 gives "12C", then "2C", so 44 is sent.
                            Dim twoC_hex As String = vblib.Hex(parameter_value)
                            If twoC_hex.Length > 2 Then
                                twoC_hex = vblib.Right(twoC_hex, 2)
                            End If
                            val_sbyte = Convert.ToSByte(twoC_hex, 16)
                        Catch ex As Exception
                            Return "Error converting value " & parameter_value.ToString & " to a single signed byte: " & ex.Message
                        End Try
                        ReDim bs(0 To 0)
                        ' Only the low byte of the widened value is kept, which is the SByte's
                        ' two's-complement byte; -2 is sent as 0xFE.
                        b = BitConverter.GetBytes(CType(val_sbyte, Short))
                        bs(0) = b(0)
                    End If
                Case 2
                    Dim val_short As Short
                    Try
                        ' Same low-bytes rule with four hex digits. -2 gives "FFFE" and stays -2;
                        ' a forced 70000 gives "11170", then "1170", which is 4464.
                        Dim twoC_hex As String = vblib.Hex(parameter_value)
                        If twoC_hex.Length > 4 Then
                            twoC_hex = vblib.Right(twoC_hex, 4)
                        End If
                        val_short = Convert.ToInt16(twoC_hex, 16)
                    Catch ex As Exception

                    End Try
                    b = BitConverter.GetBytes(val_short)
                    ReDim bs(0 To 1)
                    ' Swaps the little-endian Short into big-endian order. 300 gives b = 2C 01,
                    ' sent as 01 2C.
                    bs(0) = b(1)
                    bs(1) = b(0)
                Case 4
                    ' bs is still the four-byte array from its declaration. Bytes are reversed
                    ' into big-endian order, so 256 is sent as 00 00 01 00.
                    b = BitConverter.GetBytes(parameter_value)
                    For i As Integer = 0 To 3
                        If i <= b.Length - 1 Then
                            bs(i) = b(3 - i)
                        End If
                    Next
                Case Else
                    Return "ERROR - ForceBytes Conversion Error: " & parameter_value.ToString & " = " & ZWaveAPI.Debug_Frame(BitConverter.GetBytes(parameter_value))
            End Select
        Catch ex As Exception
            Return "Error pre-processing configuration value: " & ex.Message
        End Try
        ' The size byte always equals the number of value bytes actually built.
        cmd = Zensys.ZWave.FrameGenerator.Zw_ConfigurationSetFrame(parameter_number, Convert.ToByte(bs.Length), bs)

        'send this frame to the device
        Util.LogDebug("SETTING NON-SCENE DEVICE CONFIGURATION TO " & Util.DeviceName(zd) & " VALUE " & parameter_value.ToString)
        Try
            ' No reply is awaited. The empty string is returned only on success, and every failure
            ' path returns descriptive text.
            If mvarAPI.MASTER_Send_Data(zd.Node_ID, zd.ZWData.CommandClass_Instance, cmd, False, 0, Nothing, result) = False Then
                Return "Configuration data failed to be sent to " & Util.DeviceName(zd) & ", the command has been queued and will be sent when device wakes up"
            Else
                Return "" 'return Blank indicate success
            End If
        Catch ex As Exception
            Return "Exception sending configuration data to " & Util.DeviceName(zd) & ": " & ex.Message
        End Try

    End Function

#End Region

#Region "DOOR_LOCK Command Class Methods"

    ''' <summary>
    ''' Failures return Nothing here, not the "ERROR" bytes used by the other getters in this file.
    ''' </summary>
    Friend Function DOOR_LOCK_DOOR_LOCK_OPERATION_GET(ByVal NodeID As Integer, ByVal eWait As ZW_ConstantsEnums.eWaitOrNot, ByVal Instance As Integer, ByVal Priority As Boolean) As Byte()
        Dim rtn_cmd As Byte() = Nothing
        Dim cmd() As Byte = Zensys.ZWave.FrameGenerator.Zw_DoorLockOperationGetFrame
        Try
            If Not mvarAPI.MASTER_Send_Data(NodeID, Instance, cmd, Util.IIf(eWait = ZW_ConstantsEnums.eWaitOrNot.Wait, True, False), Types.COMMAND_CLASS_DOOR_LOCK_V2, New Byte() {DOOR_LOCK_OPERATION_REPORT}, rtn_cmd, _
                  False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, Priority) Then
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
        Return rtn_cmd
    End Function

    Friend Function DOOR_LOCK_DOOR_LOCK_OPERATION_SET(ByVal SetValue As Integer, ByVal NodeList As List(Of ZW_ConstantsEnums.ZWExecSet), ByVal noqueue As Boolean) As Integer
        ' SetValue must be 0..255. CType throws OverflowException otherwise, and nothing here
        ' catches it.
        Dim cmd() As Byte = Zensys.ZWave.FrameGenerator.Zw_DoorLockOperationSetFrame(CType(SetValue, Byte))
        Return mvarAPI.gZWave.Send_To_Collection(NodeList, cmd, noqueue)
    End Function

    ''' <summary>
    ''' Same three-byte frame the single-device overload builds inline: class, RECORD_GET, record
    ''' number.
    ''' </summary>
    Friend Shared Function DOOR_LOCK_LOGGING_DOOR_LOCK_LOGGING_GET_Frame(ByVal Record As Byte) As Byte()
        Dim cmd(0 To 2) As Byte
        cmd(0) = COMMAND_CLASS_DOOR_LOCK_LOGGING_V2 ' &H4C
        cmd(1) = DOOR_LOCK_LOGGING_RECORD_GET
        cmd(2) = Record
        Return cmd
    End Function

    Friend Function DOOR_LOCK_LOGGING_DOOR_LOCK_LOGGING_GET(ByRef col As List(Of ZW_ConstantsEnums.ZWExecSet),
                                                            ByVal eWait As ZW_ConstantsEnums.eWaitOrNot,
                                                            ByVal Frame As Byte()) As Integer
        ' Returns 0 when there is nothing to send, -1 on an exception, and otherwise
        ' Send_To_Collection's result.
        If col Is Nothing Then Return 0
        If col.Count < 1 Then Return 0
        If Frame Is Nothing Then Return 0

        Dim ValidSets As New List(Of ZW_ConstantsEnums.ZWExecSet)

        ' Entries without a device are skipped silently. Entries with missing data or an invalid
        ' node are logged, marked invalid and skipped, and the rest are still sent.
        For Each zs As ZW_ConstantsEnums.ZWExecSet In col
            If zs.zd Is Nothing Then Continue For
            If zs.zd.ZWData Is Nothing Then
                Util.LogError("Could not get the door lock logging record for " & Util.DeviceName(zs.zd) & " as the data in the Z-Wave device is invalid.")
                Util.SetDeviceInvalidValue(zs.zd.dvRef)
                Continue For
            End If
            If ZWave_Utils.InvalidNode(zs.zd.Node_ID) Then
                Util.LogError("Could not get the door lock logging record for " & Util.DeviceName(zs.zd) & " as the node ID in the Z-Wave device is invalid.")
                Util.SetDeviceInvalidValue(zs.zd.dvRef)
                Continue For
            End If
            ValidSets.Add(zs)
        Next

        If ValidSets.Count < 1 Then Return 0

        Dim rtn_cmd As Byte() = Nothing
        Try
            ' Sent with noqueue set to True.
            Return mvarAPI.gZWave.Send_To_Collection(ValidSets, Frame, True)
        Catch ex As Exception
            Return -1
        End Try
    End Function

    Friend Function DOOR_LOCK_LOGGING_DOOR_LOCK_LOGGING_GET(ByRef zd As clsZWaveDevice, ByVal eWait As ZW_ConstantsEnums.eWaitOrNot, ByVal Record As Byte, ByVal Priority As Boolean) As Byte()
        If zd Is Nothing Then Return System.Text.Encoding.ASCII.GetBytes("ERROR".ToCharArray())
        If ZWave_Utils.InvalidNode(zd.Node_ID) Then Return System.Text.Encoding.ASCII.GetBytes("ERROR".ToCharArray())
        If zd.ZWData Is Nothing Then Return System.Text.Encoding.ASCII.GetBytes("ERROR".ToCharArray())

        Dim cmd() As Byte = New Byte(0 To 2) {}
        Dim rtn_cmd As Byte() = Nothing
        cmd(0) = COMMAND_CLASS_DOOR_LOCK_LOGGING_V2 ' &H4C
        cmd(1) = DOOR_LOCK_LOGGING_RECORD_GET
        cmd(2) = Record

        Try
            If Not mvarAPI.MASTER_Send_Data(zd.Node_ID, zd.ZWData.CommandClass_Instance, cmd, Util.IIf(eWait = ZW_ConstantsEnums.eWaitOrNot.Wait, True, False), Types.COMMAND_CLASS_DOOR_LOCK_LOGGING_V2, New Byte() {DOOR_LOCK_LOGGING_RECORD_REPORT}, rtn_cmd, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, Priority) Then
                Return System.Text.Encoding.ASCII.GetBytes("ERROR".ToCharArray())
            End If
        Catch ex As Exception
            Return System.Text.Encoding.ASCII.GetBytes("ERROR".ToCharArray())
        End Try

        ' With DoNotWait, a missing reply returns Nothing. With Wait, it becomes the "ERROR"
        ' marker.
        If rtn_cmd Is Nothing Then
            If eWait = ZW_ConstantsEnums.eWaitOrNot.DoNotWait Then
                Return rtn_cmd
            Else
                Return System.Text.Encoding.ASCII.GetBytes("ERROR".ToCharArray())
            End If
        End If

        If rtn_cmd.Length < 3 Then Return System.Text.Encoding.ASCII.GetBytes("ERROR".ToCharArray())

        ' An "ERROR" marker from the send layer is passed through unchanged.
        If rtn_cmd.Length = 5 And System.Text.Encoding.ASCII.GetString(rtn_cmd) = "ERROR" Then
            Return rtn_cmd
        End If

        ' Only a DOOR_LOCK_LOGGING record report is returned as data; any other frame becomes the
        ' marker.
        If rtn_cmd(0) = COMMAND_CLASS_DOOR_LOCK_LOGGING_V2 And rtn_cmd(1) = DOOR_LOCK_LOGGING_RECORD_REPORT Then
            Return rtn_cmd
        End If

        Return System.Text.Encoding.ASCII.GetBytes("ERROR".ToCharArray())
    End Function

    ''' <summary>
    ''' Returns -1 on any failure, otherwise the supported record count from byte 2 (0..255). The
    ''' Short return keeps -1 apart from every valid count.
    ''' </summary>
    Friend Function DOOR_LOCK_LOGGING_DOOR_LOCK_LOGGING_RECORDS_SUPPORTED_GET(ByVal Node_ID As Byte,
                                                                              ByVal eWait As ZW_ConstantsEnums.eWaitOrNot,
                                                                              Optional ByVal Instance As Integer = -1) As Short
        If ZWave_Utils.InvalidNode(Node_ID) Then Return -1

        Dim cmd(0 To 1) As Byte
        Dim rtn_cmd As Byte() = Nothing
        cmd(0) = COMMAND_CLASS_DOOR_LOCK_LOGGING_V2 ' &H4C
        cmd(1) = RECORDS_SUPPORTED_GET

        Try
            If Not mvarAPI.MASTER_Send_Data(Node_ID, Instance, cmd, Util.IIf(eWait = ZW_ConstantsEnums.eWaitOrNot.Wait, True, False), Types.COMMAND_CLASS_DOOR_LOCK_LOGGING_V2, New Byte() {RECORDS_SUPPORTED_REPORT}, rtn_cmd) Then
                Return -1
            End If
        Catch ex As Exception
            Return -1
        End Try

        If rtn_cmd Is Nothing Then Return -1
        If rtn_cmd.Length < 3 Then Return -1

        If rtn_cmd.Length = 5 And System.Text.Encoding.ASCII.GetString(rtn_cmd) = "ERROR" Then
            Return -1
        End If

        If rtn_cmd(0) = COMMAND_CLASS_DOOR_LOCK_LOGGING_V2 And rtn_cmd(1) = RECORDS_SUPPORTED_REPORT Then
            Return Convert.ToInt16(rtn_cmd(2))
        End If

        Return -1
    End Function

#End Region

End Class

' Builds and sends Time, User Code and Version class frames to a node and interprets the replies,
' as part of the ZWApplication class. Each method validates the node ID before building a byte
' array whose first byte is the class identifier and second the command. It then hands that array
' to mvarAPI.MASTER_Send_Data, which either just transmits it or, when asked to wait, fills
' ByResponses with the reply. The three Time report methods copy the CRC16 and security flags from
' ReceiveFlags onto their answer. Failed sends and bad replies come back as return values: the
' ASCII bytes "ERROR", Nothing, -1, &HFF or an unfilled info object. The Version methods read and
' update the per-node cache held in mvarAPI.MyNetwork.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.Text

Imports Zensys.ZWave
Imports Zensys.ZWave.Enums
Imports Zensys.ZWave.Basic
Imports Zensys.ZWave.Security
Imports Zensys.ZWave.CommandClasses

Imports Scheduler
Imports HomeSeerAPI
Imports Class_NoObfuscation

Partial Friend Class ZWApplication

#Region "Time Class"
    ''' <summary>
    ''' Asks the node for its current time and waits for the reply. Returns the raw reply bytes, or
    ''' the ASCII bytes of "ERROR" on an invalid node, a failed send, no reply or an exception, so a
    ''' caller must test for that five-byte marker before reading fields.
    ''' </summary>
    Friend Function TIME_TIME_GET(ByVal NodeID As Byte, Optional ByVal Endpoint As Integer = -1) As Byte()
        If ZWave_Utils.InvalidNode(NodeID) Then Return System.Text.Encoding.ASCII.GetBytes("ERROR")
        Dim myBytes(1) As Byte
        Dim ByResponses() As Byte = Nothing
        Try
            ' The array passed with Types.Time has the same shape as the reply checks in the User
            ' Code and Version methods (command byte first, then key bytes), so here it names only
            ' the command of the expected reply.
            myBytes(0) = &H8AS
            myBytes(1) = &H1S
            If mvarAPI.MASTER_Send_Data(NodeID, Endpoint, myBytes, True, Types.Time, New Byte() {&H2S}, ByResponses, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False) = False Then
                Util.LogWarning("Error getting TIME information for node " & NodeID.ToString & ", Send failed.", Nothing, "")
                Return System.Text.Encoding.ASCII.GetBytes("ERROR")
            End If
            ' A send that reports success can still leave ByResponses unset, so that case is also
            ' turned into "ERROR".
            If ByResponses Is Nothing Then Return System.Text.Encoding.ASCII.GetBytes("ERROR")
            Return ByResponses
        Catch ex As Exception
            Util.LogDebug("Exception getting TIME information (Node " & NodeID.ToString & "): " & ex.Message, Nothing, "")
        End Try
        Return System.Text.Encoding.ASCII.GetBytes("ERROR")
    End Function

    ''' <summary>
    ''' Answers a node with the local wall-clock time as hour, minute and second. When ReceiveFlags
    ''' is given, it decides whether the answer goes out with CRC16 and/or security; Nothing leaves
    ''' both Undefined. Nothing waits for a reply, and True means only that the send succeeded.
    ''' </summary>
    Friend Function TIME_TIME_REPORT(ByVal NodeID As Byte, ByRef ReceiveFlags As ReceiveFlags) As Boolean
        If ZWave_Utils.InvalidNode(NodeID) Then Return False
        Dim myBytes(4) As Byte
        Dim ByResponses() As Byte = Nothing
        Dim CRC16 As ZW_ConstantsEnums.ZWCRC16Trans = ZW_ConstantsEnums.ZWCRC16Trans.Undefined
        Dim Secure As ZW_ConstantsEnums.ZWSecureTrans = ZW_ConstantsEnums.ZWSecureTrans.Undefined
        If ReceiveFlags IsNot Nothing Then
            If ReceiveFlags.IsCRC16 Then CRC16 = ZW_ConstantsEnums.ZWCRC16Trans.CRC16
            If ReceiveFlags.IsSecurity Then Secure = ZW_ConstantsEnums.ZWSecureTrans.Secure
        End If
        Try
            myBytes(0) = &H8AS
            myBytes(1) = &H2S
            ' Values are local time, hour 0 to 23 and minute and second 0 to 59, so each fits one
            ' byte.
            myBytes(2) = Convert.ToByte(Date.Now.Hour)
            myBytes(3) = Convert.ToByte(Date.Now.Minute)
            myBytes(4) = Convert.ToByte(Date.Now.Second)
            If mvarAPI.MASTER_Send_Data(NodeID, -1, myBytes, False, Types.Time, Nothing, ByResponses, False, Secure, CRC16, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False) = False Then
                Util.LogWarning("Error Sending TIME_REPORT information to node " & NodeID.ToString & ", Send failed.", Nothing, "")
                Return False
            End If
            Return True
        Catch ex As Exception
            Util.LogDebug("Exception Sending TIME REPORT (Node " & NodeID.ToString & "): " & ex.Message, Nothing, "")
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Answers with the local date: the year as two bytes (high byte first), then month and day.
    ''' The flag and return behaviour are the same as in TIME_TIME_REPORT.
    ''' </summary>
    Friend Function TIME_DATE_REPORT(ByVal NodeID As Byte, ByRef ReceiveFlags As ReceiveFlags) As Boolean
        If ZWave_Utils.InvalidNode(NodeID) Then Return False
        Dim myBytes(5) As Byte
        Dim ByResponses() As Byte = Nothing
        Dim CRC16 As ZW_ConstantsEnums.ZWCRC16Trans = ZW_ConstantsEnums.ZWCRC16Trans.Undefined
        Dim Secure As ZW_ConstantsEnums.ZWSecureTrans = ZW_ConstantsEnums.ZWSecureTrans.Undefined
        If ReceiveFlags IsNot Nothing Then
            If ReceiveFlags.IsCRC16 Then CRC16 = ZW_ConstantsEnums.ZWCRC16Trans.CRC16
            If ReceiveFlags.IsSecurity Then Secure = ZW_ConstantsEnums.ZWSecureTrans.Secure
        End If
        Try
            myBytes(0) = &H8AS
            myBytes(1) = &H4S
            Dim Year As UInt16 = Convert.ToUInt16(Date.Now.Year)
            ' The year is split big-endian: a value of &H1234 would give &H12 in byte 2 and &H34
            ' in byte 3.
            myBytes(2) = Convert.ToByte((Year And &HFF00S) >> 8)
            myBytes(3) = Convert.ToByte(Year And &HFFS)
            myBytes(4) = Convert.ToByte(Date.Now.Month)
            myBytes(5) = Convert.ToByte(Date.Now.Day)
            If mvarAPI.MASTER_Send_Data(NodeID, -1, myBytes, False, Types.Time, Nothing, ByResponses, False, Secure, CRC16, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False) = False Then
                Util.LogWarning("Error Sending DATE_REPORT information to node " & NodeID.ToString & ", Send failed.", Nothing, "")
                Return False
            End If
            Return True
        Catch ex As Exception
            Util.LogDebug("Exception Sending DATE REPORT (Node " & NodeID.ToString & "): " & ex.Message, Nothing, "")
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Answers with the local time zone in eleven bytes. These are the standard UTC offset as
    ''' sign-and-magnitude hours plus minutes, the daylight-saving shift in minutes, and the start
    ''' and end month, day and hour of daylight saving for the current year.
    ''' </summary>
    Friend Function TIME_TIME_OFFSET_REPORT(ByVal NodeID As Byte, ByRef ReceiveFlags As ReceiveFlags) As Boolean
        If ZWave_Utils.InvalidNode(NodeID) Then Return False
        Dim myBytes(10) As Byte
        Dim ByResponses() As Byte = Nothing
        Dim CRC16 As ZW_ConstantsEnums.ZWCRC16Trans = ZW_ConstantsEnums.ZWCRC16Trans.Undefined
        Dim Secure As ZW_ConstantsEnums.ZWSecureTrans = ZW_ConstantsEnums.ZWSecureTrans.Undefined
        If ReceiveFlags IsNot Nothing Then
            If ReceiveFlags.IsCRC16 Then CRC16 = ZW_ConstantsEnums.ZWCRC16Trans.CRC16
            If ReceiveFlags.IsSecurity Then Secure = ZW_ConstantsEnums.ZWSecureTrans.Secure
        End If
        Try
            Dim myTZ As TimeZone = TimeZone.CurrentTimeZone
            ' The offset is taken for the current instant, so it includes daylight saving while
            ' that is in effect; the daylight-saving delta is taken off so the standard offset is sent.
            Dim myUtcOffset As TimeSpan = myTZ.GetUtcOffset(Date.Now)
            ' GetDaylightChanges returns this year's rule; its Delta and its Start and End values
            ' fill bytes 4 to 10.
            Dim myDTChanges As System.Globalization.DaylightTime = myTZ.GetDaylightChanges(Date.Now.Year)
            If myTZ.IsDaylightSavingTime(Date.Now) Then myUtcOffset = myUtcOffset.Subtract(myDTChanges.Delta)

            myBytes(0) = &H8AS
            myBytes(1) = &H7S
            ' Bit 7 carries the sign and the low 7 bits the hours. Example: a zone at UTC-5 that
            ' is in daylight saving reads -4h from GetUtcOffset. Taking off a 1h Delta gives -5h,
            ' so byte 2 becomes 5 Or &H80 = &H85.
            If myUtcOffset.TotalSeconds < 0 Then
                myBytes(2) = Convert.ToByte(Math.Abs(myUtcOffset.Hours)) And &H7FS
                myBytes(2) = myBytes(2) Or &H80S
            Else
                myBytes(2) = Convert.ToByte(myUtcOffset.Hours)
            End If
            ' Minutes are sent without a sign, because the sign lives only in byte 2. For
            ' UTC-3:30, Hours is -3 and Minutes is -30, giving &H83 and 30.
            myBytes(3) = Convert.ToByte(Math.Abs(myUtcOffset.Minutes))
            ' The shift is sent in whole minutes with the same bit-7 sign; a one-hour shift gives
            ' 60 (&H3C).
            If myDTChanges.Delta.TotalSeconds < 0 Then
                myBytes(4) = Convert.ToByte(Math.Abs(CInt(myDTChanges.Delta.TotalMinutes))) And &H7FS
                myBytes(4) = myBytes(4) Or &H80S
            Else
                myBytes(4) = CInt(myDTChanges.Delta.TotalMinutes) And &H7FS
            End If

            ' Start and End are the DateTime values of this year's transitions; only month, day
            ' and hour are sent, so their minutes are dropped.
            myBytes(5) = Convert.ToByte(myDTChanges.Start.Month)
            myBytes(6) = Convert.ToByte(myDTChanges.Start.Day)
            myBytes(7) = Convert.ToByte(myDTChanges.Start.Hour)
            myBytes(8) = Convert.ToByte(myDTChanges.End.Month)
            myBytes(9) = Convert.ToByte(myDTChanges.End.Day)
            myBytes(10) = Convert.ToByte(myDTChanges.End.Hour)

            If mvarAPI.MASTER_Send_Data(NodeID, -1, myBytes, False, Types.Time, Nothing, ByResponses, False, Secure, CRC16, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False) = False Then
                Util.LogWarning("Error Sending TIME_OFFSET_REPORT information to node " & NodeID.ToString & ", Send failed.", Nothing, "")
                Return False
            End If
            Return True
        Catch ex As Exception
            Util.LogDebug("Exception Sending TIME OFFSET REPORT (Node " & NodeID.ToString & "): " & ex.Message, Nothing, "")
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Asks the node for its time-zone settings and waits for the reply, using the same "ERROR"
    ''' conventions as TIME_TIME_GET. Unlike the report methods, security and CRC16 stay Undefined
    ''' and the endpoint is chosen by the caller.
    ''' </summary>
    Friend Function TIME_TIME_OFFSET_GET(ByVal NodeID As Byte, Optional ByVal Endpoint As Integer = -1) As Byte()
        If ZWave_Utils.InvalidNode(NodeID) Then Return System.Text.Encoding.ASCII.GetBytes("ERROR")
        Dim myBytes(1) As Byte
        Dim ByResponses() As Byte = Nothing
        Try
            myBytes(0) = &H8AS
            myBytes(1) = &H6S
            If mvarAPI.MASTER_Send_Data(NodeID, Endpoint, myBytes, True, Types.Time, New Byte() {&H7S}, ByResponses, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False) = False Then
                Util.LogWarning("Error getting TIME OFFSET information for node " & NodeID.ToString & ", Send failed.", Nothing, "")
                Return System.Text.Encoding.ASCII.GetBytes("ERROR")
            End If
            If ByResponses Is Nothing Then Return System.Text.Encoding.ASCII.GetBytes("ERROR")
            Return ByResponses
        Catch ex As Exception
            Util.LogDebug("Exception getting TIME OFFSET information (Node " & NodeID.ToString & "): " & ex.Message, Nothing, "")
        End Try
        Return System.Text.Encoding.ASCII.GetBytes("ERROR")
    End Function
    ''' <summary>
    ''' Pushes time-zone settings to a node in the same eleven-byte layout the offset report uses,
    ''' but built from caller values. No reply is awaited and True means only that the send
    ''' succeeded. The month, day and hour bytes are copied without any range check.
    ''' </summary>
    Friend Function TIME_TIME_OFFSET_SET(ByVal NodeID As Byte, ByVal Endpoint As Integer, ByVal HourTZO As SByte, ByVal MinuteTZO As Byte, ByVal MinuteOffsetDST As SByte, ByVal Month_Start_DST As Byte, ByVal Day_Start_DST As Byte, ByVal Hour_Start_DST As Byte, ByVal Month_End_DST As Byte, ByVal Day_End_DST As Byte, ByVal Hour_End_DST As Byte) As Boolean
        If ZWave_Utils.InvalidNode(NodeID) Then Return False
        Dim myBytes(10) As Byte
        Dim ByResponses() As Byte = Nothing
        Try
            myBytes(0) = &H8AS
            myBytes(1) = &H5S
            ' Widening to Integer before Math.Abs avoids the OverflowException that Math.Abs
            ' raises for an SByte of -128. Examples: HourTZO -5 gives 5 Or &H80 = &H85, while
            ' HourTZO 3 gives &H03.
            If HourTZO < 0 Then
                myBytes(2) = Math.Abs(CInt(HourTZO)) And &H7FS
                myBytes(2) = myBytes(2) Or &H80S
            Else
                ' Positive values are masked to 7 bits so that bit 7 stays clear and marks the
                ' value as non-negative.
                myBytes(2) = HourTZO And &H7FS
            End If
            myBytes(3) = MinuteTZO
            If MinuteOffsetDST < 0 Then
                myBytes(4) = Math.Abs(CInt(MinuteOffsetDST)) And &H7FS
                myBytes(4) = myBytes(4) Or &H80S
            Else
                myBytes(4) = MinuteOffsetDST And &H7FS
            End If
            myBytes(5) = Month_Start_DST
            myBytes(6) = Day_Start_DST
            myBytes(7) = Hour_Start_DST
            myBytes(8) = Month_End_DST
            myBytes(9) = Day_End_DST
            myBytes(10) = Hour_End_DST

            If mvarAPI.MASTER_Send_Data(NodeID, Endpoint, myBytes, False, Types.Time, Nothing, ByResponses, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False) = False Then
                Util.LogWarning("Error setting TIME OFFSET information for node " & NodeID.ToString & ", Send failed.", Nothing, "")
                Return False
            End If
            Return True
        Catch ex As Exception
            Util.LogDebug("Exception setting TIME OFFSET information (Node " & NodeID.ToString & "): " & ex.Message, Nothing, "")
        End Try
        Return False
    End Function
#End Region

#Region "User Code Class"
    ''' <summary>
    ''' Reads one user code slot. The whole reply, starting at the class byte, is returned only when
    ''' it is a report (&amp;H63, &amp;H03) for the requested Location. An unrelated report, failed
    ''' send, exception, "ERROR" reply or too-short reply all give Nothing.
    ''' </summary>
    Friend Function USER_CODE_USER_CODE_GET(ByRef zd As clsZWaveDevice, ByVal Location As Byte) As Byte()
        If zd Is Nothing Then Return Nothing
        If ZWave_Utils.InvalidNode(zd.Node_ID) Then Return Nothing
        ' Location 0 is refused before any frame is built.
        If Location = 0 Then
            Util.LogDebug("ERROR: Get_User_Code requested location 0, which is invalid.", Nothing, "")
            Return Nothing
        End If

        Dim myBytes() As Byte = FrameGenerator.Zw_UserCodeGetFrame(Location)
        Dim ByResponses() As Byte = Nothing
        Try
            ' The frame goes to the endpoint stored on the device
            ' (zd.ZWData.CommandClass_Instance) rather than to one passed in.
            If mvarAPI.MASTER_Send_Data(zd.Node_ID, zd.ZWData.CommandClass_Instance, myBytes, True, Types.UserCode, New Byte() {&H3S, Location}, ByResponses, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False) = False Then Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
        If ByResponses Is Nothing Then Return Nothing
        ' The "ERROR" marker is five bytes long, so only replies of that length are compared as
        ' text.
        If ByResponses.Length = 5 Then
            Try
                If System.Text.Encoding.Default.GetString(ByResponses) = "ERROR" Then Return Nothing
            Catch  'they don't seem to match
            End Try
        End If
        If ByResponses.Length > 2 Then
            ' Checking Location keeps a report for a different slot from being taken as the
            ' answer.
            If ByResponses(0) = &H63S And ByResponses(1) = &H3S And ByResponses(2) = Location Then 'is this the report with our created code (in case hail)
                Return ByResponses
            Else
                Return Nothing  'did not get the correct response
            End If
        Else
            Return Nothing  'did not get the correct response
        End If
    End Function
    ''' <summary>
    ''' Writes one user code slot without waiting for a reply; True means only that the send
    ''' succeeded. When SetStatus is non-zero the code must be present and 4 to 10 bytes long. With
    ''' SetStatus 0, a missing or out-of-range code is passed to FrameGenerator as it is.
    ''' </summary>
    Friend Function USER_CODE_USER_CODE_SET(ByVal NodeID As Integer, ByVal Location As Byte, ByVal SetStatus As ZW_ConstantsEnums.USER_CODE_SET_USER_ID_STATUS, ByVal UserCode() As Byte, Optional ByVal Channel As Integer = -1) As Boolean
        If ZWave_Utils.InvalidNode(NodeID) Then Return False
        If UserCode Is Nothing Then
            If SetStatus <> 0 Then
                Util.LogError("A user code was attempted to be set on node " & NodeID.ToString & ", but there was no user code provided.", Nothing, "")
                Util.LogDebug("ERROR: A user code was attempted to be set on node " & NodeID.ToString & ", but there was no user code provided.", Nothing, "")
                Return False
            End If
        Else
            ' Both bounds are inclusive: with a non-zero status, a 3-byte or an 11-byte code is
            ' rejected, while 4 or 10 bytes pass.
            If UserCode.Length < 4 Or UserCode.Length > 10 Then
                If SetStatus <> 0 Then
                    Util.LogError("A user code was attempted to be set on node " & NodeID.ToString & ", but the user code provided is less than the minimum or more than the maximum length.", Nothing, "")
                    Util.LogDebug("ERROR: A user code was attempted to be set on node " & NodeID.ToString & ", but the user code provided is less than the minimum or more than the maximum length.", Nothing, "")
                    Return False
                End If
            End If
        End If

        Dim myBytes() As Byte = FrameGenerator.Zw_UserCodeSetFrame(Location, SetStatus, UserCode)
        Dim ByResponses() As Byte = Nothing
        Try
            ' The send uses Types.None and no reply pattern, unlike the Get methods, because no
            ' answer is expected.
            If mvarAPI.MASTER_Send_Data(NodeID, Channel, myBytes, False, Types.None, Nothing, ByResponses, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False) = False Then Return False
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Returns the number of user slots the node reports, taken from byte 2 of an &amp;H63/&amp;H05
    ''' reply and so in the range 0 to 255. It returns -1 for an invalid node, a failed send, an
    ''' exception, an "ERROR" reply or any other reply.
    ''' </summary>
    Friend Function USER_CODE_USERS_NUMBER_GET(ByVal NodeID As Byte, Optional ByVal Channel As Integer = -1) As Integer
        If ZWave_Utils.InvalidNode(NodeID) Then
            Util.LogDebug("Get_User_Code_Count was passed an invalid Node ID " & NodeID.ToString, Nothing, "")
            Return -1
        End If

        Dim myBytes() As Byte
        Dim ByResponses() As Byte = Nothing
        myBytes = FrameGenerator.Zw_UsersNumberGetFrame()
        Try
            ' A failed send and an exception both just clear ByResponses, so the checks below fall
            ' through to -1.
            If mvarAPI.MASTER_Send_Data(NodeID, Channel, myBytes, True, Types.UserCode, New Byte() {&H5S}, ByResponses, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False) = False Then ByResponses = Nothing
        Catch ex As Exception
            ByResponses = Nothing
        End Try
        If ByResponses Is Nothing Then Return -1
        ' And evaluates both sides, so GetString runs on every non-null reply, but its result only
        ' matters when the length is 5.
        If ByResponses.Length = 5 And System.Text.Encoding.Default.GetString(ByResponses) = "ERROR" Then Return -1
        If ByResponses.Length > 2 Then
            If ByResponses(0) = &H63S And ByResponses(1) = &H5S Then 'is this the report with our created code (in case hail)
                Return ByResponses(2)
            End If
        End If
        Return -1  'did not get the correct response
    End Function
#End Region

#Region "Version Class"
    ''' <summary>
    ''' Returns the version the node supports for CC2Get. A cached value above 0 in
    ''' mvarAPI.MyNetwork is returned at once; otherwise the node is asked and its answer is cached.
    ''' The result is 0 for an invalid node and &amp;HFF for any failed query, so callers can tell
    ''' those two cases apart.
    ''' </summary>
    Friend Function VERSION_VERSION_COMMAND_CLASS_GET(ByVal NodeID As Byte, ByVal CC2Get As CommandClasses.Types, Optional ByVal SendSecure As Boolean = False) As Byte
        If ZWave_Utils.InvalidNode(NodeID) Then Return 0

        Dim myBytes(2) As Byte
        Dim ByResponses() As Byte = Nothing
        Try
            Dim CCV As Byte
            Try
                ' A cache lookup that throws is treated like a miss, so the node is queried
                ' instead.
                CCV = mvarAPI.MyNetwork.CCVersion(NodeID, CC2Get)
                If (CCV > 0) Then
                    Return CCV
                End If
            Catch ex As Exception
            End Try

            myBytes(0) = &H86S
            myBytes(1) = &H13S
            ' Convert.ToByte throws for a class value above 255, and the outer Catch turns that
            ' into &HFF.
            myBytes(2) = Convert.ToByte(CC2Get)
            Dim SecMsg As ZW_ConstantsEnums.ZWSecureTrans = ZW_ConstantsEnums.ZWSecureTrans.Undefined
            If SendSecure Then SecMsg = ZW_ConstantsEnums.ZWSecureTrans.Secure
            If mvarAPI.MASTER_Send_Data(NodeID, -1, myBytes, True, Types.Version, New Byte() {&H14S, CC2Get}, ByResponses, False, SecMsg, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False) = False Then Return &HFF
            If ByResponses Is Nothing Then Return &HFF
            ' Four bytes (class, command, queried class and version) are the minimum, so index 3
            ' below is in range.
            If ByResponses.Length < 4 Then Return &HFF
            If ByResponses.Length = 5 AndAlso System.Text.Encoding.Default.GetString(ByResponses) = "ERROR" Then Return &HFF
            If ByResponses(0) = &H86S And ByResponses(1) = &H14S Then 'is this the report with our version command class
                ' The queried class must match, because a report about another class would give
                ' the wrong version.
                If ByResponses(2) = Convert.ToByte(CC2Get) Then 'is this the report with the class version we want to test for
                    Try
                        ' Caching the answer and saving the network make the next call for the
                        ' same node and class return at the top without sending. A failure to
                        ' store or save is ignored, and the value is still returned.
                        mvarAPI.MyNetwork.CCVersion(NodeID, CC2Get) = ByResponses(3)
                        Globals.DoDBConfigItem(Util.DBDoWhat.SaveZWNetwork, mvarAPI.MyNetwork, 0)
                    Catch ex As Exception
                    End Try
                    Return ByResponses(3)
                End If
            End If
        Catch
            'errors.. hopefully they are timeouts.. prevent resends..
            Return &HFF
        End Try
        Return &HFFS
    End Function
    ''' <summary>
    ''' Queries the node's library type, protocol version and application version. When the cached
    ''' Version class version is above 1, it also reads the hardware and firmware versions. The
    ''' values go into the node's Node_Version_Info in mvarAPI.MyNetwork and are then copied into a
    ''' new ZWaveVersionInfo. An invalid node, failed send, missing reply or "ERROR" reply returns
    ''' that object as New made it.
    ''' </summary>
    Friend Function VERSION_VERSION_GET(ByVal NodeID As Byte, ByVal SendSecure As Boolean) As ZWaveVersionInfo
        Dim returnBack As New ZWaveVersionInfo
        If ZWave_Utils.InvalidNode(NodeID) Then Return returnBack

        Dim myBytes(1) As Byte
        Dim ByResponses() As Byte = Nothing
        Try
            myBytes(0) = &H86S
            myBytes(1) = &H11S
            Dim SecMsg As ZW_ConstantsEnums.ZWSecureTrans = ZW_ConstantsEnums.ZWSecureTrans.Undefined
            If SendSecure Then SecMsg = ZW_ConstantsEnums.ZWSecureTrans.Secure
            If mvarAPI.MASTER_Send_Data(NodeID, -1, myBytes, True, Types.Version, New Byte() {&H12S}, ByResponses, False, SecMsg, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False) = False Then
                Util.LogWarning("Error getting version information for node " & NodeID.ToString & ", Send failed.", Nothing, "")
                Return returnBack
            End If
            If ByResponses Is Nothing Then Return returnBack
            If ByResponses.Length = 5 And System.Text.Encoding.Default.GetString(ByResponses) = "ERROR" Then Return returnBack
            Try
                If Not mvarAPI.MyNetwork.ZWRoot(NodeID) Is Nothing Then
                    ' Bytes 2 to 6 are read in order. A short reply throws at the first missing
                    ' index, and the empty Catch leaves the remaining fields with their previous
                    ' values.
                    mvarAPI.MyNetwork.ZWRoot(NodeID).Node_Version_Info._LibType = CType(ByResponses(2), Zensys.ZWave.Enums.Libraries)
                    mvarAPI.MyNetwork.ZWRoot(NodeID).Node_Version_Info._ZWave = ByResponses(3)
                    ' Byte 4 is added as hundredths: protocol bytes 6 and 4 give 6.04.
                    mvarAPI.MyNetwork.ZWRoot(NodeID).Node_Version_Info._ZWave += Convert.ToSingle(ByResponses(4)) / 100.0F
                    ' _AppString keeps the two bytes as "major.minor" text, so bytes 1 and 5 give
                    ' "1.5"; _App holds them as the number Util.BytesToSingle builds.
                    mvarAPI.MyNetwork.ZWRoot(NodeID).Node_Version_Info._AppString = ByResponses(5).ToString & "." & ByResponses(6).ToString
                    mvarAPI.MyNetwork.ZWRoot(NodeID).Node_Version_Info._App = Util.BytesToSingle(ByResponses(5), ByResponses(6))
                End If
            Catch ex As Exception
            End Try
            Try
                ' These extra fields depend on the cached Version class version.
                ' VERSION_VERSION_COMMAND_CLASS_GET for Types.Version must already have stored a
                ' value above 1; otherwise they are skipped even when the reply carries them.
                If mvarAPI.MyNetwork.CCVersion(NodeID, Types.Version) > 1 Then
                    If ByResponses.Length > 7 Then mvarAPI.MyNetwork.ZWRoot(NodeID).Node_Version_Info._Hardware = ByResponses(7)
                    If ByResponses.Length > 8 Then
                        ' Byte 8 counts additional firmware targets, each two bytes starting at
                        ' index 9. Only the first three are stored, and each needs both of its
                        ' bytes present. Example: a count of 2 in a 13-byte reply fills
                        ' _Firm_Sub_0 from bytes 9–10 and _Firm_Sub_1 from bytes 11–12.
                        If ByResponses(8) > 0 Then
                            For x As Integer = 1 To ByResponses(8)
                                If x < 4 Then
                                    Select Case x
                                        Case 1
                                            If ByResponses.Length > 10 Then mvarAPI.MyNetwork.ZWRoot(NodeID).Node_Version_Info._Firm_Sub_0 = Util.BytesToSingle(ByResponses(9), ByResponses(10))
                                        Case 2
                                            If ByResponses.Length > 12 Then mvarAPI.MyNetwork.ZWRoot(NodeID).Node_Version_Info._Firm_Sub_1 = Util.BytesToSingle(ByResponses(11), ByResponses(12))
                                        Case 3
                                            If ByResponses.Length > 14 Then mvarAPI.MyNetwork.ZWRoot(NodeID).Node_Version_Info._Firm_Sub_2 = Util.BytesToSingle(ByResponses(13), ByResponses(14))
                                    End Select
                                End If
                            Next
                        End If
                    End If
                End If
            Catch ex As Exception
            End Try
            ' If the node has no ZWRoot entry, this throws and the outer Catch returns the
            ' unfilled object. If the reply is shorter than 7 bytes, the log line below throws
            ' after the copy, and the outer Catch still returns the copied object.
            returnBack.CopyFrom(mvarAPI.MyNetwork.ZWRoot(NodeID).Node_Version_Info)
            Util.LogDebug("Node " & NodeID.ToString & " version bytes: " & Hex(ByResponses(3)) & "-" & Hex(ByResponses(4)) & "-" & Hex(ByResponses(5)) & "-" & Hex(ByResponses(6)), Nothing, "")
            Return returnBack
        Catch ex As Exception
            Util.LogDebug("Exception getting version information (by Node for " & NodeID.ToString & "): " & ex.Message, Nothing, "")
            Return returnBack
        End Try

    End Function
#End Region

End Class

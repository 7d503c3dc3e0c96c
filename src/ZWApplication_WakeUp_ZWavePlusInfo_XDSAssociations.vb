' Builds, sends and parses Z-Wave frames for the Version, Wake Up and Z-Wave Plus Info command
' classes, and discovers a node's association groups for ZWApplication. Each frame is a byte array
' of class id, command and payload handed to mvarAPI.MASTER_Send_Data. Get functions pass True
' with the expected reply command and read the answer from MyData, while reports pass False and
' ignore it. Reports copy the CRC16 and security state from the ReceiveFlags of the frame being
' answered. The three XDS_Get_All_Associations overloads resolve a device record and funnel into
' XDS_Get_All_Associations_Real, which obtains the group count if unknown, reads groups one by one
' into a clsAssInformationV3 and sets Got_Assoc_Group_Limits.
Imports Zensys.ZWave.CommandClasses

Partial Friend Class ZWApplication

#Region "ZW CC 0x86 - Version Command Class"

    ''' <summary>
    ''' Answers a Version Get from NodeID with the library type, the controller's ZDK version split
    ''' into whole and hundredths, and this application's assembly major and minor version. The
    ''' frame shape depends on the Version class version recorded for the node. Returns False on an
    ''' invalid node, a failed send or any exception.
    ''' </summary>
    Friend Function VERSION_VERSION_REPORT(ByVal NodeID As Byte, _
                                           ByRef ReceiveFlags As ReceiveFlags) As Boolean

        If ZWave_Utils.InvalidNode(NodeID) Then
            Return False
        End If

        Dim MyData() As Byte = Nothing
        Dim Trans As ZW_ConstantsEnums.ZWCRC16Trans = ZW_ConstantsEnums.ZWCRC16Trans.Undefined
        Dim Secure As ZW_ConstantsEnums.ZWSecureTrans = ZW_ConstantsEnums.ZWSecureTrans.Undefined

        ' The reply copies the CRC16 and security state of the frame that triggered it, so a node
        ' that asked over a secure or CRC16 channel gets its answer the same way. With Nothing,
        ' both stay Undefined.
        If ReceiveFlags IsNot Nothing Then
            If ReceiveFlags.IsCRC16() = True Then Trans = ZW_ConstantsEnums.ZWCRC16Trans.CRC16
            If ReceiveFlags.IsSecurity() = True Then Secure = ZW_ConstantsEnums.ZWSecureTrans.Secure
        End If

        Try

            Dim VersionV2 As Boolean = True
            ' Nodes recorded with a Version class below 2 get the 7-byte form. All others get the
            ' 9-byte form with two trailing firmware bytes.
            If mvarAPI.MyNetwork.CCVersion(NodeID, Types.Version) < 2 Then
                '*********************************************
                '* NODE SUPPORTS VERSION COMMAND CLASS OLD
                VersionV2 = False
            End If
            If VersionV2 = False Then
                Dim sendData(6) As Byte
                ' 134 is &H86, the Version command class from the region header, and &H12 is the
                ' report command byte used by both forms.
                sendData(0) = 134
                sendData(1) = &H12
                sendData(2) = CByte(mvarAPI.m_LibType)
                sendData(3) = Convert.ToByte(Math.Truncate(mvarAPI.CTRL_ZDKVersion))
                Dim sub_ver As Short
                Try
                    ' The hundredths come from the fractional part times 100. CShort rounds to
                    ' nearest, so a version like 6.51 gives 6 in byte 3 and 51 here even if the
                    ' subtraction yields 50.999. Any failure falls back to 0.
                    sub_ver = CShort((mvarAPI.CTRL_ZDKVersion - Math.Truncate(mvarAPI.CTRL_ZDKVersion)) * 100)
                Catch ex As Exception
                    sub_ver = 0
                End Try
                sendData(4) = CByte(sub_ver)
                Try
                    ' The inner Try only guards reading the version, and 255 is used if that read
                    ' fails. A component above 255 fits the Short but makes the Byte conversion
                    ' below throw, which the outer Catch turns into False.
                    sub_ver = CType(My.Application.Info.Version.Major, Short)
                Catch ex As Exception
                    sub_ver = 255
                End Try
                sendData(5) = CType(sub_ver, Byte)
                Try
                    sub_ver = CType(My.Application.Info.Version.Minor, Short)
                Catch ex As Exception
                    sub_ver = 255
                End Try
                sendData(6) = CType(sub_ver, Byte)

                ' Channel -1 and no awaited reply (False, Nothing); MyData is not read afterwards.
                If mvarAPI.MASTER_Send_Data(NodeID, -1, sendData, False, Types.Version, Nothing, MyData, False, Secure, Trans, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False) = False Then
                    Util.LogWarning("Error Sending VERSION_REPORT information to node " & NodeID.ToString & ", Send failed.")
                    Return False
                End If
                Return True
            End If
            '*********************************************
            '* NODE SUPPORTS VERSION COMMAND CLASS V2
            Dim sendData2(8) As Byte
            ' Bytes 0 to 6 are built exactly as in the older form above, so a change to one layout
            ' must be mirrored in the other.
            sendData2(0) = 134
            sendData2(1) = &H12
            sendData2(2) = CByte(mvarAPI.m_LibType)
            sendData2(3) = Convert.ToByte(Math.Truncate(mvarAPI.CTRL_ZDKVersion))
            Dim sub_ver2 As Short
            Try
                sub_ver2 = CShort((mvarAPI.CTRL_ZDKVersion - Math.Truncate(mvarAPI.CTRL_ZDKVersion)) * 100)
            Catch ex As Exception
                sub_ver2 = 0
            End Try
            sendData2(4) = CByte(sub_ver2)
            Try
                sub_ver2 = CType(My.Application.Info.Version.Major, Short)
            Catch ex As Exception
                sub_ver2 = 255
            End Try
            sendData2(5) = CType(sub_ver2, Byte)
            Try
                sub_ver2 = CType(My.Application.Info.Version.Minor, Short)
            Catch ex As Exception
                sub_ver2 = 255
            End Try
            sendData2(6) = CType(sub_ver2, Byte)
            '*********************************************
            '*VERSION 2 SUPPORT NODES SEND SUPPORT FIRMWARE INFO
            sendData2(7) = 0   ' not upgradeable
            sendData2(8) = 0   ' not a target
            If mvarAPI.MASTER_Send_Data(NodeID, -1, sendData2, False, Types.Version, Nothing, MyData, False, Secure, Trans, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False) = False Then
                Util.LogWarning("Error Sending VERSION_REPORT(V2) information to node " & NodeID.ToString & ", Send failed.")
                Return False
            End If
            Return True
        Catch ex As Exception
            Util.LogDebug("Exception Sending VERSION REPORT (Node " & NodeID.ToString & "): " & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Answers a Version Command Class Get with a 4-byte report: class id, command &amp;H14, the
    ''' queried class, and the version this application gives for it from Globals.CCUse(CC).
    ''' Security and CRC16 mirror ReceiveFlags as in VERSION_VERSION_REPORT.
    ''' </summary>
    Friend Function VERSION_VERSION_COMMAND_CLASS_REPORT(ByVal NodeID As Byte, _
                                                         ByVal CC As Types, _
                                                         ByRef ReceiveFlags As ReceiveFlags) As Boolean

        If ZWave_Utils.InvalidNode(NodeID) Then
            Return False
        End If

        Dim Send_Data(3) As Byte
        Dim MyData() As Byte = Nothing
        Dim Trans As ZW_ConstantsEnums.ZWCRC16Trans = ZW_ConstantsEnums.ZWCRC16Trans.Undefined
        Dim Secure As ZW_ConstantsEnums.ZWSecureTrans = ZW_ConstantsEnums.ZWSecureTrans.Undefined

        If ReceiveFlags IsNot Nothing Then
            If ReceiveFlags.IsCRC16() = True Then Trans = ZW_ConstantsEnums.ZWCRC16Trans.CRC16
            If ReceiveFlags.IsSecurity() = True Then Secure = ZW_ConstantsEnums.ZWSecureTrans.Secure
        End If

        Try
            Send_Data(0) = 134
            Send_Data(1) = &H14
            ' The queried class is echoed back as its Types value narrowed to a Byte.
            Send_Data(2) = CType(CC, Byte)
            Send_Data(3) = Globals.CCUse(CC)
            If mvarAPI.MASTER_Send_Data(NodeID, -1, Send_Data, False, Types.Version, Nothing, MyData, False, Secure, Trans, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False) = False Then
                Util.LogWarning("Error Sending VERSION_COMMAND_CLASS_REPORT information to node " & NodeID.ToString & ", Send failed.")
                Return False
            End If
            Return True
        Catch ex As Exception
            Util.LogDebug("Exception Sending VERSION COMMAND CLASS REPORT (Node " & NodeID.ToString & "): " & ex.Message)
            Return False
        End Try

    End Function

#End Region

#Region "ZW CC 0x84 - Wake up"

    ''' <summary>
    ''' Gets the Wakeup capabilities for a device
    ''' </summary>
    Friend Function WAKE_UP_WAKE_UP_INTERVAL_CAPABILITIES_GET( _
                        ByVal Node_ID As Byte, _
                        ByRef WS As ZW_ConstantsEnums.strWakeUp_Supported, _
                        Optional ByVal Channel As Integer = -1) As Boolean

        ' WS is only replaced after the reply passes the length and header checks, so on any False
        ' return the caller keeps whatever WS held before.
        If ZWave_Utils.InvalidNode(Node_ID) Then
            Return False
        End If

        Dim sendData(1) As Byte
        Dim MyData() As Byte = Nothing

        Try
            sendData(0) = &H84  'Command Class Wake-Up 
            sendData(1) = &H9   'Wake-Up Interval Capabilities Get

            Dim sMessage As String
            Try
                ' Waits for a reply. &HA is the report command that MyData(1) is checked against
                ' below. Security and CRC16 stay Undefined regardless of how the node last
                ' communicated.
                If mvarAPI.MASTER_Send_Data(Node_ID, Channel, sendData, True, Types.Wake_Up, New Byte() {&HA}, MyData, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False) = False Then
                    '---message is dropped because Z-Wave never acknowlegded the reply
                    Return False
                End If

                If MyData Is Nothing Then
                    Return False
                End If

                ' A reply that decodes under Encoding.Default to the text "ERROR" is treated as a
                ' failure marker rather than frame data.
                sMessage = System.Text.Encoding.Default.GetString(MyData)
                If sMessage = "ERROR" Then
                    Return False
                End If
            Catch ex As Exception
                Return False
            End Try

            ' 14 bytes: class and command, followed by four 3-byte fields.
            If MyData.Length < 14 Then
                Return False
            End If

            If MyData(0) <> &H84 Then
                Return False
            End If

            If MyData(1) <> &HA Then
                Return False
            End If

            WS = New ZW_ConstantsEnums.strWakeUp_Supported

            ' Each 3-byte group goes through Util.Convert_WakeUp_Bytes. They are read in the order
            ' minimum, maximum, default, and then the one stored as Interval_Time.
            Dim Temp(2) As Byte
            Temp(0) = MyData(2)
            Temp(1) = MyData(3)
            Temp(2) = MyData(4)
            WS.Minimum_Time = Util.Convert_WakeUp_Bytes(Temp)

            Temp(0) = MyData(5)
            Temp(1) = MyData(6)
            Temp(2) = MyData(7)
            WS.Maximum_Time = Util.Convert_WakeUp_Bytes(Temp)

            Temp(0) = MyData(8)
            Temp(1) = MyData(9)
            Temp(2) = MyData(10)
            WS.Default_Time = Util.Convert_WakeUp_Bytes(Temp)

            Temp(0) = MyData(11)
            Temp(1) = MyData(12)
            Temp(2) = MyData(13)
            WS.Interval_Time = Util.Convert_WakeUp_Bytes(Temp)

            Return True

        Catch ex As Exception
            Util.LogError("Getting Wake-Up Capabilities: " & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns the node's current wake-up interval as a 24-bit value. It returns -1 when the send
    ''' fails, no reply arrives, or the reply is the "ERROR" marker. The request frame comes from
    ''' FrameGenerator, and the expected reply command is 6.
    ''' </summary>
    Friend Function WAKE_UP_WAKE_UP_INTERVAL_GET(ByVal nodeid As Integer, Optional ByVal Channel As Integer = -1) As Integer

        Dim MyData() As Byte = Nothing

        Dim sendData() As Byte = Zensys.ZWave.FrameGenerator.Zw_WakeUpIntervalGetFrame()

        Dim sMessage As String
        Try
            If mvarAPI.MASTER_Send_Data(CByte(nodeid), Channel, sendData, True, Types.Wake_Up, New Byte() {6}, MyData, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False) = False Then
                '---message is dropped because Z-Wave never acknowlegded the reply
                Return -1
            End If

            If MyData Is Nothing Then
                Return -1
            End If

            sMessage = System.Text.Encoding.Default.GetString(MyData)
            If sMessage = "ERROR" Then
                Return -1
            End If
        Catch ex As Exception
            Return -1
        End Try

        Dim retval As Integer
        Dim midByte As Integer
        Try
            ' Bytes 2 to 4 form a big-endian value: 00 0E 10 gives (0 << 16) + (14 << 8) + 16 =
            ' 3600. Header bytes are not checked. A reply shorter than 5 bytes raises an index
            ' error that is swallowed, leaving retval at 0.
            retval = MyData(2)
            retval = retval << 16
            midByte = MyData(3)
            midByte = midByte << 8
            retval = retval + midByte + MyData(4)
        Catch ex As Exception
        End Try
        Return retval

    End Function

    ''' <summary>
    ''' Sets the interval on zd's node and names this controller (byte 5) as the target. Returns
    ''' Bad_Data for a missing device, an invalid node or seconds below 1. Returns Failure if the
    ''' send fails or throws, otherwise Success. No reply is awaited.
    ''' </summary>
    Friend Function WAKE_UP_WAKE_UP_INTERVAL_SET(ByVal zd As clsZWaveDevice, _
                                                 ByVal seconds As Integer, _
                                                 Optional ByVal Channel As Integer = -1) As ZW_ConstantsEnums.eWakeUp_Interval_Set_Result

        Dim sendData(5) As Byte
        Dim MyData() As Byte = Nothing

        If zd Is Nothing Then
            Return ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Bad_Data
        End If

        If ZWave_Utils.InvalidNode(zd.Node_ID) Then
            Return ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Bad_Data
        End If

        If seconds < 1 Then
            Return ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Bad_Data
        End If

        'check if this is a MS-WUV2
        If zd.ZWRoot.WakeUp_Support.ValidData = True AndAlso zd.ZWRoot.WakeUp_Support.Version > 1 Then
            'enforce min/max
            If seconds < zd.ZWRoot.WakeUp_Support.Minimum_Time Or seconds > zd.ZWRoot.WakeUp_Support.Maximum_Time Then
                ' This applies when the stored wake-up capabilities are valid and report a version
                ' above 1. An out-of-range request is replaced by the default, not clamped to a
                ' bound: with min 300, max 86400 and default 3600, asking for 60 sends 3600.
                seconds = zd.ZWRoot.WakeUp_Support.Default_Time
            End If
        End If

        ' Builds a readable interval for the log only; it does not affect the frame. For example,
        ' 90 gives "1 minutes and 30 seconds.", 120 gives "2 minutes.", 90000 gives "1 days, 1
        ' hours, and 0 minutes." and 30 gives "30 seconds."
        Dim f As String = ""
        Dim ts As TimeSpan = New TimeSpan(0, 0, seconds)
        If seconds > 60 Then
            If ts.TotalHours >= 1 Then

                ' Anything over 23 hours uses the day form, so 23.5 hours prints "0 days, 23
                ' hours, and 30 minutes."
                If ts.TotalHours > 23 Then
                    f = ts.Days.ToString & " days, " & ts.Hours.ToString & " hours, and " & ts.Minutes.ToString & " minutes."
                Else
                    f = ts.Hours.ToString & " hours and " & ts.Minutes.ToString & " minutes."
                End If

            Else
                If ts.Seconds = 0 Then
                    f = ts.TotalMinutes.ToString & " minutes."
                Else
                    f = ts.Minutes.ToString & " minutes and " & ts.Seconds.ToString & " seconds."
                End If
            End If
        Else
            f = seconds.ToString & " seconds."
        End If

        Util.LogInfo("Setting wake-up interval for device " & Util.DeviceName(zd) & " to " & f)

        sendData(0) = &H84  'Command Class Wake-Up
        ' Command 4 is the interval set. Bytes 2 to 4 carry the seconds and byte 5 the
        ' controller's node id.
        sendData(1) = 4

        Dim h As String
        ' Seconds become a hex string padded to six digits and split into three bytes, most
        ' significant first. For example, 3600 is "E10", padded to "000E10", giving 00, 0E, 10.
        h = vblib.Hex(seconds)
        If vblib.Len(h) < 6 Then
            h = h.PadLeft(6, "0"c)
        End If
        sendData(2) = CByte(Util.HexToDec(h.Substring(0, 2)))
        sendData(3) = CByte(Util.HexToDec(h.Substring(2, 2)))
        sendData(4) = CByte(Util.HexToDec(h.Substring(4, 2)))
        sendData(5) = zd.API.CTRL_Node

        Try
            If mvarAPI.MASTER_Send_Data(zd.Node_ID, Channel, sendData, False, Types.None, Nothing, MyData, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False) = False Then
                Return ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Failure
            End If
        Catch ex As Exception
            Return ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Failure
        End Try

        Return ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Success

    End Function

#End Region

#Region "ZW CC 0x5E - Z-Wave Plus"
    ''' <summary>
    ''' Asks a node for its Z-Wave Plus Info and returns a ZWavePlusInfo. Populated_Valid is set
    ''' True only after a complete reply has been parsed, so callers should check that flag before
    ''' trusting the fields. Every failure path returns the same object without setting it.
    ''' </summary>
    Friend Function ZWAVEPLUS_INFO_GET(ByVal nodeid As Integer, Optional ByVal Channel As Integer = -1) As Class_NoObfuscation.ZWavePlusInfo

        Dim sendData(1) As Byte
        Dim MyData() As Byte = Nothing
        Dim sMessage As String
        Dim ZWP_INFO As New Class_NoObfuscation.ZWavePlusInfo

        sendData(0) = &H5E  'Command Class Z-Wave Plus
        sendData(1) = 1     'Z-Wave Plus Info Get

        Try
            If mvarAPI.MASTER_Send_Data(CByte(nodeid), Channel, sendData, True, Types.ZWavePlus, New Byte() {2}, MyData, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False) = False Then
                '---message is dropped because Z-Wave never acknowlegded the reply
                Return ZWP_INFO
            End If

            If MyData Is Nothing Then
                Return ZWP_INFO
            End If

            sMessage = System.Text.Encoding.Default.GetString(MyData)
            If sMessage = "ERROR" Then
                Return ZWP_INFO
            End If

            ' The reply must carry class &H5E and report command 2, then be at least 9 bytes long
            ' for the seven fields. An empty reply makes these indexes throw, which the Catch also
            ' turns into the unpopulated object.
            If MyData(0) <> &H5E Then
                Return ZWP_INFO
            End If

            If MyData(1) <> &H2 Then
                Return ZWP_INFO
            End If

            If MyData.Length < 9 Then
                Return ZWP_INFO
            End If

            ' Bytes 2 to 8 map in order to version, role type, node type, installer icon MSB/LSB
            ' and user icon MSB/LSB. Any further bytes are ignored.
            ZWP_INFO.ZWP_Version = MyData(2)
            ZWP_INFO.ZWP_Role_Type = MyData(3)
            ZWP_INFO.ZWP_Node_Type = MyData(4)

            ZWP_INFO.ZWP_Installer_Icon_MSB = MyData(5)
            ZWP_INFO.ZWP_Installer_Icon_LSB = MyData(6)
            ZWP_INFO.ZWP_User_Icon_MSB = MyData(7)
            ZWP_INFO.ZWP_User_Icon_LSB = MyData(8)

            ZWP_INFO.Populated_Valid = True

            Return ZWP_INFO
        Catch
            Return ZWP_INFO
        End Try

    End Function

    ''' <summary>
    ''' Sends a message to notify node that we are sending a Z-Wave Plus Info Report
    ''' </summary>
    ''' <param name="SendTo">The destination node id</param>
    ''' <param name="ReceiveFlags">The node's recieve flags.  Nothing is allowed</param>
    ''' <returns>Send success (bool)</returns>
    ''' <remarks>Tested 20170117</remarks>
    Friend Function ZWAVEPLUS_INFO_REPORT(ByVal SendTo As Byte, _
                                       ByRef ReceiveFlags As ReceiveFlags) As Boolean

        Dim MyData() As Byte = Nothing
        Dim Buffer(8) As Byte

        If ZWave_Utils.InvalidNode(SendTo) Then
            Return False
        End If

        Dim Trans As ZW_ConstantsEnums.ZWCRC16Trans = ZW_ConstantsEnums.ZWCRC16Trans.Undefined
        Dim Secure As ZW_ConstantsEnums.ZWSecureTrans = ZW_ConstantsEnums.ZWSecureTrans.Undefined

        ' Like the Version reports, the answer mirrors the CRC16 and security state of the frame
        ' being answered.
        If ReceiveFlags IsNot Nothing Then
            If ReceiveFlags.IsCRC16() = True Then Trans = ZW_ConstantsEnums.ZWCRC16Trans.CRC16
            If ReceiveFlags.IsSecurity() = True Then Secure = ZW_ConstantsEnums.ZWSecureTrans.Secure
        End If

        Util.LogDebug("Sending Z-Wave Plus Info Report to node " & SendTo.ToString)
        ' The report carries fixed values, not anything read from the network or device data, so
        ' what this controller announces is changed only here.
        Buffer(0) = 94       'Command Class ZWave Plus
        Buffer(1) = 2        'Z-Wave Plus Info Report
        Buffer(2) = 1        'V1
        Buffer(3) = 0        'Role type
        Buffer(4) = 0        'Node type
        Buffer(5) = 1        'Installer icon type MSB
        Buffer(6) = 0        'Installer icon type LSB
        Buffer(7) = 1        'User Icon Type MSB
        Buffer(8) = 0        'User Icon Type LSB

        Try
            ' Sent with Types.None and no awaited reply. A failed send returns False without
            ' logging, unlike the exception path.
            If mvarAPI.MASTER_Send_Data(SendTo, -1, Buffer, False, Types.None, Nothing, MyData, False, Secure, Trans, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False) = False Then
                Return False
            End If
            Return True
        Catch ex As Exception
            Util.LogDebug("Exception sending Z-Wave Plus Report to node " & SendTo.ToString & ":=" & ex.Message)
            Return False
        End Try

    End Function
#End Region

#Region "Association extended discovery"
    ''' <summary>
    ''' Works from a clsDevicesInfo. Detects Multi Channel Association support and manufacturer id
    ''' &amp;H10F, then fills CD.Associations and CD.Got_Assoc_Group_Limits through the shared
    ''' worker. No device object is passed, so the worker's checks keyed on zdp are skipped.
    ''' </summary>
    Friend Function XDS_Get_All_Associations(ByRef CD As clsDevicesInfo, _
                                             Optional ByVal Priority As Boolean = False) As Boolean

        Dim MCA As Boolean = CD.CheckClass(Types.MultiChannelAssociation)
        Dim Fibar As Boolean = CBool(Util.IIf(CD.Manufacturer_ID = &H10F, True, False))

        Return XDS_Get_All_Associations_Real(CD.Associations, _
                                             CD.Got_Assoc_Group_Limits, _
                                             CD.Node_ID, _
                                             MCA, _
                                             Priority, _
                                             Nothing, _
                                             Fibar)

    End Function

    ''' <summary>
    ''' Works on the root of a multi-channel device: zd itself when it is the parent, otherwise
    ''' zd.GetParent(). Associations, limits and capabilities are read from and stored on that
    ''' parent's ZWRoot. Returns False when there is no parent or its ZWData is missing.
    ''' </summary>
    Friend Function XDS_Get_All_Associations(ByRef zd As clsZWaveDevice, _
                                             Optional ByVal Priority As Boolean = False) As Boolean

        Dim zdparent As clsZWaveDevice = Nothing

        If zd.PARENT Then
            'this is the parent of a multi-channel device
            zdparent = zd
        Else
            zdparent = zd.GetParent()
        End If

        If zdparent Is Nothing Then Return False
        If zdparent.ZWData Is Nothing Then Return False

        '----------------------------------------------------

        Dim Fibar As Boolean = CBool(Util.IIf(zdparent.ZWRoot.Manufacturer_ID = &H10F, True, False))

        Return XDS_Get_All_Associations_Real(zdparent.ZWRoot.Associations, _
                                             zdparent.ZWRoot.Got_Assoc_Group_Limits, _
                                             zdparent.Node_ID, _
                                             zdparent.ZWRoot.CheckClass(Types.MultiChannelAssociation), _
                                             Priority, _
                                             zdparent, _
                                             Fibar)

    End Function

    ''' <summary>
    ''' Entry point by index into colDevicesCreate. It looks up the record, handles one device whose
    ''' single group is set by hand, runs the clsDevicesInfo overload, stores CD back, and logs each
    ''' group's capacity and current member count.
    ''' </summary>
    Friend Function XDS_Get_All_Associations(ByVal CDIndex As Integer, _
                                             Optional ByVal Priority As Boolean = False) As Boolean

        Dim CD As clsDevicesInfo = Nothing

        Try
            ' A lookup or cast that throws is reduced to Nothing, so the method returns False.
            CD = CType(mvarAPI.gZWave.colDevicesCreate(CDIndex), clsDevicesInfo)
        Catch ex As Exception
            CD = Nothing
        End Try

        If CD Is Nothing Then
            Return False
        End If

        If ZWave_Utils.InvalidNode(CD.Node_ID) Then
            Return False
        End If

        '----------------------------------------------------------------------
        Util.LogInfo("Getting association information for node " & CD.Node_ID.ToString)

        ' For the device matched here, the group count is fixed at 1 and group 1 is added without
        ' querying the node; its members and capacity are not read.
        If clsZwave.IsDanfossRETBZ(CD) = True Then
            '---this device (Danfoss RETBZ) does not properly report the # supported...so we'll set it up manually
            CD.Associations.Num_Ass_Groups_Reported = 1
            CD.Associations.AddGroup(1)
            CD.Got_Assoc_Group_Limits = True
            Return True
        End If

        Try

            Dim x As Boolean = XDS_Get_All_Associations(CD, Priority)
            If x = True Then
                Try
                    ' A failed write-back is ignored; the returned result still reflects the
                    ' query.
                    mvarAPI.gZWave.colDevicesCreate(CDIndex) = CD
                Catch ex As Exception

                End Try

                For Each g As Byte In CD.Associations.AssGroupList()
                    Util.LogInfo("Node " & CD.Node_ID.ToString & " Association Group " & g.ToString & " can have " & CD.Associations.Max_For_Group(g).ToString & " associations, and currently has " & CD.Associations.AssGroup_GetAssociationCount(g).ToString)
                Next
            End If

            Return x

        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Worker shared by the overloads; it fills Assoc group by group and sets
    ''' Got_Assoc_Group_Limits True on success. It needs the group count first. When
    ''' Num_Ass_Groups_Reported is below 1 it asks the node, and it gives up with the flag False if
    ''' the node still reports none. A non-Nothing zdp selects the device-based query and the
    ''' device-specific shortcuts.
    ''' </summary>
    Private Function XDS_Get_All_Associations_Real(ByRef Assoc As Class_NoObfuscation.clsAssInformationV3, _
                                                   ByRef Got_Assoc_Group_Limits As Boolean, _
                                                   ByVal Node_ID As Byte, _
                                                   ByVal MCA As Boolean, _
                                                   Optional ByVal Priority As Boolean = False, _
                                                   Optional ByVal zdp As clsZWaveDevice = Nothing, _
                                                   Optional ByVal Fibaro As Boolean = False) As Boolean

        Util.LogDebug("Get_All_Associations, START, node=" & Node_ID.ToString)

        If Assoc Is Nothing Then
            Return False
        End If

        ' The count is queried only while it is below 1. A stored count above 0 is reused on later
        ' calls, so re-reading it requires resetting Num_Ass_Groups_Reported.
        If Assoc.Num_Ass_Groups_Reported < 1 Then
            'need to interrogate the node to see how many association groups there are
            If zdp IsNot Nothing Then

                If clsZwave.IsAeonMinimote(zdp) = True Then
                    Assoc.Num_Ass_Groups_Reported = 1
                Else
                    Assoc.Num_Ass_Groups_Reported = ASSOCIATION_ASSOCIATION_GROUPINGS_GET(Node_ID, MCA, Priority)
                End If
            Else
                Assoc.Num_Ass_Groups_Reported = ASSOCIATION_ASSOCIATION_GROUPINGS_GET(Node_ID, MCA, Priority)
            End If

            If Assoc.Num_Ass_Groups_Reported < 1 Then
                Got_Assoc_Group_Limits = False
                Util.LogDebug("Get_All_Associations, EXIT-1 node=" & Node_ID.ToString)
                Return False
            End If

            ' With the manufacturer flag and multi-channel support, the count is asked again over
            ' plain association and the larger value is kept. For example, 2 over multi-channel
            ' and 5 over plain gives 5.
            If Fibaro = True AndAlso MCA = True Then
                Dim cnt As Byte = ASSOCIATION_ASSOCIATION_GROUPINGS_GET(Node_ID, False, Priority)
                If cnt > 0 AndAlso cnt > Assoc.Num_Ass_Groups_Reported Then
                    Assoc.Num_Ass_Groups_Reported = cnt
                End If
            End If


            ' The count is copied to the parent's ZWRoot so a later call through the
            ' clsZWaveDevice overload finds it and skips the query.
            If zdp IsNot Nothing Then
                If zdp.ZWData IsNot Nothing Then
                    '---save this info in the device for future use
                    zdp.ZWRoot.Associations.Num_Ass_Groups_Reported = Assoc.Num_Ass_Groups_Reported
                End If
            End If


        End If

        'start with a clean slate
        Assoc.ClearAll()

        ' Assoc was emptied just above, so every group and member afterwards comes from this run.
        ' The device matched here gets group 1 with capacity 4 without any query.
        If zdp IsNot Nothing Then

            If clsZwave.IsAeonMinimote(zdp) = True Then
                Assoc.ClearGroup(1)
                Assoc.AddGroup(1)
                Assoc.Max_For_Group(1) = 4
                Got_Assoc_Group_Limits = True

                Return True
            End If

        End If

        ' Loop state: AssGrp is the group being read, j counts successful reads, SuppressErrors is
        ' set by the first failed read, and Success records whether any read worked.
        Dim AssGrp As Byte = 1
        Dim SuppressErrors As Boolean = False
        Dim Success As Boolean = False

        Dim [AS] As ZW_ConstantsEnums.Get_Associations_Return

        Try
            Dim j As Integer = 0

            Do
                Util.LogDebug("Get_All_Associations for node " & Node_ID.ToString & ", Group " & AssGrp.ToString)

                ' With the manufacturer flag, group 3 and every later group are queried without
                ' multi-channel, because MCA is never set back to True.
                If Fibaro = True AndAlso AssGrp = 3 Then MCA = False

                ' A device object with ZWData uses the device-based query. Otherwise the group is
                ' read by node id.
                If zdp IsNot Nothing Then
                    If zdp.ZWData IsNot Nothing Then
                        [AS] = ASSOCIATION_ASSOCIATIONS_GET(zdp, AssGrp, MCA)
                    Else
                        [AS] = ASSOCIATION_ASSOCIATIONS_GET_Node(Node_ID, AssGrp, MCA)
                    End If
                Else
                    [AS] = ASSOCIATION_ASSOCIATIONS_GET_Node(Node_ID, AssGrp, MCA)
                End If


                ' A successful read registers the group, drops its old members, records its
                ' capacity and adds each reported node end.
                If [AS].Success = True Then
                    j = j + 1
                    Success = True

                    Assoc.AddGroup(AssGrp)
                    Assoc.ClearGroup(AssGrp)

                    Assoc.Max_For_Group(AssGrp) = [AS].MaxNodes

                    If [AS].NodeList IsNot Nothing AndAlso [AS].NodeList.Count > 0 Then
                        'make sure we add any changes to the global association list
                        For Each n As Class_NoObfuscation.AssNodeEnd In [AS].NodeList
                            Assoc(AssGrp).AddAssNode(n)
                        Next
                    Else
                        Assoc.AddGroup(AssGrp)
                    End If

                Else

                    ' One failure is tolerated: the first sets SuppressErrors and moves on, and
                    ' the second ends the loop. If the highest group seen so far exceeds 250, the
                    ' first failure also jumps AssGrp to 254, so the increment below tries 255
                    ' next and the loop stops after it.
                    If SuppressErrors = True Then
                        'we are past the end of the lists
                        Exit Do
                    End If

                    If Assoc.Highest_Ass_Group > 250 Then
                        'not sure about supressing the errors, but lets see what happens
                        AssGrp = 254
                        SuppressErrors = True
                    Else
                        'lets try this suppressing the errors
                        SuppressErrors = True
                    End If
                End If

                ' Group 255 is the last one ever read, whatever count the node reported.
                If AssGrp = 255 Then
                    'some devices don't encode the association group in the packets, or weirder stuff, just stop since it will repeat
                    'the packets
                    Exit Do
                End If

                AssGrp += 1

                ' j counts only successful reads, so a failed group does not use up the reported
                ' count. Example: with a count of 3, group 1 succeeds, 2 fails, and 3 and 4
                ' succeed, so j reaches 3 after group 4 and the loop ends. A second failure before
                ' that ends it early.
                If j >= Assoc.Num_Ass_Groups_Reported Then
                    Exit Do
                End If

            Loop

        Catch ex As Exception
            ' An exception after at least one success keeps the groups read so far and still
            ' returns True with the limits flag set.
            If Success = False Then
                Return False
            End If
        End Try

        Got_Assoc_Group_Limits = True
        Util.LogDebug("Get_All_Associations, Finish node=" & Node_ID.ToString)

        Return True

    End Function

    ''' <summary>
    ''' Returns the node's association group count. It returns 0 when CD or its ZWRoot is missing,
    ''' and 1 for the device matched below without any query. With manufacturer id &amp;H10F and
    ''' multi-channel support, the plain association count is also asked and the larger value
    ''' returned, as in the worker above. A first result of 0 is returned as is.
    ''' </summary>
    Friend Function XDS_Get_Assoc_Groups_Count(ByRef CD As clsDevicesInfo, ByVal Priority As Boolean) As Byte

        If CD Is Nothing Then Return 0
        If CD.ZWRoot Is Nothing Then Return 0

        If clsZwave.IsAeonMinimote(CD) = True Then Return 1

        Dim MCA As Boolean = CD.CheckClass(Types.MultiChannelAssociation)

        Dim result As Byte = ASSOCIATION_ASSOCIATION_GROUPINGS_GET(CD.Node_ID, MCA, Priority)

        If result > 0 Then
            If CD.Manufacturer_ID = &H10F Then
                If MCA = True Then
                    'FIBAR does not return the same number of Association groups (Gen5 device) from COMMAND_CLASS_ASSOCIATION and COMMAND_CLASS_MULTI_CHANNEL_ASSOCIATION.
                    '(To make it even more tricky, some devices that have such a defect works properly with other Association command classes!)
                    Dim result2 As Byte = ASSOCIATION_ASSOCIATION_GROUPINGS_GET(CD.Node_ID, False, Priority)
                    If result2 > result Then Return result2
                End If
            End If
        End If

        Return result

    End Function
#End Region

End Class

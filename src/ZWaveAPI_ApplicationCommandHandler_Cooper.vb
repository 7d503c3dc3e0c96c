' Handles the application-level replication frames that a Cooper central remote sends to the
' controller, and keeps scene-controller button states in line with the indicator bits a node
' reports. ApplicationCommandHandler_Cooper drops the trailing byte of each frame and switches on
' byte 9 of the result. Through shared class fields it tracks a replication session: a start frame
' resets the device, event, scene and scene-device collections and records the advertised counts,
' record frames append to those collections, and an end frame marks the data valid and saves an
' INI flag. Record frames are accepted only while the stored version byte is 6, and the frame's
' callback byte is sent back as an acknowledgement only under the newer protocol.
' Cooper_Indicator_Enqueue and Recheck_Cooper_Indicators work on indicator data apart from the
' replication state.
#Region "Imports"
Imports HomeSeerAPI
Imports Scheduler
Imports HSZWLib
Imports System.IO
Imports System.Collections.Concurrent

#End Region

Partial Friend Class ZWaveAPI

    ''' <summary>
    ''' Queues indicator data for later processing and drops a Nothing argument instead of queuing
    ''' it. The queue is created on first use, so callers need not set it up, and because it is a
    ''' ConcurrentQueue other threads can dequeue while this one adds.
    ''' </summary>
    Friend Sub Cooper_Indicator_Enqueue(ByRef CIQ As clsZWCI_Data)
        'takes the Cooper indicator data from an indicator change message (0x87) in a Cooper replication and adds it to the queue
        If CIQ Is Nothing Then Exit Sub
        If zwCooperIndicatorQ Is Nothing Then zwCooperIndicatorQ = New ConcurrentQueue(Of clsZWCI_Data)
        zwCooperIndicatorQ.Enqueue(CIQ)
    End Sub

    ''' <summary>
    ''' Reads the parent node's current indicator value and sets each scene-controller button child
    ''' ON or OFF to match the bit for its button number. It returns without changing anything when
    ''' the data, the parent or the child array is missing, or when the indicator read yields -1.
    ''' </summary>
    Friend Sub Recheck_Cooper_Indicators(ByRef CIQ As clsZWCI_Data)
        'Check to see if any indicators are different than we think they should be due to a switch being toggled on a scene controller remote

        If CIQ Is Nothing Then Exit Sub
        If CIQ.dvParent Is Nothing Then Exit Sub
        If CIQ.Kids Is Nothing Then Exit Sub

        Dim BitNum As Integer
        Dim hsCode As Integer
        ' The Wait option makes this a synchronous read. The returned integer is used as a bit
        ' mask of button indicators, and -1 is taken to mean there is no usable value.
        hsCode = App.INDICATOR_INDICATOR_GET(CIQ.dvParent.Node_ID, ZW_ConstantsEnums.eWaitOrNot.Wait, -1)
        If hsCode = -1 Then Exit Sub

        Dim CurKid As clsZWaveDevice = Nothing

        ' This repeats the Kids guard above, so here it only matters that an empty array skips the
        ' loop.
        If CIQ.Kids IsNot Nothing Then
            If CIQ.Kids.Length > 0 Then
                For Each CurKid In CIQ.Kids
                    If CurKid IsNot Nothing Then
                        ' Only children recognised as scene-controller buttons with a button
                        ' number of 1 or more are touched. All other children keep their current
                        ' values.
                        If clsZwave.IsSceneControllerButton(CurKid) Then
                            If CurKid.ZWData.Scene_Button > 0 Then
                                ' Button n maps to bit n-1, so button 1 is mask 1 and button 3 is
                                ' mask 4. With hsCode = 5 (binary 101), buttons 1 and 3 are set ON
                                ' and button 2 is set OFF.
                                BitNum = CInt(2 ^ (CurKid.ZWData.Scene_Button - 1))
                                If (hsCode And BitNum) <> 0 Then
                                    ' Each matching child gets either 255 with ON or 0 with OFF.
                                    ' After the loop, every qualifying button's value therefore
                                    ' reflects its indicator bit.
                                    UpdateValueMarkChange(CurKid, 255, "ON", "", "", False) ' last_on = 255
                                Else
                                    UpdateValueMarkChange(CurKid, 0, "OFF", "", "", False) ' last_off = 0
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        End If

    End Sub

    ' ======================================================
    Private Function ApplicationCommandHandler_Cooper_String(ByRef frame() As Byte) As String
        ' ======================================================
        ' Returns print version of ApplicationCommandHandler_Cooper_Specific frame
        Dim s As String
        ' Builds the dash-separated hex dump that the error and unknown-message log lines use to
        ' show the raw bytes of a rejected frame.
        Dim z As Integer

        ' Nothing and zero-length frames return marker text instead of an empty string, so the log
        ' line still shows why no bytes were printed.
        If frame Is Nothing Then Return "(nothing)"
        If frame.Length < 1 Then Return "(empty)"

        s = ""
        ' Hex does not pad, so the bytes 0x01, 0xAB, 0x00 produce "1-AB-0". The first byte goes in
        ' without a leading dash because s is still empty at that point.
        For z = 0 To (frame.Length - 1)
            If s.Trim = "" Then
                s = Hex(frame(z))
            Else
                s = s & "-" & Hex(frame(z))
            End If
        Next
        Return s

    End Function

    ' ======================================================
    Private Sub ApplicationCommandHandler_Cooper(ByRef frame() As Byte)
        ' ======================================================
        ' This subroutine handles the replication messages of a Cooper Central Remote.

        ' Subroutine variables.
        Dim l As Integer
        ' The callback byte is read from frame index 4, and every acknowledgement this routine
        ' sends echoes it back to the remote.
        Dim callback As Byte = 0
        ' rData is the frame minus its final byte, and every offset below (selector at 9, payload
        ' from 10) indexes rData. For example, a 12-byte frame gives ReDim(10), that is 11
        ' elements; the copy then fills indices 0 to 10, and rData.Length = 11 is the end-frame
        ' length tested below.
        Dim rData() As Byte
        Dim name As String
        Dim nameEnded As Boolean
        Dim devname As String
        Dim i As Integer

        Dim this_dev As CDeviceInfo
        Dim this_event As CEventInfo
        Dim this_scene As CSceneInfo
        Dim this_scene_dev As CSceneDevice
        Dim this_therm As CThermInfo

        ' Exit subroutine early if there is no frame data.
        If frame Is Nothing Then Exit Sub
        ' Frames shorter than 10 bytes are ignored before any state is touched.
        If frame.Length < 10 Then Exit Sub

        ' Get the callback byte, there may not be one though.
        callback = frame(4)

        ' Remove the callback from the frame if necessary then process the 
        ' frame contents.
        ReDim rData(frame.Length - 2)
        ' Any exception raised while parsing is caught at the bottom. This includes an index past
        ' the end of rData. When that happens the frame is dropped after logging, and no
        ' acknowledgement is sent for it.
        Try

            ' Copy the data to remove the overhead bytes.
            Array.Copy(frame, rData, (frame.Length - 1))

            ' Process the frame contents.
            Select Case rData(9)

                ' The Cooper Central Remote controller replication (Old Protocol) is 
                ' starting or completing.
                Case &HA5
                    ' Check what the frame command is. The remote
                    ' controller sends 2 different options - version
                    ' dependent.
                    If rData.Length = 11 Then
                        ' This is an end of the Old Replication Protocol message (len=11).
                        LogDebug("^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^")
                        ' An 11-byte rData is the old-protocol end frame. Both start flags are
                        ' cleared even when no session is running.
                        LogDebug("Received END (Old Protocol) message from Cooper application data.")
                        LogDebug("CooperReplication_Old/NewStartReceived-5: FALSE/FALSE")
                        CooperReplication_OldStartReceived = False
                        CooperReplication_NewStartReceived = False
                        ' End Of Process.
                        If CooperReplication_Started Then
                            ' Completion is recorded only if a start frame opened a session, so a
                            ' stray end frame just clears the flags. Unlike the new-protocol end,
                            ' this path leaves m_replicationStatus untouched and sends no
                            ' acknowledgement.
                            LogDebug("CooperReplication_Started FALSE due to Receipt of OLD End Frame")
                            CooperReplication_Started = False
                            ' DataValid becomes true only here, after the start frame cleared it.
                            ' Consumers therefore see valid data only once a full session has
                            ' finished.
                            CooperReplication_DataValid = True
                            LogInfo(": Cooper replication completed successfully.")
                            'set an INI value so that other parts of the software will initialize the new PLAI and PLAO LPs and set their values
                            SaveINISetting("Settings", "CooperRemotePresent", "True")
                        End If
                    Else
                        ' Any other A5 frame is examined only when byte 10 is 199. Other values
                        ' fall through without changing any state.
                        If rData(10) = 199 Then
                            ' This is the start of the Old Replication Protocol message.
                            LogDebug("CooperReplication_Old/NewStartReceived-3: ????/FALSE")
                            ' The protocol is switched to the old one before the length and
                            ' version checks. Even a start frame that is then rejected stops later
                            ' record handlers from sending acknowledgements.
                            CooperReplication_NewStartReceived = False
                            CooperReplication_Awake = True
                            CooperReplication_ProtocolVer = ZW_ConstantsEnums.CooperReplication_VersionEnum.z_1_1_2_or_Less
                            ' Check incoming length, can vary depending on version.
                            If rData.Length >= 14 Then
                                ' Skip version 1 messages.
                                LogDebug("^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^")
                                LogDebug("Received START (Old Protocol) message from Cooper application data.")
                                ' The version byte is stored whether or not it equals 6. A
                                ' different value blocks every record case below until a later
                                ' start frame stores 6.
                                CooperReplication_Version = rData(11)
                                If CooperReplication_Version = 6 Then
                                    LogDebug("CooperReplication_Old/NewStartReceived-4: TRUE/FALSE")
                                    CooperReplication_OldStartReceived = True
                                    ' The time the start arrived is kept next to the flag, and
                                    ' only this old-protocol path records it.
                                    CooperReplication_OldStartReceivedTime = Date.Now
                                    CooperReplication_NewStartReceived = False
                                    'remember some values for start file and all
                                    Cooper_NumDevices = rData(12)
                                    Cooper_NumEvents = rData(13)
                                    Cooper_NumScenes = rData(14)
                                    LogInfo(": Cooper replication started, data, " & Cooper_NumDevices.ToString & " devices, " & Cooper_NumEvents.ToString & " events, " & Cooper_NumScenes.ToString & " scenes")
                                    ' New collections discard records from any earlier session.
                                    ' This path does not clear the location table, unlike the
                                    ' new-protocol start.
                                    Cooper_devices = New Collection
                                    Cooper_Scenes = New Collection
                                    Cooper_SceneDevices = New Collection
                                    Cooper_Events = New Collection
                                    ' LocTherm is reset so that location names are stored only
                                    ' after a location-stat record arrives in this session.
                                    CooperReplication_LocTherm = False
                                    CooperReplication_DataValid = False
                                    LogDebug("CooperReplication_Started TRUE due to Receipt of OLD Start Frame")
                                    CooperReplication_Started = True

                                End If
                            End If
                        End If
                    End If
                ' New-protocol frames are recognised only when byte 10 is &HC5, and any other byte
                ' 10 leaves all state alone. A matching frame marks the remote awake and the
                ' protocol as new before its sub-type is checked.
                Case &HA9
                    ' Check what the frame command is. The remote
                    ' controller sends 5 different options - version
                    ' dependent.
                    If rData(10) = &HC5 Then
                        CooperReplication_ProtocolVer = ZW_ConstantsEnums.CooperReplication_VersionEnum.z_1_1_3_or_More
                        CooperReplication_Awake = True
                        ' An 11-byte rData is the new-protocol end frame. As with the old end, it
                        ' finishes a session only if one was started, and it is not acknowledged.
                        If rData.Length = 11 Then
                            ' This is an end of the New Replication Protocol message (len=11).
                            LogDebug("^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^")
                            LogDebug("Received END (NEW Protocol) message from Cooper application data.")
                            LogDebug("^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^")
                            LogDebug("^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^")
                            LogDebug("^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^")
                            ' End Of Process.
                            If CooperReplication_Started Then
                                ' Only the new protocol reports completion through
                                ' m_replicationStatus. It does this in addition to clearing the
                                ' start flags and setting DataValid.
                                m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_APP_INFO_COMPLETE
                                LogDebug("CooperReplication_Old/NewStartReceived-7: FALSE/FALSE")
                                CooperReplication_NewStartReceived = False
                                CooperReplication_OldStartReceived = False
                                LogDebug("CooperReplication_Started FALSE due to Receipt of NEW End Frame")
                                CooperReplication_Started = False
                                CooperReplication_DataValid = True
                                LogInfo(": Cooper replication completed successfully.")
                                'set an INI value so that other parts of the software will initialize the new PLAI and PLAO LPs and set their values
                                SaveINISetting("Settings", "CooperRemotePresent", "True")
                            End If
                        Else
                            ' Byte 11 serves as the sub-type: 1 counts a sync, 2 counts an ack,
                            ' and any other value is treated as a start frame whose byte 11 is the
                            ' version. Because 1 and 2 are consumed here, the version check below
                            ' never sees them.
                            If rData(11) = &H1 Then
                                'v 1.1.3+ returned a sync or ack with no further bytes.
                                LogDebug("^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^")
                                LogDebug("CooperReplication: === SYNC === received.")
                                CooperReplication_Sync_Count += 1
                            ElseIf rData(11) = &H2 Then
                                LogDebug("^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^")
                                LogDebug("CooperReplication: === ACK === received.")
                                CooperReplication_Ack_Count += 1
                            Else
                                ' Check incoming length, can vary depending on version.
                                If rData.Length >= 14 Then
                                    ' This is the start of the New Replication Protocol message.
                                    LogDebug("^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^")
                                    LogDebug("^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^")
                                    LogDebug("^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^")
                                    ' The same counts and collection reset as the old start
                                    ' follow. The new start also clears the location names and
                                    ' acknowledges the start frame itself.
                                    LogDebug("Received START (NEW Protocol) message from Cooper application data.")
                                    CooperReplication_Version = rData(11)
                                    If CooperReplication_Version = 6 Then
                                        LogDebug("CooperReplication_Old/NewStartReceived-6: FALSE/TRUE")
                                        CooperReplication_ProtocolVer = ZW_ConstantsEnums.CooperReplication_VersionEnum.z_1_1_3_or_More
                                        CooperReplication_NewStartReceived = True
                                        CooperReplication_OldStartReceived = False
                                        'remember some values for start file and all
                                        Cooper_NumDevices = rData(12)
                                        Cooper_NumEvents = rData(13)
                                        Cooper_NumScenes = rData(14)
                                        LogInfo(": Cooper replication started, data, " & Cooper_NumDevices.ToString & " devices, " & Cooper_NumEvents.ToString & " events, " & Cooper_NumScenes.ToString & " scenes")
                                        Cooper_devices = New Collection
                                        Cooper_Scenes = New Collection
                                        Cooper_SceneDevices = New Collection
                                        Cooper_Events = New Collection
                                        ' Clears all 75 location slots, indices 0 to 74, which
                                        ' matches the bound checked when a location name arrives.
                                        For i = 0 To 74
                                            Cooper_Locations(i) = ""
                                        Next
                                        CooperReplication_LocTherm = False
                                        CooperReplication_DataValid = False
                                        LogDebug("CooperReplication_Started TRUE due to Receipt of NEW Start Frame")
                                        CooperReplication_Started = True
                                        ' The protocol was set to the new one just above, so this
                                        ' test always passes and every accepted new start frame is
                                        ' acknowledged.
                                        If CooperReplication_ProtocolVer = ZW_ConstantsEnums.CooperReplication_VersionEnum.z_1_1_3_or_More Then
                                            Cooper_Remote_Send_Ack(callback)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                ' Device record. Here the length is checked before the version, so a short frame
                ' is logged even when no version-6 session is active.
                Case 1
                    ' This is the device information message.
                    LogDebug("^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^")
                    LogDebug("Received DEVICE message from Cooper application data, protocol is " & CooperReplication_ProtocolVer.ToString)
                    ' Offsets up to 38 are read below, so anything shorter than 39 bytes is
                    ' rejected and logged with its hex dump.
                    If (rData.Length < 39) Then
                        LogError("Cooper DEVICE message was too short: " & rData.Length.ToString & ", " & ApplicationCommandHandler_Cooper_String(rData))
                        ' Fail quietly if frame length is wrong
                        Exit Sub
                    End If
                    ' Record handlers test only the stored version, not CooperReplication_Started,
                    ' so a record that arrives outside a session is still appended to the current
                    ' collections.
                    If CooperReplication_Version = 6 Then
                        ' Let's parse the information we are receiving
                        CooperReplication_Awake = True
                        this_dev = New CDeviceInfo
                        this_dev.Device_UI_Index = rData(10)
                        this_dev.Node_ID = rData(11)
                        nameEnded = False
                        ' The name is the 16 bytes at 12 to 27. The first zero ends it, later
                        ' positions become spaces, and bytes below a space are replaced by spaces.
                        ' For example, "Lamp" followed by a zero yields "Lamp" plus padding, which
                        ' is trimmed to "Lamp" for the log.
                        For l = 0 To 15
                            If nameEnded Then
                                this_dev.Name(l) = &H20
                            Else
                                If rData(12 + l) = 0 Then
                                    nameEnded = True
                                Else
                                    If rData(12 + l) < Asc(" ") Then
                                        this_dev.Name(l) = &H20
                                    Else
                                        this_dev.Name(l) = rData(12 + l)
                                    End If
                                End If
                            End If
                        Next l
                        devname = System.Text.Encoding.ASCII.GetString(this_dev.Name).Trim
                        LogInfo(": Cooper replication, found device: " & devname)
                        LogDebug("Cooper replication, found device: " & devname)

                        ' The type, command class, flag and interval bytes are copied as they are,
                        ' and the location index at 38 is not range-checked here.
                        this_dev.Basic_Type = rData(28)
                        this_dev.Generic_Type = rData(29)
                        this_dev.Specific_Type = rData(30)
                        this_dev.Control_Command_Class = rData(31)
                        this_dev.Flags_MSB = rData(32)
                        this_dev.Flags_LSB = rData(33)
                        this_dev.Away_Time_On_Interval_1 = rData(34)
                        this_dev.Away_Time_On_Interval_2 = rData(35)
                        this_dev.Away_Time_On_Interval_3 = rData(36)
                        this_dev.Away_Time_On_Interval_4 = rData(37)
                        this_dev.Location_Index = rData(38)
                        ' Add this device to the list.
                        Cooper_devices.Add(this_dev)
                        ' A stored record is acknowledged with the frame's callback only under the
                        ' new protocol. Old-protocol records get no reply, and the same rule holds
                        ' in the other record cases.
                        If CooperReplication_ProtocolVer = ZW_ConstantsEnums.CooperReplication_VersionEnum.z_1_1_3_or_More Then
                            Cooper_Remote_Send_Ack(callback)
                        End If
                    End If
                    Exit Sub
                ' Event record. Unlike the device case, the version is checked before the length.
                Case 2
                    ' This is the event message.
                    LogDebug("^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^")
                    LogDebug("Received EVENT message from Cooper application data, protocol is " & CooperReplication_ProtocolVer.ToString)
                    If CooperReplication_Version = 6 Then
                        ' The name field ends at index 32, so 33 is the minimum accepted length.
                        If rData.Length < 33 Then
                            LogError("Cooper EVENT message was too short: " & rData.Length.ToString & ", " & ApplicationCommandHandler_Cooper_String(rData))
                            ' Fail quietly if frame length is wrong
                            Exit Sub
                        Else
                            CooperReplication_Awake = True
                            this_event = New CEventInfo
                            this_event.Event_UI_Index = rData(10)
                            this_event.Scene_UI_Index = rData(11)
                            this_event.Event_Time_MSB = rData(12)
                            this_event.Event_Time_LSB = rData(13)
                            this_event.Day = rData(14)
                            this_event.Type = rData(15)
                            this_event.Active = rData(16)
                            nameEnded = False
                            ' Unlike device and scene names, event names copy control bytes
                            ' unchanged. Only the zero terminator and the bytes after it become
                            ' spaces.
                            For l = 0 To 15
                                this_event.Name(l) = rData(17 + l)
                                If this_event.Name(l) = 0 Then nameEnded = True
                                If nameEnded Then this_event.Name(l) = &H20
                            Next l
                            Cooper_Events.Add(this_event)
                            If CooperReplication_ProtocolVer = ZW_ConstantsEnums.CooperReplication_VersionEnum.z_1_1_3_or_More Then
                                Cooper_Remote_Send_Ack(callback)
                            End If
                        End If
                    End If
                    Exit Sub
                ' Scene record. It carries the UI index, scene ID and flags at 10 to 12, followed
                ' by a 16-byte name starting at 13.
                Case 3

                    ' This is the scene message.
                    LogDebug("^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^")
                    LogDebug("Received SCENE message from Cooper application data, protocol is " & CooperReplication_ProtocolVer.ToString)
                    If CooperReplication_Version = 6 Then
                        If rData.Length < 26 Then
                            LogError("Cooper SCENE message was too short: " & rData.Length.ToString & ", " & ApplicationCommandHandler_Cooper_String(rData))
                            ' Fail quietly if frame length is wrong
                            Exit Sub
                        Else
                            CooperReplication_Awake = True
                            this_scene = New CSceneInfo
                            this_scene.Scene_UI_Index = rData(10)
                            this_scene.Scene_ID = rData(11)
                            this_scene.Scene_Flags = rData(12)
                            nameEnded = False
                            ' Any byte below 0x20 becomes a space. A zero also ends the name, so
                            ' every later position is padded with spaces.
                            For l = 0 To 15
                                If nameEnded Then
                                    this_scene.Name(l) = &H20
                                Else
                                    If rData(13 + l) < &H20 Then
                                        If rData(13 + l) = 0 Then nameEnded = True
                                        this_scene.Name(l) = &H20
                                    Else
                                        this_scene.Name(l) = rData(13 + l)
                                    End If
                                End If
                            Next l

                            name = System.Text.Encoding.ASCII.GetString(this_scene.Name).Trim
                            LogInfo(": Cooper replication, found scene: " & name)
                            LogDebug("Cooper replication, found scene: " & name)
                            Cooper_Scenes.Add(this_scene)
                            If CooperReplication_ProtocolVer = ZW_ConstantsEnums.CooperReplication_VersionEnum.z_1_1_3_or_More Then
                                Cooper_Remote_Send_Ack(callback)
                            End If

                        End If
                    End If
                    Exit Sub
                ' Scene device record. It links a scene UI index at 10 to a device UI index at 11,
                ' and bytes 12 to 15 carry a value that is also decoded as thermostat settings.
                Case 4
                    ' This is the scene device message.
                    LogDebug("^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^")
                    LogDebug("Received SCENE DEVICE message from Cooper application data, protocol is " & CooperReplication_ProtocolVer.ToString)
                    If CooperReplication_Version = 6 Then
                        If rData.Length < 16 Then
                            LogError("Cooper SCENE DEVICE message was too short: " & rData.Length.ToString & ", " & ApplicationCommandHandler_Cooper_String(rData))
                            ' Fail quietly if frame length is wrong
                            Exit Sub
                        Else
                            CooperReplication_Awake = True
                            this_scene_dev = New CSceneDevice
                            this_scene_dev.Scene_UI_Index = rData(10)
                            this_scene_dev.Device_UI_Index = rData(11)
                            ' Bytes 12 to 15 form a big-endian value. The low two bytes (14 high,
                            ' 15 low) are first taken as the thermostat setpoint, and then bytes
                            ' 13 and 12 are shifted in to give the full 32-bit device value. For
                            ' example, bytes 01 02 03 04 give a setpoint of 0x0304 = 772 and a
                            ' Device_Value of 0x01020304.
                            i = rData(15)
                            l = rData(14)
                            i = i + (l << 8)
                            ' Each thermostat field is assigned inside its own Try. If the target
                            ' property rejects a value, the failure is logged with the raw bits
                            ' and the remaining fields are still decoded.
                            Try : this_scene_dev.Therm_Setpoint = i : Catch ex As Exception : LogDebug("Exception converting thermostat setpoint value of scene device message (v/t=" & Hex(i) & "/" & Hex(l) & "H: " & ex.Message) : End Try
                            l = rData(13)
                            i = i + (l << 16)
                            l = rData(12)
                            i = i + (l << 24)
                            this_scene_dev.Device_Value = i

                            ' Byte 12 is reused as two nibbles, with the low nibble as the mode
                            ' and the high nibble as the fan mode. For example, 0x31 gives mode 1
                            ' and fan mode 3.
                            l = rData(12)
                            Try : this_scene_dev.Therm_Mode = (l And &HF) : Catch ex As Exception : LogDebug("Exception converting thermostat mode value of scene device message (t=" & Hex(l) & "H (shift 0): " & ex.Message) : End Try
                            i = l And &HF0
                            Try : this_scene_dev.Therm_Fan_Mode = (i >> 4) : Catch ex As Exception : LogDebug("Exception converting thermostat fan mode value of scene device message (v=" & Hex(i) & "H (shift 4): " & ex.Message) : End Try
                            ' Byte 13 is split into bits 7-5 for size, 4-3 for scale and 2-0 for
                            ' precision. For example, 0x2A (0010 1010) gives size 1, scale 1 and
                            ' precision 2.
                            l = rData(13)
                            i = l And &HE0
                            Try : this_scene_dev.Therm_Size = (i >> 5) : Catch ex As Exception : LogDebug("Exception converting thermostat size value of scene device message (v=" & Hex(i) & "H (shift 5): " & ex.Message) : End Try
                            i = l And &H18
                            Try : this_scene_dev.Therm_Scale = (i >> 3) : Catch ex As Exception : LogDebug("Exception converting thermostat scale value of scene device message (v=" & Hex(i) & "H (shift 3): " & ex.Message) : End Try
                            i = l And &H7
                            Try : this_scene_dev.Therm_Precision = Convert.ToByte(i) : Catch ex As Exception : LogDebug("Exception converting thermostat precision value of scene device message (v=" & Hex(i) & "H (shift 0): " & ex.Message) : End Try
                            Cooper_SceneDevices.Add(this_scene_dev)
                            If CooperReplication_ProtocolVer = ZW_ConstantsEnums.CooperReplication_VersionEnum.z_1_1_3_or_More Then
                                Cooper_Remote_Send_Ack(callback)
                            End If

                        End If
                    End If
                    Exit Sub
                ' The location-stat payload is not parsed. Under the new protocol this record only
                ' sets LocTherm, which allows later location-name records to be stored, and is
                ' then acknowledged.
                Case 5
                    ' This is the temperature modes and fan modes message.
                    LogDebug("^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^")
                    LogDebug("Received Location-Stat message from Cooper application data, protocol is " & CooperReplication_ProtocolVer.ToString)
                    If CooperReplication_Version = 6 Then
                        CooperReplication_Awake = True
                        If CooperReplication_ProtocolVer = ZW_ConstantsEnums.CooperReplication_VersionEnum.z_1_1_3_or_More Then
                            CooperReplication_LocTherm = True
                            Cooper_Remote_Send_Ack(callback)

                        End If
                    End If
                    Exit Sub
                ' The reset record changes no stored data. It only marks the remote awake and,
                ' under the new protocol, is acknowledged.
                Case 6

                    ' v1.1.3 or higher remote reset message is this.
                    LogDebug("^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^")
                    LogDebug("Received Receiver Reset message from Cooper application data, protocol is " & CooperReplication_ProtocolVer.ToString)
                    If CooperReplication_Version = 6 Then
                        CooperReplication_Awake = True
                        If CooperReplication_ProtocolVer = ZW_ConstantsEnums.CooperReplication_VersionEnum.z_1_1_3_or_More Then
                            Cooper_Remote_Send_Ack(callback)
                        End If
                    End If
                    Exit Sub
                Case 7
                    'Note:  The CooperReplication_LocTherm flag ensures that the location names are only received
                    '	if the location-stat messages are sent (one attached to each location).  This is an easy check
                    '	to validate that location names will be received.
                    LogDebug("^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^")
                    LogDebug("Received Location Name message from Cooper application data, protocol is " & CooperReplication_ProtocolVer.ToString)
                    If CooperReplication_Version = 6 Then
                        CooperReplication_Awake = True
                        ' Names are stored only when a location-stat record has set LocTherm under
                        ' the new protocol. Otherwise the record is still acknowledged below, but
                        ' its name is discarded.
                        If CooperReplication_LocTherm And CooperReplication_ProtocolVer = ZW_ConstantsEnums.CooperReplication_VersionEnum.z_1_1_3_or_More Then
                            If rData.Length < 27 Then
                                LogError("Cooper LOCATION NAME message was too short: " & rData.Length.ToString & ", " & ApplicationCommandHandler_Cooper_String(rData))
                                ' Fail quietly if frame length is wrong
                                Exit Sub
                            End If
                            Dim loc As Integer
                            Dim len As Integer
                            Dim locname As String = ""
                            ' Location indices of 75 or more are ignored, which keeps writes
                            ' within the 0 to 74 slots cleared at a new start.
                            If rData(10) < 75 Then
                                loc = rData(10)
                                len = 27
                                ' The name runs from byte 11 up to the first zero, at most 16
                                ' bytes. For example, a zero at index 16 sets len to 16 and yields
                                ' the 5 characters at 11 to 15. With no zero, len stays 27 and all
                                ' 16 bytes are used.
                                For l = 11 To 26
                                    If rData(l) = 0 Then
                                        len = l
                                        Exit For
                                    End If
                                Next
                                locname = System.Text.Encoding.ASCII.GetString(rData, 11, len - 11)
                                ' A zero at byte 11 yields an empty name, which leaves any earlier
                                ' name for that slot in place.
                                If Not String.IsNullOrEmpty(locname) Then
                                    Cooper_Locations(loc) = locname
                                    LogDebug("Cooper Replication - Received Location Name: " & locname)

                                End If
                            End If
                        End If
                        ' The acknowledgement depends only on the protocol. It does not depend on
                        ' LocTherm, on the index being in range, or on a name being stored.
                        If CooperReplication_ProtocolVer = ZW_ConstantsEnums.CooperReplication_VersionEnum.z_1_1_3_or_More Then
                            Cooper_Remote_Send_Ack(callback)
                        End If
                    End If
                    Exit Sub
                Case 8
                    'For the Sunricher Z-Wave remote, this message indicates what thermostat modes (heating/cooling/off)
                    '	the controller is technically able to send.  The Sunricher remote does not handle thermostats, as
                    '	far as I can tell, but some other remote might use this message to customize what modes it allows
                    '	for each thermostat
                    LogDebug("^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^")
                    LogDebug("Received Thermostat message from Cooper application data, protocol is " & CooperReplication_ProtocolVer.ToString)
                    If CooperReplication_Version = 6 Then
                        CooperReplication_Awake = True
                        If CooperReplication_ProtocolVer = ZW_ConstantsEnums.CooperReplication_VersionEnum.z_1_1_3_or_More Then
                            If rData.Length < 18 Then
                                LogError("Cooper THERMOSTAT message was too short: " & rData.Length.ToString & ", " & ApplicationCommandHandler_Cooper_String(rData))
                                ' Fail quietly if frame length is wrong
                                Exit Sub
                            End If
                            ' Each support field is a 16-bit value with the high byte first: the
                            ' high byte is shifted left 8 and added to the low byte. For example,
                            ' byte 13 = 0x01 and byte 14 = 0x02 give a ThermModeSupport of 0x0102
                            ' = 258. The setpoint and fan fields use bytes 15/16 and 17/18 the
                            ' same way.
                            this_therm = New CThermInfo
                            this_therm.TableIndex = rData(10)
                            this_therm.DeviceIndex = rData(11)
                            this_therm.Flags = rData(12)
                            this_therm.ThermModeSupport = rData(14)
                            i = CInt(rData(13)) << 8 And &HFF00
                            this_therm.ThermModeSupport += i
                            this_therm.SetpointModeSupport = rData(16)
                            i = CInt(rData(15)) << 8 And &HFF00
                            this_therm.SetpointModeSupport += i
                            this_therm.FanModeSupport = rData(18)
                            i = CInt(rData(17)) << 8 And &HFF00
                            this_therm.FanModeSupport += i
                            ' This sits inside the new-protocol branch, so the thermostat record
                            ' is acknowledged without a separate protocol test.
                            Cooper_Remote_Send_Ack(callback)
                        End If

                    End If
                    Exit Sub
                ' Unrecognised selectors are logged with a hex dump, are not acknowledged, and
                ' leave the session state unchanged.
                Case Else
                    LogDebug("^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^")
                    LogDebug("Received UNKNOWN message from Cooper application data, protocol is " & CooperReplication_ProtocolVer.ToString & ", Message=" & ApplicationCommandHandler_Cooper_String(rData))
            End Select

        Catch ex As Exception
            ' The exception is logged with the Erl value and its message and is not rethrown, so a
            ' malformed frame ends only its own handling.
            LogError("Z-Wave Application Command Handler Cooper Specific(" & Erl().ToString & "): " & ex.Message)
        End Try

    End Sub
End Class

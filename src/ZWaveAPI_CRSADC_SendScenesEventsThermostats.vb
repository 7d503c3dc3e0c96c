' Builds application-data frames for a remote node and sends them one at a time. Every frame
' starts with &H91, 0, &H1A and a type byte: &H08 thermostat, &H07 location, &H02 event, &H04
' scene device, &H03 scene. Indexes and data follow the type byte. For every frame, each method
' calls Cooper_Ack_Count_Match, then FUNC_ID_ZW_SEND_DATA_BooleanWait, then Cooper_Ack_or_Sleep on
' Res.APITarget, so each frame must be acknowledged before the next one goes out. A failed send, a
' failed acknowledgement or an exception caught in a method's Try sets m_replicationStatus to
' REPLICATION_APP_INFO_ERROR, calls Reset_Replication_Flags, sets the caller's ExitFlag and stops
' that method. Scene frames carry a scene's position in Send_Scenes, and event and scene-device
' frames refer back to scenes by that same position, so the list must not change between those
' calls for the indexes to agree.
Partial Class ZWaveAPI

    ''' <summary>
    ''' Sends one thermostat frame for each entry that has a root device and a matching entry in
    ''' device_refs. ExitFlag is set only when a send or its acknowledgement fails, or on an
    ''' exception. A missing Res or APITarget returns before anything is sent and leaves ExitFlag
    ''' unchanged.
    ''' </summary>
    Private Sub CRSADC_Send_Thermostats(ByRef ExitFlag As Boolean, ByRef RemoteNodeID As Integer, ByRef device_refs() As Integer, ByRef Res As ControllerFunction)
        If Res Is Nothing Then
            Exit Sub
        End If
        ' Res.APITarget is what Cooper_Ack_or_Sleep waits on after every send, so both checks run
        ' before any frame is built.
        If Res.APITarget Is Nothing Then
            Exit Sub
        End If
        Dim frame() As Byte
        Dim root_device As clsZWaveDevice = Nothing
        Dim cooperTherm As Cooper_Therm_Obj = Nothing
        Dim found_device_ref As Boolean = False
        ' New Byte(12) gives 13 bytes, indexes 0 to 12. The one array is reused for every
        ' thermostat, and bytes 4 to 12 are all rewritten before each send, so nothing from the
        ' previous thermostat carries over.
        frame = New Byte(12) {}
        frame(0) = &H91 'Header for application data
        frame(1) = 0
        frame(2) = &H1A
        ' Byte 3 selects the frame type. The other methods here use &H07, &H02, &H04 and &H03 for
        ' their frames.
        frame(3) = &H8  'Therm frame

        ' If the flag is off or the list is Nothing or empty, nothing is sent and ExitFlag keeps
        ' the caller's value.
        If Me.CooperReplication_LocTherm AndAlso Me.CooperReplication_Thermostats IsNot Nothing AndAlso Me.CooperReplication_Thermostats.Count > 0 Then
            ' i counts only thermostats that reach the send. Entries skipped for a missing root
            ' device or device index leave no gap in the sequence written to byte 4.
            Dim i As Byte = 0
            Try

                For Each cooperTherm In Me.CooperReplication_Thermostats
                    If cooperTherm Is Nothing Then
                        Continue For
                    End If
                    root_device = Nothing
                    ' A lookup that throws is treated the same as one that finds nothing: the
                    ' thermostat is skipped.
                    Try
                        'get the root device for this zwave node ID
                        root_device = gZWave.Find_Root_Device_Using_ZWave_NodeID(cooperTherm.ZWNodeID)
                    Catch ex As Exception
                        root_device = Nothing
                    End Try
                    If root_device Is Nothing Then
                        Continue For
                    End If

                    found_device_ref = False
                    'Get the matching device ref
                    For k As Integer = 0 To device_refs.Length - 1
                        If device_refs(k) = root_device.dvRef Then
                            frame(5) = Convert.ToByte(k)
                            found_device_ref = True
                            Exit For
                        End If
                    Next
                    ' An unmatched thermostat is skipped without sending and without advancing i.
                    If found_device_ref = False Then
                        Util.LogDebug("Thermostat " & Util.DeviceName(root_device) & " did not have a corresponding device UI index.")
                        Continue For
                    End If

                    Dim modes() As Byte = Nothing
                    Dim fanmodes() As Byte = Nothing
                    Dim setpoints() As Byte = Nothing
                    ' The three arrays start as Nothing, and any of them can still be Nothing
                    ' after this call. The Nothing checks further down cover that case.
                    Cooper_Remote_GetThermObjects_Capabilities(root_device.Node_ID, modes, fanmodes, setpoints)
                    If gDebugLog Then
                        ' This records the capability arrays as they come back, before Flip, so
                        ' the log shows both forms next to the capabilities line after it.
                        Util.LogDebug("M, FM, and SP before Flip, Node = " & root_device.Node_ID.ToString & " : " & Debug_Frame(modes) & ", " & Debug_Frame(fanmodes) & ", " & Debug_Frame(setpoints))
                    End If

                    ' Only the flipped arrays are used from here on. The last two bytes of each
                    ' one go into the frame.
                    modes = Flip(modes)
                    fanmodes = Flip(fanmodes)
                    setpoints = Flip(setpoints)
                    ' Builds a hex list for the log, with a dash after each byte and no zero
                    ' padding. For example, modes {&H1, &H1F} gives "Modes=1-1F-".
                    Dim temp As String = "Modes="
                    If modes IsNot Nothing Then
                        For k As Integer = 0 To modes.Length - 1
                            temp = temp + Hex(modes(k)) & "-"
                        Next
                    End If
                    temp = temp & " Fan Modes="
                    If fanmodes IsNot Nothing Then
                        For k As Integer = 0 To fanmodes.Length - 1
                            temp = temp + Hex(fanmodes(k)) & "-"
                        Next
                    End If
                    temp = temp & " SetPoints="
                    If setpoints IsNot Nothing Then
                        For k As Integer = 0 To setpoints.Length - 1
                            temp = temp + Hex(setpoints(k)) & "-"
                        Next
                    End If
                    Util.LogDebug("Thermostat " & Util.DeviceName(root_device) & " supported capabilities from thermostat plug-in: " & temp)

                    ' This extra line is logged only when all three are missing. The individual
                    ' checks below still run and log each missing part.
                    If modes Is Nothing And fanmodes Is Nothing And setpoints Is Nothing Then
                        Util.LogDebug("******* Thermostat mode configuration data is missing for a thermostat - zeros will be used, it may not operate properly on the Cooper Aspire remote.")
                    End If
                    ' A missing array becomes two zero bytes, so the Length - 2 and Length - 1
                    ' indexing below always has two elements to read.
                    If modes Is Nothing Then
                        Util.LogWarning(Util.DeviceName(root_device) & " is missing thermostat Mode information - zeros will be used, it will not operate properly on the Cooper Aspire remote.")
                        Util.LogDebug("---ERROR--- " & Util.DeviceName(root_device) & " is missing thermostat Mode information - zeros will be used, it may not operate properly on the Cooper Aspire remote.")
                        modes = New Byte(1) {}
                        modes(0) = 0
                        modes(1) = 0
                    End If
                    If fanmodes Is Nothing Then
                        Util.LogWarning(Util.DeviceName(root_device) & " is missing thermostat Fan Mode information - zeros will be used, it will not operate properly on the Cooper Aspire remote.")
                        Util.LogDebug("---ERROR--- " & Util.DeviceName(root_device) & " is missing thermostat Fan Mode information - zeros will be used, it may not operate properly on the Cooper Aspire remote.")
                        fanmodes = New Byte(1) {}
                        fanmodes(0) = 0
                        fanmodes(1) = 0
                    End If
                    If setpoints Is Nothing Then
                        Util.LogWarning(Util.DeviceName(root_device) & " is missing thermostat Setpoint information - zeros will be used, it will not operate properly on the Cooper Aspire remote.")
                        Util.LogDebug("---ERROR--- " & Util.DeviceName(root_device) & " is missing thermostat Setpoint information - zeros will be used, it may not operate properly on the Cooper Aspire remote.")
                        setpoints = New Byte(1) {}
                        setpoints(0) = 0
                        setpoints(1) = 0
                    End If

                    'count the number of supported fan modes to determine if the "modes" list to be sent to the remote should be
                    'a list of just modes, or if it is a list of modes/fanmodes.
                    Dim count As Integer = 0
                    ' Any non-zero fan-mode byte makes the sum positive. {0, 0}, which is also
                    ' what a missing list becomes, gives byte 6 = 0; {0, 5} gives 5 and byte 6 =
                    ' 1. An empty but non-Nothing array sums to 0 and then fails the Length - 1
                    ' index below, which ends the send through the Catch.
                    For k As Integer = 0 To fanmodes.Length - 1
                        count = count + fanmodes(k)
                    Next
                    If count > 0 Then
                        frame(6) = 1 'fan modes list present

                    Else
                        frame(6) = 0 'no fan modes list
                    End If

                    'The modes list becomes a modes/fanmodes list when the supported Fan Modes are present.
                    If modes.Length > 1 Then
                        frame(7) = modes(modes.Length - 2)
                        frame(8) = modes(modes.Length - 1)
                    Else
                        frame(7) = modes(modes.Length - 1)
                        frame(8) = 0
                    End If
                    ' Same last-two-bytes rule for setpoints, into bytes 9 and 10.
                    If setpoints.Length > 1 Then
                        frame(9) = setpoints(setpoints.Length - 2)
                        frame(10) = setpoints(setpoints.Length - 1)
                    Else
                        frame(9) = setpoints(setpoints.Length - 1)
                        frame(10) = 0
                    End If

                    'The Fan List may be just a place-holder to inform the remote as to which modes are fan modes.
                    If fanmodes.Length > 1 Then
                        frame(11) = fanmodes(fanmodes.Length - 2)
                        frame(12) = fanmodes(fanmodes.Length - 1)
                    Else
                        frame(11) = fanmodes(fanmodes.Length - 1)
                        frame(12) = 0
                    End If

                    ' Byte 4 is the thermostat's place in the sent sequence: 0 for the first one
                    ' sent, 1 for the next, and so on.
                    frame(4) = i
                    'Use this spot in the Therm_ref array
                    i = i + 1

                    Util.LogDebug("\/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ ")
                    Util.LogDebug("COOPER SEND: Sending THERM INFO message for: " & Util.DeviceName(root_device) & ", Index " & frame(5).ToString())
                    Util.LogInfo(": TRANSFER-Thermostat: " & Util.DeviceName(root_device) & ", NodeID: " & root_device.Node_ID.ToString() & ", DeviceUI index=" & frame(5).ToString())

                    ' Cooper_Ack_Count_Match runs just before each send, and Cooper_Ack_or_Sleep
                    ' runs just after. Every send in this class follows that order.
                    Cooper_Ack_Count_Match()
                    ' If the send fails, the thermostats after this one are not sent, and the
                    ' caller sees ExitFlag = True.
                    If FUNC_ID_ZW_SEND_DATA_BooleanWait(RemoteNodeID, frame, frame.Length, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_REPLICATION, False) = False Then
                        Util.LogError("Sending replication data (therm info message) to remote")
                        Me.m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_APP_INFO_ERROR
                        Util.LogDebug("Reset Replication Flags Call 21C")
                        Reset_Replication_Flags()
                        ExitFlag = True
                        Exit Sub
                    End If

                    ' A send with no acknowledgement is treated exactly like a failed send.
                    If Not Cooper_Ack_or_Sleep(Res.APITarget) Then
                        Util.LogError(": (ACK) Sending replication data (therm info message) to remote")
                        Me.m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_APP_INFO_ERROR
                        Util.LogDebug("Reset Replication Flags Call 21D")
                        Reset_Replication_Flags()
                        ExitFlag = True
                        Exit Sub
                    End If
                Next
            Catch ex As Exception
                ' An exception ends the send as a failed one; any thermostats after the failing
                ' one are not sent.
                Util.LogWarning("Error sending application data to remote control(CRSADC_Send_Thermostats=" & Util.Erl().ToString() & "): " & ex.Message)
                Me.m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_APP_INFO_ERROR
                Reset_Replication_Flags()
                ExitFlag = True
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Sends one &amp;H07 frame per entry of LocationsUsed, but only when
    ''' CooperReplication_LocTherm is set and the list holds exactly 75 entries. Otherwise nothing
    ''' is sent and ExitFlag is left alone. Byte 4 is the entry's position, and bytes 5 to 20 hold
    ''' its text as ASCII, cut to 16 bytes and zero-padded.
    ''' </summary>
    Private Sub CRSADC_Send_Locations(ByRef ExitFlag As Boolean, ByRef RemoteNodeID As Integer, ByRef LocationsUsed As SortedList, ByRef Res As ControllerFunction)
        Dim frame() As Byte
        Dim j As Integer
        Dim i As Integer
        Dim temp As String = ""
        ' This test sits outside the Try, so a Nothing LocationsUsed raises to the caller instead
        ' of setting ExitFlag. Because And does not short-circuit, Count is read even when the
        ' flag is off.
        If Me.CooperReplication_LocTherm = True And LocationsUsed.Count = 75 Then
            Try


                ' 21 bytes: 4 header bytes, 1 index byte and 16 name bytes.
                frame = New Byte(20) {}
                frame(0) = &H91 'Header for application data
                frame(1) = 0
                frame(2) = &H1A
                frame(3) = &H7  'Location frame
                For i = 0 To LocationsUsed.Count - 1
                    ' SortedList.GetByIndex walks entries in key order, so index i follows the
                    ' sorted keys, not the order in which entries were added.
                    temp = LocationsUsed.GetByIndex(i)
                    frame(4) = Convert.ToByte(i)

                    ' Encoding.ASCII writes "?" for characters outside ASCII. A Nothing entry
                    ' makes GetBytes throw, which ends the send through the Catch.
                    Dim bytes() As Byte = System.Text.Encoding.ASCII.GetBytes(temp)
                    Dim count As Integer = bytes.Length
                    ' Text longer than 16 bytes is cut. For example, "Master Bedroom Closet" is
                    ' sent as "Master Bedroom C".
                    If count > 16 Then count = 16
                    ' Bytes 5 to 20 are cleared first because the frame is reused. Without this, a
                    ' short name sent after a longer one would keep the longer name's tail.
                    For j = 0 To 15
                        frame(j + 5) = &H0
                    Next
                    For j = 0 To count - 1
                        frame(j + 5) = bytes(j)
                    Next

                    Util.LogDebug("\/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ ")
                    Util.LogDebug("COOPER SEND: Sending LOCATION message: " & temp & ", Index " & i.ToString())

                    Cooper_Ack_Count_Match()
                    ' On failure, no later location is sent and ExitFlag tells the caller to stop.
                    If FUNC_ID_ZW_SEND_DATA_BooleanWait(RemoteNodeID, frame, frame.Length, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_REPLICATION, False) = False Then
                        Util.LogError(": Sending replication data (location message) to remote", Res)
                        Me.m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_APP_INFO_ERROR
                        Util.LogDebug("Reset Replication Flags Call 21")
                        Reset_Replication_Flags()
                        ExitFlag = True
                        Exit Sub
                    End If

                    If Not Cooper_Ack_or_Sleep(Res.APITarget) Then
                        Util.LogError(": (ACK) Sending replication data (location message) to remote", Res)
                        Me.m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_APP_INFO_ERROR
                        Util.LogDebug("Reset Replication Flags Call 21B")
                        Reset_Replication_Flags()
                        ExitFlag = True
                        Exit Sub
                    End If
                Next
            Catch ex As Exception
                Util.LogWarning("Error sending application data to remote control(CRSADC_Send_Locations=" & Util.Erl().ToString() & "): " & ex.Message)
                Me.m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_APP_INFO_ERROR
                Reset_Replication_Flags()
                ExitFlag = True
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Sends one &amp;H02 frame per event that turns on a scene found in Send_Scenes, provided the
    ''' scene is InController and has AspireScene from 1 to 255. Byte 4 counts the events sent, byte
    ''' 5 is the scene's position in Send_Scenes, byte 9 is 1, byte 10 is the enabled flag, and
    ''' bytes 11 to 26 hold the event name. Only this method also writes Res.ErrorString and
    ''' Res.Result on failure.
    ''' </summary>
    Private Sub CRSADC_Send_Events(ByRef ExitFlag As Boolean, ByRef Send_Scenes As SortedList, ByRef num_events As Integer, ByRef RemoteNodeID As Integer, ByRef Send_Events As SortedList, ByRef Res As ControllerFunction)
        Dim frame() As Byte
        Dim i As Integer
        Dim j As Integer
        Dim found_scene As Boolean = False
        Dim evt As EvACT_ZWAVE = Nothing
        Dim z_Scene As clsZWScene = Nothing, tmp_Scene As clsZWScene = Nothing
        Try
            ' 27 bytes, indexes 0 to 26. Byte 8 is never assigned, so it stays 0 from allocation.
            frame = New Byte(26) {}
            Dim cnt As Integer = 0

            frame(0) = &H91 'Header for application data
            frame(1) = 0
            frame(2) = &H1A
            frame(3) = &H2  'Event frame
            ' num_events is ByRef, so the caller reads back how many event frames were
            ' acknowledged.
            num_events = 0 'It will be incremented as events are syncd

            For ev_index As Integer = 0 To Send_Events.Count - 1
                evt = Send_Events.GetByIndex(ev_index)
                found_scene = False
                If evt Is Nothing Then Continue For
                Dim w As Integer

                'Check to see if the event references a scene
                If evt.ZA_subtype = ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Scene_On Then
                    ' Turning Nothing into "" lets the Trim calls below run on every Scene On
                    ' event.
                    If evt.ZA_string Is Nothing Then evt.ZA_string = ""
                    If evt.ZA_string.Trim() <> "" Then
                        'See if the scene is in the list of scenes to be replicated
                        'find the scene
                        found_scene = False
                        tmp_Scene = Nothing
                        ' Scenes are matched by trimmed name in Send_Scenes order, and the first
                        ' scene with an equal name wins. Scenes with empty names are never
                        ' matched.
                        If Send_Scenes.Count > 0 Then
                            For i = 0 To Send_Scenes.Count - 1
                                z_Scene = Send_Scenes.GetByIndex(i)
                                If z_Scene IsNot Nothing Then
                                    If String.IsNullOrEmpty(z_Scene.SceneName) = False Then
                                        If evt.ZA_string.Trim() = z_Scene.SceneName.Trim() Then
                                            found_scene = True
                                            tmp_Scene = z_Scene
                                            Exit For
                                        End If
                                    End If
                                End If
                            Next
                        End If

                        If found_scene = True And tmp_Scene IsNot Nothing Then
                            'If tmp_Scene is not on the controller (that is if .InController is false), then skip this Event
                            If tmp_Scene.InController = True And (tmp_Scene.AspireScene > 0 And tmp_Scene.AspireScene < 256) Then
                                found_scene = True
                            Else
                                found_scene = False
                            End If
                        End If
                    End If
                End If

                ' tmp_Scene is set only inside the Scene On branch. found_scene stays False for
                ' every other path, so these two tests together skip each event without a usable
                ' scene.
                If found_scene = False Then Continue For
                If tmp_Scene Is Nothing Then Continue For

                'Skip events not referencing a scene
                'Loop through the scene list to find the ref of this scene, once it's found
                'send the frame with it's UI index
                Dim temp_scene2 As clsZWScene = Nothing
                ' The matched scene's position in Send_Scenes becomes the SceneUI index in byte 5.
                ' This is the same position k that CRSADC_Send_Scenes writes into byte 4 of that
                ' scene's own frame.
                For i = 0 To Send_Scenes.Count - 1
                    z_Scene = Send_Scenes.GetByIndex(i)
                    If z_Scene Is Nothing Then
                        Continue For
                    End If
                    temp_scene2 = z_Scene
                    If temp_scene2 Is Nothing Then
                        Continue For
                    End If
                    If tmp_Scene.Equals(temp_scene2) = True Then
                        ' cnt is incremented before the send, so byte 4 is 0 for the first event
                        ' frame, 1 for the next, and so on.
                        frame(4) = cnt
                        cnt = cnt + 1
                        frame(5) = i

                        frame(6) = w >> 8
                        frame(7) = w And &HFF

                        'This is a placeholder for the Z-Wave Event Type. It is 
                        'set for a "1" to indicate that this is a user configured event
                        'which is what an HS event is.
                        frame(9) = Convert.ToByte(1)

                        ' Byte 10 is 1 when hs.EventEnabled reports the event enabled, and 0
                        ' otherwise.
                        If hs.EventEnabled(evt.evRef) = True Then
                            frame(10) = 1
                        Else
                            frame(10) = 0
                        End If

                        ' The name is cut to 16 characters. Bytes 11 to 26 are cleared first so a
                        ' shorter name does not inherit the previous name's tail.
                        Dim name As String = hs.EventName(evt.evRef)
                        Dim count As Integer = name.Length
                        If count > 16 Then count = 16
                        For j = 0 To 15
                            frame(j + 11) = &H0
                        Next
                        For j = 0 To count - 1
                            frame(j + 11) = Asc(name.Substring(j, 1))
                        Next

                        Util.LogDebug("\/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ ")
                        Util.LogDebug("COOPER SEND: Sending EVENT message for " & name & " which references SceneUI Index of " & i.ToString())
                        Util.LogInfo(": TRANSFER-Event: " & name & ", Using Scene: " & tmp_Scene.SceneName & ", EventUI index=" & frame(4).ToString() & ", SceneUI index=" & frame(5).ToString(), Res)

                        Cooper_Ack_Count_Match()
                        ' The length 27 is the full frame, bytes 0 to 26.
                        If FUNC_ID_ZW_SEND_DATA_BooleanWait(RemoteNodeID, frame, 27, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_REPLICATION, False) = False Then
                            Util.LogError(": Sending replication data (event message) to remote", Res)
                            ' Besides the shared failure handling, the caller also gets the reason
                            ' in Res.ErrorString and Res.Result = False.
                            Res.ErrorString = "Sending replication data (event message) to remote"
                            Res.Result = False
                            Me.m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_APP_INFO_ERROR
                            Util.LogDebug("Reset Replication Flags Call 15")
                            Reset_Replication_Flags()
                            ExitFlag = True
                            Exit Sub
                        End If

                        If Not Cooper_Ack_or_Sleep(Res.APITarget) Then
                            Util.LogError(": (ACK) Sending replication data (event message) to remote", Res)
                            Res.ErrorString = "Sending replication data (event message) to remote"
                            Res.Result = False
                            Me.m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_APP_INFO_ERROR
                            Util.LogDebug("Reset Replication Flags Call 15B")
                            Reset_Replication_Flags()
                            ExitFlag = True
                            Exit Sub
                        End If
                        num_events = num_events + 1
                        ' The test comes after the increment, so the 33rd acknowledged event makes
                        ' num_events 33 and ends the method. At most 33 event frames are sent.
                        If num_events > 32 Then
                            Exit Sub
                        End If
                        ' Only one frame is sent per event, for the first matching position.
                        Exit For
                    End If
                Next
            Next
        Catch ex As Exception
            Util.LogWarning("Error sending application data to remote control(CRSADC_Send_Events=" & Util.Erl().ToString() & "): " & ex.Message)
            Res.ErrorString = "Error sending application data to remote control(CRSADC_Send_Events=" & Util.Erl().ToString() & "): " & ex.Message
            Res.Result = False
            Me.m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_APP_INFO_ERROR
            Reset_Replication_Flags()
            ExitFlag = True
        End Try
    End Sub

    ''' <summary>
    ''' For each scene in Send_Scenes, sends one &amp;H04 frame for each scene-data entry whose
    ''' dvRef appears in Device_Refs. At most the first 32 entries of a scene are considered. Byte 4
    ''' is the scene's position in Send_Scenes, byte 5 is the device's position in Device_Refs, and
    ''' bytes 6 to 9 carry thermostat settings or a level.
    ''' </summary>
    Private Sub CRSADC_Send_Scene_Devices(ByRef ExitFlag As Boolean, ByRef Send_Scenes As SortedList, ByRef num_scenes As Integer, ByRef RemoteNodeID As Integer, ByRef Device_Refs() As Integer, ByRef Res As ControllerFunction)
        Dim frame() As Byte
        Dim z_Scene As clsZWScene = Nothing
        Dim cur_Scene As clsZWScene = Nothing
        Dim z_DevData As clsZWSceneData = Nothing
        Dim i As Integer
        Dim j As Integer
        Dim device As clsZWaveDevice = Nothing
        Dim dev_name As String = ""

        ' 10 bytes, indexes 0 to 9, built once outside the Try. Bytes 4 to 9 are all rewritten
        ' before each send.
        frame = New Byte(9) {}

        frame(0) = &H91 'Header for application data
        frame(1) = 0
        frame(2) = &H1A
        frame(3) = &H4  '"Scene Device" frame

        Try

            'This loop goes through all the scenes sent
            For i = 0 To Send_Scenes.Count - 1
                z_Scene = Send_Scenes.GetByIndex(i)
                If z_Scene Is Nothing Then
                    Continue For
                End If
                cur_Scene = z_Scene
                If cur_Scene Is Nothing Then
                    Continue For
                End If


                If cur_Scene.AllSceneData_Array Is Nothing Then Continue For
                If cur_Scene.AllSceneData_Array.Length < 1 Then Continue For
                ' count is the last index, capped at 31. For example, 40 entries give indexes 0 to
                ' 31 (32 entries), and 5 entries give 0 to 4.
                Dim count As Integer = cur_Scene.AllSceneData_Array.Length - 1
                If count > 31 Then count = 31
                For k As Integer = 0 To count
                    z_DevData = cur_Scene.AllSceneData_Array(k)
                    If z_DevData Is Nothing Then Continue For

                    'Get the matching device ref
                    For j = 0 To Device_Refs.Length - 1
                        If Device_Refs(j) = z_DevData.dvRef Then
                            frame(4) = i
                            frame(5) = j

                            If z_DevData.ThermScene IsNot Nothing Then
                                ' A defined fan mode goes into the high nibble. For example,
                                ' ThermFanMode 2 gives &H20. An undefined value gives &H80
                                ' instead.
                                If [Enum].IsDefined(GetType(ZW_ConstantsEnums.ZW_Therm_Fan_Modes), z_DevData.ThermScene.ThermFanMode) Then
                                    frame(6) = CByte(CInt(z_DevData.ThermScene.ThermFanMode) And &HF) << 4
                                Else
                                    frame(6) = &H80
                                End If
                                ' Setting the low nibble to F and then masking with (mode Or &HF0)
                                ' leaves the high nibble alone and puts the mode in the low
                                ' nibble. For example, fan 2 and mode 1 give &H2F And &HF1 = &H21.
                                ' An undefined mode keeps F, as in &H2F; both undefined give &H8F.
                                frame(6) = frame(6) Or &HF
                                If [Enum].IsDefined(GetType(ZW_ConstantsEnums.ZW_Therm_Modes), z_DevData.ThermScene.ThermMode) Then
                                    frame(6) = frame(6) And CByte(CInt(z_DevData.ThermScene.ThermMode) Or &HF0)
                                Else
                                    frame(6) = frame(6) Or &HF
                                End If

                                ' ThermScale True sends &H28 in byte 7, and False sends &H20.
                                If z_DevData.ThermScene.ThermScale Then
                                    frame(7) = &H28
                                Else
                                    frame(7) = &H20
                                End If

                                ' The setpoint is split high byte first. For example, 720 (&H02D0)
                                ' gives byte 8 = 2 and byte 9 = &HD0.
                                frame(8) = z_DevData.ThermScene.ThermSetpoint >> 8
                                frame(9) = z_DevData.ThermScene.ThermSetpoint And &HFF
                            Else

                                ' Entries without thermostat settings send zeros in bytes 6 and 7
                                ' and the level split high and low. For example, Level 99 gives 0
                                ' and 99.
                                Dim val As Integer = z_DevData.Level
                                frame(6) = &H0
                                frame(7) = &H0
                                frame(8) = val >> 8
                                frame(9) = val And &HFF
                            End If

                            device = Nothing
                            ' The device is looked up only for the log line. A failed or empty
                            ' lookup falls back to "Ref=" plus the dvRef.
                            Try
                                device = DM.Device_Get(z_DevData.dvRef)
                            Catch ex As Exception
                                device = Nothing
                            End Try

                            If device IsNot Nothing Then
                                dev_name = Util.DeviceName(device)
                            Else
                                dev_name = "Ref=" & z_DevData.dvRef.ToString()
                            End If

                            Util.LogInfo(": TRANSFER-Scene Device for Scene: " & cur_Scene.SceneName & ", Device: " & dev_name & ", DeviceUI index=" & frame(5).ToString() & ", SceneUI index=" & frame(4).ToString(), Res)

                            Util.LogDebug("\/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ ")
                            Util.LogDebug("COOPER SEND: Sending SCENE DEVICE message for " & cur_Scene.SceneName.Trim() & " node " & z_DevData.NodeID.ToString() & " (DVRef=" & z_DevData.dvRef.ToString() & ") Device Index=" & j.ToString() & ", SceneUI Index=" & i.ToString())

                            Cooper_Ack_Count_Match()
                            ' The length 10 is the full frame, bytes 0 to 9. On failure, no
                            ' further scene devices are sent for any scene.
                            If FUNC_ID_ZW_SEND_DATA_BooleanWait(RemoteNodeID, frame, 10, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_REPLICATION, False) = False Then
                                Util.LogError("Sending replication data (scene device message) to remote")
                                Me.m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_APP_INFO_ERROR
                                Util.LogDebug("Reset Replication Flags Call 16")
                                Reset_Replication_Flags()
                                ExitFlag = True
                                Exit Sub
                            End If

                            If Not Cooper_Ack_or_Sleep(Res.APITarget) Then
                                Util.LogError(": (ACK) Sending replication data (scene device message) to remote", Res)
                                Me.m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_APP_INFO_ERROR
                                Util.LogDebug("Reset Replication Flags Call 16B")
                                Reset_Replication_Flags()
                                ExitFlag = True
                                Exit Sub
                            End If
                            ' Only one frame is sent per scene-data entry, even if its dvRef
                            ' appears more than once in Device_Refs.
                            Exit For
                        End If
                    Next
                Next

            Next


        Catch ex As Exception
            Util.LogWarning("Error sending application data to remote control(CRSADC_Send_Scene_Devices=" & Util.Erl().ToString() & "): " & ex.Message)
            Me.m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_APP_INFO_ERROR
            Reset_Replication_Flags()
            ExitFlag = True
        End Try
    End Sub

    ''' <summary>
    ''' Sends one &amp;H03 frame per non-Nothing entry in Send_Scenes. Byte 4 is the entry's
    ''' position, byte 5 is AspireScene, byte 6 is 0, and bytes 7 to 22 hold the trimmed name cut to
    ''' 16 characters. num_scenes returns the number acknowledged, and the loop stops after the
    ''' 64th.
    ''' </summary>
    Private Sub CRSADC_Send_Scenes(ByRef ExitFlag As Boolean, ByRef Send_Scenes As SortedList, ByRef num_scenes As Integer, ByRef RemoteNodeID As Integer, ByRef Res As ControllerFunction)
        Dim frame() As Byte
        Dim Dest_Scene As New SortedList 'This all-scene list contains the final list of scenes sent to the remote control
        Dim z_Scene As clsZWScene = Nothing
        Dim cur_Scene As clsZWScene = Nothing
        Dim temp_name As String
        Dim name_len As Integer

        ' 23 bytes, indexes 0 to 22. Bytes 4 to 22 are rewritten for each scene.
        frame = New Byte(22) {}
        frame(0) = &H91 'Header for application data
        frame(1) = 0
        frame(2) = &H1A
        frame(3) = &H3  'Scene frame
        Try
            num_scenes = 0
            For k As Integer = 0 To Send_Scenes.Count - 1
                z_Scene = Send_Scenes.GetByIndex(k)
                If z_Scene Is Nothing Then
                    Continue For
                End If
                cur_Scene = z_Scene
                If cur_Scene Is Nothing Then
                    Try
                        Send_Scenes.RemoveAt(k)
                    Catch ex As Exception

                    End Try
                    Continue For
                End If
                ' k is the position in the full list, including any skipped Nothing entries. That
                ' keeps it equal to the scene index that event and scene-device frames derive from
                ' the same Send_Scenes.
                frame(4) = k 'Index value pointing to scene list (N). If two plugins have the same number of scenes, then 
                'All the values will match.
                frame(5) = cur_Scene.AspireScene 'Index value by Aspire
                frame(6) = &H0
                ' An empty name is replaced on the scene object itself, so the logs below and any
                ' later reader of SceneName see "(Unknown)".
                If String.IsNullOrEmpty(cur_Scene.SceneName) Then cur_Scene.SceneName = "(Unknown)"
                temp_name = cur_Scene.SceneName.Trim()
                name_len = temp_name.Length
                If name_len > 16 Then name_len = 16
                ' Bytes 7 to 22 are cleared before the name is copied, for the same reused-frame
                ' reason as the other name fields.
                For j As Integer = 0 To 15
                    frame(j + 7) = &H0
                Next
                For j As Integer = 0 To name_len - 1
                    frame(j + 7) = Asc(temp_name.Substring(j, 1))
                Next
                Util.LogDebug("\/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ ")
                Util.LogDebug("COOPER SEND: Sending SCENE message " & cur_Scene.SceneName.Trim() & " at SceneUI index=" & k.ToString())
                Util.LogInfo(": TRANSFER-Sending Scene: " & cur_Scene.SceneName & ", SceneUI index=" & k.ToString(), Res)


                Cooper_Ack_Count_Match()
                ' The length 23 is the full frame. A failure stops the remaining scenes and sets
                ' ExitFlag for the caller.
                If FUNC_ID_ZW_SEND_DATA_BooleanWait(RemoteNodeID, frame, 23, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_REPLICATION, False) = False Then
                    Util.LogError("Sending replication data (scene message) to remote")
                    Me.m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_APP_INFO_ERROR
                    Util.LogDebug("Reset Replication Flags Call 17")
                    Reset_Replication_Flags()
                    ExitFlag = True
                    Exit Sub
                End If

                If Not Cooper_Ack_or_Sleep(Res.APITarget) Then
                    Util.LogError(": (ACK) Sending replication data (scene message) to remote", Res)
                    Me.m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_APP_INFO_ERROR
                    Util.LogDebug("Reset Replication Flags Call 17B")
                    Reset_Replication_Flags()
                    ExitFlag = True
                    Exit Sub
                End If

                Try
                    ' Keys are built from k, which is unique per pass, so an Add failure is
                    ' ignored rather than ending the send.
                    Dest_Scene.Add("K" & k.ToString(), cur_Scene)
                Catch ex As Exception
                End Try

                num_scenes = num_scenes + 1
                ' The count is tested after it is raised, so the 64th acknowledged scene gives 64
                ' > 63 and ends the loop. No more than 64 scene frames are sent.
                If num_scenes > 63 Then
                    Exit For
                End If
            Next
        Catch ex As Exception
            Util.LogWarning("Error sending application data to remote control(CRSADC_Send_Scenes=" & Util.Erl().ToString() & "): " & ex.Message)
            Me.m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_APP_INFO_ERROR
            Reset_Replication_Flags()
            ExitFlag = True
        End Try
    End Sub

End Class

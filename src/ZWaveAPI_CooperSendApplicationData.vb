' Sends a handheld remote its application data (devices, scenes, events, location names and
' thermostats) at the end of controller replication. Cooper_Remote_SendApplicationData waits up to
' 15 seconds for sync messages and uses their arrival to choose between two protocol variants. It
' then hands off to Cooper_Remote_SendApplicationData_Continue, which runs the CRSADC_ stages in a
' fixed order and finishes with an END message. Results go back through the ControllerFunction's
' Status, ErrorString and Result, and through m_replicationStatus followed by
' Reset_Replication_Flags. Pairs of count and prior fields let the pollers spot new sync or ack
' messages by comparing against a saved baseline. Cooper_Remote_GetThermObjects_For_Sending fills
' CooperReplication_Thermostats, and it must run before Cooper_Remote_GetThermObjects_Capabilities
' can find anything.
Partial Friend Class ZWaveAPI

    ''' <summary>
    ''' Picks one location string for the device and trims it to at most 16 characters. With
    ''' bUseLocation2 and bLocationFirst both True it uses Location. With bUseLocation2 True and
    ''' bLocationFirst False it uses Location2. With bUseLocation2 False it always uses Location. A
    ''' missing device, a missing HSDV, a blank value or any exception gives an empty string.
    ''' Example: "  Living Room Upstairs " trims to 20 characters and is cut to "Living Room Upst".
    ''' </summary>
    Friend Function CooperLocationMatch(ByRef zd As clsZWaveDevice) As String
        'NOTE: Cooper divides the names into two parts.  
        Dim Loc1 As String = ""
        Dim Loc2 As String = ""
        If zd Is Nothing Then Return ""
        If zd.HSDV Is Nothing Then Return ""

        Try

            ' Both fields are read before the choice is made, so an exception while reading either
            ' one returns "", even when the other field would have been chosen.
            Loc1 = zd.HSDV.Location(Hs)
            Loc2 = zd.HSDV.Location2(Hs)

            If Loc1 Is Nothing Then Loc1 = ""
            If Loc2 Is Nothing Then Loc2 = ""

            ' Values that are only whitespace become "", so the later Trim = "" tests and the
            ' 16-character cut only ever see real text.
            If String.IsNullOrEmpty(Loc1.Trim) Then Loc1 = ""
            If String.IsNullOrEmpty(Loc2.Trim) Then Loc2 = ""

            If bUseLocation2 Then
                If bLocationFirst Then
                    If Loc1.Trim = "" Then
                        Return ""
                    Else
                        ' The cut is applied after trimming, so leading or trailing spaces never
                        ' use up part of the 16-character limit.
                        If Loc1.Trim.Length > 16 Then
                            Return Loc1.Trim.Substring(0, 16)
                        Else
                            Return Loc1.Trim
                        End If
                    End If
                Else
                    If Loc2.Trim = "" Then
                        Return ""
                    Else
                        If Loc2.Trim.Length > 16 Then
                            Return Loc2.Trim.Substring(0, 16)
                        Else
                            Return Loc2.Trim
                        End If
                    End If
                End If
            Else
                'if we are not using two locations, then the location is all in the first, ?even if the fcn was called with "location2" , just return the location and be done with it
                If Loc1.Trim = "" Then
                    Return ""
                Else
                    If Loc1.Trim.Length > 16 Then
                        Return Loc1.Trim.Substring(0, 16)
                    Else
                        Return Loc1.Trim
                    End If
                End If
            End If
        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Finds the thermostat whose root node ID equals NodeID in CooperReplication_Thermostats and
    ''' passes its capability bytes back through the three ByRef arrays. If there is no network, no
    ''' list, an empty list or no matching node, all three outputs are set to Nothing.
    ''' </summary>
    Friend Sub Cooper_Remote_GetThermObjects_Capabilities(ByVal NodeID As Byte, ByRef ModeCaps() As Byte, ByRef FanModeCaps() As Byte, ByRef SetpointCaps() As Byte)

        Dim ErrorBox As Boolean = False
        Dim theNetwork As clsZWNetwork_V3dot0 = Nothing
        Try
            theNetwork = MyNetwork()

            '0.3)  If it's a cooper thermostat, then..
            If theNetwork Is Nothing Then
                ErrorBox = True
            ElseIf CooperReplication_Thermostats Is Nothing Then
                ErrorBox = True
            ElseIf CooperReplication_Thermostats.Count < 1 Then
                ErrorBox = True
            End If
            If ErrorBox Then
                ModeCaps = Nothing
                FanModeCaps = Nothing
                SetpointCaps = Nothing
                Exit Sub
            End If

            Dim ThermObject As Cooper_Therm_Obj = Nothing
            '0.4)  Get the "relavent zw command class" data (if it's a thermostat)
            '      NOTE: Some fields will be missing and probably wont be read in - not applicable to Cooper spec anyway.
            For Each ThermObject In CooperReplication_Thermostats
                ' Null entries are skipped. The first entry whose ZWNodeID matches wins, so any
                ' later duplicates for the same node are never reached.
                If ThermObject Is Nothing Then Continue For
                If ThermObject.ZWNodeID = NodeID Then
                    ' These assignments hand over the stored array references. A caller that
                    ' changes the returned arrays therefore changes the arrays held in the
                    ' thermostat object.
                    ModeCaps = ThermObject.Modes
                    FanModeCaps = ThermObject.FanModes
                    ' Only the first set point's support bytes are returned. When SetPoints is
                    ' Nothing or empty, SetpointCaps keeps whatever value the caller passed in.
                    If ThermObject.SetPoints IsNot Nothing Then
                        If ThermObject.SetPoints.Length > 0 Then
                            SetpointCaps = ThermObject.SetPoints(0).SetPointSupport
                        End If
                    End If
                    Exit Sub
                End If
            Next
            ' Reached only when no entry matched NodeID.
            ModeCaps = Nothing
            FanModeCaps = Nothing
            SetpointCaps = Nothing
        Catch ex As Exception
            ' After an exception the outputs keep whatever had been assigned before the failure;
            ' they are not reset to Nothing.
            LogError(": Exception in GetThermObjects for MFG: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds CooperReplication_Thermostats from the network's device list. It creates one
    ''' Cooper_Therm_Obj for each node that has a non-parent child device with a thermostat command
    ''' class and associated devices, and fills it from those associated devices. If MyNetwork()
    ''' returns Nothing the list is left as it was. Otherwise the list is cleared first, so repeated
    ''' calls replace the contents rather than append, and an empty device list leaves it empty.
    ''' </summary>
    Friend Sub Cooper_Remote_GetThermObjects_For_Sending()

        If MyNetwork() Is Nothing Then Exit Sub
        If CooperReplication_Thermostats Is Nothing Then
            CooperReplication_Thermostats = New Generic.List(Of Cooper_Therm_Obj)
        Else
            CooperReplication_Thermostats.Clear()
        End If

        Dim ThermObject As Cooper_Therm_Obj = Nothing
        Dim ValidObjectFound As Boolean = False
        Dim currDev As clsZWaveDevice = Nothing
        Dim AssocDevices() As clsZWaveDevice = Nothing
        Dim myDevices As Generic.List(Of clsZWaveDevice) = Nothing
        ' Holds the home-ID-and-node keys already turned into objects, so each node yields at most
        ' one thermostat object even when several of its child devices carry thermostat classes.
        Dim ThermNodesDone As New SortedList
        Dim Key As String = ""
        Dim Index As Integer = 0

        Try
            '0.1)  Get all devices in the network
            myDevices = MyNetwork.MyDevices
            If myDevices Is Nothing Then Exit Sub
            If myDevices.Count < 1 Then Exit Sub

            For Each currDev In myDevices
                If currDev Is Nothing Then Continue For
                'check if already present
                Key = currDev.ZWData.HomeID & "_" & currDev.Node_ID.ToString  'This is a Z-Flash key.  Map the MFG back to ZWLib.
                ' The key is only recorded after an object is built. A node whose child is skipped
                ' further down is therefore checked again for each of its other children.
                If ThermNodesDone.ContainsKey(Key) Then Continue For

                ' Parent devices are skipped; only a child device's command class decides whether
                ' the node counts as a thermostat.
                If currDev.PARENT Then Continue For

                ValidObjectFound = False
                ' Any of the six listed thermostat classes qualifies the node. Fan state,
                ' operating state and setback only qualify it; the loop below does not read them.
                Select Case currDev.ZWData.CommandClass
                    Case Zensys.ZWave.CommandClasses.Types.ThermostatFanModeV3
                        ValidObjectFound = True
                    Case Zensys.ZWave.CommandClasses.Types.ThermostatFanState
                        ValidObjectFound = True
                    Case Zensys.ZWave.CommandClasses.Types.ThermostatModeV2
                        ValidObjectFound = True
                    Case Zensys.ZWave.CommandClasses.Types.ThermostatOperatingState
                        ValidObjectFound = True
                    Case Zensys.ZWave.CommandClasses.Types.ThermostatSetback
                        ValidObjectFound = True
                    Case Zensys.ZWave.CommandClasses.Types.ThermostatSetpointV2
                        ValidObjectFound = True
                End Select
                If ValidObjectFound = False Then Continue For

                ' The associated devices looked up from this child's node ID and its parent supply
                ' the per-feature data. If none are found, the node is skipped without an object.
                AssocDevices = Find_Associated_Devices_Device(currDev.Node_ID, currDev.GetParent)

                If AssocDevices Is Nothing Then Continue For
                If AssocDevices.Length < 1 Then Continue For
                ThermObject = New Cooper_Therm_Obj
                ' Home ID and node ID come from ZWRoot rather than from the child. That root node
                ' ID is what Cooper_Remote_GetThermObjects_Capabilities later matches against.
                ThermObject.HomeIDRaw = currDev.ZWRoot.HomeIDRaw
                ThermObject.ZWNodeID = currDev.ZWRoot.NodeID

                For Each x In AssocDevices
                    If x Is Nothing Then Continue For
                    If x.PARENT Then Continue For
                    Select Case x.ZWData.CommandClass
                        Case Zensys.ZWave.CommandClasses.Types.ThermostatFanModeV3
                            ThermObject.devFanMode = x.dvRef
                            ' Support bytes that are missing or shorter than three are treated as
                            ' absent. When the first byte is &H44, the first two bytes are
                            ' dropped: a 5-byte array {&H44, b1, m1, m2, m3} becomes {m1, m2, m3}.
                            ' TempByte2 is declared with upper bound Length - 3, so it holds
                            ' Length - 2 elements.
                            If x.ZWData.Support_Byte Is Nothing Then
                                ThermObject.FanModes = Nothing
                            ElseIf x.ZWData.Support_Byte.Length < 3 Then
                                ThermObject.FanModes = Nothing
                            Else
                                Dim TempByte() As Byte = x.ZWData.Support_Byte
                                If TempByte(0) = &H44 Then
                                    Dim TempByte2(TempByte.Length - 3) As Byte
                                    Array.Copy(TempByte, 2, TempByte2, 0, TempByte2.Length)
                                    ThermObject.FanModes = TempByte2
                                Else    'if this is "most recent" it's the full return, else, it resulted from a GET and has the cccs_type data stripped off
                                    ThermObject.FanModes = TempByte
                                End If
                            End If
                        Case Zensys.ZWave.CommandClasses.Types.ThermostatModeV2
                            ThermObject.devMode = x.dvRef
                            ' Same absent-or-short rule and two-byte strip as the fan mode case,
                            ' triggered here by a first byte of &H40.
                            If x.ZWData.Support_Byte Is Nothing Then
                                ThermObject.Modes = Nothing
                            ElseIf x.ZWData.Support_Byte.Length < 3 Then
                                ThermObject.Modes = Nothing
                            Else
                                Dim TempByte() As Byte = x.ZWData.Support_Byte
                                If TempByte(0) = &H40 Then
                                    Dim TempByte2(TempByte.Length - 3) As Byte
                                    Array.Copy(TempByte, 2, TempByte2, 0, TempByte2.Length)
                                    ThermObject.Modes = TempByte2
                                Else
                                    ThermObject.Modes = TempByte
                                End If
                            End If
                        Case Zensys.ZWave.CommandClasses.Types.ThermostatSetpointV2
                            ' Each set point child becomes its own CTO_SPInfo entry. It holds the
                            ' child's dvRef, its support bytes (stripped when the first byte is
                            ' &H43, same rule as above) and its ccs_Type as the set point type.
                            Dim NewSP_Info As New ZW_ConstantsEnums.CTO_SPInfo
                            NewSP_Info.devSetPoint = x.dvRef
                            If x.ZWData.Support_Byte Is Nothing Then
                                NewSP_Info.SetPointSupport = Nothing
                            ElseIf x.ZWData.Support_Byte.Length < 3 Then
                                NewSP_Info.SetPointSupport = Nothing
                            Else
                                Dim TempByte() As Byte = x.ZWData.Support_Byte
                                If TempByte(0) = &H43 Then
                                    Dim TempByte2(TempByte.Length - 3) As Byte
                                    Array.Copy(TempByte, 2, TempByte2, 0, TempByte2.Length)
                                    NewSP_Info.SetPointSupport = TempByte2
                                Else
                                    NewSP_Info.SetPointSupport = TempByte
                                End If
                            End If
                            NewSP_Info.SetPoint = x.ZWData.ccs_Type
                            ' SetPoints grows by one slot for each set point child. The first
                            ' ReDim makes one slot at index 0. With two entries already present,
                            ' Index becomes 2 and ReDim Preserve to upper bound 2 gives three
                            ' slots, so the new entry lands in the last one.
                            If ThermObject.SetPoints Is Nothing Then
                                ReDim ThermObject.SetPoints(0)
                                Index = 0
                            Else
                                Index = ThermObject.SetPoints.Length
                                ReDim Preserve ThermObject.SetPoints(ThermObject.SetPoints.Length)
                            End If
                            ThermObject.SetPoints(Index) = NewSP_Info
                        Case Else

                    End Select
                Next
                ' The object is added even when none of the associated devices had a handled
                ' class. In that case its Modes, FanModes and SetPoints keep their defaults.
                CooperReplication_Thermostats.Add(ThermObject)
                ' ContainsKey was checked above, so a duplicate key is not expected here. Any
                ' error from Add is swallowed so the remaining devices are still scanned.
                Try
                    ThermNodesDone.Add(Key, ThermObject)
                Catch ex As Exception

                End Try
            Next

        Catch ex As Exception
            ' An exception stops the scan, but objects added before it stay in
            ' CooperReplication_Thermostats.
            LogError("Exception in Cooper GetThermObjects: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Sends a fixed six-byte acknowledgement to the remote and retries once if the first attempt
    ''' fails. If both attempts fail, it logs the failure and sets m_replicationStatus to
    ''' REPLICATION_APP_INFO_ERROR; the caller is not told in any other way. An invalid node exits
    ''' without sending anything.
    ''' </summary>
    Private Sub Cooper_Remote_Send_Ack(ByVal TheNode As Byte)
        Dim SendBytes(5) As Byte
        If InvalidNode(TheNode) Then
            LogDebug("Cooper Send Ack: EXITING - Error, No destination node!")
            Exit Sub
        End If
        LogDebug("--------------> Sending COOPER ACK")

        'sample message is: 
        SendBytes(0) = &H91
        SendBytes(1) = &H0
        SendBytes(2) = &H1A
        ' The fourth and fifth bytes match the SyncPacket and EndPacket values that
        ' Cooper_Remote_SendApplicationData_Continue uses for protocol 1.1.3 or newer.
        SendBytes(3) = &HA9
        SendBytes(4) = &HC5
        SendBytes(5) = &H2
        If Not FUNC_ID_ZW_SEND_DATA_BooleanWait(TheNode, SendBytes, SendBytes.Length, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_REPLICATION, True) Then
            If Not FUNC_ID_ZW_SEND_DATA_BooleanWait(TheNode, SendBytes, SendBytes.Length, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_REPLICATION, True) Then
                LogDebug("ERROR Sending ACK message to Cooper remote")
                LogError("Sending ACK message to Cooper remote")
                m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_APP_INFO_ERROR
            End If
        End If
    End Sub
    ''' <summary>
    ''' Sends a fixed four-byte query in a single attempt. A failed send is only logged, and node 0
    ''' is ignored without any log entry.
    ''' </summary>
    Friend Sub Cooper_Remote_Send_Query_Location_and_Thermostat(ByVal TheNode As Byte)
        Dim SendBytes(3) As Byte
        If TheNode = 0 Then Exit Sub
        'sample message is: 
        SendBytes(0) = &H91
        SendBytes(1) = &H0
        SendBytes(2) = &H1A
        SendBytes(3) = &H5
        If Not FUNC_ID_ZW_SEND_DATA_BooleanWait(TheNode, SendBytes, SendBytes.Length, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_REPLICATION, False) Then
            LogError("Sending Sync message to Cooper remote")
        End If
    End Sub
    ''' <summary>
    ''' Paces the transfer according to the detected protocol. For 1.1.2 or older it simply waits
    ''' 150 ms and returns True. For any other version it polls every 50 ms for about 5 seconds
    ''' until a new ack is counted. The version and the gZWave check come from the API argument,
    ''' while the ack counters are read on this instance.
    ''' </summary>
    Friend Function Cooper_Ack_or_Sleep(ByRef API As ZWaveAPI) As Boolean

        If API Is Nothing Then Return False
        If API.gZWave Is Nothing Then Return False

        Select Case API.CooperReplication_ProtocolVer
            Case ZW_ConstantsEnums.CooperReplication_VersionEnum.z_1_1_2_or_Less
                LogDebug("Cooper Application Data Exchange: Waiting 150ms")
                DoWait(150)
                Return True
            Case Else
                LogDebug("Cooper Application Data Exchange: Waiting for Ack...")
                Dim TimerX As New Stopwatch
                TimerX.Start()
                Do
                    If Cooper_Ack_Received() = True Then
                        ' Moving the ack baseline up to the current count means the next call
                        ' waits for a fresh ack rather than reusing this one.
                        Cooper_Ack_Count_Match()
                        LogDebug("Cooper Application Data Exchange: Ack RECEIVED")
                        Return True
                    End If
                    ' The timeout returns False and leaves the baseline unchanged, so an ack that
                    ' arrives late is still seen by the next call.
                    If TimerX.Elapsed.TotalSeconds > 5 Then
                        LogDebug("Cooper Application Data Exchange: ERROR - ACK NOT RECEIVED BEFORE TIMEOUT.")
                        Return False
                    End If
                    DoWait(50)
                Loop
        End Select

    End Function
    ''' <summary>
    ''' True when more syncs have been counted than the saved baseline. Nothing in this file
    ''' increases CooperReplication_Sync_Count. Example: with count 3 and prior 2 it returns True.
    ''' After Cooper_Sync_Count_Match, prior becomes 3 and it returns False until the count reaches
    ''' 4.
    ''' </summary>
    Friend Function Cooper_Sync_Received() As Boolean
        If (CooperReplication_Sync_Count > CooperReplication_Sync_Prior) Then Return True
        Return False
    End Function
    ''' <summary>
    ''' Same test for acks against CooperReplication_Ack_Prior; Cooper_Ack_or_Sleep polls it between
    ''' sends.
    ''' </summary>
    Friend Function Cooper_Ack_Received() As Boolean
        If (CooperReplication_Ack_Count > CooperReplication_Ack_Prior) Then Return True
        Return False
    End Function
    ''' <summary>
    ''' Sets the baseline to the current count, so only syncs counted after this call look new.
    ''' </summary>
    Friend Sub Cooper_Sync_Count_Match()
        CooperReplication_Sync_Prior = CooperReplication_Sync_Count
    End Sub
    ''' <summary>
    ''' Sets the ack baseline to the current count. This is done after each received ack and just
    ''' before the END message.
    ''' </summary>
    Friend Sub Cooper_Ack_Count_Match()
        CooperReplication_Ack_Prior = CooperReplication_Ack_Count
    End Sub
    ''' <summary>
    ''' Entry point at the end of replication. It checks the request and the target node, waits for
    ''' sync messages to decide the protocol version, then calls
    ''' Cooper_Remote_SendApplicationData_Continue. If the wait fails it fills Res, sets the error
    ''' status and resets the replication flags.
    ''' </summary>
    Friend Sub Cooper_Remote_SendApplicationData(ByRef Res As ControllerFunction, ByVal TheNode As Byte)
        'Cooper Remote Control doesn't support ZW_REPLICATION_SEND_DATA.  Instead, we send syncs/syncs/acks instead
        'Replication Done Function will check if Cooper is true, and call this fcn instead.

        LogDebug("PROCEDURE: SendApplicationData - START")

        If Res Is Nothing Then Exit Sub
        If Res.APITarget Is Nothing Then Exit Sub

        Dim sb As New Text.StringBuilder

        '1)  If not cooper mode, exit
        If Res.CooperController = False Then
            ' When the request is not for this remote type, replication is marked complete rather
            ' than failed, so the overall replication still finishes normally.
            LogDebug("Cooper Application Data Exchange is not enabled - exiting(1).")
            m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_APP_INFO_COMPLETE
            Exit Sub
        End If

        '2)  Confirm that the node is valid
        If InvalidNode(TheNode) Then
            m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_ERROR
            ' Res was already checked above, so this branch always runs: the error is logged and
            ' the sub exits.
            If Res IsNot Nothing Then
                LogError(": Cannot send Cooper data at the end of replication as the new node ID is invalid: " & TheNode.ToString, Res)
                Exit Sub
            End If
        End If

        '3)  Wait until we can confirm a Cooper receival of data 
        '                this will ensure that: a) we can proceed, and b) in the later versions - we will know when to begin sending.
        Res.Status.Add("Waiting for the Cooper remote to acknowledge communication...")
        ' Resetting the version to unknown before waiting keeps a version from an earlier run from
        ' carrying over.
        CooperReplication_ProtocolVer = ZW_ConstantsEnums.CooperReplication_VersionEnum.z0_Unknown
        Dim LoopSuccess As Boolean = False
        Dim TimerX As New Stopwatch
        TimerX.Start()

        Do
            ' Each new sync marks the remote as 1.1.3 or newer and moves the baseline up. The wait
            ' ends only once the cumulative sync count exceeds one, and this count is not reset
            ' here. Example: a first sync at count 1 keeps waiting; a second at count 2 ends the
            ' loop.
            If Cooper_Sync_Received() = True Then
                CooperReplication_ProtocolVer = ZW_ConstantsEnums.CooperReplication_VersionEnum.z_1_1_3_or_More
                Cooper_Sync_Count_Match()
                If CooperReplication_Sync_Count > 1 Then
                    LoopSuccess = True
                    Exit Do
                End If
            End If

            ' After 15 seconds without that second sync, the remote is taken to be 1.1.2 or older
            ' and sending still goes ahead. This overwrites a 1.1.3 setting made by a single
            ' earlier sync.
            If TimerX.Elapsed.TotalSeconds > 15 Then
                CooperReplication_ProtocolVer = ZW_ConstantsEnums.CooperReplication_VersionEnum.z_1_1_2_or_Less
                LoopSuccess = True
                Exit Do
            End If

            ' 100 ms between polls, so the 15-second window allows about 150 checks.
            DoWait(100)
        Loop
        TimerX.Stop()
        If LoopSuccess Then
            LogDebug("OK to send application data to the Cooper remote.  Protocol=" & CooperReplication_ProtocolVer.ToString)
            Dim ProtocolString As String = ""
            Select Case CooperReplication_ProtocolVer
                Case ZW_ConstantsEnums.CooperReplication_VersionEnum.z_1_1_2_or_Less
                    ProtocolString = "Version 1.1.2 or Older"
                Case ZW_ConstantsEnums.CooperReplication_VersionEnum.z_1_1_3_or_More
                    ProtocolString = "Version 1.1.3 or Newer"
                Case Else
                    ProtocolString = Web_UI_Util.HTML_StartFont("#FF0000") & "Version UNKNOWN</font>"
            End Select
            Res.Status.Add("The Cooper remote acknowledged communications - " & ProtocolString)
            ' Res is passed on, so the status lines added by the later stages follow on from this
            ' one.
            Cooper_Remote_SendApplicationData_Continue(Res, TheNode)
        Else
            Res.Status.Add("The Cooper remote FAILED to acknowledge communications or there was an unexpected result - data NOT sent.")
            Res.ErrorString = "The Cooper remote FAILED to acknowledge communications or there was an unexpected result - data NOT sent."
            Res.Result = False
            LogWarning("Application Data was not sent to the Cooper Handheld Controller")
            LogDebug("Application Data was not sent to the Cooper Handheld Controller, Prior114=" & CooperReplication_ProtocolVer.ToString & ", Time=" & TimerX.Elapsed.TotalSeconds.ToString & "s, Sync Count=" & CooperReplication_Sync_Count.ToString)
            m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_APP_INFO_ERROR
            LogDebug("Reset Replication Flags Call 5")
            Reset_Replication_Flags()
        End If

    End Sub
    ''' <summary>
    ''' Runs the actual transfer. It picks the sync and end byte values for the detected version,
    ''' counts everything, then sends devices, scenes, scene devices, events, location names and
    ''' thermostats in that order, and ends with an END message. boolAbort is checked after each
    ''' stage, and the first stage that sets it ends the transfer. Those early exits fill Res but do
    ''' not change m_replicationStatus or call Reset_Replication_Flags here.
    ''' </summary>
    Friend Sub Cooper_Remote_SendApplicationData_Continue(ByRef Res As ControllerFunction, ByVal TheNode As Byte)
        Dim sb As New Text.StringBuilder
        If Res.CooperController = False Then
            LogDebug("Cooper Application Data Exchange is not enabled - exiting(2).")
            m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_APP_INFO_COMPLETE
            Exit Sub
        End If

        '2)  Confirm that the node is valid
        If InvalidNode(TheNode) Then Exit Sub
        Dim SyncPacket As Byte
        Dim EndPacket As Byte
        ' The two versions use different byte pairs: &HA5/&HC7 for 1.1.2 or older and &HA9/&HC5
        ' for 1.1.3 or newer. Both go to the counting stage and into the END message. A version
        ' still unknown here is an error and resets the flags.
        If Me.CooperReplication_ProtocolVer = ZW_ConstantsEnums.CooperReplication_VersionEnum.z_1_1_2_or_Less Then
            SyncPacket = &HA5
            EndPacket = &HC7
        ElseIf Me.CooperReplication_ProtocolVer = ZW_ConstantsEnums.CooperReplication_VersionEnum.z_1_1_3_or_More Then
            SyncPacket = &HA9
            EndPacket = &HC5
        Else
            LogDebug("SendApplicationData was called, but the protocol version has not been established.")
            m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_APP_INFO_ERROR
            LogDebug("Reset Replication Flags Call 20")
            Reset_Replication_Flags()
            Exit Sub
        End If

        '3)  Loop through all devices in the system, and for those that are flagged as "doreplicate" = TRUE
        Dim dictDeviceList As New SortedList          'Key=dev.dvref, Val=the device's "New" node id on the controller.  Once we have the devices and their new ID numbers (we have also stripped the proudct IDs for each device), then we send.
        Dim dictSceneList As New SortedList           'Key=device number        Val = Multiple Scene numbers - one per card ("Scene Value ID's": { M0x01_(SceneNumber)_(DeviceNumber) }
        Dim dictEventList As New SortedList           'Key=device number        Val = Multiple Event/Trigger numbers - one per card ("Scene Capability ID's": {N0x01_DeviceNumber)}
        Dim EventSceneDeviceList() As Integer = Nothing   'Holds the assh device valuesindex,  Ex: Cooper_k = 0, Item 0 = assoc device dvref
        Dim dictLocationList As New SortedList        'Key=string = location / Val = stringbuilder with the content (zone names) containing that location (with dev/scene ids)

        ' The counting stage fills these three totals, and the send stages read them.
        Dim Cooper_i1 As Integer = 0    'device count
        Dim Cooper_s1 As Integer = 0    'scene count
        Dim Cooper_e1 As Integer = 0    'event count

        Dim boolAbort As Boolean = False
        Try
            'NOTE:  Similarities in 1.1.2 and 1.1.3 are not noted - in case they choose to change things in the future.
            '3.0)  First, run through the entire LOOP set once, just for counting.  Then send the counts before the rest of the information
            '           Z-Flash's version arrays are all zero based, so all of these fcns are reading i to loop_i - 1

            Res.Status.Add("Cooper Application Data Exchange: Send - Counting items to be transmitted...")
            ' Must run first: it fills the device, scene and event dictionaries and the three
            ' counts that every later stage relies on. TheNode is passed in two argument
            ' positions.
            CRSADC_Count_Everything(boolAbort, TheNode, dictDeviceList, dictSceneList, dictEventList, Cooper_i1, Cooper_s1, Cooper_e1, _
                                    SyncPacket, EndPacket, Res, TheNode)

            'we need the device list as an array for sending the scene and event IDs's later.
            If boolAbort = True Then
                Res.Status.Add("Cooper Application Data Exchange: Send ABORTED Prematurely - Check the log for details.")
                Res.ErrorString = "Cooper Application Data Exchange: Send ABORTED Prematurely - Check the log for details."
                Res.Result = False
                Exit Sub
            End If

            '4)  System is Prepped.  Message the devices
            Res.Status.Add("Cooper Application Data Exchange: Send - Transmitting Node Information...")
            ' The device stage fills EventSceneDeviceList and dictLocationList, which the
            ' scene-device, location and thermostat stages read. It must therefore come before
            ' them.
            CRSADC_Send_Devices(boolAbort, TheNode, dictDeviceList, Cooper_i1, EventSceneDeviceList, dictLocationList, Res)

            If boolAbort = True Then
                Res.Status.Add("Cooper Application Data Exchange: Send ABORTED Prematurely - Check the log for details.")
                Res.ErrorString = "Cooper Application Data Exchange: Send ABORTED Prematurely - Check the log for details."
                Res.Result = False
                Exit Sub
            End If

            '4.1)  Send the Scene Info
            Res.Status.Add("Cooper Application Data Exchange: Send - Transmitting Scene Information...")
            CRSADC_Send_Scenes(boolAbort, dictSceneList, Cooper_s1, TheNode, Res)
            If boolAbort = True Then
                Res.Status.Add("Cooper Application Data Exchange: Send ABORTED Prematurely - Check the log for details.")
                Res.ErrorString = "Cooper Application Data Exchange: Send ABORTED Prematurely - Check the log for details."
                Res.Result = False
                Exit Sub
            End If


            '4.1.2)  Send the Scene - Device list   (no need to break up the scene info, as the above send scene info only sends enough info to trigger these messages to 
            Res.Status.Add("Cooper Application Data Exchange: Send - Transmitting Scene Device Information...")
            ' Reuses dictSceneList and the scene count from counting, together with the device
            ' array built by the device stage.
            CRSADC_Send_Scene_Devices(boolAbort, dictSceneList, Cooper_s1, TheNode, EventSceneDeviceList, Res)
            If boolAbort = True Then
                Res.Status.Add("Cooper Application Data Exchange: Send ABORTED Prematurely - Check the log for details.")
                Res.ErrorString = "Cooper Application Data Exchange: Send ABORTED Prematurely - Check the log for details."
                Res.Result = False
                Exit Sub
            End If

            '4.2)  Send the Event Info
            Res.Status.Add("Cooper Application Data Exchange: Send - Transmitting Event Information...")
            ' The event stage gets the scene dictionary as well as the event dictionary, and it
            ' uses the event count rather than the scene count.
            CRSADC_Send_Events(boolAbort, dictSceneList, Cooper_e1, TheNode, dictEventList, Res)
            If boolAbort = True Then
                Res.Status.Add("Cooper Application Data Exchange: Send ABORTED Prematurely - Check the log for details.")
                Res.ErrorString = "Cooper Application Data Exchange: Send ABORTED Prematurely - Check the log for details."
                Res.Result = False
                Exit Sub
            End If

            '4.2)  Send the Location Names data (note: vb script fcns referenced by .net name)
            Res.Status.Add("Cooper Application Data Exchange: Send - Transmitting Location Names...")
            CRSADC_Send_Locations(boolAbort, TheNode, dictLocationList, Res)
            If boolAbort = True Then
                Res.Status.Add("Cooper Application Data Exchange: Send ABORTED Prematurely - Check the log for details.")
                Res.ErrorString = "Cooper Application Data Exchange: Send ABORTED Prematurely - Check the log for details."
                Res.Result = False
                Exit Sub
            End If

            '4.4)  Send the Thermostat Info
            Res.Status.Add("Cooper Application Data Exchange: Send - Transmitting Thermostat Information (If Present)...")
            ' The thermostat stage also uses EventSceneDeviceList from the device stage.
            CRSADC_Send_Thermostats(boolAbort, TheNode, EventSceneDeviceList, Res)
            If boolAbort = True Then
                Res.Status.Add("Cooper Application Data Exchange: Send ABORTED Prematurely - Check the log for details.")
                Res.ErrorString = "Cooper Application Data Exchange: Send ABORTED Prematurely - Check the log for details."
                Res.Result = False
                Exit Sub
            End If
            ' A 300 ms pause after the last data stage, before the END message is built and sent.
            DoWait(300)

            '5)  All Done!
            Dim DoneBytes(5) As Byte
            ' DoneBytes has six elements, but only Length - 1 = 5 bytes are sent, so the sixth
            ' element, left at zero, is never transmitted. For 1.1.3 or newer the sent bytes are
            ' {&H91, &H00, &H1A, &HA9, &HC5}.
            DoneBytes(0) = &H91
            DoneBytes(1) = &H0
            DoneBytes(2) = &H1A
            DoneBytes(2 + 1) = SyncPacket
            DoneBytes(3 + 1) = EndPacket
            LogDebug("COOPER SEND: Sending FINAL (END) message.")
            Res.Status.Add("Cooper Application Data Exchange: Send - COMPLETE!")
            ' The ack baseline is set just before END, so any ack counted afterwards arrived after
            ' this point.
            Cooper_Ack_Count_Match()

            ' END is sent in a single attempt. A failure sets the error status, resets the flags
            ' and fills Res.
            If Not Me.FUNC_ID_ZW_SEND_DATA_BooleanWait(TheNode, DoneBytes, DoneBytes.Length - 1, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_REPLICATION, False) Then
                LogError("Sending final message to remote")
                m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_APP_INFO_ERROR
                LogDebug("Reset Replication Flags Call 14")
                Reset_Replication_Flags()
                Res.Status.Add("Cooper Application Data Exchange: Send ABORTED Prematurely on Transmission of END signal - Check the log for details.")
                Res.ErrorString = "Cooper Application Data Exchange: Send ABORTED Prematurely on Transmission of END signal - Check the log for details."
                Res.Result = False
                Exit Sub
            End If


            'We are Done with Replication Now.  Tell Obtain what the new value is.
            m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_APP_INFO_COMPLETE
            ' On success the status becomes REPLICATION_APP_INFO_COMPLETE, followed by the same
            ' flag reset that the error paths use.
            LogDebug("Reset Replication Flags Call 13 (Final Finish)")
            Reset_Replication_Flags()

        Catch ex As Exception
            ' An exception here marks the send as failed and resets the replication flags.
            LogWarning("Error sending application data to remote control(" & Util.Erl().ToString & "): " & ex.Message)
            ' The logged text also includes the line marker from Util.Erl(), which does not appear
            ' in Res.ErrorString.
            Res.ErrorString = "Error sending application data to remote control: " & ex.Message
            Res.Result = False
            m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_APP_INFO_ERROR
            Reset_Replication_Flags()
        End Try
    End Sub
    ''' <summary>
    ''' Returns a new array holding the input bytes in reverse order, for example {1, 2, 3} gives
    ''' {3, 2, 1}; the input array is not changed. Nothing or an empty array gives Nothing.
    ''' </summary>
    Friend Function Flip(ByVal bteIn() As Byte) As Byte()
        If bteIn Is Nothing Then Return Nothing
        If bteIn.Length < 1 Then Return Nothing
        Dim lastIndex As Integer = bteIn.Length - 1
        Dim TheOut(lastIndex) As Byte

        For i As Integer = 0 To lastIndex
            TheOut(lastIndex - i) = bteIn(i)
        Next
        Return TheOut
    End Function

End Class

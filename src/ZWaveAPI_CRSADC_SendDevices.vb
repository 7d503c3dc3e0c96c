' Sends a remote controller one 33-byte device record per device during replication, one at a
' time, and waits for an acknowledgement after each. First, devices that have a HomeSeer device
' are put into a sorted list, which sets both their send order and their index. In LocTherm mode,
' a table of up to 75 location names is built in the caller's LocationsUsed, with "Whole House"
' always added. Each record then packs the device's index, node ID, name, type bytes, capability
' flags and a location index. A failed send, a missing acknowledgement or an exception sets
' ExitFlag and resets replication.
Option Explicit On
Imports System.Web
Imports Scheduler
Imports System.Web.HttpUtility
Imports Zensys.ZWave
Imports Zensys.ZWave.Devices
Imports Zensys.ZWave.CommandClasses
Imports ZUpdate.CmdWrapper
Imports System.Security.Cryptography.X509Certificates

Partial Friend Class ZWaveAPI

    ''' <summary>
    ''' LocationsUsed is only ever added to, so entries already in the caller's list count toward
    ''' the 75 limit. device_refs is replaced, and num_devices ends as the number of records sent
    ''' and acknowledged.
    ''' </summary>
    Private Sub CRSADC_Send_Devices(
            ByRef ExitFlag As Boolean,
            ByRef RemoteNodeID As Integer,
            ByRef Send_Devices As SortedList,
            ByRef num_devices As Integer,
            ByRef device_refs() As Integer,
            ByRef LocationsUsed As SortedList,
            ByRef Res As ControllerFunction)
        '   Part 1, call FUNC_ID_ZW_SEND_DATA to send info to remote
        Dim b() As Byte
        Dim dev As clsZWaveDevice = Nothing
        Dim i As Integer

        ' The sorted key puts devices in order by Location2, then Location, then name. Because
        ' node ID and dvRef are part of the key, it is duplicate only when the same device appears
        ' twice, and the Add that fails is ignored.
        Dim LocsUsed As New SortedList
        Dim DevLoc As String = ""
        Dim DevLoc2 As String = ""

        ReDim b(32)
        b(0) = &H91     'CMD
        b(1) = 0        'null
        b(2) = 26       'cmd length, includes cmd ID (CMD = 0x91) and excluding cmd length field
        b(3) = 1        'init transfer
        Try

            num_devices = 0

            For i = 0 To Send_Devices.Count - 1
                dev = Send_Devices.GetByIndex(i)
                If dev IsNot Nothing Then
                    If dev.HSDV IsNot Nothing Then
                        ' A device whose HSDV is Nothing never gets into LocsUsed, so it is never
                        ' sent.
                        DevLoc = dev.HSDV.Location2(hs) & "__" & dev.HSDV.Location(hs) & "__" & dev.HSDV.Name(hs) & "__" & dev.Node_ID.ToString & "__" & dev.dvRef.ToString
                        Try
                            LocsUsed.Add(DevLoc, dev)
                        Catch ex As Exception

                        End Try
                    End If
                End If
            Next i

            If CooperReplication_LocTherm = True Then
                ' in this spot, we should check for location match here, deal with at most 75 locations for the non-LocTherms
                For i = 0 To 74
                    Cooper_Locations(i) = ""    'Reset for each "Transfer New Primary Complete"
                Next i
                ' Location names come from CooperLocationMatch in LocsUsed order. Duplicates throw
                ' on Add and are ignored, so each name is kept once.
                For i = 0 To LocsUsed.Count - 1
                    dev = LocsUsed.GetByIndex(i)
                    If dev IsNot Nothing Then
                        DevLoc2 = CooperLocationMatch(dev)
                        If Not String.IsNullOrEmpty(DevLoc2) Then
                            Try
                                ' "Whole House" is left out here because it is always added below
                                ' under its own key.
                                If Not DevLoc2.Trim.ToLower = "whole house" Then
                                    LocationsUsed.Add(DevLoc2, DevLoc2)
                                End If
                            Catch ex As Exception

                            End Try
                            ' The check runs after every add attempt, even a failed one, and stops
                            ' the loop once 74 entries are held. This leaves room for "Whole
                            ' House" as the 75th.
                            If LocationsUsed.Count > 73 Then
                                LogWarning("The number of unique device locations in the system is more than what the Cooper controller will receive - only the first 74 will be used.")
                                Exit For
                            End If
                        End If
                    End If
                Next i
                'this next section ensures that we have at least 74 locations defined for Cooper - this is necessary because the 75th location is always "Whole House"
                Try
                    DevLoc2 = "Whole House"
                    LocationsUsed.Add("0________", DevLoc2)
                Catch ex As Exception

                End Try
                ' Padding from FixedLocations, starting at index 1, only happens when fewer than
                ' 75 entries exist, and it stops at exactly 75. Only a table of exactly 75 is used
                ' for location indexes later.
                If LocationsUsed.Count < 75 Then
                    If FixedLocations IsNot Nothing Then
                        If FixedLocations.Length > 0 Then
                            For i = 1 To FixedLocations.Length - 1
                                If LocationsUsed.ContainsKey(FixedLocations(i)) Then
                                    Continue For
                                End If
                                Try
                                    LocationsUsed.Add(FixedLocations(i), FixedLocations(i))
                                Catch ex As Exception

                                End Try
                                If LocationsUsed.Count > 74 Then
                                    Exit For
                                End If
                            Next i
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            ' A failure while building locations is only logged; sending still goes ahead with
            ' whatever LocsUsed and LocationsUsed hold.
            LogWarning("Error sending application data to remote control(CRSADC_Send_Devices=" & Erl() & "): " & ex.Message)
        End Try

        ' This check comes after the location table is built, so LocationsUsed is already filled
        ' even when the method leaves here with Res.Result False.
        If MyNetwork() Is Nothing Then
            Res.Status.Add("ERROR: In CRSADC_Send_Devices, could not get a reference to the Z-Wave network object.")
            Res.ErrorString = "In CRSADC_Send_Devices, could not get a reference to the Z-Wave network object."
            Res.Result = False
            Exit Sub
        End If

        Dim ii As Integer

        Try
            num_devices = 0
            ii = 0
            ' With an empty LocsUsed this gives a zero-length array, and the loop does not run.
            ReDim device_refs(LocsUsed.Count - 1)
            For n As Integer = 0 To LocsUsed.Count - 1
                dev = LocsUsed.GetByIndex(n)
                If dev Is Nothing Then Continue For
                LogInfo(": TRANSFER-Device: " & DeviceName(dev) & ", NodeID: " & dev.Node_ID.ToString & ", DeviceUI index=" & ii.ToString, Res)
                ' ii grows only for devices actually sent, so b(4) and device_refs share the same
                ' zero-based index.
                b(4) = ii
                device_refs(ii) = dev.dvRef
                ii = ii + 1

                b(5) = dev.Node_ID

                ' Names are cut to 16 characters and stored one Asc code per byte. The zero-fill
                ' below pads shorter names, so no bytes are left over from the previous device.
                Dim s As String = Mid(dev.Name, 1, 16)
                Dim len As Integer = s.Length
                If len > 16 Then len = 16


                'initialize the name field with zeroes
                For i = 0 To 15
                    b(6 + i) = 0
                Next

                'copy the name to the buffer
                For i = 0 To len - 1
                    b(6 + i) = Asc(s.Substring(i, 1))
                Next

                b(22) = Convert.ToByte(LocalRoot(dev.Node_ID).BasicType)
                b(23) = Convert.ToByte(LocalRoot(dev.Node_ID).GenericType)
                b(24) = Convert.ToByte(LocalRoot(dev.Node_ID).SpecificType)
                ' b(25) is picked from the node's generic type, with &H20 used for any type not
                ' listed.
                If LocalRoot(dev.Node_ID).GenericType = Zensys.ZWave.GenericDevices.Types.SwitchBinary Then
                    b(25) = &H25
                ElseIf LocalRoot(dev.Node_ID).GenericType = Zensys.ZWave.GenericDevices.Types.SwitchMultilevel Then
                    b(25) = &H26
                ElseIf LocalRoot(dev.Node_ID).GenericType = Zensys.ZWave.GenericDevices.Types.Thermostat Then
                    b(25) = &H40
                Else
                    b(25) = &H20
                End If

                ' Each supported command class sets one bit. For example, Version plus Association
                ' gives &H12; a listener keeps &H12, while a non-listener gets &H4012, sent as
                ' b(26)=&H40 and b(27)=&H12.
                Dim CapFlags As Integer = 0
                If dev.ZWRoot.CheckClass(CommandClasses.Types.Protection) Then
                    CapFlags = CapFlags Or &H1&
                End If

                If dev.ZWRoot.CheckClass(CommandClasses.Types.Version) Then
                    CapFlags = CapFlags Or &H2&
                End If

                If dev.ZWRoot.CheckClass(CommandClasses.Types.Manufacturer_Specific) Then
                    CapFlags = CapFlags Or &H4&
                End If

                If dev.ZWRoot.CheckClass(CommandClasses.Types.Switch_All) Then
                    CapFlags = CapFlags Or &H8&
                End If

                If dev.ZWRoot.CheckClass(CommandClasses.Types.Association) Then
                    CapFlags = CapFlags Or &H10&
                End If

                If dev.ZWRoot.Manufacturer_ID = &H1A Then
                    CapFlags = CapFlags Or &H40&
                End If

                If dev.ZWRoot.CheckClass(CommandClasses.Types.Scene_Activation) Then
                    CapFlags = CapFlags Or &H100&
                End If

                If dev.ZWRoot.CheckClass(CommandClasses.Types.Node_Naming) Then
                    CapFlags = CapFlags Or &H1000&
                End If

                ' This line uses dev.HSDV without a Nothing check. That holds here because only
                ' devices with an HSDV were put into LocsUsed.
                If dev.HSDV.MISC_Check(hs, HomeSeerAPI.Enums.dvMISC.HIDDEN) Then
                    CapFlags = CapFlags Or &H2000&
                End If

                If gZWave.IsListener(dev) = True Then
                    'This is a listener, so unmark the node
                    CapFlags = CapFlags And &HBFFF&
                Else
                    CapFlags = CapFlags Or 16384
                End If

                b(26) = CapFlags >> 8
                b(27) = CapFlags And 255

                b(28) = 0        'number classes 1
                b(29) = 0        'number classes 2
                b(30) = 0        'number classes 3
                b(31) = 0        'number classes 4

                b(32) = 0 ' Location_ID.

                LogDebug("Cooper Remote SendData Checking LocTherm flag (" & CooperReplication_LocTherm.ToString & ") and Locations Used count(" & LocationsUsed.Count.ToString & ").")
                ' The index is the key's position in the sorted LocationsUsed, and "Whole House"
                ' gets its place the same way. If the device's location has no match, b(32) stays
                ' 0.
                If CooperReplication_LocTherm = True And LocationsUsed.Count = 75 Then
                    LogDebug("Cooper Remote SendData using LocationsUsed")
                    DevLoc2 = CooperLocationMatch(dev)
                    If Not String.IsNullOrEmpty(DevLoc2) Then
                        If LocationsUsed.ContainsKey(DevLoc2) Then
                            b(32) = Convert.ToByte(LocationsUsed.IndexOfKey(DevLoc2))
                            LogDebug("Device " & DeviceName(dev) & " uses location " & DevLoc2 & " which is index " & b(32).ToString)
                        End If
                    End If
                Else
                    LogDebug("Cooper Remote SendData using FixedLocations")
                    ' In this fallback the first FixedLocations entry that matches
                    ' case-insensitively sets b(32). For example, a match at i=3 sends 3, and no
                    ' match leaves 0.
                    If Not FixedLocations Is Nothing Then
                        For i = 0 To FixedLocations.Length - 1
                            ' Null locations are set to "" before CooperLocationMatch reads the
                            ' device.
                            If String.IsNullOrEmpty(dev.Location) Then
                                dev.Location = ""
                            End If
                            If String.IsNullOrEmpty(dev.Location2) Then
                                dev.Location2 = ""
                            End If
                            If FixedLocations(i).Trim.ToLower = CooperLocationMatch(dev).Trim.ToLower Then
                                b(32) = i
                                Exit For
                            End If
                        Next i
                    End If
                End If

                LogDebug("\/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ ")
                LogDebug("COOPER SEND: Sending DEVICE message for " & Util.DeviceName(dev) & " at DeviceUI index=" & b(4).ToString)
                ' This is called right before every send, paired with the Cooper_Ack_or_Sleep wait
                ' after it. Each record therefore has to be acknowledged before the next one is
                ' built.
                Cooper_Ack_Count_Match()
                ' The send covers bytes b(0) through b(32). On failure, the status, the flag reset
                ' and ExitFlag tell the caller to stop replication.
                If FUNC_ID_ZW_SEND_DATA_BooleanWait(RemoteNodeID, b, 33, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_REPLICATION, False) = False Then
                    LogError("Sending replication data (device message) to remote")
                    Me.m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_APP_INFO_ERROR
                    LogDebug("Reset Replication Flags Call 18")
                    Reset_Replication_Flags()
                    ExitFlag = True
                    Exit Sub
                End If

                If Cooper_Ack_or_Sleep(Me) = False Then
                    LogError(": (ACK) Sending replication data (device message) to remote", Res)
                    Me.m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_APP_INFO_ERROR
                    LogDebug("Reset Replication Flags Call 18B")
                    Reset_Replication_Flags()
                    ExitFlag = True
                    Exit Sub
                End If

                num_devices = num_devices + 1
                ' The loop stops after the 232nd acknowledged device, which also keeps ii small
                ' enough to fit in the b(4) byte.
                If num_devices > 231 Then
                    'quit if over the maximum allowed (shouldn't need: because we asked for max # earlier)
                    Exit For
                End If
            Next


        Catch ex As Exception
            ' An exception part-way through is treated like a failed send, and num_devices keeps
            ' the count acknowledged so far.
            LogWarning("Error sending application data to remote control(CRSADC_Send_Devices=" & Erl() & "): " & ex.Message)
            Me.m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_APP_INFO_ERROR
            Reset_Replication_Flags()
            ExitFlag = True
        End Try


    End Sub

End Class

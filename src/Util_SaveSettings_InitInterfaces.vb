' Saves Z-Wave interface and per-network options to INI settings, brings the configured interfaces
' up, and provides helpers for API lookup, time-span text and neighbor scoring. InitInterfaces
' drives startup. It restores the shared HSPI.gInterfaceSettings table and initializes each
' enabled API one at a time, guarded by the shared StartingAPI flag. It attaches each API that
' starts cleanly to its network's data-manager entry, then calls SaveSettings to rewrite the
' Interfaces section. Neighbor_Count_Rating may refresh and store a device's neighbor bitmap
' first, then divides its neighbor count by the figure from GetInterfaceZWAPICount.
Imports HomeSeerAPI
Imports System.IO
Imports System.Text
Imports System.Runtime.InteropServices

Partial Module Util

#Region "Read Cooper fixed locations"
    ''' <summary>
    ''' Loads a comma-separated list from an embedded ASCII resource into FixedLocations. If the
    ''' resource can't be read or is blank, FixedLocations is left untouched.
    ''' </summary>
    Private Sub GetCooperFixedLocationsFromResource()
        Dim bSuccess As Boolean = False
        Dim strData As String = ""
        Dim lst As New List(Of String)

        bSuccess = GetASCIIResourceToString("CooperFixedLocations.txt", strData)
        If Not bSuccess Then Exit Sub
        If strData Is Nothing Then strData = ""

        If String.IsNullOrEmpty(strData.Trim) Then Exit Sub
        ' CR and LF are deleted rather than turned into separators, so entries must be separated
        ' by commas. Text such as "a" newline "b" with no comma becomes the single entry "ab".
        strData = Replace(strData, vbCr, "")
        strData = Replace(strData, vbLf, "")

        Dim sLocs() As String = Split(strData, ",")
        If sLocs Is Nothing Then Exit Sub

        ' Entries are trimmed and blanks are dropped. For example, "10, 20,,30" yields
        ' {"10","20","30"}.
        For i = 0 To sLocs.Length - 1
            If sLocs(i) Is Nothing Then sLocs(i) = ""
            If Not String.IsNullOrEmpty(sLocs(i).Trim) Then
                lst.Add(sLocs(i).Trim)
            End If
        Next

        ' If no entries survive, lst.Count - 1 is -1 and the array ends up empty. In every case
        ' the array is replaced by lst.ToArray on the next line.
        ReDim FixedLocations(lst.Count - 1)
        FixedLocations = lst.ToArray

    End Sub


#End Region

    ''' <summary>
    ''' Writes one network's options under the section "Net_" plus its HomeID. It also starts the
    ''' Z-Health routine immediately whenever that option is on.
    ''' </summary>
    Friend Sub SaveNetworkOptionsSettings(ByRef zNet As clsZWNetwork_V3dot0)
        'saves network options to the INI file
        Try
            ' Without a network there is no section name, so nothing is written.
            If zNet Is Nothing Then Exit Sub

            'zwave poll stops after failures
            Call SaveINISetting("Net_" & zNet.HomeID, "gZwavePollFailures", zNet.gZwavePollFailures.ToString, "")
            Call SaveINISetting("Net_" & zNet.HomeID, "NoHSZWave", zNet.gNoHSZWave.ToString, "")

            'always allow NON-scene devices to trigger scenes, 01-27-2010
            Call SaveINISetting("Net_" & zNet.HomeID, "AlwaysAllowNonSceneDevices", zNet.AlwaysAllowNonSceneDevices.ToString, "")

            'zwave health
            Call SaveINISetting("Net_" & zNet.HomeID, "ZHealth", zNet.gZHealth.ToString, "")
            ' Saving with ZHealth enabled also starts it. A failure to start is ignored so that
            ' the remaining options are still saved.
            If zNet.gZHealth Then
                Try
                    zNet.gZWave.ZHealth_Start()
                Catch ex As Exception

                End Try
            End If
            'zwave health quiet
            Call SaveINISetting("Net_" & zNet.HomeID, "ZHealth_Quiet", zNet.gZHealth_Quiet.ToString, "")
            'zwave health start time
            Call SaveINISetting("Net_" & zNet.HomeID, "ZHealth_Start", zNet.gZHealth_Start.ToShortTimeString, "")
            'zwave health stop time
            Call SaveINISetting("Net_" & zNet.HomeID, "ZHealth_Stop", zNet.gZHealth_Stop.ToShortTimeString, "")

            'log zwpolling errors
            Call SaveINISetting("Net_" & zNet.HomeID, "LogZWPollErrors", zNet.gLogZWPollErrors.ToString, "")

        Catch ex As Exception
            ' HomeID is read again inside its own Try because zNet itself may be what failed. In
            ' that case the log shows "(Unknown)" instead of throwing out of the handler.
            Dim strHomeID As String = ""
            Try
                strHomeID = zNet.HomeID
            Catch exi As Exception
                strHomeID = "(Unknown)"
            End Try
            Call LogError("Exception saving network options for network " & strHomeID & " :=" & ex.Message, Nothing, "")
        End Try
    End Sub

    ''' <summary>
    ''' Rewrites the Interfaces section from HSPI.gInterfaceSettings. When OptionsOnly is True
    ''' nothing is erased or written.
    ''' </summary>
    Friend Sub SaveSettings(Optional OptionsOnly As Boolean = False)
        'save settings to the INI file, erases old settings first to start fresh
        Dim zAPI As ZWaveAPI = Nothing
        Dim zInterfaceSetting As Interface_INI_Data
        Dim i As Integer = 0
        Dim strMain As String = ""
        Dim str As String = ""

        'save MAIN settings
        If OptionsOnly = False Then
            Try
                'erase all old settings
                Call EraseOldSettings()
                ' EraseOldSettings has already run by this point. An empty or missing table
                ' therefore leaves the stored interface list empty.
                If HSPI.gInterfaceSettings Is Nothing Then Exit Sub
                If HSPI.gInterfaceSettings.Count < 1 Then Exit Sub

                strMain = "Interfaces"
                i = 0
                ' The table is locked for the whole write so that its entries and Count don't
                ' change between keys.
                SyncLock HSPI.gInterfaceSettings.SyncRoot
                    For idx As Integer = 0 To HSPI.gInterfaceSettings.Count - 1
                        zInterfaceSetting = CType(HSPI.gInterfaceSettings.GetByIndex(idx), Interface_INI_Data)
                        ' Null entries are skipped without advancing i. This keeps the saved
                        ' indices contiguous (IFace_0, IFace_1, ...) for whatever reads them back.
                        If zInterfaceSetting Is Nothing Then Continue For

                        str = "IFace_" & i.ToString

                        Call SaveINISetting(strMain, str & "_Name", zInterfaceSetting.FriendlyName.Trim, "")
                        Call SaveINISetting(strMain, str & "_Unique", zInterfaceSetting.Unique.Trim, "")
                        Call SaveINISetting(strMain, str & "_IsMain", zInterfaceSetting.IsMain.ToString, "")
                        ' The raw HomeID goes through HomeIDRawToINIString, so it is stored in
                        ' that helper's text form rather than as raw bytes.
                        Call SaveINISetting(strMain, str & "_HomeID", HomeIDRawToINIString(zInterfaceSetting.HomeIDRaw), "")
                        ' The node is stored as hexadecimal text, so node 15 is written as "F" and
                        ' node 26 as "1A".
                        Call SaveINISetting(strMain, str & "_Node", Hex(zInterfaceSetting.Node), "")
                        ' The model enum is saved as its integer value rather than its name.
                        Call SaveINISetting(strMain, str & "_Model", CType(zInterfaceSetting.IFace.ZModel, Integer).ToString, "")

                        Call SaveINISetting(strMain, str & "_COMPort", zInterfaceSetting.COMPort, "")
                        Call SaveINISetting(strMain, str & "_EthernetIP", zInterfaceSetting.IPAddress, "")
                        Call SaveINISetting(strMain, str & "_EthernetPort", zInterfaceSetting.Port.ToString, "")
                        Call SaveINISetting(strMain, str & "_Disabled", zInterfaceSetting.Disabled.ToString, "")
                        Call SaveINISetting(strMain, str & "_ZNETName", zInterfaceSetting.ZNETName, "")

                        ' i advances only after all keys for this interface are written.
                        i = i + 1
                    Next
                End SyncLock
            Catch ex As Exception
                ' A failure partway through leaves the section half-written after the earlier
                ' erase. That is why the message points to a backup.
                Call LogError("Exception saving the INTERFACE SETTINGS - some INI settings may be incomplete!  Restore settings from backup if necessary. Ex=" & ex.Message, Nothing, "")
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Searches every network's interface list for an API whose Unique matches, ignoring case and
    ''' surrounding spaces. It returns the first match, or Nothing.
    ''' </summary>
    Friend Function Get_API_by_Unique(ByVal Unique As String) As ZWaveAPI
        'returns API for interface with unique provided or nothing if not found
        If Unique Is Nothing Then Return Nothing
        If String.IsNullOrEmpty(Unique.Trim) Then Return Nothing

        If DM.Network_Count > 0 Then
            Dim zIF As ZWaveAPI
            Dim ZWNets() As clsZWNetwork_V3dot0 = Nothing

            ZWNets = DM.Network_Get_All()
            If ZWNets IsNot Nothing AndAlso ZWNets.Count > 0 Then
                For Each zNet As clsZWNetwork_V3dot0 In ZWNets
                    ' Networks whose Z-Wave object isn't built yet have no interfaces to search.
                    If zNet.gZWave Is Nothing Then Continue For

                    If zNet.gZWave.IFace_Count > 0 Then
                        For i = 0 To zNet.gZWave.IFace_Count_MinusOne
                            zIF = zNet.gZWave.IFace_Get_ByIndex(i)
                            If zIF Is Nothing Then Continue For
                            ' Both sides are trimmed and upper-cased, so " abc " matches "ABC".
                            If zIF.Unique.Trim.ToUpper = Unique.Trim.ToUpper Then
                                'found the API
                                Return zIF
                            End If
                        Next
                    End If
                Next
            End If
        End If
        Return Nothing

    End Function

    ''' <summary>
    ''' Builds d.hh:mm:ss text, or labelled text when Scales is set. Leading units that are zero are
    ''' omitted until the first nonzero unit. After that every unit is printed, and later units get
    ''' two-digit padding in plain mode.
    ''' </summary>
    Friend Function FormatTimeSpan(ByVal TS As System.TimeSpan, ByVal IncludeSeconds As Boolean, ByVal Scales As Boolean, ByVal LongScales As Boolean) As String
        'format the timespan into a string like 00:00:00:00
        ''d.hh:mm:ss
        Dim str As String = ""
        ' bPrint records that a larger unit has already been written. Once it is set, every
        ' smaller unit is printed even when zero, and plain-mode minutes and seconds are padded.
        Dim bPrint As Boolean = False
        Dim i As Integer, ii As Integer

        If TS.Days <> 0 Then

            ' Whole years are taken from the day count using 365.25 days per year, and the
            ' leftover days go to ii. For example, 400 days gives 1 year and 35 days.
            i = CType(Fix(TS.Days / 365.25), Integer)
            If i > 0 Then
                bPrint = True
                ii = CType(TS.Days Mod 365.25, Integer)
                str = i.ToString
                If Scales Then
                    If LongScales Then
                        If i = 1 Then
                            str &= " Year"
                        Else
                            str &= " Years"
                        End If
                    Else
                        str &= "y"
                    End If
                Else
                    ' In plain mode years are separated from days by "-". For example, 400 days,
                    ' 2h 3m 4s with seconds gives "1-35.2:03:04".
                    str &= "-"
                End If
            Else
                ii = TS.Days
            End If
            If bPrint Or ii <> 0 Then
                If Scales Then
                    str &= IIf(bPrint, ", ", "") & ii.ToString & IIf(LongScales, IIf(ii = 1, " Day", " Days"), "d")
                    bPrint = True
                Else
                    If bPrint Then
                        ' After a year is printed, days are padded to two digits.
                        str &= ii.ToString("00") & "."
                    Else
                        bPrint = True
                        str &= ii.ToString & "."
                    End If
                End If
            End If
        End If
        ' Hours are never zero-padded in plain mode. For example, 1 day, 2 h, 3 m, 4 s gives
        ' "1.2:03:04".
        If bPrint Or TS.Hours <> 0 Then
            If Scales Then
                ' With Scales the same span gives "1d, 2h, 3m, 4s", or "1 Day, 2 Hours, 3 Minutes,
                ' 4 Seconds" with LongScales. Singular words are used only when the value is
                ' exactly 1.
                str &= IIf(bPrint, ", ", "") & TS.Hours.ToString & IIf(LongScales, IIf(TS.Hours = 1, " Hour", " Hours"), "h")
                bPrint = True
            Else
                str &= TS.Hours.ToString & ":"
                bPrint = True
            End If
        End If
        If bPrint Or TS.Minutes <> 0 Then
            If Scales Then
                str &= IIf(bPrint, ", ", "") & TS.Minutes.ToString & IIf(LongScales, IIf(TS.Minutes = 1, " Minute", " Minutes"), "m")
                bPrint = True
            Else
                If bPrint Then
                    ' Without seconds, the trailing colon is omitted. The plain example then
                    ' becomes "1.2:03".
                    str &= TS.Minutes.ToString("00") & IIf(IncludeSeconds, ":", "")
                Else
                    bPrint = True
                    str &= TS.Minutes.ToString & IIf(IncludeSeconds, ":", "")
                End If
            End If
        End If
        ' Seconds are printed whenever requested, even when all larger units were zero. For
        ' example, 45 s gives "45", or "45s" with Scales.
        If IncludeSeconds Then
            If Scales Then
                str &= IIf(bPrint, ", ", "") & TS.Seconds.ToString & IIf(LongScales, IIf(TS.Seconds = 1, " Second", " Seconds"), "s")
                bPrint = True
            Else
                If bPrint Then
                    str &= TS.Seconds.ToString("00")
                Else
                    str &= TS.Seconds.ToString
                End If
            End If
        End If
        Return str

    End Function

    ''' <summary>
    ''' Rates how well a device is linked by dividing its neighbor count by the number of nodes it
    ''' could route through. It refreshes the stored neighbor bitmap first when that is missing or
    ''' short. Count is assigned only once the bitmap has been walked.
    ''' </summary>
    Friend Function Neighbor_Count_Rating(ByRef zd As clsZWaveDevice, ByRef Count As Integer) As ZW_ConstantsEnums.strNeighbor_Rating
        'returns the neighbor rating for a device and sets Count to its neighbor count
        Dim def As New ZW_ConstantsEnums.strNeighbor_Rating
        ' Every early exit returns this default with Rating Unknown.
        def.Rating = ZW_ConstantsEnums.eNeighbor_Rating.Unknown

        If zd Is Nothing Then Return def
        If zd.ZWData Is Nothing Then Return def
        ' A usable bitmap needs 29 bytes (29 x 8 = 232 node bits). If the stored one is absent or
        ' shorter, the device's API is asked for routing info.
        If zd.ZWRoot.Neighbor_Info Is Nothing OrElse zd.ZWRoot.Neighbor_Info.Length < 29 Then
            'can we make some neighbors
            Try
                Dim nbrInfo() As Byte = Nothing
                nbrInfo = zd.API(Nothing).GetRoutingInfo(zd.Node_ID, True, True, False) 'exclude bad links, exclude non repeaters, exclude operational - these repeaters will be listed also as direct
                If nbrInfo IsNot Nothing Then
                    If nbrInfo.Length > 28 Then 'we got info
                        ' Only a full-length reply replaces the stored bitmap. It is time-stamped
                        ' and saved to the device's database record so later calls need not query
                        ' the network again.
                        zd.ZWRoot.Neighbor_Info = nbrInfo
                        zd.ZWRoot.Neighbor_Info_Updated = Date.Now
                        'save to the device in the database
                        Try
                            Globals.DoDBConfigItem(DBDoWhat.SaveZWDevice, zd, zd.dvRef)
                        Catch exx As Exception
                        End Try
                    End If
                End If
            Catch ex As Exception

            End Try
        End If
        ' If the refresh failed or returned too little, there is nothing to count, so the result
        ' stays Unknown.
        If zd.ZWRoot.Neighbor_Info Is Nothing Then Return def
        If zd.ZWRoot.Neighbor_Info.Length < 29 Then Return def
        Dim i As Integer = 0
        Dim nCount As Integer = 0
        Dim node As Integer = 0

        Dim zNet As clsZWNetwork_V3dot0 = Nothing
        Try
            zNet = DM.Network_Get_30(zd.HomeID)
        Catch ex As Exception
            zNet = Nothing
        End Try
        ' GetInterfaceZWAPICount returns -1 when it cannot answer. In that case the whole
        ' network's node count is used as the denominator.
        Dim MaxInterfaceNodes As Integer = GetInterfaceZWAPICount(zNet, zd.Node_ID) 'are all interfaces on same network and can they route to one another
        If MaxInterfaceNodes = -1 Then
            If zNet IsNot Nothing Then MaxInterfaceNodes = zNet.NodeCount
        End If
        Try
            ' Failures from a missing network here and from CByte overflow below (for example
            ' CByte(-1)) are swallowed. Those fields then keep their default values.
            def.NetNodes = zNet.NodeCount
        Catch ex As Exception
        End Try
        Try
            def.NetNodesSameIF = CByte(MaxInterfaceNodes)
        Catch ex As Exception
        End Try
        ' If no denominator can be found, including when the network is unknown and the value
        ' stays -1, the rating stays Unknown.
        If MaxInterfaceNodes < 1 Then
            Return def
        End If
        Dim rtg As Double = 0
        Try
            For i = 0 To 28 'its 232 nodes packed into the bytes of this array (8 bits per byte)
                For ii As Integer = 0 To 7
                    ' Bit ii of byte i stands for node i*8 + ii + 1. Byte 0 bit 0 is node 1, and
                    ' byte 28 bit 7 is node 232.
                    node = (i * 8) + (ii + 1) 'node id to test for
                    ' The device's own bit is never counted as a neighbor.
                    If node <> zd.Node_ID Then
                        ' Each case tests the mask 1 shifted left by ii, from &H1 for ii = 0 up to
                        ' &H80 for ii = 7.
                        Select Case ii 'each byte (i) holds 8 nodes info
                            Case 0
                                If (zd.ZWRoot.Neighbor_Info(i) And &H1) <> 0 Then
                                    nCount += 1
                                End If
                            Case 1
                                If (zd.ZWRoot.Neighbor_Info(i) And &H2) <> 0 Then
                                    nCount += 1
                                End If
                            Case 2
                                If (zd.ZWRoot.Neighbor_Info(i) And &H4) <> 0 Then
                                    nCount += 1
                                End If
                            Case 3
                                If (zd.ZWRoot.Neighbor_Info(i) And &H8) <> 0 Then
                                    nCount += 1
                                End If
                            Case 4
                                If (zd.ZWRoot.Neighbor_Info(i) And &H10) <> 0 Then
                                    nCount += 1
                                End If
                            Case 5
                                If (zd.ZWRoot.Neighbor_Info(i) And &H20) <> 0 Then
                                    nCount += 1
                                End If
                            Case 6
                                If (zd.ZWRoot.Neighbor_Info(i) And &H40) <> 0 Then
                                    nCount += 1
                                End If
                            Case 7
                                If (zd.ZWRoot.Neighbor_Info(i) And &H80) <> 0 Then
                                    nCount += 1
                                End If
                        End Select
                    End If
                Next
            Next
            Count = nCount

            'set the percentage available - Count / MaxNodes
            Try
                def.Neighbors = CByte(nCount)
            Catch ex As Exception
            End Try
            ' No neighbors at all is rated Poor without computing the ratio.
            If nCount < 1 Then
                def.Rating = ZW_ConstantsEnums.eNeighbor_Rating.Poor
                Return def
            End If
            ' The ratio is capped at 1 because the neighbor count can exceed the denominator.
            If nCount > MaxInterfaceNodes Then
                rtg = 1
            Else
                rtg = nCount / MaxInterfaceNodes
            End If

            ' Below 0.2 is Poor, below 0.45 is Acceptable, and anything else is Excellent. With a
            ' denominator of 20: 3 neighbors (0.15) is Poor, 5 (0.25) is Acceptable and 10 (0.5)
            ' is Excellent.
            Select Case rtg
                Case Is < 0.2
                    def.Rating = ZW_ConstantsEnums.eNeighbor_Rating.Poor
                    Return def
                Case Is < 0.45
                    def.Rating = ZW_ConstantsEnums.eNeighbor_Rating.Acceptable
                    Return def
                Case Else
                    def.Rating = ZW_ConstantsEnums.eNeighbor_Rating.Excellent
                    Return def
            End Select

        Catch ex As Exception
            Call LogError("Exception calculating node neighbor rating for " & DeviceName(zd.dvRef) & ": " & ex.Message, Nothing, "")
            def.Rating = ZW_ConstantsEnums.eNeighbor_Rating.Unknown
            Return def
        End Try

    End Function

    ''' <summary>
    ''' Scans nodes 1 to 232 of the network and counts the existing ones whose value from Net(i)
    ''' equals the target node's value. Nodes with value 0 or 254 are also counted when the target
    ''' resolves to the controller node. Returns -1 if the node is invalid, the network or its
    ''' controller object is missing, or any unexpected error occurs.
    ''' </summary>
    Friend Function GetInterfaceZWAPICount(ByRef Net As clsZWNetwork_V3dot0, ByVal NodeID As Byte) As Integer
        'finds the # of other interfaces on the same network that can route to the specified node from this interface and returns it
        Dim retVal As Integer = 0

        If InvalidNode(CInt(NodeID)) Then Return -1
        If Net Is Nothing Then Return -1

        Dim tNode As Byte = 0
        Dim controller As Byte = 0
        Dim zW As clsZWaveRoot_3dot0 = Nothing

        Try
            ' The network's default indexer supplies a byte for a node. 254 is folded into 0 here.
            tNode = Net(NodeID)
            If tNode = 254 Then tNode = 0

            If Net.gZWave Is Nothing Then Return -1
            If Net.gZWave.ZWMain Is Nothing Then Return -1

            controller = Net.gZWave.ZWMain.CTRL_Node

            ' A target value of 0 is replaced by the controller's node, which is what makes the 0
            ' and 254 branches below match.
            If tNode = 0 Then tNode = Net.gZWave.ZWMain.CTRL_Node
            For i As Byte = 1 To 232
                Try
                    ' Nodes that are missing, not marked as existing, or that throw on access are
                    ' not counted.
                    If Net.ZWRoot(i) Is Nothing Then Continue For
                    If Not Net.ZWRoot(i).Exists Then Continue For
                Catch ex As Exception
                    Continue For
                End Try
                If Net(i) = tNode Then
                    retVal += 1
                ElseIf Net(i) = 0 And controller = tNode Then
                    retVal += 1
                ElseIf Net(i) = 254 And controller = tNode Then
                    retVal += 1
                End If
            Next
        Catch ex As Exception
            Return -1
        End Try
        Return retVal

    End Function

#Region "Routines to init interfaces"
    ''' <summary>
    ''' Pairs an interface setting with the text that explains why it failed. ISet is left Nothing
    ''' for failures that belong to no single interface, such as the start-up wait timing out or an
    ''' unexpected error in the main loop.
    ''' </summary>
    Friend Structure InterfaceInitFailure
        Public ISet As Interface_INI_Data
        Public Result As String
    End Structure

    ''' <summary>
    ''' Initializes each enabled interface in HSPI.gInterfaceSettings and returns one entry per
    ''' failure, so an empty list means every attempted interface came up. Interfaces that are
    ''' already initialized are skipped unless ReInitAll is True, in which case they are shut down
    ''' and restarted.
    ''' </summary>
    Friend Function InitInterfaces(ByVal ReInitAll As Boolean) As List(Of InterfaceInitFailure)
        'Inits interfaces if necessary
        Dim Retval As New List(Of InterfaceInitFailure)
        Dim IFaceSet As Interface_INI_Data
        Dim f As InterfaceInitFailure
        Dim FirstIfaceStuff As clsZWDataManager.clsZWStuff
        Try
            ' Settings are restored first so that the loop below works from the stored interface
            ' list. A failure to restore is ignored.
            RestoreInterfaceSettings()
        Catch ex As Exception

        End Try
        If HSPI.gInterfaceSettings Is Nothing Then Return Retval
        If HSPI.gInterfaceSettings.Count < 1 Then Return Retval
        IFaceSet = Nothing
        FirstIfaceStuff = Nothing

        'start Zwave API
        If StartingAPI Then
            'there is another controller initing, we'll wait 20 Seconds
            Dim sw As New Stopwatch
            sw.Start()
            Do
                ' While another caller holds StartingAPI, this polls every 100 ms for up to 20
                ' seconds before giving up.
                DoWait(100)
            Loop Until Not StartingAPI = True Or sw.Elapsed.TotalSeconds > 20
        End If

        If StartingAPI Then
            f = New InterfaceInitFailure
            f.Result = "Error, timeout in InitInterfaces waiting for another Z-Wave API to initialize."
            Retval.Add(f)
            Return Retval
        End If

        Try
            For idx As Integer = 0 To HSPI.gInterfaceSettings.Count - 1
                IFaceSet = CType(HSPI.gInterfaceSettings.GetByIndex(idx), Interface_INI_Data)
                If IFaceSet Is Nothing Then Continue For
                If IFaceSet.Disabled Then Continue For

                'create the api
                If IFaceSet.API Is Nothing Then
                    'create
                    Try
                        ' An interface with no API object gets a new one. If construction fails,
                        ' that interface is reported and skipped.
                        IFaceSet.API = New ZWaveAPI(0, Nothing)
                    Catch ex As Exception
                        Call LogError("New ZWaveAPI=" & ex.Message, Nothing, "")
                        IFaceSet.API = Nothing
                    End Try
                    If IFaceSet.API Is Nothing Then
                        f = New InterfaceInitFailure
                        f.ISet = IFaceSet
                        f.Result = "The Z-Wave API is NOTHING"
                        Retval.Add(f)
                        Continue For
                    End If
                End If

                ' InitCOM True marks an API that is already up. It is left alone unless ReInitAll
                ' asks for a restart.
                If IFaceSet.API.InitCOM = True Then 'if the interface is initialized and we are not re-initing, skip it
                    If Not ReInitAll Then Continue For
                    Call LogWarning("Z-Wave Interface " & IFaceSet.FriendlyName & " (Node " & IFaceSet.Node.ToString & ") on Network " & HomeIDRawToString(IFaceSet.HomeIDRaw) & " was initialized and is being RE-initialized.", Nothing, "")
                    Try
                        IFaceSet.API.ShutDown_ZWaveAPI() 'was initialized
                    Catch ex As Exception

                    End Try
                End If

                ' A fresh failure record is made for each attempt. It is added to Retval only on
                ' the failure paths below.
                f = New InterfaceInitFailure
                f.ISet = IFaceSet

                'do the init
                IFaceSet.API.gIPAddress = IFaceSet.IPAddress
                IFaceSet.API.gEthernetPort = IFaceSet.Port
                IFaceSet.API.gCOMPort = IFaceSet.COMPort
                IFaceSet.API.gInterface = IFaceSet.IFace
                IFaceSet.API.gFriendlyName = IFaceSet.FriendlyName
                IFaceSet.API.PortInitStatus = ""
                ' The shared flag is raised here, just before the one interface being initialized
                ' starts, and is cleared after each iteration and again on exit. This lets a
                ' concurrent call wait in the loop above.
                StartingAPI = True

                Try
                    ' Init_ZWaveAPI returns an empty string on success and message text otherwise.
                    ' The wait on InitProcDone blocks until the API signals that its
                    ' initialization is finished.
                    f.Result = IFaceSet.API.Init_ZWaveAPI
                    IFaceSet.API.InitProcDone.WaitOne()
                Catch ex As Exception
                    f.Result = "Exception in Initialization: " & ex.Message
                End Try
                ' A Nothing result is turned into text so that it counts as a failure rather than
                ' a success.
                If f.Result Is Nothing Then f.Result = "Init Status Unknown"

                Try
                    If Not String.IsNullOrEmpty(f.Result.Trim) Then
                        Retval.Add(f)
                    Else
                        ' After a successful start, the controller's actual HomeID and node
                        ' replace whatever the settings held.
                        IFaceSet.HomeIDRaw = IFaceSet.API.CTRL_HomeIDRaw
                        IFaceSet.Node = IFaceSet.API.CTRL_Node

                        If IFaceSet.ValidHomeID Then
                            'is the network there?
                            Dim zN As clsZWNetwork_V3dot0 = Nothing
                            Try
                                zN = DM.Network_Get(IFaceSet.HomeIDRaw)
                            Catch ex As Exception
                                zN = Nothing
                            End Try
                            ' An unknown HomeID gets a new network entry, which is then looked up
                            ' again.
                            If zN Is Nothing Then
                                DM.Network_Add_New(IFaceSet.HomeIDRaw)
                                Try
                                    zN = DM.Network_Get(IFaceSet.HomeIDRaw)
                                Catch ex As Exception
                                    zN = Nothing
                                End Try
                            End If
                            'Devices made, create ZWStuff
                            If zN IsNot Nothing Then

                                FirstIfaceStuff = Nothing
                                Try
                                    FirstIfaceStuff = DM.IFStuff_Get(zN.HomeID) 'first interface to initialize, this one was the main one before ones are read from the ini file
                                Catch ex As Exception
                                    FirstIfaceStuff = Nothing
                                End Try
                                ' The per-network interface storage is created the first time any
                                ' interface on that network initializes.
                                If FirstIfaceStuff Is Nothing Then

                                    DM.IFStuff_Create(zN.HomeID)
                                    FirstIfaceStuff = DM.IFStuff_Get(zN.HomeID)
                                End If
                                If FirstIfaceStuff IsNot Nothing Then
                                    ' The second argument of IFace_Add marks the interface as
                                    ' main. When the API is not fully initialized, or the
                                    ' controller is an installer, the stored IsMain setting
                                    ' decides. Otherwise only chip type 5 is added, and it is main
                                    ' only when it is SUC, SIS or primary. Any other chip type is
                                    ' not added.
                                    If IFaceSet.API Is Nothing OrElse Not IFaceSet.API.InitFull Then
                                        'if the API continues with its init, it checks to see if it is main and not initializes
                                        If IFaceSet.IsMain Then
                                            FirstIfaceStuff.IFace_Add(IFaceSet.API, True)
                                        Else
                                            FirstIfaceStuff.IFace_Add(IFaceSet.API, False)
                                        End If
                                    Else
                                        If IFaceSet.API.CTRL_IsInstaller Then
                                            'if the API continues with its init, it checks to see if it is main and not initializes
                                            If IFaceSet.IsMain Then
                                                FirstIfaceStuff.IFace_Add(IFaceSet.API, True)
                                            Else
                                                FirstIfaceStuff.IFace_Add(IFaceSet.API, False)
                                            End If
                                        ElseIf IFaceSet.API.CTRL_ChipType = 5 Then
                                            If IFaceSet.API.CTRL_IsSUCorSISorPrimary Then
                                                'if the API continues with its init, it checks to see if it is main and not initializes
                                                FirstIfaceStuff.IFace_Add(IFaceSet.API, True)
                                            Else
                                                FirstIfaceStuff.IFace_Add(IFaceSet.API, False)
                                            End If
                                        End If
                                    End If

                                    ' Once the interface is attached, the network's Z-Wave object
                                    ' is initialized.
                                    If FirstIfaceStuff.gZWave IsNot Nothing Then FirstIfaceStuff.gZWave.Init_clsZWave()
                                Else
                                    f.Result = "Internal error initializing Z-Wave class object and interface storage."
                                End If
                            End If

                            Try
                                ' The entry is removed by its raw Unique and re-added under the
                                ' trimmed, upper-cased form. Errors from a missing or duplicate
                                ' key are ignored.
                                HSPI.gInterfaceSettings.Remove(IFaceSet.Unique)
                            Catch ex As Exception

                            End Try
                            Try
                                HSPI.gInterfaceSettings.Add(IFaceSet.Unique.Trim.ToUpper, IFaceSet)
                            Catch ex As Exception

                            End Try

                            'just init'd saving settings
                            SaveSettings(False)
                        End If
                    End If
                Catch ex As Exception
                    f.Result = "Exception initializing interfaces AFTER API Init: " & ex.Message
                    Retval.Add(f)
                End Try


                ' The flag is cleared after each attempt so that a waiting caller is not held up
                ' by interfaces that have already finished.
                StartingAPI = False
            Next
        Catch ex As Exception
            f = New InterfaceInitFailure
            f.Result = "Exception in InitInterfaces: " & ex.Message
            Retval.Add(f)
        End Try

        StartingAPI = False
        Return Retval

    End Function

    ''' <summary>
    ''' Downloads a locator list and returns the address paired with the requested device name.
    ''' Returns an empty string if the download fails or no entry matches.
    ''' </summary>
    Private Function GetZNETIPFromFind(ByVal ZNETName As String) As String
        'gets the ZNET device address from the online locator service

        Dim sZ As New System.Net.WebClient
        Dim bResponseData() As Byte
        Dim strResponse As String = ""

        Try
            'first get the device list of all ZNETs on this network public ip
            bResponseData = sZ.DownloadData("http://find.example/locator/iplist.aspx")
            If bResponseData IsNot Nothing Then
                ' The reply is decoded as ASCII and stripped of HTML tags before parsing. If the
                ' download fails, the text stays empty and nothing matches below.
                strResponse = System.Text.Encoding.ASCII.GetString(bResponseData)
                strResponse = StripHTML(strResponse, False)
            End If
        Catch ex As Exception

        End Try


        Try
            ' Entries are separated by tabs and have the form name=address. For a reply "hall=A",
            ' tab, "garage=B", the name "Garage" returns "B".
            Dim strip() As String = strResponse.Split(vbTab.ToCharArray)
            For i = 0 To strip.Count - 1
                If strip(i).Contains("=") Then
                    ' Names are compared trimmed and case-insensitively. The name "auto" takes the
                    ' first entry that contains "=".
                    If strip(i).Trim.Split("="c)(0).ToLower = ZNETName.Trim.ToLower Or ZNETName.Trim.ToLower = "auto" Then
                        'got it!
                        Return strip(i).Split("="c)(1)
                    End If
                End If
            Next
        Catch ex As Exception

        End Try

        'default is to say it's wrong
        Return ""
    End Function
#End Region
End Module

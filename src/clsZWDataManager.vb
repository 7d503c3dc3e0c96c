' Keeps the plug-in's in-memory registry and decides when startup may go ahead. The registry holds
' Z-Wave networks, the interface storage for each network, devices and their data, network display
' names and a product catalogue. Networks are keyed by HomeID, and each HomeID may have a nested
' clsZWStuff holding its interface APIs and a lazily built clsZwave; a network must be registered
' before its storage can be created. Network_Check_Change and IFStuff_Verify reconcile that
' storage with HSPI.gInterfaceSettings, moving interfaces whose reported HomeID has changed.
' Device changes are mirrored to the database and announced through DevicesChanged, while friendly
' names round-trip through an INI section.
Imports System.Collections.Concurrent
Imports System.IO

''' <summary>
''' The five dictionaries are all created in the constructor, so most members use them without null
''' checks. HomeID strings are usually trimmed and upper-cased before lookup, and device entries are
''' keyed by "K" plus the reference number. Lookups that may miss are wrapped in Try, so a missing
''' key becomes Nothing or an empty string instead of an exception.
''' </summary>
<Serializable()>
Friend Class clsZWDataManager
    ''' <summary>
    ''' Used to determine if most things in HomeSeer and the Z-Wave networks have initialized and if the plugin should go ahead and start running.
    ''' </summary>
    ''' <returns>True if the Z-Wave network seems to be loaded and the plug-in should try to go ahead and begin work.</returns>
    ''' <remarks></remarks>
    Public Function ControllerPageGo() As Boolean
        'This has to help figure out if the plugin should run, plug-in init is finished, but can initialization wait longer?

        Dim totalSeconds As Double = System.DateTime.Now.Subtract(gProgStartTime).TotalSeconds

        'No matter what wait no longer than 59 seconds for everything to load
        'total seconds should be counted from before IO starts
        If totalSeconds > 59 Then Return True

        'Again - no matter what don't go until at least 5 seconds have elapsed
        If totalSeconds < 5 Then Return False

        'Here if between 5 and 59 seconds, dont run if startup is not finished.
        If Not gProgStartDone Then Return False

        'Here if between 5 and 59 seconds and startup is done
        Try
            'If there is not settings for any interaces, then return True for "OK to start initializing"
            If HSPI.gInterfaceSettings IsNot Nothing AndAlso HSPI.gInterfaceSettings.Count = 0 Then
                ' Inside the 5 to 59 second window with startup done, an empty settings list means
                ' there is nothing to wait for. Worked case: at 3 s the method has already
                ' answered False, at 70 s it has answered True, and at 30 s with gProgStartDone
                ' set it reaches this check.
                Return True
            End If
            'Now see if we have a network
            If Network_Count() < 1 AndAlso HSPI.gInterfaceSettings.Count > 0 Then
                ' Settings exist but no network object has been registered yet, so keep waiting;
                ' once 59 seconds pass, the time test above answers True instead. If
                ' gInterfaceSettings is Nothing at this point, the Count call raises and the outer
                ' Catch answers True.
                Return False
            End If
            'Here if there is at least one network
            Dim AllNets() As clsZWNetwork_V3dot0 = Nothing
            ' Snapshot of the registered networks. It is Nothing when there are none, and the next
            ' two checks turn that into a not-ready answer.
            AllNets = Network_Get_All()
            If AllNets Is Nothing Then Return False
            If AllNets.Length < 1 Then Return False
            Dim FirstStuff As clsZWDataManager.clsZWStuff = Nothing
            Dim FirstAPI As ZWaveAPI = Nothing
            Dim ModSetting As Interface_INI_Data
            Dim AllInfoPresent As Boolean = True
            Dim AllDisabled As Boolean = False
            Dim FailCount As Integer = 0
            For Each FirstNet As clsZWNetwork_V3dot0 In AllNets
                ' Interface storage is looked up by raw HomeID. A network with no storage object
                ' yet is skipped, so it neither blocks nor confirms readiness.
                FirstStuff = IFStuff_Get(FirstNet.HomeIDRaw)
                If FirstStuff Is Nothing Then Continue For 'perhaps it can be created later
                'Go through each interface and see if they have been initialized
                If FirstStuff.IFace_Count < 1 Then
                    'No interfaces registered for this network
                    'fail this check and try back later
                    Continue For
                End If
                ' Both flags are reset for each network, so one network's state never carries into
                ' the next. AllDisabled becomes True if any single interface is disabled, either
                ' by its INI setting or on the API object. AllInfoPresent becomes False if any
                ' enabled interface has not finished full initialization.
                AllInfoPresent = True : AllDisabled = False
                ' The IFace_Count check above has already skipped an empty list, so this loop
                ' always has real indexes; entries that come back Nothing are skipped.
                For index As Integer = 0 To FirstStuff.IFace_Count_MinusOne
                    FirstAPI = FirstStuff.IFace_Get_ByIndex(index)
                    If FirstAPI Is Nothing Then Continue For
                    Try
                        ' Settings are keyed by the API's Unique name, trimmed and upper-cased. A
                        ' failed lookup leaves ModSetting as Nothing, and the API's own Disabled
                        ' flag then decides.
                        ModSetting = HSPI.gInterfaceSettings.Item(FirstAPI.Unique.Trim.ToUpper)
                    Catch ex As Exception
                        ModSetting = Nothing
                    End Try
                    If ModSetting IsNot Nothing Then
                        ' A disabled INI setting skips the remaining API checks for this
                        ' interface.
                        If ModSetting.Disabled Then
                            AllDisabled = True
                            Continue For
                        End If
                    End If
                    If FirstAPI.Disabled Then
                        AllDisabled = True
                    Else
                        ' Only enabled interfaces can hold up readiness by lacking full
                        ' initialization.
                        If Not FirstAPI.InitFull Then AllInfoPresent = False
                    End If
                Next
                'check for the missing information and possible null controller object 
                'from all interfaces in the first network object and then fail the check 
                'until it is ready
                If AllInfoPresent And (Not AllDisabled) Then
                    ' Only a network whose enabled interfaces are all fully initialized, and which
                    ' has none disabled, must already expose a gZWave object. Example: two enabled
                    ' interfaces, both InitFull, with gZWave still Nothing gives False. If either
                    ' interface is disabled, this network is not tested and cannot block.
                    If FirstNet.gZWave Is Nothing Then Return False 'don't start yet. Hase to be a valid network
                End If
            Next
            'Ok success. Good. Good. Good.
            If Not gProgStartDone Then Return False
            ' Reached when no network blocked. Networks skipped for lacking storage or interfaces
            ' do not block either.
            Return True
        Catch ex As Exception
            'Could not determine, so just go on the time factor
            Return True
        End Try
    End Function

#Region "Friendly Name Network Storage"
    ''' <summary>
    ''' Maps an upper-cased, eight-character HomeID to its display name. LoadNetFriendly fills it
    ''' from the Net_Friendly INI section and SaveFriendly writes it back.
    ''' </summary>
    Private gNetFriendly As ConcurrentDictionary(Of String, String)
    ''' <summary>
    ''' Set by the first successful GetFriendly so the INI section is read only once; calling
    ''' LoadNetFriendly directly does not set it.
    ''' </summary>
    Private Loaded As Boolean = False

    ''' <summary>
    ''' Reads numbered pairs HomeID_n and Name_n starting at n = 0. Reading stops at the first empty
    ''' HomeID, so entries after a gap are never read. A HomeID whose trimmed length is not eight is
    ''' skipped but still advances n.
    ''' </summary>
    Friend Sub LoadNetFriendly()
        'Net_Friendly, Name_0, Home_0
        If gNetFriendly Is Nothing Then gNetFriendly = New ConcurrentDictionary(Of String, String)
        ' Clearing first makes a reload replace the map instead of merging into it.
        gNetFriendly.Clear() 'reloading from INI, so clear it.
        Dim HID As String = ""
        Dim Friendly As String = ""
        Dim idx As Integer = 0
        Try
            Do While True
                HID = Util.GetINISetting("Net_Friendly", "HomeID_" & idx.ToString, "")
                If HID Is Nothing Then HID = ""
                ' Loop exit: with HomeID_0 and HomeID_1 present and HomeID_2 missing, exactly two
                ' entries are read.
                If String.IsNullOrEmpty(HID.Trim) Then Exit Do
                ' A malformed HomeID skips its Name_n as well, and reading moves on to the next
                ' index.
                If HID.Trim.Length <> 8 Then idx += 1 : Continue Do
                HID = HID.Trim.ToUpper
                Friendly = Util.GetINISetting("Net_Friendly", "Name_" & idx.ToString, "")
                If Friendly Is Nothing Then Friendly = ""
                ' A blank name falls back to "Network " followed by the eight HomeID characters.
                If String.IsNullOrEmpty(Friendly.Trim) Then Friendly = "Network " & HID
                Try
                    ' TryAdd fails on a duplicate HomeID. When the INI lists the same network
                    ' twice, the first name is kept and a warning is logged.
                    If Not gNetFriendly.TryAdd(HID, Friendly) Then Util.LogWarning("Error adding network friendly name for network.  Net=" & HID)
                Catch ex As Exception
                    Util.LogWarning("Exception adding network friendly name for network.  Net=" & HID & ", Exception=" & ex.Message)
                End Try
                idx += 1 'increment the counter
            Loop
        Catch ex As Exception
            Util.LogError("Exception loading network friendly names from INI file: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Rewrites the whole Net_Friendly section from the in-memory map. It leaves the INI untouched
    ''' when hs is Nothing. The section is cleared before the emptiness checks, so an empty map
    ''' leaves an empty section.
    ''' </summary>
    Friend Sub SaveFriendly()
        Try
            If hs Is Nothing Then Exit Sub

            'first clear the INI section
            Util.ClearINISection("Net_Friendly")

            'bail if nothing to save
            If gNetFriendly Is Nothing Then Exit Sub
            If gNetFriendly.Count < 1 Then Exit Sub

            Dim HID As String = ""
            Dim Friendly As String = ""
            Dim keys() As String = Nothing
            Dim idx As Integer = 0

            ' The keys are snapshotted into an array first, so entries added or removed during the
            ' save do not change the set being written.
            keys = gNetFriendly.Keys.ToArray
            For Each HID In keys
                If HID Is Nothing Then HID = ""
                If String.IsNullOrEmpty(HID.Trim) Then Continue For
                If HID.Trim.Length <> 8 Then Continue For
                ' LoadNetFriendly and AddFriendly store keys already trimmed and upper-cased, so
                ' this normalized form is the key TryGetValue needs.
                HID = HID.Trim.ToUpper
                'Get the friendly name
                Try
                    If Not gNetFriendly.TryGetValue(HID, Friendly) Then Friendly = Nothing
                Catch ex As Exception
                    Friendly = Nothing
                End Try
                If Friendly Is Nothing Then Friendly = "Network " & HID.Trim
                If String.IsNullOrEmpty(Friendly.Trim) Then Friendly = "Network " & HID.Trim
                'save the HID and the friendly name to the INI file
                Util.SaveINISetting("Net_Friendly", "HomeID_" & idx.ToString, HID, "")
                Util.SaveINISetting("Net_Friendly", "Name_" & idx.ToString, Friendly.Trim, "")
                ' idx advances only for entries that were written, so skipped keys leave no gap in
                ' the numbering. This matters because LoadNetFriendly stops at the first missing
                ' HomeID_n.
                idx += 1
            Next

        Catch ex As Exception
            Util.LogError("Exception saving network friendly names: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the stored name or an empty string. The HomeID is trimmed and upper-cased, and it
    ''' must be eight characters and not "00000000". A HomeID with no entry also yields "", because
    ''' the dictionary indexer raises for a missing key and the Catch supplies the empty value.
    ''' </summary>
    Friend Function GetFriendly(ByVal HID As String) As String
        ' When hs is Nothing, nothing is loaded and every call returns an empty string.
        If hs Is Nothing Then Return ""
        If Not Loaded Then
            Try
                LoadNetFriendly()
                Loaded = True
            Catch ex As Exception
                Util.LogError("Exception loading network friendly names: " & ex.Message)
                Return ""
            End Try
        End If
        If HID Is Nothing Then Return ""
        If String.IsNullOrEmpty(HID.Trim) Then Return ""
        HID = HID.Trim.ToUpper
        If HID.Length <> 8 Then Return ""
        If HID = "00000000" Then Return ""

        Dim rv As String = ""
        Try
            rv = gNetFriendly(HID)
        Catch ex As Exception
            rv = ""
        End Try
        Return rv
    End Function

    ''' <summary>
    ''' Removes the in-memory entry only; the INI keeps it until the next SaveFriendly. Returns True
    ''' when the map or the entry is absent, and the TryRemove result otherwise. Returns False if
    ''' anything raises, such as a Nothing HID reaching Trim.
    ''' </summary>
    Friend Function RemoveFriendly(ByVal HID As String) As Boolean
        If gNetFriendly Is Nothing Then Return True
        Dim rv As String = ""
        Try
            If gNetFriendly.ContainsKey(HID.Trim.ToUpper) Then
                Return gNetFriendly.TryRemove(HID.Trim.ToUpper, rv)
            Else
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Byte form: requires exactly four bytes that ValidHomeID accepts. It then converts them with
    ''' Util.HomeIDRawToString and defers to the string overload, which applies its own length and
    ''' value checks.
    ''' </summary>
    Friend Function GetFriendly(ByVal HIDRaw() As Byte) As String
        If HIDRaw Is Nothing Then Return ""
        If HIDRaw.Length <> 4 Then Return ""
        If Not ValidHomeID(HIDRaw) Then Return ""
        Return GetFriendly(Util.HomeIDRawToString(HIDRaw))
    End Function

    ''' <summary>
    ''' Validates the HomeID twice: as text, and again as four raw bytes after
    ''' Util.HomeIDRawFromString. It then replaces any existing name and persists the whole map at
    ''' once through SaveFriendly. Returns False for a rejected HomeID or a failed insert.
    ''' </summary>
    Friend Function AddFriendly(ByVal HID As String, ByVal Friendly As String) As Boolean
        Try
            If HID Is Nothing Then Return False
            If String.IsNullOrEmpty(HID.Trim) Then Return False
            HID = HID.Trim.ToUpper
            If HID.Length <> 8 Then Return False
            If HID = "00000000" Then Return False
            Dim HIDRaw() As Byte = Util.HomeIDRawFromString(HID)
            If Not ValidHomeID(HIDRaw) Then Return False

            If Friendly Is Nothing Then Friendly = ""
            If String.IsNullOrEmpty(Friendly.Trim) Then Friendly = "Network " & HID
            If gNetFriendly Is Nothing Then gNetFriendly = New ConcurrentDictionary(Of String, String)
            ' Remove-then-add gives replace semantics. A failed remove is ignored; in that case
            ' TryAdd below fails and the method returns False.
            If gNetFriendly.ContainsKey(HID) Then
                Try
                    Dim rv As String = ""
                    gNetFriendly.TryRemove(HID, rv)
                Catch tex As Exception
                End Try
            End If
            Try
                If Not gNetFriendly.TryAdd(HID, Friendly) Then Return False
            Catch tex As Exception
                Return False
            End Try
            ' SaveFriendly logs its own errors, so True here means the map changed, not
            ' necessarily that the INI write succeeded.
            SaveFriendly()
            Return True
        Catch ex As Exception
            Util.LogError("Exception adding network friendly name for Net=" & HID & " : " & ex.Message)
            Return False
        End Try
    End Function
#End Region

#Region "Z-Wave Networks"
    ''' <summary>
    ''' Network objects keyed by their HomeID string. IFStuff_Create and the clsZWStuff constructor
    ''' refuse to work for a HomeID that is not in this dictionary.
    ''' </summary>
    Private gZWNetworks As ConcurrentDictionary(Of String, clsZWNetwork_V3dot0)

    ''' <summary>
    ''' Registers a network under AddNet.HomeID, used as given without trimming or upper-casing, and
    ''' then restores its saved settings. An existing key returns True at once and keeps the stored
    ''' object.
    ''' </summary>
    Friend Function Network_Add(ByRef AddNet As clsZWNetwork_V3dot0) As Boolean
        'the source of the network object should be from the device manager, so it should already have and be listed 
        'with the network companies, not an issue

        If AddNet Is Nothing Then Return False
        If gZWNetworks Is Nothing Then gZWNetworks = New ConcurrentDictionary(Of String, clsZWNetwork_V3dot0)

        Dim sKey As String = ""
        Try
            sKey = AddNet.HomeID
            If String.IsNullOrEmpty(sKey.Trim) Then Return False
            If gZWNetworks.ContainsKey(sKey) Then Return True
        Catch ex As Exception
            Util.LogDebug("Exception (stage 1) in Network_Add: " & ex.Message)
            Return False
        End Try
        Try
            ' This second check is separate from the first. The update branch below is reached
            ' only if another caller adds the same key between the two checks. TryUpdate then
            ' swaps in AddNet only if the stored value is still oldNet.
            If Not gZWNetworks.ContainsKey(sKey) Then
                'Add a brand new network
                If Not gZWNetworks.TryAdd(sKey, AddNet) Then
                    Util.LogError("Error, could not add network (1): " & sKey)
                    Return False
                End If
                ' Settings are restored only after a successful insert; a failed TryAdd returns
                ' before the object is touched.
                Util.RestoreNetworkSettings(AddNet)
            Else
                'Get the current version of the object
                Dim oldNet As clsZWNetwork_V3dot0 = Nothing
                Try
                    oldNet = gZWNetworks(sKey)
                Catch ex As Exception
                    oldNet = Nothing
                End Try
                If oldNet Is Nothing Then
                    'Something went wrong, there is no old version of this network, the key should be for another value for another HID
                    Return False
                End If
                'Update the prior object with the new one.
                Try
                    If Not gZWNetworks.TryUpdate(sKey, AddNet, oldNet) Then
                        Util.LogError("Error, could not update network (2): " & sKey)
                        Return False
                    End If
                    Util.RestoreNetworkSettings(AddNet)
                Catch ex As Exception
                    Return False
                End Try
            End If
        Catch ex As Exception
            Util.LogDebug("Exception (stage 2) in Network_Add: " & ex.Message)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Creates and registers an empty network object from a four-byte HomeID, keyed by the string
    ''' from Util.HomeIDRawToString. As in Network_Add, an existing key counts as success and the
    ''' stored object is kept.
    ''' </summary>
    Friend Function Network_Add_New(ByVal HomeRaw() As Byte) As Boolean
        If HomeRaw Is Nothing Then Return False
        If HomeRaw.Length <> 4 Then Return False
        If gZWNetworks Is Nothing Then gZWNetworks = New ConcurrentDictionary(Of String, clsZWNetwork_V3dot0)
        Dim sKey As String = ""
        Dim NewNet As clsZWNetwork_V3dot0 = Nothing
        Try
            sKey = Util.HomeIDRawToString(HomeRaw)
            If String.IsNullOrEmpty(sKey.Trim) Then Return False
            If gZWNetworks.ContainsKey(sKey) Then Return True
            NewNet = New clsZWNetwork_V3dot0
            NewNet.HomeIDRaw = HomeRaw
        Catch ex As Exception
            Util.LogDebug("Exception (stage 1) in Network_Add_FromRaw: " & ex.Message)
            Return False
        End Try
        Try
            If Not gZWNetworks.TryAdd(sKey, NewNet) Then
                Util.LogError("Error, could not add a new network: " & sKey)
                Return False
            End If
            Util.RestoreNetworkSettings(NewNet)
        Catch ex As Exception
            Util.LogDebug("Exception (stage 2) in Network_Add_FromRaw: " & ex.Message)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Deletes each of the network's scenes from the database, clears them from the object, then
    ''' drops the network from the dictionary. An unknown HomeID counts as already removed and
    ''' returns True. Errors while deleting individual scenes are ignored, so one bad scene does not
    ''' stop the rest.
    ''' </summary>
    Friend Function Network_Remove(ByVal HID As String) As Boolean
        If HID Is Nothing Then Return False
        If String.IsNullOrEmpty(HID.Trim) Then Return False
        HID = HID.Trim.ToUpper
        If Not gZWNetworks.ContainsKey(HID) Then Return True
        Try
            'Clear any scenes that are connected to this network from the database
            Dim oldNet As clsZWNetwork_V3dot0 = Nothing
            Try
                oldNet = gZWNetworks(HID)
            Catch ex As Exception
                oldNet = Nothing
            End Try
            If oldNet IsNot Nothing Then
                If oldNet.Scene_Count > 0 Then
                    Dim tmpScene As clsZWScene = Nothing
                    For index As Integer = 0 To oldNet.Scene_Count_MinusOne
                        Try
                            tmpScene = oldNet.Scene_Get_ByIndex(index)
                            If tmpScene Is Nothing Then Continue For
                            DoDBConfigItem(Util.DBDoWhat.DeleteZWScene, tmpScene, 0)
                        Catch ex As Exception
                        End Try
                    Next
                    'now remove the scenes from the network object
                    Try
                        ' Runs after the database deletes, so the scenes are gone from both stores
                        ' before the network itself is removed.
                        oldNet.Scene_ClearAll(True)
                    Catch ex As Exception
                    End Try
                End If
            End If
            ' TryRemove writes the removed object into oldNet; False means another caller removed
            ' it first.
            If Not gZWNetworks.TryRemove(HID, oldNet) Then Return False
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    Friend Function Network_Count() As Integer
        If gZWNetworks Is Nothing Then Return 0
        Return gZWNetworks.Count
    End Function

    ''' <summary>
    ''' Upper bound for 0-based loops. With no dictionary it returns 0, but with an empty dictionary
    ''' it returns -1, so a For loop up to it runs zero times.
    ''' </summary>
    Friend Function Network_Count_MinusOne() As Integer
        If gZWNetworks Is Nothing Then Return 0
        Return gZWNetworks.Count - 1
    End Function

    ''' <summary>
    ''' Returns an array copy of the values, or Nothing rather than an empty array when there are
    ''' none; callers test for Nothing.
    ''' </summary>
    Friend Function Network_Get_All() As clsZWNetwork_V3dot0()
        If gZWNetworks Is Nothing Then Return Nothing
        If gZWNetworks.Count < 1 Then Return Nothing
        Return gZWNetworks.Values.ToArray
    End Function

    ''' <summary>
    ''' Returns whichever network the dictionary enumerates first. ConcurrentDictionary does not
    ''' define its enumeration order, so the choice is only meaningful when exactly one network
    ''' exists, which is how GetNodeIF uses it.
    ''' </summary>
    Friend Function Network_Get_One() As clsZWNetwork_V3dot0
        If gZWNetworks Is Nothing Then Return Nothing
        If gZWNetworks.Count < 1 Then Return Nothing
        Dim AllNets() As clsZWNetwork_V3dot0 = Nothing
        AllNets = gZWNetworks.Values.ToArray
        If AllNets Is Nothing Then Return Nothing
        Return AllNets(0)
    End Function

    ''' <summary>
    ''' True when the named network exists and some other network with a gZWave object has exactly
    ''' one fully initialized non-installer interface. That interface must also have
    ''' CTRL_SupportsExplorer and CTRL_IsSUCorSISorPrimary set. Example: one such interface gives
    ''' ChkCount = 1 and ChkCount2 = 1, so True; two non-installer interfaces give ChkCount2 = 2,
    ''' and that network is passed over.
    ''' </summary>
    Friend Function Network_Can_Create_Inclusion(ByVal HID As String) As Boolean
        Dim CurNet As clsZWNetwork_V3dot0 = Nothing
        Try
            CurNet = Network_Get_30(HID)
        Catch ex As Exception
            CurNet = Nothing
        End Try
        If CurNet Is Nothing Then Return False
        'Go through all of the interfaces and see if there are at least two non-install capable networks
        Dim AllNets() As clsZWNetwork_V3dot0 = Nothing
        Try
            AllNets = Network_Get_All()
        Catch ex As Exception
            AllNets = Nothing
        End Try
        If AllNets Is Nothing Then Return False
        ' At least two networks are needed because the named network itself is excluded from the
        ' search.
        If AllNets.Length < 2 Then Return False
        Dim ChkCount As Integer = 0
        Dim ChkCount2 As Integer = 0
        Dim ChkStuff As clsZWDataManager.clsZWStuff = Nothing
        Dim curAPI As ZWaveAPI = Nothing
        Try
            For Each AllNet As clsZWNetwork_V3dot0 In AllNets
                ' Both counters restart for each candidate network, so the exactly-one test
                ' applies to that network alone.
                ChkCount = 0
                ChkCount2 = 0
                If AllNet.gZWave Is Nothing Then Continue For
                If AllNet.HomeID = CurNet.HomeID Then Continue For
                ChkStuff = AllNet.GetStuff
                If ChkStuff Is Nothing Then Continue For
                For index As Integer = 0 To ChkStuff.IFace_Count_MinusOne
                    curAPI = ChkStuff.IFace_Get_ByIndex(index)
                    If curAPI Is Nothing Then Continue For
                    If curAPI.InitFull AndAlso Not curAPI.CTRL_IsInstaller Then ChkCount2 += 1
                    If curAPI.InitFull AndAlso Not curAPI.CTRL_IsInstaller AndAlso curAPI.CTRL_SupportsExplorer AndAlso curAPI.CTRL_IsSUCorSISorPrimary Then ChkCount += 1
                Next
                If ChkCount = 1 And ChkCount2 = 1 Then Return True
            Next
        Catch ex As Exception
            If gDebugLog Then Util.LogDebug("Exception going through networks to see if an Inclusion Controller can be made: " & ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Decides in three stages. First, the API itself must be fully initialized, not an installer,
    ''' and have CTRL_SupportsExplorer and CTRL_IsSUCorSISorPrimary set. Second, its own network
    ''' must hold no more than one interface. Third, some other network with a gZWave object must
    ''' hold at least one interface meeting those same flags. Any failed stage or exception yields
    ''' False.
    ''' </summary>
    Friend Function Interface_Can_Be_Inclusion(ByRef API As ZWaveAPI) As Boolean
        'test for a network conflict where an inclusion controller would be making another
        'inclusion controller or an inclusion controller can be potentially made from the interface
        'Interface should not be null
        If API Is Nothing Then Return False
        If Not API.InitFull Then Return False
        If API.CTRL_IsInstaller Then Return False
        If Not API.CTRL_SupportsExplorer Then Return False
        If Not API.CTRL_IsSUCorSISorPrimary Then Return False
        'if we've got here then this is a potential inclusion controller

        'Go through all of the interfaces and see if there are at least two non-install capable networks
        Dim AllNets() As clsZWNetwork_V3dot0 = Nothing
        Try
            AllNets = Network_Get_All()
        Catch ex As Exception
            AllNets = Nothing
        End Try
        If AllNets Is Nothing Then Return False
        If AllNets.Length < 2 Then Return False
        Dim ChkCount As Integer = 0
        Dim ChkCount2 As Integer = 0
        Dim ChkStuff As clsZWDataManager.clsZWStuff = Nothing
        Dim curAPI As ZWaveAPI = Nothing
        Try
            ' CTRL_IsSUCorSISorPrimary is already known to be True here, so this rejects an API
            ' whose CTRL_NodeCountLocal exceeds 1. For example, a count of 3 returns False and a
            ' count of 1 continues.
            If API.CTRL_IsSUCorSISorPrimary AndAlso (API.CTRL_NodeCountLocal > 1) Then Return False
            For Each AllNet As clsZWNetwork_V3dot0 In AllNets
                ChkCount = 0
                If AllNet.gZWave Is Nothing Then Continue For
                If AllNet.HomeID <> API.CTRL_HomeID Then Continue For
                'this is the network that the interface is assigned to
                ChkStuff = AllNet.GetStuff
                If ChkStuff Is Nothing Then Return False
                For index As Integer = 0 To ChkStuff.IFace_Count_MinusOne
                    curAPI = ChkStuff.IFace_Get_ByIndex(index)
                    If curAPI Is Nothing Then Continue For
                    ChkCount += 1
                Next
                ' Counts the non-Nothing entries on the API's own network; two or more means the
                ' network is shared and the API does not qualify. Only the first network whose
                ' HomeID matches is examined.
                If ChkCount > 1 Then Return False 'the network already has more than one interface and it doesn't qualify
                Exit For 'only one interface, so don't go through the others
            Next
            'it's a potetial inclusion controller, so check to see if there is another network that a new inclusion controller can be made from
            For Each AllNet As clsZWNetwork_V3dot0 In AllNets
                ChkCount = 0
                If AllNet.gZWave Is Nothing Then Continue For
                If AllNet.HomeID = API.CTRL_HomeID Then Continue For
                'this is a different network in case an inclusion controller can be made from it
                ChkStuff = AllNet.GetStuff
                If ChkStuff Is Nothing Then Continue For
                For index As Integer = 0 To ChkStuff.IFace_Count_MinusOne
                    curAPI = ChkStuff.IFace_Get_ByIndex(index)
                    If curAPI Is Nothing Then Continue For
                    If curAPI.InitFull AndAlso Not curAPI.CTRL_IsInstaller AndAlso curAPI.CTRL_SupportsExplorer AndAlso curAPI.CTRL_IsSUCorSISorPrimary Then ChkCount += 1
                Next
                If ChkCount > 0 Then Return True 'Another network that can be a new inclusion controller has been found
            Next
        Catch ex As Exception
            If gDebugLog Then Util.LogDebug("Exception going through networks to see if an Inclusion Controller can be made to go with " & API.gFriendlyName & ": " & ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Normalizes the HomeID and returns the registered network or Nothing. The Try covers a
    ''' removal that happens between ContainsKey and the indexer read.
    ''' </summary>
    Friend Function Network_Get_30(ByVal HID As String) As clsZWNetwork_V3dot0
        If HID Is Nothing Then Return Nothing
        If String.IsNullOrEmpty(HID.Trim) Then Return Nothing
        HID = HID.Trim.ToUpper
        If Not gZWNetworks.ContainsKey(HID) Then Return Nothing
        'Get the current version of the object
        Dim CurNet As clsZWNetwork_V3dot0 = Nothing
        Try
            CurNet = gZWNetworks(HID)
        Catch ex As Exception
            CurNet = Nothing
        End Try
        Return CurNet
    End Function

    ''' <summary>
    ''' Raw-byte overload: it does no byte validation of its own; the string conversion and
    ''' Network_Get_30 decide the result.
    ''' </summary>
    Friend Function Network_Get(ByVal HIDRaw() As Byte) As clsZWNetwork_V3dot0
        Return Network_Get_30(Util.HomeIDRawToString(HIDRaw))
    End Function

    Friend Function Network_Exists(ByVal HID As String) As Boolean
        If HID Is Nothing Then Return False
        If String.IsNullOrEmpty(HID.Trim) Then Return False
        HID = HID.Trim.ToUpper
        Return gZWNetworks.ContainsKey(HID)
    End Function

    Friend Function Network_Exists(ByVal HIDRawIn() As Byte) As Boolean
        Return Network_Exists(Util.HomeIDRawToString(HIDRawIn))
    End Function

    ''' <summary>
    ''' Guards Network_Check_Change against overlap: a call made while one is running returns at
    ''' once. The flag is set at entry and cleared at the end of the method.
    ''' </summary>
    Private inCheckChange As Boolean = False
    ''' <summary>
    ''' Reconciles interfaces with networks in three passes. For each network it refreshes the node
    ''' list, makes sure a clsZWStuff exists, and moves interfaces whose reported HomeID differs to
    ''' the matching network. It then attaches every configured API in HSPI.gInterfaceSettings to
    ''' its network's storage. Finally it logs devices whose root node or network can no longer be
    ''' found.
    ''' </summary>
    Friend Sub Network_Check_Change()
        If inCheckChange Then Exit Sub
        inCheckChange = True

        Dim CurNet As clsZWNetwork_V3dot0 = Nothing
        Dim CurStuff As clsZWDataManager.clsZWStuff = Nothing
        Dim API As ZWaveAPI = Nothing
        Dim bBreak As Boolean = False

        Try
            If gZWNetworks Is Nothing Then Exit Try
            If gZWNetworks.Count < 1 Then Exit Try
            If gZWNetworks.Values Is Nothing Then Exit Try
            For Each CurNet In gZWNetworks.Values
                If CurNet Is Nothing Then
                    gZWNetworks.TryRemove(CurNet.HomeID, CurNet)
                    Continue For
                End If
                If Not ValidHomeID(CurNet.HomeIDRaw) Then Continue For
                CurNet.UpdateNodeList()

                Dim NodeCount As Integer = CurNet.NodeCount
' GoTo nextnode restarts the interface scan for the same network. After IFace_Remove_ByIndex
' shifts the list, going on with the old index would skip an entry: removing index 1 of [A, B, C]
' moves C into index 1, so the scan restarts from 0.
nextnode:
                Do
                    CurStuff = Nothing
                    Try
                        ' CurStuff is fetched again on each restart because the move branch below
                        ' points it at the destination network's storage.
                        CurStuff = IFStuff_Get(CurNet.HomeID)
                    Catch ex As Exception
                        CurStuff = Nothing
                    End Try
                    If CurStuff Is Nothing Then
                        'no storage object exists for the class object or the interfaces list yet, so create it
                        IFStuff_Create(CurNet.HomeID)
                        'update the pointer to the object
                        Try
                            CurStuff = IFStuff_Get(CurNet.HomeID)
                        Catch ex As Exception
                            CurStuff = Nothing
                        End Try
                        'if we have an object, go through the interfaces and look for invalid ones which would be moved to another network or are on the wrong network
                        If CurStuff IsNot Nothing Then
                            ' Reading gZWave runs the property getter, which may build or rebuild
                            ' the storage's clsZwave through gZWave_ReInit; the If body itself is
                            ' empty.
                            If CurStuff.gZWave Is Nothing Then
                            End If
                        End If
                    End If

                    'Now make sure that each one of the interfaces assigned to the network actually is assigned network to correct object.
                    If CurStuff IsNot Nothing AndAlso CurStuff.IFace_Count > 0 Then
                        For iindex As Integer = 0 To CurStuff.IFace_Count_MinusOne
                            bBreak = False
                            API = CurStuff.IFace_Get_ByIndex(iindex)
                            ' A Nothing entry is removed and the scan starts over for this
                            ' network.
                            If API Is Nothing Then
                                'this interface is invalid
                                CurStuff.IFace_Remove_ByIndex(iindex)
                                GoTo nextnode
                            End If
                            ' Only an interface that reports a valid HomeID can be compared with
                            ' its network; one without a HomeID yet stays where it is.
                            If API.ValidHomeID Then
                                If API.CTRL_HomeID <> CurNet.HomeID Then
                                    'this interface is on the wrong network
                                    Util.LogWarning("Interface " & API.gFriendlyName & " (" & API.CTRL_HomeID & ", " & API.CTRL_Node.ToString & ") has changed networks - moving the interface object to the correct network.")
                                    Try
                                        'Now remove it from the existing tree
                                        CurStuff.IFace_Remove_ByIndex(iindex)
                                    Catch ex As Exception
                                    End Try
                                    'now put it on the tree it is supposed to be on
                                    Dim RightNet As clsZWNetwork_V3dot0 = Nothing
                                    Try
                                        RightNet = DM.Network_Get_30(API.CTRL_HomeID)
                                    Catch ex As Exception
                                        RightNet = Nothing
                                    End Try
                                    ' When the destination network does not exist yet, it is
                                    ' created from the interface's raw HomeID. If that fails,
                                    ' bBreak ends processing of the current network.
                                    If RightNet Is Nothing Then
                                        'create it
                                        If Not Network_Add_New(API.CTRL_HomeIDRaw) Then
                                            Util.LogError("Error, could not create a new network from interface " & API.gFriendlyName & ". Perhaps the HomeID is no longer valid.")
                                            ' bBreak leaves this For and then the surrounding Do.
                                            ' The current network's remaining interfaces are not
                                            ' checked in this call, while the outer loop goes on
                                            ' to the next network.
                                            bBreak = True
                                            Exit For
                                        End If
                                        'Now get the network object
                                        Try
                                            RightNet = DM.Network_Get_30(API.CTRL_HomeID)
                                        Catch ex As Exception
                                            RightNet = Nothing
                                        End Try
                                        If RightNet Is Nothing Then
                                            bBreak = True
                                            Exit For
                                        End If
                                    End If
                                    'Now add the interface to the right place
                                    CurStuff = Nothing
                                    Try
                                        CurStuff = IFStuff_Get(RightNet.HomeID)
                                    Catch ex As Exception
                                        CurStuff = Nothing
                                    End Try
                                    If CurStuff Is Nothing Then
                                        'no storage object exists for the class object or the interfaces list yet, so create it
                                        IFStuff_Create(RightNet.HomeID)
                                        'update the pointer to the object
                                        Try
                                            CurStuff = IFStuff_Get(RightNet.HomeID)
                                        Catch ex As Exception
                                            CurStuff = Nothing
                                        End Try
                                        'if we have an object, go through the interfaces and look for invalid ones which would be moved to another network or are on the wrong network
                                        If CurStuff IsNot Nothing Then
                                            If CurStuff.gZWave Is Nothing Then
                                            End If
                                        End If
                                    End If
                                    If CurStuff IsNot Nothing Then
                                        'found the right place, so add it to the right object
                                        If CurStuff.gZWave IsNot Nothing Then CurStuff.gZWave.Init_clsZWave()
                                        ' IFace_Add refuses a duplicate friendly name, a HomeID
                                        ' mismatch or a node ID already stored. Because the
                                        ' interface has already been removed from the old list, a
                                        ' refusal here also stops work on this network.
                                        If Not CurStuff.IFace_Add(API) Then
                                            Util.LogError("Error, interface " & API.gFriendlyName & " failed to be added to the new network for HomeID " & API.CTRL_HomeID)
                                            bBreak = True
                                            Exit For
                                        Else
                                            'Since the interface was able to be added back to the object on the right network,
                                            'save the settings in
                                            Util.SaveSettings(False)
                                        End If
                                    End If
                                    ' After a successful move, the source network's scan restarts
                                    ' from index 0.
                                    GoTo nextnode
                                End If
                            End If
                        Next
                        If bBreak Then Exit Do
                    End If
                    Exit Do
                Loop
            Next

            'Now make sure all of the API objects are associated to the right zwave class object.
            Try
                ' Second pass: walks HSPI.gInterfaceSettings by index rather than the networks, so
                ' an interface whose network object is missing gets one created on the spot.
                If HSPI.gInterfaceSettings Is Nothing Then Exit Try
                If HSPI.gInterfaceSettings.Count < 1 Then Exit Try
                For Index As Integer = 0 To HSPI.gInterfaceSettings.Count - 1
                    Dim outST As Interface_INI_Data = HSPI.gInterfaceSettings.GetByIndex(Index)
                    If outST Is Nothing Then Continue For
                    If outST.API Is Nothing Then Continue For
                    If Not outST.API.ValidHomeID Then Continue For
                    Try
                        CurNet = gZWNetworks.Item(outST.API.CTRL_HomeID)
                    Catch ex As Exception
                        CurNet = Nothing
                    End Try
                    If CurNet Is Nothing Then
                        'Try one more time to create the network object
                        If Not Network_Add_New(outST.API.CTRL_HomeIDRaw) Then Continue For
                        Try
                            CurNet = gZWNetworks.Item(outST.API.CTRL_HomeID)
                        Catch ex As Exception
                            CurNet = Nothing
                        End Try
                    End If
                    If CurNet Is Nothing Then Continue For
                    CurStuff = Nothing
                    CurStuff = CurNet.GetStuff
                    If CurStuff Is Nothing Then
                        Try
                            IFStuff_Create(CurNet.HomeID)
                            CurStuff = IFStuff_Get(CurNet.HomeID)
                            If CurStuff IsNot Nothing Then
                                If CurStuff.gZWave Is Nothing Then
                                End If
                            End If
                        Catch ex As Exception
                            CurStuff = Nothing
                        End Try
                    End If
                    If CurStuff Is Nothing Then Continue For
                    ' Init_clsZWave runs on every pass before interfaces are attached to this
                    ' storage.
                    If CurStuff.gZWave IsNot Nothing Then CurStuff.gZWave.Init_clsZWave()
                    'If the interface is not in the network object, then add it
                    If CurStuff.IFace_Count = 0 Then
                        ' Empty storage: an API that is missing or not yet initialized goes in at
                        ' index 0 when its setting is IsMain, otherwise at the end. A fully
                        ' initialized installer follows the same IsMain rule. A fully initialized
                        ' non-installer is added only when its chip type is 5, and then at index 0
                        ' when CTRL_IsSUCorSISorPrimary is set.
                        If outST.API Is Nothing OrElse Not outST.API.InitFull Then
                            'not init'ed yet, so add as a temp interface
                            If outST.IsMain Then
                                CurStuff.IFace_Add(outST.API, True)
                            Else
                                CurStuff.IFace_Add(outST.API)
                            End If
                        Else
                            'Normally we should add it, but if it is an installer, then the rules are different
                            If outST.API.CTRL_IsInstaller Then
                                'Installer, only add as if it were the main one if it is
                                If outST.IsMain Then
                                    CurStuff.IFace_Add(outST.API, True)
                                Else
                                    CurStuff.IFace_Add(outST.API)
                                End If
                            Else
                                If outST.API.CTRL_ChipType = 5 Then
                                    'Software based controller, also add as main if the chip is set that way
                                    If outST.API.CTRL_IsSUCorSISorPrimary Then
                                        CurStuff.IFace_Add(outST.API, True)
                                    Else
                                        CurStuff.IFace_Add(outST.API)
                                    End If
                                End If
                            End If
                        End If
                    Else
                        'the network already contains some interfaces, so see if they actually have these interfaces, if not add it only if the node ID is not already used
                        Dim StuffNodeAPINode As ZWaveAPI = Nothing
                        ' Storage that already has interfaces: for each stored entry whose node
                        ' differs from this API's node, the same add rules are tried. Repeats
                        ' across the loop change nothing further, because IFace_Add refuses a
                        ' second API with the same friendly name or node ID. Nothing is added when
                        ' this API's node is invalid or the API is not fully initialized.
                        For iindex As Integer = 0 To CurStuff.IFace_Count_MinusOne
                            StuffNodeAPINode = CurStuff.IFace_Get_ByIndex(iindex)
                            If StuffNodeAPINode Is Nothing Then Continue For
                            If ZWave_Utils.ValidNode(outST.API.CTRL_Node) AndAlso outST.API.InitFull Then
                                If StuffNodeAPINode.CTRL_Node = outST.API.CTRL_Node Then
                                    Continue For
                                Else
                                    If outST.API Is Nothing OrElse Not outST.API.InitFull Then
                                        'not init'ed yet, so add as a temp interface
                                        If outST.IsMain Then
                                            CurStuff.IFace_Add(outST.API, True)
                                        Else
                                            CurStuff.IFace_Add(outST.API)
                                        End If
                                    Else
                                        'Normally we should add it, but if it is an installer, then the rules are different
                                        If outST.API.CTRL_IsInstaller Then
                                            'Installer, only add as if it were the main one if it is
                                            If outST.IsMain Then
                                                CurStuff.IFace_Add(outST.API, True)
                                            Else
                                                CurStuff.IFace_Add(outST.API)
                                            End If
                                        Else
                                            If outST.API.CTRL_ChipType = 5 Then
                                                'Software based controller, also add as main if the chip is set that way
                                                If outST.API.CTRL_IsSUCorSISorPrimary Then
                                                    CurStuff.IFace_Add(outST.API, True)
                                                Else
                                                    CurStuff.IFace_Add(outST.API)
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
            Catch ex As Exception
                If Util.Erl() = 0 Then
                    Util.LogError("Exception in Network_Check_Change checking for ISet APIs to be added to clsZWave. Ex=" & ex.Message)
                Else
                    Util.LogError("Exception in Network_Check_Change checking for ISet APIs to be added to clsZWave.(" & Util.Erl.ToString & ") Ex=" & ex.Message)
                End If
            End Try
            'Now look at devices to see if their network association is valid
            If DM.Device_Count > 0 Then
                ' Third pass only logs. A device with a valid HomeID whose ZWRoot is missing, or
                ' whose network is no longer registered, produces a warning and is not changed or
                ' removed.
                Dim zd As clsZWaveDevice = Nothing
                Dim tmpDevs() As clsZWaveDevice = Nothing
                tmpDevs = DM.Device_Get_All
                If tmpDevs IsNot Nothing AndAlso tmpDevs.Count > 0 Then
                    For Each zd In tmpDevs
                        If zd Is Nothing Then Continue For
                        If ValidHomeID(zd.HomeIDRaw) Then
                            If ZWave_Utils.ValidNode(zd.Node_ID) Then
                                If zd.ZWRoot Is Nothing Then
                                    Util.LogWarning("In a check of the Z-Wave networks after a change, " & Util.DeviceName(zd) & " no longer has valid root node information.")
                                End If
                            End If
                            CurNet = Nothing
                            Try
                                CurNet = DM.Network_Get(zd.HomeIDRaw)
                            Catch ex As Exception
                                CurNet = Nothing
                            End Try
                            If CurNet Is Nothing Then
                                Util.LogWarning("In a check of the Z-Wave networks after a change, " & Util.DeviceName(zd) & " no longer has a valid Z-Wave network association. HID=" & zd.HomeID)
                            End If
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            If Util.Erl = 0 Then
                Util.LogError("Exception checking networks after a controller get function returned a HomeID: " & ex.Message)
            Else
                Util.LogError("Exception checking networks after a controller get function returned a HomeID (" & Util.Erl.ToString & "): " & ex.Message)
            End If
            inCheckChange = False
        End Try
nextnetwork:
        ' Reached whether or not an exception occurred, so the re-entrancy flag never stays set.
        inCheckChange = False
    End Sub

    ''' <summary>
    ''' Accepts exactly four bytes that are not all zero. This is the raw form used by
    ''' Network_Add_New and by the byte overloads of GetFriendly and IFStuff_Get.
    ''' </summary>
    Friend Shared Function ValidHomeID(ByVal HomeID() As Byte) As Boolean
        If HomeID Is Nothing Then Return False
        If HomeID.Length <> 4 Then Return False
        If HomeID(0) = &H0 And HomeID(1) = &H0 And HomeID(2) = &H0 And HomeID(3) = &H0 Then Return False
        Return True
    End Function

#End Region


#Region "Devices"
    ''' <summary>
    ''' Raised only after a device has been added to or removed from both the dictionary and the
    ''' database; failed operations do not raise it.
    ''' </summary>
    Public Event DevicesChanged()

    ''' <summary>
    ''' Devices keyed by "K" followed by the reference number, so reference 123 is stored under
    ''' "K123". gZWData uses the same keys, so the delete methods can drop both entries together.
    ''' </summary>
    Private gDevices As ConcurrentDictionary(Of String, clsZWaveDevice)

    ''' <summary>
    ''' Adds a device under its reference, then saves it to the database. If the save raises, the
    ''' dictionary entry is removed again so the two stores stay in step. A reference already
    ''' present is refused, with an error text that depends on hs.DeviceExistsRef.
    ''' </summary>
    Friend Function Device_Add(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If gDevices Is Nothing Then gDevices = New ConcurrentDictionary(Of String, clsZWaveDevice)
        Dim odv As clsZWaveDevice = Nothing
        Dim idx As Integer = 0
        If gDevices.ContainsKey("K" & zd.dvRef.ToString) Then
            odv = Nothing
            Try
                odv = gDevices("K" & zd.dvRef.ToString)
            Catch ex As Exception
                odv = Nothing
            End Try
            If odv IsNot Nothing Then
                If hs.DeviceExistsRef(zd.dvRef) Then
                    Util.LogError("Z-Wave device with reference number " & zd.dvRef.ToString & " cannot be added to the data manager because that reference ID already exists and exists in HomeSeer.", Nothing, "#FF0000")
                    Return False
                Else
                    Util.LogError("Z-Wave device with reference number " & zd.dvRef.ToString & " cannot be added to the data manager because that reference ID already exists.", Nothing, "#FF0000")
                    Return False
                End If
            End If
        End If
        Try
            If Not gDevices.TryAdd("K" & zd.dvRef.ToString, zd) Then
                Util.LogError("Data manager could not add a device with Ref ID=" & zd.dvRef.ToString & ".")
                Return False
            End If
        Catch ex As Exception
            Util.LogError("Data manager could not add a device with Ref ID=" & zd.dvRef.ToString & ". Exception=" & ex.Message)
            Return False
        End Try
        'write device to the database
        Try
            DoDBConfigItem(Util.DBDoWhat.SaveZWDevice, zd, zd.dvRef)
        Catch ex As Exception
            Util.LogError("New ZW device added to the system was NOT saved to the database. Ref=" & zd.dvRef.ToString & ", Node=" & zd.Node_ID.ToString)
            ' Rollback after the failed save; odv here only receives the out value of TryRemove.
            gDevices.TryRemove("K" & zd.dvRef.ToString, odv)
            Return False
        End Try
        RaiseEvent DevicesChanged()
        Return True
    End Function

    ''' <summary>
    ''' Marks the object Deleted before anything else, so the flag is set even when the device is
    ''' not registered. It then removes the device and its gZWData entry and deletes the database
    ''' record. Finally it clears the caller's variable through ByRef and calls hs.DeleteDevice when
    ''' hs.DeviceExistsRef reports the reference.
    ''' </summary>
    Friend Function Device_Delete(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        Dim odv As clsZWaveDevice = Nothing
        Dim zdv As clsZWaveDataV3dot0 = Nothing
        ' The reference is captured up front because zd is set to Nothing later, and the final
        ' delete through hs still needs it.
        Dim dvRef As Integer = zd.dvRef
        zd.Deleted = True
        ' A reference that is not registered counts as already deleted.
        If Not gDevices.ContainsKey("K" & dvRef.ToString) Then Return True
        Try
            If Not gDevices.TryRemove("K" & dvRef.ToString, odv) Then Return False
        Catch ex As Exception
            Return False
        End Try
        Try
            ' TryRemove returns False without raising when there is no data entry, and that result
            ' is ignored.
            gZWData.TryRemove("K" & dvRef.ToString, zdv)
        Catch ex As Exception
            Return False
        End Try
        'remove the device from the DB
        Try
            DoDBConfigItem(Util.DBDoWhat.DeleteZWDevice, Nothing, dvRef)
        Catch ex As Exception
            Util.LogError("Failed to remove ZW device from the database. Ref=" & zd.dvRef.ToString & ", Node=" & zd.Node_ID.ToString)
            Return False
        End Try
        ' Because zd is ByRef, this also clears the caller's variable.
        zd = Nothing

        Try
            ' Failures here are ignored; the device's dictionary, data and database records are
            ' already gone.
            If hs.DeviceExistsRef(dvRef) Then hs.DeleteDevice(dvRef)
        Catch ex As Exception
        End Try

        RaiseEvent DevicesChanged()
        Return True
    End Function

    ''' <summary>
    ''' Reference-number overload: refuses references below 1. It fetches the device object only so
    ''' the database call and the error message can use it, then removes the dictionary, data and
    ''' database entries. It neither sets Deleted nor calls hs.DeleteDevice.
    ''' </summary>
    Friend Function Device_Delete(ByVal dvRef As Integer) As Boolean
        If dvRef < 1 Then Return False
        Dim odv As clsZWaveDevice = Nothing
        Dim zdv As clsZWaveDataV3dot0 = Nothing
        If Not gDevices.ContainsKey("K" & dvRef.ToString) Then Return True
        'get the device so that we can delete it from the db
        Dim dv As clsZWaveDevice = Nothing
        Try
            dv = gDevices("K" & dvRef.ToString)
        Catch ex As Exception
            dv = Nothing
        End Try
        Try
            If Not gDevices.TryRemove("K" & dvRef.ToString, odv) Then Return False
        Catch ex As Exception
            Return False
        End Try
        Try
            gZWData.TryRemove("K" & dvRef.ToString, zdv)
        Catch ex As Exception
            Return False
        End Try
        'remove the device from the DB
        Try
            DoDBConfigItem(Util.DBDoWhat.DeleteZWDevice, dv, dvRef)
        Catch ex As Exception
            If dv IsNot Nothing Then
                Util.LogError("Failed to remove ZW device from the database. Ref=" & dv.dvRef.ToString & ", Node=" & dv.Node_ID.ToString)
            Else
                Util.LogError("Failed to remove ZW device from the database. Ref=" & dvRef.ToString)
            End If
            Return False
        End Try

        RaiseEvent DevicesChanged()
        Return True
    End Function

    ''' <summary>
    ''' Any failure, including a missing key, yields Nothing.
    ''' </summary>
    Friend Function Device_Get(ByVal dvRef As Integer) As clsZWaveDevice
        Dim odv As clsZWaveDevice = Nothing
        Try
            If gDevices.ContainsKey("K" & dvRef.ToString) Then
                odv = gDevices("K" & dvRef.ToString)
            Else
                odv = Nothing
            End If
        Catch ex As Exception
            odv = Nothing
        End Try
        Return odv
    End Function

    Friend Function Device_Exists(ByVal dvRef As Integer) As Boolean
        If gDevices Is Nothing Then Return False
        If gDevices.Count < 1 Then Return False
        Return gDevices.ContainsKey("K" & dvRef.ToString)
    End Function

    Friend Function Device_Get_All() As clsZWaveDevice()
        If gDevices Is Nothing Then Return Nothing
        If gDevices.Count < 1 Then Return Nothing
        Return gDevices.Values.ToArray
    End Function

    ''' <summary>
    ''' Returns Nothing rather than an empty list when there are no devices.
    ''' </summary>
    Friend Function Device_Get_All_Collection() As List(Of clsZWaveDevice)
        Dim rv As New List(Of clsZWaveDevice)
        If gDevices Is Nothing Then Return Nothing
        If gDevices.Count < 1 Then Return Nothing
        rv.InsertRange(0, gDevices.Values)
        Return rv
    End Function

    Friend Function Device_Count() As Integer
        If gDevices Is Nothing Then Return 0
        Return gDevices.Count
    End Function

    ''' <summary>
    ''' Same bounds as Network_Count_MinusOne: 0 with no dictionary, -1 when the dictionary is
    ''' empty.
    ''' </summary>
    Friend Function Device_Count_MinusOne() As Integer
        If gDevices Is Nothing Then Return 0
        Return gDevices.Count - 1
    End Function
#End Region

#Region "gZWData"
    ''' <summary>
    ''' Per-device data keyed by "K" plus the reference number, matching gDevices so both delete
    ''' overloads can remove the entry.
    ''' </summary>
    Private gZWData As ConcurrentDictionary(Of String, clsZWaveDataV3dot0)

    Friend Function ZWData_Count() As Integer
        If gZWData Is Nothing Then Return 0
        Return gZWData.Count
    End Function

    Friend Function ZWData_CountMinusOne() As Integer
        If gZWData Is Nothing Then Return 0
        Return gZWData.Count - 1
    End Function

    Friend Function ZWData_GetAll() As clsZWaveDataV3dot0()
        If gZWData Is Nothing Then Return Nothing
        If gZWData.Count < 1 Then Return Nothing
        Return gZWData.Values.ToArray
    End Function

    ''' <summary>
    ''' Default property, so an instance can be indexed directly by reference number. Get returns
    ''' Nothing for a reference below 1 or with no entry. Setting Nothing removes the entry; any
    ''' other value replaces what is stored by removing and then adding.
    ''' </summary>
    Default Friend Property ZWData(ByVal dvRef As Integer) As clsZWaveDataV3dot0
        Get
            If dvRef < 1 Then Return Nothing
            Dim odv As clsZWaveDataV3dot0 = Nothing
            Try
                odv = gZWData("K" & dvRef.ToString)
            Catch ex As Exception
                odv = Nothing
            End Try
            Return odv
        End Get
        Set(value As clsZWaveDataV3dot0)
            If dvRef < 1 Then Exit Property
            Dim odv As clsZWaveDataV3dot0 = Nothing
            If value Is Nothing Then
                If gZWData.ContainsKey("K" & dvRef.ToString) Then gZWData.TryRemove("K" & dvRef.ToString, odv)
            Else

                If gZWData.ContainsKey("K" & dvRef.ToString) Then gZWData.TryRemove("K" & dvRef.ToString, odv)
                gZWData.TryAdd("K" & dvRef.ToString, value)
            End If
        End Set
    End Property
#End Region

#Region "Product File Handling Options"
    ''' <summary>
    ''' Product catalogue keyed by AssPIKey strings. Being a SortedList, it keeps the keys in sorted
    ''' order and is read by index in ProdInfo_Type and ProdInfo_ID.
    ''' </summary>
    Private colDevInfo As SortedList = Nothing
    Private ProdInfoAlliance_Bad As String = ""

    ''' <summary>
    ''' Rebuilds the product catalogue from the embedded resource CSV and then, if present and
    ''' non-empty, from ZW_Devices.dat under Data\Z-Wave in the application directory. Rows from the
    ''' file replace resource rows with the same manufacturer, type and ID key. Returns False when
    ''' the resource is missing or fails the shape checks, or on an unexpected exception.
    ''' </summary>
    Private Function Process_Device_File_Info() As Boolean
        Dim copyRes As Boolean = False
        Dim sCSV As String = ""
        gExePath = My.Application.Info.DirectoryPath
        Dim sPath As String = Util.FixPath(gExePath & "\Data\Z-Wave\ZW_Devices.dat")
        Dim FoundDefaultResource As Boolean = False
        Dim LoadSubSequent As Boolean = True
        Dim CSV2 As New ZW_ConstantsEnums.strDeviceData
        Dim tempID1 As String = ""
        Dim lstRows As List(Of String) = Nothing

        Try
            If colDevInfo Is Nothing Then
                colDevInfo = New SortedList
            Else
                colDevInfo.Clear()
            End If
            '**********************************************************************************
            'First load the CSV from the resource file in the plug-in
            '**********************************************************************************
            FoundDefaultResource = True
            If FoundDefaultResource Then
                copyRes = Util.GetASCIIResourceToString("zwave_products_export.csv", sCSV)
                If Not copyRes Then
                    Util.LogError("Unknown error retrieving and parsing the Z-Wave Device Product Information file.")
                    Return False
                End If
                ' Shape check: the text must contain a carriage return, a comma and a line feed,
                ' so a resource with LF-only line endings is rejected.
                If (Not sCSV.Contains(vbCr) = True) Or (Not sCSV.Contains(",") = True) Or (Not sCSV.Contains(vbLf) = True) Then
                    Util.LogError("(A) The Z-Wave Device Product Information file appears incorrect or corrupted.")
                    Return False
                End If
            End If

            '**********************************************************************************
            'The resource CSV has been read, now read the subsequent loads from the data directory
            '**********************************************************************************
            If LoadSubSequent Then

            End If

            Dim tmpLines() As String
            Dim tmpLines2() As String
            Dim tmpCSV() As String
            tmpCSV = Nothing
            ' tmpLines2 ends up holding whichever split, by LF or by CR, gives more pieces. It
            ' serves only the ten-line check below; the actual parsing uses TextFieldParser on the
            ' full text.
            tmpLines = sCSV.Split(vbLf)
            tmpLines2 = sCSV.Split(vbCr)
            Try
                If tmpLines.Length > tmpLines2.Length Then tmpLines2 = sCSV.Split(vbLf)
            Catch ex As Exception

            End Try
            If tmpLines2 Is Nothing Or tmpLines2.Count < 10 Then Util.LogError("(B) The Z-Wave Device Product Information file appears incorrect or corrupted.") : Return False
            Dim EOFound As Boolean = False
            Dim HexText As String = ""
            Dim CsvStream As MemoryStream = Nothing
            Dim parser As Microsoft.VisualBasic.FileIO.TextFieldParser = Nothing
            ' Runs at most twice: once for the resource text and, after EOFound is set, once for
            ' the data-file text loaded into sCSV.
            Do While True
                Try
                    ' The text is encoded as UTF-8 into a MemoryStream for TextFieldParser.
                    ' Because quoted fields are enabled, a quoted field may contain commas.
                    CsvStream = New MemoryStream(System.Text.Encoding.UTF8.GetBytes(sCSV))
                    parser = New Microsoft.VisualBasic.FileIO.TextFieldParser(CsvStream)
                    parser.SetDelimiters(",")
                    parser.HasFieldsEnclosedInQuotes = True


                    Do While Not parser.EndOfData
                        Try
                            ' A malformed line is logged at debug level and skipped, and parsing
                            ' continues with the next line.
                            tmpCSV = parser.ReadFields
                        Catch ex As Exception
                            Util.LogDebug("Exception parsing line from product data file: " & ex.Message)
                            Util.LogDebug("Line=" & parser.ErrorLine)
                            Continue Do
                        End Try
                        ' Columns used: 0 certification ID, 1 SKU and model, 2 manufacturer name,
                        ' 3 manufacturer ID, 4 product ID, 5 product type, 6 to 9 type and version
                        ' text, 10 region, 13 name, 14 description. The 14-field minimum
                        ' guarantees every index up to 13.
                        If tmpCSV.Length < 14 Then Continue Do 'Skip over lines which are too short
                        If tmpCSV(0).Trim.ToUpper = "CERTIFICATION_ID" Then Continue Do 'Skip the column headings
                        CSV2 = New ZW_ConstantsEnums.strDeviceData 'reset the value for this iteration
                        CSV2.Cert_ID = tmpCSV(0).Trim 'Devices can have Z-Wave certification IDs AND also not necessarilly have values for device type, product ID and manufacturer ID.
                        Try
                            ' A 0x prefix is removed after lower-casing, so "0x010F" becomes
                            ' "010f" and parses as 271. An empty manufacturer skips the row, and
                            ' an unparsable one is logged and skipped.
                            HexText = tmpCSV(3).ToLower.Replace("0x", "").Trim
                            If String.IsNullOrEmpty(HexText.Trim) Then Continue Do
                            CSV2.MFG = Convert.ToUInt16(HexText, 16)
                        Catch ex As Exception
                            'we want to skip over the rest of the processing here because something is wrong or corrupted.
                            Util.LogError("MFG=" & ex.Message)
                            Continue Do
                        End Try
                        Try
                            ' For product type and product ID, an empty cell skips the row, but an
                            ' unparsable value becomes 0.
                            HexText = tmpCSV(5).ToLower.Replace("0x", "").Trim
                            If String.IsNullOrEmpty(HexText.Trim) Then Continue Do
                            CSV2.Prod_Type = Convert.ToUInt16(HexText, 16)
                        Catch ex As Exception
                            CSV2.Prod_Type = 0
                        End Try
                        Try
                            HexText = tmpCSV(4).ToLower.Replace("0x", "").Trim
                            If String.IsNullOrEmpty(HexText.Trim) Then Continue Do
                            CSV2.Prod_ID = Convert.ToUInt16(HexText, 16)
                        Catch ex As Exception
                            CSV2.Prod_ID = 0
                        End Try
                        ' A row with a manufacturer but with both type and ID equal to 0 is
                        ' dropped. A row whose manufacturer is 0 is kept even when type and ID are
                        ' also 0.
                        If ((CSV2.MFG > 0 AndAlso CSV2.Prod_Type = 0) And CSV2.Prod_ID = 0) Then
                            Continue Do
                        End If
                        CSV2.Prod_SKU = tmpCSV(1).Trim
                        ' Column 10 names the region. Codes and full names map to the same enum
                        ' value, and blank or unrecognized text becomes _Not_Set_.
                        tempID1 = tmpCSV(10).Trim.ToUpper
                        If tempID1 Is Nothing Then tempID1 = ""
                        If String.IsNullOrEmpty(tempID1.Trim) Then
                            CSV2.Prod_Freq = ZW_ConstantsEnums.eZWFrequency._Not_Set_
                        Else
                            Select Case tempID1.Trim.ToUpper
                                Case "US", "UNITED STATES", "NORTH AMERICA", "U.S./CANADA/MEXICO"
                                    CSV2.Prod_Freq = ZW_ConstantsEnums.eZWFrequency.US_North_America
                                Case "EU", "EUROPE"
                                    CSV2.Prod_Freq = ZW_ConstantsEnums.eZWFrequency.EU_Europe
                                Case "ANZ", "AUSTRALIA", "NEW ZEALAND", "AUSTRALIA / NEW ZEALAND"
                                    CSV2.Prod_Freq = ZW_ConstantsEnums.eZWFrequency.ANZ_Australia_NewZealand
                                Case "HK", "HONG KONG"
                                    CSV2.Prod_Freq = ZW_ConstantsEnums.eZWFrequency.HK_HongKong
                                Case "IL", "ISRAEL"
                                    CSV2.Prod_Freq = ZW_ConstantsEnums.eZWFrequency.IL_Israel
                                Case "IN", "INDIA"
                                    CSV2.Prod_Freq = ZW_ConstantsEnums.eZWFrequency.IN_India
                                Case "MY", "MALAYSIA"
                                    CSV2.Prod_Freq = ZW_ConstantsEnums.eZWFrequency.MY_Malaysia
                                Case "RU", "RUSSIA"
                                    CSV2.Prod_Freq = ZW_ConstantsEnums.eZWFrequency.RU_Russia
                                Case "JP", "JAPAN"
                                    CSV2.Prod_Freq = ZW_ConstantsEnums.eZWFrequency.JP_Japan
                                Case "KR", "KOREA", "REPUBLIC OF SOUTH KOREA"
                                    CSV2.Prod_Freq = ZW_ConstantsEnums.eZWFrequency.KR_Korea
                                Case "SG", "SINGAPORE"
                                    CSV2.Prod_Freq = ZW_ConstantsEnums.eZWFrequency._SG_Singapore
                                Case "BR", "BRAZIL"
                                    CSV2.Prod_Freq = ZW_ConstantsEnums.eZWFrequency._BR_Brazil
                                Case "CH", "CHINA"
                                    CSV2.Prod_Freq = ZW_ConstantsEnums.eZWFrequency._CH_China
                                Case "MX", "MEXICO"
                                    CSV2.Prod_Freq = ZW_ConstantsEnums.eZWFrequency._MX_Mexico
                                Case "SA", "SOUTH AFRICA"
                                    CSV2.Prod_Freq = ZW_ConstantsEnums.eZWFrequency._SA_SouthAfrica
                                Case "UAE"
                                    CSV2.Prod_Freq = ZW_ConstantsEnums.eZWFrequency._UAE_UAE
                                Case Else
                                    CSV2.Prod_Freq = ZW_ConstantsEnums.eZWFrequency._Not_Set_
                            End Select
                        End If
                        Try
                            CSV2.Poll_Interval = 0
                        Catch ex As Exception

                        End Try
                        ' Image fields stay empty, and the model is read from the same column as
                        ' the SKU.
                        CSV2.Prod_Image = ""
                        CSV2.Prod_Image_Large = ""
                        CSV2.Prod_Model = tmpCSV(1).Trim
                        'Here is where I add more information from the Alliance file
                        If tmpCSV.Length > 2 Then CSV2.MFG_Name = tmpCSV(2).Trim
                        If tmpCSV.Length > 6 Then CSV2.ZWave_Version = tmpCSV(6).Trim
                        If tmpCSV.Length > 7 Then CSV2.ZWave_Library_Type = tmpCSV(7).Trim
                        If tmpCSV.Length > 8 Then CSV2.ZWave_Device_Type = tmpCSV(8).Trim
                        If tmpCSV.Length > 9 Then CSV2.ZWave_Role_Type = tmpCSV(9).Trim
                        If tmpCSV.Length > 13 Then CSV2.Prod_Name = tmpCSV(13).Trim
                        If tmpCSV.Length > 14 Then CSV2.Prod_Description = tmpCSV(14).Trim
                        ' A later row with the same key replaces the earlier one; this is how the
                        ' data file overrides resource rows.
                        tempID1 = AssPIKey(CSV2.MFG, CSV2.Prod_Type, CSV2.Prod_ID)
                        If colDevInfo.ContainsKey(tempID1) Then
                            Try
                                colDevInfo.Remove(tempID1)
                            Catch ex As Exception
                            End Try
                        End If
                        Try
                            colDevInfo.Add(tempID1, CSV2)
                        Catch ex As Exception
                            Util.LogDebug("Exception adding device product info with key=" & tempID1 & " to collection: " & ex.Message)
                        End Try
                    Loop
                    ' After the resource pass, the data file is tried once. A missing, unreadable
                    ' or blank file ends the loop with only the resource rows loaded.
                    If Not EOFound Then
                        EOFound = True
                        If System.IO.File.Exists(Util.FixPath(sPath)) Then
                            sCSV = ""
                            Try
                                sCSV = System.IO.File.ReadAllText(Util.FixPath(sPath))
                            Catch ex As Exception
                                sCSV = ""
                            End Try
                            ' Continue Do re-enters the outer loop and builds a new parser over
                            ' the file text. EOFound is already True then, so reaching the end of
                            ' that data exits.
                            If Not String.IsNullOrEmpty(sCSV.Trim) Then Continue Do
                        End If
                    End If
                    Exit Do
                Catch ex As Exception
                    Util.LogError("Exception processing Z-Wave product information: " & ex.Message)
                    Return False
                End Try
            Loop
        Catch ex As Exception
            Util.LogError("Exception processing Z-Wave product information: " & ex.Message)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Builds the catalogue key from three 16-bit values as four-digit, zero-padded hex joined by
    ''' underscores. For example, MFG 0x0086, type 0x0003 and ID 0x0060 give "0086_0003_0060". The
    ''' fixed width keeps every key the same length and unique per triple.
    ''' </summary>
    Friend Function AssPIKey(ByVal MFG As UInt16, ByVal Prod_Type As UInt16, ByVal Prod_ID As UInt16) As String
        AssPIKey = ""
        AssPIKey = vblib.Hex(MFG).PadLeft(4, "0"c) & "_" & vblib.Hex(Prod_Type).PadLeft(4, "0"c) & "_" & vblib.Hex(Prod_ID).PadLeft(4, "0"c)
    End Function

    ''' <summary>
    ''' Exact lookup by manufacturer, type and ID. When the catalogue is empty or lacks the key, it
    ''' returns the ProdInfoAlliance record. On a hit, Valid is set True only after the stored
    ''' fields are confirmed to match the request.
    ''' </summary>
    Public Function ProdInfo(ByVal MFG As UInt16, ByVal Prod_Type As UInt16, ByVal Prod_ID As UInt16) As ZW_ConstantsEnums.strDeviceData
        If colDevInfo Is Nothing Then Return ProdInfoAlliance(MFG, Prod_Type, Prod_ID)
        If colDevInfo.Count < 1 Then Return ProdInfoAlliance(MFG, Prod_Type, Prod_ID)
        Dim tempID As String = ""
        tempID = AssPIKey(MFG, Prod_Type, Prod_ID)
        If Not colDevInfo.ContainsKey(tempID) Then Return ProdInfoAlliance(MFG, Prod_Type, Prod_ID)
        Dim rv As ZW_ConstantsEnums.strDeviceData = colDevInfo.Item(tempID)
        If rv.MFG = MFG And rv.Prod_ID = Prod_ID And rv.Prod_Type = Prod_Type Then rv.Valid = True
        Return rv
    End Function

    ''' <summary>
    ''' Returns a new record with Valid False; this is what ProdInfo hands back on a miss.
    ''' </summary>
    Public Function ProdInfoAlliance(ByVal MFG As UInt16, ByVal Prod_Type As UInt16, ByVal Prod_ID As UInt16) As ZW_ConstantsEnums.strDeviceData
        'not used
        Return New ZW_ConstantsEnums.strDeviceData With {.Valid = False}
    End Function

    ''' <summary>
    ''' Scans the whole catalogue for rows with the given manufacturer and product type. With Freq
    ''' left at _Not_Set_ every region matches; otherwise only rows with that exact Prod_Freq match.
    ''' Returns an empty array when nothing matches, but Nothing when the catalogue itself is empty.
    ''' </summary>
    Public Function ProdInfo_Type(ByVal MFG As UInt16, ByVal Prod_Type As UInt16, Optional ByVal Freq As ZW_ConstantsEnums.eZWFrequency = ZW_ConstantsEnums.eZWFrequency._Not_Set_) As ZW_ConstantsEnums.strDeviceData()
        If colDevInfo Is Nothing Then Return Nothing
        If colDevInfo.Count < 1 Then Return Nothing
        Dim sVal As New ZW_ConstantsEnums.strDeviceData
        Dim retCol As New List(Of ZW_ConstantsEnums.strDeviceData)
        For index As Integer = 0 To colDevInfo.Count - 1
            sVal = colDevInfo.GetByIndex(index)
            If sVal.MFG = MFG AndAlso sVal.Prod_Type = Prod_Type Then
                If Freq = ZW_ConstantsEnums.eZWFrequency._Not_Set_ Then
                    sVal.Valid = True
                    retCol.Add(sVal)
                ElseIf sVal.Prod_Freq = Freq Then
                    sVal.Valid = True
                    retCol.Add(sVal)
                End If
            End If
        Next
        Return retCol.ToArray
    End Function

    ''' <summary>
    ''' Same scan as ProdInfo_Type, but it matches product ID instead of product type, listing every
    ''' type and region variant of one ID.
    ''' </summary>
    Public Function ProdInfo_ID(ByVal MFG As UInt16, ByVal Prod_ID As UInt16, Optional ByVal Freq As ZW_ConstantsEnums.eZWFrequency = ZW_ConstantsEnums.eZWFrequency._Not_Set_) As ZW_ConstantsEnums.strDeviceData()
        If colDevInfo Is Nothing Then Return Nothing
        If colDevInfo.Count < 1 Then Return Nothing
        Dim sVal As New ZW_ConstantsEnums.strDeviceData
        Dim retCol As New List(Of ZW_ConstantsEnums.strDeviceData)
        For index As Integer = 0 To colDevInfo.Count - 1
            sVal = colDevInfo.GetByIndex(index)
            If sVal.MFG = MFG AndAlso sVal.Prod_ID = Prod_ID Then
                If Freq = ZW_ConstantsEnums.eZWFrequency._Not_Set_ Then
                    sVal.Valid = True
                    retCol.Add(sVal)
                ElseIf sVal.Prod_Freq = Freq Then
                    sVal.Valid = True
                    retCol.Add(sVal)
                End If
            End If
        Next
        Return retCol.ToArray
    End Function

#End Region

#Region "gIFStuff - Generic Collection for Storing GIStuff for each Home ID"
    ''' <summary>
    ''' One clsZWStuff per HomeID string, holding that network's interface APIs and its clsZwave.
    ''' Entries are created only by IFStuff_Create, and only for HomeIDs already registered in
    ''' gZWNetworks.
    ''' </summary>
    Private gIFStuff As ConcurrentDictionary(Of String, clsZWStuff)

    ''' <summary>
    ''' Should only be called by Network_Add or the New Network Check (classes on the dev tree should be created as the Z-Wave tree is expanded)
    ''' </summary>
    ''' <param name="HomeID">The Home ID that is being added to the collection</param>
    ''' <returns>True if the task was completed</returns>
    ''' <remarks>Should only be used internally by this class</remarks>
    Friend Function IFStuff_Create(ByVal HomeID As String) As Boolean
        'requires a network exist
        Dim bError As Boolean = False
        If HomeID Is Nothing Then
            bError = True 'validate the HomeID
        Else
            ' Trimmed and upper-cased before the length check so that it matches the form of the
            ' dictionary keys.
            HomeID = HomeID.Trim.ToUpper
            If String.IsNullOrEmpty(HomeID.Trim) Then
                bError = True
            Else
                If HomeID.Length <> 8 Then bError = True
            End If
        End If
        Dim net As clsZWNetwork_V3dot0 = Nothing
        Try
            net = DM.Network_Get_30(HomeID)
        Catch ex As Exception
            net = Nothing
        End Try
        ' Even a well-formed HomeID fails when no network object is registered for it.
        If net Is Nothing Then bError = True
        If bError Then Return False 'must be a HomeID that has a supporting network object in the collection

        Dim newST As clsZWStuff = Nothing
        Dim oldST As clsZWStuff = Nothing

        Try
            ' An existing storage object is reused: the same instance is removed and added again,
            ' so its interfaces are kept.
            If gIFStuff.ContainsKey(HomeID) Then newST = gIFStuff(HomeID)
        Catch ex As Exception
            newST = Nothing
        End Try
        If newST Is Nothing Then
            Try
                ' The clsZWStuff constructor repeats the validation and throws when it fails,
                ' which becomes a False result here.
                newST = New clsZWStuff(HomeID)
            Catch ex As Exception
                Return False
            End Try
        End If
        If gIFStuff.ContainsKey(HomeID) Then
            Try
                gIFStuff.TryRemove(HomeID, oldST)
            Catch ex As Exception
            End Try
        End If
        Try
            If Not gIFStuff.TryAdd(HomeID, newST) Then Return False
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Rejects whatever ValidHomeID rejects, then looks up the string form of the bytes; a missing
    ''' key gives Nothing through the Catch.
    ''' </summary>
    Friend Function IFStuff_Get(ByVal HID As Byte()) As clsZWStuff
        If Not ValidHomeID(HID) Then Return Nothing
        If gIFStuff Is Nothing Then Return Nothing
        If gIFStuff.Count < 1 Then Return Nothing
        Dim mystuff As clsZWStuff = Nothing
        Try
            mystuff = gIFStuff.Item(Util.HomeIDRawToString(HID))
        Catch ex As Exception
            mystuff = Nothing
        End Try
        Return mystuff
    End Function

    ''' <summary>
    ''' Requires exactly eight characters and upper-cases without trimming, so a padded HomeID fails
    ''' the length check. The value itself is not validated, so storage can be found even for a
    ''' network whose HomeID is not yet valid.
    ''' </summary>
    Friend Function IFStuff_Get(ByVal HomeID As String) As clsZWStuff
        If HomeID Is Nothing Then Return Nothing
        If HomeID.Length <> 8 Then Return Nothing
        HomeID = HomeID.ToUpper
        'the HomeID returned should not be checked because it might have an invalid ID yet
        If gIFStuff Is Nothing Then Return Nothing
        If gIFStuff.Count < 1 Then Return Nothing
        Dim mystuff As clsZWStuff = Nothing
        Try
            mystuff = gIFStuff.Item(HomeID)
        Catch ex As Exception
            mystuff = Nothing
        End Try
        Return mystuff
    End Function

    ''' <summary>
    ''' Runs in two passes. First it removes every stored interface whose CTRL_HomeID differs from
    ''' its storage's HomeID, restarting over all storage objects after each removal because the
    ''' indexes shift. Then, holding the lock on HSPI.gInterfaceSettings, it makes sure each fully
    ''' initialized interface with a valid HomeID is in that HomeID's storage, creating the storage
    ''' when needed.
    ''' </summary>
    Friend Sub IFStuff_Verify()
        If gIFStuff Is Nothing Then Exit Sub
        If gIFStuff.Count < 1 Then Exit Sub
        Dim mystuff As clsZWStuff = Nothing
        Dim cAPI As ZWaveAPI = Nothing
        Dim ModSetting As Interface_INI_Data = Nothing
        Try
verifyallnetsagain:
            'Make sure each interface is on the right network
            Do
                If gIFStuff.Values Is Nothing Then Exit Do
                For Each mystuff In gIFStuff.Values
                    If mystuff Is Nothing Then Continue For
                    If mystuff.IFace_Count < 1 Then Continue For
                    For index As Integer = 0 To mystuff.IFace_Count_MinusOne
                        cAPI = mystuff.IFace_Get_ByIndex(index)
                        If cAPI Is Nothing Then Continue For
                        ' For example, an interface that now reports a different HomeID is removed
                        ' here, and the second pass re-adds it under its new HomeID.
                        If cAPI.CTRL_HomeID <> mystuff.HomeID Then
                            'interface is not on the right network, so remove it
                            mystuff.IFace_Remove_ByIndex(index)
                            GoTo verifyallnetsagain
                        End If
                    Next
                Next
                Exit Do
            Loop
            'Now make sure every initialized interface is listed in the object's interface collection
            SyncLock HSPI.gInterfaceSettings.SyncRoot
                For index As Integer = 0 To HSPI.gInterfaceSettings.Count - 1
                    ModSetting = HSPI.gInterfaceSettings.GetByIndex(index)
                    If ModSetting Is Nothing Then Continue For
                    If ModSetting.API Is Nothing Then Continue For
                    ' Interfaces not yet fully initialized are left for a later call.
                    If Not ModSetting.API.InitFull Then Continue For
                    If Not ValidHomeID(ModSetting.API.CTRL_HomeIDRaw) Then Continue For
                    mystuff = Nothing
                    Try
                        mystuff = IFStuff_Get(ModSetting.API.CTRL_HomeID)
                    Catch ex As Exception
                        mystuff = Nothing
                    End Try
                    If mystuff Is Nothing Then
                        ' New storage: the interface is added under the same index-0-or-end rules
                        ' that Network_Check_Change applies.
                        If IFStuff_Create(ModSetting.API.CTRL_HomeID) Then
                            mystuff = Nothing
                            Try
                                mystuff = IFStuff_Get(ModSetting.API.CTRL_HomeID)
                            Catch ex As Exception
                                mystuff = Nothing
                            End Try
                            If mystuff Is Nothing Then
                                Util.LogError("Error, could not add an interface from the HomeID " & ModSetting.API.CTRL_HomeID & " to the storage collection.")
                            Else
                                If ModSetting.API Is Nothing OrElse Not ModSetting.API.InitFull Then
                                    'not init'ed yet, so add as a temp interface
                                    If ModSetting.IsMain Then
                                        mystuff.IFace_Add(ModSetting.API, True)
                                    Else
                                        mystuff.IFace_Add(ModSetting.API)
                                    End If
                                Else
                                    'Normally we should add it, but if it is an installer, then the rules are different
                                    If ModSetting.API.CTRL_IsInstaller Then
                                        'Installer, only add as if it were the main one if it is
                                        If ModSetting.IsMain Then
                                            mystuff.IFace_Add(ModSetting.API, True)
                                        Else
                                            mystuff.IFace_Add(ModSetting.API)
                                        End If
                                    Else
                                        If ModSetting.API.CTRL_ChipType = 5 Then
                                            'Software based controller, also add as main if the chip is set that way
                                            If ModSetting.API.CTRL_IsSUCorSISorPrimary Then
                                                mystuff.IFace_Add(ModSetting.API, True)
                                            Else
                                                mystuff.IFace_Add(ModSetting.API)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Else
                        'Add the API to the object if not already there
                        If mystuff.IFace_Count < 1 Then
                            If Not mystuff.IFace_Add(ModSetting.API) Then
                                Util.LogError("Error (A), failed to add an interface API for the HomeID " & ModSetting.API.CTRL_HomeID & " to the interface collection.")
                            End If
                        Else
                            ' Existing storage: the API is added only when no stored interface has
                            ' the same node ID, and it always goes at the end, never at index 0.
                            Dim bFound As Boolean = False
                            For iindex As Integer = 0 To mystuff.IFace_Count_MinusOne
                                cAPI = Nothing
                                cAPI = mystuff.IFace_Get_ByIndex(iindex)
                                If cAPI Is Nothing Then Continue For
                                If cAPI.CTRL_Node = ModSetting.API.CTRL_Node Then
                                    bFound = True
                                    Exit For
                                End If
                            Next
                            If Not bFound Then
                                If Not mystuff.IFace_Add(ModSetting.API) Then
                                    Util.LogError("Error (B), failed to add an interface API for the HomeID " & ModSetting.API.CTRL_HomeID & " to the interface collection.")
                                End If
                            End If
                        End If
                    End If
                Next
            End SyncLock
        Catch ex As Exception
            Util.LogError("Error, exception verifying interfaces in the data manager (stuff): " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Finds the interface that serves a node. A blank HomeID means the only network, when exactly
    ''' one exists. The network's default property maps the node to its root node, and the stored
    ''' interface on that node is returned. When no usable root node or matching interface is found,
    ''' net.gZWave.ZWMain is returned instead; the result is Nothing only when the node, network,
    ''' storage or gZWave is missing.
    ''' </summary>
    Public Function GetNodeIF(ByVal Node As Byte, ByVal HomeID As String) As ZWaveAPI
        If ZWave_Utils.InvalidNode(Node) Then Return Nothing
        If HomeID Is Nothing Then HomeID = ""
        'Get the network
        Dim net As clsZWNetwork_V3dot0 = Nothing
        If String.IsNullOrEmpty(HomeID.Trim) Then
            'Home ID not specified
            'default to the only network if only one network
            If Network_Count() = 1 Then
                'Default to the only network, help out the simple lazy coders
                net = Network_Get_One()
            End If
        Else
            net = Network_Get_30(HomeID.Trim.ToUpper)
        End If
        If net Is Nothing Then Return Nothing
        ' Root-node values of 254 and 0 are treated like an invalid node and lead to the ZWMain
        ' fallback.
        Dim rootNode As Byte = net(Node)
        If rootNode = 254 Or rootNode = 0 Or ZWave_Utils.InvalidNode(rootNode) Then
            'Invalid data returned
            'network object not up to date, or not enough information is given
            'as a failsafe, return the main interface
            If net.gZWave Is Nothing Then Return Nothing
            Return net.gZWave.ZWMain
        End If

        'Now that the node has a valid root node, get the interface data for the node
        Dim stf As clsZWStuff = Nothing
        stf = net.GetStuff
        If stf Is Nothing Then Return Nothing
        Dim nAPI As ZWaveAPI = Nothing
        ' IFace_Get matches on CTRL_Node, so the root node must equal the node ID of one of the
        ' stored interfaces.
        nAPI = stf.IFace_Get(rootNode)
        If nAPI Is Nothing Then
            'Failsafe, return the main interface
            If net.gZWave Is Nothing Then Return Nothing
            Return net.gZWave.ZWMain
        End If
        Return nAPI
    End Function

#End Region

    ''' <summary>
    ''' All five dictionaries are created here, so they exist before any other member runs; friendly
    ''' names are loaded later, on the first GetFriendly call.
    ''' </summary>
    Public Sub New()
        gNetFriendly = New ConcurrentDictionary(Of String, String)
        gDevices = New ConcurrentDictionary(Of String, clsZWaveDevice)
        gZWNetworks = New ConcurrentDictionary(Of String, clsZWNetwork_V3dot0)
        gZWData = New ConcurrentDictionary(Of String, clsZWaveDataV3dot0)
        gIFStuff = New ConcurrentDictionary(Of String, clsZWStuff)
        Try
        Catch ex As Exception
            Util.LogError("Exception loading Z-Wave Device Information from File or Resource: " & ex.Message)
        End Try
    End Sub

#Region "Classes"
    ''' <summary>
    ''' Per-HomeID container: an ordered list of interface APIs whose first entry is the main one, a
    ''' list of controller node IDs, and a lazily built clsZwave. The HomeID is fixed at
    ''' construction, and most list accessors call Check first to prune entries that are Nothing or
    ''' belong to another HomeID.
    ''' </summary>
    <Serializable()>
    Friend Class clsZWStuff
        Private mvarHomeID As String = ""
        Friend ReadOnly Property HomeID As String
            Get
                Return mvarHomeID
            End Get
        End Property

        Private mvargZWave As clsZwave = Nothing
        ''' <summary>
        ''' Each read validates the cached object. If it is missing, has no network, or its
        ''' network's HomeID differs from this storage's, gZWave_ReInit rebuilds it. A failed
        ''' rebuild clears the cache and the read returns Nothing.
        ''' </summary>
        Friend ReadOnly Property gZWave As clsZwave
            Get
                If mvargZWave Is Nothing Then
                    If Not gZWave_ReInit() Then mvargZWave = Nothing
                Else
                    If mvargZWave.MyNetwork Is Nothing Then
                        If Not gZWave_ReInit() Then mvargZWave = Nothing
                    Else
                        If mvargZWave.MyNetwork.HomeID <> mvarHomeID Then
                            If Not gZWave_ReInit() Then mvargZWave = Nothing
                        End If
                    End If
                End If
                Return mvargZWave
            End Get
        End Property
        ''' <summary>
        ''' Finds the network for this HomeID; when it is missing and the HomeID converts to valid
        ''' raw bytes, it first creates it through DM.Network_Add_New. It then points the cached
        ''' clsZwave at that network. With no interfaces stored it stops there and reports success.
        ''' Otherwise it calls Init_clsZWave, where an empty result string means success.
        ''' </summary>
        Private Function gZWave_ReInit() As Boolean
            Dim cNet As clsZWNetwork_V3dot0 = Nothing
            Try
                If Not DM Is Nothing Then cNet = DM.Network_Get_30(mvarHomeID)
            Catch ex As Exception
                cNet = Nothing
            End Try
            Try
                If cNet Is Nothing Then
                    If ValidHomeID(Util.HomeIDRawFromString(mvarHomeID)) Then
                        DM.Network_Add_New(Util.HomeIDRawFromString(mvarHomeID))
                        cNet = DM.Network_Get_30(mvarHomeID)
                        If cNet Is Nothing Then
                            Return False
                        End If
                    Else
                        Return False
                    End If
                End If
            Catch ex As Exception
                Return False
            End Try
            Try
                If Not cNet Is Nothing Then
                    If mvargZWave Is Nothing Then
                        mvargZWave = New clsZwave(cNet)
                        If mvargZWave Is Nothing Then Return False
                    Else
                        If mvargZWave.MyNetwork Is Nothing Then
                            mvargZWave = New clsZwave(cNet)
                            If mvargZWave Is Nothing Then Return False
                        Else
                            If mvargZWave.MyNetwork.HomeID <> cNet.HomeID Then
                                mvargZWave = New clsZwave(cNet)
                                If mvargZWave Is Nothing Then Return False
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
                Return False
            End Try

            ' Initialization waits until at least one interface has been stored.
            If gInterfaces Is Nothing Then
                Return True
            ElseIf gInterfaces.Count < 1 Then
                Return True
            End If

            'Only after all that, initialize
            If mvargZWave Is Nothing Then
                mvargZWave = New clsZwave(cNet)
                Dim sTmp As String = ""
                sTmp = mvargZWave.Init_clsZWave
                If String.IsNullOrEmpty(sTmp) Then
                    Return True
                Else
                    Util.LogError("clsZWave Init Error: " & sTmp)
                    Return False
                End If
            Else
                If mvargZWave.MyNetwork Is Nothing Then
                    mvargZWave = New clsZwave(cNet)
                    If String.IsNullOrEmpty(mvargZWave.Init_clsZWave) Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    ' If the cached clsZwave already uses this network object, it is kept and
                    ' Init_clsZWave runs again on it; any other network object gets a fresh
                    ' clsZwave.
                    If mvargZWave.MyNetwork.Equals(cNet) Then
                        If String.IsNullOrEmpty(mvargZWave.Init_clsZWave) Then
                            Return True
                        Else
                            Return False
                        End If
                    Else
                        mvargZWave = New clsZwave(cNet)
                        If String.IsNullOrEmpty(mvargZWave.Init_clsZWave) Then
                            Return True
                        Else
                            Return False
                        End If
                    End If
                End If
            End If
        End Function

        ''' <summary>
        ''' Ordered interface list. Index 0 holds the main interface, placed there by IFace_Add with
        ''' IsMain or by IFace_MakeMain.
        ''' </summary>
        Private gInterfaces As List(Of ZWaveAPI)
        ''' <summary>
        ''' Serves only as the lock object around changes to gInterfaces; this class never reads or
        ''' writes its contents.
        ''' </summary>
        Private gInterfaces_Sync As SortedList
        ''' <summary>
        ''' Creates the lists on first use. It removes each entry that is Nothing or whose
        ''' CTRL_HomeID differs from this HomeID, ignoring case, and restarts from index 0 after
        ''' each removal. Exceptions are swallowed, so a failed check leaves the list as it is.
        ''' </summary>
        Private Sub [Check]()
            Try
                If gInterfaces Is Nothing Then
                    gInterfaces_Sync = New SortedList
                    gInterfaces = New List(Of ZWaveAPI)
                End If
startfromscratch:
                Do
                    If gInterfaces.Count < 1 Then Exit Sub

                    Dim tmpAPI As ZWaveAPI = Nothing
                    For index As Integer = 0 To gInterfaces.Count - 1
                        tmpAPI = gInterfaces.Item(index)
                        If tmpAPI Is Nothing Then
                            Try
                                SyncLock gInterfaces_Sync.SyncRoot
                                    gInterfaces.RemoveAt(index)
                                End SyncLock
                                GoTo startfromscratch
                            Catch ex As Exception
                            End Try
                        End If
                        If tmpAPI.CTRL_HomeID.Trim.ToUpper <> HomeID.Trim.ToUpper Then
                            Try
                                SyncLock gInterfaces_Sync.SyncRoot
                                    gInterfaces.RemoveAt(index)
                                End SyncLock
                                GoTo startfromscratch
                            Catch ex As Exception
                            End Try
                        End If
                    Next
                    Exit Do
                Loop
            Catch ex As Exception
            End Try
        End Sub

        Friend Function IFace_Count() As Integer
            Check()
            If gInterfaces Is Nothing Then Return 0
            Return gInterfaces.Count
        End Function
        ''' <summary>
        ''' Returns 0 for an empty list, unlike Network_Count_MinusOne, so a For loop up to it runs
        ''' once with index 0. IFace_Get_ByIndex then returns Nothing, which callers skip.
        ''' </summary>
        Friend Function IFace_Count_MinusOne() As Integer
            Check()
            If gInterfaces Is Nothing Then Return 0
            If gInterfaces.Count = 0 Then Return 0
            Return gInterfaces.Count - 1
        End Function

        ''' <summary>
        ''' Out-of-range indexes return Nothing instead of raising. Because Check runs first, an
        ''' index computed before the call may refer to a list that has since been pruned.
        ''' </summary>
        Friend Function IFace_Get_ByIndex(ByVal Index As Integer) As ZWaveAPI
            Check()
            If gInterfaces Is Nothing Then Return Nothing
            If gInterfaces.Count < 1 Then Return Nothing
            If Index < 0 Then Return Nothing
            If Index > gInterfaces.Count - 1 Then Return Nothing
            Dim RetVal As ZWaveAPI = Nothing
            Try
                Return gInterfaces.Item(Index)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        Friend Function IFace_Remove_ByIndex(ByVal Index As Integer) As Boolean
            Check()
            If gInterfaces Is Nothing Then Return True
            If gInterfaces.Count < 1 Then Return True
            If Index < 0 Then Return False
            If Index > gInterfaces.Count - 1 Then Return False
            Try

                SyncLock gInterfaces_Sync.SyncRoot
                    gInterfaces.RemoveAt(Index)
                End SyncLock
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Returns the first API whose CTRL_Node equals Node, or Nothing.
        ''' </summary>
        Friend Function IFace_Get(ByVal Node As Byte, Optional ByVal ByPassCheck As Boolean = False) As ZWaveAPI
            'keep the code from going into a loop because check calls this function
            If Not ByPassCheck Then [Check]()
            If gInterfaces Is Nothing Then Return Nothing
            If gInterfaces.Count < 1 Then Return Nothing
            Dim curAPI As ZWaveAPI = Nothing
            For Each curAPI In gInterfaces
                If curAPI Is Nothing Then
                    'should never happen
                ElseIf curAPI.CTRL_Node = Node Then
                    Return curAPI
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Match on Unique, trimmed and case-insensitive; returns the first hit or Nothing.
        ''' </summary>
        Friend Function IFace_GetbyUnique(ByVal Unique As String) As ZWaveAPI 'There can never be two connection points with the same name in the program
            [Check]()
            If gInterfaces Is Nothing Then Return Nothing
            If gInterfaces.Count < 1 Then Return Nothing
            If Unique Is Nothing Then Return Nothing
            If String.IsNullOrEmpty(Unique.Trim) Then Return Nothing
            Try
                For Each curAPI As ZWaveAPI In gInterfaces
                    If curAPI Is Nothing Then
                        'should never happen
                    ElseIf curAPI.Unique.Trim.ToUpper = Unique.Trim.ToUpper Then
                        Return curAPI
                    End If
                Next
                Return Nothing
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Match on gFriendlyName, trimmed and case-insensitive. IFace_Add uses it to refuse
        ''' duplicate names.
        ''' </summary>
        Friend Function IFace_Get(ByVal Name As String, Optional ByVal SkipCheck As Boolean = False) As ZWaveAPI 'There can never be two connection points with the same name in the program
            'keep the code from going into a loop because check calls this function
            If Not SkipCheck Then [Check]()
            If gInterfaces Is Nothing Then Return Nothing
            If gInterfaces.Count < 1 Then Return Nothing
            If Name Is Nothing Then Return Nothing
            If String.IsNullOrEmpty(Name.Trim) Then Return Nothing
            Try
                For Each curAPI As ZWaveAPI In gInterfaces
                    If curAPI Is Nothing Then
                        'should never happen
                    ElseIf curAPI.gFriendlyName.Trim.ToUpper = Name.Trim.ToUpper Then
                        Return curAPI
                    End If
                Next
                Return Nothing
            Catch ex As Exception
                Return Nothing
            End Try
        End Function
        ''' <summary>
        ''' Moves the API with the given Unique name to index 0 and shifts the others down, so [A,
        ''' B, C] with C named becomes [C, A, B]. Nothing entries found on the way are removed and
        ''' the scan restarts; leaving by GoTo releases the SyncLock. An unknown name leaves the
        ''' order unchanged.
        ''' </summary>
        Friend Sub IFace_MakeMain(ByVal Unique As String)
            If Unique Is Nothing Then Exit Sub
            If String.IsNullOrEmpty(Unique.Trim) Then Exit Sub
            ' With no list yet there is nothing to reorder, so the lists are created and the call
            ' ends.
            If gInterfaces Is Nothing Then gInterfaces_Sync = New SortedList : gInterfaces = New List(Of ZWaveAPI) : Exit Sub
            Dim CurAPI As ZWaveAPI = Nothing
            'make sure the thing is still valid
            Do
                SyncLock gInterfaces_Sync.SyncRoot
                    For index As Integer = 0 To gInterfaces.Count - 1
                        CurAPI = gInterfaces.Item(index)
                        If CurAPI Is Nothing Then
                            gInterfaces.RemoveAt(index)
                            GoTo gstartfromscratch
                        End If
                        If CurAPI.Unique.Trim.ToUpper = Unique.Trim.ToUpper Then
                            If index = 0 Then
                                'nothing to do, already cool
                                Exit Sub
                            End If
                            gInterfaces.RemoveAt(index)
                            gInterfaces.Insert(0, CurAPI) 'should insert it in the zero position and push everything else down
                            Exit Sub
                        End If
                    Next
                End SyncLock
                Exit Do
gstartfromscratch:
            Loop

        End Sub

        ''' <summary>
        ''' Refuses an API whose friendly name is Nothing or already stored. When the API has a
        ''' valid HomeID and node, that HomeID must equal this storage's and no stored API may share
        ''' its node ID. IsMain inserts at index 0, otherwise at the end, and the node ID is then
        ''' recorded once in the controller node list.
        ''' </summary>
        Friend Function IFace_Add(ByRef API As ZWaveAPI, Optional ByVal IsMain As Boolean = False) As Boolean
            'Exit if the interface already exists in the storage object
            [Check]()
            Try
                If API.gFriendlyName Is Nothing Then Return False
                If gInterfaces Is Nothing Then
                    gInterfaces_Sync = New SortedList
                    gInterfaces = New List(Of ZWaveAPI)
                End If
                If Not IFace_Get(API.gFriendlyName) Is Nothing Then Return False

                If API.ValidHomeID AndAlso ZWave_Utils.ValidNode(API.CTRL_Node) Then
                    'For a proper controller, there can be no ambiguity or coincidence in HomeID extremely important
                    If API.CTRL_HomeID <> Me.HomeID Then Return False
                    If gInterfaces.Count > 0 Then
                        'There can be no two controllers with the same node ID
                        'Exit if a controller with the same node ID exists
                        Dim tmpAPI As ZWaveAPI = Nothing
                        Try
                            tmpAPI = IFace_Get(API.CTRL_Node, True)
                        Catch ex As Exception
                            tmpAPI = Nothing
                        End Try
                        If Not tmpAPI Is Nothing Then Return False
                    End If
                End If
                SyncLock gInterfaces_Sync.SyncRoot
                    'Add the interface to the storage object
                    If IsMain Then
                        gInterfaces.Insert(0, API)
                    Else
                        gInterfaces.Add(API)
                    End If
                End SyncLock
                If mvarControllerNodes Is Nothing Then mvarControllerNodes = New List(Of Byte)
                ' Contains prevents the same node from being listed twice.
                If Not mvarControllerNodes.Contains(API.CTRL_Node) Then mvarControllerNodes.Add(API.CTRL_Node)

            Catch ex As Exception
                If Util.Erl() = 0 Then
                    Util.LogError("Add interface to clsZWave exception: " & ex.Message)
                Else
                    Util.LogError("Add interface to clsZWave exception (" & Util.Erl.ToString & "): " & ex.Message)
                End If
                Return False
            End Try
            Return True
        End Function
        ''' <summary>
        ''' Drops the node from the controller node list and removes the first API on that node.
        ''' Returns False for an invalid node or when no API has that node.
        ''' </summary>
        Friend Function IFace_Remove(ByVal Node As Byte) As Boolean
            [Check]()
            If gInterfaces Is Nothing Then Return True
            If gInterfaces.Count < 1 Then Return True
            If ZWave_Utils.InvalidNode(Node) Then Return False
            Dim RetVal As ZWaveAPI = Nothing
            Try
                RetVal = IFace_Get(Node, True)
            Catch ex As Exception
                RetVal = Nothing
            End Try
            Try
                'remove it from the list of all controllers
                If Not RetVal Is Nothing Then
                    If ZWave_Utils.ValidNode(RetVal.CTRL_Node) Then
                        If mvarControllerNodes.Contains(RetVal.CTRL_Node) Then
                            mvarControllerNodes.Remove(RetVal.CTRL_Node)
                        End If
                    End If

                End If
                SyncLock gInterfaces_Sync.SyncRoot
                    For index As Integer = 0 To gInterfaces.Count - 1
                        RetVal = gInterfaces.Item(index)
                        If RetVal Is Nothing Then Continue For
                        If RetVal.CTRL_Node = Node Then
                            gInterfaces.RemoveAt(index)
                            Return True
                        End If
                    Next
                End SyncLock

            Catch ex As Exception
                Return False
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Removes the first API whose friendly name matches, ignoring case; a name not present
        ''' counts as success. The controller node list is not changed here.
        ''' </summary>
        Friend Function IFace_Remove(ByVal Name As String) As Boolean
            [Check]()
            If gInterfaces Is Nothing Then Return True
            If gInterfaces.Count < 1 Then Return True
            If Name Is Nothing Then Return False
            If String.IsNullOrEmpty(Name.Trim) Then Return False
            If IFace_Get(Name, True) Is Nothing Then Return True
            Try
                Dim RetVal As ZWaveAPI = Nothing
                SyncLock gInterfaces_Sync.SyncRoot
                    For index As Integer = 0 To gInterfaces.Count - 1
                        RetVal = gInterfaces.Item(index)
                        If RetVal Is Nothing Then Continue For
                        If RetVal.gFriendlyName.Trim.ToLower = Name.Trim.ToLower Then
                            gInterfaces.RemoveAt(index)
                            Return True
                        End If
                    Next
                End SyncLock
                'if everything is ok
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Filled by IFace_Add and reduced only by IFace_Remove with a node argument.
        ''' </summary>
        Private mvarControllerNodes As New List(Of Byte)

        Friend Function ControllerNodes_Contains(ByVal Node As Byte) As Boolean
            If ZWave_Utils.InvalidNode(Node) Then Return False
            If mvarControllerNodes Is Nothing Then Return False
            If mvarControllerNodes.Count < 1 Then Return False
            Return mvarControllerNodes.Contains(Node)
        End Function

        Friend Function ControllerNodes() As Byte()
            If mvarControllerNodes Is Nothing Then Return Nothing
            Return mvarControllerNodes.ToArray
        End Function

        ''' <summary>
        ''' Returns the list itself rather than a copy, so changes made by the caller alter this
        ''' storage's record; ControllerNodes above returns an array copy instead.
        ''' </summary>
        Friend Function ControllerNodes_Col() As List(Of Byte)
            'May use this to map out the bus
            Return mvarControllerNodes
        End Function

        ''' <summary>
        ''' Requires a non-empty, eight-character HomeID with a registered network and throws
        ''' otherwise. The string is stored as given, so callers pass it already upper-cased, as
        ''' IFStuff_Create does.
        ''' </summary>
        Public Sub New(ByVal HomeID As String)
            Dim bError As Boolean = False
            If HomeID Is Nothing Then
                bError = True 'validate the HomeID
            Else
                If String.IsNullOrEmpty(HomeID.Trim) Then
                    bError = True
                Else
                    If HomeID.Length <> 8 Then bError = True
                End If
            End If
            Dim net As clsZWNetwork_V3dot0 = Nothing
            Try
                net = DM.Network_Get_30(HomeID)
            Catch ex As Exception
                net = Nothing
            End Try
            If net Is Nothing Then bError = True
            If bError Then Throw New Exception("Initialization of the Z-Wave Class and Interface storage object requires a valid HomeID.") Else mvarHomeID = HomeID
            gInterfaces_Sync = New SortedList
            gInterfaces = New List(Of ZWaveAPI)
        End Sub
    End Class
#End Region

End Class

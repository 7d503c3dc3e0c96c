' Manages the shared interface list HSPI.gInterfaceSettings: it rebuilds the list from numbered
' INI keys, starts one interface on demand and shuts interfaces down. RestoreInterfaceSettings
' clears the list and refills it from "IFace_n_" keys. It then attaches a ZWaveAPI object to each
' entry that has a valid home ID, using DM's per-network storage, and makes sure each newly built
' network has a main interface. Finally it reads protocol timeouts and per-network options.
' InitSingleInterface calls RestoreInterfaceSettings first and waits for the module-level
' StartingAPI flag to clear; it then starts the matching entry, registers it with its network's
' storage and re-saves settings. ShutDownAllInterfaces walks the same list under its SyncRoot
' lock, and StripHTML is an independent text helper.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading.Thread
Imports System.Threading

Imports HomeSeerAPI
Imports Scheduler

Partial Module Util

#Region "Functions and Subs"

    ''' <summary>
    ''' Gives an empty string for null or empty input, and gives the input unchanged if any
    ''' replacement throws. retbuf is ByRef but is never assigned, so the caller's variable keeps
    ''' its markup.
    ''' </summary>
    Public Function StripHTML(ByRef retbuf As String, Optional ByVal LeaveVBCrLF As Boolean = False) As String

        If StringIsNullOrEmpty(retbuf) = True Then Return ""

        ' Because the class excludes both brackets, a match never spans a stray "<". For example,
        ' "a < b <i>c</i>" keeps "a < b " and drops only "<i>" and "</i>", giving "a < b c".
        Const HTMLpattern As String = "<[^<>]+>"

        Dim modBuf As String = ""

        Try

            ' A tag is any run of characters inside < > that holds no further < or >. Example:
            ' "<b>a</b>&nbsp;b" becomes "ab". &nbsp; is removed, not turned into a space. All line
            ' breaks are always removed.
            modBuf = Text.RegularExpressions.Regex.Replace(retbuf, HTMLpattern, "")
            modBuf = modBuf.Replace("&nbsp;", "")
            modBuf = modBuf.Replace(vbCrLf, "")
            modBuf = modBuf.Replace(vbCr, "")
            modBuf = modBuf.Replace(vbLf, "")

            Return modBuf

        Catch ex As Exception

            Return retbuf

        End Try

    End Function

    ''' <summary>
    ''' Returns an InterfaceInitFailure whose Result is an empty or blank string only when
    ''' Init_ZWaveAPI reported success and no later step failed. Any other text is a failure or
    ''' status message. ISet is filled in once a matching entry is found. Unique is matched
    ''' case-insensitively after trimming.
    ''' </summary>
    Friend Function InitSingleInterface(ByVal Unique As String, ByVal FromUI As Boolean) As InterfaceInitFailure

        Dim ret As New InterfaceInitFailure
        ' Callers get this default when the rebuilt settings list is null or empty.
        ret.Result = "Unknown Failure"

        If Unique Is Nothing Then Unique = ""
        If String.IsNullOrEmpty(Unique.Trim) = True Then
            ret = New InterfaceInitFailure
            ret.ISet = Nothing
            ret.Result = "The Unique ID provided to InitSingleInterface is EMPTY"
            Return ret
        End If

        Try
            ' The list is cleared and rebuilt from the INI before the search, so the match is made
            ' against persisted settings, not the entries that existed before this call.
            RestoreInterfaceSettings()
        Catch ex As Exception
            LogError("Exception in InitSingleInterface restoring the Z-Wave Interface settings: " & ex.Message, Nothing, "")
            ret.Result = "Exception in RestoreSettings: " & ex.Message
            Return ret
        End Try

        If HSPI.gInterfaceSettings Is Nothing Then Return ret
        If HSPI.gInterfaceSettings.Count < 1 Then Return ret

        Dim iSet As Interface_INI_Data = Nothing

        ' Another initialization sets StartingAPI while it runs. This loop polls every 100 ms and
        ' gives up once more than 20 seconds have passed.
        If StartingAPI = True Then

            Dim sw As New Stopwatch
            sw.Start()

            Do

                DoWait(100)

            Loop Until (StartingAPI = False) Or (sw.Elapsed.TotalSeconds > 20)

        End If

        ' On timeout the call returns without changing the flag, which still belongs to the
        ' initialization in progress.
        If StartingAPI = True Then

            ret.Result = "Error, timeout waiting for another Z-Wave API to initialize."

            Return ret

        End If

        ' This text is returned if no entry's Unique matches.
        ret.Result = "Interface not found or unknown error."

        For ixIFace As Integer = 0 To HSPI.gInterfaceSettings.Count - 1

            iSet = HSPI.gInterfaceSettings.GetByIndex(ixIFace)
            If iSet Is Nothing Then Continue For

            ' The stored Unique is upper-cased but not trimmed; list keys themselves are stored
            ' trimmed and upper-case.
            If iSet.Unique.ToUpper <> Unique.Trim.ToUpper Then Continue For

            If iSet.Disabled = True Then
                ret = New InterfaceInitFailure
                ret.ISet = iSet
                ret.Result = "ERROR: The interface is disabled in the controller management page."
                Return ret
            End If

            ' Entries whose home ID was invalid at restore time get no API there, so one is
            ' created here with node 0 and the stored home ID.
            If iSet.API Is Nothing Then
                iSet.API = New ZWaveAPI(0, iSet.HomeIDRaw)
                iSet.API.Unique = iSet.Unique
            End If

            ' If the API already has its port open, it is shut down first so Init_ZWaveAPI starts
            ' from a closed port; any error from the shutdown is ignored.
            If iSet.API.InitCOM = True Then
                Try
                    iSet.API.ShutDown_ZWaveAPI()
                Catch ex As Exception

                End Try
            End If

            ret = New InterfaceInitFailure
            ret.ISet = iSet

            ' The flag is cleared both after this entry's work and after the loop, so waiting
            ' callers resume even when the post-init steps throw.
            StartingAPI = True ''clear at end...

            Try

                ret.Result = "Starting Initialization for " & Unique

                ' Connection settings are copied from the entry onto the API before init, because
                ' Init_ZWaveAPI works from the API's own fields.
                iSet.API.gIPAddress = iSet.IPAddress
                iSet.API.gEthernetPort = iSet.Port
                iSet.API.gCOMPort = iSet.COMPort
                iSet.API.gInterface = iSet.IFace
                iSet.API.gFriendlyName = iSet.FriendlyName
                iSet.API.PortInitStatus = ""

                ' The returned string decides success below. The wait on InitProcDone has no
                ' timeout, so this call blocks until the API signals that its init procedure
                ' finished.
                ret.Result = iSet.API.Init_ZWaveAPI()

                iSet.API.InitProcDone.WaitOne()

            Catch ex As Exception

                ret.Result = "Exception in Initialization: " & ex.Message

            End Try


            Try

                If ret.Result Is Nothing Then ret.Result = "Init Status Unknown"

                ' Non-blank text means failure. Only a UI-triggered call closes the API again;
                ' otherwise it is left in whatever state init reached.
                If String.IsNullOrEmpty(ret.Result.Trim) = False Then

                    If FromUI = True Then

                        iSet.API.ShutDown_ZWaveAPI()

                    End If

                Else

                    ' On success the controller's actual home ID and node replace the INI values.
                    ' ValidHomeID on the new home ID then decides whether any registration or
                    ' saving happens.
                    iSet.HomeIDRaw = iSet.API.CTRL_HomeIDRaw
                    iSet.Node = iSet.API.CTRL_Node

                    If iSet.ValidHomeID = True Then

                        Dim ifStf As clsZWDataManager.clsZWStuff = Nothing

                        Dim ZNet As clsZWNetwork_V3dot0 = Nothing
                        Try
                            ' The network is fetched, or created and fetched again if missing, the
                            ' same way RestoreInterfaceSettings does it.
                            ZNet = DM.Network_Get(iSet.HomeIDRaw)
                        Catch ex As Exception
                            ZNet = Nothing
                        End Try

                        If ZNet Is Nothing Then
                            DM.Network_Add_New(iSet.HomeIDRaw)
                            Try
                                ZNet = DM.Network_Get(iSet.HomeIDRaw)
                            Catch ex As Exception
                                ZNet = Nothing
                            End Try
                        End If

                        If ZNet IsNot Nothing Then

                            ifStf = Nothing
                            Try
                                ifStf = DM.IFStuff_Get(ZNet.HomeID)
                            Catch ex As Exception
                                ifStf = Nothing
                            End Try

                            If ifStf Is Nothing Then
                                DM.IFStuff_Create(ZNet.HomeID)
                                ifStf = DM.IFStuff_Get(ZNet.HomeID)
                                If ifStf IsNot Nothing Then
                                    If ifStf.gZWave Is Nothing Then
                                    End If
                                End If
                            End If

                            If ifStf IsNot Nothing Then
                                ' Registration rule: an API that is not fully initialized is added
                                ' as main according to IsMain. A fully initialized API is added
                                ' only if its controller is an installer (main per IsMain) or a
                                ' ZW050x chip (main if SUC, SIS or primary). For example, InitFull
                                ' True on a non-installer, non-ZW050x controller adds nothing, but
                                ' Init_clsZWave still runs below.
                                If iSet.API Is Nothing OrElse iSet.API.InitFull = False Then

                                    If iSet.IsMain Then
                                        ifStf.IFace_Add(iSet.API, True)
                                    Else
                                        ifStf.IFace_Add(iSet.API, False)
                                    End If
                                Else

                                    If iSet.API.CTRL_IsInstaller = True Then
                                        If iSet.IsMain Then
                                            ifStf.IFace_Add(iSet.API, True)
                                        Else
                                            ifStf.IFace_Add(iSet.API, False)
                                        End If
                                    ElseIf iSet.API.CTRL_ChipType = Zensys.ZWave.Enums.ChipTypes.ZW050x Then
                                        If iSet.API.CTRL_IsSUCorSISorPrimary = True Then
                                            ifStf.IFace_Add(iSet.API, True)
                                        Else
                                            ifStf.IFace_Add(iSet.API, False)
                                        End If
                                    End If

                                End If

                                ' Runs the network's gZWave setup whenever that object exists,
                                ' whether or not this API was added.
                                If ifStf.gZWave IsNot Nothing Then ifStf.gZWave.Init_clsZWave()

                            Else
                                ' Overwrites the blank success text, so the caller sees failure
                                ' when the per-network storage could not be got or created.
                                ret.Result = "Internal error initializing Z-Wave class object and interface storage."
                            End If

                        End If

                        Try
                            ' The entry is removed and re-added under its trimmed upper-case key,
                            ' so the updated home ID and node are stored. Each step logs its own
                            ' error, so the add is still tried after a failed remove.
                            HSPI.gInterfaceSettings.Remove(iSet.Unique.Trim.ToUpper)
                        Catch ex As Exception
                            If iSet Is Nothing Then

                            ElseIf iSet.IFace Is Nothing Then
                                LogError("Exception removing interface setting for " & iSet.FriendlyName & ", U=" & iSet.Unique, Nothing, "")
                            Else
                                LogError("Exception removing interface setting for " & iSet.FriendlyName & " (" & iSet.IFace.ZModelName & ") U=" & iSet.Unique, Nothing, "")
                            End If
                        End Try

                        Try
                            HSPI.gInterfaceSettings.Add(iSet.Unique.Trim.ToUpper, iSet)
                        Catch ex As Exception
                            If iSet Is Nothing Then

                            ElseIf iSet.IFace Is Nothing Then
                                LogError("Exception adding interface setting for " & iSet.FriendlyName & ", U=" & iSet.Unique, Nothing, "")
                            Else
                                LogError("Exception adding interface setting for " & iSet.FriendlyName & " (" & iSet.IFace.ZModelName & ") U=" & iSet.Unique, Nothing, "")
                            End If
                        End Try

                        ' Persists settings after a successful init with a valid home ID; on
                        ' failure nothing is saved here.
                        SaveSettings(False)

                    End If

                End If

            Catch ex As Exception

                ' Any exception after init replaces Result; the flag reset that follows sits
                ' outside this Try, so it still runs.
                ret.Result = "Exception initializing interface AFTER Init: " & ex.Message

            End Try

            StartingAPI = False

            ' Only the first entry whose Unique matches is processed.
            Exit For

        Next

        StartingAPI = False

        Return ret

    End Function

    ''' <summary>
    ''' Works in two passes under the list lock. The first shuts down every API whose port is open.
    ''' The second runs only when ShutDownAllZWave is True and calls Final on each API's gZWave, so
    ''' ports are already closed by the time Final runs. Each entry's errors are swallowed so the
    ''' rest are still processed.
    ''' </summary>
    Friend Sub ShutDownAllInterfaces(ByVal ShutDownAllZWave As Boolean)

        If HSPI.gInterfaceSettings Is Nothing Then Return
        If HSPI.gInterfaceSettings.Count < 1 Then Return

        Dim iSet As Interface_INI_Data = Nothing

        SyncLock HSPI.gInterfaceSettings.SyncRoot

            For ixIFace As Integer = 0 To HSPI.gInterfaceSettings.Count - 1
                iSet = HSPI.gInterfaceSettings.GetByIndex(ixIFace)
                If iSet Is Nothing Then Continue For
                If iSet.API Is Nothing Then Continue For
                If iSet.API.InitCOM = True Then
                    Try
                        iSet.API.ShutDown_ZWaveAPI()
                    Catch ex As Exception
                    End Try
                End If
            Next

        End SyncLock

        If ShutDownAllZWave = True Then

            SyncLock HSPI.gInterfaceSettings.SyncRoot

                For ixIFace As Integer = 0 To HSPI.gInterfaceSettings.Count - 1
                    iSet = HSPI.gInterfaceSettings.GetByIndex(ixIFace)
                    If iSet Is Nothing Then Continue For
                    If iSet.API Is Nothing Then Continue For
                    If iSet.API.gZWave Is Nothing Then Continue For
                    Try
                        iSet.API.gZWave.Final()
                    Catch ex As Exception
                    End Try
                Next

            End SyncLock

        End If

    End Sub

    ''' <summary>
    ''' Works in phases: it reads INI entries into the list, attaches or creates APIs per network,
    ''' and makes sure every newly built network has a main interface. It then restores other
    ''' settings, timeouts and network options. Each phase has its own Try, so a failure in one
    ''' still lets the later ones run.
    ''' </summary>
    Friend Sub RestoreInterfaceSettings()

        Dim ZNet As clsZWNetwork_V3dot0 = Nothing
        Dim IFstuff As clsZWDataManager.clsZWStuff = Nothing

        Dim API As ZWaveAPI = Nothing
        Dim ixIFace As Integer = 0
        Dim sHidx As String = ""
        Dim IFaceModelINI As Integer = 0
        Dim iSet As Interface_INI_Data = Nothing
        Dim bModChanged As Boolean = False

        ' Every call discards all earlier entries and their API references before reloading.
        If HSPI.gInterfaceSettings Is Nothing Then
            HSPI.Reset_gInterfaceSettings()
        Else
            HSPI.gInterfaceSettings.Clear()
        End If

        Try
            ' The debug flag is re-read first so the LogDebug calls below follow the current
            ' setting; an unparsable value gives False.
            gDebugLog = Convert.ToBoolean(GetINISetting("Settings", "Debug", "False"))
        Catch ex As Exception
            gDebugLog = False
        End Try

        LogDebug("RestoreInterfaceSettings: Start", Nothing, "")

        Try

            ixIFace = 0

            IFaceModelINI = -1
            ' Entries are read as IFace_0, IFace_1 and so on until a model is missing or -1 or
            ' lower, so a gap ends the list. For example, with IFace_0 and IFace_2 defined but no
            ' IFace_1, only IFace_0 loads. A non-numeric model throws to the outer catch, which
            ' keeps the entries already added.
            IFaceModelINI = Convert.ToInt32(GetINISetting("Interfaces", "IFace_" & ixIFace.ToString & "_Model", "-1").Trim)

            Do Until IFaceModelINI <= -1

                LogDebug("RestoreInterfaceSettings: Loop=" & ixIFace.ToString & ", Get=" & IFaceModelINI.ToString, Nothing, "")

                iSet = New Interface_INI_Data
                sHidx = "IFace_" & ixIFace.ToString

                LogDebug("RestoreInterfaceSettings: HomeIDRaw", Nothing, "")

                ' A missing home ID defaults to "0-0-0-0".
                iSet.HomeIDRaw = HomeIDRawFromINIString(GetINISetting("Interfaces", sHidx & "_HomeID", "0-0-0-0"))

                iSet.Unique = GetINISetting("Interfaces", sHidx & "_Unique", "")
                If iSet.Unique Is Nothing Then iSet.Unique = ""
                ' A blank Unique gets a fresh GUID; it is not written back to the INI at this
                ' point.
                If String.IsNullOrEmpty(iSet.Unique.Trim) Then
                    LogDebug("RestoreInterfaceSettings: GenGUID", Nothing, "")
                    iSet.Unique = GenGUID()
                End If

                LogDebug("RestoreInterfaceSettings: IsMain, Node, Friendly", Nothing, "")

                iSet.IsMain = Convert.ToBoolean(GetINISetting("Interfaces", sHidx & "_IsMain", "False"))
                ' The node is stored as hex: "0A" gives 10 and the default "00" gives 0. An
                ' unparsable value throws and ends loading through the outer catch.
                iSet.Node = Byte.Parse(GetINISetting("Interfaces", sHidx & "_Node", "00").Trim, NumberStyles.HexNumber)
                iSet.FriendlyName = GetINISetting("Interfaces", sHidx & "_Name", "")

                If iSet.FriendlyName Is Nothing Then iSet.FriendlyName = ""
                If String.IsNullOrEmpty(iSet.FriendlyName.Trim) = True Then
                    ' A blank name gets a generic name only when the node is valid; otherwise it
                    ' stays empty.
                    If ZWave_Utils.ValidNode(iSet.Node) = True Then
                        iSet.FriendlyName = "Z-Wave Interface "
                    End If
                End If

                LogDebug("RestoreInterfaceSettings: IFace", Nothing, "")

                ' A model of 0 maps to a_NONE; any positive value is used as the model directly.
                If IFaceModelINI > 0 Then
                    iSet.IFace = New clsZW_IFace(IFaceModelINI)
                Else
                    iSet.IFace = New clsZW_IFace(ZW_ConstantsEnums.ZwaveInterfaceModel.a_NONE)
                End If

                iSet.COMPort = GetINISetting("Interfaces", sHidx & "_COMPort", "").Trim
                iSet.IPAddress = GetINISetting("Interfaces", sHidx & "_EthernetIP", "192.168.0.72")
                iSet.Port = Convert.ToInt32(GetINISetting("Interfaces", sHidx & "_EthernetPort", "2001"))
                iSet.ZNETName = GetINISetting("Interfaces", sHidx & "_ZNETName", "Auto")
                ' For ZNET models the IP is looked up by ZNETName. A non-empty result replaces the
                ' stored IP and is saved to the INI. The port is forced to 2001 whatever the INI
                ' holds.
                If iSet.IFace.ZModel = ZW_ConstantsEnums.ZwaveInterfaceModel.ZNET Then

                    Dim IP As String = GetZNETIPFromFind(iSet.ZNETName)
                    If IP <> "" Then
                        iSet.IPAddress = IP
                        SaveINISetting("Interfaces", sHidx & "_EthernetIP", IP, "")
                    End If
                    iSet.Port = 2001

                End If
                iSet.Disabled = Convert.ToBoolean(GetINISetting("Interfaces", sHidx & "_Disabled", "False"))

                LogDebug("RestoreInterfaceSettings: ADDING", Nothing, "")

                SyncLock HSPI.gInterfaceSettings.SyncRoot

                    ' Keys are the trimmed, upper-cased Unique. A duplicate gets new GUIDs until
                    ' one is free, so two INI entries sharing a Unique both load, and the later
                    ' one gets a new id.
                    Do Until HSPI.gInterfaceSettings.ContainsKey(iSet.Unique.Trim.ToUpper) = False

                        iSet.Unique = GenGUID()

                    Loop

                    HSPI.gInterfaceSettings.Add(iSet.Unique.Trim.ToUpper, iSet)

                End SyncLock

                ixIFace += 1
                IFaceModelINI = Convert.ToInt32(GetINISetting("Interfaces", "IFace_" & ixIFace.ToString & "_Model", "-1"))

            Loop

        Catch ex As Exception
            LogError("Exception in Loop area of RestoreInterfaceSettings: " & ex.Message, Nothing, "")
        End Try

        If HSPI.gInterfaceSettings Is Nothing Then
            HSPI.Reset_gInterfaceSettings()
        End If

        ' Collects home ID, Unique and IsMain only for entries given a newly created API below.
        ' The main-interface check later uses only these records.
        Dim IFaceAPI As New List(Of TempIFInfo)
        Dim sKey As String = ""

        Try

            If HSPI.gInterfaceSettings.Count < 1 Then

            Else

                SyncLock HSPI.gInterfaceSettings.SyncRoot

                    For ixIFace = 0 To HSPI.gInterfaceSettings.Count - 1

                        iSet = HSPI.gInterfaceSettings.GetByIndex(ixIFace)
                        If iSet Is Nothing Then Continue For
                        sKey = HSPI.gInterfaceSettings.GetKey(ixIFace).ToString

                        ZNet = Nothing

                        ' Entries without a valid home ID are skipped here and get no API until
                        ' InitSingleInterface creates one.
                        If iSet.ValidHomeID = True Then

                            Try

                                ZNet = DM.Network_Get(iSet.HomeIDRaw)

                            Catch ex As Exception

                                ZNet = Nothing

                            End Try

                            If ZNet Is Nothing Then

                                ' The network is fetched again only when Network_Add_New reports
                                ' that it created it.
                                If DM.Network_Add_New(iSet.HomeIDRaw) = True Then

                                    Try
                                        ZNet = DM.Network_Get(iSet.HomeIDRaw)
                                    Catch ex As Exception
                                        ZNet = Nothing
                                    End Try

                                End If

                            End If

                            If ZNet IsNot Nothing Then

                                Try

                                    IFstuff = DM.IFStuff_Get(ZNet.HomeID)

                                Catch ex As Exception

                                    IFstuff = Nothing

                                End Try

                                If IFstuff Is Nothing Then

                                    Try


                                        DM.IFStuff_Create(ZNet.HomeID)
                                        IFstuff = DM.IFStuff_Get(ZNet.HomeID)

                                        If IFstuff IsNot Nothing Then
                                            If IFstuff.gZWave Is Nothing Then
                                            End If
                                        End If

                                    Catch ex As Exception

                                        IFstuff = Nothing

                                    End Try

                                End If

                                ' An API already held by the network's storage is reused by its
                                ' Unique. If the storage could not be obtained, the lookup throws,
                                ' API becomes Nothing and a new one is created below.
                                If iSet.Unique IsNot Nothing AndAlso String.IsNullOrEmpty(iSet.Unique.Trim) = False Then


                                    Try

                                        API = IFstuff.IFace_GetbyUnique(iSet.Unique)

                                    Catch ex As Exception

                                        API = Nothing

                                    End Try

                                    If API IsNot Nothing Then

                                        iSet.API = API

                                    End If

                                Else

                                    API = Nothing

                                End If

                                If API Is Nothing Then

                                    Try

                                        ' The new API gets the stored node, home ID and connection
                                        ' settings, with InitFull False. Nothing here opens a
                                        ' port; that is left to InitSingleInterface.
                                        API = New ZWaveAPI(iSet.Node, iSet.HomeIDRaw)

                                    Catch ex As Exception

                                        API = Nothing

                                    End Try

                                    If API IsNot Nothing Then

                                        Try
                                            Dim Info As New TempIFInfo
                                            Info.HomeID = HomeIDRawToString(iSet.HomeIDRaw)
                                            Info.Unique = iSet.Unique
                                            Info.IsMain = iSet.IsMain
                                            IFaceAPI.Add(Info)
                                        Catch ex As Exception
                                        End Try

                                        API.gFriendlyName = iSet.FriendlyName
                                        API.Unique = iSet.Unique
                                        API.gInterface = iSet.IFace
                                        API.gCOMPort = iSet.COMPort
                                        API.gIPAddress = iSet.IPAddress
                                        API.gEthernetPort = iSet.Port

                                        API.InitFull = False

                                        iSet.API = API

                                        If IFstuff IsNot Nothing Then

                                        End If

                                        Try
                                            ' The updated entry is written back under its existing
                                            ' key, which replaces the value without changing the
                                            ' list's count or order.
                                            HSPI.gInterfaceSettings.Item(sKey) = iSet
                                        Catch ex As Exception
                                        End Try

                                    End If

                                End If

                            End If

                        End If

                    Next

                End SyncLock

            End If

        Catch ex As Exception
            LogError("Exception in API section of RestoreInterfaceSettings: " & ex.Message, Nothing, "")
        End Try

        Try

            ' Gathers distinct home IDs case-insensitively; for example, three new APIs on two
            ' networks give two keys.
            Dim sl As New SortedList

            If IFaceAPI IsNot Nothing Then
                If IFaceAPI.Count > 0 Then
                    For Each Info As TempIFInfo In IFaceAPI
                        If sl.ContainsKey(Info.HomeID.ToUpper) = False Then sl.Add(Info.HomeID.ToUpper, Info.HomeID)
                    Next
                End If
            End If

            If sl IsNot Nothing AndAlso sl.Count > 0 Then

                Dim HID As String = ""
                Dim SomeMain As Boolean = False

                For ix As Integer = 0 To sl.Count - 1

                    HID = sl.GetKey(ix)
                    ' A network counts as having a main interface if any of its collected records
                    ' has IsMain set.
                    SomeMain = False
                    For Each Info As TempIFInfo In IFaceAPI
                        If Info.HomeID.ToUpper = HID Then
                            If Info.IsMain = True Then
                                SomeMain = True
                                Exit For
                            End If
                        End If
                    Next

                    ' When none does, the first entry in list key order with that home ID is
                    ' marked main, and settings are saved immediately. For example, two interfaces
                    ' on one network with IsMain False both leave the entry whose key sorts first
                    ' as main.
                    If SomeMain = False Then

                        SyncLock HSPI.gInterfaceSettings.SyncRoot

                            For ixIFace = 0 To HSPI.gInterfaceSettings.Count - 1

                                iSet = HSPI.gInterfaceSettings.GetByIndex(ixIFace)
                                If iSet Is Nothing Then Continue For

                                ZNet = Nothing

                                If iSet.ValidHomeID = True Then

                                    If HomeIDRawToString(iSet.HomeIDRaw).ToUpper = HID Then

                                        iSet.IsMain = True
                                        SaveSettings(False)

                                        Try

                                            IFstuff = DM.IFStuff_Get(HID)

                                        Catch ex As Exception

                                            IFstuff = Nothing

                                        End Try

                                        If IFstuff IsNot Nothing Then

                                            Try

                                                API = IFstuff.IFace_GetbyUnique(iSet.Unique)

                                            Catch ex As Exception

                                                API = Nothing

                                            End Try

                                        End If

                                        Exit For

                                    End If

                                End If


                            Next

                        End SyncLock

                    End If

                Next

            End If

        Catch ex As Exception
            LogError("Exception in CheckMain section of RestoreInterfaceSettings: " & ex.Message, Nothing, "")
        End Try

        Try
            ' Exceptions from this restore are ignored so timeouts and network options are still
            ' read.
            RestoreSettings_Cooper()
        Catch ex As Exception
        End Try

        Try
            ' Defaults are 20000 and 40000. A bad value logs an error; if only the second
            ' conversion fails, the first value has already been set.
            Response_Wait = Convert.ToInt32(GetINISetting("Z-Wave", "Response_Wait", "20000"))
            Response_Wait_Secure = Convert.ToInt32(GetINISetting("Z-Wave", "Response_Wait_Secure", "40000"))
        Catch ex As Exception
            LogError("Exception RestoreInterfaceSettings restoring protocol timeouts from the INI file: " & ex.Message, Nothing, "")
        End Try

        ''restore network options...
        Try

            Dim sHomeID As String = ""
            Dim bID() As Byte = New Byte() {0, 0, 0, 0}

            ' Networks is a comma-separated list in which only items of exactly 8 characters are
            ' used, with no trimming. For example, "ABCD1234, EFGH1234" processes only the first
            ' item, since the second is 9 characters with its leading space.
            sHomeID = GetINISetting("Settings", "Networks", "")
            If sHomeID Is Nothing Then sHomeID = ""
            If gDebugLog = True Then LogDebug("Networks from INI file: " & sHomeID, Nothing, "")
            If String.IsNullOrEmpty(sHomeID.Trim) Then Exit Try

            Dim sETA() As String = Split(sHomeID, ",")
            If sETA Is Nothing OrElse sETA.Count < 1 Then Exit Try

            For Each sHomeID In sETA

                If sHomeID Is Nothing Then Continue For
                If String.IsNullOrEmpty(sHomeID.Trim) Then Continue For
                If sHomeID.Length <> 8 Then Continue For

                bID = HomeIDRawFromString(sHomeID)

                ZNet = Nothing

                If ZWave_Utils.ValidHomeID(bID) Then

                    ' An existing network is reused, otherwise one is created. Errors from
                    ' restoring one network's settings are ignored so the other networks are still
                    ' processed.
                    If DM.Network_Exists(bID) Then
                        ZNet = DM.Network_Get(bID)
                    Else
                        If DM.Network_Add_New(bID) Then
                            ZNet = DM.Network_Get(bID)
                        End If
                    End If

                    If ZNet IsNot Nothing Then
                        Try

                            RestoreNetworkSettings(ZNet)

                        Catch ex As Exception

                        End Try
                    End If

                End If

            Next

        Catch ex As Exception
            LogError("Exception RestoreInterfaceSettings NETWORK OPTIONS from the INI file: " & ex.Message, Nothing, "")
        End Try

        LogDebug("RestoreInterfaceSettings: END", Nothing, "")

    End Sub

#End Region

End Module

' Gathers shared helpers for the plug-in. It loads per-network settings and backs up an old INI
' section. It makes unique hex IDs for interfaces, formats bytes and temperatures, and caches
' HomeSeer device names and no-log flags by reference. All the Log* wrappers funnel into Log_Real,
' which writes to the HomeSeer log. Messages logged before the HomeSeer object exists are queued
' in LogHold and written out by the first Log_Real call made after it is available.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Reflection
Imports HomeSeerAPI

Partial Module Util

#Region "Prevent Filling With Old Settings"
    ''' <summary>
    ''' Reads every option from the INI section named "Net_" plus the network's HomeID, falling back
    ''' to the given default text when a key is absent. The whole body shares one Try, so a value
    ''' that fails Convert stops the remaining keys from loading; settings already read keep their
    ''' new values, and the rest keep whatever the object held before.
    ''' </summary>
    Friend Sub RestoreNetworkSettings(ByRef zNet As clsZWNetwork_V3dot0)
        If zNet Is Nothing Then Exit Sub
        LogDebug("RestoreNetworkSettings: Start")
        Try
            If zNet IsNot Nothing Then
                zNet.gZwavePollFailures = Convert.ToInt16(GetINISetting("Net_" & zNet.HomeID, "gZwavePollFailures", "2").Trim)
                zNet.gNoHSZWave = Convert.ToBoolean(GetINISetting("Net_" & zNet.HomeID, "NoHSZWave", "False").Trim)
                zNet.AlwaysAllowNonSceneDevices = Convert.ToBoolean(GetINISetting("Net_" & zNet.HomeID, "AlwaysAllowNonSceneDevices", "False").Trim)
                zNet.gZHealth = Convert.ToBoolean(GetINISetting("Net_" & zNet.HomeID, "ZHealth", "False").Trim)
                zNet.gZHealth_Quiet = Convert.ToBoolean(GetINISetting("Net_" & zNet.HomeID, "ZHealth_Quiet", "False").Trim)
                Try
                    ' The default "INVALID" never parses, so a missing key takes the same path as
                    ' a bad one: today's date at 01:00 for the start time here, and 05:00 for the
                    ' stop time below.
                    zNet.gZHealth_Start = DateTime.Parse(GetINISetting("Net_" & zNet.HomeID, "ZHealth_Start", "INVALID"))
                Catch ex As Exception
                    zNet.gZHealth_Start = New DateTime(Date.Now.Year, Date.Now.Month, Date.Now.Day, 1, 0, 0)
                End Try
                Try
                    zNet.gZHealth_Stop = DateTime.Parse(GetINISetting("Net_" & zNet.HomeID, "ZHealth_Stop", "INVALID"))
                Catch ex As Exception
                    zNet.gZHealth_Stop = New DateTime(Date.Now.Year, Date.Now.Month, Date.Now.Day, 5, 0, 0)
                End Try
                zNet.gLogZWPollErrors = Convert.ToBoolean(GetINISetting("Net_" & zNet.HomeID, "LogZWPollErrors", "False").Trim)
            End If
        Catch ex As Exception
            LogError("Exception RestoreNetworkSettings NETWORK OPTIONS from the INI file: " & ex.Message)
        End Try
        LogDebug("RestoreNetworkSettings: END")
    End Sub
    ''' <summary>
    ''' Moves the old "Interfaces" section into "BACKUP_Interfaces" and then empties "Interfaces".
    ''' The backup section is cleared first, so it holds only the entries copied by this call.
    ''' </summary>
    Friend Sub EraseOldSettings()
        Dim zSet As String = ""
        Dim sets() As String = Nothing
        Dim Name As String = ""
        Dim Val As String = ""
        Dim data() As String = Nothing
        Try
            zSet = GetINISection("Interfaces")
        Catch ex As Exception
            zSet = ""
        End Try
        Try
            If zSet IsNot Nothing Then
                If Not String.IsNullOrEmpty(zSet.Trim) Then
                    'Has Data
                    Try
                        ClearINISection("BACKUP_Interfaces")
                    Catch ex As Exception
                    End Try
                    ' GetINISection returns the section as null-character-separated "name=value"
                    ' entries.
                    sets = Split(zSet, Chr(0))
                    If sets IsNot Nothing Then
                        If sets.Length > 0 Then
                            For Each par As String In sets
                                If par Is Nothing Then Continue For
                                If String.IsNullOrEmpty(par.Trim) Then Continue For
                                ' Only the text before the first and second "=" is kept, so an
                                ' entry "A=b=c" is backed up as name "A" with value "b". An entry
                                ' with no "=" at all is skipped.
                                data = Split(par.Trim, "=")
                                If data IsNot Nothing Then
                                    If data.Length > 1 Then
                                        Name = data(0)
                                        Val = data(1)
                                        SaveINISetting("BACKUP_Interfaces", Name, Val, "")
                                    End If
                                End If
                            Next
                        End If
                    End If
                    ' The source section is cleared even when some entries were skipped above.
                    Try
                        ClearINISection("Interfaces")
                    Catch ex As Exception
                    End Try
                End If
            End If
        Catch ex As Exception
            If gDebugLog Then
                LogDebug("Exception in EraseOldSettings: " & ex.Message)
            End If
        End Try
    End Sub
#End Region

#Region "Generate a GUID for Installing a HomeSeer Interace"

    ''' <summary>
    ''' Returns 12 upper-case hex characters built from 6 random bytes, regenerating until no loaded
    ''' interface already uses the value. The second generator only picks how many rounds of bytes
    ''' to throw away, between 5 and 49 plus one more, before the bytes that are kept.
    ''' </summary>
    Friend Function GenGUID() As String
        Dim rgen As New Random(MyRandom.Next())
        ' ToOADate counts days, and Convert.ToInt32 rounds it, so this seed stays the same for
        ' calls made on the same day.
        Dim guidgen As New Random(Convert.ToInt32(Date.Now.ToOADate))
        Dim guid(5) As Byte
        Dim m As Integer
GenNew:
        m = guidgen.Next(5, 50)
        For i = 0 To m
            rgen.NextBytes(guid)
        Next
        rgen.NextBytes(guid)
        If GUIDExists(guid) Then
            GoTo GenNew
        End If
        Return Code_Frame(guid)
    End Function
    ''' <summary>
    ''' Compares case-insensitively and ignores surrounding spaces on each stored Unique value. It
    ''' returns False for a null or empty array, or when no interface settings are loaded.
    ''' </summary>
    Friend Function GUIDExists(ByVal B() As Byte) As Boolean
        If B Is Nothing Then Return False
        If B.Length < 1 OrElse HSPI.gInterfaceSettings Is Nothing OrElse HSPI.gInterfaceSettings.Count < 1 Then Return False
        Dim I As Interface_INI_Data = Nothing
        Dim tGuid As String = Code_Frame(B).ToUpper
        ' Holds the collection's SyncRoot for the whole scan, so other threads cannot change the
        ' list mid-loop. The early Return inside the lock still releases it.
        SyncLock HSPI.gInterfaceSettings.SyncRoot
            For x As Integer = 0 To HSPI.gInterfaceSettings.Count - 1
                I = HSPI.gInterfaceSettings.GetByIndex(x)
                If I Is Nothing Then Continue For
                If I.Unique.Trim.ToUpper = tGuid Then Return True
            Next
        End SyncLock
        Return False
    End Function

    ''' <summary>
    ''' Each byte becomes two upper-case hex digits with no separator, e.g. {&amp;H0A, &amp;HFF}
    ''' gives "0AFF". Null or empty input gives "".
    ''' </summary>
    Friend Function Code_Frame(ByVal Frame() As Byte) As String
        If Frame Is Nothing Then Return ""
        If Frame.Length < 1 Then Return ""
        Dim sHex As String = ""
        For i = 0 To Frame.Length - 1
            sHex &= Frame(i).ToString("x2").ToUpper
        Next
        Return sHex
    End Function

#End Region


    ''' <summary>
    ''' Whitespace-only text counts as empty, e.g. "   " returns True.
    ''' </summary>
    Friend Function StringIsNullOrEmpty(ByRef s As String) As Boolean
        If String.IsNullOrEmpty(s) Then Return True
        Return String.IsNullOrEmpty(s.Trim)
    End Function
    ''' <summary>
    ''' Keeps only printable ASCII from 32 to 126, dropping control and non-ASCII characters. For
    ''' example, {"A"c, Chr(0), "B"c} gives "AB".
    ''' </summary>
    Friend Function CharArrayToString(ByVal arrIn() As Char) As String
        If arrIn Is Nothing Then Return ""
        If arrIn.Length < 1 Then Return ""
        Dim tStr As String = ""
        For Idx As Integer = 0 To arrIn.Length - 1
            If AscW(arrIn(Idx)) < 32 Then Continue For
            If AscW(arrIn(Idx)) > 126 Then Continue For
            tStr &= arrIn(Idx)
        Next
        Return tStr
    End Function

#Region "Logging Support"


#End Region

    ''' <summary>
    ''' The debug wrappers below return at once unless gDebugLog is on. Each one only tags the
    ''' message with its own LogType before handing it to Log_Real.
    ''' </summary>
    Friend Sub LogDebugSecure(ByVal msg As String, Optional ByRef Res As ControllerFunction = Nothing, Optional ByVal Color As String = "")
        If Not gDebugLog Then Exit Sub
        Log_Real(msg, LogType.LOG_DEBUG_SECURITY, Res, Color)
    End Sub
    Friend Sub LogDebugComm(ByVal msg As String, Optional ByRef Res As ControllerFunction = Nothing, Optional ByVal Color As String = "")
        If Not gDebugLog Then Exit Sub
        Log_Real(msg, LogType.LOG_DEBUG_COMM, Res, Color)
    End Sub
    Friend Sub LogDebug(ByVal msg As String, Optional ByRef Res As ControllerFunction = Nothing, Optional ByVal Color As String = "")
        If Not gDebugLog Then Exit Sub
        Log_Real(msg, LogType.LOG_DEBUG, Res, Color)
    End Sub
    Friend Sub LogDebugSNL(ByVal msg As String, Optional ByRef Res As ControllerFunction = Nothing, Optional ByVal Color As String = "")
        ' Unlike the other debug wrappers, this one also logs when only per-device debugging
        ' (gDeviceDebug) is on.
        If gDebugLog Or gDeviceDebug Then Log_Real(msg, LogType.LOG_SETNEWLEVEL, Res, Color)
    End Sub
    Friend Sub LogDebugNC(ByVal msg As String, Optional ByRef Res As ControllerFunction = Nothing, Optional ByVal Color As String = "")
        If Not gDebugLog Then Exit Sub
        Log_Real(msg, LogType.LOG_NODECHANGE, Res, Color)
    End Sub
    Friend Sub LogDebugDB(ByVal msg As String, Optional ByRef Res As ControllerFunction = Nothing, Optional ByVal Color As String = "")
        If Not gDebugLog Then Exit Sub
        Log_Real(msg, LogType.LOG_DEBUG_DB, Res, Color)
    End Sub
    Friend Sub LogDebugExec(ByVal msg As String, Optional ByRef Res As ControllerFunction = Nothing, Optional ByVal Color As String = "")
        If Not gDebugLog Then Exit Sub
        Log_Real(msg, LogType.LOG_DEBUG_EXEC, Res, Color)
    End Sub
    Friend Sub LogError(ByVal msg As String, Optional ByRef Res As ControllerFunction = Nothing, Optional ByVal Color As String = "")
        ' Echoes to the console before the null check, so a Nothing message still produces a
        ' timestamp line there.
        System.Console.WriteLine(Format(Date.Now, "hh:mm:ss:ffff") & ":" & msg)
        If msg Is Nothing Then Exit Sub
        If String.IsNullOrEmpty(Color) Then Color = "#FF0000" 'Red
        Log_Real(msg, LogType.LOG_ERROR, Res, Color)
    End Sub 'Logs an Error to the logs and the Web UI
    Friend Sub LogWarning(ByVal msg As String, Optional ByRef Res As ControllerFunction = Nothing, Optional ByVal Color As String = "")
        If msg Is Nothing Then Exit Sub
        If String.IsNullOrEmpty(Color) Then Color = "#D58000" 'Orange
        Log_Real(msg, LogType.LOG_WARNING, Res, Color)
    End Sub
    Friend Sub LogInfo(ByVal msg As String, Optional ByRef Res As ControllerFunction = Nothing, Optional ByVal Color As String = "")
        If msg Is Nothing Then Exit Sub
        Log_Real(msg, LogType.LOG_INFO, Res, Color)
    End Sub
    Friend Sub LogHealth(ByVal msg As String)
        If msg Is Nothing Then Exit Sub
        Log_Real(msg, LogType.LOG_DEBUG_HEALTH, Nothing, "")
    End Sub
    ''' <summary>
    ''' The flag chooses the level. True logs as info, and False downgrades the message to debug,
    ''' which Log_Real does not write to the HomeSeer log.
    ''' </summary>
    Friend Sub LogInfoOK(ByVal msg As String, ByVal OKInfo As Boolean, Optional ByRef Res As ControllerFunction = Nothing, Optional ByVal Color As String = "")
        If msg Is Nothing Then Exit Sub
        If OKInfo Then
            Log_Real(msg, LogType.LOG_INFO, Res, Color)
        Else
            Log_Real(msg, LogType.LOG_DEBUG, Res, Color)
        End If
    End Sub
    ''' <summary>
    ''' Same pattern as LogInfoOK: a warning (orange unless another color is given) when OKWarn is
    ''' True, otherwise debug level.
    ''' </summary>
    Friend Sub LogWarningOK(ByVal msg As String, ByVal OKWarn As Boolean, Optional ByRef Res As ControllerFunction = Nothing, Optional ByVal Color As String = "")
        If msg Is Nothing Then Exit Sub
        If OKWarn Then
            If String.IsNullOrEmpty(Color) Then Color = "#D58000" 'Orange
            Log_Real(msg, LogType.LOG_WARNING, Res, Color)
        Else
            Log_Real(msg, LogType.LOG_DEBUG, Res, Color)
        End If
    End Sub
    Friend Sub LogDevice(ByVal msg As String, Optional ByRef Res As ControllerFunction = Nothing, Optional ByVal Color As String = "")
        If msg Is Nothing Then Exit Sub
        Log_Real(msg, LogType.LOG_INFO, Res, Color)
    End Sub
    Friend Function HSVerCheck() As Boolean
        If vCache Is Nothing Then
            Try
                If Not Version.TryParse(hs.Version, vCache) Then
                    vCache = Nothing
                End If
            Catch ex As Exception
                vCache = Nothing
            End Try
            If vCache Is Nothing Then
                Return False
            End If
            If vCache.Major > 3 Then Return True
            If vCache.Minor > 0 Then Return True
            If vCache.Build > 0 Then Return True
            If vCache.Revision >= 106 Then Return True
            Return False
        Else
            If vCache Is Nothing Then
                Return False
            End If
            If vCache.Major > 3 Then Return True
            If vCache.Minor > 0 Then Return True
            If vCache.Build > 0 Then Return True
            If vCache.Revision >= 106 Then Return True
            Return False
        End If
    End Function
    ''' <summary>
    ''' Builds "Device: &lt;name&gt; Set to &lt;value&gt;" and writes it at SETNEWLEVEL. Devices
    ''' flagged NO_LOG are skipped entirely.
    ''' </summary>
    Friend Sub LogDevice(ByRef zd As clsZWaveDevice, ByVal SetTo As String, Optional ByVal ColorDev As String = "#000080", Optional ByVal ColorSet As String = "#008000")

        If SetTo Is Nothing Then Exit Sub
        If zd.MISC_Check(Enums.dvMISC.NO_LOG) Then Exit Sub
        If String.IsNullOrEmpty(ColorDev) Then ColorDev = "#000080"
        If String.IsNullOrEmpty(ColorSet) Then ColorSet = "#008000"
        ' When the HomeSeer version check fails, both colors are blanked, so the message is
        ' written as plain text with no font tags.
        If Not HSVerCheck() Then
            ColorDev = ""
            ColorSet = ""
        End If
        Dim tStr As String = ""
        If String.IsNullOrEmpty(ColorDev.Trim) Then
            tStr = "Device: " & DeviceName(zd)
        Else
            tStr = "Device: " & Web_UI_Util.HTML_StartFont(ColorDev) & DeviceName(zd) & "</font>"
        End If
        tStr &= " Set to "
        If String.IsNullOrEmpty(ColorSet.Trim) Then
            tStr &= SetTo
        Else
            tStr &= Web_UI_Util.HTML_StartFont(ColorSet) & SetTo & "</font>"
        End If
        Log_Real(tStr, LogType.LOG_SETNEWLEVEL, Nothing, "")
    End Sub
    ''' <summary>
    ''' Builds "Device: &lt;name&gt; controlled by &lt;event&gt; &lt;action&gt;". The event name
    ''' reuses the device color, and a missing event name is shown as "(Unknown)".
    ''' </summary>
    Friend Sub LogEventAct(ByRef zd As clsZWaveDevice, ByVal EvName As String, ByVal Act As String, Optional ByVal ColorDev As String = "#000080", Optional ByVal ColorSet As String = "#008000")
        If Act Is Nothing Then Exit Sub
        If String.IsNullOrEmpty(ColorDev) Then ColorDev = "#000080"
        If String.IsNullOrEmpty(ColorSet) Then ColorSet = "#008000"
        If EvName Is Nothing Then
            EvName = "(Unknown)"
        End If
        If Not HSVerCheck() Then
            ColorDev = ""
            ColorSet = ""
        End If
        Dim tStr As String = ""
        If String.IsNullOrEmpty(ColorDev.Trim) Then
            tStr = "Device: " & DeviceName(zd)
        Else
            tStr = "Device: " & Web_UI_Util.HTML_StartFont(ColorDev) & DeviceName(zd) & "</font>"
        End If
        tStr &= " controlled by "
        If String.IsNullOrEmpty(ColorDev) Then
            tStr &= EvName
        Else
            tStr &= Web_UI_Util.HTML_StartFont(ColorDev) & EvName & "</font>"
        End If
        tStr &= " "
        If String.IsNullOrEmpty(ColorSet.Trim) Then
            tStr &= Act
        Else
            tStr &= Web_UI_Util.HTML_StartFont(ColorSet) & Act & "</font>"
        End If
        Log_Real(tStr, LogType.LOG_SETNEWLEVEL, Nothing, "")
    End Sub
    ''' <summary>
    ''' Single exit point for all logging. An undefined LogType is treated as an error. Only error,
    ''' warning, info and SETNEWLEVEL messages reach HomeSeer; debug types fall through the Select
    ''' and write nothing, though the call still flushes any held messages.
    ''' </summary>
    Private Sub Log_Real(ByVal msg As String, ByVal LType As LogType, Optional ByRef Res As ControllerFunction = Nothing, Optional ByVal Color As String = "")
        Try
            If Color Is Nothing Then Color = ""
            If msg Is Nothing Then msg = ""
            If Not [Enum].IsDefined(GetType(LogType), LType) Then LType = LogType.LOG_ERROR
            Dim LH As strLogHold
            ' Flushes messages that were queued while hs was Nothing, in the order they were
            ' queued. They are written with the current call's Color rather than the color they
            ' were logged with, and each write ignores its own failure so one bad entry cannot
            ' stop the flush.
            If LogHold IsNot Nothing Then
                If LogHold.Count > 0 AndAlso hs IsNot Nothing Then
                    Do While LogHold.Count > 0
                        LH = LogHold.Dequeue
                        If String.IsNullOrEmpty(Color.Trim) Then
                            Try
                                hs.WriteLog(LH.sType, LH.sMessage)
                            Catch ex As Exception
                            End Try
                        Else
                            Try
                                hs.WriteLogEx(LH.sType, LH.sMessage, Color)
                            Catch ex As Exception
                            End Try
                        End If
                    Loop
                End If
            End If
            Select Case LType
                Case LogType.LOG_ERROR
                    ' Without a HomeSeer object the message is queued with its log type text and
                    ' waits for a later Log_Real call to flush it.
                    If hs Is Nothing Then
                        If LogHold Is Nothing Then LogHold = New Queue
                        LH = New strLogHold
                        LH.sType = "Z-Wave Error"
                        LH.sMessage = msg
                        LogHold.Enqueue(LH)
                    Else
                        System.Console.WriteLine("Error: " & msg)
                        hs.WriteLog("Z-Wave Error", msg)
                    End If
                    ' When a ControllerFunction result is passed, the error is also added to its
                    ' status list in red and stored as its ErrorString, so the caller can report
                    ' it.
                    If Res IsNot Nothing Then
                        Res.Status.Add(Web_UI_Util.HTML_StartFont("#FF0000") & "Error: " & msg & "</font>")
                        Res.ErrorString = msg
                    End If
                Case LogType.LOG_WARNING
                    If hs Is Nothing Then
                        If LogHold Is Nothing Then LogHold = New Queue
                        LH = New strLogHold
                        LH.sType = "Z-Wave Warning"
                        LH.sMessage = msg
                        LogHold.Enqueue(LH)
                    Else
                        hs.WriteLog("Z-Wave Warning", msg)
                    End If
                    If Res IsNot Nothing Then Res.Status.Add(Web_UI_Util.HTML_StartFont("#D58000") & "Warning: " & msg & "</font>")
                Case LogType.LOG_INFO, LogType.LOG_SETNEWLEVEL
                    If hs Is Nothing Then
                        If LogHold Is Nothing Then LogHold = New Queue
                        LH = New strLogHold
                        LH.sType = "Z-Wave"
                        LH.sMessage = msg
                        LogHold.Enqueue(LH)
                    Else
                        ' Info and SETNEWLEVEL messages use WriteLogEx only when a color is given.
                        ' The device-log helpers pass an empty color here because they embed font
                        ' tags in the message instead.
                        If String.IsNullOrEmpty(Color.Trim) Then
                            hs.WriteLog("Z-Wave", msg)
                        Else
                            hs.WriteLogEx("Z-Wave", msg, Color)
                        End If
                    End If
            End Select
        Catch ex As Exception
            System.Console.WriteLine("Exception in LOG of Z-Wave: " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Joins the first three bytes as a big-endian 24-bit number; bytes beyond the third are
    ''' ignored. For example, {&amp;H00, &amp;H0E, &amp;H10} gives 14*256+16 = 3600. Fewer than
    ''' three bytes gives 0.
    ''' </summary>
    Friend Function Convert_WakeUp_Bytes(ByVal bIn() As Byte) As Integer
        If bIn Is Nothing Then Return 0
        If bIn.Length < 3 Then Return 0
        Dim ByteValue As Integer = bIn(0)
        Dim Result As Integer = ByteValue << 16
        ByteValue = bIn(1)
        Result = Result Or (ByteValue << 8)
        Result = Result Or bIn(2)
        Return Result
    End Function

    ''' <summary>
    ''' Formats bytes as two-digit upper-case hex joined by dashes, e.g. {&amp;H0A, &amp;HFF} gives
    ''' "0A-FF". Null or empty input gives "".
    ''' </summary>
    Friend Function BytesToDebugString(ByVal bte() As Byte) As String
        If bte Is Nothing Then Return ""
        Dim tStr As String = ""
        Dim tS As String = ""
        If bte.Length < 1 Then Return ""
        For I As Integer = 0 To bte.Length - 1
            tS = Hex(bte(I))
            tS = tS.PadLeft(2, "0"c)
            If tStr.Trim = "" Then
                tStr = tS
            Else
                tStr &= "-" & tS
            End If
        Next
        Return tStr
    End Function

    ''' <summary>
    ''' Computes (F-32)/9*5 and sets ScaleText to "C", e.g. 212 gives 100.
    ''' </summary>
    Friend Function Convert_F_to_C(ByVal F As Double, ByRef ScaleText As String) As Double
        Dim Ret As Double
        Try
            Ret = F - 32
            Ret /= 9
            Ret *= 5
            ScaleText = "C"
        Catch ex As Exception
            Ret = F
            ScaleText = "F"
        End Try
        Return Ret
    End Function
    ''' <summary>
    ''' Computes 1.8*C+32 and sets ScaleText to "F", e.g. 100 gives 212.
    ''' </summary>
    Friend Function Convert_C_to_F(ByVal C As Double, ByRef ScaleText As String) As Double
        Dim Ret As Double
        Try
            Ret = 1.8 * C
            Ret += 32
            ScaleText = "F"
        Catch ex As Exception
            Ret = C
            ScaleText = "C"
        End Try
        Return Ret
    End Function
    ''' <summary>
    ''' Returns the cached name and log flag for a HomeSeer device reference, creating the
    ''' synchronized table on first use. An entry is filled from HomeSeer only the first time a
    ''' reference is seen; later calls return the cached values, so a rename in HomeSeer is not
    ''' picked up by this function. References below 1 return Nothing.
    ''' </summary>
    Friend Function GetHash(ByVal dvRef As Integer) As clsHSDeviceState

        If HSDevState_Sync Is Nothing Then
            HSDevState_Sync = New Hashtable
            HSDevState = Hashtable.Synchronized(HSDevState_Sync)
        End If
        If dvRef < 1 Then Return Nothing
        Dim Res As clsHSDeviceState = Nothing
        If Not HSDevState.ContainsKey(dvRef) Then
            Res = New clsHSDeviceState
            Try
                Res.Name = hs.DeviceName(dvRef)
            Catch ex As Exception
                Res.Name = "(Error getting device name, Ref=" & dvRef.ToString & ")"
            End Try
            Try
                ' If DeviceNoLog throws, OKToLog keeps whatever value a new clsHSDeviceState
                ' starts with.
                Res.OKToLog = (Not hs.DeviceNoLog(dvRef))
            Catch ex As Exception

            End Try
            SyncLock HSDevState.SyncRoot
                HSDevState(dvRef) = Res
            End SyncLock
            Return Res
        Else
            Return DirectCast(HSDevState(dvRef), clsHSDeviceState)
        End If
    End Function


    ''' <summary>
    ''' Each DeviceName overload returns a bracketed placeholder instead of throwing when the
    ''' device, reference or HomeSeer is unavailable. That lets callers put the result straight into
    ''' log text.
    ''' </summary>
    Friend Function DeviceName(ByRef zd As clsZWaveDevice) As String
        If zd Is Nothing Then Return "(ZW Device is NOTHING)"
        Return DeviceName(zd.dvRef)
    End Function

    Friend Function DeviceName(ByVal ref As Integer) As String
        If ref < 1 Then Return "(Invalid Ref)"
        If hs Is Nothing Then
            Return "(No HomeSeer, Ref=" & ref.ToString & ")"
        End If
        Try
            Return GetHash(ref).Name
        Catch
            Return "(HomeSeer Error, Ref=" & ref.ToString & ")"
        End Try
    End Function
    ''' <summary>
    ''' Falls back to DeviceNameNoHomeSeer both when hs is Nothing and when the cache lookup throws.
    ''' </summary>
    Friend Function DeviceName(ByRef dv As Scheduler.Classes.DeviceClass) As String
        If dv Is Nothing Then Return "(Invalid Ref)"
        If hs Is Nothing Then
            Return DeviceNameNoHomeSeer(dv)
        End If
        Try
            Return GetHash(dv.Ref(Nothing)).Name
        Catch
            Return DeviceNameNoHomeSeer(dv)
        End Try
    End Function
    ''' <summary>
    ''' Both OKToLog overloads default to True on a missing device, an invalid reference or a lookup
    ''' error, so logging stays on unless HomeSeer's no-log flag is read as set.
    ''' </summary>
    Friend Function OKToLog(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return True
        Try
            Return GetHash(zd.dvRef).OKToLog
        Catch ex As Exception
            Return True
        End Try
    End Function
    Friend Function OKToLog(ByRef zdRef As Integer) As Boolean
        If zdRef < 1 Then Return True
        Try
            Return GetHash(zdRef).OKToLog
        Catch ex As Exception
            Return True
        End Try
    End Function
    ''' <summary>
    ''' Clears any invalid-value mark on the device, then writes the value to HomeSeer with a change
    ''' trigger. The log line is written only when the value differs from devValue (or ForceChange
    ''' is set), LogString is not blank, and the device is not marked no-log. The value is written
    ''' in both branches.
    ''' </summary>
    Friend Sub UpdateValueMarkChange(ByRef dvIN As clsZWaveDevice, ByVal Value As Double, ByVal LogString As String, Optional ByVal ColorDev As String = "", Optional ByVal ColorSet As String = "", Optional ByVal ForceChange As Boolean = False)
        If dvIN Is Nothing Then Exit Sub
        If dvIN.HSDV Is Nothing Then Exit Sub
        If LogString Is Nothing Then LogString = ""
        Try
            ' The invalid mark is reported (only under gDeviceDebug) and cleared before the new
            ' value is written. Errors here are ignored so the value is still set.
            If DeviceInvalidValue(dvIN.dvRef) Then
                If gDeviceDebug Then LogError("Device " & dvIN.dvRef.ToString & " is being set to an invalid value: " & Value.ToString)
                hs.DeviceInvalidValue(dvIN.dvRef) = False
            End If
        Catch ex As Exception
        End Try
        Try
            If gDeviceDebug Then LogInfo("Setting device " & dvIN.Name & " to value " & Value.ToString)
            If (dvIN.devValue <> Value) Or ForceChange Then
                If Not String.IsNullOrEmpty(LogString.Trim) Then
                    If OKToLog(dvIN) Then
                        LogDevice(dvIN, LogString, ColorDev, ColorSet)
                    End If
                End If
                hs.SetDeviceValueByRef(dvIN.dvRef, Value, True)
            Else
                hs.SetDeviceValueByRef(dvIN.dvRef, Value, True)
            End If
        Catch ex As Exception
            LogError("Error setting the value for device with reference ID " & dvIN.dvRef.ToString & " to a value(" & Value.ToString & "): " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Reports False when HomeSeer cannot be queried, so a failed lookup is treated the same as a
    ''' valid value.
    ''' </summary>
    Friend Function DeviceInvalidValue(ByVal dvRef As Integer) As Boolean
        Dim Res As Boolean = False
        Try
            Res = hs.DeviceInvalidValue(dvRef)
        Catch ex As Exception
            Res = False
        End Try
        Return Res
    End Function
    ''' <summary>
    ''' Failures from HomeSeer are ignored; the caller gets no sign that the flag was not set.
    ''' </summary>
    Friend Sub SetDeviceInvalidValue(ByVal dvRef As Integer)
        Try
            hs.DeviceInvalidValue(dvRef) = True
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Maps each wake-up queue item type to display text; any type not listed returns "(Unknown)".
    ''' </summary>
    Friend Function Wakeup_Command_Name(ByVal WT As ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types) As String
        Select Case WT
            Case ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.POLL_NODE
                Return "Poll Device"
            Case ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.ADD_RETURN_ROUTE
                Return "Add Return Route"
            Case ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.ASSOCIATION_SET
                Return "Set Association"
            Case ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.ASSOCIATION_SET_HOMESEER
                Return "Set Association to HomeSeer"
            Case ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.CONFIG_COMMAND
                Return "Configuration Set"
            Case ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.GENERIC_SEND_BYTES
                Return "Send Other Data"
            Case ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.SET_BATTERY_THERMOSTAT_TEMP
                Return "Set Temperature"
            Case ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.WAKEUP_INTERVAL
                Return "Set Wakeup Interval"
            Case ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.FULL_SYNC
                Return "Perform Full Node Sync"
            Case Else
                Return "(Unknown)"
        End Select
    End Function
End Module

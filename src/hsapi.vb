Imports HomeSeerAPI
''' <summary>
''' Host-side IHSApplication handed to a plugin that runs outside the controller. Only WriteLog,
''' GetINISetting, SaveINISetting and DeviceName do any work. DeviceVGP_ClearAll, DeviceVSP_ClearAll
''' and SaveEventsDevices return without effect. DeviceNoLog, GetOSType, RegisterPage and
''' RegisterStatusChangeCB return their type's default value. Every other member throws
''' NotImplementedException, including every property getter and setter. Any plugin path that
''' reaches one of those members fails at the call site. Before relying on a plugin feature through
''' this host, check the calls it makes against this list.
''' </summary>
Public Class hsapi
    Implements IHSApplication
    ''' <summary>
    ''' Like every property in this class, reading this throws NotImplementedException; where a
    ''' setter exists, it throws too.
    ''' </summary>
    Public ReadOnly Property APIVersion As Double Implements IHSApplication.APIVersion
        Get
            ' A caller that reads the API version to choose between code paths gets no number to
            ' compare against. Unless it catches the exception, no branch based on the version can
            ' run.
            Throw New NotImplementedException()
        End Get
    End Property

    ''' <summary>
    ''' Time-zone and solar queries give no fallback here. TimeZoneName, LocalTimeZone, SolarNoon
    ''' and both sunrise and both sunset members throw as well, so none of that data can be read
    ''' through this host.
    ''' </summary>
    Public ReadOnly Property DayLightSavings As Boolean Implements IHSApplication.DayLightSavings
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    ''' <summary>
    ''' Both accessors throw, so the current level cannot be read before it is changed. A
    ''' read-modify-write such as DebugMode = DebugMode + 1 fails on the read and never reaches the
    ''' setter.
    ''' </summary>
    Public Property DebugMode As Integer Implements IHSApplication.DebugMode
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As Integer)
            Throw New NotImplementedException()
        End Set
    End Property

    ''' <summary>
    ''' The count throws rather than returning 0, so a loop such as For i = 1 To DeviceCount stops
    ''' before its first pass. GetDeviceEnumerator and GetDeviceEnumeratorUser throw too, which
    ''' leaves no other way to walk devices.
    ''' </summary>
    Public ReadOnly Property DeviceCount As Integer Implements IHSApplication.DeviceCount
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    ''' <summary>
    ''' The dvRef index is never examined. A valid ref, 0 and a negative value all reach the same
    ''' throw, in both the getter and the setter.
    ''' </summary>
    Public Property DeviceInvalidValue(dvRef As Integer) As Boolean Implements IHSApplication.DeviceInvalidValue
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As Boolean)
            Throw New NotImplementedException()
        End Set
    End Property

    ''' <summary>
    ''' Every event query in this class throws, from EventExists and EventName to GetEventRefByName
    ''' and Event_Info_All. A caller therefore has no way to list, count or look up events through
    ''' this host.
    ''' </summary>
    Public ReadOnly Property EventCount As Integer Implements IHSApplication.EventCount
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    ''' <summary>
    ''' The setter receives value, but the throw comes first. Any clsPlugExtraData a caller builds
    ''' is never stored, and the getter cannot return it either.
    ''' </summary>
    Public Property EventPlugExtraData(evRef As Integer) As PlugExtraData.clsPlugExtraData Implements IHSApplication.EventPlugExtraData
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As PlugExtraData.clsPlugExtraData)
            Throw New NotImplementedException()
        End Set
    End Property

    ''' <summary>
    ''' The class declares no fields, so no record of a selected command is kept that the getter
    ''' could hand back. Every read throws.
    ''' </summary>
    Public ReadOnly Property LastCommandSelected As String Implements IHSApplication.LastCommandSelected
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    ''' <summary>
    ''' The five LastVoiceCommand properties share one shape: each getter and each setter throws. A
    ''' value written in one call can never be read back in another.
    ''' </summary>
    Public Property LastVoiceCommand As String Implements IHSApplication.LastVoiceCommand
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Property LastVoiceCommandHost As String Implements IHSApplication.LastVoiceCommandHost
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Property LastVoiceCommandInstance As String Implements IHSApplication.LastVoiceCommandInstance
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Property LastVoiceCommandPhone As String Implements IHSApplication.LastVoiceCommandPhone
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Property LastVoiceCommandRaw As String Implements IHSApplication.LastVoiceCommandRaw
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            Throw New NotImplementedException()
        End Set
    End Property

    ''' <summary>
    ''' The Optional Host parameter defaults to an empty string but is never read. Every media
    ''' member in this class, from MEDIAPlay to MEDIAIsPlaying, throws whatever host is given.
    ''' </summary>
    Public Property MEDIAFilename(Optional Host As String = "") As String Implements IHSApplication.MEDIAFilename
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            Throw New NotImplementedException()
        End Set
    End Property

    ''' <summary>
    ''' Setting a volume and reading it back fails on the setter. SetVolume and GetVolume further
    ''' down also throw, so no route to the volume works through this class.
    ''' </summary>
    Public Property MEDIAVolume(Optional Host As String = "") As Integer Implements IHSApplication.MEDIAVolume
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As Integer)
            Throw New NotImplementedException()
        End Set
    End Property

    ''' <summary>
    ''' Speech cannot be muted here, and it cannot be produced either, because Speak, SpeakEx and
    ''' SpeakProxy also throw.
    ''' </summary>
    Public Property MuteSpeech As Boolean Implements IHSApplication.MuteSpeech
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As Boolean)
            Throw New NotImplementedException()
        End Set
    End Property

    ''' <summary>
    ''' Unlike DeviceNoLog, which returns False, this property throws. WriteLog never consults any
    ''' no-log flag, so a caller cannot use NoLog to quiet what WriteLog prints.
    ''' </summary>
    Public Property NoLog As Boolean Implements IHSApplication.NoLog
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As Boolean)
            Throw New NotImplementedException()
        End Set
    End Property

    ''' <summary>
    ''' No schedule file name is held, so neither assigning one nor reading it back gets past the
    ''' first access.
    ''' </summary>
    Public Property ScheduleFile As String Implements IHSApplication.ScheduleFile
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            Throw New NotImplementedException()
        End Set
    End Property

    ''' <summary>
    ''' Reading this throws instead of returning False. Code that checks it to decide whether to
    ''' keep running gets an exception, not an answer.
    ''' </summary>
    Public ReadOnly Property ShuttingDown As Boolean Implements IHSApplication.ShuttingDown
        Get
            ' AppStarting further down throws too, so neither the start-up state nor the shut-down
            ' state of the host can be queried.
            Throw New NotImplementedException()
        End Get
    End Property

    Public ReadOnly Property SolarNoon As Date Implements IHSApplication.SolarNoon
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    ''' <summary>
    ''' The string and Date forms of sunrise and sunset both throw. Switching from Sunrise to
    ''' SunriseDt, or from Sunset to SunsetDt, does not avoid the exception.
    ''' </summary>
    Public ReadOnly Property Sunrise As String Implements IHSApplication.Sunrise
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public ReadOnly Property SunriseDt As Date Implements IHSApplication.SunriseDt
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public ReadOnly Property Sunset As String Implements IHSApplication.Sunset
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public ReadOnly Property SunsetDt As Date Implements IHSApplication.SunsetDt
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public ReadOnly Property TimeZoneName As String Implements IHSApplication.TimeZoneName
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    ''' <summary>
    ''' No counter is kept, so page views are never tallied. RegisterPage also registers nothing, so
    ''' there is no page whose views could be counted.
    ''' </summary>
    Public Property WEBStatsPageViews As Integer Implements IHSApplication.WEBStatsPageViews
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As Integer)
            Throw New NotImplementedException()
        End Set
    End Property

    ''' <summary>
    ''' ref, script, method and parms are not checked. An event ref that does not exist and one that
    ''' does both give the same exception, so the exception says nothing about the arguments.
    ''' </summary>
    Public Sub AddActionRunScript(ref As Integer, script As String, method As String, parms As String) Implements IHSApplication.AddActionRunScript
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' Adding voice commands and clearing them with ClearAllVoiceCommands both throw. A caller's
    ''' voice setup fails on whichever of the two it calls first.
    ''' </summary>
    Public Sub AddVoiceCommand(cmd As String, Optional host As String = "") Implements IHSApplication.AddVoiceCommand
        Throw New NotImplementedException()
    End Sub

    Public Sub ClearAllVoiceCommands(Optional host As String = "") Implements IHSApplication.ClearAllVoiceCommands
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' Single keys pass through SaveINISetting and GetINISetting, but a whole section cannot be
    ''' cleared. The keys also cannot be listed, because GetINISection and GetINISectionEx throw, so
    ''' stored values can only be changed key by key by callers that already know the key names.
    ''' </summary>
    Public Sub ClearINISection(section As String, FileName As String) Implements IHSApplication.ClearINISection
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' WriteLog text goes to the console and the main window only. Clearing the log throws, and so
    ''' do LogGet and the GetLog_ queries, which makes the host log write-only from a caller's side.
    ''' </summary>
    Public Sub ClearLog() Implements IHSApplication.ClearLog
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' Every COM port member throws, including OpenComPort, OpenComPortTerm, SendToComPort,
    ''' GetComPortData and this one. A caller that talks to serial hardware through the host cannot
    ''' open a port in the first place.
    ''' </summary>
    Public Sub CloseComPort(port As Integer) Implements IHSApplication.CloseComPort
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' Counters are never created or stored. CounterIncrement, CounterDecrement, CounterReset and
    ''' CounterValue all throw, so a count cannot build up across calls.
    ''' </summary>
    Public Sub CounterDecrement(CounterName As String) Implements IHSApplication.CounterDecrement
        Throw New NotImplementedException()
    End Sub

    Public Sub CounterIncrement(CounterName As String) Implements IHSApplication.CounterIncrement
        Throw New NotImplementedException()
    End Sub

    Public Sub CounterReset(CounterName As String) Implements IHSApplication.CounterReset
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' secs is never read, so a zero or negative delay fails the same way as a positive one.
    ''' RemoveDelayedEvent also throws, so there is never a delayed trigger to cancel.
    ''' </summary>
    Public Sub DelayTrigger(secs As Integer, evname As String) Implements IHSApplication.DelayTrigger
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' The set and clear members both throw, so the delete-after-trigger flag cannot be changed in
    ''' either direction.
    ''' </summary>
    Public Sub DeleteAfterTrigger_Clear(evRef As Integer) Implements IHSApplication.DeleteAfterTrigger_Clear
        Throw New NotImplementedException()
    End Sub

    Public Sub DeleteAfterTrigger_Set(evRef As Integer) Implements IHSApplication.DeleteAfterTrigger_Set
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' Deleting by name and deleting by ref both throw. A missing event and an existing one are
    ''' treated alike, because the name is never looked up.
    ''' </summary>
    Public Sub DeleteEvent(evname As String) Implements IHSApplication.DeleteEvent
        Throw New NotImplementedException()
    End Sub

    Public Sub DeleteEventByRef(evRef As Integer) Implements IHSApplication.DeleteEventByRef
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' pluginName and pluginInstance are not used, so even a caller removing only its own devices
    ''' fails here. DeleteDevice, which handles single refs, throws as well.
    ''' </summary>
    Public Sub DeleteIODevices(pluginName As String, pluginInstance As String) Implements IHSApplication.DeleteIODevices
        Throw New NotImplementedException()
    End Sub

    Public Sub DeleteVar(Name As String) Implements IHSApplication.DeleteVar
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' The eight DeviceProperty_ setters, one per value type, all throw before Prop is read. No
    ''' device property of any kind can be written through this host.
    ''' </summary>
    Public Sub DeviceProperty_Boolean(dvRef As Integer, Prop As Enums.eDeviceProperty, Value As Boolean) Implements IHSApplication.DeviceProperty_Boolean
        Throw New NotImplementedException()
    End Sub

    Public Sub DeviceProperty_Date(dvRef As Integer, Prop As Enums.eDeviceProperty, Value As Date) Implements IHSApplication.DeviceProperty_Date
        Throw New NotImplementedException()
    End Sub

    Public Sub DeviceProperty_DevType(dvRef As Integer, Prop As Enums.eDeviceProperty, Value As DeviceTypeInfo_m.DeviceTypeInfo) Implements IHSApplication.DeviceProperty_DevType
        Throw New NotImplementedException()
    End Sub

    Public Sub DeviceProperty_dvMISC(dvRef As Integer, Prop As Enums.eDeviceProperty, Value As Enums.dvMISC) Implements IHSApplication.DeviceProperty_dvMISC
        Throw New NotImplementedException()
    End Sub

    Public Sub DeviceProperty_Int(dvRef As Integer, Prop As Enums.eDeviceProperty, Value As Integer) Implements IHSApplication.DeviceProperty_Int
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' A clsPlugExtraData passed here is never attached. EventPlugExtraData throws on set too, so
    ''' extra data cannot be attached to either devices or events.
    ''' </summary>
    Public Sub DeviceProperty_PlugData(dvRef As Integer, Prop As Enums.eDeviceProperty, Value As PlugExtraData.clsPlugExtraData) Implements IHSApplication.DeviceProperty_PlugData
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' Value arrives as a reference to the caller's array. The body throws first, so this method
    ''' neither reads nor changes the array's contents.
    ''' </summary>
    Public Sub DeviceProperty_StrArray(dvRef As Integer, Prop As Enums.eDeviceProperty, Value() As String) Implements IHSApplication.DeviceProperty_StrArray
        Throw New NotImplementedException()
    End Sub

    Public Sub DeviceProperty_String(dvRef As Integer, Prop As Enums.eDeviceProperty, Value As String) Implements IHSApplication.DeviceProperty_String
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' Unlike DeviceVGP_ClearAll and DeviceVSP_ClearAll, which return quietly, this clear-all
    ''' throws. A setup routine that clears pairs and buttons in one sequence gets past the pair
    ''' clears and stops here.
    ''' </summary>
    Public Sub DeviceScriptButton_DeleteAll(dvRef As Integer) Implements IHSApplication.DeviceScriptButton_DeleteAll
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' Returns normally without clearing anything, unlike the surrounding members, which throw.
    ''' TrueConfirm is ignored. A plugin can make this call during device setup without failing, but
    ''' nothing changes.
    ''' </summary>
    Public Sub DeviceVGP_ClearAll(dvRef As Integer, TrueConfirm As Boolean) Implements IHSApplication.DeviceVGP_ClearAll

    End Sub

    ''' <summary>
    ''' Same behaviour as DeviceVGP_ClearAll: it returns normally, clears nothing and ignores
    ''' TrueConfirm.
    ''' </summary>
    Public Sub DeviceVSP_ClearAll(dvRef As Integer, TrueConfirm As Boolean) Implements IHSApplication.DeviceVSP_ClearAll

    End Sub

    ''' <summary>
    ''' Disable and enable, by name and by ref, are four separate members, and each throws. Event
    ''' state cannot be toggled, and EventEnabled cannot report it either.
    ''' </summary>
    Public Sub DisableEvent(evname As String) Implements IHSApplication.DisableEvent
        Throw New NotImplementedException()
    End Sub

    Public Sub DisableEventByRef(evref As Integer) Implements IHSApplication.DisableEventByRef
        Throw New NotImplementedException()
    End Sub

    Public Sub EnableEvent(evname As String) Implements IHSApplication.EnableEvent
        Throw New NotImplementedException()
    End Sub

    Public Sub EnableEventByRef(evref As Integer) Implements IHSApplication.EnableEventByRef
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' Neither sEvent nor dtEvent is read. The caller gets the exception rather than a last-run
    ''' time, and GetLastEvent below throws as well.
    ''' </summary>
    Public Sub GetPreviousEventRan(sEvent As String, dtEvent As Date) Implements IHSApplication.GetPreviousEventRan
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' k, title and waitf are never read. No keystrokes are sent, and no wait happens whether or
    ''' not waitf asks for one.
    ''' </summary>
    Public Sub Keys(k As String, title As String, waitf As Boolean) Implements IHSApplication.Keys
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' Listening cannot be switched on or off. ListenForCommands, StartListen, StopListen,
    ''' ListenMode and GetListenStatus all throw.
    ''' </summary>
    Public Sub ListenForCommands(action As Boolean, host As String) Implements IHSApplication.ListenForCommands
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' index is a Short here, while the mail getters below take Integer. The width makes no
    ''' difference, because no mailbox is read and every mail member throws.
    ''' </summary>
    Public Sub MailDelete(index As Short) Implements IHSApplication.MailDelete
        Throw New NotImplementedException()
    End Sub

    Public Sub MEDIAMute(mode As Boolean, Optional Host As String = "") Implements IHSApplication.MEDIAMute
        Throw New NotImplementedException()
    End Sub

    Public Sub MEDIAPause(Optional Host As String = "") Implements IHSApplication.MEDIAPause
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' Both Optional arguments default to empty strings. A bare MEDIAPlay() call fails exactly as
    ''' one with a file name does, and MEDIAPause, MEDIAStop and MEDIAUnPause follow the same
    ''' pattern.
    ''' </summary>
    Public Sub MEDIAPlay(Optional filename As String = "", Optional host As String = "") Implements IHSApplication.MEDIAPlay
        Throw New NotImplementedException()
    End Sub

    Public Sub MEDIAStop(Optional Host As String = "") Implements IHSApplication.MEDIAStop
        Throw New NotImplementedException()
    End Sub

    Public Sub MEDIAUnPause(Optional Host As String = "") Implements IHSApplication.MEDIAUnPause
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' The four ByRef outputs NMoon, FMoon, CurCycle and Desc are never assigned. The exception
    ''' leaves the method first, so the caller's variables keep whatever values they held before the
    ''' call.
    ''' </summary>
    Public Sub Moon(dtStart As Date, ByRef NMoon As Date, ByRef FMoon As Date, ByRef CurCycle As Double, ByRef Desc As String) Implements IHSApplication.Moon
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' Mute, unmute, pause and unpause are each separate members, and each throws. GetMuteStatus
    ''' and GetPauseStatus throw too, so audio state can be neither changed nor read.
    ''' </summary>
    Public Sub MuteAudio(Optional Host As String = "") Implements IHSApplication.MuteAudio
        Throw New NotImplementedException()
    End Sub

    Public Sub PauseAudio(Optional Host As String = "") Implements IHSApplication.PauseAudio
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' eline, evnum and dtmf are not read. Phone data cannot be read back either, since
    ''' LastCallerInfo and LastVoiceMailInfo also throw.
    ''' </summary>
    Public Sub PhoneEvent(eline As Integer, evnum As Integer, dtmf As String) Implements IHSApplication.PhoneEvent
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' Wait defaults to False, but no playback starts in either case. A caller asking to wait does
    ''' not block; it gets the exception straight away.
    ''' </summary>
    Public Sub PlayWavFile(FileName As String, Optional Host As String = "", Optional Wait As Boolean = False) Implements IHSApplication.PlayWavFile
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' vol_left and vol_right are never range-checked. Any values, in range or not, reach the same
    ''' throw.
    ''' </summary>
    Public Sub PlayWavFileVol(FileName As String, vol_left As Integer, vol_right As Integer, Optional Host As String = "", Optional Wait As Boolean = False) Implements IHSApplication.PlayWavFileVol
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' Calls between plugins through the host go nowhere. PluginPropertySet, PluginPropertyGet and
    ''' PluginFunction all throw before reading plugname or pluginstance.
    ''' </summary>
    Public Sub PluginPropertySet(plugname As String, pluginstance As String, prop As String, value As Object) Implements IHSApplication.PluginPropertySet
        Throw New NotImplementedException()
    End Sub

    Public Sub PowerFailRecover() Implements IHSApplication.PowerFailRecover
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' This registration throws, while RegisterStatusChangeCB returns False without throwing. The
    ''' two registration calls fail in different ways: one needs a Try block, the other a check of
    ''' its result.
    ''' </summary>
    Public Sub RegisterEventCB(evtype As Enums.HSEvent, ScriptFile As String, ScriptProc As String) Implements IHSApplication.RegisterEventCB
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' cbo is not stored. UnRegisterHelpLinks and UnRegisterLinkEx throw too, so a link can be
    ''' neither registered nor removed.
    ''' </summary>
    Public Sub RegisterHelpLink(cbo As WebPageDesc) Implements IHSApplication.RegisterHelpLink
        Throw New NotImplementedException()
    End Sub

    Public Sub RegisterLinkEx(cbo As WebPageDesc) Implements IHSApplication.RegisterLinkEx
        Throw New NotImplementedException()
    End Sub

    Public Sub RemoveDelayedEvent(dvRef As Integer, event_name As String) Implements IHSApplication.RemoveDelayedEvent
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' Neither this, ShutDown, WindowsRebootSystem, WindowsShutdownSystem, WindowsLogoffSystem nor
    ''' WindowsLockSystem has any effect on the machine. Each throws before doing anything.
    ''' </summary>
    Public Sub RestartSystem() Implements IHSApplication.RestartSystem
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' Returns without saving anything and does not throw. Plugin code that requests a save carries
    ''' on, but nothing is persisted by this call.
    ''' </summary>
    Public Sub SaveEventsDevices() Implements IHSApplication.SaveEventsDevices

    End Sub

    ''' <summary>
    ''' This method and GetINISetting pass section, key and FileName to their helpers in the same
    ''' positions, after the same leading "" argument. A save and a read made with the same three
    ''' values therefore address the two helpers identically.
    ''' </summary>
    Public Sub SaveINISetting(section As String, key As String, Value As String, FileName As String) Implements IHSApplication.SaveINISetting
        ' Forwards section, key, value and file name unchanged to the local SaveSettingWithFile
        ' helper. The leading "" argument is the same on every call. Where and how the setting is
        ' stored is decided by that helper, not here.
        SaveSettingWithFile("", section, key, Value, FileName)
    End Sub

    ''' <summary>
    ''' None of the seven mail fields is read, so an empty recipient and a full one give the same
    ''' result. The inbox members, MailMsgCount through MailTrigger, throw as well.
    ''' </summary>
    Public Sub SendEmail(mto As String, mfrom As String, mCC As String, mBCC As String, msubject As String, message As String, attach As String) Implements IHSApplication.SendEmail
        Throw New NotImplementedException()
    End Sub

    Public Sub SendToComPort(port As Integer, sData As String) Implements IHSApplication.SendToComPort
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' The byte array is never read. The string form, SendToComPort, behaves identically.
    ''' </summary>
    Public Sub SendToComPortBytes(port As Integer, Data() As Byte) Implements IHSApplication.SendToComPortBytes
        Throw New NotImplementedException()
    End Sub

    Public Sub SetComPortRTSDTR(port As Integer, rtsval As Boolean, dtrval As Boolean) Implements IHSApplication.SetComPortRTSDTR
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' Device times cannot be written here. DeviceLastChange, DeviceLastChangeRef and
    ''' DeviceDateTime also throw, so they cannot be read back either.
    ''' </summary>
    Public Sub SetDeviceLastChange(dvRef As Integer, change_time As Date) Implements IHSApplication.SetDeviceLastChange
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' Status text cannot be written here, and DeviceString throws on read. Among the device reads,
    ''' only DeviceName and DeviceNoLog return without throwing, and they return "unknown" and
    ''' False.
    ''' </summary>
    Public Sub SetDeviceString(dvRef As Integer, st As String, reset As Boolean) Implements IHSApplication.SetDeviceString
        Throw New NotImplementedException()
    End Sub

    Public Sub SetDeviceStringByName(devname As String, strval As String, reset_lastchange As Boolean) Implements IHSApplication.SetDeviceStringByName
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' Address is never parsed. Setting a value by address, by name or by ref all throws, and the
    ''' trigger flag of SetDeviceValueByRef is never consulted.
    ''' </summary>
    Public Sub SetDeviceValue(Address As String, Value As Double) Implements IHSApplication.SetDeviceValue
        Throw New NotImplementedException()
    End Sub

    Public Sub SetDeviceValueByName(devname As String, Value As Double) Implements IHSApplication.SetDeviceValueByName
        Throw New NotImplementedException()
    End Sub

    Public Sub SetDeviceValueByRef(dvRef As Integer, Valuenum As Double, trigger As Boolean) Implements IHSApplication.SetDeviceValueByRef
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' RegisterPage registers nothing, so there is no page whose content type could be set. This
    ''' call throws whatever pageName is.
    ''' </summary>
    Public Sub SetPageContentType(pageName As String, contentType As String) Implements IHSApplication.SetPageContentType
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' timeout_seconds is not stored, and GetRemoteTimeout throws, so a timeout value cannot be set
    ''' and then read back.
    ''' </summary>
    Public Sub SetRemoteTimeout(timeout_seconds As Integer) Implements IHSApplication.SetRemoteTimeout
        Throw New NotImplementedException()
    End Sub

    Public Sub SetSecurityMode(mode As Boolean) Implements IHSApplication.SetSecurityMode
        Throw New NotImplementedException()
    End Sub

    Public Sub SetSpeaker(speaker_name As String, host As String) Implements IHSApplication.SetSpeaker
        Throw New NotImplementedException()
    End Sub

    Public Sub SetVolume(Level As Integer, Optional Host As String = "") Implements IHSApplication.SetVolume
        Throw New NotImplementedException()
    End Sub

    Public Sub ShutDown() Implements IHSApplication.ShutDown
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' Every speech path throws, including Speak, SpeakEx, SpeakProxy and SpeakToFile. StopSpeaking
    ''' and IsSpeakerBusy throw as well, so speech can be neither produced, stopped nor observed.
    ''' </summary>
    Public Sub Speak(Text As String, Optional Wait As Boolean = False, Optional Host As String = "") Implements IHSApplication.Speak
        Throw New NotImplementedException()
    End Sub

    Public Sub SpeakEx(Device As Integer, Text As String, Wait As Boolean, Optional Host As String = "") Implements IHSApplication.SpeakEx
        Throw New NotImplementedException()
    End Sub

    Public Sub SpeakProxy(Device As Integer, Text As String, Wait As Boolean, Optional host As String = "") Implements IHSApplication.SpeakProxy
        Throw New NotImplementedException()
    End Sub

    Public Sub SpeakToFile(Text As String, Voice As String, FileName As String) Implements IHSApplication.SpeakToFile
        Throw New NotImplementedException()
    End Sub

    Public Sub StartListen(Host As String) Implements IHSApplication.StartListen
        Throw New NotImplementedException()
    End Sub

    Public Sub StopListen(Host As String) Implements IHSApplication.StopListen
        Throw New NotImplementedException()
    End Sub

    Public Sub StopSpeaking(Optional Host As String = "") Implements IHSApplication.StopSpeaking
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' Named timers are never created. TimerReset throws, and TimerValue further down throws, so no
    ''' elapsed time can be measured through the host.
    ''' </summary>
    Public Sub TimerReset(TimerName As String) Implements IHSApplication.TimerReset
        Throw New NotImplementedException()
    End Sub

    Public Sub UnMuteAudio(Optional Host As String = "") Implements IHSApplication.UnMuteAudio
        Throw New NotImplementedException()
    End Sub

    Public Sub UnPauseAudio(Optional Host As String = "") Implements IHSApplication.UnPauseAudio
        Throw New NotImplementedException()
    End Sub

    Public Sub UnRegisterHelpLinks(plugin_name As String, plugin_instance As String) Implements IHSApplication.UnRegisterHelpLinks
        Throw New NotImplementedException()
    End Sub

    Public Sub UnRegisterLinkEx(cbo As WebPageDesc) Implements IHSApplication.UnRegisterLinkEx
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' RegisterStatusChangeCB returns False without throwing, but this matching unregister throws.
    ''' A caller that pairs the two at start and stop gets through start-up and fails on the way
    ''' out.
    ''' </summary>
    Public Sub UnRegisterStatusChangeCB(script As String) Implements IHSApplication.UnRegisterStatusChangeCB
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' Both wait helpers throw instead of pausing. WaitSecs never sleeps for secs, so a polling
    ''' loop built on either one ends at its first call.
    ''' </summary>
    Public Sub WaitEvents() Implements IHSApplication.WaitEvents
        Throw New NotImplementedException()
    End Sub

    Public Sub WaitSecs(secs As Double) Implements IHSApplication.WaitSecs
        Throw New NotImplementedException()
    End Sub

    Public Sub WindowsLockSystem() Implements IHSApplication.WindowsLockSystem
        Throw New NotImplementedException()
    End Sub

    Public Sub WindowsLogoffSystem() Implements IHSApplication.WindowsLogoffSystem
        Throw New NotImplementedException()
    End Sub

    Public Sub WindowsRebootSystem() Implements IHSApplication.WindowsRebootSystem
        Throw New NotImplementedException()
    End Sub

    Public Sub WindowsShutdownSystem() Implements IHSApplication.WindowsShutdownSystem
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' Only the message text is passed on; mtype is dropped, so entries from different sources look
    ''' alike in both outputs. WriteLogEx and WriteLogDetail throw, so this is the only log call
    ''' that reaches the user. The console write comes first, so the text is already on the console
    ''' even if the window update below throws.
    ''' </summary>
    Public Sub WriteLog(mtype As String, message As String) Implements IHSApplication.WriteLog
        ' Console.WriteLine writes a line even when message is empty or Nothing, so each call adds
        ' at least one console line. A message with embedded line breaks adds more than one.
        Console.WriteLine(message)
        ' This reaches the main window through FrmMain.gFrmMain, so logging from the plugin
        ' depends on that instance being set up before the plugin starts writing.
        FrmMain.gFrmMain.UpdateLog(message)
    End Sub

    ''' <summary>
    ''' A caller that passes Color, Priority, mFrom or ErrorCode loses the whole entry, not just
    ''' those fields. Nothing reaches the console or the window, unlike a plain WriteLog of the same
    ''' message.
    ''' </summary>
    Public Sub WriteLogDetail(mType As String, Message As String, Color As String, Priority As Integer, mFrom As String, ErrorCode As Integer) Implements IHSApplication.WriteLogDetail
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' Falling back from WriteLogEx to WriteLog keeps the message but drops Color. WriteLog takes
    ''' only mtype and message and passes on just the message.
    ''' </summary>
    Public Sub WriteLogEx(mtype As String, message As String, Color As String) Implements IHSApplication.WriteLogEx
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' CC is not examined, so a null CAPIControl and a filled one fail alike, and no action is
    ''' added to any event.
    ''' </summary>
    Public Function AddDeviceActionToEvent(evRef As Integer, CC As CAPI.CAPIControl) As String Implements IHSApplication.AddDeviceActionToEvent
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' wait defaults to False. With either value the call throws at once and never blocks.
    ''' </summary>
    Public Function AppStarting(Optional wait As Boolean = False) As Boolean Implements IHSApplication.AppStarting
        Throw New NotImplementedException()
    End Function

    Public Function BackupDB() As String Implements IHSApplication.BackupDB
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Device control through CAPI cannot run. Both the single and the array handler throw, and so
    ''' do the CAPIGet members that would supply a CAPIControl to pass in.
    ''' </summary>
    Public Function CAPIControlHandler(CC As CAPI.CAPIControl) As CAPI.CAPIControlResponse Implements IHSApplication.CAPIControlHandler
        Throw New NotImplementedException()
    End Function

    Public Function CAPIControlsHandler(CC() As CAPI.CAPIControl) As CAPI.CAPIControlResponse Implements IHSApplication.CAPIControlsHandler
        Throw New NotImplementedException()
    End Function

    Public Function CAPIGetControl(dvRef As Integer) As CAPI.CAPIControl() Implements IHSApplication.CAPIGetControl
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' SingleRangeEntry is never read, so asking for range entries collapsed or expanded makes no
    ''' difference to the result.
    ''' </summary>
    Public Function CAPIGetControlEx(dvRef As Integer, SingleRangeEntry As Boolean) As CAPI.CAPIControl() Implements IHSApplication.CAPIGetControlEx
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Label, ExactCase and Contains are never read. No label matching happens, exact or partial,
    ''' case-sensitive or not.
    ''' </summary>
    Public Function CAPIGetSingleControl(dvRef As Integer, SingleRangeEntry As Boolean, Label As String, ExactCase As Boolean, Contains As Boolean) As CAPI.CAPIControl Implements IHSApplication.CAPIGetSingleControl
        Throw New NotImplementedException()
    End Function

    Public Function CAPIGetSingleControlByUse(dvRef As Integer, UseType As ePairControlUse) As CAPI.CAPIControl Implements IHSApplication.CAPIGetSingleControlByUse
        Throw New NotImplementedException()
    End Function

    Public Function CAPIGetStatus(dvRef As Integer) As CAPI.ICAPIStatus Implements IHSApplication.CAPIGetStatus
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' PluginName and InstanceName are not read. The connection request throws before any instance
    ''' is considered, and GetInstanceList also throws, so instances cannot be listed either.
    ''' </summary>
    Public Function Connect(PluginName As String, InstanceName As String) As Boolean Implements IHSApplication.Connect
        Throw New NotImplementedException()
    End Function

    Public Function CounterValue(CounterName As String) As Double Implements IHSApplication.CounterValue
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Variables are never kept. CreateVar, SaveVar, GetVar and DeleteVar each throw, so a value
    ''' saved in one call cannot be read in another. GetINISetting and SaveINISetting are the only
    ''' members here that pass key-value data on to another routine.
    ''' </summary>
    Public Function CreateVar(Name As String) As String Implements IHSApplication.CreateVar
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' DaysInMonth, DaysLeftInMonth and DaysLeftInYear never compute anything from inDate or the
    ''' clock. Each throws, even though the answer depends only on dates.
    ''' </summary>
    Public Function DaysInMonth(inDate As Date) As Integer Implements IHSApplication.DaysInMonth
        Throw New NotImplementedException()
    End Function

    Public Function DaysLeftInMonth() As Integer Implements IHSApplication.DaysLeftInMonth
        Throw New NotImplementedException()
    End Function

    Public Function DaysLeftInYear() As Integer Implements IHSApplication.DaysLeftInYear
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' KeyModifier defaults to an empty string but is never read. EncryptString and EncryptStringEx
    ''' also throw, so an encrypt-then-decrypt round trip fails at its first step.
    ''' </summary>
    Public Function DecryptString(sToDecrypt As String, sPassword As String, Optional KeyModifier As String = "") As String Implements IHSApplication.DecryptString
        Throw New NotImplementedException()
    End Function

    Public Function DeleteDevice(dvRef As Integer) As Boolean Implements IHSApplication.DeleteDevice
        Throw New NotImplementedException()
    End Function

    Public Function DeleteImageFile(DeleteFile As String) As Boolean Implements IHSApplication.DeleteImageFile
        Throw New NotImplementedException()
    End Function

    Public Function DeviceDateTime(dvRef As Integer) As Date Implements IHSApplication.DeviceDateTime
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' CaseSensitive is never read, so "ABC" and "abc" give the same exception. No lookup by
    ''' address happens, whether partial here or full in DeviceExistsAddressFull.
    ''' </summary>
    Public Function DeviceExistsAddress(Address As String, CaseSensitive As Boolean) As Integer Implements IHSApplication.DeviceExistsAddress
        Throw New NotImplementedException()
    End Function

    Public Function DeviceExistsAddressFull(Address As String, CaseSensitive As Boolean) As Integer Implements IHSApplication.DeviceExistsAddressFull
        Throw New NotImplementedException()
    End Function

    Public Function DeviceExistsCode(Code As String) As Integer Implements IHSApplication.DeviceExistsCode
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' A caller cannot check a ref before asking DeviceName for it, because this throws. DeviceName
    ''' itself answers "unknown" whether or not a device with that ref exists.
    ''' </summary>
    Public Function DeviceExistsRef(dvRef As Integer) As Boolean Implements IHSApplication.DeviceExistsRef
        Throw New NotImplementedException()
    End Function

    Public Function DeviceLastChange(Address As String) As Date Implements IHSApplication.DeviceLastChange
        Throw New NotImplementedException()
    End Function

    Public Function DeviceLastChangeRef(dvRef As Integer) As Date Implements IHSApplication.DeviceLastChangeRef
        Throw New NotImplementedException()
    End Function

    Public Function DeviceName(dvRef As Integer) As String Implements IHSApplication.DeviceName
        ' Returns the same text for any dvRef, whether or not such a device exists, because this
        ' class keeps no device data. Every message a plugin builds from a device name will show
        ' "unknown".
        Return "unknown"
    End Function

    ''' <summary>
    ''' The function has no Return, so it yields False for every dvRef.
    ''' </summary>
    Public Function DeviceNoLog(dvRef As Integer) As Boolean Implements IHSApplication.DeviceNoLog

    End Function

    ''' <summary>
    ''' Row, Column and ColumnSpan are UShort, so negative positions cannot be passed at all. Any
    ''' non-negative position reaches the same throw.
    ''' </summary>
    Public Function DeviceScriptButton_Add(dvRef As Integer, Label As String, ScriptFile As String, ScriptFunc As String, ScriptParm As String, Row As UShort, Column As UShort, ColumnSpan As UShort) As Boolean Implements IHSApplication.DeviceScriptButton_Add
        Throw New NotImplementedException()
    End Function

    Public Function DeviceScriptButton_AddButton(dvRef As Integer, Label As String, Value As Double, ScriptFile As String, ScriptFunc As String, ScriptParm As String, Row As UShort, Column As UShort, ColumnSpan As UShort) As Boolean Implements IHSApplication.DeviceScriptButton_AddButton
        Throw New NotImplementedException()
    End Function

    Public Function DeviceScriptButton_Delete(dvRef As Integer, Label As String) As Boolean Implements IHSApplication.DeviceScriptButton_Delete
        Throw New NotImplementedException()
    End Function

    Public Function DeviceScriptButton_DeleteButton(dvRef As Integer, Value As Double) As Boolean Implements IHSApplication.DeviceScriptButton_DeleteButton
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' No list comes back, not even an empty array, so code that checks Length on the result never
    ''' reaches that check.
    ''' </summary>
    Public Function DeviceScriptButton_List(dvRef As Integer) As String() Implements IHSApplication.DeviceScriptButton_List
        Throw New NotImplementedException()
    End Function

    Public Function DeviceScriptButton_Locate(dvRef As Integer, Value As Double, Row As UShort, Column As UShort, ColumnSpan As UShort) As Boolean Implements IHSApplication.DeviceScriptButton_Locate
        Throw New NotImplementedException()
    End Function

    Public Function DeviceScriptButton_Location(dvRef As Integer, Label As String, Row As UShort, Column As UShort, ColumnSpan As UShort) As Boolean Implements IHSApplication.DeviceScriptButton_Location
        Throw New NotImplementedException()
    End Function

    Public Function DeviceString(dvRef As Integer) As String Implements IHSApplication.DeviceString
        Throw New NotImplementedException()
    End Function

    Public Function DeviceStringByName(Name As String) As String Implements IHSApplication.DeviceStringByName
        Throw New NotImplementedException()
    End Function

    Public Function DeviceTime(dvRef As Integer) As Integer Implements IHSApplication.DeviceTime
        Throw New NotImplementedException()
    End Function

    Public Function DeviceTimeByName(dev_name As String) As Integer Implements IHSApplication.DeviceTimeByName
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Integer and Double value reads both throw, by ref and by name. Switching from DeviceValue to
    ''' DeviceValueEx, or to the ByName forms, gains nothing here.
    ''' </summary>
    Public Function DeviceValue(dvRef As Integer) As Integer Implements IHSApplication.DeviceValue
        Throw New NotImplementedException()
    End Function

    Public Function DeviceValueByName(devname As String) As Integer Implements IHSApplication.DeviceValueByName
        Throw New NotImplementedException()
    End Function

    Public Function DeviceValueByNameEx(devname As String) As Double Implements IHSApplication.DeviceValueByNameEx
        Throw New NotImplementedException()
    End Function

    Public Function DeviceValueEx(dvRef As Integer) As Double Implements IHSApplication.DeviceValueEx
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' DeviceVGP_ClearAll returns quietly, so a clear-all followed by AddPair gets past the first
    ''' call and stops at this one.
    ''' </summary>
    Public Function DeviceVGP_AddPair(dvRef As Integer, Pair As VSVGPairs.VGPair) As Boolean Implements IHSApplication.DeviceVGP_AddPair
        Throw New NotImplementedException()
    End Function

    Public Function DeviceVGP_Clear(dvRef As Integer, Value As Double) As Boolean Implements IHSApplication.DeviceVGP_Clear
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' The count throws instead of returning 0. A caller cannot confirm that DeviceVGP_ClearAll
    ''' left the device with no pairs.
    ''' </summary>
    Public Function DeviceVGP_Count(dvRef As Integer) As Integer Implements IHSApplication.DeviceVGP_Count
        Throw New NotImplementedException()
    End Function

    Public Function DeviceVGP_Get(dvRef As Integer, Value As Double) As VSVGPairs.VGPair Implements IHSApplication.DeviceVGP_Get
        Throw New NotImplementedException()
    End Function

    Public Function DeviceVGP_GetGraphic(dvRef As Integer, Value As Double) As String Implements IHSApplication.DeviceVGP_GetGraphic
        Throw New NotImplementedException()
    End Function

    Public Function DeviceVGP_PairsProtected(dvRef As Integer) As Boolean Implements IHSApplication.DeviceVGP_PairsProtected
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Status pairs behave the same way: DeviceVSP_ClearAll returns, but this add throws, so the
    ''' first pair of any set fails.
    ''' </summary>
    Public Function DeviceVSP_AddPair(dvRef As Integer, Pair As VSVGPairs.VSPair) As Boolean Implements IHSApplication.DeviceVSP_AddPair
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' The class declares no fields, so there are no stored pairs for Existing to be matched
    ''' against. NewType is never applied, and the call throws before any lookup.
    ''' </summary>
    Public Function DeviceVSP_ChangePair(dvRef As Integer, Existing As VSVGPairs.VSPair, NewType As ePairStatusControl) As Boolean Implements IHSApplication.DeviceVSP_ChangePair
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' The four single-value clears, Any, Both, Control and Status, all throw. DeviceVSP_ClearAll
    ''' returns quietly, so only the bulk clear is silent.
    ''' </summary>
    Public Function DeviceVSP_ClearAny(dvRef As Integer, Value As Double) As Boolean Implements IHSApplication.DeviceVSP_ClearAny
        Throw New NotImplementedException()
    End Function

    Public Function DeviceVSP_ClearBoth(dvRef As Integer, Value As Double) As Boolean Implements IHSApplication.DeviceVSP_ClearBoth
        Throw New NotImplementedException()
    End Function

    Public Function DeviceVSP_ClearControl(dvRef As Integer, Value As Double) As Boolean Implements IHSApplication.DeviceVSP_ClearControl
        Throw New NotImplementedException()
    End Function

    Public Function DeviceVSP_ClearStatus(dvRef As Integer, Value As Double) As Boolean Implements IHSApplication.DeviceVSP_ClearStatus
        Throw New NotImplementedException()
    End Function

    Public Function DeviceVSP_CountAll(dvRef As Integer) As Integer Implements IHSApplication.DeviceVSP_CountAll
        Throw New NotImplementedException()
    End Function

    Public Function DeviceVSP_CountControl(dvRef As Integer) As Integer Implements IHSApplication.DeviceVSP_CountControl
        Throw New NotImplementedException()
    End Function

    Public Function DeviceVSP_CountStatus(dvRef As Integer) As Integer Implements IHSApplication.DeviceVSP_CountStatus
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' VSPType is never read, so asking for a status pair or a control pair ends in the same
    ''' exception.
    ''' </summary>
    Public Function DeviceVSP_Get(dvRef As Integer, Value As Double, VSPType As ePairStatusControl) As VSVGPairs.VSPair Implements IHSApplication.DeviceVSP_Get
        Throw New NotImplementedException()
    End Function

    Public Function DeviceVSP_GetAllStatus(dvRef As Integer) As VSVGPairs.VSPair() Implements IHSApplication.DeviceVSP_GetAllStatus
        Throw New NotImplementedException()
    End Function

    Public Function DeviceVSP_GetStatus(dvRef As Integer, Value As Double, VSPType As ePairStatusControl) As String Implements IHSApplication.DeviceVSP_GetStatus
        Throw New NotImplementedException()
    End Function

    Public Function DeviceVSP_PairsProtected(dvRef As Integer) As Boolean Implements IHSApplication.DeviceVSP_PairsProtected
        Throw New NotImplementedException()
    End Function

    Public Function EncryptString(sToEncrypt As String, sPassword As String) As String Implements IHSApplication.EncryptString
        Throw New NotImplementedException()
    End Function

    Public Function EncryptStringEx(sToEncrypt As String, sPassword As String, KeyModifier As String) As String Implements IHSApplication.EncryptStringEx
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Range and StartBack are never checked, so a zero or negative TimeSpan fails the same way as
    ''' a valid one. Every Energy_ member in this class throws.
    ''' </summary>
    Public Function Energy_AddCalculator(dvRef As Integer, Name As String, Range As TimeSpan, StartBack As TimeSpan) As String Implements IHSApplication.Energy_AddCalculator
        Throw New NotImplementedException()
    End Function

    Public Function Energy_AddCalculatorEvenDay(dvRef As Integer, Name As String, Range As TimeSpan, StartBack As TimeSpan) As String Implements IHSApplication.Energy_AddCalculatorEvenDay
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Data points passed singly here, or as an array to Energy_AddDataArray, are not kept.
    ''' Energy_GetData and Energy_GetArchiveData have nothing to return and throw as well.
    ''' </summary>
    Public Function Energy_AddData(dvRef As Integer, Data As EnergyAPIModule.EnergyData) As Boolean Implements IHSApplication.Energy_AddData
        Throw New NotImplementedException()
    End Function

    Public Function Energy_AddDataArray(dvRef As Integer, colData() As EnergyAPIModule.EnergyData) As Boolean Implements IHSApplication.Energy_AddDataArray
        Throw New NotImplementedException()
    End Function

    Public Function Energy_CalcCount(dvRef As Integer) As Integer Implements IHSApplication.Energy_CalcCount
        Throw New NotImplementedException()
    End Function

    Public Function Energy_GetArchiveData(dvRef As Integer, dteStart As Date, dteEnd As Date) As List(Of EnergyAPIModule.EnergyData) Implements IHSApplication.Energy_GetArchiveData
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' dvRefs is a single string, not an array. It is never split or parsed, so its format does not
    ''' affect the outcome.
    ''' </summary>
    Public Function Energy_GetArchiveDatas(dvRefs As String, dteStart As Date, dteEnd As Date) As List(Of EnergyAPIModule.EnergyData) Implements IHSApplication.Energy_GetArchiveDatas
        Throw New NotImplementedException()
    End Function

    Public Function Energy_GetCalcByIndex(dvRef As Integer, Index As Integer) As EnergyAPIModule.EnergyCalcData Implements IHSApplication.Energy_GetCalcByIndex
        Throw New NotImplementedException()
    End Function

    Public Function Energy_GetCalcByName(dvRef As Integer, Name As String) As EnergyAPIModule.EnergyCalcData Implements IHSApplication.Energy_GetCalcByName
        Throw New NotImplementedException()
    End Function

    Public Function Energy_GetData(dvRef As Integer, dteStart As Date, dteEnd As Date) As List(Of EnergyAPIModule.EnergyData) Implements IHSApplication.Energy_GetData
        Throw New NotImplementedException()
    End Function

    Public Function Energy_GetEnergyRefs(GetParentRefs As Boolean) As SortedList(Of Integer, String) Implements IHSApplication.Energy_GetEnergyRefs
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' width and height are never read, so no Image is created at any size, including zero.
    ''' </summary>
    Public Function Energy_GetGraph(id As Integer, dvRefs As String, width As Integer, height As Integer, format As String) As Image Implements IHSApplication.Energy_GetGraph
        Throw New NotImplementedException()
    End Function

    Public Function Energy_GetGraphData(ID As Integer) As EnergyAPIModule.EnergyGraphData Implements IHSApplication.Energy_GetGraphData
        Throw New NotImplementedException()
    End Function

    Public Function Energy_GetGraphDataIDs() As SortedList(Of Integer, String) Implements IHSApplication.Energy_GetGraphDataIDs
        Throw New NotImplementedException()
    End Function

    Public Function Energy_RemoveData(dvRef As Integer, dteStart As Date) As Integer Implements IHSApplication.Energy_RemoveData
        Throw New NotImplementedException()
    End Function

    Public Function Energy_SaveGraphData(Data As EnergyAPIModule.EnergyGraphData) As Integer Implements IHSApplication.Energy_SaveGraphData
        Throw New NotImplementedException()
    End Function

    Public Function Energy_SetEnergyDevice(dvRef As Integer, DeviceType As EnergyAPIModule.enumEnergyDevice) As Boolean Implements IHSApplication.Energy_SetEnergyDevice
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Pure date calculations throw rather than compute, even though they need nothing but the
    ''' dates given. This covers this member and EvenOddMonth, IsWeekday, IsWeekend, WeekNumber and
    ''' WeekDays.
    ''' </summary>
    Public Function EvenOddDay(inDate As Date) As CD_DAY_EvenOdd Implements IHSApplication.EvenOddDay
        Throw New NotImplementedException()
    End Function

    Public Function EvenOddMonth(indate As Date) As CD_DAY_EvenOdd Implements IHSApplication.EvenOddMonth
        Throw New NotImplementedException()
    End Function

    Public Function Event_Group_Info(GroupRef As Integer) As strEventGroupData Implements IHSApplication.Event_Group_Info
        Throw New NotImplementedException()
    End Function

    Public Function Event_Group_Info_All() As strEventGroupData() Implements IHSApplication.Event_Group_Info_All
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' The single-event lookup and Event_Info_All both throw. When no events exist, there is no
    ''' empty array to fall back on.
    ''' </summary>
    Public Function Event_Info(evRef As Integer) As strEventData Implements IHSApplication.Event_Info
        Throw New NotImplementedException()
    End Function

    Public Function Event_Info_All() As strEventData() Implements IHSApplication.Event_Info_All
        Throw New NotImplementedException()
    End Function

    Public Function Event_Info_Group(GroupID As Integer) As strEventData() Implements IHSApplication.Event_Info_Group
        Throw New NotImplementedException()
    End Function

    Public Function EventEnabled(evRef As Integer) As Boolean Implements IHSApplication.EventEnabled
        Throw New NotImplementedException()
    End Function

    Public Function EventExists(event_name As String) As Boolean Implements IHSApplication.EventExists
        Throw New NotImplementedException()
    End Function

    Public Function EventExistsByRef(evRef As Integer) As Boolean Implements IHSApplication.EventExistsByRef
        Throw New NotImplementedException()
    End Function

    Public Function EventName(evRef As Integer) As String Implements IHSApplication.EventName
        Throw New NotImplementedException()
    End Function

    Public Function EventNoLog(evRef As Integer) As Boolean Implements IHSApplication.EventNoLog
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Frequency, Once_Per_Hour and Reference_To_Hour are never read. No combination of them is
    ''' checked, and no trigger is set.
    ''' </summary>
    Public Function EventSetRecurringTrigger(evRef As Integer, Frequency As TimeSpan, Once_Per_Hour As Boolean, Reference_To_Hour As Boolean) As Boolean Implements IHSApplication.EventSetRecurringTrigger
        Throw New NotImplementedException()
    End Function

    Public Function EventSetTimeTrigger(evRef As Integer, DT As Date) As Boolean Implements IHSApplication.EventSetTimeTrigger
        Throw New NotImplementedException()
    End Function

    Public Function EventSetVRTrigger(evRef As Integer, VR As String, VRFor As Enums.enumVCMDType) As Boolean Implements IHSApplication.EventSetVRTrigger
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' No connection is made, so host, username and password are never used. FTPLastError cannot
    ''' report what went wrong either, because it throws too.
    ''' </summary>
    Public Function FTP(host As String, username As String, password As String, command As String, Path As String, local_file As String, remote_file As String) As String Implements IHSApplication.FTP
        Throw New NotImplementedException()
    End Function

    Public Function FTPLastError() As String Implements IHSApplication.FTPLastError
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' expire and path default to "" and "/", but no cookie text is built from them. Leaving them
    ''' out or passing them ends in the same exception.
    ''' </summary>
    Public Function GenCookieString(Name As String, Value As String, Optional expire As String = "", Optional path As String = "/") As String Implements IHSApplication.GenCookieString
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' No path comes back, and GetScriptPath throws too. Code that builds file names from the
    ''' application or script folder has no base to start from.
    ''' </summary>
    Public Function GetAppPath() As String Implements IHSApplication.GetAppPath
        Throw New NotImplementedException()
    End Function

    Public Function GetComPortCount(port As Integer) As Integer Implements IHSApplication.GetComPortCount
        Throw New NotImplementedException()
    End Function

    Public Function GetComPortData(port As Integer) As Object Implements IHSApplication.GetComPortData
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' The interface declares Object, but no device object, not even Nothing, is ever returned; the
    ''' call throws.
    ''' </summary>
    Public Function GetDeviceByRef(ref As Integer) As Object Implements IHSApplication.GetDeviceByRef
        Throw New NotImplementedException()
    End Function

    Public Function GetDeviceCode(Name As String) As String Implements IHSApplication.GetDeviceCode
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Neither enumerator, plain or per user, is produced, so devices cannot be iterated through
    ''' this host.
    ''' </summary>
    Public Function GetDeviceEnumerator() As Object Implements IHSApplication.GetDeviceEnumerator
        Throw New NotImplementedException()
    End Function

    Public Function GetDeviceEnumeratorUser(user As String) As Object Implements IHSApplication.GetDeviceEnumeratorUser
        Throw New NotImplementedException()
    End Function

    Public Function GetDeviceParentRefByRef(ref As Integer) As Integer Implements IHSApplication.GetDeviceParentRefByRef
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Ref lookups by address and by name throw, while DeviceName answers "unknown" for any ref. A
    ''' caller can go neither from a name to a ref nor from a ref to a real name.
    ''' </summary>
    Public Function GetDeviceRef(sAddress As String) As Integer Implements IHSApplication.GetDeviceRef
        Throw New NotImplementedException()
    End Function

    Public Function GetDeviceRefByName(device_name As String) As Integer Implements IHSApplication.GetDeviceRefByName
        Throw New NotImplementedException()
    End Function

    Public Function GetEventRefByName(event_name As String) As Integer Implements IHSApplication.GetEventRefByName
        Throw New NotImplementedException()
    End Function

    Public Function GetEventRefByNameAndGroup(event_name As String, event_group As String) As Integer Implements IHSApplication.GetEventRefByNameAndGroup
        Throw New NotImplementedException()
    End Function

    Public Function GetEventTriggerTime(evref As Integer) As Date Implements IHSApplication.GetEventTriggerTime
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' GetOSType quietly returns its zero member, but this enum-returning function throws. Edition
    ''' checks fail loudly, while OS checks fall through to a default.
    ''' </summary>
    Public Function GetHSEdition() As Enums.editions Implements IHSApplication.GetHSEdition
        Throw New NotImplementedException()
    End Function

    Public Function GetHSPRef() As Object Implements IHSApplication.GetHSPRef
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Reading one key works through GetINISetting, but reading a whole section throws. The Ex
    ''' form, declared to return a String array, throws the same way.
    ''' </summary>
    Public Function GetINISection(section As String, FileName As String) As String Implements IHSApplication.GetINISection
        Throw New NotImplementedException()
    End Function

    Public Function GetINISectionEx(section As String, FileName As String) As String() Implements IHSApplication.GetINISectionEx
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' SaveINISetting requires FileName, while this read makes it Optional. A value written with an
    ''' explicit file name and read back without one reaches GetSettingWithFile with a different
    ''' last argument.
    ''' </summary>
    Public Function GetINISetting(section As String, key As String, default_val As String, Optional FileName As String = "") As String Implements IHSApplication.GetINISetting
        ' Read counterpart of SaveINISetting. It uses the same fixed leading "" argument, and
        ' FileName is "" whenever the plugin omits it. default_val is passed through as given.
        ' What comes back for a missing key is decided by GetSettingWithFile.
        Return GetSettingWithFile("", section, key, default_val, FileName)
    End Function

    Public Function GetInstanceList() As String Implements IHSApplication.GetInstanceList
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' No address read returns a value. GetIPAddress, LANIP, WANIP and GetLastRemoteIP each throw.
    ''' </summary>
    Public Function GetIPAddress() As String Implements IHSApplication.GetIPAddress
        Throw New NotImplementedException()
    End Function

    Public Function GetLastEvent() As String Implements IHSApplication.GetLastEvent
        Throw New NotImplementedException()
    End Function

    Public Function GetLastRemoteIP() As String Implements IHSApplication.GetLastRemoteIP
        Throw New NotImplementedException()
    End Function

    Public Function GetLastVRCollection() As clsLastVR() Implements IHSApplication.GetLastVRCollection
        Throw New NotImplementedException()
    End Function

    Public Function GetLastWeekday(ForMonth As Date) As Date Implements IHSApplication.GetLastWeekday
        Throw New NotImplementedException()
    End Function

    Public Function GetListenStatus(Optional host As String = "") As Boolean Implements IHSApplication.GetListenStatus
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' All five GetLog_ filters throw before their date range is looked at, so an end date earlier
    ''' than the start date is not reported as such. Entries sent through WriteLog are not held in
    ''' this class for these queries to read.
    ''' </summary>
    Public Function GetLog_Date(StartDate As Date, EndDate As Date) As LogEntry() Implements IHSApplication.GetLog_Date
        Throw New NotImplementedException()
    End Function

    Public Function GetLog_Date_ErrorCode(StartDate As Date, EndDate As Date, ErrorCode As Integer) As LogEntry() Implements IHSApplication.GetLog_Date_ErrorCode
        Throw New NotImplementedException()
    End Function

    Public Function GetLog_Date_Priority(StartDate As Date, EndDate As Date, Priority_Start As Integer, Priority_End As Integer, Show_No_Priority As Boolean) As LogEntry() Implements IHSApplication.GetLog_Date_Priority
        Throw New NotImplementedException()
    End Function

    Public Function GetLog_Date_Text(StartDate As Date, EndDate As Date, mType As String, mEntry As String, mEntry_RegEx As Boolean) As LogEntry() Implements IHSApplication.GetLog_Date_Text
        Throw New NotImplementedException()
    End Function

    Public Function GetLog_FullFilter(StartDate As Date, EndDate As Date, mType As String, mEntry As String, mEntry_RegEx As Boolean, Priority_Start As Integer, Priority_End As Integer, Show_No_Priority As Boolean, ErrorCode As Integer, ShowAllErrorCode As Boolean) As LogEntry() Implements IHSApplication.GetLog_FullFilter
        Throw New NotImplementedException()
    End Function

    Public Function GetMuteStatus(Optional host As String = "") As Boolean Implements IHSApplication.GetMuteStatus
        Throw New NotImplementedException()
    End Function

    Public Function GetNextVirtualCode() As String Implements IHSApplication.GetNextVirtualCode
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' The function has no Return, so every call yields the eOSType member whose value is 0,
    ''' whatever the actual operating system is.
    ''' </summary>
    Public Function GetOSType() As eOSType Implements IHSApplication.GetOSType

    End Function

    ''' <summary>
    ''' GetOSType returns its zero member without throwing, but this companion throws. A caller that
    ''' logs both the OS type and the version fails on the version.
    ''' </summary>
    Public Function GetOSVersion() As String Implements IHSApplication.GetOSVersion
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' No page frame is produced. The footer, GetPageHeader and GetPageHeaderRaw all throw,
    ''' whatever the Optional flags are set to.
    ''' </summary>
    Public Function GetPageFooter(Optional NoEndTags As Boolean = False) As String Implements IHSApplication.GetPageFooter
        Throw New NotImplementedException()
    End Function

    Public Function GetPageHeader(pageName As String, title As String, extra_meta As String, HSOnload As String, ExcludeNavLinks As Boolean, NoHeader As Boolean, Optional HeadContentOnly As Boolean = False, Optional BodyContentOnly As Boolean = False, Optional BodyOnLoadOnly As Boolean = False) As String Implements IHSApplication.GetPageHeader
        Throw New NotImplementedException()
    End Function

    Public Function GetPageHeaderRaw(pageName As String, title As String, extra_meta As String, HSOnload As String, ExcludeNavLinks As Boolean, NoHeader As Boolean, Optional HeadContentOnly As Boolean = False, Optional BodyContentOnly As Boolean = False, Optional BodyOnLoadOnly As Boolean = False) As String Implements IHSApplication.GetPageHeaderRaw
        Throw New NotImplementedException()
    End Function

    Public Function GetPauseStatus(Optional host As String = "") As Integer Implements IHSApplication.GetPauseStatus
        Throw New NotImplementedException()
    End Function

    Public Function GetPluginsList() As String() Implements IHSApplication.GetPluginsList
        Throw New NotImplementedException()
    End Function

    Public Function GetPlugLinks() As String Implements IHSApplication.GetPlugLinks
        Throw New NotImplementedException()
    End Function

    Public Function GetRemoteTimeout() As Integer Implements IHSApplication.GetRemoteTimeout
        Throw New NotImplementedException()
    End Function

    Public Function GetScriptPath() As String Implements IHSApplication.GetScriptPath
        Throw New NotImplementedException()
    End Function

    Public Function GetSource() As String Implements IHSApplication.GetSource
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' GetNext is never read, so asking for the next occurrence or the current one makes no
    ''' difference. IsSpecialDay further down throws too.
    ''' </summary>
    Public Function GetSpecialDay(DOW As DayOfWeek, inst As CD_DAY_IS_TYPE, ForMonth As Date, GetNext As Boolean) As Date Implements IHSApplication.GetSpecialDay
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Every HTTP helper here throws before making a request: GetURL, GetURLEx, GetURLIE,
    ''' GetURLImage, GetURLImageEx and URLAction. port and UTF8 are never used.
    ''' </summary>
    Public Function GetURL(host_str As String, page As String, strip_tags As Boolean, port As Integer, Optional UTF8 As Boolean = False) As String Implements IHSApplication.GetURL
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Port defaults to 80 and ByteArray to False, but neither shapes a result. No String and no
    ''' Byte array is ever returned behind the Object type.
    ''' </summary>
    Public Function GetURLEx(Host As String, WebPage As String, ElapsedTime As String, Optional Port As Integer = 80, Optional Strip_Tags As Boolean = False, Optional ByteArray As Boolean = False, Optional FileName As String = "") As Object Implements IHSApplication.GetURLEx
        Throw New NotImplementedException()
    End Function

    Public Function GetURLIE(host As String, strip_tags As Boolean) As String Implements IHSApplication.GetURLIE
        Throw New NotImplementedException()
    End Function

    Public Function GetURLImage(host_str As String, page As String, strip_tags As Boolean, port As Integer, Optional filename As String = "") As Object Implements IHSApplication.GetURLImage
        Throw New NotImplementedException()
    End Function

    Public Function GetURLImageEx(host_str As String, page As String, ByVal filename As String, Optional port As Integer = 80) As String Implements IHSApplication.GetURLImageEx
        Throw New NotImplementedException()
    End Function

    Public Function GetUsers() As String Implements IHSApplication.GetUsers
        Throw New NotImplementedException()
    End Function

    Public Function GetVar(Name As String) As Object Implements IHSApplication.GetVar
        Throw New NotImplementedException()
    End Function

    Public Function GetVoiceName(Optional host As String = "") As String Implements IHSApplication.GetVoiceName
        Throw New NotImplementedException()
    End Function

    Public Function GetVolume(Optional host As String = "") As Integer Implements IHSApplication.GetVolume
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' HSMemoryUsed, HSModules and HSThreads throw instead of reporting on the running process.
    ''' </summary>
    Public Function HSMemoryUsed() As String Implements IHSApplication.HSMemoryUsed
        Throw New NotImplementedException()
    End Function

    Public Function HSModules() As Integer Implements IHSApplication.HSModules
        Throw New NotImplementedException()
    End Function

    Public Function HSThreads() As Integer Implements IHSApplication.HSThreads
        Throw New NotImplementedException()
    End Function

    Public Function InstallScript(scr_name As String, param As Object) As String Implements IHSApplication.InstallScript
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' APIVersion and Version throw as well, so no version number of any kind can be obtained from
    ''' this host.
    ''' </summary>
    Public Function InterfaceVersion() As Integer Implements IHSApplication.InterfaceVersion
        Throw New NotImplementedException()
    End Function

    Public Function IsApplicationRunning(ApplicationName As String) As Boolean Implements IHSApplication.IsApplicationRunning
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Every licence check throws: IsLicensed, IsRegistered, PluginLicenseMode and both
    ''' ValidateScriptLicense members. A caller that gates features on them gets neither a yes nor a
    ''' no.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements IHSApplication.IsLicensed
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' IsOff, IsON and their ByName forms throw without reading any device value. For any ref, none
    ''' of them ever returns True or False.
    ''' </summary>
    Public Function IsOff(dvRef As Integer) As Boolean Implements IHSApplication.IsOff
        Throw New NotImplementedException()
    End Function

    Public Function IsOffByName(dev_name As String) As Boolean Implements IHSApplication.IsOffByName
        Throw New NotImplementedException()
    End Function

    Public Function IsON(dvRef As Integer) As Boolean Implements IHSApplication.IsON
        Throw New NotImplementedException()
    End Function

    Public Function IsOnByName(dev_name As String) As Boolean Implements IHSApplication.IsOnByName
        Throw New NotImplementedException()
    End Function

    Public Function IsRegistered() As Boolean Implements IHSApplication.IsRegistered
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' IsScriptRunning, ScriptsRunning, RunScript, RunScriptFunc and InstallScript all throw. No
    ''' script is ever started from here, and none is reported as running.
    ''' </summary>
    Public Function IsScriptRunning(scr As String) As Boolean Implements IHSApplication.IsScriptRunning
        Throw New NotImplementedException()
    End Function

    Public Function IsSpeakerBusy(Optional host As String = "") As Boolean Implements IHSApplication.IsSpeakerBusy
        Throw New NotImplementedException()
    End Function

    Public Function IsSpeakerConnected(Optional host As String = "", Optional instance As String = "") As Boolean Implements IHSApplication.IsSpeakerConnected
        Throw New NotImplementedException()
    End Function

    Public Function IsSpecialDay(inDate As Date, DOW As DayOfWeek, inst As CD_DAY_IS_TYPE, ForMonth As Date) As Boolean Implements IHSApplication.IsSpecialDay
        Throw New NotImplementedException()
    End Function

    Public Function IsWeekday(inDate As Date) As Boolean Implements IHSApplication.IsWeekday
        Throw New NotImplementedException()
    End Function

    Public Function IsWeekend(inDate As Date) As Boolean Implements IHSApplication.IsWeekend
        Throw New NotImplementedException()
    End Function

    Public Function LANIP() As String Implements IHSApplication.LANIP
        Throw New NotImplementedException()
    End Function

    Public Function LastCallerInfo(line As Integer) As String Implements IHSApplication.LastCallerInfo
        Throw New NotImplementedException()
    End Function

    Public Function LastVoiceMailInfo(Optional MessageInfo As Boolean = False) As String Implements IHSApplication.LastVoiceMailInfo
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' LaunchPri is never read, and no process starts. IsApplicationRunning also throws, so a
    ''' launch cannot be confirmed afterwards.
    ''' </summary>
    Public Function Launch(Name As String, params As String, direc As String, LaunchPri As Integer) As Integer Implements IHSApplication.Launch
        Throw New NotImplementedException()
    End Function

    Public Function LCID() As Integer Implements IHSApplication.LCID
        Throw New NotImplementedException()
    End Function

    Public Function ListenMode(host As String) As Integer Implements IHSApplication.ListenMode
        Throw New NotImplementedException()
    End Function

    Public Function LocalTimeZone() As Integer Implements IHSApplication.LocalTimeZone
        Throw New NotImplementedException()
    End Function

    Public Function LogGet() As String Implements IHSApplication.LogGet
        Throw New NotImplementedException()
    End Function

    Public Function MailDate(index As Integer) As String Implements IHSApplication.MailDate
        Throw New NotImplementedException()
    End Function

    Public Function MailFrom(index As Integer) As String Implements IHSApplication.MailFrom
        Throw New NotImplementedException()
    End Function

    Public Function MailFromDisplay(index As Integer) As String Implements IHSApplication.MailFromDisplay
        Throw New NotImplementedException()
    End Function

    Public Function MailMsgCount() As Integer Implements IHSApplication.MailMsgCount
        Throw New NotImplementedException()
    End Function

    Public Function MailSubject(index As Integer) As String Implements IHSApplication.MailSubject
        Throw New NotImplementedException()
    End Function

    Public Function MailText(index As Integer) As String Implements IHSApplication.MailText
        Throw New NotImplementedException()
    End Function

    Public Function MailTo(index As Integer) As String Implements IHSApplication.MailTo
        Throw New NotImplementedException()
    End Function

    Public Function MailToDisplay(index As Integer) As String Implements IHSApplication.MailToDisplay
        Throw New NotImplementedException()
    End Function

    Public Function MailTrigger() As Integer Implements IHSApplication.MailTrigger
        Throw New NotImplementedException()
    End Function

    Public Function MEDIAIsPlaying(Optional Host As String = "") As Boolean Implements IHSApplication.MEDIAIsPlaying
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' No device is created, so no ref comes back to pass to the DeviceProperty_ setters or
    ''' SetDeviceValueByRef. NewDeviceRef throws the same way, and SaveEventsDevices saves nothing
    ''' in any case.
    ''' </summary>
    Public Function NewDevice(Name As String) As Integer Implements IHSApplication.NewDevice
        Throw New NotImplementedException()
    End Function

    Public Function NewDeviceRef(Name As String) As Integer Implements IHSApplication.NewDeviceRef
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Neither event constructor returns a ref. sType is not interpreted, so an unknown type name
    ''' and a known one fail alike.
    ''' </summary>
    Public Function NewEventEx(Name As String, Group As String, sType As String) As Integer Implements IHSApplication.NewEventEx
        Throw New NotImplementedException()
    End Function

    Public Function NewEventGetRef(Name As String, Group As String, sType As String) As Integer Implements IHSApplication.NewEventGetRef
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Config, mode and the callback script and function are never read, so no callback can fire
    ''' from this host. OpenComPortTerm adds term and behaves the same way.
    ''' </summary>
    Public Function OpenComPort(port As Integer, Config As String, mode As Integer, cb_script As String, cb_func As String) As String Implements IHSApplication.OpenComPort
        Throw New NotImplementedException()
    End Function

    Public Function OpenComPortTerm(port As Integer, Config As String, mode As Integer, cb_script As String, cb_func As String, term As String) As String Implements IHSApplication.OpenComPortTerm
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' The method is named ping while the interface member is Ping. Visual Basic ignores case, and
    ''' the Implements clause links them, so calls through IHSApplication reach this body, which
    ''' throws whatever timeout is given.
    ''' </summary>
    Public Function ping(host As String, Optional timeout As Integer = 0) As Integer Implements IHSApplication.Ping
        Throw New NotImplementedException()
    End Function

    Public Function PluginFunction(plugname As String, pluginstance As String, func As String, parms() As Object) As Object Implements IHSApplication.PluginFunction
        Throw New NotImplementedException()
    End Function

    Public Function PluginLicenseMode(IfaceName As String) As Enums.REGISTRATION_MODES Implements IHSApplication.PluginLicenseMode
        Throw New NotImplementedException()
    End Function

    Public Function PluginPropertyGet(plugname As String, pluginstance As String, func As String, parms() As Object) As Object Implements IHSApplication.PluginPropertyGet
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' SourceDir is never walked. Neither the single-string result here nor the array from
    ''' RecurseFilesEx is built.
    ''' </summary>
    Public Function RecurseFiles(SourceDir As String) As String Implements IHSApplication.RecurseFiles
        Throw New NotImplementedException()
    End Function

    Public Function RecurseFilesEx(SourceDir As String) As String() Implements IHSApplication.RecurseFilesEx
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' The function has no Return, so it yields Nothing and no page is registered. A caller that
    ''' uses the result gets Nothing rather than an empty string.
    ''' </summary>
    Public Function RegisterPage(pageName As String, PluginName As String, PluginInstance As String) As String Implements IHSApplication.RegisterPage

    End Function

    ''' <summary>
    ''' The function has no Return, so it yields False and nothing is registered. This class never
    ''' calls the given script or function.
    ''' </summary>
    Public Function RegisterStatusChangeCB(script As String, func As String) As Boolean Implements IHSApplication.RegisterStatusChangeCB

    End Function

    ''' <summary>
    ''' StrIn is not handed back unchanged. The call throws, so text passed through it never returns
    ''' to the caller, with or without replacements.
    ''' </summary>
    Public Function ReplaceVariables(StrIn As String) As String Implements IHSApplication.ReplaceVariables
        Throw New NotImplementedException()
    End Function

    Public Function RunScript(scr As String, Wait As Boolean, SingleInstance As Boolean) As Object Implements IHSApplication.RunScript
        Throw New NotImplementedException()
    End Function

    Public Function RunScriptFunc(scr As String, func As String, param As Object, Wait As Boolean, SingleInstance As Boolean) As Object Implements IHSApplication.RunScriptFunc
        Throw New NotImplementedException()
    End Function

    Public Function SaveVar(Name As String, obj As Object) As String Implements IHSApplication.SaveVar
        Throw New NotImplementedException()
    End Function

    Public Function ScriptsRunning() As String Implements IHSApplication.ScriptsRunning
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' showballoon is never read, and no message is sent to any host.
    ''' </summary>
    Public Function SendMessage(message As String, host As String, showballoon As Boolean) As Integer Implements IHSApplication.SendMessage
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Speed is not range-checked. SetVoice and GetVoiceName throw too, so no voice setting can be
    ''' made or read.
    ''' </summary>
    Public Function SetSpeakingSpeed(Speed As Integer, Optional Host As String = "") As Integer Implements IHSApplication.SetSpeakingSpeed
        Throw New NotImplementedException()
    End Function

    Public Function SetVoice(VoiceName As String, Optional Host As String = "") As Integer Implements IHSApplication.SetVoice
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Uptime is available neither as text nor as a TimeSpan; both SystemUpTime and SystemUpTimeTS
    ''' throw.
    ''' </summary>
    Public Function SystemUpTime() As String Implements IHSApplication.SystemUpTime
        Throw New NotImplementedException()
    End Function

    Public Function SystemUpTimeTS() As TimeSpan Implements IHSApplication.SystemUpTimeTS
        Throw New NotImplementedException()
    End Function

    Public Function TimerValue(TimerName As String) As TimeSpan Implements IHSApplication.TimerValue
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' All four event triggers throw, including TriggerEventAndWait, which therefore never blocks.
    ''' The Integer or Boolean result each one declares is never produced.
    ''' </summary>
    Public Function TriggerEvent(Name As String) As Integer Implements IHSApplication.TriggerEvent
        Throw New NotImplementedException()
    End Function

    Public Function TriggerEventAndWait(Name As String) As Integer Implements IHSApplication.TriggerEventAndWait
        Throw New NotImplementedException()
    End Function

    Public Function TriggerEventByRef(evRef As Integer) As Boolean Implements IHSApplication.TriggerEventByRef
        Throw New NotImplementedException()
    End Function

    Public Function TriggerEventEx(line As Integer, Name As String, voice_command As String) As Integer Implements IHSApplication.TriggerEventEx
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' The four unzip variants throw before opening filename. destination, IgnoreZipDirs, OverWrite
    ''' and password never take effect.
    ''' </summary>
    Public Function UnZip(filename As String) As String Implements IHSApplication.UnZip
        Throw New NotImplementedException()
    End Function

    Public Function UnZipDest(filename As String, destination As String) As String Implements IHSApplication.UnZipDest
        Throw New NotImplementedException()
    End Function

    Public Function UnZipDestIgnore(filename As String, destination As String, IgnoreZipDirs As Boolean) As String Implements IHSApplication.UnZipDestIgnore
        Throw New NotImplementedException()
    End Function

    Public Function UnZipEx(filename As String, destination As String, IgnoreZipDirs As Boolean, OverWrite As Boolean, password As String) As String Implements IHSApplication.UnZipEx
        Throw New NotImplementedException()
    End Function

    Public Function URLAction(url As String, action As String, data As String, headers As String) As String Implements IHSApplication.URLAction
        Throw New NotImplementedException()
    End Function

    Public Function ValidateScriptLicense(LicenseID As String, ProductID As String) As Integer Implements IHSApplication.ValidateScriptLicense
        Throw New NotImplementedException()
    End Function

    Public Function ValidateScriptLicenseDisplay(LicenseID As String, ProductID As String, bDisplay As Boolean) As Integer Implements IHSApplication.ValidateScriptLicenseDisplay
        Throw New NotImplementedException()
    End Function

    Public Function Version() As String Implements IHSApplication.Version
        Throw New NotImplementedException()
    End Function

    Public Function WANIP() As String Implements IHSApplication.WANIP
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Web user checks throw, so rights, username and password are never compared with anything.
    ''' WEBLoggedInUser cannot name a user either.
    ''' </summary>
    Public Function WEBCheckUserRights(rights As Integer) As Boolean Implements IHSApplication.WEBCheckUserRights
        Throw New NotImplementedException()
    End Function

    Public Function WEBLoggedInUser() As String Implements IHSApplication.WEBLoggedInUser
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Neither the plain nor the SSL port is reported, so a caller cannot build a link back to the
    ''' web server from these values.
    ''' </summary>
    Public Function WebServerPort() As Integer Implements IHSApplication.WebServerPort
        Throw New NotImplementedException()
    End Function

    Public Function WebServerSSLPort() As Integer Implements IHSApplication.WebServerSSLPort
        Throw New NotImplementedException()
    End Function

    Public Function WEBValidateUser(username As String, password As String) As Boolean Implements IHSApplication.WEBValidateUser
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' dtStart and dtEnd are never compared, so a reversed range raises the same exception as a
    ''' valid one. WeekEndDays behaves alike.
    ''' </summary>
    Public Function WeekDays(dtStart As Date, dtEnd As Date) As Integer Implements IHSApplication.WeekDays
        Throw New NotImplementedException()
    End Function

    Public Function WeekEndDays(dtStart As Date, dtEnd As Date) As Integer Implements IHSApplication.WeekEndDays
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' WeekMode in the Ex forms is never read, so no week-numbering mode is ever selected.
    ''' WeeksLeftInYear and WeeksLeftInYearEx throw as well.
    ''' </summary>
    Public Function WeekNumber(inDate As Date) As Integer Implements IHSApplication.WeekNumber
        Throw New NotImplementedException()
    End Function

    Public Function WeekNumberEx(inDate As Date, WeekMode As Integer) As Integer Implements IHSApplication.WeekNumberEx
        Throw New NotImplementedException()
    End Function

    Public Function WeeksLeftInYear() As Integer Implements IHSApplication.WeeksLeftInYear
        Throw New NotImplementedException()
    End Function

    Public Function WeeksLeftInYearEx(WeekMode As Integer) As Integer Implements IHSApplication.WeeksLeftInYearEx
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Neither the Image object here nor the byte array in WriteHTMLImageFile is written to Dest.
    ''' OverWrite is never consulted, so any existing file at Dest is left as it was.
    ''' </summary>
    Public Function WriteHTMLImage(Image As Image, Dest As String, OverWrite As Boolean) As Boolean Implements IHSApplication.WriteHTMLImage
        Throw New NotImplementedException()
    End Function

    Public Function WriteHTMLImageFile(ImageFile() As Byte, Dest As String, OverWrite As Boolean) As Boolean Implements IHSApplication.WriteHTMLImageFile
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' level and pass in ZipEx and ZipLevel are never validated. Every Zip variant throws before
    ''' reading WhatToZip, so no archive is created at zipFileName.
    ''' </summary>
    Public Function Zip(WhatToZip As String, zipFileName As String) As String Implements IHSApplication.Zip
        Throw New NotImplementedException()
    End Function

    Public Function ZipEx(WhatToZip As String, zipFileName As String, level As Integer, pass As String, RemoveBase As Boolean, Flatten As Boolean) As String Implements IHSApplication.ZipEx
        Throw New NotImplementedException()
    End Function

    Public Function ZipLevel(WhatToZip As String, zipFileName As String, level As Integer, pass As String) As String Implements IHSApplication.ZipLevel
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' The password variant is no different: pass is never applied, and no archive is written.
    ''' </summary>
    Public Function ZipPass(WhatToZip As String, zipFileName As String, pass As String) As String Implements IHSApplication.ZipPass
        Throw New NotImplementedException()
    End Function
End Class

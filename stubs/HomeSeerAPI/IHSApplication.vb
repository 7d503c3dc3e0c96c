' Stands in for the host library HomeSeerAPI (an outside library that can't be had): the host interface
' IHSApplication, with exactly the members the program's own host object (src/hsapi.vb) implements.
Imports System.Collections.Generic

Namespace HomeSeerAPI
    Public Interface IHSApplication
        ReadOnly Property APIVersion As Double
        ReadOnly Property DayLightSavings As Boolean
        Property DebugMode As Integer
        ReadOnly Property DeviceCount As Integer
        Property DeviceInvalidValue(dvRef As Integer) As Boolean
        ReadOnly Property EventCount As Integer
        Property EventPlugExtraData(evRef As Integer) As PlugExtraData.clsPlugExtraData
        ReadOnly Property LastCommandSelected As String
        Property LastVoiceCommand As String
        Property LastVoiceCommandHost As String
        Property LastVoiceCommandInstance As String
        Property LastVoiceCommandPhone As String
        Property LastVoiceCommandRaw As String
        Property MEDIAFilename(Optional Host As String = "") As String
        Property MEDIAVolume(Optional Host As String = "") As Integer
        Property MuteSpeech As Boolean
        Property NoLog As Boolean
        Property ScheduleFile As String
        ReadOnly Property ShuttingDown As Boolean
        ReadOnly Property SolarNoon As Date
        ReadOnly Property Sunrise As String
        ReadOnly Property SunriseDt As Date
        ReadOnly Property Sunset As String
        ReadOnly Property SunsetDt As Date
        ReadOnly Property TimeZoneName As String
        Property WEBStatsPageViews As Integer
        Sub AddActionRunScript(ref As Integer, script As String, method As String, parms As String)
        Sub AddVoiceCommand(cmd As String, Optional host As String = "")
        Sub ClearAllVoiceCommands(Optional host As String = "")
        Sub ClearINISection(section As String, FileName As String)
        Sub ClearLog()
        Sub CloseComPort(port As Integer)
        Sub CounterDecrement(CounterName As String)
        Sub CounterIncrement(CounterName As String)
        Sub CounterReset(CounterName As String)
        Sub DelayTrigger(secs As Integer, evname As String)
        Sub DeleteAfterTrigger_Clear(evRef As Integer)
        Sub DeleteAfterTrigger_Set(evRef As Integer)
        Sub DeleteEvent(evname As String)
        Sub DeleteEventByRef(evRef As Integer)
        Sub DeleteIODevices(pluginName As String, pluginInstance As String)
        Sub DeleteVar(Name As String)
        Sub DeviceProperty_Boolean(dvRef As Integer, Prop As Enums.eDeviceProperty, Value As Boolean)
        Sub DeviceProperty_Date(dvRef As Integer, Prop As Enums.eDeviceProperty, Value As Date)
        Sub DeviceProperty_DevType(dvRef As Integer, Prop As Enums.eDeviceProperty, Value As DeviceTypeInfo_m.DeviceTypeInfo)
        Sub DeviceProperty_dvMISC(dvRef As Integer, Prop As Enums.eDeviceProperty, Value As Enums.dvMISC)
        Sub DeviceProperty_Int(dvRef As Integer, Prop As Enums.eDeviceProperty, Value As Integer)
        Sub DeviceProperty_PlugData(dvRef As Integer, Prop As Enums.eDeviceProperty, Value As PlugExtraData.clsPlugExtraData)
        Sub DeviceProperty_StrArray(dvRef As Integer, Prop As Enums.eDeviceProperty, Value() As String)
        Sub DeviceProperty_String(dvRef As Integer, Prop As Enums.eDeviceProperty, Value As String)
        Sub DeviceScriptButton_DeleteAll(dvRef As Integer)
        Sub DeviceVGP_ClearAll(dvRef As Integer, TrueConfirm As Boolean)
        Sub DeviceVSP_ClearAll(dvRef As Integer, TrueConfirm As Boolean)
        Sub DisableEvent(evname As String)
        Sub DisableEventByRef(evref As Integer)
        Sub EnableEvent(evname As String)
        Sub EnableEventByRef(evref As Integer)
        Sub GetPreviousEventRan(sEvent As String, dtEvent As Date)
        Sub Keys(k As String, title As String, waitf As Boolean)
        Sub ListenForCommands(action As Boolean, host As String)
        Sub MailDelete(index As Short)
        Sub MEDIAMute(mode As Boolean, Optional Host As String = "")
        Sub MEDIAPause(Optional Host As String = "")
        Sub MEDIAPlay(Optional filename As String = "", Optional host As String = "")
        Sub MEDIAStop(Optional Host As String = "")
        Sub MEDIAUnPause(Optional Host As String = "")
        Sub Moon(dtStart As Date, ByRef NMoon As Date, ByRef FMoon As Date, ByRef CurCycle As Double, ByRef Desc As String)
        Sub MuteAudio(Optional Host As String = "")
        Sub PauseAudio(Optional Host As String = "")
        Sub PhoneEvent(eline As Integer, evnum As Integer, dtmf As String)
        Sub PlayWavFile(FileName As String, Optional Host As String = "", Optional Wait As Boolean = False)
        Sub PlayWavFileVol(FileName As String, vol_left As Integer, vol_right As Integer, Optional Host As String = "", Optional Wait As Boolean = False)
        Sub PluginPropertySet(plugname As String, pluginstance As String, prop As String, value As Object)
        Sub PowerFailRecover()
        Sub RegisterEventCB(evtype As Enums.HSEvent, ScriptFile As String, ScriptProc As String)
        Sub RegisterHelpLink(cbo As WebPageDesc)
        Sub RegisterLinkEx(cbo As WebPageDesc)
        Sub RemoveDelayedEvent(dvRef As Integer, event_name As String)
        Sub RestartSystem()
        Sub SaveEventsDevices()
        Sub SaveINISetting(section As String, key As String, Value As String, FileName As String)
        Sub SendEmail(mto As String, mfrom As String, mCC As String, mBCC As String, msubject As String, message As String, attach As String)
        Sub SendToComPort(port As Integer, sData As String)
        Sub SendToComPortBytes(port As Integer, Data() As Byte)
        Sub SetComPortRTSDTR(port As Integer, rtsval As Boolean, dtrval As Boolean)
        Sub SetDeviceLastChange(dvRef As Integer, change_time As Date)
        Sub SetDeviceString(dvRef As Integer, st As String, reset As Boolean)
        Sub SetDeviceStringByName(devname As String, strval As String, reset_lastchange As Boolean)
        Sub SetDeviceValue(Address As String, Value As Double)
        Sub SetDeviceValueByName(devname As String, Value As Double)
        Sub SetDeviceValueByRef(dvRef As Integer, Valuenum As Double, trigger As Boolean)
        Sub SetPageContentType(pageName As String, contentType As String)
        Sub SetRemoteTimeout(timeout_seconds As Integer)
        Sub SetSecurityMode(mode As Boolean)
        Sub SetSpeaker(speaker_name As String, host As String)
        Sub SetVolume(Level As Integer, Optional Host As String = "")
        Sub ShutDown()
        Sub Speak(Text As String, Optional Wait As Boolean = False, Optional Host As String = "")
        Sub SpeakEx(Device As Integer, Text As String, Wait As Boolean, Optional Host As String = "")
        Sub SpeakProxy(Device As Integer, Text As String, Wait As Boolean, Optional host As String = "")
        Sub SpeakToFile(Text As String, Voice As String, FileName As String)
        Sub StartListen(Host As String)
        Sub StopListen(Host As String)
        Sub StopSpeaking(Optional Host As String = "")
        Sub TimerReset(TimerName As String)
        Sub UnMuteAudio(Optional Host As String = "")
        Sub UnPauseAudio(Optional Host As String = "")
        Sub UnRegisterHelpLinks(plugin_name As String, plugin_instance As String)
        Sub UnRegisterLinkEx(cbo As WebPageDesc)
        Sub UnRegisterStatusChangeCB(script As String)
        Sub WaitEvents()
        Sub WaitSecs(secs As Double)
        Sub WindowsLockSystem()
        Sub WindowsLogoffSystem()
        Sub WindowsRebootSystem()
        Sub WindowsShutdownSystem()
        Sub WriteLog(mtype As String, message As String)
        Sub WriteLogDetail(mType As String, Message As String, Color As String, Priority As Integer, mFrom As String, ErrorCode As Integer)
        Sub WriteLogEx(mtype As String, message As String, Color As String)
        Function AddDeviceActionToEvent(evRef As Integer, CC As CAPI.CAPIControl) As String
        Function AppStarting(Optional wait As Boolean = False) As Boolean
        Function BackupDB() As String
        Function CAPIControlHandler(CC As CAPI.CAPIControl) As CAPI.CAPIControlResponse
        Function CAPIControlsHandler(CC() As CAPI.CAPIControl) As CAPI.CAPIControlResponse
        Function CAPIGetControl(dvRef As Integer) As CAPI.CAPIControl()
        Function CAPIGetControlEx(dvRef As Integer, SingleRangeEntry As Boolean) As CAPI.CAPIControl()
        Function CAPIGetSingleControl(dvRef As Integer, SingleRangeEntry As Boolean, Label As String, ExactCase As Boolean, Contains As Boolean) As CAPI.CAPIControl
        Function CAPIGetSingleControlByUse(dvRef As Integer, UseType As ePairControlUse) As CAPI.CAPIControl
        Function CAPIGetStatus(dvRef As Integer) As CAPI.ICAPIStatus
        Function Connect(PluginName As String, InstanceName As String) As Boolean
        Function CounterValue(CounterName As String) As Double
        Function CreateVar(Name As String) As String
        Function DaysInMonth(inDate As Date) As Integer
        Function DaysLeftInMonth() As Integer
        Function DaysLeftInYear() As Integer
        Function DecryptString(sToDecrypt As String, sPassword As String, Optional KeyModifier As String = "") As String
        Function DeleteDevice(dvRef As Integer) As Boolean
        Function DeleteImageFile(DeleteFile As String) As Boolean
        Function DeviceDateTime(dvRef As Integer) As Date
        Function DeviceExistsAddress(Address As String, CaseSensitive As Boolean) As Integer
        Function DeviceExistsAddressFull(Address As String, CaseSensitive As Boolean) As Integer
        Function DeviceExistsCode(Code As String) As Integer
        Function DeviceExistsRef(dvRef As Integer) As Boolean
        Function DeviceLastChange(Address As String) As Date
        Function DeviceLastChangeRef(dvRef As Integer) As Date
        Function DeviceName(dvRef As Integer) As String
        Function DeviceNoLog(dvRef As Integer) As Boolean
        Function DeviceScriptButton_Add(dvRef As Integer, Label As String, ScriptFile As String, ScriptFunc As String, ScriptParm As String, Row As UShort, Column As UShort, ColumnSpan As UShort) As Boolean
        Function DeviceScriptButton_AddButton(dvRef As Integer, Label As String, Value As Double, ScriptFile As String, ScriptFunc As String, ScriptParm As String, Row As UShort, Column As UShort, ColumnSpan As UShort) As Boolean
        Function DeviceScriptButton_Delete(dvRef As Integer, Label As String) As Boolean
        Function DeviceScriptButton_DeleteButton(dvRef As Integer, Value As Double) As Boolean
        Function DeviceScriptButton_List(dvRef As Integer) As String()
        Function DeviceScriptButton_Locate(dvRef As Integer, Value As Double, Row As UShort, Column As UShort, ColumnSpan As UShort) As Boolean
        Function DeviceScriptButton_Location(dvRef As Integer, Label As String, Row As UShort, Column As UShort, ColumnSpan As UShort) As Boolean
        Function DeviceString(dvRef As Integer) As String
        Function DeviceStringByName(Name As String) As String
        Function DeviceTime(dvRef As Integer) As Integer
        Function DeviceTimeByName(dev_name As String) As Integer
        Function DeviceValue(dvRef As Integer) As Integer
        Function DeviceValueByName(devname As String) As Integer
        Function DeviceValueByNameEx(devname As String) As Double
        Function DeviceValueEx(dvRef As Integer) As Double
        Function DeviceVGP_AddPair(dvRef As Integer, Pair As VSVGPairs.VGPair) As Boolean
        Function DeviceVGP_Clear(dvRef As Integer, Value As Double) As Boolean
        Function DeviceVGP_Count(dvRef As Integer) As Integer
        Function DeviceVGP_Get(dvRef As Integer, Value As Double) As VSVGPairs.VGPair
        Function DeviceVGP_GetGraphic(dvRef As Integer, Value As Double) As String
        Function DeviceVGP_PairsProtected(dvRef As Integer) As Boolean
        Function DeviceVSP_AddPair(dvRef As Integer, Pair As VSVGPairs.VSPair) As Boolean
        Function DeviceVSP_ChangePair(dvRef As Integer, Existing As VSVGPairs.VSPair, NewType As ePairStatusControl) As Boolean
        Function DeviceVSP_ClearAny(dvRef As Integer, Value As Double) As Boolean
        Function DeviceVSP_ClearBoth(dvRef As Integer, Value As Double) As Boolean
        Function DeviceVSP_ClearControl(dvRef As Integer, Value As Double) As Boolean
        Function DeviceVSP_ClearStatus(dvRef As Integer, Value As Double) As Boolean
        Function DeviceVSP_CountAll(dvRef As Integer) As Integer
        Function DeviceVSP_CountControl(dvRef As Integer) As Integer
        Function DeviceVSP_CountStatus(dvRef As Integer) As Integer
        Function DeviceVSP_Get(dvRef As Integer, Value As Double, VSPType As ePairStatusControl) As VSVGPairs.VSPair
        Function DeviceVSP_GetAllStatus(dvRef As Integer) As VSVGPairs.VSPair()
        Function DeviceVSP_GetStatus(dvRef As Integer, Value As Double, VSPType As ePairStatusControl) As String
        Function DeviceVSP_PairsProtected(dvRef As Integer) As Boolean
        Function EncryptString(sToEncrypt As String, sPassword As String) As String
        Function EncryptStringEx(sToEncrypt As String, sPassword As String, KeyModifier As String) As String
        Function Energy_AddCalculator(dvRef As Integer, Name As String, Range As TimeSpan, StartBack As TimeSpan) As String
        Function Energy_AddCalculatorEvenDay(dvRef As Integer, Name As String, Range As TimeSpan, StartBack As TimeSpan) As String
        Function Energy_AddData(dvRef As Integer, Data As EnergyAPIModule.EnergyData) As Boolean
        Function Energy_AddDataArray(dvRef As Integer, colData() As EnergyAPIModule.EnergyData) As Boolean
        Function Energy_CalcCount(dvRef As Integer) As Integer
        Function Energy_GetArchiveData(dvRef As Integer, dteStart As Date, dteEnd As Date) As List(Of EnergyAPIModule.EnergyData)
        Function Energy_GetArchiveDatas(dvRefs As String, dteStart As Date, dteEnd As Date) As List(Of EnergyAPIModule.EnergyData)
        Function Energy_GetCalcByIndex(dvRef As Integer, Index As Integer) As EnergyAPIModule.EnergyCalcData
        Function Energy_GetCalcByName(dvRef As Integer, Name As String) As EnergyAPIModule.EnergyCalcData
        Function Energy_GetData(dvRef As Integer, dteStart As Date, dteEnd As Date) As List(Of EnergyAPIModule.EnergyData)
        Function Energy_GetEnergyRefs(GetParentRefs As Boolean) As SortedList(Of Integer, String)
        Function Energy_GetGraph(id As Integer, dvRefs As String, width As Integer, height As Integer, format As String) As System.Drawing.Image
        Function Energy_GetGraphData(ID As Integer) As EnergyAPIModule.EnergyGraphData
        Function Energy_GetGraphDataIDs() As SortedList(Of Integer, String)
        Function Energy_RemoveData(dvRef As Integer, dteStart As Date) As Integer
        Function Energy_SaveGraphData(Data As EnergyAPIModule.EnergyGraphData) As Integer
        Function Energy_SetEnergyDevice(dvRef As Integer, DeviceType As EnergyAPIModule.enumEnergyDevice) As Boolean
        Function EvenOddDay(inDate As Date) As CD_DAY_EvenOdd
        Function EvenOddMonth(indate As Date) As CD_DAY_EvenOdd
        Function Event_Group_Info(GroupRef As Integer) As strEventGroupData
        Function Event_Group_Info_All() As strEventGroupData()
        Function Event_Info(evRef As Integer) As strEventData
        Function Event_Info_All() As strEventData()
        Function Event_Info_Group(GroupID As Integer) As strEventData()
        Function EventEnabled(evRef As Integer) As Boolean
        Function EventExists(event_name As String) As Boolean
        Function EventExistsByRef(evRef As Integer) As Boolean
        Function EventName(evRef As Integer) As String
        Function EventNoLog(evRef As Integer) As Boolean
        Function EventSetRecurringTrigger(evRef As Integer, Frequency As TimeSpan, Once_Per_Hour As Boolean, Reference_To_Hour As Boolean) As Boolean
        Function EventSetTimeTrigger(evRef As Integer, DT As Date) As Boolean
        Function EventSetVRTrigger(evRef As Integer, VR As String, VRFor As Enums.enumVCMDType) As Boolean
        Function FTP(host As String, username As String, password As String, command As String, Path As String, local_file As String, remote_file As String) As String
        Function FTPLastError() As String
        Function GenCookieString(Name As String, Value As String, Optional expire As String = "", Optional path As String = "/") As String
        Function GetAppPath() As String
        Function GetComPortCount(port As Integer) As Integer
        Function GetComPortData(port As Integer) As Object
        Function GetDeviceByRef(ref As Integer) As Object
        Function GetDeviceCode(Name As String) As String
        Function GetDeviceEnumerator() As Object
        Function GetDeviceEnumeratorUser(user As String) As Object
        Function GetDeviceParentRefByRef(ref As Integer) As Integer
        Function GetDeviceRef(sAddress As String) As Integer
        Function GetDeviceRefByName(device_name As String) As Integer
        Function GetEventRefByName(event_name As String) As Integer
        Function GetEventRefByNameAndGroup(event_name As String, event_group As String) As Integer
        Function GetEventTriggerTime(evref As Integer) As Date
        Function GetHSEdition() As Enums.editions
        Function GetHSPRef() As Object
        Function GetINISection(section As String, FileName As String) As String
        Function GetINISectionEx(section As String, FileName As String) As String()
        Function GetINISetting(section As String, key As String, default_val As String, Optional FileName As String = "") As String
        Function GetInstanceList() As String
        Function GetIPAddress() As String
        Function GetLastEvent() As String
        Function GetLastRemoteIP() As String
        Function GetLastVRCollection() As clsLastVR()
        Function GetLastWeekday(ForMonth As Date) As Date
        Function GetListenStatus(Optional host As String = "") As Boolean
        Function GetLog_Date(StartDate As Date, EndDate As Date) As LogEntry()
        Function GetLog_Date_ErrorCode(StartDate As Date, EndDate As Date, ErrorCode As Integer) As LogEntry()
        Function GetLog_Date_Priority(StartDate As Date, EndDate As Date, Priority_Start As Integer, Priority_End As Integer, Show_No_Priority As Boolean) As LogEntry()
        Function GetLog_Date_Text(StartDate As Date, EndDate As Date, mType As String, mEntry As String, mEntry_RegEx As Boolean) As LogEntry()
        Function GetLog_FullFilter(StartDate As Date, EndDate As Date, mType As String, mEntry As String, mEntry_RegEx As Boolean, Priority_Start As Integer, Priority_End As Integer, Show_No_Priority As Boolean, ErrorCode As Integer, ShowAllErrorCode As Boolean) As LogEntry()
        Function GetMuteStatus(Optional host As String = "") As Boolean
        Function GetNextVirtualCode() As String
        Function GetOSType() As eOSType
        Function GetOSVersion() As String
        Function GetPageFooter(Optional NoEndTags As Boolean = False) As String
        Function GetPageHeader(pageName As String, title As String, extra_meta As String, HSOnload As String, ExcludeNavLinks As Boolean, NoHeader As Boolean, Optional HeadContentOnly As Boolean = False, Optional BodyContentOnly As Boolean = False, Optional BodyOnLoadOnly As Boolean = False) As String
        Function GetPageHeaderRaw(pageName As String, title As String, extra_meta As String, HSOnload As String, ExcludeNavLinks As Boolean, NoHeader As Boolean, Optional HeadContentOnly As Boolean = False, Optional BodyContentOnly As Boolean = False, Optional BodyOnLoadOnly As Boolean = False) As String
        Function GetPauseStatus(Optional host As String = "") As Integer
        Function GetPluginsList() As String()
        Function GetPlugLinks() As String
        Function GetRemoteTimeout() As Integer
        Function GetScriptPath() As String
        Function GetSource() As String
        Function GetSpecialDay(DOW As DayOfWeek, inst As CD_DAY_IS_TYPE, ForMonth As Date, GetNext As Boolean) As Date
        Function GetURL(host_str As String, page As String, strip_tags As Boolean, port As Integer, Optional UTF8 As Boolean = False) As String
        Function GetURLEx(Host As String, WebPage As String, ElapsedTime As String, Optional Port As Integer = 80, Optional Strip_Tags As Boolean = False, Optional ByteArray As Boolean = False, Optional FileName As String = "") As Object
        Function GetURLIE(host As String, strip_tags As Boolean) As String
        Function GetURLImage(host_str As String, page As String, strip_tags As Boolean, port As Integer, Optional filename As String = "") As Object
        Function GetURLImageEx(host_str As String, page As String, ByVal filename As String, Optional port As Integer = 80) As String
        Function GetUsers() As String
        Function GetVar(Name As String) As Object
        Function GetVoiceName(Optional host As String = "") As String
        Function GetVolume(Optional host As String = "") As Integer
        Function HSMemoryUsed() As String
        Function HSModules() As Integer
        Function HSThreads() As Integer
        Function InstallScript(scr_name As String, param As Object) As String
        Function InterfaceVersion() As Integer
        Function IsApplicationRunning(ApplicationName As String) As Boolean
        Function IsLicensed() As Boolean
        Function IsOff(dvRef As Integer) As Boolean
        Function IsOffByName(dev_name As String) As Boolean
        Function IsON(dvRef As Integer) As Boolean
        Function IsOnByName(dev_name As String) As Boolean
        Function IsRegistered() As Boolean
        Function IsScriptRunning(scr As String) As Boolean
        Function IsSpeakerBusy(Optional host As String = "") As Boolean
        Function IsSpeakerConnected(Optional host As String = "", Optional instance As String = "") As Boolean
        Function IsSpecialDay(inDate As Date, DOW As DayOfWeek, inst As CD_DAY_IS_TYPE, ForMonth As Date) As Boolean
        Function IsWeekday(inDate As Date) As Boolean
        Function IsWeekend(inDate As Date) As Boolean
        Function LANIP() As String
        Function LastCallerInfo(line As Integer) As String
        Function LastVoiceMailInfo(Optional MessageInfo As Boolean = False) As String
        Function Launch(Name As String, params As String, direc As String, LaunchPri As Integer) As Integer
        Function LCID() As Integer
        Function ListenMode(host As String) As Integer
        Function LocalTimeZone() As Integer
        Function LogGet() As String
        Function MailDate(index As Integer) As String
        Function MailFrom(index As Integer) As String
        Function MailFromDisplay(index As Integer) As String
        Function MailMsgCount() As Integer
        Function MailSubject(index As Integer) As String
        Function MailText(index As Integer) As String
        Function MailTo(index As Integer) As String
        Function MailToDisplay(index As Integer) As String
        Function MailTrigger() As Integer
        Function MEDIAIsPlaying(Optional Host As String = "") As Boolean
        Function NewDevice(Name As String) As Integer
        Function NewDeviceRef(Name As String) As Integer
        Function NewEventEx(Name As String, Group As String, sType As String) As Integer
        Function NewEventGetRef(Name As String, Group As String, sType As String) As Integer
        Function OpenComPort(port As Integer, Config As String, mode As Integer, cb_script As String, cb_func As String) As String
        Function OpenComPortTerm(port As Integer, Config As String, mode As Integer, cb_script As String, cb_func As String, term As String) As String
        Function Ping(host As String, Optional timeout As Integer = 0) As Integer
        Function PluginFunction(plugname As String, pluginstance As String, func As String, parms() As Object) As Object
        Function PluginLicenseMode(IfaceName As String) As Enums.REGISTRATION_MODES
        Function PluginPropertyGet(plugname As String, pluginstance As String, func As String, parms() As Object) As Object
        Function RecurseFiles(SourceDir As String) As String
        Function RecurseFilesEx(SourceDir As String) As String()
        Function RegisterPage(pageName As String, PluginName As String, PluginInstance As String) As String
        Function RegisterStatusChangeCB(script As String, func As String) As Boolean
        Function ReplaceVariables(StrIn As String) As String
        Function RunScript(scr As String, Wait As Boolean, SingleInstance As Boolean) As Object
        Function RunScriptFunc(scr As String, func As String, param As Object, Wait As Boolean, SingleInstance As Boolean) As Object
        Function SaveVar(Name As String, obj As Object) As String
        Function ScriptsRunning() As String
        Function SendMessage(message As String, host As String, showballoon As Boolean) As Integer
        Function SetSpeakingSpeed(Speed As Integer, Optional Host As String = "") As Integer
        Function SetVoice(VoiceName As String, Optional Host As String = "") As Integer
        Function SystemUpTime() As String
        Function SystemUpTimeTS() As TimeSpan
        Function TimerValue(TimerName As String) As TimeSpan
        Function TriggerEvent(Name As String) As Integer
        Function TriggerEventAndWait(Name As String) As Integer
        Function TriggerEventByRef(evRef As Integer) As Boolean
        Function TriggerEventEx(line As Integer, Name As String, voice_command As String) As Integer
        Function UnZip(filename As String) As String
        Function UnZipDest(filename As String, destination As String) As String
        Function UnZipDestIgnore(filename As String, destination As String, IgnoreZipDirs As Boolean) As String
        Function UnZipEx(filename As String, destination As String, IgnoreZipDirs As Boolean, OverWrite As Boolean, password As String) As String
        Function URLAction(url As String, action As String, data As String, headers As String) As String
        Function ValidateScriptLicense(LicenseID As String, ProductID As String) As Integer
        Function ValidateScriptLicenseDisplay(LicenseID As String, ProductID As String, bDisplay As Boolean) As Integer
        Function Version() As String
        Function WANIP() As String
        Function WEBCheckUserRights(rights As Integer) As Boolean
        Function WEBLoggedInUser() As String
        Function WebServerPort() As Integer
        Function WebServerSSLPort() As Integer
        Function WEBValidateUser(username As String, password As String) As Boolean
        Function WeekDays(dtStart As Date, dtEnd As Date) As Integer
        Function WeekEndDays(dtStart As Date, dtEnd As Date) As Integer
        Function WeekNumber(inDate As Date) As Integer
        Function WeekNumberEx(inDate As Date, WeekMode As Integer) As Integer
        Function WeeksLeftInYear() As Integer
        Function WeeksLeftInYearEx(WeekMode As Integer) As Integer
        Function WriteHTMLImage(Image As System.Drawing.Image, Dest As String, OverWrite As Boolean) As Boolean
        Function WriteHTMLImageFile(ImageFile() As Byte, Dest As String, OverWrite As Boolean) As Boolean
        Function Zip(WhatToZip As String, zipFileName As String) As String
        Function ZipEx(WhatToZip As String, zipFileName As String, level As Integer, pass As String, RemoveBase As Boolean, Flatten As Boolean) As String
        Function ZipLevel(WhatToZip As String, zipFileName As String, level As Integer, pass As String) As String
        Function ZipPass(WhatToZip As String, zipFileName As String, pass As String) As String
    End Interface
End Namespace

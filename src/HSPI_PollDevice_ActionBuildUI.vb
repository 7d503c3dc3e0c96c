' The HSPI partial class answers the interface calls the HomeSeer host makes into this plug-in. It
' sends page GETs and POSTs to whichever page object claims the page name. It also reacts to host
' events, polls single devices, batches control requests by Z-Wave API, runs shutdown, and builds
' the HTML form for the plug-in's one Z-Wave event action. Host device references become
' clsZWaveDevice objects through DM.Device_Get, and the API or network object reached from that
' device does the real work: Check_Devices, Request_Node_Level or Exec_ZWave. ActionBuildUI
' rebuilds its whole form from the serialized action data the host passes in on each call, so
' selections survive only through that data.
Imports System.Text
Imports System.Threading
Imports HomeSeerAPI
Imports Scheduler


Partial Public Class HSPI
    Implements HomeSeerAPI.IPlugInAPI


#Region "Start-Up and Configuration Procedures"


#Region "Basic Pages"

    ''' <summary>
    ''' GenPage and PagePut return empty strings for any input; the pages handled in this class are
    ''' served through GetPagePlugin and PostBackProc instead.
    ''' </summary>
    Public Function GenPage(link As String) As String Implements IPlugInAPI.GenPage

        Return ""

    End Function
    Public Function PagePut(data As String) As String Implements IPlugInAPI.PagePut

        Return ""

    End Function


    ''' <summary>
    ''' Sends a GET to the first page object that is not Nothing and whose PageName equals pageName,
    ''' testing Config, Controller, ZWho, Scenes, Ass and Settings in that order. A request that
    ''' arrives before a page object exists falls through to the error text. The settings page is
    ''' built with BuildPage, which is given none of the user, rights or query string values.
    ''' </summary>
    Public Function GetPagePlugin(pageName As String, user As String, userRights As Integer, queryString As String) As String Implements IPlugInAPI.GetPagePlugin

        If Me.ConfigPage IsNot Nothing AndAlso pageName = ConfigPage.PageName Then
            Return ConfigPage.GetPagePlugin(pageName, user, userRights, queryString)
        ElseIf Me.ControllerPage IsNot Nothing AndAlso pageName = ControllerPage.PageName Then
            Return ControllerPage.GetPagePlugin(pageName, user, userRights, queryString)
        ElseIf Me.ZWhoPage IsNot Nothing AndAlso pageName = ZWhoPage.PageName Then
            Return ZWhoPage.GetPagePlugin(pageName, user, userRights, queryString)
        ElseIf Me.ScenesPage IsNot Nothing AndAlso pageName = ScenesPage.PageName Then
            Return ScenesPage.GetPagePlugin(pageName, user, userRights, queryString)
        ElseIf Me.AssPage IsNot Nothing AndAlso pageName = AssPage.PageName Then
            Return AssPage.GetPagePlugin(pageName, user, userRights, queryString)
        ElseIf Me.SettingsPage IsNot Nothing AndAlso pageName = SettingsPage.PageName Then
            Return SettingsPage.BuildPage()
        Else
            Return "Error, " & pageName & " (GET) is invalid for this plug-in, has not been initialized yet, or has terminated in an error."
        End If

    End Function
    ''' <summary>
    ''' Uses the same dispatch for POSTs, except that the Controller page is tested before Config;
    ''' the order matters only if two pages share a name. Any exception from a page handler is
    ''' caught and handed back as text, so it never reaches the host as an exception.
    ''' </summary>
    Public Function PostBackProc(pageName As String, data As String, user As String, userRights As Integer) As String Implements IPlugInAPI.PostBackProc


        Try
            If Me.ControllerPage IsNot Nothing AndAlso pageName = ControllerPage.PageName Then
                Return ControllerPage.postBackProc(pageName, data, user, userRights)
            ElseIf Me.ConfigPage IsNot Nothing AndAlso pageName = ConfigPage.PageName Then
                Return ConfigPage.postBackProc(pageName, data, user, userRights)
            ElseIf Me.ZWhoPage IsNot Nothing AndAlso pageName = ZWhoPage.PageName Then
                Return ZWhoPage.postBackProc(pageName, data, user, userRights)
            ElseIf Me.ScenesPage IsNot Nothing AndAlso pageName = ScenesPage.PageName Then
                Return ScenesPage.postBackProc(pageName, data, user, userRights)
            ElseIf Me.AssPage IsNot Nothing AndAlso pageName = AssPage.PageName Then
                Return AssPage.postBackProc(pageName, data, user, userRights)
            ElseIf Me.SettingsPage IsNot Nothing AndAlso pageName = SettingsPage.PageName Then
                Return SettingsPage.postBackProc(pageName, data, user, userRights)
            Else
                Return "Error, " & pageName & " (POST) is invalid for this plug-in, has not been initialized yet, or has terminated in an error."
            End If
        Catch ex As Exception
            Return "Exception in PostBackProc of Z-Wave:=" + ex.Message
        End Try


    End Function

#End Region


#End Region '"Start-Up and Configuration Procedures"


#Region "HS_Commands"

    ''' <summary>
    ''' Runs when the host raises an event; a parms value of Nothing ends it at once. Event type
    ''' 8192 reloads settings. For event type 32, parms is read by position: index 1 must be zero,
    ''' index 3 is the device reference, index 4 a type code and the optional index 5 the
    ''' modification text.
    ''' </summary>
    Public Sub HSEvent(ByVal EventType As Enums.HSEvent, ByVal parms() As Object) Implements IPlugInAPI.HSEvent

        If parms Is Nothing Then Exit Sub

        Dim iHSDevRef As Integer
        Dim sModification As String = ""
        Dim iType As Integer

        Dim DeviceToCheck As clsZWaveDevice = Nothing

        ' The event type is compared against raw numbers, so both branches depend on the host's
        ' numeric values for these event types.
        If EventType = 8192 Then

            GetSettings()

        ElseIf EventType = CType(32, Enums.HSEvent) Then
            If parms Is Nothing OrElse parms.Length < 5 Then Exit Sub
            Try
                ' A nonzero value in parms(1) ends processing, so only events carrying zero there
                ' reach the device check.
                If Convert.ToInt32(parms(1)) <> 0 Then Exit Sub

                ' A type code that cannot be converted becomes -1 and the event is still handled;
                ' iType is used only in the debug message.
                Try
                    iType = Convert.ToInt32(parms(4))
                Catch ex As Exception
                    iType = -1
                End Try

                ' Unlike the type code, a reference that cannot be converted throws here, and the
                ' outer Try ends the event with only a debug log entry.
                iHSDevRef = Convert.ToInt32(parms(3))
                If parms.Length > 5 Then
                    If Not IsNothing(parms(5)) Then
                        sModification = parms(5).ToString
                    End If
                End If

                ' References of 0 or below are not looked up.
                If iHSDevRef < 1 Then Exit Sub

                Try
                    DeviceToCheck = DM.Device_Get(iHSDevRef)
                Catch ex As Exception
                    DeviceToCheck = Nothing
                End Try
                ' Events for references that give no clsZWaveDevice, or a device without an API
                ' object, are ignored.
                If DeviceToCheck IsNot Nothing AndAlso DeviceToCheck.API() IsNot Nothing Then
                    If gDebugLog Then
                        LogDebug("HomeSeer reports a change for " & DeviceName(DeviceToCheck) & " of: " & sModification & " (Type=" & iType.ToString & ")")
                    End If

                    Try
                        Dim zNetwork As ZWaveAPI = DeviceToCheck.API()
                        ' Check_Devices is queued on a thread-pool thread so this event call
                        ' returns without waiting for it; the device's API object is passed as the
                        ' work item's state argument.
                        ThreadPool.QueueUserWorkItem(AddressOf zNetwork.Check_Devices, DeviceToCheck.API())
                    Catch ex As Exception
                        LogError("Failed to launch Check_Devices procedure from InitProc: " & ex.Message)
                    End Try

                    'no need to keep this list longer than necessary
                    Try
                        ' The reference is removed from HSDevState after the check is queued; any
                        ' exception from Remove is ignored.
                        HSDevState.Remove(iHSDevRef)
                    Catch ex As Exception
                    End Try
                End If

            Catch ex As Exception
                If gDebugLog Then LogDebug("Exception in HSEvent: " & ex.Message)
            End Try
        End If

    End Sub

#Region "Poll Device Procedures"
    ''' <summary>
    ''' Returns the shared gInterfaceStatus value as it stands; nothing is computed here.
    ''' </summary>
    Public Function InterfaceStatus() As IPlugInAPI.strInterfaceStatus Implements IPlugInAPI.InterfaceStatus

        Return gInterfaceStatus

    End Function
    ''' <summary>
    ''' The result starts as Error_Occured and is replaced at the first failing check, in this
    ''' order: no device, invalid node ID, no HSDV, an interface other than "Z-Wave", a Parent_Root
    ''' device, no network. Only when every check passes is the device's API asked for
    ''' Request_Node_Level.
    ''' </summary>
    Public Function PollDevice(dvref As Integer) As IPlugInAPI.PollResultInfo Implements IPlugInAPI.PollDevice
        Dim iRet As New IPlugInAPI.PollResultInfo

        iRet.Result = IPlugInAPI.enumPollResult.Error_Occured

        Dim DeviceToPoll As clsZWaveDevice = Nothing

        Try
            DeviceToPoll = DM.Device_Get(dvref)
        Catch ex As Exception
            DeviceToPoll = Nothing
        End Try

        If DeviceToPoll Is Nothing Then
            iRet.Result = IPlugInAPI.enumPollResult.Device_Not_Found
            Return iRet
        End If

        If InvalidNode(DeviceToPoll.Node_ID) Then
            iRet.Result = IPlugInAPI.enumPollResult.Device_Not_Found
            Return iRet
        End If

        If DeviceToPoll.HSDV Is Nothing Then
            iRet.Result = IPlugInAPI.enumPollResult.Device_Not_Found
            Return iRet
        End If

        If DeviceToPoll.HSDV.Interface(hs) <> "Z-Wave" Then
            iRet.Result = IPlugInAPI.enumPollResult.Calling_Wrong_Plugin
            Return iRet
        End If

        ' A root device gets Device_is_root back and is never polled.
        If DeviceToPoll.HSDV.Relationship(hs) = Enums.eRelationship.Parent_Root Then
            iRet.Result = IPlugInAPI.enumPollResult.Device_is_root
            Return iRet
        End If

        Dim zNetwork As clsZWNetwork_V3dot0 = Nothing

        Try
            ' The network is looked up by the device's raw home ID; a lookup that throws is
            ' treated the same as no network.
            zNetwork = DM.Network_Get(DeviceToPoll.HomeIDRaw)
        Catch ex As Exception
            zNetwork = Nothing
        End Try
        If zNetwork Is Nothing Then
            ' A missing network and an exception during the poll both return result value 3, cast
            ' into enumPollResult.
            iRet.Result = CType(3, IPlugInAPI.enumPollResult)
            Return iRet
        End If

        Try

            ' Request_Node_Level is called with both flags False, and its result replaces iRet
            ' entirely, so the Error_Occured default does not survive a normal return.
            iRet = DeviceToPoll.API().Request_Node_Level(DeviceToPoll, False, False)
            Return iRet

        Catch ex As Exception
            iRet.Result = CType(3, IPlugInAPI.enumPollResult)
            Return iRet
        End Try


    End Function

#End Region 'Poll Device

#Region "Disused Procedures"

    ''' <summary>
    ''' Reports that the plug-in raises no generic callbacks.
    ''' </summary>
    Public Function RaisesGenericCallbacks() As Boolean Implements IPlugInAPI.RaisesGenericCallbacks

        Return False

    End Function

    ''' <summary>
    ''' Ignores both arguments and returns a one-element array holding a new SearchReturn that has
    ''' no fields filled in.
    ''' </summary>
    Public Function Search(SearchString As String, RegEx As Boolean) As SearchReturn() Implements IPlugInAPI.Search

        Dim foundItems(0) As SearchReturn

        foundItems(0) = New SearchReturn
        Return foundItems

    End Function
    ''' <summary>
    ''' SpeakIn does nothing with its arguments.
    ''' </summary>
    Public Sub SpeakIn(device As Integer, txt As String, w As Boolean, host As String) Implements IPlugInAPI.SpeakIn


    End Sub
    ''' <summary>
    ''' Groups the incoming controls by the Unique key of each device's API object, so each API gets
    ''' one Exec_ZWave call carrying all of its controls. Controls that are Nothing, whose device is
    ''' not found, or whose device has no API are dropped. Example: refs 10 and 11 on API "A" and
    ''' ref 12 on API "B" give two calls, [10, 11] to A and [12] to B, each list keeping the input
    ''' order.
    ''' </summary>
    Public Sub SetIOMulti(colSend As List(Of CAPI.CAPIControl)) Implements IPlugInAPI.SetIOMulti

        If colSend Is Nothing Then Exit Sub
        If colSend.Count < 1 Then Exit Sub

        Dim DeviceInfo As clsZWaveDevice = Nothing
        Dim SortedDevices As New SortedList
        Dim ThisExec As SetIOMultiExec = Nothing
        Dim ControlPair As CAPI.CAPIControl

        For Each ControlPair In colSend  'First we have to organize our commands into their own controller commands

            If ControlPair Is Nothing Then Continue For

            Try
                DeviceInfo = DM.Device_Get(ControlPair.Ref)
            Catch ex As Exception
                DeviceInfo = Nothing
            End Try
            If DeviceInfo Is Nothing Then Continue For

            If DeviceInfo.API Is Nothing Then Continue For

            ' An existing group for this API is reused; otherwise a new SetIOMultiExec is started
            ' holding this device's API.
            If SortedDevices.ContainsKey(DeviceInfo.API.Unique) Then
                ThisExec = SortedDevices.Item(DeviceInfo.API.Unique)
            Else
                ThisExec = New SetIOMultiExec
                ThisExec.col = New List(Of CAPI.CAPIControl)
                ThisExec.API = DeviceInfo.API
            End If

            Try
                ThisExec.col.Add(ControlPair)
            Catch ex As Exception
            End Try

            ' The group is written back under its key on every pass, and added to the list the
            ' first time that key is seen.
            If SortedDevices.ContainsKey(DeviceInfo.API.Unique) Then
                SortedDevices.Item(DeviceInfo.API.Unique) = ThisExec
            Else
                SortedDevices.Add(DeviceInfo.API.Unique, ThisExec)
            End If

        Next

        If SortedDevices IsNot Nothing AndAlso SortedDevices.Count > 0 Then

            ' SortedList enumerates by sorted key, so the APIs run in the order of their Unique
            ' values, not the order in which their devices first appeared.
            For i As Integer = 0 To SortedDevices.Count - 1

                ThisExec = SortedDevices.GetByIndex(i)
                If ThisExec.col Is Nothing Then Continue For
                If ThisExec.col.Count < 1 Then Continue For

                ' The Exec_ZWave calls run one after another on the calling thread, each finishing
                ' before the next begins.
                ThisExec.API.Exec_ZWave(ThisExec.col)

            Next
        End If

    End Sub


    ''' <summary>
    ''' bShutDown_ShutdownIO is set before anything else. The configuration save and
    ''' ShutDownAllInterfaces(True) each have their own Try, so a failed save does not stop the
    ''' interfaces from being shut down.
    ''' </summary>
    Public Sub ShutdownIO() Implements IPlugInAPI.ShutdownIO
        bShutDown_ShutdownIO = True

        Try
            SaveConfigDBReal(0)
        Catch ex As Exception
        End Try

        Try
            ShutDownAllInterfaces(True)
        Catch ex As Exception

        End Try

    End Sub
#End Region 'Not Needed

#Region "Configuration Capability"

    ''' <summary>
    ''' Reports device configuration as supported, but SupportsConfigDeviceAll and SupportsAddDevice
    ''' below both return False.
    ''' </summary>
    Public Function SupportsConfigDevice() As Boolean Implements IPlugInAPI.SupportsConfigDevice

        Return True

    End Function

    Public Function SupportsConfigDeviceAll() As Boolean Implements IPlugInAPI.SupportsConfigDeviceAll

        Return False

    End Function

#End Region 'Configuration Capability

#Region "Add Device Capability"

    Public Function SupportsAddDevice() As Boolean Implements IPlugInAPI.SupportsAddDevice

        Return False

    End Function

#End Region 'Add Device Capability

#End Region 'HS_Commands


#Region "Z-Wave Event Action"

    ''' <summary>
    ''' Reports a single action type, whose form ActionBuildUI renders.
    ''' </summary>
    Public Function ActionCount() As Integer Implements IPlugInAPI.ActionCount
        Return 1
    End Function
    ''' <summary>
    ''' Stores and returns mvarActionAdvanced; nothing in this class acts on the value.
    ''' </summary>
    Public Property ActionAdvancedMode As Boolean Implements IPlugInAPI.ActionAdvancedMode
        Set(value As Boolean)
            mvarActionAdvanced = value
        End Set
        Get
            Return mvarActionAdvanced
        End Get
    End Property


    ''' <summary>
    ''' Builds the HTML form for one action instance. sUnique is appended to every control ID so
    ''' several copies of the form can share a page. The saved state is deserialized from
    ''' ActInfo.DataIn into an EvACT_ZWAVE; missing, short or unreadable data gives a fresh object
    ''' for evRef. A network is then chosen, the action types that network supports are listed, and
    ''' the controls for the saved subtype are appended.
    ''' </summary>
    Public Function ActionBuildUI(ByVal sUnique As String, ActInfo As IPlugInAPI.strTrigActInfo) As String Implements IPlugInAPI.ActionBuildUI

        Dim stb As New StringBuilder
        Dim DeviceToCheck As clsZWaveDevice = Nothing
        Dim zNetwork As clsZWNetwork_V3dot0 = Nothing
        Dim NewNetwork As clsZWNetwork_V3dot0 = Nothing
        Dim NetworkSelected As Boolean = False

        ' Update_Booleans is called before any of the network's b-prefixed capability flags are
        ' read further down.
        Update_Booleans()

        Dim ZEvent As EvACT_ZWAVE = Nothing

        ' DataIn of 10 characters or fewer is treated as having no saved state.
        If ActInfo.DataIn IsNot Nothing AndAlso ActInfo.DataIn.Length > 10 Then
            Try
                ZEvent = New EvACT_ZWAVE(ActInfo.evRef)
                If DeSerializeObject(ActInfo.DataIn, ZEvent, "[ActionBUI]", False) = False Then
                    ZEvent = Nothing
                End If
            Catch ex As Exception
                ZEvent = Nothing
            End Try
        End If

        If ZEvent Is Nothing Then
            ZEvent = New EvACT_ZWAVE(ActInfo.evRef)
        End If
        ' SubTANumber is set from the saved subtype, and the blocks further down test SubTANumber,
        ' so they follow the deserialized action rather than the value the host passed in.
        ActInfo.SubTANumber = ZEvent.ZA_subtype

        If DM.Network_Count < 1 Then
            Return "There are no Z-Wave networks to work with."
        End If

        ' A home ID that is not exactly 4 bytes counts as unset. With exactly one network, that
        ' network's ID is filled in; with several networks the ID stays unset until the user picks
        ' one.
        If ZEvent.ZA_HomeIDRaw Is Nothing OrElse ZEvent.ZA_HomeIDRaw.Length <> 4 Then
            If DM.Network_Count = 1 Then
                Try
                    NewNetwork = DM.Network_Get_One()
                Catch ex As Exception
                    NewNetwork = Nothing
                End Try
                If NewNetwork Is Nothing Then
                    Return "There is one Z-Wave network in the system but it is currently not in a valid state.  Cannot continue."
                End If
                ZEvent.ZA_HomeIDRaw = NewNetwork.HomeIDRaw
            End If
        End If

        ' Only a 4-byte home ID is looked up; a failed lookup leaves zNetwork as Nothing, which
        ' later brings up the "Choose A Network" prompt.
        If ZEvent.ZA_HomeIDRaw IsNot Nothing AndAlso ZEvent.ZA_HomeIDRaw.Length = 4 Then
            Try
                zNetwork = DM.Network_Get(ZEvent.ZA_HomeIDRaw)
            Catch ex As Exception
                zNetwork = Nothing
            End Try
        End If

        If DM.Network_Count < 1 Then
            Return "There are no valid Z-Wave networks currently in the system.  Cannot continue."
        End If

        'Now find out how many networks there are    
        Dim iNetworks As Integer = 0
        Dim FirstValid As clsZWNetwork_V3dot0 = Nothing

        ' The drop list starts with a blank entry. Each network that is not Nothing adds "HomeID
        ' (friendly name)" with HomeID as its value, marked selected when it matches the saved
        ' network.
        Dim jqNetworks As New clsJQuery.jqDropList("Network" & sUnique, "Events", True)

        jqNetworks.AddItem(" ", "", True)

        Dim TheseNetworks() As clsZWNetwork_V3dot0 = Nothing

        TheseNetworks = DM.Network_Get_All

        If TheseNetworks IsNot Nothing AndAlso TheseNetworks.Count > 0 Then

            For Each NewNetwork In TheseNetworks

                NetworkSelected = False

                If NewNetwork Is Nothing Then Continue For

                If zNetwork IsNot Nothing AndAlso zNetwork.HomeID = NewNetwork.HomeID Then
                    NetworkSelected = True
                End If

                iNetworks += 1

                If FirstValid Is Nothing Then FirstValid = NewNetwork

                jqNetworks.AddItem(NewNetwork.HomeID & " (" & DM.GetFriendly(NewNetwork.HomeID) & ")", NewNetwork.HomeID, NetworkSelected)

            Next

        Else
            Return "There are no valid Z-Wave networks currently in the system.  Cannot continue."
        End If

        ' With fewer than two valid networks the drop list is not shown. The first network's
        ' HomeID goes into a hidden field with the same ID, so postbacks still carry it, and that
        ' network becomes the action's network. Example: an array holding one network and one
        ' Nothing entry gives iNetworks = 1, which takes the hidden-field path.
        If iNetworks < 2 AndAlso FirstValid IsNot Nothing Then
            stb.Append(AddHidden("Network" & sUnique, FirstValid.HomeID))
            zNetwork = FirstValid
            ZEvent.ZA_HomeIDRaw = zNetwork.HomeIDRaw
        Else
            If zNetwork Is Nothing Then
                stb.Append("Choose A Network: " & jqNetworks.Build & "<br>" & vbCrLf & vbCrLf)
            Else
                stb.Append("Network: " & jqNetworks.Build & "<br>" & vbCrLf & vbCrLf)
            End If
        End If

        ' With no network chosen, only the network chooser is returned; the action types appear
        ' once a network is set.
        If zNetwork Is Nothing Then Return stb.ToString

        Dim jqActionType As New clsJQuery.jqDropList("ZWAType" & sUnique, "Events", True)
        Dim CountValid As Boolean = False

        Try

            jqActionType.AddItem("(Choose A Z-Wave Action)", "-1", True)

            ' Every ZWave_EventAction_Type value is tested, and a type is skipped when its
            ' capability flag on the chosen network is False. Types not named in the Select, the
            ' three polling types and value 13 are always offered. Each entry's value is the
            ' enum's integer, and the entry equal to the saved subtype is marked selected.
            For Each ZWActionValue As ZW_ConstantsEnums.ZWave_EventAction_Type In [Enum].GetValues(GetType(ZW_ConstantsEnums.ZWave_EventAction_Type))
                Select Case ZWActionValue
                    Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Set_Configuration
                        If zNetwork.bConfigSet = False Then Continue For
                    Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Send_Infrared
                        If zNetwork.bSimpleAV = False Then Continue For
                    Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_All_On,
                      ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_All_Off
                        If zNetwork.bSwitchAll = False Then Continue For
                    Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Protection
                        If zNetwork.bProtection = False Then Continue For
                    Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Reset_Meter,
                      ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Set_Meter_Rate
                        If zNetwork.bMeter = False Then Continue For
                    Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Scene_On,
                      ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Scene_Off
                        If zNetwork.bScene = False Then Continue For
                    Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Set_User_Code,
                       ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Remove_User_Code
                        If zNetwork.bUserCodes = False Then Continue For
                    Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_PollNode,
                         ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Suspend_Polling,
                         ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Resume_Polling
                        'no data needed
                    Case 13
                    Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_LED_On, ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_LED_Off
                        If zNetwork.bIndicator = False Then
                            Continue For
                        End If
                    Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Panic_Mode_On, ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Panic_Mode_Off
                        If zNetwork.bCooperPanic = False Then
                            Continue For
                        End If
                End Select
                CountValid = True

                jqActionType.AddItem(ZW_Action_String(ZWActionValue), System.Convert.ToInt32(ZWActionValue).ToString, ZEvent.ZA_subtype = ZWActionValue)

            Next

            ' If every type was filtered out, this error text is returned in place of everything
            ' built so far, including the network field.
            If CountValid = False Then
                Return Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "There are no Z-Wave devices in the system that can work with any of the Z-Wave Action Commands.</font>"
            End If

            stb.Append(jqActionType.Build() & AddNBSP(4))

            ' Turn On/Off, Protection and Panic Mode On/Off get LocationDrops built from the saved
            ' Location1 and Location2.
            Select Case ZEvent.ZA_subtype
                Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Turn_On,
                     ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Turn_Off
                    stb.Append(LocationDrops(sUnique, ZEvent.Location1, ZEvent.Location2))
                Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Protection
                    stb.Append(LocationDrops(sUnique, ZEvent.Location1, ZEvent.Location2))
                Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Panic_Mode_On, ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Panic_Mode_Off
                    stb.Append(LocationDrops(sUnique, ZEvent.Location1, ZEvent.Location2))
            End Select

            ' ZA_int holds the saved protection mode, 1 to 3, and the matching entry is marked
            ' selected; the leading blank entry has the value "-1".
            If ActInfo.SubTANumber = ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Protection Then
                Dim ProtectionMode As New clsJQuery.jqDropList("ProtectionMode" & sUnique, "Events", True)
                ProtectionMode.AddItem(" ", "-1", True)
                ProtectionMode.AddItem("Protection Off", "1", ZEvent.ZA_int = 1)
                ProtectionMode.AddItem("Sequence Mode", "2", ZEvent.ZA_int = 2)
                ProtectionMode.AddItem("No Local Operation", "3", ZEvent.ZA_int = 3)
                stb.Append("Mode:" & ProtectionMode.Build)
            End If

            If ActInfo.SubTANumber = ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Scene_On Or ActInfo.SubTANumber = ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Scene_Off Then 'Scene
                stb.Append(SceneList(sUnique, zNetwork, ZEvent))
            End If

            If ActInfo.SubTANumber = ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_PollNode Then
                stb.Append(PollNodeList(sUnique, zNetwork, ZEvent))
            End If

            If ActInfo.SubTANumber = ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Suspend_Polling Then 'suspend polling 
                ' The radio button values are the strings "True" and "False", and the checked item
                ' is chosen by its label text according to ZA_SuspendPollClear.
                Dim jqSuspendClear As New clsJQuery.jqRadioButton("SuspendPollClear" & sUnique, "Events", True)
                jqSuspendClear.toolTip = "Choose the clear option desired.  You may choose to have all device polls which are already queued in the poll queue to still be processed, or to clear that queue resulting in an immediate cease to polling."
                jqSuspendClear.buttonset = True
                jqSuspendClear.values.Add("Clear Poll Queue", "True")
                jqSuspendClear.values.Add("Do Not Clear Poll Queue", "False")
                If ZEvent.ZA_SuspendPollClear = True Then
                    jqSuspendClear.checked = "Clear Poll Queue"
                Else
                    jqSuspendClear.checked = "Do Not Clear Poll Queue"
                End If
                stb.Append(jqSuspendClear.Build & vbCrLf)
            End If

            If ActInfo.SubTANumber = ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Send_Infrared Then
                stb.Append(Act_SimpleAVCommand(DeviceToCheck, zNetwork, ZEvent, sUnique) & vbCrLf)
            End If

            If ActInfo.SubTANumber = ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Set_Configuration Then
                stb.Append(Act_ConfigurationSetting(DeviceToCheck, zNetwork, ZEvent, sUnique) & vbCrLf)
            End If

            If ActInfo.SubTANumber = ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_LED_On Or ActInfo.SubTANumber = ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_LED_Off Then
                stb.Append(IndicatorList(sUnique, zNetwork, ZEvent))
            End If

            If ActInfo.SubTANumber = ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Set_User_Code Or ActInfo.SubTANumber = ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Remove_User_Code Then
                stb.Append(UserCodeList(sUnique, zNetwork, ZEvent))
            End If

            ' Reset Meter shows only the meter list. Set Meter Rate adds a numeric text box filled
            ' in with the saved ZA_Meter_Rate.
            If ActInfo.SubTANumber = ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Reset_Meter Then
                stb.Append(MeterList(sUnique, zNetwork, ZEvent))
            End If

            If ActInfo.SubTANumber = ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Set_Meter_Rate Then 'set meter rate
                stb.Append(MeterList(sUnique, zNetwork, ZEvent))
                Dim MeterRate As New clsJQuery.jqTextBox("MeterRate" & sUnique, "number", ZEvent.ZA_Meter_Rate.ToString, "Events", 6, True)

                stb.Append(AddNBSP(4) & "Meter Rate:" & MeterRate.Build)
            End If

        Catch ex As Exception
            ' The exception is logged, and its message is appended after whatever HTML was already
            ' built, so the user sees the partial form followed by the error text.
            LogError("Exception in Z-Wave Action/Build UI: " & ex.Message)
            stb.Append("Exception in Z-Wave Action/Build UI: " & ex.Message)
        End Try

        Return stb.ToString
    End Function


#End Region


End Class

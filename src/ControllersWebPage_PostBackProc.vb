' Handles posts from the Z-Wave controllers page: per-network options, network removal, and
' adding, editing, deleting, initializing, taking offline or making main the interfaces in the
' shared HSPI.gInterfaceSettings list. A post with action=updatetime is a refresh that only runs
' pending initializations and re-renders boxes that asked for it. Other posts are read in two
' passes: the first handles network options and finds the one interface the post targets, the
' second collects that interface's button and field values. Screen changes are queued in
' divToUpdate, pageCommands and propertySet, and every add to or remove from the shared list
' happens under a SyncLock on its SyncRoot.
Option Explicit On

Imports HomeSeerAPI
Imports Scheduler
Imports System.Web
Imports Scheduler.PageBuilderAndMenu

Partial Public Class ControllersWebPage
    Inherits clsPageBuilder

    Public Overrides Function postBackProc(page As String, data As String, user As String, userRights As Integer) As String
        ' Rights are a bit mask: when the bit with value 1 or the bit with value 8 is set, nothing
        ' is processed and an empty string is returned. Otherwise the result is the base class's
        ' postBackProc for the same arguments, returned either from the refresh branch or at the
        ' end.
        If ((userRights And 1) Or (userRights And 8)) <> 0 Then Return ""
        'post back values are coming back form the client
        'use parseQueryString() to turn into name value pairs
        Dim parts As System.Collections.Specialized.NameValueCollection = Nothing
        Dim parts_Key, parts_Value As String
        parts_Key = ""
        parts_Value = ""
        Dim devAddrInput As Interface_INI_Data = Nothing
        'you can get all the values by looping through the parts list
        parts = System.Web.HttpUtility.ParseQueryString(data)

        ' The list is created when missing, so the loops below can read Count and SyncRoot without
        ' their own null check.
        If HSPI.gInterfaceSettings Is Nothing Then
            HSPI.Reset_gInterfaceSettings()
        End If

        ' Runs for every post that passes the rights check, before any of the handling below,
        ' refresh posts included.
        postBackProcManage(data, user, userRights)

        ' Refresh branch: walks the interfaces by index, skipping empty slots, handles two kinds
        ' of pending work, then returns early, so none of the key parsing below runs on a refresh
        ' post.
        If parts("action") = "updatetime" Then
            'This is not a Disable button push, just a refresh post

            If HSPI.gInterfaceSettings.Count > 0 Then
                For I As Integer = 0 To HSPI.gInterfaceSettings.Count - 1
                    devAddrInput = CType(HSPI.gInterfaceSettings.GetByIndex(I), Interface_INI_Data)
                    If devAddrInput Is Nothing Then Continue For
                    ' An interface whose InitAction is EXECUTE is initialized here; the edit path
                    ' below sets START when Init is pressed. InitSingleInterface is given the
                    ' interface's Unique and True, and a non-empty Result is treated as a failure.
                    If devAddrInput.InitAction = ZW_ConstantsEnums.InitActionMode.EXECUTE Then
                        Dim inite As Util.InterfaceInitFailure = Util.InitSingleInterface(devAddrInput.Unique, True)
                        Try
                            ' InitAction goes back to IDLE whatever the outcome, so the next
                            ' refresh does not initialize the interface again; the lookup is by
                            ' Unique, and any error from it is swallowed.
                            HSPI.gInterfaceSettings.Item(devAddrInput.Unique).InitAction = ZW_ConstantsEnums.InitActionMode.IDLE
                        Catch ex As Exception
                        End Try
                        ' The entry is read again at the same index, so the code below uses
                        ' whatever object sits there after the init call rather than the reference
                        ' taken before it.
                        devAddrInput = CType(HSPI.gInterfaceSettings.GetByIndex(I), Interface_INI_Data)
                        If Not String.IsNullOrEmpty(inite.Result) Then
                            'something broke
                            divToUpdate.Add("zwave_errormessage", "Interface init failed: " & inite.Result)
                            ' On failure the message is shown and logged and the API is shut down;
                            ' an exception from the shutdown is swallowed, so the loop goes on
                            ' with the next interface.
                            LogError("The Interface failed the initialization: " & inite.Result, Nothing, "")
                            Try
                                devAddrInput.API.ShutDown_ZWaveAPI()
                            Catch ex As Exception

                            End Try
                        Else
                            divToUpdate.Add("zwave_errormessage", "")
                            ' On success the error area is cleared and the settings are saved; the
                            ' network is written to the database only when the API reports a valid
                            ' home ID and has a network object, and any exception there is
                            ' swallowed.
                            SaveSettings(False)
                            Try
                                If devAddrInput IsNot Nothing AndAlso devAddrInput.API IsNot Nothing Then
                                    If devAddrInput.API.ValidHomeID AndAlso devAddrInput.API.MyNetwork() IsNot Nothing Then
                                        DoDBConfigItem(Util.DBDoWhat.SaveZWNetwork, devAddrInput.API.MyNetwork, 0)
                                    End If
                                End If
                            Catch ex As Exception

                            End Try
                        End If
                        ' After success or failure alike, the networks list and this interface's
                        ' box are re-rendered, with the box forced open. The div id is IFDIV_ plus
                        ' the trimmed, upper-cased Unique, the same form used as the key in the
                        ' interface list.
                        divToUpdate.Add("networks_div", GetConfiguredNetworks())
                        divToUpdate.Add("IFDIV_" & devAddrInput.Unique.Trim.ToUpper, ZWAPIBox(devAddrInput, SliderState.Open, SliderState.Whatever))
                        'user is wanting to re-initialize the interface
                    ElseIf devAddrInput.NeedToRefreshView Then
                        ' The flag is cleared before rendering, so the box is sent only once,
                        ' reopened in the slider state it last had.
                        devAddrInput.NeedToRefreshView = False
                        divToUpdate.Add("IFDIV_" & devAddrInput.Unique.Trim.ToUpper, ZWAPIBox(devAddrInput, devAddrInput.LastSliderState, SliderState.Whatever))
                    End If

                Next
            End If

            Return MyBase.postBackProc(page, data, user, userRights)
        End If


        ' Accumulators for the two passes: sUnique is the Unique of the interface the post
        ' targets, sMarkForMain says an interface action or field was seen, eb is the button
        ' pressed, sMains holds interfaces ticked as main, and interfaceIdlist holds home IDs
        ' confirmed for removal. The other strings and numbers hold posted field values, where
        ' empty and zero mean not posted.
        Dim sIFace As clsZW_IFace = Nothing
        Dim sComPort As String = ""
        Dim sNewName As String = ""
        Dim sIPAddress As String = ""
        Dim sIPAddressZNET As String = ""
        Dim sIPPort As Integer = 0
        Dim sMains As New SortedList
        Dim sUnique As String = ""
        Dim sMarkForMain As Boolean = False
        Dim eb As eButton = eButton.Nuttin
        Dim sNetID As String = ""
        Dim interfaceIdlist As New List(Of String)

        ' NetRemoveConfirmed keeps its value between posts; it is forced to a string here because
        ' Contains, Replace and concatenation below need one.
        If NetRemoveConfirmed Is Nothing Then NetRemoveConfirmed = ""

        ' First pass: network-level keys are handled completely, and the first key that names an
        ' interface is recorded. ParseQueryString keeps keys in the order they were posted, so
        ' that order decides which key is first.
        For I As Integer = 0 To parts.Count - 1

            'id would be of the interface to connect with the action
            'action would be what to do.  eg INIT_interfaceuniquicode or DELETE_interfaceuniquicode 
            'or NEWNAME_tbject for new name
            'Make sure to catch the name of the interface whatever it is

            parts_Key = parts.GetKey(I)
            parts_Value = parts(parts_Key).Trim

            If parts_Key Is Nothing Then Continue For
            If String.IsNullOrEmpty(parts_Key.Trim) Then Continue For
            If parts_Key = "action" And parts_Value = "updatetime" Then
                'This is not a Disable button push, just a refresh post
            Else
            End If


            ' Removing a network takes two posts. The first DeleteNet_ for a home ID appends a
            ' comma and the ID to NetRemoveConfirmed; a second one for the same ID queues it in
            ' interfaceIdlist. Example: starting empty, the first click on 0A1B2C3D gives
            ' ",0A1B2C3D" and the second queues 0A1B2C3D. Keys whose ID is not 8 characters long
            ' are ignored.
            If parts_Key.StartsWith("DeleteNet_") Then
                sNetID = parts_Key.Substring(10).Trim
                If sNetID.Length = 8 Then
                    If NetRemoveConfirmed.Contains(sNetID) Then
                        interfaceIdlist.Add(sNetID)
                    Else
                        NetRemoveConfirmed &= "," & sNetID
                    End If
                    NetworkSlider = SliderState.Open
                    divToUpdate.Add("networks_div", GetConfiguredNetworks())
                End If
            ElseIf parts_Key.StartsWith("CancelNet_") Then
                sNetID = parts_Key.Substring(10).Trim
                If sNetID.Length = 8 Then
                    ' Cancel deletes the ID text but leaves its comma, so ",0A1B2C3D" becomes ",";
                    ' the network list is re-rendered open.
                    NetRemoveConfirmed = NetRemoveConfirmed.Replace(sNetID, "")
                    NetworkSlider = SliderState.Open
                    divToUpdate.Add("networks_div", GetConfiguredNetworks())
                End If
            ElseIf parts_Key = "NetSlider" Then
                ' tab_open and tab_close set the stored slider state; any other value leaves it as
                ' it was.
                If parts_Value = "tab_open" Then
                    NetworkSlider = SliderState.Open
                ElseIf parts_Value = "tab_close" Then
                    NetworkSlider = SliderState.Closed
                End If
            End If

            Dim theNet As clsZWNetwork_V3dot0
            ' Per-network checkbox options share one pattern: the key is a prefix plus an
            ' 8-character home ID, the value is "checked" or "unchecked" in any case, and the INI
            ' file and options div change only when the flag really changes. Example:
            ' LogZWPoll_0A1B2C3D=Checked turns the flag on if it was off, writes
            ' LogZWPollErrors=True under section Net_ plus the home ID and re-renders NetOptions_
            ' plus the home ID. Any other value, or a home ID with no network, does nothing.
            If parts_Key.StartsWith("LogZWPoll_") Then
                ' Substring takes exactly the 8 characters after the 10-character prefix, so the
                ' key must be at least 18 characters long for the call to succeed.
                sNetID = parts_Key.Substring(10, 8)
                If sNetID Is Nothing Then sNetID = ""
                sNetID = sNetID.Trim()
                If String.IsNullOrEmpty(sNetID.Trim) = False Then
                    If sNetID.Length = 8 Then
                        'parts_Value (checkbox value) should be "checked" or "unchecked
                        theNet = Nothing
                        theNet = DM.Network_Get_30(sNetID)
                        If theNet IsNot Nothing Then
                            If parts_Value.Trim.ToLower = "checked" Then
                                If theNet.gLogZWPollErrors = False Then
                                    theNet.gLogZWPollErrors = True
                                    SaveINISetting("Net_" & theNet.HomeID, "LogZWPollErrors", theNet.gLogZWPollErrors.ToString, "")
                                    divToUpdate.Add("NetOptions_" & theNet.HomeID, GetOptionsDiv(theNet))
                                End If
                            ElseIf parts_Value.Trim.ToLower = "unchecked" Then
                                If theNet.gLogZWPollErrors = True Then
                                    theNet.gLogZWPollErrors = False
                                    SaveINISetting("Net_" & theNet.HomeID, "LogZWPollErrors", theNet.gLogZWPollErrors.ToString, "")
                                    divToUpdate.Add("NetOptions_" & theNet.HomeID, GetOptionsDiv(theNet))
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            ' Same pattern for AlwaysAllowNonSceneDevices; the home ID follows the 14-character
            ' prefix.
            If parts_Key.StartsWith("AllowNonScene_") Then
                sNetID = parts_Key.Substring(14, 8)
                If sNetID Is Nothing Then sNetID = ""
                sNetID = sNetID.Trim()
                If String.IsNullOrEmpty(sNetID.Trim) = False Then
                    If sNetID.Length = 8 Then
                        'parts_Value (checkbox value) should be "checked" or "unchecked
                        theNet = Nothing
                        theNet = DM.Network_Get_30(sNetID)
                        If theNet IsNot Nothing Then
                            If parts_Value.Trim.ToLower = "checked" Then
                                If theNet.AlwaysAllowNonSceneDevices = False Then
                                    theNet.AlwaysAllowNonSceneDevices = True
                                    SaveINISetting("Net_" & theNet.HomeID, "AlwaysAllowNonSceneDevices", theNet.AlwaysAllowNonSceneDevices.ToString, "")
                                    divToUpdate.Add("NetOptions_" & theNet.HomeID, GetOptionsDiv(theNet))
                                End If
                            ElseIf parts_Value.Trim.ToLower = "unchecked" Then
                                If theNet.AlwaysAllowNonSceneDevices = True Then
                                    theNet.AlwaysAllowNonSceneDevices = False
                                    SaveINISetting("Net_" & theNet.HomeID, "AlwaysAllowNonSceneDevices", theNet.AlwaysAllowNonSceneDevices.ToString, "")
                                    divToUpdate.Add("NetOptions_" & theNet.HomeID, GetOptionsDiv(theNet))
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            ' The poll failure count comes from Convert.ToInt16. Text it rejects, such as "abc" or
            ' "40000", becomes -1, and anything below 0 is ignored, so only 0 through 32767 is
            ' stored. Example: "12" is saved and re-rendered only if the current count is not
            ' already 12.
            If parts_Key.StartsWith("PollFailures_") Then
                sNetID = parts_Key.Substring(13, 8)
                If sNetID Is Nothing Then sNetID = ""
                sNetID = sNetID.Trim()
                If String.IsNullOrEmpty(sNetID.Trim) = False Then
                    If sNetID.Length = 8 Then
                        theNet = Nothing
                        theNet = DM.Network_Get_30(sNetID)
                        If theNet IsNot Nothing Then
                            Dim tmpNew As Short = -1
                            Try
                                tmpNew = Convert.ToInt16(parts_Value)
                            Catch ex As Exception
                                tmpNew = -1
                            End Try
                            If tmpNew > -1 Then
                                If tmpNew <> theNet.gZwavePollFailures Then
                                    theNet.gZwavePollFailures = tmpNew
                                    SaveINISetting("Net_" & theNet.HomeID, "gZwavePollFailures", theNet.gZwavePollFailures.ToString, "")
                                    divToUpdate.Add("NetOptions_" & theNet.HomeID, GetOptionsDiv(theNet))
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            Dim theNetNoHS As clsZWNetwork_V3dot0

            ' Same checkbox pattern for gNoHSZWave, stored under INI key NoHSZWave; it uses its
            ' own variable but works like the options above.
            If parts_Key.StartsWith("NoHSZWave_") Then
                sNetID = parts_Key.Substring(10, 8)
                If sNetID Is Nothing Then sNetID = ""
                sNetID = sNetID.Trim()
                If String.IsNullOrEmpty(sNetID.Trim) = False Then
                    If sNetID.Length = 8 Then
                        'parts_Value (checkbox value) should be "checked" or "unchecked
                        theNetNoHS = Nothing
                        theNetNoHS = DM.Network_Get_30(sNetID)
                        If theNetNoHS IsNot Nothing Then
                            If parts_Value.Trim.ToLower = "checked" Then
                                If theNetNoHS.gNoHSZWave = False Then
                                    theNetNoHS.gNoHSZWave = True
                                    SaveINISetting("Net_" & theNetNoHS.HomeID, "NoHSZWave", theNetNoHS.gNoHSZWave.ToString, "")
                                    divToUpdate.Add("NetOptions_" & theNetNoHS.HomeID, GetOptionsDiv(theNetNoHS))
                                End If
                            ElseIf parts_Value.Trim.ToLower = "unchecked" Then
                                If theNetNoHS.gNoHSZWave = True Then
                                    theNetNoHS.gNoHSZWave = False
                                    SaveINISetting("Net_" & theNetNoHS.HomeID, "NoHSZWave", theNetNoHS.gNoHSZWave.ToString, "")
                                    divToUpdate.Add("NetOptions_" & theNetNoHS.HomeID, GetOptionsDiv(theNetNoHS))
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            ' "ZHealth_" does not match keys beginning "ZHealthQuiet_", "ZHealthStart_" or
            ' "ZHealthStop_", because their eighth character is a letter rather than an
            ' underscore, so each option reaches only its own branch.
            If parts_Key.StartsWith("ZHealth_") Then
                sNetID = parts_Key.Substring(8, 8)
                If sNetID Is Nothing Then sNetID = ""
                sNetID = sNetID.Trim()
                If String.IsNullOrEmpty(sNetID.Trim) = False Then
                    If sNetID.Length = 8 Then
                        'parts_Value (checkbox value) should be "checked" or "unchecked
                        Dim theNetZH As clsZWNetwork_V3dot0 = Nothing
                        theNetZH = DM.Network_Get_30(sNetID)
                        If theNetZH IsNot Nothing Then
                            If parts_Value.Trim.ToLower = "checked" Then
                                If theNetZH.gZHealth = False Then
                                    theNetZH.gZHealth = True
                                    SaveINISetting("Net_" & theNetZH.HomeID, "ZHealth", theNetZH.gZHealth.ToString, "")
                                    divToUpdate.Add("NetOptions_" & theNetZH.HomeID, GetOptionsDiv(theNetZH))
                                End If
                            ElseIf parts_Value.Trim.ToLower = "unchecked" Then
                                If theNetZH.gZHealth = True Then
                                    theNetZH.gZHealth = False
                                    SaveINISetting("Net_" & theNetZH.HomeID, "ZHealth", theNetZH.gZHealth.ToString, "")
                                    divToUpdate.Add("NetOptions_" & theNetZH.HomeID, GetOptionsDiv(theNetZH))
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            If parts_Key.StartsWith("ZHealthQuiet_") Then
                ' Mid is 1-based, so Mid(key, 14) drops the 13-character prefix "ZHealthQuiet_".
                ' Unlike the Substring calls above it takes the rest of the key, which must then
                ' trim to exactly 8 characters.
                sNetID = Mid(parts_Key, 14).Trim
                If sNetID Is Nothing Then sNetID = ""
                sNetID = sNetID.Trim()
                If String.IsNullOrEmpty(sNetID.Trim) = False Then
                    If sNetID.Length = 8 Then
                        'parts_Value (checkbox value) should be "checked" or "unchecked
                        Dim theNetZH As clsZWNetwork_V3dot0 = Nothing
                        theNetZH = DM.Network_Get_30(sNetID)
                        If theNetZH IsNot Nothing Then
                            If parts_Value.Trim.ToLower = "checked" Then
                                If theNetZH.gZHealth_Quiet = False Then
                                    theNetZH.gZHealth_Quiet = True
                                    SaveINISetting("Net_" & theNetZH.HomeID, "ZHealth_Quiet", theNetZH.gZHealth_Quiet.ToString, "")
                                    divToUpdate.Add("NetOptions_" & theNetZH.HomeID, GetOptionsDiv(theNetZH))
                                End If
                            ElseIf parts_Value.Trim.ToLower = "unchecked" Then
                                If theNetZH.gZHealth_Quiet = True Then
                                    theNetZH.gZHealth_Quiet = False
                                    SaveINISetting("Net_" & theNetZH.HomeID, "ZHealth_Quiet", theNetZH.gZHealth_Quiet.ToString, "")
                                    divToUpdate.Add("NetOptions_" & theNetZH.HomeID, GetOptionsDiv(theNetZH))
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            ' DateTime.TryParse writes straight into the network's field and leaves
            ' DateTime.MinValue there on failure, so the old time is saved first and put back.
            ' Only the short time-of-day string goes to the INI file, so a posted date part is not
            ' kept. Unlike the checkboxes, every successful parse saves and re-renders, even when
            ' the time is unchanged.
            If parts_Key.StartsWith("ZHealthStart_") Then
                sNetID = Mid(parts_Key, 14).Trim
                If sNetID Is Nothing Then sNetID = ""
                sNetID = sNetID.Trim()
                If String.IsNullOrEmpty(sNetID.Trim) = False Then
                    If sNetID.Length = 8 Then
                        Dim theNetZH As clsZWNetwork_V3dot0 = Nothing
                        theNetZH = DM.Network_Get_30(sNetID)
                        If theNetZH IsNot Nothing Then
                            Dim saveTime As DateTime = theNetZH.gZHealth_Start
                            If DateTime.TryParse(parts_Value, theNetZH.gZHealth_Start) = False Then
                                theNetZH.gZHealth_Start = saveTime
                            Else
                                SaveINISetting("Net_" & theNetZH.HomeID, "ZHealth_Start", theNetZH.gZHealth_Start.ToShortTimeString, "")
                                divToUpdate.Add("NetOptions_" & theNetZH.HomeID, GetOptionsDiv(theNetZH))
                            End If
                        End If
                    End If
                End If
            End If
            If parts_Key.StartsWith("ZHealthStop_") Then
                ' Same as the start time, for the stop field; "ZHealthStop_" is 12 characters
                ' long, hence Mid from 13.
                sNetID = Mid(parts_Key, 13).Trim
                If sNetID Is Nothing Then sNetID = ""
                sNetID = sNetID.Trim()
                If String.IsNullOrEmpty(sNetID.Trim) = False Then
                    If sNetID.Length = 8 Then
                        Dim theNetZH As clsZWNetwork_V3dot0 = Nothing
                        theNetZH = DM.Network_Get_30(sNetID)
                        If theNetZH IsNot Nothing Then
                            Dim saveTime As DateTime = theNetZH.gZHealth_Stop
                            If DateTime.TryParse(parts_Value, theNetZH.gZHealth_Stop) = False Then
                                theNetZH.gZHealth_Stop = saveTime
                            Else
                                SaveINISetting("Net_" & theNetZH.HomeID, "ZHealth_Stop", theNetZH.gZHealth_Stop.ToShortTimeString, "")
                                divToUpdate.Add("NetOptions_" & theNetZH.HomeID, GetOptionsDiv(theNetZH))
                            End If
                        End If
                    End If
                End If
            End If

            ' The home ID is upper-cased and must be 8 characters long, or the key is logged and
            ' skipped. A blank name becomes "Network " plus the home ID, for example "Network
            ' 0A1B2C3D". A False from AddFriendly or an exception shows an error; on success the
            ' network's options div is re-rendered if the network exists.
            If parts_Key.StartsWith("Friendly_") Then
                Dim HomeID As String = Mid(parts_Key, 10).Trim.ToUpper
                If HomeID Is Nothing Then HomeID = ""
                If String.IsNullOrEmpty(HomeID.Trim) Then Continue For
                If HomeID.Length <> 8 Then
                    LogError("Invalid HomeID for Friendly Name Change: " & HomeID, Nothing, "")
                    Continue For
                End If
                Dim FriendlyName As String = parts_Value.Trim
                If String.IsNullOrEmpty(FriendlyName.Trim) Then
                    FriendlyName = "Network " & HomeID
                End If
                Try
                    If DM.AddFriendly(HomeID, FriendlyName) = False Then
                        divToUpdate.Add("zwave_errormessage", "Friendly name failed to be added/updated: " & HomeID & "/" & FriendlyName)
                    Else
                        Dim namedNet As clsZWNetwork_V3dot0 = Nothing
                        namedNet = DM.Network_Get_30(HomeID)
                        If namedNet IsNot Nothing Then
                            divToUpdate.Add("NetOptions_" & namedNet.HomeID, GetOptionsDiv(namedNet))
                        End If
                    End If
                Catch ex As Exception
                    divToUpdate.Add("zwave_errormessage", "Exception adding/updating Friendly name: " & HomeID & "/" & FriendlyName & ", Ex=" & ex.Message)
                End Try
            End If

            ' Interface keys are examined only until sUnique is set, so the first
            ' interface-related key in posting order decides which interface the whole post acts
            ' on; later keys naming other interfaces are not used to pick the target.
            If String.IsNullOrEmpty(sUnique.Trim) Then
                ' An id value is an action prefix followed by the interface Unique, and each Mid
                ' offset is the prefix length plus one. Example: "DELETE_ABC" gives sUnique "ABC".
                ' INIT_ and INITU_ never both match, because INITU_ has U where INIT_ has its
                ' underscore; the same holds for OFFLINE_ and OFFLINEU_.
                If parts_Key = "id" Then
                    'action would be a button to take actions
                    '0: name
                    '1: com port
                    '1b: model
                    '2: IP address
                    '3: IP port
                    'sMains,checked ( if being marked as main  )
                    If parts_Value = "CANCELADD" Then
                        ' Cancelling an add asks the page to refresh; the AddIFace draft is left
                        ' as it is.
                        pageCommands.Add("REFRESH", "TRUE")
                    ElseIf parts_Value = "SHOW_NEW_INTERFACE" Then
                        'Only show one line so let's get rid of the other line and show the 
                        'proper line now.
                        propertySet.Add("DIV_ADD_INTERFACE", "setcss=visibility=visible")
                        ' Together with the line above, shows the add-interface row and hides the
                        ' control that opened it.
                        propertySet.Add("SHOW_NEW_INTERFACE_ID598385", "setcss=visibility=hidden")
                    ElseIf parts_Value.StartsWith("ADD_") Then
                        'unique = interfaces unique code
                        sUnique = Mid(parts_Value, 5).Trim
                        sMarkForMain = True
                    ElseIf parts_Value.StartsWith("DELETE_") Then
                        'unique = interfaces unique code
                        sUnique = Mid(parts_Value, 8).Trim
                        sMarkForMain = True
                    ElseIf parts_Value.StartsWith("INIT_") Then
                        'unique = interfaces unique code
                        sUnique = Mid(parts_Value, 6).Trim
                        sMarkForMain = True
                    ElseIf parts_Value.StartsWith("OFFLINE_") Then
                        'unique = interfaces unique code
                        sUnique = Mid(parts_Value, 9).Trim
                        sMarkForMain = True
                    ElseIf parts_Value.StartsWith("INITU_") Then
                        'unique = interfaces unique code
                        sUnique = Mid(parts_Value, 7).Trim
                        sMarkForMain = True
                    ElseIf parts_Value.StartsWith("OFFLINEU_") Then
                        'unique = interfaces unique code
                        sUnique = Mid(parts_Value, 10).Trim
                        sMarkForMain = True
                    ElseIf parts_Value.StartsWith("MakeMain_") Then
                        'unique = interfaces unique code
                        sUnique = Mid(parts_Value, 10).Trim
                        sMarkForMain = True
                    End If
                ElseIf parts_Key.StartsWith("MakeMain_") Then
                    ' A MakeMain_ key selects its interface only when its value is Submit; a
                    ' checkbox value such as checked is read in the second pass instead.
                    If parts_Value = "Submit" Then
                        sUnique = Mid(parts_Key, 10).Trim
                        sMarkForMain = True
                    End If
                ElseIf parts_Key.StartsWith("COMPort_") Then
                    ' Field keys are a field prefix followed by the Unique, and any of them marks
                    ' an interface as targeted, so changing a field alone leads to the edit or
                    ' draft update below. "IPAddressZNET_" does not begin with "IPAddress_", so
                    ' the two are told apart.
                    sUnique = Mid(parts_Key, 9).Trim
                    sMarkForMain = True
                ElseIf parts_Key.StartsWith("NewName_") Then
                    sUnique = Mid(parts_Key, 9).Trim
                    sMarkForMain = True
                ElseIf parts_Key.StartsWith("IFModel_") Then
                    sUnique = Mid(parts_Key, 9).Trim
                    sMarkForMain = True
                ElseIf parts_Key.StartsWith("IPAddress_") Then
                    sUnique = Mid(parts_Key, 11).Trim
                    sMarkForMain = True
                ElseIf parts_Key.StartsWith("IPAddressZNET_") Then
                    sUnique = Mid(parts_Key, 15).Trim
                    sMarkForMain = True
                ElseIf parts_Key.StartsWith("IPPort_") Then
                    sUnique = Mid(parts_Key, 8).Trim
                    sMarkForMain = True
                End If
            End If
        Next

        ' Removals run after the loop. An empty result from RemoveAllTracesOfNetwork counts as
        ' success: the ID leaves NetRemoveConfirmed and doubled commas collapse, so
        ' ",0A1B2C3D,11223344" minus 0A1B2C3D gives ",,11223344" and then ",11223344". A non-empty
        ' result is appended to NetRemoveMessage, joined by <br> and a line break, and the ID
        ' stays confirmed.
        If interfaceIdlist IsNot Nothing AndAlso interfaceIdlist.Count > 0 Then
            Dim sRemoveResult As String = ""
            For Each sNetToRemove As String In interfaceIdlist
                sRemoveResult = RemoveAllTracesOfNetwork(sNetToRemove)
                If sRemoveResult Is Nothing Then sRemoveResult = ""
                If String.IsNullOrEmpty(sRemoveResult.Trim) Then
                    NetRemoveConfirmed = NetRemoveConfirmed.Replace(sNetToRemove, "")
                    NetRemoveConfirmed = NetRemoveConfirmed.Replace(",,", ",")
                Else
                    If NetRemoveMessage Is Nothing Then NetRemoveMessage = ""
                    If String.IsNullOrEmpty(NetRemoveMessage.Trim) Then
                        NetRemoveMessage = sRemoveResult
                    Else
                        NetRemoveMessage &= "<br>" & vbCrLf & sRemoveResult
                    End If
                End If
            Next
            interfaceIdlist.Clear()
            divToUpdate.Add("networks_div", GetConfiguredNetworks())
        End If

        ' Second pass, only when an interface was targeted: reads the pressed button from id and
        ' the field values. Fields are matched by prefix alone, whatever Unique follows it, and
        ' when a prefix appears more than once the last value wins.
        If Not String.IsNullOrEmpty(sUnique.Trim) Then
            For I As Integer = 0 To parts.Count - 1
                parts_Key = parts.GetKey(I)
                parts_Value = parts(parts_Key).Trim

                If parts_Key Is Nothing Then Continue For
                If String.IsNullOrEmpty(parts_Key.Trim) Then Continue For
                If parts_Key = "action" And parts_Value = "updatetime" Then
                    'This is not a Disable button push, just a refresh post
                Else
                End If

                If parts_Key = "id" AndAlso parts_Value.StartsWith("MakeMain_") Then
                    sMarkForMain = True
                ElseIf parts_Key = "id" AndAlso parts_Value.StartsWith("ADD_") Then
                    eb = eButton.Add_
                ElseIf parts_Key = "id" AndAlso parts_Value.StartsWith("DELETE_") Then
                    eb = eButton.Delete_
                ElseIf parts_Key = "id" AndAlso parts_Value.StartsWith("INIT_") Then
                    eb = eButton.Init_
                ElseIf parts_Key = "id" AndAlso parts_Value.StartsWith("OFFLINE_") Then
                    eb = eButton.Offline_
                ElseIf parts_Key = "id" AndAlso parts_Value.StartsWith("INITU_") Then
                    eb = eButton.Init_
                ElseIf parts_Key = "id" AndAlso parts_Value.StartsWith("OFFLINEU_") Then
                    eb = eButton.Offline_
                ElseIf parts_Key.StartsWith("MakeMain_") Then
                    ' A ticked MakeMain_ box records sUnique, not the key's own suffix, as the
                    ' main candidate, so sMains never holds more than that one Unique.
                    If parts_Value.Trim.ToLower = "checked" Then
                        Try
                            If Not sMains.ContainsKey(sUnique) Then sMains.Add(sUnique, sUnique)
                        Catch ex As Exception
                        End Try
                    End If
                ElseIf parts_Key.StartsWith("COMPort_") Then
                    Try
                        sComPort = parts_Value
                    Catch ex As Exception
                        sComPort = ""
                    End Try
                ElseIf parts_Key.StartsWith("NewName_") Then
                    sNewName = parts_Value.Trim
                ElseIf parts_Key.StartsWith("IFModel_") Then
                    Try
                        ' The model is the posted integer cast to the model enum; text that is not
                        ' an integer gives a_NONE. gTempIFace keeps this model after the call
                        ' ends.
                        sIFace = New clsZW_IFace(CType(Convert.ToInt32(parts_Value.Trim), ZW_ConstantsEnums.ZwaveInterfaceModel))
                    Catch ex As Exception
                        sIFace = New clsZW_IFace(ZW_ConstantsEnums.ZwaveInterfaceModel.a_NONE)
                    End Try
                    gTempIFace = sIFace
                    ' Choosing a model fills in defaults: port 2001 for ZNET, /dev/ttyAMA0 for
                    ' INTERNAL and /dev/ttyACM0 for the three USB stick models. A COMPort_ key
                    ' posted after IFModel_ replaces the default; one posted before it is replaced
                    ' by it.
                    If sIFace.ZModel = ZW_ConstantsEnums.ZwaveInterfaceModel.ZNET Then sIPPort = 2001
                    If sIFace.ZModel = ZW_ConstantsEnums.ZwaveInterfaceModel.INTERNAL Then sComPort = "/dev/ttyAMA0"
                    If sIFace.ZModel = ZW_ConstantsEnums.ZwaveInterfaceModel.HS_UZB Or sIFace.ZModel = ZW_ConstantsEnums.ZwaveInterfaceModel.ZWAVE_ME_UZB Or sIFace.ZModel = ZW_ConstantsEnums.ZwaveInterfaceModel.SIGMA_UZB Then sComPort = "/dev/ttyACM0"
                ElseIf parts_Key.StartsWith("IPAddress_") Then
                    sIPAddress = parts_Value.Trim
                ElseIf parts_Key.StartsWith("IPAddressZNET_") Then
                    sIPAddressZNET = parts_Value.Trim
                ElseIf parts_Key.StartsWith("IPPort_") Then
                    ' When the post came from changing the model (data contains "id=IFModel"), the
                    ' posted port is skipped so the ZNET default of 2001 stays. TryParse leaves 0
                    ' on bad text, and 0 counts as not posted below.
                    If Not data.Contains("id=IFModel") Then Integer.TryParse(parts_Value.Trim, sIPPort)
                End If
            Next
        End If

        Dim bAddFailed As Boolean = False
        Dim AddRetries As Integer = 0
        ' Nothing below runs unless an interface was targeted. NEWINTERFACE is the Unique used by
        ' the add row; its values live in the AddIFace draft until Add is pressed.
        If sMarkForMain Then
            If sUnique.Trim.ToUpper = "NEWINTERFACE" Then
                'Add Interface or Save settings
                If eb = eButton.Add_ Then
                    ' Add builds a new entry from the AddIFace draft, then lets posted values
                    ' override it, where empty strings and a zero port keep the draft's values.
                    ' The Unique is a fresh GUID rather than the draft's. Model and name always
                    ' come from this post, and the new interface starts disabled and not main.
                    If AddIFace Is Nothing Then
                        AddIFace = New Interface_INI_Data
                        AddIFace.Disabled = True

                    End If
                    devAddrInput = New Interface_INI_Data
                    devAddrInput.Disabled = True
                    If AddIFace.API IsNot Nothing Then
                        devAddrInput.API = AddIFace.API
                    End If
                    devAddrInput.COMPort = AddIFace.COMPort
                    devAddrInput.FriendlyName = AddIFace.FriendlyName
                    devAddrInput.HomeIDRaw = AddIFace.HomeIDRaw
                    If AddIFace.IFace IsNot Nothing Then
                        devAddrInput.IFace = New clsZW_IFace(AddIFace.IFace.ZModel)
                    Else
                        devAddrInput.IFace = New clsZW_IFace(ZW_ConstantsEnums.ZwaveInterfaceModel.a_NONE)
                    End If
                    devAddrInput.IPAddress = AddIFace.IPAddress
                    devAddrInput.ZNETName = AddIFace.ZNETName
                    devAddrInput.IsMain = AddIFace.IsMain
                    devAddrInput.Node = AddIFace.Node

                    devAddrInput.Port = AddIFace.Port
                    devAddrInput.Unique = GenGUID()

                    If Not String.IsNullOrEmpty(sComPort.Trim) Then
                        devAddrInput.COMPort = sComPort
                    End If
                    If sIPPort > 0 Then devAddrInput.Port = sIPPort
                    If Not sIPAddress Is Nothing Then
                        If Not String.IsNullOrEmpty(sIPAddress.Trim) Then
                            devAddrInput.IPAddress = sIPAddress
                        End If
                    End If

                    devAddrInput.IFace = sIFace
                    devAddrInput.FriendlyName = sNewName
                    devAddrInput.IsMain = False
                    AddRetries = 0
                    ' Add throws on a duplicate key, and the catch sets bAddFailed. Up to 5 GUIDs
                    ' are tried before giving up.
                    Do
                        ' bAddFailed is reset at the start of each try; after the fifth failure
                        ' the loop exits with it still True, with a GUID assigned that no Add
                        ' attempt used.
                        bAddFailed = False
                        SyncLock HSPI.gInterfaceSettings.SyncRoot
                            Try
                                HSPI.gInterfaceSettings.Add(devAddrInput.Unique.Trim.ToUpper, devAddrInput)
                            Catch ex As Exception
                                bAddFailed = True
                            End Try
                        End SyncLock
                        If bAddFailed Then
                            AddRetries += 1
                            devAddrInput.Unique = GenGUID()
                            If AddRetries < 5 Then Continue Do
                        End If
                        Exit Do
                    Loop
                    ' On failure the entry is not in the list and nothing is saved; on success the
                    ' page refreshes and the settings are written.
                    If bAddFailed Then
                        'FAILED
                        divToUpdate.Add("zwave_errormessage", "Failed to add the interface to the interface collection.")
                        LogError("Config failed to add the interface to the interface collection.", Nothing, "")
                    Else
                        divToUpdate.Add("zwave_errormessage", "")
                        pageCommands.Add("REFRESH", "TRUE")
                        SaveSettings(False)
                    End If
                Else
                    ' Any other button on the add row only updates the AddIFace draft. updateS
                    ' turns True when the draft is created or a posted value differs from it, and
                    ' only then is the add row re-rendered; an unchanged post sends nothing.
                    Dim updateS As Boolean = False
                    If AddIFace Is Nothing Then
                        AddIFace = New Interface_INI_Data
                        AddIFace.Disabled = True
                        updateS = True
                    End If
                    AddIFace.Unique = "NEWINTERFACE"
                    If Not String.IsNullOrEmpty(sComPort.Trim) AndAlso AddIFace.COMPort <> sComPort Then
                        updateS = True
                        AddIFace.COMPort = sComPort
                    End If
                    If sIPPort > 0 AndAlso AddIFace.Port <> sIPPort Then
                        updateS = True
                        AddIFace.Port = sIPPort
                    End If
                    If Not sIPAddress Is Nothing Then
                        If Not String.IsNullOrEmpty(sIPAddress.Trim) AndAlso AddIFace.IPAddress <> sIPAddress.Trim Then
                            updateS = True
                            AddIFace.IPAddress = sIPAddress
                        End If
                    End If
                    If Not sIPAddressZNET Is Nothing Then
                        If Not String.IsNullOrEmpty(sIPAddressZNET.Trim) AndAlso AddIFace.ZNETName <> sIPAddressZNET.Trim Then
                            updateS = True
                            AddIFace.ZNETName = sIPAddressZNET
                        End If
                    End If
                    If AddIFace.IFace Is Nothing Then
                        AddIFace.IFace = New clsZW_IFace(ZW_ConstantsEnums.ZwaveInterfaceModel.a_NONE)
                    End If
                    ' A model change gives the draft a new object of the same model instead of
                    ' sharing sIFace.
                    If Not sIFace Is Nothing AndAlso AddIFace.IFace.ZModel <> sIFace.ZModel Then
                        updateS = True
                        AddIFace.IFace = New clsZW_IFace(sIFace.ZModel)
                    End If
                    If AddIFace.FriendlyName Is Nothing Then AddIFace.FriendlyName = ""
                    ' Unlike the string fields above, the name is copied even when the posted one
                    ' is empty, so clearing the box clears the draft name.
                    If AddIFace.FriendlyName <> sNewName Then
                        updateS = True
                        AddIFace.FriendlyName = sNewName
                    End If
                    ' The main checkbox can set IsMain on the draft but never clears it.
                    If sMains IsNot Nothing AndAlso sMains.ContainsKey(AddIFace.Unique.Trim.ToUpper) Then
                        updateS = True
                        AddIFace.IsMain = True
                    End If
                    If updateS Then
                        divToUpdate.Add("IF_NEWINTERFACE_content", ZWAPIBox_Slider(AddIFace))
                    End If
                End If
            Else
                'Find the interface by its unique
                Dim editIFace As Interface_INI_Data = Nothing
                ' The entry is found by case-insensitive Unique under the lock, copied field by
                ' field into a new object and removed from the list. Properties not copied keep
                ' the values a new Interface_INI_Data starts with. If the removal throws,
                ' editIFace is dropped and nothing else in this branch happens.
                SyncLock HSPI.gInterfaceSettings.SyncRoot
                    For Ud As Integer = 0 To HSPI.gInterfaceSettings.Count - 1
                        devAddrInput = CType(HSPI.gInterfaceSettings.GetByIndex(Ud), Interface_INI_Data)
                        If devAddrInput Is Nothing Then Continue For
                        If devAddrInput.Unique.ToUpper = sUnique.Trim.ToUpper Then
                            'Found it
                            editIFace = New Interface_INI_Data
                            editIFace.API = devAddrInput.API
                            editIFace.Disabled = devAddrInput.Disabled
                            editIFace.COMPort = devAddrInput.COMPort
                            editIFace.FriendlyName = devAddrInput.FriendlyName
                            editIFace.HomeIDRaw = devAddrInput.HomeIDRaw
                            editIFace.IFace = New clsZW_IFace(devAddrInput.IFace.ZModel)
                            editIFace.IPAddress = devAddrInput.IPAddress
                            editIFace.ZNETName = devAddrInput.ZNETName
                            editIFace.IsMain = devAddrInput.IsMain
                            ' An interface already marked main has MakeISetMain called again while
                            ' the list is locked.
                            If devAddrInput.IsMain Then
                                MakeISetMain(devAddrInput.Unique)
                            End If
                            editIFace.Node = devAddrInput.Node

                            editIFace.Port = devAddrInput.Port
                            editIFace.Unique = devAddrInput.Unique

                            Try
                                HSPI.gInterfaceSettings.Remove(sUnique.Trim.ToUpper)
                            Catch ex As Exception
                                editIFace = Nothing
                            End Try

                            ' devAddrInput is left on the matched entry, which the Offline_ case
                            ' below uses when naming the box it re-renders.
                            Exit For

                        End If
                    Next
                End SyncLock
                If Not editIFace Is Nothing Then
                    'Add the interface
                    If eb <> eButton.Delete_ Then
                        ' For every button but Delete_, posted values are applied and the copy
                        ' goes back under the same key; for Delete_ the entry stays out of the
                        ' list. As with the add, empty strings and a zero port keep the current
                        ' values.
                        Dim sendS As Boolean = False

                        If Not String.IsNullOrEmpty(sComPort.Trim) Then
                            editIFace.COMPort = sComPort
                        End If
                        If sIPPort > 0 Then editIFace.Port = sIPPort
                        If Not sIPAddress Is Nothing Then
                            If Not String.IsNullOrEmpty(sIPAddress.Trim) Then
                                editIFace.IPAddress = sIPAddress
                            End If
                        End If
                        If Not sIPAddressZNET Is Nothing Then
                            If Not String.IsNullOrEmpty(sIPAddressZNET.Trim) Then
                                editIFace.ZNETName = sIPAddressZNET
                            End If
                        End If
                        ' sendS decides whether the box content is re-sent: it is True when the
                        ' model changes, when no model was posted, or when a non-empty new name
                        ' differs. A posted model replaces the current one; an empty posted name
                        ' keeps the old name.
                        If editIFace.IFace IsNot Nothing AndAlso sIFace IsNot Nothing AndAlso editIFace.IFace.ZModel <> sIFace.ZModel Then
                            sendS = True
                        ElseIf sIFace Is Nothing Then
                            sendS = True
                        End If
                        If Not editIFace.IFace Is Nothing AndAlso Not sIFace Is Nothing Then
                            If editIFace.IFace.ZModel <> sIFace.ZModel Then
                                sendS = True
                            End If
                        End If
                        If Not sIFace Is Nothing Then editIFace.IFace = sIFace
                        If editIFace.FriendlyName Is Nothing Then editIFace.FriendlyName = ""
                        If editIFace.FriendlyName <> sNewName And sNewName <> "" Then
                            editIFace.FriendlyName = sNewName
                            sendS = True
                        End If
                        ' Init_ enables and Offline_ disables the copy before it is stored; with
                        ' no button the Disabled flag is kept.
                        If eb = eButton.Init_ Then
                            'enable
                            editIFace.Disabled = False
                        ElseIf eb = eButton.Offline_ Then
                            'disable
                            editIFace.Disabled = True
                        End If
                        ' The remove ignores errors, since the key was already removed during the
                        ' search; a failed Add sets bAddFailed, which stops the save below.
                        SyncLock HSPI.gInterfaceSettings.SyncRoot
                            Try
                                HSPI.gInterfaceSettings.Remove(editIFace.Unique.Trim.ToUpper)
                            Catch ex As Exception

                            End Try
                            Try
                                HSPI.gInterfaceSettings.Add(editIFace.Unique.Trim.ToUpper, editIFace)

                            Catch ex As Exception
                                bAddFailed = True
                            End Try
                        End SyncLock

                        ' START is set on the object now held in the list, after it was re-added;
                        ' the refresh branch runs an initialization only for an InitAction of
                        ' EXECUTE.
                        If eb = eButton.Init_ Then
                            editIFace.InitAction = ZW_ConstantsEnums.InitActionMode.START
                        End If
                        If sendS Then
                            divToUpdate.Add("IF_" & sUnique & "_content", ZWAPIBox_Slider(editIFace))
                        End If
                        If Not bAddFailed Then SaveSettings(False)
                    End If

                    Select Case eb
                        ' The interface bundle for the controller's home ID is looked up before
                        ' the API is shut down, then the interface is removed from that bundle by
                        ' the API's friendly name and the API reference is dropped. Each step
                        ' swallows its own exceptions, so the refresh and the save always follow.
                        Case eButton.Delete_
                            If editIFace IsNot Nothing AndAlso editIFace.API IsNot Nothing Then
                                Dim netStuff As clsZWDataManager.clsZWStuff = Nothing
                                Try
                                    netStuff = DM.IFStuff_Get(editIFace.API.CTRL_HomeID)
                                Catch ex As Exception
                                    netStuff = Nothing
                                End Try
                                Try
                                    editIFace.API.ShutDown_ZWaveAPI()
                                Catch ex As Exception

                                End Try
                                If netStuff IsNot Nothing Then
                                    Try
                                        netStuff.IFace_Remove(editIFace.API.gFriendlyName)
                                    Catch ex As Exception

                                    End Try
                                End If
                                Try
                                    editIFace.API = Nothing
                                Catch ex As Exception

                                End Try
                            End If
                            pageCommands.Add("REFRESH", "TRUE")
                            SaveSettings(False)
                        Case eButton.Init_
                            'We already did the enable part.
                            Try
                            Catch ex As Exception

                            End Try
                            pageCommands.Add("REFRESH", "TRUE")
                        Case eButton.Offline_
                            'We already did the disable part
                            If editIFace.API Is Nothing Then
                                ' Taking offline needs an API object; without one an error is
                                ' shown and logged. A shutdown exception is shown and logged too,
                                ' and the box is re-rendered open in both cases.
                                divToUpdate.Add("zwave_errormessage", HTML_StartFont("#FF0000") & "The interface is not in a valid state.</font>")
                                LogError("An attempt to take an interface offline failed as the interface is not in a valid state.", Nothing, "")
                            Else
                                Try
                                    editIFace.API.ShutDown_ZWaveAPI()
                                Catch ex As Exception
                                    divToUpdate.Add("zwave_errormessage", HTML_StartFont("#D58000") & "Exception shutting down the interface: " & ex.Message & "</font>")
                                    LogError("Exception shutting down the interface: " & ex.Message, Nothing, "")
                                End Try
                            End If
                            divToUpdate.Add("IFDIV_" & devAddrInput.Unique.Trim.ToUpper, ZWAPIBox(editIFace, SliderState.Open, SliderState.Whatever))
                    End Select
                End If
            End If

            ' Main-controller change: a candidate qualifies only if its API has finished both COM
            ' and full initialization and reports a valid home ID. mItem maps the upper-cased home
            ' ID to the candidate's Unique; since sMains holds at most the targeted Unique, at
            ' most one pair is built.
            Dim mItem As SortedList = New SortedList
            If sMains IsNot Nothing AndAlso sMains.Count > 0 Then
                Dim zHomeID As String = ""
                For zm As Integer = 0 To sMains.Count - 1
                    zHomeID = sMains.GetKey(zm).ToString.ToUpper

                    If HSPI.gInterfaceSettings IsNot Nothing AndAlso HSPI.gInterfaceSettings.Count > 0 Then
                        SyncLock HSPI.gInterfaceSettings.SyncRoot
                            For M As Integer = 0 To HSPI.gInterfaceSettings.Count - 1
                                devAddrInput = CType(HSPI.gInterfaceSettings.GetByIndex(M), Interface_INI_Data)
                                If devAddrInput Is Nothing Then Continue For
                                If devAddrInput.Unique.Trim.ToUpper = zHomeID.Trim.ToUpper Then
                                    'Found it
                                    If devAddrInput.API IsNot Nothing Then
                                        If devAddrInput.API.InitCOM AndAlso devAddrInput.API.InitFull Then
                                            If ValidHomeID(devAddrInput.API.CTRL_HomeIDRaw) Then
                                                If Not mItem.ContainsKey(devAddrInput.API.CTRL_HomeID.ToUpper) Then
                                                    mItem.Add(devAddrInput.API.CTRL_HomeID.ToUpper, devAddrInput.Unique.Trim.ToUpper)
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        End SyncLock
                    End If
                Next
            End If

            ' For that home ID, every other interface on the same controller home ID loses IsMain,
            ' and gotone is set when the candidate is not main yet. Only then is it made main, the
            ' settings saved and the page refreshed.
            If mItem IsNot Nothing AndAlso mItem.Count > 0 Then
                Dim myHomeID As String = ""
                Dim myUnique As String = ""
                Dim gotone As Boolean = False
                For m As Integer = 0 To mItem.Count - 1
                    myHomeID = mItem.GetKey(m).ToString.ToUpper
                    myUnique = mItem.GetByIndex(m).ToString.ToUpper
                    SyncLock HSPI.gInterfaceSettings.SyncRoot
                        For Ui As Integer = 0 To HSPI.gInterfaceSettings.Count - 1
                            devAddrInput = CType(HSPI.gInterfaceSettings.GetByIndex(Ui), Interface_INI_Data)
                            If devAddrInput Is Nothing Then Continue For
                            If devAddrInput.Unique.Trim = myUnique.Trim Then
                                If devAddrInput.IsMain = False Then
                                    gotone = True
                                End If
                            Else
                                If devAddrInput.API IsNot Nothing AndAlso devAddrInput.API.CTRL_HomeID.Trim.ToUpper = myHomeID.Trim.ToUpper Then
                                    devAddrInput.IsMain = False
                                End If
                            End If
                        Next
                    End SyncLock


                    If gotone Then
                        MakeISetMain(myUnique)
                        SaveSettings(False)
                        pageCommands.Add("REFRESH", "TRUE")
                    End If

                    ' If the candidate already sits at index 0 of the bundle for its home ID and
                    ' the network's ZWMain equals it, the loop over mItem is left at once.
                    Dim TheIface As clsZWDataManager.clsZWStuff = Nothing
                    Try
                        TheIface = DM.IFStuff_Get(myHomeID)
                    Catch ex As Exception
                        TheIface = Nothing
                    End Try
                    If TheIface IsNot Nothing Then
                        Dim theZIface As ZWaveAPI = Nothing
                        Try
                            theZIface = TheIface.IFace_Get_ByIndex(0)
                        Catch ex As Exception
                            theZIface = Nothing
                        End Try
                        If theZIface IsNot Nothing Then
                            If theZIface.Unique.Trim.ToUpper = myUnique.Trim.ToUpper Then
                                If Not theZIface.gZWave Is Nothing Then
                                    If theZIface.gZWave.ZWMain.Equals(theZIface) Then
                                        Exit For
                                    End If
                                End If
                            End If
                        End If
                        Dim i As Integer = 0

                        ' Scan of the bundle: an empty slot is removed without advancing i, so the
                        ' next pass reads what moved into that index; the scan stops when the
                        ' bundle is empty, the candidate is found, or i passes the last index.
                        ' Example: slots [Nothing, A, B] with candidate B: slot 0 is removed
                        ' giving [A, B], A is passed, and B is found at index 1 and moved.
                        Do
                            theZIface = TheIface.IFace_Get_ByIndex(i)
                            If theZIface Is Nothing Then
                                TheIface.IFace_Remove_ByIndex(i)
                                If TheIface.IFace_Count < 1 Then
                                    Exit Do
                                End If
                            Else
                                If theZIface.Unique.Trim.ToUpper = myUnique.Trim.ToUpper Then
                                    ' A candidate already at index 0 stays where it is. Elsewhere
                                    ' it is taken out and added again by the rule used at start-up:
                                    ' a fully initialized controller that is neither an installer
                                    ' nor a ZW050x chip is not added back. The second IFace_Add
                                    ' argument is True only for a ZW050x chip that is SUC, SIS or
                                    ' primary.
                                    If i = 0 Then
                                    Else
                                        'Need to move this
                                        TheIface.IFace_Remove_ByIndex(i)
                                        If theZIface Is Nothing OrElse theZIface.InitFull = False Then
                                            TheIface.IFace_Add(theZIface, False)
                                        Else
                                            'We really need to test to see if it is an installer or SUC
                                            If theZIface.CTRL_IsInstaller Then
                                                TheIface.IFace_Add(theZIface, False)
                                            Else
                                                If theZIface.CTRL_ChipType = Zensys.ZWave.Enums.ChipTypes.ZW050x Then
                                                    If theZIface.CTRL_IsSUCorSISorPrimary Then
                                                        TheIface.IFace_Add(theZIface, True)
                                                    Else
                                                        TheIface.IFace_Add(theZIface, False)
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                    Exit Do
                                End If
                                i += 1
                                If i > TheIface.IFace_Count_MinusOne Then Exit Do
                            End If
                        Loop
                    End If

                    ' Once a candidate has been made main, no further home IDs are processed.
                    If gotone Then
                        Exit For
                    End If
                Next
            End If

        End If

        ' Every post that is not a refresh ends here with the base class's result.
        Return MyBase.postBackProc(page, data, user, userRights)
    End Function

End Class

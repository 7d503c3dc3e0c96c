' Builds the HTML for the controller page's per-network options and per-interface sliding tabs,
' and removes every stored record of one Z-Wave network. RemoveAllTracesOfNetwork validates the
' Home ID and refuses to go on while any device on that network is still tied to an existing
' HomeSeer device. Only then does it delete device records, device-manager entries, the database
' row and the network's INI section. MakeISetMain edits the shared HSPI.gInterfaceSettings list
' under its SyncRoot lock. ZWAPIBox builds one sliding tab from IFSlider_Sel, IFSlider_UnSel and
' ZWAPIBox_Slider, and control IDs carry the Home ID or interface Unique so each control belongs
' to one network or interface.
Imports System.Text
Imports HomeSeerAPI
Imports Scheduler
Imports Scheduler.PageBuilderAndMenu

Partial Public Class ControllersWebPage
    Inherits clsPageBuilder

#Region "7 - Web UI Creation for the Network Controls"

#Region "RemoveAllTracesOfNetwork"

    ''' <summary>
    ''' Returns an empty string on success or an error text otherwise. Every validation failure sets
    ''' errs and jumps to getout, so nothing is deleted for a bad Home ID. The order matters: the
    ''' HomeSeer-device check runs over all devices before any deletion starts.
    ''' </summary>
    Private Function RemoveAllTracesOfNetwork(ByVal sNet As String) As String

        '/////////////////////////////////////////////////////////////////////////////////////////
        ' Summary.....: Completely removes a network and forgets it ever existed.
        ' Parameters..: sNet (Home ID of the network)   
        ' .............  
        ' Returns.....: Empty string if no error or the text of an error.
        ' Events......: Only fires after a successful calibration to remove any silly devices
        '             :     that may have been paired before/during the process that don't
        '             :     really exist in the calibrated controller.
        ' Created.....: 09-SEP-2015
        ' Changed.....: 12-NOV-2013 / Update to fix going OOB when removing the last device of a network
        '/////////////////////////////////////////////////////////////////////////////////////////
        Dim Z As clsZWaveDevice = Nothing
        ' Fetched once and reused by both device passes below, so both passes see the same
        ' snapshot of devices.
        Dim ZWDevs() As clsZWaveDevice = Nothing
        ' Every path to getout assigns errs first, so the Return never sees it unassigned.
        Dim errs As String
        If sNet Is Nothing Then
            errs = "Home ID provided to the Remove Network function is NOTHING"
            GoTo getout
        End If
        ' The Trim catches whitespace-only input such as "   ", which passes the Nothing test
        ' above.
        If String.IsNullOrEmpty(sNet.Trim) Then
            errs = "Home ID provided to the Remove Network function is EMPTY"
            GoTo getout
        End If
        sNet = sNet.Trim
        ' Length is checked after trimming, so a value with padding spaces around eight characters
        ' still passes.
        If sNet.Length <> 8 Then
            errs = "Home ID provided to the Remove Network function is an invalid length: " & sNet
            GoTo getout
        End If
        ' The text is converted to its raw form and checked by ZWave_Utils. A rejection here stops
        ' before any device is looked at.
        If (Not ZWave_Utils.ValidHomeID(Util.HomeIDRawFromString((sNet)))) Then
            errs = "Home ID provided to the Remove Network function is not valid: " & sNet
            GoTo getout
        End If
        ' Uppercased after validation so the HomeID comparisons and the "Net_" INI section name
        ' below all use the same casing.
        sNet = sNet.ToUpper
        Try

            '1. Kill all associated ZDevices (there should only be one---the controller---and it should not be tied to a HomeSeer Device
            ZWDevs = DM.Device_Get_All()
            ' The first pass only checks and deletes nothing. Any device on this network with
            ' dvRef above zero that still exists in HomeSeer aborts the whole removal, and the
            ' error names that HomeSeer device.
            If ZWDevs IsNot Nothing AndAlso ZWDevs.Length > 0 Then
                Try
                    For Each Z In ZWDevs
                        If Z Is Nothing Then Continue For
                        If Z.HomeID = sNet Then
                            If Z.dvRef > 0 Then
                                ' An exception from the HomeSeer lookup is swallowed, so a failed
                                ' check is treated as "not linked" and the scan goes on.
                                Try
                                    If hs.DeviceExistsRef(Z.dvRef) Then
                                        errs = "Could not remove the network " & sNet & " as the HomeSeer device " & hs.DeviceName(Z.dvRef) & " is associated with this network."
                                        ' Leaving through the nested Try blocks with errs set; at
                                        ' this point no record has been touched.
                                        GoTo getout
                                    End If
                                Catch ex As Exception
                                End Try
                            End If
                        End If
                    Next
                Catch ex As Exception
                    'This is an innocent error.  Go on to try and remove the network w/out the devices left behind perhaps
                End Try
            End If
            ' Reached only when the first pass found no linked HomeSeer device. Each device on the
            ' network is removed from the database and then from the device manager, each step in
            ' its own Try so that one failure does not stop the other step or the rest of the
            ' loop.
            If ZWDevs IsNot Nothing AndAlso ZWDevs.Length > 0 Then
                Try
                    For Each Z In ZWDevs
                        If Z Is Nothing Then Continue For
                        If Z.HomeID = sNet Then
                            Try
                                DoDBConfigItem(Util.DBDoWhat.DeleteZWDevice, Z, Z.dvRef)
                            Catch ex As Exception
                            End Try
                            Try
                                DM.Device_Delete(Z)
                            Catch ex As Exception
                            End Try
                        End If
                    Next
                Catch ex As Exception
                End Try
            End If

            '2. Remove the Network from the device manager
            Try
                ' The friendly name and the network entry are removed in separate Try blocks, so a
                ' failure in one does not skip the other.
                DM.RemoveFriendly(sNet)
            Catch ex As Exception
            End Try
            Try
                DM.Network_Remove(sNet)
            Catch ex As Exception
            End Try

            '3. Remove from the Controllers Database
            Try
                ' The network row is deleted by Home ID, with 0 passed as the reference argument.
                DoDBConfigItem(Util.DBDoWhat.DeleteZWNetwork, sNet, 0)
            Catch ex As Exception
            End Try
            ' Clears the "Net_" plus Home ID section, which is the same section GetOptionsDiv
            ' writes ZHealth_Stop into, and then saves the settings.
            Util.ClearINISection("Net_" & sNet)
            Util.SaveSettings(False)
            ' Success is reported even if some of the swallowed steps above failed; only
            ' exceptions that escape those inner blocks change the result.
            errs = ""
        Catch ex As Exception
            ' Reached for exceptions outside the inner Try blocks, for example from Device_Get_All
            ' or the INI calls.
            errs = "Exception removing network " & sNet & ":=" & ex.Message
            GoTo getout
        End Try
getout:
        Return errs  'done
    End Function

#End Region

    ''' <summary>
    ''' Sets IsMain on each entry whose Unique matches the argument, ignoring case and surrounding
    ''' spaces, and clears it on every other entry. An entry is written back with SetByIndex only
    ''' when its flag actually changes.
    ''' </summary>
    Private Sub MakeISetMain(ByVal Unique As String)

        '//////////////////////////////////////////////////////////////////////////////////////////
        ' Summary.....: Marks the chosen Interface as the main one
        ' Parameters..: Unique = the unique ID of the chosen interface
        ' .............  
        ' Returns.....: Nothing---should change the value of gInterfaceSettings array to the one
        ' .............   given.
        ' Events......: Ignores any leading or trailing spaces in strings
        ' Changed.....: 25-MAR-2015
        '//////////////////////////////////////////////////////////////////////////////////////////
        If Unique Is Nothing Then Exit Sub
        ' An empty or whitespace-only Unique leaves the list untouched.
        If String.IsNullOrEmpty(Unique.Trim) Then Exit Sub
        Dim IFace As Interface_INI_Data = Nothing
        ' Exceptions are swallowed, so entries handled before an exception keep their new flags
        ' while later ones keep their old ones.
        Try
' The label sits outside the SyncLock. Jumping back here leaves the lock block, which releases the
' lock, and then takes it again, restarting the scan at index 0. Entries already handled are
' simply rechecked.
RestartLoop:
            SyncLock HSPI.gInterfaceSettings.SyncRoot
                ' The upper bound is fixed when the loop starts, which is why a removal below must
                ' restart the loop rather than continue it.
                For I As Integer = 0 To HSPI.gInterfaceSettings.Count - 1
                    IFace = HSPI.gInterfaceSettings.GetByIndex(I)
                    If IFace Is Nothing Then
                        ' Removing a Nothing entry shifts every later index down by one. Example:
                        ' with three entries and Nothing at index 1, the entry is removed and the
                        ' scan restarts over the two that remain.
                        HSPI.gInterfaceSettings.RemoveAt(I)
                        GoTo RestartLoop
                    End If
                    ' The comparison trims and uppercases both sides, so " abc" and "ABC" are
                    ' treated as the same interface.
                    If IFace.Unique.Trim.ToUpper = Unique.Trim.ToUpper Then
                        If Not IFace.IsMain Then
                            IFace.IsMain = True
                            HSPI.gInterfaceSettings.SetByIndex(I, IFace)
                        End If
                    Else
                        If IFace.IsMain Then
                            IFace.IsMain = False
                            HSPI.gInterfaceSettings.SetByIndex(I, IFace)
                        End If
                    End If
                Next
            End SyncLock
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns the options form for one network, "" when zNet is Nothing, or an error text if
    ''' building throws. The Z-Health branch may change zNet's start and stop times in place and
    ''' save the stop time.
    ''' </summary>
    Private Function GetOptionsDiv(ByRef zNet As clsZWNetwork_V3dot0) As String

        '//////////////////////////////////////////////////////////////////////////////////////////
        ' Summary.....: Generates the options overlay.
        ' Parameters..: ByRef zNet As clsZWNetwork_V3dot0
        ' .............  
        ' Returns.....: String
        ' Created.....: 30-OCT-2013
        '//////////////////////////////////////////////////////////////////////////////////////////
        If zNet Is Nothing Then Return ""
        Try
            Dim sb As New StringBuilder

            ' The form ID and name end with the Home ID, so the option forms of several networks
            ' can sit on one page.
            sb.Append(clsPageBuilder.FormStart("OptsOver_" & zNet.HomeID, "OptsOverName_" & zNet.HomeID, "post"))

            ' Each checkbox ID combines a setting prefix with the Home ID, so a posted value
            ' identifies both the setting and the network.
            Dim cb As New clsJQuery.jqCheckBox("NoHSZWave_" & zNet.HomeID, "", PageName, True, True)
            cb.checked = zNet.gNoHSZWave
            cb.label = "No HomeSeer Associations"
            cb.toolTip = "Check this checkbox if you do not want the Z-Wave plug-in to receive Z-Wave status messages from devices and controllers.  You might do this if you have a very large network and wish to reduce Z-Wave traffic and routing, or if you are using the Z-Wave plug-in to configure Z-Wave in a second home where the Z-Wave plug-in will not be left running all the time."
            sb.Append(cb.Build)
            sb.Append("<br>" & vbCrLf)

            cb = New clsJQuery.jqCheckBox("LogZWPoll_" & zNet.HomeID, "", PageName, True, True)
            cb.checked = zNet.gLogZWPollErrors
            cb.label = "Log Poll and Wake-Up Messages"
            cb.toolTip = "Check this checkbox if you want the Z-Wave plug-in to log messages related to polling (e.g. failures) and Wake-Up processing for battery operated (non listening) devices."
            sb.Append(cb.Build)
            sb.Append("<br>" & vbCrLf)

            'Settings for Z_Health
            cb = New clsJQuery.jqCheckBox("ZHealth_" & zNet.HomeID, "", PageName, True, True)
            cb.checked = zNet.gZHealth
            cb.label = "Z-Health"
            ' The tooltip follows the current state: it describes turning maintenance off when it
            ' is on, and turning it on when it is off.
            If zNet.gZHealth Then
                cb.toolTip = "Check this checkbox to turn off having the Z-Wave plug-in perform maintenance operations on the nodes in this network."
            Else
                cb.toolTip = "Check this checkbox to have the Z-Wave plug-in perform maintenance operations on the nodes in this network during the hours you specify."
            End If
            sb.Append(cb.Build)

            ' The time pickers, run time and message toggle appear only when Z-Health is on. Start
            ' and stop are first rebuilt on today's date keeping only hour and minute, dropping
            ' seconds, so a value saved with an older date is shown as today's time.
            If zNet.gZHealth Then
                'If there's no date, turn it into what needs to be displayed.  If a date was saved in the past, truncate the date
                zNet.gZHealth_Start = New Date(Date.Now.Year, _
                                Date.Now.Month, Date.Now.Day, zNet.gZHealth_Start.Hour, _
                                zNet.gZHealth_Start.Minute, 0)
                zNet.gZHealth_Stop = New Date(Date.Now.Year, _
                                Date.Now.Month, Date.Now.Day, zNet.gZHealth_Stop.Hour, _
                                zNet.gZHealth_Stop.Minute, 0)
                ' Equal times would leave a zero-length window, so stop is moved one hour later
                ' and saved. Example: start 02:00 and stop 02:00 become 02:00 to 03:00, and
                ' ZHealth_Stop is saved as the short time string of 03:00.
                If zNet.gZHealth_Start.TimeOfDay = zNet.gZHealth_Stop.TimeOfDay Then
                    zNet.gZHealth_Stop += TimeSpan.FromHours(1)
                    Util.SaveINISetting("Net_" & zNet.HomeID, "ZHealth_Stop", _
                                   zNet.gZHealth_Stop.ToShortTimeString, )
                End If

                Dim tb As clsJQuery.jqTimePicker
                ' Both pickers use 12-hour display without seconds and are prefilled from the
                ' adjusted start and stop times.
                tb = New clsJQuery.jqTimePicker("ZHealthStart_" & zNet.HomeID, "", PageName, True)
                tb.ampm = True
                tb.defaultValue = zNet.gZHealth_Start.ToShortTimeString
                tb.editable = True
                tb.showSeconds = False
                tb.toolTip = "Choose the time that you wish Z-Health network optimizations to START."

                Dim tb2 As clsJQuery.jqTimePicker
                tb2 = New clsJQuery.jqTimePicker("ZHealthStop_" & zNet.HomeID, "", PageName, True)
                tb2.ampm = True
                tb2.defaultValue = zNet.gZHealth_Stop.ToShortTimeString
                tb2.editable = True
                tb2.showSeconds = False
                tb2.toolTip = "Choose the time that you wish Z-Health network optimizations to STOP."

                ' d1 and d2 are rebuilt from hour and minute only, so a stop pushed past midnight
                ' by the one-hour shift counts as early today again.
                Dim d1 As New Date(Date.Now.Year, _
                                   Date.Now.Month, Date.Now.Day, zNet.gZHealth_Start.Hour, _
                                   zNet.gZHealth_Start.Minute, 0)
                Dim d2 As New Date(Date.Now.Year, _
                                   Date.Now.Month, Date.Now.Day, zNet.gZHealth_Stop.Hour, _
                                   zNet.gZHealth_Stop.Minute, 0)
                Dim div As TimeSpan
                ' A later stop gives a plain difference. Otherwise the window crosses midnight,
                ' and start is moved back one day. Example: start 22:00 and stop 06:00 gives 06:00
                ' minus yesterday's 22:00, which is 8 hours. With start and stop both at 23:30,
                ' stop becomes 00:30 and the run time is 1 hour.
                If d2.TimeOfDay > d1.TimeOfDay Then
                    div = d2.Subtract(d1)
                Else
                    div = d2.Subtract(d1.Subtract(New TimeSpan(1, 0, 0, 0)))
                End If
                sb.Append("<br>" & vbCrLf)

                sb.Append(AddNBSP(3) & "Start:" & _
                          tb.Build & " End:" & tb2.Build)
                sb.Append("<br>" & vbCrLf)
                sb.Append(AddNBSP(3) & "Run time:" & HTML_StartFont("#008000") & _
                          Util.FormatTimeSpan(div, False, True, False) & "</font>")

                sb.Append("<br>" & vbCrLf)
                Dim cb2 As New clsJQuery.jqCheckBox("ZHealthQuiet_" & zNet.HomeID, _
                                                    "", PageName, True, True)
                ' The checked state mirrors gZHealth_Quiet, and the label text changes with that
                ' stored value.
                If zNet.gZHealth_Quiet = True Then
                    cb2.checked = True
                    cb2.label = "Display optimization status messages."
                    sb.Append(AddNBSP(3) & cb2.Build)
                Else
                    cb2.checked = False
                    cb2.label = " Suppress optimization status messages."
                    sb.Append(AddNBSP(3) & cb2.Build)
                End If
            End If

            sb.Append("<br>" & vbCrLf)

            cb = New clsJQuery.jqCheckBox("AllowNonScene_" & zNet.HomeID, "", PageName, True, True)
            cb.checked = zNet.AlwaysAllowNonSceneDevices
            cb.label = "Allow Non-Scene Nodes in Controllers"
            cb.toolTip = "Check this checkbox if you want the Z-Wave plug-in to allow non-scene capable nodes to be added to scene controller scenes. Cooper (Eaton) controllers can handle non-scene devices but other controllers cannot. Use this option if you think your controller supports non-scene devices. (You can add one to a scene controller scene and see if it works when activated.)"
            sb.Append(cb.Build)
            sb.Append("<br>" & vbCrLf)

            ' The poll failure limit is a text box prefilled from gZwavePollFailures, with its
            ' caption added as plain text after the control.
            Dim tb3 As New clsJQuery.jqTextBox("PollFailures_" & zNet.HomeID, "text", _
                                zNet.gZwavePollFailures.ToString, PageName, 1, True)
            tb3.label = ""
            tb3.toolTip = "Set this to the number of failures to poll/get level commands that the device can incurr before being set to an Error/Invalid state, which can be used to trigger events so that a notification action can be carried out. Note: This limit is not affected by other command or query transmissions to the node."
            sb.Append(tb3.Build & "Poll Failure Limit")

            sb.Append(clsPageBuilder.FormEnd)
            Return sb.ToString
        Catch ex As Exception
            ' On error, this text replaces the whole form, including the part already built in sb.
            Return "Error generating Z-Health option overlay: " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Requested slider state. Whatever means no request, so ZWAPIBox picks the state from how far
    ''' the interface has initialized.
    ''' </summary>
    Enum SliderState
        Whatever = 0
        Open = 1
        Closed = 2
    End Enum

#Region "ZWAPIBox"

    ''' <summary>
    ''' Returns a one-row table inside a form named after ISet.Unique, holding one sliding tab for
    ''' the interface. A Nothing ISet returns a plain error text instead of HTML.
    ''' </summary>
    Private Function ZWAPIBox(ByRef ISet As Interface_INI_Data, _
    Optional ByVal IFSS As SliderState = SliderState.Whatever, _
    Optional ByVal NISS As SliderState = SliderState.Whatever) As String
        '//////////////////////////////////////////////////////////////////////////////////////////
        ' Summary.....: Generates the HTML for an interface slider.
        ' Parameters..: ByRef ISet as Interface_INI_Data
        ' .............: IFSS (IF slider state: Open, Closed, Whatever = Don't know)
        ' Returns.....: String
        ' Events......: Opens the interface slider when the interface is not fully initialized.
        '///////////////////////////////////////////////////////////////////////////////////////////
        Dim Z As ZWaveAPI = Nothing
        If ISet Is Nothing Then Return "Z-Wave Interface Data was NOTHING"

        Dim sb As New StringBuilder
        sb.Append(clsPageBuilder.FormStart("ID_" & ISet.Unique, "Form_" & ISet.Unique, "post"))
        sb.Append(HTML_StartTable(1, -1, 100) & vbCrLf)

        Dim Slider1 As New clsJQuery.jqSlidingTab("IF_" & ISet.Unique, PageName, False)
        Dim Sl1 As clsJQuery.tabContent = Slider1.tab
        ' An explicit Open or Closed request always wins over the interface state checked below.
        If IFSS <> SliderState.Whatever Then
            If IFSS = SliderState.Open Then
                Slider1.initiallyOpen = True
            Else
                Slider1.initiallyOpen = False
            End If
        End If

        'Initial state set by whether controller is Enabled
        If ISet.API Is Nothing Then
            ' With no request, the slider opens when there is no API object or the API is not
            ' fully initialized, and stays closed only when InitFull is true.
            If IFSS = SliderState.Whatever Then
                Slider1.initiallyOpen = True
            End If
        Else
            If ISet.API.InitFull Then
                If IFSS = SliderState.Whatever Then
                    Slider1.initiallyOpen = False
                End If
            Else
                If IFSS = SliderState.Whatever Then
                    Slider1.initiallyOpen = True
                End If
            End If
        End If

        ' The tab uses two header variants, shown when it is selected or not, and takes its body
        ' from ZWAPIBox_Slider.
        Sl1.tabName.Selected = IFSlider_Sel(ISet)
        Sl1.tabName.Unselected = IFSlider_UnSel(ISet)

        Sl1.tabContent = ZWAPIBox_Slider(ISet)

        sb.Append(HTML_StartRow & vbCrLf)
        sb.Append(HTML_StartCell("GroupSelectCell", 20, HTML_Align.LEFT) & vbCrLf)
        sb.Append(Slider1.Build)
        sb.Append("</td>" & vbCrLf)
        sb.Append("</tr>" & vbCrLf & vbCrLf)

        sb.Append("</table>" & vbCrLf & vbCrLf)
        sb.Append(clsPageBuilder.FormEnd())

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Returns the selected-tab header: the name plus one button whose ID prefix and icon depend on
    ''' state. With no API object, or an API that is neither InitFull nor InitCOM, the button is
    ''' "INIT_" with the Disable icon. InitFull gives "OFFLINE_" with a check icon. InitCOM alone
    ''' gives "OFFLINE_" with a warning icon.
    ''' </summary>
    Friend Function IFSlider_Sel(ByRef ISet As Interface_INI_Data) As String

        '//////////////////////////////////////////////////////////////////////////////////////////
        ' Summary.....: Generates the hml for an Interface Slider tab if selected.
        ' Parameters..: ByRef ISet As Interface_INI_Data
        ' Returns.....: String---the HTML of the control or plain text if it is a new interface
        '///////////////////////////////////////////////////////////////////////////////////////////
        Dim compose As New System.Text.StringBuilder
        Dim IFName As String
        Dim IFStatus As String
        Dim IFImg As String
        ' A Nothing ISet gets a placeholder name and an "(Unknown)" status instead of a button.
        If ISet Is Nothing Then
            IFName = AddNBSP(2) & "Name: (Error)"
            IFStatus = AddNBSP(10) & HTML_StartFont("#000000") & "Status: </font>" & HTML_StartFont("#D58000") & "(Unknown)</font>"
            IFImg = ""
            Return IFName & IFStatus & IFImg
        End If
        ' The NEWINTERFACE entry shows only its name and no button. Because of the trim and
        ' uppercase, " newinterface" also matches.
        If ISet.Unique.Trim.ToUpper = "NEWINTERFACE" Then
            IFName = AddNBSP(2) & "Name: " & ISet.FriendlyName 'The unique ID of a new interface is always NEWINTERFACE
            Return IFName
        End If
        Dim bu As clsJQuery.jqButton

        If ISet.API Is Nothing Then
            '-------------------------------- Controller ENABLED & Initialized = False or missing because initialization failed  -----------------------------
            bu = New clsJQuery.jqButton("INIT_" & ISet.Unique, "Initialize", PageName, True)
            bu.imagePathNormal = "\images\HomeSeer\ui\Disable.png"
            bu.imagePathPressed = bu.imagePathNormal
            bu.toolTip = "Disabled. Click this to attempt to initialize this interface/controller and bring it On-Line."
            Return AddNBSP(2) & "Name: " & ISet.FriendlyName & AddNBSP(2) & bu.Build & "<-Click to Enable"
        Else
            ' InitFull is tested before InitCOM, so an API with both set shows the fully enabled
            ' state.
            If ISet.API.InitFull Then
                '-------------------------------- Controller ENABLED & Initialized = True -----------------------------
                bu = New clsJQuery.jqButton("OFFLINE_" & ISet.Unique, "Take Offline", PageName, True)
                bu.imagePathNormal = "\images\HomeSeer\ui\Enable-Check.png"
                bu.imagePathPressed = bu.imagePathNormal
                bu.toolTip = "Enabled.  Click to take this interface/controller OFFLINE (It will not be usable.)"
                Return AddNBSP(2) & _
                        "Name: " & ISet.FriendlyName & AddNBSP(2) & bu.Build
            ElseIf ISet.API.InitCOM Then
                '-------------------------------- Controller ENABLED & Initialized = False -----------------------------
                bu = New clsJQuery.jqButton("OFFLINE_" & ISet.Unique, "Take Offline", PageName, True)
                bu.imagePathNormal = "\images\HomeSeer\ui\Warning.png"
                bu.imagePathPressed = bu.imagePathNormal
                bu.toolTip = "Trouble.  The interface is experiencing trouble initializing. Click to take this interface/controller OFFLINE (It will not be usable.)"
                Return AddNBSP(2) & _
                        "Name: " & ISet.FriendlyName & AddNBSP(2) & bu.Build
            Else
                '-------------------------------- Controller DISABLED -----------------------------
                bu = New clsJQuery.jqButton("INIT_" & ISet.Unique, "Initialize", PageName, True)
                bu.imagePathNormal = "\images\HomeSeer\ui\Disable.png"
                bu.imagePathPressed = bu.imagePathNormal
                bu.toolTip = "Disabled. Click this to attempt to initialize this interface/controller and bring it On-Line."
                Return AddNBSP(2) & _
                    "Name: " & ISet.FriendlyName & AddNBSP(2) & bu.Build
            End If
        End If
    End Function

    ''' <summary>
    ''' The unselected-tab version of IFSlider_Sel with the same four-way state choice. Its button
    ''' IDs use "INITU_" and "OFFLINEU_", so they differ from the selected header's buttons for the
    ''' same interface. Only the error and new-interface texts begin with "+ ", and there is no
    ''' leading spacing.
    ''' </summary>
    Friend Function IFSlider_UnSel(ByRef ISet As Interface_INI_Data) As String

        '//////////////////////////////////////////////////////////////////////////////////////////
        ' Summary.....: Generates the hml for an Interface Slider tab if unselected.
        ' Parameters..: ByRef ISet As Interface_INI_Data
        ' Returns.....: String---the HTML of the control or plain text if it is a new interface
        '///////////////////////////////////////////////////////////////////////////////////////////
        Dim IFName As String
        ' A Nothing ISet returns the error placeholder at once, before ISet.Unique is read.
        If ISet Is Nothing Then _
            Return "+ Name: (Error)" & AddNBSP(10) & HTML_StartFont("#000000") & "Status: </font>" & HTML_StartFont("#D58000") & "(Unknown)</font>"

        ' The same NEWINTERFACE test as in IFSlider_Sel, returning only the name.
        If ISet.Unique.Trim.ToUpper = "NEWINTERFACE" Then
            IFName = "+ Name: " & ISet.FriendlyName 'The unique ID of a new interface is always NEWINTERFACE
            Return IFName
        End If
        Dim bu As clsJQuery.jqButton

        If ISet.API Is Nothing Then
            '-------------------------------- Controller ENABLED & Initialized = False or missing because initialization failed  -----------------------------
            bu = New clsJQuery.jqButton("INITU_" & ISet.Unique, "Initialize", PageName, True)
            bu.imagePathNormal = "\images\HomeSeer\ui\Disable.png"
            bu.imagePathPressed = bu.imagePathNormal
            bu.toolTip = "Disabled. Click this to attempt to initialize this interface/controller and bring it On-Line."
            Return _
                    "Name: " & ISet.FriendlyName & AddNBSP(2) & bu.Build
        Else
            ' As in the selected header, InitFull takes precedence over InitCOM.
            If ISet.API.InitFull Then
                '-------------------------------- Controller ENABLED & Initialized = True -----------------------------
                bu = New clsJQuery.jqButton("OFFLINEU_" & ISet.Unique, "Take Offline", PageName, True)
                bu.imagePathNormal = "\images\HomeSeer\ui\Enable-Check.png"
                bu.imagePathPressed = bu.imagePathNormal
                bu.toolTip = "Enabled.  Click to take this interface/controller OFFLINE (It will not be usable.)"

                Return _
                        "Name: " & ISet.FriendlyName & AddNBSP(2) & bu.Build
            ElseIf ISet.API.InitCOM Then
                '-------------------------------- Controller ENABLED & Initialized = False -----------------------------
                bu = New clsJQuery.jqButton("OFFLINEU_" & ISet.Unique, "Take Offline", PageName, True)
                bu.imagePathNormal = "\images\HomeSeer\ui\Warning.png"
                bu.imagePathPressed = bu.imagePathNormal
                bu.toolTip = "Trouble.  The interface is experiencing trouble initializing. Click to take this interface/controller OFFLINE (It will not be usable.)"
                Return _
                        "Name: " & ISet.FriendlyName & AddNBSP(2) & bu.Build
            Else
                '-------------------------------- Controller DISABLED -----------------------------
                bu = New clsJQuery.jqButton("INITU_" & ISet.Unique, "Initialize", PageName, True)
                bu.imagePathNormal = "\images\HomeSeer\ui\Disable.png"
                bu.imagePathPressed = bu.imagePathNormal
                bu.toolTip = "Disabled. Click this to attempt to initialize this interface/controller and bring it On-Line."
                Return _
                            "Name: " & ISet.FriendlyName & AddNBSP(2) & bu.Build
            End If
        End If

    End Function

#End Region

#End Region

End Class

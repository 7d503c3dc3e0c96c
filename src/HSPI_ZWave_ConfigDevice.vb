Imports System.Text
Imports HomeSeerAPI
Imports HSZWLib.ZWAppCommandClassLib
Imports Scheduler
Imports System.Web
Imports System.Collections.Specialized
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports HSZWLib
Imports System.IO

Partial Public Class HSPI : Implements HomeSeerAPI.IPlugInAPI

    ''' <summary>
    ''' The host's device configuration page for one device: the messages ConfigDevicePost leaves, the
    ''' information and options, the node functions' buttons (and an audit's result), the firmware update section, the node settings and associations sliders
    ''' whose posts ConfigDevicePost handles (drawn open while it has them displayed for this device).
    ''' </summary>
    Public Function ConfigDevice(ByVal [ref] As Integer, ByVal user As String, ByVal userRights As Integer, ByVal newDevice As Boolean) As String Implements IPlugInAPI.ConfigDevice
        ' The page is built for the ref the host passes. If DM.Device_Get finds nothing, only
        ' ConfigDevice_GenInfo's output is returned, given Nothing and an empty network id, and
        ' none of the other sections are drawn.
        Dim zd As clsZWaveDevice = DM.Device_Get([ref])
        If zd Is Nothing Then Return ConfigDevice_GenInfo(zd, "")
        Dim NetID As String = zd.HomeID
        ' zNet is found from the device's HomeID and passed to the settings slider and the
        ' firmware section, even when Network_Get_30 returns Nothing.
        Dim zNet As clsZWNetwork_V3dot0 = DM.Network_Get_30(NetID)
        ' The spinner markup comes first and is chosen by SpinnerSpinning. ConfigDevicePost sets
        ' that flag while a function, an audit or a slider load is queued, and clears it when
        ' do_function finishes the work.
        Dim stb As New StringBuilder(Spinner(SpinnerSpinning))
        ' ConfigDeviceMessage is not cleared here, so an error left by ConfigDevicePost appears on
        ' every render until a later post resets it.
        If ConfigDeviceMessage <> "" Then stb.Append(Web_UI_Util.HTML_StartFont("#FF0000") & "<b>" & ConfigDeviceMessage & "</b></font><br>" & vbCrLf)
        ' FunctionMessage appears only when FunctionMessageNodeID equals this device's node ID. A
        ' result recorded for another node stays hidden, and the match is by node ID, not by ref.
        If FunctionMessage <> "" AndAlso FunctionMessageNodeID = zd.Node_ID Then stb.Append("<b>" & FunctionMessage & "</b><br>" & vbCrLf)
        stb.Append(ConfigDevice_GenInfo(zd, NetID))
        stb.Append(ConfigDevice_GenOptions(zd, NetID))

        ' A button for each node function that ConfigDevicePost starts: it posts the page's form (the device's ref) and its id.
        Dim Functions() As String = {"Rescan", "Remove", "Replace", "Optimize_Light", "Optimize_Regular", "Optimize_Full", "Find_Best_Interface", "AuditStart_" & [ref]}
        ' Labels must stay index-aligned with Functions, because the loop reads Labels(i) for each
        ' Functions(i); an id without a label throws while the page is built. Index 7 pairs
        ' "AuditStart_" & ref, such as "AuditStart_42" for ref 42, with "Audit". ConfigDevicePost
        ' accepts an audit key only when it ends in "_" plus the page's ref.
        Dim Labels() As String = {"Rescan", "Remove Failed Node", "Replace Failed Node", "Optimize (Light)", "Optimize", "Optimize (Full)", "Find Best Interface", "Audit"}
        ' The functions block is a one-column table: a header row, then one left-aligned cell
        ' holding every button, closed by the literal markup after the loop.
        stb.Append(Web_UI_Util.HTML_StartTable(0) & Web_UI_Util.HTML_StartRow() & Web_UI_Util.HTML_StartCell("tableheader", 1) & "Functions</td></tr>" & vbCrLf)
        stb.Append(Web_UI_Util.HTML_StartRow() & Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT))
        For i As Integer = 0 To Functions.Length - 1
            ' Each button posts to "deviceutility". Its id arrives in ConfigDevicePost as a form
            ' key such as "Rescan" or "Optimize_Full", which first raises bDoAudit and is then
            ' turned into ConfigDeviceFunction.
            stb.Append(New clsJQuery.jqButton(Functions(i), Labels(i), "deviceutility", True).Build & vbCrLf)
        Next
        stb.Append("</td></tr></table>" & vbCrLf)
        ' The audit's result, shown once: the next function posted for this device then runs that function.
        If AuditRef = [ref] Then stb.Append(AuditResult) : AuditRef = 0

        ' "node_settings_slider" is the form key ConfigDevicePost reads for "tab_open" and
        ' "tab_close". Both tab names are the same, so the title does not change when the slider
        ' opens.
        Dim SetTab As New clsJQuery.jqSlidingTab("node_settings_slider", "deviceutility", True)
        SetTab.tab.tabName.Unselected = "Node Settings"
        SetTab.tab.tabName.Selected = "Node Settings"
        ' The slider is open only when it was opened for this ref. NodeSettingsRef is set from the
        ' device's dvRef when the slider opens and cleared on close or when a function button is
        ' posted, so another device's page draws it closed.
        SetTab.initiallyOpen = NodeSettingsDisplayed AndAlso NodeSettingsRef = [ref]
        ' Content is generated only for an open slider, so a closed one costs no ZWave_Settings
        ' call. Opening goes through ConfigDevicePost, which sets the flags and asks for a
        ' callback so that this render includes the content.
        If SetTab.initiallyOpen Then SetTab.tab.AddContent(SettingsPage.ZWave_Settings(zNet, zd, "deviceutility"))
        stb.Append(SetTab.Build & vbCrLf)

        Dim AssTab As New clsJQuery.jqSlidingTab("node_associations_slider", "deviceutility", True)
        AssTab.tab.tabName.Unselected = "Node Associations"
        AssTab.tab.tabName.Selected = "Node Associations"
        ' The associations slider follows the same rule with NodeAssociationsDisplayed and
        ' NodeAssocRef. ConfigDevicePost clears the settings flag when this one opens, so at most
        ' one slider is drawn open.
        AssTab.initiallyOpen = NodeAssociationsDisplayed AndAlso NodeAssocRef = [ref]
        ' Manage_ZWave_Assoc is called only when the slider is open. Submits from its content are
        ' forwarded by ConfigDevicePost to Manage_ZWave_Ass_Post.
        If AssTab.initiallyOpen Then AssTab.tab.AddContent(AssPage.Manage_ZWave_Assoc(zd))
        stb.Append(AssTab.Build & vbCrLf)

        ' The firmware section comes last. Its FirmRef, FirmwareID, FirmFile_ and firmwarefile
        ' posts are handled in ConfigDevicePost's second pass, and a started update keeps that
        ' method returning CallbackTimer.
        stb.Append(ConfigDevice_FirmwareUpdate(zd, zNet))
        Return stb.ToString
    End Function

    ''' <summary>
    ''' Handles every post from the device page in stages, sharing fields with ConfigDevice and with
    ''' its own later calls. The stages are a cancel and battery check, the pending-work checks, a
    ''' second pass for flags and firmware keys, and either the function-button branch or the third
    ''' pass for option fields. Then come the slider and association checks, do_function and the
    ''' function-button scan. It returns CallbackTimer while work is pending, so the next call
    ''' resumes it, and CallbackOnce once that work or an error has ended. DoneAndCancel and
    ''' DoneAndSave come from the page's cancel and save ids.
    ''' </summary>
    Public Function ConfigDevicePost(ByVal [ref] As Integer, ByVal data As String, ByVal user As String, ByVal userRights As Integer) As Enums.ConfigDevicePostReturn Implements IPlugInAPI.ConfigDevicePost
        'this is where we get the post from the config device page

        Dim i As Integer
        Dim idRef As Integer
        Dim newChangeTo As Integer
        Dim devRef As Integer
        Dim parts As NameValueCollection
        Dim key As String = ""
        Dim value As String = ""
        Dim refIdFound As Boolean = False
        Dim isBattery As Boolean = False
        Dim hasAssocDelete As Boolean = False
        ' ParseQueryString decodes the URL-encoded post into a NameValueCollection. A repeated key
        ' is merged into one comma-joined value, and a bare token with no "=" is stored under a
        ' Nothing key, which each loop below skips.
        parts = HttpUtility.ParseQueryString(data)
        Dim DoNewPollchange As Boolean = False
        Dim DoRemovePollChange As Boolean = False
        ' -1 means no usable PCRemove_ index was posted; the remove step later runs only for an
        ' index of 0 or more.
        Dim RemovePollRateIndex As Integer = -1
        ' Date.MinValue marks that no New_ChangeAt was parsed. The add step compares against
        ' Nothing, which for a Date is that same MinValue.
        Dim newChangeAt As DateTime = Date.MinValue
        ' Any function button sets this, not only the Audit button. It replaces the third
        ' (options) pass with closing both sliders, and later either schedules an audit (when
        ' AuditRef matches) or picks the function from the posted keys.
        Dim bDoAudit As Boolean = False
        Dim zwDevice As clsZWaveDevice = Nothing
        Dim zwNetwork As clsZWNetwork_V3dot0 = Nothing
        Dim hasAssocSubmit As Boolean = False
        Dim batteryOK As Integer

        Try
            'first, check for a cancel and for battery devices
            For i = 0 To parts.Count - 1
                key = parts.GetKey(i)
                value = parts.Item(key).Trim

                If (key Is Nothing) Then Continue For
                If (String.IsNullOrEmpty(key.Trim)) Then Continue For
                If (value Is Nothing) Then value = ""
                ' A cancel is any "id" whose value ends in "_cancel" in any case. It clears
                ' FunctionMessage and ends the page before any other key, any pending interface
                ' reassignment or any pending function is looked at. zdFunction and
                ' ConfigDeviceFunction are left as they are.
                If (key.Trim.ToLower = "id") AndAlso (value.Trim.ToLower.EndsWith("_cancel")) Then
                    FunctionMessage = ""
                    Return Enums.ConfigDevicePostReturn.DoneAndCancel
                End If

                Try
                    ' "battery_ok_" is 11 characters, so Substring(11) of "battery_ok_5" is "5"
                    ' and Battery_OK becomes 5; a non-numeric tail gives 0. Any such key also sets
                    ' isBattery, which later opens the settings slider as if "tab_open" had been
                    ' posted.
                    If (key.StartsWith("battery_ok_")) Then
                        isBattery = True
                        Try
                            batteryOK = Convert.ToInt32(key.Substring(11))
                        Catch ex As Exception
                            batteryOK = 0
                        End Try
                        ' isBattery stays set even when SettingsPage is Nothing and the number is
                        ' not passed on.
                        If SettingsPage IsNot Nothing Then
                            SettingsPage.Battery_OK = batteryOK
                        End If

                    End If
                Catch ex As Exception
                    Util.LogError("Exception in Z-Wave ConfigDevicePost(Battery Device OK): " & ex.Message)
                    ConfigDeviceMessage = "Exception in Z-Wave ConfigDevicePost(Battery Device OK): " & ex.Message
                End Try
            Next

            ' A remote interface reassignment (SPIF, started by the RemoteInterface_ branch of the
            ' third pass) takes priority over everything but cancel. While SPIF.Running,
            ' CallbackTimer makes this check repeat on the next call. Once it stops, SPIF.Result
            ' picks the message, SPIF is dropped, and the page goes back to Tabs with
            ' CallbackOnce.
            If (SPIF IsNot Nothing) AndAlso (OptionsSpinnerSpinning = True) Then
                'the interface device is currently being reassigned
                If SPIF.Running Then
                    Return Enums.ConfigDevicePostReturn.CallbackTimer
                Else
                    OptionsSpinnerSpinning = False

                    If SPIF.Result Then
                        ConfigDeviceMessage = "Remote Interface Re-Assignment Completed Successfully."
                    Else
                        ConfigDeviceMessage = "The remote interface re-assignment did not complete successfully."
                    End If

                    SPIF = Nothing
                    ReturnTo(CDReturnTo.Tabs)
                    Return Enums.ConfigDevicePostReturn.CallbackOnce
                End If
            Else
                ' With no reassignment in progress the options spinner flag is cleared here,
                ' whatever SPIF holds.
                OptionsSpinnerSpinning = False
                ' Work left queued by an earlier call (zdFunction set and ConfigDeviceFunction not
                ' Nada) jumps straight to do_function and skips the second and third passes. Form
                ' fields posted while it is pending are therefore not applied. This jump is how
                ' Rescan, Remove, Replace, association and settings work are carried across
                ' CallbackTimer calls.
                If zdFunction IsNot Nothing AndAlso ConfigDeviceFunction <> eConfigDeviceFunction.Nada Then
                    GoTo do_function
                End If
            End If


        Catch ex As Exception
            ' Every stage's Catch has the same shape: log, put the text in ConfigDeviceMessage,
            ' return to Nowhere and end with CallbackOnce. A failure in one stage therefore skips
            ' every later stage of the post.
            Util.LogError("Exception in Z-Wave ConfigDevicePost(Cancel check and Function): " & ex.Message)
            ConfigDeviceMessage = "Exception in Z-Wave ConfigDevicePost (Cancel check and Function): " & ex.Message
            ReturnTo(CDReturnTo.Nowhere)
            Return Enums.ConfigDevicePostReturn.CallbackOnce
        End Try

        ' The second pass gathers what later stages need (the form's ref, poll change times,
        ' function buttons, association markers) and acts at once on firmware keys. Inside its
        ' loop, only an id ref mismatch and a sent firmware request return early.
        Try
            'second pass -- pairs and flags
            For i = 0 To parts.Count - 1
                key = parts.GetKey(i)
                value = parts.Item(key).Trim

                If (key Is Nothing) Then Continue For
                If (String.IsNullOrEmpty(key.Trim)) Then Continue For

                ' A key starting with "getassoc_" in any case, or exactly "zwave_destination",
                ' marks an associations form submit. hasAssocSubmit later sends the whole raw post
                ' to the associations handler.
                If (key.Trim.ToLower.StartsWith("getassoc_")) Then
                    hasAssocSubmit = True
                ElseIf (key = "zwave_destination") Then
                    hasAssocSubmit = True
                ElseIf (key.Trim.ToLower = "ref") Then ' A device ref
                    Try
                        devRef = Convert.ToInt32(value.Trim)
                    Catch ex As Exception
                        devRef = -1
                    End Try
                ElseIf (key.Trim.ToLower = "firmwarefile") Then
                    Dim uploadTempFile As String = parts.Item("uploader_temp_file")
                    ' The upload is used only when the temp file exists and its full path starts,
                    ' ignoring case, with Path.GetTempPath. Otherwise the key is ignored and no
                    ' device is changed.
                    If File.Exists(uploadTempFile) AndAlso Path.GetFullPath(uploadTempFile).StartsWith(Path.GetTempPath, StringComparison.OrdinalIgnoreCase) Then
                        Dim uploadOriginalFile As String = parts.Item("uploader_original_file")
                        If (uploadOriginalFile <> "") Then
                            'set the firmware file
                            Dim dir = Path.GetDirectoryName(uploadTempFile)
                            Dim dest = Path.Combine(dir, Path.GetFileName(uploadOriginalFile))
                            If (File.Exists(dest)) Then
                                File.Delete(dest)
                            End If
                            File.Move(uploadTempFile, dest)
                            ' Unless an earlier key in this pass already set zwDevice, the device
                            ' comes from the "ref" form field. A missing or bad ref leaves the
                            ' moved file with no device's Firmware_File pointing at it.
                            If (zwDevice Is Nothing) Then
                                Try
                                    zwDevice = DM.Device_Get(Convert.ToInt32(parts.Item("ref")))
                                Catch ex As Exception
                                    zwDevice = Nothing
                                End Try
                            End If
                            If (Not zwDevice Is Nothing) Then
                                zwDevice.Firmware_File = dest
                            End If
                        End If
                    End If
                ElseIf (key.Trim.ToLower = "id") Then ' and it's a reference already
                    ' Only the first "id" shaped "Ref_<number>" is checked. It is split on "_" and
                    ' the second piece is parsed, so "Ref_42" gives 42. A result of 0 or a parse
                    ' failure is ignored. A positive number that differs from the host's ref ends
                    ' the whole post with an error and a return to Options.
                    If (value.StartsWith("Ref_")) AndAlso Not refIdFound Then
                        ' yes-- find the dev ref
                        Dim parts2() As String

                        Try
                            parts2 = Split(value, "_")
                            If parts2 IsNot Nothing AndAlso parts2.Length > 1 Then
                                idRef = Convert.ToInt32(parts2(1).Trim)
                            End If
                        Catch ex As Exception
                            idRef = 0
                        End Try
                        If (idRef > 0) Then
                            refIdFound = True
                            If (idRef <> [ref]) Then
                                ConfigDeviceMessage = "Received data from Config Device for device with reference " & idRef.ToString & " but HomeSeer indicated this is for " & [ref].ToString & ". Cannot continue."
                                ReturnTo(CDReturnTo.Options)
                                Return Enums.ConfigDevicePostReturn.CallbackOnce
                            End If
                        End If
                    Else
                        ' Any other "id" value, including a second Ref_ id, is read as a firmware
                        ' button. Its device comes from the separate "FirmRef" field, not from
                        ' ref. A missing or non-numeric FirmRef gives -1, and the button is
                        ' ignored.
                        Dim devRef2 As Integer = 0
                        Try
                            devRef2 = Convert.ToInt32(parts.Item("FirmRef"))
                        Catch ex As Exception
                            devRef2 = -1
                        End Try
                        If (devRef2 > 0) Then
                            zwDevice = Nothing
                            Try
                                zwDevice = DM.Device_Get(devRef2)
                            Catch ex As Exception
                                zwDevice = Nothing
                            End Try
                            If (Not zwDevice Is Nothing) Then
                                Select Case value.Trim
                                    ' Resume only clears the abort flag and marks an update as
                                    ' running; no frame is sent here.
                                    Case "FirmwareResume"
                                        zwDevice.Firmware_Abort = False
                                        FirmwareUpdateInProgress = True
                                        Exit Select
                                    Case "FirmwareCancel"
                                        Dim settingKey = ""
                                        ' The stored firmware file lives in section
                                        ' "Firmware_Update" under HomeID & "_" & node number, so
                                        ' node 12 uses "<HomeID>_12". Cancel empties that entry
                                        ' and resets every firmware field, the same reset the
                                        ' FirmFile_ branch does when the file changes.
                                        settingKey = zwDevice.ZWRoot.HomeID & "_" & zwDevice.Node_ID.ToString
                                        Util.SaveINISetting("Firmware_Update", settingKey, "", "")
                                        zwDevice.Firmware_ID = 0
                                        zwDevice.Firmware_CRC = 0
                                        zwDevice.Firmware_Abort = False
                                        zwDevice.Firmware_Record_Sent = 0
                                        zwDevice.Firmware_Report = Nothing
                                        zwDevice.Firmware_Status = ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS.Uninitialized
                                        zwDevice.FIRMWARE_UPDATE = Nothing
                                        FirmwareUpdateInProgress = False
                                        Exit Select
                                    Case "FirmwareAbort"
                                        ' Abort sets only the device's abort flag and clears
                                        ' FirmwareUpdateInProgress; the ID, CRC, record count and
                                        ' report are kept.
                                        zwDevice.Firmware_Abort = True
                                        FirmwareUpdateInProgress = False
                                        Exit Select
                                    Case "FirmwareStart"
                                        ' Start resets the status first. If Firmware_CRC is 0
                                        ' nothing is sent and the status stays Uninitialized, so
                                        ' an update request needs a known CRC.
                                        zwDevice.Firmware_Status = ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS.Uninitialized
                                        If (zwDevice.Firmware_CRC <> 0) Then
                                            Dim mfr() As Byte = New Byte(1) {}
                                            Dim id() As Byte = New Byte(1) {}
                                            Dim oldcrc() As Byte = New Byte(1) {}
                                            Dim md() As Byte
                                            Try
                                                ' The manufacturer field is two bytes from
                                                ' BitConverter.GetBytes, swapped so the higher byte
                                                ' comes first. When Firmware_MFG is 30 that value
                                                ' itself is used: on a little-endian host its bytes
                                                ' 1E 00 00 00 give mfr = {&H00, &H1E}. Otherwise the
                                                ' root device's Manufacturer_ID is split the same
                                                ' way.
                                                If (zwDevice.Firmware_MFG = 30) Then
                                                    md = System.BitConverter.GetBytes(30)
                                                Else
                                                    md = BitConverter.GetBytes(zwDevice.ZWRoot.Manufacturer_ID)
                                                End If

                                                If (md IsNot Nothing) AndAlso (md.Length > 1) Then
                                                    mfr(0) = md(1)
                                                    mfr(1) = md(0)

                                                    ' ID and CRC go low byte first, unlike the
                                                    ' manufacturer bytes. A Firmware_ID of &H1A2B gives
                                                    ' id = {&H2B, &H1A}, and a CRC of &H1234 gives
                                                    ' oldcrc = {&H34, &H12}. Each mask leaves at most
                                                    ' 255, so Convert.ToByte accepts it.
                                                    id(0) = Convert.ToByte(zwDevice.Firmware_ID And &HFF)
                                                    id(1) = Convert.ToByte((zwDevice.Firmware_ID And &HFF00) >> 8)

                                                    If (zwDevice.Firmware_CRC <> 0) Then
                                                        oldcrc(0) = Convert.ToByte(zwDevice.Firmware_CRC And &HFF)
                                                        oldcrc(1) = Convert.ToByte((zwDevice.Firmware_CRC And &HFF00) >> 8)
                                                        ' The status becomes Requires_authentication before
                                                        ' the request is sent. The last check of this method
                                                        ' therefore keeps answering CallbackTimer on later
                                                        ' calls. After sending, the byte counter is reset
                                                        ' and CallbackTimer ends this post in the middle of
                                                        ' the loop.
                                                        zwDevice.Firmware_Status = ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS.Requires_authentication
                                                        zwDevice.API.App.FIRMWARE_UPDATE_MD_FIRMWARE_UPDATE_REQUEST_GET(zwDevice.Node_ID, mfr, id, oldcrc)
                                                        zwDevice.Firmware_Byte_Count = 0
                                                        FirmwareUpdateInProgress = True
                                                        Return Enums.ConfigDevicePostReturn.CallbackTimer
                                                    End If
                                                End If
                                                ' The empty Catch drops any error while building or
                                                ' sending. The status is left at Uninitialized, or
                                                ' at Requires_authentication if the send call itself
                                                ' threw.
                                                Exit Select
                                            Catch
                                            End Try
                                        End If
                                        Exit Select
                                End Select
                            End If
                        End If
                    End If
                ElseIf (key.Trim = "New_ChangeTo") Then
                    'hh:mm:ss format
                    Dim tspnChangeTo As TimeSpan
                    Try
                        ' The value is kept as whole seconds, so "00:05:00" gives 300; an
                        ' unparsable value leaves 0. A bare number such as "5" parses as 5 days,
                        ' which is 432000 seconds.
                        If TimeSpan.TryParse(value.Trim, tspnChangeTo) Then
                            newChangeTo = Convert.ToInt32(tspnChangeTo.TotalSeconds)
                        End If
                    Catch
                    End Try
                ElseIf (key.Trim = "New_ChangeAt") Then
                    'hh:mm:ss format
                    Try
                        ' A time-only string such as "18:00:00" parses to today at 18:00. A
                        ' failure leaves Date.MinValue, which stops the add step.
                        If Date.TryParse(value.Trim, newChangeAt) = False Then newChangeAt = Date.MinValue
                    Catch
                        newChangeAt = Date.MinValue
                    End Try
                ElseIf (key.Trim = "PCAdd") Then
                    ' PCAdd only raises a flag. The entry is built after the third pass, once
                    ' New_ChangeAt and New_ChangeTo have both been read, in whatever order they
                    ' were posted.
                    DoNewPollchange = True
                ElseIf (key.Trim = "PCAddNew") Then
                    ShowAddNewPollRate = True
                ElseIf (key.Trim.StartsWith("PCRemove_")) Then
                    'key will be in the form PCRemove_##### where ##### is the index of the poll change to remove
                    Try
                        ' "PCRemove_" is 9 characters, so Mid from position 10 takes the index:
                        ' "PCRemove_3" gives 3. The index counts entries in the sorted poll change
                        ' list.
                        RemovePollRateIndex = Convert.ToInt32(Mid(key, 10))
                    Catch
                        RemovePollRateIndex = -1
                    End Try

                    If RemovePollRateIndex < 0 Then Continue For
                    DoRemovePollChange = True
                ElseIf (key.StartsWith("AuditStart_")) Then
                    ' Only the page's own ref counts: "AuditStart_42" on ref 42 sets bDoAudit and
                    ' AuditRef = 42. ConfigDevice then shows AuditResult once for that ref. A key
                    ' for another ref is ignored.
                    If key.EndsWith("_" & [ref].ToString) Then
                        bDoAudit = True
                        AuditRef = [ref]
                    End If
                ElseIf (key.Trim = "Rescan") Then
                    ' These buttons raise only bDoAudit here. Which function runs is decided after
                    ' do_function, by scanning the keys again.
                    bDoAudit = True
                ElseIf (key.Trim = "Remove") Then
                    bDoAudit = True
                ElseIf (key.Trim = "Replace") Then
                    bDoAudit = True
                ElseIf (key.Trim = "ReplaceAbort") Then
                    ' This acts at once when a failed-node object exists. While a Replace is
                    ' pending this pass is skipped, and do_function looks for "ReplaceAbort" in
                    ' the raw data instead.
                    If RemoveFailedNodeObject IsNot Nothing Then
                        RemoveFailedNodeObject.ReplaceFailedNodeAbort()
                    End If
                ElseIf (key.Trim = "Optimize_Light") Then
                    bDoAudit = True
                ElseIf (key.Trim = "Optimize_Regular") Then
                    bDoAudit = True
                ElseIf (key.Trim = "Optimize_Full") Then
                    bDoAudit = True
                ElseIf (key.Trim = "Find_Best_Interface") Then
                    bDoAudit = True
                ElseIf (key.Trim.StartsWith("FirmFile_")) Then
                    'the key will be "FirmFile_#####"
                    'the value will be the ini setting which is, or will be, the file
                    zwDevice = Nothing
                    Try
                        ' "FirmFile_" is 9 characters, so Substring(9) of "FirmFile_42" is "42",
                        ' the ref of the device whose file setting is stored.
                        zwDevice = DM.Device_Get(Convert.ToInt32(key.Trim.Substring(9)))
                    Catch
                        zwDevice = Nothing
                    End Try
                    If zwDevice IsNot Nothing Then
                        Dim currVal = ""
                        Dim settingKey = ""
                        Try
                            settingKey = zwDevice.ZWRoot.HomeID & "_" & zwDevice.Node_ID.ToString
                            currVal = Util.GetINISetting("Firmware_Update", settingKey, "")
                            If (currVal Is Nothing) Then
                                currVal = ""
                            End If
                            ' The setting is written on every post, but the firmware state is
                            ' reset only when the trimmed value differs from the stored one.
                            ' Reposting the same file keeps a known ID and CRC.
                            Util.SaveINISetting("Firmware_Update", settingKey, value, "")
                            If (value.Trim <> currVal.Trim) Then
                                zwDevice.Firmware_ID = 0
                                zwDevice.Firmware_CRC = 0
                                zwDevice.Firmware_Abort = False
                                zwDevice.Firmware_Record_Sent = 0
                                zwDevice.Firmware_Report = Nothing
                                zwDevice.Firmware_Status = ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS.Uninitialized
                                zwDevice.FIRMWARE_UPDATE = Nothing
                            End If
                        Catch ex As Exception
                            Util.LogDebug("Exception setting firmware update file for " & Util.DeviceName(zwDevice) & ":=" & ex.Message)
                        End Try
                    End If
                ElseIf (key.Trim = "FirmwareID") Then
                    'requires the devref and then: 
                    'get the actual firmware ID in hex format--it needs to be converted
                    Dim devRef2 As Integer = 0
                    Try
                        ' FirmwareID finds its device through the same FirmRef field.
                        devRef2 = Convert.ToInt32(parts.Item("FirmRef"))
                    Catch ex As Exception
                        devRef2 = -1
                    End Try
                    If (devRef2 > 0) Then
                        zwDevice = Nothing
                        Try
                            zwDevice = DM.Device_Get(devRef2)
                        Catch ex As Exception
                            zwDevice = Nothing
                        End Try
                        If (Not zwDevice Is Nothing) Then
                            ' The status and ID are cleared before parsing. The value is read as
                            ' hex, so "1A2B" gives 6699. An invalid value, a value over FFFF or a
                            ' zero leaves Firmware_ID at 0.
                            zwDevice.Firmware_Status = ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS.Uninitialized
                            zwDevice.Firmware_ID = 0
                            Dim newID As UInt16 = 0
                            Try
                                newID = Convert.ToUInt16(value.Trim, 16)
                            Catch ex As Exception
                                newID = 0
                            End Try
                            If newID <> 0 Then zwDevice.Firmware_ID = newID
                        End If
                    End If
                End If
            Next

        Catch ex As Exception
            Util.LogError("Exception in Z-Wave ConfigDevicePost(Pairs and Flags): " & ex.Message)
            ConfigDeviceMessage = "Exception in Z-Wave ConfigDevicePost(Pairs and Flags): " & ex.Message
            ReturnTo(CDReturnTo.Nowhere)
            Return Enums.ConfigDevicePostReturn.CallbackOnce
        End Try

        Try
            ' Either the function-button branch or the options pass runs here, never both in one
            ' call. The button branch closes any open slider so that ConfigDevice draws it closed
            ' and nothing is forwarded to it.
            If (bDoAudit) Then
                '...leave page as-is
                If (NodeSettingsDisplayed) Then
                    NodeSettingsDisplayed = False
                    NodeSettingsRef = 0
                End If
                If (NodeAssociationsDisplayed) Then
                    NodeAssociationsDisplayed = False
                    NodeAssocRef = 0
                End If
            Else
                'third pass: settings pages
                For i = 0 To parts.Count - 1
                    ' The third pass reads option keys that end in a device ref. Each acts only
                    ' when that ref matches the host's ref, except RemoteInterface_. The first one
                    ' that fails returns with an error.
                    key = parts.GetKey(i)
                    value = parts.Item(key).Trim

                    If (key Is Nothing) Then Continue For
                    If (String.IsNullOrEmpty(key.Trim)) Then Continue For
                    'the values could be blank
                    If (value Is Nothing) Then value = ""

                    ' del_ keys are collected only in this pass, so an association delete is
                    ' recognised only when no function button was posted.
                    If (key.StartsWith("del_")) Then
                        hasAssocDelete = True
                    End If

                    If (key.StartsWith("Opt_NodeID_")) Then
                        'changing the node number for a device--"Set to node <value>
                        Try
                            ConfigDeviceMessage = ""
                            FunctionMessage = ""

                            Dim devRef2 As Integer
                            Try
                                ' "Opt_NodeID_" is 11 characters, so Mid from 12 gives the ref:
                                ' "Opt_NodeID_42" gives 42. A key with no ref or another device's
                                ' ref is skipped.
                                devRef2 = Convert.ToInt32(Mid(key, 12).Trim)
                            Catch ex As Exception
                                devRef2 = 0
                            End Try
                            If (devRef2 <= 0) Then Continue For
                            If (devRef2 <> [ref]) Then Continue For

                            'this is for the device!
                            Dim byteVal As Short
                            'if the value isn't 0-255 then we continue
                            Try
                                ' The node number must be 0 to 255. Convert.ToByte throws on
                                ' "256", "-1" or text, which stores -1 in the Short and skips the
                                ' key.
                                byteVal = Convert.ToByte(value.Trim)
                            Catch ex As Exception
                                byteVal = -1
                            End Try
                            If (byteVal < 0) Then Continue For

                            Try
                                zwDevice = DM.Device_Get(devRef2)
                            Catch ex As Exception
                                zwDevice = Nothing
                            End Try

                            If (Not zwDevice Is Nothing) Then
                                ' Only a parent device may change node; a child is refused with an
                                ' error and the post ends in Options.
                                If (Not zwDevice.PARENT) Then
                                    ConfigDeviceMessage = "Error: Node number changes cannot be made on child devices."
                                    ReturnTo(CDReturnTo.Options)
                                    Return Enums.ConfigDevicePostReturn.CallbackOnce
                                End If

                                ' 0 detaches the device and each associated device through
                                ' SetNonNode, all with the parent's HomeIDRaw.
                                If byteVal = 0 Then
                                    zwDevice.SetNonNode(zwDevice.HomeIDRaw)
                                    If zwDevice.HSDV IsNot Nothing Then
                                        If (zwDevice.HSDV.AssociatedDevices_Count(hs) > 0) Then
                                            Dim zwChild2 As clsZWaveDevice = Nothing
                                            For Each rc2 As Integer In zwDevice.HSDV.AssociatedDevices(hs)
                                                zwChild2 = DM.Device_Get(rc2)
                                                If zwChild2 IsNot Nothing Then
                                                    zwChild2.SetNonNode(zwDevice.HomeIDRaw)
                                                End If
                                            Next
                                        End If
                                    End If
                                Else
                                    'need to test for node ID validity
                                    If (ZWave_Utils.ValidNode(byteVal)) Then
                                        ' A nonzero number that ValidNode rejects does nothing and
                                        ' shows no message. Otherwise the parent is moved first,
                                        ' and a failure there stops before any child is touched.
                                        ' Each associated device then gets the same node, and
                                        ' their results are not checked.
                                        If Not zwDevice.SetToNode(zwDevice.HomeIDRaw, Convert.ToByte(byteVal)) Then
                                            ConfigDeviceMessage = "Error: Failed to set " & Util.DeviceName(zwDevice) & " to node " & byteVal.ToString
                                            ReturnTo(CDReturnTo.Options)
                                            Return Enums.ConfigDevicePostReturn.CallbackOnce
                                        End If

                                        If zwDevice.HSDV IsNot Nothing Then
                                            If (zwDevice.HSDV.AssociatedDevices_Count(hs) > 0) Then
                                                Dim zwChild As clsZWaveDevice = Nothing
                                                For Each rc As Integer In zwDevice.HSDV.AssociatedDevices(hs)
                                                    zwChild = DM.Device_Get(rc)
                                                    If zwChild IsNot Nothing Then
                                                        zwChild.SetToNode(zwDevice.HomeIDRaw, Convert.ToByte(byteVal))
                                                    End If
                                                Next
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Catch ex As Exception
                            Util.LogError("Exception in Z-Wave ConfigDevicePost(NodeID Change): " & ex.Message)
                            ConfigDeviceMessage = "Exception in Z-Wave ConfigDevicePost(NodeID Change): " & ex.Message
                            ReturnTo(CDReturnTo.Nowhere)
                            Return Enums.ConfigDevicePostReturn.CallbackOnce
                        End Try
                    ElseIf (key.StartsWith("Opt_Network_")) Then
                        'changing the network for a device
                        Try
                            ConfigDeviceMessage = ""
                            FunctionMessage = ""
                            ' Options is chosen as the return place before the ref is checked, so
                            ' a key for another ref still sets it.
                            ReturnTo(CDReturnTo.Options)

                            Dim devRef2 As Integer
                            Try
                                ' "Opt_Network_" is 12 characters; Mid from 13 gives the ref.
                                devRef2 = Convert.ToInt32(Mid(key, 13).Trim)
                            Catch ex As Exception
                                devRef2 = 0
                            End Try
                            If (devRef2 <= 0) Then Continue For
                            If (devRef2 <> [ref]) Then Continue For

                            'this is for the device!
                            Try
                                zwDevice = DM.Device_Get(devRef2)
                            Catch ex As Exception
                                zwDevice = Nothing
                            End Try
                            If (Not zwDevice Is Nothing) Then
                                ' The posted network id is upper-cased before Network_Get_30 is
                                ' called. A found network detaches the device onto that network's
                                ' HomeIDRaw. An unknown id changes nothing and shows no message.
                                Dim newVal As String = value.Trim.ToUpper
                                If Not String.IsNullOrEmpty(newVal.Trim) Then
                                    Try
                                        zwNetwork = DM.Network_Get_30(newVal)
                                    Catch ex As Exception
                                        zwNetwork = Nothing
                                    End Try

                                    If Not zwNetwork Is Nothing Then
                                        zwDevice.SetNonNode(zwNetwork.HomeIDRaw)
                                    End If
                                End If
                            End If
                        Catch ex As Exception
                            Util.LogError("Exception in Z-Wave ConfigDevicePost(Network): " & ex.Message)
                            ConfigDeviceMessage = "Exception in Z-Wave ConfigDevicePost(Network): " & ex.Message
                            ReturnTo(CDReturnTo.Nowhere)
                            Return Enums.ConfigDevicePostReturn.CallbackOnce
                        End Try
                    ElseIf (key.StartsWith("Opt_PollRate_")) Then
                        'changing the poll rate for the device
                        Try
                            ConfigDeviceMessage = ""
                            FunctionMessage = ""
                            ReturnTo(CDReturnTo.Options)

                            Dim devRef2 As Integer
                            Try
                                ' "Opt_PollRate_" is 13 characters; Mid from 14 gives the ref.
                                devRef2 = Convert.ToInt32(Mid(key, 14).Trim)
                            Catch ex As Exception
                                devRef2 = 0
                            End Try
                            If (devRef2 <= 0) Then Continue For
                            If (devRef2 <> [ref]) Then Continue For

                            'this is for the device!
                            Try
                                zwDevice = DM.Device_Get(devRef2)
                            Catch ex As Exception
                                zwDevice = Nothing
                            End Try
                            If (Not zwDevice Is Nothing) Then
                                Try
                                    'hh:mm:ss format
                                    Dim tspn As TimeSpan
                                    ' The rate is stored in whole seconds ("00:10:00" gives 600),
                                    ' the poll counter goes back to 0, and DoDBConfigItem saves
                                    ' the device. An unparsable value changes nothing.
                                    If (TimeSpan.TryParse(value, tspn)) Then
                                        zwDevice.ZWData.PollRate = Convert.ToInt32(tspn.TotalSeconds)
                                        zwDevice.ZWData.PollCounter = 0
                                        DoDBConfigItem(Util.DBDoWhat.SaveZWDevice, zwDevice, zwDevice.dvRef)
                                    End If
                                Catch
                                End Try
                            End If
                        Catch ex As Exception
                            Util.LogError("Exception in Z-Wave ConfigDevicePost(Poll Rate): " & ex.Message)
                            ConfigDeviceMessage = "Exception in Z-Wave ConfigDevicePost(Poll Rate): " & ex.Message
                            ReturnTo(CDReturnTo.Nowhere)
                            Return Enums.ConfigDevicePostReturn.CallbackOnce
                        End Try
                    ElseIf (key.StartsWith("RemoteInterface_")) Then
                        Try
                            Dim devRef2 As Integer
                            Try
                                ' "RemoteInterface_" is 16 characters, so Mid from 17 gives a
                                ' device ref. This ref is not compared with the host's ref.
                                devRef2 = Convert.ToInt32(Mid(key, 17))
                            Catch ex As Exception
                                devRef2 = 0
                            End Try
                            If (devRef2 <= 0) Then Continue For

                            Try
                                zwDevice = DM.Device_Get(devRef2)
                            Catch ex As Exception
                                zwDevice = Nothing
                            End Try

                            If zwDevice Is Nothing Then Continue For
                            If zwDevice.ZWRoot Is Nothing Then Continue For

                            ' "-1" sets the root's Set_Remote_Interface flag without reassigning.
                            ' Any other value is read as a node byte. Text outside 0-255 throws,
                            ' and the Catch then also sets the flag True.
                            If value.Trim = "-1" Then
                                zwDevice.ZWRoot.Set_Remote_Interface = True
                            Else
                                Try
                                    Dim network As clsZWNetwork_V3dot0 = Nothing
                                    Try
                                        network = DM.Network_Get(zwDevice.HomeIDRaw)
                                    Catch ex As Exception
                                        network = Nothing
                                    End Try

                                    Dim node As Byte = Convert.ToByte(value.Trim)

                                    If Not network Is Nothing Then
                                        ' Work starts only on a real change. The network's
                                        ' Remote_Interface_ID for this node is updated, a
                                        ' clsSmallProcInterfaceReassign is started, and
                                        ' CallbackTimer is returned, so later calls poll SPIF in
                                        ' the first pass. Posting the current value clears
                                        ' Set_Remote_Interface instead.
                                        If node <> network.Remote_Interface_ID(zwDevice.Node_ID) Then
                                            network.Remote_Interface_ID(zwDevice.Node_ID) = node
                                            zwDevice.API()
                                            OptionsSpinnerSpinning = True
                                            SPIF = New clsSmallProcInterfaceReassign(zwDevice, network.gZWave)
                                            SPIF.Start()
                                            ReturnTo(CDReturnTo.Tabs)
                                            Return Enums.ConfigDevicePostReturn.CallbackTimer
                                        Else
                                            zwDevice.ZWRoot.Set_Remote_Interface = False
                                        End If


                                    End If
                                Catch ex As Exception
                                    zwDevice.ZWRoot.Set_Remote_Interface = True
                                End Try

                            End If

                        Catch ex As Exception
                            Util.LogError("Exception in Z-Wave ConfigDevicePost(Interface to Use): " & ex.Message)
                            ConfigDeviceMessage = "Exception in Z-Wave ConfigDevicePost(Interface to Use): " & ex.Message
                            ReturnTo(CDReturnTo.Nowhere)
                            Return Enums.ConfigDevicePostReturn.CallbackOnce
                        End Try

                    End If
                Next

                'Add change...
                Try
                    ' A poll change is added only when PCAdd is posted without any PCRemove_, the
                    ' form's ref matches the host's ref, and New_ChangeAt parsed. A missing
                    ' New_ChangeTo adds a change to 0 seconds.
                    If (DoNewPollchange) And (Not DoRemovePollChange) AndAlso (devRef > 0) AndAlso (devRef = [ref]) AndAlso (Not newChangeAt = Nothing) Then
                        ConfigDeviceMessage = ""
                        FunctionMessage = ""

                        ReturnTo(CDReturnTo.Options)
                        Try
                            zwDevice = DM.Device_Get([ref])
                        Catch
                            zwDevice = Nothing
                        End Try
                        If (Not zwDevice Is Nothing) AndAlso (Not zwDevice.ZWData Is Nothing) Then
                            If (zwDevice.ZWData.PollChanges Is Nothing) Then zwDevice.ZWData.PollChanges = New List(Of Class_NoObfuscation.PollChange)
                            Dim newPC, tmpPC As Class_NoObfuscation.PollChange
                            newPC.ChangeAt = newChangeAt
                            newPC.ChangeTo = newChangeTo
                            ' The first change for a device is paired with a default entry, so the
                            ' schedule has two points. The default keeps the current PollRate (0
                            ' if not positive) at midnight today, or at noon when the new change
                            ' is itself at 00:00. PollRate 300 plus a change to 60 at 18:00 gives
                            ' {00:00 → 300, 18:00 → 60}.
                            If (zwDevice.ZWData.PollChanges.Count = 0) Then
                                'must add a default as well
                                If (zwDevice.ZWData.PollRate > 0) Then
                                    tmpPC.ChangeTo = zwDevice.ZWData.PollRate
                                Else
                                    tmpPC.ChangeTo = 0
                                End If
                                If newPC.ChangeAt.Hour = 0 And newPC.ChangeAt.Minute = 0 Then
                                    tmpPC.ChangeAt = New DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day, 12, 0, 0)
                                Else
                                    tmpPC.ChangeAt = New DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day, 0, 0, 0)
                                End If
                                Class_NoObfuscation.PollChanges_Add(tmpPC, zwDevice.ZWData.PollChanges)
                            End If

                            ' After adding, PollRate is recomputed by PollChanges_GetCurrent from
                            ' the list and the old rate; if that throws, the old rate stays. The
                            ' device is saved either way.
                            Class_NoObfuscation.PollChanges_Add(newPC, zwDevice.ZWData.PollChanges)
                            Try
                                zwDevice.ZWData.PollRate = Class_NoObfuscation.PollChanges_GetCurrent(zwDevice.ZWData.PollChanges, zwDevice.ZWData.PollRate)
                            Catch ex As Exception

                            End Try
                            DoDBConfigItem(Util.DBDoWhat.SaveZWDevice, zwDevice, zwDevice.dvRef)
                        End If
                    End If
                Catch ex As Exception
                    Util.LogError("Exception in Z-Wave ConfigDevicePost(Add Poll Change): " & ex.Message)
                    ConfigDeviceMessage = "Exception in Z-Wave ConfigDevicePost(Add Poll Change): " & ex.Message
                    ReturnTo(CDReturnTo.Nowhere)
                    Return Enums.ConfigDevicePostReturn.CallbackOnce
                End Try

                Try
                    If (DoRemovePollChange) AndAlso (RemovePollRateIndex > -1) Then
                        ConfigDeviceMessage = ""
                        FunctionMessage = ""

                        ReturnTo(CDReturnTo.Options)
                        Try
                            zwDevice = DM.Device_Get([ref])
                        Catch
                            zwDevice = Nothing
                        End Try
                        If (Not zwDevice Is Nothing) AndAlso (Not zwDevice.ZWData Is Nothing) AndAlso (Not zwDevice.ZWData.PollChanges Is Nothing) Then
                            ' The posted index is applied to the sorted list from
                            ' PollChanges_GetListSorted. The entry found there is removed from the
                            ' device's list by its ChangeAt time. An index past the end does
                            ' nothing.
                            Dim sl As SortedList = Class_NoObfuscation.PollChanges_GetListSorted(zwDevice.ZWData.PollChanges)
                            If (sl IsNot Nothing) AndAlso (sl.Count > 0) AndAlso (Not RemovePollRateIndex > sl.Count - 1) Then
                                Dim xPC As Class_NoObfuscation.PollChange
                                Try
                                    Dim objRet = sl.GetByIndex(RemovePollRateIndex)
                                    xPC = If(objRet Is Nothing, Nothing, CType(objRet, Class_NoObfuscation.PollChange))
                                Catch ex As Exception
                                    xPC.ChangeAt = Date.MinValue
                                    xPC.ChangeTo = -1
                                End Try
                                ' Only an entry with a real time and a ChangeTo above 0 is
                                ' removed. A failed cast leaves the MinValue/-1 marker and skips
                                ' removal, and so does an entry whose ChangeTo is 0.
                                If (Not xPC.ChangeAt = Date.MinValue) AndAlso (xPC.ChangeTo > 0) Then
                                    Class_NoObfuscation.PollChanges_Remove(xPC.ChangeAt, zwDevice.ZWData.PollChanges)
                                    DoDBConfigItem(Util.DBDoWhat.SaveZWDevice, zwDevice, zwDevice.dvRef)
                                End If
                            End If
                        End If
                    End If
                Catch ex As Exception
                    Util.LogError("Exception in Z-Wave ConfigDevicePost(Remove Poll Change): " & ex.Message)
                    ConfigDeviceMessage = "Exception in Z-Wave ConfigDevicePost(Remove Poll Change): " & ex.Message
                    ReturnTo(CDReturnTo.Nowhere)
                    Return Enums.ConfigDevicePostReturn.CallbackOnce
                End Try

            End If

            Try
                ' An audit is queued only when this call carried the AuditStart_ key for this ref.
                ' Other function buttons leave it Nada and are mapped by the key scan after
                ' do_function.
                If (bDoAudit) AndAlso (AuditRef = [ref]) Then

                    Try
                        zwDevice = DM.Device_Get([ref])
                    Catch
                        zwDevice = Nothing
                    End Try

                    If zwDevice IsNot Nothing Then
                        Try
                            zwNetwork = DM.Network_Get_30(zwDevice.HomeID)
                        Catch
                            zwNetwork = Nothing
                        End Try
                    End If

                    If (Not zwNetwork Is Nothing) AndAlso (Not zwDevice Is Nothing) Then
                        'do the audit
                        ConfigDeviceMessage = ""
                        FunctionMessage = ""

                        ' zdFunction and ConfigDeviceFunction form the pending-work pair. Because
                        ' the method carries on, do_function below runs the audit in this same
                        ' call rather than after a callback.
                        zdFunction = zwDevice
                        ConfigDeviceFunction = eConfigDeviceFunction.Audit
                        SpinnerSpinning = True

                        ReturnTo(CDReturnTo.Tabs)
                    End If
                End If
            Catch ex As Exception
                Util.LogError("Exception in Z-Wave ConfigDevicePost(Do Audit): " & ex.Message)
                ConfigDeviceMessage = "Exception in Z-Wave ConfigDevicePost(Do Audit): " & ex.Message
                ReturnTo(CDReturnTo.Nowhere)
                Return Enums.ConfigDevicePostReturn.CallbackOnce
            End Try

            Try
                ' Slider posts carry "tab_close" or "tab_open" under the slider's name. Closing
                ' clears the flag, the ref and zdFunction, so no later post is forwarded to the
                ' associations handler.
                If (parts("node_associations_slider") = "tab_close") Then
                    NodeAssociationsDisplayed = False
                    NodeAssocRef = 0
                    zdFunction = Nothing
                    ReturnTo(CDReturnTo.Tabs)
                    Return Enums.ConfigDevicePostReturn.CallbackOnce
                ElseIf (parts("node_associations_slider") = "tab_open") Then
                    Try
                        zwDevice = DM.Device_Get([ref])
                    Catch
                        zwDevice = Nothing
                    End Try
                    If (Not zwDevice Is Nothing) Then
                        Try
                            zwNetwork = DM.Network_Get_30(zwDevice.HomeID)
                        Catch
                            zwNetwork = Nothing
                        End Try
                    End If

                    ' Opening associations closes settings, so at most one slider receives
                    ' forwarded posts. NodeAssocRef comes from the fetched device. The function is
                    ' queued with empty data, so the next call only finishes the open and the
                    ' following render draws the slider with its content.
                    NodeSettingsDisplayed = False
                    NodeAssociationsDisplayed = True
                    NodeAssocRef = zwDevice.dvRef
                    zdFunction = zwDevice
                    ConfigDeviceFunction = eConfigDeviceFunction.Node_Associations
                    SpinnerSpinning = True
                    ReturnTo(CDReturnTo.Functions)
                    NodeSettingsPostData = ""
                    Return Enums.ConfigDevicePostReturn.CallbackTimer
                End If
            Catch ex As Exception
                Util.LogError("Exception in Z-Wave ConfigDevicePost(Associations Slider): " & ex.Message)
                ConfigDeviceMessage = "Exception in Z-Wave ConfigDevicePost(Associations Slider): " & ex.Message
                ReturnTo(CDReturnTo.Nowhere)
                Return Enums.ConfigDevicePostReturn.CallbackOnce
            End Try

            Try
                If (parts("node_settings_slider") = "tab_close") Then
                    NodeSettingsDisplayed = False
                    NodeSettingsRef = 0
                    zdFunction = Nothing
                    ReturnTo(CDReturnTo.Tabs)
                    Return Enums.ConfigDevicePostReturn.CallbackOnce
                ElseIf (parts("node_settings_slider") = "tab_open") Or isBattery Then
                    Try
                        zwDevice = DM.Device_Get([ref])
                    Catch
                        zwDevice = Nothing
                    End Try
                    If (Not zwDevice Is Nothing) Then
                        Try
                            zwNetwork = DM.Network_Get_30(zwDevice.HomeID)
                        Catch
                            zwNetwork = Nothing
                        End Try
                    End If

                    ' Opening settings closes associations and queues Node_Options with empty
                    ' data, the same two-call open as the associations slider.
                    NodeAssociationsDisplayed = False
                    NodeSettingsDisplayed = True
                    NodeSettingsRef = zwDevice.dvRef
                    zdFunction = zwDevice
                    ConfigDeviceFunction = eConfigDeviceFunction.Node_Options
                    SpinnerSpinning = True
                    ReturnTo(CDReturnTo.Functions)
                    NodeSettingsPostData = ""
                    Return Enums.ConfigDevicePostReturn.CallbackTimer
                End If
            Catch ex As Exception
                Util.LogError("Exception in Z-Wave ConfigDevicePost(Settings Slider): " & ex.Message)
                ConfigDeviceMessage = "Exception in Z-Wave ConfigDevicePost(Settings Slider): " & ex.Message
                ReturnTo(CDReturnTo.Nowhere)
                Return Enums.ConfigDevicePostReturn.CallbackOnce
            End Try

            If (parts IsNot Nothing) Then
                Try
                    ' An association submit is the add button, any del_ key, any getassoc_ key or
                    ' zwave_destination. It queues Node_Associations with the whole raw post, and
                    ' the next call forwards it through do_function. That forwarding happens only
                    ' while NodeAssociationsDisplayed is set.
                    If (parts("add_association") = "Submit") Or hasAssocDelete Or hasAssocSubmit Then
                        Try
                            zwDevice = DM.Device_Get([ref])
                        Catch
                            zwDevice = Nothing
                        End Try

                        If zwDevice IsNot Nothing Then
                            Try
                                zwNetwork = DM.Network_Get_30(zwDevice.HomeID)
                            Catch
                                zwNetwork = Nothing
                            End Try
                        End If

                        ConfigDeviceMessage = ""
                        FunctionMessage = ""

                        zdFunction = zwDevice
                        ConfigDeviceFunction = eConfigDeviceFunction.Node_Associations
                        SpinnerSpinning = True
                        ReturnTo(CDReturnTo.Functions)
                        NodeSettingsPostData = data
                        Return Enums.ConfigDevicePostReturn.CallbackTimer
                    End If
                Catch ex As Exception
                    Util.LogError("Exception in Z-Wave ConfigDevicePost(Add Association): " & ex.Message)
                    ConfigDeviceMessage = "Exception in Z-Wave ConfigDevicePost(Add Association): " & ex.Message
                    ReturnTo(CDReturnTo.Nowhere)
                    Return Enums.ConfigDevicePostReturn.CallbackOnce
                End Try

                Try
                    ' A settings form post is marked by ZWCONFIG=TRUE and is queued only while the
                    ' settings slider is open; otherwise it falls through.
                    If (parts("ZWCONFIG") = "TRUE") And (NodeSettingsDisplayed) Then
                        Try
                            zwDevice = DM.Device_Get([ref])
                        Catch
                            zwDevice = Nothing
                        End Try
                        If zwDevice IsNot Nothing Then
                            Try
                                zwNetwork = DM.Network_Get_30(zwDevice.HomeID)
                            Catch
                                zwNetwork = Nothing
                            End Try
                        End If
                        ConfigDeviceMessage = ""
                        FunctionMessage = ""

                        zdFunction = zwDevice
                        ConfigDeviceFunction = eConfigDeviceFunction.Node_Options
                        SpinnerSpinning = True
                        ReturnTo(CDReturnTo.Functions)
                        NodeSettingsPostData = data
                        Return Enums.ConfigDevicePostReturn.CallbackTimer
                    End If
                Catch ex As Exception
                    Util.LogError("Exception in Z-Wave ConfigDevicePost(Config Done Goto Options): " & ex.Message)
                    ConfigDeviceMessage = "Exception in Z-Wave ConfigDevicePost(Config Done Goto Options): " & ex.Message
                    ReturnTo(CDReturnTo.Nowhere)
                    Return Enums.ConfigDevicePostReturn.CallbackOnce
                End Try
            End If

        Catch ex As Exception
            Util.LogError("Exception in Z-Wave ConfigDevicePost(General Error before Do Function): " & ex.Message)
            ConfigDeviceMessage = "Exception in Z-Wave ConfigDevicePost(General Error before Do Function): " & ex.Message
            ReturnTo(CDReturnTo.Nowhere)
            Return Enums.ConfigDevicePostReturn.CallbackOnce
        End Try


' Reached either by falling through the stages above or by the first pass's GoTo when work is
' pending.
do_function:
        Try
            ' With nothing queued, an open slider still receives the raw post. Associations is
            ' checked first, and settings overrides it if both flags were set. This runs only
            ' while zdFunction is still set from opening the slider.
            If (ConfigDeviceFunction = eConfigDeviceFunction.Nada) Then
                If (NodeAssociationsDisplayed) Then
                    ConfigDeviceFunction = eConfigDeviceFunction.Node_Associations
                    NodeSettingsPostData = data
                End If
                If (NodeSettingsDisplayed) Then
                    ConfigDeviceFunction = eConfigDeviceFunction.Node_Options
                    NodeSettingsPostData = data
                End If
            End If
            ' Queued work runs only when a network is found for zdFunction's HomeID. Otherwise
            ' control falls through to the function-button scan.
            If (zdFunction IsNot Nothing) AndAlso (ConfigDeviceFunction <> eConfigDeviceFunction.Nada) Then
                zwNetwork = Nothing
                Try
                    zwNetwork = DM.Network_Get_30(zdFunction.HomeID)
                Catch ex As Exception
                    zwNetwork = Nothing
                End Try
                If (Not zwNetwork Is Nothing) Then
                    Select Case ConfigDeviceFunction
                        Case eConfigDeviceFunction.Audit
                            Try
                                ' The audit text lands in AuditResult, and an exception becomes an
                                ' error line there. ConfigDevice shows it once for AuditRef.
                                AuditResult = Util.ZWave_Audit_Node(zdFunction)
                            Catch ex As Exception
                                AuditResult = "Error performing audit: " & ex.Message
                            End Try

                        Case eConfigDeviceFunction.Rescan
                            Try
                                If zdFunction IsNot Nothing Then
                                    ' A rescan spans several calls. The first call starts
                                    ' RescanObject and returns CallbackTimer. Each later call
                                    ' arrives through the GoTo and reads Status: it either reports
                                    ' progress and calls back again, or reports the end, drops the
                                    ' object and falls through to the final CallbackOnce.
                                    If RescanObject Is Nothing Then
                                        Dim allawake As Boolean = False
                                        ' A node that is not a listener is first sent a
                                        ' no-operation frame. If it does not answer, a FULL_SYNC
                                        ' item goes on the root's wake-up queue (created if
                                        ' missing) and no rescan object is made, so this case ends
                                        ' with the message and CallbackOnce.
                                        If Not zwNetwork.gZWave.IsListener(zdFunction) Then
                                            'test the node
                                            If Not zdFunction.API.App.NO_OPERATION_NO_OPERATION_SET(zdFunction.Node_ID, True) Then
                                                Dim wit As New clsWakeUp_Queue_Item
                                                wit.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.FULL_SYNC
                                                If zdFunction.ZWRoot.WakeUp_CQ Is Nothing Then zdFunction.ZWRoot.WakeUp_CQ = New Queue
                                                zdFunction.ZWRoot.WakeUp_CQ.Enqueue(wit)
                                                FunctionMessage = Util.DeviceName(zdFunction) & " did not respond, the Rescan operation has been queued for the next time the device wakes up."
                                                FunctionMessageNodeID = zdFunction.Node_ID
                                            Else
                                                allawake = True
                                            End If
                                        Else
                                            allawake = True
                                        End If

                                        If allawake Then
                                            ' RescanStarted is cleared when a scan starts, so the
                                            ' first status check records the time.
                                            RescanStarted = Nothing
                                            RescanObject = New clsRescanObject(zdFunction.API.MyNetwork, zdFunction)
                                            RescanObject.Start()
                                            SpinnerSpinning = True
                                            RFNSpinner = True
                                            ReturnTo(CDReturnTo.Functions)
                                            Return Enums.ConfigDevicePostReturn.CallbackTimer
                                        End If
                                    Else
                                        If RescanObject.Status = clsRescanObject.eStatus.Finished_Error Then
                                            FunctionMessage = "Rescan Failed"
                                            FunctionMessageNodeID = zdFunction.Node_ID
                                            SpinnerSpinning = False
                                            RFNSpinner = False
                                            RescanObject = Nothing
                                        ElseIf RescanObject.Status = clsRescanObject.eStatus.Finished_OK Then
                                            FunctionMessage = "Rescan of " & Util.DeviceName(zdFunction) & " finished.<br>" & vbCrLf & "Check the log for warnings or errors."
                                            FunctionMessageNodeID = zdFunction.Node_ID
                                            SpinnerSpinning = False
                                            RFNSpinner = False
                                            RescanObject = Nothing
                                        ElseIf RescanObject.Status = clsRescanObject.eStatus.Not_Started Then
                                            FunctionMessage = "Rescan Did Not Start Successfully - Please Try Again"
                                            FunctionMessageNodeID = zdFunction.Node_ID
                                            SpinnerSpinning = False
                                            RFNSpinner = False
                                            ' Not_Started counts as a failure. The object is
                                            ' aborted and dropped so a later Rescan can create a
                                            ' new one.
                                            RescanObject.Abort()
                                            RescanObject = Nothing
                                        Else
                                            ' The first check that finds RescanStarted unset
                                            ' stores Now and shows "Rescan Started". Later checks
                                            ' show the time since then, formatted by
                                            ' Util.FormatTimeSpan.
                                            If RescanStarted = Nothing Then
                                                RescanStarted = DateTime.Now
                                                FunctionMessage = "Rescan Started"
                                            Else
                                                FunctionMessage = "Rescan in Progress (" & Util.FormatTimeSpan(DateTime.Now.Subtract(RescanStarted), True, True, False) & ")..."
                                            End If
                                            FunctionMessageNodeID = zdFunction.Node_ID
                                            ReturnTo(CDReturnTo.Functions)
                                            Return Enums.ConfigDevicePostReturn.CallbackTimer
                                        End If
                                    End If
                                End If

                            Catch ex As Exception
                                Util.LogError("Exception in Z-Wave ConfigDevicePost(Rescan): " & ex.Message)
                                ConfigDeviceMessage = "Exception in Z-Wave ConfigDevicePost(Rescan): " & ex.Message
                            End Try

                        Case eConfigDeviceFunction.Remove
                            Try
                                If (zdFunction IsNot Nothing) Then
                                    ' Remove follows the Rescan pattern with
                                    ' RemoveFailedNodeObject. It creates and starts the object,
                                    ' then shows Status on each callback until Error_Abort or
                                    ' Complete, and then releases it.
                                    If RemoveFailedNodeObject Is Nothing Then
                                        'remove the node
                                        RemoveFailedNodeObject = New RFNSObject(zdFunction.API.MyNetwork)
                                        RemoveFailedNodeObject.RemoveFailedNode(zdFunction.Node_ID)
                                        SpinnerSpinning = True
                                        RFNSpinner = True
                                        ReturnTo(CDReturnTo.Functions)
                                        Return Enums.ConfigDevicePostReturn.CallbackTimer
                                    Else
                                        If (RemoveFailedNodeObject.Error_Abort) Then
                                            FunctionMessage = RemoveFailedNodeObject.Status
                                            FunctionMessageNodeID = zdFunction.Node_ID
                                            SpinnerSpinning = False
                                            RFNSpinner = False
                                            RemoveFailedNodeObject = Nothing
                                        ElseIf (RemoveFailedNodeObject.Complete) Then
                                            FunctionMessage = RemoveFailedNodeObject.Status
                                            FunctionMessageNodeID = zdFunction.Node_ID
                                            SpinnerSpinning = False
                                            RFNSpinner = False
                                            RemoveFailedNodeObject = Nothing
                                        Else
                                            FunctionMessage = RemoveFailedNodeObject.Status
                                            FunctionMessageNodeID = zdFunction.Node_ID
                                            ReturnTo(CDReturnTo.Functions)
                                            Return Enums.ConfigDevicePostReturn.CallbackTimer
                                        End If
                                    End If
                                End If
                            Catch ex As Exception
                                Util.LogError("Exception in Z-Wave ConfigDevicePost(Remove Node): " & ex.Message)
                                ConfigDeviceMessage = "Exception in Z-Wave ConfigDevicePost(Remove Node): " & ex.Message
                            End Try

                        Case eConfigDeviceFunction.Replace
                            Try
                                If (zdFunction IsNot Nothing) Then
                                    ' Replace uses the same object field and the same callback
                                    ' cycle as Remove, but starts ReplaceFailedNode.
                                    If RemoveFailedNodeObject Is Nothing Then
                                        'replace the node
                                        RemoveFailedNodeObject = New RFNSObject(zdFunction.API.MyNetwork)
                                        RemoveFailedNodeObject.ReplaceFailedNode(zdFunction.Node_ID)
                                        SpinnerSpinning = True
                                        RFNSpinner = True
                                        ReturnTo(CDReturnTo.Functions)
                                        Return Enums.ConfigDevicePostReturn.CallbackTimer
                                    Else
                                        If (RemoveFailedNodeObject.Error_Abort) Then
                                            FunctionMessage = RemoveFailedNodeObject.Status
                                            FunctionMessageNodeID = zdFunction.Node_ID
                                            SpinnerSpinning = False
                                            RFNSpinner = False
                                            RemoveFailedNodeObject = Nothing
                                        ElseIf (RemoveFailedNodeObject.Complete) Then
                                            FunctionMessage = RemoveFailedNodeObject.Status
                                            FunctionMessageNodeID = zdFunction.Node_ID
                                            SpinnerSpinning = False
                                            RFNSpinner = False
                                            RemoveFailedNodeObject = Nothing
                                        Else
                                            ' During a pending Replace the second pass is skipped,
                                            ' so an abort is detected as "ReplaceAbort" anywhere
                                            ' in the raw post text. The status then reads
                                            ' "Function Aborted", and the object is released only
                                            ' once Error_Abort or Complete is reported.
                                            If data.Contains("ReplaceAbort") Then
                                                RemoveFailedNodeObject.ReplaceFailedNodeAbort()
                                                RemoveFailedNodeObject.Status = "Function Aborted"
                                            End If
                                            FunctionMessage = RemoveFailedNodeObject.Status
                                            FunctionMessageNodeID = zdFunction.Node_ID
                                            ReturnTo(CDReturnTo.Functions)
                                            Return Enums.ConfigDevicePostReturn.CallbackTimer
                                        End If
                                    End If
                                End If
                            Catch ex As Exception
                                Util.LogError("Exception in Z-Wave ConfigDevicePost(Remove Node): " & ex.Message)
                                ConfigDeviceMessage = "Exception in Z-Wave ConfigDevicePost(Remove Node): " & ex.Message
                            End Try

                        Case eConfigDeviceFunction.Optimize_Light
                            Try
                                ' Light optimize is one no-operation frame in one call; the
                                ' message depends only on whether the frame was acknowledged.
                                If (zdFunction.API.App.NO_OPERATION_NO_OPERATION_SET(zdFunction.Node_ID, True)) Then
                                    FunctionMessage = "Successfully sent a frame to node " & zdFunction.Node_ID.ToString & " (" & Util.DeviceName(zdFunction) & ") which was acknowledged."
                                Else
                                    FunctionMessage = "Failed to reach node " & zdFunction.Node_ID.ToString & " (" & Util.DeviceName(zdFunction) & ")"
                                End If
                                FunctionMessageNodeID = zdFunction.Node_ID
                            Catch ex As Exception
                                Util.LogError("Exception in Z-Wave ConfigDevicePost(Light Optimize): " & ex.Message)
                                ConfigDeviceMessage = "Exception in Z-Wave ConfigDevicePost(Light Optimize): " & ex.Message
                            End Try

                        Case eConfigDeviceFunction.Find_Best
                            Try
                                Dim IsBest As Boolean = False
                                ' The message is chosen from IsBest as it stands after the call.
                                ' This case sets no FunctionMessageNodeID.
                                zdFunction.API.gZWave.Find_Best_Interface(zdFunction, IsBest, True)
                                If (IsBest) Then
                                    FunctionMessage = "Successfully updated the best interface for node " & zdFunction.Node_ID.ToString & " (" & Util.DeviceName(zdFunction) & ")."
                                Else
                                    FunctionMessage = "Failed to update the default interface for node " & zdFunction.Node_ID.ToString & " (" & Util.DeviceName(zdFunction) & ")."
                                End If
                            Catch ex As Exception
                                Util.LogError("Exception in Z-Wave ConfigDevicePost(Find Best Interface): " & ex.Message)
                                ConfigDeviceMessage = "Exception in Z-Wave ConfigDevicePost(Find Best Interface): " & ex.Message
                            End Try

                        Case eConfigDeviceFunction.Optimize_Regular, eConfigDeviceFunction.Optimize_Full
                            Try
                                Dim rtn As ZW_ConstantsEnums.RNNU_ARR_Returns = ZW_ConstantsEnums.RNNU_ARR_Returns.Controller_No_Function
                                Dim bDoNNU As Boolean = True
                                ' Regular passes True as Optimize_Node's second argument and Full
                                ' passes False; the other arguments are the same. All the
                                ' RNNU_Success_* results show as success, and Successful shows
                                ' with a trailing period.
                                If (ConfigDeviceFunction = eConfigDeviceFunction.Optimize_Full) Then
                                    bDoNNU = False
                                End If
                                rtn = zdFunction.API.Optimize_Node(zdFunction.Node_ID, bDoNNU, False, True, False)
                                Select Case rtn
                                    Case ZW_ConstantsEnums.RNNU_ARR_Returns.RNNU_Cannot_Reach
                                        FunctionMessage = "Optimization not executed, cannot reach node."
                                    Case ZW_ConstantsEnums.RNNU_ARR_Returns.RNNU_Success_ARR_Not_Applicable
                                        FunctionMessage = "Optimization succeeded"
                                    Case ZW_ConstantsEnums.RNNU_ARR_Returns.Controller_No_Function
                                        FunctionMessage = "Not attempted on a controller."
                                    Case ZW_ConstantsEnums.RNNU_ARR_Returns.Invalid_Environment
                                        FunctionMessage = "Not attempted due to an environment error."
                                    Case ZW_ConstantsEnums.RNNU_ARR_Returns.RNNU_Error_ARR_Not_Done
                                        FunctionMessage = "Optimize encountered an error, device may not be communicating."
                                    Case ZW_ConstantsEnums.RNNU_ARR_Returns.RNNU_NoStart_ARR_Not_Done
                                        FunctionMessage = "Optimize was not started, device may not be communicating."
                                    Case ZW_ConstantsEnums.RNNU_ARR_Returns.RNNU_Success_ARR_Error
                                        FunctionMessage = "Optimization succeeded"
                                    Case ZW_ConstantsEnums.RNNU_ARR_Returns.RNNU_Success_ARR_NoRoute
                                        FunctionMessage = "Optimization succeeded"
                                    Case ZW_ConstantsEnums.RNNU_ARR_Returns.RNNU_Success_ARR_Not_Done
                                        FunctionMessage = "Optimization succeeded"
                                    Case ZW_ConstantsEnums.RNNU_ARR_Returns.Successful
                                        FunctionMessage = "Optimization succeeded."
                                    Case Else
                                        FunctionMessage = "Failed due to an unknown error."
                                        Exit Select
                                End Select
                                FunctionMessageNodeID = zdFunction.Node_ID
                            Catch ex As Exception
                                Util.LogError("Exception in Z-Wave ConfigDevicePost(Optimize): " & ex.Message)
                                ConfigDeviceMessage = "Exception in Z-Wave ConfigDevicePost(Optimize): " & ex.Message
                            End Try

                        Case eConfigDeviceFunction.Node_Options
                            'This simulates a post to the settings page.
                            Try
                                ' Forwarded data reaches ZWave_Settings_POST only while the slider
                                ' is open and the data is not empty. Opening the slider queues an
                                ' empty string, so that call only completes the open.
                                If (NodeSettingsDisplayed) Then
                                    If NodeSettingsPostData Is Nothing Then NodeSettingsPostData = ""
                                    If NodeSettingsPostData <> "" Then
                                        SettingsPage.ZWave_Settings_POST(zdFunction, zwNetwork, NodeSettingsPostData)
                                    End If
                                    FunctionMessageNodeID = zdFunction.Node_ID
                                End If
                            Catch ex As Exception
                                Util.LogError("Exception in Z-Wave ConfigDevicePost(POST to Settings Page): " & ex.Message)
                                ConfigDeviceMessage = "Exception in Z-Wave ConfigDevicePost(POST to Settings Page): " & ex.Message
                                ReturnTo(CDReturnTo.Nowhere)
                                Return Enums.ConfigDevicePostReturn.CallbackOnce
                            End Try

                        Case eConfigDeviceFunction.Node_Associations
                            'This simulates a post to the associations page.
                            Try
                                If (NodeAssociationsDisplayed) Then
                                    If NodeSettingsPostData Is Nothing Then NodeSettingsPostData = ""
                                    If NodeSettingsPostData <> "" Then
                                        ' The associations handler's returned text becomes the
                                        ' function message for this node.
                                        FunctionMessage = AssPage.Manage_ZWave_Ass_Post(zwNetwork, NodeSettingsPostData)
                                    End If
                                    FunctionMessageNodeID = zdFunction.Node_ID
                                End If
                            Catch ex As Exception
                                Util.LogError("Exception in Z-Wave ConfigDevicePost(POST to Associations Page): " & ex.Message)
                                ConfigDeviceMessage = "Exception in Z-Wave ConfigDevicePost(POST to Associations Page): " & ex.Message
                                ReturnTo(CDReturnTo.Nowhere)
                                Return Enums.ConfigDevicePostReturn.CallbackOnce
                            End Try

                    End Select

                    ' Every queued function that did not return above ends here. The queue goes
                    ' back to Nada, the spinner stops and CallbackOnce is returned. The page
                    ' returns to Tabs after an audit so its result shows, and to Functions
                    ' otherwise. zdFunction stays set, which keeps open-slider forwarding working.
                    Try
                        If (ConfigDeviceFunction = eConfigDeviceFunction.Audit) Then
                            ReturnTo(CDReturnTo.Tabs)
                        Else
                            ReturnTo(CDReturnTo.Functions)
                        End If
                        ConfigDeviceFunction = eConfigDeviceFunction.Nada
                        SpinnerSpinning = False
                        Return Enums.ConfigDevicePostReturn.CallbackOnce
                    Catch ex As Exception
                        Util.LogError("Exception in Z-Wave ConfigDevicePost(CallbackOnce): " & ex.Message)
                        ConfigDeviceMessage = "Exception in Z-Wave ConfigDevicePost(CallbackOnce): " & ex.Message
                        ReturnTo(CDReturnTo.Nowhere)
                        Return Enums.ConfigDevicePostReturn.CallbackOnce
                    End Try
                End If
            End If

            Try
                ' On the call where a function button is clicked, bDoAudit is set and the form's
                ' ref matches. The keys are scanned again in posted order, and the first button
                ' found queues its function and returns CallbackTimer. The next call runs it
                ' through the GoTo. An AuditStart_ key matches none of these branches.
                If (bDoAudit AndAlso (devRef = [ref])) Then
                    ReturnTo(CDReturnTo.Functions)

                    Try
                        zwDevice = DM.Device_Get([ref])
                    Catch
                        zwDevice = Nothing
                    End Try

                    If zwDevice IsNot Nothing Then
                        Try
                            zwNetwork = DM.Network_Get_30(zwDevice.HomeID)
                        Catch
                            zwNetwork = Nothing
                        End Try
                    End If

                    If (Not zwNetwork Is Nothing) AndAlso (Not zwDevice Is Nothing) Then
                        For i = 0 To parts.Count - 1
                            key = parts.GetKey(i)
                            value = parts.Item(key).Trim

                            If (key Is Nothing) Then Continue For
                            If (String.IsNullOrEmpty(key.Trim)) Then Continue For

                            If (key.Trim = "Rescan") Then
                                ConfigDeviceMessage = ""
                                FunctionMessage = ""

                                ' Each branch below differs only in the queued
                                ' ConfigDeviceFunction. The messages are cleared so the running
                                ' function's own status replaces them.
                                zdFunction = zwDevice
                                ConfigDeviceFunction = eConfigDeviceFunction.Rescan
                                SpinnerSpinning = True

                                ReturnTo(CDReturnTo.Functions)
                                Return Enums.ConfigDevicePostReturn.CallbackTimer
                            ElseIf (key.Trim = "Remove") Then
                                ConfigDeviceMessage = ""
                                FunctionMessage = ""

                                zdFunction = zwDevice
                                ConfigDeviceFunction = eConfigDeviceFunction.Remove
                                SpinnerSpinning = True

                                ReturnTo(CDReturnTo.Functions)
                                Return Enums.ConfigDevicePostReturn.CallbackTimer
                            ElseIf (key.Trim = "Replace") Then
                                ConfigDeviceMessage = ""
                                FunctionMessage = ""

                                zdFunction = zwDevice
                                ConfigDeviceFunction = eConfigDeviceFunction.Replace
                                SpinnerSpinning = True

                                ReturnTo(CDReturnTo.Functions)
                                Return Enums.ConfigDevicePostReturn.CallbackTimer
                            ElseIf (key.Trim = "Optimize_Light") Then
                                ConfigDeviceMessage = ""
                                FunctionMessage = ""

                                zdFunction = zwDevice
                                ConfigDeviceFunction = eConfigDeviceFunction.Optimize_Light
                                SpinnerSpinning = True

                                ReturnTo(CDReturnTo.Functions)
                                Return Enums.ConfigDevicePostReturn.CallbackTimer
                            ElseIf (key.Trim = "Optimize_Regular") Then
                                ConfigDeviceMessage = ""
                                FunctionMessage = ""

                                zdFunction = zwDevice
                                ConfigDeviceFunction = eConfigDeviceFunction.Optimize_Regular
                                SpinnerSpinning = True

                                ReturnTo(CDReturnTo.Functions)
                                Return Enums.ConfigDevicePostReturn.CallbackTimer
                            ElseIf (key.Trim = "Optimize_Full") Then
                                ConfigDeviceMessage = ""
                                FunctionMessage = ""

                                zdFunction = zwDevice
                                ConfigDeviceFunction = eConfigDeviceFunction.Optimize_Full
                                SpinnerSpinning = True

                                ReturnTo(CDReturnTo.Functions)
                                Return Enums.ConfigDevicePostReturn.CallbackTimer
                            ElseIf (key.Trim = "Find_Best_Interface") Then
                                ConfigDeviceMessage = ""
                                FunctionMessage = ""

                                zdFunction = zwDevice
                                ConfigDeviceFunction = eConfigDeviceFunction.Find_Best
                                SpinnerSpinning = True

                                ReturnTo(CDReturnTo.Functions)
                                Return Enums.ConfigDevicePostReturn.CallbackTimer
                            End If
                        Next
                    End If
                End If
            Catch ex As Exception
                Util.LogError("Exception in Z-Wave ConfigDevicePost(GotFunction, Setting CallbackTimer): " & ex.Message)
                ConfigDeviceMessage = "Exception in Z-Wave ConfigDevicePost(GotFunction, Setting CallbackTimer): " & ex.Message
                ReturnTo(CDReturnTo.Nowhere)
                Return Enums.ConfigDevicePostReturn.CallbackOnce
            End Try

            ' Only a post that no earlier stage ended reaches this loop. A save is an "id" whose
            ' value ends in "_save" in any case; it calls hs.SaveEventsDevices and returns
            ' DoneAndSave.
            For i = 0 To parts.Count - 1
                key = parts.GetKey(i)
                value = parts.Item(key).Trim

                If (key Is Nothing) Then Continue For
                If (String.IsNullOrEmpty(key.Trim)) Then Continue For

                If (key.Trim.ToLower = "id") Then ' and it's a reference already
                    If (value.Trim.ToLower.EndsWith("_save")) Then
                        hs.SaveEventsDevices()
                        Return Enums.ConfigDevicePostReturn.DoneAndSave
                    End If
                End If
            Next
        Catch ex As Exception
            Util.LogError("Exception in Z-Wave ConfigDevicePost(End Catch-All): " & ex.Message)
            ConfigDeviceMessage = "Exception in Z-Wave ConfigDevicePost(End Catch-All): " & ex.Message
            ReturnTo(CDReturnTo.Nowhere)
            Return Enums.ConfigDevicePostReturn.CallbackOnce
        End Try
        ' zwDevice is still Nothing only when no step in this post fetched a device. The form's
        ' ref is used, or 0 if no "ref" was posted. A firmware status other than Uninitialized, as
        ' set by FirmwareStart, keeps the host calling back with CallbackTimer; otherwise the post
        ' ends with CallbackOnce.
        If (zwDevice Is Nothing) Then
            Try
                zwDevice = DM.Device_Get(devRef)
            Catch
                zwDevice = Nothing
            End Try

            If (zwDevice IsNot Nothing) Then
                If (Not zwDevice.Firmware_Status = ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS.Uninitialized) Then
                    Return Enums.ConfigDevicePostReturn.CallbackTimer
                End If
            End If
        End If
        Return Enums.ConfigDevicePostReturn.CallbackOnce
    End Function


End Class

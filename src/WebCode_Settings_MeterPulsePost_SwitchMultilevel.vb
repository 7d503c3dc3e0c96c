' Handles the posted meter pulse settings form and builds the HTML rows for the multilevel switch
' options form. Handle_ZWave_METER_PULSE_Post reads the MP_ form fields, looks up the device and
' its network through DM, settles on exactly one meter pulse child, and passes the scale and
' divisor to the network's gZWave object. ZWave_SWITCH_MULTILEVEL works out the device's Switch
' Multilevel version and returns table rows. These rows hold a hidden SM_dvref field, an SM_Set
' button, the SM_DDuration picker, version-dependent SM_Start and SM_LevelOption checkboxes, and
' one SM_Child_ checkbox per associated multilevel child.
#Region "Imports"
Imports System.Text
Imports Scheduler
Imports HomeSeerAPI
Imports System.Runtime.InteropServices
Imports System.Collections.Specialized
Imports Scheduler.clsJQuery
Imports Zensys.ZWave
Imports Zensys.ZWave.Database
Imports Zensys.ZWave.Commands
Imports Zensys.ZWave.Xml
Imports Zensys.ZWave.Devices
Imports Zensys.ZWave.FrameTypes


#End Region

Partial Public Class WebCode_Settings
    Inherits PageBuilderAndMenu.clsPageBuilder

#Region "Handlers from Web Interface"

    ''' <summary>
    ''' Runs in three stages: collect the form fields, return unless a Set button key was present,
    ''' then resolve device, network and meter pulse child. Each failure after the Set check is
    ''' logged and ends the method without changing anything.
    ''' </summary>
    Private Sub Handle_ZWave_METER_PULSE_Post(ByRef parts As NameValueCollection)

        'METER PULSE SCALE AND DIVISOR HANDLER
        Dim dvRef As Integer = -1
        Dim zDev As clsZWaveDevice = Nothing
        Dim key As String = ""
        Dim value As String = ""
        Dim scale As String = ""
        Dim divisor As Double = 0
        Dim SetPressed As Boolean = False

        If parts Is Nothing Then Exit Sub
        If parts.Count < 1 Then Exit Sub
        'We need to find the special Set button press; nothing is applied without it.
        For i As Integer = 0 To parts.Count - 1
            key = parts.GetKey(i)
            ' The value is read before the key is tested for Nothing, so the key checks below only
            ' guard the comparisons, not this lookup.
            value = parts(key).Trim
            If key Is Nothing Then Continue For
            If String.IsNullOrEmpty(key.Trim) Then Continue For
            ' Only the device reference key is matched case-insensitively; MP_scale and MP_divisor
            ' must match exactly, and the Set button matches on its MP_Set prefix.
            If key.Trim.ToLower() = "mp_dvref" Then
                ' If this field never arrives, dvRef stays -1, which fails the dvRef > 0 test
                ' below and ends in the device-not-found error.
                dvRef = Convert.ToInt32(value.Trim)
            ElseIf key.Trim = "MP_scale" Then
                scale = value
            ElseIf key.Trim = "MP_divisor" Then
                Try
                    divisor = Convert.ToDouble(value.Trim)
                Catch ex As Exception
                    ' An empty divisor is passed on as 0. A divisor that does not parse stops the
                    ' update.
                    If Not String.IsNullOrEmpty(value.Trim) Then
                        LogError("The meter pulse divisor '" & value.Trim & "' is not a valid number - the meter pulse settings were not changed.")
                        Exit Sub
                    End If
                    divisor = 0
                End Try
            ElseIf key.Trim.StartsWith("MP_Set") Then 'this is the set button
                SetPressed = True
            End If
        Next
        ' The check comes after the whole loop, so the Set key may appear anywhere in the
        ' collection.
        If SetPressed = False Then Exit Sub
        If dvRef > 0 Then
            Try
                ' A lookup that throws is treated the same as a device that does not exist.
                zDev = DM.Device_Get(dvRef)
            Catch ex As Exception
                zDev = Nothing
            End Try
        End If
        If zDev Is Nothing Then
            LogError("An attempt was made to modify the meter pulse settings for a Z-Wave device that could not be found.")
            LogDebug("Handle_ZWave_METER_PULSE_Post could not find the device for device reference " & dvRef.ToString())
            Exit Sub
        End If
        If zDev.ZWData Is Nothing Then
            LogError("An attempt was made to modify the meter pulse settings for a Z-Wave device with a bad data object.")
            LogDebug("Handle_ZWave_METER_PULSE_Post could not find the device data object for " & dvRef.ToString())
            Exit Sub
        End If
        Dim ZNet As clsZWNetwork_V3dot0 = Nothing
        Try
            ' The network is chosen by the device's raw home ID, so devices on separate
            ' controllers resolve to their own network object.
            ZNet = DM.Network_Get(zDev.HomeIDRaw)
        Catch ex As Exception
            ZNet = Nothing
        End Try
        If ZNet Is Nothing Then
            LogError("An attempt was made to modify meter pulse settings for a Z-Wave network that could not be found.")
            LogDebug("Handle_ZWave_METER_PULSE_Post could not find the network for device reference " & dvRef.ToString())
            Exit Sub
        End If
        Dim MP_child As clsZWaveDevice = Nothing
        ' Fast path: the page was opened from the meter pulse child itself, so no parent or
        ' sibling search is needed.
        If zDev.CHILD AndAlso zDev.ZWData.CommandClass = Zensys.ZWave.CommandClasses.Types.Meter_Pulse Then MP_child = zDev
        If MP_child Is Nothing Then
            'User clicked a device that was not explicitly a child containing the meter pulse, so the
            'meter pulse child is looked up from the parent device.
            Dim zDevParent As clsZWaveDevice = Nothing
            Dim zDevChildren() As clsZWaveDevice = Nothing
            ' A parent device is its own starting point; any other device is walked up to its
            ' parent so all siblings can be searched.
            If zDev.PARENT Then
                zDevParent = zDev
            Else
                zDevParent = zDev.GetParent
            End If
            If zDevParent Is Nothing Then
                LogError("Setting the Meter Pulse scale on " & Util.DeviceName(zDev) & " was not successful because the parent device could not be found.")
                Exit Sub
            End If
            ' The children are found from the parent's node ID, so every endpoint device of that
            ' node is considered, not just the one clicked.
            zDevChildren = ZWave_Utils.Find_Associated_Devices_Device(zDevParent.Node_ID, zDevParent)
            If zDevChildren IsNot Nothing AndAlso zDevChildren.Count > 0 Then
                'We found children - we should now make sure we have exactly one child that is a meterpulse child.
            Else
                LogError("Setting the Meter Pulse scale on " & Util.DeviceName(zDev) & " was not successful because no child devices could be found.")
                Exit Sub
            End If
            'We found devices
            Dim CountMP_CC As Integer = 0
            For Each z As clsZWaveDevice In zDevChildren
                If z Is Nothing Then Continue For
                If z.ZWData Is Nothing Then Continue For
                If z.ZWData.CommandClass = Zensys.ZWave.CommandClasses.Types.Meter_Pulse Then CountMP_CC += 1
            Next
            If CountMP_CC = 0 Then
                LogError("Setting the Meter Pulse scale on " & Util.DeviceName(zDev) & " was not successful because no child devices supporting METER PULSE could be found.")
                Exit Sub
            End If
            If CountMP_CC > 1 Then
                LogError("Setting the Meter Pulse scale on " & Util.DeviceName(zDev) & " was not successful because more than one child device supporting METER PULSE was found - please use this page from the specific child device you wish to configure.")
                Exit Sub
            End If
            ' With the count proven to be exactly 1, the first match found here is the only meter
            ' pulse child.
            For Each z As clsZWaveDevice In zDevChildren
                If z Is Nothing Then Continue For
                If z.ZWData Is Nothing Then Continue For
                If z.ZWData.CommandClass = Zensys.ZWave.CommandClasses.Types.Meter_Pulse Then
                    MP_child = z
                    Exit For
                End If
            Next
            If MP_child Is Nothing Then Exit Sub
        End If
        Try
            ' The scale goes through as the raw posted string, and the divisor is 0 when the field
            ' was empty or absent.
            ZNet.gZWave.Friend_VSVG_Pairs_METER_PULSE(MP_child, scale, divisor)
        Catch ex As Exception
            LogError("Could not set the METER PULSE scale information on " & Util.DeviceName(MP_child) &
                                 " as there was an exception: " & ex.Message)
            Exit Sub
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Builds the multilevel switch options (dimming duration and level change start) for a device.
    ''' </summary>
    ''' <param name="zd">The device reference</param>
    ''' <param name="PageName">The page name</param>
    ''' <returns>An html string</returns>
    ''' <remarks></remarks>
    Private Function ZWave_SWITCH_MULTILEVEL(ByRef zd As clsZWaveDevice, ByRef zNet As clsZWNetwork_V3dot0, ByVal PageName As String) As String
        ' Returns a single error line instead of the form when no device is given or its root
        ' lacks Switch Multilevel; otherwise it returns table rows sized to an 8-column table.
        Dim stb As New StringBuilder
        If zd Is Nothing Then
            stb.Append("<b>Z-Wave Settings Page (Switch Multilevel) was called without a device reference.</b>")
            Return stb.ToString()
        End If
        If zd.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.Switch_Multilevel) = False Then
            stb.Append("<b>Z-Wave Settings Page (Switch Multilevel) was called with " & Util.DeviceName(zd) &
                    "but it does not support the SWITCH MULTILEVEL class - cannot continue.</b>")
            Return stb.ToString()
        End If
        Dim CCversion As Byte
        ' The version comes from the passed network first. If that throws, the device's own
        ' network is asked, and a result outside 1..250 is replaced by the device data's stored
        ' class version. If both attempts fail, the version is 0.
        Try
            CCversion = zNet.CCVersion(zd.Node_ID, Zensys.ZWave.CommandClasses.Types.Switch_Multilevel)
        Catch ex As Exception
            Try
                CCversion = zd.API.MyNetwork.CCVersion(zd.Node_ID, Zensys.ZWave.CommandClasses.Types.Switch_Multilevel)
                If CCversion < 1 Or CCversion > 250 Then CCversion = zd.ZWData.CommandClass_Version
            Catch ex2 As Exception
                CCversion = 0
            End Try
        End Try
        stb.Append(Web_UI_Util.HTML_StartRow() & vbCrLf)
        stb.Append(Web_UI_Util.HTML_StartCell("tableheader", 8) & vbCrLf)
        stb.Append("<b>" & vbCrLf)
        stb.Append("Multilevel Switch Options" & vbCrLf)
        stb.Append("</b>" & vbCrLf)
        stb.Append("</td>" & vbCrLf)
        stb.Append("</tr>" & vbCrLf & vbCrLf)

        stb.Append(Web_UI_Util.HTML_StartRow() & vbCrLf)
        stb.Append(Web_UI_Util.HTML_StartCell("", 8) & vbCrLf)
        stb.Append("<hr>" & vbCrLf)
        stb.Append(Web_UI_Util.HTML_StartFont("#000080") & vbCrLf)
        ' Only versions 3 to 254 get the level-change wording and, further down, the level-change
        ' checkboxes. Versions 0, 1 and 2 see only the dimming duration. For example, CCversion 3
        ' shows both checkboxes, while 2 shows neither.
        If CCversion > 2 And CCversion < 255 Then
            stb.Append("The multilevel switch device can be configured to operate with some options.  It may have a dimming duration, which " & vbCrLf)
            stb.Append("is the amount of time it should take to reach the desired level, and it may also support being told to start changing " & vbCrLf)
            stb.Append("its level up or down from either the current level of the device or from a level provided in the command to the device." & vbCrLf)

        Else
            stb.Append("The multilevel switch device can be configured to operate with an option for a dimming duration, which is the amount" & vbCrLf)
            stb.Append("of time it should take to reach the desired level." & vbCrLf)
        End If
        stb.Append("</font>" & vbCrLf)
        stb.Append("<br>" & vbCrLf & vbCrLf)

        stb.Append(Web_UI_Util.HTML_StartFont("#D58000") & "<b>")
        stb.Append("Note: It is possible for a device to IGNORE options as they may not be supported in your device.")
        stb.Append("</b></font>" & vbCrLf)
        stb.Append("<hr>" & vbCrLf)
        stb.Append("</td>" & vbCrLf)
        stb.Append("</tr>" & vbCrLf & vbCrLf)
        '
        '  Display the set button and the dimming duration and level change options
        '
        Dim myset As jqButton = Nothing
        ' The stored options are shown only for a device whose own class is Switch Multilevel and
        ' whose HomeSeer relationship is Standalone. An exception from the relationship lookup
        ' leaves the omit flag set.
        Dim omitDuration As Boolean = True  'preassign omit duration
        If zd.ZWData.CommandClass = Zensys.ZWave.CommandClasses.Types.Switch_Multilevel Then
            Try
                Dim hsRel = zd.HSDV.Relationship(Nothing)
                If hsRel = HomeSeerAPI.Enums.eRelationship.Standalone Then omitDuration = False
            Catch

            End Try
        End If
        Dim sd As New clsJQuery.jqTimeSpanPicker("SM_DDuration", "", PageName, False)
        Dim tspDuration As TimeSpan
        ' When omitted, the form shows neutral values: zero duration here, Start checked and Level
        ' Option unchecked below.
        If omitDuration Then
            tspDuration = New TimeSpan(0, 0, 0)
        Else
            ' Decodes the stored byte: 0 to 127 are seconds, 128 to 254 are minutes as value minus
            ' 127 (for example, 200 becomes 73 minutes), and 255 is shown as 180 minutes.
            If zd.ZWData.DimmingDuration < 128 Then
                tspDuration = New TimeSpan(0, 0, zd.ZWData.DimmingDuration)
            ElseIf zd.ZWData.DimmingDuration < 255 Then
                Dim minutes As Integer = zd.ZWData.DimmingDuration - 127
                tspDuration = New TimeSpan(0, minutes, 0)
            Else
                tspDuration = New TimeSpan(0, 180, 0)
            End If
        End If
        ' Days are hidden and seconds shown, because the range runs from seconds up to just over
        ' two hours.
        sd.defaultTimeSpan = tspDuration
        sd.showDays = False
        sd.showSeconds = True
        sd.toolTip = "Enter a dimming duration from instantly up to two hours and 7 minutes. " &
            "Anything greater than 2:07:00 will use the manufacturer default dimming duration if it is supported. " &
            "Times above 0:02:07 will be rounded to minutes."

        stb.Append(Web_UI_Util.HTML_StartRow() & vbCrLf)
        stb.Append(Web_UI_Util.HTML_StartCell("", 1))
        ' The hidden device reference and the SM_Set button travel with the form, so the posted
        ' values can be tied back to this device.
        stb.Append(Web_UI_Util.AddHidden("SM_dvref", zd.dvRef.ToString))
        myset = New jqButton("SM_Set", "Set Options", PageName, True)
        stb.Append(myset.Build)
        stb.Append("</td>")
        stb.Append(Web_UI_Util.HTML_StartCell("", 2))
        stb.Append("Dimming Duration, 0 (instant) to 2:07:00 ")
        stb.Append(sd.Build & vbCrLf)
        Dim DDhelp As New clsJQuery.jqToolTip("Enter a dimming duration from instantly up to two hours and 7 minutes. " &
            "Anything greater than 2:07:00 will use the manufacturer default dimming duration if it is supported. " &
            "Times above 2 min 7 seconds will have the seconds truncated.")
        stb.Append(DDhelp.build)
        stb.Append("</td>")
        ' Uses the same version test as the description text. Cell spans add up to 8 on both
        ' branches: 1 + 2 + 2 + 3 with the checkboxes, or 1 + 2 + 5 with the filler cell.
        If CCversion > 2 And CCversion < 255 Then
            stb.Append(Web_UI_Util.HTML_StartCell("", 2))
            Dim startiszero As New clsJQuery.jqCheckBox("SM_Start", "", PageName, False, False)
            If omitDuration Then
                startiszero.checked = True
            Else
                ' Checked means a level change starts from the device's current level rather than
                ' from the level given in the command.
                startiszero.checked = zd.ZWData.LevelChangeIgnoreStart
            End If
            stb.Append(startiszero.Build())
            stb.Append(" Starts from Device Level (checked) or Command Set Level (unchecked)")
            stb.Append("</td>")
            stb.Append(Web_UI_Util.HTML_StartCell("", 3))
            Dim start50 As New clsJQuery.jqCheckBox("SM_LevelOption", "", PageName, False, False)
            If omitDuration Then
                start50.checked = False
            Else
                ' Only matters when Start is unchecked; it picks a start of 50 instead of 0 or 99.
                start50.checked = zd.ZWData.LevelChangeStartLevelOption50
            End If
            stb.Append(start50.Build() & vbCrLf)
            stb.Append(" If Start is NOT the Device Level, Level will start from 50 (checked) or Levels 0 or 99 (unchecked) ")
            Dim help50 As New clsJQuery.jqToolTip("If the device level is below 50, it will start from zero.  If it is 50 or greater, it will start from 99.")
            stb.Append(help50.build())
            stb.Append("</td>")
        Else
            stb.Append(Web_UI_Util.HTML_StartCell("", 5))
            stb.Append(Web_UI_Util.AddNBSP(1) & vbCrLf)
            stb.Append("</td>")
        End If
        stb.Append("</tr>" & vbCrLf & vbCrLf)

        ' A multilevel child with no associated devices has nothing to list, so only the options
        ' rows are returned.
        If zd.ZWData.CommandClass = Zensys.ZWave.CommandClasses.Types.Switch_Multilevel AndAlso zd.HSDV.AssociatedDevices_Count(hs) < 1 Then
            'nothing else to do here - we were called from a child device that has no associated devices.
            Return stb.ToString
        End If

        'Next, we will see if we have any child devices that should be given the option of being configured
        Dim zDevs() As clsZWaveDevice = Nothing
        ' Associated devices of this node are gathered, and only those whose class is Switch
        ' Multilevel are offered as targets below.
        zDevs = ZWave_Utils.Find_Associated_Devices_Device(zd.Node_ID, zd)
        If zDevs Is Nothing OrElse zDevs.Length < 1 Then Return stb.ToString

        Dim VChildDevices As New List(Of clsZWaveDevice)
        For Each zDevice As clsZWaveDevice In zDevs
            If zDevice Is Nothing Then Continue For
            If zDevice.ZWData Is Nothing Then Continue For
            If zDevice.ZWData.CommandClass = Zensys.ZWave.CommandClasses.Types.Switch_Multilevel Then VChildDevices.Add(zDevice)
        Next
        Dim zDevice2 As clsZWaveDevice = Nothing
        Dim cb2 As jqCheckBox = Nothing
        Dim cbname As String = ""
        If VChildDevices.Count > 0 Then
            stb.Append(Web_UI_Util.HTML_StartRow() & vbCrLf)
            stb.Append(Web_UI_Util.HTML_StartCell("tablecolumn", 8, Web_UI_Util.HTML_Align.CENTER) & vbCrLf)
            stb.Append("Child Devices to Apply These Settings To")
            stb.Append("</td>" & vbCrLf)
            stb.Append("</tr>" & vbCrLf & vbCrLf)
            For vjk As Integer = 0 To VChildDevices.Count - 1
                zDevice2 = VChildDevices.Item(vjk)
                If zDevice2 IsNot Nothing Then
                    stb.Append(Web_UI_Util.HTML_StartRow() & vbCrLf)
                    stb.Append(Web_UI_Util.HTML_StartCell("", 4, Web_UI_Util.HTML_Align.LEFT) & vbCrLf)
                    ' This decoding has no special case for 255: any value above 127 becomes value
                    ' minus 127 minutes, so 255 becomes 128 minutes.
                    If zDevice2.ZWData.DimmingDuration > 127 Then
                        tspDuration = New TimeSpan(0, zDevice2.ZWData.DimmingDuration - 127, 0)
                    Else
                        tspDuration = New TimeSpan(0, 0, zDevice2.ZWData.DimmingDuration)
                    End If
                    cbname = " " & Util.DeviceName(zDevice2) & " ("
                    ' The label uses the decoded time. Zero reads "Instant", more than 127 minutes
                    ' (stored 255) reads "Factory Default", and stored 200 reads "01:13:00".
                    If tspDuration.TotalSeconds = 0 Then
                        cbname = cbname & "Instant"
                    ElseIf tspDuration.TotalMinutes > 127 Then
                        cbname = cbname & "Factory Default"
                    Else
                        cbname = cbname & tspDuration.ToString
                    End If
                    ' The start-level suffix is added only for versions 3 to 254, mirroring which
                    ' controls the form showed above.
                    If CCversion > 2 And CCversion < 255 Then
                        If zDevice2.ZWData.LevelChangeIgnoreStart Then
                            cbname = cbname & ", Start=Device Level)"
                        Else
                            If zDevice2.ZWData.LevelChangeStartLevelOption50 Then
                                cbname = cbname & ", Start=50)"
                            Else
                                cbname = cbname & ", Start=0/99)"
                            End If
                        End If
                    End If
                    ' The checkbox ID carries the child's reference. For example, dvRef 412 gives
                    ' "SM_Child_412", which lets a posted form name the children to update.
                    cb2 = New jqCheckBox("SM_Child_" & zDevice2.dvRef.ToString, cbname, PageName, False, False)
                    stb.Append(cb2.Build)
                    stb.Append("</td>" & vbCrLf)
                    stb.Append("</tr>" & vbCrLf & vbCrLf)
                End If
            Next
        End If

        Return stb.ToString()


    End Function

End Class

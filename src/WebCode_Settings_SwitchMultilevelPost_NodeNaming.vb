' Handles postbacks for two Z-Wave settings panels and builds the HTML for one of them. The
' multilevel-switch handler reads posted fields for a parent device reference, selected child
' checkboxes, a dimming duration and two start options. It packs the duration into one byte,
' writes it with the options into each selected device's Z-Wave data and saves each device. Result
' text is appended to the shared gLastConfigMessage and gLastConfigError strings. The node-naming
' builder renders buttons, text boxes and checkboxes whose control names the naming postback
' handler matches exactly; that handler reads a name or location from the node, or sends one cut
' to 16 characters, and caches the result on the device's root object so the next render shows it.
Option Strict Off
Option Explicit On

Imports System.Text
Imports System.Web
Imports Scheduler
Imports HomeSeerAPI
Imports Zensys.ZWave
Imports NodeClass = Zensys.ZWave.CommandClasses.Types
Imports Zensys.ZWave.Xml
Imports Zensys.ZWave.FirmwareUpdate

Imports ZWaveEx 'This enables access to ZWaveEx.DLL code directly so that undocumented/unsupported things can be used.
Imports HSZWLib.API
Imports HSZWLib.Security
Imports HSZWLib.Security.Commands
Imports System.Security.AccessControl

Partial Public Class WebCode_Settings
    Inherits PageBuilderAndMenu.clsPageBuilder

    ' handle post back to web page (UI is: ZWave_SWITCH_MULTILEVEL)
    Private Sub Handle_ZWave_SWITCH_MULTILEVEL_Post(ByRef parts As Collections.Specialized.NameValueCollection)
        ' A null or empty post has nothing to act on, so nothing is logged or reported.
        If parts Is Nothing Then Exit Sub
        If parts.Count < 1 Then Exit Sub

        ' Stays -1 unless an "sm_dvref" field arrives; the exception message at the end reports
        ' this value.
        Dim DevRef As Integer = -1
        Dim ChildDev As clsZWaveDevice = Nothing
        Dim sCtlName As String = ""
        Dim sCtlValue As String = ""
        Dim tsValue As TimeSpan
        ' 255 is reported below as the factory-default dimming duration, so if no parsable
        ' duration is posted every device is given 255.
        Dim bValue As Byte = 255
        Dim bleftShift As Boolean = False
        Dim bStartCurrent As Boolean
        Dim bStartLevel50 As Boolean
        Dim InterviewStart As clsZWaveDevice = Nothing
        Dim dv As clsZWaveDevice = Nothing
        Dim DevsToProcess As New List(Of Integer)
        Dim DevToProcess As Integer
        ' Set only when some field name starts with "SM_Set"; without one the handler returns
        ' right after parsing and applies nothing.
        Dim bSomethingHappened As Boolean = False
        Dim sMsgs As String
        Dim sErrMsgs As String
        Dim sDurString As String
        Dim bMLevelCCVer As Byte
        Try
            'Examine post data to find values ...
            For i As Integer = 0 To parts.Count - 1
                sCtlName = parts.GetKey(i)
                sCtlValue = parts(sCtlName).Trim
                If sCtlName Is Nothing Then Continue For 'Not sure how this happens.
                If String.IsNullOrEmpty(sCtlName.Trim) Then Continue For 'Again, not sure how this happens, but it apparently does in the UI.
                ' The field name is compared case-insensitively. CInt throws on a non-numeric
                ' value, which lands in the outer Catch and is reported with DevRef still -1.
                If sCtlName.Trim.ToLower = "sm_dvref" Then 'We need to know the number of the main (parent) device.
                    DevRef = CInt(sCtlValue.Trim)
                    Try
                        dv = Nothing
                        ' Only positive references are looked up, and a failed lookup leaves dv as
                        ' Nothing, which is reported once parsing ends.
                        If DevRef > 0 Then dv = DM.Device_Get(DevRef)
                    Catch ex As Exception
                        dv = Nothing
                    End Try
                ElseIf sCtlName.Trim.StartsWith("SM_Child_") Then
                    If sCtlValue.Trim.ToLower = "checked" Or sCtlValue.Trim.ToLower = "on" Then
                        'Gather list of selected children for later processing.
                        Dim iDnum As Integer
                        Try
                            ' Substring(9) removes the nine-character "SM_Child_" prefix, so
                            ' "SM_Child_42" gives 42. A suffix that won't convert becomes 0 and is
                            ' dropped by the check below.
                            iDnum = CInt(sCtlName.Trim.Substring(9))
                        Catch ex As Exception
                            iDnum = 0
                        End Try
                        ' Only references above 1 are kept, and a repeated reference is skipped so
                        ' each device is processed once.
                        If iDnum > 1 Then
                            If DevsToProcess.Contains(iDnum) Then
                            Else
                                DevsToProcess.Add(iDnum)
                            End If
                        End If
                    End If
                ElseIf sCtlName.Trim = "SM_DDuration" Then
                    Try
                        ' Duration encoding: under 1 second gives 0, 1 to 127 seconds gives the
                        ' seconds, and under 128 minutes gives minutes plus 127. Anything longer
                        ' gives 255. For example, "00:00:45" gives 45, and "00:05:00" (300
                        ' seconds, 5 minutes) gives 5+127=132.
                        If TimeSpan.TryParse(sCtlValue, tsValue) Then
                            bleftShift = True
                            If tsValue.TotalSeconds < 1 Then
                                bValue = 0
                            ElseIf tsValue.TotalSeconds < 128 Then
                                bValue = CByte(tsValue.TotalSeconds)
                            ElseIf tsValue.TotalMinutes < 128 Then
                                ' CShort rounds the minutes, so 90 minutes gives 90+127=217.
                                Dim isVal As Short = CShort(tsValue.TotalMinutes)
                                isVal = CShort(isVal + 127)
                                If isVal > 255 Then
                                    bValue = 255
                                Else
                                    Try
                                        bValue = CByte(isVal And 255)
                                    Catch ex As Exception
                                        bleftShift = False
                                        bValue = 128
                                    End Try
                                End If
                            Else
                                bValue = 255
                            End If
                        End If
                    Catch ex As Exception

                    End Try
                ElseIf sCtlName.Trim = "SM_Start" Then
                    ' Both "checked"/"on" and "unchecked"/"off" are recognised; any other value
                    ' leaves the flag unchanged from its default of False.
                    If sCtlValue.Trim.ToLower = "checked" Or sCtlValue.Trim.ToLower = "on" Then
                        bStartCurrent = True
                    ElseIf sCtlValue.Trim.ToLower = "unchecked" Or sCtlValue.Trim.ToLower = "off" Then
                        bStartCurrent = False
                    End If
                ElseIf sCtlName.Trim = "SM_LevelOption" Then
                    If sCtlValue.Trim.ToLower = "checked" Or sCtlValue.Trim.ToLower = "on" Then
                        bStartLevel50 = True
                    ElseIf sCtlValue.Trim.ToLower = "unchecked" Or sCtlValue.Trim.ToLower = "off" Then
                        bStartLevel50 = False
                    End If
                ElseIf sCtlName.Trim.StartsWith("SM_Set") Then
                    bSomethingHappened = True
                End If

            Next

            ' Without an SM_Set field, no device is touched and no message is produced.
            If Not bSomethingHappened Then Exit Sub
            ' Every error path appends to gLastConfigError with a "<br>" separator if it already
            ' holds text, so messages from several handlers accumulate.
            If dv Is Nothing OrElse dv.ZWData Is Nothing Then
                LogError("An attempt to process SWITCH_MULTILEVEL settings could not be carried out because the device to work with could not be found.")
                If gLastConfigError Is Nothing Then gLastConfigError = ""
                If String.IsNullOrEmpty(gLastConfigError.Trim) Then
                    gLastConfigError = "An attempt to process SWITCH_MULTILEVEL settings could not be carried out because the device to work with could not be found."
                Else
                    gLastConfigError += "<br>" & vbCrLf & "An attempt to process SWITCH_MULTILEVEL settings could not be carried out because the device to work with could not be found."
                End If
                Exit Sub
            End If
            'If we get this far then the UI submission came from the "main" switch_multilevel device so add that id to the list if it is
            ' a standalone device.
            If dv.HSDV.Relationship(Nothing) = Enums.eRelationship.Standalone AndAlso dv.ZWData.CommandClass = NodeClass.SWITCH_MULTILEVEL Then
                ' The parent is added only when it is standalone and is itself a SWITCH_MULTILEVEL
                ' device; a parent with children relies on the checked child boxes.
                If DevsToProcess.Contains(dv.dvRef) = False Then DevsToProcess.Add(dv.dvRef)
            End If
            ' Reached when no child was checked and the parent didn't qualify above.
            If DevsToProcess.Count < 1 Then 'If we don't have anything to process then we're done.
                If gLastConfigError Is Nothing Then gLastConfigError = ""
                If String.IsNullOrEmpty(gLastConfigError.Trim) Then
                    gLastConfigError = "The SWITCH MULTILEVEL settings could not be applied because there were no devices selected for them to be applied to."
                Else
                    gLastConfigError += "<br>" & vbCrLf & "The SWITCH MULTILEVEL settings could not be applied because there were no devices selected for them to be applied to."
                End If
                Exit Sub
            End If
            sMsgs = ""
            sErrMsgs = ""
            sDurString = ""
            bMLevelCCVer = 0
            Try
                ' The command class version is read for the parent's node and used in the messages
                ' for every device. A failed read assumes version 2, which leaves out the
                ' start-option text below.
                bMLevelCCVer = dv.API.MyNetwork.CCVersion(dv.Node_ID, NodeClass.SWITCH_MULTILEVEL)
            Catch ex As Exception
                bMLevelCCVer = 2
            End Try
            'Convert the duration value back to a timespan for the messages.
            If bValue < 128 Then
                ' Reverses the encoding for display: a value under 128 is that many seconds, and
                ' 128 to 254 is the value minus 127 in minutes, so 132 becomes 5 minutes. At 255
                ' tsValue is left as parsed, but the message then says factory default instead.
                tsValue = New TimeSpan(0, 0, bValue)
            ElseIf bValue < 255 Then
                Dim Mval As Integer = bValue - 127
                tsValue = New TimeSpan(0, Mval, 0)
            End If

            ' Each reference is looked up and checked on its own; a missing device, missing Z-Wave
            ' data or wrong command class adds an error line and moves on, so one bad entry
            ' doesn't stop the rest.
            For Each DevToProcess In DevsToProcess
                ChildDev = Nothing
                Try
                    ChildDev = DM.Device_Get(DevToProcess)
                Catch ex As Exception
                    ChildDev = Nothing
                End Try
                If ChildDev Is Nothing Then
                    If String.IsNullOrEmpty(sErrMsgs.Trim) = False Then sErrMsgs += "<br>" & vbCrLf
                    sErrMsgs += "Could not find a device with reference ID " & DevToProcess.ToString
                    Continue For
                End If
                If ChildDev.ZWData Is Nothing Then
                    If String.IsNullOrEmpty(sErrMsgs.Trim) = False Then sErrMsgs += "<br>" & vbCrLf
                    sErrMsgs += DeviceName(ChildDev) & " is missing a Z-Wave data object."
                    Continue For
                End If
                If ChildDev.ZWData.CommandClass <> NodeClass.SWITCH_MULTILEVEL Then
                    If String.IsNullOrEmpty(sErrMsgs.Trim) = False Then sErrMsgs += "<br>" & vbCrLf
                    sErrMsgs += DeviceName(ChildDev) & " is not a Switch Multilevel device or child device."
                    Continue For
                Else  'If there is a valid attempt to set the dimming time for the *switching* device then we want to set its value.
                    ' Every qualifying device gets the same duration and start options; they are
                    ' stored on ZWData and persisted by the save call at the end of this branch.
                    ChildDev.ZWData.DimmingDuration = bValue
                    ChildDev.ZWData.LevelChangeIgnoreStart = bStartCurrent
                    ChildDev.ZWData.LevelChangeStartLevelOption50 = bStartLevel50
                    If String.IsNullOrEmpty(sMsgs.Trim) = False Then sMsgs += "<br>" & vbCrLf
                    sDurString = ""
                    ' 0 and 255 have fixed wording; other values are formatted from tsValue, with
                    ' the first FormatTimeSpan flag False for minute values (above 127) and True
                    ' for second values.
                    If bValue = 0 Then
                        sDurString = "an INSTANT dimming duration"
                    ElseIf bValue = 255 Then
                        sDurString = "the FACTORY DEFAULT dimming duration"
                    Else
                        If bValue > 127 Then
                            sDurString = "a dimming duration of " & Util.FormatTimeSpan(tsValue, False, True, False)
                        Else
                            sDurString = "a dimming duration of " & Util.FormatTimeSpan(tsValue, True, True, False)
                        End If
                    End If
                    sMsgs += DeviceName(ChildDev) & " was set to use " & sDurString
                    'The following message should only apply to version 3 or above.
                    If bMLevelCCVer > 2 And bMLevelCCVer < 255 Then
                        If bStartCurrent Then
                            sMsgs += ", and to use the device's current level as a starting point."
                        Else
                            If bStartLevel50 Then
                                sMsgs += ", and to start from level 50."
                            Else
                                sMsgs += ", and to start at 0 or 99 depending upon the device's current level."
                            End If
                        End If
                    End If
                    ' The save runs per device inside the loop, so devices already handled stay
                    ' saved even if a later one throws.
                    DoDBConfigItem(DBDoWhat.SaveZWDevice, ChildDev, ChildDev.dvRef) 'Save the device node info back into the database and make it available to other code.
                End If
            Next
            ' Both shared strings are made non-null before Trim is called on them. The success
            ' text is wrapped in a white bold font before it is stored.
            If gLastConfigError Is Nothing Then gLastConfigError = ""
            If gLastConfigMessage Is Nothing Then gLastConfigMessage = ""
            If String.IsNullOrEmpty(gLastConfigError.Trim) Then
                gLastConfigError = sErrMsgs
            Else
                gLastConfigError += "<br>" & vbCrLf & sErrMsgs
            End If
            If String.IsNullOrEmpty(gLastConfigMessage.Trim) Then
                gLastConfigMessage = HTML_StartFont("#FFFFFF") & "<b>" & sMsgs & "</b></font>"
            Else
                gLastConfigMessage += "<br>" & vbCrLf & HTML_StartFont("#FFFFFF") & "<b>" & sMsgs & "</b></font>"
            End If
        Catch ex As Exception
            ' Any exception in the handler, including a bad sm_dvref conversion, is both shown to
            ' the user and logged, tagged with DevRef.
            If gLastConfigError Is Nothing Then gLastConfigError = ""
            If String.IsNullOrEmpty(gLastConfigError.Trim) Then
                gLastConfigError = "Exception applying (POST) SWITCH MULTILEVEL settings, Ref=" & DevRef.ToString & ", Ex=" & ex.Message
            Else
                gLastConfigError += "<br>" & vbCrLf & "Exception applying (POST) SWITCH MULTILEVEL settings, Ref=" & DevRef.ToString & ", Ex=" & ex.Message
            End If
            LogError("Exception applying (POST) SWITCH MULTILEVEL settings, Ref=" & DevRef.ToString & ", Ex=" & ex.Message)
        End Try
    End Sub

    ' Defines the inputs/outputs for node naming web settings (UI is: Z-Wave Node Naming)
    Private Function ZWave_Node_Naming(ByRef zd As clsZWaveDevice, ByRef zNet As clsZWNetwork_V3dot0, ByVal PageName As String) As String
        ' Returns one of two bold error strings instead of controls when zd is Nothing or its root
        ' lacks NODE_NAMING. Otherwise it emits four rows: name display, name controls, location
        ' display, location controls.
        Dim sb As New StringBuilder
        If zd Is Nothing Then
            sb.Append("<b>Bad node object passed to Node Naming Settings</b>")
        Else
            If zd.ZWRoot.CheckClass(NodeClass.NODE_NAMING) = False Then
                sb.Append("<b>" & DeviceName(zd) & " does not support Node Naming but the Node Naming settings function was called.</b>")
            Else
                ' Turning Nothing into "" lets the display and text box show blank instead of
                ' querying the node; the node is read only when the user clicks Get.
                If zd.ZWRoot.Node_Name_Retrieved Is Nothing Then
                    'Will not pull the name from the node unless instructed by user.
                    zd.ZWRoot.Node_Name_Retrieved = ""
                End If
                If zd.ZWRoot.Node_Location_Retrieved Is Nothing Then
                    'Will not pull the location from the node unless instructed by user.
                    zd.ZWRoot.Node_Location_Retrieved = ""
                End If
                Dim gbutt As clsJQuery.jqButton = Nothing
                Dim gtext As clsJQuery.jqTextBox = Nothing
                Dim gcb As clsJQuery.jqCheckBox = Nothing
                sb.Append(HTML_StartRow())
                sb.Append(HTML_StartCell("tablecell", 8))
                ' The stored name came from the device, so it is HTML-encoded before going into
                ' the page.
                sb.Append("<b>Name in Node: </b>" & HttpUtility.HtmlEncode(zd.ZWRoot.Node_Name_Retrieved))
                sb.Append("</td>")
                sb.Append("</tr>" & vbCrLf)
                sb.Append(HTML_StartRow())
                sb.Append(HTML_StartCell("tablecell", 1))
                ' These control IDs ("buttSetName", "txtNodeName", "cbNameFromDevice" and the
                ' others) are the keys Handle_ZWave_Node_Naming_Post looks for, so renaming one
                ' here breaks the postback.
                gbutt = New clsJQuery.jqButton("buttSetName", "Set", PageName, True)
                sb.Append(gbutt.Build)
                sb.Append("</td>")
                sb.Append(HTML_StartCell("tablecell", 2))
                gbutt = New clsJQuery.jqButton("buttGetName", "Get Name from Node", PageName, True)
                sb.Append(gbutt.Build)
                sb.Append("</td>")
                sb.Append(HTML_StartCell("tablecell", 5, HTML_Align.LEFT))
                ' The text box is prefilled with the last retrieved or set name, so pressing Set
                ' without editing sends that value again.
                gtext = New clsJQuery.jqTextBox("txtNodeName", "text", zd.ZWRoot.Node_Name_Retrieved, PageName, 12, False)
                gcb = New clsJQuery.jqCheckBox("cbNameFromDevice", "", PageName, False, False)
                sb.Append("Name to Set: " & gtext.Build & " or " & gcb.Build & " Use HomeSeer name.")
                sb.Append("</td>")
                sb.Append("</tr>" & vbCrLf)
                sb.Append(HTML_StartRow())
                sb.Append(HTML_StartCell("tablecelleven", 8))
                sb.Append("<b>Location in Node: </b>" & HttpUtility.HtmlEncode(zd.ZWRoot.Node_Location_Retrieved))
                sb.Append("</td>")
                sb.Append("</tr>" & vbCrLf)
                sb.Append(HTML_StartRow())
                sb.Append(HTML_StartCell("tablecelleven", 1))
                gbutt = New clsJQuery.jqButton("buttSetLocation", "Set", PageName, True)
                sb.Append(gbutt.Build)
                sb.Append("</td>")
                sb.Append(HTML_StartCell("tablecelleven", 2))
                gbutt = New clsJQuery.jqButton("buttGetLocation", "Get Location from Node", PageName, True)
                sb.Append(gbutt.Build)
                sb.Append("</td>")
                sb.Append(HTML_StartCell("tablecelleven", 5, HTML_Align.LEFT))
                ' Mirrors the name controls, using the location cache and the location control
                ' IDs.
                gtext = New clsJQuery.jqTextBox("txtNodeLocation", "text", zd.ZWRoot.Node_Location_Retrieved, PageName, 12, False)
                gcb = New clsJQuery.jqCheckBox("cbLocationFromDevice", "", PageName, False, False)
                sb.Append("Location to Set: " & gtext.Build & " or " & gcb.Build & " Use HomeSeer location.")
                sb.Append("</td>")
                sb.Append("</tr>" & vbCrLf)
            End If
        End If
        Return sb.ToString
    End Function

    ' Handles web page post back for the Z-Wave Node Naming UI
    Private Sub Handle_ZWave_Node_Naming_Post(ByRef parts As Collections.Specialized.NameValueCollection)
        ' A null or empty post is ignored without any logging.
        If parts Is Nothing Then Exit Sub
        If parts.Count < 1 Then Exit Sub
        Dim dvRef As Integer = -1
        Dim dv As clsZWaveDevice = Nothing
        Dim sCtlName As String = ""
        Dim sCtlValue As String = ""
        Dim bGetName As Boolean = False
        Dim bGetLocation As Boolean = False
        Dim sTxtNodeName As String = ""
        Dim sTxtNodeLocation As String = ""
        Dim bCbNameFromDevice As Boolean = False
        Dim bCbLocationFromDevice As Boolean = False
        Dim bSetName As Boolean = False
        Dim bSetLocation As Boolean = False
        Dim zNet As clsZWNetwork_V3dot0
        For i As Integer = 0 To parts.Count - 1
            sCtlName = parts.GetKey(i)
            sCtlValue = parts(sCtlName).Trim
            If sCtlName Is Nothing Then Continue For 'Not sure how this happens.
            If String.IsNullOrEmpty(sCtlName.Trim) Then Continue For 'Again, not sure how this happens, but it apparently does in the UI.
            ' The device reference is accepted under either "dvref" or "ref", compared
            ' case-insensitively.
            If sCtlName.Trim.ToLower = "dvref" Or sCtlName.Trim.ToLower = "ref" Then
                dvRef = CInt(sCtlValue.Trim)
            ElseIf sCtlName.Trim = "buttGetName" Then
                bGetName = True
            ElseIf sCtlName.Trim = "buttGetLocation" Then
                bGetLocation = True
            ElseIf sCtlName.Trim = "txtNodeName" Then
                sTxtNodeName = sCtlValue.Trim
            ElseIf sCtlName.Trim = "txtNodeLocation" Then
                sTxtNodeLocation = sCtlValue.Trim
            ElseIf sCtlName.Trim = "cbNameFromDevice" Then
                'Checkbox status mechanisms are a little odd and are dependent upon the development library.  On some pages
                ' only "ON" counts for on while on others only "CHECKED" counts.
                If sCtlValue.Trim.ToLower = "checked" Then bCbNameFromDevice = True 'For the Web Development Library.
                If sCtlValue.Trim.ToLower = "on" Then bCbNameFromDevice = True 'For the local/modified Development Library.
            ElseIf sCtlName.Trim = "cbLocationFromDevice" Then
                If sCtlValue.Trim.ToLower = "checked" Then bCbLocationFromDevice = True
                If sCtlValue.Trim.ToLower = "on" Then bCbLocationFromDevice = True
            ElseIf sCtlName.Trim = "buttSetName" Then
                bSetName = True
            ElseIf sCtlName.Trim = "buttSetLocation" Then
                bSetLocation = True
            End If
        Next
        'Figure out what to do in response to the button press that happened ...
        If dvRef > 0 Then
            Try
                ' The lookup runs only for a positive reference; otherwise dv stays Nothing and
                ' the handler logs and exits below.
                dv = DM.Device_Get(dvRef)
            Catch ex As Exception
                dv = Nothing
            End Try
        End If
        ' Unlike the multilevel handler, failures here are only logged and are not copied to
        ' gLastConfigError.
        If dv Is Nothing Then
            LogError("An attempt was made to modify node naming for a Z-Wave device that could not be found.")
            LogDebug("Handle_ZWave_Node_Naming could not find the device for device reference " & dvRef.ToString)
            Exit Sub
        End If
        zNet = Nothing
        ' The network is found from the device's HomeIDRaw; if it can't be found, no get or set is
        ' attempted.
        Try : zNet = DM.Network_Get(dv.HomeIDRaw) : Catch ex As Exception : zNet = Nothing : End Try
        If zNet Is Nothing Then
            LogError("An attempt was made to modify node naming for a Z-Wave network that could not be found.")
            LogDebug("Handle_ZWave_Node_Naming could not find the network for device reference " & dvRef.ToString)
            Exit Sub
        End If
        Try
            ' Gets run before sets, so when both are posted the value cached by a successful set
            ' replaces the one just read.
            If bGetName Then 'Want to get from the node, not some other source!  Only the response from the node will be used!
                dv.ZWRoot.Node_Name_Retrieved = dv.API.App.NODE_NAMING_NODE_NAME_GET(dv.Node_ID)
            End If
            If bGetLocation Then  'Want to get from the node, not some other source!  Only the response from the node will be used!
                dv.ZWRoot.Node_Location_Retrieved = dv.API.App.NODE_NAMING_NODE_LOCATION_GET(dv.Node_ID)
            End If
        Catch ex As Exception
            ' Both gets share one Try, so a failed name read also skips the location read.
            LogError("Exception retrieving node naming information from " & DeviceName(dv) & ":=" & ex.Message)
        End Try

        Dim tempname As String = ""
        Try
            ' The name comes from the HomeSeer device when the checkbox is set, otherwise from the
            ' text box. It is cut to 16 characters, so a 20-character name keeps its first 16. It
            ' is cached only when the set call returns True.
            If bSetName Then
                If bCbNameFromDevice Then
                    tempname = dv.HSDV.Name(hs)
                    If tempname IsNot Nothing Then
                        If tempname.Length > 16 Then tempname = tempname.Substring(0, 16)
                        If dv.API.App.NODE_NAMING_NODE_NAME_SET(dv.Node_ID, tempname, True) Then
                            dv.ZWRoot.Node_Name_Retrieved = tempname
                        End If
                    End If
                Else
                    tempname = sTxtNodeName
                    If tempname IsNot Nothing Then
                        If tempname.Length > 16 Then tempname = tempname.Substring(0, 16)
                        If dv.API.App.NODE_NAMING_NODE_NAME_SET(dv.Node_ID, tempname, True) Then
                            dv.ZWRoot.Node_Name_Retrieved = tempname
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            LogError("Exception setting the node name on " & DeviceName(dv) & ":=" & ex.Message)
        End Try
        Dim templocation As String = ""
        Try
            ' Same flow as the name: HomeSeer location or text box, cut to 16 characters, and
            ' cached only when the set call returns True.
            If bSetLocation Then
                If bCbLocationFromDevice Then
                    templocation = dv.HSDV.Location(hs)
                    If templocation IsNot Nothing Then
                        If templocation.Length > 16 Then templocation = templocation.Substring(0, 16)
                        If dv.API.App.NODE_NAMING_NODE_LOCATION_SET(dv.Node_ID, templocation, True) Then
                            dv.ZWRoot.Node_Location_Retrieved = templocation
                        End If
                    End If
                Else
                    templocation = sTxtNodeLocation
                    If templocation IsNot Nothing Then
                        If templocation.Length > 16 Then templocation = templocation.Substring(0, 16)
                        If dv.API.App.NODE_NAMING_NODE_LOCATION_SET(dv.Node_ID, templocation, True) Then
                            dv.ZWRoot.Node_Location_Retrieved = templocation
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' A failure setting the location is logged on its own; by this point the name set has
            ' already run and isn't affected.
            LogError("Exception setting the node location on " & DeviceName(dv) & ":=" & ex.Message)
        End Try
    End Sub

End Class 'WebCode_Settings

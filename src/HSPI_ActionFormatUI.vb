' Builds the HTML summary that the HomeSeer events page shows for a configured Z-Wave action, and
' names the plug-in's action type. ActionFormatUI turns the serialized action bytes back into an
' EvACT_ZWAVE object and resolves its Z-Wave network. When the action sets a device reference, it
' also resolves that device. It then picks a wording by the action's sub-type, using the device,
' the network and the configured location labels. Any missing or invalid setting yields a short
' error-styled message instead of a description. Any exception is logged and its text is appended
' to whatever HTML had been built so far.
Option Explicit On
Imports System.Text
Imports System.Collections
Imports System.Collections.Generic
Imports System.Net.Sockets
Imports System.Web.HttpUtility
Imports System.Data

Partial Public Class HSPI
    Implements HomeSeerAPI.IPlugInAPI

    ''' <summary>
    ''' Returns either the plain "not yet fully configured" text or an HTML fragment. The fragment
    ''' is built in one StringBuilder, with values wrapped in font elements styled
    ''' "event_Txt_Selection" and problems in "event_Txt_Error". Most sub-types fall through to the
    ''' single return at the end, but the infrared case returns early.
    ''' </summary>
    Public Function ActionFormatUI(ByVal ActInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As String Implements HomeSeerAPI.IPlugInAPI.ActionFormatUI
        ' Return the description of the action, which is set as htm code which describes the action as it appears in the events UI

        Dim StringBuilder As New System.Text.StringBuilder
        ' Stays Nothing unless the action has a positive device reference that DM.Device_Get
        ' resolves. Device-dependent cases read bDeviceValid before touching it.
        Dim theDevice As clsZWaveDevice = Nothing
        ' Stays Nothing unless the action holds a 4-element raw home ID that DM.Network_Get
        ' resolves. Without a network, the method returns before any description is built.
        Dim theHomeNetwork As clsZWNetwork_V3dot0 = Nothing
        ' Holds the deserialized copy of ActInfo.DataIn. Every later decision reads its ZA_
        ' fields.
        Dim theAction As EvACT_ZWAVE = Nothing

        ' Collects validation failures within a case. Once it is True, the descriptive sentence
        ' for that case is skipped and only the error messages remain.
        Dim bError As Boolean
        ' Location labels read from the INI Display section. They are used in the location error
        ' messages and in the "label=value" text of the location-wide actions.
        Dim sLoc As String
        Dim sLoc2 As String

        ' A payload of 10 bytes or fewer is treated as never configured, so a 10-byte DataIn
        ' returns the unconfigured text without attempting to deserialize it.
        If ActInfo.DataIn IsNot Nothing AndAlso ActInfo.DataIn.Length > 10 Then
            Try
                ' The object is created before deserializing because DeSerializeObject fills an
                ' existing instance. A False result or any thrown exception leaves theAction as
                ' Nothing, which leads to the unconfigured text.
                theAction = New EvACT_ZWAVE(-1)
                If Util.DeSerializeObject(ActInfo.DataIn, theAction, "[ActionFUI]", False) = False Then theAction = Nothing
            Catch ex As Exception
                theAction = Nothing
            End Try
        Else
            Return "This action is not yet fully configured."
        End If

        ' Covers both deserialization failure paths from the Try block above.
        If theAction Is Nothing Then Return "This action is not yet fully configured."

        'Fix for possible mishap. We want to make sure the subtype member is set properly for HomeSeer.
        ActInfo.SubTANumber = theAction.ZA_subtype

        'Added a bit more protection against running without a valid network selected... ;)
        If theAction.ZA_HomeIDRaw IsNot Nothing AndAlso (theAction.ZA_HomeIDRaw.Length = 4) Then
            ' Any exception from the lookup is treated the same as a home ID that matches no
            ' network.
            theHomeNetwork = Nothing
            Try : theHomeNetwork = DM.Network_Get(theAction.ZA_HomeIDRaw) : Catch : theHomeNetwork = Nothing : End Try
            If theHomeNetwork Is Nothing Then Return "This action is not yet fully configured."
        Else
            ' A raw home ID that is Nothing or not exactly 4 elements long never reaches the
            ' network lookup.
            Return "This action is not yet fully configured."
        End If

        ' Every case starts with no errors. Only the location, protection, suspend-polling and
        ' scene cases set this flag.
        bError = False

        sLoc = ""
        sLoc2 = ""

        Try
            ' Falls back to "Room" and "Floor" when the settings are absent. The values are
            ' trimmed, so a label padded with spaces prints without them.
            sLoc = hs.GetINISetting("Display", "gLocLabel", "Room", "").Trim
            sLoc2 = hs.GetINISetting("Display", "gLocLabel2", "Floor", "").Trim

            ' A sub-type that is not a defined enum value skips the whole Select. The method then
            ' returns only the "sub-type must be chosen" message.
            If [Enum].IsDefined(GetType(ZW_ConstantsEnums.ZWave_EventAction_Type), theAction.ZA_subtype) = True Then 'check for a valid event sub type.

                Dim bDeviceValid As Boolean = False
                Dim bSceneControl As Boolean = False

                ' A reference of zero or less is never looked up. bDeviceValid stays False, so the
                ' device-based cases show their "must be chosen first" message.
                If theAction.ZA_ref > 0 Then
                    ' An exception during the lookup is treated like a device that was not found.
                    Try : theDevice = DM.Device_Get(theAction.ZA_ref) : Catch : theDevice = Nothing : End Try
                    If theDevice IsNot Nothing Then bDeviceValid = True
                End If

                ' An error-styled font element is opened and closed right away with no text
                ' between, and it comes before every sub-type's output.
                StringBuilder.Append(HTML_Font("", "", "event_Txt_Error") & "</font>")

                Select Case theAction.ZA_subtype

                    Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Send_Infrared

                        StringBuilder.Append("Device ")
                        ' Takes the name from hs.DeviceName on the stored reference rather than
                        ' from the resolved device, so this wording does not depend on
                        ' bDeviceValid.
                        StringBuilder.Append("<b>" & HTML_Font("", "", "event_Txt_Selection") & hs.DeviceName(theAction.ZA_ref) & "</font></b>")

                        StringBuilder.Append(" will send ")
                        StringBuilder.Append("<b>" & HTML_Font("", "", "event_Txt_Selection"))

                        ' ZA_Level carries the key event for infrared: 0 down, 1 up, 2 keep-alive,
                        ' and 170 both down and up. For example, a level of 5 shows "(An
                        ' Unknown/Error Key)".
                        Select Case theAction.ZA_Level
                            Case 0
                                StringBuilder.Append("Key Down")
                            Case 1
                                StringBuilder.Append("Key Up")
                            Case 2
                                StringBuilder.Append("Key Keep-Alive")
                            Case 170
                                StringBuilder.Append("Key Down and Key Up")
                            Case Else
                                StringBuilder.Append("(An Unknown/Error Key)")
                        End Select

                        StringBuilder.Append("</font></b>")

                        StringBuilder.Append(" for command ")

                        Dim theSimpleCommand As clsSimpleAVCommandRec = Nothing

                        Try
                            ' ZA_int selects the AV command. Any exception from the lookup gives
                            ' Nothing, which is reported as "(Unsupported Command #n)" using the
                            ' same number.
                            theSimpleCommand = ZWave_Utils.SimpleAVCommands(theAction.ZA_int)
                        Catch
                            theSimpleCommand = Nothing
                        End Try

                        If theSimpleCommand IsNot Nothing Then
                            ' A label that is Nothing or only whitespace shows as "(No Label) #n",
                            ' so the description never has an empty bold span.
                            If theSimpleCommand.Label IsNot Nothing AndAlso String.IsNullOrEmpty(theSimpleCommand.Label.Trim) = False Then
                                StringBuilder.Append("<b>" & HTML_Font("", "", "event_Txt_Selection") & theSimpleCommand.Label & "</font></b>.")
                            Else
                                StringBuilder.Append("<b>" & HTML_Font("", "", "event_Txt_Selection") & "(No Label) #" & theAction.ZA_int.ToString & "</font></b>.")
                            End If
                        Else
                            StringBuilder.Append("<b>" & HTML_Font("", "", "event_Txt_Selection") & "(Unsupported Command #" & theAction.ZA_int.ToString & ")</font></b>.")
                        End If
                        ' Returning here skips the shared exception handler's append and the final
                        ' return, but it yields the same built string.
                        Return StringBuilder.ToString


                    Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Set_Configuration
                        StringBuilder.Append("Set Configuration Parameter ")
                        StringBuilder.Append("<b>" & HTML_Font("", "", "event_Txt_Selection") & theAction.ZA_Config_Parm.ToString & "</font></b>")
                        StringBuilder.Append(" on device ")
                        StringBuilder.Append("<b>" & HTML_Font("", "", "event_Txt_Selection") & hs.DeviceName(theAction.ZA_ref) & "</font></b>")
                        StringBuilder.Append(" to value ")
                        StringBuilder.Append("<b>" & HTML_Font("", "", "event_Txt_Selection") & theAction.ZA_Config_Value.ToString & "</font></b>")
                        ' A size of 0 is shown as "(Use best size)." Any other value is shown as a
                        ' byte count; for example, size 2 gives "(2 bytes).".
                        If theAction.ZA_Config_Size = 0 Then
                            StringBuilder.Append(" (Use best size).")
                        Else
                            StringBuilder.Append(" (" & theAction.ZA_Config_Size.ToString & " bytes).")
                        End If


                    Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Set_User_Code
                        ' Needs a resolved device because the slot bounds come from
                        ' theDevice.ZWData.User_Codes_Count.
                        If bDeviceValid = False Then
                            StringBuilder.Append(HTML_Font("", "", "event_Txt_Error") & "(A Z-Wave device supporting User Code command class must be chosen first.)</font>")
                        Else
                            ' The slot must be at least 1 and at most User_Codes_Count.
                            ' With a count of 30, slots 1 through 30 are described, while slot 0
                            ' or 31 gets the "location must be chosen" message. Remove user code
                            ' below uses the same bounds.
                            If theDevice.ZWData.User_Codes_Count > 0 AndAlso _
                                theAction.ZA_int > 0 AndAlso _
                                theAction.ZA_int <= theDevice.ZWData.User_Codes_Count Then
                                'We have more checks to make.... 

                                Dim sUserCode As String = ""
                                Try
                                    ' ByCodeDupe points at the same array as ByCode, because
                                    ' assigning an array copies only the reference. A Nothing
                                    ' array makes ASCII.GetString throw, and the Catch turns that
                                    ' into an empty code.
                                    Dim ByCode() As Byte = Nothing
                                    ByCode = theAction.ZA_UserCode
                                    Dim ByCodeDupe() As Byte = Nothing
                                    ByCodeDupe = ByCode
                                    sUserCode = System.Text.Encoding.ASCII.GetString(ByCodeDupe)
                                Catch
                                    sUserCode = ""
                                End Try

                                ' Codes of 4 or more characters are accepted. "1234" is described
                                ' as a 4 digit code, while "123" or an empty code gets the
                                ' invalid-value message. Only the length is shown, never the code
                                ' itself.
                                If sUserCode IsNot Nothing AndAlso sUserCode.Length > 3 Then
                                    'Setting a user Code (Short or long length...)
                                    StringBuilder.Append("Set user code ")
                                    StringBuilder.Append("<b>" & HTML_Font("", "", "event_Txt_Selection") & theAction.ZA_int.ToString & "</font></b>")
                                    StringBuilder.Append(" on device ")
                                    StringBuilder.Append("<b>" & HTML_Font("", "", "event_Txt_Selection") & hs.DeviceName(theAction.ZA_ref) & "</font></b>")
                                    StringBuilder.Append(" to the ")
                                    StringBuilder.Append("<b>" & HTML_Font("", "", "event_Txt_Selection") & sUserCode.Length.ToString & "</font></b>")
                                    StringBuilder.Append(" digit code provided.")
                                Else
                                    StringBuilder.Append(HTML_Font("", "", "event_Txt_Error") & "(The user code value is not set or an invalid value was entered and cannot be used.)</font>")
                                End If

                            Else
                                StringBuilder.Append(HTML_Font("", "", "event_Txt_Error") & "(The user code location must be chosen first.)</font>")
                            End If

                        End If

                    Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Remove_User_Code
                        If bDeviceValid = False Then
                            StringBuilder.Append(HTML_Font("", "", "event_Txt_Error") & "(A Z-Wave device supporting User Code command class must be chosen first.)</font>")
                        Else
                            ' Uses the same slot bounds as setting a code. With a count of 8,
                            ' slots 1 through 8 are described and slot 0 or 9 asks for a location.
                            If theDevice.ZWData.User_Codes_Count > 0 AndAlso _
                                theAction.ZA_int > 0 AndAlso _
                                theAction.ZA_int <= theDevice.ZWData.User_Codes_Count Then
                                StringBuilder.Append("Remove user code ")
                                StringBuilder.Append("<b>" & HTML_Font("", "", "event_Txt_Selection") & theAction.ZA_int.ToString & "</font></b>")
                                StringBuilder.Append(" on device ")
                                StringBuilder.Append("<b>" & HTML_Font("", "", "event_Txt_Selection") & hs.DeviceName(theAction.ZA_ref) & "</font></b>")
                            Else
                                StringBuilder.Append(HTML_Font("", "", "event_Txt_Error") & "(The user code location must be chosen first.)</font>")
                            End If
                        End If


                    ' Both location checks run even if the first fails, so two empty selections
                    ' produce two error messages side by side.
                    Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_All_On, ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_All_Off

                        If String.IsNullOrEmpty(theAction.Location1.Trim) Then
                            StringBuilder.Append(HTML_Font("", "", "event_Txt_Error") & "(" & sLoc & " must be selected or set to 'All')</font>")
                            bError = True
                        End If
                        If String.IsNullOrEmpty(theAction.Location2.Trim) Then
                            StringBuilder.Append(HTML_Font("", "", "event_Txt_Error") & "(" & sLoc2 & " must be selected or set to 'All')</font>")
                            bError = True
                        End If

                        If bError = False Then

                            ' The two sub-types share the validation and differ only in this verb.
                            If theAction.ZA_subtype = ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_All_On Then
                                StringBuilder.Append("Turn ON all Z-Wave devices in ")
                            Else
                                StringBuilder.Append("Turn OFF all Z-Wave devices in ")
                            End If

                            ' With labels "Room" and "Floor" and the selections "Kitchen" and
                            ' "All", this yields "Room=Kitchen, and Floor=All" after the verb,
                            ' with each value in a selection font.
                            StringBuilder.Append(sLoc & "=" & HTML_Font("", "", "event_Txt_Selection") & theAction.Location1 & "</font>, and ")
                            StringBuilder.Append(sLoc2 & "=" & HTML_Font("", "", "event_Txt_Selection") & theAction.Location2 & "</font>")
                        End If

                    Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_LED_Off, ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_LED_On

                        If bDeviceValid = False Then
                            StringBuilder.Append(HTML_Font("", "", "event_Txt_Error") & "(A Z-Wave device must be chosen first.)</font>")
                        Else
                            'First...set the Verb based on the action subtype.
                            If theAction.ZA_subtype = ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_LED_On Then

                                ' Uses Util.DeviceName on the resolved device's dvRef, unlike the
                                ' cases above, which pass ZA_ref to hs.DeviceName.
                                StringBuilder.Append("Set the indicator for " & HTML_Font("", "", "event_Txt_Selection") & Util.DeviceName(theDevice.dvRef) & "</font>")

                                ' A positive ZA_int names a single button. Zero adds "All Buttons"
                                ' only when the device is not a scene controller button. A
                                ' negative value adds nothing.
                                If theAction.ZA_int > 0 Then
                                    StringBuilder.Append(" Button " & HTML_Font("", "", "event_Txt_Selection") & theAction.ZA_int.ToString & "</font>")
                                ElseIf theAction.ZA_int = 0 And bSceneControl = False And clsZwave.IsSceneControllerButton(theDevice) = False Then
                                    'Only applicable for devices that support multiple buttons.
                                    StringBuilder.Append(" All Buttons")
                                End If

                                If bSceneControl = True Then
                                    ' Levels 1 through 98 print as percentages, and 99 or 255
                                    ' print as "Full On". Any other level, such as 0 or 100,
                                    ' prints the "not set" error.
                                    Select Case theAction.ZA_Level
                                        Case 1 To 98
                                            StringBuilder.Append(" to " & HTML_Font("", "", "event_Txt_Selection") & theAction.ZA_Level.ToString & "%</font>")
                                        Case 99, 255
                                            StringBuilder.Append(" to " & HTML_Font("", "", "event_Txt_Selection") & "Full On</font>")
                                        Case Else
                                            StringBuilder.Append(" to " & HTML_Font("", "", "event_Txt_Error") & "(Indicator Level Not Set)</font>")
                                    End Select
                                Else
                                    'Standard device....set state is simply "ON"
                                    StringBuilder.Append(" to " & HTML_Font("", "", "event_Txt_Selection") & "ON</font>")
                                End If

                            Else

                                ' The OFF wording has three forms: a specific button, all buttons
                                ' on a device that is not a scene controller button, or just the
                                ' device.
                                If theAction.ZA_int > 0 Then
                                    StringBuilder.Append("Turn OFF the indicator on " & HTML_Font("", "", "event_Txt_Selection") & Util.DeviceName(theDevice.dvRef) & "</font>")
                                    StringBuilder.Append(" Button " & HTML_Font("", "", "event_Txt_Selection") & theAction.ZA_int.ToString & "</font>")
                                ElseIf theAction.ZA_int = 0 And bSceneControl = False And clsZwave.IsSceneControllerButton(theDevice) = False Then
                                    'Only applicable for devices that support multiple buttons.
                                    StringBuilder.Append("Turn OFF the indicator on " & HTML_Font("", "", "event_Txt_Selection") & "All Buttons</font>")
                                    StringBuilder.Append(" for device " & HTML_Font("", "", "event_Txt_Selection") & Util.DeviceName(theDevice.dvRef) & "</font>")
                                Else
                                    StringBuilder.Append("Turn OFF the indicator on " & HTML_Font("", "", "event_Txt_Selection") & Util.DeviceName(theDevice.dvRef) & "</font>")
                                End If
                            End If

                        End If

                    Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Panic_Mode_On, ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Panic_Mode_Off

                        ' Panic mode uses the same two location checks and the same output layout
                        ' as All On and All Off, with a different verb.
                        If String.IsNullOrEmpty(theAction.Location1.Trim) Then
                            StringBuilder.Append(HTML_Font("", "", "event_Txt_Error") & "(" & sLoc & " must be selected or set to 'All')</font>")
                            bError = True
                        End If
                        If String.IsNullOrEmpty(theAction.Location2.Trim) Then
                            StringBuilder.Append(HTML_Font("", "", "event_Txt_Error") & "(" & sLoc2 & " must be selected or set to 'All')</font>")
                            bError = True
                        End If

                        If bError = False Then

                            If theAction.ZA_subtype = ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Panic_Mode_On Then
                                StringBuilder.Append("Enable Cooper-Wiring Panic Mode on all Z-Wave devices in ")
                            Else
                                StringBuilder.Append("Disable Cooper-Wiring Panic Mode on all Z-Wave devices in ")
                            End If

                            StringBuilder.Append(sLoc & "=" & HTML_Font("", "", "event_Txt_Selection") & theAction.Location1 & "</font>, and ")
                            StringBuilder.Append(sLoc2 & "=" & HTML_Font("", "", "event_Txt_Selection") & theAction.Location2 & "</font>")
                        End If

                    Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_PollNode
                        If bDeviceValid = False Then
                            StringBuilder.Append(HTML_Font("", "", "event_Txt_Error") & "(A Z-Wave device must be chosen first.)</font>")
                        Else

                            ' A parent device is described as polling its children, and any other
                            ' device as polling itself.
                            If theDevice.PARENT = True Then
                                StringBuilder.Append("Poll all of the child devices of " & HTML_Font("", "", "event_Txt_Selection") & Util.DeviceName(theDevice.dvRef) & "</font> for status.")
                            Else
                                StringBuilder.Append("Poll " & HTML_Font("", "", "event_Txt_Selection") & Util.DeviceName(theDevice.dvRef) & "</font> for status.")
                            End If
                        End If

                    Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Resume_Polling
                        ' Needs no device; the network resolved from the home ID is named through
                        ' DM.GetFriendly.
                        StringBuilder.Append("Resume Automatic Polling on " & HTML_Font("", "", "event_Txt_Selection") & DM.GetFriendly(theHomeNetwork.HomeID) & "</font>")

                    Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Suspend_Polling

                        'Need to check that the user has set the option....
                        If theAction.mvarSuspendPollClearSet = False Then
                            StringBuilder.Append(HTML_Font("", "", "event_Txt_Error") & "(The option to clear the poll queue must be set or unset.)</font>")
                            bError = True
                        Else
                            StringBuilder.Append("Suspend Automatic Polling on " & HTML_Font("", "", "event_Txt_Selection") & DM.GetFriendly(theHomeNetwork.HomeID) & "</font>")
                            If theAction.ZA_SuspendPollClear = True Then
                                StringBuilder.Append(" after " & HTML_Font("", "", "event_Txt_Selection") & "removing</font> the poll queue of any devices already queued.")
                            Else
                                StringBuilder.Append(" after processing devices already queued.")
                            End If
                        End If

                    Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Protection
                        If String.IsNullOrEmpty(theAction.Location1.Trim) Then
                            StringBuilder.Append(HTML_Font("", "", "event_Txt_Error") & "(" & sLoc & " must be selected or set to 'All')</font>")
                            bError = True
                        End If
                        If String.IsNullOrEmpty(theAction.Location2.Trim) Then
                            StringBuilder.Append(HTML_Font("", "", "event_Txt_Error") & "(" & sLoc2 & " must be selected or set to 'All')</font>")
                            bError = True
                        End If

                        ' Protection modes 1 to 3 are valid. This check runs alongside the
                        ' location checks, so an empty second location plus a mode of 0 appends
                        ' two errors.
                        If theAction.ZA_int < 1 Or theAction.ZA_int > 3 Then
                            StringBuilder.Append(HTML_Font("", "", "event_Txt_Error") & "(The Protection Mode must be set.)</font>")
                            bError = True
                        End If


                        If bError = False Then

                            StringBuilder.Append("Set the Protection Mode to ")
                            StringBuilder.Append(HTML_Font("", "", "event_Txt_Selection"))

                            ' Every value reaching this Select is 1, 2 or 3 because of the range
                            ' check above, so each one appends a mode name.
                            Select Case theAction.ZA_int
                                Case 1 : StringBuilder.Append("OFF")
                                Case 2 : StringBuilder.Append("Sequence")
                                Case 3 : StringBuilder.Append("Prevent Local Operation")
                            End Select

                            StringBuilder.Append("</font>")

                            StringBuilder.Append(" for all compatible devices in ")

                            StringBuilder.Append(sLoc & "=" & HTML_Font("", "", "event_Txt_Selection") & theAction.Location1 & "</font>, and ")
                            StringBuilder.Append(sLoc2 & "=" & HTML_Font("", "", "event_Txt_Selection") & theAction.Location2 & "</font>")
                        End If


                    Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Reset_Meter
                        If bDeviceValid = False Then
                            StringBuilder.Append(HTML_Font("", "", "event_Txt_Error") & "(A Z-Wave device must be chosen first.)</font>")
                        Else
                            StringBuilder.Append("Reset the Accumulated Meter Values on " & HTML_Font("", "", "event_Txt_Selection") & Util.DeviceName(theDevice.dvRef) & "</font>")
                        End If

                    Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Set_Meter_Rate
                        If bDeviceValid = False Then
                            StringBuilder.Append(HTML_Font("", "", "event_Txt_Error") & "(A Z-Wave device must be chosen first.)</font>")
                        Else
                            ' The rate prints with the default ToString of ZA_Meter_Rate, followed
                            ' by the fixed "/KWh" text.
                            StringBuilder.Append("Set the meter rate for " & HTML_Font("", "", "event_Txt_Selection") & Util.DeviceName(theDevice.dvRef) & "</font> to " & HTML_Font("", "", "event_Txt_Selection") & theAction.ZA_Meter_Rate.ToString & "</font>/KWh")
                        End If

                    Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Scene_On, ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Scene_Off

                        'Need to resolve the scene name selected, or return an error/unconfigured response.

                        If bError = False And (theAction.ZA_int < 1 Or theAction.ZA_int > 255) Then
                            ' Scene IDs 1 through 255 are accepted; 0 or 256 stops the scene
                            ' lookup below.
                            StringBuilder.Append(HTML_Font("", "", "event_Txt_Error") & "(A valid Z-Wave Scene ID must be selected.)</font>")
                            bError = True
                        End If

                        Dim theScene As HSPI.MEEAScenes = Nothing

                        If bError = False AndAlso theHomeNetwork.colMD Is Nothing Then
                            ' The first argument is not used by this check. The call is made only
                            ' to rebuild theHomeNetwork.colMD when it is Nothing, and the check
                            ' below tests it again afterward.
                            SceneList("Garbage", theHomeNetwork, theAction) 'Regenerates the collection if it is null.
                        End If

                        ' Normalizes the deserialized copy so ZA_string is empty rather than
                        ' Nothing.
                        If theAction.ZA_string Is Nothing Then theAction.ZA_string = ""

                        If bError = False AndAlso theHomeNetwork.colMD Is Nothing Then
                            ' The "-A" suffix marks a missing scene collection even after the
                            ' rebuild attempt. The "-B" suffix below marks a collection that holds
                            ' no matching scene ID.
                            StringBuilder.Append(HTML_Font("", "", "event_Txt_Error") & "(Z-Wave Scene settings could not be determined.)-A</font>")
                            bError = True
                        End If

                        If bError = False Then
                            Dim bFound As Boolean = False
                            ' A linear scan where the first match wins and Nothing entries are
                            ' skipped. When no entry matches, theScene is left holding the last
                            ' entry scanned, which is why bFound, not theScene, decides the error.
                            For i As Integer = 0 To theHomeNetwork.colMD.Count - 1
                                theScene = theHomeNetwork.colMD.GetByIndex(i)
                                If theScene Is Nothing Then
                                    Continue For
                                End If
                                If theScene.SceneID = theAction.ZA_int Then
                                    bFound = True
                                    Exit For
                                End If
                            Next
                            If bFound = False Then
                                StringBuilder.Append(HTML_Font("", "", "event_Txt_Error") & "(Z-Wave Scene settings could not be determined.)-B</font>")
                                bError = True
                            End If


                            If bError = False AndAlso theScene IsNot Nothing Then

                                If theAction.ZA_subtype = ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Scene_On Then
                                    StringBuilder.Append("ENABLE Scene ")
                                Else
                                    StringBuilder.Append("DISABLE Scene ")
                                End If

                                ' The Manual type prints the scene's DeviceName, while the Aspire,
                                ' SavedHSDevice and Standalone types print dvScene. A SceneType
                                ' not listed here leaves only the ENABLE or DISABLE verb.
                                Select Case theScene.SceneType
                                    Case ZW_ConstantsEnums.ZWave_Scene_Type.NotAScene 'Not a Scene
                                        StringBuilder.Append(HTML_Font("", "", "event_Txt_Error"))
                                        StringBuilder.Append("Unknown (" & theScene.SceneID.ToString & ") ")
                                        StringBuilder.Append("</font>" & vbCrLf)
                                    Case ZW_ConstantsEnums.ZWave_Scene_Type.Aspire 'Aspire Z-Wave Device Scene class
                                        StringBuilder.Append(HTML_Font("", "", "event_Txt_Selection"))
                                        StringBuilder.Append("Aspire (" & theScene.SceneID.ToString & ")</font>")
                                        StringBuilder.Append(" scene " & HTML_Font("", "", "event_Txt_Selection") & theScene.dvScene)
                                        StringBuilder.Append("</font>" & vbCrLf)
                                    Case ZW_ConstantsEnums.ZWave_Scene_Type.Manual 'Manual setup Z-Wave device scene
                                        StringBuilder.Append(HTML_Font("", "", "event_Txt_Selection"))
                                        StringBuilder.Append("Manual (" & theScene.SceneID.ToString & ")</font>")
                                        StringBuilder.Append(" on device " & HTML_Font("", "", "event_Txt_Selection") & theScene.DeviceName)
                                        StringBuilder.Append("</font>" & vbCrLf)
                                    Case ZW_ConstantsEnums.ZWave_Scene_Type.SavedHSDevice  'Linked with HomeSeer device as scene controls
                                        StringBuilder.Append(HTML_Font("", "", "event_Txt_Selection"))
                                        StringBuilder.Append("Controller (" & theScene.SceneID.ToString & ")</font>")
                                        StringBuilder.Append(" scene " & HTML_Font("", "", "event_Txt_Selection") & theScene.dvScene)
                                        StringBuilder.Append("</font>" & vbCrLf)
                                    Case ZW_ConstantsEnums.ZWave_Scene_Type.Standalone
                                        StringBuilder.Append(HTML_Font("", "", "event_Txt_Selection"))
                                        StringBuilder.Append("Named (" & theScene.SceneID.ToString & ")</font>")
                                        StringBuilder.Append(" scene " & HTML_Font("", "", "event_Txt_Selection") & theScene.dvScene)
                                        StringBuilder.Append("</font>" & vbCrLf)
                                End Select

                            End If 'something not configured properly...

                        End If

                End Select

            Else
                'we don't yet know what action this is, so set the error return string (same string action select uses)
                StringBuilder.Append(HTML_Font("", "", "event_Txt_Error"))
                StringBuilder.Append("(A Z-Wave Action sub-type must be chosen.)</font>")
            End If
        Catch ex As Exception
            ' The exception text is both logged and appended, so the returned HTML can hold a
            ' partial description followed by the exception message.
            Util.LogError("Exception in Z-Wave Action/Format UI: " & ex.Message, Nothing, "")
            StringBuilder.Append("Exception in Z-Wave Action/Format UI: " & ex.Message)
        End Try
        ' Every path that does not return early ends here, including the unknown sub-type and the
        ' exception paths.
        Return StringBuilder.ToString 'return the display HTML as string to the caller
    End Function

    ''' <summary>
    ''' Ignores ActionNumber and returns the same name for every action number.
    ''' </summary>
    Public ReadOnly Property ActionName(ByVal ActionNumber As Integer) As String Implements HomeSeerAPI.IPlugInAPI.ActionName
        Get
            Return "Z-Wave Actions"
        End Get
    End Property

End Class

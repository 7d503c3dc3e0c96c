' Builds the HTML for two Z-Wave device settings panels, door-lock user codes and meter pulse
' scale, and handles form posts for the user-code panel. The page builder reads the shared field
' user_code_current to decide which lock slot to query and show; the post handler sets that field
' from the drop-down and sends add or remove commands for the slot named in the button key. Both
' sides convert between typed text and the lock's code bytes: a digit-value encoding for the first
' lock version of manufacturer &H3B, and ASCII otherwise. Post errors are logged and appended to
' gLastConfigError, while the page builder renders error rows or an error block instead. The meter
' pulse panel only renders a form with scale, divisor and a hidden device reference.
Imports System.Text
Imports HomeSeerAPI
Imports Scheduler
Imports Scheduler.clsJQuery
Imports System.IO
Imports System.Web
Imports System.Web.HttpUtility
Imports System.Resources

Imports Zensys.ZWave
Imports Zensys.ZWave.Xml.Application
Imports Microsoft.VisualBasic
Imports HSZWLib.Debug_Observer
Imports ZWave_Company

Partial Public Class WebCode_Settings
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder

#Region "Web Link Path Vars"




#End Region

#Region "Z-Wave User Codes"

    'Creates the contents of the page that allow control of Z-Wave User Codes for door locks.
    Private Function ZWave_User_Codes(ByRef zd As clsZWaveDevice, ByRef zNet As clsZWNetwork_V3dot0, PageName As String) As String
        ' All rows collect here; on any exception the builder is replaced in the Catch, so a
        ' half-built table is never returned.
        Dim stb As New StringBuilder

        Try

            ' With no device, only a resource message is returned and no table rows are built.
            If zd Is Nothing Then
                stb.Append("<b>" & RM.GS("user_code_page") & "</b>")
            Else

                'Is the parent class supported?
                If (zd.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.USER_CODE) = False) Then
                    ' Slot controls need the root node to report the USER_CODE class; otherwise
                    ' one bold message is the whole output.
                    stb.Append("<b>" & RM.GS("user_code_page2") & Util.DeviceName(zd) & RM.GS("parent_not_supp") & "</b>")

                Else 'if command class is supported then

                    'configure table
                    stb.Append(Web_UI_Util.HTML_StartRow() & vbCrLf)
                    ' Full-width rows span 8 columns, which matches the code row below, whose
                    ' cells span 2+3+1+1+1 = 8.
                    stb.Append(Web_UI_Util.HTML_StartCell("tableheader", 8) & vbCrLf)
                    stb.Append("<b>" & vbCrLf)
                    stb.Append("User Codes and Status" & vbCrLf)
                    stb.Append("</b>" & vbCrLf)
                    stb.Append("</td>" & vbCrLf)
                    stb.Append("</tr>" & vbCrLf & vbCrLf)

                    stb.Append(Web_UI_Util.HTML_StartRow() & vbCrLf)
                    stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 8) & vbCrLf)
                    stb.Append("<hr>" & vbCrLf)
                    stb.Append("<br>" & vbCrLf & vbCrLf)

                    stb.Append(Web_UI_Util.HTML_StartFont("#000080") & vbCrLf)

                    stb.Append(RM.GS("config_codes"))

                    stb.Append("<br>" & vbCrLf & RM.GS("change_code") & "<br>" & vbCrLf)

                    stb.Append(RM.GS("config_codes2"))

                    stb.Append("</font>" & vbCrLf)
                    stb.Append("<br>" & vbCrLf & vbCrLf)

                    stb.Append("<hr>" & vbCrLf)
                    stb.Append("</td>" & vbCrLf)
                    stb.Append("</tr>" & vbCrLf & vbCrLf)

                    'Get available user codes
                    Dim num_codes As Integer = 0

                    ' Status taken from byte 3 of the device reply; it picks which control appears
                    ' in the code cell.
                    Dim user_code_id_status As ZW_ConstantsEnums.USER_CODE_SET_USER_ID_STATUS

                    Dim user_code_str As String = ""
                    Dim user_code_value() As Byte
                    Dim user_code_data() As Byte

                    Dim stmp As String = ""
                    Dim selected_code As Byte = 0
                    Dim col As Integer
                    Dim x As Integer

                    col = 0

                    ' user_code_current is set by Handle_ZWave_User_Code_Post from the drop-down;
                    ' 0 means no slot has been chosen yet.
                    selected_code = user_code_current

                    If gDebugLog Then LogDebug("Current user code being displayed is: " & selected_code.ToString)


                    ' A stored count of 0 means the lock has not been asked yet, so the device is
                    ' queried; only a positive answer is cached, so later renders skip the query.
                    If zd.ZWData.User_Codes_Count = 0 Then
                        num_codes = zd.API.App.USER_CODE_USERS_NUMBER_GET_Real(zd)

                        If num_codes > 0 Then
                            zd.ZWData.User_Codes_Count = num_codes
                            Try
                                ' A failed database save is ignored: the count stays cached on the
                                ' device object and the page still renders.
                                DoDBConfigItem(DBDoWhat.SaveZWDevice, zd, zd.dvRef)
                            Catch ex4 As Exception
                                'do nothing
                            End Try

                        End If

                    Else
                        num_codes = zd.ZWData.User_Codes_Count
                    End If


                    'First, add a drop-down menu to let the user select a code
                    Dim p As clsJQuery.jqDropList = Nothing
                    Dim b As clsJQuery.jqButton = Nothing

                    ' If the count is still 0 (the query returned nothing usable), the red
                    ' number_codes message replaces the picker.
                    If num_codes > 0 Then

                        p = New clsJQuery.jqDropList("user_code_current", PageName, True)
                        ' The blank first entry lets the list show no slot; slots are numbered
                        ' from 1 to num_codes, and the one equal to selected_code is marked
                        ' selected.
                        p.AddItem(" ", " ", True)

                        For x = 1 To num_codes
                            p.AddItem(x.ToString(), x.ToString(), Util.IIf(selected_code = x, True, False))
                        Next

                        stb.Append(Web_UI_Util.HTML_StartRow())
                        stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
                        stb.Append(RM.GS("choose_code"))
                        stb.Append(p.Build)
                        stb.Append("</td>")
                        stb.Append("</tr>" & vbCrLf)

                        'Second, display the text field associated with the code only if a code has been selected
                        If selected_code > 0 Then

                            'Get the user code
                            user_code_value = zd.API.App.USER_CODE_USER_CODE_GET(zd, selected_code)

                            ' Every failed read (no reply, the text "ERROR", or a header mismatch)
                            ' jumps to skip_uc, which shows the error_retrieve row in place of the
                            ' code row.
                            If (user_code_value Is Nothing) Then GoTo skip_uc

                            ' A reply counts as failed when it is exactly the five bytes that
                            ' spell "ERROR".
                            If user_code_value.Length = 5 And System.Text.Encoding.Default.GetString(user_code_value, 0, user_code_value.Length) = "ERROR" Then GoTo skip_uc

                            'ID value requested
                            If Not (user_code_value(0) = &H63 And user_code_value(1) = 3 And user_code_value(2) = selected_code) Then GoTo skip_uc

                            ' The reply passed the check that it starts with &H63, 3 and the
                            ' requested slot; byte 3 is the slot status and the code bytes begin
                            ' at index 4.
                            user_code_id_status = CType(Convert.ToInt32(user_code_value(3)), ZW_ConstantsEnums.USER_CODE_SET_USER_ID_STATUS)

                            Try

                                ' ReDim takes an upper bound, so Length - 5 yields Length - 4
                                ' elements, everything after the 4-byte header. An 8-byte reply
                                ' gives 4 code bytes copied from indices 4 to 7.
                                ReDim user_code_data(user_code_value.Length - 5)
                                Array.Copy(user_code_value, 4, user_code_data, 0, user_code_data.Length)

                                ' Manufacturer &H3B is decoded by lock version; every other
                                ' manufacturer is read as ASCII text.
                                If zd.ZWRoot.Manufacturer_ID = &H3B Then 'This is the code for Schlage
                                    If zNet.gZWave.Schlage_Lock(zd) = ZW_ConstantsEnums.Schlage_Lock_Enum.Version1 Then
                                        user_code_str = ""
                                        For x = 0 To 3
                                            ' Version 1 stores each digit as its value, so adding
                                            ' 48 turns 0–9 into "0"–"9"; byte 5 becomes "5".
                                            ' Exactly four bytes are read, and fewer raise an
                                            ' exception that the Catch turns into "ERROR".
                                            user_code_str = user_code_str & Chr(user_code_data(x) + 48)

                                        Next


                                    Else 'Verion 2
                                        ' Version 2 is ASCII; after trimming, any Chr(1) bytes are
                                        ' removed from the text.
                                        user_code_str = System.Text.Encoding.ASCII.GetString(user_code_data, 0, user_code_data.Length).Trim

                                        user_code_str = user_code_str.Replace(Chr(1), "")

                                    End If
                                Else

                                    user_code_str = System.Text.Encoding.ASCII.GetString(user_code_data, 0, user_code_data.Length).Trim
                                    ' Trim removes only whitespace, so Chr(0) padding in the reply
                                    ' must be stripped separately.
                                    user_code_str = user_code_str.Replace(Chr(0), "")
                                End If

                            Catch ex As Exception
                                ' A decode failure still renders the row; if the slot is Occupied,
                                ' "ERROR" is masked as five Xs.
                                user_code_str = "ERROR"
                            End Try

                            stb.Append(Web_UI_Util.HTML_StartRow() & vbCrLf)
                            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 2))

                            stmp = selected_code.ToString
                            ' PadLeft takes only a single character, so the number is padded with
                            ' X and each X is then swapped for &nbsp;. This keeps slot numbers up
                            ' to 255 aligned: 7 becomes "&nbsp;&nbsp;7".
                            stmp = stmp.PadLeft(3, "X")
                            stmp = stmp.Replace("X", "&nbsp;")

                            stb.Append("User Code " & stmp & vbCrLf)
                            stb.Append("</td>")

                            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))

                            ' Each known status gets its own cell content; any other value shows
                            ' "(Error)".
                            Select Case user_code_id_status
                                Case ZW_ConstantsEnums.USER_CODE_SET_USER_ID_STATUS.Available_not_set

                                    ' Only an empty slot offers an input, and its name "user_code"
                                    ' is the key the post handler reads as the new code.
                                    Dim txtb_usercode As New clsJQuery.jqTextBox("user_code", "text", "", PageName, 8, False)
                                    stb.Append(txtb_usercode.Build)
                                Case ZW_ConstantsEnums.USER_CODE_SET_USER_ID_STATUS.Occupied
                                    Dim stmpb As String = ""
                                    ' An occupied slot never shows its code, only one X per
                                    ' decoded character: "1234" becomes "XXXX".
                                    For x = 1 To user_code_str.Length
                                        stmpb = stmpb & "X"

                                    Next
                                    stb.Append(stmpb & vbCrLf)
                                Case ZW_ConstantsEnums.USER_CODE_SET_USER_ID_STATUS.Reserved_by_administrator
                                    stb.Append("(Reserved)")

                                Case ZW_ConstantsEnums.USER_CODE_SET_USER_ID_STATUS.Status_not_available
                                    stb.Append("(Unknown Status)")

                                Case Else
                                    stb.Append("(Error)")

                            End Select
                            stb.Append("</td>")

                            'Render the Add and Remove buttons
                            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
                            ' The slot number is embedded in the button name; the post handler
                            ' reads it back with Mid after the 14-character prefix
                            ' "user_code_add_".
                            b = New clsJQuery.jqButton("user_code_add_" & selected_code.ToString, "Add", PageName, True)
                            stb.Append(b.Build)
                            stb.Append("</td>")

                            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
                            ' Same scheme for removal, with the 17-character prefix
                            ' "user_code_remove_".
                            b = New clsJQuery.jqButton("user_code_remove_" & selected_code.ToString, "Remove", PageName, True)
                            stb.Append(b.Build)
                            stb.Append("</td>")

                            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))

                            stb.Append("&nbsp;" & vbCrLf)

                            stb.Append("</td>")
                            stb.Append("</tr>" & vbCrLf & vbCrLf)
                            col = col Xor 1

                        End If

                        ' Reached after a code row is drawn and also when no slot is selected
                        ' (selected_code 0), so the error row is skipped in both cases.
                        GoTo show_done

skip_uc:
                        stb.Append(Web_UI_Util.HTML_StartRow())
                        stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
                        stb.Append(RM.GS("error_retrieve"))
                        stb.Append("</td>")
                        stb.Append("</tr>" & vbCrLf)

show_done:
                    Else

                        stb.Append(Web_UI_Util.HTML_StartFont("#FF0000") & vbCrLf)

                        stb.Append(RM.GS("number_codes") & vbCrLf)
                        stb.Append("</font>" & vbCrLf)
                        stb.Append("<br>" & vbCrLf & vbCrLf)

                        stb.Append("<br>" & vbCrLf & vbCrLf)

                    End If

                    stb.Append("<br>" & vbCrLf & "<br>" & vbCrLf & vbCrLf)

                End If

            End If


            Return stb.ToString

        Catch ex As Exception
            ' The exception is logged, and the earlier partial output is discarded in favour of a
            ' red error block.
            LogError("Exception in Z-Wave User Codes settings page: " & ex.Message)
            stb = New StringBuilder
            stb.Append("<br>" & vbCrLf & Web_UI_Util.HTML_StartFont("#FF0000") & "<b>")
            stb.Append("ERROR in Z-Wave User Codes Settings Page")
            stb.Append("</b><br>" & vbCrLf)
            stb.Append("Exception=" & ex.Message)
            stb.Append("</font><br>" & vbCrLf & "<br>" & vbCrLf)
            Return stb.ToString

        End Try

    End Function

    ''' <summary>
    ''' This function will take a collection of NameValuePairs provided by Homeseer, and extracts the information necessary for handling
    ''' the user code settings pages.
    ''' </summary>
    ''' <param name="parts">The collection of NameValuePairs.</param>
    Private Sub Handle_ZWave_User_Code_Post(ByRef parts As System.Collections.Specialized.NameValueCollection)

        Dim partIndex As Integer
        ' Target slot. It stays 0 unless an add or remove key parses, and 0 stops the handler
        ' before any command is sent.
        Dim i As Byte

        ' -1 marks that no device reference was posted; only values above 0 are looked up.
        Dim dvRef As Integer = -1

        Dim zd As clsZWaveDevice = Nothing
        Dim zNet As clsZWNetwork_V3dot0

        Dim user_code_add As Boolean = False
        Dim user_code_remove As Boolean = False

        Dim user_code() As Byte = Nothing

        Dim user_code_str As String = ""


        Dim key As String = ""
        Dim data As String = ""

        If parts Is Nothing Then Exit Sub
        If parts.Count < 1 Then Exit Sub

        ' Keys are handled in collection order; if several keys carry a slot number, the last one
        ' parsed sets i.
        For partIndex = 0 To parts.Count - 1
            key = parts.GetKey(partIndex)
            data = parts.Item(key).Trim

            If key Is Nothing Then Continue For
            If String.IsNullOrEmpty(key.Trim) Then Continue For

            ' The device reference key matches "dvref" or "ref" in any case; all other keys are
            ' compared case-sensitively.
            If key.Trim.ToLower = "dvref" Or key.Trim.ToLower = "ref" Then

                dvRef = Convert.ToInt32(data.Trim)

            ElseIf (key.Trim = "user_code") Then
                user_code_str = data


            ElseIf (key.Trim = "user_code_current") Then
                ' An empty picker value ends the whole post here, so user_code_current keeps its
                ' old value and no add or remove in the same post is sent.
                If String.IsNullOrEmpty(data.Trim) Then Exit Sub

                ' Stored in the field that ZWave_User_Codes reads on the next render to choose
                ' which slot to query.
                user_code_current = Convert.ToByte(data)
            ElseIf key.StartsWith("user_code_add_") Then
                Dim user_code_val As String = ""
                ' "user_code_add_" has 14 characters, so Mid from 15 returns the suffix:
                ' "user_code_add_12" gives "12". A suffix that does not fit a Byte, such as "300",
                ' sets i to 0.
                user_code_val = Mid(key, 15)
                Try
                    i = Convert.ToByte(user_code_val.Trim)
                Catch ex As Exception
                    i = 0
                End Try
                user_code_add = True
            ElseIf key.StartsWith("user_code_remove_") Then

                Dim user_code_val As String = ""
                ' "user_code_remove_" has 17 characters, hence position 18.
                user_code_val = Mid(key, 18)
                Try
                    i = Convert.ToByte(user_code_val.Trim)
                Catch ex As Exception
                    i = 0
                End Try
                user_code_remove = True
            End If


        Next

        If dvRef > 0 Then

            Try
                ' A lookup that throws is treated the same as a device that is not found.
                zd = DM.Device_Get(dvRef)
            Catch ex As Exception
                zd = Nothing
            End Try

        End If

        ' Each error below is appended to gLastConfigError as an HTML line, so it is given a
        ' string value before the first append.
        If gLastConfigError Is Nothing Then gLastConfigError = ""

        If zd Is Nothing Then
            LogError("An attempt was made to modify user codes for a Z-Wave device that could not be found.")
            gLastConfigError &= "<br>" & vbCrLf & "Error: An attempt was made to modify user codes for a Z-Wave device that could not be found." & "<br>" & vbCrLf
            Exit Sub
        Else
            'We have the Z-Wave device - get the network
            zNet = Nothing
            Try
                ' The network is found by the device's raw home ID; a lookup that throws is
                ' handled like a missing network.
                zNet = DM.Network_Get(zd.HomeIDRaw)

            Catch ex2 As Exception
                zNet = Nothing

            End Try

        End If

        If zNet Is Nothing Then
            LogError("An attempt was made to modify user codes for a Z-Wave network that could not be found.")
            gLastConfigError &= "<br>" & vbCrLf & "Error: An attempt was made to modify user codes for a Z-Wave network that could not be found." & "<br>" & vbCrLf
            Exit Sub
        End If

        ' For a Byte, Nothing equals 0, so this exits when no valid slot was posted; the page
        ' numbers slots from 1.
        If i = Nothing Then
            'We need a position to modify before we can proceed.

            Exit Sub

        End If

        ' A post naming both actions is rejected rather than choosing one of them.
        If user_code_add And user_code_remove Then
            LogError("Z-Wave User Code Add/Remove internal error.")
            Exit Sub

        End If

        ' The typed code is encoded with rules that mirror the decoding in ZWave_User_Codes: digit
        ' values for version 1 of manufacturer &H3B, ASCII bytes otherwise.
        If Not String.IsNullOrEmpty(user_code_str) Then
            If zd.ZWRoot.Manufacturer_ID = &H3B Then 'This is the code for Schlage
                If zNet.gZWave.Schlage_Lock(zd) = ZW_ConstantsEnums.Schlage_Lock_Enum.Version1 Then

                    ' Version 1 always sends exactly four bytes; positions that are not filled
                    ' keep the 0 that ReDim gives them.
                    ReDim user_code(3)

                    Dim z As Integer
                    Dim x As Integer

                    user_code_str = user_code_str.Trim

                    z = user_code_str.Length - 1

                    ' Only the first four characters are used: "12345" gives {1,2,3,4} and "12"
                    ' gives {1,2,0,0}. Any character other than 1–9, including "0", becomes 0.
                    If z > 3 Then z = 3

                    For x = 0 To z
                        If x + 1 > Len(user_code_str) Then
                            user_code(x) = 0

                        Else
                            Select Case Mid(user_code_str, x + 1, 1)
                                Case "1"
                                    user_code(x) = &H1
                                Case "2"
                                    user_code(x) = &H2
                                Case "3"
                                    user_code(x) = &H3
                                Case "4"
                                    user_code(x) = &H4
                                Case "5"
                                    user_code(x) = &H5
                                Case "6"
                                    user_code(x) = &H6
                                Case "7"
                                    user_code(x) = &H7
                                Case "8"
                                    user_code(x) = &H8
                                Case "9"
                                    user_code(x) = &H9
                                Case Else
                                    user_code(x) = 0
                            End Select


                        End If
                    Next
                Else 'Verion 2
                    ' Plain ASCII encoding: "1234" becomes bytes 49, 50, 51, 52.
                    user_code = System.Text.Encoding.ASCII.GetBytes(user_code_str.Trim)
                End If
            Else
                user_code = System.Text.Encoding.ASCII.GetBytes(user_code_str.Trim)
            End If
        End If

        ' An add needs a non-empty code; a blank text box leaves user_code as Nothing, and that is
        ' reported.
        If user_code_add Then
            If user_code Is Nothing Then
                LogError("Z-Wave User Code Add - User code was not provided.")
                gLastConfigError &= "<br>" & vbCrLf & "Error: Z-Wave User Code Add - User code was not provided." & "<br>" & vbCrLf
                Exit Sub
            End If

            If user_code.Length = 0 Then
                LogError("Z-Wave User Code Add - User code was not provided.")
                gLastConfigError &= "<br>" & vbCrLf & "Error: Z-Wave User Code Add - User code was not provided." & "<br>" & vbCrLf
                Exit Sub
            End If

            ' Sets slot i on the device's node to Occupied with the encoded code bytes.
            zd.API.App.USER_CODE_USER_CODE_SET(zd.Node_ID, i, ZW_ConstantsEnums.USER_CODE_SET_USER_ID_STATUS.Occupied, user_code, 0)

        ElseIf user_code_remove Then
            user_code = Nothing
            ' Removal sets slot i back to Available_not_set and passes no code bytes.
            zd.API.App.USER_CODE_USER_CODE_SET(zd.Node_ID, i, ZW_ConstantsEnums.USER_CODE_SET_USER_ID_STATUS.Available_not_set, user_code, 0)
        End If

    End Sub

#End Region

#Region "METER PULSE Functions"
    ''' <summary>
    ''' Creates the contents of the page that allow setting of the scale text and divisor in the meter pulse function.
    ''' </summary>
    Private Function ZWave_METER_PULSE(ByRef zd As clsZWaveDevice, ByRef zNet As clsZWNetwork_V3dot0, PageName As String) As String

        Dim stb As New StringBuilder

        ' Without a device, or without METER_PULSE support on the root node, a single bold message
        ' is returned and no form is built.
        If zd Is Nothing Then
            stb.Append("<b>Z-Wave Settings Page (Meter Pulse) was called without a device reference.</b>")
            Return stb.ToString
        End If

        'Is the parent class supported?
        If (zd.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.METER_PULSE) = False) Then
            stb.Append("<b>Z-Wave Settings Page (Meter Pulse) was called with " & Util.DeviceName(zd) & "but its parent device does not support the METER PULSE class - cannot continue.</b>")
            Return stb.ToString
        End If

        'configure table
        stb.Append(Web_UI_Util.HTML_StartRow() & vbCrLf)
        stb.Append(Web_UI_Util.HTML_StartCell("tableheader", 8) & vbCrLf)
        stb.Append("<b>" & vbCrLf)
        stb.Append("Meter Pulse Scale Configuration" & vbCrLf)
        stb.Append("</b>" & vbCrLf)
        stb.Append("</td>" & vbCrLf)
        stb.Append("</tr>" & vbCrLf & vbCrLf)

        stb.Append(Web_UI_Util.HTML_StartRow() & vbCrLf)
        stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 8) & vbCrLf)
        stb.Append("<hr>" & vbCrLf)
        stb.Append("<br>" & vbCrLf & vbCrLf)

        stb.Append(Web_UI_Util.HTML_StartFont("#000080") & vbCrLf)
        stb.Append("The Meter Pulse command class allows a device to count pulses, or changes in the state of a connected sensor device.")
        stb.Append("<br>" & vbCrLf)
        stb.Append("Use this page to set a scale text appropriate for your use, and to set a divisor, which will be used to map a number of")
        stb.Append(" pulses into the unit of measure for the scale you have chosen.")
        stb.Append("<br>" & vbCrLf)
        stb.Append("<b>For example: </b>If you are using this device to count pulses on a water meter, and the")
        stb.Append(" number of pulses per gallon is 254, then set the scale to 'gal' and the divisor to 254.")
        stb.Append("</font>" & vbCrLf)
        stb.Append("<br>" & vbCrLf & vbCrLf)


        stb.Append(Web_UI_Util.HTML_StartFont("#D58000") & "<b>")
        stb.Append("Note: This changes the device's value/status pairs and does not send a signal to the device.  The result of the change")
        stb.Append(" therefore cannot be shown here.  Please view the device's status to determine if the scale and divisor were set correctly.")
        stb.Append("</b></font>" & vbCrLf)
        stb.Append("<hr>" & vbCrLf)
        stb.Append("</td>" & vbCrLf)
        stb.Append("</tr>" & vbCrLf & vbCrLf)


        Dim txtb As clsJQuery.jqTextBox = Nothing
        Dim btn_set As clsJQuery.jqButton = Nothing

        stb.Append(Web_UI_Util.HTML_StartRow() & vbCrLf)
        ' The form row's cells span 3+3+2 = 8 columns, matching the full-width header rows.
        stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))
        stb.Append("Scale Text (e.g. 'gal' for gallons):")

        ' Scale text box, named MP_scale, starts empty.
        txtb = New clsJQuery.jqTextBox("MP_scale", "text", "", PageName, 8, False)
        stb.Append(txtb.Build & vbCrLf)
        stb.Append("</td>")

        stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))
        stb.Append("Divisor:")

        ' The divisor box is a number input named MP_divisor with a default of "0".
        txtb = New clsJQuery.jqTextBox("MP_divisor", "number", "0", PageName, 4, False)
        stb.Append(txtb.Build & vbCrLf)
        stb.Append("</td>")

        ' The device reference travels with the form as the hidden field MP_dvref, so a post of
        ' this form identifies the device.
        stb.Append(Web_UI_Util.AddHidden("MP_dvref", zd.dvRef.ToString))

        stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 2))
        ' The MP_Set button submits the scale and divisor fields together.
        btn_set = New clsJQuery.jqButton("MP_Set", "Set Scale and Divisor", PageName, True)
        stb.Append(btn_set.Build)
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf & vbCrLf)

        stb.Append("<br>" & vbCrLf & vbCrLf)

        Return stb.ToString
    End Function

#End Region

End Class

' Builds the HTML fragments for the Z-Wave event action pages that pick a Simple AV device, a user
' code slot, an indicator button and level, or a node to poll. Each list function walks
' zNet.MyDevices and keeps devices by command class, parent/child status and manufacturer checks.
' It fills jQuery drop lists whose preselected items come from the saved action in EVA, and
' returns either the markup or an error-styled message. IndicatorList calls Indicator_Buttons both
' to probe each device and to build the button list for the saved device; that helper writes
' EVA.ZA_int. PollNodeList reads the shared ListRoot flag to choose between the root list and the
' child list. Every control name ends with sUnique, which ties it to the action being edited.
Imports System.Runtime.InteropServices
Imports System.Text
Imports ST = System.Threading
Imports System.Web
Imports Scheduler
Imports HomeSeerAPI

Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses
Imports Zensys.ZWave.Xml.Application
Imports System.Dynamic

Partial Public Class HSPI
    Implements HomeSeerAPI.IPlugInAPI

#Region "Event Actions Custom Pages"

    ''' <summary>
    ''' Returns "Choose A Device:" and a drop list of child devices whose ZWData command class is
    ''' Simple AV Control. It returns an empty string for bad arguments and an error-styled message
    ''' when no device qualifies or an exception occurs.
    ''' </summary>
    Private Function SimpleAVList(ByVal sUnique As String, ByRef zNet As clsZWNetwork_V3dot0, ByRef EVA As EvACT_ZWAVE) As String

        ' In VB, comparing a String with Nothing using = is also true for "", so an empty sUnique
        ' stops here and a whitespace-only one stops on the next line.
        If sUnique = Nothing Then Return ""
        If String.IsNullOrEmpty(sUnique.Trim) Then Return ""

        If zNet Is Nothing Then Return ""
        If EVA Is Nothing Then Return ""

        Dim sb As New StringBuilder
        Dim cDevice As Scheduler.clsJQuery.jqDropList

        Dim IsOK As Boolean = False

        Dim Devs As List(Of clsZWaveDevice)

        Dim zDevice As clsZWaveDevice = Nothing

        ' The list is keyed by dvRef, so the drop list comes out in device reference order. A
        ' repeated dvRef makes Add throw, which the inner Catch turns into the (B) message.
        Dim zDevList As New SortedList

        cDevice = New Scheduler.clsJQuery.jqDropList("SimpleAVDevice" & sUnique, "Events", True)
        ' The blank placeholder with value -1 is added first and marked selected, so nothing real
        ' is chosen unless a later item matches EVA.ZA_ref.
        cDevice.AddItem(" ", "-1", True)

        Try

            ' Exit Try skips straight to building the list with IsOK still False, so the caller
            ' gets the "no devices" message.
            If DM.Device_Count < 1 Then Exit Try

            Devs = zNet.MyDevices
            If Devs Is Nothing Then Exit Try
            If Devs.Count < 1 Then Exit Try

            For Each zDevice In Devs

                If zDevice Is Nothing Then Continue For

                Try

                    If zDevice.ZWRoot Is Nothing Then Continue For
                    ' Only non-parent (child) devices are kept here, while UserCodeList keeps only
                    ' parents.
                    If zDevice.PARENT Then Continue For

                    If Not ZWave_Utils.ValidNode(zDevice.Node_ID) Then Continue For

                    If Not zDevice.ZWData.CommandClass = Zensys.ZWave.CommandClasses.Types.SimpleAVControl Then Continue For

                    zDevList.Add(zDevice.dvRef, DeviceName(zDevice.dvRef))
                    IsOK = True

                Catch ex As Exception
                    ' An exception on any one device abandons the whole list and returns this
                    ' message; the device is not just skipped.
                    Return "Exception (B) generating the list of Simple AV capable devices for the Z-Wave Action: <br>" & vbCrLf & ex.Message
                End Try

            Next

        Catch ex As Exception
            Return "Exception (A) generating the list of Simple AV capable devices for the Z-Wave Action: <br>" & vbCrLf & ex.Message
        End Try

        For Each entry As DictionaryEntry In zDevList

            ' The item whose dvRef equals the saved EVA.ZA_ref is marked selected.
            cDevice.AddItem(CStr(entry.Value), entry.Key.ToString, (entry.Key = EVA.ZA_ref))

        Next

        If Not IsOK Then
            Return Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "There are no Z-Wave devices supporting the Simple AV Control Command Class.</font>"
        End If

        sb.Append("Choose A Device:")
        sb.Append(cDevice.Build)

        Return sb.ToString

    End Function

    ''' <summary>
    ''' Builds a one-row table with a device list of parent devices that have user code slots. For
    ''' the saved device it adds a user number list. When the action is Set User Code and a slot is
    ''' saved, it also adds a password box filled from the stored code bytes.
    ''' </summary>
    Private Function UserCodeList(ByVal sUnique As String, ByRef zNet As clsZWNetwork_V3dot0, ByRef EVA As EvACT_ZWAVE) As String

        If sUnique = Nothing Then Return ""
        If String.IsNullOrEmpty(sUnique.Trim) Then Return ""

        If zNet Is Nothing Then Return ""
        If EVA Is Nothing Then Return ""

        Dim zDevice As clsZWaveDevice = Nothing

        Dim sb As New StringBuilder
        Dim cLocation As Scheduler.clsJQuery.jqDropList = Nothing
        Dim cUserCode As Scheduler.clsJQuery.jqTextBox
        Dim cDevice As Scheduler.clsJQuery.jqDropList
        cDevice = New Scheduler.clsJQuery.jqDropList("UserDevice" & sUnique, "Events", True)
        cDevice.AddItem(" ", "-1", True)

        Dim UserCount As Integer = 0

        Dim IsOK As Boolean = False

        Dim Devs As List(Of clsZWaveDevice)
        Dim ShowLoc As Boolean = False

        Dim sName As String = ""
        Dim sRef As String = ""

        ' Each empty-network case returns the same message as the "no devices found" case at the
        ' end.
        If DM.Device_Count < 1 Then Return Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "There are no Z-Wave devices supporting the User Code Command Class.</font>"
        Devs = zNet.MyDevices
        If Devs Is Nothing Then Return Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "There are no Z-Wave devices supporting the User Code Command Class.</font>"
        If Devs.Count < 1 Then Return Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "There are no Z-Wave devices supporting the User Code Command Class.</font>"

        For Each zDevice In Devs

            If zDevice Is Nothing Then Continue For
            If Not ZWave_Utils.ValidNode(zDevice.Node_ID) Then Continue For

            If Not zDevice.PARENT Then Continue For

            If zDevice.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.UserCode) Then

                ' A count of zero means the slot count is not yet known. The device is queried,
                ' and a positive answer is cached in ZWData and saved to the database. A failed
                ' save is ignored and the count is still used for this page.
                If zDevice.ZWData.User_Codes_Count = 0 Then

                    UserCount = zDevice.API.App.USER_CODE_USERS_NUMBER_GET_Real(zDevice)

                    If UserCount > 0 Then
                        zDevice.ZWData.User_Codes_Count = UserCount
                        Try
                            DoDBConfigItem(DBDoWhat.SaveZWDevice, zDevice, zDevice.dvRef)
                        Catch ex As Exception

                        End Try
                    End If

                Else
                    UserCount = zDevice.ZWData.User_Codes_Count
                End If

                If UserCount > 0 Then
                    sName = DeviceName(zDevice.dvRef)
                    sRef = zDevice.dvRef.ToString
                    cDevice.AddItem(sName, sRef, (zDevice.dvRef = EVA.ZA_ref))
                    IsOK = True
                    ' ShowLoc becomes True only if the saved device passed every filter above, so
                    ' a saved device that no longer qualifies gets no user number list.
                    If zDevice.dvRef = EVA.ZA_ref Then ShowLoc = True
                End If

            End If

        Next

        If Not IsOK Then
            Return Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "There are no Z-Wave devices supporting the User Code Command Class.</font>"
        End If

        sb.Append(Web_UI_Util.HTML_StartTable)
        sb.Append(Web_UI_Util.HTML_StartRow)

        sb.Append(Web_UI_Util.HTML_StartCell("", 8))

        sb.Append("Choose A Device:")
        sb.Append("<br>" & vbCrLf)
        sb.Append(cDevice.Build)
        sb.Append("</td>" & vbCrLf)

        If EVA.ZA_ref > 0 Then

            zDevice = Nothing
            Try
                zDevice = DM.Device_Get(EVA.ZA_ref)
            Catch ex As Exception
                zDevice = Nothing
            End Try

            ' The saved device must both be found by DM.Device_Get and appear in the filtered
            ' list, otherwise ShowLoc is cleared and no user number list is built.
            If zDevice IsNot Nothing AndAlso ShowLoc Then

                If zDevice.ZWData.User_Codes_Count > 0 Then

                    cLocation = New Scheduler.clsJQuery.jqDropList("UserCodeLocation" & sUnique, "Events", True)
                    cLocation.AddItem(" ", "-1", True)

                    ' With User_Codes_Count = 30, the list holds the placeholder plus "User 1" to
                    ' "User 30" with values "1" to "30", and the item equal to EVA.ZA_int is
                    ' preselected.
                    For x = 1 To zDevice.ZWData.User_Codes_Count
                        cLocation.AddItem("User " & x.ToString, x.ToString, (EVA.ZA_int = x))
                    Next
                Else
                    ShowLoc = False
                End If

            Else
                ShowLoc = False
            End If

        End If

        ' Without a saved user number the password box is hidden, but the user number list built
        ' above still appears, so a slot can be chosen first.
        If EVA.ZA_int < 1 Then ShowLoc = False

        If cLocation IsNot Nothing Then
            sb.Append(Web_UI_Util.HTML_StartCell("", 2))

            sb.Append("Choose User Number:")
            sb.Append("<br>" & vbCrLf)
            sb.Append(cLocation.Build)
            sb.Append("</td>" & vbCrLf)
        End If

        Dim sCode As String = ""
        If ShowLoc Then
            If EVA.ZA_subtype = ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Set_User_Code Then
                If zDevice IsNot Nothing Then
                    ' The code box is offered only when the device has an HSDV and the saved user
                    ' number lies from 1 to 199.
                    If zDevice.HSDV IsNot Nothing AndAlso EVA.ZA_int > 0 AndAlso EVA.ZA_int < 200 Then

                        If sCode = "RESERVED" Then
                            sb.Append(Web_UI_Util.HTML_StartCell("", 2))

                            sb.Append("That user code location is reserved.")
                            sb.Append("</td>" & vbCrLf)
                        Else

                            If EVA.ZA_UserCode IsNot Nothing AndAlso EVA.ZA_UserCode.Length > 0 AndAlso String.IsNullOrEmpty(sCode) Then
                                ' The stored code bytes are turned back into text as ASCII to
                                ' prefill the box. The jqTextBox is created as a password field
                                ' with size 6.
                                sCode = System.Text.Encoding.ASCII.GetString(EVA.ZA_UserCode)
                            End If

                            cUserCode = New Scheduler.clsJQuery.jqTextBox("UserCode" & sUnique, "password", sCode, "Events", 6, True)

                            sb.Append(Web_UI_Util.HTML_StartCell("", 2))

                            sb.Append("Enter Code:")
                            sb.Append(Web_UI_Util.AddNBSP(1))
                            sb.Append(cUserCode.Build)
                            sb.Append("</td>" & vbCrLf)

                        End If

                    End If
                End If
            End If
        End If
        ' Closes the row and table opened before the device cell; each optional cell above
        ' appended its own closing </td>.
        sb.Append("</tr>" & vbCrLf & "</table>" & vbCrLf & vbCrLf)

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Builds a table row holding a device list of indicator-capable devices, a button list for the
    ''' saved device, and, for LED On actions, a level list. Devices are ordered by location and
    ''' address.
    ''' </summary>
    Private Function IndicatorList(ByVal sUnique As String, ByRef zNet As clsZWNetwork_V3dot0, ByRef EVA As EvACT_ZWAVE) As String

        If sUnique = Nothing Then Return ""
        If String.IsNullOrEmpty(sUnique.Trim) Then Return ""

        If zNet Is Nothing Then Return ""
        If EVA Is Nothing Then Return ""

        Dim zDevice As clsZWaveDevice = Nothing

        Dim sb As New StringBuilder
        Dim cLocation As Scheduler.clsJQuery.jqDropList = Nothing
        Dim cAmount As Scheduler.clsJQuery.jqDropList = Nothing
        Dim cDevice As Scheduler.clsJQuery.jqDropList
        Dim DevList As New SortedList

        cDevice = New Scheduler.clsJQuery.jqDropList("IndDevice" & sUnique, "Events", True)
        cDevice.AddItem(" ", "-1", True)

        Dim IsOK As Boolean = False

        Dim Devs As List(Of clsZWaveDevice)
        Dim ShowLoc As Boolean = False
        Dim sName As String = ""
        Dim sKey As String = ""
        Dim sRef As String = ""
        Dim UseDev As Boolean = False

        If DM.Device_Count < 1 Then Return Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "There are no Z-Wave devices supporting the Indicator Command Class.</font>"
        Devs = zNet.MyDevices
        If Devs Is Nothing Then Return Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "There are no Z-Wave devices supporting the Indicator Command Class.</font>"
        If Devs.Count < 1 Then Return Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "There are no Z-Wave devices supporting the Indicator Command Class.</font>"

        For Each zDevice In Devs

            If zDevice Is Nothing Then Continue For
            If Not ZWave_Utils.ValidNode(zDevice.Node_ID) Then Continue For

            ' Devices reporting manufacturer ID 59 are left out, as are devices matched by the
            ' wall-controller check on the next line.
            If zDevice.ZWRoot.Manufacturer_ID = 59 Then Continue For

            If clsZwave.IsLevitonWallController(zDevice) Then Continue For

            UseDev = False

            If zDevice.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.Indicator) Then

                sName = DeviceName(zDevice)

                ' A device with Scene Controller Configuration is always used. Without it,
                ' manufacturer ID 26 devices are used only when they are parents, and all other
                ' devices are used.
                If zDevice.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.SceneControllerConf) Then
                    UseDev = True
                Else
                    If zDevice.ZWRoot.Manufacturer_ID = 26 Then
                        If zDevice.PARENT Then UseDev = True
                    Else
                        UseDev = True
                    End If
                End If

                ' Devices matched by this scene-controller check skip the button probe and never
                ' set ShowLoc.
                If Not clsZwave.IsCooperSceneController(zDevice) Then

                    ' Manufacturer ID 12 sets ShowLoc directly without probing. ShowLoc is not
                    ' reset inside the loop.
                    If zDevice.ZWRoot.Manufacturer_ID = 12 Then
                        ShowLoc = True
                    Else
                        ' Other non-remote devices are probed with Indicator_Buttons. No list back
                        ' means a single association group or a failure, so the device is dropped
                        ' at once. A list with two items holds only the placeholder and "All
                        ' Buttons", so it has no button groups and is not used either.
                        If Not zDevice.ZWRoot.Node_Type = GenericDevices.Types.SwitchRemote Then

                            ' This probe also writes EVA.ZA_int, so the stored value is kept
                            ' and put back after each device it probes.
                            cLocation = Nothing
                            Dim SavedInt = EVA.ZA_int
                            Indicator_Buttons(zDevice, zNet, cLocation, sUnique, EVA)
                            EVA.ZA_int = SavedInt
                            If cLocation Is Nothing Then
                                UseDev = False
                                Continue For
                            Else
                                If cLocation.items.Count = 2 Then UseDev = False
                                cLocation = Nothing
                            End If

                        End If
                    End If

                End If

                If UseDev Then
                    ' The key sorts devices by Location, Location2, home ID, node ID and address.
                    ' If two devices give the same key, the second gets its dvRef appended; for
                    ' example, a key ending "5 x" plus dvRef 12 becomes "... 5 x 12".
                    sKey = zDevice.Location & " " & zDevice.Location2 & " " & zDevice.HomeID & " " & zDevice.Node_ID.ToString & " " & zDevice.Address
                    If DevList.ContainsKey(sKey) Then
                        sKey &= " " & zDevice.dvRef.ToString
                    End If
                    DevList.Add(sKey, zDevice)

                    IsOK = True

                    If zDevice.dvRef = EVA.ZA_ref Then
                        If Not clsZwave.IsCooperSceneController(zDevice) Then
                            ShowLoc = True
                        End If
                    End If
                End If

            End If

        Next

        ' The drop list follows the SortedList order of the keys built above, not dvRef order.
        For z = 0 To DevList.Count - 1

            zDevice = DevList.GetByIndex(z)

            If zDevice Is Nothing Then Continue For

            sName = DeviceName(zDevice.dvRef)
            sRef = zDevice.dvRef.ToString
            cDevice.AddItem(sName, sRef, (zDevice.dvRef = EVA.ZA_ref))

        Next

        ' The device list built above is thrown away when nothing qualified.
        If Not IsOK Then
            Return Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "There are no Z-Wave devices supporting the Indicator Command Class.</font>"
        End If

        sb.Append(Web_UI_Util.HTML_StartTable)
        sb.Append(Web_UI_Util.HTML_StartRow)
        sb.Append(Web_UI_Util.HTML_StartCell("", 8))

        sb.Append("Choose A Device:")
        sb.Append("<br>" & vbCrLf)
        sb.Append(cDevice.Build)
        sb.Append("</td>" & vbCrLf)

        ' If the saved device can't be fetched, zDevice stays Nothing. Indicator_Buttons then
        ' returns at once, so no indicator column is drawn.
        zDevice = Nothing
        If EVA.ZA_ref > 0 Then
            Try
                zDevice = DM.Device_Get(EVA.ZA_ref)
            Catch ex As Exception
                zDevice = Nothing
            End Try
        End If

        cLocation = Nothing
        ' Unlike the probes in the loop, any change this call makes to EVA.ZA_int is kept. A
        ' one-group device leaves it at 0.
        Indicator_Buttons(zDevice, zNet, cLocation, sUnique, EVA)

        If cLocation IsNot Nothing Then
            sb.Append(Web_UI_Util.HTML_StartCell("", 2))

            sb.Append("Choose Indicator:")
            sb.Append("<br>" & vbCrLf)
            sb.Append(cLocation.Build)
            sb.Append("</td>" & vbCrLf)
        End If

        ' The level list needs ShowLoc, the LED On subtype and a saved device with an HSDV.
        If ShowLoc Then

            If EVA.ZA_subtype = ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_LED_On Then

                If zDevice IsNot Nothing AndAlso zDevice.HSDV IsNot Nothing Then
                    cAmount = New Scheduler.clsJQuery.jqDropList("IndAmount" & sUnique, "Events", True)
                    cAmount.AddItem(" ", "-1", True)
                    ' Items run from "Level 1" to "Level 99", then "Level On (255)". A saved
                    ' ZA_Level of 50 preselects "Level 50", and a value outside 1–99 or 255
                    ' matches no item.
                    For n = 1 To 99
                        cAmount.AddItem("Level " & n.ToString, n.ToString, (EVA.ZA_Level = n))
                    Next
                    cAmount.AddItem("Level On (255)", "255", (EVA.ZA_Level = 255))

                    sb.Append(Web_UI_Util.HTML_StartCell("", 2))

                    sb.Append("Choose Level:")
                    sb.Append("<br>" & vbCrLf)
                    sb.Append(cAmount.Build)
                    sb.Append("</td>" & vbCrLf)

                End If

            End If

        End If

        sb.Append("</tr>" & vbCrLf & "</table>" & vbCrLf & vbCrLf)

        Return sb.ToString

    End Function

    ''' <summary>
    ''' Reads the association groups of zd's parent. If there is more than one group, it returns
    ''' through Butt a list made of a placeholder, "All Buttons" (value 0) and one entry per group.
    ''' Otherwise it sets EVA.ZA_int to 0 and leaves Butt unset.
    ''' </summary>
    Private Sub Indicator_Buttons(ByRef zd As clsZWaveDevice, ByRef zNet As clsZWNetwork_V3dot0, ByRef Butt As Scheduler.clsJQuery.jqDropList, ByRef sUnique As String, ByRef EVA As EvACT_ZWAVE)

        If zd Is Nothing Then Exit Sub
        If zNet Is Nothing Then Exit Sub

        Dim zDevice As clsZWaveDevice = Nothing

        ' Associations are read from the parent device even when zd is a child, so all children of
        ' one node give the same buttons.
        zDevice = zd.GetParent

        If zDevice Is Nothing Then Exit Sub

        ' Any exception is swallowed, so Butt stays as it was when the error happened: Nothing if
        ' it happened before the list was created.
        Try
            Dim OneAssociation As Boolean = False
            ' A single group counts when the node reports one group, or when AssGroupList holds
            ' exactly one entry other than 255.
            If zDevice.ZWRoot.Associations.Num_Ass_Groups_Reported = 1 Then OneAssociation = True

            Dim Counter As Integer = 0
            Dim Association = zDevice.ZWRoot.Associations.AssGroupList
            For Each b As Byte In Association
                ' Entries of 255 are not counted. For example, {1, 2, 255} gives Counter = 2, so a
                ' list is built.
                If Not b = 255 Then Counter += 1
            Next
            If Counter = 1 Then OneAssociation = True

            ' This uses And, not AndAlso, so zd.ZWData.Scene_Button is read even when the first
            ' test is False.
            If clsZwave.IsSceneControllerButton(zd) And zd.ZWData.Scene_Button > 0 Then
                OneAssociation = True
                EVA.ZA_int = zd.ZWData.Scene_Button
            End If

            If Not OneAssociation Then

                ' For {1, 2, 255} the list holds " ", "All Buttons", "Button 1" and "Button 2",
                ' four items. A list holding only the first two is what IndicatorList treats as
                ' having no buttons.
                Butt = New Scheduler.clsJQuery.jqDropList("Button" & sUnique, "Events", True)
                Butt.AddItem(" ", "-1", True)
                Butt.AddItem("All Buttons", "0", (EVA.ZA_int = 0))

                For Each b As Byte In zDevice.ZWRoot.Associations.AssGroupList
                    If b = 255 Then Continue For
                    Butt.AddItem("Button " & b.ToString, b.ToString, (EVA.ZA_int = b))

                Next
            Else
                EVA.ZA_int = 0
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Builds a table row with a toggle button and a drop list of either root (parent) or child
    ''' devices to poll, chosen by ListRoot. It also records the network's raw home ID in the
    ''' action.
    ''' </summary>
    Private Function PollNodeList(ByVal sUnique As String, ByRef zNet As clsZWNetwork_V3dot0, ByRef EVA As EvACT_ZWAVE) As String

        If sUnique = Nothing Then Return ""
        If String.IsNullOrEmpty(sUnique.Trim) Then Return ""

        If zNet Is Nothing Then Return ""
        If EVA Is Nothing Then Return ""

        Dim zDevice As clsZWaveDevice = Nothing

        Dim Devs As List(Of clsZWaveDevice)

        Dim PDevs As New SortedList
        Dim NDevs As New SortedList

        ' The home ID is written into the action every time the page is drawn, even when no
        ' devices follow.
        EVA.ZA_HomeIDRaw = zNet.HomeIDRaw

        ' With no devices, skipit still draws the button and heading but leaves out the drop list.
        If DM.Device_Count < 1 Then GoTo skipit
        Devs = zNet.MyDevices
        If Devs Is Nothing Then GoTo skipit
        If Devs.Count < 1 Then GoTo skipit


        For Each zDevice In Devs

            If zDevice Is Nothing Then Continue For

            If Not ZWave_Utils.ValidNode(zDevice.Node_ID) Then Continue For

            Dim sName As String = DeviceName(zDevice)

            ' Parents go to PDevs (the root list) and children to NDevs. Both are keyed by display
            ' name, so each list is alphabetical.
            If zDevice.ZWData.PARENT Then
                If PDevs.ContainsKey(sName) Then
                    ' A repeated name gets two spaces and the dvRef appended until it is unique.
                    ' For example, a second "Lamp" with dvRef 42 becomes "Lamp  42".
                    Do
                        sName &= "  " & zDevice.dvRef.ToString
                    Loop While PDevs.ContainsKey(sName)
                End If
                ' If Add fails, the device is simply left out of the list.
                Try
                    PDevs.Add(sName, zDevice)
                Catch ex As Exception

                End Try
            Else
                If NDevs.ContainsKey(sName) Then
                    Do
                        sName &= "  " & zDevice.dvRef.ToString
                    Loop While NDevs.ContainsKey(sName)
                End If
                Try
                    NDevs.Add(sName, zDevice)
                Catch ex As Exception

                End Try
            End If

        Next


skipit:

        Dim RootExist As Boolean = False
        Dim ChildExist As Boolean = False

        Dim sb As New StringBuilder

        sb.Append(Web_UI_Util.HTML_StartTable())
        sb.Append(Web_UI_Util.HTML_StartRow & Web_UI_Util.HTML_StartCell("", 1, Web_UI_Util.HTML_Align.CENTER))

        ' The button label names the list not currently shown: "List Child Devices" while root
        ' devices are listed.
        Dim IButton As New Scheduler.clsJQuery.jqButton("ListRoot" & sUnique, "", "Events", True)

        ' ListRoot is class-level state not set here. It picks the label, the help text and which
        ' control (PollNodeRoot or PollNodeKid) is emitted.
        If ListRoot Then

            IButton.label = "List Child Devices"
            sb.Append(IButton.Build)

        Else

            IButton.label = "List Root Devices"
            sb.Append(IButton.Build)

        End If

        sb.Append("</td>")

        sb.Append(Web_UI_Util.HTML_StartCell("", 1) & Web_UI_Util.AddNBSP(2) & "</td>" & vbCrLf)
        sb.Append(Web_UI_Util.HTML_StartCell("", 10, Web_UI_Util.HTML_Align.LEFT))

        If ListRoot Then

            sb.Append("<b>Z-Wave Root Devices: </b>" & Web_UI_Util.HTML_Font("", "", "event_Txt_Option") & _
            "Selecting a root device will result in all child devices being polled.</font>")

        Else

            sb.Append("<b>Z-Wave Child Devices: </b>" & Web_UI_Util.HTML_Font("", "", "event_Txt_Option") & _
            "Selecting a child device will cause the poll to update only the child device.</font>")

        End If

        sb.Append("<br>" & vbCrLf)

        If ListRoot Then

            Dim n = New Scheduler.clsJQuery.jqDropList("PollNodeRoot" & sUnique, "Events", True)
            n.AddItem(" ", "-1", True)

            If PDevs IsNot Nothing Then
                If PDevs.Count > 0 Then
                    For x = 0 To PDevs.Count - 1
                        zDevice = PDevs.GetByIndex(x)
                        If zDevice Is Nothing Then Continue For
                        RootExist = True
                        ' The shown text comes from DeviceName(dvRef), so the duplicate suffix
                        ' added to the sort key does not appear in the list.
                        n.AddItem(DeviceName(zDevice.dvRef), zDevice.dvRef.ToString, (EVA.ZA_ref = zDevice.dvRef))

                    Next
                End If
            End If

            ' Without any root device, no drop list is emitted, only the heading text.
            If RootExist Then sb.Append(n.Build)

        Else
            Dim n = New Scheduler.clsJQuery.jqDropList("PollNodeKid" & sUnique, "Events", True)
            n.AddItem(" ", "-1", True)
            If NDevs IsNot Nothing Then
                If NDevs.Count > 0 Then
                    For x = 0 To NDevs.Count - 1
                        zDevice = NDevs.GetByIndex(x)
                        If zDevice Is Nothing Then Continue For
                        ChildExist = True
                        n.AddItem(DeviceName(zDevice.dvRef), zDevice.dvRef.ToString, (EVA.ZA_ref = zDevice.dvRef))

                    Next
                End If
            End If

            ' The child branch behaves the same way: no drop list unless at least one child device
            ' was collected.
            If ChildExist Then sb.Append(n.Build)

        End If

        sb.Append("</td></tr>" & vbCrLf & "</table>" & vbCrLf & vbCrLf)

        Return sb.ToString

    End Function


#End Region


End Class

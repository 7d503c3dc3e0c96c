Imports System.Collections.Specialized
Imports System.Web
Imports Scheduler
Imports HomeSeerAPI
Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses
Imports ZW_ConstantsEnums
Imports ZW_Enums

Partial Public Class WebCode_Settings
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder

    ''' <summary>
    ''' Applies one posted settings form to device zd on network zNet. Data is the raw urlencoded
    ''' body. Key order follows the browser, so each branch searches the whole decoded collection
    ''' for the fields it needs instead of relying on position. Results are reported through
    ''' gLastConfigError and gLastConfigMessage. The device is saved only when ItemsChanged ends
    ''' True and no branch has returned early.
    ''' </summary>
    Friend Sub ZWave_Settings_POST(ByRef zd As clsZWaveDevice, ByRef zNet As clsZWNetwork_V3dot0, Data As String)

        ' Every later branch needs both references, so a missing device or network ends the method
        ' before the body is parsed. gLastConfigError, gLastConfigMessage and
        ' gLastGenericParmNumber are left untouched, and the page keeps whatever text the previous
        ' post produced.
        If zd Is Nothing Then Exit Sub
        ' zNet provides the device lookups, listener checks and scene helpers used in the settings
        ' and scene passes. It is therefore required even for a post that only changes one
        ' configuration parameter.
        If zNet Is Nothing Then Exit Sub

        ' These locals serve two paths. ConfigString, ConfigValue, ConfigSize and ConfigNum are
        ' filled only by the SET_SETTING branch. ConfigData carries the number for the generic
        ' parameter case.
        Dim ConfigSize As Integer
        Dim ConfigNum As Integer
        Dim ConfigString As String
        Dim ConfigValue As Integer
        Dim ConfigData As Integer

        ' Day, Hour, Minute and Second start at 0 and are set only in the first pass, when a
        ' wake-up TimeSpan field parses. The settings pass reads them much later, so the first
        ' pass must always run before it for these values to mean anything.
        Dim Day As Integer
        Dim Hour As Integer
        Dim Minute As Integer
        Dim Second As Integer

        ' Return_Code is shared by all cases. Each case that tests it assigns it first, so a code
        ' left by one case is not read by the test of another.
        Dim Return_Code As String
        ' Result holds the outcome of one wake-up interval send and is read only inside the case
        ' branch that assigned it.
        Dim Result As ZW_ConstantsEnums.eWakeUp_Interval_Set_Result
        ' This single flag decides the save at the end. Cases only ever set it to True and nothing
        ' resets it. One case that marks a change is therefore enough for the device to be saved,
        ' as long as no later step returns early.
        Dim ItemsChanged As Boolean = False
        ' Scene starts as Nothing. Once the collection has parsed, it is filled from the device.
        ' It can remain Nothing when the device has no scene, which is why the remove case and the
        ' scene pass test it before use.
        Dim Scene As clsZWScene = Nothing

        ' key and value hold the current pair of whichever outer loop is running. The three outer
        ' passes reuse them, so they only carry meaning inside the loop that set them.
        Dim key As String = ""
        Dim value As String = ""
        ' k2 and v2 are the inner-loop pair used when a case scans the whole collection for its
        ' value field. Every case shares them, and they keep the last pair read after an inner
        ' loop ends.
        Dim k2 As String = ""
        Dim v2 As String = ""

        ' NameValueCollection keeps one entry per distinct key, in order of first appearance. The
        ' index-based loops below walk those entries with GetKey(i) and read each one with
        ' Item(key).
        Dim parts As NameValueCollection
        ' ParseQueryString undoes the URL encoding. A key posted more than once reads back from
        ' Item as its values joined by commas, which then fails any numeric conversion below.
        parts = System.Web.HttpUtility.ParseQueryString(Data) 'this allows us to handle any symbols that are encoded...

        ' ParseQueryString of an empty body gives a collection with no entries. The count test
        ' then returns before any reset, so an empty post changes nothing, not even the remembered
        ' generic parameter number.
        If parts Is Nothing Then Exit Sub
        If parts.Count < 1 Then Exit Sub

        ' Reset on every post. Only a valid generic parameter request below sets it again, so a
        ' number from an earlier post does not carry over.
        gLastGenericParmNumber = -1

        ' Local copy of the device's scene. The scene-name case replaces it after changing the
        ' name, and the scene pass writes it back to zd.ZWData.Scene.
        Scene = zd.ZWData.Scene

        ' These two globals carry the outcome text of this post. They are kept non-null so every
        ' assignment and test below works on strings.
        If gLastConfigError Is Nothing Then gLastConfigError = ""
        If gLastConfigMessage Is Nothing Then gLastConfigMessage = ""

        ' First pass: naming, user code, meter pulse and multilevel fields go to their own
        ' handlers, and the wake-up TimeSpan field is parsed for later. Any exception here ends
        ' the whole post before settings are applied or saved.
        Try
            ' The first pass visits each distinct key once. A field posted several times is
            ' therefore seen only once, carrying all its values in one string.
            For i = 0 To parts.Count - 1
                key = parts.GetKey(i)
                value = parts.Item(key)
                value = value.Trim

                ' ParseQueryString stores a body fragment that has no equals sign under a Nothing
                ' key. This test and the next keep such fragments out of the Select, as well as
                ' keys made only of spaces.
                If key Is Nothing Then Continue For
                If String.IsNullOrEmpty(key.Trim) Then Continue For

                If k2 = "action" And v2 = "updatetime" Then Continue For

                Select Case key.Trim
                    ' The id field names the button or action that submitted the form. In this
                    ' pass only the four naming buttons are acted on; every other id value falls
                    ' through.
                    Case "id"
                        Select Case value.Trim
                            ' A naming button means the whole post belongs to the naming handler.
                            ' The method returns without applying anything else and without saving
                            ' the device.
                            Case "buttGetName", "buttGetLocation", "buttSetName", "buttSetLocation"
                                ' The naming handler is given the whole collection, so it can read
                                ' the text fields posted with the button before the method
                                ' returns.
                                Handle_ZWave_Node_Naming_Post(parts)
                                Exit Sub
                        End Select
                    ' The naming text fields do not end the pass. The handler receives the whole
                    ' collection and runs once for each of these four fields present, so one form
                    ' can trigger it up to four times.
                    Case "txtNodeName", "txtNodeLocation", "cbNameFromDevice", "cbLocationFromDevice"
                        Handle_ZWave_Node_Naming_Post(parts)
                End Select

                ' The id value has already been examined above. Skipping it here keeps it out of
                ' the prefix tests below.
                If key = "id" Then Continue For
                ' Each key goes to at most one handler, because only the first matching branch of
                ' this If chain runs. These tests lower-case the key first, so the casing of
                ' user_code_current, mp_divisor and the wake-up TimeSpan field in the form does
                ' not matter.
                If key.Trim.ToLower = "user_code_current" Then
                    ' The user code, meter pulse and multilevel handlers read the full collection
                    ' themselves, so only the trigger key is matched here.
                    Handle_ZWave_User_Code_Post(parts)
                ElseIf key.Trim.ToLower = "mp_divisor" Then
                    ' The meter pulse handler reads the divisor and its companion fields from the
                    ' collection itself. This branch only recognises the trigger key.
                    Handle_ZWave_METER_PULSE_Post(parts)
                ElseIf key.Trim = "SM_dvref" Then
                    ' Reached only for the exact trimmed key SM_dvref, without the lower-casing
                    ' used by the neighbouring tests.
                    Handle_ZWave_SWITCH_MULTILEVEL_Post(parts)

                ElseIf key.ToLower.Trim = "wakeup_interval_v2_timespan" Then
                    ' Only the four components are kept. The wake-up interval case of the settings
                    ' pass rebuilds the TimeSpan from them. If the field is absent or does not
                    ' parse, they stay 0 and that case works with a zero interval. Example:
                    ' "1.02:03:04" gives Day 1, Hour 2, Minute 3, Second 4.
                    Try
                        Dim Interval As TimeSpan
                        ' TimeSpan.TryParse reads "2:00" as two hours and a bare "3" as three
                        ' days. An hour part of 24 or more, as in "25:00", makes it return False,
                        ' and the components then stay at 0.
                        If System.TimeSpan.TryParse(value, Interval) Then
                            ' Days holds everything above 23 hours, so "30.00:00:00" gives Day 30
                            ' and zero for the rest. The settings pass rebuilds the same span from
                            ' these four parts.
                            Day = Interval.Days
                            Hour = Interval.Hours
                            Minute = Interval.Minutes
                            Second = Interval.Seconds
                        End If
                    Catch ex As Exception

                    End Try
                    'Do not exit Sub; otherwise other values do not get posted (since k/v pairs are not sorted alphabetically when POSTed from the browser)
                ElseIf key.ToLower.StartsWith("user_code_add") Or key.ToLower.StartsWith("user_code_remove") Then
                    ' User code add and remove fields are matched by prefix because the posted key
                    ' carries a suffix. Each matching key calls the handler again.
                    Handle_ZWave_User_Code_Post(parts)
                End If
            Next
        Catch ex As Exception
            ' Logged and also appended to the page's error text. Returning here means nothing is
            ' saved.
            Util.LogError("Exception in SETTINGS POST Section 1=" & ex.Message, Nothing, "")
            Append_Error("Exception in SETTINGS POST Section 1=" & ex.Message)
            Exit Sub
        End Try


        ' A SET_SETTING id selects the single-parameter path. The big settings pass and the scene
        ' pass run only for other ids. Both paths fall through to the save and the scene test at
        ' the end.
        If parts.Item("id").StartsWith("SET_SETTING") Then
            ' Any failure in this branch lands in the catch below, including a failure of the
            ' device call. Flow then continues to the save, which still depends only on
            ' ItemsChanged. Because ItemsChanged is set only after a successful send, a failure
            ' here saves nothing.
            Try
                ' Substring(4) drops the first four characters of the id, which leaves the name of
                ' the form field that holds the value. That name is split on "-", and parts 4 and
                ' 5 are read as ConfigSize and ConfigNum. Example: id "SET_SETTING-a-b-c-7-2"
                ' names field "SETTING-a-b-c-7-2", whose parts 4 and 5 are 7 and 2. Fewer than six
                ' parts, or non-numeric ones, throw into the catch below and nothing is sent.
                ConfigString = parts.Item("id").Substring(4)
                ' A missing field converts to 0, because Convert.ToInt32 of a null string returns
                ' 0. Text that is not a number throws.
                ConfigValue = Convert.ToInt32(parts.Item(ConfigString))
                Dim kb As String() = ConfigString.Split("-"c)
                ' CInt converts the text parts. A size or number above 255 still passes this line,
                ' but the CByte calls in the send then throw into the catch, so nothing is sent or
                ' queued.
                ConfigSize = CInt(kb(4))
                ConfigNum = CInt(kb(5))
                ' The field is named SETTING<n>-...-<size>-<n> (WebCode_Settings_SettingItem.vb), so ConfigSize holds the size and ConfigNum the parameter number.
                Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, CByte(ConfigNum), ConfigValue, CByte(ConfigSize))
                ' gLastConfigError takes the return code even when it is empty, which clears an
                ' error left by an earlier post. VB string comparison treats Nothing as "", so a
                ' Nothing return code is handled like an empty one below and marks the device
                ' changed.
                gLastConfigError = Return_Code
                ' A non-empty return code is taken as "not applied now". The value is queued for
                ' the device's next wake-up and the device is not marked changed. An empty code
                ' marks the device changed so it is saved.
                If Return_Code <> "" Then
                    ' The wake-up queue is created on first use. Every queuing branch below
                    ' repeats this check.
                    If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue()
                    ' The queue lives on zd.ZWRoot, so queued items outlive this request. This
                    ' method only ever adds to it. Each item here records the parameter number,
                    ' value and size taken from the posted field name and value.
                    Dim wakeUpCItem As clsWakeUp_Queue_Item = New clsWakeUp_Queue_Item
                    wakeUpCItem.item_type = enumWakeUp_Queue_Item_Types.CONFIG_COMMAND
                    wakeUpCItem.config_number = CByte(ConfigNum)
                    wakeUpCItem.config_value = ConfigValue
                    wakeUpCItem.config_size = CByte(ConfigSize)
                    zd.ZWRoot.WakeUp_CQ.Enqueue(wakeUpCItem)
                Else
                    ItemsChanged = True
                End If
            Catch ex As Exception
                ' Only logged. gLastConfigError keeps whatever it held before the failing step.
                Util.LogError("Error attempting to set configuration parameter: " & ex.Message, Nothing, "")
            End Try

        Else
            ' Records the case being handled so the catch at the end of this pass can say which
            ' one failed.
            Dim lastKeyName As String = ""
            ' The settings pass runs inside one Try. The first exception from any case stops the
            ' loop, so cases for keys later in the post are never run.
            Try
                ' Settings pass. Every key is a possible trigger: a key selects a case by its
                ' name, and the case then searches the full collection for its value field. A post
                ' carrying several trigger keys runs several cases, in key order.
                For i = 0 To parts.Count - 1
                    key = parts.GetKey(i)
                    value = parts.Item(key)
                    value = value.Trim

                    If key Is Nothing Then Continue For
                    If String.IsNullOrEmpty(key.Trim) Then Continue For

                    If key = "id" Then Continue For
                    ' lastKeyName starts as the raw key. It serves both as the name the Select
                    ' dispatches on and as the name reported if a case throws.
                    lastKeyName = key
                    ' The exact key "id" is skipped just above, so this only fires for variants
                    ' such as "ID" or " id". For those, the posted value, a button name, becomes
                    ' the dispatch name.
                    If key.Trim.ToLower = "id" Then lastKeyName = value.Trim
                    ' Everything from the first colon on is dropped, so "set_led:3" dispatches as
                    ' "set_led". InStr returns the 1-based colon position 8, and Mid(…, 1, 7)
                    ' keeps "set_led".
                    If lastKeyName.Contains(":") Then
                        lastKeyName = Mid(lastKeyName, 1, InStr(lastKeyName, ":") - 1)
                    ElseIf key.ToLower.StartsWith("remove_device_from_scene_") Then
                        ' The node number stays in the original key. The remove case reads it back
                        ' from key, not from lastKeyName.
                        lastKeyName = "remove_device_from_scene"
                    End If

                    ' Most cases follow one pattern. They scan the whole collection for one named
                    ' value field, convert it with Convert.ToInt32, send it, record the return
                    ' code and stop at the first match with Exit For. Conversion errors inside
                    ' that pattern are not caught locally, so text that is not a number ends the
                    ' post through the catch of this pass.
                    Select Case lastKeyName
                        ' Generic parameter. It acts only when the id is "set_GENERIC" and the
                        ' number field holds a numeric value.
                        Case "parm_GENERIC"
                            ' The generic case acts only when the form was submitted with the id
                            ' "set_GENERIC". A parm_GENERIC field posted with any other id is read
                            ' but ignored.
                            If parts.Item("id") = "set_GENERIC" Then
                                If value Is Nothing Then value = ""
                                If value <> "" Then
                                    ' IsNumeric accepts text that Convert.ToInt32 rejects, such as
                                    ' "3.5" or "1e2". Those throw in the conversion, give ParmNum
                                    ' -1, and then take the out-of-range branch below that clears
                                    ' the remembered number and size.
                                    If IsNumeric(value.Trim) Then
                                        Dim ParmNum As Integer
                                        Try
                                            ParmNum = Convert.ToInt32(value.Trim)
                                        Catch ex As Exception
                                            ParmNum = -1
                                        End Try
                                        ' Valid parameter numbers are 1 to 255. Any other number
                                        ' clears the remembered number and size, and the loop goes
                                        ' on.
                                        If ParmNum > 0 And ParmNum <= 255 Then
                                            ' The number is remembered before the size and value
                                            ' are checked, so the page keeps it even when nothing
                                            ' is sent. Example: parameter 12 with a value of
                                            ' "error" leaves gLastGenericParmNumber at 12, sends
                                            ' nothing and returns.
                                            gLastGenericParmNumber = CShort(ParmNum)
                                            Try
                                                ' The size must be 0, 1, 2 or 4. Any other number, a
                                                ' value outside 0..255, or text that is not a number
                                                ' falls back to 0. A missing field also gives 0.
                                                gLastGenericParmSize = Convert.ToByte(parts.Item("size_GENERIC"))
                                                Select Case gLastGenericParmSize
                                                    Case 0, 1, 2, 4
                                                    Case Else
                                                        gLastGenericParmSize = 0
                                                End Select
                                            Catch ex As Exception
                                                gLastGenericParmSize = 0
                                            End Try
                                            Dim parmDataValue As Integer = 0
                                            Dim parmDataString As String = ""
                                            ' parmDataValid gates the send. ConfigData is
                                            ' meaningful only when it is True, because that is the
                                            ' only path that assigns it.
                                            Dim parmDataValid As Boolean = False

                                            ' The value field is sent only when it holds a number.
                                            ' "error" in any case, a blank, or unconvertible text
                                            ' leaves parmDataValid False and nothing is sent. A
                                            ' missing field throws on Trim and lands in the same
                                            ' catch.
                                            Try
                                                If parts.Item("value_GENERIC").Trim.ToLower() = "error" Then
                                                ElseIf parts.Item("value_GENERIC").Trim.ToLower() = "" Then
                                                Else
                                                    ConfigData = Convert.ToInt32(parts.Item("value_GENERIC"))
                                                    parmDataValid = True
                                                End If
                                            Catch ex As Exception
                                                parmDataValid = False
                                            End Try
                                            If parmDataValid Then

                                                ' The device is marked changed here whether or not
                                                ' the return code reports a problem.
                                                Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, CByte(ParmNum), ConfigData, gLastGenericParmSize)
                                                ItemsChanged = True

                                                ' A null return becomes "" so the test below and the
                                                ' page both see a string.
                                                If Return_Code Is Nothing Then Return_Code = ""
                                                gLastConfigError = Return_Code

                                                ' The parameter number and value are passed to
                                                ' ZWave_MultiConfig_Type_Config whatever the return
                                                ' code. This case passes False as the last argument.
                                                Util.ZWave_MultiConfig_Type_Config(zd, ParmNum, ConfigData, False)

                                                ' A non-empty code queues the parameter number,
                                                ' value and size for the next wake-up.
                                                If Return_Code <> "" Then
                                                    ' Unlike the SET_SETTING branch, the queued item
                                                    ' records gLastGenericParmSize. That size can be 0
                                                    ' after the fallback above.
                                                    If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue()
                                                    Dim wakeUpCItem As clsWakeUp_Queue_Item = New clsWakeUp_Queue_Item
                                                    wakeUpCItem.item_type = enumWakeUp_Queue_Item_Types.CONFIG_COMMAND
                                                    wakeUpCItem.config_number = CByte(ParmNum)
                                                    wakeUpCItem.config_value = ConfigData
                                                    wakeUpCItem.config_size = gLastGenericParmSize
                                                    zd.ZWRoot.WakeUp_CQ.Enqueue(wakeUpCItem)
                                                End If
                                            End If
                                            ' Returns after any valid parameter number, whether
                                            ' the value was sent or not. The remaining keys, the
                                            ' scene pass, the device save and the scene test are
                                            ' all skipped for this post.
                                            Exit Sub
                                        Else
                                            ' A number outside 1..255 resets both globals and the
                                            ' loop goes on. The post can still reach the scene
                                            ' pass and the save when other cases ran.
                                            gLastGenericParmNumber = -1
                                            gLastGenericParmSize = 0
                                        End If
                                    End If
                                End If
                            End If
                        Case "remove_device_from_scene"
                            ' The key is "remove_device_from_scene_" (25 characters) followed by
                            ' the node number, so Mid from position 26 yields it:
                            ' "remove_device_from_scene_12" gives "12". A number outside 0..255,
                            ' or text, makes CByte throw. The exception is caught and nothing is
                            ' removed.
                            Dim nodeNum_I_S As String = Mid(key, 26).Trim
                            ' With no scene on the device the removal is skipped silently, and
                            ' nothing is marked changed.
                            If Scene IsNot Nothing Then
                                Dim nodeData As clsZWSceneData = Nothing
                                Try
                                    ' NodeData looks the entry up by node number. An exception
                                    ' from either the conversion or the lookup is treated the same
                                    ' as a missing entry.
                                    nodeData = Scene.NodeData(CByte(nodeNum_I_S))
                                Catch ex As Exception
                                    nodeData = Nothing
                                End Try
                                If nodeData IsNot Nothing Then
                                    ' The scene entry is deleted by its device reference, not by
                                    ' node number. The device is marked changed only when the
                                    ' delete reports success.
                                    If Scene.DeleteSceneDevice(nodeData.dvRef) Then ItemsChanged = True
                                End If
                            End If


                        ' A key named add_device_to_scene triggers this case, but the nodes come
                        ' from separate scene_add_device fields. Each distinct key is seen once,
                        ' so several nodes posted under that one field name arrive as a single
                        ' comma-joined value, which the integer conversion below rejects.
                        Case "add_device_to_scene"
                            ' Every "scene_add_device" field adds one node. The loop does not stop
                            ' at the first one.
                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For
                                If gDebugLog Then Util.LogDebug(lastKeyName & ": Secondary K/V is " & k2 & "=" & v2, Nothing, "")

                                If k2 = "scene_add_device" Then
                                    ' A non-numeric node value throws out to the catch of the
                                    ' settings pass, which ends the post without saving.
                                    Dim node As Integer = Convert.ToInt32(v2.Trim)

                                    Dim nodeDevice As clsZWaveDevice = Nothing
                                    Try
                                        ' A node with no matching device is still added, with
                                        ' level 255 and no device reference.
                                        nodeDevice = zNet.gZWave.Find_First_Device_Using_ZWave_NodeID(CByte(node))
                                    Catch ex As Exception
                                        nodeDevice = Nothing
                                    End Try

                                    ' The new entry starts from the defaults of clsZWSceneData.
                                    ' Only Level and NodeID are always set here, and for a found
                                    ' device also NonSceneCapable and dvRef.
                                    Dim newData As New clsZWSceneData
                                    ' canDim stays False when no device is found, so an unknown
                                    ' node gets level 255.
                                    Dim canDim As Boolean = False
                                    If nodeDevice IsNot Nothing Then canDim = nodeDevice.Can_Dim
                                    ' Dimmable devices start at level 99; all others start at 255.
                                    If canDim Then
                                        newData.Level = 99
                                    Else
                                        newData.Level = 255
                                    End If

                                    If nodeDevice IsNot Nothing Then
                                        ' A device without SCENE_ACTUATOR_CONF is flagged
                                        ' non-scene-capable. When no device is found, the flag
                                        ' keeps its default.
                                        If nodeDevice.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.SCENE_ACTUATOR_CONF) Then
                                            newData.NonSceneCapable = False
                                        Else
                                            newData.NonSceneCapable = True
                                        End If
                                    End If
                                    ' This CByte sits outside any local Try. A node number above
                                    ' 255 or below 0 gets past the caught lookup above, then
                                    ' throws here and ends the post through the settings-pass
                                    ' catch.
                                    newData.NodeID = CByte(node)
                                    If nodeDevice IsNot Nothing Then newData.dvRef = nodeDevice.dvRef

                                    ' The device is marked changed only when AddDevice reports
                                    ' that it added the entry.
                                    If Scene.AddDevice(newData) Then ItemsChanged = True

                                End If
                            Next

                        Case "reload_sceneinfo"
                            ' btn stays 0 when there is no scene_button field, and 0 means nothing
                            ' is reloaded. Only the first scene_button field is used.
                            Dim btn As Integer = 0
                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                If k2 = "scene_button" Then
                                    If gDebugLog Then Util.LogDebug(lastKeyName & ": Secondary K/V is " & k2 & "=" & v2, Nothing, "")
                                    ' A scene_button value that is not a whole number throws out
                                    ' of this case and ends the post through the catch.
                                    btn = Convert.ToInt32(v2)
                                    Exit For
                                End If
                            Next
                            ' Any non-zero number passes this test, including a negative one, and
                            ' is handed to LoadSceneControllerInfo with the device.
                            If btn <> 0 Then
                                ' This case never marks the device changed. Its only visible
                                ' effect on the page is an error text when the call returns one.
                                Return_Code = zNet.gZWave.LoadSceneControllerInfo(zd, btn)
                                ' A non-empty return is shown as an error. An empty one leaves
                                ' gLastConfigError as it was.
                                If Return_Code <> "" Then
                                    gLastConfigError = Return_Code
                                End If
                            End If

                        Case "scene_name"
                            ' "0" means no saved scene was picked. A non-blank name that does not
                            ' start with "ManualScene_" is switched over by Scene_KeepManual, and
                            ' Scene is re-read afterwards.
                            If value = "0" Then
                                ' When the device's scene name is blank or already starts with
                                ' "ManualScene_", choosing "0" changes nothing.
                                If Not String.IsNullOrEmpty(zd.ZWData.SceneName.Trim) And Not zd.ZWData.SceneName.StartsWith("ManualScene_") Then
                                    zd.ZWData.Scene_KeepManual()
                                    Scene = zd.ZWData.Scene
                                End If

                            Else
                                ' Scene is re-read after the name changes, before any use.
                                zd.ZWData.SceneName = value.Trim
                                Scene = zd.ZWData.Scene
                                ' The saved scene number is read only after the new name has been
                                ' set and the scene re-read, so it applies to the scene that the
                                ' new name selects.
                                For i2 = 0 To parts.Count - 1
                                    k2 = parts.GetKey(i2)
                                    v2 = parts.Item(k2)
                                    v2 = v2.Trim

                                    If k2 Is Nothing Then Continue For
                                    If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                    If k2 = "action" And v2 = "updatetime" Then Continue For
                                    ' This key test lower-cases the field name, so its casing in
                                    ' the form does not matter.
                                    If k2.ToLower = "saved_scene_number" Then
                                        If gDebugLog Then Util.LogDebug(lastKeyName & ": Secondary K/V is " & k2 & "=" & v2, Nothing, "")
                                        Try
                                            ' The saved scene number is applied only to a manual
                                            ' scene, and a bad number is ignored. Only the first
                                            ' saved_scene_number field is read.
                                            If Scene IsNot Nothing Then If Scene.IsManual Then Scene.HomeScene = Convert.ToInt32(v2.Trim)
                                        Catch ex As Exception

                                        End Try
                                        Exit For
                                    End If
                                Next
                            End If
                        ' Parameter 1 with size argument 0. A value that returns a code is queued
                        ' for the next wake-up without a size.
                        Case "set_861_delta"
                            ' Reads field 861_delta_value. A value that is not a whole number
                            ' throws at the send, before anything is queued, and ends the post.
                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                If k2 = "861_delta_value" Then
                                    If gDebugLog Then Util.LogDebug(lastKeyName & ": Secondary K/V is " & k2 & "=" & v2, Nothing, "")
                                    ' The value is converted separately for the send, the queue
                                    ' item and the multi-config call. All three read the same
                                    ' unchanged v2, so they agree on the number.
                                    Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 1, Convert.ToInt32(v2), 0)
                                    gLastConfigError = Return_Code
                                    If Return_Code <> "" Then
                                        If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue()
                                        Dim wakeUpCItem As clsWakeUp_Queue_Item = New clsWakeUp_Queue_Item
                                        wakeUpCItem.item_type = enumWakeUp_Queue_Item_Types.CONFIG_COMMAND
                                        wakeUpCItem.config_number = 1
                                        wakeUpCItem.config_value = Convert.ToInt32(v2)
                                        zd.ZWRoot.WakeUp_CQ.Enqueue(wakeUpCItem)
                                    Else
                                        ItemsChanged = True
                                    End If
                                    ' The multi-config call runs whether the value was sent or
                                    ' queued.
                                    Util.ZWave_MultiConfig_Type_Config(zd, 1, Convert.ToInt32(v2), True)

                                    Exit For

                                End If

                            Next

                        ' Parameter 2, same flow as the delta case.
                        Case "set_861_scale"
                            ' Both this case and set_861_wakeup_send_2 write parameter 2. A post
                            ' that carries both keys sends parameter 2 twice, in key order.
                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                If k2 = "861_scale_value" Then
                                    If gDebugLog Then Util.LogDebug(lastKeyName & ": Secondary K/V is " & k2 & "=" & v2, Nothing, "")
                                    Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 2, Convert.ToInt32(v2), 0)
                                    gLastConfigError = Return_Code
                                    If Return_Code <> "" Then
                                        If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue()
                                        Dim wakeUpCItem As clsWakeUp_Queue_Item = New clsWakeUp_Queue_Item
                                        wakeUpCItem.item_type = enumWakeUp_Queue_Item_Types.CONFIG_COMMAND
                                        wakeUpCItem.config_number = 2
                                        wakeUpCItem.config_value = Convert.ToInt32(v2)
                                        zd.ZWRoot.WakeUp_CQ.Enqueue(wakeUpCItem)
                                    Else
                                        ItemsChanged = True
                                    End If
                                    Util.ZWave_MultiConfig_Type_Config(zd, 2, Convert.ToInt32(v2), True)
                                    Exit For

                                End If

                            Next
                        ' Both keys read the same "861_wakeup_send" field. "set_861_wakeup_send"
                        ' writes parameter 3 and "set_861_wakeup_send_2" writes parameter 2. The
                        ' queue item and the multi-config call follow the same choice.
                        Case "set_861_wakeup_send", "set_861_wakeup_send_2"
                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                If k2 = "861_wakeup_send" Then
                                    If gDebugLog Then Util.LogDebug(lastKeyName & ": Secondary K/V is " & k2 & "=" & v2, Nothing, "")
                                    ' The same lastKeyName test is repeated for the send, the
                                    ' queue item and the multi-config call. All three therefore
                                    ' name the same parameter, 3 or 2.
                                    If lastKeyName = "set_861_wakeup_send" Then

                                        Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 3, Convert.ToInt32(v2), 0)
                                    Else
                                        Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 2, Convert.ToInt32(v2), 0)
                                    End If
                                    gLastConfigError = Return_Code
                                    If Return_Code <> "" Then
                                        If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue()
                                        Dim wakeUpCItem As clsWakeUp_Queue_Item = New clsWakeUp_Queue_Item
                                        wakeUpCItem.item_type = enumWakeUp_Queue_Item_Types.CONFIG_COMMAND
                                        If lastKeyName = "set_861_wakeup_send" Then
                                            wakeUpCItem.config_number = 3
                                        Else
                                            wakeUpCItem.config_number = 2
                                        End If
                                        wakeUpCItem.config_value = Convert.ToInt32(v2)
                                        zd.ZWRoot.WakeUp_CQ.Enqueue(wakeUpCItem)
                                    Else
                                        ItemsChanged = True
                                    End If
                                    If lastKeyName = "set_861_wakeup_send" Then
                                        Util.ZWave_MultiConfig_Type_Config(zd, 3, Convert.ToInt32(v2), True)
                                    Else
                                        Util.ZWave_MultiConfig_Type_Config(zd, 2, Convert.ToInt32(v2), True)
                                    End If
                                    Exit For
                                End If
                            Next

                        ' The setback value must fit a byte (0 to 255). A failed conversion is
                        ' reported through gLastConfigError, but the device is still marked
                        ' changed and the raw string is still passed on.
                        Case "set_cc_setback"
                            ' No Return_Code is produced here. The stored setback and the raw text
                            ' handed to ZWave_MultiConfig_Type_ClimateControl are the only outputs
                            ' of this case.
                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                If k2 = "set_cc_value" Then
                                    If gDebugLog Then Util.LogDebug(lastKeyName & ": Secondary K/V is " & k2 & "=" & v2, Nothing, "")
                                    Try
                                        ' Convert.ToByte throws for "300" and for "-1" alike. The
                                        ' stored setback then keeps its previous value, and the
                                        ' exception text becomes the page error.
                                        zd.ZWData.Climate_Control_Setback = Convert.ToByte(v2.Trim)
                                    Catch ex As Exception
                                        gLastConfigError = ex.Message
                                    End Try
                                    ItemsChanged = True
                                    Util.ZWave_MultiConfig_Type_ClimateControl(zd, v2)
                                    Exit For
                                End If
                            Next


                        ' Parameter 1, size 1. This case and the HSM200 cases below never queue,
                        ' and they mark the device changed even when a return code is set.
                        Case "set_off_delay_linear_wapirz"
                            ' Four cases read the same off_delay field: this one, the HSM200 off
                            ' delay, the 1E off delay and set_off_delay. Each trigger key present
                            ' sends the one posted number to its own parameter, with its own size
                            ' and queue rule.
                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                If k2 = "off_delay" Then
                                    If gDebugLog Then Util.LogDebug(lastKeyName & ": Secondary K/V is " & k2 & "=" & v2, Nothing, "")
                                    'set linear off delay (valid values 0 to 120; 0 disables switch)
                                    'Size 1; value 0ff to 120

                                    Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 1, Convert.ToInt32(v2), 1)
                                    ' gLastConfigError takes the code, but the device is marked
                                    ' changed in either outcome, so a failed send is still saved.
                                    gLastConfigError = Return_Code
                                    ItemsChanged = True
                                    Util.ZWave_MultiConfig_Type_Config(zd, 1, Convert.ToInt32(v2), True)
                                    Exit For

                                End If

                            Next
                        ' Same parameter and size as the linear off delay, under a separate case
                        ' key.
                        Case "set_off_delay_hsm200"
                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                If k2 = "off_delay" Then
                                    If gDebugLog Then Util.LogDebug(lastKeyName & ": Secondary K/V is " & k2 & "=" & v2, Nothing, "")

                                    Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 1, Convert.ToInt32(v2), 1)
                                    gLastConfigError = Return_Code
                                    ItemsChanged = True
                                    Util.ZWave_MultiConfig_Type_Config(zd, 1, Convert.ToInt32(v2), True)
                                    Exit For

                                End If

                            Next
                        ' Parameter 3, size 1.
                        Case "set_light_interval_hsm200"
                            ' The HSM200 light and temperature interval cases write no debug line
                            ' but otherwise follow the same pattern as the off-delay case.
                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                If k2 = "light_interval" Then
                                    ' A value that is not a whole number throws here, before
                                    ' gLastConfigError is set, and ends the post.
                                    Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 3, Convert.ToInt32(v2), 1)
                                    gLastConfigError = Return_Code
                                    ItemsChanged = True
                                    Util.ZWave_MultiConfig_Type_Config(zd, 3, Convert.ToInt32(v2), True)
                                    Exit For
                                End If
                            Next

                        ' Parameter 4, size 1.
                        Case "set_temp_interval_hsm200"

                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                If k2 = "temp_interval" Then
                                    Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 4, Convert.ToInt32(v2), 1)
                                    gLastConfigError = Return_Code
                                    ItemsChanged = True
                                    Util.ZWave_MultiConfig_Type_Config(zd, 4, Convert.ToInt32(v2), True)
                                    Exit For
                                End If

                            Next


                        ' Parameter 2, size 1. The value is queued for the next wake-up when the
                        ' send returns a code.
                        Case "set_off_delay_1E"
                            ' The 1E cases share one flow. They send with size 1, queue the number
                            ' without a size when a code comes back, and call the multi-config
                            ' helper in both outcomes. A queued value does not mark the device
                            ' changed.
                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                If k2 = "off_delay" Then
                                    If gDebugLog Then Util.LogDebug(lastKeyName & ": Secondary K/V is " & k2 & "=" & v2, Nothing, "")
                                    Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 2, Convert.ToInt32(v2), 1)
                                    gLastConfigError = Return_Code
                                    If Return_Code <> "" Then
                                        If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue()
                                        Dim wakeUpCItem As clsWakeUp_Queue_Item = New clsWakeUp_Queue_Item
                                        wakeUpCItem.item_type = enumWakeUp_Queue_Item_Types.CONFIG_COMMAND
                                        wakeUpCItem.config_number = 2
                                        wakeUpCItem.config_value = Convert.ToInt32(v2)
                                        zd.ZWRoot.WakeUp_CQ.Enqueue(wakeUpCItem)
                                    Else
                                        ItemsChanged = True
                                    End If
                                    Util.ZWave_MultiConfig_Type_Config(zd, 2, Convert.ToInt32(v2), True)
                                    Exit For
                                End If
                            Next

                        ' Parameter 3, size 1, with the same queue-on-code flow.
                        Case "set_led_enable_1E"
                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                ' The value field here repeats the case suffix: led_enable_1E.
                                If k2 = "led_enable_1E" Then
                                    If gDebugLog Then Util.LogDebug(lastKeyName & ": Secondary K/V is " & k2 & "=" & v2, Nothing, "")
                                    Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 3, Convert.ToInt32(v2), 1)
                                    gLastConfigError = Return_Code
                                    If Return_Code <> "" Then
                                        If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue()
                                        Dim wakeUpCItem As clsWakeUp_Queue_Item = New clsWakeUp_Queue_Item
                                        wakeUpCItem.item_type = enumWakeUp_Queue_Item_Types.CONFIG_COMMAND
                                        wakeUpCItem.config_number = 3
                                        wakeUpCItem.config_value = Convert.ToInt32(v2)
                                        zd.ZWRoot.WakeUp_CQ.Enqueue(wakeUpCItem)
                                    Else
                                        ItemsChanged = True
                                    End If
                                    Util.ZWave_MultiConfig_Type_Config(zd, 3, Convert.ToInt32(v2), True)
                                    Exit For
                                End If
                            Next

                        ' Parameter 1, size 1, with the same queue-on-code flow.
                        Case "set_trigger_sensitivity_1E"
                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                ' This send uses parameter 1, which set_off_delay_linear_wapirz,
                                ' set_off_delay_hsm200 and set_off_delay_1A also write. Only the
                                ' trigger key present decides which case runs.
                                If k2 = "trigger_sensitivity_1E" Then
                                    If gDebugLog Then Util.LogDebug(lastKeyName & ": Secondary K/V is " & k2 & "=" & v2, Nothing, "")
                                    Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 1, Convert.ToInt32(v2), 1)
                                    gLastConfigError = Return_Code
                                    If Return_Code <> "" Then
                                        If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue()
                                        Dim wakeUpCItem As clsWakeUp_Queue_Item = New clsWakeUp_Queue_Item
                                        wakeUpCItem.item_type = enumWakeUp_Queue_Item_Types.CONFIG_COMMAND
                                        wakeUpCItem.config_number = 1
                                        wakeUpCItem.config_value = Convert.ToInt32(v2)
                                        zd.ZWRoot.WakeUp_CQ.Enqueue(wakeUpCItem)
                                    Else
                                        ItemsChanged = True
                                    End If
                                    Util.ZWave_MultiConfig_Type_Config(zd, 1, Convert.ToInt32(v2), True)
                                    Exit For
                                End If
                            Next
                        ' Three field forms are accepted, and the first one found in key order
                        ' wins: minutes, a day/hour/minute/second TimeSpan, or raw seconds.
                        Case "set_wakeup_interval_1E"
                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                If k2 = "wakeup_interval_1E" Then
                                    ' A minutes value that is not a whole number throws in the
                                    ' conversion below, before any send, and ends the post.
                                    If gDebugLog Then Util.LogDebug(lastKeyName & ": Secondary K/V is " & k2 & "=" & v2, Nothing, "")
                                    ' The field is in minutes and the interval is sent in seconds.
                                    ' Example: "15" becomes 900.
                                    Dim interval1 As Integer = Convert.ToInt32(Convert.ToInt32(v2.Trim()) * 60)
                                    ' The device's CommandClass_Instance goes with the interval.
                                    ' This minutes form is not checked against the device's
                                    ' minimum and maximum, unlike the TimeSpan form.
                                    Result = zd.API.App.WAKE_UP_WAKE_UP_INTERVAL_SET(zd, interval1, zd.ZWData.CommandClass_Instance)
                                    ' Bad_Data and Failure set a message. Both other results clear
                                    ' it.
                                    Select Case Result
                                        ' Every named result sets or clears gLastConfigError. A
                                        ' result not listed here leaves the previous text in
                                        ' place.
                                        Case eWakeUp_Interval_Set_Result.Bad_Data
                                            gLastConfigError = "Bad Data for Wake-Up Command"
                                        Case eWakeUp_Interval_Set_Result.Failure
                                            gLastConfigError = "Wake-Up Command FAILED"
                                        Case eWakeUp_Interval_Set_Result.Queued_Result_Unknown
                                            gLastConfigError = ""

                                        Case eWakeUp_Interval_Set_Result.Success
                                            gLastConfigError = ""

                                    End Select
                                    ' Queued when the send failed, or when the result is unknown
                                    ' and IsListener says the device is not a listener. OrElse
                                    ' skips IsListener after a Failure, but the And evaluates both
                                    ' sides, so IsListener runs for every other result. Every
                                    ' other result, Bad_Data included, marks the device changed.
                                    If Result = eWakeUp_Interval_Set_Result.Failure OrElse (Result = eWakeUp_Interval_Set_Result.Queued_Result_Unknown And Not zNet.gZWave.IsListener(zd)) Then
                                        If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue()
                                        Dim wakeUpCItem As clsWakeUp_Queue_Item = New clsWakeUp_Queue_Item
                                        wakeUpCItem.item_type = enumWakeUp_Queue_Item_Types.WAKEUP_INTERVAL
                                        wakeUpCItem.config_value = interval1
                                        zd.ZWRoot.WakeUp_CQ.Enqueue(wakeUpCItem)
                                        ' Example: 15 minutes gives interval1 900. The 900-second
                                        ' TimeSpan is formatted into the queued message shown on
                                        ' the page.
                                        Dim queuedInterval As TimeSpan = New TimeSpan(0, 0, interval1)
                                        ' Replaces the empty message set above so the page shows
                                        ' the queued interval.
                                        gLastConfigError = "Wake-Up Command FAILED to be received, so it has been queued up to be sent the next time the device wakes up to " & Util.FormatTimeSpan(queuedInterval, True, True, False)
                                    Else
                                        ' Success and Bad_Data both land here, so a rejected value
                                        ' still triggers the save.
                                        ItemsChanged = True
                                    End If

                                    Exit For

                                ElseIf k2 = "wakeup_interval_V2_TIMESPAN" Then
                                    ' The TimeSpan was parsed in the first pass under a lower-case
                                    ' comparison. This match is case-sensitive on
                                    ' "wakeup_interval_V2_TIMESPAN".
                                    If gDebugLog Then Util.LogDebug(lastKeyName & ": Secondary K/V is " & k2 & "=" & v2, Nothing, "")
                                    'TimeSpan in seconds
                                    Dim NewInterval As TimeSpan = New TimeSpan(Day, Hour, Minute, Second)
                                    ' When proceed ends False, nothing is sent or queued and only
                                    ' the limit message remains.
                                    Dim proceed As Boolean = True

                                    Dim Interval_Seconds As Integer
                                    ' Example: components 1, 2, 3 and 4 give 86400 + 7200 + 180 +
                                    ' 4 = 93784 seconds.
                                    Interval_Seconds = Convert.ToInt32(NewInterval.TotalSeconds)

                                    ' Limits are checked only when the device's wake-up
                                    ' capabilities are marked valid. Otherwise any interval is
                                    ' sent.
                                    If zd.ZWRoot.WakeUp_Support.ValidData Then
                                        ' Both bounds are tested one after the other, and the
                                        ' later message overwrites the earlier one. Example: with
                                        ' a maximum of 86400, the 93784 seconds from "1.02:03:04"
                                        ' sets proceed False and nothing is sent.
                                        If Interval_Seconds > zd.ZWRoot.WakeUp_Support.Maximum_Time Then
                                            gLastConfigError = "Value specified exceeded the MAXIMUM time allowed."
                                            proceed = False
                                        End If
                                        If Interval_Seconds < zd.ZWRoot.WakeUp_Support.Minimum_Time Then
                                            gLastConfigError = "Value specified is less than the MINIMUM time allowed."
                                            proceed = False
                                        End If
                                    End If

                                    If proceed Then
                                        ' The validated seconds are sent with the device's command
                                        ' class instance. The message handling below matches the
                                        ' minutes form.
                                        Result = zd.API.App.WAKE_UP_WAKE_UP_INTERVAL_SET(zd, Interval_Seconds, zd.ZWData.CommandClass_Instance)
                                        Select Case Result
                                            Case eWakeUp_Interval_Set_Result.Bad_Data
                                                gLastConfigError = "Bad Data for Wake-Up Command"
                                            Case eWakeUp_Interval_Set_Result.Failure
                                                gLastConfigError = "Wake-Up Command FAILED"
                                            Case eWakeUp_Interval_Set_Result.Queued_Result_Unknown
                                                gLastConfigError = ""

                                            Case eWakeUp_Interval_Set_Result.Success
                                                gLastConfigError = ""

                                        End Select
                                        ' Same queue rule as the minutes form, queued with the
                                        ' seconds value. Here a queued result leaves the message
                                        ' empty.
                                        If Result = eWakeUp_Interval_Set_Result.Failure OrElse (Result = eWakeUp_Interval_Set_Result.Queued_Result_Unknown And Not zNet.gZWave.IsListener(zd)) Then
                                            If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue()
                                            Dim wakeUpCItem As clsWakeUp_Queue_Item = New clsWakeUp_Queue_Item
                                            wakeUpCItem.item_type = enumWakeUp_Queue_Item_Types.WAKEUP_INTERVAL
                                            wakeUpCItem.config_value = Interval_Seconds
                                            zd.ZWRoot.WakeUp_CQ.Enqueue(wakeUpCItem)
                                        Else
                                            ItemsChanged = True
                                        End If
                                    End If
                                    Exit For

                                ElseIf k2 = "wakeup_interval_V2_1E" Then
                                    ' The conversion runs before the send and again for the queue
                                    ' item. Text that is not a whole number throws at the first
                                    ' one and ends the post.
                                    If gDebugLog Then Util.LogDebug(lastKeyName & ": Secondary K/V is " & k2 & "=" & v2, Nothing, "")
                                    ' This form is already in seconds and is not checked against
                                    ' the device limits.
                                    Result = zd.API.App.WAKE_UP_WAKE_UP_INTERVAL_SET(zd, Convert.ToInt32(v2), zd.ZWData.CommandClass_Instance)
                                    Select Case Result
                                        Case eWakeUp_Interval_Set_Result.Bad_Data
                                            gLastConfigError = "Bad Data for Wake-Up Command"
                                        Case eWakeUp_Interval_Set_Result.Failure
                                            gLastConfigError = "Wake-Up Command FAILED"
                                        Case eWakeUp_Interval_Set_Result.Queued_Result_Unknown
                                            gLastConfigError = ""

                                        Case eWakeUp_Interval_Set_Result.Success
                                            gLastConfigError = ""

                                    End Select
                                    If Result = eWakeUp_Interval_Set_Result.Failure OrElse (Result = eWakeUp_Interval_Set_Result.Queued_Result_Unknown And Not zNet.gZWave.IsListener(zd)) Then
                                        If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue()
                                        Dim wakeUpCItem As clsWakeUp_Queue_Item = New clsWakeUp_Queue_Item
                                        wakeUpCItem.item_type = enumWakeUp_Queue_Item_Types.WAKEUP_INTERVAL
                                        wakeUpCItem.config_value = Convert.ToInt32(v2)
                                        zd.ZWRoot.WakeUp_CQ.Enqueue(wakeUpCItem)
                                    Else
                                        ItemsChanged = True
                                    End If
                                    Exit For
                                End If
                            Next
                        ' Parameter 6, size 1, queued when the send returns a code.
                        Case "set_power_on_level_1E"
                            ' The power-on level comes from a field named device_act. When a code
                            ' comes back, it is also written to the console before the value is
                            ' queued for parameter 6.
                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                If k2 = "device_act" Then
                                    If gDebugLog Then Util.LogDebug(lastKeyName & ": Secondary K/V is " & k2 & "=" & v2, Nothing, "")
                                    Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 6, Convert.ToInt32(v2), 1)

                                    gLastConfigError = Return_Code
                                    If Return_Code <> "" Then
                                        Console.WriteLine("SetConfiguration Response is " & Return_Code)
                                        If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue()
                                        Dim wakeUpCItem As clsWakeUp_Queue_Item = New clsWakeUp_Queue_Item
                                        wakeUpCItem.item_type = enumWakeUp_Queue_Item_Types.CONFIG_COMMAND
                                        wakeUpCItem.config_number = 6
                                        wakeUpCItem.config_value = Convert.ToInt32(v2)
                                        zd.ZWRoot.WakeUp_CQ.Enqueue(wakeUpCItem)
                                    Else
                                        ItemsChanged = True
                                    End If
                                    Util.ZWave_MultiConfig_Type_Config(zd, 6, Convert.ToInt32(v2), True)


                                    Exit For
                                End If

                            Next
                        ' Parameter 5, size 1, same flow.
                        Case "set_no_sleep_1E"
                            ' The no-sleep value comes from no_sleep_value_1E. The console line
                            ' and the queueing match the power-on level case.
                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                If k2 = "no_sleep_value_1E" Then
                                    If gDebugLog Then Util.LogDebug(lastKeyName & ": Secondary K/V is " & k2 & "=" & v2, Nothing, "")
                                    Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 5, Convert.ToInt32(v2), 1)
                                    gLastConfigError = Return_Code
                                    If Return_Code <> "" Then
                                        Console.WriteLine("SetConfiguration Response is " & Return_Code)
                                        If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue()
                                        Dim wakeUpCItem As clsWakeUp_Queue_Item = New clsWakeUp_Queue_Item
                                        wakeUpCItem.item_type = enumWakeUp_Queue_Item_Types.CONFIG_COMMAND
                                        wakeUpCItem.config_number = 5
                                        wakeUpCItem.config_value = Convert.ToInt32(v2)
                                        zd.ZWRoot.WakeUp_CQ.Enqueue(wakeUpCItem)
                                    Else
                                        ItemsChanged = True
                                    End If
                                    Util.ZWave_MultiConfig_Type_Config(zd, 5, Convert.ToInt32(v2), True)
                                    Exit For
                                End If

                            Next
                        ' Sends a Switch All set instead of a configuration parameter. The value
                        ' must be 0..255 for CByte and is then cast to the mode enum. The device
                        ' is marked changed regardless of the return.
                        Case "set_all_on_off"
                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                If k2 = "all_on_off" Then
                                    If gDebugLog Then Util.LogDebug(lastKeyName & ": Secondary K/V is " & k2 & "=" & v2, Nothing, "")
                                    ' The node goes in as text from zd.Node_ID. The value passes
                                    ' through Int32 and then Byte, so "300" throws an
                                    ' OverflowException and ends the post. The last argument is
                                    ' passed as -1.
                                    Return_Code = zd.API.App.SWITCH_ALL_SWITCH_ALL_SET(zd.Node_ID.ToString, CType(CByte(Convert.ToInt32(v2)), SWITCH_ALL_SET_MODE), -1)
                                    ItemsChanged = True
                                    gLastConfigError = Return_Code
                                    Exit For

                                End If

                            Next
                        ' Parameter 1, size 1. Never queued and always marked changed. The 1A
                        ' cases pass False to the multi-config call.
                        Case "set_off_delay_1A"
                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                ' This field name differs from the shared off_delay field, so only
                                ' this case reads it.
                                If k2 = "off_delay_1A" Then

                                    If gDebugLog Then Util.LogDebug(lastKeyName & ": Secondary K/V is " & k2 & "=" & v2, Nothing, "")

                                    ' Parameter 1 with size 1. The return code is shown, but the
                                    ' device is marked changed regardless.
                                    Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 1, Convert.ToInt32(v2), 1)
                                    ItemsChanged = True
                                    gLastConfigError = Return_Code
                                    Util.ZWave_MultiConfig_Type_Config(zd, 1, Convert.ToInt32(v2), False)
                                    Exit For

                                End If

                            Next
                        ' Parameter 6, size argument 0.
                        Case "set_panic_enable_1A"
                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                If k2 = "panic_enable_1A" Then

                                    If gDebugLog Then Util.LogDebug(lastKeyName & ": Secondary K/V is " & k2 & "=" & v2, Nothing, "")
                                    ' Unlike the other 1A sends, this one passes 0 as the size
                                    ' argument.
                                    Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 6, Convert.ToInt32(v2), 0)
                                    ItemsChanged = True
                                    gLastConfigError = Return_Code
                                    Util.ZWave_MultiConfig_Type_Config(zd, 6, Convert.ToInt32(v2), False)

                                    Exit For

                                End If
                            Next

                        ' Parameter 2, size 1.
                        Case "set_on_time_1A"
                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                If k2 = "on_time_1A" Then
                                    If gDebugLog Then Util.LogDebug(lastKeyName & ": Secondary K/V is " & k2 & "=" & v2, Nothing, "")
                                    Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 2, Convert.ToInt32(v2), 1)
                                    ItemsChanged = True
                                    gLastConfigError = Return_Code
                                    Util.ZWave_MultiConfig_Type_Config(zd, 2, Convert.ToInt32(v2), False)
                                    Exit For
                                End If
                            Next

                        ' Parameter 3, size 1. This case does not mark the device changed.
                        Case "set_off_time_1A"
                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                If k2 = "off_time_1A" Then

                                    If gDebugLog Then Util.LogDebug(lastKeyName & ": Secondary K/V is " & k2 & "=" & v2, Nothing, "")
                                    Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 3, Convert.ToInt32(v2), 1)
                                    ' With no ItemsChanged here, a post whose only change is this
                                    ' value is not saved, although the send and the multi-config
                                    ' call both run.
                                    gLastConfigError = Return_Code
                                    Util.ZWave_MultiConfig_Type_Config(zd, 3, Convert.ToInt32(v2), False)
                                    Exit For

                                End If

                            Next

                        ' Parameter 7, size 1.
                        Case "set_ramp_rate_1A"
                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                If k2 = "ramp_rate_1A" Then

                                    If gDebugLog Then Util.LogDebug(lastKeyName & ": Secondary K/V is " & k2 & "=" & v2, Nothing, "")
                                    Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 7, Convert.ToInt32(v2), 1)
                                    ItemsChanged = True
                                    gLastConfigError = Return_Code
                                    Util.ZWave_MultiConfig_Type_Config(zd, 7, Convert.ToInt32(v2), False)
                                    Exit For
                                End If
                            Next
                        ' Parameter 5, size argument 0.
                        Case "set_power_on_level_1A"
                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                If k2 = "power_on_level_1A" Then

                                    If gDebugLog Then Util.LogDebug(lastKeyName & ": Secondary K/V is " & k2 & "=" & v2, Nothing, "")
                                    ' Parameter 5 with size argument 0. It is marked changed and
                                    ' mirrored with False, like the other 1A cases.
                                    Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 5, Convert.ToInt32(v2), 0)
                                    ItemsChanged = True
                                    gLastConfigError = Return_Code
                                    Util.ZWave_MultiConfig_Type_Config(zd, 5, Convert.ToInt32(v2), False)
                                    Exit For
                                End If
                            Next
                        ' Parameter 1, size argument 0.
                        Case "set_power_on_level_3C"
                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                If k2 = "power_on_level_3C" Then

                                    If gDebugLog Then Util.LogDebug(lastKeyName & ": Secondary K/V is " & k2 & "=" & v2, Nothing, "")

                                    ' The log line names the node through zd.Node_ID before the
                                    ' send.
                                    Util.LogInfo("Changing Hawking Power-On Level for Node " & zd.Node_ID.ToString, Nothing, "")
                                    Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 1, Convert.ToInt32(v2), 0)
                                    ItemsChanged = True
                                    gLastConfigError = Return_Code
                                    Util.ZWave_MultiConfig_Type_Config(zd, 1, Convert.ToInt32(v2), True)
                                    Exit For
                                End If
                            Next

                        ' Parameter 80, size 1.
                        Case "set_aeonsew_notify"
                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                If k2 = "aeonsew_notify" Then

                                    If gDebugLog Then Util.LogDebug(lastKeyName & ": Secondary K/V is " & k2 & "=" & v2, Nothing, "")

                                    Util.LogInfo("Changing Aeon Labs SEW notification setting for node " & zd.Node_ID.ToString, Nothing, "")
                                    ' Parameter 80 with size 1. The device is marked changed in
                                    ' either outcome, and the value is mirrored with True.
                                    Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 80, Convert.ToInt32(v2), 1)
                                    ItemsChanged = True
                                    gLastConfigError = Return_Code
                                    Util.ZWave_MultiConfig_Type_Config(zd, 80, Convert.ToInt32(v2), True)
                                    Exit For
                                End If
                            Next

                        ' Parameter 1, size 2.
                        Case "set_aeonhem_volt"
                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                If k2 = "aeonhem_volt" Then

                                    If gDebugLog Then Util.LogDebug(lastKeyName & ": Secondary K/V is " & k2 & "=" & v2, Nothing, "")

                                    Util.LogInfo("Changing Aeon Labs HME Voltage setting for node " & zd.Node_ID.ToString, Nothing, "")

                                    ' Size 2, so the posted number is sent as a two-byte value on
                                    ' parameter 1.
                                    Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 1, Convert.ToInt32(v2), 2)
                                    ItemsChanged = True
                                    gLastConfigError = Return_Code
                                    Util.ZWave_MultiConfig_Type_Config(zd, 1, Convert.ToInt32(v2), True)
                                    Exit For
                                End If
                            Next

                        ' No form value is read. Parameter 100 is written with the fixed value 69,
                        ' size 4, and is not mirrored to the multi-config call.
                        Case "set_aeonhem_resetgroups"
                            'Cannot use the Aeon Labs setting since the actual parameters are different...
                            Util.LogInfo("Resetting Aeon Labs Report Information setting to default for node " & zd.Node_ID.ToString, Nothing, "")

                            ' The value 69 and size 4 are fixed. No form field is needed, and no
                            ' conversion can fail in this case.
                            Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 100, 69, 4)
                            ItemsChanged = True
                            gLastConfigError = Return_Code
                            '=4 bytes

                        Case "set_aeonhem_group_1"
                            ' Group bitmask: every field starting with "AS1_" is ORed in, so
                            ' checked boxes with values 2 and 32 give 34. No checked boxes gives
                            ' 0.
                            Dim cc As Integer = 0
                            ' cc accumulates across every AS1_ key in the post. The send happens
                            ' once, after the loop.
                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                If k2.Trim.StartsWith("AS1_") Then
                                    If gDebugLog Then Util.LogDebug(lastKeyName & ": Secondary K/V is " & k2 & "=" & v2, Nothing, "")
                                    ' A value that is not a whole number throws here and ends the
                                    ' post. So does a field name posted twice, because it reads
                                    ' back as a single joined string such as "2,32".
                                    cc = cc Or Convert.ToInt32(v2.Trim)
                                End If
                            Next

                            ' Hex(34) gives "22", so this log line reads 0x22. It is written
                            ' before any widening, so it shows the mask as posted.
                            Util.LogInfo("Changing Aeon Labs Auto-Reporting Group 1 information setting for node " & zd.Node_ID.ToString & " to value 0x" & Hex(cc), Nothing, "")
                            ' On the energy power strip only the exact masks 2, 32 and 34 are
                            ' widened. 2 becomes 126, 32 becomes 32256, and 34 becomes 32382,
                            ' which is 126 Or 32256. Every other combination, and every value on
                            ' other devices, is sent unchanged.
                            If clsZwave.IsAEONEnergyPowerStrip(zd) Then
                                If cc = 2 Then
                                    cc = 126
                                ElseIf cc = 32 Then
                                    cc = 32256
                                ElseIf cc = 34 Then
                                    cc = 32382
                                End If
                            Else
                                'HEM
                            End If
                            ' Parameter 101, size 4.
                            Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 101, cc, 4)
                            ' The device is marked changed regardless of the return code. The
                            ' multi-config call receives the mask after any widening.
                            ItemsChanged = True
                            gLastConfigError = Return_Code
                            Util.ZWave_MultiConfig_Type_Config(zd, 101, cc, True)
                            '=4 bytes


                        Case "set_aeonhem_group_2"
                            ' Same bitmask build from "AS2_" fields, written to parameter 102 with
                            ' no device-specific widening.
                            Dim cc As Integer = 0
                            ' cc restarts at 0 for group 2, so group 1 bits from the same post are
                            ' not carried over.
                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                If k2.Trim.StartsWith("AS2_") Then
                                    If gDebugLog Then Util.LogDebug(lastKeyName & ": Secondary K/V is " & k2 & "=" & v2, Nothing, "")
                                    cc = cc Or Convert.ToInt32(v2.Trim)
                                End If
                            Next

                            Util.LogInfo("Changing Aeon Labs Auto-Reporting Group 2 information setting for node " & zd.Node_ID.ToString & " to value 0x" & Hex(cc), Nothing, "")

                            ' Parameter 102 with size 4. The mask sent is the one logged above.
                            Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 102, cc, 4)
                            ItemsChanged = True
                            gLastConfigError = Return_Code
                            Util.ZWave_MultiConfig_Type_Config(zd, 102, cc, True)
                            '=4 bytes

                        Case "set_aeonhem_group_3"
                            ' Same bitmask build from "AS3_" fields, written to parameter 103.
                            Dim cc As Integer = 0
                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                If k2.Trim.StartsWith("AS3_") Then
                                    If gDebugLog Then Util.LogDebug(lastKeyName & ": Secondary K/V is " & k2 & "=" & v2, Nothing, "")
                                    cc = cc Or Convert.ToInt32(v2.Trim)
                                End If
                            Next

                            Util.LogInfo("Changing Aeon Labs Auto-Reporting Group 3 information setting for node " & zd.Node_ID.ToString & " to value 0x" & Hex(cc), Nothing, "")
                            ' Parameter 103 with size 4, marked changed and mirrored with True
                            ' like the other group cases.
                            Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 103, cc, 4)
                            ItemsChanged = True
                            gLastConfigError = Return_Code
                            Util.ZWave_MultiConfig_Type_Config(zd, 103, cc, True)
                            '=4 bytes


                        Case "set_aeonhem_reportchange_3"
                            ' Checkbox: "ON" gives 1; any other value or an absent field gives 0.
                            ' Parameter 3, size 1. This case and the next one neither set
                            ' gLastConfigError nor mark the device changed.
                            Dim cc As Integer = 0
                            ' The loop has no Exit For, so every report_change_3 key is checked.
                            ' cc can only move from 0 to 1.
                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                If k2 = "report_change_3" Then
                                    ' Browsers do not post unchecked boxes, so an unchecked box is
                                    ' simply absent and cc stays 0.
                                    If v2 = "ON" Then cc = 1
                                End If
                            Next
                            ' The result stays in Return_Code only. gLastConfigError keeps
                            ' whatever an earlier case set.
                            Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 3, cc, 1)

                        ' Same checkbox rule, written to parameter 90.
                        Case "set_aeonhem_reportchange_90"
                            Dim cc As Integer = 0
                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                If k2 = "report_change_90" Then
                                    If v2 = "ON" Then cc = 1
                                End If
                            Next
                            ' Parameter 90 is written with 0 or 1 and size 1. As with the
                            ' parameter 3 case, neither the error text nor ItemsChanged is
                            ' touched.
                            Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 90, cc, 1)

                        ' Parameter 110 with the fixed value 69, size 4. No form field is read.
                        Case "set_aeonhem_resettime"
                            Util.LogInfo("Resetting Aeon Labs HME Report Interval setting to default for node " & zd.Node_ID.ToString, Nothing, "")
                            ' Parameter 110 is reset with the fixed value 69 and size 4. No form
                            ' field is read.
                            Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 110, 69, 4)
                            '69 seconds
                            ItemsChanged = True
                            gLastConfigError = Return_Code
                        ' Parameter 111, size 4, logged as seconds.
                        Case "set_aeonhem_time_1"
                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                If k2 = "aeonhem_time_1" Then
                                    If gDebugLog Then Util.LogDebug(lastKeyName & ": Secondary K/V is " & k2 & "=" & v2, Nothing, "")
                                    ' v2 is converted for this log line before the send. A value
                                    ' that is not a number therefore throws here, before anything
                                    ' reaches the device.
                                    Util.LogInfo("Changing Aeon Labs Auto-Reporting Group 1 interval setting for node " & zd.Node_ID.ToString & " to " & Convert.ToInt32(v2).ToString & " seconds.", Nothing, "")

                                    ' Size 4, so values above 65535 are passed on without a range
                                    ' check in this method.
                                    Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 111, Convert.ToInt32(v2), 4)
                                    ItemsChanged = True
                                    gLastConfigError = Return_Code

                                    Util.ZWave_MultiConfig_Type_Config(zd, 111, Convert.ToInt32(v2), True)
                                    Exit For
                                End If
                            Next

                        ' Parameter 112, size 4.
                        Case "set_aeonhem_time_2"
                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                If k2 = "aeonhem_time_2" Then
                                    If gDebugLog Then Util.LogDebug(lastKeyName & ": Secondary K/V is " & k2 & "=" & v2, Nothing, "")
                                    Util.LogInfo("Changing Aeon Labs Auto-Reporting Group 2 interval setting for node " & zd.Node_ID.ToString & " to " & Convert.ToInt32(v2).ToString & " seconds.", Nothing, "")

                                    ' Parameter 112 with size 4. The same convert-log-send order
                                    ' means a bad value stops before the send.
                                    Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 112, Convert.ToInt32(v2), 4)
                                    ItemsChanged = True
                                    gLastConfigError = Return_Code

                                    Util.ZWave_MultiConfig_Type_Config(zd, 112, Convert.ToInt32(v2), True)
                                    Exit For
                                End If
                            Next

                        ' Parameter 113, size 4.
                        Case "set_aeonhem_time_3"
                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                If k2 = "aeonhem_time_3" Then
                                    If gDebugLog Then Util.LogDebug(lastKeyName & ": Secondary K/V is " & k2 & "=" & v2, Nothing, "")
                                    Util.LogInfo("Changing Aeon Labs Auto-Reporting Group 3 interval setting for node " & zd.Node_ID.ToString & " to " & Convert.ToInt32(v2).ToString & " seconds.", Nothing, "")

                                    ' Parameter 113 with size 4. The group 3 interval is marked
                                    ' changed and mirrored like the others.
                                    Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 113, Convert.ToInt32(v2), 4)
                                    ItemsChanged = True
                                    gLastConfigError = Return_Code

                                    Util.ZWave_MultiConfig_Type_Config(zd, 113, Convert.ToInt32(v2), True)
                                    Exit For
                                End If
                            Next

                        ' Parameter 6, size 2.
                        Case "set_fibaro_no_motion_time"
                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                If k2 = "fibaro_no_motion_time" Then

                                    If gDebugLog Then Util.LogDebug(lastKeyName & ": Secondary K/V is " & k2 & "=" & v2, Nothing, "")
                                    ' The log converts v2 first. A value that is not a number ends
                                    ' the post before the size-2 send to parameter 6.
                                    Util.LogInfo("Changing Fibaro Motion Detector timeout interval setting for node " & zd.Node_ID.ToString & " to " & Convert.ToInt32(v2).ToString & " seconds.", Nothing, "")
                                    Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 6, Convert.ToInt32(v2), 2)
                                    ' seconds
                                    ItemsChanged = True
                                    gLastConfigError = Return_Code

                                    Util.ZWave_MultiConfig_Type_Config(zd, 6, Convert.ToInt32(v2), True)
                                    Exit For
                                End If
                            Next

                        ' Parameter 24, size 1.
                        Case "set_fibaro_tamper_mode"
                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                If k2 = "fibaro_tamper_mode" Then
                                    ' The tamper mode is logged without the debug line. A value
                                    ' that is not a number throws in this log call.
                                    Util.LogInfo("Changing Fibaro tamper mode setting for node " & zd.Node_ID.ToString & " to " & Convert.ToInt32(v2).ToString, Nothing, "")
                                    Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 24, Convert.ToInt32(v2), 1)
                                    ItemsChanged = True
                                    gLastConfigError = Return_Code

                                    Util.ZWave_MultiConfig_Type_Config(zd, 24, Convert.ToInt32(v2), True)
                                    Exit For
                                End If
                            Next

                        ' Parameter 22, size 1.
                        Case "set_fibaro_tamper_reset_delay"
                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                If k2 = "fibaro_tamper_reset_delay" Then
                                    Util.LogInfo("Changing Fibaro tamper alarm reset delay setting for node " & zd.Node_ID.ToString & " to " & Convert.ToInt32(v2).ToString & " seconds", Nothing, "")
                                    ' Parameter 22 with size 1. The delay is logged in seconds as
                                    ' posted.
                                    Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 22, Convert.ToInt32(v2), 1)
                                    ItemsChanged = True
                                    gLastConfigError = Return_Code

                                    Util.ZWave_MultiConfig_Type_Config(zd, 22, Convert.ToInt32(v2), True)
                                    Exit For
                                End If
                            Next

                        ' Capped at 121 with no lower bound, so 150 is sent as 121. Parameter 20,
                        ' size 1.
                        Case "set_fibaro_vibration_sensitivity"
                            ' vibration_sens is assigned only when the field is found. Without the
                            ' field, nothing is logged or sent.
                            Dim vibration_sens As Integer
                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                If k2 = "fibaro_vibration_sensitivity" Then
                                    vibration_sens = Convert.ToInt32(v2)
                                    If vibration_sens > 121 Then vibration_sens = 121
                                    Util.LogInfo("Changing Fibaro vibration/tamper sensitivity setting for node " & zd.Node_ID.ToString & " to " & vibration_sens.ToString, Nothing, "")
                                    ' The capped value, not the posted text, is what reaches both
                                    ' the send and the multi-config call.
                                    Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 20, vibration_sens, 1)
                                    ItemsChanged = True
                                    gLastConfigError = Return_Code

                                    Util.ZWave_MultiConfig_Type_Config(zd, 20, vibration_sens, True)
                                    Exit For
                                End If
                            Next

                        ' Clamped to 8..255 before sending, so 3 becomes 8. Parameter 1, size 1.
                        Case "set_fibaro_motion_sensitivity"
                            Dim fibm_sens As Integer
                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                If k2 = "fibaro_motion_sensitivity" Then
                                    fibm_sens = Convert.ToInt32(v2)
                                    ' Example: 300 is sent as 255. The two tests run upper bound
                                    ' first, then lower bound.
                                    If fibm_sens > 255 Then fibm_sens = 255
                                    If fibm_sens < 8 Then fibm_sens = 8
                                    Util.LogInfo("Changing Fibaro motion sensitivity setting for node " & zd.Node_ID.ToString & " to " & fibm_sens.ToString, Nothing, "")
                                    Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 1, fibm_sens, 1)
                                    ItemsChanged = True
                                    gLastConfigError = Return_Code

                                    Util.ZWave_MultiConfig_Type_Config(zd, 1, fibm_sens, True)
                                    Exit For
                                End If
                            Next


                        ' Clamped to 0..100. Parameter 81, size 1.
                        Case "set_fibaro_led_brightness"
                            Dim led_sens As Integer
                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                If k2 = "fibaro_led_brightness" Then
                                    led_sens = Convert.ToInt32(v2)
                                    ' Example: 150 is sent as 100 and -5 as 0. The clamped value
                                    ' is also what gets logged and mirrored.
                                    If led_sens > 100 Then led_sens = 100
                                    If led_sens < 0 Then led_sens = 0
                                    Util.LogInfo("Changing Fibaro led brightness setting for node " & zd.Node_ID.ToString & " to " & led_sens.ToString, Nothing, "")
                                    Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 81, led_sens, 1)
                                    ItemsChanged = True
                                    gLastConfigError = Return_Code

                                    Util.ZWave_MultiConfig_Type_Config(zd, 81, led_sens, True)
                                    Exit For
                                End If
                            Next
                        ' Parameter 3, size 2.
                        Case "set_aeonms_time"
                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                If k2 = "aeonms_time" Then
                                    If gDebugLog Then Util.LogDebug(lastKeyName & ": Secondary K/V is " & k2 & "=" & v2, Nothing, "")
                                    Util.LogInfo("Changing Aeon Labs Motion Detector timeout interval setting for node " & zd.Node_ID.ToString & " to " & Convert.ToInt32(v2).ToString & " seconds.", Nothing, "")
                                    ' Parameter 3 with size 2. The timeout is logged in seconds
                                    ' before the send.
                                    Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 3, Convert.ToInt32(v2), 2)
                                    ' seconds
                                    ItemsChanged = True
                                    gLastConfigError = Return_Code

                                    Util.ZWave_MultiConfig_Type_Config(zd, 3, Convert.ToInt32(v2), True)
                                    Exit For
                                End If
                            Next

                        ' Parameter 4, size 1. A value of 1 is logged as enable and any other
                        ' value as disable.
                        Case "set_aeonms_sensor"
                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                If k2 = "aeonms_sensor" Then
                                    If gDebugLog Then Util.LogDebug(lastKeyName & ": Secondary K/V is " & k2 & "=" & v2, Nothing, "")
                                    ' The log line converts v2 first, so a value that is not a
                                    ' number throws there, before the send to parameter 4.
                                    Util.LogInfo("Changing Aeon Labs Multi-Sensor setting for node " & zd.Node_ID.ToString & " to " & IIf(Convert.ToInt32(v2) = 1, "ENABLE", "DISABLE") & " the motion detector.", Nothing, "")
                                    Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 4, Convert.ToInt32(v2), 1)

                                    ItemsChanged = True
                                    gLastConfigError = Return_Code

                                    Util.ZWave_MultiConfig_Type_Config(zd, 4, Convert.ToInt32(v2), True)
                                    Exit For
                                End If

                            Next

                        ' Parameter 81, size 1.
                        Case "set_aeon_ledmode"
                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                If k2 = "aeon_ledmode" Then

                                    ' The raw text goes into the log. A value that is not a number
                                    ' then throws at the send, after the log line was written.
                                    Util.LogInfo("Changing Aeon Labs SmartSwitch 6 LED mode setting for node " & zd.Node_ID.ToString & " to " & v2, Nothing, "")
                                    Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 81, Convert.ToInt32(v2), 1)
                                    ItemsChanged = True
                                    gLastConfigError = Return_Code

                                    Util.ZWave_MultiConfig_Type_Config(zd, 81, Convert.ToInt32(v2), True)
                                    Exit For
                                End If
                            Next



                        ' Parameter 18, size argument 0, queued when the send returns a code.
                        Case "set_off_delay"
                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                If k2 = "off_delay" Then
                                    If gDebugLog Then Util.LogDebug(lastKeyName & ": Secondary K/V is " & k2 & "=" & v2, Nothing, "")
                                    ' Parameter 18 with size argument 0. This case reads the
                                    ' shared off_delay field and, unlike the other off-delay
                                    ' cases, queues on a returned code.
                                    Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 18, Convert.ToInt32(v2), 0)
                                    gLastConfigError = Return_Code
                                    If Return_Code <> "" Then
                                        If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue()
                                        Dim wakeUpCItem As clsWakeUp_Queue_Item = New clsWakeUp_Queue_Item
                                        wakeUpCItem.item_type = enumWakeUp_Queue_Item_Types.CONFIG_COMMAND
                                        wakeUpCItem.config_number = 18
                                        wakeUpCItem.config_value = Convert.ToInt32(v2)
                                        zd.ZWRoot.WakeUp_CQ.Enqueue(wakeUpCItem)
                                    Else
                                        ItemsChanged = True
                                    End If
                                    Util.ZWave_MultiConfig_Type_Config(zd, 18, Convert.ToInt32(v2), True)
                                    Exit For
                                End If
                            Next

                        ' Parameter 3, size 1.
                        Case "set_led"
                            ' This case is also reached by keys such as "set_led:3", after the
                            ' colon cut above.
                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                If k2 = "led_always_on" Then
                                    If gDebugLog Then Util.LogDebug(lastKeyName & ": Secondary K/V is " & k2 & "=" & v2, Nothing, "")
                                    Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 3, Convert.ToInt32(v2), 1)
                                    ItemsChanged = True
                                    gLastConfigError = Return_Code
                                    Util.ZWave_MultiConfig_Type_Config(zd, 3, Convert.ToInt32(v2), False)
                                    Exit For
                                End If
                            Next

                        ' Parameter 29, size 1.
                        Case "set_loadsense"
                            ' This case and set_current_sense both write parameter 29. A post with
                            ' both keys sends it twice, in key order.
                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                If k2 = "loadsense_on" Then
                                    If gDebugLog Then Util.LogDebug(lastKeyName & ": Secondary K/V is " & k2 & "=" & v2, Nothing, "")
                                    Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 29, Convert.ToInt32(v2), 1)
                                    ItemsChanged = True
                                    gLastConfigError = Return_Code
                                    Util.ZWave_MultiConfig_Type_Config(zd, 29, Convert.ToInt32(v2), False)
                                    Exit For
                                End If
                            Next
                        ' Parameter 4, size 1.
                        Case "set_switch_reverse"
                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                If k2 = "switch_reverse" Then
                                    If gDebugLog Then Util.LogDebug(lastKeyName & ": Secondary K/V is " & k2 & "=" & v2, Nothing, "")
                                    ' Parameter 4 with size 1. It is marked changed whatever the
                                    ' return, and mirrored with False.
                                    Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 4, Convert.ToInt32(v2), 1)
                                    ItemsChanged = True
                                    gLastConfigError = Return_Code
                                    Util.ZWave_MultiConfig_Type_Config(zd, 4, Convert.ToInt32(v2), False)
                                    Exit For
                                End If
                            Next

                        ' Same parameter 29 as the load-sense case, under a separate case key.
                        Case "set_current_sense"
                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                If k2 = "current_sense" Then
                                    If gDebugLog Then Util.LogDebug(lastKeyName & ": Secondary K/V is " & k2 & "=" & v2, Nothing, "")
                                    Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 29, Convert.ToInt32(v2), 1)
                                    ItemsChanged = True
                                    gLastConfigError = Return_Code
                                    Util.ZWave_MultiConfig_Type_Config(zd, 29, Convert.ToInt32(v2), False)
                                    Exit For
                                End If

                            Next

                        ' Parameter 19, size 1.
                        Case "set_led_flicker"
                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                If k2 = "led_flicker" Then
                                    If gDebugLog Then Util.LogDebug(lastKeyName & ": Secondary K/V is " & k2 & "=" & v2, Nothing, "")
                                    ' Parameter 19 with size 1. The flicker value goes through the
                                    ' same pattern as the LED and load-sense cases.
                                    Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 19, Convert.ToInt32(v2), 1)
                                    ItemsChanged = True
                                    gLastConfigError = Return_Code
                                    Util.ZWave_MultiConfig_Type_Config(zd, 19, Convert.ToInt32(v2), False)
                                    Exit For
                                End If
                            Next

                        ' There is no Exit For, so both fields are handled in one pass when
                        ' present. The step goes to parameter 7 and the timer to parameter 8, both
                        ' with size argument 0.
                        Case "set_dimrate_onoff"
                            ' Example: onoff_step 5 and onoff_timer 10 give two sends, parameter 7
                            ' and parameter 8, in the order the fields appear. gLastConfigError
                            ' ends with the return code of the later one.
                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                If k2 = "onoff_step" Then
                                    If gDebugLog Then Util.LogDebug(lastKeyName & ": Secondary K/V is " & k2 & "=" & v2, Nothing, "")
                                    Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 7, Convert.ToInt32(v2), 0)
                                    ItemsChanged = True
                                    gLastConfigError = Return_Code
                                    Util.ZWave_MultiConfig_Type_Config(zd, 7, Convert.ToInt32(v2), False)
                                End If
                                If k2 = "onoff_timer" Then
                                    If gDebugLog Then Util.LogDebug(lastKeyName & ": Secondary K/V is " & k2 & "=" & v2, Nothing, "")
                                    Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 8, Convert.ToInt32(v2), 0)
                                    ItemsChanged = True
                                    gLastConfigError = Return_Code
                                    Util.ZWave_MultiConfig_Type_Config(zd, 8, Convert.ToInt32(v2), False)
                                End If

                            Next

                        ' Negative values are skipped. Convert.ToByte throws above 255, which ends
                        ' the post through the catch. Parameter 21; every matching field is sent.
                        Case "set_pollgroup1"

                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                ' AndAlso converts only for the pollgroup1 key, so other keys
                                ' holding text do not throw. Example: "-1" is skipped without a
                                ' send, while "300" passes this test and then throws at
                                ' Convert.ToByte.
                                If k2 = "pollgroup1" AndAlso Convert.ToInt32(v2) >= 0 Then
                                    If gDebugLog Then Util.LogDebug(lastKeyName & ": Secondary K/V is " & k2 & "=" & v2, Nothing, "")
                                    Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 21, Convert.ToByte(v2), 0)
                                    gLastConfigError = Return_Code
                                    ItemsChanged = True
                                    Util.ZWave_MultiConfig_Type_Config(zd, 21, Convert.ToByte(v2), False)

                                End If

                            Next

                        ' Parameter 20, with the same byte range.
                        Case "set_pollgroup1time"

                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                ' This key has no negative check. "-1" reaches Convert.ToByte,
                                ' throws, and ends the post.
                                If k2 = "pollgroup1time" Then
                                    If gDebugLog Then Util.LogDebug(lastKeyName & ": Secondary K/V is " & k2 & "=" & v2, Nothing, "")
                                    Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 20, Convert.ToByte(v2), 0)
                                    gLastConfigError = Return_Code
                                    ItemsChanged = True
                                    Util.ZWave_MultiConfig_Type_Config(zd, 20, Convert.ToByte(v2), False)

                                End If

                            Next
                        ' The step goes to parameter 9 with size 0, and the timer to parameter 10
                        ' with size 2.
                        Case "set_dimrate_local"

                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                ' Example: local_step 3 and local_timer 20 send parameter 9 with
                                ' size 0 and parameter 10 with size 2.
                                If k2 = "local_step" Then
                                    If gDebugLog Then Util.LogDebug(lastKeyName & ": Secondary K/V is " & k2 & "=" & v2, Nothing, "")
                                    Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 9, Convert.ToInt32(v2), 0)
                                    ItemsChanged = True
                                    gLastConfigError = Return_Code
                                    Util.ZWave_MultiConfig_Type_Config(zd, 9, Convert.ToInt32(v2), False)
                                End If
                                If k2 = "local_timer" Then
                                    If gDebugLog Then Util.LogDebug(lastKeyName & ": Secondary K/V is " & k2 & "=" & v2, Nothing, "")
                                    Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 10, Convert.ToInt32(v2), 2)
                                    ItemsChanged = True
                                    gLastConfigError = Return_Code
                                    Util.ZWave_MultiConfig_Type_Config(zd, 10, Convert.ToInt32(v2), False)
                                End If

                            Next

                        ' The step goes to parameter 7 with size 0, and the timer to parameter 8
                        ' with size 2.
                        Case "set_dimrate_remote"

                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                ' The remote case reads local_step_7 and local_timer_8, field
                                ' names that carry the number of the parameter each one writes.
                                If k2 = "local_step_7" Then
                                    If gDebugLog Then Util.LogDebug(lastKeyName & ": Secondary K/V is " & k2 & "=" & v2, Nothing, "")
                                    Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 7, Convert.ToInt32(v2), 0)
                                    ItemsChanged = True
                                    gLastConfigError = Return_Code
                                    Util.ZWave_MultiConfig_Type_Config(zd, 7, Convert.ToInt32(v2), False)
                                End If
                                If k2 = "local_timer_8" Then
                                    If gDebugLog Then Util.LogDebug(lastKeyName & ": Secondary K/V is " & k2 & "=" & v2, Nothing, "")
                                    Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 8, Convert.ToInt32(v2), 2)
                                    ItemsChanged = True
                                    gLastConfigError = Return_Code
                                    Util.ZWave_MultiConfig_Type_Config(zd, 8, Convert.ToInt32(v2), False)
                                End If

                            Next

                        ' The step goes to parameter 11 and the timer to parameter 12, both with
                        ' size argument 0.
                        Case "set_dimrate_allonoff"

                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                ' Parameter 11 takes the step and parameter 12 the timer. No Exit
                                ' For, so both are sent when both are posted.
                                If k2 = "allonoff_step" Then
                                    If gDebugLog Then Util.LogDebug(lastKeyName & ": Secondary K/V is " & k2 & "=" & v2, Nothing, "")
                                    Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 11, Convert.ToInt32(v2), 0)
                                    gLastConfigError = Return_Code
                                    ItemsChanged = True
                                    Util.ZWave_MultiConfig_Type_Config(zd, 11, Convert.ToInt32(v2), False)
                                End If
                                If k2 = "allonoff_timer" Then
                                    If gDebugLog Then Util.LogDebug(lastKeyName & ": Secondary K/V is " & k2 & "=" & v2, Nothing, "")
                                    Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 12, Convert.ToInt32(v2), 0)
                                    ItemsChanged = True
                                    gLastConfigError = Return_Code
                                    Util.ZWave_MultiConfig_Type_Config(zd, 12, Convert.ToInt32(v2), False)
                                End If

                            Next


                        ' No form value is read. Which notification is sent depends on the valve
                        ' model check that matches, and nothing is sent when neither matches. The
                        ' device is not marked changed.
                        Case "set_valve_alarm"
                            ' Both model checks are made on zd, and the first check that matches
                            ' decides. A device matching neither gets no notification and no error
                            ' text.
                            If zNet.gZWave.IsFortrezZValve_WV01_Original(zd) Then
                                zd.API.App.NOTIFICATION_NOTIFICATION_SET(CByte(8), CByte(255), zd, False)
                            ElseIf zNet.gZWave.IsFortrezZValve_WV01_New(zd) Then
                                zd.API.App.NOTIFICATION_NOTIFICATION_SET(CByte(5), CByte(255), zd, False)
                            End If


                        ' Parameter 0, size 1.
                        Case "set_valve_mode"
                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                ' Parameter 0 with size 1. There is no Exit For, so every
                                ' valve_mode key in the post is sent.
                                If k2 = "valve_mode" Then
                                    If gDebugLog Then Util.LogDebug(lastKeyName & ": Secondary K/V is " & k2 & "=" & v2, Nothing, "")
                                    Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 0, Convert.ToInt32(v2), 1)

                                    gLastConfigError = Return_Code
                                    ItemsChanged = True
                                    Util.ZWave_MultiConfig_Type_Config(zd, 0, Convert.ToInt32(v2), False)
                                End If

                            Next
                        ' The field is a TimeSpan sent as whole minutes, parameter 1, size 2.
                        ' Convert.ToInt32 rounds to the nearest whole number, halves to even:
                        ' "01:30:00" gives 90 and "00:00:30" gives 0. Text that does not parse,
                        ' and conversion errors, are both ignored without a message.
                        Case "set_valve_time"
                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                If k2.ToLower = "valve_delay" Then
                                    If gDebugLog Then Util.LogDebug(lastKeyName & ": Secondary K/V is " & k2 & "=" & v2, Nothing, "")
                                    Try
                                        Dim interval As TimeSpan
                                        ' TryParse reads a bare number as days, so "2" gives 2880
                                        ' minutes and "1:00" gives 60.
                                        If System.TimeSpan.TryParse(v2, interval) Then
                                            Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 1, Convert.ToInt32(interval.TotalMinutes), 2)

                                            gLastConfigError = Return_Code
                                            ItemsChanged = True
                                            Util.ZWave_MultiConfig_Type_Config(zd, 1, Convert.ToInt32(interval.TotalMinutes), False)

                                        End If

                                    Catch ex As Exception

                                    End Try

                                End If

                            Next
                        ' Parameter 1, size 1.
                        Case "set_ssa1_mode"
                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                ' Parameter 1 with size 1. Every ssa1_mode key is sent, since the
                                ' loop does not stop at the first.
                                If k2 = "ssa1_mode" Then
                                    If gDebugLog Then Util.LogDebug(lastKeyName & ": Secondary K/V is " & k2 & "=" & v2, Nothing, "")
                                    Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 1, Convert.ToInt32(v2), 1)
                                    gLastConfigError = Return_Code
                                    ItemsChanged = True
                                    Util.ZWave_MultiConfig_Type_Config(zd, 1, Convert.ToInt32(v2), False)
                                End If
                            Next
                        ' Must fit a byte. Parameter 19, size 1, not mirrored to the multi-config
                        ' call.
                        Case "set_pe653_mode"
                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                If k2 = "pe653_mode" Then
                                    ' Convert.ToByte throws for values above 255 and for
                                    ' negatives, which ends the post before the send.
                                    Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 19, Convert.ToByte(v2), 1)
                                    gLastConfigError = Return_Code
                                    ItemsChanged = True
                                End If
                            Next

                        ' Must fit a byte. Parameter 2, size 1, not mirrored to the multi-config
                        ' call.
                        Case "set_pe653_fireman_timeout"
                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                If k2 = "pe653_fireman_timeout" Then
                                    ' Parameter 2 with size 1. A value that does not fit a byte
                                    ' throws, as in the mode case.
                                    Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 2, Convert.ToByte(v2), 1)
                                    gLastConfigError = Return_Code
                                    ItemsChanged = True
                                End If
                            Next


                        ' Parameter 8, size 1.
                        Case "set_yale_operating"
                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                If k2 = "yale_operating" Then
                                    If gDebugLog Then Util.LogDebug(lastKeyName & ": Secondary K/V is " & k2 & "=" & v2, Nothing, "")
                                    ' The yale cases send with size 1, mark the device changed and
                                    ' mirror with False, for every matching key.
                                    Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 8, Convert.ToInt32(v2), 1)
                                    gLastConfigError = Return_Code
                                    ItemsChanged = True
                                    Util.ZWave_MultiConfig_Type_Config(zd, 8, Convert.ToInt32(v2), False)
                                End If
                            Next

                        ' Parameter 1, size 1.
                        Case "set_yale_audio"
                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                If k2 = "yale_audio" Then
                                    If gDebugLog Then Util.LogDebug(lastKeyName & ": Secondary K/V is " & k2 & "=" & v2, Nothing, "")
                                    Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 1, Convert.ToInt32(v2), 1)
                                    gLastConfigError = Return_Code
                                    ItemsChanged = True
                                    Util.ZWave_MultiConfig_Type_Config(zd, 1, Convert.ToInt32(v2), False)
                                End If
                            Next

                        ' Parameter 5, size 1.
                        Case "set_yale_lang"
                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                If k2 = "yale_lang" Then
                                    If gDebugLog Then Util.LogDebug(lastKeyName & ": Secondary K/V is " & k2 & "=" & v2, Nothing, "")
                                    Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 5, Convert.ToInt32(v2), 1)
                                    gLastConfigError = Return_Code
                                    ItemsChanged = True
                                    Util.ZWave_MultiConfig_Type_Config(zd, 5, Convert.ToInt32(v2), False)
                                End If
                            Next

                        ' 255 is sent as is; any other value goes through CITB first. The
                        ' multi-config call receives the raw posted value, not the converted byte.
                        ' Parameter 2, size 1.
                        Case "set_yale_autolock"
                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                If k2 = "yale_autolock" Then
                                    If gDebugLog Then Util.LogDebug(lastKeyName & ": Secondary K/V is " & k2 & "=" & v2, Nothing, "")

                                    Dim yalelock As Integer
                                    Dim yaleautolock As Byte
                                    yalelock = Convert.ToInt32(v2)
                                    ' 255 is passed through unchanged. Any other posted number
                                    ' goes through CITB, and the result is held in a Byte before
                                    ' it is sent.
                                    If yalelock = 255 Then
                                        yaleautolock = 255
                                    Else
                                        yaleautolock = CITB(yalelock)
                                    End If
                                    Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 2, yaleautolock, 1)
                                    gLastConfigError = Return_Code
                                    ItemsChanged = True
                                    Util.ZWave_MultiConfig_Type_Config(zd, 2, Convert.ToInt32(v2), False)

                                End If
                            Next

                        ' Parameter 3, size 1.
                        Case "set_yale_autolocktime"
                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                If k2 = "yale_autolocktime" Then
                                    If gDebugLog Then Util.LogDebug(lastKeyName & ": Secondary K/V is " & k2 & "=" & v2, Nothing, "")
                                    ' Parameter 3 with size 1. The posted number goes to the
                                    ' device as converted.
                                    Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 3, Convert.ToInt32(v2), 1)
                                    gLastConfigError = Return_Code
                                    ItemsChanged = True
                                    Util.ZWave_MultiConfig_Type_Config(zd, 3, Convert.ToInt32(v2), False)
                                End If
                            Next

                        ' Parameter 4, size 1.
                        Case "set_yale_wrongcode"
                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                If k2 = "yale_wrongcode" Then
                                    If gDebugLog Then Util.LogDebug(lastKeyName & ": Secondary K/V is " & k2 & "=" & v2, Nothing, "")
                                    ' Parameter 4 with size 1, following the same flow as the
                                    ' other yale settings.
                                    Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 4, Convert.ToInt32(v2), 1)
                                    gLastConfigError = Return_Code
                                    ItemsChanged = True
                                    Util.ZWave_MultiConfig_Type_Config(zd, 4, Convert.ToInt32(v2), False)
                                End If
                            Next

                        ' Parameter 7, size 1.
                        Case "set_yale_shutdowntime"
                            For i2 = 0 To parts.Count - 1
                                k2 = parts.GetKey(i2)
                                v2 = parts.Item(k2)
                                v2 = v2.Trim

                                If k2 Is Nothing Then Continue For
                                If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                If k2 = "action" And v2 = "updatetime" Then Continue For

                                If k2 = "yale_shutdowntime" Then
                                    If gDebugLog Then Util.LogDebug(lastKeyName & ": Secondary K/V is " & k2 & "=" & v2, Nothing, "")
                                    ' Parameter 7 with size 1, the last case of the settings pass.
                                    Return_Code = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 7, Convert.ToInt32(v2), 1)
                                    gLastConfigError = Return_Code
                                    ItemsChanged = True
                                    Util.ZWave_MultiConfig_Type_Config(zd, 7, Convert.ToInt32(v2), False)

                                End If
                            Next

                    End Select
                Next

            Catch ex As Exception
                ' lastKeyName names the failing case in both messages. Returning here skips the
                ' scene pass, the save and the scene test, even when earlier cases already marked
                ' the device changed.
                If lastKeyName Is Nothing Then lastKeyName = ""
                Util.LogError("Exception in SETTINGS POST Big Case(" & lastKeyName & ")=" & ex.Message, Nothing, "")
                Append_Error("Exception in SETTINGS POST Big Case(" & lastKeyName & ")=" & ex.Message)
                Exit Sub
            End Try

            ' Scene pass. It runs after all settings cases, so the scene name and scene edits
            ' above are in place before programming. Only the first save or test key is handled,
            ' because the case ends with Exit For.
            Try
                'Need to check for scene changes/buttons here...
                'We need to know which SCENE we are processing...

                For i = 0 To parts.Count - 1
                    ' The scene pass scans every key again, because the save and test buttons can
                    ' appear anywhere in the posted order.
                    key = parts.GetKey(i)
                    value = parts.Item(key)
                    value = value.Trim

                    If key Is Nothing Then Continue For
                    If String.IsNullOrEmpty(key.Trim) Then Continue For

                    If key = "action" And value = "updatetime" Then Continue For

                    ' The exact key "id" is skipped here too. An id whose value is test_scene
                    ' therefore does not reach the programming below; that value only triggers the
                    ' controller scene test after the save.
                    If key = "id" Then Continue For
                    lastKeyName = key
                    If key.Trim.ToLower = "id" Then lastKeyName = value.Trim
                    If lastKeyName.Contains(":") Then
                        ' The same colon cut as in the settings pass, here written with Substring
                        ' and IndexOf: "save_sceneinfo:2" gives "save_sceneinfo".
                        lastKeyName = lastKeyName.Substring(0, lastKeyName.IndexOf(":"))
                    ElseIf value.ToLower.StartsWith("remove_device_from_scene_") Then
                        lastKeyName = "remove_device_from_scene"
                    End If

                    Select Case lastKeyName
                        Case "save_sceneinfo", "test_scene"
                            If Scene IsNot Nothing Then
                                ' A saved (non-manual) scene is programmed as stored. The result
                                ' goes to the error or message global, and the device is not
                                ' marked changed for it.
                                If Not Scene.IsManual Then
                                    If gDebugLog Then Util.LogDebug("Save Scene Changes is programming the saved Z-Wave scene: " & Scene.SceneName, Nothing, "")
                                    ' Program_Saved_ZWave_Scene works from device zd. Its Boolean
                                    ' result picks either the error text or the success message.
                                    If Not zNet.gZWave.Program_Saved_ZWave_Scene(zd) Then
                                        gLastConfigError = "Programming the saved Z-Wave scene (" & Scene.SceneName & ") failed - see the HomeSeer log for more information."
                                    Else
                                        gLastConfigMessage = "Programming of the saved Z-Wave scene (" & Scene.SceneName & ") was successful."

                                    End If

                                End If
                            End If

                            ' Scene is tested again because the manual block is separate from the
                            ' saved one. At most one of the two blocks does any programming.
                            If Scene IsNot Nothing Then
                                ' A manual scene is rebuilt from the form before programming.
                                If Scene.IsManual Then
                                    '/ find scene number
                                    Dim found As Boolean = False
                                    For i2 = 0 To parts.Count - 1
                                        k2 = parts.GetKey(i2)
                                        v2 = parts.Item(k2)
                                        v2 = v2.Trim

                                        If k2 Is Nothing Then Continue For
                                        If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                        If k2 = "action" And v2 = "updatetime" Then Continue For

                                        If k2 = "scene_number" Then
                                            If gDebugLog Then Util.LogDebug(lastKeyName & ": Secondary K/V is " & k2 & "=" & v2, Nothing, "")
                                            Try
                                                ' A scene_number that is not a number leaves found
                                                ' False, so a free scene ID is taken below instead.
                                                Scene.HomeScene = Convert.ToInt32(v2.Trim)
                                                found = True
                                            Catch ex As Exception
                                                found = False
                                            End Try
                                            Exit For
                                        End If
                                    Next
                                    ' Without a usable scene_number, a free scene ID is taken. A
                                    ' result below 1 falls back to 1.
                                    If Not found Then
                                        ' Example: FindFreeSceneID returning 0 or -1 gives
                                        ' HomeScene 1, while returning 7 gives 7.
                                        Dim tScene As Integer = zNet.gZWave.FindFreeSceneID()
                                        If tScene < 1 Then
                                            Scene.HomeScene = 1
                                        Else
                                            Scene.HomeScene = tScene
                                        End If
                                    End If

                                    '/ find scene rampdate (use 0 if not found)
                                    found = False
                                    ' The ramp rate defaults to 0 when the field is missing or not
                                    ' a number.
                                    For i2 = 0 To parts.Count - 1
                                        k2 = parts.GetKey(i2)
                                        v2 = parts.Item(k2)
                                        v2 = v2.Trim

                                        If k2 Is Nothing Then Continue For
                                        If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                        If k2 = "action" And v2 = "updatetime" Then Continue For

                                        If k2 = "scene_ramp_rate" Then
                                            If gDebugLog Then Util.LogDebug(lastKeyName & ": Secondary K/V is " & k2 & "=" & v2, Nothing, "")
                                            Try
                                                ' A rate that is not a number leaves found False,
                                                ' and the fallback below sets 0.
                                                Scene.RampRate = Convert.ToInt32(v2.Trim)
                                                found = True
                                            Catch ex As Exception
                                                found = False
                                            End Try
                                            Exit For
                                        End If
                                    Next
                                    If Not found Then Scene.RampRate = 0


                                    '/ walk through myscene and update value and delay for each selectable device.
                                    For i2 = 0 To parts.Count - 1
                                        k2 = parts.GetKey(i2)
                                        v2 = parts.Item(k2)
                                        v2 = v2.Trim

                                        If k2 Is Nothing Then Continue For
                                        If String.IsNullOrEmpty(k2.Trim) Then Continue For

                                        If k2 = "action" And v2 = "updatetime" Then Continue For

                                        ' Each "scene_control_N" field is paired with the
                                        ' "scene_delay_N" field for the same node N.
                                        ' "scene_control_" is 14 characters, so Substring(14)
                                        ' gives N: "scene_control_7" gives 7. A suffix that is not
                                        ' a byte becomes 0 and is then passed to InvalidNode.
                                        If k2.StartsWith("scene_control_") Then
                                            If gDebugLog Then Util.LogDebug(lastKeyName & ": Secondary K/V is " & k2 & "=" & v2, Nothing, "")
                                            Dim cNode As Byte
                                            Try
                                                If Not Byte.TryParse(k2.Substring(14).Trim, cNode) Then cNode = 0
                                            Catch ex As Exception
                                                cNode = 0
                                            End Try
                                            If InvalidNode(cNode) Then Continue For

                                            found = False
                                            Dim k3 As String = ""
                                            Dim v3 As String = ""
                                            Dim nodeData As clsZWSceneData = Nothing
                                            ' For each scene_control_N, this inner loop searches
                                            ' the whole collection for the matching scene_delay_N.
                                            ' A control field with no matching delay field leaves
                                            ' that node's entry unchanged.
                                            For i3 = 0 To parts.Count - 1
                                                k3 = parts.GetKey(i3)
                                                v3 = parts.Item(k3)
                                                v3 = v3.Trim

                                                If k3 Is Nothing Then Continue For
                                                If String.IsNullOrEmpty(k3.Trim) Then Continue For

                                                If k3 = "action" And v3 = "updatetime" Then Continue For

                                                If k3.StartsWith("scene_delay_") Then
                                                    If gDebugLog Then Util.LogDebug(lastKeyName & ": Third K/V is " & k3 & "=" & v3, Nothing, "")
                                                    Dim node As Byte
                                                    Try
                                                        ' "scene_delay_" is 12 characters, so Mid from 13
                                                        ' gives the node: "scene_delay_7" gives 7.
                                                        node = Convert.ToByte(Mid(k3, 13).Trim)
                                                    Catch ex As Exception
                                                        node = 0
                                                    End Try
                                                    If InvalidNode(node) Then Continue For
                                                    Dim nodeDevice As clsZWaveDevice = Nothing
                                                    Try
                                                        nodeData = Scene.NodeData(node)
                                                    Catch ex As Exception
                                                        nodeData = Nothing
                                                    End Try
                                                    ' Only a delay field for the same node as the
                                                    ' control field continues, so "scene_delay_7" pairs
                                                    ' with "scene_control_7".
                                                    If node <> cNode Then Continue For
                                                    ' An existing entry for the node is reused;
                                                    ' otherwise a new one is built.
                                                    If nodeData Is Nothing Then nodeData = New clsZWSceneData
                                                    Try
                                                        ' The level comes from the scene_control_N value. A
                                                        ' value that does not convert to Int16 sets 255.
                                                        nodeData.Level = Convert.ToInt16(v2)
                                                    Catch ex As Exception
                                                        ' Example: "50" gives level 50. "abc", or a number
                                                        ' beyond the Int16 range such as "99999", gives 255.
                                                        nodeData.Level = 255
                                                    End Try

                                                    Try
                                                        ' The device lookup uses the control field's node,
                                                        ' cNode, which equals the delay field's node at this
                                                        ' point.
                                                        nodeDevice = zNet.gZWave.Find_First_Device_Using_ZWave_NodeID(cNode)
                                                    Catch ex As Exception
                                                        nodeDevice = Nothing
                                                    End Try
                                                    ' For a known device, the node, device reference and
                                                    ' scene capability are refreshed. A controller
                                                    ' interface gets its node number and is treated as
                                                    ' scene-capable. Any other unknown node keeps what
                                                    ' its entry already held.
                                                    If nodeDevice IsNot Nothing Then
                                                        nodeData.NodeID = cNode
                                                        nodeData.dvRef = nodeDevice.dvRef
                                                        If nodeDevice.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.SCENE_ACTUATOR_CONF) Then
                                                            nodeData.NonSceneCapable = False
                                                        Else
                                                            nodeData.NonSceneCapable = True
                                                        End If
                                                    Else
                                                        ' IsControllerInterface is asked about cNode. When
                                                        ' it says no, an unknown node's entry keeps its old
                                                        ' NodeID and flags.
                                                        If zNet.gZWave.IsControllerInterface(cNode) Then
                                                            nodeData.NodeID = cNode
                                                            nodeData.NonSceneCapable = False
                                                        End If
                                                    End If
                                                    ' Delete then add replaces the node's entry, so the
                                                    ' scene never holds two entries for one node.
                                                    Scene.NodeDataDelete(nodeData.NodeID)
                                                    Scene.AddDevice(nodeData)
                                                    ' Only the first matching delay field for a node is
                                                    ' used.
                                                    Exit For

                                                End If
                                            Next

                                        End If

                                    Next


                                    If gDebugLog Then Util.LogDebug("Save Scene Changes is programming the manual Z-Wave scene for: " & Util.DeviceName(zd), Nothing, "")
                                    ' Programmed after every node has been updated. The device is
                                    ' marked changed whatever the outcome.
                                    If Not zNet.gZWave.Program_Manual_ZWave_Scene(zd) Then
                                        gLastConfigError = "Programming the manual Z-Wave scene failed - see the HomeSeer log for more information."

                                    Else
                                        ' gLastConfigMessage is set only on success. A failure
                                        ' sets gLastConfigError and leaves any earlier message in
                                        ' place.
                                        gLastConfigMessage = "Programming of the manual Z-Wave scene was successful."
                                    End If
                                    ItemsChanged = True
                                End If
                            End If
                            ' Writes the possibly re-read scene back to the device before the
                            ' save.
                            If Scene IsNot Nothing Then zd.ZWData.Scene = Scene
                            Exit For
                    End Select

                Next

            Catch ex As Exception
                If lastKeyName Is Nothing Then lastKeyName = ""
                Util.LogError("Exception in SETTINGS POST Second Case(" & lastKeyName & ")=" & ex.Message, Nothing, "")
                Append_Error("Exception in SETTINGS POST Second Case(" & lastKeyName & ")=" & ex.Message)
                Exit Sub
            End Try
        End If

        ' This is the only save in the method. Branches that returned early do not reach it, and
        ' the naming and user code handlers do not set ItemsChanged.
        If ItemsChanged Then
            ' The save is requested once, however many cases marked the device changed, with zd
            ' and its dvRef.
            DoDBConfigItem(DBDoWhat.SaveZWDevice, zd, zd.dvRef)
        End If

        ' The scene test runs after the save, in its own Try, so a failure here is logged without
        ' touching what was saved.
        Try
            ' The final loop looks only for an id field naming test_scene. It runs after the save,
            ' so a scene programmed above has already been stored.
            For i = 0 To parts.Count - 1
                key = parts.GetKey(i)
                value = parts.Item(key)
                value = value.Trim

                If key Is Nothing Then Continue For
                If String.IsNullOrEmpty(key.Trim) Then Continue For

                If key = "action" And value = "updatetime" Then Continue For

                ' Both key and value are lower-cased here, so "ID=Test_Scene" also runs the test.
                If key.Trim.ToLower = "id" And value.Trim.ToLower = "test_scene" Then
                    Try
                        ' Runs only when the controller scene number is positive.
                        Dim x As Integer = zNet.gZWave.Get_Controller_SceneNumber(zd)
                        ' x is the controller scene number for zd. Zero or a negative number skips
                        ' the test but still ends the loop.
                        If x > 0 Then

                            'reset the scene test setting in case test scene was pressed multiple times just to be safe
                            zNet.ZWSceneTest(x) = Not zNet.ZWSceneTest(x)

                            ' ZWSceneTest(x) was flipped just before this point and the flipped
                            ' value is passed to the scene. If it held False, True is sent now,
                            ' and the next press sends False.
                            Dim timeout As Integer = 0
                            ' This wait blocks the method for 2500 milliseconds before the scene
                            ' runs, so a test post takes at least that long.
                            Util.DoWait(2500) 'necessary due to latency in sending commands?
                            Util.LogDebug("Scene Test: Execute Controller Scene", Nothing, "")
                            ' Counts as unsuccessful when the call returns False or when timeout
                            ' is non-zero afterwards.
                            If Not zNet.gZWave.Execute_ZWave_Controller_Scene(zd, zNet.ZWSceneTest(x), 5, timeout, False) Or timeout <> 0 Then
                                ' The warning includes timeout, so a non-zero value shows in the
                                ' log even when the call itself returned True.
                                Util.LogWarning("Testing Controller scene for " & Util.DeviceName(zd) & " was unsuccessful - return is " & timeout.ToString, Nothing, "")
                            End If

                        End If
                        ' The loop ends after the first test_scene field, whether or not a test
                        ' actually ran.
                        Exit For
                    Catch ex As Exception
                        ' An exception during the test is only logged. Nothing is added to the
                        ' page's error text, and the Exit For that follows ends the loop.
                        Util.LogError("Testing Controller scene for " & Util.DeviceName(zd) & " was unsuccessful - exception is " & ex.Message, Nothing, "")
                    End Try

                    ' Reached after an exception in the test, so a failed test also stops the
                    ' loop.
                    Exit For
                End If

            Next

        Catch ex As Exception
            ' Logged and appended to the page's error text. Nothing saved above is undone.
            Util.LogError("Exception in SETTINGS POST Section Scene Test=" & ex.Message, Nothing, "")
            Append_Error("Exception in SETTINGS POST Section Scene Test=" & ex.Message)
        End Try

        'This subroutine currently handles the Z-Wave SETTINGS tab...

    End Sub

End Class

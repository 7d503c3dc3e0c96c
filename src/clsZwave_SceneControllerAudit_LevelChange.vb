' Builds an HTML audit of a Z-Wave scene controller's buttons and tracks dimmer level changes from
' start and stop notifications. The audit method visits each scene-controller button child of one
' node. For each button it reports any Saved Scene, the HomeSeer association check, any Manual
' Scene, and then the configuration and association data read back from the controller, all
' appended to the caller's StringBuilder. The level-change handler pairs a start notification with
' the next stop on the same device, keeping the start time, direction and start level on the
' device's ZWData between the two calls. A worker loop drains NodeChangeEvent_Queue and waits on
' AREV_NodeChangeEvent while the queue is empty.
#Region "Imports"
Imports System
Imports System.Text
Imports Scheduler
Imports HomeSeerAPI
Imports System.Collections.Concurrent
Imports System.Threading

#End Region

Partial Class clsZwave

#Region "Audit"

    ''' <summary>
    ''' Appends one HTML section per scene-controller button of dvIN's node to bup. Each button goes
    ''' through four independent Try blocks, so a failure in one section is written into the report
    ''' as red text and the next section still runs. Priority is passed only to the parent
    ''' association lookup in the Manual Scene fallback.
    ''' </summary>
    Friend Sub LoadSceneControllerInfo_ForAudit(ByRef dvIN As clsZWaveDevice, ByRef bup As StringBuilder, ByVal Priority As Boolean)
        Try
            ' With no builder there is nowhere to report, so nothing is queried at all.
            If bup Is Nothing Then Exit Sub

            Dim dtN As clsZWaveDevice = Nothing
            Dim thisNodeID As Integer = dvIN.Node_ID

            Dim strPreq As String = ""
            Dim strNext As String = ""
            Dim dvParent As clsZWaveDevice = Nothing

            Dim bDone As Boolean = False


            ' This structure is reused across all loop iterations; the cached-association path
            ' below only overwrites its fields, so it never starts from a fresh value.
            Dim assoc_result As ZW_ConstantsEnums.Get_Associations_Return = Nothing

            ' A button child is audited through its parent, because the parent owns the node ID
            ' and the association groups. Any other device, including the root itself, is treated
            ' as its own parent.
            If (IsSceneControllerButton(dvIN) And dvIN.CHILD = True) Then
                dvParent = dvIN.GetParent
                If dvParent Is Nothing Then
                    bup.Append(Web_UI_Util.HTML_StartFont("#FF0000") & "The parent device for this node could not be found.</font>")
                    Exit Sub
                End If
            Else
                dvParent = dvIN
            End If

            Dim devGroup() As clsZWaveDevice = Nothing
            Dim NodeDevices() As clsZWaveDevice = Nothing

            Try
                ' Every HomeSeer device sharing the parent's node ID is fetched; the loop below
                ' filters these down to the button children.
                devGroup = Find_Devices_Using_ZWave_NodeID(dvParent.Node_ID)
                If devGroup Is Nothing Then
                    bup.Append(HTML_StartFont("#FF0000") & "There are no button devices associated with this controller. Please Re-Sync the controller.</font>")
                    Exit Sub
                ElseIf devGroup.Length < 1 Then
                    bup.Append(HTML_StartFont("#FF0000") & "There are no button devices associated with this controller. Please Re-Sync the controller.</font>")
                    Exit Sub
                End If

                NodeDevices = devGroup

                If NodeDevices Is Nothing Then
                    bup.Append(HTML_StartFont("#FF0000") & "There are no button devices associated with this controller. Please Re-Sync the controller.</font>")
                    Exit Sub
                ElseIf NodeDevices.Length < 1 Then
                    bup.Append(HTML_StartFont("#FF0000") & "There are no button devices associated with this controller. Please Re-Sync the controller.</font>")
                    Exit Sub
                End If

                Dim bManualScene As Boolean

                ' Only non-null child devices whose command class is SCENE_CONTROLLER_CONF are
                ' audited; the root and other child types are skipped.
                For i As Integer = 0 To NodeDevices.Length - 1
                    dtN = NodeDevices(i)

                    If dtN Is Nothing Then
                        Continue For
                    End If

                    If dtN.ZWData.CommandClass <> Zensys.ZWave.CommandClasses.Types.SCENE_CONTROLLER_CONF Then
                        Continue For
                    End If

                    If dtN.CHILD = False Then
                        Continue For
                    End If

                    ' bDone records whether any section found a HomeSeer-side scene for this
                    ' button. If it stays False, a red "no scene" line is written before the
                    ' controller data.
                    bDone = False

                    Try

                        ' Saved Scene section: it applies only to a non-manual scene with a
                        ' non-blank name and a HomeScene number from 1 to 255.
                        If dtN.ZWData.Scene.IsManual = False AndAlso String.IsNullOrEmpty(dtN.ZWData.Scene.SceneName.Trim) = False Then

                            If dtN.ZWData.Scene.HomeScene > 0 And dtN.ZWData.Scene.HomeScene < 256 Then

                                ' With no scenes defined on the network, the button is skipped
                                ' entirely, including its controller data section.
                                If MyNetwork.Scene_Count = 0 Then Continue For

                                Dim sc As clsZWScene = Nothing
                                Try
                                    sc = dtN.ZWData.Scene
                                Catch ex As Exception
                                    sc = Nothing
                                End Try

                                If sc Is Nothing = False Then

                                    bup.Append(Web_UI_Util.HTML_StartFont("#000080") & Web_UI_Util.AddNBSP(6) & "Device " & DeviceName(dtN) & ", button " & dtN.ZWData.Scene_Button.ToString & " is configured to use Saved Scene " & dtN.ZWData.Scene.SceneName & "</font>")

                                    bDone = True

                                    ' Continue For here means a button with a Saved Scene never
                                    ' reaches the Manual Scene or controller configuration
                                    ' sections.
                                    DisplaySavedScene_ForAudit(dtN, sc, bup)

                                    Continue For

                                Else
                                    ' When no scene object is available, the button is switched to
                                    ' manual handling so the later sections treat it as a Manual
                                    ' Scene.
                                    dtN.ZWData.Scene_KeepManual()
                                End If

                            End If
                        End If
                    Catch ex As Exception
                        bup.Append("<br>" & vbCrLf & Web_UI_Util.HTML_StartFont("#FF0000"))
                        bup.Append("Exception in Saved Scene section of Scene Controller Audit: " & ex.Message)
                        bup.Append("</font><br>" & vbCrLf)
                    End Try

                    Dim btButton As Byte
                    Try

                        ' Scene check section: it runs only when the button's scene has no
                        ' entries. It asks whether HomeSeer itself is associated with the button's
                        ' group; a True result counts as a configured scene.
                        If (dtN.ZWData.Scene Is Nothing = False AndAlso dtN.ZWData.Scene.Count = 0) Then
                            If MyNetwork.gZWave IsNot Nothing Then
                                btButton = 0

                                If IsSceneControllerButton(dtN) Then
                                    btButton = dtN.ZWData.Scene_Button
                                Else
                                    ' A device that is not recognised as a button is checked
                                    ' against group 1.
                                    btButton = 1
                                End If

                                If dtN.API.App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(dtN, btButton, False, False) = True Then
                                    bDone = True
                                End If
                            End If
                        End If

                    Catch ex As Exception
                        bup.Append("<br>" & vbCrLf & Web_UI_Util.HTML_StartFont("#FF0000"))
                        bup.Append("Exception in Scene check section of Scene Controller Audit: " & ex.Message)
                        bup.Append("</font><br>" & vbCrLf)
                    End Try

                    Try

                        ' Manual Scene section: every scene entry must pass validation before the
                        ' scene is reported as configured. A null entry is skipped rather than
                        ' counted as invalid.
                        bManualScene = dtN.ZWData.Scene.IsManual
                        If bManualScene AndAlso dtN.ZWData.Scene.Count > 0 Then
                            Dim bValid As Boolean = True

                            For Each sd As clsZWSceneData In dtN.ZWData.Scene.AllSceneData_Array
                                If sd Is Nothing Then Continue For
                                ' An entry fails if its node ID is invalid. It also fails if it
                                ' has no device reference (dvRef < 1) and its node is not a
                                ' controller interface, or if its device reference cannot be
                                ' loaded from the device manager.
                                If InvalidNode(sd.NodeID) Then
                                    bValid = False
                                    Exit For
                                End If

                                If sd.dvRef < 1 Then
                                    If IsControllerInterface(sd.NodeID) = False Then
                                        bValid = False
                                        Exit For
                                    End If
                                Else
                                    Dim tem As clsZWaveDevice = Nothing
                                    Try
                                        tem = Globals.DM.Device_Get(sd.dvRef)
                                    Catch ex As Exception
                                        tem = Nothing
                                    End Try

                                    If tem Is Nothing Then
                                        bValid = False
                                        Exit For
                                    End If
                                End If
                            Next

                            If bValid Then
                                bup.Append(Web_UI_Util.HTML_StartFont("#000080") & Web_UI_Util.AddNBSP(6) & "Device " & DeviceName(dtN) & ", button " & dtN.ZWData.Scene_Button.ToString & " is configured for a Manual Scene</font>")
                                bDone = True
                                DisplayManualScene_ForAudit(dtN, bup)
                            Else
                                ' If any entry failed, the scene is still reported as manual when
                                ' the parent shows HomeSeer in the button's association group. In
                                ' that case HomeSeer is listed as an extra scene member.
                                If dvParent IsNot Nothing Then

                                    If dvParent.API.App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(dvParent, dtN.ZWData.Scene_Button, Priority, False) = True Then
                                        bup.Append(Web_UI_Util.HTML_StartFont("#000080") & Web_UI_Util.AddNBSP(6) & "Device " & DeviceName(dtN) & ", button " & dtN.ZWData.Scene_Button.ToString & " is configured for a Manual Scene</font>")
                                        bDone = True
                                        DisplayManualScene_ForAudit(dtN, bup)
                                        bup.Append(Web_UI_Util.AddNBSP(10) & "Scene Member: " & Web_UI_Util.HTML_StartFont("#008000") & "HomeSeer</font><br>" & vbCrLf & vbCrLf)
                                    End If

                                End If
                            End If
                        End If

                    Catch ex As Exception
                        bup.Append("<br>" & vbCrLf & Web_UI_Util.HTML_StartFont("#FF0000"))
                        bup.Append("Exception in Manual Scene section of Scene Controller Audit: " & ex.Message)
                        bup.Append("</font><br>" & vbCrLf)
                    End Try

                    Dim data As Byte() = Nothing

                    Try

                        ' Controller data section: it runs for every button that was not skipped
                        ' earlier, whether or not a HomeSeer-side scene was found.
                        If bDone = False Then
                            bup.Append(Web_UI_Util.HTML_StartFont("#FF0000") & Web_UI_Util.AddNBSP(6) & "Device " & DeviceName(dtN) & ", button " & dtN.ZWData.Scene_Button.ToString & " Has No Manual or Saved Scene in the HomeSeer Device.</font><br>" & vbCrLf & vbCrLf)
                        End If

                        bup.Append(Web_UI_Util.HTML_StartFont("#000080") & Web_UI_Util.AddNBSP(6) & "Device " & DeviceName(dtN) & ", button " & dtN.ZWData.Scene_Button.ToString & " Configuration Data from the Controller:</font>" & vbCrLf)

                        data = dtN.API.App.SCENE_CONTROLLER_CONF_SCENE_CONTROLLER_CONF_GET(dtN, dtN.ZWData.Scene_Button)
                        ' A null reply becomes a one-byte array, so the length check below reports
                        ' the failure instead of throwing.
                        If data Is Nothing Then ReDim data(0)

                        ' Bytes 3 and 4 (scene ID and ramp rate) are read below, so at least six
                        ' bytes are required. A shorter reply skips the association and member
                        ' listing for this button.
                        If data.Length < 6 Then
                            bup.Append("<br>" & vbCrLf)
                            bup.Append(Web_UI_Util.HTML_StartFont("#FF0000") & "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;Device " & DeviceName(dtN) & ", button " & dtN.ZWData.Scene_Button.ToString & " ACTUAL SCENE INFORMATION COULD NOT BE RETRIEVED.</font><br>" & vbCrLf & vbCrLf)

                            Continue For
                        End If

                        ' The association group with the button's number is read from the device
                        ' only when it is flagged as needing an update. It uses multi-channel
                        ' association if the parent supports that class. Otherwise the cached
                        ' group is copied into the result and marked successful.
                        If Associations_Need_Updating(dvParent, dtN.ZWData.Scene_Button) = True Then
                            assoc_result = dvParent.API.App.ASSOCIATION_ASSOCIATIONS_GET(dvParent, dtN.ZWData.Scene_Button, dvParent.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.MULTI_CHANNEL_ASSOCIATION))
                        Else
                            assoc_result.Success = True
                            assoc_result.GroupID = dtN.ZWData.Scene_Button
                            assoc_result.MaxNodes = dvParent.ZWRoot.Associations.Item(assoc_result.GroupID).MaxThisGroup
                            assoc_result.NodeList = dvParent.ZWRoot.Associations.Item(assoc_result.GroupID).Associations.ToArray

                        End If

                        ' Without a successful read and a node list, the members cannot be listed,
                        ' so the button ends with a red line.
                        If assoc_result.Success = False OrElse assoc_result.NodeList Is Nothing Then
                            bup.Append("<br>" & vbCrLf)
                            bup.Append(Web_UI_Util.HTML_StartFont("#FF0000") & "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;Device " & DeviceName(dtN) & ", button " & dtN.ZWData.Scene_Button.ToString & " ASSOCIATED NODE INFORMATION COULD NOT BE RETRIEVED.</font><br>" & vbCrLf & vbCrLf)
                            Continue For
                        End If

                        Dim sceneMember As String = ""
                        Dim sceneLevelString As String = ""

                        ' Byte 4 is decoded as a ramp rate. 0 is instant, 1 to 127 are seconds,
                        ' 255 is the device default, and 128 to 254 are minutes counted from 128.
                        ' For example, 130 becomes 130 - 127 = "3 Minutes".
                        Select Case System.Convert.ToInt32(data(4))
                            Case 0
                                sceneLevelString = "Instant"
                            Case 1 To 127
                                sceneLevelString = System.Convert.ToInt32(data(4)).ToString & " Seconds"
                            Case 128 To 254
                                sceneLevelString = (System.Convert.ToInt32(data(4)) - 127).ToString & " Minutes"
                            Case 255
                                sceneLevelString = "Device Default"
                        End Select

                        ' Byte 3 is reported as the scene ID and is also the scene number
                        ' requested from each member below.
                        bup.Append(" Scene ID " & data(3).ToString & ", with a Ramp Rate of " & sceneLevelString & ", and has these nodes in the scene: <br>" & vbCrLf & vbCrLf)

                        Dim sceneMemeberString As String = ""
                        Dim resultLevelString As String = ""
                        Dim intSceneMember As Integer

                        Dim bFoundManualSceneLevel As Boolean = False

                        For r As Integer = 0 To assoc_result.NodeList.Length - 1

                            ' Entries that fail ValidNode are not listed; intSceneMember is set to
                            ' -1 for them.
                            If ValidNode(assoc_result.NodeList(r).Node) Then
                                intSceneMember = assoc_result.NodeList(r).Node

                                If sceneMember <> "" Then sceneMember &= ","
                                sceneMember &= assoc_result.NodeList(r).Node.ToString & "-"

                                Dim fdev As clsZWaveDevice = Find_First_Device_Using_ZWave_NodeID(intSceneMember)
                                ' A node with no HomeSeer device is shown only by its node
                                ' reference text. That text is green unless it contains "INVALID",
                                ' in which case it is left unstyled.
                                If fdev Is Nothing Then
                                    sceneMemeberString = ""
                                    sceneMemeberString = Get_ZWave_Node_Reference(intSceneMember)
                                    If sceneMemeberString.ToUpper.Contains("INVALID") Then
                                    Else
                                        sceneMemeberString = (Web_UI_Util.HTML_StartFont("#008000") & sceneMemeberString & "</font>")
                                    End If
                                    bup.Append(AddNBSP(9) & "Scene Member: " & sceneMemeberString & "<br>" & vbCrLf & vbCrLf)
                                Else
                                    sceneMemeberString = ""
                                    sceneMemeberString = Get_ZWave_Node_Reference(fdev.Node_ID)
                                    ' Only members supporting SCENE_ACTUATOR_CONF are queried for
                                    ' their level in this scene; others are listed with a note
                                    ' that their level cannot be read.
                                    If MyNetwork IsNot Nothing AndAlso MyNetwork.NodeSupportsClass(fdev, Zensys.ZWave.CommandClasses.Types.SCENE_ACTUATOR_CONF) Then
                                        Dim sdata As Byte() = Nothing
                                        sdata = fdev.API.App.SCENE_ACTUATOR_CONF_SCENE_ACTUATOR_CONF_GET(fdev.Node_ID, fdev.HomeID, data(3))

                                        If sdata Is Nothing Then
                                            bup.Append(AddNBSP(9) & "Scene Member: " & sceneMemeberString & "&nbsp;" & Web_UI_Util.HTML_StartFont("#FF0000") & "FAILED to get scene settings.</font><br>" & vbCrLf & vbCrLf)
                                        Else
                                            resultLevelString = ""
                                            ' Byte 3 of the actuator reply is the member's level.
                                            ' 0 shows as Off, 99 as On Full, 255 as On or Last
                                            ' Level, and any other value as a percentage. For
                                            ' example, 50 shows as "50%" through the &#37; entity.
                                            Select Case System.Convert.ToInt32(sdata(3))
                                                Case 0
                                                    resultLevelString = "Off"
                                                Case 255
                                                    resultLevelString = "On or Last Level"
                                                Case 99
                                                    resultLevelString = "On Full"
                                                Case Else
                                                    resultLevelString = System.Convert.ToInt32(sdata(3)).ToString & "&#37;"
                                            End Select
                                            bup.Append(AddNBSP(9) & "Scene Member: " & Web_UI_Util.HTML_StartFont("#008000") & sceneMemeberString & " to " & resultLevelString & "</font><br>" & vbCrLf & vbCrLf)
                                        End If
                                    Else
                                        bup.Append(AddNBSP(9) & "Scene Member: " & Web_UI_Util.HTML_StartFont("#008000") & sceneMemeberString & " (Non-Scene capable device - cannot retrieve scene level information.)</font><br>" & vbCrLf & vbCrLf)
                                    End If
                                End If

                            Else
                                intSceneMember = -1
                            End If
                        Next
                    Catch ex As Exception
                        bup.Append("<br>" & vbCrLf & Web_UI_Util.HTML_StartFont("#FF0000"))
                        bup.Append("Exception in Scene Info and Level section of Scene Controller Audit: " & ex.Message)
                        bup.Append("</font><br>" & vbCrLf)
                    End Try

                    ' A blank gap separates each audited button in the report, including buttons
                    ' whose sections threw.
                    bup.Append("<br>" & vbCrLf & vbCrLf)
                Next
            Catch ex As Exception
                ' An exception outside the per-section handlers, such as in the device lookup,
                ' ends the whole audit with one red message; buttons not yet reached are not
                ' reported.
                bup.Append(Web_UI_Util.HTML_StartFont("#FF0000") & "Scene Controller Info For Audit error, " & "</font>" & ex.Message & "<br>" & vbCrLf)
            End Try
        Catch
        End Try
    End Sub


#End Region

#Region "Node Change Event"

    Friend Sub NodeChangeEvent(ByVal NodeID As Byte, ByVal Command_Class As Zensys.ZWave.CommandClasses.Types, ByVal InterfaceNode As Byte, ByVal Instance As Byte, ByVal PayLoad() As Byte, ByVal ReceiveFlags As ReceiveFlags)
        Try

        Catch ex As Exception
            LogDebugNC("Error, Exception queuing Node Change - a device change will be missed for node " & NodeID.ToString, Nothing, "")
        End Try


    End Sub

    Friend Sub NodeChangeEvent_LevelChange(ByVal NodeID As Integer, ByVal StartChange As Boolean, ByVal Decrease As Boolean, ByVal Device_Level As Boolean, ByVal Start_Level As Integer, ByVal Command_Class As Zensys.ZWave.CommandClasses.Types, ByVal Instance As Integer, ByVal Payload() As Byte)
        ' The command class is logged as its byte value.
        LogDebugNC("Z-Wave Node LEVEL Change, ID: " & NodeID.ToString & " Decrease: " & Decrease.ToString & " command_class: " & CType(Command_Class, Byte), Nothing, "")

        ' Level-change notifications for these three command classes are ignored; only the
        ' multilevel switch case below acts on anything.
        If Command_Class = Zensys.ZWave.CommandClasses.Types.LOCK _
            Or Command_Class = Zensys.ZWave.CommandClasses.Types.SWITCH_BINARY _
            Or Command_Class = Zensys.ZWave.CommandClasses.Types.BASIC Then
            Exit Sub
        End If

        If ValidNode(NodeID) = False Then Exit Sub

        Dim dt As clsZWaveDevice = Nothing
        Try
            ' The lookup matches the node, command class and instance. Without a matching device
            ' there is no ZWData to hold the start time, so the notification is dropped.
            dt = Find_Associated_Device_by_ccType(NodeID, Command_Class, Instance)
        Catch
            dt = Nothing
        End Try

        Try
            If dt Is Nothing Then
                Exit Sub
            End If
            Select Case Command_Class

                Case Zensys.ZWave.CommandClasses.Types.SWITCH_MULTILEVEL

                    ' Timing-based level estimation is applied only to devices with this exact
                    ' manufacturer ID and product type; other devices fall through without any
                    ' change or save.
                    If dt.ZWRoot.Manufacturer_ID = 26 And dt.ZWRoot.Manufacturer_Prod_Type = 21314 Then

                        LogDebugNC("SWITCH MULTILEVEL LEVEL " & IIf(StartChange, "Start CHANGE", "STOP CHANGE"), Nothing, "")

                        If StartChange Then
                            ' A start is accepted only if no start is pending or the pending one
                            ' is at least 3000 ms old. Repeated starts within 3 seconds keep the
                            ' original start time, direction and start level, and exit before the
                            ' save.
                            If dt.ZWData.LevelChangeStart = DateTime.MinValue OrElse Date.Now.Subtract(dt.ZWData.LevelChangeStart).TotalMilliseconds >= 3000 Then
                                dt.ZWData.LevelChangeStart = Date.Now
                                dt.ZWData.LevelChangeDecrease = Decrease
                                ' When the device itself supplies the level, the start level is
                                ' stored as -1 so the stop branch uses the device's current value
                                ' instead.
                                If Device_Level Then
                                    dt.ZWData.LevelChangeStartLevel = -1
                                Else
                                    dt.ZWData.LevelChangeStartLevel = Start_Level
                                End If
                            Else
                                Exit Sub
                            End If
                        Else
                            ' A stop with no recorded start is ignored.
                            If dt.ZWData.LevelChangeStart = DateTime.MinValue Then Exit Sub

                            Dim DimTime As TimeSpan = Date.Now.Subtract(dt.ZWData.LevelChangeStart)
                            LogDebugNC("SWITCH MULTILEVEL LEVEL " & IIf(StartChange, "Start CHANGE", "STOP CHANGE") & ": Time=" & DimTime.TotalMilliseconds.ToString, Nothing, "")

                            ' The start is cleared before the level is computed, so a second stop
                            ' for the same change exits at the check above.
                            dt.ZWData.LevelChangeStart = DateTime.MinValue

                            ' A hold longer than 3.5 seconds is treated as a full sweep and logged
                            ' as 1 when decreasing or 99 when increasing.
                            If DimTime.TotalSeconds > 3.5 Then
                                If dt.ZWData.LevelChangeDecrease Then
                                    LogDebugNC("SWITCH MULTILEVEL LEVEL " & IIf(StartChange, "Start CHANGE", "STOP CHANGE") & ": New Level=1 (Hard)", Nothing, "")
                                    NodeChangeEvent_SetLevel(dt, NodeID, Payload)
                                Else
                                    LogDebugNC("SWITCH MULTILEVEL LEVEL " & IIf(StartChange, "Start CHANGE", "STOP CHANGE") & ": New Level=99 (Hard)", Nothing, "")
                                    NodeChangeEvent_SetLevel(dt, NodeID, Payload)
                                End If
                            Else
                                ' A shorter hold scales elapsed time across 3500 ms onto 0 to 100
                                ' steps. For example, 1750 ms gives 1750 / 3500 * 100 = 50.
                                Dim l As Double = DimTime.TotalMilliseconds / 3500.0
                                l = l * 100
                                Dim level As Integer = CInt(l)
                                ' The steps are added to or subtracted from the base level and
                                ' clamped to 1..99. For example, a start level of 30 plus 50 steps
                                ' gives 80 when increasing, and 30 - 50 clamps to 1 when
                                ' decreasing.
                                If dt.ZWData.LevelChangeStartLevel < 0 Then
                                    'Level change started when device was off. We will start from the current level on the device
                                    Dim LexistingLevel As Double = dt.devValue
                                    If dt.ZWData.LevelChangeDecrease Then
                                        level = LexistingLevel - level
                                        If level < 1 Then level = 1
                                    Else
                                        level = LexistingLevel + level
                                        If level > 99 Then level = 99
                                    End If

                                    LogDebugNC("SWITCH MULTILEVEL LEVEL " & IIf(StartChange, "Start CHANGE", "STOP CHANGE") & ": New Level=" & level.ToString & " (Device=" & LexistingLevel.ToString & ")", Nothing, "")
                                    NodeChangeEvent_SetLevel(dt, NodeID, Payload)
                                Else
                                    If dt.ZWData.LevelChangeDecrease Then
                                        level = dt.ZWData.LevelChangeStartLevel - level
                                        If level < 1 Then level = 1
                                    Else
                                        level = dt.ZWData.LevelChangeStartLevel + level
                                        If level > 99 Then level = 99
                                    End If
                                    LogDebugNC("SWITCH MULTILEVEL LEVEL " & IIf(StartChange, "Start CHANGE", "STOP CHANGE") & ": New Level=" & level.ToString & " (Start=" & dt.ZWData.LevelChangeStartLevel.ToString & ")", Nothing, "")
                                    NodeChangeEvent_SetLevel(dt, NodeID, Payload)
                                End If
                            End If
                        End If
                        ' Both accepted starts and completed stops save the device, so the
                        ' level-change fields stored on ZWData persist between the two
                        ' notifications.
                        If dt IsNot Nothing Then DoDBConfigItem(DBDoWhat.SaveZWDevice, dt, dt.dvRef)
                    End If
            End Select
        Catch ex1 As Threading.ThreadAbortException

        Catch ex As Exception
            LogError("Z-Wave Node LevelChange experienced an error: " & ex.Message, Nothing, "")
        End Try

    End Sub

    ''' <summary>
    ''' Runs as an endless consumer of NodeChangeEvent_Queue. It handles at most one event per pass,
    ''' and only events with a payload are passed to NodeChangeEvent_Real.
    ''' </summary>
    Private Sub NodeChangeEvent_Proc()
        Dim e As New strNodeChangeEvent
        e = Nothing

        Try
            While 1 = 1
                If NodeChangeEvent_Queue IsNot Nothing Then
                    If NodeChangeEvent_Queue.Count > 0 Then
                        If NodeChangeEvent_Queue.TryDequeue(e) Then
                            If e.Payload IsNot Nothing Then
                                NodeChangeEvent_Real(e.NodeID, e.Command_Class, e.InterfaceNode, e.Instance, e.Payload, e.ReceiveFlags)
                            End If
                        End If
                    End If
                End If

                ' The event is reset and the count is checked again before waiting. If an item and
                ' its signal arrive between the first check and the Reset, the second check sees
                ' the item, so the loop does not sleep on it.
                If NodeChangeEvent_Queue.Count = 0 Then
                    AREV_NodeChangeEvent.Reset()
                    ' The one-second timeout makes the loop recheck the queue at least once a
                    ' second, even when no signal arrives.
                    If NodeChangeEvent_Queue.Count = 0 Then AREV_NodeChangeEvent.WaitOne(1000, True)
                End If

            End While
        Catch ex1 As Threading.ThreadAbortException

        Catch ex As Exception
            ' Any exception other than a thread abort is logged and ends the loop, after which no
            ' further queued events are processed.
            LogError("Exception processing Node change events: " & ex.Message, Nothing, "")
        End Try

    End Sub

#End Region



End Class

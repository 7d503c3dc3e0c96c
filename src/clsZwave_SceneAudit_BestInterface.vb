' Builds HTML audit text for scene-controller buttons and picks the interface that reaches a node
' fastest. It also drains the queue of pending wake-up notifications. The two audit routines
' append fragments to a caller-owned StringBuilder, and each header starts with ", Scene ID", so
' it continues a line the caller has already begun. Find_Best_Interface times no-operation
' commands through the primary and each remote interface and stores the winner in the node's
' MyNetwork entry. HandleWakeUpQ dequeues from zwWakeUpQ until it is empty and hands only recent
' entries to the device's API.
#Region "Imports"
Imports System.Collections.Concurrent
Imports System.Text
Imports HomeSeerAPI
#End Region

Partial Friend Class clsZwave

    ''' <summary>
    ''' Writes the scene data of a manually configured scene button to the audit report
    ''' </summary>
    ''' <param name="dvButton"></param>
    ''' <param name="bup"></param>
    ''' <remarks></remarks>
    Friend Sub DisplayManualScene_ForAudit(ByRef dvButton As clsZWaveDevice, ByRef bup As StringBuilder)
        ' The audit text comes from the button's own scene object. The scene ID is its HomeScene,
        ' the free flag comes from FreeSceneList, and the members come from AllSceneData_Array.
        ' Any exception is caught at the end and written into the report in red, so the report is
        ' never left without an explanation.
        Try
            If dvButton Is Nothing Then Exit Sub
            If dvButton.ZWData Is Nothing Then Exit Sub
            ' A missing scene object is created and stored on the device, so the audit itself can
            ' leave the button with an empty scene attached.
            If dvButton.ZWData.Scene Is Nothing Then dvButton.ZWData.Scene = New clsZWScene(dvButton.HomeIDRaw)

            Dim idx, j As Integer
            Dim SceneID As Integer = 0
            Dim FreeScenes() As Integer
            Dim IsFree As Boolean
            Dim RampText As String
            Dim RampRate As Integer
            Dim SceneData() As clsZWSceneData
            Dim SceneItem As clsZWSceneData

            Try
                ' Reading HomeScene is guarded so that a failure there reports scene 0 instead of
                ' ending the audit.
                SceneID = dvButton.ZWData.Scene.HomeScene
            Catch ex As Exception
                SceneID = 0
            End Try

            'Check whether the scene ID is still unused
            FreeScenes = FreeSceneList()
            ' An ID that still appears in FreeSceneList has not been programmed into any scene, so
            ' it is flagged in red in the header.
            IsFree = False
            If FreeScenes IsNot Nothing AndAlso FreeScenes.Length > 0 Then
                For j = 0 To FreeScenes.Length - 1
                    If FreeScenes(j) = SceneID Then
                        IsFree = True
                        Exit For
                    End If
                Next
            End If

            RampText = ""
            Try
                RampRate = dvButton.ZWData.Scene.RampRate
            Catch ex As Exception
                RampRate = 0
            End Try

            ' For example, 0 gives "Instant", 45 gives "45 Seconds", 130 gives "3 Minutes" (130 -
            ' 127), and 255 gives "Device Default". Values outside 0–255 match no case and leave
            ' RampText empty.
            Select Case RampRate
                Case 0
                    RampText = "Instant"
                Case 1 To 127
                    RampText = RampRate.ToString & " Seconds"
                Case 128 To 254
                    RampText = (RampRate - 127).ToString & " Minutes"
                Case 255
                    RampText = "Device Default"
            End Select

            ' Both headers carry the same ramp and member text. The only difference is the red
            ' "available" warning.
            If IsFree Then
                bup.Append(", Scene ID " & SceneID.ToString & Web_UI_Util.HTML_StartFont("#FF0000") & " WHICH APPEARS TO BE AVAILABLE - NOT PROGRAMMED YET</font>, with a Ramp Rate of " & RampText & ", and has these nodes in the scene: <br>" & vbCrLf & vbCrLf)
            Else
                bup.Append(", Scene ID " & SceneID.ToString & ", with a Ramp Rate of " & RampText & ", and has these nodes in the scene: <br>" & vbCrLf & vbCrLf)
            End If

            SceneData = Nothing
            SceneItem = Nothing
            SceneData = dvButton.ZWData.Scene.AllSceneData_Array
            If SceneData IsNot Nothing AndAlso SceneData.Count > 0 Then
                For idx = 0 To SceneData.Count - 1
                    SceneItem = SceneData(idx)
                    ' Empty slots in the scene data array are skipped without producing a line.
                    If SceneItem Is Nothing Then Continue For

                    Dim NodeText As String = ""
                    NodeText = Get_ZWave_Node_Reference(SceneItem.NodeID)
                    ' The "(ns)" suffix marks a member flagged as non-scene-capable.
                    If SceneItem.NonSceneCapable Then NodeText &= " (ns)"

                    Dim LevelText As String = ""
                    ' Level 0 is off, 99 is full on, 255 is last level, and any other value is
                    ' shown as a percent. &#37; is the HTML entity for the percent sign.
                    Select Case SceneItem.Level
                        Case 0
                            LevelText = "Off"
                        Case 255
                            LevelText = "On or Last Level"
                        Case 99
                            LevelText = "On Full"
                        Case Else
                            LevelText = SceneItem.Level.ToString & "&#37;"
                    End Select

                    bup.Append("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;Scene Member: " & Web_UI_Util.HTML_StartFont("#008000") & NodeText & " to level " & LevelText & "</font><br>" & vbCrLf & vbCrLf)
                Next
            End If

        Catch ex As Exception
            ' Exception text is written into the report instead of being rethrown, so one bad
            ' button does not abort the rest of the audit.
            bup.Append(Web_UI_Util.HTML_StartFont("#FF0000") & "Exception working with scene: </font>" & ex.Message & "<br>" & vbCrLf & vbCrLf)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the scene data of a saved scene to the audit report
    ''' </summary>
    ''' <param name="dvButton"></param>
    ''' <param name="Scene"></param>
    ''' <param name="bup"></param>
    ''' <remarks></remarks>
    Friend Sub DisplaySavedScene_ForAudit(ByRef dvButton As clsZWaveDevice, ByRef Scene As clsZWScene, ByRef bup As StringBuilder)
        ' This routine works from a stored scene object. It resolves each member through its
        ' device reference when one is set, otherwise through its node ID. The action text depends
        ' on the member: thermostat settings for thermostats, a dim level for dimmers, or Off/On
        ' for everything else.
        Dim idx As Integer
        Dim SceneItem As clsZWSceneData
        Dim dvParent As clsZWaveDevice = Nothing
        Dim MemberText As String = ""

        ' Without a builder there is nowhere to report anything, so nothing is checked.
        If bup Is Nothing Then Exit Sub

        If dvButton Is Nothing Then
            bup.Append("<br>" & vbCrLf)
            bup.Append("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;" & Web_UI_Util.HTML_StartFont("#FF0000") & " INVALID BUTTON DEVICE REFERENCE</font><br>" & vbCrLf & vbCrLf)
        Else
            ' A device that is not a scene-controller button gets a red message and an early exit.
            ' A Nothing button, by contrast, only gets the message.
            If Not IsSceneControllerButton(dvButton) Then
                bup.Append("<br>" & vbCrLf)
                bup.Append("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;" & Web_UI_Util.HTML_StartFont("#FF0000") & " INVALID BUTTON DEVICE REFERENCE: " & Util.DeviceName(dvButton) & "</font><br>" & vbCrLf & vbCrLf)
                Exit Sub
            End If

            If Scene Is Nothing Then
                bup.Append("<br>" & vbCrLf)
                bup.Append("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;" & Util.DeviceName(dvButton) & " button " & dvButton.ZWData.Scene_Button.ToString & Web_UI_Util.HTML_StartFont("#FF0000") & " Has an INVALID Saved Z-Wave Scene Object.</font><br>" & vbCrLf & vbCrLf)
            Else
                ' A failure to find the parent only disables the HomeSeer-association line below;
                ' the members are still listed.
                Try
                    dvParent = dvButton.GetParent()
                Catch ex As Exception
                    dvParent = Nothing
                End Try

                Try
                    Dim RampText As String = ""
                    Dim dvMember As clsZWaveDevice

                    Try
                        ' The mapping is the same as in DisplayManualScene_ForAudit, e.g. 200
                        ' becomes "73 Minutes". Any failure reading the rate is shown as unknown
                        ' rather than stopping the listing.
                        Select Case Scene.RampRate
                            Case 0
                                RampText = "Instant"
                            Case 1 To 127
                                RampText = Scene.RampRate.ToString & " Seconds"
                            Case 128 To 254
                                RampText = (Scene.RampRate - 127).ToString & " Minutes"
                            Case 255
                                RampText = "Device Default"
                        End Select
                    Catch ex As Exception
                        RampText = "(Unknown Due to Error)"
                    End Try

                    Try
                        Dim SceneID As Integer = 0
                        ' Scenes stored in the controller use their Aspire number, and the others
                        ' use the home scene number. Only 1–255 is accepted, so 0, negative and
                        ' larger values all leave SceneID at 0.
                        If Scene.InController Then
                            If Scene.AspireScene > 0 And Scene.AspireScene < 256 Then SceneID = Scene.AspireScene
                        Else
                            If Scene.HomeScene > 0 And Scene.HomeScene < 256 Then SceneID = Scene.HomeScene
                        End If

                        'Check whether the scene ID is still unused
                        Dim IsFree As Boolean = False
                        Dim FreeScenes() As Integer
                        ' An ID of 0 is treated as free without consulting FreeSceneList, so an
                        ' out-of-range scene number is always shown as not programmed.
                        If SceneID = 0 Then
                            IsFree = True
                        Else
                            FreeScenes = FreeSceneList()
                            If FreeScenes IsNot Nothing Then
                                For idx = 0 To FreeScenes.Length - 1
                                    If SceneID = FreeScenes(idx) Then
                                        IsFree = True
                                        Exit For
                                    End If
                                Next
                            End If
                        End If

                        ' Util.IIf adds the Aspire note and the red availability warning only when
                        ' their conditions hold.
                        bup.Append(", Scene ID " & SceneID.ToString & Util.IIf(Scene.InController, " (An Aspire Scene)", "") & Util.IIf(IsFree, Web_UI_Util.HTML_StartFont("#FF0000") & " WHICH APPEARS TO BE AVAILABLE - NOT PROGRAMMED YET</font>", "") & ", with a Ramp Rate of " & RampText & ", and has these nodes in the scene: " & "<br>" & vbCrLf & vbCrLf)
                    Catch ex As Exception
                        bup.Append(Web_UI_Util.HTML_StartFont("#FF0000") & " ENCOUNTERED AN ERROR GETTING SCENE INFORMATION</font><br>" & vbCrLf & vbCrLf)
                    End Try

                    dvMember = Nothing
                    Try
                        If Scene.AllSceneData_Array IsNot Nothing Then
                            Dim MemberNode As Byte

                            'HomeSeer itself may be a member of the button's association group
                            If dvParent IsNot Nothing Then
                                If dvParent.API(Nothing).App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(dvParent, dvButton.ZWData.Scene_Button, True, False) Then bup.Append("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;Scene Member: " & Web_UI_Util.HTML_StartFont("#008000") & "HomeSeer</font><br>" & vbCrLf & vbCrLf)
                            End If

                            MemberNode = 0
                            ' Each member line is built from scratch. MemberText, MemberNode and
                            ' dvMember are reset per item, so values from the previous member
                            ' never leak into the next line.
                            For idx = 0 To Scene.AllSceneData_Array.Length - 1
                                SceneItem = Scene.AllSceneData_Array(idx)
                                MemberText = ""
                                MemberNode = 0
                                dvMember = Nothing
                                If SceneItem IsNot Nothing Then
                                    ' A positive device reference takes priority over the stored
                                    ' node ID.
                                    If SceneItem.dvRef > 0 Then
                                        dvMember = Nothing
                                        Try
                                            dvMember = Globals.DM.Device_Get(SceneItem.dvRef)
                                        Catch ex As Exception
                                            dvMember = Nothing
                                        End Try
                                        If dvMember Is Nothing Then
                                            MemberText = Web_UI_Util.HTML_StartFont("#FF0000") & "INVALID/MISSING Device"
                                        Else
                                            ' The member is shown in green only when the device's
                                            ' current node matches the node saved in the scene.
                                            ' Otherwise both numbers are printed in red, e.g.
                                            ' "[Device node=12, Scene node=9]".
                                            If SceneItem.NodeID = dvMember.Node_ID Or SceneItem.NodeID = dvMember.Node_ID Then
                                                ' MemberNode is set only on this matching path, and
                                                ' it is the node later used to find the thermostat's
                                                ' companion devices.
                                                MemberNode = dvMember.Node_ID
                                                MemberText = Web_UI_Util.HTML_StartFont("#008000") & Util.DeviceName(dvMember.dvRef)
                                            Else
                                                MemberText = Web_UI_Util.HTML_StartFont("#FF0000") & Util.DeviceName(dvMember.dvRef) & " [Device node=" & dvMember.Node_ID.ToString & ", Scene node=" & SceneItem.NodeID.ToString & "]"
                                            End If
                                        End If
                                        ' Every branch above leaves a font tag open, and this line
                                        ' closes it after the node number.
                                        MemberText = MemberText & " (Node " & SceneItem.NodeID.ToString & ")</font>"
                                    ElseIf ZWave_Utils.ValidNode(SceneItem.NodeID) Then
                                        ' If the node reference already reports the node as
                                        ' invalid, its own closing tags are stripped so that the
                                        ' single closing tag added after this stays balanced.
                                        ' Otherwise the text is wrapped in green.
                                        MemberText = Get_ZWave_Node_Reference(SceneItem.NodeID)
                                        If MemberText.ToUpper.Contains("INVALID") Then
                                            MemberText = Replace(MemberText, "</font>", "")
                                        Else
                                            MemberText = Web_UI_Util.HTML_StartFont("#008000") & MemberText
                                        End If
                                        MemberText &= "</font>"
                                    Else
                                        MemberText = Web_UI_Util.HTML_StartFont("#FF0000") & "INVALID/MISSING Device"
                                    End If

                                    ' Members without a resolved device get only their name.
                                    ' Action text needs the device to decide between thermostat,
                                    ' dimmer and on/off wording.
                                    If dvMember Is Nothing Then
                                        bup.Append("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;Scene Member: " & MemberText & "<br>" & vbCrLf & vbCrLf)
                                    Else
                                        Dim LineText As String = "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;Scene Member:" & MemberText & ": "

                                        'Thermostats get their mode, fan and setpoint listed
                                        If (dvMember.ZWRoot.Node_Type = Zensys.ZWave.GenericDevices.Types.THERMOSTAT Or dvMember.ZWData.CommandClass = Zensys.ZWave.CommandClasses.Types.THERMOSTAT_MODE) And Not IsDanfossANYTHING(dvMember) Then
                                            ' When no thermostat settings were saved, a
                                            ' placeholder is created on the scene item itself.
                                            ' Mode and fan are -1 and the setpoint is 0, so the
                                            ' setpoint later prints as (N/A) because it falls
                                            ' outside 1–199.
                                            If SceneItem.ThermScene Is Nothing Then
                                                SceneItem.ThermScene = New Cooper_Therm_Scene
                                                SceneItem.ThermScene.dvRef = dvMember.dvRef
                                                If Scene.InController Then
                                                    If Scene.AspireScene > 0 And Scene.AspireScene < 256 Then SceneItem.ThermScene.SceneID = Scene.AspireScene
                                                Else
                                                    If Scene.HomeScene > 0 And Scene.HomeScene < 256 Then SceneItem.ThermScene.SceneID = Scene.HomeScene
                                                End If
                                                SceneItem.ThermScene.ThermFanMode = CType(-1, ZW_ConstantsEnums.ZW_Therm_Fan_Modes)
                                                SceneItem.ThermScene.ThermMode = CType(-1, ZW_ConstantsEnums.ZW_Therm_Modes)
                                                SceneItem.ThermScene.ThermSetpoint = 0
                                                SceneItem.ThermScene.ZWNodeID = dvMember.Node_ID
                                            End If

                                            Dim ModeControls As List(Of CAPI.CAPIControl) = Nothing
                                            Dim FanControls As List(Of CAPI.CAPIControl) = Nothing
                                            Dim SetpointControls As List(Of CAPI.CAPIControl) = Nothing
                                            ' The member device itself supplies the mode controls.
                                            ' The fan-mode device and the setpoint devices are
                                            ' found among all devices that share the member's
                                            ' node.
                                            Dim dvMode As clsZWaveDevice = dvMember
                                            Dim dvFan As clsZWaveDevice = Nothing
                                            Dim dvSetpoints As New List(Of clsZWaveDevice)
                                            Dim NodeDevices() As clsZWaveDevice = Nothing
                                            Dim PrevText As Boolean

                                            Try
                                                NodeDevices = Find_Devices_Using_ZWave_NodeID(MemberNode)
                                            Catch ex As Exception
                                                NodeDevices = Nothing
                                            End Try

                                            If NodeDevices IsNot Nothing AndAlso NodeDevices.Count > 0 Then
                                                ' If several fan-mode devices exist, the last one
                                                ' found is used. All setpoint devices are kept.
                                                For Each dvNode As clsZWaveDevice In NodeDevices
                                                    If dvNode Is Nothing Then
                                                    ElseIf dvNode.ZWData.CommandClass = Zensys.ZWave.CommandClasses.Types.THERMOSTAT_FAN_MODE Then
                                                        dvFan = dvNode
                                                    ElseIf dvNode.ZWData.CommandClass = Zensys.ZWave.CommandClasses.Types.THERMOSTAT_SETPOINT Then
                                                        dvSetpoints.Add(dvNode)
                                                    End If
                                                Next
                                            End If

                                            PrevText = False
                                            If dvMode IsNot Nothing Then
                                                ' A mode is printed only when the saved mode equals
                                                ' the value of one of the device's controls, and the
                                                ' control's label is used as the text. With no
                                                ' controls, the enum name is used, but only if the
                                                ' saved value is a defined mode.
                                                ModeControls = Util.CAPIGetAllControls(dvMode.dvRef, False)
                                                If ModeControls IsNot Nothing AndAlso ModeControls.Count > 0 Then
                                                    For c As Integer = 1 To ModeControls.Count
                                                        If Convert.ToInt32(SceneItem.ThermScene.ThermMode) = Convert.ToInt32(ModeControls(c - 1).ControlValue) Then
                                                            LineText = LineText & "Set Mode to " & ModeControls(c - 1).Label & " "
                                                            Exit For
                                                        End If
                                                    Next
                                                Else
                                                    If [Enum].IsDefined(GetType(ZW_ConstantsEnums.ZW_Therm_Modes), SceneItem.ThermScene.ThermMode) Then
                                                        If PrevText Then LineText &= ", "
                                                        LineText = LineText & "Set Mode to " & SceneItem.ThermScene.ThermMode.ToString
                                                        LineText = LineText & ", Set Setpoint to " & SceneItem.ThermScene.ThermSetpoint.ToString
                                                    End If
                                                End If
                                            End If

                                            ' Fan text follows the same rule as the mode: a
                                            ' matching control label first, otherwise the enum
                                            ' name of a defined fan mode.
                                            If dvFan IsNot Nothing Then
                                                FanControls = Util.CAPIGetAllControls(dvFan.dvRef, False)
                                                If FanControls IsNot Nothing AndAlso FanControls.Count > 0 Then
                                                    For c As Integer = 1 To FanControls.Count
                                                        If Convert.ToInt32(SceneItem.ThermScene.ThermFanMode) = Convert.ToInt32(FanControls(c - 1).ControlValue) Then
                                                            LineText = LineText & "Set Fan to " & FanControls(c - 1).Label & " "
                                                            Exit For
                                                        End If
                                                    Next
                                                Else
                                                    If [Enum].IsDefined(GetType(ZW_ConstantsEnums.ZW_Therm_Fan_Modes), SceneItem.ThermScene.ThermFanMode) Then
                                                        LineText = LineText & "Set Fan Mode to " & SceneItem.ThermScene.ThermFanMode.ToString & " "
                                                        PrevText = True
                                                    End If
                                                End If
                                            End If

                                            ' One phrase is added per setpoint device that has
                                            ' controls, each showing the same saved setpoint. For
                                            ' example, two setpoint devices and a setpoint of 72
                                            ' give "Set Mode Setpoint to 72 " twice.
                                            If dvSetpoints IsNot Nothing AndAlso dvSetpoints.Count > 0 Then
                                                For Each dvSetpoint As clsZWaveDevice In dvSetpoints
                                                    If dvSetpoint IsNot Nothing Then
                                                        SetpointControls = Util.CAPIGetAllControls(dvSetpoint.dvRef, False)
                                                        If SetpointControls IsNot Nothing AndAlso SetpointControls.Count > 0 Then
                                                            If SceneItem.ThermScene.ThermSetpoint > 0 And SceneItem.ThermScene.ThermSetpoint < 200 Then
                                                                LineText = LineText & "Set Mode Setpoint to " & SceneItem.ThermScene.ThermSetpoint.ToString & " "
                                                            Else
                                                                LineText &= "Set Mode Setpoint to (N/A) "
                                                            End If
                                                        End If
                                                    End If
                                                Next
                                            End If
                                        Else
                                            ' Dimmers get the level mapping used elsewhere, e.g.
                                            ' 40 becomes "Set to 40%". Devices that cannot dim
                                            ' show only Off for 0 and On for anything else,
                                            ' including 255.
                                            If dvMember.HSDV() IsNot Nothing AndAlso dvMember.HSDV().Can_Dim(Nothing) Then
                                                Select Case SceneItem.Level
                                                    Case 0
                                                        LineText &= "Off"
                                                    Case 99
                                                        LineText &= "On Full"
                                                    Case 255
                                                        LineText &= "On at Last Level"
                                                    Case Else
                                                        LineText = LineText & "Set to " & SceneItem.Level.ToString & "&#37;"
                                                End Select
                                            Else
                                                If SceneItem.Level = 0 Then
                                                    LineText &= "Off"
                                                Else
                                                    LineText &= "On"
                                                End If
                                            End If
                                        End If

                                        bup.Append(LineText & "<br>" & vbCrLf & vbCrLf)
                                    End If
                                End If
                            Next
                        End If
                    Catch ex As Exception
                        ' A failure here stops the remaining members, but the header written above
                        ' stays in the report.
                        bup.Append(Web_UI_Util.HTML_StartFont("#FF0000") & "Exception working with scene data: </font>" & ex.Message & "<br>" & vbCrLf & vbCrLf)
                    End Try

                Catch ex As Exception
                    bup.Append(Web_UI_Util.HTML_StartFont("#FF0000") & "Exception working with scene: </font>" & ex.Message & "<br>" & vbCrLf & vbCrLf)
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Tests the primary and all remote interfaces and assigns the fastest one to the device
    ''' </summary>
    ''' <param name="zd"></param>
    ''' <param name="RemoteIFUpdated"></param>
    ''' <param name="NoQueue"></param>
    ''' <remarks></remarks>
    Friend Sub Find_Best_Interface(ByRef zd As clsZWaveDevice, ByRef RemoteIFUpdated As Boolean, ByVal NoQueue As Boolean)
        ' Testing runs only when more than one interface exists and the node either has 254 in its
        ' network entry or has Set_Remote_Interface raised. Otherwise the else branch only reports
        ' completion.
        If IFace_Count() > 1 AndAlso (MyNetwork()(zd.Node_ID) = 254 Or zd.ZWRoot.Set_Remote_Interface) Then
            ' The original entry is kept so that saving and the follow-up steps run only when the
            ' choice actually changes.
            Dim OrigIF As Byte = MyNetwork()(zd.Node_ID)
            Dim iface As ZWaveAPI
            Dim IFStuff As clsZWDataManager.clsZWStuff
            Dim sw As Stopwatch
            Dim Success As Boolean
            Dim Attempt, BestIF, BestTime, GoodCount As Integer

            Util.LogInfo("Testing all remote interfaces to determine most reliable one for this device...", Nothing, "")
            iface = Nothing
            IFStuff = Nothing
            sw = New Stopwatch
            BestIF = 0

            'Time the primary interface first
            Util.LogInfo("Testing communications with primary interface for node " & zd.Node_ID.ToString & " (" & Util.DeviceName(zd.dvRef) & ")", Nothing, "")
            sw.Start()
            GoodCount = 0
            ' Three no-operation commands are timed together, and the first failure ends the
            ' attempts.
            For Attempt = 1 To 3
                Success = zd.API(Nothing).App.NO_OPERATION_NO_OPERATION_SET(zd.Node_ID, True)
                If Not Success Then Exit For
                GoodCount += 1
            Next
            sw.Stop()
            ' The primary counts only if all three attempts succeeded; otherwise 60000 ms acts as
            ' its time, so any remote interface completing within 60 s wins.
            If GoodCount > 2 Then
                BestTime = CInt(sw.ElapsedMilliseconds)
            Else
                BestTime = 60000
            End If

            Try
                IFStuff = Globals.DM.IFStuff_Get(zd.HomeID)
            Catch ex As Exception
                IFStuff = Nothing
            End Try

            'Then each remote interface
            If IFStuff IsNot Nothing Then
                ' Each remote interface gets the same three-command test on a reset stopwatch.
                For IFIndex As Integer = 0 To IFStuff.IFace_Count_MinusOne()
                    iface = IFStuff.IFace_Get_ByIndex(IFIndex)
                    If iface Is Nothing Then Continue For

                    Util.LogInfo("Testing communications with remote interface " & iface.CTRL_Node.ToString & " (" & iface.gFriendlyName & ") for node " & zd.Node_ID.ToString & " (" & Util.DeviceName(zd.dvRef) & ")", Nothing, "")
                    GoodCount = 0
                    sw.Reset()
                    sw.Start()
                    For Attempt = 1 To 3
                        Success = iface.App.NO_OPERATION_NO_OPERATION_SET(zd.Node_ID, True)
                        If Not Success Then Exit For
                        GoodCount += 1
                    Next
                    sw.Stop()
                    ' Success is still True only if all three attempts passed. A remote interface
                    ' must be strictly faster than the best so far, so on a tie the earlier choice
                    ' stays. For example, with the primary at 900 ms, remote A at 600 ms and
                    ' remote B at 700 ms, A's controller node is chosen.
                    If Success Then
                        If sw.ElapsedMilliseconds < BestTime Then
                            BestTime = CInt(sw.ElapsedMilliseconds)
                            BestIF = iface.CTRL_Node
                        End If
                    End If
                Next
            End If

            ' BestIF stays 0 when no remote interface beat the primary's time.
            MyNetwork()(zd.Node_ID) = CByte(BestIF)
            ' Clearing the flag consumes the request, so the node is not retested unless the flag
            ' is raised again or the entry is 254.
            zd.ZWRoot.Set_Remote_Interface = False

            ' Only a changed assignment is persisted. After saving, notifications are re-enabled
            ' and the return route is reset through the new path.
            If MyNetwork()(zd.Node_ID) <> OrigIF Then
                Globals.DoDBConfigItem(Util.DBDoWhat.SaveZWNetwork, MyNetwork(), 0)
                ' Stage records which step was running, so the log can name the step that threw.
                Dim Stage As String = "Resetting the Interface Cache"
                Try
                    Stage = "Enabling Instant Status"
                    Devices_94_EnableNotifications(zd, CType(3, ZW_ConstantsEnums.SyncType), NoQueue, Nothing)
                    Stage = "Resetting Return Route"
                    zd.API(Nothing).DS_Set_Reset_Return_Route(zd, NoQueue)
                Catch ex As Exception
                    Util.LogError("The remote interface for " & Util.DeviceName(zd.dvRef) & " was changed (in FBI), and there was an exception doing change post processing (" & Stage & "): " & ex.Message, Nothing, "")
                End Try
            End If
            ' The caller is told the interface check is done on both branches, whether or not
            ' anything was tested or changed.
            RemoteIFUpdated = True
        Else
            RemoteIFUpdated = True
        End If
    End Sub

    ''' <summary>
    ''' Processes the queued wake-up notifications; entries older than 4 seconds are dropped
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub HandleWakeUpQ()
        ' Entries are removed one at a time from the concurrent queue. Anything skipped below is
        ' dropped, not requeued.
        Dim WakeObj As ZW_ConstantsEnums.WakeUp_Object = Nothing

        ' An empty queue returns early, without logging.
        If zwWakeUpQ.Count < 1 Then Exit Sub

        Util.LogDebug("Handling WAKE-UP: Queue contains " & zwWakeUpQ.Count.ToString & " entries.", Nothing, "")

        Do
            ' TryDequeue can fail if another consumer emptied the queue first. In that case the
            ' loop just rechecks Count.
            If zwWakeUpQ.TryDequeue(WakeObj) Then
                If WakeObj.zd Is Nothing Then Continue Do

                Try
                    ' While the network is optimizing, wake-ups are discarded. An error reading
                    ' the flag is ignored, and the entry is still processed.
                    If MyNetwork().Optimizing Then Continue Do
                Catch ex As Exception
                End Try

                ' Entries whose device has an invalid node ID are dropped.
                If ZWave_Utils.InvalidNode(WakeObj.zd.Node_ID) Then Continue Do

                If Globals.gDebugLog Then
                    Util.LogDebug("Handling WAKE-UP from " & Util.DeviceName(WakeObj.zd) & ", Node " & WakeObj.zd.Node_ID.ToString & " Received at " & WakeObj.DateTime.ToString, Nothing, "")
                End If

                ' Anything older than 3999 ms is cancelled. For example, an entry queued at
                ' 10:00:00.000 and handled at 10:00:04.500 is 4500 ms old and is only logged.
                If DateTime.Now.Subtract(WakeObj.DateTime).TotalMilliseconds > 3999 Then
                    If Globals.gDebugLog Then
                        Util.LogDebug("Handling WAKE-UP Cancelled for node " & WakeObj.zd.Node_ID.ToString & " - wake-up queued at " & WakeObj.DateTime.ToString, Nothing, "")
                    End If
                    Try
                        ' The warning goes to the log only when the network has poll-error logging
                        ' enabled. The debug message above depends on the global debug flag
                        ' instead.
                        If MyNetwork().gLogZWPollErrors Then
                            Util.LogWarning("WAKE-UP Cancelled for node " & WakeObj.zd.Node_ID.ToString & " - wake-up queued at " & WakeObj.DateTime.ToString & ".  Too much time has elapsed.", Nothing, "")
                        End If
                    Catch ex As Exception
                    End Try
                Else
                    If WakeObj.zd IsNot Nothing Then
                        ' Fresh wake-ups are passed whole to the device's API, which receives both
                        ' the device and the time the wake-up arrived.
                        WakeObj.zd.API(Nothing).WakeUpNotification(WakeObj)
                    End If
                End If
            End If
        Loop While zwWakeUpQ.Count > 0
    End Sub

End Class

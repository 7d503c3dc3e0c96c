' Runs a stored Z-Wave scene by sorting its member devices into three groups and sending each
' group commands it can accept. Devices whose root supports SCENE_ACTUATOR_CONF are activated
' together with one scene activation by ID, or switched off with zero-level sets on deactivation.
' Other switches and dimmers get individual or batched level sets. Thermostat mode, setpoint and
' fan-mode devices are handled last and only on activation. Return codes from the switch and scene
' calls are added into one integer that decides the Boolean result.
Imports HomeSeerAPI
Imports System.Web
Imports System.Web.Script.Serialization
Imports Scheduler
Imports Zensys.ZWave
Imports ZW_ConstantsEnums

Partial Friend Class clsZwave

#Region "Scenes"

    ''' <summary>
    ''' Returns False early for a missing scene, an empty data array or an unresolvable scene ID.
    ''' No_Queue is passed unchanged to every send call. OKToLogLocal gates only the summary log
    ''' lines; per-thermostat lines use each device's own logging setting.
    ''' </summary>
    Friend Function Execute_ZWave_Saved_Scene(ByRef Scene As clsZWScene, Activate As Boolean, ByRef SEND_OPTIONS As Long, No_Queue As Boolean, Optional OKToLogLocal As Boolean = True) As Boolean

        If Scene Is Nothing Then Return False
        If Scene.AllSceneData_Array Is Nothing Then Return False
        If Scene.AllSceneData_Array.Length < 1 Then Return False

        Dim SceneData As clsZWSceneData = Nothing
        Dim ZDevice As clsZWaveDevice = Nothing
        Dim NODES_STRING As String = ""
        Dim NonScenes As New List(Of clsZWSceneData)

        Dim ScenePairs As New List(Of ZW_ConstantsEnums.ScenePair)
        Dim BinarySwitches As New List(Of ZW_ConstantsEnums.ScenePair)
        Dim Dimmers As New List(Of ZW_ConstantsEnums.ScenePair)
        Dim NonScene_Pairs As New List(Of ZW_ConstantsEnums.ScenePair)
        Dim NonScene_Binary_Switches As New List(Of ZW_ConstantsEnums.ScenePair)
        Dim NonScene_Dimmers As New List(Of ZW_ConstantsEnums.ScenePair)

        Dim tPair As ZW_ConstantsEnums.ScenePair
        Dim Result As Integer = 0
        Dim Scene_ID As Integer
        ' AspireScene takes precedence over HomeScene, and only values 1 through 255 are accepted.
        ' For example, AspireScene 0 with HomeScene 12 gives Scene_ID 12, while AspireScene 300
        ' with HomeScene 0 ends in the warning and False.
        If Scene.AspireScene > 0 And Scene.AspireScene < 256 Then
            Scene_ID = Scene.AspireScene
        ElseIf Scene.HomeScene > 0 And Scene.HomeScene < 256 Then
            Scene_ID = Scene.HomeScene
        Else
            Util.LogWarning("Could not execute saved scene " & Scene.SceneName & ", Could not resolve Aspire or Home Scene ID Number.")
            Return False
        End If

        ' Each entry is classified once. Null entries, and entries whose device lookup throws or
        ' returns Nothing, are skipped without logging.
        For i = 0 To (Scene.AllSceneData_Array.Length - 1)
            SceneData = Scene.AllSceneData_Array(i)

            If SceneData Is Nothing Then Continue For
            ZDevice = Nothing
            Try
                ZDevice = DM.Device_Get(SceneData.dvRef)
            Catch ex As Exception
                ZDevice = Nothing
            End Try
            If ZDevice Is Nothing Then Continue For

            'Danfoss controlled by IFFT only
            If IsDanfossRadiator(ZDevice) Then
                Continue For
            End If
            ' EUROtronics Stella radiators, like Danfoss ones, are left out of every group, so a
            ' scene sends them no command of any kind.
            If IsEUROtronicsStellaRadiator(ZDevice) Then
                Continue For
            End If

            ' The class test is made on ZWRoot, so support is judged per node rather than per
            ' endpoint. Scene-capable nodes are also joined into NODES_STRING as a comma-separated
            ' list, e.g. nodes 5 and 9 give "5,9", which is passed as-is to Set_Scene_Activate.
            If ZDevice.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.SCENE_ACTUATOR_CONF) Then

                If String.IsNullOrEmpty(NODES_STRING) Then
                    NODES_STRING = ZDevice.Node_ID.ToString
                Else
                    NODES_STRING &= "," & ZDevice.Node_ID.ToString
                End If

                tPair = New ScenePair
                tPair.Level = SceneData.Level
                tPair.Node = ZDevice.Node_ID

                ' When ZWData is absent the pair keeps the default Instance value.
                If ZDevice.ZWData IsNot Nothing Then tPair.Instance = ZDevice.ZWData.CommandClass_Instance

                tPair.zd = ZDevice


                Try
                    ScenePairs.Add(tPair)
                Catch
                End Try

                ' A pair goes into at most one of BinarySwitches or Dimmers, and binary is checked
                ' first. A device supporting neither stays only in ScenePairs, which later sends
                ' deactivation down the Basic path.
                If ZDevice.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.SWITCH_BINARY) Then
                    Try
                        BinarySwitches.Add(tPair)
                    Catch
                    End Try

                ElseIf ZDevice.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.SWITCH_MULTILEVEL) Then

                    Try
                        Dimmers.Add(tPair)
                    Catch
                    End Try

                End If

            Else

                ' Thermostat mode, fan-mode and setpoint devices without scene support are kept as
                ' raw SceneData for the thermostat pass rather than as level pairs.
                If ZDevice.ZWData IsNot Nothing AndAlso (ZDevice.ZWData.CommandClass = Zensys.ZWave.CommandClasses.Types.THERMOSTAT_FAN_MODE Or ZDevice.ZWData.CommandClass = Zensys.ZWave.CommandClasses.Types.THERMOSTAT_MODE Or ZDevice.ZWData.CommandClass = Zensys.ZWave.CommandClasses.Types.THERMOSTAT_SETPOINT) Then

                    NonScenes.Add(SceneData)

                Else

                    ' The remaining non-scene devices get the same pair shape and the same
                    ' binary-then-multilevel split as scene devices.
                    tPair = New ScenePair
                    tPair.Level = SceneData.Level
                    tPair.Node = ZDevice.Node_ID

                    If ZDevice.ZWData IsNot Nothing Then tPair.Instance = ZDevice.ZWData.CommandClass_Instance

                    tPair.zd = ZDevice

                    Try
                        NonScene_Pairs.Add(tPair)
                    Catch
                    End Try

                    If ZDevice.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.SWITCH_BINARY) Then
                        Try
                            NonScene_Binary_Switches.Add(tPair)
                        Catch
                        End Try

                    ElseIf ZDevice.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.SWITCH_MULTILEVEL) Then
                        Try
                            NonScene_Dimmers.Add(tPair)
                        Catch
                        End Try

                    End If

                End If

            End If


        Next

        If ScenePairs.Count > 0 Then

            If Activate Then
                ' The logged level is that of the last pair added. Set_Scene_Activate itself
                ' receives only the node list, scene ID and ramp rate, with no per-device level.
                Util.LogInfoOK("Activating SAVED scene " & Scene_ID.ToString & " on nodes " & NODES_STRING & " to Level " & ScenePairs(ScenePairs.Count - 1).Level.ToString & " at Ramp Rate " & Scene.RampRate.ToString, OKToLogLocal)
                Result += Set_Scene_Activate(NODES_STRING, Scene_ID, Scene.RampRate, No_Queue)

            Else
                Util.LogInfoOK("DE-Activating SAVED scene " & Scene_ID.ToString & " on nodes " & NODES_STRING, OKToLogLocal)
                '" Although the usage of this Command Class[COMMAND_CLASS_SCENE_ACTIVATION] usually results in the ending of an action, 
                ' Workaround:
                'you can stop fade of multi level devices with a COMMAND_CLASS_SWITCH_MULTILEVEL Set, sending the current value if you exactly know the current value of the device."
                If ScenePairs.Count = (BinarySwitches.Count + Dimmers.Count) Then
                    ' This path is taken when every scene device is a binary switch or a dimmer,
                    ' and each type gets its own zero-level set. For example, 3 pairs made of 2
                    ' switches and 1 dimmer take it, while 3 pairs made of 1 switch, 1 dimmer and
                    ' one unclassified device fall to a single Basic set of 0 for all of them.
                    Result += Set_SwitchBinary_Real(0, BinarySwitches, No_Queue)
                    Result += Set_SwitchMultilevel_Real(0, Dimmers, No_Queue)
                Else
                    Result += Set_Basic_Real(0, ScenePairs, No_Queue)
                End If
            End If

        End If

        If NonScene_Pairs IsNot Nothing Then
            If NonScene_Pairs.Count > 0 Then
                ' The same completeness test as for scene devices chooses between typed switch
                ' commands and Basic commands.
                If NonScene_Pairs.Count = (NonScene_Binary_Switches.Count + NonScene_Dimmers.Count) Then
                    If Activate Then 'Sending ON and OFF paring here
                        ' Each device is sent its own stored level in a one-item list, because
                        ' levels differ per device. An exception from one device is swallowed, so
                        ' the remaining devices are still sent their levels.
                        For Each tPair In NonScene_Pairs
                            Try
                                Util.LogInfoOK("Activating SAVED scene " & Scene_ID.ToString & " on non-Scene device node " & tPair.Node.ToString & " to Level " & tPair.Level.ToString, OKToLogLocal)

                                Dim tList As New List(Of ScenePair)
                                tList.Add(tPair)

                                ' On activation a root that supports SWITCH_MULTILEVEL gets a
                                ' multilevel set; every other root gets a binary set with the same
                                ' level value.
                                If tPair.zd.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.SWITCH_MULTILEVEL) Then
                                    Result += Set_SwitchMultilevel_Real(CInt(tPair.Level), tList, No_Queue)

                                Else

                                    Result += Set_SwitchBinary_Real(CInt(tPair.Level), tList, No_Queue)

                                End If
                            Catch
                            End Try
                        Next
                    Else
                        ' Deactivation batches all binary switches into one zero-level call and
                        ' all dimmers into another.
                        Util.LogInfoOK("DE-Activating SAVED scene (non-Scene devices) " & Scene_ID.ToString & " on nodes " & NODES_STRING, OKToLogLocal)
                        Result += Set_SwitchBinary_Real(0, NonScene_Binary_Switches, No_Queue)
                        Result += Set_SwitchMultilevel_Real(0, NonScene_Dimmers, No_Queue)
                    End If
                Else
                    If Activate Then
                        For Each tPair In NonScene_Pairs
                            Try
                                Util.LogInfoOK("Activating SAVED scene " & Scene_ID.ToString & " on non-Scene device node " & tPair.Node.ToString & " to Level " & tPair.Level.ToString, OKToLogLocal)

                                Dim tList As New List(Of ScenePair)
                                tList.Add(tPair)
                                ' In the mixed group each device gets a Basic set of its own
                                ' level. CByte throws for levels outside 0 to 255, and the
                                ' surrounding Try then skips only that device.
                                Result += Set_Basic_Real(CByte(tPair.Level), tList, No_Queue)

                            Catch
                            End Try
                        Next
                    Else
                        Util.LogInfoOK("DE-Activating SAVED scene " & Scene_ID.ToString, OKToLogLocal)
                        ' Deactivation of the mixed group is one batched Basic set of 0 to every
                        ' non-scene pair.
                        Result += Set_Basic_Real(0, NonScene_Pairs, No_Queue)
                    End If
                End If
            End If
        End If

        ' Thermostat settings are applied only when activating and when at least one entry was
        ' collected. Deactivation leaves thermostats untouched.
        If Not Activate Then
        ElseIf NonScenes Is Nothing Then
        ElseIf NonScenes.Count < 1 Then
        Else

            For Each SceneData In NonScenes

                If SceneData Is Nothing Then
                ElseIf SceneData.ThermScene Is Nothing Then
                Else
                    ' The node ID stored with ThermScene must pass InvalidNode before anything is
                    ' sent for the entry.
                    If ZWave_Utils.InvalidNode(CType(SceneData.ThermScene.ZWNodeID, Int32)) Then
                    Else
                        Dim ZWnode As Byte = SceneData.ThermScene.ZWNodeID
                        Dim zd As clsZWaveDevice = Nothing

                        Try
                            ' The device is looked up again by dvRef, and the command class on its
                            ' ZWData selects which thermostat setting to apply.
                            zd = DM.Device_Get(SceneData.dvRef)
                        Catch ex As Exception
                            zd = Nothing
                        End Try

                        If zd Is Nothing Then Continue For
                        If zd.ZWData Is Nothing Then Continue For

                        Select Case zd.ZWData.CommandClass

                            Case Zensys.ZWave.CommandClasses.Types.THERMOSTAT_MODE
                                CheckPairs(zd)

                                ' A stored mode value outside ZW_Therm_Modes sends nothing and
                                ' logs nothing.
                                If System.Enum.IsDefined(GetType(ZW_ConstantsEnums.ZW_Therm_Modes), SceneData.ThermScene.ThermMode) Then

                                    Util.LogInfoOK("Scene activation is setting the thermostat mode to " & SceneData.ThermScene.ThermMode.ToString & " on " & Util.DeviceName(zd), Util.OKToLog(zd))

                                    Dim Tstat As clsZWaveDevice = Nothing
                                    Try
                                        ' The mode is sent through zd's API but aimed at the
                                        ' device found through ThermScene.dvRef. If that lookup
                                        ' fails, the mode is skipped with no warning.
                                        Tstat = DM.Device_Get(SceneData.ThermScene.dvRef)
                                    Catch ex As Exception
                                        Tstat = Nothing
                                    End Try

                                    If Tstat IsNot Nothing Then

                                        If Not zd.API.App.THERMOSTAT_THERMOSTAT_MODE_SET(CType(CByte(SceneData.ThermScene.ThermMode), ZW_Thermostat_Mode_Type), Tstat, No_Queue) Then
                                            Util.LogWarningOK("Scene activation failed to set the thermostat mode for " & Util.DeviceName(Tstat), Util.OKToLog(zd))
                                        End If
                                    End If

                                End If

                            Case Zensys.ZWave.CommandClasses.Types.THERMOSTAT_SETPOINT
                                Dim mTempScale As Byte = 0
                                CheckPairs(zd)

                                ' The scale byte is 1 when the global Fahrenheit flag is set and 0
                                ' otherwise. The setpoint is sent straight to zd, with no second
                                ' lookup through ThermScene.dvRef.
                                If gGlobalTempScaleF Then mTempScale = 1
                                Util.LogInfoOK("Scene activation is setting the thermostat setpoint to " & SceneData.ThermScene.ThermSetpoint.ToString & " on " & Util.DeviceName(zd), Util.OKToLog(zd))

                                If Not zd.API.App.THERMOSTAT_THERMOSTAT_SETPOINT_SET(SceneData.ThermScene.ThermSetpoint, mTempScale, zd, No_Queue) Then
                                    Util.LogWarningOK("Failed to set thermostat setpoint for " & Util.DeviceName(zd) & " to value " & SceneData.ThermScene.ThermSetpoint, Util.OKToLog(zd))
                                End If

                            Case Zensys.ZWave.CommandClasses.Types.THERMOSTAT_FAN_MODE
                                CheckPairs(zd)

                                ' Fan modes get the same guard as modes: values outside
                                ' ZW_Therm_Fan_Modes send nothing. The fan-mode command is also
                                ' aimed at the device found through ThermScene.dvRef.
                                If System.Enum.IsDefined(GetType(ZW_ConstantsEnums.ZW_Therm_Fan_Modes), SceneData.ThermScene.ThermFanMode) Then
                                    Util.LogInfoOK("Scene activation is setting the thermostat fan mode to " & SceneData.ThermScene.ThermFanMode.ToString & " on " & Util.DeviceName(zd), Util.OKToLog(zd))

                                    Dim Tstat As clsZWaveDevice = Nothing

                                    Try
                                        Tstat = DM.Device_Get(SceneData.ThermScene.dvRef)
                                    Catch ex As Exception
                                        Tstat = Nothing
                                    End Try

                                    If Tstat IsNot Nothing Then
                                        If Not zd.API.App.THERMOSTAT_THERMOSTAT_FAN_MODE_SET(Convert.ToByte(SceneData.ThermScene.ThermFanMode), Tstat, No_Queue) Then
                                            Util.LogWarningOK("Failed to set thermostat fan mode for " & Util.DeviceName(Tstat) & " to mode " & SceneData.ThermScene.ThermFanMode.ToString, Util.OKToLog(zd))
                                        End If
                                    End If
                                End If

                        End Select

                    End If
                End If

            Next

        End If

        ' Only a negative sum of the collected return codes gives False; for example, codes 1 and
        ' -1 sum to 0 and give True. Thermostat failures only log warnings and never change
        ' Result.
        If Result < 0 Then Return False
        Return True

    End Function

#End Region

End Class

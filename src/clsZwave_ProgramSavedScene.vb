Option Strict Off
Option Explicit On

Imports System.Threading
Imports HomeSeerAPI
Imports HomeSeerAPI.Enums
Imports HomeSeerAPI.VSVGPairs
Imports Scheduler
Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses

Partial Friend Class clsZwave

    Private Sub Devices_92_VSVG_Pairs_AEON_MINIMOTE(ByRef dv As clsZWaveDevice)

        'AEON MINIMOTE=Product ID is & "05 00 93", Product Type = & "02 00"
        If dv Is Nothing Then Return

        ' Devices that are neither parent nor child get no pairs and keep their existing ones.
        If dv.PARENT = False And dv.CHILD = False Then Return

        ' All status and graphic pairs are cleared first, so rebuilding leaves no stale pairs from
        ' an earlier layout.
        hs.DeviceVSP_ClearAll(dv.dvRef, True)
        hs.DeviceVGP_ClearAll(dv.dvRef, True)
        hs.SetDeviceString(dv.dvRef, "", False)

        Dim VS2 As VSVGPairs.VSPair
        Dim val As Integer
        Dim d As Integer = 1

        For val = 10 To 80 Step 10
            VS2 = New VSVGPairs.VSPair(ePairStatusControl.Status)
            VS2.PairType = VSVGPairType.SingleValue
            VS2.Value = val

            ' Values alternate between press and long press for each button: 10 is Button 1
            ' Pressed, 20 is Button 1 Long Pressed, 30 is Button 2 Pressed, and so on up to 80,
            ' Button 4 Long Pressed. d advances only after a long press.
            If Convert.ToInt16(val / 10) Mod 2 = 0 Then
                VS2.Status = "Button " + d.ToString + " Long Pressed"
                d += 1
            Else
                VS2.Status = "Button " & d & " Pressed"
            End If
            VS2.Render = CAPIControlType.Values

            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VS2)
        Next

        ' Value 0 is the idle state, shown as Ready.
        VS2 = New VSVGPairs.VSPair(ePairStatusControl.Status)
        VS2.PairType = VSVGPairType.SingleValue
        VS2.Value = 0
        VS2.Status = "Ready"
        VS2.Render = CAPIControlType.Values

        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VS2)

    End Sub
    Private Sub Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SCENE(ByRef dv As clsZWaveDevice)

        Dim VS2 As VSVGPairs.VSPair
        Dim pG2 As VSVGPairs.VGPair

        'PAIR 92
        'ZWAVE_COMMAND_CLASS_SCENE=product_type = & "02 00;'01 80;'03 02;'05 00;'08 00"
        If dv Is Nothing Then Return

        If dv.PARENT = False And dv.CHILD = False Then Return
        ' 255 and 0 are each both status and control, rendered as buttons, and the graphics below
        ' use the same two values. Existing pairs are not cleared first.
        VS2 = New VSVGPairs.VSPair(ePairStatusControl.Both)
        VS2.PairType = VSVGPairType.SingleValue
        VS2.Value = 255
        VS2.Status = "Scene On"
        VS2.Render = CAPIControlType.Button

        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VS2)

        VS2 = New VSVGPairs.VSPair(ePairStatusControl.Both)
        VS2.PairType = VSVGPairType.SingleValue
        VS2.Value = 0
        VS2.Status = "Scene Off"
        VS2.Render = CAPIControlType.Button

        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VS2)

        'GPairs
        pG2 = New VSVGPairs.VGPair
        pG2.PairType = VSVGPairType.SingleValue
        pG2.Set_Value = 0
        pG2.Graphic = "/images/HomeSeer/status/off.gif"
        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, pG2)

        pG2 = New VSVGPairs.VGPair
        pG2.PairType = VSVGPairType.SingleValue
        pG2.Set_Value = 255
        pG2.Graphic = "/images/HomeSeer/status/on.gif"
        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, pG2)

    End Sub

    ''' <summary>
    ''' Given a class Enum, finds a list of nodes supporting the given class.
    ''' </summary>
    ''' <param name="Location">Should contain the value of a location to limit the returned node list to just nodes with this location</param>
    ''' <param name="Location2">Should contain the value of a location2 to limit the returned node list to just nodes with this location2</param>
    ''' <returns>A list of nodes as a byte array</returns>
    Friend Function NodeList_ClassMatch(ByVal ClassMatch As Types, Optional ByVal Location As String = "All", Optional ByVal Location2 As String = "All") As Byte()

        Dim d As clsZWaveDevice = Nothing
        Dim devL1 As String = ""
        Dim devL2 As String = ""
        Dim aL As New List(Of Byte)
        Dim l As List(Of clsZWaveDevice)
        ' Returns Nothing, not an empty array, when no devices exist. Otherwise an empty array
        ' means nothing matched.
        If DM.Device_Count() < 1 Then Return Nothing

        l = MyNetwork.MyDevicesSortedName(True)
        'Need to make sure no devices registered in HS that are not really part of this network are gathered
        If l IsNot Nothing AndAlso l.Count > 0 Then
            For Each d In l
                If d Is Nothing Then Continue For
                ' Child devices are skipped, so each node appears at most once through its parent.
                If d.PARENT = False Then Continue For
                'This check needed in case we are pointed at the Aeon stick and we don't want to talk to non-Zwave node 1.
                If ZWave_Utils.InvalidNode(d.Node_ID) Then Continue For

                If d.HSDV Is Nothing Then Continue For

                devL1 = d.HSDV.Location(hs)
                devL2 = d.HSDV.Location2(hs)
                ' A location may be Nothing; blanking it keeps Trim and ToLower from throwing.
                If devL1 Is Nothing Then devL1 = ""
                If devL2 Is Nothing Then devL2 = ""

                ' And binds tighter than Or, so this reads Location = "All" Or (locations match).
                ' The device location is trimmed and compared without case, but the "All" test
                ' itself is case-sensitive, so "all" is treated as a location name.
                If Location = "All" Or Location <> "All" And devL1.Trim.ToLower = Location.Trim.ToLower Then
                    If Location2 = "All" Or Location2 <> "All" And devL2.Trim.ToLower = Location2.Trim.ToLower Then
                        'Re-verified that ability to get these devices.
                        If MyNetwork IsNot Nothing Then
                            If MyNetwork.NodeSupportsClass(d, ClassMatch) = True Then aL.Add(d.Node_ID)
                        End If
                    End If
                End If
            Next
        End If

        Return aL.ToArray

    End Function

    Friend Function GetDeviceZWaveSceneType(ByRef zd As clsZWaveDevice) As ZWave_Scene_Type

        If zd Is Nothing Then Return ZWave_Scene_Type.NotAScene
        If zd.ZWData Is Nothing Then Return ZWave_Scene_Type.NotAScene
        If zd.ZWData.Scene Is Nothing Then Return ZWave_Scene_Type.NotAScene
        ' Manual is checked first, so a manual scene is reported as Manual even if it carries
        ' Aspire or Home IDs.
        If zd.ZWData.Scene.IsManual = True Then Return ZWave_Scene_Type.Manual

        Dim s As clsZWScene = Nothing

        Try
            s = zd.ZWData.Scene
        Catch ex As Exception
            s = Nothing
        End Try

        If s IsNot Nothing Then
            ' Aspire takes precedence: a scene with AspireScene 3 and HomeScene 7 is Aspire. With
            ' neither above 0, it is SavedHSDevice.
            If s.AspireScene > 0 Then
                Return ZWave_Scene_Type.Aspire
            ElseIf s.HomeScene > 0 Then
                Return ZWave_Scene_Type.Standalone
            Else
                Return ZWave_Scene_Type.SavedHSDevice
            End If
        Else
            Return ZWave_Scene_Type.NotAScene
        End If

    End Function

    Friend Function FindFreeSceneID() As Byte

        Dim i As Integer
        Dim SceneCount As Integer = 0
        ' Indexes run from 0 to 255, so any Byte scene ID can be marked without a bounds check.
        ' Index 0 is never offered because the scan below starts at 1.
        Dim UsedScene() As Boolean = New Boolean(255) {}
        Dim sceneduplicate As Boolean = False

        If DM.Device_Count() < 1 Then GoTo ScenesInUse
        If MyNetwork Is Nothing OrElse MyNetwork.MyDevices Is Nothing OrElse MyNetwork.MyDevices.Count < 1 Then
            GoTo ScenesInUse
        End If

        'We need to find which scene numbers are used by DEVICES first as a device setting should override any NETWORK scene setting.
        For Each d As clsZWaveDevice In MyNetwork.MyDevices()
            If d Is Nothing Then Continue For
            If d.ZWData Is Nothing Then Continue For
            If d.ZWData.Scene Is Nothing Then Continue For
            If d.ZWRoot.CheckClass(Types.SceneControllerConf) = False Then Continue For
            'Even if this is a scene controller, make sure this is not a Parent device as the other devices may not have the Scene ID set up in HS correctly.
            If IsSceneControllerButton(d) = False Then Continue For

            sceneduplicate = False
            If d.ZWData.Scene.HomeScene >= 0 And d.ZWData.Scene.HomeScene <= 255 Then
                UsedScene(d.ZWData.Scene.HomeScene) = True
                sceneduplicate = True
            End If

            If sceneduplicate = False Then
                'We should check the device for its next max loaded scene too
                Dim obj() As Byte = Nothing
                ' Only reached when HomeScene lies outside 0 to 255, so the controller itself is
                ' queried for the scene stored on this button. Byte 3 of the reply is read as the
                ' scene ID and byte 2 as the button, so replies of four bytes or fewer are
                ' ignored.
                obj = d.API.App.SCENE_CONTROLLER_CONF_SCENE_CONTROLLER_CONF_GET(d, d.ZWData.Scene_Button)
                If obj IsNot Nothing AndAlso obj.Length > 3 Then
                    SceneCount = obj(3)
                    If SceneCount > 0 And SceneCount < 256 Then
                        UsedScene(SceneCount) = True
                        If obj(2) = d.ZWData.Scene_Button Then
                            ' When the controller reports a scene for this same button (obj(2)
                            ' equals Scene_Button), that scene ID is copied into the device's
                            ' HomeScene. So looking up a free ID can change device data.
                            d.ZWData.Scene.HomeScene = SceneCount
                        End If
                    End If
                End If
            End If

        Next

ScenesInUse:
        'Next, find which scene numbers are used by SCENES and check for Home Scene number assigned
        Dim scn As clsZWScene = Nothing
        If MyNetwork IsNot Nothing Then
            For i = 0 To MyNetwork().Scene_Count_MinusOne()
                scn = MyNetwork.Scene_Get_ByIndex(i)
                If scn IsNot Nothing Then
                    If scn.AspireScene > 0 And scn.AspireScene < 256 Then UsedScene(scn.AspireScene) = True
                    If scn.HomeScene > 0 And scn.HomeScene < 256 Then UsedScene(scn.HomeScene) = True
                End If
            Next
        End If

        ' The lowest free ID wins: with 1, 2 and 4 in use, this returns 3.
        For i = 1 To 255
            If UsedScene(i) = False Then
                Return CByte(i)
            End If
        Next

        Util.LogWarning("There are no more available Z-Wave Scene IDs (Max 255).")
        Return 0
    End Function

    Friend Function FreeSceneList() As Integer()

        Dim i As Integer
        Dim SceneCount As Integer = 0
        Dim UsedScene() As Boolean = New Boolean(255) {}
        Dim sceneduplicate As Boolean = False
        Dim FreeScenes As New List(Of Integer)

        Try
            If DM.Device_Count() < 1 Then GoTo ScenesInUse
            If MyNetwork Is Nothing OrElse MyNetwork.MyDevices Is Nothing OrElse MyNetwork.MyDevices.Count < 1 Then
                GoTo ScenesInUse
            End If

            'We need to find which scene numbers are used by DEVICES first as a device setting should override any NETWORK scene setting.
            For Each d As clsZWaveDevice In MyNetwork.MyDevices()
                If d Is Nothing Then Continue For
                If d.ZWData Is Nothing Then Continue For
                If d.ZWData.Scene Is Nothing Then Continue For
                If d.ZWRoot Is Nothing Then Continue For
                If d.ZWRoot.CheckClass(Types.SceneControllerConf) = False Then Continue For
                'Even if this is a scene controller, make sure this is not a Parent device as the other devices may not have the Scene ID set up in HS correctly.
                If IsSceneControllerButton(d) = False Then Continue For

                sceneduplicate = False
                If d.ZWData.Scene.HomeScene >= 0 And d.ZWData.Scene.HomeScene <= 255 Then
                    UsedScene(d.ZWData.Scene.HomeScene) = True
                    sceneduplicate = True
                End If

                If sceneduplicate = False Then
                    'We should check the device for its next max loaded scene too
                    Dim obj() As Byte = Nothing
                    ' This is the same device pass as in FindFreeSceneID, including copying the
                    ' controller's reported scene into HomeScene.
                    obj = d.API.App.SCENE_CONTROLLER_CONF_SCENE_CONTROLLER_CONF_GET(d, d.ZWData.Scene_Button)
                    If obj IsNot Nothing AndAlso obj.Length > 3 Then
                        SceneCount = obj(3)
                        If SceneCount > 0 And SceneCount < 256 Then
                            UsedScene(SceneCount) = True
                            If obj(2) = d.ZWData.Scene_Button Then
                                d.ZWData.Scene.HomeScene = SceneCount
                            End If
                        End If
                    End If
                End If

            Next

ScenesInUse:
            'Next, find which scene numbers are used by SCENES and check for Home Scene number assigned
            Dim scn As clsZWScene = Nothing
            For i = 0 To MyNetwork().Scene_Count_MinusOne()
                scn = MyNetwork.Scene_Get_ByIndex(i)
                If scn IsNot Nothing Then
                    If scn.AspireScene > 0 And scn.AspireScene < 256 Then UsedScene(scn.AspireScene) = True
                    If scn.HomeScene > 0 And scn.HomeScene < 256 Then UsedScene(scn.HomeScene) = True
                End If
            Next

            For i = 1 To 255
                If UsedScene(i) = False Then
                    FreeScenes.Add(i)
                End If
            Next

            ' Returns Nothing when all 255 IDs are used. An exception is logged instead and
            ' returns the free IDs collected so far, usually none, so callers must handle both
            ' Nothing and an empty array.
            If FreeScenes.Count = 0 Then Return Nothing

        Catch ex As Exception
            Util.LogError("Exception in Free Scene: " & ex.Message)

        End Try

        Return FreeScenes.ToArray()

    End Function

    ''' <summary>
    ''' Given the HS device and a particular status (that is flagged as a saved scene, this will program that scene.
    ''' </summary>
    ''' <param name="Device_or_Scene">Is either a clsZWaveDevice or clsZWScene object that has relevant data to process one or more scene activations. Checks for the type passed into this function and reacts. This allows the same function to program manual scenes, saved scenes pointing to devices, or saved scenes pointing to scenes.</param>
    ''' <returns>True on success, False on failure.</returns>
    ''' <remarks>Given a HomeSeer device that is a ZWave scene controller button device, this function will program the scene levels into the associated devices and 
    ''' program the scene controller button to activate the scene.  It will not do anything if the HS device is not a Z-Wave scene controller button when verified 
    ''' with the correct command class'.</remarks>
    Friend Function Program_Saved_ZWave_Scene(ByVal Device_or_Scene As Object) As Boolean

        If Device_or_Scene Is Nothing Then Return False

        Dim zd_Button As clsZWaveDevice = Nothing
        Dim zscene As clsZWScene = Nothing
        Dim sceneMode As saved_zw_scene_mode = Nothing
        Try
            If TypeOf Device_or_Scene Is clsZWaveDevice Then
                zd_Button = CType(Device_or_Scene, clsZWaveDevice)
                sceneMode = saved_zw_scene_mode.Device
            ElseIf TypeOf Device_or_Scene Is clsZWScene Then
                zscene = CType(Device_or_Scene, clsZWScene)
                sceneMode = saved_zw_scene_mode.Scene
            End If
        Catch ex As Exception

        End Try

        Dim noHSzw As Boolean = False
        If MyNetwork IsNot Nothing Then
            noHSzw = MyNetwork.gNoHSZWave
        End If

        ' An argument of any other type leaves both references Nothing and is rejected here.
        If zd_Button Is Nothing And zscene Is Nothing Then Return False
        If sceneMode <> saved_zw_scene_mode.Device And sceneMode <> saved_zw_scene_mode.Scene Then Return False
        If sceneMode = saved_zw_scene_mode.Device And zd_Button Is Nothing Then Return False
        If sceneMode = saved_zw_scene_mode.Scene And zscene Is Nothing Then Return False

        Dim zd_Parent As clsZWaveDevice = Nothing
        If sceneMode = saved_zw_scene_mode.Device Then
            zd_Parent = Nothing
            'Because we are processing a device, is this a command class scene controller button ?
            Try
                zd_Parent = zd_Button.GetParent()
            Catch ex As Exception
                zd_Parent = Nothing
            End Try

            If zd_Parent IsNot Nothing Then

                ' Calls for the same controller are spaced at least 7 seconds apart. The loop
                ' polls until 7 seconds have passed since the last recorded start, and the new
                ' start is recorded only after the wait. A different controller does not wait.
                If zd_Parent.Node_ID = gLastControllerSceneProg_ID Then
                    'To prevent fouling of this operation if another device refresh is called on the same controller, we want to wait at least 7 seconds since the last one to be sure it is done doing other tasks.
                    Util.LogInfo("Waiting for " & Util.DeviceName(zd_Parent) & " to complete saving of previous scene programming command...")

                    Do
                        Util.DoWait(20)

                    Loop While Math.Abs(DateTime.Now.Subtract(gLastControllerSceneProg_Date).TotalSeconds) <= 7

                End If

                gLastControllerSceneProg_ID = zd_Parent.Node_ID
                gLastControllerSceneProg_Date = DateTime.Now
            End If

            'We have a device, next flag we have a scene
            If zd_Button.ZWData.Scene IsNot Nothing AndAlso zd_Button.ZWData.Scene.IsManual = True Then
                Util.LogDebug("An attempt was made to program a saved scene for a device that indicates it is a manual scene: " & Util.DeviceName(zd_Button))
                Return False
            End If

            zscene = Nothing
            'get the actual Z-Wave scene object from the scene object in the device
            zscene = zd_Button.ZWData.Scene

            'VERIFY we were able to get a scene from the device
            If zscene Is Nothing Then
                Util.LogWarning(Util.DeviceName(zd_Button) & " references a Z-Wave scene which cannot be found in the system.")
                Return False
            End If
        End If

        Dim sceneData As clsZWSceneData = Nothing

        If sceneMode = saved_zw_scene_mode.Device Then
            If IsSceneControllerButton(zd_Button) = True And zscene IsNot Nothing And zd_Parent IsNot Nothing Then
                If zd_Button.ZWData.Scene.HomeScene < 1 Or zd_Button.ZWData.Scene.HomeScene > 256 Then
                    Util.LogError("Device " & Util.DeviceName(zd_Button) & " is missing a Scene ID in the named scene being programmed: " & zscene.SceneName)
                    Return False
                End If
            ElseIf IsSceneControllerButton(zd_Button) = True And zd_Button.ZWData.Scene_Button > 0 Then
                If zd_Parent Is Nothing Then
                    Util.LogWarning("Could not find the parent controller device for button device " & Util.DeviceName(zd_Button))
                    Return False
                End If
            Else
                Util.LogWarning("Device " & Util.DeviceName(zd_Button) & " is not a Z-Wave Scene Controller Button Device or is missing a Scene ID.")
                Return False
            End If
        End If

        Dim p_scenecount As Integer = 0
        If sceneMode = saved_zw_scene_mode.Device Then
            If zscene IsNot Nothing Then
                If zd_Button.ZWData.Scene.HomeScene < 1 Or zd_Button.ZWData.Scene.HomeScene > 255 Then
                    ' FindFreeSceneID returns 0 when every ID from 1 to 255 is taken. The
                    ' p_scenecount range check below then stops programming, but the 0 stays in
                    ' HomeScene and a config save is still flagged.
                    zd_Button.ZWData.Scene.HomeScene = FindFreeSceneID()
                    Util.LogInfo("Warning, device " & Util.DeviceName(zd_Button) & " did not have a scene number assigned - scene number " & zd_Button.ZWData.Scene.HomeScene.ToString & " was found and assigned.")
                    gSaveConfigPending = True
                End If
                p_scenecount = zd_Button.ZWData.Scene.HomeScene
            End If
        Else
            'It is a scene already.
            If zscene.HomeScene > 0 And zscene.HomeScene < 256 Then
                ' HomeScene takes precedence over AspireScene when both are in 1 to 255. If
                ' neither is, p_scenecount stays 0 and the check below fails.
                p_scenecount = zscene.HomeScene
            ElseIf zscene.AspireScene > 0 And zscene.AspireScene < 256 Then
                p_scenecount = zscene.AspireScene
            End If
        End If

        If p_scenecount < 1 Or p_scenecount > 255 Then
            Util.LogError("Could not get a Z-Wave Scene Number - programming of the saved Z-Wave scene cannot continue.")
            Return False
        End If

        Dim res As String
        If zd_Parent IsNot Nothing And zd_Button IsNot Nothing Then
            'Lets erase ALL associations for the button first so that it is not triggering too many other devices
            Util.LogDebug("Removing all associations for " & Util.DeviceName(zd_Button) & " (" & zd_Parent.Node_ID.ToString & ")")
            res = ""

            Dim zero_array(0) As Byte
            ' Clears every association on this button group before new ones are added below, so
            ' targets from earlier programming do not stay linked. The reply in res is not
            ' checked.
            zd_Parent.API.App.ASSOCIATION_ASSOCIATION_REMOVE(zd_Parent, zd_Button.ZWData.Scene_Button, zero_array, res) 'Devices are not needing any specific endpoint association removal.

        End If

        ' The scene's ramp rate is the duration sent both to the controller and to each actuator.
        Dim p_duration As Integer = zscene.RampRate
        If sceneMode = saved_zw_scene_mode.Device Then
            'Activate the commands associated with the scene from their respective devices
            ' Note that it may be the same device that is both a controller and a receiving device
            ' Remember that each device may have to have the command sent multiple times per original manual scene.
            ' BECAUSE of this, we need to get ALL of the data up front for the scene and do our device programming on the back end
            Util.LogInfo("Setting scene in controller " & Util.DeviceName(zd_Parent) & " for device " & Util.DeviceName(zd_Button) & ", Scene ID " & p_scenecount.ToString & ", Button " & zd_Button.ZWData.Scene_Button.ToString())

            Try
                ' A failure here is only logged. Targets are still programmed and associated, so
                ' the function can return True even though the controller does not map the button
                ' to the scene.
                zd_Parent.API.App.SCENE_CONTROLLER_CONF_SCENE_CONTROLLER_CONF_SET(zd_Parent.Node_ID, p_scenecount, p_duration, zd_Button.ZWData.Scene_Button)
            Catch ex As Exception
                Util.LogWarning("Setting scene for device " & Util.DeviceName(zd_Button) & ", scene " & zd_Button.ZWData.Scene_Button.ToString & " failed.  Continuing process.  Error is:" & ex.Message)
            End Try
        Else
            Util.LogInfo("Programming Scene " & zscene.SceneName & ", Scene ID " & p_scenecount.ToString())
        End If

        Dim zdL As clsZWaveDevice = Nothing
        If zscene.AllSceneData_Array IsNot Nothing Then
            For i As Integer = 0 To zscene.AllSceneData_Array.Length - 1
                sceneData = zscene.AllSceneData_Array(i)
                If sceneData Is Nothing Then Continue For
                ' Entries without a device reference, or whose device cannot be loaded, are
                ' skipped without logging.
                If sceneData.dvRef < 1 Then Continue For

                zdL = Nothing
                Try
                    zdL = DM.Device_Get(sceneData.dvRef)
                Catch ex As Exception
                    zdL = Nothing
                End Try

                If zdL Is Nothing Then Continue For

                Dim p_level As Integer = sceneData.Level
                'Device i is the REPEAT item and device ZD is the TRIGGER.  
                If sceneMode = saved_zw_scene_mode.Device Then
                    'There are some scene controller devices that are not completely Z-Wave compliant (think Aon Minimote with extra buttons for Hue).
                    'So, always set the association for these devices so they trigger properly

                    'Lets set the association in the Button device whatever technique we are using to "set" the scene
                    Try
                        zd_Parent.API.App.ASSOCIATION_ASSOCIATION_SET(zd_Parent, ZWave_Utils.GetDestANE(zdL), zd_Button.ZWData.Scene_Button, False)
                    Catch ex As Exception
                        ' A failure for one target is logged, and the loop moves on to the next
                        ' target.
                        Util.LogWarning("Setting association for device " & Util.DeviceName(zdL) & " to " & Util.DeviceName(zd_Button) & " failed.  Continuing process.  Error is:" & ex.Message)
                    End Try
                End If

                ' With no network object, no target gets actuator programming, though the
                ' associations above are still set.
                If MyNetwork IsNot Nothing Then
                    If MyNetwork.NodeSupportsClass(zdL, Types.SceneActuatorConf) Then
                        'Program this Scene Actor device when a particular button is pushed on the scene controller button
                        Util.LogDebug("Programming scene in device " & Util.DeviceName(zdL) & " for Scene ID: " & p_scenecount.ToString & ", Duration: " & p_duration.ToString & ", and Level: " & sceneData.Level.ToString)
                        zdL.API.App.SCENE_ACTUATOR_CONF_SCENE_ACTUATOR_CONF_SET_to_Device(zdL, p_scenecount, p_duration, p_level)
                    Else
                        If sceneMode = saved_zw_scene_mode.Device Then
                            'Else statement is only for non-classic scene controllers
                            If IsCooperSceneController(zd_Button) = True Then
                                'For devices that do not have the ability to be "events" from one control to another, this hack uses the controller's config ability to "command" a device.
                                'In order for this to work, the parent controller must have the config parameter of 1 set.
                                Util.LogInfo("Programming non-scene device " & Util.DeviceName(zdL) & " to be triggered by " & Util.DeviceName(zd_Button) & ", for Scene ID: " & p_scenecount.ToString & ", and Level: " & sceneData.Level.ToString)
                                ' Only for Cooper controllers in device mode: the configuration
                                ' parameter numbered by the button is set to the scene level. In
                                ' scene mode, targets without Scene Actuator Configuration receive
                                ' nothing.
                                zd_Parent.API.App.CONFIGURATION_CONFIGURATION_SET(zd_Parent, zd_Button.ZWData.Scene_Button, sceneData.Level, 0)
                            End If
                        End If

                    End If

                End If
            Next
        End If

        'Lets always (again) check for the HomeSeer association - for scenes and devices both.
        If sceneMode = saved_zw_scene_mode.Device Then
            ' Add_HomeSeer_To_Scene checks gNoHSZWave again on the parent's network and exits if
            ' it is set, so IncludeHS alone does not add HomeSeer while that flag is on.
            If zscene.IncludeHS = True Or noHSzw = False Then
                Add_HomeSeer_To_Scene(zd_Button)
                Util.LogInfo("Associating device " & Util.DeviceName(zd_Button) & ", Button " & zd_Button.ZWData.Scene_Button.ToString & " with HomeSeer.")
            End If
        End If

        'At this point we are done attempting anything with the scene.
        Return True

    End Function

    Friend Sub Add_HomeSeer_To_Scene(ByRef zdButton As clsZWaveDevice)
        If zdButton Is Nothing Then Exit Sub
        Dim zdParent As clsZWaveDevice = Nothing
        ' A parent device acts as its own controller; a child button uses its parent.
        If zdButton.PARENT = True Then
            zdParent = zdButton
        Else
            zdParent = zdButton.GetParent()
        End If
        If zdParent Is Nothing Then Exit Sub

        Dim noHSzw As Boolean = False
        If zdParent.API Is Nothing Then Exit Sub
        If zdParent.API.MyNetwork Is Nothing Then Exit Sub
        noHSzw = zdParent.API.MyNetwork.gNoHSZWave
        If noHSzw = True Then Exit Sub
        Dim res As String = ""
        Util.LogInfo("Setting association for device " & Util.DeviceName(zdButton) & ", Button " & zdButton.ZWData.Scene_Button.ToString & ", to HomeSeer interface: " & zdButton.API.gFriendlyName)
        res = ""
        Try
            Dim ae As New Class_NoObfuscation.AssNodeEnd
            ' The association target is the interface's own controller node, so the button reports
            ' to HomeSeer.
            ae.Node = zdParent.API.CTRL_Node
            res = zdParent.API.App.ASSOCIATION_ASSOCIATION_SET(zdParent, ae, zdButton.ZWData.Scene_Button, False)
            Util.LogDebug("ADDING ASSOCIATION FROM " & zdButton.Node_ID.ToString & " TO " & zdButton.API.CTRL_Node.ToString & " FOR BUTTON " & zdButton.ZWData.Scene_Button.ToString)
        Catch ex As Exception
            Util.LogWarning("Exception programming manual Z-Wave scene - adding HomeSeer to " & Util.DeviceName(zdButton) & " failed: " & ex.Message & ", Result=" & res)
        End Try

        ' Success is judged by this exact reply text. After an exception res is empty, so both the
        ' warning above and this error are logged.
        If res.Trim <> "Association set successfully" Then
            Util.LogError("Associating scene button to HomeSeer failed (2) - result is: " & res)
        End If
    End Sub
End Class

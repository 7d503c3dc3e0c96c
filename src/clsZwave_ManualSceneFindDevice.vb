Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports System.Linq
Imports HomeSeerAPI
Imports Scheduler

Imports Zensys.ZWave
Imports Zensys.ZWave.Devices
Imports Zensys.ZWave.Xml.Application
Imports Zensys.Util
Imports Zensys.ZWave.Enums
Imports Zensys.ZWave.Application
Imports Zensys.ZWave.CommandClasses

Imports System.Threading.Thread

Partial Friend Class clsZwave

    ''' <summary>
    ''' Programs a manual scene on the controller that owns the given button device. It returns
    ''' False on any failure up to and including the controller's scene configuration. After that
    ''' point it returns True. Failures for single lights are only logged, and so is a failure to
    ''' save.
    ''' </summary>
    Friend Function Program_Manual_ZWave_Scene(ByRef zd As clsZWaveDevice) As Boolean


        'Program a device that has been specified as a manual z-wave scene - manually add lights to the scene

        '1. Add associations to the lights, for button x of the controller - if homeseer is first in the list, set to just homeseer
        '2. Program the controller for this scene as a Manual scene
        '3. Set the levels to the bulbs


        If zd Is Nothing Then
            Return False
        End If


        Dim cntrlr As clsZWaveDevice = Nothing

        ' VB's And evaluates both sides. The button number must be positive because it is used as
        ' the association group and the scene button on the controller.
        If IsSceneControllerButton(zd) And zd.ZWData.Scene_Button > 0 Then
            'This is a scene controller button device
            cntrlr = zd.GetParent()
            If cntrlr Is Nothing Then
                Call Util.LogWarning("Could not find the parent controller device for button device " & Util.DeviceName(zd) & " - please try optimizing and rescanning the root device to resolve this problem.", Nothing, "")
                Return False
            End If
        Else
            Call Util.LogWarning("Device " & Util.DeviceName(zd) & " is not a Z-Wave Scene Controller Button Device.", Nothing, "")
            Return False
        End If

        ' Commands go only through the root (PARENT) device of the controller node.
        If cntrlr.PARENT = False Then
            Return False
        End If

        'Program the devices first
        Dim response As String = ""

        Dim NoHS As Boolean = False
        If MyNetwork() IsNot Nothing Then
            NoHS = MyNetwork().gNoHSZWave
        End If

        ' This check runs before the wait and before associations are removed, so a button set up
        ' as a saved scene is left untouched.
        If zd.ZWData.Scene.IsManual = False Then
            Call Util.LogDebug("Programming manual scene for " & Util.DeviceName(zd) & " (" & cntrlr.Node_ID.ToString & ") failed - it is currently configured to be a Saved Scene.", Nothing, "")
            Return False
        End If

        If cntrlr IsNot Nothing Then
            ' Only the most recently programmed controller is tracked. When the same controller is
            ' programmed again, the loop waits until more than 7 seconds have passed since the
            ' previous start. Math.Abs means a clock moved backward by more than 7 seconds also
            ' ends the wait.
            If cntrlr.Node_ID = gLastControllerSceneProg_ID Then
                Call Util.LogInfo("Waiting for " & Util.DeviceName(cntrlr) & " to complete saving of previous scene programming command...", Nothing, "")
                Do
                    Call Util.DoWait(20)
                    Dim cur_time As DateTime = DateTime.Now
                    Dim dt As TimeSpan = cur_time.Subtract(gLastControllerSceneProg_Date)
                    If (Math.Abs(dt.TotalSeconds) > 7) Then
                        Exit Do
                    End If
                Loop
            End If
            ' Recorded before any command is sent, so a failed attempt still delays the next one
            ' for this controller.
            gLastControllerSceneProg_ID = cntrlr.Node_ID
            gLastControllerSceneProg_Date = DateTime.Now
        End If


        Try
            'Remove all current associations
            Call Util.LogDebug("Removing all associations for " & Util.DeviceName(zd) & " (" & cntrlr.Node_ID.ToString & ")", Nothing, "")
            Dim Err As String = ""
            ' The array holds a single zero byte. The log line above treats this call as removing
            ' every association for the button's group.
            Dim AddNodeArray As Byte() = New Byte(0) {}
            If cntrlr.API.App.ASSOCIATION_ASSOCIATION_REMOVE(cntrlr, zd.ZWData.Scene_Button, AddNodeArray, Err) = False Then
                Call Util.LogWarning("Removing all associations: " & Err, Nothing, "")
                Return False
            End If

        Catch ex As Exception
            Call Util.LogError("Exception programming manual Z-Wave scene for " & Util.DeviceName(zd) & " (Removing All Assoc) : " & ex.Message, Nothing, "")
            Return False
        End Try

        ' An empty scene is fatal here only when gNoHSZWave is set. Otherwise programming
        ' continues, so the controller still gets its scene number, or the HomeSeer-only
        ' association.
        If zd.ZWData.Scene.Count < 1 Then
            If NoHS = True Then
                Call Util.LogWarning("Cannot program manual Z-Wave scene for " & Util.DeviceName(zd) & ": Scene information is missing.", Nothing, "")
                Return False
            End If
        End If

        Dim HomeSceneNum As Integer
        Dim RR As Integer


        Try
            'Add association to homeseer first (if we're the hub)
            HomeSceneNum = zd.ZWData.Scene.HomeScene
            RR = zd.ZWData.Scene.RampRate


            'First, if the scene number is "On/Off Only", then tell the Controller to set the Scene_Button association to HomeSeer

            If HomeSceneNum = 0 Then
                ' Scene number 0 ("On/Off Only") associates the button with HomeSeer only. No
                ' scene configuration or light levels are sent, and the function ends in this
                ' branch.
                Call Util.LogInfo("Manual Z-Wave Scene will not be programmed to the devices - Scene Number of ""On/Off Only"" was indicated.", Nothing, "")
                Call Util.LogInfo("Setting association for device " & Util.DeviceName(zd) & ", Button " & zd.ZWData.Scene_Button.ToString & ", to HomeSeer.", Nothing, "")
                response = ""
                Try
                    Dim assarr As New Class_NoObfuscation.AssNodeEnd
                    assarr.Node = cntrlr.API.CTRL_Node
                    response = cntrlr.API.App.ASSOCIATION_ASSOCIATION_SET(cntrlr, assarr, zd.ZWData.Scene_Button, False)
                Catch ex As Exception
                    Call Util.LogWarning("Exception programming manual Z-Wave scene - adding HomeSeer to " & Util.DeviceName(zd) & " failed: " & ex.Message & ", Result=" & response, Nothing, "")
                End Try
                ' Success is detected only by this exact text after trimming. An exception leaves
                ' response empty, so it also fails here.
                If response.Trim() <> "Association set successfully" Then
                    Call Util.LogError("Associating scene button to HomeSeer failed - result is: " & response, Nothing, "")
                    Return False
                End If
                Return True
            End If

            'Now set the scene for the controller

            ' -- Program the scene number for the controller (enter in the list)
            Call Util.LogDebug("Programming the scene controller: " & Util.DeviceName(zd) & " with Scene " & HomeSceneNum.ToString & ", Duration " & RR.ToString & " for button " & zd.ZWData.Scene_Button.ToString, Nothing, "")
            response = ""
            Try
                response = cntrlr.API.App.SCENE_CONTROLLER_CONF_SCENE_CONTROLLER_CONF_SET(cntrlr.Node_ID, HomeSceneNum, RR, zd.ZWData.Scene_Button)
            Catch ex As Exception
                response = "ERROR: Exception " & ex.Message
            End Try
            ' For this call an empty response means success. Any text is a failure, including the
            ' exception text built just above.
            If response.Trim() <> "" Then
                Call Util.LogError("Programming scene in the controller failed: " & response, Nothing, "")
                Return False
            End If

        Catch ex As Exception
            Call Util.LogError("Exception programming manual Z-Wave scene for " & Util.DeviceName(zd) & " (Scene_Button): " & ex.Message, Nothing, "")
            Return False
        End Try


        'Now program the scene
        'First do the actuators, then the associations - some devices may not allow setting a scene for an actuator that's not in the association group

        If zd.ZWData.Scene.Count < 1 Then
            'no lights in the scene
            Call Util.LogWarning("Programming manual Z-Wave scene for " & Util.DeviceName(zd) & ": There are no scene devices.", Nothing, "")
            Return True 'however, we don't flag an error - we'll just have no lights in the scene
        End If

        RR = zd.ZWData.Scene.RampRate   'Set the ramp rate

        'First - set all devices to the correct level (scene function)  / add those lights to the scene
        For Each szd As clsZWSceneData In zd.ZWData.Scene.AllSceneData_Array
            If szd Is Nothing Then Continue For
            Dim sdev As clsZWaveDevice = Nothing
            Try
                ' Only a root device with the node id is found. Lights whose node has no root
                ' device are skipped without a log entry.
                sdev = Find_First_Device_Using_ZWave_NodeID(szd.NodeID)
            Catch ex As Exception
                sdev = Nothing
            End Try

            If sdev Is Nothing Then
                Continue For
            End If

            Dim homescenelevel As Integer

            If (MyNetwork() IsNot Nothing) Then
                ' Only nodes that report SCENE_ACTUATOR_CONF receive a scene level. Other nodes
                ' still get an association in the next loop.
                If MyNetwork().NodeSupportsClass(sdev, Types.SCENE_ACTUATOR_CONF) Then

                    Try
                        homescenelevel = szd.Level
                        sdev.API.App.SCENE_ACTUATOR_CONF_SCENE_ACTUATOR_CONF_SET_to_Device(sdev, HomeSceneNum, RR, homescenelevel)
                    Catch ex As Exception
                        Call Util.LogWarning("Error manual Z-Wave scene - adding " & Util.DeviceName(sdev) & " to scene for " & Util.DeviceName(zd) & " caused: " & ex.Message, Nothing, "")
                    End Try

                End If
            End If

        Next

        RR = zd.ZWData.Scene.RampRate   'Set the ramp rate


        'Now just set the associations
        For Each szd As clsZWSceneData In zd.ZWData.Scene.AllSceneData_Array
            If szd Is Nothing Then Continue For

            ' Entries with a delay already had their level set in the first loop. Only the
            ' association is skipped here.
            If szd.Delay = 0 Then   'If this was programmed with a delay, the controller will do time delays
                Dim sdev As clsZWaveDevice = Nothing
                Try
                    sdev = Find_First_Device_Using_ZWave_NodeID(szd.NodeID)
                Catch ex As Exception
                    sdev = Nothing
                End Try

                If sdev Is Nothing Then
                    Continue For
                End If

                'So sdev is the device we want an association for

                If szd.NodeID = ZWMain.CTRL_Node Then
                    'this is my controller's node, so add the actual button num for Homeseer (1, 2, 3, etc.)
                    Call Util.LogInfo("Setting association for device " & Util.DeviceName(zd) & ", Button " & zd.ZWData.Scene_Button.ToString & ", to HomeSeer.", Nothing, "")
                    ' The entry for HomeSeer's own node is associated with the controller API's
                    ' CTRL_Node instead of GetDestANE, using the button's group.
                    Try
                        Dim assarr As New Class_NoObfuscation.AssNodeEnd
                        assarr.Node = cntrlr.API.CTRL_Node
                        ' The response is not checked here, unlike the On/Off Only branch, so a
                        ' failed association only shows up if it throws.
                        cntrlr.API.App.ASSOCIATION_ASSOCIATION_SET(cntrlr, assarr, zd.ZWData.Scene_Button, False)
                    Catch ex As Exception
                        Call Util.LogWarning("Exception programming manual Z-Wave scene - adding HomeSeer to " & Util.DeviceName(zd) & " failed: " & ex.Message, Nothing, "")
                    End Try
                Else

                    Call Util.LogInfo("Setting association for device " & Util.DeviceName(zd) & " to " & Util.DeviceName(sdev), Nothing, "")
                    Try
                        cntrlr.API.App.ASSOCIATION_ASSOCIATION_SET(cntrlr, ZWave_Utils.GetDestANE(sdev), zd.ZWData.Scene_Button, False)
                    Catch ex As Exception
                        Call Util.LogError("Exception programming manual Z-Wave scene - adding association from " & Util.DeviceName(sdev) & " to " & Util.DeviceName(zd) & " caused exception: " & ex.Message, Nothing, "")
                    End Try
                    'add any other devices that want this scene without controls
                    If IsCooperSceneController(zd) And szd.NonSceneCapable Then
                        ' The button number and this light's level are passed to a configuration
                        ' set on the controller. The second loop reaches this only for Cooper
                        ' controllers and lights flagged NonSceneCapable.
                        Try
                            cntrlr.API.App.CONFIGURATION_CONFIGURATION_SET(cntrlr, zd.ZWData.Scene_Button, szd.Level, 0)
                        Catch ex As Exception
                            Call Util.LogWarning("Exception programming manual Z-Wave scene - adding non-scene device (Node " & szd.NodeID.ToString & ") to " & Util.DeviceName(zd) & " failed: " & ex.Message, Nothing, "")
                        End Try
                    End If
                End If
            Else
                Call Util.LogDebug("Not programming scene, a delay was specified for node: " & szd.NodeID.ToString, Nothing, "")
            End If
        Next

        Try
            ' Save errors are ignored, and the function still reports success.
            Call DoDBConfigItem(Util.DBDoWhat.SaveZWDevice, zd, zd.dvRef)
        Catch
        End Try


        Return True


    End Function

    ''' <summary>
    ''' Picks the device record for a received frame. Frame(0) is read as the command class and
    ''' Frame(1) as the command. Returns Nothing when no record matches.
    ''' </summary>
    Friend Function Find_Device_From_Frame_Received(ByVal NodeID As Byte, ByVal Instance As Byte, ByVal Frame As Byte()) As clsZWaveDevice



        'Will try to determine which device in the list for the Node_ID and/or instance & command class Report (where bytes(5) of the frame is the class) that best matches the frame received

        If ZWave_Utils.InvalidNode(NodeID) Then
            Return Nothing
        End If

        If Frame Is Nothing Then
            Return Nothing
        End If

        ' Class and command bytes are both required, because Frame(1) is read below.
        If Frame.Length < 2 Then
            Return Nothing
        End If

        Dim DevList As clsZWaveDevice() = Nothing

        Try
            DevList = Find_Devices_Using_ZWave_NodeID(NodeID)
        Catch ex As Exception
            DevList = Nothing
        End Try

        If DevList Is Nothing Then
            Return Nothing
        End If

        If DevList?.Count < 1 Then
            Return Nothing
        End If

        ' With a single device, a Basic (32) frame always maps to it. Class 43 maps only if the
        ' device holds a scene class. Any other class must equal the device's CommandClass,
        ' otherwise the result is Nothing even though the node has one device.
        If DevList?.Count = 1 Then
            'only 1 device, so return that one regardless of type

            'Even so, we need to check for special situations
            'With scene devices, a parent "device" may be created even, but there are not child devices to hold the scene info
            If Frame(0) = 32 Then
                Return DevList(0)
            End If
            If Frame(0) = 43 Then
                Select Case DevList(0).ZWData.CommandClass
                    Case Types.SCENE_ACTIVATION, Types.SCENE_ACTUATOR_CONF, Types.SCENE_CONTROLLER_CONF
                        Return DevList(0)
                End Select
            End If

            If Frame(0) = DevList(0).ZWData.CommandClass Then
                Return DevList(0)
            Else
                Return Nothing
            End If

        End If

        ' Basic frames go first to a CCBasic device. With no instance (Instance < 1) the first
        ' CCBasic device wins. Otherwise the instance must match. The fallback is the root device.
        If Frame(0) = 32 Then
            For Each z As clsZWaveDevice In DevList
                If z Is Nothing Then Continue For
                'Try to find a basic device first (if more than one) - then return
                If z.ZWData.CCBasic Then
                    If Instance < 1 Then
                        Return z
                    End If
                    If z.ZWData IsNot Nothing Then
                        If z.ZWData.CommandClass_Instance = Instance Then
                            Return z
                        End If
                    End If
                End If
            Next

            'Try to find a parent next
            For Each z As clsZWaveDevice In DevList
                If z Is Nothing Then Continue For
                If z.PARENT Then
                    Return z
                End If
            Next

            ' A Basic frame never reaches the class matching below.
            Return Nothing
        End If

        Dim parentdevice As clsZWaveDevice = Nothing 'scene controller devices always have a root 'futures' device which has command class of 0 - so..if we know it is a scene controller, default to the root 'futures' device
        If Frame(0) = 43 Then
            ' Frame(2) holds the scene number, so frames of three bytes or more are required.
            If Frame(1) = 1 Then  ' Controller Configuration Report (see code below where the check for class is made also)

                'We have a SceneActivation ('Controller Configuration' Report) Frame - is this Aeon Labs Minimote or a Cooper Aspire RF 17146GM2CZ ?
                'The Minimote sends this instead of a 'Basic' report - so return the 1 device for that node

                If Frame.Length < 3 Then
                    Return Nothing
                End If

                ' Only the first device's root class is tested. A node without
                ' SCENE_CONTROLLER_CONF passes only if it is an Aeon panic button or key fob.
                If DevList(0).ZWRoot.CheckClass(Types.SCENE_CONTROLLER_CONF) = False Then
                    If IsAeonPanicButton(DevList(0)) = False AndAlso IsAeonKeyFob(DevList(0)) = False Then
                        Return Nothing
                    End If
                End If

                'Cooper Aspire 'Controller Configuration Report' - in this case what would usually be a 'Basic' report
                'The Aeon Minimote device normally sends on/off/bri/dim reports, but the setting is changed to send Controller Conf. Reports instead to minimize battery consumption and duplication control

                Dim SceneNo As Byte = Frame(2)

                'If this scene number is the root scene number for this device, then return the root device

                If SceneNo = 0 Then
                    ' Get_Scene_Number_From_Device returns 0 for every unconfigured or failed
                    ' case. Rejecting scene 0 keeps such buttons from matching.
                    Return Nothing
                End If

                ' The first scene-class device whose scene number matches wins. Otherwise the root
                ' device seen in the list is returned, or Nothing if there is none.
                For Each zd As clsZWaveDevice In DevList
                    If zd Is Nothing Then Continue For
                    If zd.PARENT Then 'If I don't control this scene (I'm not the hub), there is no root device created
                        parentdevice = zd
                    End If
                    Select Case zd.ZWData.CommandClass
                        Case Types.SCENE_ACTIVATION, Types.SCENE_ACTUATOR_CONF, Types.SCENE_CONTROLLER_CONF
                            If Get_Scene_Number_From_Device(zd) = SceneNo Then
                                Return zd
                            End If
                    End Select
                Next
                Return parentdevice
            End If
        End If

        'Try to find the associated device
        Dim adevs As New List(Of clsZWaveDevice)

        ' Devices with CommandClass 0 never count as a match, but a PARENT device is kept as the
        ' fallback.
        For Each zd As clsZWaveDevice In DevList
            If zd Is Nothing Then Continue For
            If zd.PARENT Then 'Backup to device (parent)
                parentdevice = zd
            End If

            If zd.ZWData.CommandClass = 0 Then Continue For
            If zd.ZWData.CommandClass = Frame(0) Then
                adevs.Add(zd)
            End If
        Next

        ' A single class match is returned without checking the command in Frame(1). Two or more
        ' matches need the per-class handling below.
        If adevs.Count = 1 Then
            Return adevs(0)
        End If

        If adevs.Count = 0 Then
            Return Nothing
        End If

        Dim adev As clsZWaveDevice = Nothing


        ' For the classes listed here the result is the matched device or Nothing, never the root
        ' fallback. Each accepts only the one command value tested, and two or more devices
        ' sharing that class are resolved by the report's type fields.
        Select Case Frame(0)
            Case 49

                If Frame(1) <> 5 Then
                    Return Nothing
                End If

                Dim error_str As String = ""

                adev = Nothing

                Dim cntrldev As clsZWaveDevice = Nothing
                Try
                    cntrldev = Find_First_Device_Using_ZWave_NodeID(NodeID)
                Catch ex As Exception
                    cntrldev = Nothing
                End Try
                If cntrldev IsNot Nothing AndAlso IsHSM100(cntrldev) Then
                    ' The HSM100 adjustment is applied to the frame before the sensor report
                    ' handler parses it.
                    ZWave_Utils.Fix_Bad_3_dot_5_HSM100(Frame)
                End If

                Dim Value As Double, ScaleByte As Byte, SensorType As ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type

                If ZWave_Utils.Handle_Sensor_Multilevel_Report(Frame, Value, ScaleByte, error_str, SensorType) Then

                    Try
                        adev = Find_Associated_Device_by_ccType_Real(NodeID, Frame(0), Instance, SensorType, -1, -1)
                    Catch ex As Exception
                        adev = Nothing
                    End Try

                    If adev IsNot Nothing Then
                        ' The scale is taken from the first parsed report and kept after that.
                        ' Only then are the value/status pairs cleared and rebuilt, so later
                        ' reports with another scale change nothing here.
                        If adev.ZWData.ScaleSet = False Then
                            adev.ZWData.ccs_Scale = ScaleByte
                            adev.ZWData.ScaleSet = True
                            Try
                                hs.DeviceVSP_ClearAll(adev.dvRef, True)
                            Catch
                            End Try
                            Try
                                Devices_92_VSVG_Pairs(adev)
                            Catch
                            End Try
                        End If
                    End If
                End If

                Return adev

            Case 113

                If Frame(1) <> 5 Then
                    Return Nothing
                End If

                adev = Nothing

                Dim NotificationType As ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE
                Dim NotificationEvent As Byte
                Dim NotificationState As Byte
                Dim NotificationStatus As Byte
                Dim EventParameters As Byte() = Nothing
                Dim EventLength As Byte
                Dim NotificationSequence As Byte

                Dim NotificationStateSupported As Boolean = False

                If Handle_Notification_Report(Frame, NodeID, NotificationType, NotificationEvent, NotificationState, NotificationStatus, EventLength, EventParameters, NotificationSequence, NotificationStateSupported) Then

                    Try
                        adev = Find_Associated_Device_by_ccType_Type(NodeID, Frame(0), Instance, NotificationType)
                    Catch ex As Exception
                        adev = Nothing
                    End Try

                End If

                Return adev

            Case 50

                If Frame(1) <> 2 Then
                    Return Nothing
                End If

                adev = Nothing

                Dim meterValue As Double, previousMeterValue As Double, deltaTime As Integer, errorStr As String = "", meterDataScale As Byte = 15, scaleByte As Byte = 0, meterType As ZW_ConstantsEnums.METER_REPORT_METER_TYPE, meterRates As ZW_ConstantsEnums.ZW_METER_RATES
                Dim ccver As Byte = 0

                Try
                    ccver = MyNetwork().CCVersion(NodeID, Types.METER)
                Catch ex As Exception
                    ccver = 255
                End Try

                If ccver = 255 Then
                    'try by class only
                    Dim bestver As Byte = 0
                    Dim dvarr = Find_Devices_Using_NodeID_and_Class(NodeID, Types.METER)
                    If dvarr IsNot Nothing Then
                        If dvarr?.Count > 0 Then
                            For Each dev In dvarr
                                If dev Is Nothing Then Continue For
                                If dev.ZWData.CommandClass_Version > bestver Then
                                    bestver = dev.ZWData.CommandClass_Version
                                End If
                            Next
                        End If
                    End If
                    If bestver > 0 Then
                        ccver = bestver
                    End If
                End If


                If ZWApplication.Handle_Meter_Report(ccver, Frame, meterValue, previousMeterValue, deltaTime, errorStr, meterDataScale, meterType, meterRates, Nothing) Then

                    Try
                        adev = Find_Associated_Device_by_ccType_Type_Scale(NodeID, Frame(0), Instance, meterType, meterDataScale)
                    Catch ex As Exception
                        adev = Nothing
                    End Try

                End If

                Return adev

            Case 156

                If Frame(1) <> (&H2) Then
                    Return Nothing
                End If

                adev = Nothing
                Dim Sensor_type As ZW_ConstantsEnums.ZW_SENSOR_ALARM_TYPES
                Dim sensor_status As Byte
                Dim sensor_seconds As Integer

                If ZWApplication.Handle_SensorAlarm_Report(Frame, Sensor_type, sensor_status, sensor_seconds) Then
                    Try
                        adev = Find_Associated_Device_by_ccType_Type(NodeID, Frame(0), Instance, Sensor_type)
                    Catch ex As Exception
                        adev = Nothing
                    End Try
                End If

                Return adev

            Case 48

                If Frame(1) <> 3 Then
                    Return Nothing
                End If

                adev = Nothing

                ' Frame(3) is the type key for the lookup, so shorter frames return Nothing.
                If Frame.Length < 4 Then
                    Return Nothing
                End If

                Dim ReportValue As Byte = Frame(3)

                Try
                    adev = Find_Associated_Device_by_ccType_Type(NodeID, Frame(0), Instance, ReportValue)
                Catch ex As Exception
                    adev = Nothing
                End Try

                Return adev
            Case 67

                If Frame(1) <> 3 Then
                    Return Nothing
                End If

                adev = Nothing

                Dim CurrentTemp As Double, decimalsbyte As Integer, ScaleText As String = "", Setpointtype As ZW_ConstantsEnums.ZW_Thermostat_Setpoint_Set_Type
                If ZWave_Utils.Handle_Thermostat_Setpoint_Report(Frame, CurrentTemp, decimalsbyte, ScaleText, Setpointtype) Then

                    Try
                        adev = Find_Associated_Device_by_ccType_Type(NodeID, Frame(0), Instance, Setpointtype)
                    Catch ex As Exception
                        adev = Nothing
                    End Try

                End If

                Return adev


        End Select


        ' Reached only for classes outside the Select when no single device matched.
        Return parentdevice

    End Function

    ''' <summary>
    ''' Returns 0 when there is no scene number or anything fails. Manual scenes use only HomeScene.
    ''' Saved scenes use HomeScene first, then AspireScene.
    ''' </summary>
    Friend Function Get_Scene_Number_From_Device(ByRef zd As clsZWaveDevice) As Byte
        If zd Is Nothing Then
            Return 0
        End If

        If zd.ZWData Is Nothing Then
            Return 0
        End If

        Dim zscene As clsZWScene = zd.ZWData.Scene

        If zscene Is Nothing Then
            Return 0
        End If

        ' The root's class list is tested, not the class of zd itself.
        If zd.ZWRoot.CheckClass(Types.SCENE_CONTROLLER_CONF) = False Then 'deciding whether to find fire the associated scene
            Return 0
        End If

        Try
            'Find the homescene or aspirescene setting for the device and return that value

            If zscene.IsManual Then
                If zscene.HomeScene > 0 Then
                    ' And 255 keeps the low byte so ToByte cannot overflow. For example, 300 And
                    ' 255 = 44.
                    Get_Scene_Number_From_Device = Convert.ToByte(zscene.HomeScene And 255)
                    Exit Function
                Else
                    Get_Scene_Number_From_Device = 0
                    Exit Function
                End If
            Else
                If zscene.HomeScene > 0 Then
                    Get_Scene_Number_From_Device = Convert.ToByte(zscene.HomeScene And 255)
                    Exit Function
                End If
                If zscene.AspireScene > 0 Then
                    Get_Scene_Number_From_Device = Convert.ToByte(zscene.AspireScene And 255)
                    Exit Function
                End If
            End If

        Catch ex As Exception
            'Just go on through and return 0
            Return 0
        End Try

        Return 0

    End Function

    ''' <summary>
    ''' Returns the first root (PARENT) device with the node id. Child devices of the node are never
    ''' returned. Errors are logged and give Nothing.
    ''' </summary>
    Friend Function Find_First_Device_Using_ZWave_NodeID(ByVal nodeid As Byte) As clsZWaveDevice

        Try

            If MyNetwork() Is Nothing Then
                Return Nothing
            End If

            Dim DevList As List(Of clsZWaveDevice) = MyNetwork().MyDevices()
            If DevList Is Nothing Then
                Return Nothing
            End If
            If DevList.Count < 1 Then
                Return Nothing
            End If
            For Each z As clsZWaveDevice In DevList
                If z Is Nothing Then Continue For
                If Not z.PARENT Then Continue For
                If z.Node_ID = nodeid Then
                    Return z
                End If
            Next
        Catch ex As Exception
            Call Util.LogError("FindDeviceForZwaveNodeId: " & ex.Message, Nothing, "")
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Returns an empty array when no device matches, but Nothing if the lookup throws. Callers
    ''' must handle both.
    ''' </summary>
    Friend Function Find_Devices_Using_ZWave_NodeID(ByVal nodeid As Byte) As clsZWaveDevice()

        Try
            Dim DevicesList As New List(Of clsZWaveDevice)

            Dim dev As clsZWaveDevice = Nothing

            Dim alldevices As List(Of clsZWaveDevice) = MyNetwork().MyDevices()
            For Each dev In alldevices
                If dev Is Nothing Then
                    Continue For
                End If
                If dev.Node_ID = nodeid Then
                    DevicesList.Add(dev)
                End If
            Next

            Return DevicesList.ToArray()
        Catch ex As Exception
            Call Util.LogError("FindDeviceForZwaveNodeId: " & ex.Message, Nothing, "")
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Behaves like Find_First_Device_Using_ZWave_NodeID, except that node ids rejected by
    ''' InvalidNode return Nothing before the list is searched.
    ''' </summary>
    Friend Function Find_Root_Device_Using_ZWave_NodeID(ByVal nodeid As Byte) As clsZWaveDevice

        Dim dev As clsZWaveDevice = Nothing

        If ZWave_Utils.InvalidNode(nodeid) Then
            Return Nothing
        End If

        Try
            'Find the 'root' (PARENT =True) device with the parent node id

            Dim alldevices As List(Of clsZWaveDevice) = MyNetwork().MyDevices()
            For Each dev In alldevices
                If dev Is Nothing Then
                    Continue For
                End If
                If dev.Node_ID = nodeid Then
                    If dev.PARENT Then
                        Return dev
                    End If
                End If
            Next
        Catch ex As Exception
            Call Util.LogError("FindRootDeviceForZwaveNodeId: " & ex.Message, Nothing, "")
        End Try

        Return Nothing

    End Function

End Class

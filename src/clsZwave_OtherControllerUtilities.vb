' Helper routines of the Z-Wave controller class that work out scene numbers, multi-channel
' capability, display names for nodes, scene de-programming, node naming and location pick-lists.
' Data comes from device records (clsZWaveDevice with its ZWData and Scene), from MyNetwork and
' from the data manager DM. MyNetwork also keeps a per-node Multi_Channel status cache that the
' Get_Channel_Supported overloads read and fill. When a scene ID has to be allocated through
' FindFreeSceneID, the result is saved with DoDBConfigItem or flagged through gSaveConfigPending.
' DeProgram_Saved_ZWave_Scene keeps gLastControllerSceneProg_ID and _Date between calls, so that
' back-to-back programming of the same controller is spaced apart. Failures are mostly reported as
' -1, False or an error string rather than thrown.
Imports System.Web
Imports HomeSeerAPI
Imports Scheduler
Imports Zensys.ZWave.CommandClasses
Imports Zensys.ZWave.Xml.Application
Imports Zensys.ZWave
Imports ZW_ConstantsEnums
Imports ZWave_Company
Imports ZWaveAPI_Util
Imports System.Collections.Generic
Imports ZUpdate.Web_UI_Util
Imports ZUpdate.BGTasks

Partial Friend Class clsZwave

#Region "Structures"
    ''' <summary>
    ''' Pairs one interface API with a list of node IDs that belong to it.
    ''' </summary>
    Private Structure API_and_Nodes
        Public API As ZWaveAPI
        Public Nodes As List(Of Byte)
    End Structure

    ''' <summary>
    ''' Bundles everything about one received command-class change into a single value that can be
    ''' passed around; each field is described below.
    ''' </summary>
    Private Structure strNodeChangeEvent
        ''' <summary>
        ''' Device Node ID
        ''' </summary>
        Dim NodeID As Byte
        ''' <summary>
        ''' Z-Wave Command Class that has a change event
        ''' </summary>
        Dim Command_Class As Types
        ''' <summary>
        ''' Interface Node receiving the event
        ''' </summary>
        Dim InterfaceNode As Byte
        ''' <summary>
        ''' Instance the event affected
        ''' </summary>
        Dim Instance As Byte
        ''' <summary>
        ''' Event data byte array
        ''' </summary>
        Dim Payload() As Byte
        ''' <summary>
        ''' Event flags
        ''' </summary>
        Dim ReceiveFlags As ReceiveFlags
    End Structure
#End Region

#Region "Other Controller Utility Functions"
    ''' <summary>
    ''' Returns a scene number in 1–255, or -1. A named, non-manual scene is looked up in MyNetwork
    ''' first. If that lookup gives nothing usable, the code uses the device's own Scene data. Both
    ''' paths prefer HomeScene, then AspireScene, and otherwise allocate a free ID and save it.
    ''' </summary>
    Friend Function Get_Controller_SceneNumber(ByRef zd As clsZWaveDevice) As Integer
        '
        If zd Is Nothing Then Return -1
        If zd.ZWData Is Nothing Then Return -1
        If zd.ZWData.Scene Is Nothing Then Return -1
        '
        If Not zd.ZWData.Scene.IsManual Then
            ' Only a named, non-manual scene goes through the named-scene lookup; every other case
            ' goes straight to the device's own scene data further down.
            If Not String.IsNullOrEmpty(zd.ZWData.Scene.SceneName.Trim) Then
                '
                Dim ZWaveScene As clsZWScene = Nothing
                Dim zwsd As clsZWSceneData = Nothing
                '
                Try
                    '
                    ''    DIMS
                    '
                    ZWaveScene = Nothing
                    zwsd = Nothing
                    '
                    Try
                        ' A failed lookup is treated like a missing scene, so the device's own
                        ' scene data still gets its chance.
                        ZWaveScene = Me.MyNetwork.Scene_Get(zd.ZWData.Scene.SceneName.Trim)
                    Catch ex As Exception
                        ZWaveScene = Nothing
                    End Try
                    '
                    If ZWaveScene IsNot Nothing Then
                        ' Exit Try leaves the block without returning, so a manual or empty named
                        ' scene falls through to the device-level attempt below.
                        If ZWaveScene.IsManual Then
                            Exit Try
                        End If
                        '
                        If ZWaveScene.Count < 1 Then
                            Exit Try
                        End If
                        '
                        Dim RetVal As Integer = -1
                        '
                        '
                        If ZWaveScene.HomeScene > 0 And ZWaveScene.HomeScene < 256 Then
                            ' Valid IDs are 1–255. For example, HomeScene 0 with AspireScene 12
                            ' returns 12, and if both are 0 a new ID is allocated.
                            RetVal = ZWaveScene.HomeScene
                        ElseIf ZWaveScene.AspireScene > 0 And ZWaveScene.AspireScene < 256 Then
                            RetVal = ZWaveScene.AspireScene
                        Else
                            ' Neither ID is usable, so a free ID is allocated and the named scene
                            ' is saved; later calls then reuse this ID instead of allocating
                            ' again.
                            ZWaveScene.HomeScene = FindFreeSceneID()
                            RetVal = ZWaveScene.HomeScene
                            'Save updated scene
                            DoDBConfigItem(DBDoWhat.SaveZWScene, ZWaveScene, 0)
                        End If
                        '
                        If RetVal < 1 Or RetVal > 255 Then
                            ' This is reached only when FindFreeSceneID gave a value outside
                            ' 1–255, because the other two branches already checked the range.
                            LogError("Could not activate saved scene " & ZWaveScene.SceneName & ", the Scene ID is invalid.")
                            Return -1
                        Else
                            Return RetVal
                        End If
                    End If
                Catch ex As Exception
                    LogError("Getting scene number for " & DeviceName(zd) & " : " & ex.Message)
                    Return -1
                End Try
            End If
        End If
        'Fall through to here is OK - we want 2 opportunities to get the correct Z-Wave Scene Number
        '
        '
        'Manual Scene
        Try
            '
            Dim RetVal As Integer = -1
            '
            If zd.ZWData.Scene.HomeScene > 0 And zd.ZWData.Scene.HomeScene < 256 Then
                ' This uses the same preference order as the named-scene path, but reads the
                ' device's own Scene object.
                RetVal = zd.ZWData.Scene.HomeScene
            ElseIf zd.ZWData.Scene.AspireScene > 0 And zd.ZWData.Scene.AspireScene < 256 Then
                RetVal = zd.ZWData.Scene.AspireScene
            Else
                ' The new ID is stored on the device, and the device record is saved under its
                ' dvRef so the allocation is kept.
                zd.ZWData.Scene.HomeScene = FindFreeSceneID()
                RetVal = zd.ZWData.Scene.HomeScene
                'Save updated device
                DoDBConfigItem(DBDoWhat.SaveZWDevice, zd, zd.dvRef)
            End If
            '
            If RetVal < 1 Or RetVal > 255 Then
                LogError("Could not activate manual scene from " & DeviceName(zd) & ", the Scene ID is invalid.")
                Return -1
                '
            Else
                '
                Return RetVal
            End If
            '
        Catch ex As Exception
            LogError("Getting scene ID for manual Z-Wave scene for " & DeviceName(zd) & " (" & Erl().ToString() & "): " & ex.Message)
            Return -1
        End Try
        '
    End Function

    ''' <summary>
    ''' Reports True only when the node's MULTI_CHANNEL class version is greater than 1. The answer
    ''' is cached in MyNetwork.Multi_Channel, so a version query goes out only while the status is
    ''' Unknown. Version 1 is cached as Instance and returns False.
    ''' </summary>
    Friend Function Get_Channel_Supported(ByRef zd As clsZWaveDevice, Optional ByVal NoQueue As Boolean = False) As Boolean
        '
        If zd Is Nothing Then Return False
        If zd.API Is Nothing Then Return False
        If InvalidNode(zd.Node_ID) Then Return False
        '
        Dim value As Boolean
        'What's known about it?
        If MyNetwork.Multi_Channel(zd.Node_ID) = Multi_Channel_Status.Unknown Then
            'Find out if we can
            Dim intVersion As Byte = zd.API.App.VERSION_VERSION_CLASS_GET_Device(zd, CommandClasses.Types.MULTI_CHANNEL, NoQueue)
            'If > 1 Then yes
            If intVersion > 1 Then
                value = True
                MyNetwork.Multi_Channel(zd.Node_ID) = Multi_Channel_Status.Channel
            ElseIf intVersion = 1 Then
                value = False
                MyNetwork.Multi_Channel(zd.Node_ID) = Multi_Channel_Status.Instance
            Else
                'If no then no, unknown
                value = False
                ' A version of 0 leaves the status at Unknown, so the next call sends the query
                ' again instead of trusting a failed answer.
                MyNetwork.Multi_Channel(zd.Node_ID) = Multi_Channel_Status.Unknown
            End If
        Else
            'We're reusing what is known
            If MyNetwork.Multi_Channel(zd.Node_ID) = Multi_Channel_Status.Channel Then
                value = True
            Else
                value = False
            End If
        End If
        Return value
        '
    End Function

    ''' <summary>
    ''' Overload for a bare node ID. It needs some device on that node to reach an API, and it
    ''' queries by node ID, always passing False for the queue flag whatever NoQueue holds.
    ''' </summary>
    Friend Function Get_Channel_Supported(ByVal NodeID As Byte, Optional ByVal NoQueue As Boolean = False) As Boolean
        '
        If InvalidNode(NodeID) Then Return False
        '
        Dim value As Boolean
        'What's known about it?
        If MyNetwork.Multi_Channel(NodeID) = Multi_Channel_Status.Unknown Then
            'Find out if we can
            Dim intVersion As Byte
            'Find a device in this network with the given Z-Wave Node ID
            Dim dev As clsZWaveDevice
            Try
                dev = Find_First_Device_Using_ZWave_NodeID(NodeID)
            Catch ex As Exception
                dev = Nothing
            End Try
            ' Returning Nothing from a Boolean function gives False, and the cached status stays
            ' Unknown.
            If dev Is Nothing Then Return Nothing
            intVersion = dev.API.App.VERSION_VERSION_COMMAND_CLASS_GET(NodeID, CommandClasses.Types.MULTI_CHANNEL, False)
            'If > 1 Then yes
            If intVersion > 1 Then
                value = True
                MyNetwork.Multi_Channel(NodeID) = Multi_Channel_Status.Channel
            ElseIf intVersion = 1 Then
                value = False
                MyNetwork.Multi_Channel(NodeID) = Multi_Channel_Status.Instance
            Else
                'If no then no, unknown
                value = False
                MyNetwork.Multi_Channel(NodeID) = Multi_Channel_Status.Unknown
            End If
        Else
            'We're using what is known
            If MyNetwork.Multi_Channel(NodeID) = Multi_Channel_Status.Channel Then
                value = True
            Else
                value = False
            End If
        End If
        Return value
        '
    End Function

    ''' <summary>
    ''' Integer overload: it converts the ID with CByte and queries through the first device found
    ''' on that node, passing NoQueue along. Statuses that are already known skip the first block
    ''' and are answered by the Channel test at the end.
    ''' </summary>
    Friend Function Get_Channel_Supported(ByVal NodeID As Integer, Optional ByVal NoQueue As Boolean = False) As Boolean
        '
        If InvalidNode(NodeID) Then Return False
        '
        Dim value As Boolean
        If MyNetwork.Multi_Channel(CByte(NodeID)) = Multi_Channel_Status.Unknown Then
            'What's known about it?
            If MyNetwork.Multi_Channel(CByte(NodeID)) = Multi_Channel_Status.Unknown Then
                'Find out if we can
                Dim intVersion As Byte
                'Find a device in this network with the given Z-Wave Node ID
                Dim dev As clsZWaveDevice = Nothing
                Try
                    dev = Find_First_Device_Using_ZWave_NodeID(CByte(NodeID))
                Catch ex As Exception
                    dev = Nothing
                End Try
                If dev Is Nothing Then Return Nothing
                ' Version above 1 becomes Channel (True), exactly 1 becomes Instance (False), and
                ' anything else stays Unknown.
                intVersion = dev.API.App.VERSION_VERSION_CLASS_GET_Device(dev, CommandClasses.Types.MULTI_CHANNEL, NoQueue)
                'If > 1 Then yes
                If intVersion > 1 Then
                    value = True
                    MyNetwork.Multi_Channel(CByte(NodeID)) = Multi_Channel_Status.Channel
                ElseIf intVersion = 1 Then
                    value = False
                    MyNetwork.Multi_Channel(CByte(NodeID)) = Multi_Channel_Status.Instance
                Else
                    'If no then no, unknown
                    value = False
                    MyNetwork.Multi_Channel(CByte(NodeID)) = Multi_Channel_Status.Unknown
                End If
            Else
                'We're using what is already known
                If MyNetwork.Multi_Channel(CByte(NodeID)) = Multi_Channel_Status.Channel Then
                    value = True
                Else
                    value = False
                End If
            End If
            Return value
        End If
        '
        If MyNetwork.Multi_Channel(CByte(NodeID)) = Multi_Channel_Status.Channel Then
            Return True
        Else
            Return False
        End If
        '
    End Function

    ''' <summary>
    ''' Builds a display label for a node. A device on the node gives its name plus "(Node n)".
    ''' Otherwise the local controller interface gives a fixed label, and a remote interface
    ''' registered for this HomeID gives its friendly name. Failing all of these, the result is a
    ''' red HTML "missing" marker. Exceptions are turned into a text result instead of being thrown.
    ''' </summary>
    Friend Function Get_ZWave_Node_Reference(ByVal iNode As Byte) As String
        'This function returns a string in HTML format to indentify devices by Z-Wave Node Number
        '
        If InvalidNode(iNode) Then Return "INVALID NODE"
        '
        Dim RetVal As String = ""
        Dim dev As clsZWaveDevice = Nothing
        Dim api As ZWaveAPI = Nothing
        '
        Try
            '
            'Is it a regular device?
            dev = Nothing
            Try
                dev = Me.Find_First_Device_Using_ZWave_NodeID(iNode)
            Catch ex As Exception
                dev = Nothing
            End Try
            '
            If dev Is Nothing Then
                'Maybe it's a controller
                RetVal = ""
                ' No device uses this node, so the code checks whether the node is the controller
                ' interface itself.
                If Me.MyNetwork.gZWave.IsControllerInterface(iNode) Then
                    RetVal = "HomeSeer" & " (Node " & iNode.ToString & ")"
                Else
                    'Maybe it's the remote controller
                    Dim ifStuff As clsZWDataManager.clsZWStuff = Nothing
                    Try
                        ifStuff = DM.IFStuff_Get(Me.MyNetwork.HomeID)
                    Catch ex As Exception
                        ifStuff = Nothing
                    End Try
                    api = Nothing
                    ' If IFStuff_Get failed, ifStuff is Nothing and this call throws; the Catch
                    ' then leaves api as Nothing, which ends in the missing-node text.
                    Try
                        api = ifStuff.IFace_Get(iNode, False)
                    Catch ex As Exception
                        api = Nothing
                    End Try
                    If api IsNot Nothing Then
                        ' The returned interface counts only if its own controller node is this
                        ' node.
                        If api.CTRL_Node = iNode Then
                            RetVal = api.gFriendlyName
                            If String.IsNullOrEmpty(RetVal) Then
                                RetVal = "Remote Interface Node " & api.CTRL_Node.ToString
                            End If
                        End If
                    End If
                End If
                '
                If String.IsNullOrEmpty(RetVal) Then
                    ' This is the only case where the result contains HTML markup; the red font
                    ' marks nodes that could not be resolved.
                    RetVal = HTML_StartFont("#FF0000") & "INVALID/MISSING NODE " & iNode.ToString & "</font>"
                End If
                '
            Else
                RetVal = DeviceName(dev) & " (Node " & iNode.ToString & ")"
            End If
            '
        Catch ex As Exception
            RetVal = "Exception retrieving node " & CStr(iNode) & " reference: " & ex.Message
            '
        End Try
        '
        Return RetVal
        '
    End Function

    ''' <summary>
    ''' Accepts either a scene-controller button device or a named scene. In device mode it spaces
    ''' out repeated programming of one controller and checks the scene. It then settles the scene
    ''' number, allocating one if needed, and removes the button's association on the parent
    ''' controller. Last, it sends a zeroed scene-controller configuration for that button. Scene
    ''' mode only checks the scene, works out its number and logs. An empty scene counts as success.
    ''' </summary>
    Friend Function DeProgram_Saved_ZWave_Scene(ByVal Device_or_Scene As Object) As Boolean
        '
        If Device_or_Scene Is Nothing Then Return False
        Dim zd As clsZWaveDevice = Nothing
        Dim ZWave_Scene As clsZWScene = Nothing
        ' Assigning Nothing to the enum gives its default value, and that value is checked against
        ' Device and Scene below.
        Dim sceneMode As saved_zw_scene_mode = Nothing
        Try
            If TypeOf Device_or_Scene Is clsZWaveDevice Then
                zd = Device_or_Scene
                sceneMode = saved_zw_scene_mode.Device
            ElseIf TypeOf Device_or_Scene Is clsZWScene Then
                ZWave_Scene = Device_or_Scene
                sceneMode = saved_zw_scene_mode.Scene
            End If
        Catch ex As Exception
            'Do nothing
        End Try
        ' Any object that is neither a device nor a scene leaves both references Nothing and is
        ' rejected here.
        If zd Is Nothing And ZWave_Scene Is Nothing Then Return False
        If sceneMode <> saved_zw_scene_mode.Device And sceneMode <> saved_zw_scene_mode.Scene Then Return False
        If sceneMode = saved_zw_scene_mode.Device And zd Is Nothing Then Return False
        If sceneMode = saved_zw_scene_mode.Scene And ZWave_Scene Is Nothing Then Return False
        '
        Dim ctrl As clsZWaveDevice = Nothing
        Dim zwsd As clsZWSceneData = Nothing
        Dim ZWave_SceneNumber As Integer
        Dim ZWave_RampRate As Integer
        '
        If sceneMode = saved_zw_scene_mode.Device Then
            'if Scene controller is a button device, controller determined by associations...
            'Get the controller device reference, if possible.  Some scene controller rely on associations for controller....
            ctrl = Nothing
            Try
                ctrl = zd.GetParent
            Catch ex As Exception
                ctrl = Nothing
            End Try
            If ctrl IsNot Nothing Then
                ' When this same controller was the last one programmed, the code polls with
                ' DoWait(20) until more than 7 seconds have passed since that programming. This
                ' gives the controller time to finish storing the previous command.
                If ctrl.Node_ID = gLastControllerSceneProg_ID Then
                    '
                    LogInfo("Waiting for " & DeviceName(ctrl) & " to complete saving of previous scene programming command...")
                    '
                    Dim st As Date
                    Dim dt As TimeSpan
                    Do
                        DoWait(20)
                        st = DateTime.Now
                        dt = st.Subtract(gLastControllerSceneProg_Date)
                    Loop Until Math.Abs(dt.TotalSeconds) > 7
                    '
                End If
                '
                gLastControllerSceneProg_ID = ctrl.Node_ID
                ' The time is recorded after any wait and before validation, so a call that later
                ' returns False still delays the next call for this controller.
                gLastControllerSceneProg_Date = DateTime.Now
                '
            End If
            '
            If zd.ZWData Is Nothing OrElse zd.ZWData.Scene Is Nothing Then
                LogWarning(DeviceName(zd) & " does not reference a Z-Wave scene.")
                Return False
            End If
            'Make sure the controller device is not Manual
            If zd.ZWData.Scene.IsManual Then
                LogDebug("An attempt was made to program a saved scene for a device that indicates it is a manual scene: " & DeviceName(zd))
                Return False
            End If
            '
            'Get the named scene the device references....this also throws an error if the name has not yet been defined
            ZWave_Scene = Nothing
            ' From here on both modes work through ZWave_Scene; in device mode it is the device's
            ' own Scene object.
            ZWave_Scene = zd.ZWData.Scene
            '
        End If
        '
        zwsd = Nothing
        '
        If ZWave_Scene.Count < 1 Then
            If sceneMode = saved_zw_scene_mode.Device Then
                LogWarning(DeviceName(zd) & " references a Z-Wave scene named " & zd.ZWData.Scene.SceneName & " which contains no scene information.")
            Else
                LogWarning("Cannot de-program saved scene " & ZWave_Scene.SceneName & ", as there is no scene information in the scene.")
            End If
            ' An empty scene has nothing to erase, so it is logged and reported as success.
            Return True
        End If
        '
        If sceneMode = saved_zw_scene_mode.Device Then
            'Get Z-Wave Scene ID
            '
            If IsSceneControllerButton(zd) And ZWave_Scene IsNot Nothing Then
                'If the device is a Scene Controller button and has the MANUAL flag set, we just get the Z-Wave Scene ID and move on
                If zd.ZWData.Scene.HomeScene < 1 Or zd.ZWData.Scene.HomeScene > 256 Then
                    LogError("Device " & DeviceName(zd) & " is missing a Scene ID in the named scene being programmed: " & ZWave_Scene.SceneName)
                    Return False
                End If
                If ctrl Is Nothing Then
                    LogWarning("Could not find the parent controller device for button device " & DeviceName(zd))
                    Return False
                End If
                '
            ElseIf IsSceneControllerButton(zd) And zd.ZWData.Scene_Button > 0 Then
                'If the device is a Scene Controller button that's NOT set as MANUAL, then it must be a device sending scene activation code 
                'to more than one scene controller, and we can get the Scene Number from the parent's associations, which indicates the target device and scene IDs
                If ctrl Is Nothing Then
                    LogWarning("Could not find the parent controller device for button device " & DeviceName(zd))
                    Return False
                End If
                '
            Else
                ' Devices that are not scene-controller buttons are refused, and nothing is sent.
                LogWarning("Device " & DeviceName(zd) & " is not a Z-Wave Scene Controller Button Device or is missing a Scene ID.")
                Return False
                '
            End If
            '
        End If
        '
        'Get Z-Wave Scene ID
        ZWave_SceneNumber = 0
        If sceneMode = saved_zw_scene_mode.Device Then
            If ZWave_Scene IsNot Nothing Then
                If zd.ZWData.Scene.HomeScene < 1 Or zd.ZWData.Scene.HomeScene > 255 Then
                    ' A missing or out-of-range ID is replaced with a free one rather than
                    ' failing. Setting gSaveConfigPending stands in for saving the device here.
                    zd.ZWData.Scene.HomeScene = FindFreeSceneID()
                    LogWarning("Warning, device " & DeviceName(zd) & " did not have a scene number assigned - scene number " & zd.ZWData.Scene.HomeScene.ToString & " was found and assigned.")
                    gSaveConfigPending = True
                End If
                ZWave_SceneNumber = zd.ZWData.Scene.HomeScene
            End If
        Else
            ' Scene mode never allocates: it prefers HomeScene, then AspireScene. For example, if
            ' both are 0 the number stays 0 and the check below stops the process.
            If ZWave_Scene.HomeScene > 0 And ZWave_Scene.HomeScene < 256 Then
                ZWave_SceneNumber = ZWave_Scene.HomeScene
            ElseIf ZWave_Scene.AspireScene > 0 And ZWave_Scene.AspireScene < 256 Then
                ZWave_SceneNumber = ZWave_Scene.AspireScene
            End If
        End If
        If ZWave_SceneNumber < 1 Or ZWave_SceneNumber > 255 Then
            LogError("Could not get a Z-Wave Scene Number - programming of the saved Z-Wave scene cannot continue.")
            Return False
        End If
        '
        'Remove assoc for activating scene activation
        Dim RetChk As String
        Dim nullarray(0) As Byte
        ' nullarray holds one byte (VB array bounds are inclusive) with value 0. It is passed as
        ' the node list when removing the association for the button's group on the parent
        ' controller.
        If ctrl IsNot Nothing And zd IsNot Nothing Then
            LogDebug("Removing all associations for " & DeviceName(zd) & " (" & ctrl.Node_ID.ToString & ")")
            RetChk = ""
            ctrl.API.App.ASSOCIATION_ASSOCIATION_REMOVE(ctrl, zd.ZWData.Scene_Button, nullarray, RetChk)
        End If
        '
        ZWave_RampRate = ZWave_Scene.RampRate
        '
        If sceneMode = saved_zw_scene_mode.Device Then
            'Now remove the entry from the scene controller
            LogInfo("Erasing scene in controller " & DeviceName(ctrl) & " for device " & DeviceName(zd) & ", Scene ID " & ZWave_SceneNumber.ToString & ", Button " & zd.ZWData.Scene_Button.ToString)
            '
            Try
                ' Sends a scene-controller configuration with zeros for the button, which this
                ' routine logs as erasing the scene. A failure is only logged, and True is still
                ' returned.
                ctrl.API.App.SCENE_CONTROLLER_CONF_SCENE_CONTROLLER_CONF_SET(ctrl.Node_ID, 0, 0, zd.ZWData.Scene_Button)
            Catch ex As Exception
                LogWarning("Erasing scene for device " & DeviceName(zd) & ", scene " & zd.ZWData.Scene_Button.ToString & " failed.  Continuing process.  Error is:" & ex.Message)
            End Try
        Else
            ' Scene mode sends no command to any device; it only logs.
            LogInfo("Erasing Scene " & ZWave_Scene.SceneName & ", Scene ID " & ZWave_SceneNumber.ToString)
        End If
        '
        Return True
    End Function

    ''' <summary>
    ''' Returns a text status, never throws for bad input. Only the root (PARENT) device of a node
    ''' that supports NODE_NAMING is programmed. Location is programmed first, and Both then also
    ''' programs the name.
    ''' </summary>
    Friend Function Program_NodeName(ByRef zd As clsZWaveDevice, ByVal Which As Program_NodeName_Function, ByVal DoNotQueueCommand As Boolean) As String
        '
        If zd Is Nothing Then Return "ERROR: Device reference provided is Nothing."
        If InvalidNode(zd.Node_ID) Then Return "ERROR: Device " & DeviceName(zd) & " does not have a valid Z-Wave Node ID."
        If Not zd.PARENT Then Return "ERROR: Device " & DeviceName(zd) & " is not the parent/root device.  Node naming was not done."
        If Me.MyNetwork Is Nothing OrElse Not (Me.MyNetwork.NodeSupportsClass(zd, CommandClasses.Types.NODE_NAMING)) Then Return "ERROR: Device " & DeviceName(zd) & " does not support the Z-Wave Node Naming Class"
        '
        Dim LocRet As String = ""
        If Which = Program_NodeName_Function.Location Or Which = Program_NodeName_Function.Both Then
            '
            'Update location first
            '
            'Location is limited to 16 bytes
            Dim L As String = ""
            '
            If zd.HSDV Is Nothing Then Return "Error, Node Location cannot be programmed because the HomeSeer device reference is invalid."
            '
            If bUseLocation2 Then
                '
                If bLocationFirst Then
                    ' With bUseLocation2 set, bLocationFirst chooses between Location and
                    ' Location2; without it, Location is always used.
                    L = zd.HSDV.Location(hs).Trim
                Else
                    L = zd.HSDV.Location2(hs).Trim
                End If
                '
            Else
                L = zd.HSDV.Location(hs).Trim
                '
            End If
            '
            'Max Location length changed from 15 to 16 bytes
            If L.Length > 16 Then L = Left(L, 16)
            ' Text longer than 16 characters is cut with Left. For example, a 20-character
            ' location sends only its first 16 characters.
            LocRet = "Return: " & IIf(zd.API.App.NODE_NAMING_NODE_LOCATION_SET(zd.Node_ID, L, True), "Success", "Failed")
            ' A location-only request ends here. Both goes on and puts this result in front of the
            ' name result, for example "Return: Success; Return: Failed".
            If Which = Program_NodeName_Function.Location Then Return LocRet
        End If
        If Which = Program_NodeName_Function.Name Or Which = Program_NodeName_Function.Both Then
            '
            Dim Name As String = ""
            '
            'Update Name
            If zd.HSDV Is Nothing Then Return "Error, Node Name cannot be programmed because the HomeSeer device reference is invalid."
            Name = zd.HSDV.Name(hs)
            If Name Is Nothing Then Name = ""
            'Make sure name is populated with something 
            If Name.Trim = "" Then
                ' A blank name is replaced by a placeholder such as "_____ Node 7" and written
                ' back to the HomeSeer device, so the device and the node end up with the same
                ' name.
                Name = "_____ Node " & zd.Node_ID.ToString
                zd.HSDV.Name(hs) = Name
            End If
            Return If(LocRet = "", "", LocRet & "; ") & "Return: " & IIf(zd.API.App.NODE_NAMING_NODE_NAME_SET(zd.Node_ID, Name.Trim, True), "Success", "Failed")
            '
        End If
        ' Reached only when Which is none of Location, Name or Both.
        Return "ERROR: Invalid function provided."
        '
    End Function

    ''' <summary>
    ''' Builds pick-list pairs of the distinct Location values of root devices with valid node IDs.
    ''' When ClassMatch is given, only devices that support that class are included. Values are
    ''' trimmed, duplicates are merged without regard to case, and the list is sorted by the
    ''' upper-case text. ANN controls the optional leading blank and "All" entries.
    ''' </summary>
    Friend Function LocationList_ZWave(ByVal ANN As All_None_Nothing, Optional ByVal ClassMatch As Types = Nothing) As Pair()
        'Get the list of locations that match the location type given
        '
        Dim RetPair() As Pair
        Dim dev As clsZWaveDevice = Nothing
        ' The keys are upper-case, so a duplicate location makes Add throw and the error is
        ' swallowed; the first spelling seen wins. For example, "Kitchen" on a device that sorts
        ' first and "KITCHEN" on a later one give a single "Kitchen" entry.
        Dim MyList As New SortedList
        '
        Dim IDX As String = ""
        Dim TheType As String = ""
        '
        Dim DoOptionsAndSeparator As Integer
        '
        If DM.Device_Count < 1 Then GoTo FINISHED_LIST
        '
        'Before anything else, verify that the network is valid
        If Me.MyNetwork Is Nothing Then GoTo NO_NETWORK_LIST
        '
        'Find devices that match
        Dim MySortedDeviceList As List(Of clsZWaveDevice) = Me.MyNetwork.MyDevicesSortedName(True)
        '
        If MySortedDeviceList Is Nothing Then GoTo NO_NETWORK_LIST
        If MySortedDeviceList.Count < 1 Then GoTo NO_NETWORK_LIST
        '
        'Find all Locations from the devices
        For Each dev In MySortedDeviceList
            '
            If dev Is Nothing Then
            Else
                '
                If Not dev.PARENT Then Continue For
                If dev.HSDV Is Nothing Then Continue For
                If InvalidNode(dev.Node_ID) Then Continue For
                '
                If (ClassMatch <> Nothing And Me.MyNetwork.NodeSupportsClass(dev, ClassMatch)) Or ClassMatch = Nothing Then
                    'Add this device to the ComboBox
                    '
                    'Get the object
                    TheType = dev.HSDV.Location(hs)
                    If TheType Is Nothing Then Continue For
                    If String.IsNullOrEmpty(TheType.Trim) Then Continue For
                    '
                    'Trim the fat
                    IDX = TheType.Trim
                    'Normalize it
                    TheType = IDX.ToUpper
                    '
                    Try
                        MyList.Add(TheType, IDX)
                    Catch ex As Exception
                    End Try
                    '
                End If
            End If
            '
        Next
        '
NO_NETWORK_LIST:
        '
FINISHED_LIST:
        '
        DoOptionsAndSeparator = 0
        ' This counts the leading entries: 1 for Add_All or Add_Blank, 2 for Add_Blank_and_All,
        ' and 0 otherwise. For example, three locations with Add_Blank_and_All give ReDim
        ' RetPair(4): a blank entry, "All", then the three locations.
        If ANN = All_None_Nothing.Add_All Or ANN = All_None_Nothing.Add_Blank Then
            DoOptionsAndSeparator = 1
        ElseIf ANN = All_None_Nothing.Add_Blank_and_All Then
            DoOptionsAndSeparator = 2
        End If
        '
        ReDim RetPair(MyList.Count - 1 + DoOptionsAndSeparator)
        '
        If ANN = All_None_Nothing.Add_Blank Or ANN = All_None_Nothing.Add_Blank_and_All Then
            RetPair(0).Name = ""
            RetPair(0).Value = ""
        End If
        If ANN = All_None_Nothing.Add_All Then
            RetPair(0).Name = "All"
            RetPair(0).Value = "All"
        End If
        If ANN = All_None_Nothing.Add_Blank_and_All Then
            RetPair(1).Name = "All"
            RetPair(1).Value = "All"
        End If
        '
        If MyList.Count = 0 Then
            ' With no locations and no leading entries, ReDim to -1 has already produced an empty
            ' array.
            Return RetPair
        End If
        '
        For Lp As Integer = 0 To MyList.Count - 1
            ' GetByIndex follows the sorted upper-case keys but returns the original trimmed
            ' spelling, which becomes both the Name and the Value.
            TheType = MyList.GetByIndex(Lp)
            RetPair(Lp + DoOptionsAndSeparator).Name = TheType
            RetPair(Lp + DoOptionsAndSeparator).Value = TheType
        Next
        '
        Return RetPair
        '
    End Function

    ''' <summary>
    ''' Works like LocationList_ZWave but reads Location2; the same root, node, class and duplicate
    ''' rules apply, and the same leading blank and "All" entries are added.
    ''' </summary>
    Friend Function Location2List_ZWave(ByVal ANN As All_None_Nothing, Optional ByVal ClassMatch As Types = Nothing) As Pair()
        'Get the list of location2s that match the location type given
        '
        Dim RetPair() As Pair
        Dim dev As clsZWaveDevice = Nothing
        Dim MyList As New SortedList
        '
        Dim IDX As String = ""
        Dim TheType As String = ""
        '
        Dim DoOptionsAndSeparator As Integer
        '
        If DM.Device_Count < 1 Then GoTo FINISHED_LIST
        '
        'Before anything else, verify that the network is valid
        If Me.MyNetwork Is Nothing Then GoTo NO_NETWORK_LIST
        '
        'Find devices that match
        Dim MySortedDeviceList As List(Of clsZWaveDevice) = Me.MyNetwork.MyDevicesSortedName(True)
        '
        If MySortedDeviceList Is Nothing Then GoTo NO_NETWORK_LIST
        If MySortedDeviceList.Count < 1 Then GoTo NO_NETWORK_LIST
        '
        'Find all Location2s from the devices
        For Each dev In MySortedDeviceList
            '
            If dev Is Nothing Then
            Else
                '
                If Not dev.PARENT Then Continue For
                If dev.HSDV Is Nothing Then Continue For
                If InvalidNode(dev.Node_ID) Then Continue For
                '
                If (ClassMatch <> Nothing And Me.MyNetwork.NodeSupportsClass(dev, ClassMatch)) Or ClassMatch = Nothing Then
                    'Add this device to the ComboBox
                    '
                    'Get the object
                    TheType = dev.HSDV.Location2(hs)
                    If TheType Is Nothing Then Continue For
                    If String.IsNullOrEmpty(TheType.Trim) Then Continue For
                    '
                    'Trim the fat
                    IDX = TheType.Trim
                    'Normalize it
                    TheType = IDX.ToUpper
                    '
                    Try
                        MyList.Add(TheType, IDX)
                    Catch ex As Exception
                    End Try
                    '
                End If
            End If
            '
        Next
        '
NO_NETWORK_LIST:
        '
FINISHED_LIST:
        '
        DoOptionsAndSeparator = 0
        If ANN = All_None_Nothing.Add_All Or ANN = All_None_Nothing.Add_Blank Then
            DoOptionsAndSeparator = 1
        ElseIf ANN = All_None_Nothing.Add_Blank_and_All Then
            DoOptionsAndSeparator = 2
        End If
        '
        ReDim RetPair(MyList.Count - 1 + DoOptionsAndSeparator)
        '
        If ANN = All_None_Nothing.Add_Blank Or ANN = All_None_Nothing.Add_Blank_and_All Then
            RetPair(0).Name = ""
            RetPair(0).Value = ""
        End If
        If ANN = All_None_Nothing.Add_All Then
            RetPair(0).Name = "All"
            RetPair(0).Value = "All"
        End If
        If ANN = All_None_Nothing.Add_Blank_and_All Then
            RetPair(1).Name = "All"
            RetPair(1).Value = "All"
        End If
        '
        If MyList.Count = 0 Then
            Return RetPair
        End If
        '
        For Lp As Integer = 0 To MyList.Count - 1
            TheType = MyList.GetByIndex(Lp)
            RetPair(Lp + DoOptionsAndSeparator).Name = TheType
            RetPair(Lp + DoOptionsAndSeparator).Value = TheType
        Next
        '
        Return RetPair
        '
    End Function

    ''' <summary>
    ''' Calls this object's Finalize method when asked and ignores any exception it raises; calling
    ''' it does not remove the object from memory.
    ''' </summary>
    Friend Sub Final()
        Try
            Finalize()
        Catch ex As Exception
        End Try
    End Sub

#End Region
End Class

' Holds the settings of one Z-Wave event action and carries it out on request. The constructor
' sets only evRef, so every other setting must be assigned before Handle_Real runs. Handle_Real
' finds the network from the four-byte home ID and, if ZA_ref is positive, the device. It then
' picks one branch per action kind from ZA_subtype. The generic fields ZA_int, ZA_Level and
' ZA_string mean something different in each branch. Branches report problems through the log
' helpers. Failed checks and exceptions give False, and everything that runs to the end gives
' True.
Imports System.Text
Imports Scheduler
Imports ZWaveLib

''' <summary>
''' Serialization covers every field, including the private mvarSuspendPollClear. The fields below
''' are therefore the whole persisted form of an action; the property adds no stored state of its
''' own.
''' </summary>
<Serializable()>
Friend Class EvACT_ZWAVE
    ''' <summary>
    ''' Event reference given to the constructor. Handle_Real uses it for the event name in log text
    ''' and for Globals.hs.EventNoLog, which suppresses the LogEventAct lines. The Poll Node branch
    ''' also skips its immediate-poll log line unless evRef is above zero.
    ''' </summary>
    Public evRef As Integer
    Public ActionUID As Integer
    ''' <summary>
    ''' Selects the branch in Handle_Real. It starts at -1 cast to the enum, so an action whose type
    ''' was never assigned is dispatched on -1 rather than on the enum's zero default.
    ''' </summary>
    Friend ZA_subtype As ZW_ConstantsEnums.ZWave_EventAction_Type = CType(-1, ZW_ConstantsEnums.ZWave_EventAction_Type)
    ''' <summary>
    ''' Device reference looked up through Globals.DM.Device_Get; zero or below skips the lookup
    ''' entirely. The user code branches also pass it to Globals.hs.DeviceName for their log lines.
    ''' </summary>
    Friend ZA_ref As Integer
    ''' <summary>
    ''' Shared numeric argument whose meaning depends on ZA_subtype. It is the protection mode plus
    ''' one, the AV command code, or the user code slot (1 up to the device's User_Codes_Count). For
    ''' LED actions it is the LED number, where 0 selects the device's own indicator.
    ''' </summary>
    Friend ZA_int As Integer
    ''' <summary>
    ''' Name of the saved scene, used by Scene On/Off only when no device was found. Nothing is
    ''' turned into an empty string there before it is trimmed.
    ''' </summary>
    Friend ZA_string As String
    ''' <summary>
    ''' Second numeric argument. For Send Infrared it is the AV key command: negative means not set,
    ''' and 170 sends a key-down then key-up pair. For LED On it is the indicator level, where 0 or
    ''' anything outside 0 to 255 becomes 99.
    ''' </summary>
    Friend ZA_Level As Integer
    ''' <summary>
    ''' Raw home ID passed to Globals.DM.Network_Get to choose the network. A failed or empty lookup
    ''' makes Handle_Real return False before any branch runs.
    ''' </summary>
    Friend ZA_HomeIDRaw() As Byte = New Byte(3) {}
    ''' <summary>
    ''' Rate written into the device's Meter_Energy_Rate by the Set Meter Rate branch.
    ''' </summary>
    Friend ZA_Meter_Rate As Single
    ''' <summary>
    ''' Code bytes for Set User Code. They must be non-null and at least four bytes long, and they
    ''' are also decoded as ASCII text for that length check. Remove User Code ignores them and
    ''' sends four zero bytes instead.
    ''' </summary>
    Friend ZA_UserCode() As Byte
    ''' <summary>
    ''' Configuration parameter number for Set Configuration. As a Byte it cannot be negative, so
    ''' only 0 makes that branch fail.
    ''' </summary>
    Friend ZA_Config_Parm As Byte
    ''' <summary>
    ''' Size and value are used by Set Configuration only once their matching _Set flags below are
    ''' True. Zero is a storable size or value and so cannot itself mean unset.
    ''' </summary>
    Friend ZA_Config_Size As Byte
    Friend ZA_Config_Value As Integer
    ''' <summary>
    ''' Both flags must be True or the Set Configuration branch fails with a logged error before
    ''' anything is sent to the device.
    ''' </summary>
    Friend ZA_Config_Size_Set As Boolean = False
    Friend ZA_Config_Value_Set As Boolean = False
    ''' <summary>
    ''' Backing field for ZA_SuspendPollClear. When True, the Suspend Polling branch also empties
    ''' the network's poll queues.
    ''' </summary>
    Private mvarSuspendPollClear As Boolean = False
    ''' <summary>
    ''' Becomes True on any write through ZA_SuspendPollClear, even a write of False, and nothing in
    ''' this class resets it. It records whether the option was ever given, separately from its
    ''' value.
    ''' </summary>
    Friend mvarSuspendPollClearSet As Boolean = False
    ''' <summary>
    ''' Node filters for the All On/Off, Panic and Protection branches, which replace Nothing with
    ''' an empty string before use. Only the pair "All"/"All" makes those branches wait for devices
    ''' to change state.
    ''' </summary>
    Friend Location1 As String = ""
    Friend Location2 As String = ""

    Friend Property ZA_SuspendPollClear As Boolean
        Get
            Return mvarSuspendPollClear
        End Get
        Set(value As Boolean)
            mvarSuspendPollClearSet = True
            mvarSuspendPollClear = value
        End Set
    End Property


    ''' <summary>
    ''' Carries out the action and reports success. Failed checks return False, and any exception
    ''' inside the dispatch is logged with Util.Erl and returns False. Cases that finish without
    ''' their own Return fall through to Return True, even when they only logged a warning. These
    ''' include the broadcast, scene, meter, LED and unknown cases.
    ''' </summary>
    Friend Function Handle_Real() As Boolean
        Dim zd As clsZWaveDevice = Nothing
        Dim evName As String = ""
        Dim _network As clsZWNetwork_V3dot0 = Nothing

        Try
            ' Any exception from the network lookup is treated like a missing network, so the
            ' check below returns False without logging anything.
            _network = Globals.DM.Network_Get(ZA_HomeIDRaw)
        Catch ex As Exception
            _network = Nothing
        End Try

        Try

            ' No branch can run without a network, not even the ones that need no device.
            If (_network Is Nothing) Then
                Return False
            End If

            ' A ZA_ref of zero or less leaves zd Nothing. Each action that needs a device checks
            ' for that itself.
            If ZA_ref > 0 Then

                Try

                    ' A failed device lookup leaves zd Nothing instead of aborting. Network-wide
                    ' actions such as All On/Off still run, while device actions report the
                    ' missing device themselves.
                    zd = Globals.DM.Device_Get(ZA_ref)

                Catch ex As Exception
                    zd = Nothing
                End Try

            End If

            ' Resolved before dispatch so that every branch and the exception handler can name the
            ' event in their log text.
            evName = Util.EventName(evRef)

            Select Case ZA_subtype
                Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_All_Off, ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_All_On

                    ' switchON is True only for ZW_All_On; ZW_All_Off sends False to the same
                    ' call.
                    Dim switchON As Boolean

                    If ZA_subtype = ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_All_On Then
                        switchON = True
                    Else
                        switchON = False
                    End If

                    Dim switchingNodes() As Byte = Nothing

                    If (Me.Location1 Is Nothing) Then
                        Me.Location1 = ""
                    End If

                    If (Me.Location2 Is Nothing) Then
                        Me.Location2 = ""
                    End If

                    ' With both filters "All", every SWITCH_ALL node on the network is switched
                    ' and the call waits for state changes. Any other pair, including empty
                    ' strings, goes to NodeList_ClassMatch as given and does not wait. A null or
                    ' empty node list sends nothing.
                    If (Me.Location1 = "All") And (Me.Location2 = "All") Then
                        switchingNodes = _network.gZWave.NodeList_ClassMatch(Zensys.ZWave.CommandClasses.Types.SWITCH_ALL, "All", "All")
                        If (switchingNodes IsNot Nothing) Then
                            If (switchingNodes.Length > 0) Then
                                _network.gZWave.DS_Set_SwitchAll_Real(switchingNodes, switchON, True)     'True = wait for devices to change state
                            End If
                        End If
                    Else
                        switchingNodes = _network.gZWave.NodeList_ClassMatch(Zensys.ZWave.CommandClasses.Types.SWITCH_ALL, Me.Location1, Me.Location2)
                        If (switchingNodes IsNot Nothing) Then
                            If (switchingNodes.Length > 0) Then
                                _network.gZWave.DS_Set_SwitchAll_Real(switchingNodes, switchON, False)     'False = don't wait for devices to change state
                            End If
                        End If
                    End If

                ' With a device, a controller scene is run on it when it is a scene controller
                ' button, and nothing happens otherwise. Without a device, the saved scene named
                ' by ZA_string is run. Scene On sends True as the on flag, Scene Off sends False.
                Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Scene_On, ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Scene_Off

                    If Not (zd Is Nothing) Then

                        ' Device Value Action 
                        ' is scene controller
                        LogDebug("Scene On/Off: Valid DVA")

                        If clsZwave.IsSceneControllerButton(zd) Then
                            LogDebug("Scene On/Off: IsSceneController")
                            ' yup
                            Dim retint As Integer = 0
                            ' what type of scene?
                            Dim st As ZW_ConstantsEnums.ZWave_Scene_Type = _network.gZWave.GetDeviceZWaveSceneType(zd)
                            LogDebug("Scene On/Off: SceneType=" & st.ToString)
                            Dim retbool As Boolean
                            ' get retries
                            Dim ltimeout As Long = 5
                            ' ltimeout is passed in and retint is filled by
                            ' Execute_ZWave_Controller_Scene. Only scene types inside the Case
                            ' range are executed; the unknown type and anything outside the range
                            ' are just logged as warnings.
                            Select Case st
                                Case ZW_ConstantsEnums.ZWave_Scene_Type.ZWave_Unknown_Scene
                                    ' scene type could not be determined
                                    LogWarning("Scene specified for Z-Wave Scene action is invalid: Type could not be determined.")

                                Case ZW_ConstantsEnums.ZWave_Scene_Type.ZWave_Controller_Scene To ZW_ConstantsEnums.ZWave_Scene_Type.ZWave_Aspire_Scene
                                    ' could be HomeSeer Scene with Device (regular)
                                    ' or button on scene controller
                                    ' carry out command
                                    LogDebug("Scene On/Off: Execute Controller Scene")
                                    ' A nonzero retint or a False result is logged, but only
                                    ' retbool decides the device marking. True marks 255 "Scene
                                    ' On" or 0 "Scene Off", and False marks the device invalid
                                    ' through Util.SetDeviceInvalidValue.
                                    retbool = _network.gZWave.Execute_ZWave_Controller_Scene(zd, (ZA_subtype = ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Scene_On), ltimeout, retint, False)
                                    If (retint <> 0) Or (retbool = False) Then
                                        LogWarning("Executing Controller scene for " & Util.DeviceName(zd.dvRef) & " was unsuccessful - return is " & retint.ToString)
                                    End If
                                    ' always do this after executing cmd
                                    If (retbool = True) Then
                                        'update marking on device
                                        If ZA_subtype = ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Scene_On Then
                                            Util.UpdateValueMarkChange(zd, 255, "Scene On", "", "", False)
                                        Else
                                            Util.UpdateValueMarkChange(zd, 0, "Scene Off", "", "", False)
                                        End If
                                    Else
                                        Util.SetDeviceInvalidValue(zd.dvRef)
                                    End If

                                Case Else
                                    ' unknown scene type
                                    LogWarning("Could not execute Controller scene for " & Util.DeviceName(zd.dvRef) & ": Information is missing in the event data.")

                            End Select

                        End If

                    Else
                        ' Saved scene

                        LogDebug("Scene On/Off: No DVA")


                        ' Normalising Nothing first keeps Trim from throwing. A blank name skips
                        ' the scene lookup and logs a warning instead.
                        If (ZA_string Is Nothing) Then ZA_string = ""
                        If ZA_string.Trim <> "" Then
                            ' this event is using a scene
                            ' check if scene is valid
                            Dim s As clsZWScene = Nothing
                            Try
                                ' Exceptions from Scene_Get are folded into the same not-found
                                ' warning as a missing scene.
                                s = _network.Scene_Get(ZA_string)
                            Catch ex As Exception
                                s = Nothing
                            End Try
                            If Not (s Is Nothing) Then
                                ' scene ok
                                LogDebug("Scene On/Off: Got a Scene, Execute Saved Scene")
                                ' execute it
                                Dim timeout As Long = 5
                                ' Runs the saved scene with a timeout of 5 and the On/Off flag
                                ' taken from ZA_subtype. A False result only logs a warning, and
                                ' the method continues to Return True.
                                Dim rslt As Boolean = _network.gZWave.Execute_ZWave_Saved_Scene(s, (ZA_subtype = ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Scene_On), timeout, False, True)
                                If rslt = False Then
                                    ' there is a problem with the scene
                                    LogWarning("Failed to execute saved/Aspire scene: " + ZA_string + ", Unknown error - please check the log for more details.")
                                End If
                            Else
                                ' there is a problem with the scene
                                LogWarning("Could not activate Aspire or Saved Scene: " + ZA_string + ", Could not find the saved scene.")
                            End If
                        Else
                            ' there is a problem with the saved scene
                            LogWarning("Could not activate Aspire or Saved Scene: Could not find the saved scene, event data is empty.")

                        End If
                    End If


                ' Uses the same location logic as All On/Off, but selects ALARM nodes and sends an
                ' alarm report. Panic On sends True and Panic Off sends False.
                Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Panic_Mode_On, ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Panic_Mode_Off

                    Dim panicMode As Boolean

                    If ZA_subtype = ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Panic_Mode_On Then
                        panicMode = True
                    Else
                        panicMode = False
                    End If

                    Dim panicNodes() As Byte = Nothing
                    If (Me.Location1 Is Nothing) Then
                        Me.Location1 = ""
                    End If

                    If (Me.Location2 Is Nothing) Then
                        Me.Location2 = ""
                    End If

                    If (Me.Location1 = "All") And (Me.Location2 = "All") Then
                        panicNodes = _network.gZWave.NodeList_ClassMatch(Zensys.ZWave.CommandClasses.Types.ALARM, "All", "All")
                        If (panicNodes IsNot Nothing) Then
                            If (panicNodes.Length > 0) Then
                                _network.gZWave.ZWMain.App.DS_Send_Alarm_Report(panicNodes, panicMode, True)     'True = wait for devices to change state
                            End If
                        End If
                    Else
                        panicNodes = _network.gZWave.NodeList_ClassMatch(Zensys.ZWave.CommandClasses.Types.ALARM, Me.Location1, Me.Location2)
                        If (panicNodes IsNot Nothing) Then
                            If (panicNodes.Length > 0) Then
                                _network.gZWave.ZWMain.App.DS_Send_Alarm_Report(panicNodes, panicMode, False)     'False = don't wait for devices to change state
                            End If
                        End If
                    End If

                ' Same location logic again for PROTECTION nodes. The protection mode sent comes
                ' from ZA_int in both the all-network and filtered branches.
                Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Protection

                    Dim protNodes() As Byte = Nothing

                    If (Me.Location1 Is Nothing) Then
                        Me.Location1 = ""
                    End If

                    If (Me.Location2 Is Nothing) Then
                        Me.Location2 = ""
                    End If

                    If (Me.Location1 = "All") And (Me.Location2 = "All") Then
                        protNodes = _network.gZWave.NodeList_ClassMatch(Zensys.ZWave.CommandClasses.Types.PROTECTION, "All", "All")
                        If (protNodes IsNot Nothing) Then
                            If (protNodes.Length > 0) Then
                                ' The stored ZA_int is one above the protection mode sent: 1 gives
                                ' 0, 2 gives 1 and 3 gives 2. Values above 3 or below 1 fall back
                                ' to 0.
                                Dim protMode As Integer = ZA_int - 1
                                If protMode > 2 OrElse protMode < 0 Then
                                    protMode = 0
                                End If
                                _network.gZWave.ZWMain.App.PROTECTION_PROTECTION_SET(protNodes, protMode, True)     'True = wait for devices to change state
                            End If
                        End If
                    Else
                        protNodes = _network.gZWave.NodeList_ClassMatch(Zensys.ZWave.CommandClasses.Types.PROTECTION, Me.Location1, Me.Location2)
                        If (protNodes IsNot Nothing) Then
                            If (protNodes.Length > 0) Then
                                ' The same mapping applies as in the all-network branch: ZA_int 1
                                ' to 3 gives mode 0 to 2, and anything above 3 or below 1 gives 0.
                                Dim protMode As Integer = ZA_int - 1
                                If protMode > 2 OrElse protMode < 0 Then
                                    protMode = 0
                                End If
                                _network.gZWave.ZWMain.App.PROTECTION_PROTECTION_SET(protNodes, protMode, False)     'False = don't wait for devices to change state
                            End If
                        End If
                    End If

                ' Sends a Simple AV Control command to zd. The device, the command (ZA_int at
                ' least 1) and the key (ZA_Level not negative) are checked in that order. Each
                ' failure logs both a debug and an error line and returns False.
                Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Send_Infrared

                    ' One-element command list; ZA_int is narrowed into it below.
                    Dim avcommand(0) As UInt16
                    Dim retval As Boolean

                    If (zd Is Nothing) Then
                        LogDebug("ERROR: Cannot execute Send Simple AV Command event action in event " & evName & " because the specified device was not found.")
                        LogError("Event Action Error: Event " & evName & " cannot Send Simple AV Command because the device specified was not found.")
                        Return False
                    End If

                    If (ZA_int < 1) Then
                        LogDebug("ERROR: Cannot execute Send Simple AV Command event action in event " & evName & " because the Command has not been set.")
                        LogError("Event Action Error: Event " & evName & " cannot Send Simple AV Command because the Command has not been set.")
                        Return False
                    End If

                    If (ZA_Level < 0) Then
                        LogDebug("ERROR: Cannot execute Send Simple AV Command event action in event " & evName & " because the Command Key was not set.")
                        LogError("Event Action Error: Event " & evName & " cannot Send Simple AV Command because the Command Key was not set.")
                        Return False
                    End If

                    Try
                        ' Convert.ToUInt16 throws for values above 65535. For example, ZA_int
                        ' 70000 ends the action with False rather than being truncated.
                        avcommand(0) = System.Convert.ToUInt16(ZA_int)
                    Catch ex As Exception
                        LogDebug("Exception converting integer Simple AV Command to Unsigned Short Integer (" & ZA_int.ToString & ") ex=" & ex.Message)
                        LogError("Event Action Error: Event " & evName & " failed to send AV Command due to value conversion exception.")
                        Return False
                    End Try

                    ' A ZA_Level of 170 sends KEY_DOWN, waits 200 through Util.DoWait, then sends
                    ' KEY_UP, and retval keeps only the second result. Any other level is cast
                    ' straight to a key command. A level above 255 makes Convert.ToByte throw into
                    ' the outer handler, which returns False.
                    If (ZA_Level = 170) Then
                        retval = zd.API.App.SIMPLE_AV_CONTROL_SIMPLE_AV_CONTROL_SET(zd, ZW_ConstantsEnums.SimpleAVKeyCommands.KEY_DOWN, 0, avcommand)
                        Util.DoWait(200)
                        retval = zd.API.App.SIMPLE_AV_CONTROL_SIMPLE_AV_CONTROL_SET(zd, ZW_ConstantsEnums.SimpleAVKeyCommands.KEY_UP, 0, avcommand)
                    Else
                        retval = zd.API.App.SIMPLE_AV_CONTROL_SIMPLE_AV_CONTROL_SET(zd, CType(System.Convert.ToByte(ZA_Level), ZW_ConstantsEnums.SimpleAVKeyCommands), 0, avcommand)
                    End If

                    If Not (retval) Then
                        LogError("Event Action Send Simple AV Command failed in Event " & evName)
                        Return False
                    End If

                    Return True

                ' Checks run in order: device, parameter number, size flag, value flag. Only when
                ' all pass is CONFIGURATION_CONFIGURATION_SET called with the parameter, value and
                ' size.
                Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Set_Configuration

                    Dim chk As String = ""

                    If (zd Is Nothing) Then
                        LogDebug("ERROR: Cannot execute Set Configuration Parameter event action in event " & evName & " because the specified device was not found.")
                        LogError("Event Action Error: Event " & evName & " cannot Set Configuration Parameter because the device specified to set the config value to was not found.")
                        Return False
                    End If

                    If (ZA_Config_Parm < 1) Then
                        LogDebug("ERROR: Cannot execute Set Configuration Parameter event action in event " & evName & " because the configuration parameter has not been set.")
                        LogError("Event Action Error: Event " & evName & " cannot Set Configuration Parameter because the configuration parameter has not been set.")
                        Return False
                    End If

                    If (ZA_Config_Size_Set = False) Then
                        LogDebug("ERROR: Cannot execute Set Configuration Parameter event action in event " & evName & " because the configuration parameter size was not set.")
                        LogError("Event Action Error: Event " & evName & " cannot Set Configuration Parameter because the configuration parameter size was not set.")
                        Return False
                    End If

                    If (ZA_Config_Value_Set = False) Then
                        LogDebug("ERROR: Cannot execute Set Configuration Parameter event action in event " & evName & " because the configuration value was not set.")
                        LogError("Event Action Error: Event " & evName & " cannot Set Configuration Parameter because the configuration value was not set.")
                        Return False
                    End If

                    ' The set call returns a string. Nothing returns False with no log line, and
                    ' non-blank text counts as failure and is logged. Only an empty or all-space
                    ' string counts as success.
                    chk = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, ZA_Config_Parm, ZA_Config_Value, ZA_Config_Size)

                    If (chk Is Nothing) Then
                        Return False
                    End If

                    If Not (String.IsNullOrEmpty(chk.Trim)) Then
                        LogError("Event Action Set Configuration Parameter failed in Event " & evName)
                        Return False
                    End If

                    Return True

                ' Writes ZA_UserCode into slot ZA_int with status Occupied. The slot must lie from
                ' 1 to the device's User_Codes_Count; for example, with a count of 30, slots 0 and
                ' 31 are both rejected.
                Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Set_User_Code

                    If (zd Is Nothing) Then
                        LogDebug("ERROR: Cannot execute Set User Code event action in event " & evName & " because the specified device was not found.")
                        LogError("Event Action Error: Event " & evName & " cannot Set User Code because the device specified to set the code to was not found.")
                        Return False
                    End If

                    If (ZA_int < 1) OrElse (ZA_int > zd.ZWData.User_Codes_Count) Then
                        LogDebug("ERROR: Cannot execute Set User Code event action in event " & evName & " because the specified user code location is invalid.")
                        LogError("Event Action Error: Event " & evName & " cannot Set User Code because the specified user code location is invalid.")
                        Return False
                    End If

                    Dim usercdStr As String = ""
                    Dim usercd As Byte() = Nothing
                    ' Encoding.ASCII.GetString throws on a null array. The catch leaves the text
                    ' empty, so the length check below rejects it.
                    Try
                        usercd = ZA_UserCode
                        usercdStr = Encoding.ASCII.GetString(usercd)
                    Catch ex As Exception
                        usercdStr = ""
                    End Try

                    ' Both the bytes and their decoded text must be at least four long. A two-byte
                    ' code such as the digits "12" fails here with a logged error.
                    If (usercdStr IsNot Nothing) AndAlso (usercdStr.Length >= 4) AndAlso (usercd IsNot Nothing) AndAlso (usercd.Length >= 4) Then
                        'Fine, ways validated formatting.
                    Else
                        LogDebug("ERROR: Cannot execute Set User Code event action in event " & evName & " because the specified user code is invalid.")
                        LogError("Event Action Error: Event " & evName & " cannot Set User Code because the specified user code is invalid.")
                        Return False
                    End If

                    Dim succeeded As Boolean = False

                    Try


                        ' The slot is narrowed with CByte, and the device's CommandClass_Instance
                        ' is passed along. Any exception is reported as a plain failure, and the
                        ' returned flag becomes the method's result after logging.
                        succeeded = zd.API.App.USER_CODE_USER_CODE_SET(zd.Node_ID, CByte(ZA_int), ZW_ConstantsEnums.USER_CODE_SET_USER_ID_STATUS.Occupied, usercd, zd.ZWData.CommandClass_Instance)

                    Catch ex As Exception
                        succeeded = False
                    End Try

                    If (succeeded) Then
                        LogInfo("A new user code was set at location " & ZA_int.ToString & " on device " & Globals.hs.DeviceName(ZA_ref) & ".")
                    Else
                        LogError("Event " & evName & " FAILED to set the provided user code at location " & ZA_int.ToString & " on device " & Globals.hs.DeviceName(ZA_ref) & ".")

                    End If
                    Return succeeded

                ' Clears slot ZA_int by writing four zero bytes with status Available_not_set. The
                ' device and slot-range checks are the same as Set User Code.
                Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Remove_User_Code

                    If (zd Is Nothing) Then
                        LogDebug("ERROR: Cannot execute Remove User Code event action in event " & evName & " because the specified device was not found.")
                        LogError("Event Action Error: Event " & evName & " cannot Remove User Code because the device specified to remove the code from was not found.")
                        Return False
                    End If

                    If (ZA_int < 1) OrElse (ZA_int > zd.ZWData.User_Codes_Count) Then
                        LogDebug("ERROR: Cannot execute Remove User Code event action in event " & evName & " because the specified user code location is invalid.")
                        LogError("Event Action Error: Event " & evName & " cannot Remove User Code because the specified user code location is invalid.")
                        Return False
                    End If

                    Dim succeeded As Boolean = False

                    Dim usercd As Byte() = New Byte(3) {}
                    Dim x As Integer = 0
                    Do
                        usercd(x) = 0
                        x = x + 1
                    Loop Until x > 3

                    Try


                        succeeded = zd.API.App.USER_CODE_USER_CODE_SET(zd.Node_ID, CByte(ZA_int), ZW_ConstantsEnums.USER_CODE_SET_USER_ID_STATUS.Available_not_set, usercd, zd.ZWData.CommandClass_Instance)

                    Catch ex As Exception
                        succeeded = False
                    End Try

                    If (succeeded) Then
                        LogInfo("The user code at location " & ZA_int.ToString & " on device " & Globals.hs.DeviceName(ZA_ref) & " was removed.")
                    Else
                        LogError("Event " & evName & " FAILED to remove the user code at location " & ZA_int.ToString & " on device " & Globals.hs.DeviceName(ZA_ref) & ".")
                    End If

                    Return succeeded

                ' Needs a device whose root reports METER support. The reset result only chooses
                ' the log wording and colour, and either way the case falls through to Return
                ' True.
                Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Reset_Meter

                    If (zd Is Nothing) Then
                        LogDebug("ERROR: Cannot execute Reset Meter event action in event " & evName & " because the specified device was not found.")
                        LogError("Event Action Error: Event " & evName & " cannot Reset Accumulated Meter data because the device specified to reset was not found.")
                        Return False
                    End If

                    If Not (zd.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.METER)) Then
                        LogDebug("ERROR: Cannot execute Reset Meter event action in event " & evName & " because the specified device does not support the METER command class.")
                        LogError("Event Action Error: Event " & evName & " cannot Reset Accumulated Meter data because the device specified to reset does not support the METER command class.")
                        Return False
                    End If

                    If (zd.API.App.METER_METER_RESET(zd) = True) Then
                        If Not (Globals.hs.EventNoLog(evRef)) Then
                            Util.LogEventAct(zd, evName, "had its accumulated meter data RESET", "#000080", "#008000")
                        End If
                    Else
                        If Not (Globals.hs.EventNoLog(evRef)) Then
                            Util.LogEventAct(zd, evName, "FAILED to have its accumulated meter data RESET", "#000080", "#FF0000")
                        End If
                    End If

                ' Uses the same device and METER checks as Reset Meter. A missing ZWData returns
                ' False without any log line.
                Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Set_Meter_Rate

                    If (zd Is Nothing) Then
                        LogDebug("ERROR: Cannot execute Set Meter Rate event action in event " & evName & " because the specified device was not found.")
                        LogError("Event Action Error: Event " & evName & " cannot Set Meter Rate because the device specified to reset was not found.")
                        Return False
                    End If

                    If Not (zd.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.METER)) Then
                        LogDebug("ERROR: Cannot execute Set Meter Rate event action in event " & evName & " because the specified device does not support the METER command class.")
                        LogError("Event Action Error: Event " & evName & " cannot Set Meter Rate because the device specified to reset does not support the METER command class.")
                        Return False
                    End If

                    If (zd.ZWData Is Nothing) Then Return False

                    zd.ZWData.Meter_Energy_Rate = ZA_Meter_Rate

                    If Not (Globals.hs.EventNoLog(evRef)) Then
                        Util.LogEventAct(zd, evName, "had its Meter Rate set to " & ZA_Meter_Rate.ToString, "#000080", "#008000")
                    End If

                ' Poll Node first rejects any device that cannot be polled. It then polls a
                ' listening device at once, or queues a poll for a sleeping one to run at its next
                ' wake-up.
                Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_PollNode

                    If zd Is Nothing Then
                        LogError("Event Action Error: Event " & evName & " cannot POLL NODE because the device specified to be polled was not found.")
                        Return False
                    End If

                    ' ZWData, API and the node ID are each checked with their own error line,
                    ' since every later step in this branch calls through zd.API or zd.ZWRoot.
                    If zd.ZWData Is Nothing Then
                        LogError("Event Action Error: Event " & evName & " cannot POLL NODE because the device specified to be polled has in invalid Z-Wave data object.")
                        Return False
                    End If

                    If zd.API Is Nothing Then
                        LogError("Event Action Error: Event " & evName & " cannot POLL NODE because the device specified to be polled does not have a valid/working interface for it.")
                        Return False
                    End If

                    If ZWave_Utils.InvalidNode(CInt(zd.Node_ID)) Then
                        LogError("Event Action Error: Event " & evName & " cannot POLL NODE because the device specified to be polled does not have a valid Node ID associated with it.")
                        Return False
                    End If

                    ' A sleeping (non-listening) device is accepted only if its root supports
                    ' WAKE_UP, because its poll goes onto the wake-up queue further down.
                    If Not (ZWave_Utils.IsListener(zd)) Then
                        If Not (zd.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.WAKE_UP)) Then
                            LogError("Event Action Error: Event " & evName & " cannot POLL NODE because the device specified to be polled is a sleeping node and does NOT support the Wake-Up command class.")
                            Return False
                        End If
                    End If

                    ' A parent that is not listening also needs at least one associated device
                    ' with both ZWData and HSDV. A child passes without further checks, and a
                    ' device that is neither parent nor child is rejected.
                    If zd.PARENT = True Then

                        If (_network.gZWave.IsListener(zd) = False) Then

                            'we only allow polling of sleeping nodes if they have CHILDREN associated with them
                            Dim devs() As clsZWaveDevice

                            Try
                                ' Exceptions from the association lookup count as no associations,
                                ' which fails the action.
                                devs = ZWave_Utils.Find_Associated_Devices_Device(zd.Node_ID, zd)
                            Catch ex As Exception
                                devs = Nothing
                            End Try

                            Dim noAssociatedDevices As Boolean = False

                            If (devs Is Nothing) Then
                                noAssociatedDevices = True
                            Else
                                If (devs.Length < 1) Then
                                    noAssociatedDevices = True
                                End If
                            End If

                            Dim pollAnyChildren As Boolean = False

                            If (noAssociatedDevices = True) Then
                                ' we found no associations at all to min, max, or root nodes - so we don't poll anything
                                LogDebug("ERROR: Cannot execute POLL NODE event action in event " & evName & " because the specified device is not a listening (always awake) Z-Wave node.")
                                LogError("Event Action Error: Event " & evName & " cannot POLL NODE because the device specified to be polled is not a listening (always awake) Z-Wave node.")
                                Return False
                            Else
                                ' The loop only proves that one usable associated device exists;
                                ' it does not poll anything itself.
                                For Each dv As clsZWaveDevice In devs
                                    If (dv IsNot Nothing) AndAlso (dv.ZWData IsNot Nothing) AndAlso (dv.HSDV IsNot Nothing) Then
                                        pollAnyChildren = True
                                        Exit For
                                    End If
                                Next
                                If Not (pollAnyChildren) Then
                                    LogError("Event Action Error: Event " & evName & " cannot POLL NODE because none of the specified device's children can be polled at this time.")
                                    Return False
                                End If
                            End If
                        End If
                    ElseIf (zd.CHILD = True) Then
                    Else
                        ' the device is neither a parent nor a child - so we don't poll anything
                        LogDebug("ERROR: Cannot execute POLL NODE event action in event " & evName & " because the specified device is not a Z-Wave parent or child device.")
                        LogError("Event Action Error: Event " & evName & " cannot POLL NODE because the device specified to be polled is not a Z-Wave parent or child device.")
                        Return False
                    End If


                    ' For a listening device, a parent is polled with GetAllLevels and a child
                    ' with GetAllLevels_Process, both waiting for replies. The evRef and
                    ' EventNoLog checks only control the log line.
                    If (ZWave_Utils.IsListener(zd) = True) Then

                        If (zd.PARENT) Then
                            If (evRef > 0) Then
                                If Not (Globals.hs.EventNoLog(evRef)) Then
                                    Util.LogEventAct(zd, evName, " is being polled.", "#000080", "#008000")
                                End If
                            End If
                            zd.API.App.GetAllLevels(zd, ZW_ConstantsEnums.eWaitOrNot.Wait, False, False)
                        ElseIf (zd.CHILD) Then
                            If (evRef > 0) Then
                                If Not (Globals.hs.EventNoLog(evRef)) Then
                                    Util.LogEventAct(zd, evName, " is being polled.", "#000080", "#008000")
                                End If
                            End If
                            zd.API.App.GetAllLevels_Process(zd, ZW_ConstantsEnums.eWaitOrNot.Wait, False)
                        End If

                    Else
                        ' Queue_MT is True when the root's WakeUp_CQ was missing (a new Queue is
                        ' created here) or is empty. In either case a POLL_NODE item is always
                        ' added.
                        Dim Queue_MT As Boolean = False
                        If zd.ZWRoot.WakeUp_CQ Is Nothing Then
                            zd.ZWRoot.WakeUp_CQ = New Queue
                            Queue_MT = True
                        Else
                            If (zd.ZWRoot.WakeUp_CQ.Count < 1) Then
                                Queue_MT = True
                            End If
                        End If

                        Dim wakeupItem As clsWakeUp_Queue_Item = Nothing

                        Dim alreadyQueued As Boolean = False

                        If Not (Queue_MT) Then
                            alreadyQueued = False
                            If (zd.ZWRoot.WakeUp_CQ.Count > 0) Then
                                ' The queue is copied to an array so it can be scanned without
                                ' dequeuing. Any existing POLL_NODE item, whatever its poll_ref,
                                ' counts as already queued. For example, a queue holding one
                                ' POLL_NODE item for a different dvRef means no second item is
                                ' added.
                                Dim queuedItems(zd.ZWRoot.WakeUp_CQ.Count - 1) As clsWakeUp_Queue_Item
                                zd.ZWRoot.WakeUp_CQ.CopyTo(queuedItems, 0)
                                If (queuedItems IsNot Nothing) Then
                                    If (queuedItems.Length > 0) Then
                                        For Each q2 As clsWakeUp_Queue_Item In queuedItems
                                            If (q2 Is Nothing) Then Continue For
                                            If (q2.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.POLL_NODE) Then
                                                alreadyQueued = True
                                                Exit For
                                            End If
                                        Next
                                    End If
                                End If
                            End If
                        End If

                        If (Queue_MT Or (alreadyQueued = False)) Then
                            ' The new item carries zd.dvRef as its poll_ref and goes on the root's
                            ' queue.
                            wakeupItem = New clsWakeUp_Queue_Item
                            wakeupItem.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.POLL_NODE
                            wakeupItem.poll_ref = zd.dvRef
                            zd.ZWRoot.WakeUp_CQ.Enqueue(wakeupItem)
                        End If

                        ' The queued message is logged even when no item was added because a
                        ' POLL_NODE item was already present.
                        If Not (Globals.hs.EventNoLog(evRef)) Then
                            If (zd.PARENT) Then
                                Util.LogEventAct(zd, evName, " and any child devices are being queued to be polled the next time it wakes up.", "#000080", "#008000")
                            Else
                                Util.LogEventAct(zd, evName, " is being queued to be polled the next time it wakes up.", "#000080", "#008000")
                            End If
                        End If
                    End If

                ' Sets PollingSuspended on this network only and, if ZA_SuspendPollClear is True,
                ' empties its poll queues. Util.HSVerCheck chooses between log text with HTML font
                ' colouring and plain text; the messages otherwise differ only in whether the
                ' queues were cleared.
                Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Suspend_Polling

                    Try
                        ' The flag is set before the queues are cleared. Both steps sit inside the
                        ' Try, so an exception logs the network's friendly name and returns False.
                        _network.gZWave.PollingSuspended = True
                        If ZA_SuspendPollClear = True Then
                            _network.gZWave.ClearPollQueues()
                        End If
                        If Util.HSVerCheck Then
                            If ZA_SuspendPollClear Then
                                LogInfo("Automatic Polling was " & Web_UI_Util.HTML_StartFont("#FF0000") & "SUSPENDED</font> for the " & Globals.DM.GetFriendly(_network.HomeID) & " network, and the devices already queued for polling were " & Web_UI_Util.HTML_StartFont("#FF0000") & "REMOVED</font> from the queue.")
                            Else
                                LogInfo("Automatic Polling was " & Web_UI_Util.HTML_StartFont("#FF0000") & "SUSPENDED</font> for the " & Globals.DM.GetFriendly(_network.HomeID) & " network. Devices already queued to be polled will be processed.")
                            End If
                        Else
                            If ZA_SuspendPollClear Then
                                LogInfo("Automatic Polling was SUSPENDED for the " & Globals.DM.GetFriendly(_network.HomeID) & " network, and the devices already queued for polling were REMOVED from the queue.")
                            Else
                                LogInfo("Automatic Polling was SUSPENDED for the " & Globals.DM.GetFriendly(_network.HomeID) & " network. Devices already queued to be polled will be processed.")
                            End If
                        End If
                        Return True
                    Catch ex As Exception
                        LogError("There was an exception trying to suspend polling on network " & Globals.DM.GetFriendly(_network.HomeID) & ":=" & ex.Message)
                        Return False
                    End Try

                ' Clears PollingSuspended and leaves any queued polls untouched. It makes the same
                ' HSVerCheck choice between HTML and plain log text as Suspend Polling.
                Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Resume_Polling

                    Try
                        _network.gZWave.PollingSuspended = False
                        If Util.HSVerCheck Then
                            LogInfo("Automatic Polling was " & Web_UI_Util.HTML_StartFont("#008000") & "RESUMED</font> for the " & Globals.DM.GetFriendly(_network.HomeID) & " network.")
                        Else
                            LogInfo("Automatic Polling was RESUMED for the " & Globals.DM.GetFriendly(_network.HomeID) & " network.")
                        End If
                        Return True
                    Catch ex As Exception
                        LogError("There was an exception trying to resume polling on network " & Globals.DM.GetFriendly(_network.HomeID) & ":=" & ex.Message)
                        Return False
                    End Try


                ' LED On/Off sets a device's Indicator state. A missing device only logs a
                ' warning, and the method still returns True. A negative ZA_int on a scene
                ' controller returns False at once.
                Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_LED_On, ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_LED_Off

                    If (zd Is Nothing) Then
                        LogWarning("Could not find the device referenced for Cooper AspireRF Controller LED operation - event action was not carried out.")
                    Else

                        If (ZA_int < 0 AndAlso clsZwave.IsSceneController(zd)) Then
                            Return False
                        End If

                        ' Only exactly 0 takes this path. Positive values, and negative values on
                        ' devices that are not scene controllers, take the numbered path below.
                        If (ZA_int = 0) Then

                            ' Nothing happens unless the network reports the Indicator class for
                            ' zd. Three kinds of device are handled: a scene controller button
                            ' (one bit of the root node's indicator byte), the controller kind
                            ' tested next (the low five bits at once), and any other device (a
                            ' level value).
                            If (_network.NodeSupportsClass(zd, Zensys.ZWave.CommandClasses.Types.Indicator) = True) Then

                                'Get the current state so that we can use it to determine how to set and mark the device.
                                If (clsZwave.IsSceneControllerButton(zd) = True) Then
                                    ' The current indicator byte is read first, waiting for the
                                    ' reply, so the update below changes only this button's bit. A
                                    ' negative reading means it could not be read, and the device
                                    ' is marked invalid without sending anything.
                                    Dim currentState As Integer = zd.API.App.INDICATOR_INDICATOR_GET_queued(zd.ZWRoot.NodeID, ZW_ConstantsEnums.eWaitOrNot.Wait, False)

                                    If (currentState < 0) Then
                                        Util.SetDeviceInvalidValue(zd.dvRef)
                                    Else
                                        Dim CurrentStateByte As Byte = Convert.ToByte(currentState)
                                        Dim buttonIndicators As UInt16
                                        Try
                                            ' Button n maps to bit n-1. For Scene_Button 3 the
                                            ' mask is 2^2 = 4, so &H01 becomes &H05 on, and &H05
                                            ' becomes &H01 off. A button too large for UInt16
                                            ' gives a zero mask. A mask of 256 or more makes the
                                            ' ToByte after Or throw into the outer handler.
                                            buttonIndicators = Convert.ToUInt16(Math.Pow(2, zd.ZWData.Scene_Button - 1))
                                        Catch ex As Exception
                                            buttonIndicators = 0
                                        End Try

                                        If ZA_subtype = ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_LED_On Then
                                            CurrentStateByte = Convert.ToByte(CurrentStateByte Or buttonIndicators)
                                        Else
                                            CurrentStateByte = Convert.ToByte(CurrentStateByte And Not buttonIndicators)
                                        End If

                                        Dim Result As Boolean = zd.API.App.INDICATOR_INDICATOR_SET_Queued(zd.ZWRoot.NodeID, CurrentStateByte, False)

                                        If Result Then
                                            If ZA_subtype = ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_LED_On Then
                                                Util.UpdateValueMarkChange(zd, 255, "Indicator On", "", "", False)
                                            Else
                                                Util.UpdateValueMarkChange(zd, 0, "Indicator Off", "", "", False)
                                            End If
                                        Else
                                            Util.SetDeviceInvalidValue(zd.dvRef)
                                        End If

                                    End If

                                ElseIf (clsZwave.IsCooperSceneController(zd)) Then

                                    ' A failed read here is only logged as an event action line;
                                    ' no device is marked invalid.
                                    Dim currentState As Integer = zd.API.App.INDICATOR_INDICATOR_GET_queued(zd.Node_ID, ZW_ConstantsEnums.eWaitOrNot.Wait, False)

                                    If (currentState < 0) Then
                                        Util.LogEventAct(zd, Util.EventName(evRef), "Could not complete an Indicator Action because the current state of the indicator could not be determined.", "#000080", "#D58000")
                                    Else
                                        Dim CurrentStateByte As Byte = Convert.ToByte(currentState)
                                        If ZA_subtype = ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_LED_On Then
                                            ' On sets the low five bits and Off clears them,
                                            ' keeping the top three. For example, a state of &H23
                                            ' becomes &H3F on and &H20 off.
                                            CurrentStateByte = Convert.ToByte(CurrentStateByte Or &H1F)
                                        Else
                                            CurrentStateByte = Convert.ToByte(CurrentStateByte And &HE0)
                                        End If

                                        Dim Result As Boolean = zd.API.App.INDICATOR_INDICATOR_SET_Queued(zd.Node_ID, CurrentStateByte, False)

                                        Dim devs() As clsZWaveDevice = Nothing
                                        Try
                                            ' The result is shown on each associated device whose
                                            ' command class is SCENE_CONTROLLER_CONF. Each one is
                                            ' marked on, off or invalid from the single set
                                            ' result. If no associated devices are found, nothing
                                            ' is marked.
                                            devs = ZWave_Utils.Find_Associated_Devices_Device(zd.Node_ID, zd)
                                        Catch ex As Exception
                                            devs = Nothing
                                        End Try

                                        If (devs IsNot Nothing) AndAlso (devs.Length > 0) Then
                                            For Each ch As clsZWaveDevice In devs
                                                If (ch IsNot Nothing) AndAlso (ch.ZWData IsNot Nothing) AndAlso (ch.ZWData.CommandClass = Zensys.ZWave.CommandClasses.Types.SCENE_CONTROLLER_CONF) Then
                                                    If (Result) Then
                                                        If ZA_subtype = ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_LED_On Then
                                                            Util.UpdateValueMarkChange(ch, 255, "Indicator On", "", "", False)
                                                        Else
                                                            Util.UpdateValueMarkChange(ch, 0, "Indicator Off", "", "", False)
                                                        End If
                                                    Else
                                                        Util.SetDeviceInvalidValue(ch.dvRef)
                                                    End If
                                                End If
                                            Next
                                        End If

                                    End If
                                Else
                                    Dim setValue As Byte
                                    ' should be setting an LED - which one?
                                    If ZA_subtype = ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_LED_On Then
                                        Try
                                            ' A ZA_Level outside 0 to 255 throws and becomes 99,
                                            ' and 0 also becomes 99. LED On therefore never sends
                                            ' 0, while LED Off always sends 0.
                                            setValue = Convert.ToByte(ZA_Level)
                                        Catch ex As Exception
                                            setValue = 99
                                        End Try
                                        If setValue <= 0 Then setValue = 99
                                    Else
                                        ' turning LED off
                                        setValue = 0
                                    End If

                                    Dim Result As Boolean = zd.API.App.INDICATOR_INDICATOR_SET_Queued(zd.Node_ID, setValue, False)

                                    If Result Then
                                        If setValue = 0 Then
                                            Util.UpdateValueMarkChange(zd, 0, "Indicator Off", "", "", False)
                                        Else
                                            ' A dimmable device is marked with the level and a
                                            ' percent label, for example "Indicator 40%". Any
                                            ' other device is marked 255 "Indicator On".
                                            If (zd.HSDV() IsNot Nothing) AndAlso (zd.HSDV.Can_Dim(Nothing)) Then
                                                Util.UpdateValueMarkChange(zd, setValue, "Indicator " & setValue.ToString & "%", "", "", False)
                                            Else
                                                Util.UpdateValueMarkChange(zd, 255, "Indicator On", "", "", False)
                                            End If
                                        End If
                                    Else
                                        Util.SetDeviceInvalidValue(zd.dvRef)
                                    End If

                                End If
                            End If
                        Else
                            'LED numbered as specified

                            If (_network.NodeSupportsClass(zd, Zensys.ZWave.CommandClasses.Types.Indicator) = True) Then

                                ' The numbered path repeats the three device kinds but marks no
                                ' devices afterwards. For a scene controller button the mask still
                                ' comes from Scene_Button.
                                If (clsZwave.IsSceneControllerButton(zd) = True) Then
                                    Dim currentState As Integer = zd.API.App.INDICATOR_INDICATOR_GET_queued(zd.ZWRoot.NodeID, ZW_ConstantsEnums.eWaitOrNot.Wait, False)

                                    If (currentState >= 0) Then
                                        Dim CurrentStateByte As Byte = Convert.ToByte(currentState)
                                        Dim buttonIndicators As UInt16
                                        Try
                                            ' Convert.ToByte here means button 9 or above (mask
                                            ' 256 or more) throws and leaves a zero mask, so the
                                            ' state is sent unchanged.
                                            buttonIndicators = Convert.ToByte(Math.Pow(2, zd.ZWData.Scene_Button - 1))
                                        Catch ex As Exception
                                            buttonIndicators = 0
                                        End Try

                                        If ZA_subtype = ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_LED_On Then
                                            CurrentStateByte = Convert.ToByte(CurrentStateByte Or buttonIndicators)
                                        Else
                                            CurrentStateByte = Convert.ToByte(CurrentStateByte And Not buttonIndicators)
                                        End If

                                        Dim Result As Boolean = zd.API.App.INDICATOR_INDICATOR_SET_Queued(zd.Node_ID, CurrentStateByte, False)
                                    End If
                                ElseIf (clsZwave.IsCooperSceneController(zd)) Then

                                    Dim currentState As Integer = zd.API.App.INDICATOR_INDICATOR_GET_queued(zd.Node_ID, ZW_ConstantsEnums.eWaitOrNot.Wait, False)

                                    If (currentState < 0) Then
                                        Util.LogEventAct(zd, Util.EventName(evRef), "Could not complete an Indicator Action because the current state of the indicator could not be determined.", "#000080", "#D58000")
                                    Else
                                        Dim CurrentStateByte As Byte = Convert.ToByte(currentState)
                                        Dim buttonIndicators As UInt16
                                        Try
                                            ' Here ZA_int chooses the bit. LED 2 gives mask 2, so
                                            ' &H01 becomes &H03 on and &H03 becomes &H01 off. LED
                                            ' 9 or above overflows the Byte conversion and leaves
                                            ' a zero mask.
                                            buttonIndicators = Convert.ToByte(Math.Pow(2, ZA_int - 1))
                                        Catch ex As Exception
                                            buttonIndicators = 0
                                        End Try

                                        If ZA_subtype = ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_LED_On Then
                                            CurrentStateByte = Convert.ToByte(CurrentStateByte Or buttonIndicators)
                                        Else
                                            CurrentStateByte = Convert.ToByte(CurrentStateByte And Not buttonIndicators)
                                        End If

                                        Dim Result As Boolean = zd.API.App.INDICATOR_INDICATOR_SET_Queued(zd.Node_ID, CurrentStateByte, False)

                                        Dim devs() As clsZWaveDevice = Nothing
                                        Try
                                            devs = ZWave_Utils.Find_Associated_Devices_Device(zd.Node_ID, zd)
                                        Catch ex As Exception
                                            devs = Nothing
                                        End Try

                                    End If
                                Else
                                    Dim setValue As Byte
                                    ' should be setting an LED - which one?
                                    If ZA_subtype = ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_LED_On Then
                                        Try
                                            ' Same level rule as the unnumbered path: out-of-range
                                            ' or zero levels become 99. ZA_int's number does not
                                            ' choose anything for this kind of device.
                                            setValue = Convert.ToByte(ZA_Level)
                                        Catch ex As Exception
                                            setValue = 99
                                        End Try
                                        If setValue <= 0 Then setValue = 99
                                    Else
                                        ' turning LED off
                                        setValue = 0
                                    End If

                                    Dim Result As Boolean = zd.API.App.INDICATOR_INDICATOR_SET_Queued(zd.Node_ID, setValue, False)

                                End If
                            End If

                        End If
                    End If


                ' Unrecognised action types do nothing, and the method returns True.
                Case Else
                    ' do nothing, unknown event action

            End Select

            Return True

        Catch ex As Exception
            ' The log line includes the device name when a device was found, plus Util.Erl(). The
            ' action then counts as failed.
            If (zd IsNot Nothing) Then
                LogError("Exception in Z-Wave Event Action for event " & evName & ", action=" & ZA_subtype.ToString & " for device " & Util.DeviceName(zd) & " (" & Util.Erl().ToString & "): " & ex.Message)
            Else
                LogError("Exception in Z-Wave Event Action for event " & evName & ", action=" & ZA_subtype.ToString & " (" & Util.Erl().ToString & "): " & ex.Message)
            End If
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Only evRef is set here. Every other field keeps its initializer or type default until
    ''' assigned, so ZA_subtype stays -1 and the locations stay empty strings until assigned.
    ''' </summary>
    Public Sub New(ByVal event_ref As Integer)
        evRef = event_ref
    End Sub

End Class

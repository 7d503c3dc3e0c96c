' Builds the HTML edit controls for two Z-Wave event actions (sending a Simple AV command and
' setting a configuration parameter) and implements the HomeSeer callbacks that decide whether a
' stored action is complete and whether it references a device. Both Act_ builders share one
' pattern: they append a chooser from SimpleAVList or ConfigParamList, stop early while no valid
' device is selected, then add jQuery drop lists and text boxes whose IDs end in sUnique.
' ActionConfigured and ActionReferencesDevice each deserialize ActInfo.DataIn into an EvACT_ZWAVE
' record and read its fields. ActionConfigured also resolves the network by raw home ID and the
' device by reference through Globals.DM before applying per-subtype rules.
Imports System
Imports System.Web
Imports Scheduler
Imports Scheduler.clsJQuery

Partial Public Class HSPI
    Implements HomeSeerAPI.IPlugInAPI

#Region "Action Support Functions"
    ''' <summary>
    ''' Returns an HTML fragment, or a plain error or exception message in place of markup. Because
    ''' zd is ByRef, a caller's device that does not match EVA.ZA_ref is replaced by the looked-up
    ''' device, and the caller sees that replacement.
    ''' </summary>
    Friend Function Act_SimpleAVCommand(ByRef zd As clsZWaveDevice, ByRef zNet As clsZWNetwork_V3dot0, ByRef EVA As EvACT_ZWAVE, ByVal sUnique As String) As String

        Dim bSuccess As Boolean = True
        Dim AddButton As clsJQuery.jqButton = Nothing
        Dim sb As New System.Text.StringBuilder

        Try

            If sb Is Nothing Then
                Act_SimpleAVCommand = "Error, string object is Nothing for Simple AV Command Action"
                Exit Function
            End If
            If zNet Is Nothing Then
                Act_SimpleAVCommand = "Error, Network has not been selected."
                Exit Function
            End If
            If EVA Is Nothing Then
                Act_SimpleAVCommand = "Error, Action object is Nothing"
                Exit Function
            End If

            ' The command labels come from ZWave_Utils.SimpleAVCommands, so without a loaded table
            ' no command list can be built.
            If ZWave_Utils.SimpleAVCommands Is Nothing OrElse ZWave_Utils.SimpleAVCommands.Count < 1 Then
                Act_SimpleAVCommand = "Error, the Simple AV Commands failed to get loaded from the resource."
                Exit Function
            End If

            ' The chooser from SimpleAVList is appended first, so the returns that follow still
            ' give the user a way to pick a device.
            sb.Append(SimpleAVList(sUnique, zNet, EVA))
            ' A ZA_ref below 1 means no device has been chosen yet, so only the chooser is
            ' returned.
            If (EVA.ZA_ref < 1) Then
                Act_SimpleAVCommand = sb.ToString
                Exit Function
            End If
            If (Not Globals.DM.Device_Exists(EVA.ZA_ref)) Then
                Act_SimpleAVCommand = sb.ToString
                Exit Function
            End If

            ' A passed device for a different reference is discarded so the controls always
            ' describe EVA.ZA_ref.
            If (zd IsNot Nothing) Then
                If (Not (zd.dvRef = EVA.ZA_ref)) Then zd = Nothing
            End If
            If (zd Is Nothing) Then zd = Globals.DM.Device_Get(EVA.ZA_ref)
            If (zd Is Nothing) Then
                sb.Append("(Device " & EVA.ZA_ref.ToString & " not found.)")
                sb.Append("<br>" & vbCrLf)
                Act_SimpleAVCommand = sb.ToString
                Exit Function
            End If

            ' Only a device whose ZWData command class is Simple AV Control gets a command list.
            If (zd.ZWData.CommandClass <> Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SIMPLE_AV_CONTROL) Then
                sb.Append("(Device " & EVA.ZA_ref.ToString & " is not a Simple AV device.)")
                sb.Append("<br>" & vbCrLf)
                Act_SimpleAVCommand = sb.ToString
                Exit Function
            End If

            ' Support_UShort holds the command numbers the device reported; without them there is
            ' nothing to list, so a rescan hint is shown instead.
            If (zd.ZWData.Support_UShort Is Nothing OrElse zd.ZWData.Support_UShort.Length < 1) Then
                sb.Append("Device " & Util.DeviceName(EVA.ZA_ref) & " does not have information on its supported AV Commands. Rescanning the device may fix this issue.")
                sb.Append("<br>" & vbCrLf)
                Act_SimpleAVCommand = sb.ToString
                Exit Function
            End If

            sb.Append("Command:")
            Dim DL As clsJQuery.jqDropList = Nothing
            Dim bMatchFound As Boolean = False
            Dim itmSimpleAVCommand As clsSimpleAVCommandRec = Nothing
            Dim bItemSelected As Boolean

            ' The sUnique suffix keeps control IDs distinct when several actions are edited on one
            ' page; "-1" marks the unselected placeholder.
            DL = New clsJQuery.jqDropList("SimpleAVCommand" & sUnique, "Events", True)
            With DL
                .AddItem("(Select)", "-1", True)

                ' A reported command is listed only if SimpleAVCommandSupported accepts it and the
                ' table lookup succeeds; a lookup that throws is treated as not found. Each item's
                ' value is CommandNo, and it is preselected when the reported number equals
                ' EVA.ZA_int, e.g. a stored ZA_int of 5 preselects the entry for command 5.
                For Each cmdSimpleAV As UShort In zd.ZWData.Support_UShort
                    If zd.ZWData.SimpleAVCommandSupported(cmdSimpleAV) = True Then
                        ' Yes, we can add this item
                        Try
                            itmSimpleAVCommand = ZWave_Utils.SimpleAVCommands.Item(cmdSimpleAV)
                        Catch ue As Exception
                            itmSimpleAVCommand = Nothing
                        End Try
                        If itmSimpleAVCommand IsNot Nothing Then
                            bItemSelected = False
                            If (cmdSimpleAV = EVA.ZA_int) Then bItemSelected = True
                            .AddItem(itmSimpleAVCommand.Label & " (" & itmSimpleAVCommand.CommandNo.ToString & ")", itmSimpleAVCommand.CommandNo.ToString, bItemSelected)
                        End If
                    End If
                Next cmdSimpleAV


            End With
            sb.Append(DL.Build)

            sb.Append(Web_UI_Util.AddNBSP(2))

            sb.Append("Command&nbsp;Key:")
            DL = New clsJQuery.jqDropList("SimpleAVKey" & sUnique, "Events", True)
            ' Enumerates every ZW_SIMPLE_AV_CONTROL_Key value as a Byte; only the four members
            ' named in the Select get an entry, and any other value is skipped. Selection compares
            ' against EVA.ZA_Level.
            For Each KeyAction As Byte In System.Enum.GetValues(GetType(ZW_ConstantsEnums.ZW_SIMPLE_AV_CONTROL_Key))
                bItemSelected = False
                If (EVA.ZA_Level = KeyAction) Then bItemSelected = True
                Select Case KeyAction
                    Case ZW_ConstantsEnums.ZW_SIMPLE_AV_CONTROL_Key.ZW_SIMPLE_AV_CONTROL_DOWN_OP
                        DL.AddItem("Key Down", KeyAction.ToString, True)
                    Case ZW_ConstantsEnums.ZW_SIMPLE_AV_CONTROL_Key.ZW_SIMPLE_AV_CONTROL_UP_OP
                        DL.AddItem("Key Up", KeyAction.ToString, bItemSelected)
                    Case ZW_ConstantsEnums.ZW_SIMPLE_AV_CONTROL_Key.ZW_SIMPLE_AV_CONTROL_KEEP_ALIVE_OP
                        DL.AddItem("Key Keep-Alive (Stay Down)", KeyAction.ToString, bItemSelected)
                    Case ZW_ConstantsEnums.ZW_SIMPLE_AV_CONTROL_Key.ZW_SIMPLE_AV_CONTROL_BUTTON_DOWN_QUICK_INFRA_RED
                        DL.AddItem("Key Toggle (Down-Up)", KeyAction.ToString, bItemSelected)
                End Select

            Next

            sb.Append(DL.Build)



            ' Reached only when the device passed every check, so the result holds the chooser
            ' plus both drop lists.
            Act_SimpleAVCommand = sb.ToString

        Catch ex As Exception
            ' Any exception while building yields message text rather than partial markup.
            Act_SimpleAVCommand = "Exception generating Simple AV Command action: " & ex.Message
        End Try

    End Function
    ''' <summary>
    ''' Same early-exit structure as Act_SimpleAVCommand, but it builds a parameter number list, a
    ''' decimal value box and a size list. It does not check the device's command class.
    ''' </summary>
    Friend Function Act_ConfigurationSetting(ByRef zd As clsZWaveDevice, ByRef zNet As clsZWNetwork_V3dot0, ByRef EVA As EvACT_ZWAVE, ByVal sUnique As String) As String

        Dim bSuccess As Boolean = True
        Dim AddButton As clsJQuery.jqButton = Nothing
        Dim sb As New System.Text.StringBuilder

        Try

            If sb Is Nothing Then
                Act_ConfigurationSetting = "Error, string object is Nothing for Config Param Setting Action"
                Exit Function
            End If
            If zNet Is Nothing Then
                Act_ConfigurationSetting = "Error, Network has not been selected."
                Exit Function
            End If
            If EVA Is Nothing Then
                Act_ConfigurationSetting = "Error, Action object is Nothing"
                Exit Function
            End If

            ' The chooser is appended before any device checks, so even an unselected action shows
            ' it.
            sb.Append(ConfigParamList(sUnique, zNet, EVA))

            If (EVA.ZA_ref < 1) Then
                Act_ConfigurationSetting = sb.ToString
                Exit Function
            End If
            If (Not Globals.DM.Device_Exists(EVA.ZA_ref)) Then
                Act_ConfigurationSetting = sb.ToString
                Exit Function
            End If

            ' Discards a caller's device that belongs to another reference; the ByRef parameter
            ' then receives the lookup result.
            If (zd IsNot Nothing) Then
                If (Not (zd.dvRef = EVA.ZA_ref)) Then zd = Nothing
            End If
            If (zd Is Nothing) Then zd = Globals.DM.Device_Get(EVA.ZA_ref)
            If (zd Is Nothing) Then
                sb.Append("(Device " & EVA.ZA_ref.ToString & " not found.)")
                sb.Append("<br>" & vbCrLf)
                Act_ConfigurationSetting = sb.ToString
                Exit Function
            End If


            sb.Append("<br>" & vbCrLf & vbCrLf)
            sb.Append("<b>" & vbCrLf & "Set Configuration Parameter" & vbCrLf & "</b>" & vbCrLf)


            Dim DL As clsJQuery.jqDropList

            Dim sToolTip As System.Text.StringBuilder = New System.Text.StringBuilder
            ' The tooltip text is read from the resource manager under two keys and joined with a
            ' line break.
            sToolTip.Append(Globals.RM.GS("parameters1"))

            sToolTip.Append(vbCrLf & Globals.RM.GS("parameters2"))

            Dim tt As New clsJQuery.jqToolTip(sToolTip.ToString)
            sb.Append(tt.build)


            sb.Append("<br>" & vbCrLf & vbCrLf)


            sb.Append("Parameter&nbsp;Number:")
            Dim bParmSelected As Boolean, bMatchFound As Boolean = False, intParm As Integer

            DL = New clsJQuery.jqDropList("ConfigSetParm" & sUnique, "Events", True)
            DL.AddItem("(Select)", "-1", True)
            ' Offers 256 entries, 0 through 255, the range of a single-byte parameter number. The
            ' entry equal to ZA_Config_Parm is preselected; a stored value outside that range
            ' leaves only "(Select)" selected.
            For intParm = 0 To 255
                bParmSelected = False
                If (intParm = EVA.ZA_Config_Parm) Then
                    bParmSelected = True
                    bMatchFound = True
                End If
                DL.AddItem(intParm.ToString, intParm.ToString, bParmSelected)
            Next intParm
            sb.Append(DL.Build)
            sb.Append(Web_UI_Util.AddNBSP(2))

            sb.Append("Value&nbsp;(Decimal):")
            Dim TB As clsJQuery.jqTextBox = Nothing
            ' The box is prefilled only when ZA_Config_Value_Set is True, so an unset value
            ' appears empty rather than as 0.
            If EVA.ZA_Config_Value_Set = True Then
                TB = New clsJQuery.jqTextBox("ConfigSetVal" & sUnique, "text", EVA.ZA_Config_Value.ToString, "Events", 4, True)
            Else
                TB = New clsJQuery.jqTextBox("ConfigSetVal" & sUnique, "text", "", "Events", 4, True)
            End If

            With TB
                ' Values are signed, e.g. a one-byte setting of 255 must be entered as -1 and 128
                ' as -128.
                .toolTip = "Values entered as a decimal value MUST be properly signed." & vbCrLf & _
                "For example, a single byte value is in the range of -128 to 127, not 0 to 255." & vbCrLf & _
                "A two-byte value is in the range -32768 to 32767."
            End With
            sb.Append(TB.Build)

            Dim DLSize As clsJQuery.jqDropList

            DLSize = New clsJQuery.jqDropList("ConfigSetSize" & sUnique, "Events", True)
            With DLSize
                ' "(Select Size)" carries an empty value and is selected while no size has been
                ' stored; the 1, 2 and 4 byte entries are selected on an exact match.
                .AddItem("(Select Size)", "", CBool(Util.IIf(Not EVA.ZA_Config_Size_Set, True, False)))
                .AddItem("1 Byte", "1", CBool(Util.IIf(EVA.ZA_Config_Size = 1, True, False)))
                .AddItem("2 Bytes", "2", CBool(Util.IIf(EVA.ZA_Config_Size = 2, True, False)))
                .AddItem("4 Bytes", "4", CBool(Util.IIf(EVA.ZA_Config_Size = 4, True, False)))
                ' Any size other than 1, 2 or 4 is rewritten to 0 in EVA itself, so a stored size
                ' of 3 with ZA_Config_Size_Set True ends up selecting "Auto". The Auto entry is
                ' selected only when a size is set and equals 0.
                If (EVA.ZA_Config_Size = 1 Or EVA.ZA_Config_Size = 2 Or EVA.ZA_Config_Size = 4) Then
                Else
                    EVA.ZA_Config_Size = 0
                End If

                .AddItem("Auto (Minimum Needed)", "0", CBool(Util.IIf(EVA.ZA_Config_Size_Set = True And EVA.ZA_Config_Size = 0, True, False)))
            End With

            sb.Append(Web_UI_Util.AddNBSP(2))

            sb.Append("Value&nbsp;Size:")
            sb.Append(DLSize.Build & vbCrLf)

            Act_ConfigurationSetting = sb.ToString

        Catch ex As Exception
            Act_ConfigurationSetting = "Exception generating configuration set action: " & ex.Message
        End Try

    End Function

#End Region

#Region "HSPI_Base Overrides - Action Related"

    ''' <summary>
    ''' Returns True only when the stored action deserializes, its network resolves and its
    ''' subtype's required fields pass. The checks start from bOK = True and mostly only clear it.
    ''' </summary>
    Public Function ActionConfigured(ByVal ActInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As Boolean Implements HomeSeerAPI.IPlugInAPI.ActionConfigured
        ' Return True if the action has been configured, false if not.

        Dim zd As clsZWaveDevice = Nothing
        Dim zNet As clsZWNetwork_V3dot0 = Nothing
        Dim EVA As EvACT_ZWAVE = Nothing
        Dim bOK As Boolean = True
        Dim bZDValid As Boolean = False
        Dim bFreeAct As Boolean = False

        ' See if this action can be completed with the current parameters.
        '   This is very important. If I don't, the actions paste will cause a "broken" action when 'completed'
        ' is true but if there are no parameters, it breaks.
        If (ActInfo.DataIn IsNot Nothing AndAlso ActInfo.DataIn.Length > 10) Then
            ' A DataIn of 10 bytes or fewer counts as empty. A deserialization that reports
            ' failure returns False, and one that throws leaves EVA Nothing, which also returns
            ' False.
            Try
                EVA = New EvACT_ZWAVE(-1)
                If (Not Util.DeSerializeObject(ActInfo.DataIn, EVA, "[ActionC]", False)) Then
                    Return False
                End If
            Catch ex As Exception
                EVA = Nothing  ' early initialization, so safe...
            End Try
        Else
            Return False
        End If

        If EVA Is Nothing Then Return False
        ' The subtype is copied into SubTANumber before any validation so it is set even when the
        ' action proves incomplete.
        ActInfo.SubTANumber = EVA.ZA_subtype

        ' The network is looked up by a raw home ID that must be exactly 4 bytes long; a wrong
        ' length, a throwing lookup or no match all mean not configured.
        If (EVA.ZA_HomeIDRaw IsNot Nothing AndAlso EVA.ZA_HomeIDRaw.Length = 4) Then
            zNet = Nothing
            Try
                zNet = Globals.DM.Network_Get(EVA.ZA_HomeIDRaw)
            Catch uex As Exception
                zNet = Nothing
            End Try
            If (zNet Is Nothing) Then
                Return False
            End If
        Else
            Return False
        End If

        ' The device is looked up only for a positive reference and failure is not fatal here;
        ' bZDValid records the result for the subtypes that need a device.
        If (EVA.ZA_ref > 0) Then
            zd = Nothing
            Try
                zd = Globals.DM.Device_Get(EVA.ZA_ref)
            Catch uex As Exception
                zd = Nothing
            End Try
            If (zd IsNot Nothing) Then bZDValid = True
        End If

        ' Null locations become empty strings so the Trim calls in the location checks below
        ' cannot throw on Nothing.
        If EVA.Location1 Is Nothing Then EVA.Location1 = ""
        If EVA.Location2 Is Nothing Then EVA.Location2 = ""
        ' A subtype that is not a member of ZWave_EventAction_Type is never configured.
        If ([Enum].IsDefined(GetType(ZW_ConstantsEnums.ZWave_EventAction_Type), EVA.ZA_subtype)) Then
            'This condition will be satisfied if the SubType is a member of ZWave_EventAction_Type
            Select Case EVA.ZA_subtype
                ' Needs a command number of at least 1, a found device that supports that command
                ' (a throwing check counts as unsupported), and one of the four key operations
                ' offered in the key drop list.
                Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Send_Infrared
                    If (EVA.ZA_int < 1) Then bOK = False
                    If (bZDValid = True AndAlso zd IsNot Nothing) Then
                        Try
                            If (zd.ZWData.SimpleAVCommandSupported(EVA.ZA_int) = False) Then bOK = False
                        Catch uex As Exception
                            bOK = False
                        End Try
                    Else
                        bOK = False
                    End If
                    Select Case EVA.ZA_Level
                        Case _
                           ZW_ConstantsEnums.ZW_SIMPLE_AV_CONTROL_Key.ZW_SIMPLE_AV_CONTROL_DOWN_OP, _
                           ZW_ConstantsEnums.ZW_SIMPLE_AV_CONTROL_Key.ZW_SIMPLE_AV_CONTROL_UP_OP, _
                           ZW_ConstantsEnums.ZW_SIMPLE_AV_CONTROL_Key.ZW_SIMPLE_AV_CONTROL_KEEP_ALIVE_OP, _
                           ZW_ConstantsEnums.ZW_SIMPLE_AV_CONTROL_Key.ZW_SIMPLE_AV_CONTROL_BUTTON_DOWN_QUICK_INFRA_RED
                        Case Else
                            bOK = False
                    End Select
                ' Needs a parameter number of at least 1, both the size and value flags set, and a
                ' found device.
                Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Set_Configuration
                    If (EVA.ZA_Config_Parm < 1) Then bOK = False
                    If (Not EVA.ZA_Config_Size_Set) Then bOK = False
                    If (Not EVA.ZA_Config_Value_Set) Then bOK = False
                    If (Not bZDValid) Then bOK = False
                ' Needs a slot number of at least 1, a user code of at least 4 characters and a
                ' found device.
                Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Set_User_Code
                    If (EVA.ZA_int < 1) Then bOK = False
                    If (EVA.ZA_UserCode Is Nothing) Then
                        bOK = False
                    ElseIf (EVA.ZA_UserCode.Length < 4) Then
                        bOK = False
                    End If
                    If (Not bZDValid) Then bOK = False
                Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Remove_User_Code
                    If (EVA.ZA_int < 1) Then bOK = False
                    If (Not bZDValid) Then bOK = False
                Case _
                   ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_All_On, _
                   ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_All_Off
                    ' All On and All Off need both locations to be non-blank after trimming.
                    If (String.IsNullOrEmpty(EVA.Location1.Trim)) Then bOK = False
                    If (String.IsNullOrEmpty(EVA.Location2.Trim)) Then bOK = False
                ' Needs a found device; when the scene-controller check on zd passes, ZA_int must
                ' also be 0 or more.
                Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_LED_Off
                    If (Not bZDValid) Then bOK = False
                    If (clsZwave.IsCooperSceneController(zd) = True) Then
                        If (EVA.ZA_int < 0) Then bOK = False
                    End If
                ' Applies the same rules as LED Off.
                Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_LED_On
                    If (Not bZDValid) Then bOK = False
                    If (clsZwave.IsCooperSceneController(zd) = True) Then
                        If (EVA.ZA_int < 0) Then bOK = False
                    End If
                Case _
                ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Panic_Mode_On, _
                ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Panic_Mode_Off
                    ' Panic actions need both locations plus the network's bCooperPanic flag set
                    ' to True.
                    If (String.IsNullOrEmpty(EVA.Location1.Trim)) Then bOK = False
                    If (String.IsNullOrEmpty(EVA.Location2.Trim)) Then bOK = False
                    If (zNet.bCooperPanic = False) Then bOK = False
                Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_PollNode
                    If (Not bZDValid) Then bOK = False
                Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Resume_Polling
                    ' Resuming polling needs no fields and always counts as configured.
                    bOK = True
                Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Suspend_Polling
                    ' Suspending polling depends only on mvarSuspendPollClearSet, assigned
                    ' directly rather than cleared.
                    If (Not EVA.mvarSuspendPollClearSet) Then
                        bOK = False
                    Else
                        bOK = True
                    End If
                Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Protection
                    If (String.IsNullOrEmpty(EVA.Location1.Trim)) Then bOK = False
                    If (String.IsNullOrEmpty(EVA.Location2.Trim)) Then bOK = False
                    ' The protection value must lie from 1 to 3 inclusive, so 0 or 4 fails.
                    If (EVA.ZA_int < 1 Or EVA.ZA_int > 3) Then bOK = False
                Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Reset_Meter
                    If (Not bZDValid) Then bOK = False
                Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Set_Meter_Rate
                    If (Not bZDValid) Then bOK = False
                    ' A meter rate of 0 counts as unset.
                    If (EVA.ZA_Meter_Rate = 0) Then bOK = False
                Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Scene_On, ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Scene_Off
                    ' The scene ID must lie from 1 to 255. If the network's colMD collection is
                    ' still Nothing, SceneList is called with its output discarded, and colMD is
                    ' checked again before use.
                    If (EVA.ZA_int < 1 Or EVA.ZA_int > 255) Then bOK = False
                    Dim scn As MEEAScenes = Nothing
                    If (bOK = True AndAlso zNet.colMD Is Nothing) Then SceneList("Garbage", zNet, EVA)
                    If (EVA.ZA_string Is Nothing) Then EVA.ZA_string = ""
                    If (zNet.colMD Is Nothing) Then
                        bOK = False
                    Else
                        If (bOK = True) Then
                            Dim SceneFound As Boolean = False

                            Dim i As Integer
                            ' Linear scan by SceneID; on a match, scn keeps the matching entry.
                            ' For ZA_int 7, an entry with SceneID 7 must exist, and ZA_string must
                            ' be non-blank and accepted by zNet.Scene_Exists.
                            For i = 0 To zNet.colMD.Count - 1
                                scn = zNet.colMD.GetByIndex(i)
                                If scn Is Nothing Then Continue For
                                If scn.SceneID = EVA.ZA_int Then
                                    SceneFound = True
                                    Exit For
                                End If
                            Next

                            If SceneFound = False Then
                                bOK = False
                            Else
                                If (scn IsNot Nothing) Then
                                    If (String.IsNullOrEmpty(EVA.ZA_string.Trim)) Then bOK = False
                                    If bOK = True Then
                                        If Not zNet.Scene_Exists(EVA.ZA_string) Then bOK = False
                                    End If
                                End If

                            End If
                        End If
                    End If

                Case 13

            End Select
        Else
            bOK = False
        End If

        ' Every Case path reaches this line with bOK holding the combined result of its checks.
        ActionConfigured = bOK
    End Function

    ''' <summary>
    ''' Uses the same DataIn length and deserialization guard as ActionConfigured, with its own tag.
    ''' True only when the stored ZA_ref equals dvRef; no other field of the action is compared.
    ''' </summary>
    Public Function ActionReferencesDevice(ByVal ActInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo, ByVal dvRef As Integer) As Boolean Implements HomeSeerAPI.IPlugInAPI.ActionReferencesDevice
        ' Return true if the action references the passed device.

        Dim EVA As EvACT_ZWAVE = Nothing

        If (ActInfo.DataIn IsNot Nothing AndAlso ActInfo.DataIn.Length > 10) Then
            Try
                EVA = New EvACT_ZWAVE(-1)
                If (Not Util.DeSerializeObject(ActInfo.DataIn, EVA, "[ActionRD]", False)) Then
                    Return False
                End If
            Catch ex As Exception
                EVA = Nothing  ' early initialization, so safe...
            End Try
        Else
            Return False
        End If
        If EVA Is Nothing Then Return False
        ' The subtype is copied into SubTANumber before the reference is compared.
        ActInfo.SubTANumber = EVA.ZA_subtype

        If (EVA.ZA_ref = dvRef) Then
            Return True
        End If

        Return False

    End Function


#End Region


End Class

' Turns incoming Notification and Basic command-class frames into value updates on Z-Wave devices
' inside the shared clsZwave class. The notification path checks the frame length and parses it
' through Handle_Notification_Report. It hands short version-1 frames to a V1 handler and may
' redirect to the associated device whose type matches the report. It then writes the event value
' and display text, and mirrors access-control lock events onto a door-lock device. The Basic path
' takes a level from the frame and branches on whether the device root supports Wake Up, Scene
' Controller Configuration, or neither. Both functions return False for rejected input and True
' otherwise, including after a caught exception.
Imports System.Net
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports System.Web.Script.Serialization
Imports Scheduler
Imports Zensys
Imports Zensys.ZWave
Imports Zensys.ZWave.Xml.Application
Imports ZWaveLib
Imports ZWaveLib.CommandClasses
Partial Friend Class clsZwave

#Region "New Level 'REAL' SETTER  ==========================================================="

#Region "Set_New_Level_Real_CC_NOTIFICATION"

    ''' <summary>
    ''' Returns False when the frame is missing, short or unparsable, when no matching associated
    ''' device exists, or when the event string comes back empty; otherwise it returns True. dvChild
    ''' and SLD.zd may be replaced by the associated device, and because dvChild is ByRef the caller
    ''' sees that change.
    ''' </summary>
    Private Function Set_New_Level_Real_CC_NOTIFICATION(ByRef SLD As SetLevelData, ByRef dvChild As clsZWaveDevice, ByRef dvParent As clsZWaveDevice) As Boolean
        Try

            ' A null child is rejected before anything else, since the invalid-value finishing
            ' block dereferences dvChild.dvRef.
            If dvChild Is Nothing Then Return False
            Dim Alert As Boolean = False
            Dim Notification As Byte
            Dim [Event] As Byte
            Dim Status As Byte
            Dim Manufacturer As Byte
            Dim [Type] As Byte
            Dim iEvent As Byte
            Dim EventData() As Byte = Nothing
            Dim notificationeventstring As String
            Dim notificationnumber As Byte
            Dim notificationstring As String
            Dim sa As List(Of String)
            Dim _State As String = ""
            Dim dvAssociated As clsZWaveDevice
            Dim DevInfo As clsDevicesInfo

            ' A missing frame or one under 4 bytes skips parsing and goes to the finishing block,
            ' which marks the child invalid and returns False.
            If SLD.Frame Is Nothing Then
                Alert = True
            Else
                If SLD.Frame.Length < 4 Then
                    Alert = True
                End If
            End If

            If Alert Then
                GoTo Set_New_Level_Real_CC_NOTIFICATION_FINISHING
            End If

            Dim Parse_It As Boolean


            ' The parent's node ID is preferred when a parent is given. This number is used for
            ' parsing, for the log messages and for the door-lock mirroring at the end.
            If Not dvParent Is Nothing Then
                notificationnumber = dvParent.Node_ID
            Else
                notificationnumber = dvChild.Node_ID
            End If

            ' Handle_Notification_Report fills every ByRef output from the frame. A parse failure
            ' is treated like a short frame.
            If Not Handle_Notification_Report(SLD.Frame, notificationnumber, [Event], Notification, Status, [Type], iEvent, EventData, Manufacturer, Parse_It) Then
                Alert = True
                GoTo Set_New_Level_Real_CC_NOTIFICATION_Finishing
            End If

            ' When the parser sets Parse_It, a device at command-class version 1 or below with a
            ' frame of at most 8 bytes is handed entirely to the V1 handler, and its result is
            ' returned as is. For example, an 8-byte frame from a version-1 device goes to V1,
            ' while a 9-byte frame continues here.
            If Parse_It Then
                If dvChild.ZWData.CommandClass_Version <= 1 AndAlso SLD.Frame.Length <= 8 Then
                    Return Set_New_Level_Real_CC_NOTIFICATION_V1(SLD, dvChild, dvParent, [Event], Notification)
                End If
            End If

            Alert = False

            ' The rest of the path needs at least 9 bytes, so an 8-byte frame from a version-2
            ' device is marked invalid here.
            If SLD.Frame.Length < 9 Then
                Alert = True
            End If

            If Alert Then GoTo Set_New_Level_Real_CC_NOTIFICATION_Finishing

            DevInfo = Nothing
            ' DevInfo is cleared before the lookup fills it. The type string is used only in log
            ' and update messages.
            notificationstring = Get_Notification_Type_String(CType([Type], ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE), DevInfo)

            ' A report whose type differs from the child's ccs_Type belongs to a sibling
            ' registered under ALARM with the same instance and type. A lookup exception counts as
            ' not found. That case logs and returns False without marking anything invalid.
            If [Type] <> dvChild.ZWData.ccs_Type Then
                dvAssociated = Nothing
                Try
                    dvAssociated = Find_Associated_Device_by_ccType_Type(dvChild.Node_ID, Zensys.ZWave.CommandClasses.Types.ALARM, SLD.Instance, [Type])
                Catch ex As Exception
                    dvAssociated = Nothing
                End Try
                If dvAssociated Is Nothing Then
                    Call LogError("Notification Report from node " & notificationnumber.ToString & " for type " & notificationstring & " received, but the corresponding device Node ID cannot be found. (2, Type=" & [Type].ToString & ")")
                    Call LogDebugSNL("Set_New_Level FINISHING(F-2) " & SLD.ccType.ToString)
                    Return False
                End If
                ' Both SLD.zd and the ByRef dvChild are redirected, so every later step and the
                ' caller work on the associated device.
                SLD.zd = dvAssociated
                dvChild = dvAssociated
            End If

            ' The event string is resolved against the possibly redirected device, and _State
            ' receives any extra display text through ByRef.
            notificationeventstring = Get_Notification_Event_String(dvChild, CType([Type], ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE), iEvent, EventData, _State)

            If Not Alert Then
                ' On an HSM200, a home-security "No Event" is shown as "No Motion".
                If [Type] = ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.NOTIFICATION_TYPE_HOME_SECURITY Then
                    If IsHSM200(dvChild) Then
                        If notificationeventstring = "No Event" Then
                            notificationeventstring = "No Motion"
                        End If
                    End If
                End If
            End If

            ' An unknown event still flows through the value update below. Alert only takes effect
            ' at the end, where the device is marked invalid and False is returned.
            If String.IsNullOrEmpty(notificationeventstring) Then
                Alert = True
                notificationeventstring = "(Unknown) Notification Event"
            End If


            ' The device's ZWData display data is replaced on every report with a one-element
            ' array holding _State, even when that is empty.
            sa = New List(Of String)
            sa.Add(_State)
            dvChild.ZWData.AdditionalDisplayData = sa.ToArray


            ' The value update and poll reset happen only when OKToLog allows it; otherwise only
            ' the display data above changes.
            If OKToLog(dvChild) Then
                If _State Is Nothing Then _State = ""
                ' With state text and event data present, the stored value starts as iEvent and
                ' may be extended below. Otherwise the raw event number is stored.
                If Not String.IsNullOrEmpty(_State.Trim) AndAlso Not EventData Is Nothing AndAlso EventData.Length > 0 Then
                    Dim eventdata_old As Double = iEvent
                    ' Access-control events that carry more data encode a byte from EventData.
                    ' Manufacturer 59 with exactly one byte uses byte 0, and all other cases use
                    ' byte 2. A missing index throws, is caught and yields 0. A zero byte falls
                    ' back to plain iEvent; a nonzero byte gives iEvent*1000 + byte and clears the
                    ' state text. For example, event 6 with byte 3 stores 6003.
                    If [Type] = ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.NOTIFICATION_TYPE_ACCESS_CONTROL AndAlso dvChild.ZWData.Notification_Event_More_Data(iEvent) Then
                        ' Use first byte
                        If dvChild.ZWRoot.Manufacturer_ID = 59 AndAlso EventData.Length = 1 Then
                            Try
                                eventdata_old = Convert.ToInt32(EventData(0))
                            Catch ex As Exception
                                eventdata_old = 0
                            End Try
                        Else ' Use third byte
                            Try
                                eventdata_old = Convert.ToInt32(EventData(2))
                            Catch ex As Exception
                                eventdata_old = 0
                            End Try
                        End If
                        If eventdata_old = 0 Then
                            eventdata_old = iEvent
                        Else
                            'access control events add multiple of 1000
                            eventdata_old += Convert.ToInt32(iEvent) * 1000
                            _State = ""
                        End If
                    End If

                    ' The HS device gets its own fresh one-element array, so it carries the state
                    ' text after any clearing above.
                    Dim saa(0) As String
                    saa(0) = _State
                    If dvChild.HSDV IsNot Nothing Then dvChild.HSDV.AdditionalDisplayData(hs) = saa

                    ' The trimmed state text is appended directly to the event string with no
                    ' separator.
                    Call UpdateValueMarkChange(dvChild, eventdata_old, "NOTIFICATION for type " & notificationstring & ", Event: " & notificationeventstring & _State.Trim)
                    Call ResetPoll(dvChild)
                Else
                    ' Access-control event 254 leaves the value and the HS display data untouched,
                    ' but the poll is still reset below.
                    If [Type] = ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.NOTIFICATION_TYPE_ACCESS_CONTROL AndAlso iEvent = 254 Then
                    Else
                        If dvChild.HSDV IsNot Nothing Then dvChild.HSDV.AdditionalDisplayData(hs) = Nothing
                        Call UpdateValueMarkChange(dvChild, iEvent, "NOTIFICATION for type " & notificationstring & ", Event: " & notificationeventstring)
                    End If
                    Call ResetPoll(dvChild)
                End If

            End If


            ' The lock mirroring sits outside the OKToLog test and before the Alert check. It
            ' therefore runs for any access-control report that reaches this point, even one whose
            ' event string was unknown.
            If [Type] = ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.NOTIFICATION_TYPE_ACCESS_CONTROL Then
                ' THIS IS SPECIFIC TO ACCESS CONTROL LOCKS
                Select Case iEvent
                    ' Events 1, 3 and 5 mirror the lock as 255 on the door-lock device of the
                    ' parent's node (the child's own node when there is no parent),
                    ' and events 2, 4 and 6 mirror it as 0.
                    Case 1, 3, 5
                        Call Set_New_Level_Real_CC_NOTIFICATION_Set_DOOR_LOCK(notificationnumber, SLD.Instance, 255)
                    Case 2, 4, 6
                        Call Set_New_Level_Real_CC_NOTIFICATION_Set_DOOR_LOCK(notificationnumber, SLD.Instance, 0)
                End Select
            End If

            ' Alert can only be set here by an unknown event string. Without it, the invalid-value
            ' block is skipped.
            If Alert Then GoTo Set_New_Level_Real_CC_NOTIFICATION_Finishing
            GoTo Set_New_Level_Real_Zensys_Notification_Finishing

' Shared failure exit: the device is marked invalid only if it is not already, so repeated bad
' frames log once, and False is returned.
Set_New_Level_Real_CC_NOTIFICATION_Finishing:

            If Alert Then
                If Not DeviceInvalidValue(dvChild.dvRef) Then
                    If OKToLog(dvChild.dvRef) Then Call LogDevice(dvChild, "INVALID VALUE", "#000080", "#FF0000")
                    Call SetDeviceInvalidValue(dvChild.dvRef)
                End If
                If gDebugLog Then
                    Call LogDebugSNL("Set_New_Level FINISHING(F) " & SLD.ccType.ToString)
                End If
                Return False
            End If

' Normal exit: after the optional debug line, control leaves the Try and the function returns
' True.
Set_New_Level_Real_Zensys_Notification_Finishing:

            If gDebugLog Then
                Call LogDebugSNL("Set_New_Level FINISHING(F) " & SLD.ccType.ToString)
            End If

        Catch ex As System.Threading.ThreadAbortException
        Catch ex As Exception
            ' Any other exception is only logged, and the function still returns True.
            Call LogError("Set_New_Level (NOTIFICATION) Exception: " & ex.Message)
        End Try
        Return True
    End Function

#End Region

#Region "Set_New_Level_Real_CC_BASIC"

    ''' <summary>
    ''' Handles a Basic frame by taking its level and routing it by device kind. It returns False
    ''' only for a null SLD, a non-Basic or too-short frame, an unexpected command byte, or a
    ''' thermostat with no binary-switch sibling. dvParent, dvChild and SLD are all ByRef, and the
    ''' branches below may change each of them.
    ''' </summary>
    Private Function Set_New_Level_Real_CC_BASIC(ByRef SLD As SetLevelData, ByRef dvChild As clsZWaveDevice, ByRef dvParent As clsZWaveDevice) As Boolean

        If SLD Is Nothing Then Return False
        Dim Alert As Boolean = False

        Dim bLogPollErrors As Boolean = True
        ' Poll-error warnings default to on when no network object exists.
        If Not MyNetwork Is Nothing Then bLogPollErrors = MyNetwork().gLogZWPollErrors

        Dim level As Byte

        Try

            level = 0
            ' Only a BASIC_V frame of at least 3 bytes whose command byte (index 1) is 1 or 3 is
            ' accepted. The level is byte 2; any other frame is logged and rejected.
            If SLD.ccType = Zensys.ZWave.CommandClasses.Types.BASIC_V AndAlso Not SLD.Frame Is Nothing AndAlso SLD.Frame.Length > 2 Then
                If SLD.Frame(1) = 1 Or SLD.Frame(1) = 3 Then
                    level = SLD.Frame(2)
                Else
                    Call LogError("Set New Level for CC BASIC error - failed command for " & If(dvParent Is Nothing, "(No Parent)", DeviceName(dvParent)) & " / " & If(dvChild Is Nothing, "(No Child)", DeviceName(dvChild)) & ", CCType=" & SLD.ccType.ToString & ", Command=" & SLD.Frame(1).ToString)
                    Return False
                End If
            Else
                Call LogError("Set New Level for CC BASIC error - failed test for " & If(dvParent Is Nothing, "(No Parent)", DeviceName(dvParent)) & " / " & If(dvChild Is Nothing, "(No Child)", DeviceName(dvChild)) & ", CCType=" & SLD.ccType.ToString)
                Return False
            End If

            If gDebugLog Or gDeviceDebug Then
                Call LogDebugSNL("Handling CLASS_BASIC for " & DeviceName(dvChild.dvRef) & " at Node " & SLD.zd.Node_ID.ToString & ", EndPoint=" & SLD.Instance.ToString & ", Type=" & SLD.ccType.ToString)
            End If

            ' The root's classes pick the branch. Wake Up is tested first, so a root that also
            ' supports Scene Controller Configuration takes the wake-up branch.
            If dvChild.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.WAKEUP) Then ' WAKE UP
                If gDebugLog Or gDeviceDebug Then
                    Call LogDebugSNL("Set_New_Level_Real_BASIC:  BASIC-WAKE UP")
                End If
                ' Without a given parent, a child flagged PARENT with a positive Node_ID serves as
                ' its own parent. Otherwise GetParent is tried, and an exception leaves the parent
                ' empty.
                If dvParent Is Nothing Then
                    If dvChild.PARENT Then
                        If dvChild.Node_ID > 0 Then
                            dvParent = dvChild
                        Else
                            Try
                                dvParent = dvChild.GetParent
                            Catch ex As Exception
                                dvParent = Nothing
                            End Try
                        End If
                    Else
                        Try
                            dvParent = dvChild.GetParent
                        Catch ex As Exception
                            dvParent = Nothing
                        End Try
                    End If
                End If
                If Not dvParent Is Nothing Then
                    ' A listening parent gets all levels of itself and its siblings refreshed,
                    ' waiting for the result. GetAllLevels_CheckOK limits how often that happens
                    ' per node.
                    If IsListener(dvParent) Then
                        If GetAllLevels_CheckOK(dvParent.Node_ID) Then
                            If gDebugLog Or gDeviceDebug Then
                                Call LogDebugSNL("GETTING ALL LEVELS for parent/siblings of " & DeviceName(If(dvParent IsNot Nothing, dvParent, dvChild)))
                            End If
                            dvParent.API.App.GetAllLevels(If(dvParent IsNot Nothing, dvParent, dvChild), ZW_ConstantsEnums.eWaitOrNot.Wait)
                        Else
                            If gDebugLog Or gDeviceDebug Then
                                Call LogDebugSNL("BYPASSING 'GET ALL LEVELS' for parent/siblings of " & DeviceName(If(dvParent IsNot Nothing, dvParent, dvChild)) & " due to frequency.")
                            End If
                        End If
                    Else
                        ' Non-listening parents from manufacturer 30 or 134 are passed to the
                        ' HSM100 handler with the Basic level. Manufacturer 134 uses -1, -1 and
                        ' manufacturer 30 uses 1, 2. Exceptions there go only to the debug log.
                        If dvParent.ZWRoot.Manufacturer_ID = 30 Or dvParent.ZWRoot.Manufacturer_ID = 134 Then
                            Try
                                If gDebugLog Or gDeviceDebug Then
                                    Call LogDebugSNL("Set_New_Level_Real_BASIC:  HSM100 or AEON LABS")
                                End If
                                If dvParent.ZWRoot.Manufacturer_ID = 134 Then
                                    Call Set_New_Level_Real_HSM100(dvParent, dvParent.Node_ID, -1, -1, level, True) ' Fake it.
                                Else
                                    Call Set_New_Level_Real_HSM100(dvParent, dvParent.Node_ID, 1, 2, level, True) ' Fake it.
                                End If
                            Catch ex As Exception
                                Call LogDebugSNL("Exception handling Set Basic Fakeout signal for " & DeviceName(dvParent.dvRef) & ": " & ex.Message)
                            End Try
                        ElseIf dvParent.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.SENSOR_BINARY) And Not dvParent.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.MULTI_INSTANCE) Then
                            ' A plain binary sensor without multi-instance gets SLD rewritten as a
                            ' binary-sensor report carrying the same level and is handed to that
                            ' handler. Because SLD is ByRef, the caller sees the new frame and
                            ' ccType. True is returned whatever that handler yields.
                            SLD.Frame = Zensys.ZWave.FrameGenerator.Zw_SensorBinaryReportFrame(level)
                            SLD.ccType = Zensys.ZWave.CommandClasses.Types.SENSOR_BINARY
                            Call Set_New_Level_Real_CC_SENSOR_BINARY(SLD, dvChild, dvParent)
                            If gDebugLog Then
                                Call LogDebugSNL("Set_New_Level FINISHING(N-1) " & "COMMAND_CLASS_BASIC")
                            End If
                            Return True
                        End If
                    End If
                End If
            ElseIf dvChild.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.SCENE_CONTROLLER_CONFIGURATION) Then
                If gDebugLog Or gDeviceDebug Then
                    Call LogDebugSNL("Set_New_Level_Real_BASIC:  BASIC - SCENE CONTROLLER")
                End If
                ' A scene controller flagged PARENT is its own parent; otherwise the given parent
                ' is used, or GetParent is tried as a fallback.
                If dvChild.PARENT Then dvParent = dvChild
                If dvParent Is Nothing Then
                    Try
                        dvParent = dvChild.GetParent
                    Catch ex As Exception
                        dvParent = Nothing
                    End Try
                End If
                If Not dvParent Is Nothing Then
                    Dim Buttons As clsZWaveDevice = Nothing
                    Dim Kids() As clsZWaveDevice = Nothing
                    Try
                        ' Kids are the devices associated with the parent's node. A failed lookup
                        ' leaves Nothing, which each branch below checks.
                        Kids = Find_Associated_Devices_Device(dvParent.Node_ID, dvParent)
                    Catch ex As Exception
                        Kids = Nothing
                    End Try
                    ' For Leviton controllers only level 0 is acted on: every scene-button child
                    ' is set OFF and polled. dvChild ends up as the last such button. Nonzero
                    ' levels change nothing.
                    If IsLevitonWallController(dvParent) Then   ' Sort of working LEVITON - FAKES IT OUT A LITTLE ON ON/OFF
                        If gDebugLog Then
                            Call LogDebugSNL("Set_New_Level_Real_BASIC:  BASIC - LEVITON")
                        End If
                        If Not Kids Is Nothing Then
                            If Kids.Length > 0 Then
                                For Each Buttons In Kids
                                    If Not Buttons Is Nothing Then
                                        If IsSceneControllerButton(Buttons) Then
                                            If level = 0 Then
                                                Call UpdateValueMarkChange(Buttons, 0, "OFF")
                                                Call ResetPoll(Buttons)
                                                dvChild = Buttons
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    ElseIf IsCooperSceneController(dvParent) Then   ' COOPER - FAKES IT OUT A LITTLE ON ON/OFF
                        If gDebugLog Or gDeviceDebug Then
                            Call LogDebugSNL("Set_New_Level_Real_BASIC:  BASIC - COOPER")
                        End If
                        ' The one-second pause comes before the queued indicator read, which waits
                        ' and returns the LED bitmask or -1.
                        Thread.Sleep(1000)
                        ' Cooper keeps track of buttons with LEDs.
                        Dim iled As Integer = dvParent.API.App.INDICATOR_INDICATOR_GET_queued(dvParent.Node_ID, ZW_ConstantsEnums.eWaitOrNot.Wait, False)
                        ' When the LED state cannot be read, the parent and its kids are queued
                        ' for a later indicator retry, with enqueue errors ignored. The warning
                        ' depends on the poll-error flag.
                        If iled = -1 Then
                            ' Seems the command did not go out, and we are not able to get the LED status!
                            Try
                                If Not Kids Is Nothing Then
                                    If Kids.Length > 0 Then
                                        Dim ciData As New clsZWCI_Data
                                        ciData.dvParent = dvParent
                                        ciData.Kids = Kids
                                        dvParent.API.Cooper_Indicator_Enqueue(ciData)
                                    End If
                                End If
                            Catch ex As Exception
                            End Try
                            If bLogPollErrors Then Call LogWarning("Received indication of a scene being deactivated on a Cooper controller, but could not get the indicator status. Command will be re-queued. (" & DeviceName(dvParent) & ")")
                            If gDebugLog Or gDeviceDebug Then Call LogDebugSNL("Received indication of a scene being deactivated on a Cooper controller, but could not get the indicator status. (" & DeviceName(dvParent) & ")")
                        End If
                        If Not Kids Is Nothing AndAlso Kids.Length > 0 Then
                            For Each Buttons In Kids
                                If Buttons Is Nothing Then Continue For
                                If Not IsSceneControllerButton(Buttons) Then Continue For
                                ' Without LED state, each button not already marked invalid takes
                                ' the raw Basic level.
                                If iled = -1 Then
                                    If gDebugLog Then
                                        Call LogDebugSNL("Set_New_Level_Real_BASIC:  BASIC - COOPER - MINUS 1")
                                    End If
                                    If Not DeviceInvalidValue(Buttons.dvRef) Then
                                        Call UpdateValueMarkChange(Buttons, level, level.ToString)
                                        Call ResetPoll(Buttons)
                                    End If
                                Else
                                    If gDebugLog Then
                                        Call LogDebugSNL("Set_New_Level_Real_BASIC:  BASIC - COOPER - LEDS" & "=" & Hex(iled))
                                    End If
                                    ' Buttons 1 to 6 map to bits 1, 2, 4, 8, 16 and 32. Any other
                                    ' button number keeps bit 0, which always tests as off. For
                                    ' example, iled = &H05 makes button 3 ON and button 2 OFF.
                                    If Buttons.ZWData.Scene_Button > 0 Then
                                        Dim bit As Integer = 0
                                        Select Case Buttons.ZWData.Scene_Button
                                            Case 1
                                                bit = 1
                                            Case 2
                                                bit = 2
                                            Case 3
                                                bit = 4
                                            Case 4
                                                bit = 8
                                            Case 5
                                                bit = 16
                                            Case 6
                                                bit = 32
                                        End Select
                                        If (iled And bit) <> 0 Then  ' LED On
                                            Call UpdateValueMarkChange(Buttons, 255, "ON")
                                            Call ResetPoll(Buttons)
                                        Else ' LED off
                                            ' Only a button not already at 0 is turned off, so
                                            ' repeated reports do not repeat the side effects. If
                                            ' its scene has a nonzero HomeScene, every other
                                            ' Cooper controller sharing that HomeScene, compared
                                            ' by dvRef, gets its LEDs cleared.
                                            If Not Buttons.devValue = 0 Then
                                                Call UpdateValueMarkChange(Buttons, 0, "OFF")
                                                Call ResetPoll(Buttons)
                                                If Not Buttons.ZWData.Scene Is Nothing Then
                                                    Dim SwHome As Integer = Buttons.ZWData.Scene.HomeScene
                                                    Dim allDevices As List(Of clsZWaveDevice) = Nothing
                                                    allDevices = MyNetwork.MyDevices
                                                    For Each dv As clsZWaveDevice In allDevices
                                                        If dv Is Nothing Then Continue For
                                                        If IsCooperSceneController(dv) Then
                                                            If Not dv.ZWData.Scene Is Nothing Then
                                                                If SwHome <> 0 AndAlso dv.ZWData.Scene.HomeScene = SwHome Then
                                                                    If Not dv.dvRef = Buttons.dvRef Then  ' No need to trigger deactivation events, because we came from there, and they already did that.
                                                                        Call Set_Cooper_LEDs(dv, False, False, False)
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                    Next
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
            Else
                ' Fallback for devices that are neither wake-up nor scene controllers: the level
                ' is mapped straight onto the child.
                If gDebugLog Then
                    Call LogDebugSNL("<><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><>")
                    Call LogDebugSNL("<><> Fall through BASIC SET in Set_New_Level for device " & DeviceName(dvChild.dvRef) & " <><>")
                    Call LogDebugSNL("<><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><>")
                End If

                If Not dvParent Is Nothing Then
                    ' Under a thermostat parent, a child that is not a binary switch is swapped
                    ' for the binary-switch sibling on the same instance. If none exists, False is
                    ' returned.
                    If dvParent.ZWRoot.Node_Type = Zensys.ZWave.GenericDevices.Types.GENERIC_TYPE_THERMOSTAT Then
                        If Not dvChild.ZWData.CommandClass = Zensys.ZWave.CommandClasses.Types.SWITCH_BINARY Then
                            Dim dvAssociated As clsZWaveDevice = Nothing
                            dvAssociated = Find_Associated_Device_by_ccType(dvParent.Node_ID, Zensys.ZWave.CommandClasses.Types.SWITCH_BINARY, SLD.Instance)
                            If Not dvAssociated Is Nothing Then
                                dvChild = dvAssociated
                            Else
                                If gDebugLog Then Call LogDebugSNL("Set_New_Level FINISHING(N-3) " & SLD.ccType.ToString)
                                Return False
                            End If
                        End If
                    End If
                End If

                Dim ForceChange As Boolean = False
                ' Aeon Minimote updates pass the ForceChange flag to UpdateValueMarkChange.
                If IsAeonMinimote(dvChild) Then
                    ForceChange = True
                End If

                ' 255 and 99 both store 255 "ON", and 0 stores "OFF". ForceChange is passed only
                ' for Aeon Minimotes.
                If level = 255 Or level = 99 Then '	OK to log set new level
                    Call UpdateValueMarkChange(dvChild, 255, "ON", , , ForceChange)
                    Call ResetPoll(dvChild)
                ElseIf level = 0 Then
                    Call UpdateValueMarkChange(dvChild, 0, "OFF", , , ForceChange)
                    Call ResetPoll(dvChild)
                ElseIf level > 0 And level < 99 Then
                    If Not dvChild.HSDV Is Nothing AndAlso dvChild.HSDV.Can_Dim(hs) Then
                        Call UpdateValueMarkChange(dvChild, level, level.ToString, , , ForceChange)
                    Else
                        Call UpdateValueMarkChange(dvChild, 255, "ON", , , ForceChange)
                    End If
                    Call ResetPoll(dvChild)
                ElseIf level = 254 Then
                    Dim bDimmer As Boolean = True
                    If Not dvChild.HSDV Is Nothing Then
                        bDimmer = dvChild.HSDV.Can_Dim(hs)
                    Else
                        bDimmer = False
                    End If
                    If bDimmer AndAlso dvChild.ZWData.CommandClass_Version > 2 AndAlso dvChild.ZWData.CommandClass_Version < 255 Then
                        If Not dvChild.HSDV Is Nothing Then
                            Call UpdateValueMarkChange(dvChild, level, level.ToString)
                        End If
                        Call ResetPoll(dvChild)
                    Else
                        If Not DeviceInvalidValue(dvChild.dvRef) Then
                            If OKToLog(dvChild) Then Call LogDevice(dvChild, "INVALID LEVEL", "#000080", "#FF0000")
                            Call SetDeviceInvalidValue(dvChild.dvRef)
                        End If
                    End If
                Else
                    If Not DeviceInvalidValue(dvChild.dvRef) Then
                        If OKToLog(dvChild) Then Call LogDevice(dvChild, "INVALID LEVEL", "#000080", "#FF0000")
                        Call SetDeviceInvalidValue(dvChild.dvRef)
                    End If
                End If
            End If


            If gDebugLog Then
                Call LogDebugSNL("Set_New_Level FINISHING(N) " & SLD.ccType.ToString)
            End If

        Catch ex As System.Threading.ThreadAbortException
        Catch ex As Exception
            ' Exceptions are logged to both the error and debug logs, and True is still returned.
            Call LogError("Set_New_Level (BASIC) Exception: " & ex.Message)
            Call LogDebugSNL("Set_New_Level (BASIC) Exception: " & ex.Message)
        End Try
        Return True
    End Function

#End Region

#End Region

End Class

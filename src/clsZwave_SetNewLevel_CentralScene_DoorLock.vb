' These handlers turn a received Z-Wave report frame, held in SetLevelData, into a device value
' and display string on the child device, with one handler per command class: irrigation, barrier
' operator, battery, central scene, climate control schedule, door lock and lock. Each handler
' first checks that the frame exists, is long enough and has the expected command byte at index 1,
' then reads fixed offsets. Good data goes to Util.UpdateValueMarkChange, followed by ResetPoll.
' Most bad frames mark the device invalid through Util.SetDeviceInvalidValue, while the irrigation
' and barrier handlers simply return. Central scene also keeps per-node sequence and timestamp
' state in CentralSceneSequence and CentralSceneButtonTime, so it can drop repeats and pace
' held-key reports. Each handler catches its own exceptions and logs all except
' ThreadAbortException.
Option Explicit On

Imports System.Threading
Imports HomeSeerAPI
Imports Scheduler
Imports Microsoft.Win32
Imports Zensys.ZWave
Imports Basic = Zensys.ZWave.Basic
Imports Application = Zensys.ZWave.Application
Imports HSZWLib
Imports System.Web.Script.Serialization


Partial Friend Class clsZwave

    ''' <summary>
    ''' Set_New_Level_Real_CC_IRRIGATION()
    ''' </summary>
    Friend Shared Sub Set_New_Level_Real_CC_IRRIGATION(ByRef SLD As SetLevelData, ByRef dvChild As clsZWaveDevice, ByRef dvParent As clsZWaveDevice, ByRef valve_num As Byte)
        Dim CorruptReport As Boolean = False

        Try

            ' Only a frame of three or more bytes whose byte 1 is 4 is parsed. Anything else
            ' returns at once, without touching the device value or its invalid-value flag.
            If (Not (SLD.Frame Is Nothing) AndAlso SLD.Frame.Length > 2) Then
                If SLD.Frame(1) = &H4 Then
                Else
                    CorruptReport = True
                End If
            Else
                CorruptReport = True
            End If

            If CorruptReport Then Exit Sub

            ' Parsing runs only when CorruptReport was not set. A frame too short for the offsets
            ' below throws and ends in the catch block with nothing updated.
            Dim p1 As Byte
            Dim p5 As Byte
            Dim p6 As Byte
            Dim p7 As Byte
            Dim p8 As Byte
            Dim p9 As Byte

            ' p1 is the low three bits of byte 4 and moves every later offset. With p1 = 2 the
            ' pressure size is read from byte 7.
            p1 = SLD.Frame(4) And &H7
            p5 = SLD.Frame(5 + p1) And &H7 ' Size of the pressure value (Irrigation System Status Report)
            ' The offsets also grow with p5, like p1. With p1 = 2 and p5 = 1, p6 is byte 9 and p9 is 12.
            p6 = SLD.Frame(6 + p1 + p5) ' Valve table size(Max 64V)
            p7 = SLD.Frame(6 + p1 + p5 + 1) ' Valve Id bits 0..7(Max 64V)
            p8 = SLD.Frame(6 + p1 + p5 + 2) And &H1 ' First bit is valve id bit 8
            p9 = SLD.Frame(6 + p1 + p5 + 3) ' Valve table array

            If (p7 And &H0) Then
                Util.LogWarning("Irrigation valve " & p9.ToString & " is reporting an error", Nothing, "")
            End If

            ' The valve number p9 is stored per node in ZWApplication.LastValveSet and is also
            ' handed back to the caller through the ByRef valve_num, so both hold the same value.
            ZWApplication.LastValveSet(dvChild.Node_ID) = p9

            valve_num = p9

            ' A non-zero p9 sets the value to 1280 plus the valve number, so valve 3 gives 1283,
            ' but only when the device currently reads 0. If a value is already showing, it is
            ' left as is. A p9 of 0 always writes 0.
            If p9 > 0 Then
                Dim lastv As Integer = Globals.hs.DeviceValue(dvChild.dvRef)

                If lastv = 0 Then
                    Util.UpdateValueMarkChange(dvChild, 1280 + p9, "", "", "", False)
                End If
            Else
                Util.UpdateValueMarkChange(dvChild, 0R, "", "", "", False)
            End If

            ' ResetPoll runs after every parsed report, whether or not the value was changed
            ' above.
            ResetPoll(dvChild)

            Util.LogDebugSNL("Set_New_Level FINISHING(IRRIGATION) " & SLD.ccType.ToString, Nothing, "")


        Catch tae As ThreadAbortException
        Catch ex As Exception
            ' ThreadAbortException is caught separately above, so a thread abort is not logged as
            ' an error. Other exceptions, such as an index past the end of a short frame, go to
            ' both the error log and the debug log.
            Dim errMsg1 = "Set_New_Level (IRRIGATION) Exception: " & ex.Message
            Util.LogError(errMsg1, Nothing, "")
            Util.LogDebugSNL(errMsg1, Nothing, "")

        End Try

    End Sub


    Private Sub Set_New_Level_Real_CC_BARRIER_OPERATOR(ByRef SLD As SetLevelData, ByRef dvChild As clsZWaveDevice, ByRef dvParent As clsZWaveDevice)
        Dim CorruptReport As Boolean = False

        Try
            ' The frame must have three or more bytes and byte 1 must be 3. Otherwise the sub
            ' returns with no update and no invalid marking.
            If (Not (SLD.Frame Is Nothing) AndAlso SLD.Frame.Length > 2) Then
                If SLD.Frame(1) = &H3 Then
                Else
                    CorruptReport = True
                End If
            Else
                CorruptReport = True
            End If

            If CorruptReport Then Exit Sub

            ' --- Signal Open / Close / Stop
            Dim signalStr As String = ""
            Dim sig As ZW_ConstantsEnums.BARRIER_OPERATOR_STATE
            ' The handler fills signalStr. The raw state byte is then stored as the value with
            ' that text. A missing or short frame has already left the sub above.
            sig = dvChild.API(Nothing).App.Handle_BARRIER_OPERATOR_REPORT(SLD.Frame(2), signalStr)

            Util.UpdateValueMarkChange(dvChild, SLD.Frame(2), signalStr, "", "", False)
            ResetPoll(dvChild)

            Util.LogDebugSNL("Set_New_Level FINISHING(BARRIER) " & SLD.ccType.ToString, Nothing, "")


        Catch tae As ThreadAbortException
        Catch ex As Exception
            Dim errMsg1 = "Set_New_Level (BARRIER) Exception: " & ex.Message
            Util.LogError(errMsg1, Nothing, "")
            Util.LogDebugSNL(errMsg1, Nothing, "")

        End Try

    End Sub

    ''' <summary>
    ''' Set_New_Level_Real_CC_BATTERY
    ''' </summary>
    Private Sub Set_New_Level_Real_CC_BATTERY(ByRef SLD As SetLevelData, ByRef dvChild As clsZWaveDevice, ByRef dvParent As clsZWaveDevice)
        Dim CorruptReport As Boolean = False

        Try

            Dim BatteryLevel As Byte

            ' A level is taken only from a frame of three or more bytes with byte 1 equal to 3.
            ' Otherwise BatteryLevel stays 0, so the range test below does not flag it again.
            If (Not (SLD.Frame Is Nothing) AndAlso SLD.Frame.Length > 2) Then
                If SLD.Frame(1) = &H3 Then
                    BatteryLevel = SLD.Frame(2)
                Else
                    CorruptReport = True
                End If
            Else
                CorruptReport = True
            End If

            ' Levels from 0 to 100 are accepted as percentages, and 255 is also let through and
            ' stored as 255 with the text "255". A level of 120, for example, is marked corrupt.
            If BatteryLevel > 100 And BatteryLevel <> &HFF Then
                CorruptReport = True
            End If

            ' The invalid-value log line and flag are written only while the device is not already
            ' flagged, so repeated bad reports do not repeat the log line while the flag stays
            ' set.
            If CorruptReport Then
                If Not Util.DeviceInvalidValue(dvChild.dvRef) Then
                    ' corrupt report received, report it then use the invalid value method
                    If Util.OKToLog(dvChild) Then
                        Util.LogDevice(dvChild, "INVALID VALUE", "#000080", "#FF0000")
                    End If

                    Util.SetDeviceInvalidValue(dvChild.dvRef)
                End If
            Else

                Util.UpdateValueMarkChange(dvChild, BatteryLevel, BatteryLevel.ToString, "", "", False)
                ResetPoll(dvChild)
            End If

            If gDebugLog Then Util.LogDebugSNL("Set_New_Level FINISHING(B) " & SLD.ccType.ToString, Nothing, "")

        Catch tae As ThreadAbortException
        Catch ex As Exception
            Dim errMsg1 = "Set_New_Level (BATTERY) Exception: " & ex.Message
            Util.LogError(errMsg1, Nothing, "")
            Util.LogDebugSNL(errMsg1, Nothing, "")

        End Try

    End Sub

    Private Sub Set_New_Level_Real_CC_CENTRAL_SCENE(ByRef SLD As SetLevelData, ByRef dvChild As clsZWaveDevice, ByRef dvParent As clsZWaveDevice)

        Dim CorruptReport As Boolean = False

        Try

            ' See Page 31 of this document: http://z-wavepublic.com/zw_public/docs/specs2006/SDS13183%20-%20Z-Wave%20Notification%20Command%20Class.pdf
            Dim notificationStatus As Byte
            Dim eventType As ZW_ConstantsEnums.ZW_CENTRAL_SCENE_KEY_Byte_1
            Dim sceneNumber As Byte
            Dim eventValue As Integer

            ' The frame needs five or more bytes, with byte 1 equal to 3. Byte 2 is the sequence
            ' number, the low three bits of byte 3 are the key and byte 4 is the scene. eventValue
            ' packs them as scene*1000 + key, so scene 2 with key 0 gives 2000.
            If (Not (SLD.Frame Is Nothing) AndAlso SLD.Frame.Length > 4) Then
                If SLD.Frame(1) = &H3 Then
                    notificationStatus = SLD.Frame(2)
                    eventType = CType(SLD.Frame(3) And &H7, ZW_ConstantsEnums.ZW_CENTRAL_SCENE_KEY_Byte_1)
                    sceneNumber = SLD.Frame(4)

                    eventValue = sceneNumber * 1000 + CType(eventType, Byte)
                Else
                    CorruptReport = True
                End If
            Else
                CorruptReport = True
            End If

            ' This duplicate test runs before the corrupt check, so a corrupt frame is compared
            ' with sequence 0. A report is dropped when its sequence matches the last one from
            ' this node and fewer than 2000 ms have passed since the stored button time.
            If CentralSceneSequence(dvChild.Node_ID) = notificationStatus And vblib.Now.Subtract(CentralSceneButtonTime(dvChild.Node_ID)).TotalMilliseconds < CLng(2000) Then
                ' Duplicate Message Report, Ignore.
                If (gDebugLog) Then
                    Util.LogDebug("Central Scene Received from " & Util.DeviceName(dvChild) & ", Scene=" & sceneNumber.ToString & ", Key=" & eventType.ToString & ", but the sequence number " & notificationStatus.ToString & " has been used before - rejecting.", Nothing, "")
                End If
                Exit Sub
            End If

            ' The sequence is stored even for a corrupt frame, in which case it is 0.
            CentralSceneSequence(dvChild.Node_ID) = notificationStatus

            ' Held-key reports manage the timestamp in their own block below, so only other keys
            ' stamp the time here.
            If Not CorruptReport And eventType <> ZW_ConstantsEnums.ZW_CENTRAL_SCENE_KEY_Byte_1.Key_Held_Down Then
                CentralSceneButtonTime(dvChild.Node_ID) = vblib.Now
            End If

            Dim lastStateValue As Integer
            Try
                ' If devValue cannot be converted, the exception is swallowed and lastStateValue
                ' stays 0.
                lastStateValue = CInt(dvChild.devValue)
            Catch
            End Try

            ' The first held report after a reset only stamps the time and is then stored as
            ' usual. A later held report that arrives within 399 ms, while the device already
            ' shows this held value, refreshes the time and is dropped.
            If eventType = ZW_ConstantsEnums.ZW_CENTRAL_SCENE_KEY_Byte_1.Key_Held_Down Then
                If CentralSceneButtonTime(dvChild.Node_ID) = DateTime.MinValue Then
                    CentralSceneButtonTime(dvChild.Node_ID) = vblib.Now
                Else

                    ' After more than 399 ms with the held value still showing, the value becomes
                    ' scene*1000 + 1 (3001 for scene 3) and the time is reset to MinValue, so the
                    ' next held report starts over. If the device shows another value, the time is
                    ' only refreshed.
                    If vblib.Now.Subtract(CentralSceneButtonTime(dvChild.Node_ID)).TotalMilliseconds > CLng(399) Then
                        If lastStateValue = eventValue Then
                            eventValue = sceneNumber * 1000 + 1
                            CentralSceneButtonTime(dvChild.Node_ID) = DateTime.MinValue
                        Else
                            CentralSceneButtonTime(dvChild.Node_ID) = vblib.Now
                        End If
                    Else

                        If lastStateValue = eventValue Then
                            CentralSceneButtonTime(dvChild.Node_ID) = vblib.Now
                            Exit Sub
                        Else
                            CentralSceneButtonTime(dvChild.Node_ID) = vblib.Now
                        End If

                    End If
                End If
            End If

            If CorruptReport Then
                If Not Util.DeviceInvalidValue(dvChild.dvRef) Then
                    ' corrupt report received, report it then use the invalid value method
                    If Util.OKToLog(dvChild) Then
                        Util.LogDevice(dvChild, "INVALID VALUE", "#000080", "#FF0000")
                    End If

                    Util.SetDeviceInvalidValue(dvChild.dvRef)
                End If
            Else

                Util.UpdateValueMarkChange(dvChild, eventValue, eventValue.ToString, "", "", False)
                ResetPoll(dvChild)

                ' The follow-up for HomeSeer dimmers and switches runs only for keys other than
                ' held, so holding a paddle does not repeat it.
                If eventType <> ZW_ConstantsEnums.ZW_CENTRAL_SCENE_KEY_Byte_1.Key_Held_Down Then

                    If IsHomeSeerDimmer(dvChild) Or IsHomeSeerSwitch(dvChild) Then
                        ' Find Device
                        Dim asssoc_dev As clsZWaveDevice = Nothing
                        If IsHomeSeerDimmer(dvChild) Then
                            ' For a dimmer, the multilevel switch child of the same node gets a
                            ' status request. Nothing is queued if no such child is found.
                            asssoc_dev = Find_Associated_Device_by_ccType(dvChild.Node_ID, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SWITCH_MULTILEVEL, 0)

                            If Not asssoc_dev Is Nothing Then
                                ' Add NIF to command queue to request, non blocking
                                Dim zwqe As New zwque_entry
                                zwqe.zd = asssoc_dev
                                zwqe.NodeID = asssoc_dev.Node_ID
                                zwqe.command_type = ZW_ConstantsEnums.command_type_values.GET_NODE_LEVEL

                                If asssoc_dev.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SWITCH_MULTILEVEL) Then
                                    ' Delay the GET_NODE_LEVEL to allow the device to catch up.....
                                    zwqe.ExecuteAfter = DateTime.Now.AddSeconds(3)
                                End If

                                ' Failures while logging are swallowed here so they cannot stop
                                ' the request from being queued below.
                                Try
                                    If asssoc_dev.API(Nothing).MyNetwork.gLogZWPollErrors Then
                                        If Util.OKToLog(dvChild) Then
                                            Util.LogInfo(Util.DeviceName(dvChild) & " signal received, requesting status.", Nothing, "")
                                        End If
                                    End If

                                    Util.LogDebug(Util.DeviceName(dvChild) & " NIF Received, issuing GET_NODE_LEVEL", Nothing, "")
                                Catch
                                End Try

                                Try
                                    ' ARE is set only after the entry is in zwCmdQ, so whatever
                                    ' waits on it finds the entry there. A failure in either call
                                    ' is swallowed.
                                    asssoc_dev.API(Nothing).zwCmdQ.Enqueue(zwqe)
                                    asssoc_dev.API(Nothing).ARE.Set()
                                Catch
                                End Try

                            End If
                        Else
                            ' Find Device
                            asssoc_dev = Find_Associated_Device_by_ccType(dvChild.Node_ID, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SWITCH_BINARY, 0)
                            ' For a switch, the binary switch child is set directly from the scene
                            ' value. 1000 (scene 1, key 0) sets it to 255 and 2000 (scene 2, key
                            ' 0) sets it to 0. Any other value leaves it alone.
                            Select Case eventValue
                                Case 1000
                                    Util.UpdateValueMarkChange(asssoc_dev, 255, (255).ToString, "", "", False)
                                Case 2000
                                    Util.UpdateValueMarkChange(asssoc_dev, 0, (0).ToString, "", "", False)
                            End Select
                        End If
                    End If

                End If

            End If

            If gDebugLog Then Util.LogDebugSNL("Set_New_Level FINISHING(B-CENTRAL_SCENE) " & SLD.ccType.ToString, Nothing, "")

        Catch tae As ThreadAbortException
        Catch ex As Exception
            Dim errMsg1 = "Set_New_Level (CENTRAL_SCENE) Exception: " & ex.Message
            Util.LogError(errMsg1, Nothing, "")
            Util.LogDebugSNL(errMsg1, Nothing, "")

        End Try

    End Sub

    Private Sub Set_New_Level_Real_CC_CLIMATE_CONTROL_SCHEDULE(ByRef SLD As SetLevelData, ByRef dvChild As clsZWaveDevice, ByRef dvParent As clsZWaveDevice)
        Dim CorruptReport As Boolean

        Try
            Dim d_out As String
            Dim tval As Double

            CorruptReport = False

            ' A frame is rejected here only when it is missing or shorter than four bytes. The
            ' remaining checks belong to Handle_Climate_Control_Override_Report, whose ValidReport
            ' result decides the rest.
            If SLD.Frame Is Nothing Then
                CorruptReport = True
            Else
                If SLD.Frame.Length < 4 Then
                    CorruptReport = True
                End If
            End If

            If Not CorruptReport Then
                Dim sbr As New ZW_ConstantsEnums.ZW_CLIMATE_CONTROL_SCHEDULE_SETBACK_REPORT

                sbr = dvChild.API(Nothing).App.Handle_Climate_Control_Override_Report(SLD.Frame)

                If sbr.ValidReport Then
                    ' The setback type sets the hundreds of the value: 0 for none, 100 plus the
                    ' setback in tenths for temporary and 200 plus it for permanent. Reserved and
                    ' unknown types give 3. A temporary setback value of 15, for example, gives
                    ' 101.5.
                    Select Case sbr.SBType
                        Case ZW_ConstantsEnums.ZW_CLIMATE_CONTROL_SCHEDULE_Type.No_Setback
                            tval = 0
                        Case ZW_ConstantsEnums.ZW_CLIMATE_CONTROL_SCHEDULE_Type.Reserved
                            tval = 3
                        Case ZW_ConstantsEnums.ZW_CLIMATE_CONTROL_SCHEDULE_Type.Temp_Setback
                            tval = 100 + (sbr.SetbackValue / 10.0R)
                        Case ZW_ConstantsEnums.ZW_CLIMATE_CONTROL_SCHEDULE_Type.Perm_Setback
                            tval = 200 + (sbr.SetbackValue / 10.0R)
                        Case Else
                            tval = 3
                    End Select

                    ' The display text is the handler's setback text followed by the numeric type
                    ' in parentheses.
                    d_out = sbr.Setback & " (" & Convert.ToInt16(sbr.SBType).ToString & ")"

                    Util.UpdateValueMarkChange(dvChild, tval, d_out, "", "", False)
                    ResetPoll(dvChild)
                Else
                    ' An invalid parse falls through to the same once-only invalid marking as a
                    ' short frame.
                    CorruptReport = True
                End If
            End If

            If CorruptReport Then
                If Not Util.DeviceInvalidValue(dvChild.dvRef) Then
                    ' corrupt report received, report it then use the invalid value method
                    If Util.OKToLog(dvChild) Then
                        Util.LogDevice(dvChild, "INVALID VALUE", "#000080", "#FF0000")
                    End If

                    Util.SetDeviceInvalidValue(dvChild.dvRef)
                End If
            End If

            If gDebugLog Then Util.LogDebugSNL("Set_New_Level FINISHING(C) " & SLD.ccType.ToString, Nothing, "")

        Catch tae As ThreadAbortException
        Catch ex As Exception
            Dim errMsg1 = "Set_New_Level (CLIMATE CONTROL SCHEDULE) Exception: " & ex.Message
            Util.LogError(errMsg1, Nothing, "")
            Util.LogDebugSNL(errMsg1, Nothing, "")

        End Try

    End Sub

    Private Sub Set_New_Level_Real_CC_DOOR_LOCK(ByRef SLD As SetLevelData, ByRef dvChild As clsZWaveDevice, ByRef dvParent As clsZWaveDevice)

        Dim CorruptReport As Boolean = False

        Try

            Dim DoorLockMode As Byte

            ' Byte 1 may be 1 or 3, and the lock mode is byte 2.
            If (Not (SLD.Frame Is Nothing) AndAlso SLD.Frame.Length > 2) Then
                If SLD.Frame(1) = &H1 Or SLD.Frame(1) = &H3 Then
                    DoorLockMode = SLD.Frame(2)
                Else
                    CorruptReport = True
                End If
            Else
                CorruptReport = True
            End If


            ' A corrupt report always exits early; it is logged only when not already marked.
            If CorruptReport Then
                If Not Util.DeviceInvalidValue(dvChild.dvRef) Then
                    ' corrupt report received, report it then use the invalid value method
                    If Util.OKToLog(dvChild) Then
                        Util.LogDevice(dvChild, "INVALID VALUE", "#000080", "#FF0000")
                    End If

                    Util.SetDeviceInvalidValue(dvChild.dvRef)
                End If

                ' exit the function
                Exit Sub
            End If

            Dim act As String = ""

            ' Each known mode gets a text label. An unknown mode marks the device invalid and
            ' exits only when the device was not already flagged. If it was, execution goes on,
            ' but the second Select matches nothing, so no value is written in either case.
            Select Case DoorLockMode
                Case 255
                    act = "Locked"
                Case 254
                    act = "UNKNOWN"
                Case 0
                    act = "Unlocked"
                Case 1
                    act = "Unlocked with Timeout"
                Case &H10
                    act = "Unlocked inside Door Handle"
                Case &H11
                    act = "Unlocked inside Door Handle with Timeout"
                Case &H20
                    act = "Unlocked outside Door Handle"
                Case &H21
                    act = "Unlocked outside Door Handle with Timeout"
                Case Else
                    If Not Util.DeviceInvalidValue(dvChild.dvRef) Then
                        ' corrupt report received, report it then use the invalid value method
                        If Util.OKToLog(dvChild) Then
                            Util.LogDevice(dvChild, "INVALID VALUE", "#000080", "#FF0000")
                        End If

                        Util.SetDeviceInvalidValue(dvChild.dvRef)

                        ' exit the function
                        Exit Sub
                    End If
            End Select

            ' This second Select limits the update to the listed modes, which are exactly the ones
            ' labelled above, so act is never written empty.
            Select Case DoorLockMode
                Case 0, 1, &H10, &H11, &H20, &H21, 254, 255


                    Util.UpdateValueMarkChange(dvChild, DoorLockMode, act, "", "", False)
                    ResetPoll(dvChild)


            End Select

            If gDebugLog Then Util.LogDebugSNL("Set_New_Level FINISHING(DOOR LOCK) " & SLD.ccType.ToString, Nothing, "")

        Catch tae As ThreadAbortException
        Catch ex As Exception
            Dim errMsg1 = "Set_New_Level (DOOR LOCK) Exception: " & ex.Message
            Util.LogError(errMsg1, Nothing, "")

        End Try

    End Sub

    Private Sub Set_New_Level_Real_CC_LOCK(ByRef SLD As SetLevelData, ByRef dvChild As clsZWaveDevice, ByRef dvParent As clsZWaveDevice)
        Dim CorruptReport As Boolean

        Try

            Dim LockStatus As Byte
            CorruptReport = False

            ' Byte 1 may be 1 or 3, and the lock status is byte 2.
            If (SLD.Frame IsNot Nothing AndAlso SLD.Frame.Length > 2) Then
                If SLD.Frame(1) = &H1 Or SLD.Frame(1) = &H3 Then
                    LockStatus = SLD.Frame(2)
                Else
                    CorruptReport = True
                End If
            Else
                CorruptReport = True
            End If

            ' Each branch also tests CorruptReport, because LockStatus stays 0 on a bad frame and
            ' would otherwise read as Unlocked. Only 1 (Locked, value 1.0) and 0 (Unlocked, value
            ' 0.0) are accepted, and any other status takes the invalid path.
            If LockStatus = &H1 And CorruptReport = False Then

                Util.UpdateValueMarkChange(dvChild, 1.0R, "Locked", "", "", False)
                ResetPoll(dvChild)

            ElseIf LockStatus = &H0 And CorruptReport = False Then

                Util.UpdateValueMarkChange(dvChild, 0.0R, "Unlocked", "", "", False)
                ResetPoll(dvChild)

            Else
                If Not Util.DeviceInvalidValue(dvChild.dvRef) Then
                    ' corrupt report received, report it then use the invalid value method
                    If Util.OKToLog(dvChild) Then
                        Util.LogDevice(dvChild, "INVALID VALUE", "#000080", "#FF0000")
                    End If

                    Util.SetDeviceInvalidValue(dvChild.dvRef)
                End If

            End If

            If gDebugLog Then Util.LogDebugSNL("Set_New_Level FINISHING(J) " & SLD.ccType.ToString, Nothing, "")


        Catch tae As ThreadAbortException
        Catch ex As Exception
            Dim errMsg1 = "Set_New_Level (LOCK) Exception: " & ex.Message
            Util.LogError(errMsg1, Nothing, "")
            Util.LogDebugSNL(errMsg1, Nothing, "")

        End Try

    End Sub


End Class

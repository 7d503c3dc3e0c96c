' Turns incoming Z-Wave report frames into HomeSeer device values for meter, meter pulse, scene
' activation, scene-off and screen reports, with one private handler per report kind in the
' partial clsZwave class. Each handler receives a SetLevelData carrying the raw frame and command
' class type, checks the frame's length and header, and decodes it, through ZWApplication helpers
' for meter frames and inline for scene and screen frames. It then writes the result with
' UpdateValueMarkChange, normally followed by ResetPoll. A frame that fails validation or decoding
' gives the device an INVALID VALUE log entry, written only while DeviceInvalidValue is not yet
' set for it. The meter handler also feeds electric readings to the HomeSeer energy API and keeps
' a meter-support object shared between a child device and its parent, while the scene handlers
' drive Cooper scene controller LEDs and the indicator queue.
Option Strict Off
Option Explicit On
Imports System.Threading
Imports Microsoft.VisualBasic.DateAndTime
Imports System.Text
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports Zensys.ZWave.Xml.Application
Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses
Imports HomeSeerAPI
Imports VB = Microsoft.VisualBasic

Partial Class clsZwave

    ''' <summary>
    ''' Handles a METER REPORT for one endpoint. The node ID comes from the parent device when one
    ''' is given, otherwise from SLD.zd, and stays 0 if neither exists. The passed dvChild is only a
    ''' starting point: after decoding, the device that is actually updated is looked up again by
    ''' node, endpoint, meter type and scale, so each report lands on the child that matches its
    ''' scale.
    ''' </summary>
    Private Sub Set_New_Level_Real_CC_METER(ByRef SLD As SetLevelData, ByRef dvChild As clsZWaveDevice, ByRef dvParent As clsZWaveDevice)
        Dim Amount_End As Double
        Dim Amount_Start As Double
        Dim Ab As Integer
        Dim IsClosure As Boolean
        Dim MeterScale As Byte
        Dim N As Byte
        Dim b As Boolean
        Dim tmp As String
        Dim MeterType As ZW_ConstantsEnums.METER_REPORT_METER_TYPE
        Dim MeterRate As ZW_ConstantsEnums.ZW_METER_RATES
        Dim MeterTypeSupported As Boolean

        N = 0
        If dvParent IsNot Nothing Then
            N = dvParent.Node_ID
        ElseIf SLD.zd IsNot Nothing Then
            N = SLD.zd.Node_ID
        End If

        Try
            If Globals.gDebugLog Then LogDebugSNL("Handling CLASS_METER for " & DeviceName(dvChild.dvRef) & " at Node " & N.ToString & ", EndPoint=" & SLD.Instance.ToString & ", Type=" & SLD.ccType.ToString)

            b = False
            ' Five bytes is the shortest frame accepted. Shorter frames, and frames whose first
            ' two bytes are not 50 and 2 (logged as not a METER REPORT), set b, which skips
            ' decoding and marks the device invalid further down.
            If SLD.Frame.Length < 5 Then
                LogDebugSNL("Frame for METER class is too short (" & SLD.Frame.Length.ToString & ") - will not be processed.")
                LogDebugSNL("Set_New_Level FINISHING(M-1) " & SLD.ccType.ToString)
                b = True
            Else
                If SLD.Frame(0) = 50 And SLD.Frame(1) = 2 Then
                Else
                    LogDebugSNL("Frame passed to Set_New_Level_Real_METER is not a METER REPORT frame: " & ZWaveAPI.Debug_Frame(SLD.Frame))
                    LogDebugSNL("Set_New_Level FINISHING(M-2) " & SLD.ccType.ToString)
                    b = True
                End If
            End If


            ' The decoder fills tmp with the scale text and fills MeterType, MeterRate,
            ' MeterScale, Ab and both amounts through its ByRef arguments; these defaults are what
            ' it starts from.
            tmp = ""
            MeterType = 0
            MeterRate = ZW_ConstantsEnums.ZW_METER_RATES.UNKNOWN
            MeterTypeSupported = False

            If b = False Then
                ' Handle_Meter_Report decodes the frame according to the child's command class
                ' version. A False return sets b, and on that path dvChild is still the device
                ' that was passed in, so that device is the one flagged invalid.
                If ZWApplication.Handle_Meter_Report(dvChild.ZWData.CommandClass_Version, SLD.Frame, Amount_Start, Amount_End, Ab, tmp, MeterScale, MeterType, MeterRate, dvChild) Then


                    ' dvChild is cleared and resolved again because the report may carry a
                    ' different scale than the device passed in. The parameter is ByRef, so the
                    ' caller's variable also ends up holding the device found here.
                    dvChild = Nothing

                    ' appMeterScale is the report's scale converted by
                    ' Util.Convert_Meter_Report_to_Support, and it is used later to look the scale
                    ' up in the supported-scales table.
                    Dim appMeterScale As Byte = Util.Convert_Meter_Report_to_Support(MeterType, MeterScale)

                    Try
                        ' An exception during the lookup is treated the same as no match.
                        dvChild = Find_Associated_Device_by_ccType_Type_Scale(N, SLD.ccType, SLD.Instance, Convert.ToInt32(MeterType), Convert.ToInt32(MeterScale))
                    Catch ex As Exception
                        dvChild = Nothing
                    End Try
                    ' Both failure exits return at once, so unlike a decode failure they do not
                    ' mark any device invalid and they skip the final debug line.
                    If dvChild Is Nothing Then
                        LogWarning("(1) Received a METER class report from node " & N.ToString & " for MT=" & MeterType.ToString & ", MST=" & MeterScale.ToString & ", but the corresponding child device could not be found.")
                        LogDebugSNL("Received a METER class report from node " & N.ToString & " for MT=" & MeterType.ToString & ", MST=" & MeterScale.ToString & ", but the corresponding child device could not be found.")
                        LogDebugSNL("Set_New_Level FINISHING(M-3) " & SLD.ccType.ToString)
                        Exit Sub
                    ElseIf dvChild.ZWData.ccs_Scale <> Convert.ToInt32(MeterScale) Then
                        LogWarning("(2) Received a METER class report from node " & N.ToString & " for MT=" & MeterType.ToString & ", MST=" & MeterScale.ToString & ", but the corresponding child device could not be found.")
                        LogDebugSNL("Received a METER class report from node " & N.ToString & " for MT=" & MeterType.ToString & ", MST=" & MeterScale.ToString & ", but the corresponding child device could not be found.")
                        LogDebugSNL("Set_New_Level FINISHING(M-4) " & SLD.ccType.ToString)
                        Exit Sub
                    End If

                    dvChild.ZWData.ScaleText = tmp

                    IsClosure = False
                    ' IsClosure is True only for command class versions above 1, and only then are
                    ' electric readings sent to the energy API below.
                    If dvChild.ZWData.CommandClass_Version > 1 Then IsClosure = True
                    If IsClosure = False And MeterTypeSupported = True Then IsClosure = True

                    ' Only an export/produced rate changes the text: a scale text "X" becomes "X
                    ' Produced". Import/consumed and any other rate keep the decoder's text
                    ' unchanged.
                    If MeterRate = ZW_ConstantsEnums.ZW_METER_RATES.IMPORT_CONSUMED Then
                    ElseIf MeterRate = ZW_ConstantsEnums.ZW_METER_RATES.EXPORT_PRODUCED Then
                        tmp = tmp & " Produced"
                    End If
                    dvChild.ZWData.ScaleText = tmp

                    ' The stored scale is set to the report's scale, which already had to match to
                    ' get past the check above.
                    dvChild.ZWData.ccs_Scale = MeterScale


                    ' Energy data is recorded only for electric meters at scale 0, from devices
                    ' with command class version 2 or above, and only when Ab is positive. Ab is
                    ' the number of seconds between the two decoded readings, as its use in the
                    ' TimeSpan below shows.
                    If (IsClosure And Ab > 0 And (MeterType = ZW_ConstantsEnums.METER_REPORT_METER_TYPE.Electric_meter)) Then

                        If MeterScale = 0 Then

                            ' Energy direction 2 is used for export/produced readings and
                            ' direction 1 for every other rate.
                            Dim eData As New EnergyAPIModule.EnergyData(IIf(MeterRate = ZW_ConstantsEnums.ZW_METER_RATES.EXPORT_PRODUCED, CType(2, EnergyAPIModule.enumEnergyDirection), CType(1, EnergyAPIModule.enumEnergyDirection)))
                            Try
                                ' The amount is the difference between the two decoded readings,
                                ' and a difference beyond 20 in either direction is dropped.
                                ' Example: Amount_Start 105.3 and Amount_End 100.0 give 5.3, which
                                ' is kept; 130 and 100 give 30, which is discarded.
                                eData.Amount = CDbl(Amount_Start - Amount_End)
                                eData.Amount_End = Date.Now
                                If eData.Amount > 20 Then
                                ElseIf eData.Amount < 0 AndAlso Math.Abs(eData.Amount) > 20 Then
                                Else
                                    ' The interval is back-dated by Ab seconds from now, so Ab =
                                    ' 300 gives a start time five minutes before the end time.
                                    eData.Amount_Start = Date.Now.Subtract(New TimeSpan(0, 0, Ab))
                                    eData.dvRef = dvChild.dvRef
                                    eData.Rate = IIf(dvChild.ZWData.Meter_Energy_Rate = 0, 0, dvChild.ZWData.Meter_Energy_Rate)

                                    ' If HomeSeer rejects the data, the device is set up for
                                    ' energy with Devices_70_DoEnergyDevice and the add is tried
                                    ' once more before a warning is logged.
                                    If Not hs.Energy_AddData(dvChild.dvRef, eData) Then
                                        Devices_70_DoEnergyDevice(dvChild)
                                        If Not hs.Energy_AddData(dvChild.dvRef, eData) Then
                                            LogWarning("Failed to add energy data received for " & DeviceName(dvChild) & " to HomeSeer.")
                                        End If
                                    End If
                                End If
                            Catch ex As Exception
                                LogError("Exception adding energy data received for " & DeviceName(dvChild) & " to HomeSeer.")
                            End Try
                        End If
                    End If


                    ' The meter support object is found in this order: the child's own, then the
                    ' parent's, then one built from the child's stored Support_Byte, and last one
                    ' built from a fresh METER_SUPPORTED GET to the node. A newly built object is
                    ' also stored on the parent so its other children can reuse it.
                    If dvChild.ZWData.Meter_Support_Obj Is Nothing Then
                        If dvParent IsNot Nothing Then
                            dvChild.ZWData.Meter_Support_Obj = dvParent.ZWData.Meter_Support_Obj
                        End If
                    End If

                    If dvChild.ZWData.Meter_Support_Obj Is Nothing Then
                        Dim UsingAppData As Boolean = False
                        ' Fewer than four stored support bytes counts as having no data and
                        ' triggers a query to the device.
                        If dvChild.ZWData.Support_Byte Is Nothing Then
                            UsingAppData = True
                        ElseIf dvChild.ZWData.Support_Byte.Length < 4 Then
                            UsingAppData = True
                        End If

                        If UsingAppData Then
                            Dim AppSupportedError As Boolean = False

                            If AppSupportedError = False Then
                                Dim appSupported() As Byte = Nothing
                                ' Sends a request to the device for this node and endpoint. A null
                                ' result or fewer than four bytes leaves no support object, so the
                                ' next report goes through these steps again.
                                appSupported = dvChild.API.App.METER_METER_SUPPORTED_GET(N, SLD.Instance)
                                If appSupported IsNot Nothing Then
                                    If appSupported.Length < 4 Then
                                        AppSupportedError = True
                                    End If
                                Else
                                    AppSupportedError = True
                                End If
                                Dim Meter_Support_New As New clsMETER_SUPPORTED
                                If AppSupportedError = False Then
                                    ' The bytes are parsed by assigning them through the
                                    ' version-indexed property, and only a Populated result is
                                    ' kept. The queried bytes are then saved in Support_Byte, so
                                    ' later reports can build the object without another query.
                                    Meter_Support_New(dvChild.ZWData.CommandClass_Version) = appSupported
                                    If Meter_Support_New.Populated Then
                                        dvChild.ZWData.Support_Byte = appSupported
                                        dvChild.ZWData.ccs_Type = Convert.ToByte(Meter_Support_New.Meter_Type)
                                        dvChild.ZWData.ccs_Scale = Convert.ToByte(MeterScale)
                                        dvChild.ZWData.Meter_Support_Obj = Meter_Support_New

                                        If dvParent IsNot Nothing Then
                                            dvParent.ZWData.Meter_Support_Obj = Meter_Support_New
                                        End If
                                    Else
                                        AppSupportedError = True
                                    End If
                                End If
                            End If

                        Else
                            Dim Meter_Support_New As New clsMETER_SUPPORTED

                            ' Same parsing as above, this time from the bytes the device already
                            ' holds.
                            Meter_Support_New(dvChild.ZWData.CommandClass_Version) = dvChild.ZWData.Support_Byte
                            If Meter_Support_New.Populated Then

                                dvChild.ZWData.ccs_Type = Convert.ToByte(Meter_Support_New.Meter_Type)
                                dvChild.ZWData.ccs_Scale = Convert.ToByte(MeterScale)
                                dvChild.ZWData.Meter_Support_Obj = Meter_Support_New

                                If dvParent IsNot Nothing Then
                                    dvParent.ZWData.Meter_Support_Obj = Meter_Support_New
                                End If
                            End If
                        End If
                    End If
                    If dvChild.ZWData.Meter_Support_Obj IsNot Nothing Then
                        ' When the support table marks the report's scale as accumulated,
                        ' ZWData.ScaleText gains " (Accu.)". tmp does not get that suffix, so the
                        ' HomeSeer device scale text set below omits it.
                        If dvChild.ZWData.Meter_Support_Obj.Scale_Supported(appMeterScale) = ZW_ConstantsEnums.ZW_METER_SCALE_SUPPORTED_VALUES.ACCUMULATED Then
                            dvChild.ZWData.ScaleText &= " (Accu.)"
                        End If
                    End If

                    Try
                        ' A failure setting the HomeSeer scale text is written only to the debug
                        ' log and does not stop the value update.
                        If dvChild.HSDV IsNot Nothing Then
                            dvChild.HSDV.ScaleText(hs) = tmp
                        End If
                    Catch ex As Exception
                        LogDebugSNL("Exception setting ScaleText for " & DeviceName(dvChild) & " to " & tmp & ": " & ex.Message)
                    End Try


                    ' Update Value
                    Call UpdateValueMarkChange(dvChild, Amount_Start, Amount_Start.ToString & " (" & Amount_Start.ToString & " " & tmp & ")")
                    ResetPoll(dvChild)

                Else
                    b = True
                End If
            End If


            ' b is set by a short frame, a wrong header or a failed decode. The invalid-value
            ' entry is logged only while the device is not already flagged, so a run of bad frames
            ' is logged once.
            If b = True Then
                If Not DeviceInvalidValue(dvChild.dvRef) Then
                    If OKToLog(dvChild) Then LogDevice(dvChild, "INVALID VALUE", "#000080", "#FF0000")
                    SetDeviceInvalidValue(dvChild.dvRef)
                End If
            End If

            If Globals.gDebugLog Then LogDebugSNL("Set_New_Level FINISHING(M) " & SLD.ccType.ToString)

        Catch ex As Threading.ThreadAbortException
        Catch ex As Exception
            Dim msg As String
            msg = "Set_New_Level (METER) Exception: " & ex.Message
            LogError(msg)
            LogDebugSNL(msg)
        End Try
    End Sub
    ''' <summary>
    ''' Handles a METER_PULSE report. A frame longer than two bytes is decoded by
    ''' ZWApplication.Handle_Meter_Pulse into a pulse count, which becomes the device value; a
    ''' decoded 1520 is shown as "Pulse Count of 1520". A null or short frame, a False return or a
    ''' decoding exception marks the device invalid instead.
    ''' </summary>
    Private Sub Set_New_Level_Real_CC_METER_PULSE(ByRef SLD As SetLevelData, ByRef dvChild As clsZWaveDevice, ByRef dvParent As clsZWaveDevice)
        Dim b As Boolean
        Dim myValue As Double
        Dim Msg As String

        Try
            b = False


            If (SLD.Frame IsNot Nothing AndAlso SLD.Frame.Length > 2) Then
                Try
                    If Not ZWApplication.Handle_Meter_Pulse(SLD.Frame, myValue) Then
                        b = True
                    End If
                Catch ex As Exception
                    LogDebugSNL("In Set New Level, exception converting METER_PULSE data bytes to value.  Data=" & ZWaveAPI.Debug_Frame(SLD.Frame) & ", Exception=" & ex.Message)
                    b = True
                End Try
            Else
                b = True
            End If

            If b = True Then
                If Not DeviceInvalidValue(dvChild.dvRef) Then
                    If OKToLog(dvChild) Then LogDevice(dvChild, "INVALID VALUE", "#000080", "#FF0000")
                    SetDeviceInvalidValue(dvChild.dvRef)
                End If
            Else
                ' Update Value
                Call UpdateValueMarkChange(dvChild, myValue, "Pulse Count of " & myValue.ToString)
                ResetPoll(dvChild)
            End If

            If Globals.gDebugLog Then LogDebugSNL("Set_New_Level FINISHING(B-MP) " & SLD.ccType.ToString)

        Catch ex As Threading.ThreadAbortException
        Catch ex As Exception
            Msg = "Set_New_Level (METER PULSE) Exception: " & ex.Message
            LogError(Msg)
            LogDebugSNL(Msg)
        End Try
    End Sub
    ''' <summary>
    ''' Handles Scene Activation and Scene Controller reports. The scene number is read from
    ''' Frame(2) and is accepted only when ccType is 43 or 45 and Frame(1) is 1. Any other type, a
    ''' frame shorter than three bytes, or a scene of 0 marks the device invalid.
    ''' </summary>
    Private Sub Set_New_Level_Real_CC_SCENE(ByRef SLD As SetLevelData, ByRef dvChild As clsZWaveDevice, ByRef dvParent As clsZWaveDevice)
        Dim b As Boolean
        Dim Scene As Byte
        Dim LogZWPollErrors As Boolean = True
        If Me.MyNetwork IsNot Nothing Then LogZWPollErrors = Me.MyNetwork.gLogZWPollErrors

        ' Handles Scene Activation CCs (Such as Scene Activation Set for Aeon Labs Minimote), 
        ' and Scene Controller values (such as Scene Activation for Aeon Labs MiniMote)
        Try
            b = False
            Scene = 0
            If SLD.Frame IsNot Nothing AndAlso SLD.Frame.Length > 2 Then
                ' Process Button on SLD.Frame(2)
                If (SLD.ccType = CType(43, Zensys.ZWave.CommandClasses.Types) Or SLD.ccType = CType(45, Zensys.ZWave.CommandClasses.Types)) And SLD.Frame(1) = 1 Then
                    Scene = SLD.Frame(2)
                Else
                    b = True
                End If
            Else
                b = True
            End If
            ' Scene 0 is rejected, so only scenes 1 to 255 reach the device update.
            If Scene = 0 Then b = True
            If Scene > 0 And b = False Then
                ' For an Aeon Minimote the button number is written and then reset to 0 with empty
                ' text at once, so pressing the same button twice still produces two value
                ' changes.
                If IsAeonMinimote(dvChild) Then
                    Call UpdateValueMarkChange(dvChild, Scene, "Button Pressed")
                    Call UpdateValueMarkChange(dvChild, 0, "")
                    ResetPoll(dvChild)
                Else
                    ' Other controllers show 255 for Scene On. After a one-second pause that
                    ' blocks this thread, each Cooper scene controller in the network whose
                    ' HomeScene equals this scene, other than the reporting device, gets its LED
                    ' set through Set_Cooper_LEDs.
                    Call UpdateValueMarkChange(dvChild, 255, "Scene On")
                    ResetPoll(dvChild)

                    Thread.Sleep(1000)
                    ' Iterate through entire network looking for Cooper Scene Controlers
                    ' used to determine scene status
                    Dim MyDevices As List(Of clsZWaveDevice) = Nothing
                    Dim zwNet As clsZWNetwork_V3dot0 = Me.MyNetwork
                    ' The device list is taken from this class's network object.
                    MyDevices = zwNet.MyDevices
                    Dim rDevice As clsZWaveDevice
                    Dim i As Integer
                    For Each rDevice In MyDevices
                        ' Null entries in the device list are skipped.
                        If rDevice Is Nothing Then
                        ElseIf Me.IsCooperSceneController(rDevice) Then
                            ' See if device is having to possibly jigger with it's zdata.Status variable 
                            If rDevice.ZWData.Scene IsNot Nothing Then
                                If Scene <> 0 And rDevice.ZWData.Scene.HomeScene = Scene Then
                                    ' This may be a bit cart before the  horse, but go ahead and set LED
                                    If (rDevice.dvRef <> dvChild.dvRef) Then
                                        ' Need to determine if status or actually doing On/Off at this point.  
                                        Dim bf As Boolean = True
                                        Set_Cooper_LEDs(rDevice, bf, False, False)
                                        i = 0
                                    End If
                                End If
                            End If
                        End If
                    Next rDevice
                End If
            End If

            ' Any rejected frame or a scene of 0 ends up here.
            If b = True Then
                If Not DeviceInvalidValue(dvChild.dvRef) Then
                    If OKToLog(dvChild) Then LogDevice(dvChild, "INVALID VALUE", "#000080", "#FF0000")
                    SetDeviceInvalidValue(dvChild.dvRef)
                End If
            End If

            If Globals.gDebugLog Then LogDebugSNL("Set_New_Level FINISHING(D) " & SLD.ccType.ToString)

        Catch ex As Threading.ThreadAbortException
        Catch ex As Exception
            Dim msg As String
            msg = "Set_New_Level (SCENE ACTIVATION/CONTROLLER) Exception: " & ex.Message
            LogError(msg)
            LogDebugSNL(msg)
        End Try
    End Sub
    ''' <summary>
    ''' Handles the end of a scene for one button device. The parent is the device itself when its
    ''' PARENT flag is set, otherwise the result of GetParent. A missing child or parent exits with
    ''' only a debug note. LastSceneLevel and LastSceneSet are cleared before any device work is
    ''' done.
    ''' </summary>
    Private Sub Set_New_Level_Real_CC_SCENE_OFF(ByRef SLD As SetLevelData, ByRef dvChild As clsZWaveDevice)
        Dim LogZWPollErrors As Boolean = True
        If Me.MyNetwork IsNot Nothing Then LogZWPollErrors = Me.MyNetwork.gLogZWPollErrors
        Dim dvParent As clsZWaveDevice = Nothing

        Try
            If dvChild Is Nothing Then
                LogDebugSNL("Set New Level SCENE OFF Error - dvChild is NOTHING")
                Exit Sub
            End If
            If dvChild.PARENT Then
                dvParent = dvChild
            Else
                Try
                    dvParent = dvChild.GetParent
                Catch ex As Exception
                    dvParent = Nothing
                End Try
            End If
            If dvParent Is Nothing Then
                LogDebugSNL("Set New Level SCENE OFF Error - dvParent is NOTHING")
                Exit Sub
            End If

            LastSceneLevel = 0
            LastSceneSet = 0
            Dim IsPoll As Boolean = False

            ' A device that is not a Cooper controller simply takes value 0 with "Scene Off". For
            ' a Cooper controller, the indicator state is first read from the parent node, waiting
            ' for the answer.
            If Me.IsCooperSceneController(dvParent) Then
                If Not dvParent Is Nothing Then
                    Dim i As Integer = dvParent.API.App.INDICATOR_INDICATOR_GET_queued(dvParent.Node_ID, ZW_ConstantsEnums.eWaitOrNot.Wait, False)
                    ' A negative result means the indicator could not be read. In that case the
                    ' parent and its associated devices are passed to Cooper_Indicator_Enqueue for
                    ' a later attempt, and the child value is left unchanged for now. Errors while
                    ' finding devices or enqueuing are swallowed.
                    If i < 0 Then
                        If LogZWPollErrors Then LogWarning("Received indication of a scene being activated on a Cooper controller, but could not get the indicator status. Command will be re-queued. (" & Util.DeviceName(dvParent) & ")")
                        LogDebugSNL("Received indication of a scene being activated on a Cooper controller, but could not get the indicator status. (" & Util.DeviceName(dvParent) & ")")

                        Dim resultDevice As clsZWaveDevice = Nothing
                        Dim resultDevices() As clsZWaveDevice = Nothing
                        Try
                            resultDevices = ZWave_Utils.Find_Associated_Devices_Device(dvParent.Node_ID, dvParent)
                        Catch ex As Exception
                            resultDevices = Nothing
                        End Try
                        If resultDevices IsNot Nothing Then
                            If resultDevices.Length > 0 Then
                                Try
                                    Dim nData As New clsZWCI_Data
                                    nData.dvParent = dvParent
                                    nData.Kids = resultDevices
                                    dvParent.API.Cooper_Indicator_Enqueue(nData)
                                Catch ex As Exception
                                End Try
                            End If
                        End If

                    Else
                        Dim LedBitPosition As Integer
                        ' The indicator value is a bit mask with one bit per button: Scene_Button
                        ' 1 tests bit 1, button 3 tests bit 4 and button 5 tests bit 16. Example:
                        ' i = 5 (bits 1 and 4) with Scene_Button 2 tests bit 2, which is clear, so
                        ' the child is set to 0 Scene Off; with Scene_Button 3 the report is
                        ' ignored.
                        LedBitPosition = CType(2 ^ (dvChild.ZWData.Scene_Button - 1), Integer)
                        If i And LedBitPosition Then
                            ' Can ignore reports of a scene that was already enabled
                        Else
                            Call UpdateValueMarkChange(dvChild, 0, "Scene Off")
                            ResetPoll(dvChild)
                        End If
                    End If
                Else
                    Call UpdateValueMarkChange(dvChild, 0, "Scene Off")
                    ResetPoll(dvChild)
                End If
            Else
                Call UpdateValueMarkChange(dvChild, 0, "Scene Off")
                ResetPoll(dvChild)
            End If

            If Globals.gDebugLog Then LogDebugSNL("Set_New_Level FINISHING(D) " & SLD.ccType.ToString)

        Catch ex As Threading.ThreadAbortException
        Catch ex As Exception
            Dim msg As String
            msg = "Set_New_Level (SCENE ACTIVATION/CONTROLLER) Exception: " & ex.Message
            LogError(msg)
            LogDebugSNL(msg)
        End Try
    End Sub
    ''' <summary>
    ''' Handles a screen meta-data report and publishes the screen text as the HomeSeer device
    ''' string, in HTML with one &lt;br&gt; per line. Frames that are null or shorter than seven
    ''' bytes are invalid and clear the device string.
    ''' </summary>
    Private Sub Set_New_Level_Real_CC_SCREEN_MD(ByRef SLD As SetLevelData, ByRef dvChild As clsZWaveDevice, ByRef dvParent As clsZWaveDevice)
        Dim b As Boolean
        Dim ScreenType As Integer
        Dim tmp As String

        Try
            tmp = ""
            ' The device's misc flag 131072 is set on every report, before the frame is validated.
            If dvChild.HSDV IsNot Nothing Then dvChild.HSDV.MISC_Set(hs, CType(131072, Enums.dvMISC))

            b = False
            If SLD.Frame Is Nothing Then
                b = True
            Else
                If SLD.Frame.Length < 7 Then
                    b = True
                End If
            End If

            If b = False Then
                ' Header Field, Header Type
                ScreenType = CByte(SLD.Frame(2) >> 3) And &H7

                ' Type 7 stores 7 as the value and returns at once, without ResetPoll and without
                ' changing the device string.
                If ScreenType = 7 Then
                    If Globals.gDebugLog Then LogDebugSNL("Set_New_Level FINISHING(E-1) " & SLD.ccType.ToString)

                    Call UpdateValueMarkChange(dvChild, ScreenType, "")
                    Exit Sub
                ElseIf ScreenType <= 2 Then
                    Dim lx As Integer = 3

                    Dim sSR(16) As String
                    Dim sRows As Integer = 0
                    ' Number of Rows
                    Dim Lines_Found As Integer = 0

                    Do
                        Dim X2 As Integer
                        X2 = SLD.Frame(lx) And &HF
                        Dim tm As New StringBuilder
                        If SLD.Frame(lx + 1) > 0 Then
                            For Index As Integer = 1 To SLD.Frame(lx + 1)
                                ' The leading spaces become &nbsp; so the HTML output keeps the
                                ' column offset.
                                tm.Append("&nbsp;")
                            Next
                        End If
                        ' For each character in data
                        Dim sLine As New StringBuilder
                        For SR As Integer = 0 To SLD.Frame(lx + 2) - 1
                            ' Each byte becomes a character with Chr, and the text is then
                            ' HTML-encoded so characters such as < show up literally in the
                            ' output.
                            sLine.Append(Chr(SLD.Frame(lx + 3 + SR)))
                        Next
                        tm.Append(System.Net.WebUtility.HtmlEncode(sLine.ToString))
                        ' A later record with the same line number replaces the earlier one.
                        sSR(X2) = tm.ToString
                        sRows += 1
                        ' Each line of data consumes 3 bytes (Command Info, Column, and Length)
                        ' Plus xs bytes declared for the length of the data.
                        lx += (SLD.Frame(lx + 2) + 3)
                    Loop Until lx >= SLD.Frame.Length - 1

                    Dim sTMP As New StringBuilder
                    For i As Integer = 0 To 16
                        If Lines_Found >= sRows Then
                            Exit For
                        End If
                        If sSR(i) <> "" Then
                            sTMP.Append(sSR(i) & "<br>")
                            Lines_Found += 1
                        Else
                            sTMP.Append("<br>")
                        End If
                    Next
                    tmp = sTMP.ToString
                Else
                    ' Reserved
                    tmp = "(Invalid Screen Settings: " & ScreenType.ToString & ")"
                    ScreenType = -1

                    b = True
                End If

            End If

            ' An invalid frame clears the device string before the device is flagged. A valid
            ' frame stores the screen type as the value and the HTML text as the device string.
            If b Then
                hs.SetDeviceString(dvChild.dvRef, "", True)
                If Not DeviceInvalidValue(dvChild.dvRef) Then
                    If OKToLog(dvChild) Then LogDevice(dvChild, "INVALID VALUE", "#000080", "#FF0000")
                    SetDeviceInvalidValue(dvChild.dvRef)
                End If
            Else
                ' Update Value
                Call UpdateValueMarkChange(dvChild, ScreenType, ScreenType.ToString)
                ResetPoll(dvChild)
                hs.SetDeviceString(dvChild.dvRef, tmp, True)
            End If

            If Globals.gDebugLog Then LogDebugSNL("Set_New_Level FINISHING(E) " & SLD.ccType.ToString)

        Catch ex As Threading.ThreadAbortException
        Catch ex As Exception
            Dim msg As String
            msg = "Set_New_Level (SCREEN MD) Exception: " & ex.Message
            LogError(msg)
            LogDebugSNL(msg)
        End Try
    End Sub

End Class

' Turns incoming Z-Wave report frames into device values and status text. The reports handled are
' door lock logging, thermostat fan mode, fan state, mode, operating state, setback and setpoint,
' plus a motion/sensor report for two manufacturer IDs. Each handler checks and decodes its frame,
' then either calls UpdateValueMarkChange followed by ResetPoll, or flags the device as invalid
' once. Thread aborts are swallowed silently and other exceptions go to the error and debug logs.
' SyncPolling is separate: it recomputes every network device's poll counter from its stored poll
' changes and poll rate.
Imports System.Net
Imports System.Net.Sockets
Imports System.IO.Ports
Imports System.Threading
Imports HomeSeerAPI
Imports HomeSeerAPI.VSVGPairs
Imports Scheduler
Imports HomeSeer.Source.ZWaveRFBase.ZWaveUse.ZWaveOperation

Imports Zensys
Imports Zensys.ZWaveTools
Imports ZW_ConstantsEnums

Partial Class clsZwave

#Region "CSrv_Version1 L"

    ''' <summary>
    ''' Decodes a door lock logging record report into a numeric event type, an event name and extra
    ''' display text for zd. Null arguments and frames of another command class return quietly
    ''' without marking the device invalid.
    ''' </summary>
    Private Sub Set_New_Level_Real_CC_DOOR_LOCK_LOGGING(ByRef SLD As SetLevelData, ByRef zd As clsZWaveDevice)

        '  SLD.Frame(0) = 0x4C  0   command class door lock logging
        '  SLD.Frame(1) = 0x04  1   command door lock logging recordd reports

        '   0x00   = door unlocked
        '   0x01   = door unlocked with timeout 
        '   0x10   = door unlocked Inside
        '   0x11   = door unlocked Inside with timeout

        ' event is from ZW_Common_CmdTypes.pdf


        If SLD Is Nothing Then Exit Sub
        If zd Is Nothing Then Exit Sub

        ' Starts as True, so any path that leaves the inner Try without reaching an explicit False
        ' (including an exception) ends with the device flagged invalid.
        Dim do_error As Boolean = True

        Try

            If SLD.Frame Is Nothing Then Exit Sub
            If SLD.Frame.Length < 1 Then Exit Sub

            ' Only command class 0x4C with command 0x04 is handled here; anything else returns
            ' without touching the device.
            If Not SLD.Frame(0) = &H4C Then Exit Sub
            If Not SLD.Frame(1) = &H4 Then Exit Sub

            Dim dOK As Boolean
            Dim iEventType As Double

            Dim iV As Double = zd.devValue

            Dim RecordData_OK As Boolean = True
            Dim EventType As ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT
            Dim UserCode As Byte
            Dim bRecordNumber As Byte
            Dim EventData As Byte

            Dim EventLog_Datetime As System.DateTime = Nothing
            Dim diff As TimeSpan

            Dim CurrentLog As Byte() = Nothing

            Dim s() As String

            Dim event_name As String

            Try



                ' The helper fills the record number, timestamp, event type, user code, event data
                ' and current log through its output arguments; a False result counts as a decode
                ' failure and jumps to the invalid-value handling.
                dOK = ZWApplication.Handle_Door_Lock_Logging_Record_Report(SLD.Frame, RecordData_OK, bRecordNumber, EventLog_Datetime, EventType, UserCode, EventData, CurrentLog)
                If dOK = False Then
                    do_error = True
                    GoTo SNL_END_1
                End If

                If RecordData_OK = True Then


                    ' For devices whose Manufacturer_ID is not 0x90, this branch logs a warning,
                    ' stores -1000 with empty text and stops as a successful, non-error outcome.
                    ' Devices with ID 0x90 fall through and decode normally.
                    If Not zd.ZWRoot.Manufacturer_ID = &H90 Then

                        If OKToLog(zd) Then
                            LogWarning("Received a Door Lock Logging record report, but there was no record data at the requested record location for " & Util.DeviceName(zd), Nothing, "")
                        End If

                        ' -1000 is written as the device value in this case, so the device never
                        ' shows a stale event.
                        UpdateValueMarkChange(zd, -1000, "", "", "", False)
                        ResetPoll(zd)
                        do_error = False
                        GoTo SNL_END_1

                    End If



                End If


                ReDim s(0)

                ' A timestamp left at DateTime.MinValue means none was supplied, so the extra
                ' display line starts empty and only carries the user code.
                If EventLog_Datetime = System.DateTime.MinValue Then
                    s(0) = ""
                Else

                    diff = New TimeSpan(1, 0, 0, 0)


                    ' Picks the wording by calendar day, not by elapsed hours. An event at 23:50
                    ' yesterday reads " Yesterday at " followed by the long time string, and one
                    ' from three days ago reads " on " plus the short date. Both use the current
                    ' culture's formats.
                    If EventLog_Datetime.Date = Date.Today Then
                        s(0) = " Today at "
                    Else
                        If EventLog_Datetime.Date = DateTime.Now.Subtract(diff).Date Then
                            s(0) = " Yesterday at "
                        Else
                            s(0) = " on " & EventLog_Datetime.ToShortDateString & " at "
                        End If
                    End If

                    s(0) &= EventLog_Datetime.ToLongTimeString


                End If

                ' The enum's byte value becomes the device value, so the device stores the raw
                ' event code and event_name supplies the readable text.
                iEventType = CType(EventType, Byte)



                s(0) &= " User Code=" & UserCode.ToString


                ' The one-element array is attached as additional display data. Failures here are
                ' ignored so they cannot stop the value update below.
                If zd.HSDV IsNot Nothing Then
                    Try
                        zd.HSDV.AdditionalDisplayData(hs) = s
                    Catch ex As Exception

                    End Try
                End If

                event_name = ""

                ' If the name lookup throws, a fixed error text is shown, but the numeric event
                ' type is still stored.
                Try
                    event_name = ZWave_Utils.DOOR_LOCK_LOGGING_EVENT_Name(EventType)

                Catch ex As Exception
                    event_name = "ERROR DECODING EVENT TYPE"

                End Try

                UpdateValueMarkChange(zd, iEventType, event_name, "", "", False)
                ResetPoll(zd)

                do_error = False


' Target of the GoTo jumps; the invalid-value check after the Try decides the outcome from
' do_error alone.
SNL_END_1:
            Catch ex As Exception
                do_error = True
            End Try


            ' Marks the device invalid only if it is not already flagged, so a run of bad reports
            ' logs "INVALID VALUE" once rather than once per report.
            If do_error = True Then
                If DeviceInvalidValue(zd.dvRef) = False Then
                    If OKToLog(zd) Then
                        LogDevice(zd, "INVALID VALUE", "#000080", "#FF0000")
                    End If
                    Util.SetDeviceInvalidValue(zd.dvRef)
                End If
            End If

        Catch exta As Threading.ThreadAbortException
        Catch ex As Exception
            ' Errors outside the inner Try, such as in the invalid-value marking itself, are
            ' reported here without changing the device.
            Dim s As String = "Set_New_Level (DOOR LOCK LOGGING) Exception: " & ex.Message
            LogError(s, Nothing, "")
            LogDebugSNL(s, Nothing, "")
        End Try

    End Sub

    ''' <summary>
    ''' Reads the fan mode byte from frame position 2. A missing frame, a frame of fewer than 3
    ''' bytes, or a value above 10 flags dvChild invalid; otherwise it stores the mode with its enum
    ''' name. dvParent is not used.
    ''' </summary>
    Private Sub Set_New_Level_Real_CC_THERMOSTAT_FAN_MODE(ByRef SLD As SetLevelData, ByRef dvChild As clsZWaveDevice, ByRef dvParent As clsZWaveDevice)


        Dim do_error As Boolean = False
        Dim devstatus As Byte

        Try

            If SLD.Frame IsNot Nothing Then
                If SLD.Frame.Length > 2 Then
                    devstatus = SLD.Frame(2)
                Else
                    do_error = True
                End If
            Else
                do_error = True
            End If

            ' When the frame was too short, devstatus keeps its default of 0 and passes this test,
            ' but do_error is already True.
            If devstatus > 10 Then do_error = True


            If do_error = True Then

                Dim dVal As Double = devstatus
                ' Same flag-once pattern as the other handlers: logging and SetDeviceInvalidValue
                ' happen only on the transition into the invalid state.
                If DeviceInvalidValue(dvChild.dvRef) = False Then
                    If OKToLog(dvChild) Then
                        LogDevice(dvChild, "INVALID VALUE", "#000080", "#FF0000")
                    End If
                    Util.SetDeviceInvalidValue(dvChild.dvRef)
                End If

            Else

                Dim dVal As Double


                ' Because values above 10 were rejected, masking with 15 leaves the value
                ' unchanged; for example 10 stays 10 and 3 stays 3.
                dVal = CType(devstatus And 15, [Double])

                Dim fan_mode As ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type
                ' The unmasked byte is cast to the fan mode enum, so the status text shows the
                ' enum member name, or the number if no member matches.
                fan_mode = devstatus

                UpdateValueMarkChange(dvChild, dVal, "Fan Mode " & fan_mode.ToString, "", "", False)

                ResetPoll(dvChild)

            End If


            ' Logged only with debug logging on; the same "FINISHING(B)" marker is written by
            ' several handlers, so the ccType text tells them apart.
            If gDebugLog = True Then
                LogDebugSNL("Set_New_Level FINISHING(B) " & SLD.ccType.ToString, Nothing, "")
            End If


        Catch extb As System.Threading.ThreadAbortException
        Catch ex As Exception
            Dim s As String = "Set_New_Level (THERMOSTAT FAN MODE) Exception: " & ex.Message
            LogError(s, Nothing, "")
            LogDebugSNL(s, Nothing, "")
        End Try
    End Sub

    ''' <summary>
    ''' Reads the fan state byte at frame position 2 and accepts 0 to 8; anything larger, or a short
    ''' or missing frame, flags dvChild invalid.
    ''' </summary>
    Private Sub Set_New_Level_Real_CC_THERMOSTAT_FAN_STATE(ByRef SLD As SetLevelData, ByRef dvChild As clsZWaveDevice, ByRef dvParent As clsZWaveDevice)

        Dim do_error As Boolean = False
        Dim devstatus As Byte

        Try

            If SLD.Frame IsNot Nothing Then
                If SLD.Frame.Length > 2 Then
                    devstatus = SLD.Frame(2)
                Else
                    do_error = True
                End If
            Else
                do_error = True
            End If

            If devstatus > 8 Then do_error = True


            If do_error = True Then

                Dim dVal As Double = devstatus
                If DeviceInvalidValue(dvChild.dvRef) = False Then
                    If OKToLog(dvChild) Then
                        LogDevice(dvChild, "INVALID VALUE", "#000080", "#FF0000")
                    End If
                    Util.SetDeviceInvalidValue(dvChild.dvRef)
                End If

            Else

                Dim dVal As Double


                ' After the range check the mask has no effect; a state of 5 is stored as 5 and
                ' shown as "Fan State 5" with no name lookup.
                dVal = CType(devstatus And 15, [Double])


                UpdateValueMarkChange(dvChild, dVal, "Fan State " & dVal.ToString, "", "", False)

                ResetPoll(dvChild)

            End If


            If gDebugLog = True Then
                LogDebugSNL("Set_New_Level FINISHING(B) " & SLD.ccType.ToString, Nothing, "")
            End If


        Catch extb As System.Threading.ThreadAbortException
        Catch ex As Exception
            Dim s As String = "Set_New_Level (THERMOSTAT FAN STATE) Exception: " & ex.Message
            LogError(s, Nothing, "")
            LogDebugSNL(s, Nothing, "")
        End Try

    End Sub

    ''' <summary>
    ''' Accepts only frames whose command byte (position 1) is 1 or 3, and takes the mode from the
    ''' low four bits of position 2. Modes above 13 are rejected.
    ''' </summary>
    Private Sub Set_New_Level_Real_CC_THERMOSTAT_MODE(ByRef SLD As SetLevelData, ByRef dvChild As clsZWaveDevice, ByRef dvParent As clsZWaveDevice)


        Dim do_error As Boolean = False
        Dim devstatus As Byte

        Try


            If SLD.Frame IsNot Nothing Then
                If SLD.Frame.Length > 2 Then
                    If SLD.Frame(1) = 1 Or SLD.Frame(1) = 3 Then
                        ' Only the low nibble is kept; for example a byte of 0x21 gives mode 1,
                        ' and the upper four bits are discarded before validation.
                        devstatus = SLD.Frame(2) And 15
                    Else
                        do_error = True
                    End If

                Else
                    do_error = True
                End If
            Else
                do_error = True
            End If

            ' The mask caps devstatus at 15, so this check rejects only 14 and 15.
            If devstatus > 13 Then do_error = True


            If do_error = True Then

                Dim dVal As Double = devstatus
                If DeviceInvalidValue(dvChild.dvRef) = False Then
                    If OKToLog(dvChild) Then
                        LogDevice(dvChild, "INVALID VALUE", "#000080", "#FF0000")
                    End If
                    Util.SetDeviceInvalidValue(dvChild.dvRef)
                End If

            Else

                Dim dVal As Double
                dVal = devstatus

                Dim mode_type As ZW_ConstantsEnums.ZW_Thermostat_Mode_Type
                ' The enum name supplies the text, for example "Mode " followed by the member
                ' whose value is devstatus.
                mode_type = devstatus

                UpdateValueMarkChange(dvChild, dVal, "Mode " & mode_type.ToString, "", "", False)
                ResetPoll(dvChild)

            End If


            If gDebugLog = True Then
                LogDebugSNL("Set_New_Level FINISHING(B) " & SLD.ccType.ToString, Nothing, "")
            End If


        Catch extb As System.Threading.ThreadAbortException
        Catch ex As Exception
            Dim s As String = "Set_New_Level (THERMOSTAT MODE) Exception: " & ex.Message
            LogError(s, Nothing, "")
            LogDebugSNL(s, Nothing, "")
        End Try


    End Sub

    ''' <summary>
    ''' Stores the operating state byte at frame position 2 as-is. Values 0 to 6 are accepted;
    ''' anything larger, or a short or missing frame, flags dvChild invalid.
    ''' </summary>
    Private Sub Set_New_Level_Real_CC_THERMOSTAT_OPERATING_STATE(ByRef SLD As SetLevelData, ByRef dvChild As clsZWaveDevice, ByRef dvParent As clsZWaveDevice)


        Dim do_error As Boolean = False
        Dim devstatus As Byte

        Try

            If SLD.Frame IsNot Nothing Then
                If SLD.Frame.Length > 2 Then
                    devstatus = SLD.Frame(2)
                Else
                    do_error = True
                End If
            Else
                do_error = True
            End If

            ' An operating state of 3, for example, is stored as 3 with the text "Operating State
            ' 3"; no enum name is used here.
            If devstatus > 6 Then do_error = True


            If do_error = True Then

                Dim dVal As Double = devstatus
                If DeviceInvalidValue(dvChild.dvRef) = False Then
                    If OKToLog(dvChild) Then
                        LogDevice(dvChild, "INVALID VALUE", "#000080", "#FF0000")
                    End If
                    Util.SetDeviceInvalidValue(dvChild.dvRef)
                End If

            Else

                Dim dVal As Double
                dVal = devstatus

                UpdateValueMarkChange(dvChild, dVal, "Operating State " & dVal.ToString, "", "", False)

                ResetPoll(dvChild)

            End If


            If gDebugLog = True Then
                LogDebugSNL("Set_New_Level FINISHING(B) " & SLD.ccType.ToString, Nothing, "")
            End If


        Catch extb As System.Threading.ThreadAbortException
        Catch ex As Exception
            Dim s As String = "Set_New_Level (THERMOSTAT OPERATING STATE) Exception: " & ex.Message
            LogError(s, Nothing, "")
            LogDebugSNL(s, Nothing, "")
        End Try

    End Sub

    ''' <summary>
    ''' Decodes a setback report into type, state and value through
    ''' ZWave_Utils.Handle_Thermostat_Setback_Report. It stores a combined type/state number with
    ''' all three in the status text.
    ''' </summary>
    Private Sub Set_New_Level_Real_CC_THERMOSTAT_SETBACK(ByRef SLD As SetLevelData, ByRef dvChild As clsZWaveDevice, ByRef dvParent As clsZWaveDevice)

        Dim do_error As Boolean = False

        Try

            Dim SetBackType As ZW_ConstantsEnums.THERMOSTAT_SETBACK_REPORT_SETBACK_TYPE
            Dim SetBackState As ZW_ConstantsEnums.THERMOSTAT_SETBACK_REPORT_SETBACK_STATE

            Dim SetBackValue As Double

            If SLD.Frame IsNot Nothing Then
                ' At least 4 bytes are required before the decoder is called; the decoder
                ' returning False is also treated as invalid input.
                If SLD.Frame.Length > 3 Then
                    If ZWave_Utils.Handle_Thermostat_Setback_Report(SLD.Frame, 0, SetBackType, SetBackState, SetBackValue) = False Then do_error = True
                Else
                    do_error = True
                End If
            Else
                do_error = True
            End If


            If do_error = True Then

                If DeviceInvalidValue(dvChild.dvRef) = False Then
                    If OKToLog(dvChild) Then
                        LogDevice(dvChild, "INVALID VALUE", "#000080", "#FF0000")
                    End If
                    Util.SetDeviceInvalidValue(dvChild.dvRef)
                End If

            Else

                ' Packs both fields into one number so they can be recovered by division: type 1
                ' with state 2 gives 1 × 1000 + 2 = 1002. SetBackValue appears only in the text.
                Dim iStatus2 As Double = (CType(SetBackType, Byte)) * 1000 + CType(SetBackState, Byte)

                UpdateValueMarkChange(dvChild, iStatus2, "SetBack Type=" & SetBackType.ToString & ", SetBack State=" & SetBackState.ToString & ", SetBack Value=" & SetBackValue.ToString, "", "", False)
                ResetPoll(dvChild)

            End If

            If gDebugLog = True Then
                LogDebugSNL("Set_New_Level FINISHING(B) " & SLD.ccType.ToString, Nothing, "")
            End If


        Catch extb As System.Threading.ThreadAbortException
        Catch ex As Exception
            Dim s As String = "Set_New_Level (THERMOSTAT SETBACK) Exception: " & ex.Message
            LogError(s, Nothing, "")
            LogDebugSNL(s, Nothing, "")
        End Try

    End Sub

    ''' <summary>
    ''' Stores a setpoint report on the child whose setpoint type matches the report, converting
    ''' between Celsius and Fahrenheit to follow the global scale setting. dvChild is ByRef, so when
    ''' a different child is selected the caller's reference is replaced as well.
    ''' </summary>
    Private Sub Set_New_Level_Real_CC_THERMOSTAT_SETPOINT(ByRef SLD As SetLevelData, ByRef dvChild As clsZWaveDevice, ByRef dvParent As clsZWaveDevice)

        Dim do_error As Boolean = False

        Try

            Dim iStatus As [Double]
            Dim iScaleVal As Integer
            Dim sScaleText As String = "Unknown"


            Dim ThermoSetpointType As ZW_ConstantsEnums.ZW_Thermostat_Setpoint_Set_Type

            Dim setpoint_valid As Boolean = False

            do_error = False

            ' The helper returns the setpoint value, scale number, scale text and setpoint type
            ' through its arguments; a False result flags the passed-in child invalid.
            setpoint_valid = ZWave_Utils.Handle_Thermostat_Setpoint_Report(SLD.Frame, iStatus, iScaleVal, sScaleText, ThermoSetpointType)


            If setpoint_valid = True Then

                '' SLD.Instance is bubkus - it could be the child we are looking for if the Instance=0, but only for 
                ''       unitary devices - or it might not be the child we are looking for
                '' when instance = 0 then we really don't know which Child it should go to
                ''       we could look through the Children of this node, look at the Type, access the
                ''           Type (ie: Heating, Cooling, or Dry Air) property of the children
                ''          then find the correct device
                ''          still we can have only one child with a specific Type (ie don't want two Heating children)


                If Not dvChild.ZWData.ccs_Type = CType(ThermoSetpointType, Byte) Then

                    ' Reached when the passed child's ccs_Type differs from the reported setpoint
                    ' type. The matching sibling is then searched by node, instance and setpoint
                    ' type.
                    Dim dvtch_target As clsZWaveDevice = Nothing
                    Dim NodeID As Byte = SLD.zd.Node_ID

                    ' An invalid node or a failed lookup exits after logging an error, without
                    ' flagging any device invalid.
                    If InvalidNode(NodeID) = True Then
                        LogError("(1) Thermostat Setpoint Report for type " & ThermoSetpointType.ToString & " received, but the corresponding device Node ID cannot be found. (1)", Nothing, "")

                        If gDebugLog = True Then
                            LogDebugSNL("Set_New_Level FINISHING(L-1) " & SLD.ccType.ToString, Nothing, "")
                        End If
                        Exit Sub
                    End If

                    dvtch_target = Nothing
                    Try
                        ' Any exception from the lookup is treated the same as finding no device.
                        dvtch_target = Find_Associated_Device_by_ccType_Type(NodeID, Zensys.ZWave.CommandClasses.Types.ThermostatSetpoint, SLD.Instance, CType(CType(ThermoSetpointType, Byte), Integer))
                    Catch ex As Exception
                        dvtch_target = Nothing
                    End Try

                    If dvtch_target Is Nothing Then
                        LogError("(2) Thermostat Setpoint Report for type " & ThermoSetpointType.ToString & " received, but the corresponding device Node ID cannot be found.(2) Node/Instance=" & NodeID.ToString & "/" & SLD.Instance.ToString, Nothing, "")

                        If gDebugLog = True Then
                            LogDebugSNL("Set_New_Level FINISHING(L-2) " & SLD.ccType.ToString, Nothing, "")
                        End If

                        Exit Sub
                    End If

                    ' From here on every update goes to the located sibling, and the ByRef
                    ' parameter hands it back to the caller.
                    dvChild = dvtch_target

                End If

                ' The scale reported by the device is stored first, so it is kept whenever no
                ' conversion applies below.
                dvChild.ZWData.ScaleText = sScaleText
                dvChild.ZWData.ccs_Scale = CType(iScaleVal, Byte)

            Else
                do_error = True
            End If

            If do_error = False Then
                ' Converts only when the report's scale differs from the global one. With the
                ' global scale set to Fahrenheit and "C" reported, the value is converted and
                ' ccs_Scale is set to 1; the reverse case sets it to 0. The scale text is stored
                ' again after the call.
                If gGlobalTempScaleF = True And sScaleText.Trim.ToLower = "c" Then

                    iStatus = Util.Convert_C_to_F(iStatus, sScaleText)

                    dvChild.ZWData.ScaleText = sScaleText
                    dvChild.ZWData.ccs_Scale = 1

                ElseIf gGlobalTempScaleF = False And sScaleText.Trim.ToLower = "f" Then

                    iStatus = Util.Convert_F_to_C(iStatus, sScaleText)

                    dvChild.ZWData.ScaleText = sScaleText
                    dvChild.ZWData.ccs_Scale = 0

                End If

                ' Failing to set the scale text is only debug-logged; the value update still runs.
                Try
                    If dvChild.HSDV IsNot Nothing Then
                        dvChild.HSDV.ScaleText(hs) = sScaleText
                    End If
                Catch ex As Exception
                    LogDebugSNL("Exception setting ScaleText for " & Util.DeviceName(dvChild) & " to " & sScaleText & ": " & ex.Message, Nothing, "")
                End Try

                ' The status text repeats the value with its scale, for example "Setpoint 72 (F)".
                UpdateValueMarkChange(dvChild, iStatus, "Setpoint " & iStatus.ToString & " (" & sScaleText & ")", "", "", False)

                ResetPoll(dvChild)

            End If


            ' Only a failed decode reaches this point with do_error set, so it is always the
            ' originally passed child that is flagged.
            If do_error = True Then
                If DeviceInvalidValue(dvChild.dvRef) = False Then
                    If OKToLog(dvChild) Then
                        LogDevice(dvChild, "INVALID VALUE", "#000080", "#FF0000")
                    End If
                    Util.SetDeviceInvalidValue(dvChild.dvRef)
                End If
            End If


            If gDebugLog = True Then
                LogDebugSNL("Set_New_Level FINISHING(L) " & SLD.ccType.ToString, Nothing, "")
            End If


        Catch extb As System.Threading.ThreadAbortException
        Catch ex As Exception
            Dim s As String = "Set_New_Level (THERMOSTAT SETPOINT) Exception: " & ex.Message
            LogError(s, Nothing, "")
            LogDebugSNL(s, Nothing, "")
        End Try

    End Sub

    ''' <summary>
    ''' Routes a sensor value for NodeID/Instance/SensorType to the matching child of dvParent. It
    ''' uses the multilevel sensor class for manufacturer 0x1E and the binary sensor class for 0x86,
    ''' and stores the value as motion (255) or no motion (0). do_commit is set True only when the
    ''' incoming value differs from the child's previous value.
    ''' </summary>
    Private Sub Set_New_Level_Real_HSM100(ByRef dvParent As clsZWaveDevice, ByVal NodeID As Integer, ByVal Instance As Integer, ByVal SensorType As Integer, ByVal Value As Double, ByRef do_commit As Boolean)

        If dvParent Is Nothing Then Exit Sub

        Try

            If gDebugLog = True Then
                LogDebugSNL("SNLRFB with Parent=" & Util.DeviceName(dvParent) & ", Node=" & NodeID.ToString & ", EndPoint=" & Instance.ToString & ", SType=" & SensorType.ToString & ", Value=" & Value.ToString & ", Commit=" & do_commit.ToString, Nothing, "")
            End If
            Dim dvChild As clsZWaveDevice = Nothing

            Try

                ' For any other manufacturer ID no lookup is made, dvChild stays Nothing and the
                ' method returns below.
                If dvParent.ZWRoot.Manufacturer_ID = &H1E Then
                    dvChild = Find_Associated_Device_by_ccType_Type(NodeID, Zensys.ZWave.CommandClasses.Types.SensorMultilevel, Instance, SensorType)

                ElseIf dvParent.ZWRoot.Manufacturer_ID = &H86 Then

                    dvChild = Find_Associated_Device_by_ccType_Type(NodeID, Zensys.ZWave.CommandClasses.Types.SensorBinary, Instance, SensorType)

                End If
            Catch ex As Exception
                dvChild = Nothing

            End Try


            If dvChild Is Nothing Then
                If gDebugLog = True Then LogDebugSNL("ERROR: Could not find the child device in SNLRFB for node " & NodeID.ToString & ", Device=" & Util.DeviceName(dvParent), Nothing, "")
                Exit Sub
            End If

            Dim iLast As Double

            If dvParent.ZWRoot.Manufacturer_ID = &H1E Then

                ' For manufacturer 0x1E, sensor type 2 on product type 2 / ID 1, any positive
                ' reading is normalised to 255.
                If SensorType = 2 Then
                    If dvParent.ZWRoot.Manufacturer_Prod_Type = &H2 And dvParent.ZWRoot.Manufacturer_Prod_ID = &H1 Then
                        'Motion sensor

                        If Value > 0 Then
                            Value = 255
                        End If


                    End If
                End If

            End If

            ' When the child has no status pairs yet, the pairs for this product are created once:
            ' 0 is "No Motion", 255 is "Motion", and 1–254 are shown as "Invalid State". Devices
            ' that already have pairs are left alone.
            If hs.DeviceVSP_CountStatus(dvChild.dvRef) < 1 Then

                If dvParent.ZWRoot.Manufacturer_ID = &H1E Then

                    If SensorType = 2 Then
                        If dvParent.ZWRoot.Manufacturer_Prod_Type = &H2 And dvParent.ZWRoot.Manufacturer_Prod_ID = &H1 Then

                            hs.DeviceVSP_ClearAll(dvChild.dvRef, True)

                            Dim vsp_pair As VSPair = New VSPair(ePairStatusControl.Status)

                            vsp_pair.PairType = VSVGPairType.SingleValue
                            vsp_pair.Value = 0.0
                            vsp_pair.Status = "No Motion"
                            Default_VS_Pairs_AddUpdateUtil(dvChild.dvRef, vsp_pair)

                            vsp_pair = New VSPair(ePairStatusControl.Status)

                            vsp_pair.PairType = VSVGPairType.SingleValue
                            vsp_pair.Value = 255.0
                            vsp_pair.Status = "Motion"
                            Default_VS_Pairs_AddUpdateUtil(dvChild.dvRef, vsp_pair)

                            vsp_pair = New VSPair(ePairStatusControl.Status)

                            vsp_pair.PairType = VSVGPairType.Range
                            vsp_pair.RangeStart = 1
                            vsp_pair.RangeEnd = 254
                            vsp_pair.RangeStatusPrefix = "Invalid State"
                            vsp_pair.IncludeValues = False
                            Default_VS_Pairs_AddUpdateUtil(dvChild.dvRef, vsp_pair)

                            ' The device string is cleared so the new value/status pairs decide
                            ' what is displayed.
                            hs.SetDeviceString(dvChild.dvRef, "", False)


                        End If
                    End If

                End If

            End If

            ' The previous value is read before the update below so the change test can compare
            ' against it.
            iLast = dvChild.devValue

            ' Whatever the manufacturer, zero is stored as "No Motion" and any nonzero value as
            ' 255 "Motion".
            If Value = 0 Then
                UpdateValueMarkChange(dvChild, Value, "No Motion", "", "", False)
            Else
                UpdateValueMarkChange(dvChild, CType(255, Double), "Motion", "", "", False)
            End If
            ResetPoll(dvChild)

            ' A missing HSDV or a failed read leaves the scale text empty.
            Dim sScaleText As String = ""
            Try
                sScaleText = dvChild.HSDV.ScaleText(hs)
            Catch ex As Exception
                sScaleText = ""
            End Try

            ' Compares the stored value before the update with the incoming Value. A difference
            ' sets do_commit True; otherwise it is set False. Either way the device string is
            ' refreshed.
            If Not iLast = Value Then
                do_commit = True
                If hs.DeviceVSP_CountStatus(dvChild.dvRef) < 1 Then
                    ' Only devices without status pairs get a numeric string; "##########.#####"
                    ' drops trailing zeros, so 21.50 with scale "F" shows "21.5 F". Devices with
                    ' pairs get an empty string.
                    hs.SetDeviceString(dvChild.dvRef, vblib.Format(Value, "##########.#####") & " " & sScaleText, True)
                Else
                    hs.SetDeviceString(dvChild.dvRef, "", False)
                End If

            Else
                If hs.DeviceVSP_CountStatus(dvChild.dvRef) < 1 Then
                    hs.SetDeviceString(dvChild.dvRef, vblib.Format(Value, "##########.#####") & " " & sScaleText, False)
                Else
                    hs.SetDeviceString(dvChild.dvRef, "", False)
                End If
                do_commit = False
            End If


        Catch extc As System.Threading.ThreadAbortException
        Catch ex As Exception
            Dim s As String = "Exception in SNLRFB: " & ex.Message

            LogError(s, Nothing, "")

        End Try

    End Sub

#End Region

#Region "CSrv_Version1 M"

    ''' <summary>
    ''' Recomputes PollCounter for every device on the current network from its PollChanges and
    ''' PollRate, so polling restarts from the current schedule position.
    ''' </summary>
    Friend Sub SyncPolling()

        Dim zd As clsZWaveDevice = Nothing

        ' Returns at once when the device manager holds no devices, before touching the network.
        If DM.Device_Count < 1 Then Exit Sub

        Dim devs As List(Of clsZWaveDevice) = Nothing

        Try


            ' With no current network, devs stays Nothing and the loop is skipped.
            If MyNetwork() IsNot Nothing Then
                devs = MyNetwork.MyDevices()
            End If

            If devs IsNot Nothing Then
                If devs.Count > 0 Then
                    For Each zd In devs
                        If zd Is Nothing Then
                        Else
                            If InvalidNode(zd.Node_ID) Then
                                Continue For
                            Else
                                If zd.ZWData Is Nothing Then
                                    Continue For
                                Else
                                    ' Null devices, invalid node IDs and devices without ZWData
                                    ' are skipped; each remaining device gets the counter returned
                                    ' by PollChanges_GetCurrent.
                                    zd.ZWData.PollCounter = Class_NoObfuscation.PollChanges_GetCurrent(zd.ZWData.PollChanges, zd.ZWData.PollRate)
                                End If
                            End If
                        End If
                    Next
                End If
            End If

        Catch ex As Exception
            ' Any failure stops the loop where it is, so later devices keep their old counters;
            ' the error is logged with the exception source.
            Dim s As String = "SyncPolling error, " & ex.Message & ", " & ex.Source
            LogError(s, Nothing, "")
        End Try

    End Sub
#End Region

End Class

' Builds the per-class data record for one thermostat-related command class and instance of a node
' that is being created during a scan, and stores it into the device through the device's five-key
' indexer (class, instance, type, subtype, scale). The device is looked up by index in
' colDevicesCreate and written back there at the end. For the mode, fan mode and setpoint classes,
' the node is asked for its supported list through the node interface, and the raw reply is kept
' as Support_Byte with the decoded names logged. Setpoint support is split into one record per
' supported setpoint type, after which the generic record is cleared. Exceptions are logged rather
' than thrown.
Imports HSZWLib
Imports System.Threading.Thread
Imports System.Web.Script.Serialization
Imports ZW_ConstantsEnums
Imports HomeSeerAPI
Imports Zensys.ZWave
Imports Zensys.ZWave.Devices

Partial Class clsZwave

    ''' <summary>
    ''' CDIndex selects the device in colDevicesCreate. CI is filled in and stored, and because it
    ''' is ByRef the caller sees it replaced or set to Nothing. A vByte of 255 leaves
    ''' CommandClass_Version untouched. Res may be Nothing; when given, it carries the abort flag
    ''' and receives the log lines.
    ''' </summary>
    Private Sub Devices_06_XDS_NodeClassFeatures_ClassUtil_THERMOSTAT(ByVal CDIndex As Integer, ByRef CI As clsZWaveDataV3dot0, ByVal ccType As Zensys.ZWave.CommandClasses.Types, ByRef vByte As Byte, ByRef NoQueue As Boolean, ByRef Instance As Integer, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, ByRef Res As ControllerFunction)

        Dim d As clsDevicesInfo = Nothing

        ' A failed lookup is treated the same as a missing device, and the method returns without
        ' logging anything.
        Try
            d = colDevicesCreate.Item(index:=CDIndex)
        Catch xex As Exception
            d = Nothing
        End Try

        If d Is Nothing Then Exit Sub

        ' A pending abort on Res stops the work before any record is touched.
        If Not Res Is Nothing Then If Res.Abort = True Then Exit Sub
        Util.LogDebug("Devices_06_NodeClassFeatures_ClassUtil_THERMOSTAT")

        Dim WN As ZWaveAPI = Nothing

        Try

            ' Class and instance are set before the Select so that every record stored below
            ' carries them, including the generic one.
            CI.CommandClass = ccType
            CI.CommandClass_Instance = Instance

            If vByte <> 255 Then CI.CommandClass_Version = vByte

            Select Case ccType

                Case CommandClasses.Types.COMMAND_CLASS_CLIMATE_CONTROL_SCHEDULE
                    Dim ScheduleCommandClassOK As Boolean = True

                    ' Only battery devices get the schedule record stored. For a Danfoss radiator
                    ' the record is kept with polling switched off, because both PollRate and
                    ' PollCounter are zeroed.
                    If d.CheckClass(CommandClasses.Types.COMMAND_CLASS_BATTERY) Then

                        If IsDanfossRadiator(d) Then
                            ScheduleCommandClassOK = False
                            CI.PollRate = 0
                            CI.PollCounter = 0
                        End If

                        If vByte <> 255 Then CI.CommandClass_Version = vByte
                        d(ccType, Instance, CI.ccs_Type, CI.ccs_SubType, CI.ccs_Scale) = CI
                    End If

                    ' This runs for every device other than a Danfoss radiator, including
                    ' non-battery devices that never had the record stored. The record is logged
                    ' as unsupported, removed from the device, and CI is set to Nothing for the
                    ' caller.
                    If ScheduleCommandClassOK Then

                        Util.LogWarning("!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!", Res)
                        Util.LogWarning("The climate control schedule command class is not fully supported for the device at node " & d.Node_ID.ToString & ".", Res)
                        Util.LogWarning("Use an event device action on the setpoint device to set a setpoint according to a schedule.", Res)
                        Util.LogWarning("!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!", Res)

                        d(ccType, Instance, CI.ccs_Type, CI.ccs_SubType, CI.ccs_Scale) = Nothing
                        CI = Nothing

                    End If

                Case CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_MODE

                    ' If a supported-mode reply is already stored, only a full sync queries the
                    ' node again. Otherwise the method returns here, which also skips the
                    ' write-back to colDevicesCreate.
                    If CI.Support_Byte IsNot Nothing AndAlso CI.Support_Byte.Length > 0 AndAlso SyncScanType <> SyncType.Full Then Exit Sub

                    ' Gets the node interface by node ID and network home ID. The supported-modes
                    ' request is then sent for the given instance.
                    WN = Globals.DM.GetNodeIF(d.Node_ID, MyNetwork.HomeID)

                    Dim rq() As Byte = WN.App.THERMOSTAT_THERMOSTAT_MODE_SUPPORTED_GET(d.Node_ID, Instance)

                    Dim IsMultiMode As Boolean = False

                    ' A reply of two bytes or fewer counts as no answer. In that case CI is not
                    ' stored, an error is logged, and the method exits before the write-back.
                    If rq IsNot Nothing AndAlso rq.Length > 2 Then

                        CI.Support_Byte = rq

                        If vByte <> 255 Then CI.CommandClass_Version = vByte
                        d(ccType, Instance, CI.ccs_Type, CI.ccs_SubType, CI.ccs_Scale) = CI

                        If d.Manufacturer_ID = 139 Then
                            IsMultiMode = True
                        End If

                        ' The raw reply is decoded into mode enum values. An empty result is
                        ' handled like a missing reply in the Else branch below.
                        Dim TMS() As ZW_Thermostat_Mode_Type = ZWave_Utils.ZW_Thermostat_Mode_SupportList(rq)

                        If TMS IsNot Nothing AndAlso TMS.Length > 0 Then

                            Dim TMList As String = ""
                            Dim TMModeName As String = ""

                            For i As Integer = 0 To TMS.Length - 1

                                Try
                                    ' Drops the first three characters of the enum name and turns
                                    ' underscores into spaces, the same way v1_Heating_1 would
                                    ' become "Heating 1". A value without a named member prints as
                                    ' digits: for 99 the string is "99", Substring(3) throws, and
                                    ' the catch logs the raw "99" instead.
                                    TMModeName = TMS(i).ToString.Substring(3)
                                    TMModeName = TMModeName.Replace("_", " ")
                                Catch ex As Exception
                                    Try
                                        TMModeName = TMS(i).ToString
                                        Util.LogWarning("Unknown thermostat mode detected, mode: " & TMModeName)
                                    Catch ex1 As Exception
                                        Util.LogWarning("Unable to determine thermostat mode")
                                    End Try
                                End Try

                                ' The first name goes in without a separator. If both attempts
                                ' fail, the name from the previous iteration is appended again.
                                If String.IsNullOrEmpty(TMList.Trim) Then
                                    TMList = TMModeName
                                Else
                                    TMList &= ", " & TMModeName
                                End If

                            Next

                            Util.LogInfo("Node " & d.Node_ID.ToString & " Supports Thermostat Mode CC and supports these modes: " & TMList, Res)

                        Else

                            Util.LogError("Node " & CStr(d.Node_ID) & " Supports the Thermostat Mode Command Class, but failed to return a list of supported thermostat modes - cannot continue.", Res)

                            Exit Sub

                        End If

                    Else

                        Util.LogError("Node " & CStr(d.Node_ID) & " Supports the Thermostat Mode Command Class, but failed to return a list of supported thermostat modes - cannot continue.", Res)

                        Exit Sub

                    End If

                Case CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_FAN_MODE

                    ' Same early exit as the mode class. An existing support reply is reused
                    ' unless a full sync is asked for.
                    If CI.Support_Byte IsNot Nothing AndAlso CI.Support_Byte.Length > 0 AndAlso SyncScanType <> SyncType.Full Then Exit Sub

                    WN = Globals.DM.GetNodeIF(d.Node_ID, MyNetwork.HomeID)

                    Dim rq() As Byte = WN.App.THERMOSTAT_THERMOSTAT_FAN_MODE_SUPPORTED_GET(d.Node_ID, Instance)

                    If rq IsNot Nothing AndAlso rq.Length > 2 Then

                        CI.Support_Byte = rq

                        If vByte <> 255 Then CI.CommandClass_Version = vByte
                        d(ccType, Instance, CI.ccs_Type, CI.ccs_SubType, CI.ccs_Scale) = CI

                        ' Fan mode follows the same pattern: store the raw reply, decode it, then
                        ' join the names for the log. An empty decode is an error.
                        Dim FMS() As ZW_Thermostat_Fan_Mode_Type = ZWave_Utils.ZW_Thermostat_Fan_Mode_SupportList(rq)

                        If FMS IsNot Nothing AndAlso FMS.Length > 0 Then

                            Dim FMList As String = ""
                            Dim FMModeName As String = ""

                            For i As Integer = 0 To FMS.Length - 1

                                Try
                                    ' Same naming rule as for thermostat modes. If the value's
                                    ' text is shorter than three characters, the catch keeps the
                                    ' text unchanged.
                                    FMModeName = FMS(i).ToString.Substring(3)
                                    FMModeName = FMModeName.Replace("_", " ")
                                Catch ex As Exception
                                    Try
                                        FMModeName = FMS(i).ToString
                                    Catch ex1 As Exception
                                        Util.LogWarning("Unable to determine fan mode")
                                    End Try
                                End Try

                                If String.IsNullOrEmpty(FMList.Trim) Then
                                    FMList = FMModeName
                                Else
                                    FMList &= ", " & FMModeName
                                End If

                            Next

                            Util.LogInfo("Node " & d.Node_ID.ToString & " Supports Thermostat Fan Mode CC and supports these modes: " & FMList, Res)

                        Else

                            Util.LogError("Node " & d.Node_ID.ToString & " Supports the Thermostat Fan Mode Command Class, but failed to return a list of supported thermostat fan modes - cannot continue.", Res)

                            Exit Sub

                        End If

                    Else

                        Util.LogError("Node " & d.Node_ID.ToString & " Supports the Thermostat Fan Mode Command Class, but failed to return a list of supported thermostat fan modes - cannot continue.", Res)

                        Exit Sub

                    End If

                ' Fan state, operating state and setback have no supported-list query. The record
                ' is stored as is, keyed by its current type, subtype and scale.
                Case CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_FAN_STATE

                    If vByte <> 255 Then CI.CommandClass_Version = vByte

                    d(ccType, Instance, CI.ccs_Type, CI.ccs_SubType, CI.ccs_Scale) = CI

                Case CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_OPERATING_STATE

                    If vByte <> 255 Then CI.CommandClass_Version = vByte

                    d(ccType, Instance, CI.ccs_Type, CI.ccs_SubType, CI.ccs_Scale) = CI

                Case CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_SETBACK

                    If vByte <> 255 Then CI.CommandClass_Version = vByte

                    d(ccType, Instance, CI.ccs_Type, CI.ccs_SubType, CI.ccs_Scale) = CI

                Case CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_SETPOINT

                    Dim CIOv As clsZWaveDevice = Nothing

                    Dim Vals() As Byte

                    ' Unlike the mode classes, setpoint does not exit when support is already
                    ' known. It reuses the stored bytes and still rebuilds the per-type records
                    ' below.
                    If CI.Support_Byte IsNot Nothing AndAlso CI.Support_Byte.Length > 0 AndAlso SyncScanType <> SyncType.Full Then

                        Vals = CI.Support_Byte

                    Else

                        WN = Globals.DM.GetNodeIF(d.Node_ID, MyNetwork.HomeID)

                        Vals = WN.App.THERMOSTAT_THERMOSTAT_SETPOINT_SUPPORTED_GET(d.Node_ID, Instance)

                    End If

                    If Vals IsNot Nothing AndAlso Vals.Length > 2 Then

                        If IsIntermaticPE653(d) Then
                            ' For this model, byte 2 is rewritten from 65 to 10 before decoding,
                            ' and only when it equals 65. When Vals came from CI.Support_Byte, it
                            ' is the same array, so the stored bytes change too.
                            If Vals(2) = 65 Then
                                Vals(2) = 10
                                Util.LogWarning("Adjustments have been made for Intermatic PE653 at node " & d.Node_ID.ToString & " which is improperly reporting supported thermostat setpoint types.")
                            End If
                        End If

                        CI.Support_Byte = Vals
                        If vByte <> 255 Then CI.CommandClass_Version = vByte
                        ' Stores the generic setpoint record with scale -1 before it is split.
                        ' This key is cleared again once the per-type records exist.
                        d(ccType, Instance, CI.ccs_Type, CI.ccs_SubType, -1) = CI

                        Dim SMS() As ZW_Thermostat_Setpoint_Set_Type = ZWave_Utils.ZW_Thermostat_Setpoint_SupportList(Vals)

                        If SMS IsNot Nothing AndAlso SMS.Length > 0 Then

                            Dim SMList As String = ""
                            Dim SMModeName As String = ""
                            Dim sms_i As Integer

                            For sms_i = 0 To SMS.Length - 1

                                Try
                                    SMModeName = SMS(sms_i).ToString.Substring(3)
                                    SMModeName = SMModeName.Replace("_", " ")
                                Catch ex As Exception
                                    Try
                                        SMModeName = SMS(sms_i).ToString
                                    Catch ex1 As Exception
                                        Util.LogWarning("Could not determine setpoint mode")
                                    End Try
                                End Try

                                If String.IsNullOrEmpty(SMList.Trim) Then
                                    SMList = SMModeName
                                Else
                                    SMList &= ", " & SMModeName
                                End If

                            Next

                            ' The list of setpoints is logged on every sync type except Light. The
                            ' per-type records are still built on a Light sync.
                            If SyncScanType <> SyncType.Light Then
                                Util.LogInfo("Node " & d.Node_ID.ToString & " Supports Thermostat Setpoint CC and supports these setpoints: " & SMList, Res)
                            End If

                            ' One record is stored for each supported setpoint type, keyed by that
                            ' type with subtype and scale -1. If an associated device already
                            ' exists for the type, its ZWData is reused, so that device keeps its
                            ' data. Otherwise the record is taken from the device's indexer for
                            ' that type.
                            For i As Integer = 0 To SMS.Length - 1

                                CIOv = Nothing

                                Try
                                    CIOv = Find_Associated_Device_by_ccType_Type(d.Node_ID, CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_SETPOINT, Instance, CByte(SMS(i)))
                                Catch ex As Exception
                                    CIOv = Nothing
                                End Try

                                ' This indexer read is overwritten when an associated device is
                                ' found. It is only used in the Else branch.
                                CI = d(ccType, Instance, CByte(SMS(i)), -1, -1)

                                If CIOv IsNot Nothing Then

                                    CI = CIOv.ZWData
                                    CI.ccs_Type = CByte(SMS(i))

                                    If vByte <> 255 Then CI.CommandClass_Version = vByte
                                    CI.CommandClass = ccType
                                    CI.Support_Byte = Vals
                                    d(ccType, Instance, CI.ccs_Type, -1, -1) = CI

                                Else
                                    CI.ccs_Type = CByte(SMS(i))
                                    If vByte <> 255 Then CI.CommandClass_Version = vByte
                                    CI.CommandClass = ccType
                                    CI.Support_Byte = Vals
                                    d(ccType, Instance, CI.ccs_Type, -1, -1) = CI
                                End If

                            Next

                            ' Removes the entry keyed with -1 for type, subtype and scale. This
                            ' leaves only the per-type records from the loop above.
                            d(ccType, Instance, -1, -1, -1) = Nothing

                        Else

                            ' The reply was longer than two bytes but decoded to no setpoint
                            ' types. For manufacturer ID 2, a single v1_Heating_1 setpoint is
                            ' assumed and built with the same per-type steps as above.
                            If d.Manufacturer_ID = 2 Then
                                ' Danfoss
                                ReDim SMS(0)
                                SMS(0) = ZW_Thermostat_Setpoint_Set_Type.v1_Heating_1

                                For i As Integer = 0 To SMS.Length - 1

                                    CIOv = Nothing

                                    Try
                                        CIOv = Find_Associated_Device_by_ccType_Type(d.Node_ID, CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_SETPOINT, Instance, CByte(SMS(i)))
                                    Catch ex As Exception
                                        CIOv = Nothing
                                    End Try

                                    CI = d(ccType, Instance, CByte(SMS(i)), -1, -1)

                                    If CIOv IsNot Nothing Then

                                        CI = CIOv.ZWData
                                        CI.ccs_Type = CByte(SMS(i))

                                        If vByte <> 255 Then CI.CommandClass_Version = vByte
                                        CI.CommandClass = ccType
                                        CI.Support_Byte = Vals
                                        d(ccType, Instance, CI.ccs_Type, -1, -1) = CI

                                    Else
                                        CI.ccs_Type = CByte(SMS(i))
                                        If vByte <> 255 Then CI.CommandClass_Version = vByte
                                        CI.CommandClass = ccType
                                        CI.Support_Byte = Vals
                                        d(ccType, Instance, CI.ccs_Type, -1, -1) = CI
                                    End If

                                Next

                                d(ccType, Instance, -1, -1, -1) = Nothing

                                ' These warnings go to Res as well as the log. Only a single
                                ' heating setpoint was created for this node.
                                Util.LogWarning("Node " & d.Node_ID.ToString & " Supports the Thermostat Setpoint Command Class, but failed to return a list of supported thermostat setpoint modes...", Res)
                                Util.LogWarning("... since this is a Danfoss product and is probably asleep, Heating mode is assumed.", Res)
                                Util.LogWarning("If the device supports more than one setpoint, contact Danfoss to find a way to wake up the device for longer than a few seconds.", Res)

                            Else

                                ' Any other manufacturer with an empty decode gets no per-type
                                ' records. The generic record from the store above is left in
                                ' place.
                                Util.LogError("Node " & d.Node_ID.ToString & " Supports the Thermostat Setpoint Command Class, but failed to return a list of supported thermostat setpoint modes - cannot continue.", Res)

                                Exit Sub

                            End If

                        End If

                    Else

                        Util.LogError("Node " & d.Node_ID.ToString & " Supports the Thermostat Setpoint Command Class, but failed to return a list of supported thermostat setpoint modes - cannot continue.", Res)

                        Exit Sub

                    End If

            End Select

            ' Writes the device back under the same index. A failure here is silently ignored.
            Try
                colDevicesCreate.Item(index:=CDIndex) = d
            Catch : End Try

        Catch ex As Exception
            ' Any exception in the class handling ends up here, with its message and stack trace
            ' logged. The device is not written back in that case.
            Util.LogError("Exception in Class SubDevice Creation for CC-(THERMOSTAT): " & ex.Message & ":" & ex.StackTrace, Res)
        End Try
    End Sub

End Class

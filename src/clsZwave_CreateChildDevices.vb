' Creates or refreshes HomeSeer child devices for the command-class entries collected for a Z-Wave
' node. For each usable entry in CD.ChildClasses it looks for an existing device with the same
' node and class details. If one is found, missing or stale values are merged into it from the
' entry and from CD; otherwise a name is derived, a new HomeSeer device is created, registered,
' attached to CD.FoundDevice and filled from the entry. Both paths then share the same finishing
' steps (dimming, status support, energy device, basic checks, value/status pairs, polling and
' images) and save the device. Res is checked before and after each entry so an abort stops the
' run, and the ByRef Successful and Total counters are only added to, so a caller can accumulate
' them across nodes.
#Region "Imports"
Imports System.Threading
Imports System.Web.Script.Serialization
Imports HomeSeerAPI
Imports Scheduler

Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses
Imports Zensys.ZWave.Enums


#End Region

Partial Friend Class clsZwave

    ''' <summary>
    ''' Returns True when the loop finishes with at least one entry processed, or with none when
    ''' SyncScanType is Light. Returns False on invalid input, an abort, a failed HomeSeer device
    ''' creation or an unexpected exception. Total grows by one per entry read, minus skipped lock
    ''' entries. Successful grows by one per entry that reaches the finishing steps, so Total minus
    ''' Successful counts entries that were skipped or failed.
    ''' </summary>
    Friend Function Devices_20_CreateChildDevices_Util( _
                                                    ByRef CD As clsDevicesInfo, _
                                                    ByVal NoQueue As Boolean, _
                                                    ByVal SyncScanType As ZW_ConstantsEnums.SyncType, _
                                                    ByRef Res As ControllerFunction, _
                                                    ByRef Successful As Integer, _
                                                    ByRef Total As Integer) As Boolean

        Const Pro As String = "Devices_20_CreateChildDevices_Util"

        Util.LogDebug(Pro, Nothing, "")
        ' No child classes, or no parent device to attach children to, ends the call with False
        ' before either counter changes; only the missing-parent case is logged.
        If CD Is Nothing Then Return False
        If CD.ChildClassesCount = 0 Then Return False
        If CD.FoundDevice Is Nothing Then
            Util.LogError("Child devices for node " & CD.Node_ID.ToString & " cannot be created or verified as the parent/root device is invalid.", Res, "")
            Return False
        End If

        Dim LastStr As String = ""
        Dim MultiSupport As New SortedList
        ' MultiRun is True when the current entry matched an existing device. It is passed to
        ' Devices_96_SetPolling_and_Images and keeps scene-controller info from being reloaded for
        ' devices that already exist.
        Dim MultiRun As Boolean = False

        Dim Data As clsZWaveDataV3dot0 = Nothing
        Dim CDevice As clsZWaveDevice = Nothing
        Dim DevName As String = ""
        Dim DevTypeName As String = ""
        Dim FinalDevName As String = ""
        Dim TempStr As String

        ' HasEnergySensor is reset for each entry and set only by the meter naming case, so an
        ' energy device is made only for the meter entry that asked for it.
        Dim HasEnergySensor As Boolean = False
        Dim UseCCDevName As Boolean = False
        Dim TypeSuffix As String = ""

        Try
            Dim CCL As List(Of clsZWaveDataV3dot0) = CD.ChildClasses
            ' A null or empty list returns False even though ChildClassesCount was nonzero, and
            ' leaves the counters untouched.
            If CCL Is Nothing Then Return False
            If CCL.Count < 1 Then Return False

            For Each Data In CCL     'Every devclass
                ' Total is counted before any validity check, so null entries, skipped scene
                ' buttons, rejected setpoints and failed registrations add to Total without adding
                ' to Successful.
                Total += 1
                If Data Is Nothing Then Continue For        'This one is invalid!
                If MultiSupport Is Nothing Then
                    MultiSupport = New SortedList
                Else
                    MultiSupport.Clear()
                End If
                MultiRun = False
                Dim DeviceCCT As Zensys.ZWave.CommandClasses.Types = CType(0, Zensys.ZWave.CommandClasses.Types)

                ' The abort flag is checked before any work on the entry, and OperationTime is
                ' refreshed both here and after the entry finishes.
                If Not Res Is Nothing Then
                    If Res.Abort Then
                        Util.LogWarning("Z-Wave Sync, Child-Class-Create was aborted early by the user.", Res, "")
                        Return False
                    End If

                    If Not Res.Abort Then Res.OperationTime = Date.Now
                End If

                ' COMMAND_CLASS_LOCK entries on manufacturer ID 139 are dropped without a device,
                ' and Total gives back its increment so they don't show as failures.
                If (Data.CommandClass = CommandClasses.Types.COMMAND_CLASS_LOCK AndAlso _
                    CD.Manufacturer_ID = 139) Then
                    Total -= 1
                    Continue For                                  'No lock use for this controller
                End If

                'Create fresh device
                CDevice = Nothing

                Try

                    ' Scene-controller buttons are matched by button number, and all other classes
                    ' by instance plus ccs_Type, ccs_SubType and ccs_Scale. A button number below
                    ' 1 cannot be matched, so that entry is skipped but stays counted in Total.
                    If Data.CommandClass = CommandClasses.Types.COMMAND_CLASS_SCENE_CONTROLLER_CONF Then
                        If Data.Scene_Button < 1 Then
                            Util.LogWarning("Cannot process child device for node " & CD.Node_ID.ToString _
                             & ", CC=" & Data.CommandClass.ToString & " as the button number is zero.", Res, "")
                            Continue For
                        End If
                        CDevice = Find_Associated_Button_Device(CD.Node_ID, Data.Scene_Button)
                    Else
                        CDevice = Find_Associated_Device_by_ccType_Real(CD.Node_ID, Data.CommandClass, Data.CommandClass_Instance, _
                        Data.ccs_Type, Data.ccs_SubType, Data.ccs_Scale)
                    End If
                Catch ex As Exception
                    ' A lookup exception is treated as no match, so a new device is created for
                    ' the entry.
                    CDevice = Nothing
                End Try

                ' The name variables live outside the loop, so they are cleared for each entry to
                ' keep a name from the previous entry from leaking into this one.
                DevName = ""
                DevTypeName = ""
                FinalDevName = ""
                TempStr = ""

                TempStr = MfgIDToString(CD.Manufacturer_ID)

                ' DevTypeName is the fallback for both the final name and Device_Type_String
                ' whenever the class-specific naming below leaves DevName empty; only the meter
                ' and setpoint cases replace it.
                DevTypeName = Util.CleanZWCommandClass(Data.CommandClass)
                HasEnergySensor = False
                ' the above produces a default comm class name if CC is unknown

                If Not CDevice Is Nothing Then
                    MultiRun = True

                    ' Copy appropriate values
                    If CDevice.ZWRoot.Node_Location_Retrieved Is Nothing Then
                        CDevice.ZWRoot.Node_Location_Retrieved = ""
                    End If
                    If CDevice.ZWRoot.Node_Name_Retrieved Is Nothing Then
                        CDevice.ZWRoot.Node_Name_Retrieved = ""
                    End If
                    If CD.Node_Location_Retrieved Is Nothing Then
                        CD.Node_Location_Retrieved = ""
                    End If
                    If CD.Node_Name_Retrieved Is Nothing Then
                        CD.Node_Name_Retrieved = ""
                    End If

                    ' The device takes CD's location when the device has none or CD has one; it
                    ' keeps its own only when it has a value and CD is blank. For example, device
                    ' 'Kitchen' with CD '' stays 'Kitchen', while device 'Kitchen' with CD 'Hall'
                    ' becomes 'Hall'.
                    If String.IsNullOrEmpty(CDevice.ZWRoot.Node_Location_Retrieved.Trim) Then
                        CDevice.ZWRoot.Node_Location_Retrieved = CD.Node_Location_Retrieved
                    ElseIf Not String.IsNullOrEmpty(CD.Node_Location_Retrieved.Trim) Then
                        CDevice.ZWRoot.Node_Location_Retrieved = CD.Node_Location_Retrieved
                    End If

                    ' Names follow the same rule as locations: CD's non-blank name always wins.
                    If String.IsNullOrEmpty(CDevice.ZWRoot.Node_Name_Retrieved.Trim) Then
                        CDevice.ZWRoot.Node_Name_Retrieved = CD.Node_Name_Retrieved
                    ElseIf Not String.IsNullOrEmpty(CD.Node_Name_Retrieved.Trim) Then
                        CDevice.ZWRoot.Node_Name_Retrieved = CD.Node_Name_Retrieved
                    End If

                    ' Values from the entry only overwrite when they are set or positive, so a
                    ' zero or False from a fresh scan never erases what the stored device already
                    ' holds.
                    If Data.CCBasic Then
                        CDevice.ZWData.CCBasic = True
                    End If

                    If Data.ccs_Type > 0 Then
                        CDevice.ZWData.ccs_Type = Data.ccs_Type
                    End If

                    If Data.ccs_SubType > 0 Then
                        CDevice.ZWData.ccs_SubType = Data.ccs_SubType
                    End If

                    If Data.ccs_Scale > 0 Then
                        CDevice.ZWData.ccs_Scale = Data.ccs_Scale
                    End If

                    ' A newly set scale clears every value/status pair on the existing HomeSeer
                    ' device. Devices_92_VSVG_Pairs, called later for every processed entry, then
                    ' works on a device with no pairs left.
                    If Data.ScaleSet Then
                        CDevice.ZWData.ScaleSet = True
                        If Not CDevice.HSDV Is Nothing Then
                            hs.DeviceVSP_ClearAll(CDevice.dvRef, True)
                        End If
                    End If

                    ' Copy the Notification_Event_Types------------------------------------------
                    If Not Data.Notification_Event_Types Is Nothing Then
                        If Data.Notification_Event_Types.Count > 0 Then
                            ' The event types are stored under the device's ccs_Type, which the
                            ' assignment above may have just taken from the entry.
                            CDevice.ZWData.Set_Notification_Event_Types((CType(CDevice.ZWData.ccs_Type, ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE))) = Data.Notification_Event_Types.ToArray()
                        End If
                    End If


                    ' Associations are assigned from CD only when group limits were received, at
                    ' least one group was reported and the group list is non-empty; a failing
                    ' assignment is ignored.
                    If CD.Got_Assoc_Group_Limits AndAlso Not CD.Associations Is Nothing _
                AndAlso CD.Associations.Num_Ass_Groups_Reported > 0 Then
                        If Not CD.Associations.AssGroupList Is Nothing Then
                            If CD.Associations.AssGroupList.Count > 0 Then
                                Try
                                    CDevice.ZWRoot.Associations = CD.Associations
                                Catch ex As Exception

                                End Try
                            End If
                        End If
                    ElseIf CD.Got_Assoc_Group_Limits AndAlso Not CD.Associations Is Nothing _
                AndAlso CD.Associations.Num_Ass_Groups_Reported > 0 Then
                        If Not CD.Associations.AssGroupList Is Nothing Then
                            If CD.Associations.AssGroupList.Count > 0 Then
                                Try
                                    CDevice.ZWRoot.Associations = CD.Associations
                                Catch ex As Exception

                                End Try
                            End If

                        End If
                    End If

                    ' This assigns the node's info only when it is Populated_Valid.
                    If CD.ZWPlusInfo.Populated_Valid Then CDevice.ZWRoot.ZWPlusInfo = CD.ZWPlusInfo

                    ' The command-class version is filled only when the device has none, so a
                    ' known version is never replaced.
                    If CDevice.ZWData.CommandClass_Version = 0 Then
                        If Data.CommandClass_Version > 0 Then
                            CDevice.ZWData.CommandClass_Version = Data.CommandClass_Version
                        End If
                    End If

                    ' Manufacturer ID, product ID and product type are copied together and only
                    ' while the device has no manufacturer ID, so the three always come from the
                    ' same source.
                    If CDevice.ZWRoot.Manufacturer_ID = 0 AndAlso CD.Manufacturer_ID > 0 Then
                        CDevice.ZWRoot.Manufacturer_ID = CD.Manufacturer_ID
                        CDevice.ZWRoot.Manufacturer_Prod_ID = CD.Manufacturer_Prod_ID
                        CDevice.ZWRoot.Manufacturer_Prod_Type = CD.Manufacturer_Prod_Type
                    ElseIf CDevice.ZWRoot.Manufacturer_ID = 0 AndAlso CD.Manufacturer_ID > 0 Then
                        CDevice.ZWRoot.Manufacturer_ID = CD.Manufacturer_ID
                        CDevice.ZWRoot.Manufacturer_Prod_ID = CD.Manufacturer_Prod_ID
                        CDevice.ZWRoot.Manufacturer_Prod_Type = CD.Manufacturer_Prod_Type
                    End If

                    ' Version info is copied only when the device's _ZWave field is 0 and CD's is
                    ' not.
                    If CDevice.ZWRoot.Node_Version_Info._ZWave = 0 And CD.Node_Version_Info._ZWave <> 0 Then
                        CDevice.ZWRoot.Node_Version_Info.CopyFrom(CD.Node_Version_Info)
                    End If

                    ' For these support objects and lists the device keeps what it has. When its
                    ' own is empty, the entry's value is preferred and CD's is the fallback, even
                    ' if CD's is empty too.
                    If CDevice.ZWData.Meter_Support_Obj Is Nothing Then
                        If Data.Meter_Support_Obj Is Nothing Then
                            CDevice.ZWData.Meter_Support_Obj = CD.Meter_Support_Obj
                        Else
                            CDevice.ZWData.Meter_Support_Obj = Data.Meter_Support_Obj
                        End If
                    End If

                    If CDevice.ZWData.Support_UShort Is Nothing OrElse CDevice.ZWData.Support_UShort.Count < 1 Then
                        If Data.Support_UShort Is Nothing OrElse Data.Support_UShort.Count < 1 Then
                            CDevice.ZWData.Support_UShort = CD.Support_UShort
                        Else
                            CDevice.ZWData.Support_UShort = Data.Support_UShort
                        End If
                    End If

                    ' A negative record count on the device is replaced by the entry's value,
                    ' which may itself be negative.
                    If CDevice.ZWData.Door_Lock_Logging_Max_Records < 0 Then
                        CDevice.ZWData.Door_Lock_Logging_Max_Records = Data.Door_Lock_Logging_Max_Records
                    End If

                    ' User_Codes_Count is overwritten whenever the entry reports a positive count,
                    ' unlike the fill-only-if-empty fields around it.
                    If Data.User_Codes_Count > 0 Then
                        CDevice.ZWData.User_Codes_Count = Data.User_Codes_Count
                    End If

                    ' Wake-up data is replaced from CD when the device's copy is not valid or both
                    ' its minimum and maximum times are 0, whatever the state of CD's own data.
                    If Not CDevice.ZWRoot.WakeUp_Support.ValidData OrElse _
                     (CDevice.ZWRoot.WakeUp_Support.Minimum_Time = 0 And CDevice.ZWRoot.WakeUp_Support.Maximum_Time = 0) Then
                        CDevice.ZWRoot.WakeUp_Support = CD.WakeUp_Support
                    End If

                    If CD.ZWPlusInfo.Populated_Valid Then
                        CDevice.ZWRoot.ZWPlusInfo = CD.ZWPlusInfo
                    End If

                    ' Alarm_Types falls back to CD.Notification_Types rather than to a field of
                    ' the same name.
                    If CDevice.ZWData.Alarm_Types Is Nothing OrElse CDevice.ZWData.Alarm_Types.Count < 1 Then
                        If Data.Alarm_Types Is Nothing OrElse Data.Alarm_Types.Count < 1 Then
                            CDevice.ZWData.Alarm_Types = CD.Notification_Types
                        Else
                            CDevice.ZWData.Alarm_Types = Data.Alarm_Types
                        End If
                    End If

                    If CDevice.ZWData.Sensor_Alarm_Types Is Nothing OrElse CDevice.ZWData.Sensor_Alarm_Types.Count < 1 Then
                        If Data.Sensor_Alarm_Types Is Nothing OrElse Data.Sensor_Alarm_Types.Count < 1 Then
                            CDevice.ZWData.Sensor_Alarm_Types = CD.Sensor_Alarm_Types
                        Else
                            CDevice.ZWData.Sensor_Alarm_Types = Data.Sensor_Alarm_Types
                        End If
                    End If

                    If CDevice.ZWData.Sensor_Multilevel_Types Is Nothing OrElse CDevice.ZWData.Sensor_Multilevel_Types.Count < 1 Then
                        If Data.Sensor_Multilevel_Types Is Nothing OrElse Data.Sensor_Multilevel_Types.Count < 1 Then
                            CDevice.ZWData.Sensor_Multilevel_Types = CD.Sensor_Multilevel_Types
                        Else
                            CDevice.ZWData.Sensor_Multilevel_Types = Data.Sensor_Multilevel_Types
                        End If
                    End If

                    ' Multi Channel
                    If CDevice.ZWRoot.Multi_Channel_Endpoint_Caps Is Nothing OrElse CDevice.ZWRoot.Multi_Channel_Endpoint_Caps.Count < 1 Then
                        ' Endpoint capabilities are copied only when the device has none and CD
                        ' has at least one.
                        If Not CD.Multi_Channel_Endpoint_Caps Is Nothing Then
                            If CD.Multi_Channel_Endpoint_Caps.Count > 0 Then
                                CDevice.ZWRoot.Multi_Channel_Endpoint_Caps = CD.Multi_Channel_Endpoint_Caps
                            End If
                        Else
                            If Not CD.Multi_Channel_Endpoint_Caps Is Nothing Then
                                If CD.Multi_Channel_Endpoint_Caps.Count > 0 Then
                                    CDevice.ZWRoot.Multi_Channel_Endpoint_Caps = CD.Multi_Channel_Endpoint_Caps
                                End If
                            End If
                        End If
                    End If

                    ' Multi-instance info is copied only when the device's MICC is 0 and CD has a
                    ' nonzero MICC with a positive MICCCount.
                    If CDevice.ZWRoot.Multi_Instance_Info.MICC = 0 Then
                        If Not CD.Multi_Instance_Info.MICC = 0 Then
                            If CD.Multi_Instance_Info.MICCCount > 0 Then
                                CDevice.ZWRoot.Multi_Instance_Info = CD.Multi_Instance_Info
                            End If
                        Else
                            If Not CD.Multi_Instance_Info.MICC = 0 Then
                                If CD.Multi_Instance_Info.MICCCount > 0 Then
                                    CDevice.ZWRoot.Multi_Instance_Info = CD.Multi_Instance_Info
                                End If
                            End If
                        End If
                    End If

                    ' MyNetwork keeps the multi-channel status and endpoint count by node ID. They
                    ' are set from CD when the table shows no status or zero endpoints and CD
                    ' reports a status other than None, so a known status is never overwritten
                    ' with None.
                    If MyNetwork.Multi_Channel(CDevice.Node_ID) = Multi_Channel_Status.None OrElse _
                     MyNetwork.Multi_Channel_Endpoints(CDevice.Node_ID) = 0 Then
                        If Not CD.Multi_Channel = Multi_Channel_Status.None Then
                            MyNetwork.Multi_Channel(CDevice.Node_ID) = CD.Multi_Channel
                            MyNetwork.Multi_Channel_Endpoints(CDevice.Node_ID) = CD.Multi_Channel_Endpoints
                        End If
                    End If

                    ' SecuritySchemeDone is only ever switched on here, never cleared.
                    If CD.SecuritySchemeDone And Not CDevice.ZWRoot.SecuritySchemeDone Then
                        CDevice.ZWRoot.SecuritySchemeDone = True
                    End If

                    Try
                        ' The merged device is saved now with failures ignored; it is saved again
                        ' after the finishing steps.
                        DoDBConfigItem(Util.DBDoWhat.SaveZWDevice, CDevice, CDevice.dvRef)
                    Catch ex As Exception

                    End Try
                Else
                    'Create new Child Device
                    MultiRun = False
                    ' DevName stays empty for classes not listed here and for cases whose product
                    ' or type conditions don't match, which makes the final name fall back to
                    ' DevTypeName.
                    Select Case Data.CommandClass
                        Case CommandClasses.Types.COMMAND_CLASS_IRRIGATION
                            DevName = "Irrigation Valve"

                        Case CommandClasses.Types.COMMAND_CLASS_SENSOR_MULTILEVEL
                            ' A null or blank sensor type name falls back to the cleaned
                            ' command-class name.
                            DevName = Util.Get_Multilevel_Sensor_Type_String(Data.ccs_Type)
                            If DevName Is Nothing Then DevName = ""

                            If String.IsNullOrEmpty(DevName.Trim) Then
                                DevName = Util.CleanZWCommandClass(Data.CommandClass)
                            End If

                        Case CommandClasses.Types.COMMAND_CLASS_METER
                            Dim OMN As String = ""
                            If Not Data.Meter_Support_Obj Is Nothing Then
                                If Data.Meter_Support_Obj.Populated Then
                                    Dim Scale As Byte = Data.ccs_Scale
                                    ' The name lookup uses the scale converted by
                                    ' Convert_Meter_Report_to_Support, while the energy check
                                    ' below tests the raw ccs_Scale. If no name comes back, the
                                    ' name is the cleaned class name plus ' Scale ' and the raw
                                    ' scale, so raw scale 2 gives '<class name> Scale 2'.
                                    Dim ScaleConv As Byte = Util.Convert_Meter_Report_to_Support(Data.Meter_Support_Obj.Meter_Type, Data.ccs_Scale)

                                    OMN = Get_Meter_Type_String(Data.Meter_Support_Obj.Meter_Type) & " Meter"
                                    DevName = Get_Meter_Supported_Scale_String(Data.Meter_Support_Obj.Meter_Type, ScaleConv)
                                    If DevName Is Nothing Then DevName = ""
                                    If String.IsNullOrEmpty(DevName.Trim) Then
                                        DevName = Util.CleanZWCommandClass(Data.CommandClass) & " Scale " & Data.ccs_Scale.ToString
                                    End If

                                    ' Electric meters with raw scale 0 or 2 set HasEnergySensor,
                                    ' which makes Devices_70_DoEnergyDevice run for this device
                                    ' further down; other scales and meter types do not.
                                    If Data.Meter_Support_Obj.Meter_Type = ZW_ConstantsEnums.METER_REPORT_METER_TYPE.Electric_meter Then
                                        If Scale = 0 Then
                                            HasEnergySensor = True
                                        ElseIf Scale = 2 Then
                                            HasEnergySensor = True
                                        End If
                                    End If
                                End If
                            End If
                            If OMN Is Nothing Then OMN = ""
                            ' Without populated meter support OMN stays empty, and DevTypeName
                            ' keeps the cleaned class name.
                            If Not String.IsNullOrEmpty(OMN.Trim) Then
                                DevTypeName = OMN
                            End If
                        Case CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_SETPOINT

                            Dim SetpointType As ZW_ConstantsEnums.ZW_Thermostat_Setpoint_Set_Type = CType(Data.ccs_Type, ZW_ConstantsEnums.ZW_Thermostat_Setpoint_Set_Type)
                            ' A ccs_Type that is not a defined setpoint type leaves DevName empty,
                            ' so the class name is used. A defined type whose name is blank or
                            ' contains 'undefined' skips the entry entirely: it is counted in
                            ' Total but gets no device.
                            If System.Enum.IsDefined(GetType(ZW_ConstantsEnums.ZW_Thermostat_Setpoint_Set_Type), SetpointType) Then
                                Dim OMN As String = ZWave_Utils.Thermostat_Setpoint_Mode_Name(SetpointType)
                                If OMN Is Nothing Then OMN = ""
                                If String.IsNullOrEmpty(OMN.Trim) OrElse OMN.ToLower.Contains("undefined") Then
                                    If gDebugLog Then
                                        Util.LogDebug("Error, a thermostat setpoint for node " & CD.Node_ID.ToString & " is defined improperly and cannot be used.", Res, "")
                                    End If
                                    Continue For
                                End If
                                DevTypeName = OMN & " Setpoint"

                                ' Only DevName is rewritten for the node matched by this check. A
                                ' 'Furnace' mode therefore gives the device name 'Spa Setpoint'
                                ' while DevTypeName stays 'Furnace Setpoint'.
                                If IsIntermaticPE653(CD) Then
                                    OMN = OMN.Replace("Furnace", "Spa")
                                    OMN = OMN.Replace("Heating 1", "Pool")
                                End If
                                DevName = OMN & " Setpoint"

                            End If

                        Case CommandClasses.Types.COMMAND_CLASS_NOTIFICATION_V4
                            ' A ccs_Type of 0 leaves DevName empty, so the class name is used.
                            If Data.ccs_Type > 0 Then DevName = Get_Notification_Type_String(Data.ccs_Type, CD)
                        Case CommandClasses.Types.COMMAND_CLASS_SENSOR_ALARM
                            DevName = Get_Alarm_Sensor_Type_String(Data.ccs_Type, CD)

                        Case CommandClasses.Types.COMMAND_CLASS_SCENE_CONTROLLER_CONF
                            ' Button 3 gives 'Scene Controller Button 3'; an instance number is
                            ' appended only when CommandClass_Instance is above 0.
                            DevName = "Scene Controller Button " & Data.Scene_Button.ToString
                        Case CommandClasses.Types.COMMAND_CLASS_COLOR_CONTROL
                            ' Only ccs_Type 1 is named here; other types fall back to the class
                            ' name. Outside the two listed manufacturer IDs, subtype 9 gives
                            ' 'Custom RGB'. Any other subtype gives the prefix plus the capability
                            ' enum name with underscores turned into spaces, then ' Channel'. A
                            ' subtype with no enum member shows as its number.
                            If Data.ccs_Type = 1 Then
                                Dim CCCI As ZW_ConstantsEnums.COLOR_CONTROL_CAPABILITY_ID = CType(Data.ccs_SubType, ZW_ConstantsEnums.COLOR_CONTROL_CAPABILITY_ID)

                                If CD.Manufacturer_ID = 30 Or CD.Manufacturer_ID = 12 Then
                                    ' Osram returns improper name for channels - fix
                                    DevName = "Color Control "
                                Else
                                    DevName = "Color Control "
                                    If IsAEONSmartDimmer6(CD) Then
                                        DevName = "Night Light "
                                    End If

                                    If Data.ccs_SubType = 9 Then
                                        DevName = "Custom RGB"
                                    Else
                                        DevName &= CCCI.ToString.Replace("_", " ") & " Channel"
                                    End If
                                End If

                            End If

                        ' Only two specific products get a fixed name here and have TypeSuffix
                        ' cleared. The second check reads CD.ZWRoot.Manufacturer_ID while the
                        ' product fields come from CD itself.
                        Case CommandClasses.Types.COMMAND_CLASS_SWITCH_BINARY
                            If IsLeakGopher(CD) Then
                                DevName = "Water Valve"
                                TypeSuffix = ""
                            ElseIf CD.ZWRoot.Manufacturer_ID = 335 And _
                        CD.Manufacturer_Prod_ID = 12597 And CD.Manufacturer_Prod_Type = 22345 Then
                                ' Leaksmart II
                                DevName = "Irrigation System Enable"
                                TypeSuffix = ""
                            End If

                        Case CommandClasses.Types.COMMAND_CLASS_SENSOR_BINARY

                            ' Enum.ToString gives the member name, or the number as text when
                            ' ccs_Type has no member. The product-specific cases below clear TypeSuffix so
                            ' their fixed names get no suffix.
                            TypeSuffix = CType(Data.ccs_Type, ZW_ConstantsEnums.SENSOR_BINARY_SENSOR_TYPE).ToString
                            ' 'Reserved' is dropped as a suffix, leaving just the class name.
                            If TypeSuffix = "Reserved" Then TypeSuffix = ""

                            ' Listed manufacturer and product combinations get a fixed name with
                            ' no suffix. Every other binary sensor keeps DevName empty and ends up
                            ' as the class name plus TypeSuffix.
                            Select Case CD.Manufacturer_ID
                                Case 271        ' "Fibargroup"
                                    If CD.Manufacturer_Prod_Type = &H800 And (CD.Manufacturer_Prod_ID = &H2001 Or CD.Manufacturer_Prod_ID = &H1001) Then
                                        ' Product ID found on Motion sensor Type -123, (ID=1101, ProdType=0800, ProdID=1001, Data Node ID=123, MotionSensor, Application:ZENSys Controller, Association Groups=1, MfgName:FIBARGROUP)
                                        DevName = "Motion Sensor"
                                        TypeSuffix = ""
                                    End If
                                Case 134        '"Aeon_Labs"
                                    If CD.Manufacturer_Prod_Type = &H2 And CD.Manufacturer_Prod_ID = &H5 Then
                                        '0002-0005, Sensor, GE 45604 Motion Sensor
                                        ' Product ID found on Motion sensor Type -114, (ID=1101, ProdType=0002, ProdID=0005, Data Node ID=114, MotionSensor, Application:ZENSys Controller, Association Groups=1, MfgName:Aeon_Labs)
                                        DevName = "Motion Sensor"
                                        TypeSuffix = ""
                                    End If
                                    If CD.Manufacturer_Prod_Type = &H102 And CD.Manufacturer_Prod_ID = &H61 Then
                                        DevName = "Contact Closure Sensor"
                                        TypeSuffix = ""
                                    End If

                                Case 330    '"Ecolink"
                                    If CD.Manufacturer_Prod_Type = &H1 And CD.Manufacturer_Prod_ID = &H3 Then
                                        'Product ID found on Door Sensor Type - 67, (ID=1101, ProdType=0001, ProdID=0003, Data Node ID=67, Door Window Sensor, Application:ZENSys Controller, Association Groups=0, MfgName:?Ecolink?)
                                        DevName = "Door Sensor"
                                        TypeSuffix = ""
                                    ElseIf CD.Manufacturer_Prod_Type = &H1 And CD.Manufacturer_Prod_ID = &H1 Then
                                        'Product ID found on Door Sensor Type - 128, (ID=1101, ProdType=0001, ProdID=0001, Data Node ID=128, MotionSensor, Application:ZENSys Controller, Association Groups=0, MfgName:?Ecolink?)
                                        DevName = "Motion Sensor"
                                        TypeSuffix = ""
                                    End If
                                Case 335    '"Leviton"
                                    If CD.Manufacturer_Prod_Type = &H2002 And CD.Manufacturer_Prod_ID = &H203 Then
                                        'Product ID found on Motion Sensor Type - 41, (ID=1101, ProdType=2002, ProdID=0203, Data Node ID=41, MotionSensor, Application:ZENSys Controller, Association Groups=1, MfgName:Leviton)
                                        DevName = "Motion Sensor"
                                        TypeSuffix = ""

                                    ElseIf CD.Manufacturer_Prod_Type = &H2001 And CD.Manufacturer_Prod_ID = &H102 Then
                                        'Product ID found on Door Control Sensor Type - 47, (ID=1101, ProdType=2001, ProdID=0102, Data Node ID=47, Door Window Sensor, Application:ZENSys Controller, MfgName:Leviton)
                                        DevName = "Door Sensor"
                                        TypeSuffix = ""
                                    End If
                            End Select

                    End Select

                    ' App by the user?
                    Dim Appbasedname As String = MyHSPI.SettingsPage.GetDefaultChildNameForUI(CD.Manufacturer_ID, CD.Manufacturer_Prod_ID, CD.Manufacturer_Prod_Type, Data.CommandClass)
                    ' A name from the settings page replaces all derived naming, including the TypeSuffix
                    ' suffix and the instance number.
                    If Not Appbasedname = "" Then
                        ' Yes!  Use app's name.
                        FinalDevName = Appbasedname
                        TypeSuffix = ""
                    Else
                        ' Not defined by app for this appliance
                        If DevName Is Nothing Then DevName = ""
                        ' Without a settings-page name, the final name is DevName (or DevTypeName
                        ' when DevName is blank), then TypeSuffix, then the instance number. For
                        ' example, DevName '', DevTypeName 'A', TypeSuffix 'B' and instance 2 give
                        ' 'A B 2'.
                        If String.IsNullOrEmpty(DevName.Trim) Then
                            FinalDevName = DevTypeName
                        Else
                            FinalDevName = DevName
                        End If

                        ' If a name applies to the CC type
                        If Not TypeSuffix = "" Then
                            ' TypeSuffix is declared outside the loop, so it is cleared after use to keep
                            ' it from being appended to a later class's name.
                            FinalDevName &= " " & TypeSuffix
                            TypeSuffix = ""
                        End If

                        ' Instance 0 adds nothing, so single-instance classes get no number.
                        If Data.CommandClass_Instance > 0 Then
                            'Add instance number
                            FinalDevName &= " " & Data.CommandClass_Instance.ToString
                        End If
                    End If
                    Dim DeviceReal As Integer

                    ' HomeSeer references below 6 are deleted and another device is requested
                    ' until one of 6 or above comes back. For example, a returned 4 is deleted and
                    ' the loop tries again, while 120 is kept. A reference below 1 means creation
                    ' failed; that ends the whole run with False, and entries already handled stay
                    ' as they are.
                    Do
                        DeviceReal = Util.CreateHomeSeerDevice(FinalDevName)

                        If DeviceReal < 1 Then
                            Util.LogError("Error, an attempt was made to create a new HomeSeer child device and it failed - this Z-Wave node cannot be FULLY created.", Res, "")
                            Return False
                        End If
                        If DeviceReal < 6 Then hs.DeleteDevice((DeviceReal))
                    Loop Until DeviceReal >= 6

                    ' The new device object is keyed by the network's raw home ID, CD's node ID
                    ' and the new HomeSeer reference.
                    CDevice = New clsZWaveDevice(MyNetwork.HomeIDRaw, CD.Node_ID, DeviceReal)

                    ' For the device matched by this check, the two instance-numbered multilevel
                    ' switch names are replaced: 'Switch Multilevel 1' becomes 'Switch Multilevel'
                    ' and 'Switch Multilevel 2' becomes 'Switch Night Light'.
                    If IsAEONSmartDimmer6(CDevice) Then
                        If FinalDevName = "Switch Multilevel 1" Then
                            FinalDevName = "Switch Multilevel"
                            CDevice.Name = FinalDevName
                        End If
                        If FinalDevName = "Switch Multilevel 2" Then
                            FinalDevName = "Switch Night Light"
                            CDevice.Name = FinalDevName
                        End If
                    End If
                    CDevice.ZWData.Relationship = HomeSeerAPI.Enums.eRelationship.Child

                    ' If DM.Device_Add returns False, the just-created HomeSeer device is deleted
                    ' with errors ignored, and the entry is skipped without counting as
                    ' successful.
                    If Not DM.Device_Add(CDevice) Then
                        Try
                            If DeviceReal > 1 Then hs.DeleteDevice((DeviceReal))
                        Catch ex As Exception

                        End Try
                        Continue For
                    End If

                    CDevice.Interface_Set()

                    ' All graphic and status pairs on the new reference are cleared;
                    ' Devices_92_VSVG_Pairs adds pairs later in the loop.
                    hs.DeviceVGP_ClearAll(DeviceReal, True)
                    hs.DeviceVSP_ClearAll(DeviceReal, True)

                    If CD.SecuritySchemeDone And Not CDevice.ZWRoot.SecuritySchemeDone Then
                        CDevice.ZWRoot.SecuritySchemeDone = True
                    End If

                    CDevice.Address_Set()
                    ' On a new device these fields are copied unconditionally, unlike the
                    ' fill-only-if-missing rules used for existing devices.
                    CDevice.ZWData.CommandClass = Data.CommandClass
                    CDevice.ZWData.CommandClass_Instance = Data.CommandClass_Instance
                    CDevice.ZWData.CommandClass_Version = Data.CommandClass_Version
                    CDevice.ZWData.Scene_Button = Data.Scene_Button
                    CDevice.ZWData.CCBasic = Data.CCBasic

                    ' The name passed to DeviceChildDataCopy also becomes Device_Type_String:
                    ' DevName when set, else DevTypeName. A settings-page name therefore changes
                    ' only the device name, not this type string.
                    If String.IsNullOrEmpty(DevName.Trim) Then
                        Util.DeviceChildDataCopy(CD, Data, CDevice, DevTypeName)
                        CDevice.Device_Type_String = DevTypeName
                    Else
                        Util.DeviceChildDataCopy(CD, Data, CDevice, DevName)
                        CDevice.Device_Type_String = DevName
                    End If

                    ' Copy the Notification_Event_Types------------------------------------------
                    If Data.ccs_Type > 0 Then
                        If Not Data.Notification_Event_Types Is Nothing Then
                            If Data.Notification_Event_Types.Count > 0 Then
                                CDevice.ZWData.Set_Notification_Event_Types((CType(CDevice.ZWData.ccs_Type, ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE))) = Data.Notification_Event_Types.ToArray()
                            End If
                        End If
                    End If

                    If CDevice Is Nothing Then
                        Util.LogError("New child Z-Wave device creation failed - the device may not be rendered properly by HomeSeer.", Res, "")
                        Continue For
                    End If

                    ' STATUS_ONLY is cleared and SHOW_VALUES set through CDevice here, and again
                    ' through CDevice.HSDV in the shared steps for both paths.
                    CDevice.MISC_Clear(HomeSeerAPI.Enums.dvMISC.STATUS_ONLY)
                    CDevice.MISC_Set(HomeSeerAPI.Enums.dvMISC.SHOW_VALUES)
                    ' Associate Parent Device w/ Child
                    Util.Associate_Devices(CD.FoundDevice, CDevice)
                    Dim LocDefault As String = Util.GetINISetting("Settings", "DefaultLocation", "Z-Wave Interface")
                    ' The child takes both location fields from the parent's found device.
                    CDevice.Location = CD.FoundDevice.Location
                    CDevice.Location2 = CD.FoundDevice.Location2

                    Try
                        ' A failed save is logged but does not stop the entry; the device is saved
                        ' again after the finishing steps.
                        DoDBConfigItem(Util.DBDoWhat.SaveZWDevice, CDevice, CDevice.dvRef)
                    Catch ex As Exception
                        Util.LogError("Error, Exception saving child device " & Util.DeviceName(CDevice.dvRef) & ": " & ex.Message, Res, "")
                    End Try
                    hs.SaveEventsDevices()
                End If

                Try
                    ' Multilevel and toggle-multilevel switch classes are marked dimmable. Other
                    ' classes leave Can_Dim unchanged, so an existing device keeps its earlier
                    ' setting.
                    Select Case CDevice.ZWData.CommandClass
                        Case CommandClasses.Types.COMMAND_CLASS_SWITCH_MULTILEVEL, CommandClasses.Types.COMMAND_CLASS_SWITCH_TOGGLE_MULTILEVEL
                            CDevice.Can_Dim = True
                    End Select
                Catch ex As Exception

                End Try
                CDevice.HSDV.MISC_Set(hs, HomeSeerAPI.Enums.dvMISC.SHOW_VALUES)
                CDevice.HSDV.MISC_Clear(hs, HomeSeerAPI.Enums.dvMISC.STATUS_ONLY)

                ' Status_Support follows IsListener for every processed device, replacing any
                ' earlier value.
                If IsListener(CDevice) Then
                    CDevice.Status_Support = True
                Else
                    CDevice.Status_Support = False
                End If

                ' make energy sensor (after root/parent node so root/parent is shown first)-----------------
                If HasEnergySensor Then Devices_70_DoEnergyDevice(CDevice)

                ' Devices_90_CheckBasic, Devices_92_VSVG_Pairs and the polling and image step run
                ' in this order for both new and merged devices.
                Devices_90_CheckBasic(CDevice)

                Devices_92_VSVG_Pairs(CDevice)

                ' Scene-controller settings are loaded only for newly created devices with a
                ' positive button number and an empty Scene collection; any exception there is
                ' ignored.
                If Not MultiRun Then
                    Try
                        If Not CDevice.ZWData Is Nothing AndAlso CDevice.ZWData.CommandClass = CommandClasses.Types.COMMAND_CLASS_SCENE_CONTROLLER_CONF Then
                            If CDevice.ZWData.Scene_Button > 0 Then
                                If CDevice.ZWData.Scene.Count = 0 Then LoadSceneControllerInfo(CDevice, CDevice.ZWData.Scene_Button)
                            End If
                        End If
                    Catch ex As Exception

                    End Try
                End If
                ' MultiRun tells the polling and image step whether the device was merged or newly
                ' created.
                Devices_96_SetPolling_and_Images(CDevice, MultiRun)
                Devices_98_SaveHSDeviceData(CDevice)
                ' Successful is counted before the final save, so an entry whose save throws still
                ' counts as a success.
                Successful += 1

                Try
                    DoDBConfigItem(Util.DBDoWhat.SaveZWDevice, CDevice, CDevice.dvRef)
                Catch ex As Exception
                    Util.LogError("Error, Exception saving child device " & Util.DeviceName(CDevice.dvRef) & ": " & ex.Message, Res, "")
                End Try

                hs.SaveEventsDevices()

                If Not Res Is Nothing Then
                    ' An abort after an entry saves the devices again and returns False. Entries
                    ' completed so far are kept and remain in the counters.
                    If Res.Abort Then
                        Util.LogWarning("Z-Wave Sync, Child-Class-Create was aborted early by the user.", Res, "")
                        hs.SaveEventsDevices()
                        Return False
                    End If

                    If Not Res.Abort Then Res.OperationTime = Date.Now
                End If

            Next Data

            ' With no successful entries, a Light sync still returns True and any other sync type
            ' returns False; one or more successes always gives True.
            If Successful = 0 Then
                If SyncScanType = ZW_ConstantsEnums.SyncType.Light Then Return True
                Return False
            End If

            Return True

        Catch ex As Exception
            ' Any unexpected exception is logged with Util.Erl() and, when available, the node ID,
            ' and then falls through to return False. The counters keep whatever earlier entries
            ' added.
            If Not CD Is Nothing Then

                Util.LogError("Exception (" & Util.Erl().ToString & ") processing child devices for node " & CD.Node_ID.ToString & " : " & ex.Message, Res, "")
            Else
                Util.LogError("Exception processing child devices: " & ex.Message, Res, "")
            End If
        End Try

        Return False
    End Function

End Class

' Builds the HomeSeer value-status pairs and value-graphic pairs for several kinds of Z-Wave
' device: window coverings, application status, irrigation valves, meters, pulse meters, remote
' switches, and two multi-button remote devices. Each builder first returns early for a missing
' device or an unsuitable device role. It then creates pairs one at a time and passes each to
' Default_VS_Pairs_AddUpdateUtil or Default_VG_Pairs_AddUpdateUtil, keyed by the device's dvRef.
' The meter builder also rewrites the HomeSeer device type from the meter's supported scale. The
' two button-device builders wipe every existing pair and the device string before adding their
' own, so repeated calls start from a clean slate.
Imports System.IO.Ports
Imports Scheduler
Imports HomeSeerAPI

Partial Class clsZwave

    ''' <summary>
    ''' Adds three command values, 0, 1 and 255, each as a control pair plus a separate status pair.
    ''' The control pairs render as a value list on rows 1 to 3, each spanning two columns. Each
    ''' status pair supplies the text shown when the device value equals that number.
    ''' </summary>
    Private Sub Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_BASIC_WINDOW_COVERING(ByRef dv As clsZWaveDevice)
        If dv Is Nothing Then Return
        ' Only a device marked as parent or child gets pairs here; any other device returns at
        ' once and is left to the child select handler.
        If Not (dv.PARENT Or dv.CHILD) Then
            Return 'Child Select handler will cover
        End If

        Dim vs As VSVGPairs.VSPair
        vs = New VSVGPairs.VSPair(ePairStatusControl.Control)
        vs.PairType = VSVGPairs.VSVGPairType.SingleValue
        vs.Render_Location.Row = 1
        vs.Render_Location.Column = 1
        vs.Render_Location.ColumnSpan = 2
        vs.Value = CDbl(0)
        vs.Status = "Start Closing"
        vs.Render = Enums.CAPIControlType.Values
        ' ControlUse marks value 0 as the alternate "on" command, value 1 (below) as "on" and 255
        ' as "off". Keep these tags in step with the values if they change.
        vs.ControlUse = ePairControlUse._On_Alternate
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vs)

        ' The control pair above was created as Control only, so the same value 0 needs its own
        ' Status pair to have display text when the device reports it.
        vs = New VSVGPairs.VSPair(ePairStatusControl.Status)
        vs.PairType = VSVGPairs.VSVGPairType.SingleValue
        vs.Value = CDbl(0)
        vs.Status = "Closing"
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vs)

        vs = New VSVGPairs.VSPair(ePairStatusControl.Control)
        vs.PairType = VSVGPairs.VSVGPairType.SingleValue
        vs.Render_Location.Row = 2
        vs.Render_Location.Column = 1
        vs.Render_Location.ColumnSpan = 2
        vs.Value = CDbl(1)
        vs.Status = "Start Opening"
        vs.ControlUse = ePairControlUse._On
        vs.Render = Enums.CAPIControlType.Values
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vs)

        vs = New VSVGPairs.VSPair(ePairStatusControl.Status)
        vs.PairType = VSVGPairs.VSVGPairType.SingleValue
        vs.Value = CDbl(1)
        vs.Status = "Opening"
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vs)

        vs = New VSVGPairs.VSPair(ePairStatusControl.Control)
        vs.PairType = VSVGPairs.VSVGPairType.SingleValue
        vs.Render_Location.Row = 3
        vs.Render_Location.Column = 1
        vs.Render_Location.ColumnSpan = 2
        ' &HFF is 255, the third command value, with the "Stop Movement" control and the "Stopped"
        ' status.
        vs.Value = CDbl(&HFF)
        vs.Status = "Stop Movement"
        vs.ControlUse = ePairControlUse._Off
        vs.Render = Enums.CAPIControlType.Values
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vs)

        vs = New VSVGPairs.VSPair(ePairStatusControl.Status)
        vs.PairType = VSVGPairs.VSVGPairType.SingleValue
        vs.Value = CDbl(&HFF)
        vs.Status = "Stopped"
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vs)

    End Sub


    ''' <summary>
    ''' Adds one control pair that sends value 0, and status pairs for reported values 0, 100, 102
    ''' and 103, plus a range for 200 to 456.
    ''' </summary>
    Private Sub Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_APPLICATION_STATUS(ByRef dv As clsZWaveDevice)
        ' We control this, but we still want the status to update (even though we really don't care.
        If dv Is Nothing Then Return
        If Not (dv.PARENT Or dv.CHILD) Then
            Return 'Child Select handler will cover
        End If
        Dim vs As VSVGPairs.VSPair
        vs = New VSVGPairs.VSPair(ePairStatusControl.Control)
        vs.PairType = VSVGPairs.VSVGPairType.SingleValue
        vs.Value = CDbl(0)
        vs.Status = "Reset Application Status"
        vs.Render = Enums.CAPIControlType.Values
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vs)

        vs = New VSVGPairs.VSPair(ePairStatusControl.Status)
        vs.PairType = VSVGPairs.VSVGPairType.SingleValue
        vs.Value = CDbl(0)
        vs.Status = "Status Was Reset"
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vs)

        vs = New VSVGPairs.VSPair(ePairStatusControl.Status)
        vs.PairType = VSVGPairs.VSVGPairType.SingleValue
        vs.Value = CDbl(100)
        vs.Status = "Try Again Later"
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vs)

        ' Reported values 200 to 456 share one range pair, so they need no single-value entries of
        ' their own. This range does not overlap 100, 102 or 103.
        vs = New VSVGPairs.VSPair(ePairStatusControl.Status)
        vs.PairType = VSVGPairs.VSVGPairType.Range
        vs.RangeStart = 200
        vs.RangeEnd = 456
        vs.RangeStatusPrefix = "Try Again In "
        vs.RangeStatusSuffix = " Seconds"
        ' The offset is added to the value before it is shown. For example, a reported value of
        ' 230 becomes 30 and displays as "Try Again In 30 Seconds". The full range maps to 0
        ' through 256 seconds.
        vs.ValueOffset = -200
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vs)

        vs = New VSVGPairs.VSPair(ePairStatusControl.Status)
        vs.PairType = VSVGPairs.VSVGPairType.SingleValue
        vs.Value = CDbl(102)
        vs.Status = "Request Queued, Executed Later"
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vs)

        vs = New VSVGPairs.VSPair(ePairStatusControl.Status)
        vs.PairType = VSVGPairs.VSVGPairType.SingleValue
        vs.Value = CDbl(103)
        vs.Status = "Application Rejected the Request"
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vs)

    End Sub


    ''' <summary>
    ''' Creates an Off button at value 0 with a closed-valve graphic. For each valve it then adds
    ''' seven "on for N minutes" buttons and matching open-valve graphics. All of these go on the
    ''' same device.
    ''' </summary>
    Private Sub Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_IRRIGATION(ByRef zd As clsZWaveDevice)
        If zd Is Nothing Then Return
        If Not (zd.PARENT Or zd.CHILD) Then
            Return 'Child Select handler will cover
        End If
        ' The parent root device is skipped, so only devices without that relationship get the
        ' valve buttons. A device with no HSDV passes this check.
        If (zd.HSDV IsNot Nothing) Then
            If zd.HSDV.Relationship(hs) = Enums.eRelationship.Parent_Root Then Return
        End If

        Dim numvalves As Integer
        Try
            ' Byte 3 of the support data holds the valve count. If reading it throws, the error is
            ' logged and the method returns before any pair is added, including the Off pair.
            numvalves = zd.ZWData.Support_Byte(3) 'Number of Valves
        Catch ex As Exception
            Util.LogError("Error determining number of valves for creating devices: " & ex.Message, Nothing, "")
            Return
        End Try


        ' ePairStatusControl.Both makes value 0 work as a clickable button and as the status text
        ' when the device reports 0.
        Dim vs As VSVGPairs.VSPair
        vs = New VSVGPairs.VSPair(ePairStatusControl.Both)
        vs.PairType = VSVGPairs.VSVGPairType.SingleValue
        vs.Render = Enums.CAPIControlType.Button
        vs.Value = 0
        vs.Status = "Off"
        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vs)
        'Add the Command shortcuts
        Dim vgg As VSVGPairs.VGPair
        vgg = New VSVGPairs.VGPair
        vgg.PairType = VSVGPairs.VSVGPairType.SingleValue
        vgg.Set_Value = 0
        vgg.Graphic = "/images/HomeSeer/status/valveclosed.png"
        Default_VG_Pairs_AddUpdateUtil(zd.dvRef, vgg)


        ' A valve count of 0 skips the loop and leaves only the Off pair. Each button value puts
        ' the minutes in the high byte and the valve number in the low byte. For example, valve 3
        ' for 20 minutes is &H1400 + 3 = 5123 (0x1403).
        For valve As Integer = 1 To numvalves
            vs = New VSVGPairs.VSPair(ePairStatusControl.Both)
            vs.PairType = VSVGPairs.VSVGPairType.SingleValue
            vs.Render = Enums.CAPIControlType.Button
            ' &H500 is 5 × 256 = 1280, so valve 1 for 5 minutes is 1281 and valve 2 is 1282.
            ' &HA00, &H1400, &H1E00, &H2800, &H3200 and &H3C00 encode 10 to 60 minutes in the same
            ' way.
            vs.Value = &H500 + valve
            vs.Status = "Valve " & valve.ToString & " On for 5 min"
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vs)
            'Add the Command shortcuts
            vs = New VSVGPairs.VSPair(ePairStatusControl.Both)
            vs.PairType = VSVGPairs.VSVGPairType.SingleValue
            vs.Render = Enums.CAPIControlType.Button
            vs.Value = &HA00 + valve
            vs.Status = "Valve " & valve.ToString & " On for 10 min"
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vs)
            'Add the Command shortcuts
            vs = New VSVGPairs.VSPair(ePairStatusControl.Both)
            vs.PairType = VSVGPairs.VSVGPairType.SingleValue
            vs.Render = Enums.CAPIControlType.Button
            vs.Value = &H1400 + valve
            vs.Status = "Valve " & valve.ToString & " On for 20 min"
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vs)
            'Add the Command shortcuts
            vs = New VSVGPairs.VSPair(ePairStatusControl.Both)
            vs.PairType = VSVGPairs.VSVGPairType.SingleValue
            vs.Render = Enums.CAPIControlType.Button
            vs.Value = &H1E00 + valve
            vs.Status = "Valve " & valve.ToString & " On for 30 min"
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vs)
            'Add the Command shortcuts
            vs = New VSVGPairs.VSPair(ePairStatusControl.Both)
            vs.PairType = VSVGPairs.VSVGPairType.SingleValue
            vs.Render = Enums.CAPIControlType.Button
            vs.Value = &H2800 + valve
            vs.Status = "Valve " & valve.ToString & " On for 40 min"
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vs)
            'Add the Command shortcuts
            vs = New VSVGPairs.VSPair(ePairStatusControl.Both)
            vs.PairType = VSVGPairs.VSVGPairType.SingleValue
            vs.Render = Enums.CAPIControlType.Button
            vs.Value = &H3200 + valve
            vs.Status = "Valve " & valve.ToString & " On for 50 min"
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vs)
            'Add the Command shortcuts
            vs = New VSVGPairs.VSPair(ePairStatusControl.Both)
            vs.PairType = VSVGPairs.VSVGPairType.SingleValue
            vs.Render = Enums.CAPIControlType.Button
            vs.Value = &H3C00 + valve
            vs.Status = "Valve " & valve.ToString & " On for 60 min"
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vs)
            'Add the Command shortcuts
            vgg = New VSVGPairs.VGPair
            vgg.PairType = VSVGPairs.VSVGPairType.SingleValue
            vgg.Set_Value = &H500 + valve
            vgg.Graphic = "/images/HomeSeer/status/valveopen.png"
            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, vgg)
            'Add the Command shortcuts
            vgg = New VSVGPairs.VGPair
            vgg.PairType = VSVGPairs.VSVGPairType.SingleValue
            vgg.Set_Value = &HA00 + valve
            vgg.Graphic = "/images/HomeSeer/status/valveopen.png"
            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, vgg)
            'Add the Command shortcuts
            vgg = New VSVGPairs.VGPair
            vgg.PairType = VSVGPairs.VSVGPairType.SingleValue
            vgg.Set_Value = &H1400 + valve
            vgg.Graphic = "/images/HomeSeer/status/valveopen.png"
            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, vgg)
            'Add the Command shortcuts
            vgg = New VSVGPairs.VGPair
            vgg.PairType = VSVGPairs.VSVGPairType.SingleValue
            vgg.Set_Value = &H1E00 + valve
            vgg.Graphic = "/images/HomeSeer/status/valveopen.png"
            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, vgg)
            'Add the Command shortcuts
            vgg = New VSVGPairs.VGPair
            vgg.PairType = VSVGPairs.VSVGPairType.SingleValue
            vgg.Set_Value = &H2800 + valve
            vgg.Graphic = "/images/HomeSeer/status/valveopen.png"
            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, vgg)
            'Add the Command shortcuts
            vgg = New VSVGPairs.VGPair
            vgg.PairType = VSVGPairs.VSVGPairType.SingleValue
            vgg.Set_Value = &H3200 + valve
            vgg.Graphic = "/images/HomeSeer/status/valveopen.png"
            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, vgg)
            'Add the Command shortcuts
            vgg = New VSVGPairs.VGPair
            vgg.PairType = VSVGPairs.VSVGPairType.SingleValue
            vgg.Set_Value = &H3C00 + valve
            vgg.Graphic = "/images/HomeSeer/status/valveopen.png"
            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, vgg)
        Next

    End Sub

    ''' <summary>
    ''' May add a reset control for accumulated meter scales. It then adds one status range covering
    ''' every Int32 value with three decimals and a scale suffix. For electric meters it may retag
    ''' the device type, and it adds a graphic chosen by meter type.
    ''' </summary>
    Private Sub Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_METER(ByRef zd As clsZWaveDevice)
        If zd Is Nothing Then Return
        If Not (zd.PARENT Or zd.CHILD) Then
            Return 'Child Select handler will cover
        End If
        If (zd.HSDV IsNot Nothing) Then
            ' Like the irrigation builder, the parent root device gets no meter pairs; only
            ' devices with another relationship, or with no HSDV, continue.
            If zd.HSDV.Relationship(hs) = Enums.eRelationship.Parent_Root Then Return
        End If

        Dim vs As VSVGPairs.VSPair
        Dim vgg As VSVGPairs.VGPair

        ' The command class type byte is read directly as the meter type. It decides both the
        ' device-type update and the graphic below.
        Dim MeterType As ZW_ConstantsEnums.METER_REPORT_METER_TYPE = zd.ZWData.ccs_Type
        ' Scale stays NOT_SUPPORTED unless the support object exists, is populated and reports
        ' reset support. Only then can the reset control be added.
        Dim Scale As ZW_ConstantsEnums.ZW_METER_SCALE_SUPPORTED_VALUES = ZW_ConstantsEnums.ZW_METER_SCALE_SUPPORTED_VALUES.NOT_SUPPORTED

        If zd.ZWData.Meter_Support_Obj IsNot Nothing Then
            If zd.ZWData.Meter_Support_Obj.Populated Then
                If zd.ZWData.Meter_Support_Obj.Reset_Supported Then
                    ' The meter type and report scale are converted to a support index, which is
                    ' then used to look up the supported scale enum.
                    Dim tScale As Byte = Util.Convert_Meter_Report_to_Support(zd.ZWData.Meter_Support_Obj.Meter_Type, zd.ZWData.ccs_Scale)
                    Scale = zd.ZWData.Meter_Support_Obj.Scale_Supported(tScale)
                    ' The choice rests on the enum member's name. Any supported scale whose name
                    ' contains "ACCUMULATED", in any letter case, gets the reset control at value
                    ' 0.
                    If Scale.ToString.ToUpper.Contains("ACCUMULATED") Then
                        vs = New VSVGPairs.VSPair(ePairStatusControl.Control)
                        vs.PairType = VSVGPairs.VSVGPairType.SingleValue
                        vs.Value = CDbl(0)
                        vs.Status = "Reset Accumulated Values"
                        vs.Render = Enums.CAPIControlType.Values
                        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vs)
                    End If
                End If
            End If
        End If

        ' A single range from Int32.MinValue to Int32.MaxValue catches every reported value.
        ' IncludeValues shows the number itself, padded to three decimals. HasScale works with the
        ' " @S@" suffix so that the scale text appears after the number.
        vs = New VSVGPairs.VSPair(ePairStatusControl.Status)
        vs.PairType = VSVGPairs.VSVGPairType.Range
        vs.RangeStart = Int32.MinValue
        vs.RangeEnd = Int32.MaxValue
        vs.RangeStatusPrefix = ""
        vs.RangeStatusSuffix = " @S@"
        vs.IncludeValues = True
        vs.ValueOffset = 0
        vs.HasScale = True
        vs.RangeStatusDecimals = 3
        vs.ZeroPadding = True

        ' Only electric meters with a support object are retagged. Support index 1 becomes KWH, 4
        ' becomes Watts, 16 becomes Volts and 32 becomes Amps. Any other index leaves the device
        ' type unchanged.
        If MeterType = ZW_ConstantsEnums.METER_REPORT_METER_TYPE.Electric_meter AndAlso zd.ZWData.Meter_Support_Obj IsNot Nothing Then
            Select Case Util.Convert_Meter_Report_to_Support(zd.ZWData.Meter_Support_Obj.Meter_Type, zd.ZWData.ccs_Scale)
                Case 1
                    ' Read, modify, write: the current type info is fetched and its API and type
                    ' are changed. It is then written back through DeviceType_Set, so its other
                    ' fields keep their values.
                    Dim tDT As DeviceTypeInfo_m.DeviceTypeInfo = zd.HSDV.DeviceType_Get(hs)
                    tDT.Device_API = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Energy
                    tDT.Device_Type = Enums.eDeviceType_Energy.KWH
                    zd.HSDV.DeviceType_Set(hs) = tDT
                Case 4
                    Dim tDT As DeviceTypeInfo_m.DeviceTypeInfo = zd.HSDV.DeviceType_Get(hs)
                    tDT.Device_API = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Energy
                    tDT.Device_Type = Enums.eDeviceType_Energy.Watts
                    zd.HSDV.DeviceType_Set(hs) = tDT
                Case 32
                    Dim tDT As DeviceTypeInfo_m.DeviceTypeInfo = zd.HSDV.DeviceType_Get(hs)
                    tDT.Device_API = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Energy
                    tDT.Device_Type = Enums.eDeviceType_Energy.Amps
                    zd.HSDV.DeviceType_Set(hs) = tDT
                Case 16
                    Dim tDT As DeviceTypeInfo_m.DeviceTypeInfo = zd.HSDV.DeviceType_Get(hs)
                    tDT.Device_API = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Energy
                    tDT.Device_Type = Enums.eDeviceType_Energy.Volts
                    zd.HSDV.DeviceType_Set(hs) = tDT
            End Select
        End If


        ' The status range built above is added only after the device-type update; nothing in
        ' between changes it.
        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vs)

        'grahpic
        vgg = New VSVGPairs.VGPair
        vgg.PairType = VSVGPairs.VSVGPairType.Range
        vgg.RangeStart = Int32.MinValue
        vgg.RangeEnd = Int32.MaxValue
        ' Electric, gas and water meters each get their own graphic across the whole value range.
        ' Any other meter type still gets a range graphic pair, but with no Graphic assigned.
        Select Case MeterType
            Case ZW_ConstantsEnums.METER_REPORT_METER_TYPE.Electric_meter
                vgg.Graphic = "/images/HomeSeer/status/electricity.gif"
            Case ZW_ConstantsEnums.METER_REPORT_METER_TYPE.Gas_meter
                vgg.Graphic = "/images/HomeSeer/status/airflow.png"
            Case ZW_ConstantsEnums.METER_REPORT_METER_TYPE.Water_meter
                vgg.Graphic = "/images/HomeSeer/status/water.gif"
        End Select
        Default_VG_Pairs_AddUpdateUtil(zd.dvRef, vgg)

    End Sub

    ''' <summary>
    ''' Friend entry point so that other code in the assembly can build the pulse-meter pairs. It
    ''' forwards all three arguments unchanged to the private builder.
    ''' </summary>
    Friend Sub Friend_VSVG_Pairs_METER_PULSE(ByRef dv As clsZWaveDevice, Optional ByVal RangeSuffix As String = "", Optional ByVal RangeDivisor As Double = 0)
        Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_METER_PULSE(dv, RangeSuffix, RangeDivisor)
    End Sub


    ''' <summary>
    ''' Adds one status range over every Int32 value, showing the value to three decimals. The
    ''' divisor and unit suffix come from the caller.
    ''' </summary>
    Private Sub Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_METER_PULSE(ByRef dv As clsZWaveDevice, Optional ByVal RangeSuffix As String = "", Optional ByVal RangeDivisor As Double = 0)

        If dv Is Nothing Then Return
        If Not (dv.PARENT Or dv.CHILD) Then
            Return 'Child Select handler will cover
        End If

        Dim vs As VSVGPairs.VSPair
        vs = New VSVGPairs.VSPair(ePairStatusControl.Status)
        vs.PairType = VSVGPairs.VSVGPairType.Range
        vs.RangeStart = Int32.MinValue
        vs.RangeEnd = Int32.MaxValue
        vs.RangeStatusPrefix = ""
        ' A space is always prepended, so with the default empty RangeSuffix the status text ends
        ' in a single space.
        vs.RangeStatusSuffix = " " & RangeSuffix
        vs.IncludeValues = True
        vs.RangeStatusDecimals = 3
        vs.ZeroPadding = True
        vs.ValueOffset = 0
        ' The divisor is passed through as given, including the default of 0.
        vs.RangeStatusDivisor = RangeDivisor

        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vs)

    End Sub

    ''' <summary>
    ''' Devices whose root manufacturer ID is 1 get fixed status pairs: 0 shows Off, 99 shows On,
    ''' and 1 to 98 show a dim percentage. All other devices fall through to the standard builder,
    ''' with dimming set by Can_Dim.
    ''' </summary>
    Private Sub Devices_92_VSVG_Pairs_ZWAVE_SWITCH_REMOTE(ByRef dv As clsZWaveDevice)

        If dv Is Nothing Then Return
        If Not (dv.PARENT Or dv.CHILD) Then
            Return 'Child Select handler will cover
        End If

        If dv.ZWRoot.Manufacturer_ID = 1 Then
            'Zensys Remote
            Dim vs As VSVGPairs.VSPair
            vs = New VSVGPairs.VSPair(ePairStatusControl.Status)
            vs.PairType = VSVGPairs.VSVGPairType.SingleValue
            vs.Value = CDbl(99)
            vs.Status = "On"
            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vs)

            vs = New VSVGPairs.VSPair(ePairStatusControl.Status)
            vs.PairType = VSVGPairs.VSVGPairType.SingleValue
            vs.Value = CDbl(0)
            vs.Status = "Off"
            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vs)

            vs = New VSVGPairs.VSPair(ePairStatusControl.Status)
            ' With no offset, value 50 displays as "Dim 50%". The range stops at 98 so that it
            ' does not overlap the single-value pairs at 0 and 99.
            vs.PairType = VSVGPairs.VSVGPairType.Range
            vs.RangeStart = 1
            vs.RangeEnd = 98
            vs.RangeStatusPrefix = "Dim "
            vs.RangeStatusSuffix = "%"
            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vs)
        Else
            Devices_92_VSVG_Pairs_STANDARD(dv, dv.Can_Dim)
        End If

    End Sub

    ''' <summary>
    ''' Only the parent device is handled; a child returns here, unlike the other builders. All
    ''' existing pairs and the device string are cleared. Two button-rendered status pairs are then
    ''' added, 255 On and 0 Off, with on and off graphics.
    ''' </summary>
    Private Sub Devices_92_VSVG_Pairs_AEON_PANIC_BUTTON(ByRef dv As clsZWaveDevice)

        ' Completely resets the device
        If dv Is Nothing Then Return
        If Not (dv.PARENT) Then Exit Sub

        ' Clearing first means that each call leaves exactly the pairs added below, instead of
        ' merging them with pairs added earlier.
        hs.DeviceVSP_ClearAll(dv.dvRef, True)
        hs.DeviceVGP_ClearAll(dv.dvRef, True)
        hs.SetDeviceString(dv.dvRef, "", False)

        Dim vs As VSVGPairs.VSPair
        vs = New VSVGPairs.VSPair(ePairStatusControl.Status)

        vs.PairType = VSVGPairs.VSVGPairType.SingleValue
        ' Values 255 and 0 are the only ones given text or graphics. Any other reported value has
        ' no pair here.
        vs.Value = CDbl(255)
        vs.Status = "On"
        vs.Render = Enums.CAPIControlType.Button

        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vs)

        vs = New VSVGPairs.VSPair(ePairStatusControl.Status)
        vs.PairType = VSVGPairs.VSVGPairType.SingleValue
        vs.Value = CDbl(0)
        vs.Status = "Off"
        vs.Render = Enums.CAPIControlType.Button
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vs)

        Dim vgg As VSVGPairs.VGPair
        vgg = New VSVGPairs.VGPair
        vgg.PairType = VSVGPairs.VSVGPairType.SingleValue
        vgg.Set_Value = 0
        vgg.Graphic = "/images/HomeSeer/status/off.gif"
        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgg)

        vgg = New VSVGPairs.VGPair
        vgg.PairType = VSVGPairs.VSVGPairType.SingleValue
        vgg.Set_Value = 255
        vgg.Graphic = "/images/HomeSeer/status/on.gif"
        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgg)

    End Sub


    ''' <summary>
    ''' After the same full clear as the panic button builder, adds button status pairs. Button n
    ''' pressed is value 2n − 1 and button n held is 2n, for buttons 1 to 4; value 0 is Off. For
    ''' example, button 3 held is 6.
    ''' </summary>
    Private Sub Devices_92_VSVG_Pairs_AEON_KEYFOB(ByRef dv As clsZWaveDevice)

        ' Completely resets the device
        If dv Is Nothing Then Return
        If Not (dv.PARENT) Then Exit Sub

        ' Clearing both pair sets and the device string makes the result independent of any pairs
        ' set before.
        hs.DeviceVSP_ClearAll(dv.dvRef, True)
        hs.DeviceVGP_ClearAll(dv.dvRef, True)
        hs.SetDeviceString(dv.dvRef, "", False)

        Dim vs As VSVGPairs.VSPair
        vs = New VSVGPairs.VSPair(ePairStatusControl.Status)
        vs.PairType = VSVGPairs.VSVGPairType.SingleValue
        vs.Value = CDbl(1)
        vs.Status = "Button 1 On"
        vs.Render = Enums.CAPIControlType.Button

        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vs)

        vs = New VSVGPairs.VSPair(ePairStatusControl.Status)
        vs.PairType = VSVGPairs.VSVGPairType.SingleValue
        vs.Value = CDbl(2)
        vs.Status = "Button 1 Held"
        vs.Render = Enums.CAPIControlType.Button

        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vs)

        vs = New VSVGPairs.VSPair(ePairStatusControl.Status)
        vs.PairType = VSVGPairs.VSVGPairType.SingleValue
        vs.Value = CDbl(3)
        vs.Status = "Button 2 On"
        vs.Render = Enums.CAPIControlType.Button

        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vs)

        vs = New VSVGPairs.VSPair(ePairStatusControl.Status)
        vs.PairType = VSVGPairs.VSVGPairType.SingleValue
        vs.Value = CDbl(4)
        vs.Status = "Button 2 Held"
        vs.Render = Enums.CAPIControlType.Button

        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vs)

        vs = New VSVGPairs.VSPair(ePairStatusControl.Status)
        vs.PairType = VSVGPairs.VSVGPairType.SingleValue
        vs.Value = CDbl(5)
        vs.Status = "Button 3 On"
        vs.Render = Enums.CAPIControlType.Button

        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vs)

        vs = New VSVGPairs.VSPair(ePairStatusControl.Status)
        vs.PairType = VSVGPairs.VSVGPairType.SingleValue
        vs.Value = CDbl(6)
        vs.Status = "Button 3 Held"
        vs.Render = Enums.CAPIControlType.Button

        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vs)

        vs = New VSVGPairs.VSPair(ePairStatusControl.Status)
        vs.PairType = VSVGPairs.VSVGPairType.SingleValue
        vs.Value = CDbl(7)
        vs.Status = "Button 4 On"
        vs.Render = Enums.CAPIControlType.Button

        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vs)

        vs = New VSVGPairs.VSPair(ePairStatusControl.Status)
        vs.PairType = VSVGPairs.VSVGPairType.SingleValue
        vs.Value = CDbl(8)
        vs.Status = "Button 4 Held"
        vs.Render = Enums.CAPIControlType.Button

        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vs)

        ' Value 0 is the only Off state; it pairs with the off graphic added below.
        vs = New VSVGPairs.VSPair(ePairStatusControl.Status)
        vs.PairType = VSVGPairs.VSVGPairType.SingleValue
        vs.Value = CDbl(0)
        vs.Status = "Off"
        vs.Render = Enums.CAPIControlType.Button
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vs)

        Dim vgg As VSVGPairs.VGPair
        vgg = New VSVGPairs.VGPair
        vgg.PairType = VSVGPairs.VSVGPairType.SingleValue
        vgg.Set_Value = 0
        vgg.Graphic = "/images/HomeSeer/status/off.gif"
        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgg)

        ' Every value from 1 to 8, whether pressed or held on any button, gets the same on
        ' graphic. Only 0 shows the off graphic.
        vgg = New VSVGPairs.VGPair
        vgg.PairType = VSVGPairs.VSVGPairType.SingleValue
        vgg.Set_Value = 1
        vgg.Graphic = "/images/HomeSeer/status/on.gif"
        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgg)

        vgg = New VSVGPairs.VGPair
        vgg.PairType = VSVGPairs.VSVGPairType.SingleValue
        vgg.Set_Value = 2
        vgg.Graphic = "/images/HomeSeer/status/on.gif"
        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgg)

        vgg = New VSVGPairs.VGPair
        vgg.PairType = VSVGPairs.VSVGPairType.SingleValue
        vgg.Set_Value = 3
        vgg.Graphic = "/images/HomeSeer/status/on.gif"
        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgg)

        vgg = New VSVGPairs.VGPair
        vgg.PairType = VSVGPairs.VSVGPairType.SingleValue
        vgg.Set_Value = 4
        vgg.Graphic = "/images/HomeSeer/status/on.gif"
        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgg)

        vgg = New VSVGPairs.VGPair
        vgg.PairType = VSVGPairs.VSVGPairType.SingleValue
        vgg.Set_Value = 5
        vgg.Graphic = "/images/HomeSeer/status/on.gif"
        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgg)

        vgg = New VSVGPairs.VGPair
        vgg.PairType = VSVGPairs.VSVGPairType.SingleValue
        vgg.Set_Value = 6
        vgg.Graphic = "/images/HomeSeer/status/on.gif"
        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgg)

        vgg = New VSVGPairs.VGPair
        vgg.PairType = VSVGPairs.VSVGPairType.SingleValue
        vgg.Set_Value = 7
        vgg.Graphic = "/images/HomeSeer/status/on.gif"
        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgg)

        vgg = New VSVGPairs.VGPair
        vgg.PairType = VSVGPairs.VSVGPairType.SingleValue
        vgg.Set_Value = 8
        vgg.Graphic = "/images/HomeSeer/status/on.gif"
        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgg)

    End Sub

End Class

' Builds HomeSeer value/status pairs and value/graphic pairs for Z-Wave devices that report Switch
' Multilevel, plus a single catch-all range pair for multilevel sensor values. The main builder
' resolves the parent device and sends FortrezZ valves and sirens to their own builder. Otherwise
' it picks one of two layouts: a fixed dimmer layout, or a layout driven by the parent's support
' bytes. Support bytes are read only after SWITCH_MULTILEVEL_V3_and_POPULATED confirms version 3
' or higher and at least two bytes, and the primary and secondary validators then accept only byte
' values 1 through 7. Every pair is written to the device's dvRef through
' Default_VS_Pairs_AddUpdateUtil or Default_VG_Pairs_AddUpdateUtil.
Option Strict Off
Option Explicit On

Imports Scheduler
Imports HomeSeerAPI
Imports Zensys.ZWave.Enums
Imports Zensys.ZWave.CommandClasses
Imports Zensys.ZWave.Devices
Imports Zensys.ZWave
Imports ZWaveHS_COM


Partial Class clsZwave


    Private Sub Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(ByRef dv As clsZWaveDevice, ByVal RangeStatusDecimals As Integer)

        If dv Is Nothing Then Exit Sub
        ' Devices that are neither parent nor child get no pair at all.
        If dv.PARENT = True Or dv.CHILD = True Then
            'ok
        Else
            Exit Sub
        End If
        Dim PairL As VSVGPairs.VSPair

        PairL = New VSVGPairs.VSPair(ePairStatusControl.Status)
        PairL.PairType = VSVGPairs.VSVGPairType.Range
        PairL.RangeStart = Int32.MinValue
        PairL.RangeEnd = Int32.MaxValue
        PairL.RangeStatusPrefix = ""
        PairL.RangeStatusSuffix = " @S@"
        PairL.IncludeValues = True
        PairL.ValueOffset = 0
        PairL.RangeStatusDecimals = RangeStatusDecimals
        PairL.ZeroPadding = False
        PairL.HasScale = True
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, PairL)

    End Sub

#Region "Switch Multilevel Support Functions"

    ''' <summary>
    ''' Returns True when the parent passes the version and support-byte gate and the first entry of
    ''' support_byte_switch_multilevel is 1 to 7. The gate checks only Support_Byte, so any
    ''' exception from reading this array is caught and the result is False.
    ''' </summary>
    Private Function SWITCH_MULTILEVEL_SUPPORTED_Primary_Valid(ByRef zd As clsZWaveDevice) As Boolean

        If Not SWITCH_MULTILEVEL_V3_and_POPULATED(zd) Then Return False


        Try

            Select Case zd.ZWData.support_byte_switch_multilevel(0)

                ' Example traces: a byte of 3 returns True, while 0, or 8 and above, returns
                ' False.
                Case 0
                    Return False

                Case 1 To 7
                    ''' Known Values
                    Return True


                Case Else
                    'Unknown Values, Should realize it and encapsulate
                    Return False


            End Select


        Catch ex As Exception

            Return False

        End Try

        Return False

    End Function

    ''' <summary>
    ''' Same gate as the primary check, but it tests Support_Byte(1). The gate guarantees that index
    ''' exists because it requires Length &gt; 1. Values 1 to 7 enable the level-change controls
    ''' built by the main method.
    ''' </summary>
    Private Function SWITCH_MULTILEVEL_SUPPORTED_Secondary_Valid(ByRef zd As clsZWaveDevice) As Boolean

        If Not SWITCH_MULTILEVEL_V3_and_POPULATED(zd) Then Return False

        Try

            Select Case zd.ZWData.Support_Byte(1)

                Case 0
                    Return False

                Case 1 To 7
                    ''' Known Values
                    Return True


                Case Else
                    'Unknown Values, Should realize it and encapsulate
                    Return False


            End Select

        Catch ex As Exception

            Return False

        End Try

        Return False

    End Function

    ''' <summary>
    ''' Returns True only when Switch Multilevel is at least version 3 and Support_Byte holds two or
    ''' more entries. Callers rely on this before reading indexes 0 and 1.
    ''' </summary>
    Private Function SWITCH_MULTILEVEL_V3_and_POPULATED(ByRef zd As clsZWaveDevice) As Boolean

        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False

        ' A stored version below 3, or equal to 255, is not trusted, so the network's version
        ' table for this node decides instead. A stored version of 3 to 254 skips the network
        ' lookup entirely. Example: stored 2 with network 4 passes, while stored 255 with network
        ' 255 fails because of the > 250 test.
        If zd.ZWData.CommandClass_Version < 3 Or zd.ZWData.CommandClass_Version = 255 Then
            Try
                ' Any failure while querying the network counts as "not version 3", so the caller
                ' falls back to the fixed dimmer layout.
                Dim nwVersion As Byte = zd.API.MyNetwork().CCVersion(zd.Node_ID, CommandClasses.Types.Switch_Multilevel)
                If nwVersion < 3 Then Return False
                If nwVersion > 250 Then Return False
            Catch ex As Exception
                Return False
            End Try
        End If
        If zd.ZWData.Support_Byte Is Nothing Then
            Return False
        Else

            ' Two bytes are needed because index 0 describes the switch type and index 1 feeds the
            ' secondary level-change check; a single byte is treated the same as no data.
            If zd.ZWData.Support_Byte.Length > 1 Then
                Return True
            Else
                Return False
            End If


        End If


    End Function


    ''' <summary>
    ''' Entry point for Switch Multilevel pairs. Support data is always read from PARENTZD, but
    ''' every pair is written to zd.dvRef, so a child device shows labels derived from its parent's
    ''' support bytes. Existing pairs are added or updated through the shared utilities, so running
    ''' this again refreshes them in place.
    ''' </summary>
    Private Sub Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SWITCH_MULTILEVEL(ByRef zd As clsZWaveDevice)

        If zd Is Nothing Then Exit Sub
        If zd.ZWData Is Nothing Then Exit Sub

        Dim PARENTZD As clsZWaveDevice = Nothing

        ' A parent is its own source of support data. A child takes its parent's data, and if
        ' GetParent returns Nothing the method exits without adding pairs.
        If zd.PARENT Then
            PARENTZD = zd
        ElseIf zd.CHILD Then
            PARENTZD = zd.GetParent
        Else
            Exit Sub
        End If

        If PARENTZD Is Nothing Then Exit Sub

        'check capability 
        If Not zd.ZWRoot.CheckClass(CommandClasses.Types.Switch_Multilevel) Then Exit Sub


        ' Both FortrezZ valves and sirens use the FortrezZ builder and skip all generic pairs
        ' below.
        If IsFortrezZValve_Any(zd) Then
            Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SWITCH_MULTILEVEL_FortrezZ(zd)
            Exit Sub
        End If

        If IsFortrezZSiren(zd) Then
            Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SWITCH_MULTILEVEL_FortrezZ(zd)
            Exit Sub
        End If


        Dim PairL As VSVGPairs.VSPair


        ' No usable support information, so a fixed dimmer layout is built on row 1: Off at 0, a
        ' Dim slider for 1–98, On at 99 and Last at 255.
        If Not SWITCH_MULTILEVEL_V3_and_POPULATED(PARENTZD) Then

#Region "No SupportInfo"


            PairL = New VSVGPairs.VSPair(ePairStatusControl.Both)
            PairL.PairType = VSVGPairs.VSVGPairType.SingleValue
            PairL.ControlUse = ePairControlUse._Off
            PairL.Value = 0
            PairL.Status = "Off"
            PairL.Render = HomeSeerAPI.Enums.CAPIControlType.Button
            PairL.Render_Location.Row = 1
            PairL.Render_Location.Column = 1
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, PairL)


            PairL = New VSVGPairs.VSPair(ePairStatusControl.Both)
            PairL.PairType = VSVGPairs.VSVGPairType.Range
            PairL.ControlUse = ePairControlUse._Dim
            PairL.RangeStart = 1
            PairL.RangeEnd = 98
            PairL.RangeStatusPrefix = "Dim "
            PairL.RangeStatusSuffix = "%"
            PairL.Render = HomeSeerAPI.Enums.CAPIControlType.ValuesRangeSlider
            PairL.Render_Location.Row = 1
            PairL.Render_Location.Column = 2
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, PairL)


            PairL = New VSVGPairs.VSPair(ePairStatusControl.Both)
            PairL.PairType = VSVGPairs.VSVGPairType.SingleValue
            PairL.ControlUse = ePairControlUse._On
            PairL.Value = 99
            PairL.Status = "On"
            PairL.Render = HomeSeerAPI.Enums.CAPIControlType.Button
            PairL.Render_Location.Row = 1
            PairL.Render_Location.Column = 3
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, PairL)


            ' 255 is a separate button marked On_Alternate, distinct from the plain On at 99.
            PairL = New VSVGPairs.VSPair(ePairStatusControl.Both)
            PairL.PairType = VSVGPairs.VSVGPairType.SingleValue
            PairL.ControlUse = ePairControlUse._On_Alternate
            PairL.Value = 255
            PairL.Status = "Last"
            PairL.Render = HomeSeerAPI.Enums.CAPIControlType.Button
            PairL.Render_Location.Row = 1
            PairL.Render_Location.Column = 4
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, PairL)


            ' This test uses zd's own stored version, not the parent's support bytes. A device at
            ' version 3 to 254 therefore gets generic level-change buttons even though the
            ' support-byte gate failed.
            If zd.ZWData.CommandClass_Version > 2 And zd.ZWData.CommandClass_Version < 255 Then


                Try
                    ' Errors from setting the popup flag are ignored, so the level-change pairs
                    ' are still created.
                    zd.HSDV.MISC_Set(Globals.hs, HomeSeerAPI.Enums.dvMISC.CONTROL_POPUP)

                Catch ex As Exception

                End Try

                ' Each level-change control value has a status value exactly 1000 higher:
                ' 1000→2000 Dimming, 1001→2001 Brightening, 1255→2255 Stopped. The controls occupy
                ' row 3 in the column order Start Dimming, Stop, Start Brightening.
                PairL = New VSVGPairs.VSPair(ePairStatusControl.Control)
                PairL.PairType = VSVGPairs.VSVGPairType.SingleValue
                PairL.Render_Location.Row = 3
                PairL.Render_Location.Column = 1
                PairL.Render_Location.ColumnSpan = 1
                PairL.Value = 1000
                PairL.Status = "Start Dimming"
                PairL.Render = HomeSeerAPI.Enums.CAPIControlType.Button
                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, PairL)

                PairL = New VSVGPairs.VSPair(ePairStatusControl.Status)
                PairL.PairType = VSVGPairs.VSVGPairType.SingleValue
                PairL.Value = 2000
                PairL.Status = "Dimming"
                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, PairL)


                PairL = New VSVGPairs.VSPair(ePairStatusControl.Control)
                PairL.PairType = VSVGPairs.VSVGPairType.SingleValue
                PairL.Render_Location.Row = 3
                PairL.Render_Location.Column = 3
                PairL.Render_Location.ColumnSpan = 1
                PairL.Value = 1001
                PairL.Status = "Start Brightening"
                PairL.ControlUse = ePairControlUse._On_Alternate
                PairL.Render = HomeSeerAPI.Enums.CAPIControlType.Button
                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, PairL)

                PairL = New VSVGPairs.VSPair(ePairStatusControl.Status)
                PairL.PairType = VSVGPairs.VSVGPairType.SingleValue
                PairL.Value = 2001
                PairL.Status = "Brightening"
                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, PairL)


                PairL = New VSVGPairs.VSPair(ePairStatusControl.Control)
                PairL.PairType = VSVGPairs.VSVGPairType.SingleValue
                PairL.Render_Location.Row = 3
                PairL.Render_Location.Column = 2
                PairL.Render_Location.ColumnSpan = 1
                PairL.Value = 1255
                PairL.Status = "Stop"
                PairL.Render = HomeSeerAPI.Enums.CAPIControlType.Button
                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, PairL)

                PairL = New VSVGPairs.VSPair(ePairStatusControl.Status)
                PairL.PairType = VSVGPairs.VSVGPairType.SingleValue
                PairL.Value = 2255
                PairL.Status = "Stopped"
                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, PairL)

            Else

                'We could clean up the icons here, but not likely anyone will see a difference either way

                Try
                    ' When the version does not qualify, the popup flag is cleared, so a device
                    ' that no longer qualifies does not keep it; any error is ignored.
                    zd.HSDV.MISC_Clear(Globals.hs, HomeSeerAPI.Enums.dvMISC.CONTROL_POPUP)
                Catch ex As Exception

                End Try

            End If


            ' The fallback layout always gets the default dimmer graphics.
            Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SWITCH_MULTILEVEL_Default_Graphics(zd)

#End Region

        Else

#Region "Have Support Information"


            ' The same array is reused for the primary switch-type words and later for the
            ' secondary level-change words.
            Dim sWords() As String = Nothing

            If SWITCH_MULTILEVEL_SUPPORTED_Primary_Valid(PARENTZD) Then

                ' The converter is expected to return two labels: index 0 names the 0 (Off) end
                ' and index 1 names the 99 (On) end. Unless exactly two come back, none of these
                ' four pairs are added.
                sWords = ZWApplication.Convert_SWITCH_MULTILEVEL_SWITCH_TYPE_ToString(PARENTZD.ZWData.Support_Byte(0))

                If sWords IsNot Nothing Then
                    If sWords.Length = 2 Then

                        PairL = New VSVGPairs.VSPair(ePairStatusControl.Both)
                        PairL.PairType = VSVGPairs.VSVGPairType.SingleValue
                        PairL.ControlUse = ePairControlUse._On
                        PairL.Value = 99
                        PairL.Status = sWords(1)
                        PairL.Render = HomeSeerAPI.Enums.CAPIControlType.Button
                        PairL.Render_Location.Row = 1
                        PairL.Render_Location.Column = 2
                        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, PairL)

                        PairL = New VSVGPairs.VSPair(ePairStatusControl.Both)
                        PairL.PairType = VSVGPairs.VSVGPairType.SingleValue
                        PairL.ControlUse = ePairControlUse._Off
                        PairL.Value = 0
                        PairL.Status = sWords(0)
                        PairL.Render = HomeSeerAPI.Enums.CAPIControlType.Button
                        PairL.Render_Location.Row = 1
                        PairL.Render_Location.Column = 1
                        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, PairL)

                        ' Unlike the fallback layout, the slider sits alone on row 2, spanning
                        ' three columns, with a "%" suffix and no "Dim " prefix.
                        PairL = New VSVGPairs.VSPair(ePairStatusControl.Both)
                        PairL.PairType = VSVGPairs.VSVGPairType.Range
                        PairL.ControlUse = ePairControlUse._Dim
                        PairL.RangeStart = 1
                        PairL.RangeEnd = 98
                        PairL.RangeStatusSuffix = "%"
                        PairL.Render = HomeSeerAPI.Enums.CAPIControlType.ValuesRangeSlider
                        PairL.Render_Location.Row = 2
                        PairL.Render_Location.Column = 1
                        PairL.Render_Location.ColumnSpan = 3
                        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, PairL)

                        ' Values 100–254 are status-only, so a level outside the controllable
                        ' range still shows as "Unknown " followed by the value instead of blank
                        ' text.
                        PairL = New VSVGPairs.VSPair(ePairStatusControl.Status)
                        PairL.PairType = VSVGPairs.VSVGPairType.Range
                        PairL.RangeStart = 100
                        PairL.RangeEnd = 254
                        PairL.RangeStatusPrefix = "Unknown "
                        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, PairL)

                    End If
                End If

                ' Default graphics are attached only when the first support byte is exactly 1;
                ' other switch types get text pairs without images.
                If PARENTZD.ZWData.Support_Byte(0) = 1 Then
                    Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SWITCH_MULTILEVEL_Default_Graphics(zd)
                End If

            Else

                ' Support data exists but the primary byte is not 1–7. The value is then shown as
                ' a generic position: 0–99 is controllable, 100–254 is status-only as unknown, and
                ' 255 is its own single value.
                PairL = New VSVGPairs.VSPair(ePairStatusControl.Both)
                PairL.PairType = VSVGPairs.VSVGPairType.Range
                PairL.RangeStart = 0
                PairL.RangeEnd = 99
                PairL.RangeStatusPrefix = "Position "
                PairL.Render = HomeSeerAPI.Enums.CAPIControlType.ValuesRange
                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, PairL)


                PairL = New VSVGPairs.VSPair(ePairStatusControl.Status)
                PairL.PairType = VSVGPairs.VSVGPairType.Range
                PairL.RangeStart = 100
                PairL.RangeEnd = 254
                PairL.RangeStatusPrefix = "Unknown Position "
                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, PairL)

                PairL = New VSVGPairs.VSPair(ePairStatusControl.Both)
                PairL.PairType = VSVGPairs.VSVGPairType.SingleValue
                PairL.Value = 255
                PairL.Status = "Position 255"
                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, PairL)

            End If


            ' The level-change controls require a valid secondary byte and two labels from each
            ' converter. If either converter yields anything else, no level-change pairs or popup
            ' flag are set.
            If SWITCH_MULTILEVEL_SUPPORTED_Secondary_Valid(PARENTZD) Then

                sWords = ZWApplication.Convert_SWITCH_MULTILEVEL_SWITCH_TYPE_LEVEL_CHANGE_ToString(PARENTZD.ZWData.Support_Byte(1))
                ' This second converter supplies the in-progress wording used for status values
                ' 2000 and 2001, matching the start labels used on controls 1000 and 1001.
                Dim sWordsInPro() As String = ZWApplication.Convert_SWITCH_MULTILEVEL_SWITCH_TYPE_LEVEL_CHANGE_In_Progress_ToString(PARENTZD.ZWData.Support_Byte(1))

                If sWords IsNot Nothing AndAlso sWordsInPro IsNot Nothing Then
                    If sWords.Length = 2 AndAlso sWordsInPro.Length = 2 Then


                        Try
                            zd.HSDV.MISC_Set(Globals.hs, HomeSeerAPI.Enums.dvMISC.CONTROL_POPUP)

                        Catch ex As Exception

                        End Try


                        ' The control and status numbers here match the fallback layout:
                        ' 1000/2000, 1001/2001 and 1255/2255. Only the labels come from the
                        ' converters.
                        PairL = New VSVGPairs.VSPair(ePairStatusControl.Control)
                        PairL.PairType = VSVGPairs.VSVGPairType.SingleValue
                        PairL.Render_Location.Row = 3
                        PairL.Render_Location.Column = 1
                        PairL.Render_Location.ColumnSpan = 1
                        PairL.Value = 1000
                        PairL.Status = sWords(0)
                        PairL.Render = HomeSeerAPI.Enums.CAPIControlType.Button
                        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, PairL)

                        PairL = New VSVGPairs.VSPair(ePairStatusControl.Status)
                        PairL.PairType = VSVGPairs.VSVGPairType.SingleValue
                        PairL.Value = 2000
                        PairL.Status = sWordsInPro(0)
                        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, PairL)


                        PairL = New VSVGPairs.VSPair(ePairStatusControl.Control)
                        PairL.PairType = VSVGPairs.VSVGPairType.SingleValue
                        PairL.Render_Location.Row = 3
                        PairL.Render_Location.Column = 3
                        PairL.Render_Location.ColumnSpan = 1
                        PairL.Value = 1001
                        PairL.Status = sWords(1)
                        PairL.ControlUse = ePairControlUse._On_Alternate
                        PairL.Render = HomeSeerAPI.Enums.CAPIControlType.Button
                        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, PairL)

                        PairL = New VSVGPairs.VSPair(ePairStatusControl.Status)
                        PairL.PairType = VSVGPairs.VSVGPairType.SingleValue
                        PairL.Value = 2001
                        PairL.Status = sWordsInPro(1)
                        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, PairL)


                        PairL = New VSVGPairs.VSPair(ePairStatusControl.Control)
                        PairL.PairType = VSVGPairs.VSVGPairType.SingleValue
                        PairL.Render_Location.Row = 3
                        PairL.Render_Location.Column = 2
                        PairL.Render_Location.ColumnSpan = 1
                        PairL.Value = 1255
                        PairL.Status = "Stop"
                        PairL.Render = HomeSeerAPI.Enums.CAPIControlType.Button
                        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, PairL)

                        PairL = New VSVGPairs.VSPair(ePairStatusControl.Status)
                        PairL.PairType = VSVGPairs.VSVGPairType.SingleValue
                        PairL.Value = 2255
                        PairL.Status = "Stopped"
                        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, PairL)


                        ' 254 gets its own status label as a single value, in addition to the
                        ' level-change pairs.
                        PairL = New VSVGPairs.VSPair(ePairStatusControl.Status)
                        PairL.PairType = VSVGPairs.VSVGPairType.SingleValue
                        PairL.Value = 254
                        PairL.Status = "Unknown Position"
                        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, PairL)

                    End If
                End If
            Else
            End If

#End Region

        End If


    End Sub

    ''' <summary>
    ''' Maps values to status images: 0 uses off.gif, 99 and 255 use on.gif, and 1–98 fall into
    ''' bands of about ten that pick a dim-NN image. Only parent or child devices receive the
    ''' images.
    ''' </summary>
    Private Sub Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SWITCH_MULTILEVEL_Default_Graphics(ByRef zd As clsZWaveDevice)

        If zd Is Nothing Then Exit Sub
        If zd.PARENT = True Or zd.CHILD = True Then
            'ok
        Else
            Exit Sub
        End If

        Dim PairL As VSVGPairs.VGPair

        PairL = New VSVGPairs.VGPair
        PairL.PairType = VSVGPairs.VSVGPairType.SingleValue
        PairL.Set_Value = 99
        PairL.Graphic = "/images/HomeSeer/status/on.gif"
        Default_VG_Pairs_AddUpdateUtil(zd.dvRef, PairL)

        PairL = New VSVGPairs.VGPair
        PairL.PairType = VSVGPairs.VSVGPairType.SingleValue
        PairL.Set_Value = 255
        PairL.Graphic = "/images/HomeSeer/status/on.gif"
        Default_VG_Pairs_AddUpdateUtil(zd.dvRef, PairL)

        PairL = New VSVGPairs.VGPair
        PairL.PairType = VSVGPairs.VSVGPairType.SingleValue
        PairL.Set_Value = 0
        PairL.Graphic = "/images/HomeSeer/status/off.gif"
        Default_VG_Pairs_AddUpdateUtil(zd.dvRef, PairL)

        PairL = New VSVGPairs.VGPair
        PairL.PairType = VSVGPairs.VSVGPairType.Range
        PairL.RangeStart = 1
        ' Each band ends at .99999999 below the next start, so fractional levels also land in a
        ' band. Example: 5.5 uses dim-00 and 6 uses dim-10.
        PairL.RangeEnd = 5.99999999
        PairL.Graphic = "/images/HomeSeer/status/dim-00.gif"
        Default_VG_Pairs_AddUpdateUtil(zd.dvRef, PairL)

        PairL = New VSVGPairs.VGPair
        PairL.PairType = VSVGPairs.VSVGPairType.Range
        PairL.RangeStart = 6
        PairL.RangeEnd = 15.99999999
        PairL.Graphic = "/images/HomeSeer/status/dim-10.gif"
        Default_VG_Pairs_AddUpdateUtil(zd.dvRef, PairL)

        PairL = New VSVGPairs.VGPair
        PairL.PairType = VSVGPairs.VSVGPairType.Range
        PairL.RangeStart = 16
        PairL.RangeEnd = 25.99999999
        PairL.Graphic = "/images/HomeSeer/status/dim-20.gif"
        Default_VG_Pairs_AddUpdateUtil(zd.dvRef, PairL)


        PairL = New VSVGPairs.VGPair
        PairL.PairType = VSVGPairs.VSVGPairType.Range
        PairL.RangeStart = 26
        PairL.RangeEnd = 35.99999999
        PairL.Graphic = "/images/HomeSeer/status/dim-30.gif"
        Default_VG_Pairs_AddUpdateUtil(zd.dvRef, PairL)


        PairL = New VSVGPairs.VGPair
        PairL.PairType = VSVGPairs.VSVGPairType.Range
        PairL.RangeStart = 36
        PairL.RangeEnd = 45.99999999
        ' Worked example: a level of 37 falls in 36–45.99999999 and shows dim-40, not dim-30.
        PairL.Graphic = "/images/HomeSeer/status/dim-40.gif"
        Default_VG_Pairs_AddUpdateUtil(zd.dvRef, PairL)


        PairL = New VSVGPairs.VGPair
        PairL.PairType = VSVGPairs.VSVGPairType.Range
        PairL.RangeStart = 46
        PairL.RangeEnd = 55.99999999
        PairL.Graphic = "/images/HomeSeer/status/dim-50.gif"
        Default_VG_Pairs_AddUpdateUtil(zd.dvRef, PairL)


        PairL = New VSVGPairs.VGPair
        PairL.PairType = VSVGPairs.VSVGPairType.Range
        PairL.RangeStart = 56
        PairL.RangeEnd = 65.99999999
        PairL.Graphic = "/images/HomeSeer/status/dim-60.gif"
        Default_VG_Pairs_AddUpdateUtil(zd.dvRef, PairL)


        PairL = New VSVGPairs.VGPair
        PairL.PairType = VSVGPairs.VSVGPairType.Range
        PairL.RangeStart = 66
        PairL.RangeEnd = 75.99999999
        PairL.Graphic = "/images/HomeSeer/status/dim-70.gif"
        Default_VG_Pairs_AddUpdateUtil(zd.dvRef, PairL)


        PairL = New VSVGPairs.VGPair
        PairL.PairType = VSVGPairs.VSVGPairType.Range
        PairL.RangeStart = 76
        PairL.RangeEnd = 85.99999999
        PairL.Graphic = "/images/HomeSeer/status/dim-80.gif"
        Default_VG_Pairs_AddUpdateUtil(zd.dvRef, PairL)


        PairL = New VSVGPairs.VGPair
        PairL.PairType = VSVGPairs.VSVGPairType.Range
        PairL.RangeStart = 86
        PairL.RangeEnd = 95.99999999
        PairL.Graphic = "/images/HomeSeer/status/dim-90.gif"
        Default_VG_Pairs_AddUpdateUtil(zd.dvRef, PairL)


        PairL = New VSVGPairs.VGPair
        PairL.PairType = VSVGPairs.VSVGPairType.Range
        ' The top band 96–98.99999999 already uses on.gif, so levels from 96 up look fully on; 99
        ' itself is covered by the single-value pair above.
        PairL.RangeStart = 96
        PairL.RangeEnd = 98.99999999
        PairL.Graphic = "/images/HomeSeer/status/on.gif"
        Default_VG_Pairs_AddUpdateUtil(zd.dvRef, PairL)


    End Sub

#End Region


End Class

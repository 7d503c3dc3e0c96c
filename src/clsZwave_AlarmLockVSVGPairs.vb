' Builds the value-to-text, value-to-image and button tables that the HomeSeer device API uses to
' show and control Z-Wave alarm sensor, screen MD, lock, door lock and door lock logging devices.
' Every method first returns early for a null device or one that is neither a parent nor a child.
' It then creates a series of VSPair (text or button) or VGPair (image) objects and passes each,
' with the device's dvRef, to Default_VS_Pairs_AddUpdateUtil or Default_VG_Pairs_AddUpdateUtil.
' Status pairs label values the device reports, while control pairs define buttons that send their
' value. The door lock logging table is derived from the logging event enumeration and the user
' code count, so its size grows with the number of codes.
Imports HomeSeerAPI
Imports HomeSeerAPI.VSVGPairs
Imports ZW_ConstantsEnums
Imports Scheduler

Partial Class clsZwave

    ''' <summary>
    ''' Maps alarm sensor values to text: 0 is the quiet state, 1 to 100 is a severity range, and
    ''' 255 is a plain alarm. The command class version only selects the wording of the labels; the
    ''' values are the same in both branches.
    ''' </summary>
    Private Sub Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_ALARM(ByRef dv As clsZWaveDevice)
        If (dv Is Nothing) Then
            Exit Sub
        End If
        ' Uses a non-short-circuit Or of the two flags, so a device that is neither a parent nor a
        ' child gets no pairs.
        If Not (dv.PARENT Or dv.CHILD) Then Exit Sub

        ' Any version above 0 gets the specific labels. Version 0 falls to the "Unknown Alarm
        ' Type" wording below.
        If dv.ZWData.CommandClass_Version > 0 Then
            '
            'Version 2
            '
            Dim cPair As New HomeSeerAPI.VSVGPairs.VSPair(ePairStatusControl.Status)
            cPair.PairType = VSVGPairType.SingleValue
            cPair.Value = 0
            cPair.Status = "OK"
            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, cPair)

            ' IncludeValues puts the reported number between the prefix and the suffix, so a value
            ' of 40 reads "ALARM (Severity 40%)". A ValueOffset of 0 shows the value unchanged.
            cPair = New HomeSeerAPI.VSVGPairs.VSPair(ePairStatusControl.Status)
            cPair.PairType = VSVGPairType.Range
            cPair.RangeStart = 1
            cPair.RangeEnd = 100
            cPair.RangeStatusPrefix = "ALARM (Severity "
            cPair.RangeStatusSuffix = "%)"
            cPair.IncludeValues = True
            cPair.ValueOffset = 0
            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, cPair)

            cPair = New HomeSeerAPI.VSVGPairs.VSPair(ePairStatusControl.Status)
            cPair.PairType = VSVGPairType.SingleValue
            ' 255 lies outside the 1–100 range, so it needs its own single-value label.
            cPair.Value = 255
            cPair.Status = "ALARM"
            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, cPair)
        Else
            '
            'Version 1
            '
            Dim cPair As New HomeSeerAPI.VSVGPairs.VSPair(ePairStatusControl.Status)
            cPair.PairType = VSVGPairType.SingleValue
            cPair.Value = 0
            cPair.Status = "Unknown Alarm Type NO ALARM"
            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, cPair)

            cPair = New HomeSeerAPI.VSVGPairs.VSPair(ePairStatusControl.Status)
            cPair.PairType = VSVGPairType.Range
            cPair.RangeStart = 1
            cPair.RangeEnd = 100
            cPair.RangeStatusPrefix = "Unknown Alarm Type IN ALARM (Severity "
            cPair.RangeStatusSuffix = "%)"
            cPair.IncludeValues = True
            cPair.ValueOffset = 0
            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, cPair)

            cPair = New HomeSeerAPI.VSVGPairs.VSPair(ePairStatusControl.Status)
            cPair.PairType = VSVGPairType.SingleValue
            ' &HFF is 255, the same value the version 2 branch labels "ALARM".
            cPair.Value = &HFF
            cPair.Status = "Unknown Alarm Type IN ALARM"
            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, cPair)

        End If

    End Sub

    ''' <summary>
    ''' Labels a fixed set of screen MD values: -1, 0, 1, 2 and 7. Any other value, such as 3
    ''' through 6, gets no text from this table.
    ''' </summary>
    Private Sub Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SCREEN_MD(ByRef dv As clsZWaveDevice)
        If (dv Is Nothing) Then
            Exit Sub
        End If
        If Not (dv.PARENT Or dv.CHILD) Then Exit Sub

        Dim cPair As New HomeSeerAPI.VSVGPairs.VSPair(ePairStatusControl.Status)
        cPair.PairType = VSVGPairType.SingleValue
        ' A negative value cannot come from the listed screen operations, so it is kept for
        ' reporting bad data.
        cPair.Value = -1
        cPair.Status = "(Screen MD Bad Data Received)"
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, cPair)

        cPair = New HomeSeerAPI.VSVGPairs.VSPair(ePairStatusControl.Status)
        cPair.PairType = VSVGPairType.SingleValue
        cPair.Value = 0
        cPair.Status = "Clear Screen, Write Lines"
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, cPair)

        cPair = New HomeSeerAPI.VSVGPairs.VSPair(ePairStatusControl.Status)
        cPair.PairType = VSVGPairType.SingleValue
        cPair.Value = 1
        cPair.Status = "Screen Contents Scroll Down One Line"
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, cPair)

        cPair = New HomeSeerAPI.VSVGPairs.VSPair(ePairStatusControl.Status)
        cPair.PairType = VSVGPairType.SingleValue
        cPair.Value = 2
        cPair.Status = "Screen Contents Scroll Up One Line"
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, cPair)

        cPair = New HomeSeerAPI.VSVGPairs.VSPair(ePairStatusControl.Status)
        cPair.PairType = VSVGPairType.SingleValue
        cPair.Value = 7
        cPair.Status = "Screen Contents Unchanged"
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, cPair)

    End Sub

    ''' <summary>
    ''' Lock devices use 0 for unlocked and 1 for locked, as both buttons and status. Every other
    ''' value up to 255 is labelled invalid. Both the control pairs and the status pairs carry
    ''' ControlUse, so the lock and unlock roles are tagged on each.
    ''' </summary>
    Private Sub Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_LOCK(ByRef dv As clsZWaveDevice)
        If (dv Is Nothing) Then
            Exit Sub
        End If
        If Not (dv.PARENT Or dv.CHILD) Then Exit Sub

        ' The range covers 2 to 255 and has no suffix, so a reported 7 reads "INVALID VALUE=7".
        ' Only 0 and 1 escape this label.
        Dim cPair As New HomeSeerAPI.VSVGPairs.VSPair(ePairStatusControl.Status)
        cPair.PairType = VSVGPairType.Range
        cPair.RangeStart = 2
        cPair.RangeEnd = 255
        cPair.RangeStatusPrefix = "INVALID VALUE="
        cPair.IncludeValues = True
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, cPair)

        cPair = New HomeSeerAPI.VSVGPairs.VSPair(ePairStatusControl.Control)
        cPair.PairType = VSVGPairType.SingleValue
        cPair.Value = 0
        cPair.Status = "Unlock"
        cPair.ControlUse = ePairControlUse._Unlock
        cPair.Render = Enums.CAPIControlType.Button
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, cPair)

        cPair = New HomeSeerAPI.VSVGPairs.VSPair(ePairStatusControl.Control)
        cPair.PairType = VSVGPairType.SingleValue
        cPair.Value = 1
        cPair.Status = "Lock"
        cPair.ControlUse = ePairControlUse._Lock
        cPair.Render = Enums.CAPIControlType.Button
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, cPair)

        ' Status pairs reuse the values 0 and 1 from the control pairs. They are a separate status
        ' kind, so the button text and the displayed state can differ.
        cPair = New HomeSeerAPI.VSVGPairs.VSPair(ePairStatusControl.Status)
        cPair.PairType = VSVGPairType.SingleValue
        cPair.Value = 0
        cPair.Status = "Unlocked"
        cPair.ControlUse = ePairControlUse._Unlock
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, cPair)

        cPair = New HomeSeerAPI.VSVGPairs.VSPair(ePairStatusControl.Status)
        cPair.PairType = VSVGPairType.SingleValue
        cPair.Value = 1
        cPair.Status = "Locked"
        cPair.ControlUse = ePairControlUse._Lock
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, cPair)

    End Sub

    ''' <summary>
    ''' Unlike the LOCK class above, door lock uses 255 for locked. Its buttons send only 0 or 255,
    ''' but the status list also names the partial and timed modes. No ControlUse is set here.
    ''' </summary>
    Private Sub Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_DOOR_LOCK(ByRef zd As clsZWaveDevice)
        If (zd Is Nothing) Then
            Exit Sub
        End If
        If Not (zd.PARENT Or zd.CHILD) Then Exit Sub


        Dim fpair As New HomeSeerAPI.VSVGPairs.VSPair(ePairStatusControl.Control)
        fpair.PairType = VSVGPairType.SingleValue
        fpair.Value = 0
        fpair.Status = "Unlock"
        fpair.Render = Enums.CAPIControlType.Button
        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, fpair)

        fpair = New HomeSeerAPI.VSVGPairs.VSPair(ePairStatusControl.Control)
        fpair.PairType = VSVGPairType.SingleValue
        fpair.Value = 255
        fpair.Status = "Lock"
        fpair.Render = Enums.CAPIControlType.Button
        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, fpair)

        fpair = New HomeSeerAPI.VSVGPairs.VSPair(ePairStatusControl.Status)
        fpair.PairType = VSVGPairType.SingleValue
        fpair.Value = 0
        fpair.Status = "Unlocked"
        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, fpair)

        fpair = New HomeSeerAPI.VSVGPairs.VSPair(ePairStatusControl.Status)
        fpair.PairType = VSVGPairType.SingleValue
        fpair.Value = 255
        fpair.Status = "Locked"
        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, fpair)

        ' The status values follow a pattern: adding 1 to 0, 16 or 32 gives the "with Timeout"
        ' variant, so 16 is the inside handle and 17 is the inside handle with timeout.
        fpair = New HomeSeerAPI.VSVGPairs.VSPair(ePairStatusControl.Status)
        fpair.PairType = VSVGPairType.SingleValue
        fpair.Value = 1
        fpair.Status = "Unlocked with Timeout"
        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, fpair)

        fpair = New HomeSeerAPI.VSVGPairs.VSPair(ePairStatusControl.Status)
        fpair.PairType = VSVGPairType.SingleValue
        fpair.Value = 16
        fpair.Status = "Unlocked for Inside Handle"
        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, fpair)

        fpair = New HomeSeerAPI.VSVGPairs.VSPair(ePairStatusControl.Status)
        fpair.PairType = VSVGPairType.SingleValue
        fpair.Value = 17
        fpair.Status = "Unlocked for Inside Handle with Timeout"
        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, fpair)

        fpair = New HomeSeerAPI.VSVGPairs.VSPair(ePairStatusControl.Status)
        fpair.PairType = VSVGPairType.SingleValue
        fpair.Value = 32
        fpair.Status = "Unlocked for Outside Handle"
        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, fpair)

        fpair = New HomeSeerAPI.VSVGPairs.VSPair(ePairStatusControl.Status)
        fpair.PairType = VSVGPairType.SingleValue
        fpair.Value = 33
        fpair.Status = "Unlocked for Outside Handle with Timeout"
        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, fpair)

        fpair = New HomeSeerAPI.VSVGPairs.VSPair(ePairStatusControl.Status)
        fpair.PairType = VSVGPairType.SingleValue
        ' 254 is labelled UNKNOWN. Values missing from this list, such as 2, get no status text.
        fpair.Value = 254
        fpair.Status = "UNKNOWN"
        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, fpair)

    End Sub

    ''' <summary>
    ''' Builds the logging table. It has fixed entries, one status pair per logging event, extra
    ''' pairs for each user code on code-bearing events, and lock or unlock images per event. The
    ''' user code count can come from the parent, so the parent is looked up first.
    ''' </summary>
    Private Sub Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_DOOR_LOCK_LOGGING(ByRef zd As clsZWaveDevice)
        If (zd Is Nothing) Then
            Exit Sub
        End If
        If Not (zd.PARENT Or zd.CHILD) Then Exit Sub

        Dim fpair As HomeSeerAPI.VSVGPairs.VSPair
        Dim gpair As HomeSeerAPI.VSVGPairs.VGPair
        Dim parent As clsZWaveDevice = Nothing
        ' If GetParent throws, parent stays Nothing and only this device's own code count is used
        ' later.
        Try
            If zd.CHILD Then
                parent = zd.GetParent
            Else
                parent = zd
            End If
        Catch ex As Exception
            parent = Nothing
        End Try


        fpair = New HomeSeerAPI.VSVGPairs.VSPair(ePairStatusControl.Status)
        fpair.PairType = VSVGPairType.SingleValue
        fpair.Value = 0
        fpair.Status = "(Not Set)"
        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, fpair)

        fpair = New HomeSeerAPI.VSVGPairs.VSPair(ePairStatusControl.Status)
        fpair.PairType = VSVGPairType.SingleValue
        ' This negative value marks a report that carried no valid data, apart from the 0 "(Not
        ' Set)" state.
        fpair.Value = -1000
        fpair.Status = "Report Received Indicated No Valid Data"
        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, fpair)

        ' The single button sends 0. It is placed at row 1, column 1 and spans three columns.
        fpair = New HomeSeerAPI.VSVGPairs.VSPair(ePairStatusControl.Control)
        fpair.PairType = VSVGPairType.SingleValue
        fpair.Value = 0
        fpair.Status = "Get Latest Record"
        fpair.Render = Enums.CAPIControlType.Button
        fpair.Render_Location.Row = 1
        fpair.Render_Location.Column = 1
        fpair.Render_Location.ColumnSpan = 3
        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, fpair)

        Dim code_val As Double
        ' Each value of the logging event enumeration gets a base status pair, whose value equals
        ' the enum value.
        For Each cc As ZW_DOOR_LOCK_LOGGING_EVENT In [Enum].GetValues(GetType(ZW_DOOR_LOCK_LOGGING_EVENT))

            fpair = New HomeSeerAPI.VSVGPairs.VSPair(ePairStatusControl.Status)
            fpair.PairType = VSVGPairType.SingleValue
            fpair.Value = cc
            ' AddDataReplace(0) inserts the placeholder for the first item of additional data.
            ' HasAdditionalData enables that substitution, so the event text can be followed by
            ' data supplied with the value.
            fpair.Status = ZWave_Utils.DOOR_LOCK_LOGGING_EVENT_Name(cc) & " " & VSPair.AddDataReplace(0)
            fpair.HasAdditionalData = True
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, fpair)

            ' The count is re-read on every event. A device reporting fewer than 1 code borrows
            ' the parent's count when a parent was found.
            Dim num_codes As Integer = zd.ZWData.User_Codes_Count
            If num_codes < 1 Then
                If parent IsNot Nothing Then
                    num_codes = parent.ZWData.User_Codes_Count
                End If
            End If


            ' With no codes known from either the device or its parent, no per-code pairs are
            ' created.
            If num_codes > 0 Then
                For c As Integer = 1 To num_codes
                    ' The listed events have empty cases, so they fall through to pair creation.
                    ' Any other event hits Continue For, which moves to the next code index, so
                    ' its inner loop adds nothing.
                    Select Case cc
                        Case ZW_DOOR_LOCK_LOGGING_EVENT.LOCK_Keypad_Access_Verified, ZW_DOOR_LOCK_LOGGING_EVENT.UNLOCK_Keypad_Access_Verified
                        Case ZW_DOOR_LOCK_LOGGING_EVENT.LOCK_Keypad_Access_Code_Unscheduled, ZW_DOOR_LOCK_LOGGING_EVENT.UNLOCK_Keypad_Access_Code_Unscheduled
                        Case ZW_DOOR_LOCK_LOGGING_EVENT.LOCK_ZWave_Access_Verified, ZW_DOOR_LOCK_LOGGING_EVENT.UNLOCK_ZWave_Access_Verified
                        Case ZW_DOOR_LOCK_LOGGING_EVENT.LOCK_ZWave_Access_Code_Unscheduled, ZW_DOOR_LOCK_LOGGING_EVENT.UNLOCK_ZWave_Access_Code_Unscheduled
                        Case ZW_DOOR_LOCK_LOGGING_EVENT.User_Code_Added, ZW_DOOR_LOCK_LOGGING_EVENT.User_Code_Deleted
                        Case ZW_DOOR_LOCK_LOGGING_EVENT.User_Code_Changed
                        Case Else
                            Continue For
                    End Select


                    ' Encodes the event and the code index in one value. For an event value of 5
                    ' and code 3, this gives 5 * 1000 + 3 = 5003. Values stay distinct between
                    ' events only while the code index is below 1000.
                    code_val = Convert.ToInt16(cc) * 1000 + Convert.ToInt16(c)

                    fpair = New HomeSeerAPI.VSVGPairs.VSPair(ePairStatusControl.Status)
                    fpair.PairType = VSVGPairType.SingleValue
                    fpair.Value = code_val
                    ' The label reads as the event name, then "User Code 3", then the
                    ' additional-data placeholder, matching the encoded value.
                    fpair.Status = ZWave_Utils.DOOR_LOCK_LOGGING_EVENT_Name(cc) & " User Code " & c.ToString & " " & VSPair.AddDataReplace(0)
                    fpair.HasAdditionalData = True
                    Default_VS_Pairs_AddUpdateUtil(zd.dvRef, fpair)

                Next
            End If

            ' Images are attached only to the base event values, not to the per-code values.
            ' Lock-type events get the locked image, unlock-type events get the unlocked image,
            ' and all other events get none.
            Select Case cc
                Case ZW_DOOR_LOCK_LOGGING_EVENT.LOCK_Keypad_Access_Verified,
                      ZW_DOOR_LOCK_LOGGING_EVENT.LOCK_Keypad_Lock_Button,
                      ZW_DOOR_LOCK_LOGGING_EVENT.LOCK_Keypad_Access_Code_Unscheduled,
                      ZW_DOOR_LOCK_LOGGING_EVENT.LOCK_Key_or_Latch_Manual_8,
                      ZW_DOOR_LOCK_LOGGING_EVENT.LOCK_Auto,
                      ZW_DOOR_LOCK_LOGGING_EVENT.LOCK_ZWave_Access_Verified,
                      ZW_DOOR_LOCK_LOGGING_EVENT.LOCK_ZWave_No_Code,
                      ZW_DOOR_LOCK_LOGGING_EVENT.LOCK_ZWave_Access_Code_Unscheduled,
                      ZW_DOOR_LOCK_LOGGING_EVENT.LOCK_Key_or_Latch_Manual_19,
                      ZW_DOOR_LOCK_LOGGING_EVENT.Lock_Secured

                    ' Set_Value is the enum value as a Double, the same number used by that
                    ' event's base status pair.
                    gpair = New HomeSeerAPI.VSVGPairs.VGPair
                    gpair.PairType = VSVGPairType.SingleValue
                    gpair.Set_Value = Convert.ToDouble(cc)
                    gpair.Graphic = "/images/HomeSeer/status/locked.gif"
                    Default_VG_Pairs_AddUpdateUtil(zd.dvRef, gpair)


                Case ZW_DOOR_LOCK_LOGGING_EVENT.UNLOCK_Keypad_Access_Verified,
                    ZW_DOOR_LOCK_LOGGING_EVENT.UNLOCK_Keypad_Unlock_Button,
                    ZW_DOOR_LOCK_LOGGING_EVENT.UNLOCK_Keypad_Access_Code_Unscheduled,
                    ZW_DOOR_LOCK_LOGGING_EVENT.UNLOCK_Key_or_Latch_Manual_9,
                    ZW_DOOR_LOCK_LOGGING_EVENT.UNLOCK_Auto,
                    ZW_DOOR_LOCK_LOGGING_EVENT.UNLOCK_ZWave_Access_Verified,
                    ZW_DOOR_LOCK_LOGGING_EVENT.UNLOCK_ZWave_No_Code,
                    ZW_DOOR_LOCK_LOGGING_EVENT.UNLOCK_ZWave_Access_Code_Unscheduled,
                    ZW_DOOR_LOCK_LOGGING_EVENT.UNLOCK_Key_or_Latch_Manual_20,
                    ZW_DOOR_LOCK_LOGGING_EVENT.Lock_Unsecured

                    gpair = New HomeSeerAPI.VSVGPairs.VGPair
                    gpair.PairType = VSVGPairType.SingleValue
                    gpair.Set_Value = Convert.ToDouble(cc)
                    gpair.Graphic = "/images/HomeSeer/status/unlocked.gif"
                    Default_VG_Pairs_AddUpdateUtil(zd.dvRef, gpair)

            End Select

        Next

    End Sub

End Class

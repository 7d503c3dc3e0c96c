#Region "Imports"
Imports System.Threading
Imports HomeSeerAPI
Imports Scheduler
Imports ZWaveLib
Imports ZWControllerDotNet
#End Region

Partial Friend Class clsZwave

#Region "VSVGPairs"


    ''' <summary>
    ''' This builds the status, icon and reset-button pairs for a notification device. The choice
    ''' depends on the command class version, the manufacturer and product IDs, and, on the shared
    ''' path, the notification type and event list. Pairs are only added or updated, through
    ''' Default_VS_Pairs_AddUpdateUtil and Default_VG_Pairs_AddUpdateUtil, and nothing is removed
    ''' here.
    ''' </summary>
    Private Sub Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_NOTIFICATION(ByRef zd As clsZWaveDevice)
        If zd Is Nothing Then Exit Sub
        ' A device that is neither a parent nor a child gets no pairs at all, and nothing below
        ' runs for it.
        If zd.PARENT = False And zd.CHILD = False Then Exit Sub
        'notificiaation
        Dim VSPair As VSVGPairs.VSPair
        ' Command class versions 0 to 2 use the manufacturer and device tables below, and version
        ' 3 and later go straight to SetNewNotification. The manufacturer checks come first, so a
        ' device that matches one of them never reaches the version-2 or version-1 defaults, nor
        ' the shared block.
        If zd.ZWData.CommandClass_Version <= 2 Then 'Enhanced options for new notification CC
            ' Manufacturer 59 is matched on Manufacturer_ID alone, with no product type or product
            ' ID test, so every device of that manufacturer at command class version 0 to 2 gets
            ' this lock table and nothing else from this Sub. It gets no reset button, no OK pair,
            ' no Unknown Event pair and none of the flag changes made in the shared block.
            If zd.ZWRoot.Manufacturer_ID = 59 Then
                ' Each pair starts from a fresh New VSPair, so a property set on the previous
                ' pair, such as a range bound or an offset, never carries over into the next one.
                ' The variable is only reused as a name.
                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                ' A SingleValue pair matches exactly one value, given by Value. The Range pairs
                ' further down match a whole span with one entry instead.
                VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                ' -1 lies outside the 1 to 19 range and every other value in this branch, so it
                ' never collides with a user code or an operation status.
                VSPair.Value = -1
                VSPair.Status = "(Bad Data Frame Received)"
                ' Every pair in this Sub goes to the helper together with zd.dvRef, the device
                ' reference number. The zd object itself is never passed to the add-or-update
                ' helper.
                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)

                'Programming status
                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                VSPair.Value = 20
                VSPair.Status = "User Code Entered"
                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                VSPair.PairType = VSVGPairs.VSVGPairType.Range
                ' Values 1 to 19 show the user number directly, with no offset, so 7 reads "User
                ' Code 7 Entered". Value 20 above is the single status for an entry without a
                ' number, and it sits just past the range end.
                VSPair.RangeStart = 1
                ' RangeEnd 19 caps this manufacturer at nineteen numbered users. A value of 21 or
                ' above that is not one of the single values in this branch, such as 30, gets no
                ' text from here.
                VSPair.RangeEnd = 19
                VSPair.RangeStatusPrefix = "User Code "
                VSPair.RangeStatusSuffix = " Entered"
                VSPair.IncludeValues = True
                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)

                'Operation Status
                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                ' The operation-status values 48, 96, 112 and 144 all sit above 20, so none of
                ' them falls inside the 1 to 19 user range or onto the single value 20.
                VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                VSPair.Value = 144
                VSPair.Status = "Lock Busy"
                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                VSPair.Value = 48
                VSPair.Status = "Factory Reset"
                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                VSPair.Value = 96
                VSPair.Status = "Tamper Lock-Out"
                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                VSPair.Value = 112
                VSPair.Status = "New Master Code Set"
                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                VSPair.Value = 144
                VSPair.Status = "Lock Busy"
                ' This is the last pair added for manufacturer 59. None of the values in this
                ' branch is 0, so value 0 is given no text at all for these devices.
                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
            ElseIf zd.ZWRoot.Manufacturer_ID = 144 Then
                ' Manufacturer 144 is also matched on Manufacturer_ID alone. Its values are laid
                ' out in bands: single event codes that all stay below 200, and user-code ranges
                ' starting at 501, 601, 701 and 801.
                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                ' &H11 is 17 and &H12 is 18, so the two button-lock statuses sit just below the
                ' lever and Z-Wave statuses that start at 21.
                VSPair.Value = &H11
                VSPair.Status = "Locked by Button INCOMPLETE"
                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                VSPair.Value = &H12
                VSPair.Status = "Locked by Button"
                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)

                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                VSPair.PairType = VSVGPairs.VSVGPairType.Range
                ' Values 501 to 530 minus the offset 500 give users 1 to 30, so 512 reads "User
                ' Code 12 Entered". The programmed, removed and invalid-access bands below use
                ' 600, 700 and 800 the same way. Every single value in this branch lies below 501,
                ' so no value falls into two pairs.
                VSPair.RangeStart = 501
                VSPair.RangeEnd = 530
                VSPair.RangeStatusPrefix = "User Code "
                VSPair.RangeStatusSuffix = " Entered"
                VSPair.IncludeValues = True
                VSPair.ValueOffset = 500
                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)

                VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                ' Value 1 is the status for an entry that carries no user number. It sits below
                ' all the user-code bands.
                VSPair.Value = 1
                VSPair.Status = "User Code Entered"
                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)

                ' Values 21 to 27 run as groups of related lock actions: 21 and 22 for the lever,
                ' 23 to 25 for Z-Wave, and 26 and 27 for auto lock. Each one is a single value, so
                ' a value such as 28 gets no text from this branch.
                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                VSPair.Value = 21
                VSPair.Status = "Locked by Lever"
                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)

                VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                VSPair.Value = 22
                VSPair.Status = "Unlocked by Lever"
                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)

                VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                VSPair.Value = 23
                VSPair.Status = "Locked by Z-Wave INCOMPLETE"
                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)

                VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                VSPair.Value = 24
                VSPair.Status = "Locked by Z-Wave"
                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)

                VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                VSPair.Value = 25
                VSPair.Status = "Unlocked by Z-Wave"
                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)

                VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                VSPair.Value = 26
                VSPair.Status = "Auto Lock INCOMPLETE"
                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                VSPair.Value = 27
                VSPair.Status = "Auto Locked"
                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)


                ' The programmed band works like the entered band with an offset of 600, so 615
                ' reads "User Code 15 Programmed".
                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                VSPair.PairType = VSVGPairs.VSVGPairType.Range
                VSPair.RangeStart = 601
                VSPair.RangeEnd = 630
                VSPair.RangeStatusPrefix = "User Code "
                VSPair.RangeStatusSuffix = " Programmed"
                VSPair.IncludeValues = True
                VSPair.ValueOffset = 600
                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)

                ' With the offset 700, 730 reads "User Code 30 Removed". As in the entered and
                ' programmed bands, 30 is the highest user number this band can show.
                VSPair.PairType = VSVGPairs.VSVGPairType.Range
                VSPair.RangeStart = 701
                VSPair.RangeEnd = 730
                VSPair.RangeStatusPrefix = "User Code "
                VSPair.RangeStatusSuffix = " Removed"
                VSPair.IncludeValues = True
                VSPair.ValueOffset = 700
                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)

                VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                ' &HA1 is 161. It and the battery values &HA7 to &HA9, which are 167 to 169, lie
                ' between the 27 of the auto-lock pair and the 501 where the first user band
                ' starts.
                VSPair.Value = &HA1
                VSPair.Status = "Three Failures at Keypad"
                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)

                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                VSPair.PairType = VSVGPairs.VSVGPairType.Range
                VSPair.RangeStart = 801
                VSPair.RangeEnd = 830
                ' The prefix ends with ": " and the suffix is empty, so 805 reads "Invalid
                ' Scheduled Access Attempt by User Code: 5".
                VSPair.RangeStatusPrefix = "Invalid Scheduled Access Attempt by User Code: "
                VSPair.RangeStatusSuffix = ""
                VSPair.IncludeValues = True
                VSPair.ValueOffset = 800
                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)

                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)

                VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                ' &HA7, &HA8 and &HA9 are 167, 168 and 169. These three neighbouring values carry
                ' rising battery severity in the order low, very low and too low to operate.
                VSPair.Value = &HA7
                VSPair.Status = "Low Battery"
                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)

                VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                VSPair.Value = &HA8
                VSPair.Status = "VERY Low Battery"
                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)

                VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                VSPair.Value = &HA9
                VSPair.Status = "Battery TOO LOW To Operate Lock"
                ' This is the last pair for manufacturer 144. The branch has no GoTo, so control
                ' passes to the Exit Sub after the version test, and the shared OK and Unknown
                ' Event pairs are never added for these devices. Value 0 has no text here either.
                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
            ElseIf zd.ZWRoot.Manufacturer_ID = 265 And zd.ZWRoot.Manufacturer_Prod_Type = &H2006 Or _
                    zd.ZWRoot.Manufacturer_ID = 297 Then
                ' This branch is taken for manufacturer 265 only when the product type is &H2006,
                ' but for every product of manufacturer 297. In the condition above, And binds
                ' tighter than Or.
                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                ' &H6F is 111 and &H6E is 110, so the manual pair puts locked at 111 and unlocked
                ' at 110. The Z-Wave pair that follows uses 121 and 120 in the same way, with
                ' locked one above unlocked.
                VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                VSPair.Value = &H6F
                VSPair.Status = "Locked Manually"
                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                VSPair.Value = &H6E
                VSPair.Status = "Unlocked Manually"
                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)

                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                VSPair.Value = &H79
                VSPair.Status = "Locked by Z-Wave"
                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                VSPair.Value = &H78
                VSPair.Status = "Unlocked by Z-Wave"
                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)


                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                ' &H83 is 131, &H8C is 140 and &H96 is 150. Each is a lone single value with
                ' nothing between them, so for example 135 gets no text here.
                VSPair.Value = &H83
                VSPair.Status = "Auto Locked"
                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                VSPair.Value = &H8C
                VSPair.Status = "Deadbolt Motor Jammed"
                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                VSPair.Value = &H96
                VSPair.Status = "RF Module Power Cycled"
                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)

                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                ' The three battery values are added out of numeric order: &HB4 (180), &HAA (170)
                ' and &HA0 (160). The three values differ, so no two of these pairs claim the same
                ' value.
                VSPair.Value = &HB4
                VSPair.Status = "Battery TOO LOW To Operate Lock"
                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                VSPair.Value = &HAA
                VSPair.Status = "Battery Level Critical"
                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                VSPair.Value = &HA0
                VSPair.Status = "Battery is Low"
                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)

                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                ' &HBE is 190, the highest single value in this branch, which is still far below
                ' the user-code bands that start at 1000.
                VSPair.Value = &HBE
                VSPair.Status = "Tamper Alarm"
                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                'beltron specific device details
                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                ' Value 1 is the status for an entry without a user number. It lies below every
                ' user-code range in this branch.
                VSPair.Value = 1
                VSPair.Status = "User Code Entered"
                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)

                ' The entered band is 101 values wide, from 1000 to 1100. The programmed, removed
                ' and duplicate bands below are each 50 values wide.
                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                VSPair.PairType = VSVGPairs.VSVGPairType.Range
                VSPair.RangeStart = 1000
                VSPair.RangeEnd = 1100
                VSPair.RangeStatusPrefix = "User Code "
                VSPair.RangeStatusSuffix = " Entered"
                VSPair.IncludeValues = True
                ' The offset is 1001 while the range starts at 1000, so the shown number is the
                ' value minus 1001: 1006 reads "User Code 5 Entered".
                VSPair.ValueOffset = 1001
                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)

                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                VSPair.PairType = VSVGPairs.VSVGPairType.Range
                ' 2001 to 2050 minus the offset 2000 gives users 1 to 50, so 2007 reads "User Code
                ' 7 Programmed". The removed band at 3000 and the duplicate band at 4000 follow
                ' the same pattern, so each thousand holds one kind of event.
                VSPair.RangeStart = 2001
                VSPair.RangeEnd = 2050
                VSPair.RangeStatusPrefix = "User Code "
                VSPair.RangeStatusSuffix = " Programmed"
                VSPair.IncludeValues = True
                VSPair.ValueOffset = 2000
                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)

                VSPair.PairType = VSVGPairs.VSVGPairType.Range
                ' Like the programmed band, the removed band subtracts its own thousand, so 3020
                ' reads "User Code 20 Removed".
                VSPair.RangeStart = 3001
                VSPair.RangeEnd = 3050
                VSPair.RangeStatusPrefix = "User Code "
                VSPair.RangeStatusSuffix = " Removed"
                VSPair.IncludeValues = True
                VSPair.ValueOffset = 3000
                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)

                VSPair.PairType = VSVGPairs.VSVGPairType.Range
                VSPair.RangeStart = 4001
                VSPair.RangeEnd = 4050
                ' 4012 reads "Duplicate User Code 12 Error".
                VSPair.RangeStatusPrefix = "Duplicate User Code "
                VSPair.RangeStatusSuffix = " Error"
                VSPair.IncludeValues = True
                VSPair.ValueOffset = 4000
                ' The duplicate band is the last pair for these devices. With no jump, they also
                ' stop at the Exit Sub, and since no pair in this branch uses 0, value 0 has no
                ' text at all for them.
                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)

            ElseIf zd.ZWRoot.Manufacturer_ID = 134 And zd.ZWRoot.Manufacturer_Prod_Type = 2 Then
                'vision oz5 multi-sensor
                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                ' With IncludeValues False, every value from 1 to 255 shows the same fixed "Tamper
                ' Switch Alarm" text. Only 0 is left for the "OK" pair below.
                VSPair.PairType = VSVGPairs.VSVGPairType.Range
                ' This branch needs both manufacturer 134 and product type 2. Any other product
                ' type of manufacturer 134 skips it and reaches the version defaults in the Else
                ' below.
                VSPair.RangeStart = 1
                VSPair.RangeEnd = 255
                VSPair.RangeStatusPrefix = "Tamper Switch Alarm"
                VSPair.RangeStatusSuffix = ""
                VSPair.IncludeValues = False
                VSPair.ValueOffset = 0
                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)

                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                VSPair.Value = 0
                VSPair.Status = "OK"
                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)

                ' Unlike the version defaults, this branch adds its reset button after its status
                ' pairs. It never jumps to the shared block, so the device gets no Unknown Event
                ' pair and no flag changes.
                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Control)
                VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                VSPair.Value = 0
                VSPair.Status = "Reset Notifications"
                ' A Button render at row 1, column 1 is the same placement the two default
                ' branches below give their reset button.
                VSPair.Render = Enums.CAPIControlType.Button
                VSPair.Render_Location.Row = 1
                VSPair.Render_Location.Column = 1
                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
            Else
                ' Version-2 devices that matched no manufacturer branch get only a reset button
                ' and a "No Notification" status here. They then jump to the shared block, which
                ' adds the type-specific events from ccs_Type.
                If zd.ZWData.CommandClass_Version = 2 Then ' its just detectors
                    ' This pair is built as ePairStatusControl.Control and rendered as a Button,
                    ' so it appears as a control on the device rather than as a status text.
                    VSPair = New VSVGPairs.VSPair(ePairStatusControl.Control)
                    VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                    ' The button's control value is 0, the same value the idle status uses. It
                    ' sits at row 1, column 1 of the device's controls.
                    VSPair.Value = 0
                    VSPair.Status = "Reset Notifications"
                    VSPair.Render = Enums.CAPIControlType.Button
                    VSPair.Render_Location.Row = 1
                    VSPair.Render_Location.Column = 1
                    Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                    VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)

                    VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                    VSPair.Value = 0
                    VSPair.Status = "No Notification"
                    Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                    ' After this jump, value 0 has both "No Notification" from here and "OK" from
                    ' the shared block, in that order.
                    GoTo SetNewNotification
                ElseIf zd.ZWData.CommandClass_Version < 2 Then
                    ' Devices below version 2 get the same reset button and idle pair as version
                    ' 2, but they do not jump to the shared block. They get only the
                    ' detector-specific or raw type.level pairs that follow.
                    VSPair = New VSVGPairs.VSPair(ePairStatusControl.Control)
                    VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                    VSPair.Value = 0
                    VSPair.Status = "Reset Notifications"
                    VSPair.Render = Enums.CAPIControlType.Button
                    VSPair.Render_Location.Row = 1
                    VSPair.Render_Location.Column = 1
                    Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                    VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)

                    VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                    VSPair.Value = 0
                    VSPair.Status = "No Notification"
                    Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                    ' For these detectors the value is the notification type plus the level in
                    ' thousandths, the same form the "Notification Type.Level=" text below shows
                    ' with three decimals. So 1.255 is type 1 at level 255, and 1 is type 1 at
                    ' level 0. Each alarm therefore gets an active pair and a silenced pair.
                    If Me.IsFirstAlertSmokeCO(zd) Or Me.IsFirstAlertSmoke(zd) Then
                        ' The If above joins the two detector checks with Or, which in Visual
                        ' Basic evaluates both sides, so both checks run. The inner If further
                        ' down then calls the smoke-and-CO check a second time.
                        VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)

                        VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                        VSPair.Value = 1.255
                        VSPair.Status = "Alarm Smoke"
                        Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                        VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)

                        VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                        ' Value 1 is type 1 at level 0. It differs from the "No Notification"
                        ' value 0, so a silenced smoke alarm still shows a text of its own.
                        VSPair.Value = 1
                        VSPair.Status = "Alarm Smoke Silenced"
                        Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                        ' The CO and CO sensor end-of-life pairs are added only for the combined
                        ' smoke and CO model. The smoke-only model skips them but still gets the
                        ' malfunction, test and heartbeat pairs below.
                        If (Me.IsFirstAlertSmokeCO(zd)) Then
                            VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)

                            VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                            VSPair.Value = 2.255
                            VSPair.Status = "Alarm CO"
                            Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                            VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)

                            VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                            VSPair.Value = 2
                            VSPair.Status = "Alarm CO Silenced"
                            Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                            VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)

                            VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                            ' Types 2 and 14 appear only inside the inner If. A smoke-only model
                            ' that reports 2.255 or 14.255 finds no pair for that value in this
                            ' branch, because it has no range pair to fall back on.
                            VSPair.Value = 14.255
                            VSPair.Status = "Alarm CO Sensor End of Life"
                            Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                            VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)

                            VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                            VSPair.Value = 14
                            VSPair.Status = "Alarm CO Sensor End of Life Silenced"
                            Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                        End If

                        VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)

                        VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                        ' Types 9 and 12, for malfunction and test, follow the same active and
                        ' silenced scheme as smoke: 9.255 and 9, then 12.255 and 12.
                        VSPair.Value = 9.255

                        VSPair.Status = "Alarm Malfunction"
                        Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                        VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)

                        VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                        VSPair.Value = 9

                        VSPair.Status = "Alarm Malfunction Silenced"
                        Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)

                        VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)

                        VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                        ' No Range pair is added for these detectors, so only the values listed
                        ' here have text. A value such as 3.255, or 13 for a heartbeat at level 0,
                        ' shows nothing from this Sub.
                        VSPair.Value = 12.255
                        VSPair.Status = "Alarm Test"
                        Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                        VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)

                        VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                        VSPair.Value = 12
                        VSPair.Status = "Alarm Test Silenced"
                        Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)

                        VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)

                        ' Heartbeat gets only the level-255 pair. Unlike the alarms above, it has
                        ' no level-0 counterpart.
                        VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                        VSPair.Value = 13.255
                        VSPair.Status = "Alarm Heartbeat"
                        Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)

                    ElseIf Me.IsEverSpringST812(zd) Then
                        ' This is the only branch below version 2 that splits the raw range into
                        ' pieces. The other devices in the Else further down get a single range
                        ' from 0.000001 to 255.999.
                        VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)

                        VSPair.PairType = VSVGPairs.VSVGPairType.Range
                        ' The three ranges leave exactly 1.255 and 2.001 uncovered, so the single
                        ' "Low Battery" and "Power Applied" pairs below own those values. The
                        ' lower bound 0.000001 keeps 0 for "No Notification". Moving any bound
                        ' onto one of these values would make two pairs claim it.
                        VSPair.RangeStart = 0.000001
                        ' Values just above 0 up to 1.254 read as raw numbers, so 1.120 reads
                        ' "Notification Type.Level=1.120".
                        VSPair.RangeEnd = 1.254
                        VSPair.RangeStatusPrefix = "Notification Type.Level="
                        VSPair.RangeStatusSuffix = ""
                        VSPair.IncludeValues = True
                        VSPair.ValueOffset = 0
                        ' Three decimals are needed to show the level part, so 3.022 reads
                        ' "Notification Type.Level=3.022".
                        VSPair.RangeStatusDecimals = 3
                        Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)

                        VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)


                        VSPair.PairType = VSVGPairs.VSVGPairType.Range
                        ' The middle range starts one thousandth above 1.255 and ends at 2, so 2
                        ' itself, type 2 at level 0, is shown as a raw reading here.
                        VSPair.RangeStart = 1.256
                        VSPair.RangeEnd = 2
                        VSPair.RangeStatusPrefix = "Notification Type.Level="
                        VSPair.RangeStatusSuffix = ""
                        VSPair.IncludeValues = True
                        VSPair.ValueOffset = 0
                        VSPair.RangeStatusDecimals = 3
                        Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)

                        VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)


                        VSPair.PairType = VSVGPairs.VSVGPairType.Range
                        ' The top range starts at 2.002, one thousandth above 2.001, and runs to
                        ' 255.999, the same ceiling the generic raw range further down uses.
                        VSPair.RangeStart = 2.002
                        VSPair.RangeEnd = 255.999
                        VSPair.RangeStatusPrefix = "Notification Type.Level="
                        VSPair.RangeStatusSuffix = ""
                        VSPair.IncludeValues = True
                        VSPair.ValueOffset = 0
                        VSPair.RangeStatusDecimals = 3
                        Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)


                        VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)

                        VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                        ' With these two fixed texts, type 1 at level 255 reads "Low Battery" and
                        ' type 2 at level 1 reads "Power Applied". All other readings in 0.000001
                        ' to 255.999 are shown raw by the ranges above.
                        VSPair.Value = 1.255
                        VSPair.Status = "Low Battery"
                        Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)

                        VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)

                        VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                        VSPair.Value = 2.001
                        VSPair.Status = "Power Applied"
                        ' After Power Applied the branch ends without the jump. So 254 gets no
                        ' "Unknown Event" text here. It falls inside the top raw range and is
                        ' shown as a raw reading instead.
                        Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)


                    Else

                        ' Any other device below version 2 shows the raw type and level, so 6.022
                        ' reads "Notification Type.Level=6.022". The range starts just above 0, so
                        ' value 0 stays with "No Notification".
                        VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                        VSPair.PairType = VSVGPairs.VSVGPairType.Range
                        VSPair.RangeStart = 0.000001
                        ' 255.999 is the top of this range, so any reading up to type 255 at level
                        ' 999 is shown raw, and nothing in this branch gives a reading a name.
                        VSPair.RangeEnd = 255.999
                        VSPair.RangeStatusPrefix = "Notification Type.Level="
                        VSPair.RangeStatusSuffix = ""
                        VSPair.IncludeValues = True
                        VSPair.ValueOffset = 0
                        VSPair.RangeStatusDecimals = 3
                        ' This raw range and "No Notification" are the only status pairs for these
                        ' devices. Like the other branches below version 2, this one ends without
                        ' the jump.
                        Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)

                    End If

                End If

            End If
        Else 'new notification system 
            ' Version 3 and later skip every table above and get only the shared pairs.
            GoTo SetNewNotification

        End If

        ' This Exit Sub stops the version 0 to 2 branches that did not jump from falling through
        ' into the shared block below. Without it, every device would also get the generic OK,
        ' Unknown Event and type-specific pairs.
        Exit Sub

' This block is reached from version 3 and later, and from the version-2 default branch.
' Everything from here on applies to both.
SetNewNotification:

        ' These flag changes apply to every device that reaches this block, including the
        ' version-2 detectors that jumped here.
        zd.MISC_Set(Enums.dvMISC.SHOW_COBJ)
        ' These flag calls run before any pair in this block is added. They therefore take effect
        ' even when the notification type later turns out to be zero or matches no Case.
        zd.MISC_Clear(Enums.dvMISC.OWN_ROOT_WITH_CHILDREN)
        zd.MISC_Clear(Enums.dvMISC.NO_STATUS_CHILDREN)

        VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
        VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
        ' Value 0 is the idle status for every device in this block. Some Cases below add their
        ' own text for value 0 as well, such as "No Motion" and "Pest Removed", after this pair.
        VSPair.Value = 0
        VSPair.Status = "OK"
        Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)

        VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
        VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
        ' Value &HFE always gets the "Unknown Event" status, whatever the notification type, and
        ' even when no event types were listed.
        VSPair.Value = &HFE
        VSPair.Status = "Unknown Event"
        Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)

        ' VGPair is only filled in the product shortcuts for access control, home security and
        ' pest control. The generic event loops add status pairs only, with no icons.
        Dim VGPair As VSVGPairs.VGPair
        ' NotificationType is set only inside the If below, either by the parse or by the Catch,
        ' and it is read only there, so the fallback path in the outer Else never uses it.
        Dim NotificationType As ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE
        ' EventDesc is shared by all the loops and is assigned for each event before that event's
        ' pair is built.
        Dim EventDesc As String = ""


        ' AndAlso is required here, because the Nothing test must short-circuit before Count is
        ' read. When ccs_Type is 0, or the device listed no event types, no per-event pairs are
        ' built and the error range in the Else branch is used instead.
        If zd.ZWData.ccs_Type > 0 AndAlso Not zd.ZWData.Notification_Event_Types Is Nothing AndAlso zd.ZWData.Notification_Event_Types.Count > 0 Then
            Try
                ' Enum.Parse reads the type number as text and also accepts a number that no
                ' member defines. An unlisted type therefore passes through here and simply
                ' matches no Case below. Only text that is not a number, or a value too large for
                ' a Byte, lands in the Catch and becomes Reserved.
                NotificationType = CType([Enum].Parse(GetType(ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE), zd.ZWData.ccs_Type), Byte)
            Catch ex As Exception
                ' Reserved then goes through the same zero test and Select as a parsed type, so
                ' whether it produces any event pairs depends only on its enum value.
                NotificationType = ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Reserved
            End Try

            ' A zero type leaves only the OK and Unknown Event pairs, and no event table is built.
            If NotificationType <> 0 Then
                ' Every event enum used below must have Byte as its underlying type. The array
                ' from Enum.GetValues is cast to Byte() at run time, and a wider base type makes
                ' that cast throw out of this Sub, because it sits outside the Try.
                Dim EventTypes() As Byte = Nothing
                ' Exactly one Case runs per call, and there is no Case Else. A type that parses
                ' but matches none of the 19 Cases leaves the device with only OK and Unknown
                ' Event, and it does not get the error range either, because that range is added
                ' only in the outer Else.
                Select Case NotificationType
                    Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Access_Control
                        ' Only this exact combination of manufacturer, product type and product ID
                        ' skips the access-control event table. It gets fixed Opened and Closed
                        ' pairs with icons instead.
                        If zd.ZWRoot.Manufacturer_ID = 600 And zd.ZWRoot.Manufacturer_Prod_Type = 3 And zd.ZWRoot.Manufacturer_Prod_ID = &H82 Then
                            'The device uses the return of the status change to create the VGPair setting so the status is defaulted 
                            VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                            ' Values 22 and 23 are fixed here rather than taken from the
                            ' access-control event enum, so these texts do not depend on what
                            ' Notification_Event returns.
                            VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                            VSPair.Value = 22
                            VSPair.Status = "Opened"
                            Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                            VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                            VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                            VSPair.Value = 23
                            VSPair.Status = "Closed"
                            Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)

                            ' Each icon pair uses a Set_Value equal to one of the status values
                            ' above, 22 or 23, so each of those values gets both its text and its
                            ' image. Value 0 keeps the shared OK text and gets no image from this
                            ' branch.
                            VGPair = New VSVGPairs.VGPair
                            VGPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                            VGPair.Set_Value = 22
                            VGPair.Graphic = "/images/HomeSeer/status/zoneopened.png"
                            Me.Default_VG_Pairs_AddUpdateUtil(zd.dvRef, VGPair)
                            VGPair = New VSVGPairs.VGPair
                            VGPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                            VGPair.Set_Value = 23
                            VGPair.Graphic = "/images/HomeSeer/status/zonerestored.png"
                            Me.Default_VG_Pairs_AddUpdateUtil(zd.dvRef, VGPair)

                        Else
                            ' Every member of the event enum gets a pair, not just the events the
                            ' device listed in Notification_Event_Types. That list only decides,
                            ' in the If above, whether this block runs at all. The same holds for
                            ' each generic loop below.
                            EventTypes = [Enum].GetValues(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_ACCESS_CONTROL))
                            ' Enum.GetValues returns the members sorted by value, so the pairs are
                            ' added in ascending event order. Each Byte is converted to the
                            ' access-control enum as it is assigned to EventType.
                            For Each EventType As ZW_ConstantsEnums.NOTIFICATION_EVENT_ACCESS_CONTROL In EventTypes
                                EventDesc = ""
                                ' The description is looked up by event number, so the status text
                                ' follows whatever the device data returns for that number.
                                EventDesc = zd.ZWData.Notification_Event(EventType)
                                ' Notification_Event_More_Data is asked once per event, and its
                                ' answer decides which pair shape is built for that event.
                                Dim EventTypeHasMoreData As Boolean = zd.ZWData.Notification_Event_More_Data(EventType)
                                If EventTypeHasMoreData Then
                                    Select Case EventType
                                        ' Only these two events, and only when they carry extra
                                        ' data, get a user-code range. Every other event with
                                        ' extra data falls to Case Else and gets a single value
                                        ' with a placeholder.
                                        Case 5, 6 'access_control_span
                                            ' HasAdditionalData is set on this range pair too,
                                            ' even though its text is built only from the prefix,
                                            ' the value and the suffix, with no placeholder.
                                            VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                            VSPair.HasAdditionalData = True
                                            VSPair.PairType = VSVGPairs.VSVGPairType.Range
                                            ' Events 5 and 6, when they carry extra data, get a
                                            ' band of values with the user number in the low part.
                                            ' Event 5 covers 5000 to 5040 and event 6 covers 6000
                                            ' to 6040. With the offset subtracted, 5012 reads "
                                            ' User Code 12 " followed by the event text. Both
                                            ' bands lie far above the one-byte event numbers used
                                            ' as single values elsewhere in this loop.
                                            Dim idx As Integer = Convert.ToInt32(EventType) * 1000
                                            ' The band runs from idx to idx + 40, which is 41
                                            ' values, and the offset equals idx, so the lowest
                                            ' value shows user 0 and the highest shows user 40.
                                            ' For event 6, 6040 reads " User Code 40 " followed by
                                            ' the event text.
                                            VSPair.RangeStart = idx
                                            VSPair.RangeEnd = idx + 40
                                            VSPair.RangeStatusPrefix = " User Code "
                                            VSPair.RangeStatusSuffix = " " & EventDesc
                                            VSPair.ValueOffset = idx
                                            VSPair.IncludeValues = True
                                            Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                                        Case Else
                                            VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                            VSPair.HasAdditionalData = True
                                            VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                                            ' Value is the event number itself, so an event
                                            ' numbered 2 gets value 2. These values come from a
                                            ' Byte array, so they never exceed 255 and stay below
                                            ' the 5000 and 6000 bands.
                                            VSPair.Value = EventType
                                            VSPair.IncludeValues = False
                                            VSPair.Status = zd.ZWData.Notification_Event(EventType)
                                            ' The status ends with a placeholder that HomeSeer
                                            ' fills from the device's additional data item 0 when
                                            ' the status is shown. HasAdditionalData set above is
                                            ' what turns that substitution on.
                                            VSPair.Status = EventDesc & " " & VSVGPairs.VSPair.AddDataReplace(0)
                                            Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                                    End Select
                                Else
                                    ' Events without extra data get a plain single value whose
                                    ' text is the description alone. HasAdditionalData is set to
                                    ' False explicitly, so no substitution is requested for this
                                    ' pair.
                                    VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                    VSPair.HasAdditionalData = False
                                    VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                                    VSPair.Value = EventType
                                    VSPair.Status = EventDesc
                                    VSPair.IncludeValues = False
                                    Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                                End If
                            Next
                        End If
                    Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Appliance
                        ' This follows the access-control pattern without the user-code ranges.
                        ' Each enum member gets one single-value pair with the event number as its
                        ' value, and events with extra data get the placeholder text. The Cases
                        ' that follow repeat this shape with their own event enum.
                        EventTypes = [Enum].GetValues(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_APPLIANCE))
                        ' In every generic loop, an enum member whose value is 0 would add a
                        ' second text for value 0 after the shared OK. A member equal to 254 would
                        ' share &HFE with Unknown Event.
                        For Each EventType As ZW_ConstantsEnums.NOTIFICATION_EVENT_APPLIANCE In EventTypes
                            EventDesc = ""
                            EventDesc = zd.ZWData.Notification_Event(EventType)
                            Dim EventTypeHasMoreData As Boolean = zd.ZWData.Notification_Event_More_Data(EventType)
                            If EventTypeHasMoreData Then
                                ' These loops build only single values, so a reported number that
                                ' is not a member of the enum finds no text from its Case. Only 0
                                ' and &HFE have fallback texts from the shared block.
                                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                VSPair.HasAdditionalData = True
                                VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                                VSPair.Value = EventType
                                VSPair.IncludeValues = False
                                VSPair.Status = zd.ZWData.Notification_Event(EventType)
                                VSPair.Status = EventDesc & " " & VSVGPairs.VSPair.AddDataReplace(0)
                                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                            Else
                                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                VSPair.HasAdditionalData = False
                                VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                                VSPair.Value = EventType
                                VSPair.Status = EventDesc
                                VSPair.IncludeValues = False
                                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                            End If
                        Next
                    ' The Clock Case names NOTIFICATION_EVENT_CLOCK both for the value list and
                    ' for the loop variable. The two must name the same enum, or each Byte would
                    ' be read as a member of a different type.
                    Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Clock
                        EventTypes = [Enum].GetValues(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_CLOCK))
                        For Each EventType As ZW_ConstantsEnums.NOTIFICATION_EVENT_CLOCK In EventTypes
                            EventDesc = ""
                            EventDesc = zd.ZWData.Notification_Event(EventType)
                            Dim EventTypeHasMoreData As Boolean = zd.ZWData.Notification_Event_More_Data(EventType)
                            If EventTypeHasMoreData Then
                                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                VSPair.HasAdditionalData = True
                                VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                                VSPair.Value = EventType
                                VSPair.IncludeValues = False
                                VSPair.Status = zd.ZWData.Notification_Event(EventType)
                                VSPair.Status = EventDesc & " " & VSVGPairs.VSPair.AddDataReplace(0)
                                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                            Else
                                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                VSPair.HasAdditionalData = False
                                VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                                VSPair.Value = EventType
                                VSPair.Status = EventDesc
                                VSPair.IncludeValues = False
                                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                            End If
                        Next
                    ' The CO Case is separate from the detector table used below version 2. Any
                    ' device that reaches here has come through the shared block, so fixed values
                    ' such as 2.255 and 2 are never added to it.
                    Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.CO
                        EventTypes = [Enum].GetValues(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_CO_ALARM))
                        For Each EventType As ZW_ConstantsEnums.NOTIFICATION_EVENT_CO_ALARM In EventTypes
                            EventDesc = ""
                            EventDesc = zd.ZWData.Notification_Event(EventType)
                            Dim EventTypeHasMoreData As Boolean = zd.ZWData.Notification_Event_More_Data(EventType)
                            If EventTypeHasMoreData Then
                                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                VSPair.HasAdditionalData = True
                                VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                                VSPair.Value = EventType
                                VSPair.IncludeValues = False
                                VSPair.Status = zd.ZWData.Notification_Event(EventType)
                                VSPair.Status = EventDesc & " " & VSVGPairs.VSPair.AddDataReplace(0)
                                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                            Else
                                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                VSPair.HasAdditionalData = False
                                VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                                VSPair.Value = EventType
                                VSPair.Status = EventDesc
                                VSPair.IncludeValues = False
                                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                            End If
                        Next
                    ' Values from different event enums can coincide, but only one Case runs per
                    ' call, so a single call never mixes pairs from two enums.
                    Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.CO2
                        EventTypes = [Enum].GetValues(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_CO2_ALARM))
                        For Each EventType As ZW_ConstantsEnums.NOTIFICATION_EVENT_CO2_ALARM In EventTypes
                            EventDesc = ""
                            EventDesc = zd.ZWData.Notification_Event(EventType)
                            Dim EventTypeHasMoreData As Boolean = zd.ZWData.Notification_Event_More_Data(EventType)
                            If EventTypeHasMoreData Then
                                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                VSPair.HasAdditionalData = True
                                VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                                VSPair.Value = EventType
                                VSPair.IncludeValues = False
                                VSPair.Status = zd.ZWData.Notification_Event(EventType)
                                VSPair.Status = EventDesc & " " & VSVGPairs.VSPair.AddDataReplace(0)
                                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                            Else
                                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                VSPair.HasAdditionalData = False
                                VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                                VSPair.Value = EventType
                                VSPair.Status = EventDesc
                                VSPair.IncludeValues = False
                                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                            End If
                        Next
                    ' EventTypes starts as Nothing and is assigned afresh inside whichever Case
                    ' runs. Only that Case ever fills it during a call.
                    Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Emergency
                        EventTypes = [Enum].GetValues(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_EMERGENCY_ALARM))
                        For Each EventType As ZW_ConstantsEnums.NOTIFICATION_EVENT_EMERGENCY_ALARM In EventTypes
                            EventDesc = ""
                            EventDesc = zd.ZWData.Notification_Event(EventType)
                            Dim EventTypeHasMoreData As Boolean = zd.ZWData.Notification_Event_More_Data(EventType)
                            If EventTypeHasMoreData Then
                                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                VSPair.HasAdditionalData = True
                                VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                                VSPair.Value = EventType
                                VSPair.IncludeValues = False
                                VSPair.Status = zd.ZWData.Notification_Event(EventType)
                                VSPair.Status = EventDesc & " " & VSVGPairs.VSPair.AddDataReplace(0)
                                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                            Else
                                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                VSPair.HasAdditionalData = False
                                VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                                VSPair.Value = EventType
                                VSPair.Status = EventDesc
                                VSPair.IncludeValues = False
                                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                            End If
                        Next
                    ' If Notification_Event returns an empty description for a member, the pair is
                    ' still added. On the plain path its text is empty, and on the extra-data path
                    ' it is only the space and the placeholder.
                    Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Heat
                        EventTypes = [Enum].GetValues(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_HEAT_ALARM))
                        For Each EventType As ZW_ConstantsEnums.NOTIFICATION_EVENT_HEAT_ALARM In EventTypes
                            EventDesc = ""
                            EventDesc = zd.ZWData.Notification_Event(EventType)
                            Dim EventTypeHasMoreData As Boolean = zd.ZWData.Notification_Event_More_Data(EventType)
                            If EventTypeHasMoreData Then
                                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                VSPair.HasAdditionalData = True
                                VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                                VSPair.Value = EventType
                                VSPair.IncludeValues = False
                                VSPair.Status = zd.ZWData.Notification_Event(EventType)
                                VSPair.Status = EventDesc & " " & VSVGPairs.VSPair.AddDataReplace(0)
                                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                            Else
                                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                VSPair.HasAdditionalData = False
                                VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                                VSPair.Value = EventType
                                VSPair.Status = EventDesc
                                VSPair.IncludeValues = False
                                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                            End If
                        Next
                    ' Nothing here limits the loop to events whose description is not empty or
                    ' that the device listed. So a Home_Health device gets one pair for each
                    ' member of its enum.
                    Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Home_Health
                        EventTypes = [Enum].GetValues(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_HOME_HEALTH))
                        For Each EventType As ZW_ConstantsEnums.NOTIFICATION_EVENT_HOME_HEALTH In EventTypes
                            EventDesc = ""
                            EventDesc = zd.ZWData.Notification_Event(EventType)
                            Dim EventTypeHasMoreData As Boolean = zd.ZWData.Notification_Event_More_Data(EventType)
                            If EventTypeHasMoreData Then
                                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                VSPair.HasAdditionalData = True
                                VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                                VSPair.Value = EventType
                                VSPair.IncludeValues = False
                                VSPair.Status = zd.ZWData.Notification_Event(EventType)
                                VSPair.Status = EventDesc & " " & VSVGPairs.VSPair.AddDataReplace(0)
                                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                            Else
                                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                VSPair.HasAdditionalData = False
                                VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                                VSPair.Value = EventType
                                VSPair.Status = EventDesc
                                VSPair.IncludeValues = False
                                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                            End If
                        Next
                    Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Home_Security
                        ' Only this exact product gets a fixed motion pair at 8 and an idle pair
                        ' at 0, with icons, instead of the home-security event table. Its "No
                        ' Motion" for value 0 is added after the shared "OK" for the same value.
                        If zd.ZWRoot.Manufacturer_ID = 543 And zd.ZWRoot.Manufacturer_Prod_Type = 3 And zd.ZWRoot.Manufacturer_Prod_ID = &H83 Then
                            ' Values 8 and 0 are fixed numbers rather than members read from the
                            ' home-security enum. This product therefore shows only Motion
                            ' Detected, No Motion and the two shared texts.
                            VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                            VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                            VSPair.Value = 8
                            VSPair.Status = "Motion Detected"
                            Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                            VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                            VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                            VSPair.Value = 0
                            VSPair.Status = "No Motion"
                            Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)

                            ' motion.gif and nomotion.gif are the icons for 8 and 0, so both
                            ' status values set in this branch get an image. &HFE gets no image.
                            VGPair = New VSVGPairs.VGPair
                            VGPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                            VGPair.Set_Value = 8
                            VGPair.Graphic = "/images/HomeSeer/status/motion.gif"
                            Me.Default_VG_Pairs_AddUpdateUtil(zd.dvRef, VGPair)
                            VGPair = New VSVGPairs.VGPair
                            VGPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                            VGPair.Set_Value = 0
                            VGPair.Graphic = "/images/HomeSeer/status/nomotion.gif"
                            Me.Default_VG_Pairs_AddUpdateUtil(zd.dvRef, VGPair)
                        Else
                            ' Other home-security devices go through the full enum. This loop
                            ' differs from the other generic loops only by the rename in its plain
                            ' path.
                            EventTypes = [Enum].GetValues(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_HOME_SECURITY))
                            For Each EventType As ZW_ConstantsEnums.NOTIFICATION_EVENT_HOME_SECURITY In EventTypes
                                EventDesc = ""
                                EventDesc = zd.ZWData.Notification_Event(EventType)
                                Dim EventTypeHasMoreData As Boolean = zd.ZWData.Notification_Event_More_Data(EventType)
                                If EventTypeHasMoreData Then
                                    VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                    VSPair.HasAdditionalData = True
                                    VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                                    VSPair.Value = EventType
                                    VSPair.IncludeValues = False
                                    VSPair.Status = zd.ZWData.Notification_Event(EventType)
                                    VSPair.Status = EventDesc & " " & VSVGPairs.VSPair.AddDataReplace(0)
                                    Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                                Else
                                    VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                    VSPair.HasAdditionalData = False
                                    VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                                    VSPair.Value = EventType
                                    ' Only for the HSM200, and only in this path without extra
                                    ' data, is the "No Event" text shown as "No Motion".
                                    If IsHSM200(zd) AndAlso EventDesc = "No Event" Then EventDesc = "No Motion"
                                    ' EventDesc has already been renamed before this assignment,
                                    ' so the pair's text reads "No Motion" while its value stays
                                    ' that event's number.
                                    VSPair.Status = EventDesc
                                    VSPair.IncludeValues = False
                                    Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                                End If
                            Next
                        End If
                    ' Power_Management pairs are added after the shared OK and Unknown Event
                    ' pairs. For version-2 devices that jumped here, they also come after the
                    ' reset button and "No Notification".
                    Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Power_Management
                        EventTypes = [Enum].GetValues(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_POWER_MANAGEMENT))
                        For Each EventType As ZW_ConstantsEnums.NOTIFICATION_EVENT_POWER_MANAGEMENT In EventTypes
                            EventDesc = ""
                            EventDesc = zd.ZWData.Notification_Event(EventType)
                            Dim EventTypeHasMoreData As Boolean = zd.ZWData.Notification_Event_More_Data(EventType)
                            If EventTypeHasMoreData Then
                                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                VSPair.HasAdditionalData = True
                                VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                                VSPair.Value = EventType
                                VSPair.IncludeValues = False
                                VSPair.Status = zd.ZWData.Notification_Event(EventType)
                                VSPair.Status = EventDesc & " " & VSVGPairs.VSPair.AddDataReplace(0)
                                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                            Else
                                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                VSPair.HasAdditionalData = False
                                VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                                VSPair.Value = EventType
                                VSPair.Status = EventDesc
                                VSPair.IncludeValues = False
                                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                            End If
                        Next
                    ' This Case serves devices at version 3 and later, and version-2 devices that
                    ' jumped here. Devices below version 2 never reach it, and the fixed smoke
                    ' values 1.255 and 1 belong only to their detector table.
                    Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Smoke
                        EventTypes = [Enum].GetValues(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_SMOKE_ALARM))
                        For Each EventType As ZW_ConstantsEnums.NOTIFICATION_EVENT_SMOKE_ALARM In EventTypes
                            EventDesc = ""
                            EventDesc = zd.ZWData.Notification_Event(EventType)
                            Dim EventTypeHasMoreData As Boolean = zd.ZWData.Notification_Event_More_Data(EventType)
                            If EventTypeHasMoreData Then
                                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                VSPair.HasAdditionalData = True
                                VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                                VSPair.Value = EventType
                                VSPair.IncludeValues = False
                                VSPair.Status = zd.ZWData.Notification_Event(EventType)
                                VSPair.Status = EventDesc & " " & VSVGPairs.VSPair.AddDataReplace(0)
                                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                            Else
                                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                VSPair.HasAdditionalData = False
                                VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                                VSPair.Value = EventType
                                VSPair.Status = EventDesc
                                VSPair.IncludeValues = False
                                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                            End If
                        Next
                    ' A System device reaches this loop only if ccs_Type parsed to the System
                    ' member and the event list was not empty. The list's contents beyond its
                    ' count are never read anywhere in this Sub.
                    Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.System
                        EventTypes = [Enum].GetValues(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_SYSTEM))
                        For Each EventType As ZW_ConstantsEnums.NOTIFICATION_EVENT_SYSTEM In EventTypes
                            EventDesc = ""
                            EventDesc = zd.ZWData.Notification_Event(EventType)
                            Dim EventTypeHasMoreData As Boolean = zd.ZWData.Notification_Event_More_Data(EventType)
                            If EventTypeHasMoreData Then
                                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                VSPair.HasAdditionalData = True
                                VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                                VSPair.Value = EventType
                                VSPair.IncludeValues = False
                                VSPair.Status = zd.ZWData.Notification_Event(EventType)
                                VSPair.Status = EventDesc & " " & VSVGPairs.VSPair.AddDataReplace(0)
                                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                            Else
                                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                VSPair.HasAdditionalData = False
                                VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                                VSPair.Value = EventType
                                VSPair.Status = EventDesc
                                VSPair.IncludeValues = False
                                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                            End If
                        Next
                    Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Water
                        ' This product gets just one pair, 2 for "Leak Detected". Its idle value 0
                        ' keeps the "OK" text from the shared block.
                        If zd.ZWRoot.Manufacturer_ID = 543 And zd.ZWRoot.Manufacturer_Prod_Type = 3 And zd.ZWRoot.Manufacturer_Prod_ID = &H85 Then
                            ' Only value 2 is set here, with no icon, so any value this product
                            ' reports other than 0, 2 and &HFE shows no text.
                            VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                            VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                            VSPair.Value = 2
                            VSPair.Status = "Leak Detected"
                            Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                        Else
                            EventTypes = [Enum].GetValues(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_WATER_ALARM))
                            For Each EventType As ZW_ConstantsEnums.NOTIFICATION_EVENT_WATER_ALARM In EventTypes
                                EventDesc = ""
                                EventDesc = zd.ZWData.Notification_Event(EventType)
                                Dim EventTypeHasMoreData As Boolean = zd.ZWData.Notification_Event_More_Data(EventType)
                                If EventTypeHasMoreData Then
                                    VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                    VSPair.HasAdditionalData = True
                                    VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                                    VSPair.Value = EventType
                                    VSPair.IncludeValues = False
                                    VSPair.Status = zd.ZWData.Notification_Event(EventType)
                                    VSPair.Status = EventDesc & " " & VSVGPairs.VSPair.AddDataReplace(0)
                                    Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                                Else
                                    VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                    VSPair.HasAdditionalData = False
                                    VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                                    VSPair.Value = EventType
                                    VSPair.Status = EventDesc
                                    VSPair.IncludeValues = False
                                    Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                                End If
                            Next
                        End If
                    ' Only version-2 devices that reached here through the jump carry a reset
                    ' button. Version 3 and later devices get their Siren events without one.
                    Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Siren
                        EventTypes = [Enum].GetValues(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_SIREN))
                        For Each EventType As ZW_ConstantsEnums.NOTIFICATION_EVENT_SIREN In EventTypes
                            EventDesc = ""
                            EventDesc = zd.ZWData.Notification_Event(EventType)
                            Dim EventTypeHasMoreData As Boolean = zd.ZWData.Notification_Event_More_Data(EventType)
                            If EventTypeHasMoreData Then
                                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                VSPair.HasAdditionalData = True
                                VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                                VSPair.Value = EventType
                                VSPair.IncludeValues = False
                                VSPair.Status = zd.ZWData.Notification_Event(EventType)
                                VSPair.Status = EventDesc & " " & VSVGPairs.VSPair.AddDataReplace(0)
                                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                            Else
                                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                VSPair.HasAdditionalData = False
                                VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                                VSPair.Value = EventType
                                VSPair.Status = EventDesc
                                VSPair.IncludeValues = False
                                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                            End If
                        Next
                    ' Water_Valve has its own enum and no product check. The leak shortcut in the
                    ' Water Case above does not apply to devices of this type.
                    Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Water_Valve
                        EventTypes = [Enum].GetValues(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_WATER_VALVE))
                        For Each EventType As ZW_ConstantsEnums.NOTIFICATION_EVENT_WATER_VALVE In EventTypes
                            EventDesc = ""
                            EventDesc = zd.ZWData.Notification_Event(EventType)
                            Dim EventTypeHasMoreData As Boolean = zd.ZWData.Notification_Event_More_Data(EventType)
                            If EventTypeHasMoreData Then
                                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                VSPair.HasAdditionalData = True
                                VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                                VSPair.Value = EventType
                                VSPair.IncludeValues = False
                                VSPair.Status = zd.ZWData.Notification_Event(EventType)
                                VSPair.Status = EventDesc & " " & VSVGPairs.VSPair.AddDataReplace(0)
                                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                            Else
                                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                VSPair.HasAdditionalData = False
                                VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                                VSPair.Value = EventType
                                VSPair.Status = EventDesc
                                VSPair.IncludeValues = False
                                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                            End If
                        Next
                    ' No product check guards this Case, so every device of this type, whatever
                    ' its manufacturer, gets the full weather event table.
                    Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Weather_Alarm
                        EventTypes = [Enum].GetValues(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_WEATHER_ALARM))
                        For Each EventType As ZW_ConstantsEnums.NOTIFICATION_EVENT_WEATHER_ALARM In EventTypes
                            EventDesc = ""
                            EventDesc = zd.ZWData.Notification_Event(EventType)
                            Dim EventTypeHasMoreData As Boolean = zd.ZWData.Notification_Event_More_Data(EventType)
                            If EventTypeHasMoreData Then
                                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                VSPair.HasAdditionalData = True
                                VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                                VSPair.Value = EventType
                                VSPair.IncludeValues = False
                                VSPair.Status = zd.ZWData.Notification_Event(EventType)
                                VSPair.Status = EventDesc & " " & VSVGPairs.VSPair.AddDataReplace(0)
                                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                            Else
                                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                VSPair.HasAdditionalData = False
                                VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                                VSPair.Value = EventType
                                VSPair.Status = EventDesc
                                VSPair.IncludeValues = False
                                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                            End If
                        Next
                    ' Like the other generic Cases, Irrigation reads its texts from zd.ZWData
                    ' while this Sub runs, so the pairs carry whatever descriptions that object
                    ' holds at that moment.
                    Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Irrigation
                        EventTypes = [Enum].GetValues(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_IRRIGATION))
                        For Each EventType As ZW_ConstantsEnums.NOTIFICATION_EVENT_IRRIGATION In EventTypes
                            EventDesc = ""
                            EventDesc = zd.ZWData.Notification_Event(EventType)
                            Dim EventTypeHasMoreData As Boolean = zd.ZWData.Notification_Event_More_Data(EventType)
                            If EventTypeHasMoreData Then
                                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                VSPair.HasAdditionalData = True
                                VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                                VSPair.Value = EventType
                                VSPair.IncludeValues = False
                                VSPair.Status = zd.ZWData.Notification_Event(EventType)
                                VSPair.Status = EventDesc & " " & VSVGPairs.VSPair.AddDataReplace(0)
                                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                            Else
                                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                VSPair.HasAdditionalData = False
                                VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                                VSPair.Value = EventType
                                VSPair.Status = EventDesc
                                VSPair.IncludeValues = False
                                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                            End If
                        Next
                    ' Gas_Alarm is the last Case without a product check. Only the four Cases for
                    ' access control, home security, water and pest control test the manufacturer,
                    ' product type and product ID.
                    Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Gas_Alarm
                        EventTypes = [Enum].GetValues(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_GAS_ALARM))
                        For Each EventType As ZW_ConstantsEnums.NOTIFICATION_EVENT_GAS_ALARM In EventTypes
                            EventDesc = ""
                            EventDesc = zd.ZWData.Notification_Event(EventType)
                            Dim EventTypeHasMoreData As Boolean = zd.ZWData.Notification_Event_More_Data(EventType)
                            If EventTypeHasMoreData Then
                                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                VSPair.HasAdditionalData = True
                                VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                                VSPair.Value = EventType
                                VSPair.IncludeValues = False
                                VSPair.Status = zd.ZWData.Notification_Event(EventType)
                                VSPair.Status = EventDesc & " " & VSVGPairs.VSPair.AddDataReplace(0)
                                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                            Else
                                VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                VSPair.HasAdditionalData = False
                                VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                                VSPair.Value = EventType
                                VSPair.Status = EventDesc
                                VSPair.IncludeValues = False
                                Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                            End If
                        Next
                    Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Pest_Control
                        ' Only this exact product skips the pest-control event table. In the icons
                        ' below, values 0 and 4 share alarm.png, while 8 and 2 each get their own.
                        If zd.ZWRoot.Manufacturer_ID = 543 And zd.ZWRoot.Manufacturer_Prod_Type = 3 And zd.ZWRoot.Manufacturer_Prod_ID = &H104 Then
                            ' The four status values 0, 2, 4 and 8 each get a text here and an
                            ' icon below. Unlike in the access-control shortcut, value 0 here also
                            ' has an image.
                            VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                            VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                            VSPair.Value = 8
                            VSPair.Status = "Pest Exterminated"
                            Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                            VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                            VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                            VSPair.Value = 0
                            VSPair.Status = "Pest Removed"
                            Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                            VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                            VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                            VSPair.Value = 2
                            VSPair.Status = "Trap Armed"
                            Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                            VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                            VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                            VSPair.Value = 4
                            VSPair.Status = "Trap UnArmed"
                            Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)

                            VGPair = New VSVGPairs.VGPair
                            VGPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                            VGPair.Set_Value = 8
                            VGPair.Graphic = "/images/HomeSeer/status/mousetrap-tripped.png"
                            Me.Default_VG_Pairs_AddUpdateUtil(zd.dvRef, VGPair)
                            VGPair = New VSVGPairs.VGPair
                            VGPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                            VGPair.Set_Value = 0
                            VGPair.Graphic = "/images/HomeSeer/status/alarm.png"
                            Me.Default_VG_Pairs_AddUpdateUtil(zd.dvRef, VGPair)
                            VGPair = New VSVGPairs.VGPair
                            VGPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                            VGPair.Set_Value = 2
                            VGPair.Graphic = "/images/HomeSeer/status/alarmtest.png"
                            Me.Default_VG_Pairs_AddUpdateUtil(zd.dvRef, VGPair)
                            VGPair = New VSVGPairs.VGPair
                            VGPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                            VGPair.Set_Value = 4
                            VGPair.Graphic = "/images/HomeSeer/status/alarm.png"
                            Me.Default_VG_Pairs_AddUpdateUtil(zd.dvRef, VGPair)
                        Else
                            ' Other pest-control devices get one pair per member of the
                            ' pest-control enum, built the same way as in the other generic loops
                            ' and with no icons.
                            EventTypes = [Enum].GetValues(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_PEST_CONTROL))
                            For Each EventType As ZW_ConstantsEnums.NOTIFICATION_EVENT_PEST_CONTROL In EventTypes
                                EventDesc = ""
                                EventDesc = zd.ZWData.Notification_Event(EventType)
                                Dim EventTypeHasMoreData As Boolean = zd.ZWData.Notification_Event_More_Data(EventType)
                                If EventTypeHasMoreData Then
                                    VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                    VSPair.HasAdditionalData = True
                                    VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                                    VSPair.Value = EventType
                                    VSPair.IncludeValues = False
                                    VSPair.Status = zd.ZWData.Notification_Event(EventType)
                                    VSPair.Status = EventDesc & " " & VSVGPairs.VSPair.AddDataReplace(0)
                                    Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                                Else
                                    VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                    VSPair.HasAdditionalData = False
                                    VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                                    VSPair.Value = EventType
                                    VSPair.Status = EventDesc
                                    VSPair.IncludeValues = False
                                    Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)
                                End If
                            Next
                        End If

                End Select
            End If


        Else
            ' This is the fallback when ccs_Type is 0 or the device listed no event types. The
            ' value is put into the text, so 7 reads "Notification Type 7 Received, but no alarm
            ' types have been defined for this device. (ERROR)". Value 0 stays with the OK pair.
            VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
            ' The range ends at 253, one below &HFE, so Unknown Event keeps 254. Value 255 is
            ' covered by no pair on this path.
            VSPair.PairType = VSVGPairs.VSVGPairType.Range
            VSPair.RangeStart = 1
            VSPair.RangeEnd = 253
            VSPair.RangeStatusPrefix = "Notification Type "
            VSPair.RangeStatusSuffix = " Received, but no alarm types have been defined for this device. (ERROR)"
            VSPair.IncludeValues = True
            VSPair.ValueOffset = 0
            ' This range is the last pair added on the fallback path, and no icon pairs are
            ' created for it.
            Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSPair)

        End If

    End Sub


#End Region

End Class

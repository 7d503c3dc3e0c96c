' Builds the HTML table rows of a Z-Wave device settings page, choosing which configuration
' parameters to show from the device's manufacturer ID, product type and product ID. Each block
' reads its parameter from the device with CONFIGURATION_GET. It then writes a row with a
' one-column Set button cell and a three-column cell holding a drop list or text box filled from
' the value read. All blocks share current_parm_val, ParamReceived, dr and size, and each block
' toggles the class-level iTR once. Within a block the read must come before the control is built,
' because the control's selected item or text comes from current_parm_val.
Imports Scheduler
Imports HomeSeerAPI
Imports HSZW

Imports Scheduler.clsJQuery
Imports System.Text
Partial Public Class WebCode_Settings
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder


    ''' <summary>
    ''' Appends settings rows to st for one Z-Wave device. Blocks are chosen by Manufacturer_ID,
    ''' Manufacturer_Prod_Type and Manufacturer_Prod_ID, and one device can match several blocks.
    ''' Each read is a CONFIGURATION_GET round trip that overwrites current_parm_val, so on return
    ''' the caller's variable holds the last value read, not any particular parameter. When SkipDeviceReads is
    ''' True most reads are skipped and ParamReceived stays False, so those rows show only their Set
    ''' button.
    ''' </summary>
    Private Sub ModDevice_ZWave_ACT_Evolve(ByRef zd As clsZWaveDevice, ByRef zNet As clsZWNetwork_V3dot0, ByRef st As StringBuilder, ByRef current_parm_val As Integer, ByRef post_error As Boolean, ByVal PageName As String, Optional ByVal SkipDeviceReads As Boolean = False)
        ' i is used only as the 1–255 loop counter that fills the off-delay drop list.
        Dim i As Integer
        ' ParamReceived is assigned again before each use, so a result from an earlier block never
        ' decides whether a later block draws its control.
        Dim ParamReceived As Boolean
        ' dr is shared by every block, and each block creates a fresh jqDropList before calling
        ' Build, so items from an earlier list never carry over.
        Dim dr As jqDropList = Nothing
        ' size is passed to every CONFIGURATION_GET call, but nothing in this method reads it
        ' afterward.
        Dim size As Byte


        'Evolve appliances - these can do a lot of different things depending on the device type of the appliance
        'Auber Temp controller
        If zd.ZWRoot.Manufacturer_Prod_ID = 12336 And zd.ZWRoot.Manufacturer_Prod_Type = 18770 Then
            ' With SkipDeviceReads set the read is skipped, so this block always ends in the "No response"
            ' warning below unless post_error is set.
            If SkipDeviceReads Then
                ParamReceived = False
            Else
                ' Parameter 18 is read from the root node on the device's command class instance;
                ' when the call returns True, current_parm_val holds the value the device
                ' reported.
                ParamReceived = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_GET(zd.ZWRoot.NodeID, 18, current_parm_val, size, zd.ZWData.CommandClass_Instance)
            End If

            ' The first row is a single cell spanning all 8 columns with the help text; the rows
            ' after it split into a 1-column button cell and a 3-column value cell.
            st.Append(HTML_StartRow())
            st.Append(HTML_StartCell(cssclass:="tablecell" _
                                        , colspan:=8 _
                                        ))
            st.Append("The sensor will send an OFF command when it stops detecting motion. You can adjust the delay with this parameter. The delay is in minutes. Larger delays will increase the time that the detector thinks there is motion.")
            st.Append("<br>Note: Remove and re-insert the batteries in the detector before issuing this command. This keeps the sensor awake for 10 minutes. If the sensor is not awake, the command will be queued and sent when the sensor wakes up (default of every 4 hours).")
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            st.Append(HTML_StartRow())
            st.Append(HTML_StartCell(cssclass:="tablecell" _
                                        , colspan:=1 _
                                        ))
            ' The Set button is written whatever the read returned; only the value control in the
            ' next cell depends on ParamReceived.
            st.Append(FormButton("set_off_delay", "Set", PageName))
            st.Append("</td>")


            st.Append(HTML_StartCell(cssclass:="tablecell" _
                                        , colspan:=3 _
                                        ))
            If ParamReceived Then

                ' The list offers every value from 0 to 255. For example, a reading of 30 marks
                ' item "30" as selected in the loop, while item "0" is added marked selected every
                ' time.
                dr = New jqDropList("off_delay", PageName, False)
                dr.AddItem("0", "0", True)
                For i = 1 To 255
                    dr.AddItem(i.ToString, i.ToString, current_parm_val = i)
                Next

                ' Here CITB runs after the list is filled, so the selection used the raw value
                ' read; the other blocks apply CITB before building their controls.
                current_parm_val = CITB(current_parm_val)

                st.Append("Off Delay in minutes:" & dr.Build)

            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            ' post_error is only read in this method. When it is set, its queued-command message
            ' takes the place of the no-response message, even if the read succeeded.
            If Not ParamReceived Or post_error Then
                st.Append(HTML_StartRow())

                st.Append(HTML_StartCell(cssclass:="tablecell" _
                                        , colspan:=8 _
                                        ))
                If post_error Then
                    st.Append("<font color=""#FF0000"">The command failed to be sent, the sensor might not be awake. The command has been queued and will be sent when the sensor wakes up. This could take up to 4 hours to complete.</font>")
                Else
                    st.Append("<font color=""#FF0000"">No response from the sensor, try re-moving and re-inserting the batteries/power to wake it up.</font>")
                End If
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)
            End If
            ' iTR flips once per settings block, not once per row, so this block toggles it once
            ' even though it can append three rows. Xor 1 flips the lowest bit: 0 becomes 1, and 1
            ' becomes 0.
            iTR = iTR Xor 1

        End If

        'muti-level switches

        If zd.ZWRoot.Manufacturer_Prod_Type = 17495 Or zd.ZWRoot.Manufacturer_Prod_Type = 21079 Or zd.ZWRoot.Manufacturer_Prod_Type = 21591 Or zd.ZWRoot.Manufacturer_Prod_Type = 21074 Then

            ' The LED mode row for parameter 3 is chosen by product type alone (17495, 21079,
            ' 21591 or 21074), whatever the manufacturer or product ID.
            If SkipDeviceReads Then
                ParamReceived = False
            Else
                ParamReceived = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_GET(zd.ZWRoot.NodeID, 3, current_parm_val, size, zd.ZWData.CommandClass_Instance)
            End If

            st.Append(HTML_StartRow())
            st.Append(HTML_StartCell(cssclass:="tablecell" _
                                        , colspan:=1 _
                                        ))
            st.Append(FormButton("set_led", "Set", PageName))
            st.Append("</td>")


            st.Append(HTML_StartCell(cssclass:="tablecell" _
                                        , colspan:=3 _
                                        ))
            ' Only values 0 and 1 have matching items, so any other value builds the list with
            ' neither item marked selected.
            If ParamReceived = True Then
                current_parm_val = CITB(current_parm_val)
                dr = New jqDropList("led_always_on", PageName, False)
                dr.AddItem("On if controlled device is On", "0", current_parm_val = 0)
                dr.AddItem("On if controlled device is Off", "1", current_parm_val = 1)


                st.Append("LED Mode:" & dr.Build)
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
            iTR = iTR Xor 1

        End If

        If zd.ZWRoot.Manufacturer_Prod_Type = 17495 Or zd.ZWRoot.Manufacturer_Prod_Type = 21079 Or zd.ZWRoot.Manufacturer_Prod_Type = 21591 Or zd.ZWRoot.Manufacturer_Prod_Type = 21074 Then
            ' The outer test repeats the four types of the LED block, and this test drops 21074,
            ' so the parameter 4 switch-reverse row appears only for types 17495, 21079 and 21591.
            If zd.ZWRoot.Manufacturer_Prod_Type <> 21074 Then
                If SkipDeviceReads Then
                    ParamReceived = False
                Else
                    ParamReceived = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_GET(zd.ZWRoot.NodeID, 4, current_parm_val, size, zd.ZWData.CommandClass_Instance)
                End If

                st.Append(HTML_StartRow())
                st.Append(HTML_StartCell(cssclass:="tablereven" _
                                            , colspan:=1 _
                                            ))
                st.Append(FormButton("set_switch_reverse", "Set", PageName))
                st.Append("</td>")

                st.Append(HTML_StartCell(cssclass:="tablecell" _
                                            , colspan:=3 _
                                            ))
                ' The two items map 0 to the top paddle and 1 to the bottom paddle turning the
                ' load on.
                If ParamReceived Then
                    current_parm_val = CITB(current_parm_val)
                    dr = New jqDropList("switch_reverse", PageName, False)
                    dr.AddItem("Top paddle turns load On", "0", current_parm_val = 0)
                    dr.AddItem("Bottom paddle turns load On", "1", current_parm_val = 1)


                    st.Append("Switch Reverse:" & dr.Build)
                End If
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)
                iTR = iTR Xor 1

            End If

        End If

        If zd.ZWRoot.Manufacturer_Prod_Type = 17495 Or zd.ZWRoot.Manufacturer_Prod_Type = 21079 Or zd.ZWRoot.Manufacturer_Prod_Type = 21591 Then

            ' The LED flicker row for parameter 19 needs type 17495, 21079 or 21591, a product ID
            ' other than 12340, and manufacturer 1 or 275. For example, manufacturer 275, type
            ' 17495, ID 12340 fails here but matches the current-sense block below.
            If zd.ZWRoot.Manufacturer_Prod_ID <> 12340 Then

                If zd.ZWRoot.Manufacturer_ID = 1 Or zd.ZWRoot.Manufacturer_ID = 275 Then
                    If SkipDeviceReads Then
                        ParamReceived = False
                    Else
                        ParamReceived = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_GET(zd.ZWRoot.NodeID, 19, current_parm_val, size, zd.ZWData.CommandClass_Instance)
                    End If

                    st.Append(HTML_StartRow())
                    st.Append(HTML_StartCell(cssclass:="tablecell" _
                                                , colspan:=1 _
                                                ))
                    st.Append(FormButton("set_led_flicker", "Set", PageName))
                    st.Append("</td>")

                    st.Append(HTML_StartCell(cssclass:="tablecell" _
                                                , colspan:=3 _
                                                ))
                    ' Values 0, 1 and 2 each have an item; other values leave the list with
                    ' nothing marked selected.
                    If ParamReceived Then
                        current_parm_val = CITB(current_parm_val)
                        dr = New jqDropList("led_flicker", PageName, False)
                        dr.AddItem("Do not flicker LED when attached load is controlled", "0", current_parm_val = 0)
                        dr.AddItem("Flicker LED while transmitting", "1", current_parm_val = 1)
                        dr.AddItem("Flicker LED for 1 second when transmitting starts", "2", current_parm_val = 2)


                        st.Append("LED Flicker Mode:" & dr.Build)
                    End If
                    st.Append("</td>")
                    st.Append("</tr>" & vbCrLf)
                    iTR = iTR Xor 1

                End If

            End If

        End If


        'current

        If (zd.ZWRoot.Manufacturer_ID = 1 And zd.ZWRoot.Manufacturer_Prod_Type = 21074) Or (zd.ZWRoot.Manufacturer_ID = 275 And zd.ZWRoot.Manufacturer_Prod_Type = 17495 And zd.ZWRoot.Manufacturer_Prod_ID = 12340) Or (zd.ZWRoot.Manufacturer_ID = 1 And zd.ZWRoot.Manufacturer_Prod_Type = 21072 And zd.ZWRoot.Manufacturer_Prod_ID = 12336) Then

            ' Parameter 29 is read only for the three exact combinations in the test above. For
            ' example, manufacturer 1 with type 21074 and any product ID gets the LED mode and
            ' current-sense rows, but not switch reverse or LED flicker.
            If SkipDeviceReads Then
                ParamReceived = False
            Else
                ParamReceived = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_GET(zd.ZWRoot.NodeID, 29, current_parm_val, size, zd.ZWData.CommandClass_Instance)
            End If

            st.Append(HTML_StartRow())
            st.Append(HTML_StartCell(cssclass:="tableroweven" _
                                            , colspan:=1 _
                                            ))
            st.Append(FormButton("set_current_sense", "Set", PageName))
            st.Append("</td>")

            st.Append(HTML_StartCell(cssclass:="tablecell" _
                                        , colspan:=3 _
                                        ))
            If ParamReceived Then
                current_parm_val = CITB(current_parm_val)
                dr = New jqDropList("current_sense", PageName, False)
                dr.AddItem("Do Not Use Load Current Sense", "0", current_parm_val = 0)
                dr.AddItem("Use Load Current Sense", "1", current_parm_val = 1)
                st.Append("Current Sense:" & dr.Build)

            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
            iTR = iTR Xor 1

        End If

        'Dimmers from here down
        If zd.ZWRoot.Manufacturer_ID = 275 Then
            ' Manufacturer 275 adds nothing in the dimmer section, because its type 17488 branch
            ' holds only comments; everything below applies to other manufacturers.
            If zd.ZWRoot.Manufacturer_Prod_Type = 17488 Then
                'Page 24 has less detail giving the parameter list for the Wink 2 dimmer (REL-14A) but it really is very similar to the Wink 1 dimmer (REL-14A)
                'Can't really tell the addition for the param 1
            End If
        Else


            'On Off paramaters
            If zd.ZWRoot.Manufacturer_Prod_Type = 17495 Or zd.ZWRoot.Manufacturer_Prod_Type = 17488 Then
                ' The ramp rows need type 17495 or 17488 and product ID 12848, 12336 or 12339.
                ' Each of the three blocks puts a step text box and a timer text box in the same
                ' value cell, separated by a line break.
                If zd.ZWRoot.Manufacturer_Prod_ID = 12848 Or zd.ZWRoot.Manufacturer_Prod_ID = 12336 Or zd.ZWRoot.Manufacturer_Prod_ID = 12339 Then
                    st.Append(HTML_StartRow())
                    st.Append(HTML_StartCell(cssclass:="tablecell" _
                                                , colspan:=1 _
                                                ))
                    st.Append(FormButton("set_dimrate_onoff", "Set", PageName))
                    st.Append("</td>")

                    st.Append(HTML_StartCell(cssclass:="tablecell" _
                                                , colspan:=3 _
                                                ))
                    If SkipDeviceReads Then
                        ParamReceived = False
                    Else
                        ' Parameter 7 gives the on/off step and parameter 8 the on/off timer. Each
                        ' read is tested separately, so either box can appear without the other.
                        ParamReceived = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_GET(zd.ZWRoot.NodeID, 7, current_parm_val, size, zd.ZWData.CommandClass_Instance)
                    End If

                    If ParamReceived Then
                        current_parm_val = CITB(current_parm_val)
                        ' The label states a step range of 1–99, but the value read is shown as it
                        ' is, without a range check here.
                        st.Append(FormTextBox("&nbsp;Ramp Rate for On Off commands" & "<br>Step (1-99):", "onoff_step", current_parm_val, 3, PageName))
                    End If

                    ' The line break is written even when the step read failed, so the timer box
                    ' then sits below an empty line in the cell.
                    st.Append("<br>" & vbCrLf)

                    If SkipDeviceReads Then
                        ParamReceived = False
                    Else
                        ParamReceived = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_GET(zd.ZWRoot.NodeID, 8, current_parm_val, size, zd.ZWData.CommandClass_Instance)
                    End If

                    If ParamReceived Then
                        current_parm_val = CITB(current_parm_val)

                        ' The label sets one timer unit to 10 milliseconds, so a stored value of 3
                        ' means 30 milliseconds and 255 means 2.55 seconds.
                        st.Append(FormTextBox("&nbsp;Timer (1-255)(1=10 milliseconds):", "onoff_timer", current_parm_val, 3, PageName))
                    End If
                    st.Append("</td>")
                    st.Append("</tr>" & vbCrLf)
                    iTR = iTR Xor 1

                End If
            End If

            'local control paramaters
            If zd.ZWRoot.Manufacturer_Prod_Type = 17495 Or zd.ZWRoot.Manufacturer_Prod_Type = 17488 Then
                If zd.ZWRoot.Manufacturer_Prod_ID = 12848 Or zd.ZWRoot.Manufacturer_Prod_ID = 12336 Or zd.ZWRoot.Manufacturer_Prod_ID = 12339 Then
                    st.Append(HTML_StartRow())
                    st.Append(HTML_StartCell(cssclass:="tablecell" _
                                                , colspan:=1 _
                                                ))
                    st.Append(FormButton("set_dimrate_local", "Set", PageName))
                    st.Append("</td>")

                    st.Append(HTML_StartCell(cssclass:="tablecell" _
                                                , colspan:=3 _
                                                ))
                    If SkipDeviceReads Then
                        ParamReceived = False
                    Else
                        ' Local control uses the same layout with parameter 9 for the step and
                        ' parameter 10 for the timer.
                        ParamReceived = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_GET(zd.ZWRoot.NodeID, 9, current_parm_val, size, zd.ZWData.CommandClass_Instance)
                    End If

                    If ParamReceived Then
                        current_parm_val = CITB(current_parm_val)
                        st.Append(FormTextBox("&nbsp;Ramp Rate for " & "Local Control<br>Step (1-99):", "local_step", current_parm_val, 3, PageName))
                    End If
                    st.Append("<br>" & vbCrLf)

                    If SkipDeviceReads Then
                        ParamReceived = False
                    Else
                        ParamReceived = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_GET(zd.ZWRoot.NodeID, 10, current_parm_val, size, zd.ZWData.CommandClass_Instance)
                    End If

                    If ParamReceived Then
                        current_parm_val = CITB(current_parm_val)
                        st.Append(FormTextBox("&nbsp;Timer (1-255)(1=10 milliseconds):", "local_timer", current_parm_val, 3, PageName))
                    End If
                    st.Append("</td>")
                    st.Append("</tr>" & vbCrLf)
                    iTR = iTR Xor 1

                End If
            End If

            'on Off All paramaters
            If zd.ZWRoot.Manufacturer_Prod_Type = 17495 Or zd.ZWRoot.Manufacturer_Prod_Type = 17488 Then
                If zd.ZWRoot.Manufacturer_Prod_ID = 12848 Or zd.ZWRoot.Manufacturer_Prod_ID = 12336 Or zd.ZWRoot.Manufacturer_Prod_ID = 12339 Then
                    st.Append(HTML_StartRow())
                    st.Append(HTML_StartCell(cssclass:="tablecell" _
                                                , colspan:=1 _
                                                ))
                    st.Append(FormButton("set_dimrate_allonoff", "Set", PageName))
                    st.Append("</td>")

                    st.Append(HTML_StartCell(cssclass:="tablecell" _
                                                , colspan:=3 _
                                                ))

                    ' The all on/off block follows the same pattern with parameter 11 for the step
                    ' and parameter 12 for the timer.
                    ParamReceived = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_GET(zd.ZWRoot.NodeID, 11, current_parm_val, size, zd.ZWData.CommandClass_Instance)
                    If ParamReceived Then
                        current_parm_val = CITB(current_parm_val)
                        st.Append(FormTextBox("&nbsp;Ramp Rate for All On/Off commands" & "<br>Step (1-99):", "allonoff_step", current_parm_val, 3, PageName))

                    End If
                    st.Append("<br>" & vbCrLf)

                    If SkipDeviceReads Then
                        ParamReceived = False
                    Else
                        ParamReceived = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_GET(zd.ZWRoot.NodeID, 12, current_parm_val, size, zd.ZWData.CommandClass_Instance)
                    End If

                    If ParamReceived Then
                        current_parm_val = CITB(current_parm_val)
                        st.Append(FormTextBox("&nbsp;Timer (1-255)(1=10 milliseconds):", "allonoff_timer", current_parm_val, 3, PageName))
                    End If
                    st.Append("</td>")
                    st.Append("</tr>" & vbCrLf)
                    iTR = iTR Xor 1

                End If
            End If
            'Might be 21, 19
            If zd.ZWRoot.Manufacturer_ID = 1 Or zd.ZWRoot.Manufacturer_ID = 275 Then
                ' This test sits inside the Else of the Manufacturer_ID = 275 check, so only
                ' manufacturer 1 can reach it. The polling rows then need type 21591 and product
                ' ID 12339.
                If zd.ZWRoot.Manufacturer_Prod_Type = 21591 Then
                    If zd.ZWRoot.Manufacturer_Prod_ID = 12339 Then
                        st.Append(HTML_StartRow())
                        st.Append(HTML_StartCell(cssclass:="tablecell" _
                                                    , colspan:=1 _
                                                    ))
                        st.Append(FormButton("set_pollgroup1", "Set", PageName))
                        st.Append("</td>")

                        st.Append(HTML_StartCell(cssclass:="tablecell" _
                                                    , colspan:=3 _
                                                    ))

                        ' Parameter 21 decides whether a second row for parameter 20 is drawn.
                        ' bTime is declared inside this block, so it starts False each time and
                        ' becomes True only when the read succeeds with the value 1.
                        ParamReceived = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_GET(zd.ZWRoot.NodeID, 21, current_parm_val, size, zd.ZWData.CommandClass_Instance)
                        Dim bTime As Boolean = False
                        If ParamReceived Then
                            current_parm_val = CITB(current_parm_val)
                            If current_parm_val = 1 Then
                                bTime = True
                            End If

                            dr = New jqDropList("pollgroup1", PageName, False)

                            ' A blank item with value "-1" is added marked selected ahead of
                            ' Disabled (0) and Enabled (1).
                            dr.AddItem("", "-1", True)
                            dr.AddItem("Disabled", "0", current_parm_val = 0)
                            dr.AddItem("Enabled", "1", current_parm_val = 1)
                            st.Append("&nbsp;Poll the first node in association group 1 (synchronization):" & dr.Build)


                        End If
                        st.Append("</td>")
                        st.Append("</tr>" & vbCrLf)
                        iTR = iTR Xor 1

                        ' For example, if parameter 21 reads 1, a poll-frequency row for parameter
                        ' 20 follows; if it reads 0 or the read fails, only the polling row is
                        ' written.
                        If bTime Then
                            st.Append(HTML_StartRow())
                            st.Append(HTML_StartCell(cssclass:="tablecell" _
                                                , colspan:=1 _
                                                ))
                            st.Append(FormButton("set_pollgroup1time", "Set", PageName))
                            st.Append("</td>")

                            st.Append(HTML_StartCell(cssclass:="tablecell" _
                                                        , colspan:=3 _
                                                        ))

                            ParamReceived = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_GET(zd.ZWRoot.NodeID, 20, current_parm_val, size, zd.ZWData.CommandClass_Instance)
                            If ParamReceived Then
                                current_parm_val = CITB(current_parm_val)



                                ' The label sets 0 to disable polling and 1–255 to mean minutes
                                ' between polls; the value read is placed in the box unchanged.
                                st.Append(FormTextBox("&nbsp;Poll frequency for first node group 1 polling:<br>Minutes (1-255, 0 Disables):", "pollgroup1time", current_parm_val, 3, PageName))


                            End If
                            st.Append("</td>")
                            st.Append("</tr>" & vbCrLf)
                            ' iTR is toggled again for this extra row, so the poll-frequency row
                            ' counts as a block of its own in the alternation.
                            iTR = iTR Xor 1
                        End If
                    End If

                End If

            End If
        End If

    End Sub


End Class

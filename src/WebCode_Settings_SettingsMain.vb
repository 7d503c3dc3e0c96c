' Builds the HTML settings panel for one Z-Wave device and returns it as a single table string, or
' a plain error sentence if the device or its network is not usable. It resolves the device's
' network, writing it back through zNet. It then shows and clears the pending shared configuration
' message and error, and renders the settings-file items that match the device's manufacturer,
' product ID and product type. After that it appends sections chosen by device identity and by the
' command classes the node supports. These sections share one StringBuilder, the current_parm_val
' and DoSetButtonOnly locals, and the config_device flag, which decides whether a hidden ZWCONFIG
' field is written at the end.
Option Strict On
Option Explicit On
Imports System.Text
Imports System.Web
Imports HomeSeerAPI
Imports Scheduler
Imports Zensys.ZWave


Partial Public Class WebCode_Settings
  Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder

  ''' <summary>
  ''' Returns a plain error sentence instead of markup when the device is Nothing, its network
  ''' cannot be found, or the network's gZWave object is unset. All three checks happen before any
  ''' table is opened. zNet is ByRef, so a network looked up here is handed back to the caller.
  ''' </summary>
  Friend Function ZWave_Settings_MAIN(ByRef zd As clsZWaveDevice, ByRef zNet As clsZWNetwork_V3dot0, ByRef SkipDeviceReads As Boolean, PageName As String) As String
    Dim stb_Settings As New StringBuilder

    If zd Is Nothing Then
      Return "Error, Z-Wave Device Configuration was called with an empty Z-Wave device."
    End If

    ' A missing network is looked up by the device's HomeIDRaw. Any exception from that lookup is
    ' swallowed and treated the same as no match, which leads to the error string below.
    If zNet Is Nothing Then
      Try
        zNet = DM.Network_Get(zd.HomeIDRaw)
      Catch e As Exception
        zNet = Nothing
      End Try
      If zNet Is Nothing Then
        Return "Error, could not find a Z-Wave network that " & Util.DeviceName(zd) & " belongs to."
      End If
    End If

    If zNet.gZWave Is Nothing Then
      Return "Error, the main Z-Wave object for " & Util.DeviceName(zd) & " is not set."
    End If

    ' current_parm_val and DoSetButtonOnly are scratch values passed to the device builders and
    ' reused by the switch-all and wake-up sections, each of which overwrites current_parm_val
    ' before testing it.
    Dim config_device As Boolean = False
    Dim current_parm_val As Integer
    Dim DoSetButtonOnly As Boolean

    Dim DropList As clsJQuery.jqDropList = Nothing
    Dim Button As clsJQuery.jqButton = Nothing

    ' Everything below goes into one table whose full-width rows span 8 columns; the closing tag
    ' is written only at the very end.
    stb_Settings.Append(HTML_StartTable())

    stb_Settings.Append(HTML_StartRow() & HTML_StartCell(ColSpan:=8) & vbCrLf)


    ' The pending message is shown on this rendering only and then cleared. A Nothing value is
    ' turned into an empty string first so that Trim cannot fail, and the trailing break is added
    ' only when the message is not blank.
    stb_Settings.Append(DivStart("SettingsMessage", "") & vbCrLf)
    If gLastConfigMessage Is Nothing Then gLastConfigMessage = ""
    stb_Settings.Append(gLastConfigMessage)
    If Not String.IsNullOrEmpty(gLastConfigMessage.Trim) Then
      stb_Settings.Append("<br>" & vbCrLf & vbCrLf)
    End If
    stb_Settings.Append(DivEnd() & vbCrLf)
    gLastConfigMessage = ""

    ' The pending error is shown once in bold red when not blank, then cleared the same way as the
    ' message.
    stb_Settings.Append(DivStart("SettingsError", "") & vbCrLf)
    If gLastConfigError Is Nothing Then gLastConfigError = ""
    If Not String.IsNullOrEmpty(gLastConfigError.Trim) Then
      stb_Settings.Append(HTML_StartFont("#FF0000") & "<b>" & gLastConfigError & "</b></font>" & vbCrLf)
    End If
    stb_Settings.Append(DivEnd() & vbCrLf)
    gLastConfigError = ""

    stb_Settings.Append("</td></tr>" & vbCrLf & vbCrLf)

    ' Settings-file entries must match manufacturer ID, product ID and product type together. Each
    ' matching entry that has items gets a title row followed by one block per item, so several
    ' matching entries all render, in list order.
    If zwave_settings_all IsNot Nothing Then
      If zwave_settings_all.ZwaveSettingsDevices IsNot Nothing Then
        For Each Z_SETTINGS_DEVICE As ZwaveSettingsDevice In zwave_settings_all.ZwaveSettingsDevices
          If zd.ZWRoot.Manufacturer_ID = Z_SETTINGS_DEVICE.manufacturer_id And zd.ZWRoot.Manufacturer_Prod_ID = Z_SETTINGS_DEVICE.product_id And zd.ZWRoot.Manufacturer_Prod_Type = Z_SETTINGS_DEVICE.product_type Then
            If Z_SETTINGS_DEVICE.ZwaveSettingItems IsNot Nothing Then
              stb_Settings.Append(HTML_StartRow() & HTML_StartCell(CellClass:="tablecell", ColSpan:=8) & vbCrLf)
              stb_Settings.Append(Z_SETTINGS_DEVICE.Title)
              stb_Settings.Append("</td></tr>" & vbCrLf & vbCrLf)
              For Each Z_SETTING As ZwaveSettingItem In Z_SETTINGS_DEVICE.ZwaveSettingItems
                stb_Settings.Append(zwave_setting_item(Z_SETTINGS_DEVICE, Z_SETTING, zd, PageName))
              Next
            End If
          End If
        Next
      End If
    End If

    ' The scene-controller section is tested on its own, so it can appear alongside whichever
    ' branch of the chain below is taken.
    If clsZwave.IsSceneControllerButton(zd) Then
      stb_Settings.Append(HTML_StartRow() & HTML_StartCell(CellClass:="tablecell", ColSpan:=8) & vbCrLf)
      stb_Settings.Append("</td></tr>" & vbCrLf & vbCrLf)
      config_device = True
      Call ModDevice_ZWave_SceneController(zd, zNet, stb_Settings, current_parm_val, DoSetButtonOnly, PageName)
    End If

    ' Only one branch of this nested chain runs: HSM200, then HSM100 or HSM101, then manufacturer
    ' ID tests in a fixed order. Branches that pass config_device to their builder leave it unset
    ' here, while the others set it after the call. Every branch except the last two starts with
    ' an empty full-width spacer row.
    If clsZwave.IsHSM200(zd) Then
      stb_Settings.Append(HTML_StartRow() & HTML_StartCell(CellClass:="tablecell", ColSpan:=8) & vbCrLf)
      stb_Settings.Append("</td></tr>" & vbCrLf & vbCrLf)
      Call ModDevice_ZWave_HSM200(zd, zNet, stb_Settings, current_parm_val, DoSetButtonOnly, PageName, SkipDeviceReads)
      config_device = True
    Else
      If clsZwave.IsHSM100(zd) Or clsZwave.IsHSM101(zd) Then
        stb_Settings.Append(HTML_StartRow() & HTML_StartCell(CellClass:="tablecell", ColSpan:=8) & vbCrLf)
        stb_Settings.Append("</td></tr>" & vbCrLf & vbCrLf)
        Call ModDevice_ZWave_HSM100(zd, zNet, stb_Settings, current_parm_val, DoSetButtonOnly, PageName, SkipDeviceReads)
        config_device = True
      Else
        If zd.ZWRoot.Manufacturer_ID = 271 Then
          stb_Settings.Append(HTML_StartRow() & HTML_StartCell(CellClass:="tablecell", ColSpan:=8) & vbCrLf)
          stb_Settings.Append("</td></tr>" & vbCrLf & vbCrLf)
          Call ModDevice_ZWave_Fibaro(zd, zNet, stb_Settings, current_parm_val, DoSetButtonOnly, config_device, PageName, SkipDeviceReads)
        Else
          If zd.ZWRoot.Manufacturer_ID = 134 Then
            stb_Settings.Append(HTML_StartRow() & HTML_StartCell(CellClass:="tablecell", ColSpan:=8) & vbCrLf)
            stb_Settings.Append("</td></tr>" & vbCrLf & vbCrLf)
            Call ModDevice_ZWave_AeonLabs(zd, zNet, stb_Settings, current_parm_val, DoSetButtonOnly, config_device, PageName, SkipDeviceReads)
          Else
            ' Manufacturer 297 qualifies only with product types 1 to 4; any other type falls
            ' through to the next test.
            If zd.ZWRoot.Manufacturer_ID = 297 And (zd.ZWRoot.Manufacturer_Prod_Type > 0 And zd.ZWRoot.Manufacturer_Prod_Type < 5) Then
              stb_Settings.Append(HTML_StartRow() & HTML_StartCell(CellClass:="tablecell", ColSpan:=8) & vbCrLf)
              stb_Settings.Append("</td></tr>" & vbCrLf & vbCrLf)
              Call ModDevice_ZWave_Yale(zd, zNet, stb_Settings, current_parm_val, DoSetButtonOnly, config_device, PageName, SkipDeviceReads)
            Else
              ' Manufacturer 26 or 121 qualifies unless clsZwave.IsCooperSceneController is true
              ' for the device, in which case the later tests are tried instead.
              If (zd.ZWRoot.Manufacturer_ID = 26 Or zd.ZWRoot.Manufacturer_ID = 121) And Not clsZwave.IsCooperSceneController(zd) Then
                stb_Settings.Append(HTML_StartRow() & HTML_StartCell(CellClass:="tablecell", ColSpan:=8) & vbCrLf)
                stb_Settings.Append("</td></tr>" & vbCrLf & vbCrLf)
                Call ModDevice_ZWave_Cooper(zd, zNet, stb_Settings, current_parm_val, DoSetButtonOnly, PageName, SkipDeviceReads)
                config_device = True
              Else
                If zd.ZWRoot.Manufacturer_ID = 96 Then
                  stb_Settings.Append(HTML_StartRow() & HTML_StartCell(CellClass:="tablecell", ColSpan:=8) & vbCrLf)
                  stb_Settings.Append("</td></tr>" & vbCrLf & vbCrLf)
                  Call ModDevice_ZWave_Hawking(zd, zNet, stb_Settings, current_parm_val, DoSetButtonOnly, config_device, PageName, SkipDeviceReads)

                Else
                  If zd.ZWRoot.Manufacturer_ID = 132 Then
                    stb_Settings.Append(HTML_StartRow() & HTML_StartCell(CellClass:="tablecell", ColSpan:=8) & vbCrLf)
                    stb_Settings.Append("</td></tr>" & vbCrLf & vbCrLf)
                    Call ModDevice_ZWave_FortrezZ(zd, zNet, stb_Settings, current_parm_val, DoSetButtonOnly, config_device, PageName, SkipDeviceReads)
                  Else
                    If zd.ZWRoot.Manufacturer_ID = 5 Then
                      stb_Settings.Append(HTML_StartRow() & HTML_StartCell(CellClass:="tablecell", ColSpan:=8) & vbCrLf)
                      stb_Settings.Append("</td></tr>" & vbCrLf & vbCrLf)
                      Call ModDevice_ZWave_Intermatic(zd, zNet, stb_Settings, current_parm_val, DoSetButtonOnly, config_device, PageName, SkipDeviceReads)
                    Else
                      If zd.ZWRoot.Manufacturer_ID = 99 Then
                        stb_Settings.Append(HTML_StartRow() & HTML_StartCell(CellClass:="tablecell", ColSpan:=8) & vbCrLf)
                        stb_Settings.Append("</td></tr>" & vbCrLf & vbCrLf)
                        Call ModDevice_ZWave_Jasco(zd, zNet, stb_Settings, current_parm_val, DoSetButtonOnly, config_device, PageName, SkipDeviceReads)
                      Else
                        ' For manufacturer 113 with product ID 861, only product types 2, 4 and 5
                        ' render a section, each with its own builder. Because the Else belongs to
                        ' this outer test, any other type of that product renders nothing and
                        ' never reaches the remaining manufacturer tests.
                        If zd.ZWRoot.Manufacturer_ID = 113 And (zd.ZWRoot.Manufacturer_Prod_ID = 861) Then
                          If zd.ZWRoot.Manufacturer_Prod_Type = 2 Or zd.ZWRoot.Manufacturer_Prod_Type = 4 Or zd.ZWRoot.Manufacturer_Prod_Type = 5 Then
                            stb_Settings.Append(HTML_StartRow() & HTML_StartCell(CellClass:="tablecell", ColSpan:=8) & vbCrLf)
                            stb_Settings.Append("</td></tr>" & vbCrLf & vbCrLf)
                            If zd.ZWRoot.Manufacturer_Prod_Type = 2 Then
                              Call ModDevice_ZWave_LS861_Temp(zd, zNet, stb_Settings, current_parm_val, DoSetButtonOnly, PageName, SkipDeviceReads)
                            Else
                              If zd.ZWRoot.Manufacturer_Prod_Type = 4 Then
                                Call ModDevice_ZWave_LS861_Humidity(zd, zNet, stb_Settings, current_parm_val, DoSetButtonOnly, PageName, SkipDeviceReads)
                              Else
                                If zd.ZWRoot.Manufacturer_Prod_Type = 5 Then
                                  Call ModDevice_ZWave_LS861_VariControl(zd, zNet, stb_Settings, current_parm_val, DoSetButtonOnly, PageName, SkipDeviceReads)
                                End If
                              End If
                            End If
                            config_device = True

                          End If
                        Else
                          ' Manufacturer ID 0 or 1 is handled only through the product types
                          ' tested below. A type that does not match renders nothing here, and the
                          ' later manufacturer tests are not reached.
                          If zd.ZWRoot.Manufacturer_ID = 1 OrElse zd.ZWRoot.Manufacturer_ID = 0 Then 'Home Depot 1403 Switch
                            ' VB evaluates And before Or, so product ID 12336 is tested only
                            ' together with types 18770 and 21072, while the five types between
                            ' them match whatever the product ID is.
                            If zd.ZWRoot.Manufacturer_Prod_ID = 12336 And zd.ZWRoot.Manufacturer_Prod_Type = 18770 Or zd.ZWRoot.Manufacturer_Prod_Type = 17495 Or zd.ZWRoot.Manufacturer_Prod_Type = 21079 Or zd.ZWRoot.Manufacturer_Prod_Type = 21591 _
                                Or zd.ZWRoot.Manufacturer_Prod_Type = 17488 Or zd.ZWRoot.Manufacturer_Prod_Type = 21074 Or zd.ZWRoot.Manufacturer_Prod_Type = 21072 And zd.ZWRoot.Manufacturer_Prod_ID = 12336 Then 'HDAC1403V02 HDAC1440V01 HDAC1493V03 HDAC1499V03   HAD1401V03 HAD1403V01 HAD1409V02 HAD1493V01 HAD1499V02
                              stb_Settings.Append(HTML_StartRow() & HTML_StartCell(CellClass:="tablecell", ColSpan:=8) & vbCrLf)
                              stb_Settings.Append("</td></tr>" & vbCrLf & vbCrLf)
                              Call ModDevice_ZWave_ACT_Evolve(zd, zNet, stb_Settings, current_parm_val, DoSetButtonOnly, PageName, SkipDeviceReads)
                              config_device = True
                            End If
                          Else
                            ' These last two builders are called without a spacer row and without
                            ' setting config_device.
                            If zd.ZWRoot.Manufacturer_ID = 388 Or zd.ZWRoot.Manufacturer_ID = 12 Then '' Dragon
                              Call ModDevice_ZWave_Dragon(zd, zNet, stb_Settings, current_parm_val, DoSetButtonOnly, PageName, SkipDeviceReads)
                            Else
                              If zd.ZWRoot.Manufacturer_ID = 335 Then
                                Call ModDevice_ZWave_Linear(zd, zNet, stb_Settings, current_parm_val, DoSetButtonOnly, PageName, SkipDeviceReads)
                              End If
                            End If

                          End If

                        End If
                      End If

                    End If
                  End If
                End If
              End If
            End If
          End If
        End If
      End If
    End If

    ' The switch-all section marks the device as configurable and offers four all-on/all-off
    ' modes, preselecting the option whose value equals the one read.
    If zNet.NodeSupportsClass(zd.Node_ID, CommandClasses.Types.SWITCH_ALL) Then
      config_device = True
      stb_Settings.Append(HTML_StartRow() & HTML_StartCell(CellClass:="tablecell", ColSpan:=8) & vbCrLf)
      stb_Settings.Append("</td></tr>" & vbCrLf & vbCrLf)

      ' With SkipDeviceReads the device is not queried. 256 matches none of the option values 0, 1, 2 or 255,
      ' so no option is preselected.
      If SkipDeviceReads Then
        current_parm_val = &H100
      Else
        ' A live reply other than 0, 1, 2 or 255 also leaves the list without a preselected
        ' option.
        current_parm_val = zd.API(Nothing).App.SWITCH_ALL_SWITCH_ALL_GET(zd.Node_ID, -1)
      End If

      stb_Settings.Append(HTML_StartRow() & "")
      stb_Settings.Append(HTML_StartCell(CellClass:="tablecell", ColSpan:=8))
      stb_Settings.Append("Set how this device responds to the ALL ON and ALL OFF commands.")
      stb_Settings.Append("</td>")
      stb_Settings.Append("</tr>" & vbCrLf & vbCrLf)
      stb_Settings.Append(HTML_StartRow() & "")

      stb_Settings.Append(HTML_StartCell(CellClass:="tablecell", ColSpan:=1))
      Button = New clsJQuery.jqButton("set_all_on_off", "Set", PageName, True)
      stb_Settings.Append(Button.Build)
      stb_Settings.Append("</td>")

      stb_Settings.Append(HTML_StartCell(CellClass:="tablecell", ColSpan:=3))
      DropList = New clsJQuery.jqDropList("all_on_off", PageName, False)
      DropList.AddItem("Not Included", "0", CBool(IIf(current_parm_val = 0, True, False)))
      DropList.AddItem("All Off Only", "1", CBool(IIf(current_parm_val = 1, True, False)))
      DropList.AddItem("All On Only", "2", CBool(IIf(current_parm_val = 2, True, False)))
      DropList.AddItem("Both All On and All Off", "255", CBool(IIf(current_parm_val = 255, True, False)))
      stb_Settings.Append(DropList.Build)
      stb_Settings.Append("</td>")
      stb_Settings.Append("</tr>" & vbCrLf)
      ' Flips the low bit of the shared iTR value once this section is done; the wake-up section
      ' does the same at its end.
      iTR = CByte(iTR Xor 1)
    End If

    ' The wake-up interval read here is in seconds. It is shown as a drop-down of whole minutes, a
    ' drop-down of H:MM:SS steps, or a days-to-seconds time-span picker, depending on the range
    ' the device reported in WakeUp_Support.
    If zNet.NodeSupportsClass(zd.Node_ID, CommandClasses.Types.WAKE_UP) Then
      config_device = True
      stb_Settings.Append(HTML_StartRow() & HTML_StartCell(CellClass:="tablecell", ColSpan:=8) & vbCrLf)
      stb_Settings.Append("</td></tr>" & vbCrLf & vbCrLf)
      ' With SkipDeviceReads the device is not queried and the interval reads as 0.
      If SkipDeviceReads Then
        current_parm_val = 0
      Else
        current_parm_val = zd.API(Nothing).App.WAKE_UP_WAKE_UP_INTERVAL_GET(zd.Node_ID, -1)
      End If

      stb_Settings.Append(HTML_StartRow() & "")
      stb_Settings.Append(HTML_StartCell(CellClass:="tablecell", ColSpan:=8))
      stb_Settings.Append("The device periodically sends notifications for its sensors. Set the interval as minutes (6-1500).<br>" & vbCrLf & "Note that shorter intervals will reduce battery life.")
      stb_Settings.Append("</td>")
      stb_Settings.Append("</tr>" & vbCrLf)
      stb_Settings.Append(HTML_StartRow() & "")

      stb_Settings.Append(HTML_StartCell(CellClass:="tablecell", ColSpan:=1))
      Button = New clsJQuery.jqButton("set_wakeup_interval_1E", "Set", PageName, True)
      stb_Settings.Append(Button.Build)
      stb_Settings.Append("</td>")
      stb_Settings.Append(HTML_StartCell(CellClass:="tablecell", ColSpan:=3))

      Dim AdvancedValues As Boolean = False

      ' The ranged controls are used only when the device reported a nonzero Maximum_Time that
      ' exceeds Minimum_Time; otherwise the simple minutes list is built.
      If zd.ZWRoot.WakeUp_Support.Maximum_Time = 0 Then
      Else
        If zd.ZWRoot.WakeUp_Support.Maximum_Time > zd.ZWRoot.WakeUp_Support.Minimum_Time Then
          AdvancedValues = True
        End If
      End If

      ' For the minutes list, seconds are divided by 60 and rounded by CInt, which rounds halves
      ' to even: 3600 gives 60, 90 gives 2 and 150 gives 2. A -1 failure value is not divided, so
      ' the failure check near the end still sees it.
      If Not AdvancedValues Then
        If current_parm_val > 0 Then
          current_parm_val = CInt(current_parm_val / 60)
        End If
      End If

      If AdvancedValues Then

        Dim UseTimeSpans As Boolean = False
        Dim RangeLimited As Boolean = False
        Dim RangeValue As Integer
        Dim Cnt As Integer
        Dim RangeInterval As Integer
        Dim RangePlus As Integer
        ' A span over 40000 seconds goes straight to the time-span picker through RangeLimited.
        ' Otherwise the step is Interval_Time, or 60 when that is below 1 or when Maximum_Time
        ' exceeds 20000, and Cnt counts how many entries that step would give.
        If zd.ZWRoot.WakeUp_Support.Maximum_Time - zd.ZWRoot.WakeUp_Support.Minimum_Time > 40000 Then
          UseTimeSpans = True
          RangeLimited = True
        Else


          RangeInterval = zd.ZWRoot.WakeUp_Support.Interval_Time
          If RangeInterval < 1 Then RangeInterval = 60
          If zd.ZWRoot.WakeUp_Support.Maximum_Time > 20000 Then RangeInterval = 60

          For RangeValue = zd.ZWRoot.WakeUp_Support.Minimum_Time To zd.ZWRoot.WakeUp_Support.Maximum_Time Step RangeInterval
            Cnt += 1
          Next

          Dim MinRangeValue As Integer = zd.ZWRoot.WakeUp_Support.Minimum_Time
          Dim MaxRangeValue As Integer = zd.ZWRoot.WakeUp_Support.Maximum_Time
          RangePlus = 0
          Dim TmCount As Integer = 0
          ' With a 60-second step and more than 254 entries, this loop searches for a coarser
          ' step. Each pass counts the first minute at Interval_Time (at least 1). It then counts
          ' the rest at Interval_Time, or 60, on pass one, and at 300, 600, 900 and 1200 seconds
          ' on later passes. It stops under 256 entries or gives up after pass five. Example: min
          ' 600, max 30000, Interval_Time 60 gives 491 entries, then 99 at 300 seconds on pass
          ' two, so RangePlus stays 300.
          If Cnt > 254 And RangeInterval = 60 Then
            Do

              Cnt = 0
              TmCount += 1
              If TmCount > 1 Then RangePlus += 300
              RangeInterval = zd.ZWRoot.WakeUp_Support.Interval_Time

              If RangeInterval < 1 Then RangeInterval = 1
              For RangeValue = zd.ZWRoot.WakeUp_Support.Minimum_Time To zd.ZWRoot.WakeUp_Support.Minimum_Time + 59 Step RangeInterval
                Cnt += 1
              Next

              RangeInterval = zd.ZWRoot.WakeUp_Support.Interval_Time
              If TmCount < 2 Then
                If RangeInterval < 1 Then RangeInterval = 60
              Else
                RangeInterval = RangePlus
              End If

              For RangeValue = zd.ZWRoot.WakeUp_Support.Minimum_Time + 60 To zd.ZWRoot.WakeUp_Support.Maximum_Time Step RangeInterval
                Cnt += 1
              Next

              If Cnt > 255 And TmCount > 4 Then
                RangeLimited = True
              End If

            Loop Until Cnt < 256 Or RangeLimited

            UseTimeSpans = True

          End If

        End If

        Dim CurrentValue As String = ""
        Dim ExitCnt As Integer
        DropList = New clsJQuery.jqDropList("wakeup_interval_V2_1E", PageName, False)
        DropList.AddItem(" ", " ", True)

        ' The drop-down is built only when the step search ran and found a step. A range that
        ' never needed the search, or a limited one, falls to the picker below. Entry values are
        ' seconds labelled H:MM:SS, and every entry not above the current value is flagged
        ' selected, as is the leading blank item.
        If UseTimeSpans And Not RangeLimited Then
          ExitCnt = 0
          RangeInterval = zd.ZWRoot.WakeUp_Support.Interval_Time
          If RangeInterval < 1 Then RangeInterval = 1
          For RangeValue = zd.ZWRoot.WakeUp_Support.Minimum_Time To zd.ZWRoot.WakeUp_Support.Minimum_Time + 59 Step RangeInterval
            Dim bSelect As Boolean = False
            Dim tsWake As TimeSpan = New TimeSpan(0, 0, RangeValue)
            CurrentValue = tsWake.Hours.ToString + ":" + tsWake.Minutes.ToString("00") + ":" + tsWake.Seconds.ToString("00")
            If Not (RangeValue > current_parm_val) Then
              bSelect = True
            End If

            DropList.AddItem(CurrentValue, RangeValue.ToString, bSelect)

            ExitCnt += 1

          Next

          RangeInterval = zd.ZWRoot.WakeUp_Support.Interval_Time
          ' After the first minute, the step that the count above settled on is used.
          If RangePlus > 0 Then
            RangeInterval = RangePlus
          ElseIf RangeInterval < 1 Then
            RangeInterval = 60
          End If
          For RangeValue = zd.ZWRoot.WakeUp_Support.Minimum_Time + 60 To zd.ZWRoot.WakeUp_Support.Maximum_Time Step RangeInterval
            Dim bSelect As Boolean = False
            Dim tsWake As TimeSpan = New TimeSpan(0, 0, RangeValue)
            CurrentValue = tsWake.Hours.ToString + ":" + tsWake.Minutes.ToString("00") + ":" + tsWake.Seconds.ToString("00")
            If Not (RangeValue > current_parm_val) Then
              bSelect = True
            End If

            DropList.AddItem(CurrentValue, RangeValue.ToString, bSelect)

            ExitCnt += 1
          Next

          ExitCnt -= 1

          stb_Settings.Append("Wake Up Interval(H:MM:SS):")
          stb_Settings.Append(DropList.Build)
        Else
          CurrentValue = ""
          ' The picker starts at the current value taken as seconds and is offered only when
          ' Minimum_Time is not negative. The prompt shows the minimum as H:MM:SS and the maximum
          ' as D:HH:MM:SS, so a maximum of 86400 reads 1:00:00:00.
          Dim currentTimeSpan As TimeSpan = New TimeSpan(0, 0, current_parm_val)

          If Not (zd.ZWRoot.WakeUp_Support.Minimum_Time < 0) Then
            Dim tsWake As TimeSpan = New TimeSpan(0, 0, zd.ZWRoot.WakeUp_Support.Minimum_Time)
            CurrentValue = tsWake.Hours.ToString + ":" + tsWake.Minutes.ToString("00") + ":" + tsWake.Seconds.ToString("00")
            stb_Settings.Append("Select a wake-up interval in Days, Hours, Minutes, and Seconds (DD:HH:MM:SS) that is greater than or equal to " & CurrentValue)

            stb_Settings.Append(" and is less than or equal to ")
            tsWake = New TimeSpan(0, 0, zd.ZWRoot.WakeUp_Support.Maximum_Time)
            CurrentValue = tsWake.Days.ToString + ":" + tsWake.Hours.ToString("00") + ":" + tsWake.Minutes.ToString("00") + ":" + tsWake.Seconds.ToString("00")
            stb_Settings.Append(CurrentValue & "." & vbCrLf)
            stb_Settings.Append("<br>" & vbCrLf & vbCrLf)
            Dim TSPicker As New clsJQuery.jqTimeSpanPicker("wakeup_interval_V2_TIMESPAN", "", PageName, False)
            TSPicker.defaultTimeSpan = currentTimeSpan
            TSPicker.showDays = True
            TSPicker.showSeconds = True
            stb_Settings.Append(TSPicker.Build)
          End If
        End If
      Else

        ' The simple list offers 0 to 254 minutes and preselects the entry equal to the converted
        ' value; a value above 254 or a -1 failure leaves nothing preselected.
        DropList = New clsJQuery.jqDropList("wakeup_interval_1E", PageName, False)


        For Cnt As Integer = 0 To 0 + 254
          Dim bSelect As Boolean = False
          If Cnt = current_parm_val Then
            current_parm_val = Cnt
            bSelect = True

          End If
          DropList.AddItem(Cnt.ToString, Cnt.ToString, bSelect)
        Next
        stb_Settings.Append("Wake Up Interval(minutes):")
        stb_Settings.Append(DropList.Build)
      End If

      stb_Settings.Append("</td>")
      stb_Settings.Append("</tr>" & vbCrLf)

      ' A -1 from the interval query signals failure. With SkipDeviceReads the interval is never -1.
      If current_parm_val = -1 Or DoSetButtonOnly Then
        stb_Settings.Append(HTML_StartRow() & "")
        stb_Settings.Append(HTML_StartCell(CellClass:="tablecell", ColSpan:=8))
        stb_Settings.Append(HTML_StartFont("#FF0000") & "The command failed to be sent, the sensor might not be awake.")
        stb_Settings.Append(" If this is a sleeping (non-listening) device, in most cases the command has been queued")
        stb_Settings.Append(" and will be sent when the sensor wakes up.")
        stb_Settings.Append(" This could take up to several hours to complete.</font>")
        stb_Settings.Append("</td>")
        stb_Settings.Append("</tr>" & vbCrLf)
      End If

      iTR = CByte(iTR Xor 1)
    End If

    ' The user code, multilevel switch, meter pulse and node naming sections add markup but never
    ' set config_device, so on their own they do not produce the ZWCONFIG field.
    If zNet.NodeSupportsClass(zd.Node_ID, CommandClasses.Types.USER_CODE) Then
      stb_Settings.Append(HTML_StartRow() & HTML_StartCell(CellClass:="tablecell", ColSpan:=8) & vbCrLf)
      stb_Settings.Append("</td></tr>" & vbCrLf & vbCrLf)
      stb_Settings.Append(ZWave_User_Codes(zd, zNet, PageName))
    End If

    If zNet.NodeSupportsClass(zd.Node_ID, CommandClasses.Types.SWITCH_MULTILEVEL) Then
      ' The multilevel section appears only for command-class versions 2 to 254; version 1 and the
      ' value 255 are skipped.
      Dim CCVersion As Byte = zNet.CCVersion(zd.Node_ID, CommandClasses.Types.SWITCH_MULTILEVEL)
      If CCVersion > 1 And CCVersion < 255 Then
        stb_Settings.Append(HTML_StartRow() & HTML_StartCell(CellClass:="tablecell", ColSpan:=8) & vbCrLf)
        stb_Settings.Append("</td></tr>" & vbCrLf & vbCrLf)
        stb_Settings.Append(ZWave_SWITCH_MULTILEVEL(zd, zNet, PageName))
      End If
    End If

    If zNet.NodeSupportsClass(zd.Node_ID, CommandClasses.Types.METER_PULSE) Then
      stb_Settings.Append(HTML_StartRow() & HTML_StartCell(CellClass:="tablecell", ColSpan:=8) & vbCrLf)
      stb_Settings.Append("</td></tr>" & vbCrLf & vbCrLf)
      stb_Settings.Append(ZWave_METER_PULSE(zd, zNet, PageName))
    End If

    ' Naming is tested against the root node's own class list rather than through the network, and
    ' only for a device whose PARENT flag is set.
    If zd.PARENT AndAlso zd.ZWRoot.CheckClass(CommandClasses.Types.NODE_NAMING) Then
      stb_Settings.Append(HTML_StartRow() & HTML_StartCell(CellClass:="tablecell", ColSpan:=8) & vbCrLf)
      stb_Settings.Append("</td></tr>" & vbCrLf & vbCrLf)
      stb_Settings.Append(ZWave_Node_Naming(zd, zNet, PageName))
    End If

    If zNet.NodeSupportsClass(zd.Node_ID, CommandClasses.Types.CONFIGURATION) Then
      stb_Settings.Append(HTML_StartRow() & HTML_StartCell(CellClass:="tablecell", ColSpan:=8) & vbCrLf)
      stb_Settings.Append("</td></tr>" & vbCrLf & vbCrLf)

      ' Manufacturer 96 with product type 6 gets an extra block from
      ' ModDevice_ZWave_HomeManageables_ST814_2 ahead of the generic configuration parameters.
      If zd.ZWRoot.Manufacturer_ID = 96 And zd.ZWRoot.Manufacturer_Prod_Type = 6 Then
        ModDevice_ZWave_HomeManageables_ST814_2(stb_Settings)
      End If

      Call ModDevice_ZWave_CONFIGURATION(zd, zNet, stb_Settings, current_parm_val, DoSetButtonOnly, PageName, SkipDeviceReads)
      config_device = True
    End If

    ' The hidden ZWCONFIG field is written at most once, and only when some section above marked
    ' the device as configurable.
    If config_device Then
      stb_Settings.Append(AddHidden("ZWCONFIG", "TRUE"))
    End If

    ' A final spacer row of three line breaks is added, then the table opened at the top is closed
    ' before the whole buffer is returned.
    stb_Settings.Append(HTML_StartRow() & HTML_StartCell(CellClass:="tablecell", ColSpan:=8))
    stb_Settings.Append("<br>" & vbCrLf & "<br>" & vbCrLf & "<br>" & vbCrLf)
    stb_Settings.Append("</td>")
    stb_Settings.Append("</tr>" & vbCrLf & vbCrLf)

    stb_Settings.Append("</table>" & vbCrLf)

    Return stb_Settings.ToString



  End Function


End Class

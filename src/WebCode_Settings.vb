' Builds, once per page object, a table of Z-Wave configuration descriptions for a fixed set of
' devices and answers name lookups against it. It also renders the start of a device's settings
' page. Each table entry is keyed by manufacturer id, product id and product type, and holds its
' configurable items and default child names. GetDefaultRootNameForUI and GetDefaultChildNameForUI
' scan that table in insertion order, and the first match wins. ZWave_Settings first checks the
' network and device, then reloads the location labels. Always-listening nodes go straight to
' ZWave_Settings_MAIN. Other nodes must first be confirmed ready through Battery_OK, and that
' confirmation lapses after ten seconds. The remaining helpers wrap the jQuery button and text box
' builders with null defaults.
Imports System.Text.RegularExpressions

Imports HomeSeerAPI
Imports Scheduler
Imports HSCF.Communication.ScsServices.Client
Imports HSCF.Communication.ScsServices.Service
Imports System.Web

Imports Microsoft.Win32
Imports System.Web.Script.Serialization
Imports Zensys.ZWave.CommandClasses

Partial Public Class WebCode_Settings
    Inherits clsPageBuilder

#Region "ZWave Settings"

    Const MAX_COLUMNS = 8

    ''' <summary>
    ''' Holds the device table filled by the constructor. Both lookup functions walk its
    ''' ZwaveSettingsDevices in the order added, so an earlier entry with the same three ids shadows
    ''' a later one for root names.
    ''' </summary>
    Public zwave_settings_all As New ZwaveSettings

    ''' <summary>
    ''' Fills zwave_settings_all with one entry per supported device. The whole body sits in a Try
    ''' with an empty Catch, so an exception part way through leaves the table holding only the
    ''' devices added before it, with no error reported.
    ''' </summary>
    Public Sub New(pagename As String)
        MyBase.New(pagename)
        Try
            Dim item As ZwaveSettingItem
            Dim dev As New ZwaveSettingsDevice
            dev.Title = "Dome Mouse Trap"
            dev.manufacturer_id = &H21F
            dev.product_id = &H104
            dev.product_type = &H3
            dev.default_device_name_for_ui = "Dome Mouse Trap"
            ' A droplist item with droplist_range_type range offers every integer from range_start
            ' to range_end, here 0 through 255. An options item offers only the key/label pairs
            ' added to item.options.
            item = New ZwaveSettingItem("Value sent with BASIC SET to group 2 when trap is tripped (0=0ff, 1-99=level, 255=ON)", control_type_value.droplist, "Level", 1, 1)
            item.droplist_range_type = droplist_range_options.range
            item.range_start = 0
            item.range_end = 255
            dev.ZwaveSettingItems.Add(item)
            item = New ZwaveSettingItem("Firing mode,", control_type_value.droplist, "Mode", 2, 1)
            item.droplist_range_type = droplist_range_options.options
            item.options.Add(New KeyValuePair(Of Integer, String)(1, "Continuous"))
            item.options.Add(New KeyValuePair(Of Integer, String)(2, "Burst"))
            dev.ZwaveSettingItems.Add(item)
            ' The fifth constructor argument is 2 wherever the description allows values above
            ' 255, as with 100-360 here. It is 1 for items limited to 0-255, including every
            ' droplist in this table.
            item = New ZwaveSettingItem("High voltage duration time (100-360 seconds)", control_type_value.textbox, "Seconds", 3, 2)
            dev.ZwaveSettingItems.Add(item)
            item = New ZwaveSettingItem("Enable/Disable LED", control_type_value.droplist, "Mode", 4, 1)
            item.droplist_range_type = droplist_range_options.options
            item.options.Add(New KeyValuePair(Of Integer, String)(0, "Disabled"))
            item.options.Add(New KeyValuePair(Of Integer, String)(1, "Enabled"))
            dev.ZwaveSettingItems.Add(item)
            item = New ZwaveSettingItem("LED Alarm duration, amount of time LED blinks after trap is tripped (1-255 hours)", control_type_value.textbox, "Hours", 5, 1)
            dev.ZwaveSettingItems.Add(item)
            ' Child names are keyed by an integer that GetDefaultChildNameForUI compares against
            ' the numeric value of its classname argument. A device can list several, like 48 and
            ' 113 here.
            dev.default_child_names.Add(New KeyValuePair(Of Integer, String)(48, "Trap Status"))
            dev.default_child_names.Add(New KeyValuePair(Of Integer, String)(113, "Arming Notification"))
            zwave_settings_all.ZwaveSettingsDevices.Add(dev)

            dev = New ZwaveSettingsDevice
            dev.Title = "Dome Water Sensor"
            dev.manufacturer_id = &H21F
            dev.product_id = &H85
            dev.product_type = &H3
            dev.default_device_name_for_ui = "Dome Water Sensor"
            ' Unlike the mouse trap level item, these timing droplists start at 1 or higher. The
            ' user can never pick 0 from them, whatever the device itself accepts.
            item = New ZwaveSettingItem("Time sensor will beep and light LED when water is detected (1-255 minutes)", control_type_value.droplist, "Minutes", 1, 1)
            item.droplist_range_type = droplist_range_options.range
            item.range_start = 1
            item.range_end = 255
            dev.ZwaveSettingItems.Add(item)
            item = New ZwaveSettingItem("Time sensor remains quiet between each reminder alarm (1-255 minutes)", control_type_value.droplist, "Minutes", 2, 1)
            item.droplist_range_type = droplist_range_options.range
            item.range_start = 1
            item.range_end = 255
            dev.ZwaveSettingItems.Add(item)
            item = New ZwaveSettingItem("Time sensor beeps before it is muted (10-255 seconds)", control_type_value.droplist, "Seconds", 3, 1)
            item.droplist_range_type = droplist_range_options.range
            item.range_start = 10
            item.range_end = 255
            dev.ZwaveSettingItems.Add(item)
            item = New ZwaveSettingItem("Length of each beep after initial alarm (5-255 seconds)", control_type_value.droplist, "Seconds", 4, 1)
            item.droplist_range_type = droplist_range_options.range
            item.range_start = 5
            item.range_end = 255
            dev.ZwaveSettingItems.Add(item)
            item = New ZwaveSettingItem("Enable/Disable audible alarm", control_type_value.droplist, "Mode", 5, 1)
            item.droplist_range_type = droplist_range_options.options
            item.options.Add(New KeyValuePair(Of Integer, String)(0, "Disabled"))
            item.options.Add(New KeyValuePair(Of Integer, String)(1, "Enabled"))
            dev.ZwaveSettingItems.Add(item)
            item = New ZwaveSettingItem("Enable/Disable water detector", control_type_value.droplist, "Mode", 6, 1)
            item.droplist_range_type = droplist_range_options.options
            item.options.Add(New KeyValuePair(Of Integer, String)(0, "Disabled"))
            item.options.Add(New KeyValuePair(Of Integer, String)(1, "Enabled"))
            dev.ZwaveSettingItems.Add(item)
            item = New ZwaveSettingItem("Value sent with BASIC SET to group 2 when water is detected (0=0ff, 1-99=level, 255=ON)", control_type_value.droplist, "Level", 7, 1)
            item.droplist_range_type = droplist_range_options.range
            item.range_start = 0
            item.range_end = 255
            dev.ZwaveSettingItems.Add(item)
            dev.default_child_names.Add(New KeyValuePair(Of Integer, String)(48, "Water Sensor"))
            zwave_settings_all.ZwaveSettingsDevices.Add(dev)

            dev = New ZwaveSettingsDevice
            dev.Title = "Dome Door Sensor"
            ' Written in decimal, so this entry's manufacturer id differs from the &H21F used by
            ' every other entry. Both this entry and devCopy below are added, so a door sensor
            ' reporting either manufacturer id gets the same title and items.
            dev.manufacturer_id = 600
            dev.product_id = &H82
            dev.product_type = &H3
            dev.default_device_name_for_ui = "Dome Door Sensor"
            item = New ZwaveSettingItem("BASIC SET Off Delay. The time after which the device will send a BASIC SET (0) to the device in group 2 (1-65535 seconds)", control_type_value.textbox, "Seconds", 1, 2)
            dev.ZwaveSettingItems.Add(item)
            item = New ZwaveSettingItem("Value sent with BASIC SET to group 2 after off delay (0=0ff, 1-99=level, 255=ON)", control_type_value.droplist, "Level", 2, 1)
            item.droplist_range_type = droplist_range_options.range
            item.range_start = 0
            item.range_end = 255
            dev.ZwaveSettingItems.Add(item)
            dev.default_child_names.Add(New KeyValuePair(Of Integer, String)(48, "Door Sensor"))
            dev.default_child_names.Add(New KeyValuePair(Of Integer, String)(113, "Door Notification"))
            ' Carries the &H21F variant of the door sensor with the same product id and type. Only
            ' Title, the ids, the UI name and the item collection are set on it. Its
            ' default_child_names get no entries here, so child name lookups for the &H21F door
            ' sensor find nothing from this table.
            Dim devCopy As New ZwaveSettingsDevice
            devCopy.Title = "Dome Door Sensor"
            devCopy.manufacturer_id = &H21F
            devCopy.product_id = &H82
            devCopy.product_type = &H3
            devCopy.default_device_name_for_ui = "Dome Door Sensor"
            ' Reuses dev's item collection rather than building a second set of items.
            devCopy.ZwaveSettingItems = dev.ZwaveSettingItems
            zwave_settings_all.ZwaveSettingsDevices.Add(dev)
            zwave_settings_all.ZwaveSettingsDevices.Add(devCopy)

            dev = New ZwaveSettingsDevice
            dev.Title = "Dome Motion Detector"
            dev.manufacturer_id = &H21F
            dev.product_id = &H83
            dev.product_type = &H3
            dev.default_device_name_for_ui = "Dome Motion Detector"
            ' The range starts at 8 because the description marks 8 as the highest sensitivity, so
            ' lower values are not offered.
            item = New ZwaveSettingItem("Sensitivity Level (8-255) (8=highest sensitivity)", control_type_value.droplist, "Level", 1, 1)
            item.droplist_range_type = droplist_range_options.range
            item.range_start = 8
            item.range_end = 255
            dev.ZwaveSettingItems.Add(item)
            item = New ZwaveSettingItem("Motion timeout delay (amount of time before sensor sends NO MOTION command back to controller or group 2, 5-600 seconds)", control_type_value.textbox, "Seconds", 2, 2)
            dev.ZwaveSettingItems.Add(item)
            item = New ZwaveSettingItem("Value sent with BASIC SET to group 2 when motion is detected (0=0ff, 1-99=level, 255=ON)", control_type_value.droplist, "Level", 3, 1)
            item.droplist_range_type = droplist_range_options.range
            item.range_start = 0
            item.range_end = 255
            dev.ZwaveSettingItems.Add(item)
            item = New ZwaveSettingItem("Enable/Disable motion detector", control_type_value.droplist, "Mode", 4, 1)
            item.droplist_range_type = droplist_range_options.options
            item.options.Add(New KeyValuePair(Of Integer, String)(0, "Disabled"))
            item.options.Add(New KeyValuePair(Of Integer, String)(1, "Enabled"))
            dev.ZwaveSettingItems.Add(item)
            item = New ZwaveSettingItem("If ambient light mode is enabled, and the LUX level is under this level, a BASIC SET will be sent to group 2 when motion is detected (5-1000 lux)", control_type_value.textbox, "Lux", 5, 2)
            dev.ZwaveSettingItems.Add(item)
            item = New ZwaveSettingItem("Retrigger interval. Motion detected commands are delayed by this value (1-8 seconds)", control_type_value.droplist, "Seconds", 6, 1)
            item.droplist_range_type = droplist_range_options.range
            item.range_start = 1
            item.range_end = 8
            dev.ZwaveSettingItems.Add(item)
            item = New ZwaveSettingItem("Light sensing interval. Time between successive ambient light level reports (60-36000 seconds)", control_type_value.textbox, "Seconds", 7, 2)
            dev.ZwaveSettingItems.Add(item)
            item = New ZwaveSettingItem("Enable/Disable ambient light mode, report LUX value to group 2", control_type_value.droplist, "Mode", 8, 1)
            item.droplist_range_type = droplist_range_options.options
            item.options.Add(New KeyValuePair(Of Integer, String)(0, "Disabled"))
            item.options.Add(New KeyValuePair(Of Integer, String)(1, "Enabled"))
            dev.ZwaveSettingItems.Add(item)
            ' A textbox with size 1, matching its 0-255 limit, while the other lux item above uses
            ' size 2 for its 5-1000 range.
            item = New ZwaveSettingItem("Minumum LUX change in order to report a LUX level to controller (0-255 in LUX)", control_type_value.textbox, "Lux Change", 9, 1)
            dev.ZwaveSettingItems.Add(item)
            item = New ZwaveSettingItem("Enable/Disable LED, if enabled, LED will flash when motion is detected", control_type_value.droplist, "Mode", 10, 1)
            item.droplist_range_type = droplist_range_options.options
            item.options.Add(New KeyValuePair(Of Integer, String)(0, "Disabled"))
            item.options.Add(New KeyValuePair(Of Integer, String)(1, "Enabled"))
            dev.ZwaveSettingItems.Add(item)
            dev.default_child_names.Add(New KeyValuePair(Of Integer, String)(48, "Motion Sensor"))
            dev.default_child_names.Add(New KeyValuePair(Of Integer, String)(113, "Motion Notification"))
            zwave_settings_all.ZwaveSettingsDevices.Add(dev)

            dev = New ZwaveSettingsDevice
            dev.Title = "Dome On-Off Plug"
            dev.manufacturer_id = &H21F
            dev.product_id = &H87
            dev.product_type = &H3
            dev.default_device_name_for_ui = "Dome On-Off Plug"
            item = New ZwaveSettingItem("Enable/Disable meter periodic reports", control_type_value.droplist, "Mode", 1, 1)
            item.droplist_range_type = droplist_range_options.options
            item.options.Add(New KeyValuePair(Of Integer, String)(0, "No Perodic Reports"))
            item.options.Add(New KeyValuePair(Of Integer, String)(1, "Report at interval"))
            dev.ZwaveSettingItems.Add(item)
            item = New ZwaveSettingItem("Amount of time between meter reports to group 1, in seconds 0-65535", control_type_value.textbox, "Seconds", 2, 2)
            dev.ZwaveSettingItems.Add(item)
            ' Both current items are 1-16 range droplists. The rule that the yellow LED threshold
            ' must be below the cut-off value lives only in the description text; nothing here
            ' enforces it.
            item = New ZwaveSettingItem("Max current before power is cut (1-16 amps)", control_type_value.droplist, "Mode", 3, 1)
            item.droplist_range_type = droplist_range_options.range
            item.range_start = 1
            item.range_end = 16
            dev.ZwaveSettingItems.Add(item)
            item = New ZwaveSettingItem("Max current before LED flashes yellow (1-16) (must be less than max cut off value)", control_type_value.droplist, "Mode", 4, 1)
            item.droplist_range_type = droplist_range_options.range
            item.range_start = 1
            item.range_end = 16
            dev.ZwaveSettingItems.Add(item)
            item = New ZwaveSettingItem("Enable/Disable LED", control_type_value.droplist, "Mode", 5, 1)
            item.droplist_range_type = droplist_range_options.options
            item.options.Add(New KeyValuePair(Of Integer, String)(0, "Disabled"))
            item.options.Add(New KeyValuePair(Of Integer, String)(1, "Enabled"))
            dev.ZwaveSettingItems.Add(item)
            item = New ZwaveSettingItem("Send a meter report if amperage changes by this amount (1-100%)", control_type_value.droplist, "%", 6, 1)
            item.droplist_range_type = droplist_range_options.range
            item.range_start = 1
            item.range_end = 100
            dev.ZwaveSettingItems.Add(item)
            item = New ZwaveSettingItem("Remember last power state when powering on", control_type_value.droplist, "Mode", 7, 1)
            item.droplist_range_type = droplist_range_options.options
            item.options.Add(New KeyValuePair(Of Integer, String)(0, "Don't remember, power on OFF"))
            item.options.Add(New KeyValuePair(Of Integer, String)(1, "Remember"))
            dev.ZwaveSettingItems.Add(item)
            item = New ZwaveSettingItem("Timer function, automatically turn OFF after set time", control_type_value.droplist, "Mode", 8, 1)
            item.droplist_range_type = droplist_range_options.options
            item.options.Add(New KeyValuePair(Of Integer, String)(0, "Disalbed"))
            item.options.Add(New KeyValuePair(Of Integer, String)(1, "Enabled"))
            dev.ZwaveSettingItems.Add(item)
            item = New ZwaveSettingItem("Timer function, turn off after number of minutes (1-65535)", control_type_value.textbox, "Minutes", 9, 2)
            dev.ZwaveSettingItems.Add(item)
            item = New ZwaveSettingItem("Enable/Disable button on unit", control_type_value.droplist, "Mode", 10, 1)
            item.droplist_range_type = droplist_range_options.options
            item.options.Add(New KeyValuePair(Of Integer, String)(0, "Disable Button"))
            item.options.Add(New KeyValuePair(Of Integer, String)(1, "Enable Button"))
            dev.ZwaveSettingItems.Add(item)
            zwave_settings_all.ZwaveSettingsDevices.Add(dev)

            dev = New ZwaveSettingsDevice
            dev.Title = "Dome Siren"
            dev.manufacturer_id = &H21F
            dev.product_id = &H88
            dev.product_type = &H3
            dev.default_device_name_for_ui = "Dome Siren"
            ' The siren items are added in the order the page lists them, not sorted by the fourth
            ' constructor argument. Here that goes 7, 5, 1, 2, 8, 6, 4, 3, 9, so any code that
            ' relies on item order sees this sequence.
            item = New ZwaveSettingItem("Operation mode, which sound to use (siren or chime)", control_type_value.droplist, "Level", 7, 1)
            item.droplist_range_type = droplist_range_options.options
            item.options.Add(New KeyValuePair(Of Integer, String)(1, "Siren (primary sound)"))
            item.options.Add(New KeyValuePair(Of Integer, String)(2, "Chime (secondary sound"))
            dev.ZwaveSettingItems.Add(item)
            item = New ZwaveSettingItem("Sound for siren when in siren mode (primary sound)", control_type_value.droplist, "Sound", 5, 1)
            item.droplist_range_type = droplist_range_options.options
            item.options.Add(New KeyValuePair(Of Integer, String)(1, "Ding Dong"))
            item.options.Add(New KeyValuePair(Of Integer, String)(2, "Sound 2"))
            item.options.Add(New KeyValuePair(Of Integer, String)(3, "Westminster"))
            item.options.Add(New KeyValuePair(Of Integer, String)(4, "Ding Dong Ding Dong"))
            item.options.Add(New KeyValuePair(Of Integer, String)(5, "Sound 5"))
            item.options.Add(New KeyValuePair(Of Integer, String)(6, "Sound 6"))
            item.options.Add(New KeyValuePair(Of Integer, String)(7, "Siren"))
            item.options.Add(New KeyValuePair(Of Integer, String)(8, "Buzzer"))
            item.options.Add(New KeyValuePair(Of Integer, String)(9, "Beep Beep"))
            item.options.Add(New KeyValuePair(Of Integer, String)(10, "Beep"))
            dev.ZwaveSettingItems.Add(item)
            item = New ZwaveSettingItem("Siren sound volume level (primary notification)", control_type_value.droplist, "Level", 1, 1)
            item.droplist_range_type = droplist_range_options.options
            item.options.Add(New KeyValuePair(Of Integer, String)(1, "Low"))
            item.options.Add(New KeyValuePair(Of Integer, String)(2, "Medium"))
            item.options.Add(New KeyValuePair(Of Integer, String)(3, "High"))
            dev.ZwaveSettingItems.Add(item)
            item = New ZwaveSettingItem("Siren sound notification length (primary sound)", control_type_value.droplist, "Time", 2, 1)
            item.droplist_range_type = droplist_range_options.options
            item.options.Add(New KeyValuePair(Of Integer, String)(1, "30 Sec"))
            item.options.Add(New KeyValuePair(Of Integer, String)(2, "1 Minute"))
            item.options.Add(New KeyValuePair(Of Integer, String)(3, "5 Minutes"))
            ' Option keys need not be contiguous: the length choices are 1, 2, 3 and then 255.
            item.options.Add(New KeyValuePair(Of Integer, String)(255, "Until battery is depleted"))
            dev.ZwaveSettingItems.Add(item)
            item = New ZwaveSettingItem("Flashing LED Ring for Siren (primary notification)", control_type_value.droplist, "Mode", 8, 1)
            item.control_type = control_type_value.droplist
            item.droplist_range_type = droplist_range_options.options
            item.options.Add(New KeyValuePair(Of Integer, String)(0, "No Flash"))
            item.options.Add(New KeyValuePair(Of Integer, String)(1, "Flash"))
            dev.ZwaveSettingItems.Add(item)
            item = New ZwaveSettingItem("Sound for chime when in chime mode (secondary sound)", control_type_value.droplist, "Sound", 6, 1)
            item.droplist_range_type = droplist_range_options.options
            item.options.Add(New KeyValuePair(Of Integer, String)(1, "Ding Dong"))
            item.options.Add(New KeyValuePair(Of Integer, String)(2, "Sound 2"))
            item.options.Add(New KeyValuePair(Of Integer, String)(3, "Westminster"))
            item.options.Add(New KeyValuePair(Of Integer, String)(4, "Ding Dong Ding Dong"))
            item.options.Add(New KeyValuePair(Of Integer, String)(5, "Sound 5"))
            item.options.Add(New KeyValuePair(Of Integer, String)(6, "Sound 6"))
            item.options.Add(New KeyValuePair(Of Integer, String)(7, "Siren"))
            item.options.Add(New KeyValuePair(Of Integer, String)(8, "Buzzer"))
            item.options.Add(New KeyValuePair(Of Integer, String)(9, "Beep Beep"))
            item.options.Add(New KeyValuePair(Of Integer, String)(10, "Beep"))
            dev.ZwaveSettingItems.Add(item)
            item = New ZwaveSettingItem("Chime sound volume level (secondary notification)", control_type_value.droplist, "Level", 4, 1)
            item.droplist_range_type = droplist_range_options.options
            item.options.Add(New KeyValuePair(Of Integer, String)(1, "Low"))
            item.options.Add(New KeyValuePair(Of Integer, String)(2, "Medium"))
            item.options.Add(New KeyValuePair(Of Integer, String)(3, "High"))
            dev.ZwaveSettingItems.Add(item)
            item = New ZwaveSettingItem("Number of cycles chime will play (secondary notification) 0=silence 1-254=cylces 255=does not stop", control_type_value.droplist, "Cycles", 3, 1)
            item.droplist_range_type = droplist_range_options.range
            item.range_start = 0
            item.range_end = 255
            dev.ZwaveSettingItems.Add(item)
            item = New ZwaveSettingItem("Flashing LED Ring for Chime (seconday notification)", control_type_value.droplist, "Mode", 9, 1)
            item.control_type = control_type_value.droplist
            item.droplist_range_type = droplist_range_options.options
            item.options.Add(New KeyValuePair(Of Integer, String)(0, "No Flash"))
            item.options.Add(New KeyValuePair(Of Integer, String)(1, "Flash"))
            dev.ZwaveSettingItems.Add(item)
            ' The siren has a single default child name, keyed 37, so child lookups for other
            ' class values on this device return an empty string.
            dev.default_child_names.Add(New KeyValuePair(Of Integer, String)(37, "Siren Enable"))
            zwave_settings_all.ZwaveSettingsDevices.Add(dev)

            Dim json As String = New JavaScriptSerializer().Serialize(zwave_settings_all)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns the UI name for a root device from its three identifiers. For example, (&amp;H21F,
    ''' &amp;H83, &amp;H3) matches the motion detector entry and returns "Dome Motion Detector".
    ''' Both (600, &amp;H82, &amp;H3) and (&amp;H21F, &amp;H82, &amp;H3) return "Dome Door Sensor".
    ''' </summary>
    Public Function GetDefaultRootNameForUI(man_id As Integer, man_prod_id As Integer, man_prod_type As Integer) As String
        Try
            'very special case, dome water valve
            If (man_id = &H21F) And (man_prod_id = &H2) And (man_prod_type = &H3) Then
                ' This check runs before the table scan, so this id combination always gets this
                ' name, even if a table entry with the same ids were added.
                Return "Dome Water Valve"
            End If
            ' The null checks on the table, its list and each entry let the function fall through
            ' to an empty string instead of throwing.
            If Not zwave_settings_all Is Nothing Then
                If Not zwave_settings_all.ZwaveSettingsDevices Is Nothing Then
                    For Each zsettings As ZwaveSettingsDevice In zwave_settings_all.ZwaveSettingsDevices
                        If Not zsettings Is Nothing Then
                            If (zsettings.manufacturer_id = man_id) And (zsettings.product_id = man_prod_id) And (zsettings.product_type = man_prod_type) Then
                                Return zsettings.default_device_name_for_ui
                            End If
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            ' Any exception is only written to the console, and the function then falls through to
            ' the empty-string return below.
            Console.WriteLine("Error in GetDefaultNameForUI: " & ex.Message)
        End Try
        ' An empty string means no special case and no table entry matched, or the lookup failed.
        ' Callers must treat it as "no default name".
        Return ""
    End Function

    ''' <summary>
    ''' Finds the default child name by matching the three device ids first, then comparing each
    ''' stored key with the numeric value of classname. For example, (&amp;H21F, &amp;H83, &amp;H3)
    ''' with a classname whose value is 113 returns "Motion Notification".
    ''' </summary>
    Public Function GetDefaultChildNameForUI(man_id As Integer, man_prod_id As Integer, man_prod_type As Integer, classname As Zensys.ZWave.CommandClasses.Types) As String
        Try
            If Not zwave_settings_all Is Nothing Then
                If Not zwave_settings_all.ZwaveSettingsDevices Is Nothing Then
                    For Each zsettings As ZwaveSettingsDevice In zwave_settings_all.ZwaveSettingsDevices
                        If Not zsettings Is Nothing Then
                            If (zsettings.manufacturer_id = man_id) And (zsettings.product_id = man_prod_id) And (zsettings.product_type = man_prod_type) Then
                                ' If a matching entry has no key equal to classname, the outer
                                ' loop keeps going and can still match a later entry with the same
                                ' ids. Only after every entry is checked does the function reach
                                ' the empty-string return.
                                For Each i As KeyValuePair(Of Integer, String) In zsettings.default_child_names
                                    If i.Key = classname Then
                                        Return i.Value
                                    End If
                                Next
                            End If
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            Console.WriteLine("Error in GetDefaultChildNameForUI: " & ex.Message)
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Returns the jQuery button markup, or an empty string when ID is Nothing. Because label is
    ''' ByRef, a Nothing label is written back to the caller's variable as an empty string.
    ''' </summary>
    Private Function FormButton(ByRef ID As String, ByRef label As String, PageName As String, Optional SubmitForm As Boolean = True) As String
        If ID Is Nothing Then Return ""

        If label Is Nothing Then
            label = ""
        End If

        Dim jbut As New clsJQuery.jqButton(ID, label, PageName, SubmitForm)

        Return jbut.Build

    End Function

    ''' <summary>
    ''' Shortcut function to make a text box.
    ''' </summary>
    ''' <param name="Label">Label for the Text Box</param>
    ''' <param name="ID">ID No\Name for the Text Box.</param>
    ''' <param name="DefaultValue">Default/Placeholder Text.</param>
    Private Function FormTextBox(Label As String, ByVal ID As String, DefaultValue As String, Size As Short, PageName As String, Optional SubmitForm As Boolean = False) As String

        ' Collects the built text box markup so the label can be prepended afterwards.
        Dim RetStr As String

        If Label Is Nothing Then
            Label = ""
        End If

        ' The Nothing check must come before ID.Trim below, otherwise a missing ID would throw
        ' instead of yielding an empty string.
        If ID Is Nothing Then Return ""

        If String.IsNullOrEmpty(ID.Trim) Then Return ""

        If DefaultValue Is Nothing Then
            DefaultValue = ""
        End If

        ' Any size of zero or less falls back to 4. For example, a caller passing 0 gets a text
        ' box built with size 4.
        If Size < 1 Then Size = 4

        Dim jText As New clsJQuery.jqTextBox(ID, "text", DefaultValue, PageName, CInt(Size), SubmitForm)

        RetStr = jText.Build

        ' The label is joined directly to the markup with no separator, so callers that want
        ' spacing must include it in the label. A blank or whitespace-only label yields the bare
        ' text box.
        If String.IsNullOrEmpty(Label.Trim) Then
            Return RetStr
        Else
            Return Label & RetStr
        End If

    End Function


    ''' <summary>
    ''' Holds the dvRef of the battery device the user last confirmed as awake, or 0 when none is
    ''' confirmed. ZWave_Settings compares it to the current device's dvRef.
    ''' </summary>
    Private mBattery_OK As Integer
    ''' <summary>
    ''' Starts at Date.MinValue, so the first ZWave_Settings call always finds the confirmation
    ''' older than ten seconds and resets it to 0.
    ''' </summary>
    Private Battery_Time As Date = Date.MinValue

    Public Property Battery_OK As Integer
        Get

            Return mBattery_OK
        End Get
        Set(value As Integer)
            ' Only a positive value restarts the ten-second window. Setting 0, as ZWave_Settings
            ' does on expiry, leaves the timestamp alone.
            If value > 0 Then
                Battery_Time = Date.Now
            End If

            mBattery_OK = value
        End Set
    End Property

    Private HIDPre As String = ""
    ''' <summary>
    ''' Both location labels are refreshed from the Settings section of the INI on every
    ''' ZWave_Settings call. Each is trimmed and falls back to "Room" or "Floor".
    ''' </summary>
    Private gLocLabel As String = ""
    Private gLocLabel2 As String = ""
    Private gLastConfigError As String = ""
    Private gLastConfigMessage As String = ""


    ''' <summary>
    ''' Builds the settings page body for one Z-Wave device. It returns a plain message instead of
    ''' markup when the network or the device is Nothing.
    ''' </summary>
    Friend Function ZWave_Settings(ByRef zNet As clsZWNetwork_V3dot0, ByRef zd As clsZWaveDevice, PageName As String) As String
        Dim stb As New Text.StringBuilder

        If zNet Is Nothing Then Return "Z-Wave Network is NOTHING"

        If zd Is Nothing Then
            Return "No Z-Wave device provided."
        End If


        gLocLabel = hs.GetINISetting("Settings", "gLocLabel", "Room", "").Trim
        gLocLabel2 = hs.GetINISetting("Settings", "gLocLabel2", "Floor", "").Trim

        ' Expires the wake-up confirmation. Suppose Battery_OK was set to 57 at time t. A page
        ' built at t+5 for dvRef 57 shows the settings, but one built at t+11 resets Battery_OK to
        ' 0 and shows the Ready prompt again.
        If Date.Now.Subtract(Battery_Time).TotalSeconds > 10 Then
            Battery_OK = 0
        End If
        ' Emits the device reference as the hidden field dvPre, ahead of whichever branch follows.
        stb.Append(AddHidden("dvPre", zd.dvRef.ToString))

        ' Always-listening nodes can answer configuration requests at any time, so they skip the
        ' wake-up confirmation.
        If zNet.gZWave.IsListener(zd.Node_ID) Then
            stb.Append(ZWave_Settings_MAIN(zd, zNet, False, PageName))
        ElseIf Battery_OK = zd.dvRef Then
            stb.Append(ZWave_Settings_MAIN(zd, zNet, False, PageName))
        Else
            ' The Ready button's id embeds the device reference as battery_ok_ followed by dvRef.
            ' It is built with submit set to True, unlike the FormTextBox default.
            Dim ok As New clsJQuery.jqButton("battery_ok_" & zd.dvRef.ToString, "Ready", PageName, True)
            stb.Append(DeviceName(zd) & " is not an always-listening node.<br>Please make sure the node is awake so that the current settings can be retrieved.<br>Click 'Ready' when you are ready to proceed.<br>If the node is not awake, you may still set a parameter, it will queued and sent when the device wakes up.<br>")
            stb.Append(ok.Build)
        End If

        Return stb.ToString

    End Function

#End Region

    Private iTR As Byte
    Private gLastGenericNode As Byte
    Private gLastGenericParmNumber As Short
    Private gLastGenericParmSize As Byte

    Private user_code_current As Byte

End Class

''' <summary>
''' Plain data holders for device settings: a settings object lists devices, each matched by
''' manufacturer, product and product type numbers, and each device lists setting items that
''' describe one numbered parameter and the control that shows it.
''' </summary>
Public Class ZwaveSettings
	Public ZwaveSettingsDevices As IList(Of ZwaveSettingsDevice) = New List(Of ZwaveSettingsDevice)()
End Class

Public Class ZwaveSettingsDevice
	Public Title As String = ""
	Public manufacturer_id As Integer
	Public product_id As Integer
	Public product_type As Integer
	Public default_device_name_for_ui As String = ""
	Public default_child_names As New List(Of KeyValuePair(Of Integer, String))

	Public ZwaveSettingItems As IList(Of ZwaveSettingItem) = New List(Of ZwaveSettingItem)()
End Class

Public Class ZwaveSettingItem
	Public description As String
	Public control_type As control_type_value
	Public control_label As String = ""
	Public textbox_size As Integer = 6
	Public parameter_number As Integer

	''' <summary>
	''' The constructor always overwrites this default of 1.
	''' </summary>
	Public number_of_bytes As Integer = 1
	Public droplist_range_type As droplist_range_options
	Public options As New List(Of KeyValuePair(Of Integer, String))

	Public range_start As Integer
	Public range_end As Integer

	''' <summary>
	''' Sets only these five fields; the drop-list range type, options and range bounds keep their
	''' defaults until set directly.
	''' </summary>
	Public Sub New(_description As String, _control_type As control_type_value, _control_label As String, _parameter_number As Integer, _number_of_bytes As Integer)
		description = _description
		control_type = _control_type
		control_label = _control_label
		parameter_number = _parameter_number
		number_of_bytes = _number_of_bytes
	End Sub
End Class

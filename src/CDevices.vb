''' <summary>
''' Serializable record classes with only public fields describe thermostats, timed events, scenes,
''' the devices placed in scenes and the devices themselves. They share Scene_UI_Index and
''' Device_UI_Index integer fields, which are the only link between them; none holds a reference to
''' another object.
''' </summary>
<Serializable()>
Class CThermInfo
    Public TableIndex As Byte
    Public DeviceIndex As Byte
    Public Flags As Byte
    Public ThermModeSupport As Integer
    Public SetpointModeSupport As Integer
    Public FanModeSupport As Integer
End Class

<Serializable()>
Class CEventInfo
    Public Event_UI_Index As Integer
    Public Scene_UI_Index As Integer
    ''' <summary>
    ''' The event time is split across this field and Event_Time_LSB; nothing here combines the two.
    ''' </summary>
    Public Event_Time_MSB As Integer
    Public Event_Time_LSB As Integer
    Public Day As Integer
    Public Type As Integer
    Public Active As Integer
    ''' <summary>
    ''' Name is a fixed 16-byte array (bounds 0 to 15), not a String; CSceneInfo and CDeviceInfo use
    ''' the same size.
    ''' </summary>
    Public Name(15) As Byte
End Class

<Serializable()>
Class CSceneDevice
    Public Scene_UI_Index As Integer
    Public Device_UI_Index As Integer
    Public Device_Value As Integer
    Public Therm_Fan_Mode As Byte
    Public Therm_Mode As Byte
    Public Therm_Size As Byte
    Public Therm_Scale As ZW_ConstantsEnums.ZW_Therm_Scale
    Public Therm_Precision As Byte
    Public Therm_Setpoint As Integer

End Class

<Serializable()>
Class CSceneInfo
    Public Scene_UI_Index As Integer
    Public Scene_ID As Integer
    Public Scene_Flags As Integer
    Public Name(15) As Byte
End Class

<Serializable()>
Class CDeviceInfo
    Public Device_UI_Index As Integer
    Public Node_ID As Integer
    Public Name(15) As Byte
    Public Basic_Type As Integer
    Public Generic_Type As Integer
    Public Specific_Type As Integer
    Public Control_Command_Class As Integer
    Public Flags_MSB As Integer
    Public Flags_LSB As Integer
    Public Away_Time_On_Interval_1 As Integer
    Public Away_Time_On_Interval_2 As Integer
    Public Away_Time_On_Interval_3 As Integer
    Public Away_Time_On_Interval_4 As Integer
    Public Location_Index As Integer
End Class

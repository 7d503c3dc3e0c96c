' Two serializable classes with only public fields hold a thermostat's supported modes, fan modes
' and setpoints, and the thermostat settings stored for a scene.
Imports ZWaveLibrary

<Serializable()>
Class Cooper_Therm_Obj
    Public FanModes() As Byte
    Public devFanMode As Integer
    Public SetPoints() As ZW_ConstantsEnums.CTO_SPInfo
    Public Modes() As Byte
    Public devMode As Integer
    ''' <summary>
    ''' Upper bound 3 gives a four-byte array, indices 0 to 3.
    ''' </summary>
    Public HomeIDRaw(3) As Byte
    Public ZWNodeID As Byte


End Class

<Serializable()>
Class Cooper_Therm_Scene
    Public DeviceUIIndex As Integer
    Public dvRef As Integer
    Public SceneID As Integer
    Public SceneUIIndex As Integer
    Public ThermFanMode As ZW_ConstantsEnums.ZW_Therm_Fan_Modes
    Public ThermMode As ZW_ConstantsEnums.ZW_Therm_Modes
    Public ThermScale As Boolean
    Public ThermSetpoint As Double
    Public ZWNodeID As Byte
End Class

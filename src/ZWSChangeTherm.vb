''' <summary>
''' Serializable thermostat change request: mode, fan mode, setpoint and scale for one device.
''' </summary>
<Serializable()> Friend Class ZWSChangeTherm
    Public dvRef As Integer
    Public Mode As Integer
    Public FanMode As Integer
    Public SetPoint As Double
    Public Scale As Boolean
End Class

''' <summary>
''' Serializable data for one scene member: node, device reference, level, delay, thermostat scene
''' and capability flag.
''' </summary>
<System.Serializable()>
Friend Class clsZWSceneData
    Public NodeID As Byte
    Public dvRef As Integer
    Public Level As Short
    Friend ThermScene As Cooper_Therm_Scene
    Public NonSceneCapable As Boolean = False
    Public Delay As Short
End Class

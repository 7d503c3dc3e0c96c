''' <summary>
''' Serializable record pairing an event trigger's references with a Z-Wave home ID and scene
''' number.
''' </summary>
<System.Serializable()>
Class EvTrig_ZWAVE
    Public evRef As Integer
    Public TriggerUID As Integer
    Public Unique As String = ""
    Public HomeID As String = ""
    Public SceneID As Byte = 0
End Class

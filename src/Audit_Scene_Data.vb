''' <summary>
''' Serializable record pairing a scene ID with its text description, which defaults to empty.
''' </summary>
<Serializable()> Friend Class Audit_Scene_Data
    Public SceneID As Integer
    Public Description As String = ""
End Class

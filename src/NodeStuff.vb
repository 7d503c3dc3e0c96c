''' <summary>
''' Plain holder pairing a node name with a node number, both kept as strings.
''' </summary>
Class NodeStuff
    Inherits Object
    Public NName As String = ""
    Public NNum As String = ""
End Class

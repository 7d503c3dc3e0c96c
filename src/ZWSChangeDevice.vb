''' <summary>
''' Serializable record pairing a device reference with a requested level.
''' </summary>
<Serializable()> Friend Class ZWSChangeDevice
    Public dvRef As Integer
    Public level As Integer
End Class

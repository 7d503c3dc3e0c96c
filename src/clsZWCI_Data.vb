''' <summary>
''' Serializable pairing of a parent device with its child devices, both initially Nothing.
''' </summary>
<Serializable()> Friend Class clsZWCI_Data
    Public dvParent As clsZWaveDevice = Nothing
    Public Kids As clsZWaveDevice() = Nothing
End Class

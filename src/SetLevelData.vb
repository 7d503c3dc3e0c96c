' Serializable record of a level-set frame for a device; Instance defaults to -1.
Imports Zensys.ZWave.CommandClasses

<Serializable()> Friend Class SetLevelData
    Public ccType As Types
    Public zd As clsZWaveDevice
    Public Frame() As Byte
    Public Instance As Integer = -1
End Class

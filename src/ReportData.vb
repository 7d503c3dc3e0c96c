' Serializable record of one received report frame and its receive flags.
Imports HomeSeerAPI

<Serializable()> Friend Class ReportData
    Public ReportBuffer() As Byte
    Public ReportTime As DateTime = Date.MinValue
    Public ReportNode As Byte
    Public ReportFunction As Byte
    Public InterfaceNode As Byte
    Public ReceiveFlags As ReceiveFlags = Nothing

    ''' <summary>
    ''' Arrival time is taken at construction; the flags object passed in is stored itself.
    ''' </summary>
    Public Sub New(ByRef RF As ReceiveFlags)
        ReportTime = Date.Now
        ReceiveFlags = RF
    End Sub
End Class

Imports HomeSeerAPI
Imports Zensys.ZWave

''' <summary>
''' Receive options packed as bits in one Integer. The Set methods only OR bits in; only SetNone or
''' SetAllFlags clear them.
''' </summary>
<Serializable()> Friend Class ReceiveFlags
    Private mvar As Integer
    Public WriteOnly Property SetAllFlags As Integer
        Set(value As Integer)
            mvar = value
        End Set
    End Property
    ''' <summary>
    ''' ORs the enum value in, so flags already set stay set.
    ''' </summary>
    Public WriteOnly Property SetFlag As eReceiveFlags
        Set(value As eReceiveFlags)
            mvar = mvar Or value
        End Set
    End Property
    Public Sub SetNone()
        mvar = 0
    End Sub
    ''' <summary>
    ''' Bits are CRC16 1, MultiChannel 2, MultiCommand 4, Security 8 and Transport 16. For example,
    ''' CRC16 plus Security gives 9.
    ''' </summary>
    Public Sub SetCRC16()
        mvar = mvar Or 1
    End Sub
    Public Sub SetMultiChannel()
        mvar = mvar Or 2
    End Sub
    Public Sub SetMultiCommand()
        mvar = mvar Or 4
    End Sub
    Public Sub SetSecurity()
        mvar = mvar Or 8
    End Sub
    Public Sub SetTransport()
        mvar = mvar Or 16
    End Sub
    ''' <summary>
    ''' Tests the whole value, so bits set through SetAllFlags outside the five named ones also
    ''' count.
    ''' </summary>
    Public Function IsANY() As Boolean
        Return mvar > 0
    End Function
    Public Function IsCRC16() As Boolean
        Return ((mvar And 1) <> 0)
    'return true if bit 1 is set
    End Function
    Public Function IsMultiChannel() As Boolean
        Return ((mvar And 2) <> 0)
    'return true if bit 2 is set
    End Function
    Public Function IsMultiCommand() As Boolean
        Return ((mvar And 4) <> 0)
    'return true if bit 3 is set
    End Function
    Public Function IsSecurity() As Boolean
        Return ((mvar And 8) <> 0)
    'return true if bit 4 is set
    End Function
    Public Function IsTransport() As Boolean
        Return ((mvar And 16) <> 0)
    'return true if bit 5 is set
    End Function

    Public Sub New()

    End Sub
End Class

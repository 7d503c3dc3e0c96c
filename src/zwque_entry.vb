' Serializable queue entry describing one Z-Wave command: what to send and to which node, transmit
' and security options, and fields for the response and completion state.
Imports HomeSeerAPI

<Serializable()> Friend Class zwque_entry
    Public command_type As ZW_ConstantsEnums.command_type_values
    Friend zd As clsZWaveDevice = Nothing
    Public CAPIControl As List(Of CAPI.CAPIControl)
    Public Level As Double
    Public response_bytes As Byte()
    Public response_byte As Byte
    Public response_string As String
    Public response_boolean As Boolean
    Public returned_level As Double
    Public Priority As Boolean = False
    ''' <summary>
    ''' Starts at -1; ExecuteAfter and CommandStarted start at Date.MinValue and Secure at
    ''' Undefined.
    ''' </summary>
    Public Channel As Integer = -1
    Public Result As Boolean
    Public completed As Boolean
    Public NodeID As Byte
    Public NodesMulti() As Byte
    Public ExecuteAfter As Date = Date.MinValue
    'data to tranmit, send
    Public dest_nodeid As Integer
    Public data_bytes As Byte()
    Public data_string As String
    Public data_length As Integer
    'data received
    Public Func_ID As Integer = 0
    Public MoreMatch As Byte() = Nothing
    Public wait As Boolean
    ''' <summary>
    ''' Route filters default to removing non-repeating nodes and bad routes while keeping 9600
    ''' nodes.
    ''' </summary>
    Public RemoveNonRepeatingNodes As Boolean = True
    Public RemoveBadRoutes As Boolean = True
    Public Remove9600Nodes As Boolean = False
    Public TransmitOptions As ZW_ControllerConst.transmit_options_values
    Public Secure As ZW_ConstantsEnums.ZWSecureTrans = ZW_ConstantsEnums.ZWSecureTrans.Undefined
    Public CommandStarted As Date = Date.MinValue
End Class

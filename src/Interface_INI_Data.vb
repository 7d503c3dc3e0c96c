' Holds the saved settings and runtime state of one Z-Wave interface: its four-byte home ID, node,
' interface model, serial port or network settings, and a display name. The checks build on one
' another: ValidIFace confirms the interface object carries defined type and model values other
' than a_NONE, and COMValid first requires ValidIFace, then decides by model whether a serial port
' must also match one present on this computer. The string properties turn Nothing into an empty
' string, so callers can trim and compare without null checks.
Imports HomeSeerAPI
Imports Zensys.ZWave

<Serializable()> Friend Class Interface_INI_Data

    Friend HomeIDRaw(3) As Byte
    Private mvarFriendlyName As String = ""
    Public Property FriendlyName As String
        Get
            Return mvarFriendlyName
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = ""
            mvarFriendlyName = value
        End Set
    End Property
    ''' <summary>
    ''' Default indexed property that pads the name with non-breaking spaces up to Length
    ''' characters; e.g. name "Main" with Length 10 appends 6 spaces, while a name longer than
    ''' Length gets none and is not cut short.
    ''' </summary>
    Default Public ReadOnly Property FriendlyNameHTMLPad(ByVal Length As Integer) As String
        Get
            Dim adjLen As Integer = Length - mvarFriendlyName.Length
            If adjLen < 1 Then adjLen = 0
            Return mvarFriendlyName & Web_UI_Util.AddNBSP(adjLen)
        End Get
    End Property
    Friend InitAction As ZW_ConstantsEnums.InitActionMode
    Friend Node As Byte = 0
    ''' <summary>
    ''' Starts with model a_NONE, so ValidIFace and COMValid return False until a real model is
    ''' assigned.
    ''' </summary>
    Friend IFace As New clsZW_IFace(ZW_ConstantsEnums.ZwaveInterfaceModel.a_NONE)
    Private mvarCOMPort As String = "" 'local copy
    Friend Property COMPort() As String
        Get
            If mvarCOMPort Is Nothing Then mvarCOMPort = ""
            Return mvarCOMPort
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then
                mvarCOMPort = ""
            Else
                mvarCOMPort = value
            End If
        End Set
    End Property
    Friend ZNETName As String = "Auto"
    Friend IPAddress As String = "192.168.0.72"
    Friend Disabled As Boolean = False
    Friend Port As Integer = 23
    Public Unique As String = "" 'use this as a key unique to the node and homeid
    Friend Function ValidHomeID() As Boolean
        If HomeIDRaw Is Nothing Then Return False
        If HomeIDRaw(0) = 0 And HomeIDRaw(1) = 0 And HomeIDRaw(2) = 0 And HomeIDRaw(3) = 0 Then Return False
        Return True
    End Function
    Friend NeedToRefreshView As Boolean = False
    Friend LastSliderState As ControllersWebPage.SliderState
    Friend IsMain As Boolean = False
    Friend Function ValidIFace() As Boolean
        If IFace Is Nothing Then Return False
        If Not [Enum].IsDefined(GetType(ZW_ConstantsEnums.ZwaveInterfaceType), IFace.ZType) Then Return False
        If Not [Enum].IsDefined(GetType(ZW_ConstantsEnums.ZwaveInterfaceModel), IFace.ZModel) Then Return False
        If IFace.ZModel = ZW_ConstantsEnums.ZwaveInterfaceModel.a_NONE Then Return False
        Return True
    End Function
    Friend Function COMValid() As Boolean
        If Not ValidIFace() Then Return False
        Select Case IFace.ZModel
            ' Ethernet and the USB models in the next case pass with no port check; the three
            ' models after them, and any model not listed, fall through to the serial port test
            ' below.
            Case ZW_ConstantsEnums.ZwaveInterfaceModel.d_ETHERNET
                Return True
            Case ZW_ConstantsEnums.ZwaveInterfaceModel.HOMESEER_SMARTSTICK,
                ZW_ConstantsEnums.ZwaveInterfaceModel.COOPER_ASPIRE_USB,
                ZW_ConstantsEnums.ZwaveInterfaceModel.INTERMATIC_CA8700,
                ZW_ConstantsEnums.ZwaveInterfaceModel.INTERMATIC_HA22,
                ZW_ConstantsEnums.ZwaveInterfaceModel.WAYNE_DALTON_USB
                Return True
            Case ZW_ConstantsEnums.ZwaveInterfaceModel.UZB1_Aeotec,
                ZW_ConstantsEnums.ZwaveInterfaceModel.HS_100,
                ZW_ConstantsEnums.ZwaveInterfaceModel.Z_STICK_Aeotec
                'these are models without a note attached to a port so we want to check
        End Select
        ' Port names are compared trimmed and case-insensitively, so " com3" matches "COM3"; null
        ' or blank names in the system list are skipped.
        If String.IsNullOrEmpty(COMPort.Trim) Then Return False
        For Each sPort As String In My.Computer.Ports.SerialPortNames
            If sPort Is Nothing Then Continue For
            If String.IsNullOrEmpty(sPort.Trim) Then Continue For
            If sPort.ToUpper.Trim = COMPort.ToUpper.Trim Then Return True
        Next
        Return False
    End Function

    Friend API As ZWaveAPI = Nothing

End Class

' Describes a Z-Wave interface by its model and derives from it a connection type and a display
' name. The constructor rejects any value not defined in the model enum, stores the model, and
' picks a type: four models map to USB HID, two to Ethernet, one to Cooper FTDI, and all others to
' serial. ZModelName converts the model to text through a Select Case. It falls back to
' "Unknown/None" for models it does not list and to "Error/Unknown" if the lookup throws.
Imports HomeSeerAPI
<System.Serializable()>
Class clsZW_IFace
    ''' <summary>
    ''' ZModel and ZType are public fields and are set together only in the constructor. Assigning
    ''' ZModel later does not recompute ZType.
    ''' </summary>
    Public ZModel As ZW_ConstantsEnums.ZwaveInterfaceModel
    Public ZType As ZW_ConstantsEnums.ZwaveInterfaceType
    Public ReadOnly Property ZModelName() As String
        Get
            Try
                Return ZWInterfaceModelName()
            Catch ex As Exception
                Return "Error/Unknown"
            End Try
        End Get
    End Property
    Private Function ZWInterfaceModelName() As String
        Select Case ZModel
            Case ZW_ConstantsEnums.ZwaveInterfaceModel.INTERNAL : Return "Internal"
            Case ZW_ConstantsEnums.ZwaveInterfaceModel.a_NONE : Return "None"
            Case ZW_ConstantsEnums.ZwaveInterfaceModel.b_ZTROLLER_SERIAL : Return "HomeSeer Z-Troller"
            Case ZW_ConstantsEnums.ZwaveInterfaceModel.c_COMPORT : Return "Generic Serial Controller"
            Case ZW_ConstantsEnums.ZwaveInterfaceModel.d_ETHERNET : Return "Ethernet Interface"
            Case ZW_ConstantsEnums.ZwaveInterfaceModel.ZNET : Return "HomeSeer Z-NET Ethernet"
            Case ZW_ConstantsEnums.ZwaveInterfaceModel.HS_UZB : Return "HomeSeer SmartStick +"
            Case ZW_ConstantsEnums.ZwaveInterfaceModel.ZWAVE_ME_UZB : Return "Z-Wave.me UZB"
            Case ZW_ConstantsEnums.ZwaveInterfaceModel.WAYNE_DALTON_USB : Return "Wayne-Dalton WDUSB-10"
            Case ZW_ConstantsEnums.ZwaveInterfaceModel.HOMEPRO_ZCU201 : Return "ACT HomePro ZC Series"
            Case ZW_ConstantsEnums.ZwaveInterfaceModel.AEON_LABS : Return "Aeon Labs Aeotec Z-Stick"
            Case ZW_ConstantsEnums.ZwaveInterfaceModel.INTERMATIC_HA22 : Return "Intermatic HA22"
            Case ZW_ConstantsEnums.ZwaveInterfaceModel.COOPER_ASPIRE_RF232 : Return "Cooper Aspire USB"
            Case ZW_ConstantsEnums.ZwaveInterfaceModel.ControlThink : Return "ControlThink ThinkStick"
            Case ZW_ConstantsEnums.ZwaveInterfaceModel.INTERMATIC_CA8700 : Return "Intermatic CA8700"
            Case ZW_ConstantsEnums.ZwaveInterfaceModel.HOMESEER_SMARTSTICK : Return "HomeSeer SmartStick Legacy"
            Case ZW_ConstantsEnums.ZwaveInterfaceModel.COOPER_ASPIRE_USB : Return "Cooper Aspire RF-USB"
            Case ZW_ConstantsEnums.ZwaveInterfaceModel.SIGMA_UZB : Return "Sigma Designs UZB"
        End Select
        ' Reached for any defined model that has no case above, such as a value assigned to ZModel
        ' after construction.
        Return "Unknown/None"
    End Function
    Public Sub New(ByVal Model As ZW_ConstantsEnums.ZwaveInterfaceModel)
        ' An integer cast to the enum that matches no member, for example, throws here, before any
        ' field is set.
        If Not System.Enum.IsDefined(GetType(ZW_ConstantsEnums.ZwaveInterfaceModel), Model) Then
            Throw New System.Exception("You must provide a valid model when initializing this class.")
        End If
        ZModel = Model
        Select Case Model
            Case ZW_ConstantsEnums.ZwaveInterfaceModel.WAYNE_DALTON_USB, ZW_ConstantsEnums.ZwaveInterfaceModel.HOMESEER_SMARTSTICK, ZW_ConstantsEnums.ZwaveInterfaceModel.INTERMATIC_HA22, ZW_ConstantsEnums.ZwaveInterfaceModel.INTERMATIC_CA8700
                ZType = ZW_ConstantsEnums.ZwaveInterfaceType.USB_HID
            Case ZW_ConstantsEnums.ZwaveInterfaceModel.ZNET, ZW_ConstantsEnums.ZwaveInterfaceModel.d_ETHERNET
                ZType = ZW_ConstantsEnums.ZwaveInterfaceType.ETHERNET
            Case ZW_ConstantsEnums.ZwaveInterfaceModel.COOPER_ASPIRE_USB
                ZType = ZW_ConstantsEnums.ZwaveInterfaceType.USB_FTDI_Cooper
            ' This branch covers every model not named above, including HS_UZB, AEON_LABS,
            ' SIGMA_UZB and COOPER_ASPIRE_RF232.
            Case Else
                ZType = ZW_ConstantsEnums.ZwaveInterfaceType.SERIAL 'Also zTroller and ZTrim since it uses the zTroller's COMPort.
        End Select
    End Sub
End Class

' Stand-in for the USB HID driver of the Z-Wave USB stick (USBHID.HIDAccess). No HID device access
' is available here, so it finds no device: Connect throws, as a real driver does when no stick is present.
Namespace USBHID

    Public Class HIDAccess

        ''' <summary>Receive buffer of the last ReadData: two report header bytes, then the data bytes.</summary>
        Public RcvBuffer(63) As Byte

        ''' <summary>Opens the Z-Wave USB HID stick; throws because no such device can be found.</summary>
        Public Sub Connect()
            Throw New System.IO.IOException("No USB HID Z-Wave interface found")
        End Sub

        Public Sub Disconnect()
        End Sub

        ''' <summary>Reads one report into RcvBuffer and returns the number of data bytes; never connected here.</summary>
        Public Function ReadData() As Integer
            Throw New System.IO.IOException("USB HID interface not connected")
        End Function

        ''' <summary>Writes count bytes of data to the stick.</summary>
        Public Sub WriteData(ByVal data As Byte(), ByVal count As Integer)
            Throw New System.IO.IOException("USB HID interface not connected")
        End Sub

    End Class

End Namespace

''' <summary>
''' AES with a key given as text. Decrypts a registration code (see clsRegister.DoRegisterManual).
''' </summary>
Friend Class AES
    Private ReadOnly key As Byte()

    Public Sub New(ByVal key As String)
        Me.key = System.Text.Encoding.UTF8.GetBytes(key)
    End Sub

    Public Function Decrypt(ByVal data As Byte()) As String
        Using a As System.Security.Cryptography.Aes = System.Security.Cryptography.Aes.Create()
            a.Key = key
            a.Mode = System.Security.Cryptography.CipherMode.ECB
            Return System.Text.Encoding.UTF8.GetString(a.CreateDecryptor().TransformFinalBlock(data, 0, data.Length))
        End Using
    End Function
End Class

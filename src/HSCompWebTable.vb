Option Strict On

Imports System
Imports System.Text
Imports System.Security.Cryptography
Imports System.IO
Imports System.Web

Friend Class HSCompWebTable

    Private Shared _UI_Sync_Table As String
    Private Shared _UI_Sync_Row As String
    Private Shared _UI_Sync_Column As String
    Private Shared _Initialized As Boolean = False
    Public Sub New()
        Dim sODIN() As String = Util._UI_Sync_Array(35319249)
        If UBound(sODIN) <> 2 Then Exit Sub
        _UI_Sync_Table = sODIN(0)
        _UI_Sync_Row = sODIN(1)
        _UI_Sync_Column = sODIN(2)
        _Initialized = True
    End Sub

    Friend Shared Function Encrypt_Real(ByVal plainText As String) As String
        If Not _Initialized Then Return ""
        If plainText Is Nothing Then Return ""
        If plainText.Trim = "" Then Return ""

        Return Encrypt_RealX(plainText, _UI_Sync_Table, _UI_Sync_Row, "SHA1", 2, _UI_Sync_Column, 256)
    End Function

    Public Shared Function Encrypt(ByVal plainText As String, ByVal passPhrase As String, ByVal sa As String, ByVal ir As String) As String
        If Not _Initialized Then Console.WriteLine("Warning: Attempt to Encrypt failed, not initialized") : Return ""

        If plainText Is Nothing Then Return ""
        If plainText.Trim = "" Then Return ""

        If passPhrase Is Nothing Then Return ""
        If passPhrase.Trim = "" Then Return ""

        Dim saX As String = sa
        Dim irX As String = ir
        If saX Is Nothing Then saX = ""
        If irX Is Nothing Then irX = ""

        If saX.Trim = "" Then saX = _UI_Sync_Row
        If irX.Trim = "" Then irX = _UI_Sync_Column

        Return Encrypt_RealX(plainText, passPhrase, saX, "SHA1", 2, irX, 256)

    End Function

    Private Shared Function Encrypt_RealX(ByVal plainText As String, ByVal passPhrase As String, ByVal saltValue As String, ByVal hashAlgorithm As String, ByVal passwordIterations As Integer, ByVal initVector As String, ByVal keySize As Integer) As String

        Try
            'Do it the .NET way, RIJ
            Dim initVectorBytes As Byte()

            If initVector.Length <> 16 Then
                If initVector.Length < 16 Then
                    initVector = initVector.PadRight(16, "@"c)
                End If
                If initVector.Length > 16 Then
                    initVector = initVector.Substring(0, 16)
                End If
            End If

            initVectorBytes = System.Text.Encoding.ASCII.GetBytes(initVector)

            Dim saltValueBytes As Byte() = System.Text.Encoding.ASCII.GetBytes(saltValue)

            Dim plainTextBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(plainText)

            Dim password As New PasswordDeriveBytes(passPhrase, _
            saltValueBytes, _
            hashAlgorithm, _
            passwordIterations)
            Dim keyBytes As Byte() = password.GetBytes(CInt(keySize / 8))

            Dim symmetricKey As New RijndaelManaged()
            symmetricKey.Mode = CipherMode.CBC

            Dim encryptor As ICryptoTransform = symmetricKey.CreateEncryptor( _
            keyBytes, _
            initVectorBytes)


            Dim memoryStream As New MemoryStream()
            Dim cryptoStream As New CryptoStream(memoryStream, _
            encryptor, _
            CryptoStreamMode.Write)
            cryptoStream.Write(plainTextBytes, 0, plainTextBytes.Length)
            cryptoStream.FlushFinalBlock()

            ' Convert our ciphertext into a byte array.
            Dim cipherTextBytes As Byte() = memoryStream.ToArray()


            ' Close both streams.
            memoryStream.Close()
            cryptoStream.Close()

            ' Convert encrypted data into a base64-encoded string.
            Dim cipherText As String = Convert.ToBase64String(cipherTextBytes)

            ' Return encrypted string.
            Return "HSENC2" & cipherText
        Catch ex As Exception
            Console.WriteLine("Error: In Encrypt_RealX:" & ex.Message)
            Return ""
        End Try

    End Function

    Friend Shared Function Decrypt_Real(ByVal cipherText As String) As String
        If Not _Initialized Then Return ""
        If cipherText Is Nothing Then Return ""
        If cipherText.Trim = "" Then Return ""

        Return Decrypt_RealX(cipherText, _UI_Sync_Table, _UI_Sync_Row, "SHA1", 2, _UI_Sync_Column, 256)
    End Function

    Public Shared Function Decrypt(ByVal cipherText As String, ByVal passPhrase As String, ByVal sa As String, ByVal ir As String) As String
        If Not _Initialized Then Return ""
        If cipherText Is Nothing Then Return ""
        If cipherText.Trim = "" Then Return ""

        If passPhrase Is Nothing Then Return ""
        If passPhrase.Trim = "" Then Return ""

        Dim saX As String = sa
        Dim irX As String = ir
        If saX Is Nothing Then saX = ""
        If irX Is Nothing Then irX = ""

        If saX.Trim = "" Then saX = _UI_Sync_Row
        If irX.Trim = "" Then irX = _UI_Sync_Column

        Return Decrypt_RealX(cipherText, passPhrase, saX, "SHA1", 2, irX, 256)
    End Function

    Private Shared Function Decrypt_RealX(ByVal cipherText As String, ByVal passPhrase As String, ByVal saltValue As String, ByVal hashAlgorithm As String, ByVal passwordIterations As Integer, ByVal initVector As String, ByVal keySize As Integer) As String

        Try
            If cipherText.ToUpper.StartsWith("HSENC2") Then cipherText = cipherText.Substring(6)
            ' Convert strings defining encryption key characteristics into byte arrays.
            Dim initVectorBytes As Byte()

            If initVector.Length <> 16 Then
                If initVector.Length < 16 Then
                    initVector = initVector.PadRight(16, "@"c)
                End If
                If initVector.Length > 16 Then
                    initVector = initVector.Substring(0, 16)
                End If
            End If

            initVectorBytes = System.Text.Encoding.ASCII.GetBytes(initVector)

            Dim saltValueBytes As Byte() = System.Text.Encoding.ASCII.GetBytes(saltValue)

            ' Convert our ciphertext into a byte array.
            Dim cipherTextBytes As Byte() = System.Convert.FromBase64String(cipherText)

            ' First, we must create a password, from which the key will be 
            ' derived. This password will be generated from the specified 
            ' passphrase and salt value. The password will be created using
            ' the specified hash algorithm. Password creation can be done in
            ' several iterations.
            Dim password As New PasswordDeriveBytes(passPhrase, _
            saltValueBytes, _
            hashAlgorithm, _
            passwordIterations)

            ' Use the password to generate pseudo-random bytes for the encryption
            ' key. Specify the size of the key in bytes (instead of bits).
            Dim keyBytes As Byte() = password.GetBytes(CInt(keySize / 8))

            ' Create uninitialized Rijndael encryption object.
            Dim symmetricKey As New RijndaelManaged()

            ' It is reasonable to set encryption mode to Cipher Block Chaining
            ' (CBC). Use default options for other symmetric key parameters.
            symmetricKey.Mode = CipherMode.CBC

            ' Generate decryptor from the existing key bytes and initialization 
            ' vector. Key size will be defined based on the number of the key 
            ' bytes.
            Dim decryptor As ICryptoTransform = symmetricKey.CreateDecryptor( _
            keyBytes, _
            initVectorBytes)

            ' Define memory stream which will be used to hold encrypted data.
            Dim memoryStream As New MemoryStream(cipherTextBytes)

            ' Define cryptographic stream which will be used to read the decrypted data.
            Dim cryptoStream As New CryptoStream(memoryStream, _
            decryptor, _
            CryptoStreamMode.Read)

            ' Since at this point we don't know what the size of decrypted data
            ' will be, allocate the buffer long enough to hold ciphertext;
            ' plaintext is never longer than ciphertext.
            Dim plainTextBytes As Byte()
            ReDim plainTextBytes(cipherTextBytes.Length)


            ' Start decrypting.
            Dim decryptedByteCount As Integer = cryptoStream.Read( _
            plainTextBytes, _
            0, _
            plainTextBytes.Length)

            ' Close both streams.
            memoryStream.Close()
            cryptoStream.Close()

            ' Convert decrypted data into a string. 
            ' Let us assume that the original plaintext string was UTF8-encoded.
            Dim plainText As String = System.Text.Encoding.UTF8.GetString( _
            plainTextBytes, _
            0, _
            decryptedByteCount)

            ' Return decrypted string.
            Return plainText

        Catch
            Return ""
        End Try
    End Function

End Class

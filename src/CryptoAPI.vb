Imports System.Security.Cryptography

Module CryptoAPI

    Public Const JED2 As String = "ory 'bout a Man Named Jed"

    Private Declare Function CryptAcquireContext Lib "advapi32.dll" Alias "CryptAcquireContextA" (ByRef phProv As Integer, ByVal pszContainer As String, ByVal pszProvider As String, ByVal dwProvType As Integer, ByVal dwFlags As Integer) As Integer
    Private Const SERVICE_PROVIDER As String = "Microsoft Base Cryptographic Provider v1.0"
    Private Const KEY_CONTAINER As String = "Metallica"

    Private Declare Function CryptGetProvParam Lib "advapi32.dll" Alias "CryptGetProvParam" (ByVal hProv As Integer, ByVal dwParam As Integer, ByRef pbData As Byte, ByRef pdwDataLen As Integer, ByVal dwFlags As Integer) As Integer
    Private Const PP_NAME As Integer = 4
    Private Const PP_CONTAINER As Integer = 6

    Private Const PROV_RSA_FULL As Integer = 1
    Private Const CRYPT_NEWKEYSET As Integer = 8
    Private Const ALG_CLASS_DATA_ENCRYPT As Integer = 24576
    Private Const ALG_CLASS_HASH As Integer = 32768
    Private Const ALG_TYPE_ANY As Integer = 0
    Private Const ALG_TYPE_STREAM As Integer = 2048
    Private Const ALG_SID_RC4 As Integer = 1
    Private Const ALG_SID_MD5 As Integer = 3
    Private Const CALG_MD5 As Integer = (ALG_CLASS_HASH Or ALG_TYPE_ANY Or ALG_SID_MD5)
    Private Const CALG_RC4 As Integer = (ALG_CLASS_DATA_ENCRYPT Or ALG_TYPE_STREAM Or ALG_SID_RC4)
    Private Const ENCRYPT_ALGORITHM As Integer = CALG_RC4

#Region "API Declares"
    Private Declare Function CryptCreateHash Lib "advapi32.dll" (ByVal hProv As Integer, ByVal Algid As Integer, ByVal hKey As Integer, ByVal dwFlags As Integer, ByRef phHash As Integer) As Integer
    Private Declare Function CryptHashData Lib "advapi32.dll" (ByVal hHash As Integer, ByVal pbData As String, ByVal dwDataLen As Integer, ByVal dwFlags As Integer) As Integer
    Private Declare Function CryptDeriveKey Lib "advapi32.dll" (ByVal hProv As Integer, ByVal Algid As Integer, ByVal hBaseData As Integer, ByVal dwFlags As Integer, ByRef phKey As Integer) As Integer
    Private Declare Function CryptDestroyHash Lib "advapi32.dll" (ByVal hHash As Integer) As Integer
    Private Declare Function CryptEncrypt Lib "advapi32.dll" (ByVal hKey As Integer, ByVal hHash As Integer, ByVal Final As Integer, ByVal dwFlags As Integer, ByVal pbData As String, ByRef pdwDataLen As Integer, ByVal dwBufLen As Integer) As Integer
    Private Declare Function CryptDestroyKey Lib "advapi32.dll" (ByVal hKey As Integer) As Integer
    Private Declare Function CryptReleaseContext Lib "advapi32.dll" (ByVal hProv As Integer, ByVal dwFlags As Integer) As Integer
    Private Declare Function CryptDecrypt Lib "advapi32.dll" (ByVal hKey As Integer, ByVal hHash As Integer, ByVal Final As Integer, ByVal dwFlags As Integer, ByVal pbData As String, ByRef pdwDataLen As Integer) As Integer
#End Region

    Private Const NUMBER_ENCRYPT_PASSWORD As String = "´o¸sçPQ]"

    ''' <summary>
    ''' Major encryption routine. Enhances security by secondary return encrypt to allow the password to NEVER be stored
    ''' </summary>
    ''' <param name="data">Data to be encrypted</param>
    ''' <param name="Password">Password to use to protect encryption</param>
    ''' <param name="SaltPhrase">Provides additional protection as hard coded vars known only to me. These are basically used as hard/soft coded salt</param>
    ''' <param name="InitVector"></param>
    ''' <returns>Returns an encrypted string of specified length of Enchar$ characters</returns>
    ''' <remarks></remarks>
    Public Function EncryptData(ByVal data As String, ByVal Password As String, Optional ByVal SaltPhrase As String = "", Optional ByVal InitVector As String = "") As String
        If Password Is Nothing Then Password = ""
        If SaltPhrase.Trim = "" And InitVector.Trim = "" And Password.Trim = "" Then
            Try
                EncryptData = HSCompWebTable.Encrypt_Real(data) 'Will use the hard coded password, sa, and ir
            Catch ex As Exception
                Console.WriteLine("Error: Exception in E2: " & ex.Message)
                EncryptData = ""
            End Try
        Else
            Try
                EncryptData = HSCompWebTable.Encrypt(data, Password, SaltPhrase, InitVector)
            Catch ex As Exception
                Console.WriteLine("Error: Exception in E2: " & ex.Message)
                EncryptData = ""
            End Try
        End If
        Return EncryptData
    End Function

    ''' <summary>
    ''' Major decrypt routine which works in conjuction with the first return encrypt. The data to be encrypted is doubled encrypted. The first time using the password/buddy to encrypt a random number. The second time using the password/number to encrypt the data.
    ''' </summary>
    ''' <param name="data">String to be decoded</param>
    ''' <param name="Password">Password to use for decode</param>
    ''' <param name="SaltPhrase">Salt Phrase to be used</param>
    ''' <param name="InitVector">Initialization Vector</param>
    ''' <returns>return decrypted string</returns>
    ''' <remarks></remarks>
    Public Function DecryptData(ByVal data As String, ByVal Password As String, Optional ByVal SaltPhrase As String = "", Optional ByVal InitVector As String = "") As String
        If String.IsNullOrEmpty(data) Then Return ""
        If Password Is Nothing Then Password = ""
        If SaltPhrase Is Nothing Then SaltPhrase = ""
        If InitVector Is Nothing Then InitVector = ""
        'First 2 decrypt schemes
        If data.ToUpper.StartsWith("HSENC2") Then 'Half encrypted
            If Password.Trim = "" And SaltPhrase.Trim = "" And InitVector.Trim = "" Then
                Return HSCompWebTable.Decrypt_Real(data) 'Will use the hard coded password, sa, and ir
            Else
                Return HSCompWebTable.Decrypt(data, Password, SaltPhrase, InitVector)
            End If
        End If
        Dim Num As Integer
        Dim LineString, Temp As String
        DecryptData = ""
        LineString = ""
        Temp = ""

        'if leading string is not fixed, then this is old update scheme.
        'no need to handle old scheme. 

        'New fixed scheme with 8 character+data string header
        Try
            Num = DecryptNumber(Mid(data, 1, 8))
            Temp = Password & Num
            LineString = EncryptDecrypt(Mid(data, 9), Temp, False)
        Catch
            LineString = ""
            Return ""
        End Try

        DecryptData = LineString
    End Function

    Public Function GetCSPDetails() As String
        Dim CSPKeyHandle As Integer
        Dim DataLen As Integer
        Dim sReturn As String = ""

        If CryptAcquireContext(CSPKeyHandle, KEY_CONTAINER, SERVICE_PROVIDER, PROV_RSA_FULL, CRYPT_NEWKEYSET) = 0 AndAlso CryptAcquireContext(CSPKeyHandle, KEY_CONTAINER, SERVICE_PROVIDER, PROV_RSA_FULL, 0) = 0 Then
            HandleError("Error during CryptAcquireContext for a new key container." + vbCrLf + "A container with this name probably already exists.")
            Return ""
        End If

        DataLen = 1000

        ' Create a buffer of the desired length.
        Dim lProvBytes(DataLen) As Byte
        If CryptGetProvParam(CSPKeyHandle, PP_NAME, lProvBytes(0), DataLen, 0) <> 0 Then
            sReturn = "Cryptographic Service Provider name: " & ByteToStr(lProvBytes, DataLen)
        End If

        DataLen = 1000
        ' Create a buffer of the desired length.
        Dim lContainerBytes(DataLen) As Byte
        If CryptGetProvParam(CSPKeyHandle, PP_CONTAINER, lContainerBytes(0), DataLen, 0) <> 0 Then
            sReturn = sReturn & vbCrLf & "Key Container name: " & ByteToStr(lContainerBytes, DataLen)
        End If

        If CSPKeyHandle Then CryptReleaseContext(CSPKeyHandle, 0)
        Return sReturn
    End Function

    '''<summary>
    ''' Take a string and an encryption key. Encrypts or decrypts the string and returns it.
    ''' </summary>
    ''' <remarks>This routine does not need to be changed.</remarks>
    '''<param name="data"> is the string to encrypt or decrypt.</param>
    '''<param name="Password">is the encryption key.</param>
    '''<returns>This routine returns the encrypted or decrypted string.</returns>
    Private Function EncryptDecrypt(ByVal data As String, ByVal Password As String, ByVal Encrypt As Boolean) As String

        Dim CSPKeyHandle As Integer
        Dim phHash As Integer
        Dim KeyHandle As Integer
        Dim DataLen As Integer
        Dim sReturn As String
        Dim returnString As String

        Dim KeyContainer As String
        Dim LProvider As String

        sReturn = ""
        returnString = ""

        'Get a handle to the key container.
        KeyContainer = KEY_CONTAINER
        LProvider = SERVICE_PROVIDER

        If CryptAcquireContext(CSPKeyHandle, KeyContainer, LProvider, PROV_RSA_FULL, CRYPT_NEWKEYSET) = 0 Then
            LProvider = KEY_CONTAINER
            KeyContainer = SERVICE_PROVIDER
            If CryptAcquireContext(CSPKeyHandle, LProvider, KeyContainer, PROV_RSA_FULL, 0) = 0 Then
                HandleError("Error during CryptAcquireContext for a new key container." + vbCrLf + "A container with this name probably already exists.")
                Return returnString
            End If
        End If

        'Create a new hash object.
        If CryptCreateHash(CSPKeyHandle, CALG_MD5, 0, 0, phHash) = 0 Then HandleError("Error during CryptCreateHash!")

        'Hash the password string.
        If CryptHashData(phHash, Password, Len(Password), 0) = 0 Then HandleError("Error during CryptHashData.")

        'Create a block cipher session key based on the hash of the password.
        If CryptDeriveKey(CSPKeyHandle, ENCRYPT_ALGORITHM, phHash, 0, KeyHandle) = 0 Then HandleError("Error during CryptDeriveKey!")

        sReturn = data
        DataLen = Len(data)

        If Encrypt = True Then
            If CryptEncrypt(KeyHandle, 0, 1, 0, sReturn, DataLen, DataLen) = 0 Then HandleError("Error during CryptEncrypt.")
        Else
            If CryptDecrypt(KeyHandle, 0, 1, 0, sReturn, DataLen) = 0 Then HandleError("Error during CryptDecrypt.")
        End If

        returnString = Mid(sReturn, 1, DataLen)
        If KeyHandle Then CryptDestroyKey(KeyHandle)
        If phHash Then CryptDestroyHash(phHash)
        If CSPKeyHandle Then CryptReleaseContext(CSPKeyHandle, 0)
        'Send back the encrypted or decrypted string.
        Return returnString
    End Function

    Private Sub HandleError(ByVal Error_Renamed As String)

    End Sub

    '''<summary>
    ''' Convert an array of bytes to their string equivalent. Does not change or care about bytes with value of 0.
    ''' </summary>
    '''<param name="ByteArray"> is an array of bytes.</param>
    '''<param name="lLength"> specifies the number of bytes to convert to a string.</param>
    '''<returns>This function returns a string.</returns>
    Private Function ByteToStr(ByRef ByteArray() As Byte, ByVal lLength As Integer) As String
        Dim i As Integer
        Dim returnstring As String
        returnstring = ""
        For i = LBound(ByteArray) To (LBound(ByteArray) + lLength - 1)
            returnstring = returnstring & Chr(ByteArray(i))
        Next
        ByteToStr = returnstring
    End Function

    '''<summary>
    ''' Encrypts a 32 bit integer to an 8 character encrypted string.
    ''' Encrypted string can then be decrypted into a number by calling DecryptNumber.
    ''' </summary>
    '''<remarks>This routine does not change and does not have to be updated.</remarks>
    '''<param name="lNumber"> is a 32 bit Integer number to encrypt.</param>
    '''<returns>Returns an 8 character string containing the encrypted number.</returns>
    Private Function EncryptNumber(ByVal lNumber As Integer) As String
        Dim Temp As String
        Dim TempString As String

        Dim i As Integer
        TempString = ""
        Temp = Format(lNumber, "00000000")

        TempString = ""
        For i = 1 To 8
            TempString = TempString & Chr(Asc(Mid(NUMBER_ENCRYPT_PASSWORD, i, 1)) + Val(CChar(Mid(Temp, i, 1))))
        Next
        EncryptNumber = TempString
    End Function

    '''<summary>
    ''' Decrypt a string created with EncryptNumber into a 32 bit integer
    ''' </summary>
    '''<remarks>This function never has to be changed or updated as long as the NUMBER_ENCRYPT_PASSWORD constant does not change.</remarks>
    '''<param name="sNumber"> is an 8 character string of encrypted text created by EncryptNumber.</param>
    '''<returns>This function returns an unencrypted 32 bit integer which can be positive or Negative.</returns>
    Private Function DecryptNumber(ByVal sNumber As String) As Integer
        Dim i As Integer
        DecryptNumber = 0
        For i = 1 To 8
            DecryptNumber = CInt((10 * DecryptNumber) + (Asc(Mid(sNumber, i, 1)) - Asc(Mid(NUMBER_ENCRYPT_PASSWORD, i, 1))))
        Next
    End Function

End Module

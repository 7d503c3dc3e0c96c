Option Explicit On

Imports System.Security
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices

''' <summary>
''' This class handles license registration. 
''' </summary>
Public Class clsRegister

    <System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
    Public Const HS_LIC_FILE As String = "hs3"
    <System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
    Public Const HS_LIC_FILE_PRO As String = "hs3pro"
    <System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
    Public Const HSPHONE_LIC_FILE As String = "hsphone"

    ''' <summary>
    ''' Hold all licenses.  Store locally in %\common docs\z-flash\licenses.bin
    ''' Encrypted 
    ''' </summary>
    Private Shared allLicenses As Dictionary(Of String, license)

    Private Shared LicFileLocObj As New Object

    Friend Shared LastErrorString As String = ""
    Enum lic_types
        NORMAL = 28
        TRIAL = 29
    End Enum
    ''' <summary>
    ''' We just track a user defined license name like "hspro" or netplayer or "external" Not defined in the csl of course.
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable>
    <System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
    Public Class license
        Public licenseName As String = "" ' this is something user defined like hspro
        Public dateCreated As Date = Now

        Public licenseID As Integer
        Public licensePassword As String = ""
        ' For normal license (no licid's) true = licensed, false = demo for hs
        ' For plugins, HS tracks demo status so this is true if plugin is registered.
        Public registered As Boolean
        Public edition As clsRegister.editions = editions.HS3STANDARD

        Public productName As String = ""

        ' only used for hs license product
        Public isUserInfoRegistered As Boolean

    End Class

    ''' <summary>
    ''' Restore licenses from %\common docs\z-flash\licenses.bin
    ''' </summary>
    Public Shared Sub RestoreLicenses()

        ' Any failure in this block, such as a missing file, a wrong key, undecryptable text or a
        ' deserialization error, lands in the Catch and leads to the fallback dictionary below, so
        ' a corrupt file silently resets every license.
        Try
            Dim userHome As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments)
            If Not IO.Directory.Exists(userHome & "\Z-Flash") Then IO.Directory.CreateDirectory(userHome & "\Z-Flash")
            Dim fname As String = userHome & "\Z-Flash\licenses.bin"
            Dim s As String
            ' The dictionary is replaced before reading, so calling this again discards any
            ' in-memory changes that SaveLicenses has not yet written.
            allLicenses = New Dictionary(Of String, license)
            s = IO.File.ReadAllText(fname)

            ' The password is s1 through s9 joined in order, the same expression SaveLicenses
            ' uses; changing any part or the order makes existing files unreadable, which then
            ' falls back to the default dictionary.
            Dim o As String = CryptoAPI.DecryptData(s, s1 & s2 & s3 & s4 & s5 & s6 & s7 & s8 & s9, "", "")
            Util.DeSerializeObject(o, allLicenses)

        Catch ex As Exception
            allLicenses = Nothing
        End Try
        ' The fallback holds a single unregistered entry under the lowercase key "zflash". It is
        ' only in memory until something calls SaveLicenses.
        If allLicenses Is Nothing Then
            ' no licenses, set por Z-Flash
            allLicenses = New Dictionary(Of String, license)
            Dim zFlashLic As New license
            zFlashLic.licenseID = "00000"
            zFlashLic.licenseName = "ZFlash"
            zFlashLic.productName = ""
            zFlashLic.licensePassword = ""
            zFlashLic.registered = False
            zFlashLic.dateCreated = Now
            Try
                ' The Add sits in its own Try because a duplicate key throws, and the error is
                ' deliberately ignored.
                allLicenses.Add("zflash", zFlashLic)
            Catch ex As Exception

            End Try
        End If
    End Sub
    ''' <summary>
    ''' These nine fields are concatenated in this order to form the encryption password for the
    ''' license file.
    ''' </summary>
    Friend Shared s1 As String = "<KEY_PART_1>"
    Friend Shared s2 As String = "<KEY_PART_2>"
    Friend Shared s3 As String = "<KEY_PART_3>"
    Friend Shared s4 As String = "<KEY_PART_4>"
    Friend Shared s5 As String = "<KEY_PART_5>"
    Friend Shared s6 As String = "<KEY_PART_6>"
    Friend Shared s7 As String = "<KEY_PART_7>"
    Friend Shared s8 As String = "<KEY_PART_8>"
    Friend Shared s9 As String = "<KEY_PART_9>"

    ''' <summary>
    ''' Save allLicenses. It's encypted using a password built from s1-s9 above.
    ''' </summary>
    Private Shared Sub SaveLicenses()
        Try
            Dim userHome As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments)
            If Not IO.Directory.Exists(userHome & "\Z-Flash") Then IO.Directory.CreateDirectory(userHome & "\Z-Flash")
            Dim fname As String = userHome & "\Z-Flash\licenses.bin"
            ' The whole dictionary is serialized and written each time, so the file is fully
            ' overwritten rather than appended to.
            Dim o As String = ""
            Dim ee As String
            Util.SerializeObject(allLicenses, o)
            ee = CryptoAPI.EncryptData(o, s1 & s2 & s3 & s4 & s5 & s6 & s7 & s8 & s9, "", "")
            IO.File.WriteAllText(fname, ee)

        Catch ex As Exception
            ' Failures are only logged, so the in-memory licenses can differ from the file after a
            ' failed save.
            WriteMon("Error", "Saving licenses: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Initializes licenses.  Wraps restorelicenses
    ''' </summary>
    Public Shared Sub InitLicenses()
        ' GetLicense calls this lazily when allLicenses is Nothing, so explicit calls are only
        ' needed to force a reload.
        RestoreLicenses()
    End Sub

    ''' <summary>
    ''' Returns the regpassword for a licname
    ''' 
    ''' </summary>
    ''' <param name="licName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared ReadOnly Property GetRegPassword(licName As String) As String
        Get
            Dim lic As license = GetLicense(licName)
            ' A name with no entry yields an empty password rather than Nothing.
            If lic Is Nothing Then Return ""
            Return lic.licensePassword
        End Get
    End Property

    Friend Shared ReadOnly Property GetLicenseID(Optional ByVal licName As String = "ZFlash") As Integer
        Get

            ' The default "ZFlash" is lowercased by GetLicense and so finds the fallback entry
            ' stored under "zflash"; a missing entry returns 0.
            Dim lic As license = GetLicense(licName)
            If lic Is Nothing Then Return 0

            Return lic.licenseid

        End Get
    End Property

    ''' <summary>
    ''' Actually registers with the web server.  FS is the result, plugver is needed fort he 
    ''' assistance machine to determine the latest version.  
    ''' </summary>
    ''' <param name="licName"></param>
    ''' <param name="klic"></param>
    ''' <param name="kpw"></param>
    ''' <param name="plugver"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function DoRegisterInternet(ByVal licName As String, ByVal klic As String, ByVal kpw As String, plugver As String) As Integer
        ' The return value is 0 on success, 501 when the server returns nothing, 500 for a server
        ' error text or any exception, and 100 for an unrecognized edition on the HS_LIC_FILE
        ' license; details go to LastErrorString.
        Try

            Dim hswan As New hswebrequest
            Dim fs As String = ""
            Dim o As String = ""
            ' The values are joined into a form-style POST body as they are, with licName sent as
            ' HS3ID.
            Dim args As String = "ZFlashver=0.0.0.0&LicenseID=" & klic & "&CustomerPW=" & kpw & "&Version=" & plugver & "&HS3ID=" & licName
            ' The server address comes from the Settings/LicenseServerURL INI value, falling back
            ' to the built-in default.
            Dim s As String = hswan.URLAction(GetINISetting("Settings", "LicenseServerURL", "https://register.vendor.example/reg/checklicense.asp"), "POST", args, "", True)
            Dim resultCode As Integer
            If s Is Nothing Then
                LastErrorString = "Server returned nothing"
                Return 501
            End If

            ' The match is case-insensitive and anywhere in the reply, and the whole reply becomes
            ' LastErrorString.
            If s.ToLower.Contains("server error") Then
                LastErrorString = s
                Return 500
            End If

            ' A reply is pipe-delimited: an error reply is "error|code", and a success reply
            ' carries the product name in field 0 and a status number in field 2.
            Dim ar() As String = s.Split("|")

            If ar(0).ToLower = "error" Then
                ' This inner Try catches an "error" reply that has no second field, which gives
                ' 502.
                Try
                    Select Case ar(1)

                        Case "2"
                            resultCode = 2 'Could not connect to server, connected to internet? Contact technical Support.
                            LastErrorString = klic & " " & fs & ": Could not connect to server, connected to internet? Contact technical support for assistance."

                        Case "4"
                            LastErrorString = klic & " " & fs & ": Could not connect to server, firewall issue? Contact technical support for assistance."
                        Case "7"
                            LastErrorString = klic & " " & fs & ": No more registrations are available for this license. Contact technical support for assistance."
                        Case "8"
                            LastErrorString = klic & " " & fs & ": Error communicating with the server to get the license.  Contact technical support for assistance."
                        Case "100"
                            LastErrorString = klic & " " & fs & ": Invalid License ID/Password combination. Contact technical support if you need assistance."
                        Case "200"
                            LastErrorString = klic & " " & fs & ": Error communicating with the server, cerficate error. Contact technical support if you need assistance."
                        Case Else

                            LastErrorString = klic & " " & fs & ": Error registering license: " & ar(1)
                    End Select
                    WriteMon("ERROR", "Registration error(1): " & LastErrorString)
                Catch ex As Exception
                    ' 502 is reported when the error reply cannot be read. LastErrorString keeps
                    ' whatever it held before.
                    resultCode = 502
                End Try
                Return resultCode
            End If
            ' A missing or non-numeric third field throws here and ends in the outer Catch, which
            ' returns 500.
            Dim rest As Integer = Convert.ToInt32((ar(2)))
            fs = ar(0)

            ' now we have this license, store it
            Dim lic As license = GetLicense(licName)

            ' For an existing entry the server's answer overwrites its stored details. For a
            ' missing one a new, already registered entry is created.
            If lic IsNot Nothing Then
                ' update with newest items, license types/editions can changem demo licenses come up, etc

                If lic.licenseName = HS_LIC_FILE Then ' hs itself update the edition (std,pro, zee), register status and demo status.
                    ' Only the HS_LIC_FILE license has an edition. The product name must be one of
                    ' these three exact strings, otherwise nothing is saved and 100 is returned.
                    If fs = "HS3 STD" Then
                        lic.edition = editions.HS3STANDARD
                    ElseIf fs = "HS3 PRO" Then
                        lic.edition = editions.HS3PRO

                    ElseIf fs = "HS3 ZEE" Then
                        lic.edition = editions.HS3ZEE
                    Else
                        LastErrorString = klic & " " & fs & ": Invalid License ID/Password combination. Contact technical support if you need assistance."
                        Return 100
                    End If
                Else

                End If

                ' These are the lic_types values: 28 marks the license registered, and 29 restarts
                ' the trial clock. Any other number leaves both untouched.
                If rest = 28 Then
                    lic.registered = True
                ElseIf rest = 29 Then
                    ' Resetting dateCreated gives another full defautlTrialLengthDays window in
                    ' GetRegistrationStatus and DaysLeftOnTrial.
                    lic.dateCreated = Now ' allow register for trial again.
                Else

                End If


                ' nones of the below get changed in hs plugin so set them all 
                lic.licenseID = klic
                lic.licensePassword = kpw
                lic.productName = fs
                ' The ID, password and product name are written to disk together with the status
                ' changes above.
                SaveLicenses()
            Else ' license doesn't exist, must be a plugin that did NOT call startlicensedialog.  Tell them to do that. 
                lic = New license
                lic.licenseID = klic
                lic.licenseName = licName
                lic.productName = fs
                lic.licensePassword = kpw
                ' A new entry is marked registered whatever status number the server sent.
                lic.registered = True

                ' add this license to memory and disk
                Try
                    ' The key is lowercased so GetLicense finds it case-insensitively, and a
                    ' duplicate key is ignored.
                    allLicenses.Add(licName.ToLower, lic)
                Catch ex As Exception

                End Try
                SaveLicenses()
            End If


            WriteMon("Info", "Successfully registered license " & klic)
            Return 0

        Catch ex As Exception
            ' The stack trace is appended to the message, so LastErrorString can be long.
            LastErrorString = "License exception: " & ex.Message & ex.StackTrace
        End Try
        Return 500

    End Function

    ''' <summary>
    ''' Only the first member is numbered, so the rest follow as 2, 3 and 4.
    ''' </summary>
    Enum hardwareType
        WINDOWS_SW = 1
        WINDOWS_HOMETROLLER
        LINUX_SW
        LINUX_HOMETROLLER
    End Enum
    <System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
    Enum editions
        ''' <summary>
        ''' Editions are stored in each license and, for the HS_LIC_FILE license, chosen from the
        ''' product name the server or registration code returns.
        ''' </summary>
        HS3STANDARD = 1
        HS3PRO = 2
        HS3BASIC = 3
        HS3ZEE = 4
    End Enum

    Friend Enum OperationStatusValue
        OPER_OK = 1
        OPER_FAIL = 2
        OPER_BAD_LIC_FILE = 3
        OPER_WRONG_LIC_FILE = 4
    End Enum

    ''' <summary>
    ''' The fields of the stored license object are updated in place. Nothing here writes the file,
    ''' so the change persists only through a later SaveLicenses call.
    ''' </summary>
    Friend Shared Sub SaveLicenseID(licName As String, klic As String, kpw As String)
        Dim lic As license = GetLicense(licName)
        If lic Is Nothing Then
            lic = New license()
        End If
        lic.licenseName = licName
        lic.licenseID = klic
        lic.licensePassword = kpw
    End Sub

    ''' <summary>
    ''' Enters a license manually. k1 is the key to enter.
    ''' </summary>
    ''' <param name="licName"></param>
    ''' <param name="k1"></param>
    ''' <param name="licid"></param>
    ''' <param name="password"></param>
    ''' <remarks></remarks>
    Friend Shared Sub DoRegisterManual(licName As String, k1 As String, licid As String, ByVal password As String)

        Dim fs As String = ""
        ' The registration code is decrypted with this fixed key, after hex decoding.
        Dim a As New AES("<REGISTRATION_CODE_KEY>")
        Dim s As String = ""
        Dim ss() As String
        Try
            ' A code that is not valid hex, or does not decrypt, is logged and ends the method
            ' without changing anything.
            s = a.Decrypt(StringToByteArray(k1))
        Catch ex As Exception
            WriteMon("Error", "Unable to validate registration code for license " & licName)
            Exit Sub
        End Try
        ' The decrypted text is split on ":". Field 0 must equal licid and field 1 must equal
        ' licName exactly, with case. For example "12345:hs3pro" registers licName "hs3pro" with
        ' licid "12345".
        ss = s.Split(":")
        fs = ss(1)
        If licName <> fs Then
            WriteMon("Error", "Unable to register license, wrong License ID/Product combination.")
            Exit Sub
        End If

        ' A mismatched ID leaves all licenses unchanged and logs nothing.
        If ss(0) = licid Then
            Dim lic As license = GetLicense(licName)
            If lic IsNot Nothing Then

                If lic.licenseName = HS_LIC_FILE Then ' hs itself update the edition (std,pro, zee), register status and demo status.
                    ' The edition is changed only when the product name is one of these three
                    ' strings; otherwise the existing edition stays.
                    If fs = "HS3 STD" Then
                        lic.edition = editions.HS3STANDARD
                    ElseIf fs = "HS3 PRO" Then
                        lic.edition = editions.HS3PRO

                    ElseIf fs = "HS3 ZEE" Then
                        lic.edition = editions.HS3ZEE

                    Else
                    End If
                Else

                End If
                ' Manual registration always sets registered, with no trial status to handle.
                lic.registered = True
                lic.licenseID = licid
                lic.licensePassword = password
                lic.productName = fs

                SaveLicenses()
            Else ' license doesn't exist, must be a plugin that did NOT call startlicensedialog.  Tell them to do that. 
                lic = New license
                lic.licenseID = licid
                lic.licenseName = licName
                lic.productName = fs
                lic.licensePassword = password
                lic.registered = True


                ' add this license to memory and disk
                Try
                    ' The same lowercase-key add as in DoRegisterInternet, so either registration
                    ' path produces the same entry.
                    allLicenses.Add(licName.ToLower, lic)
                Catch ex As Exception

                End Try
                SaveLicenses()
            End If


        End If
    End Sub
    ''' <summary>
    ''' Each pair of hex digits becomes one byte. For example "0AFF" has length 4, gives a 2-byte
    ''' array, and yields 10 and 255.
    ''' </summary>
    Private Shared Function StringToByteArray(ByVal hex As String) As Byte()
        Dim NumberChars As Integer = hex.Length
        ' An odd-length string makes the last Substring(i, 2) throw. DoRegisterManual catches that
        ' as an invalid code.
        Dim bytes((NumberChars \ 2) - 1) As Byte
        For i As Integer = 0 To NumberChars - 1 Step 2
            bytes(i \ 2) = Convert.ToByte(hex.Substring(i, 2), 16)
        Next
        Return bytes
    End Function

    ''' <summary>
    ''' are we licensed in HS or letting people know we would like to hear from them if they are using a plugin
    ''' </summary>
    Friend Shared ReadOnly Property IsUserInfoRegistered(licName As String) As Boolean
        Get
            ' A missing license reads as not registered for user info.
            Dim lic As license = GetLicense(licName)
            If lic Is Nothing Then Return False
            Return lic.isUserInfoRegistered
        End Get
    End Property

    ''' <summary>
    ''' Have we started a trial for this license/feature
    ''' </summary>
    Friend Shared ReadOnly Property HasTrialStarted(licName As String) As Boolean
        Get
            ' This is true whenever an entry exists. GetRegistrationStatus creates the entry on
            ' the first query, which is also when the trial clock starts.
            Dim lic As license = GetLicense(licName)
            If lic Is Nothing Then Return False
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Lookup is case-insensitive because every key and every lookup is lowercased. Any exception,
    ''' such as a Nothing name, returns Nothing.
    ''' </summary>
    Private Shared Function GetLicense(licenseName As String) As license
        Dim lic As license
        Try
            ' This is the lazy load that lets every property work before InitLicenses has been
            ' called.
            If allLicenses Is Nothing Then InitLicenses()
            If allLicenses.ContainsKey(licenseName.ToLower) Then
                lic = allLicenses(licenseName.ToLower)
                Return lic
            End If
        Catch ex As Exception
            Return Nothing
        End Try
        Return Nothing
    End Function
    Friend Shared Function GetHSEdition() As editions
        Dim lic As license = GetLicense(HS_LIC_FILE)
        ' Without a stored HS_LIC_FILE license the edition is reported as HS3PRO.
        If lic Is Nothing Then Return editions.HS3PRO
        Return lic.edition
    End Function

    ''' <summary>
    ''' Only NONE is numbered, so the others follow as 2 to 5.
    ''' </summary>
    Friend Enum EXPIREMODE
        NONE = 1
        DEMO
        PERIODIC
        SHAREWARE
        EXECUTIONCOUNT
    End Enum
    Friend Enum license_type_values
        LIC_TYPE_PLUGIN_OR_HS = 0
        LIC_TYPE_SCRIPT = 1
    End Enum

    Private Enum USERNUMBER
        NOT_USED = 1
        REGISTERED_COMPUTER_ID = 2
        LICENSEID = 3
        BIT_FLAGS = 4
        SESSIONCODE = 5
    End Enum
    Private Enum USERNUMBER_OLD
        ALIAS_FILE_SUFFIX = 1
        LICENSE_TYPE = 2
        LICENSEID = 3
        BIT_FLAGS = 4
        SESSIONCODE = 5
    End Enum
    Private Enum USERSTRING
        AUTHOR = 2
        PASSWORD = 7
    End Enum

#Region "progreg"
    ''' <summary>
    ''' Both the trial check in GetRegistrationStatus and DaysLeftOnTrial measure from dateCreated
    ''' using this length.
    ''' </summary>
    Private Shared defautlTrialLengthDays As Integer = 30
    ''' <summary>
    ''' Querying an unknown name creates and saves a new entry dated now, which starts its trial. A
    ''' registered license is reported as registered regardless of age.
    ''' </summary>
    Friend Shared ReadOnly Property GetRegistrationStatus(Optional ByVal licName As String = "ZFlash", Optional ByVal ConvertToTrial As Boolean = False,
                                                        Optional ByVal SkipConfigCheck As Boolean = False, Optional ByVal HSOwned As Boolean = False) As hsutil.REGISTRATION_MODES
        Get
            Dim regstat As hsutil.REGISTRATION_MODES = hsutil.REGISTRATION_MODES.REG_UNREG
            Dim lic As license = GetLicense(licName)
            ' GetLicense has already loaded allLicenses, so the Add below has a dictionary to go
            ' into.
            If lic Is Nothing Then
                lic = New license
                lic.licenseName = licName
                lic.dateCreated = Now
                Try
                    allLicenses.Add(licName.ToLower, lic)
                Catch ex As Exception

                End Try
                ' The new entry is saved at once so the trial start survives a restart.
                SaveLicenses()
                regstat = hsutil.REGISTRATION_MODES.REG_TRIAL
            Else
                If lic.registered Then
                    Return hsutil.REGISTRATION_MODES.REG_REGISTERED
                Else
                    ' For example, an unregistered license created 31 days ago gives 31 > 30 and
                    ' REG_UNREG, while one created 10 days ago is still REG_TRIAL.
                    If lic.dateCreated.AddDays(defautlTrialLengthDays) < Now Then
                        regstat = hsutil.REGISTRATION_MODES.REG_UNREG
                    Else
                        regstat = hsutil.REGISTRATION_MODES.REG_TRIAL
                    End If

                End If
            End If
            Return regstat
        End Get
    End Property
    Friend Shared ReadOnly Property DaysLeftOnTrial(Optional ByVal licName As String = "ZFlash") As Integer
        Get
            Dim lic As license = GetLicense(licName)
            If lic Is Nothing Then Return defautlTrialLengthDays

            ' The ticks difference gives the elapsed time since dateCreated, and TimeSpan.Days
            ' truncates to whole days.
            Dim daysPast As New TimeSpan(Now.Ticks - lic.dateCreated.Ticks)
            ' The result goes negative after expiry. For example, 45 days after creation it
            ' returns 30 - 45 = -15. A missing license returns the full 30.
            Return defautlTrialLengthDays - daysPast.Days
        End Get
    End Property

    Friend Shared ReadOnly Property IsDemo(licName As String) As Boolean
        Get
            ' This counts only remaining trial days, so a license still within its first 30 days
            ' reads as a demo.
            Return (DaysLeftOnTrial(licName) > 0)
        End Get
    End Property

    Friend Shared ReadOnly Property LicenseType(licFile As String) As license_type_values
        Get
            Dim lto As license_type_values
            Try
            Catch ex As Exception
            End Try
            Return lto
        End Get
    End Property

#End Region

End Class

Imports System.IO

''' <summary>
''' Registration states, the monitor log and the INI helpers behind hsapi.GetINISetting and
''' SaveINISetting. A Module, so its members are used without qualification.
''' </summary>
Module hsutil

    Friend Enum REGISTRATION_MODES As Integer
        REG_UNREG = 0
        REG_TRIAL = 1
        REG_REGISTERED = 2
    End Enum

    Friend gRegister As clsRegister

    ''' <summary>
    ''' Writes a monitor message of the given kind (Info, Warning, Error) to the console.
    ''' </summary>
    Friend Sub WriteMon(ByVal mType As String, ByVal msg As String)
        Console.WriteLine(Now.ToString(TIME_STAMP) & " " & mType & ": " & msg)
    End Sub

    ''' <summary>
    ''' The INI file lives in the Config folder beside the program; a blank name means Z-Wave.ini.
    ''' </summary>
    Private Function SettingsFile(ByVal FileName As String) As CiniFile
        Dim ini As New CiniFile
        If String.IsNullOrEmpty(FileName) Then FileName = INI_FILE
        ini.INIFile = gExePath & "\Config\" & FileName
        Return ini
    End Function

    ''' <summary>
    ''' A missing (or empty) key gives DefaultValue. AppName is not used: there is one program.
    ''' </summary>
    Friend Function GetSettingWithFile(ByVal AppName As String, ByVal Section As String, ByVal Key As String, ByVal DefaultValue As String, ByVal FileName As String) As String
        Dim Value As String = SettingsFile(FileName).GetFile(Section, Key)
        If Value = "" Then Return DefaultValue
        Return Value
    End Function

    ''' <summary>
    ''' An empty value deletes the key (CiniFile.WriteFile). The Config folder is created if missing.
    ''' </summary>
    Friend Sub SaveSettingWithFile(ByVal AppName As String, ByVal Section As String, ByVal Key As String, ByVal Value As String, ByVal FileName As String)
        Directory.CreateDirectory(Util.FixPath(gExePath & "\Config"))
        SettingsFile(FileName).WriteFile(Section, Key, Value)
    End Sub

End Module

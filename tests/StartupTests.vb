Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text
Imports System.Threading
Imports ZUpdate.Tests.StartTests

''' <summary>
''' The start-up: the saved interface restored into FrmMain, the warning dialog's flag,
''' the licence refusal from the licence-server stand-in, and the settings file.
''' </summary>
Public Class StartupTests

    ''' <summary>
    ''' Covers instance and shared, public and non-public members, so the reflection helpers below
    ''' reach the program's private fields, constructors and methods alike.
    ''' </summary>
    Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic
    Private Shared ReadOnly Asm As Assembly = GetType(ZUpdate.FrmMain).Assembly
    Private Shared ReadOnly ExeDir As String = Path.GetDirectoryName(Asm.Location)
    ''' <summary>
    ''' The same settings file beside the program assembly that the program itself writes; every
    ''' test here starts and ends by deleting it, so no test sees another's settings.
    ''' </summary>
    Private Shared ReadOnly IniPath As String = Path.Combine(ExeDir, "Config", "Z-Wave.ini")

    ''' <summary>Starts from no settings file (and no backup copy to restore it from).</summary>
    Private Shared Sub ClearIni()
        If File.Exists(IniPath) Then File.Delete(IniPath)
        If File.Exists(IniPath & ".bak") Then File.Delete(IniPath & ".bak")
    End Sub

    ''' <summary>The host object Load created (Globals.hs), used late-bound as the program uses it.</summary>
    Private Shared Function Host() As HomeSeerAPI.IHSApplication
        Return CType(StartTests.Member(Nothing, "hs", Asm.GetType("ZUpdate.Globals")), HomeSeerAPI.IHSApplication)
    End Function

    ''' <summary>
    ''' Looks the type up in the program assembly by its full name and invokes a shared method with
    ''' no target; a misspelt type or method name yields Nothing and so a NullReferenceException
    ''' rather than a clear failure.
    ''' </summary>
    Private Shared Function CallShared(typeName As String, name As String, ParamArray args() As Object) As Object
        Return Asm.GetType(typeName).GetMethod(name, Flags).Invoke(Nothing, args)
    End Function

    ''' <summary>
    ''' A test-side timer that ticks inside the program's modal loops and hands each open modal
    ''' form other than the main one to the given action.
    ''' </summary>
    Private Shared Function Answer(frm As Form, act As Action(Of Form)) As System.Windows.Forms.Timer
        ' A Windows Forms timer ticks on the UI thread whenever messages are pumped, including
        ' inside the modal loop of a dialog the code under test opens, so a dialog can be answered
        ' while the call that opened it is still blocked.
        Dim tmr As New System.Windows.Forms.Timer With {.Interval = 100}
        AddHandler tmr.Tick, Sub()
                                 For Each f As Form In Application.OpenForms
                                     ' Only modal forms are handed over, and only the first one
                                     ' per tick, so a form shown modelessly with Show is never
                                     ' passed to the action.
                                     If f IsNot frm AndAlso f.Modal Then
                                         act(f)
                                         Exit For
                                     End If
                                 Next
                             End Sub
        tmr.Start()
        Return tmr
    End Function

    <Fact>
    Public Sub Start_RestoresSavedZnetInterfaceIntoForm()
        ' No settings file, so Load starts with no saved interface and the entry built below is
        ' the only one saved.
        ClearIni()
        Dim frm As Form = StartTests.LoadMainForm()
        Try
            ' the entry Enable builds for Z-NET at 127.0.0.1 (FrmMain.InitTH), saved by SaveSettings
            Dim settings As SortedList = CType(StartTests.Member(Nothing, "gInterfaceSettings", Asm.GetType("ZUpdate.HSPI")), SortedList)
            ' True allows the non-public parameterless constructor.
            Dim iset As Object = Activator.CreateInstance(Asm.GetType("ZUpdate.Interface_INI_Data"), True)
            Dim unique As String = CStr(CallShared("ZUpdate.Util", "GenGUID"))
            ' The interface object is built through its constructor taking the model enum; Flags
            ' lets a non-public constructor match.
            Dim iface As Object = Activator.CreateInstance(Asm.GetType("ZUpdate.clsZW_IFace"), Flags, Nothing, New Object() {[Enum].ToObject(Asm.GetType("ZUpdate.ZW_ConstantsEnums+ZwaveInterfaceModel"), 35)}, Nothing)  ' d_ETHERNET
            ' Each pair is a field name and the value written into it by reflection.
            For Each kv As Object() In {New Object() {"IsMain", True}, New Object() {"Unique", unique}, New Object() {"IPAddress", "127.0.0.1"},
                                        New Object() {"Port", 2001}, New Object() {"IFace", iface}}
                iset.GetType.GetField(CStr(kv(0)), Flags).SetValue(iset, kv(1))
            Next
            ' Emptying the shared list first makes this entry the only one, so SaveSettings writes
            ' it as interface 0; its key is the GUID trimmed and upper-cased.
            settings.Clear()
            settings.Add(unique.Trim.ToUpper, iset)
            CallShared("ZUpdate.Util", "SaveSettings", False)
        Finally
            EndMainForm(frm)
        End Try
        ' Checked after EndMainForm, so the assertion reads what is on disk once the first run has
        ' ended.
        Assert.Contains("IFace_0_Model=35", File.ReadAllText(IniPath))

        ' the next start
        frm = StartTests.LoadMainForm()
        Try
            Assert.Equal("HomeSeer Z-NET Ethernet", Ctl(Of ComboBox)(frm, "CmbInterfaces").SelectedItem)
            Assert.Equal("127.0.0.1", Ctl(Of TextBox)(frm, "TxtIP").Text)
            Assert.Equal("127.0.0.1", StartTests.Member(frm, "selected_ip"))
            Assert.NotNull(StartTests.Member(frm, "ISetActive"))
        Finally
            EndMainForm(frm)
            ClearIni()
            ' gInterfaceSettings is shared and outlives the disposed form, so it is emptied by
            ' hand.
            CType(StartTests.Member(Nothing, "gInterfaceSettings", Asm.GetType("ZUpdate.HSPI")), SortedList).Clear()  ' no restored entry for later tests
        End Try
    End Sub

    <Fact>
    Public Sub Warning_ShownUntilAgreed_ThenNotAgain_ProgramGoesOn()
        ClearIni()
        Dim frm As Form = StartTests.LoadMainForm()
        ' The form's own warning timer was disabled by LoadMainForm, so its Tick handler is
        ' invoked directly; the Answer timer is what ticks inside the dialog it opens.
        Dim tick As MethodInfo = frm.GetType.GetMethod("TmrWarn_Tick", Flags)
        Dim shown As String = Nothing
        Dim tmr As System.Windows.Forms.Timer = Answer(frm, Sub(f)
                                                                shown = f.GetType.Name & ": " & Ctl(Of RichTextBox)(f, "RichTextBox1").Text
                                                                Ctl(Of Button)(f, "OK_Button").PerformClick()   ' I Agree
                                                            End Sub)
        Try
            ' flag unset: the dialog comes; I Agree stores the flag and the help launch doesn't end the program
            tick.Invoke(frm, New Object() {Nothing, EventArgs.Empty})
            Assert.NotNull(shown)
            Assert.StartsWith("DlgWarning: ", shown)
            Assert.Contains("USE OF THIS SOFTWARE MAY RENDER YOUR Z-WAVE PRODUCTS INOPERABLE!", shown)
            Assert.Equal("True", Host().GetINISetting("Settings", "displayed_warning", "False", "Z-Wave.ini"))

            ' flag True: no dialog
            shown = Nothing
            ' With the flag now stored, a second tick must open nothing; shown was reset so any
            ' dialog would set it again.
            tick.Invoke(frm, New Object() {Nothing, EventArgs.Empty})
            Assert.Null(shown)
        Finally
            tmr.Dispose()
            EndMainForm(frm)
            ClearIni()
        End Try
    End Sub

    <Fact>
    Public Sub Register_AgainstLicenceServerStandIn_ShowsRefusal_StaysUnregistered()
        ClearIni()
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        ' Four levels up from the test output to the stubs' build folder; the server is run under
        ' mono with the port as its argument.
        Dim exe As String = Path.GetFullPath(Path.Combine(ExeDir, "..", "..", "..", "..", "stubs", "LicenseServer", "bin", "Debug", "net48", "LicenseServer.exe"))
        Dim out As New StringBuilder
        Dim srv As Process = Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" {1}", exe, port)) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' Output lines arrive on another thread, so appends to the shared StringBuilder are
        ' locked.
        AddHandler srv.OutputDataReceived, Sub(s, e)
                                               SyncLock out
                                                   out.AppendLine(e.Data)
                                               End SyncLock
                                           End Sub
        srv.BeginOutputReadLine()
        Dim frm As Form = StartTests.LoadMainForm()
        Dim lic As Form = Nothing
        Dim msg As String = Nothing
        Dim tmr As System.Windows.Forms.Timer = Nothing
        Try
            Dim t As DateTime = DateTime.Now
            ' Waits up to 20 seconds for the server's "listening" line; on timeout the loop just
            ' ends and the later assertions fail instead.
            Do Until out.ToString.Contains("listening") OrElse DateTime.Now.Subtract(t).TotalSeconds > 20
                Thread.Sleep(50)
            Loop
            Host().SaveINISetting("Settings", "LicenseServerURL", "http://127.0.0.1:" & port & "/reg/checklicense.asp", "Z-Wave.ini")

            ' a fresh machine is on trial: that is what opens FrmLicense
            Dim regType As Type = Asm.GetType("ZUpdate.clsRegister")
            Dim status As PropertyInfo = regType.GetProperty("GetRegistrationStatus", Flags)
            ' The registration status is a property with parameters, so these values go to
            ' GetValue as its index arguments.
            Dim defaultArgs As Object() = New Object() {"ZFlash", False, False, False}   ' as TmrStart_Tick asks: the defaults
            Assert.Equal(1, CInt(status.GetValue(Nothing, defaultArgs)))  ' REG_TRIAL

            lic = CType(Activator.CreateInstance(Asm.GetType("ZUpdate.FrmLicense")), Form)
            ' Shown modelessly, so the click below runs on this dialog while only the message box
            ' it raises is modal.
            lic.Show()
            Ctl(Of TextBox)(lic, "Txt1").Text = "12345"
            Ctl(Of TextBox)(lic, "Txt2").Text = "secret"
            ' The refusal box is modal; its text is read from its msgbox_text field and it is
            ' closed, which lets PerformClick return.
            tmr = Answer(frm, Sub(f)
                                  If f Is lic Then Return
                                  msg = CStr(f.GetType.GetField("msgbox_text", Flags).GetValue(f))
                                  f.Close()
                              End Sub)
            Ctl(Of Button)(lic, "ButReg").PerformClick()

            ' The refusal message is prefixed with the licence ID that was typed.
            Assert.Equal("12345 : Invalid License ID/Password combination. Contact technical support if you need assistance.", msg)
            Assert.Contains("POST /reg/checklicense.asp", out.ToString)
            Assert.Contains("LicenseID=12345&CustomerPW=secret", out.ToString)
            Assert.NotEqual(2, CInt(status.GetValue(Nothing, defaultArgs)))  ' not REG_REGISTERED
            Assert.True(lic.Visible)  ' the dialog stays open for another try or Cancel
        Finally
            ' The answering timer goes first so it hands no more forms over while the dialogs and
            ' the main form are torn down; the server is killed only if still running.
            If tmr IsNot Nothing Then tmr.Dispose()
            If lic IsNot Nothing Then lic.Dispose()
            EndMainForm(frm)
            If Not srv.HasExited Then srv.Kill()
            ClearIni()
        End Try
    End Sub

    <Fact>
    Public Sub Settings_RoundTripThroughHost_MissingKeyGivesDefault()
        ClearIni()
        Dim frm As Form = StartTests.LoadMainForm()
        Try
            Dim hs As HomeSeerAPI.IHSApplication = Host()
            ' A saved key reads back as saved; a missing key in an existing section, or a missing
            ' section, gives the caller's default "3".
            hs.SaveINISetting("Z-Wave", "Response_Wait", "7", "Z-Wave.ini")
            Assert.Equal("7", hs.GetINISetting("Z-Wave", "Response_Wait", "3", "Z-Wave.ini"))
            Assert.Equal("3", hs.GetINISetting("Z-Wave", "Response_Wait_Secure", "3", "Z-Wave.ini"))
            Assert.Equal("3", hs.GetINISetting("NoSuchSection", "Response_Wait", "3", "Z-Wave.ini"))

            ' the file beside the program, read fresh from disk
            Dim lines As String() = File.ReadAllLines(IniPath)
            Assert.Contains("[Z-Wave]", lines)
            Assert.Contains("Response_Wait=7", lines)
        Finally
            EndMainForm(frm)
            ClearIni()
        End Try
    End Sub

    <Fact>
    Public Sub Settings_SectionTwiceInTheFile_KeysKeptAndAddSettingAdds()
        ClearIni()
        ' ClearIni deletes files only, so the Config folder may not exist yet when no form has
        ' been loaded.
        Directory.CreateDirectory(Path.GetDirectoryName(IniPath))
        Try
            ' the same section twice, as appending a section to the file gives
            File.WriteAllText(IniPath, "[Z-Wave]" & vbCrLf & "Response_Wait=7" & vbCrLf & "[Z-Wave]" & vbCrLf & "Response_Wait_Secure=9" & vbCrLf)
            Dim ini As New ZUpdate.CiniFile With {.INIFile = IniPath}
            ' A key from the second of the duplicate sections is still found.
            Assert.Equal("9", ini.GetFile("Z-Wave", "Response_Wait_Secure"))
            ' AddSetting on a key that exists keeps its value, as the assertion below shows; on a
            ' new key it adds a "Retries=" line, whose value is not checked.
            ini.AddSetting("Z-Wave", "Response_Wait")
            ini.AddSetting("Z-Wave", "Retries")
            Dim lines As String() = File.ReadAllLines(IniPath)
            Assert.Contains("Response_Wait=7", lines)
            Assert.Contains("Response_Wait_Secure=9", lines)
            Assert.Contains(lines, Function(l) l.StartsWith("Retries="))
        Finally
            ClearIni()
        End Try
    End Sub

End Class

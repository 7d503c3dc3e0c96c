Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Threading
Imports ZUpdate.Tests.StartTests

''' <summary>
''' The controller functions of FrmMain (Add Device, Remove Device, Erase, Add to Network as
''' secondary) against the Z-NET stand-in, each started through the form's own button handler.
''' </summary>
Public Class ControllerFunctionTests

    Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic

    Private frm As Form
    Private znet As Process
    Private stateFile As String
    Private ReadOnly dialogs As New List(Of String)

    ''' <summary>
    ''' Starts the stand-in on a free 127.0.0.1 port, saves that address as the Z-NET interface in
    ''' Z-Wave.ini, loads FrmMain and enables the interface through its Enable button.
    ''' </summary>
    Private Sub EnableAgainstStandIn(ParamArray args() As String)
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Dim dir As String = Path.GetDirectoryName(GetType(ZUpdate.FrmMain).Assembly.Location)
        stateFile = Path.Combine(Path.GetTempPath, "znet-controller-" & port & ".state")
        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(dir, "..\..\..\..\stubs\ZNet\bin\Debug\net48\ZNet.exe".Replace("\"c, Path.DirectorySeparatorChar)) & """ --port " & port & " --state """ & stateFile & """ " & String.Join(" ", args))
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        znet = Process.Start(psi)
        AddHandler znet.OutputDataReceived, Sub(s, e) Console.WriteLine("ZNET " & e.Data)
        znet.BeginOutputReadLine()
        WaitFor(Function() File.Exists(stateFile), 10)

        Directory.CreateDirectory(Path.Combine(dir, "Config"))
        File.WriteAllText(Path.Combine(dir, "Config", "Z-Wave.ini"),
            "[Interfaces]" & vbCrLf & "IFace_0_Model=35" & vbCrLf & "IFace_0_Unique=ZNETTEST" & vbCrLf & "IFace_0_IsMain=True" & vbCrLf &
            "IFace_0_EthernetIP=127.0.0.1" & vbCrLf & "IFace_0_EthernetPort=" & port & vbCrLf)

        frm = StartTests.LoadMainForm()
        ' a handle for the workers' Invoke; Show would raise Load again and restart the licence timer
        Assert.NotEqual(IntPtr.Zero, frm.Handle)
        Click("ButEnableInterface_Click")
        Assert.True(WaitFor(Function() Ctl(Of Button)("ButEnableInterface").Text = "Disable", 90), "Enable did not finish: " & LogText())
    End Sub

    ''' <summary>Disables the interface through the form, ends the plug-in and the form, stops the stand-in.</summary>
    Private Sub DisableAndStop()
        Try
            If frm IsNot Nothing AndAlso Ctl(Of Button)("ButEnableInterface").Text = "Disable" Then
                Click("ButEnableInterface_Click")
                WaitFor(Function() Ctl(Of Button)("ButEnableInterface").Text = "Enable", 30)
            End If
        Finally
            If znet IsNot Nothing AndAlso Not znet.HasExited Then znet.Kill()
            ' the library's threads outlive Disable: the plug-in is shut down with them
            EndMainForm(frm)
        End Try
    End Sub

    ''' <summary>
    ''' Calls a FrmMain handler as a click does. A modal message box it opens is answered OK by a
    ''' timer on the same thread, and its text kept in dialogs.
    ''' </summary>
    Private Sub Click(handler As String)
        Dim t As New System.Windows.Forms.Timer With {.Interval = 300}
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms
                                   If f IsNot frm AndAlso f.Modal Then
                                       dialogs.Add(f.Text & ": " & String.Join(" ", f.GetType.GetFields(Flags).Where(Function(x) x.FieldType Is GetType(String)).Select(Function(x) x.GetValue(f))))
                                       f.DialogResult = DialogResult.OK
                                       Exit For
                                   End If
                               Next
                           End Sub
        t.Start()
        Try
            GetType(ZUpdate.FrmMain).GetMethod(handler, Flags).Invoke(frm, New Object() {frm, EventArgs.Empty})
        Finally
            t.Stop()
        End Try
    End Sub

    Private Function Ctl(Of T As Control)(name As String) As T
        Return CType(StartTests.Member(frm, name), T)
    End Function

    Private Function LogText() As String
        Return Ctl(Of TextBox)("TxtLog").Text
    End Function

    ''' <summary>Node ids in the stand-in's state file.</summary>
    Private Function StateNodes() As List(Of Integer)
        Return File.ReadAllLines(stateFile).Where(Function(s) s.StartsWith("node ")).Select(Function(s) CInt(s.Split(" "c)(1))).ToList
    End Function

    Private Function StateValue(key As String) As String
        Return File.ReadAllLines(stateFile).First(Function(s) s.StartsWith(key & "=")).Substring(key.Length + 1)
    End Function

    Private Function ListedNodes() As List(Of String)
        Return Ctl(Of ListView)("LstDevices").Items.Cast(Of ListViewItem).Select(Function(i) i.Text).ToList
    End Function

    Private Function GroupsEnabled() As Boolean
        Return Ctl(Of GroupBox)("GroupBoxStep2AddDeviceToBeUpdated").Enabled
    End Function

    <Fact>
    Public Sub AddDevice_IncludesNextFreeNodeAndListsIt()
        Try
            EnableAgainstStandIn()

            Click("ButtonAddDevice_Click")
            Assert.False(GroupsEnabled())
            Assert.True(WaitFor(Function() GroupsEnabled(), 120), "Add did not finish: " & LogText())

            Assert.Equal({1, 2, 3, 4}, StateNodes())
            Assert.Equal({"2", "3", "4"}, ListedNodes())
            Assert.Contains("Node 4 Added", LogText())
        Finally
            DisableAndStop()
        End Try
    End Sub

    <Fact>
    Public Sub AddDevice_FailedCallback_EndsJobAndLeavesControllerUsable()
        Try
            EnableAgainstStandIn("--fail-next")

            Click("ButtonAddDevice_Click")
            Assert.True(WaitFor(Function() GroupsEnabled(), 30), "Add did not end after FAILED: " & LogText())
            Assert.Contains("Add Node Failed reported by controller", LogText())
            Assert.Equal({1, 2, 3}, StateNodes())
            Assert.True(Ctl(Of Button)("ButtonAddDevice").Enabled)

            ' the FAILED callback ended the request: the next Add is not held behind it
            Click("ButtonAddDevice_Click")
            Assert.True(WaitFor(Function() GroupsEnabled(), 30), "second Add did not finish: " & LogText())
            Assert.Equal({1, 2, 3, 4}, StateNodes())
        Finally
            DisableAndStop()
        End Try
    End Sub

    <Fact>
    Public Sub RemoveDevice_ExcludesNodeAndDropsItFromList()
        Try
            EnableAgainstStandIn("--remove-node", "2")

            Click("ButtonRemoveDevice_Click")
            Assert.True(WaitFor(Function() StateNodes().Count = 2 AndAlso ListedNodes().Count = 1 AndAlso GroupsEnabled(), 60), "Remove did not finish: " & LogText())

            Assert.Equal({1, 3}, StateNodes())
            Assert.Equal({"3"}, ListedNodes())
        Finally
            DisableAndStop()
        End Try
    End Sub

    <Fact>
    Public Sub Erase_AfterWarning_LeavesOnlyTheController()
        Try
            EnableAgainstStandIn()

            Click("ButErase_Click")
            Assert.Contains(dialogs, Function(d) d.StartsWith("Erase Warning"))
            Assert.True(WaitFor(Function() GroupsEnabled() AndAlso Ctl(Of GroupBox)("GroupBoxStep1").Enabled, 120), "Erase did not finish: " & LogText())

            Assert.Equal({1}, StateNodes())
            Assert.Empty(ListedNodes())
            Assert.Contains("has been reset to its defaults", LogText())
            Assert.DoesNotContain("defaults failed", LogText())
        Finally
            DisableAndStop()
        End Try
    End Sub

    <Fact>
    Public Sub AddToNetwork_AfterWarning_JoinsAsSecondaryAndListsThatNetwork()
        Try
            ' its own network: node 2; the primary's: controller 1 and node 2 (another model), so it joins as node 3
            EnableAgainstStandIn("--node", "2,0086,0003,0062,1.2,0001,1")

            Click("ButAddToNetwork_Click")
            Assert.Contains(dialogs, Function(d) d.Contains("secondary"))
            Assert.True(WaitFor(Function() LogText().Contains("Done with Add/Remove process"), 180), "Add to Network did not finish: " & LogText())

            Assert.Equal("C0FFEE01", StateValue("home"))
            Assert.Equal("3", StateValue("controller"))
            Assert.Equal({"2"}, ListedNodes())
            Assert.Equal("4096", Ctl(Of ListView)("LstDevices").Items(0).SubItems(2).Text)
            Assert.True(GroupsEnabled())
        Finally
            DisableAndStop()
        End Try
    End Sub

End Class

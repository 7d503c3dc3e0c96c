Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text
Imports System.Threading
Imports ZUpdate.Tests.StartTests

''' <summary>
''' Step 1 and Step 2 of FrmMain: Enable the Z-NET interface against the Z-NET stand-in on 127.0.0.1,
''' the nodes that support firmware update listed, Disable, and sorting the list.
''' </summary>
Public Class EnableTests

    Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic
    Private Shared ReadOnly ExeDir As String = Path.GetDirectoryName(GetType(ZUpdate.FrmMain).Assembly.Location)

    ''' <summary>A running Z-NET stand-in and what it printed.</summary>
    Friend Class StandIn
        Public Port As Integer
        Public StateFile As String
        Public Proc As Process
        Public Output As New StringBuilder

        Public Function Log() As String
            SyncLock Output
                Return Output.ToString
            End SyncLock
        End Function
    End Class

    Private Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim p As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return p
    End Function

    ''' <summary>Starts stubs/ZNet on a free port with the given node specs and waits until it listens.</summary>
    Friend Shared Function StartStandIn(ParamArray nodes() As String) As StandIn
        Return StartStandInWith("", nodes)
    End Function

    ''' <summary>The same with more options of the stand-in (e.g. "--nif-delay 1500"); its input (Proc.StandardInput) takes lines such as "fail 3".</summary>
    Friend Shared Function StartStandInWith(extra As String, ParamArray nodes() As String) As StandIn
        Dim z As New StandIn With {.Port = FreePort()}
        z.StateFile = Path.Combine(Path.GetTempPath, "znet-enable-" & z.Port & ".state")
        Dim exe As String = Path.GetFullPath(Path.Combine(ExeDir, "..", "..", "..", "..", "stubs", "ZNet", "bin", "Debug", "net48", "ZNet.exe"))
        Dim args As New StringBuilder(String.Format("""{0}"" --port {1} --state ""{2}""", exe, z.Port, z.StateFile))
        For Each n As String In nodes
            args.Append(" --node " & n)
        Next
        args.Append(" " & extra)
        Dim psi As New ProcessStartInfo("mono", args.ToString) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardInput = True}
        z.Proc = Process.Start(psi)
        AddHandler z.Proc.OutputDataReceived, Sub(s, e)
                                                  SyncLock z.Output
                                                      z.Output.AppendLine(e.Data)
                                                  End SyncLock
                                              End Sub
        z.Proc.BeginOutputReadLine()
        Dim t As DateTime = DateTime.Now
        Do Until z.Log.Contains("listening on") OrElse DateTime.Now.Subtract(t).TotalSeconds > 20
            Thread.Sleep(50)
        Loop
        Assert.Contains("listening on", z.Log)
        Return z
    End Function

    Friend Shared Sub StopStandIn(z As StandIn)
        If z Is Nothing Then Return
        If Not z.Proc.HasExited Then z.Proc.Kill()
        File.Delete(z.StateFile)
    End Sub

    ''' <summary>
    ''' Z-Wave.ini with one entry of the model (Z-NET unless given) at 127.0.0.1 and the given port (a
    ''' new entry from FrmMain always gets port 2001, which another run may be using).
    ''' </summary>
    Friend Shared Sub WriteIni(port As Integer, Optional model As Integer = 35)
        Dim dir As String = Path.Combine(ExeDir, "Config")
        Directory.CreateDirectory(dir)
        Dim f As String = Path.Combine(dir, "Z-Wave.ini")
        If File.Exists(f & ".bak") Then File.Delete(f & ".bak")
        File.WriteAllText(f, "[Interfaces]" & vbCrLf &
                          "IFace_0_Model=" & model & vbCrLf &
                          "IFace_0_Unique=" & Guid.NewGuid.ToString("N").Substring(0, 12).ToUpper & vbCrLf &
                          "IFace_0_IsMain=True" & vbCrLf &
                          "IFace_0_EthernetIP=127.0.0.1" & vbCrLf &
                          "IFace_0_EthernetPort=" & port & vbCrLf)
        File.SetLastWriteTime(f, DateTime.Now.AddSeconds(1))
    End Sub

    ''' <summary>
    ''' FrmMain loaded with a handle (for Invoke; Show would run Load again and start the timers),
    ''' Z-NET chosen, 127.0.0.1 typed into the IP box.
    ''' </summary>
    Private Shared Function LoadForm(port As Integer) As Form
        WriteIni(port)
        Dim frm As Form = StartTests.LoadMainForm()
        frm.CreateControl()
        Assert.NotEqual(IntPtr.Zero, frm.Handle)
        Ctl(Of ComboBox)(frm, "CmbInterfaces").SelectedItem = "HomeSeer Z-NET Ethernet"
        Ctl(Of TextBox)(frm, "TxtIP").Text = "127.0.0.1"
        Return frm
    End Function

    ''' <summary>Clicks Enable/Disable; the Z-NET warning box is answered OK. Waits until Step 1 is enabled again.</summary>
    Private Shared Function ClickEnable(frm As Form, seconds As Integer) As Boolean
        Dim tmr As New System.Windows.Forms.Timer With {.Interval = 100}
        AddHandler tmr.Tick, Sub()
                                 For Each f As Form In Application.OpenForms
                                     If f IsNot frm AndAlso f.Modal Then
                                         f.DialogResult = DialogResult.OK
                                         Exit For
                                     End If
                                 Next
                             End Sub
        tmr.Start()
        GetType(ZUpdate.FrmMain).GetMethod("ButEnableInterface_Click", Flags).Invoke(frm, New Object() {frm, EventArgs.Empty})
        tmr.Stop()
        Return WaitFor(Function() Ctl(Of GroupBox)(frm, "GroupBoxStep1").Enabled, seconds)
    End Function

    Private Shared Function Rows(frm As Form) As List(Of String)
        Dim l As New List(Of String)
        For Each itm As ListViewItem In Ctl(Of ListView)(frm, "LstDevices").Items
            Dim s As New List(Of String)
            For Each si As ListViewItem.ListViewSubItem In itm.SubItems
                s.Add(si.Text)
            Next
            l.Add(String.Join("|", s))
        Next
        Return l
    End Function

    ''' <summary>
    ''' Leaves the program disabled, the plug-in shut down with the library's threads (they outlive
    ''' Disable), the form disposed and the stand-in stopped.
    ''' </summary>
    Private Shared Sub Finish(frm As Form, z As StandIn)
        Try
            If frm IsNot Nothing AndAlso Ctl(Of Button)(frm, "ButEnableInterface").Text = "Disable" Then ClickEnable(frm, 30)
        Finally
            StopStandIn(z)
            EndMainForm(frm)
        End Try
    End Sub

    <Fact>
    Public Sub Enable_ListsNodesThatSupportFirmwareUpdate()
        Dim z As StandIn = StartStandIn("2,0086,0003,0062,1.2,0001,1", "3,010F,0600,1000,3.25,0002,1")
        Dim frm As Form = Nothing
        Try
            frm = LoadForm(z.Port)
            Assert.True(ClickEnable(frm, 60), "Enable did not finish")

            Assert.Equal("Disable", Ctl(Of Button)(frm, "ButEnableInterface").Text)
            Assert.True(Ctl(Of GroupBox)(frm, "GroupBoxStep2AddDeviceToBeUpdated").Enabled)
            ' node, manufacturer short name, product id, product type, application version
            Assert.Equal({"2|AEON Labs|98|3|1.2", "3|Fibaro|4096|1536|3.25"}, Rows(frm))
        Finally
            Finish(frm, z)
        End Try
    End Sub

    <Fact>
    Public Sub Disable_ClosesConnectionAndReturnsToStep1_EnableAgainWorks()
        Dim z As StandIn = StartStandIn()
        Dim frm As Form = Nothing
        Try
            frm = LoadForm(z.Port)
            Assert.True(ClickEnable(frm, 60), "Enable did not finish")
            Assert.Equal("Disable", Ctl(Of Button)(frm, "ButEnableInterface").Text)

            Assert.True(ClickEnable(frm, 30), "Disable did not finish")
            Assert.Equal("Enable", Ctl(Of Button)(frm, "ButEnableInterface").Text)
            Assert.False(Ctl(Of GroupBox)(frm, "GroupBoxStep2AddDeviceToBeUpdated").Enabled)
            Assert.True(WaitFor(Function() z.Log.Contains("connection closed"), 10), "the connection stayed open")

            ' and Enable works again on the same form
            Assert.True(ClickEnable(frm, 60), "Enable again did not finish")
            Assert.Equal("Disable", Ctl(Of Button)(frm, "ButEnableInterface").Text)
            Assert.Equal(2, Rows(frm).Count)
        Finally
            Finish(frm, z)
        End Try
    End Sub

    <Fact>
    Public Sub Enable_RefusedConnection_ReturnsToStep1()
        Dim frm As Form = LoadForm(FreePort())   ' nothing listens there
        Try
            Assert.True(ClickEnable(frm, 60), "Enable hung on a refused connection")
            Assert.Equal("Enable", Ctl(Of Button)(frm, "ButEnableInterface").Text)
            Assert.True(Ctl(Of Button)(frm, "ButEnableInterface").Enabled)
            Assert.False(Ctl(Of GroupBox)(frm, "GroupBoxStep2AddDeviceToBeUpdated").Enabled)
        Finally
            Finish(frm, Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub Enable_SavedUsbEntryHoldsTheTypedAddress_ZnetEntryBuilt()
        ' a USB entry keeps an Ethernet address too (192.168.0.72 unless one was set)
        Dim ini As String = Path.Combine(ExeDir, "Config", "Z-Wave.ini")
        WriteIni(FreePort(), 32)
        Dim frm As Form = StartTests.LoadMainForm()
        Try
            frm.CreateControl()
            Assert.Equal("USB Z-Wave Interface", Ctl(Of ComboBox)(frm, "CmbInterfaces").SelectedItem)
            Ctl(Of ComboBox)(frm, "CmbInterfaces").SelectedItem = "HomeSeer Z-NET Ethernet"
            Ctl(Of TextBox)(frm, "TxtIP").Text = "127.0.0.1"
            Assert.True(ClickEnable(frm, 60), "Enable did not finish")
            ' a Z-NET entry for the typed address is saved, not the USB entry reused
            Dim saved As String = File.ReadAllText(ini)
            Assert.Contains("IFace_0_Model=35", saved)
            Assert.Contains("IFace_0_EthernetIP=127.0.0.1", saved)
        Finally
            Finish(frm, Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub List_OnlyNodesWithFirmwareClassAndManufacturerId()
        ' node 3 lacks class 7A, node 4 reports manufacturer id 0
        Dim z As StandIn = StartStandIn("2,0086,0003,0062,1.2,0001,1", "3,0086,0003,0062,1.2,0001,0", "4,0000,0003,0062,1.2,0001,1")
        Dim frm As Form = Nothing
        Try
            frm = LoadForm(z.Port)
            Assert.True(ClickEnable(frm, 60), "Enable did not finish")
            Dim r As List(Of String) = Rows(frm)
            Assert.Equal(1, r.Count)
            Assert.StartsWith("2|", r(0))
        Finally
            Finish(frm, z)
        End Try
    End Sub

    <Fact>
    Public Sub List_NodeInfoArrivingAfterTheRequestResponse_NodeStillListed()
        ' a real controller answers REQUEST_NODE_INFO at once; the node's information frame follows later
        Dim z As StandIn = StartStandInWith("--nif-delay 1500", "2,0086,0003,0062,1.2,0001,1")
        Dim frm As Form = Nothing
        Try
            frm = LoadForm(z.Port)
            Assert.True(ClickEnable(frm, 120), "Enable did not finish")
            Dim r As List(Of String) = Rows(frm)
            Assert.Equal(1, r.Count)
            Assert.StartsWith("2|", r(0))
        Finally
            Finish(frm, z)
        End Try
    End Sub

    <Fact>
    Public Sub ColumnClick_SortsByTheColumnText()
        Dim frm As Form = StartTests.LoadMainForm()
        frm.CreateControl()
        Try
            Dim lst As ListView = Ctl(Of ListView)(frm, "LstDevices")
            Assert.NotEqual(IntPtr.Zero, lst.Handle)
            lst.Items.Clear()
            For Each n As String() In {New String() {"9", "b", "2.0"}, New String() {"10", "c", "1.5"}, New String() {"2", "a", "3.1"}}
                lst.Items.Add(New ListViewItem(n))
            Next
            Dim click As MethodInfo = GetType(ZUpdate.FrmMain).GetMethod("LstDevices_ColumnClick", Flags)

            click.Invoke(frm, New Object() {lst, New ColumnClickEventArgs(2)})
            Assert.Equal({"10", "9", "2"}, From i As ListViewItem In lst.Items Select i.Text)

            ' text order, so node "10" comes before "2"
            click.Invoke(frm, New Object() {lst, New ColumnClickEventArgs(0)})
            Assert.Equal({"10", "2", "9"}, From i As ListViewItem In lst.Items Select i.Text)
        Finally
            Finish(frm, Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub Enable_NamesListedMakersAndControllerLibrarySdk()
        ' 0x0159 is in the manufacturer list but not among the program's own 20; 0xFFF0 is in no list
        Dim z As StandIn = StartStandIn("10,0159,0003,0062,1.2,0001,1", "11,FFF0,0003,0062,1.2,0001,1")
        Dim frm As Form = Nothing
        Try
            frm = LoadForm(z.Port)
            Assert.True(ClickEnable(frm, 60), "Enable did not finish")
            Assert.Equal({"10|Goap|98|3|1.2", "11|Unknown|98|3|1.2"}, Rows(frm))
            ' the stand-in reports library "Z-Wave 4.54"; ZW_Versions.dat gives its SDK
            Dim log As String = Ctl(Of TextBox)(frm, "TxtLog").Text
            Assert.Contains("Z-Wave PC Controller Library Version: Z-Wave 4.54 (ZDK 6.51.10)", log)
            Assert.DoesNotContain("ZW_Versions.dat", log)
            Assert.DoesNotContain("Version Information file", log)
        Finally
            Finish(frm, z)
        End Try
    End Sub

End Class

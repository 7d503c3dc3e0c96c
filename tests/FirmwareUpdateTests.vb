Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text
Imports System.Threading
Imports ZUpdate.Tests.StartTests

''' <summary>
''' Step 2 to Step 4 of FrmMain: check devices, pick a firmware file, Start Update against the Z-NET
''' stand-in on 127.0.0.1 (which keeps the images it receives), Abort, and the version refresh.
''' </summary>
Public Class FirmwareUpdateTests

    Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic
    Private Shared ReadOnly ExeDir As String = Path.GetDirectoryName(GetType(ZUpdate.FrmMain).Assembly.Location)
    ' manufacturer 0086, product id 0062, product type 0003 in decimal, as LstDevices_ItemChecked names the folder
    Private Shared ReadOnly UpdDir As String = Path.Combine(ExeDir, "updates", "134_98_3")
    Private Const Kind As String = "0086,0003,0062,1.2,0001,1"

    Private Class StandIn
        Public Port As Integer
        Public Proc As Process
        Public ImageDir As String
        Public StateFile As String
        Public Output As New StringBuilder

        Public Function Log() As String
            SyncLock Output
                Return Output.ToString
            End SyncLock
        End Function

        Public Function Image(node As Integer) As Byte()
            Dim f As String = Path.Combine(ImageDir, "node" & node & ".bin")
            Return If(File.Exists(f), File.ReadAllBytes(f), Nothing)
        End Function
    End Class

    ''' <summary>The form and the stand-in of one test, and the message boxes the form showed.</summary>
    Private Class Run
        Public Frm As Form
        Public Z As StandIn
        Public Messages As New List(Of String)
        Public DialogFile As String
    End Class

    Private Shared Function StartStandIn(extra As String, ParamArray nodes() As String) As StandIn
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim z As New StandIn With {.Port = CType(l.LocalEndpoint, IPEndPoint).Port}
        l.Stop()
        z.ImageDir = Path.Combine(Path.GetTempPath, "znet-fw-" & z.Port)
        z.StateFile = z.ImageDir & ".state"
        If Directory.Exists(z.ImageDir) Then Directory.Delete(z.ImageDir, True)
        Dim exe As String = Path.GetFullPath(Path.Combine(ExeDir, "..", "..", "..", "..", "stubs", "ZNet", "bin", "Debug", "net48", "ZNet.exe"))
        Dim args As New StringBuilder(String.Format("""{0}"" --port {1} --image-dir ""{2}"" --state ""{3}"" {4}", exe, z.Port, z.ImageDir, z.StateFile, extra))
        For Each n As String In nodes
            args.Append(" --node " & n)
        Next
        z.Proc = Process.Start(New ProcessStartInfo("mono", args.ToString) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        AddHandler z.Proc.OutputDataReceived, Sub(s, e)
                                                  SyncLock z.Output
                                                      z.Output.AppendLine(e.Data)
                                                  End SyncLock
                                              End Sub
        z.Proc.BeginOutputReadLine()
        Assert.True(WaitFor(Function() z.Log.Contains("listening on"), 20), "stand-in did not start")
        Return z
    End Function

    Private Shared Function LogText(r As Run) As String
        Return Ctl(Of TextBox)(r.Frm, "TxtLog").Text
    End Function

    ''' <summary>
    ''' Runs a handler while a test-side timer answers the modal windows it opens: a message box is
    ''' noted and closed with OK; the open-file dialog gets r.DialogFile typed in and its Open button
    ''' pressed (Cancel when no file is set, or after three tries). The button is pressed after the tick, and
    ''' message boxes are answered first, so that one that the dialog itself opens is answered by a later tick.
    ''' </summary>
    Private Shared Sub Answering(r As Run, act As Action)
        Dim tmr As New System.Windows.Forms.Timer With {.Interval = 100}
        Dim tries As Integer = 0
        AddHandler tmr.Tick, Sub()
                                 For Each f As Form In Application.OpenForms
                                     If f.GetType.Name = "MessageBoxForm" AndAlso f.Visible AndAlso f.DialogResult = DialogResult.None Then
                                         r.Messages.Add(CStr(StartTests.Member(f, "msgbox_text")))
                                         f.DialogResult = DialogResult.OK
                                         Return
                                     End If
                                 Next
                                 Dim dlg As OpenFileDialog = Ctl(Of OpenFileDialog)(r.Frm, "DlgSelectHexFile")
                                 Dim df As Form = CType(StartTests.Member(dlg, "form", GetType(FileDialog)), Form)
                                 If df IsNot Nothing AndAlso df.Visible Then
                                     If r.DialogFile Is Nothing OrElse tries >= 3 Then
                                         df.DialogResult = DialogResult.Cancel
                                     Else
                                         tries += 1
                                         CType(StartTests.Member(dlg, "fileNameComboBox", GetType(FileDialog)), ComboBox).Text = r.DialogFile
                                         df.BeginInvoke(New MethodInvoker(AddressOf CType(StartTests.Member(dlg, "openSaveButton", GetType(FileDialog)), Button).PerformClick))
                                     End If
                                 End If
                             End Sub
        tmr.Start()
        Try
            act()
        Finally
            tmr.Stop()
        End Try
    End Sub

    ''' <summary>Z-Wave.ini naming the stand-in, FrmMain loaded, Enable clicked and finished.</summary>
    Private Shared Function Enable(z As StandIn) As Run
        Dim ini As String = Path.Combine(ExeDir, "Config", "Z-Wave.ini")
        Directory.CreateDirectory(Path.GetDirectoryName(ini))
        If File.Exists(ini & ".bak") Then File.Delete(ini & ".bak")
        File.WriteAllText(ini, "[Interfaces]" & vbCrLf & "IFace_0_Model=35" & vbCrLf & "IFace_0_Unique=" & Guid.NewGuid.ToString & vbCrLf &
                          "IFace_0_IsMain=True" & vbCrLf & "IFace_0_EthernetIP=127.0.0.1" & vbCrLf & "IFace_0_EthernetPort=" & z.Port & vbCrLf)
        File.SetLastWriteTime(ini, DateTime.Now.AddSeconds(1))
        Dim r As New Run With {.Z = z, .Frm = StartTests.LoadMainForm()}
        ' a handle for Invoke; Show would raise Load again and start the licence timer
        Assert.NotEqual(IntPtr.Zero, r.Frm.Handle)
        Ctl(Of ComboBox)(r.Frm, "CmbInterfaces").SelectedItem = "HomeSeer Z-NET Ethernet"
        Ctl(Of TextBox)(r.Frm, "TxtIP").Text = "127.0.0.1"
        Try
            ClickEnable(r)
            Assert.Equal("Disable", Ctl(Of Button)(r.Frm, "ButEnableInterface").Text)
        Catch
            Finish(r, Nothing)   ' the test gets no Run to finish
            Throw
        End Try
        r.Messages.Clear()  ' the Z-NET warning
        Return r
    End Function

    ''' <summary>Runs one of FrmMain's button handlers as a click does.</summary>
    Private Shared Sub Click(r As Run, handler As String)
        GetType(ZUpdate.FrmMain).GetMethod(handler, Flags).Invoke(r.Frm, New Object() {r.Frm, EventArgs.Empty})
    End Sub

    Private Shared Sub ClickEnable(r As Run)
        Answering(r, Sub() Click(r, "ButEnableInterface_Click"))
        Assert.True(WaitFor(Function() Ctl(Of GroupBox)(r.Frm, "GroupBoxStep1").Enabled, 120), "Enable/Disable did not finish")
    End Sub

    ''' <summary>Leaves the interface disabled, the plug-in shut down, the stand-in stopped and the updates folder empty.</summary>
    Private Shared Sub Finish(r As Run, z As StandIn)
        Try
            If r IsNot Nothing AndAlso Ctl(Of Button)(r.Frm, "ButEnableInterface").Text = "Disable" Then ClickEnable(r)
        Finally
            If r IsNot Nothing Then EndMainForm(r.Frm)
            If z IsNot Nothing AndAlso Not z.Proc.HasExited Then z.Proc.Kill() : z.Proc.WaitForExit(5000)
            If z IsNot Nothing AndAlso Directory.Exists(z.ImageDir) Then Directory.Delete(z.ImageDir, True)
            If z IsNot Nothing AndAlso File.Exists(z.StateFile) Then File.Delete(z.StateFile)
            If Directory.Exists(UpdDir) Then Directory.Delete(UpdDir, True)
        End Try
    End Sub

    Private Shared Function Row(r As Run, node As Integer) As ListViewItem
        For Each itm As ListViewItem In Ctl(Of ListView)(r.Frm, "LstDevices").Items
            If itm.Text = node.ToString Then Return itm
        Next
        Return Nothing
    End Function

    ''' <summary>Checks the rows of the given nodes one by one (LstDevices_ItemChecked runs for each).</summary>
    Private Shared Sub Check(r As Run, ParamArray nodes() As Integer)
        Answering(r, Sub()
                         For Each n As Integer In nodes
                             Row(r, n).Checked = True
                         Next
                     End Sub)
    End Sub

    Private Shared Sub PickFile(r As Run, name As String)
        Dim cmb As ComboBox = Ctl(Of ComboBox)(r.Frm, "CmbFiles")
        Answering(r, Sub() cmb.SelectedIndex = cmb.Items.IndexOf(name))
    End Sub

    Friend Shared Function Image(size As Integer, seed As Integer) As Byte()
        Dim b(size - 1) As Byte
        Dim rnd As New Random(seed)
        rnd.NextBytes(b)
        Return b
    End Function

    ''' <summary>The image as Intel HEX text, 16 data bytes a record from address 0.</summary>
    Friend Shared Function IntelHex(img As Byte()) As String
        Dim sb As New StringBuilder
        For a As Integer = 0 To img.Length - 1 Step 16
            Dim n As Integer = Math.Min(16, img.Length - a)
            Dim sum As Integer = n + (a >> 8) + (a And 255)
            sb.AppendFormat(":{0:X2}{1:X4}00", n, a)
            For i As Integer = a To a + n - 1
                sb.Append(img(i).ToString("X2"))
                sum += img(i)
            Next
            sb.AppendFormat("{0:X2}" & vbCrLf, (256 - (sum And 255)) And 255)
        Next
        sb.Append(":00000001FF" & vbCrLf)
        Return sb.ToString
    End Function

    Private Shared Function StartUpdate(r As Run) As Boolean
        If Not Ctl(Of GroupBox)(r.Frm, "GroupBoxStep4UpdateDevice").Enabled Then Return False
        Click(r, "ButStartUpdate_Click")
        Return True
    End Function

    ''' <summary>Waits for the batch and the version refresh after it (UpdateVersionsTH) to end.</summary>
    Private Shared Function WaitDone(r As Run, seconds As Integer) As Boolean
        Return WaitFor(Function() LogText(r).Contains("Version updates complete."), seconds)
    End Function

    <Fact>
    Public Sub StartUpdate_TwoNodesOfOneKind_HexImageStoredAndNewVersionsListed()
        Dim z As StandIn = StartStandIn("", "2," & Kind, "3," & Kind)
        Dim r As Run = Nothing
        Try
            Dim img As Byte() = Image(4000, 1)
            Directory.CreateDirectory(UpdDir)
            File.WriteAllText(Path.Combine(UpdDir, "fw.hex"), IntelHex(img))
            r = Enable(z)

            Check(r, 2, 3)
            Assert.Empty(r.Messages)
            Dim cmb As ComboBox = Ctl(Of ComboBox)(r.Frm, "CmbFiles")
            Assert.Equal({"Select File...", "fw.hex"}, cmb.Items.Cast(Of Object).Select(Function(o) o.ToString))
            PickFile(r, "fw.hex")
            Assert.True(StartUpdate(r), "Step 4 not enabled after picking a file")

            Assert.True(WaitDone(r, 200), "the update did not finish: " & LogText(r) & z.Log)
            Assert.Equal(img, z.Image(2))
            Assert.Equal(img, z.Image(3))
            Dim log As String = LogText(r)
            Assert.Contains("Update for node 2 complete", log)
            Assert.Contains("Update for node 3 complete", log)
            Assert.DoesNotContain("Timeout", log)
            Assert.Equal("1.3", Row(r, 2).SubItems(4).Text)
            Assert.Equal("1.3", Row(r, 3).SubItems(4).Text)
            Assert.Equal("Updates Complete", Ctl(Of Label)(r.Frm, "LblStatus").Text)
            Dim all As ProgressBar = Ctl(Of ProgressBar)(r.Frm, "ProgressAll")
            Dim dev As ProgressBar = Ctl(Of ProgressBar)(r.Frm, "ProgressDevice")
            Assert.Equal(all.Maximum, all.Value)
            Assert.Equal(img.Length, dev.Maximum)
            Assert.Equal(dev.Maximum, dev.Value)
            Assert.Contains("node 2 mfg=0086 type=0003 id=0062 version=1.3", File.ReadAllText(z.StateFile))
        Finally
            Finish(r, z)
        End Try
    End Sub

    <Fact>
    Public Sub StartUpdate_NodeUncheckedWhileBatchRuns_BatchGoesOnWithItsNodes()
        Dim z As StandIn = StartStandIn("", "2," & Kind, "3," & Kind)
        Dim r As Run = Nothing
        Try
            Dim img As Byte() = Image(3000, 7)
            Directory.CreateDirectory(UpdDir)
            File.WriteAllText(Path.Combine(UpdDir, "fw.hex"), IntelHex(img))
            r = Enable(z)
            Check(r, 2, 3)
            PickFile(r, "fw.hex")
            Assert.True(StartUpdate(r))
            Assert.True(WaitFor(Function() LogText(r).Contains("Starting firmware update for node 2"), 30), LogText(r))
            Answering(r, Sub() Row(r, 3).Checked = False)

            Assert.True(WaitDone(r, 200), "the update did not finish: " & LogText(r))
            Assert.Equal(img, z.Image(2))
            Assert.Equal(img, z.Image(3))
        Finally
            Finish(r, z)
        End Try
    End Sub

    <Fact>
    Public Sub ItemChecked_RefusesNodeWithoutFirmwareClassAndMixedKinds()
        ' node 3 is another product; node 4 lacks class 7A (not listed: its row stands in for a stale list)
        Dim z As StandIn = StartStandIn("", "2," & Kind, "3,010F,0600,1000,3.25,0002,1", "4,0086,0003,0062,1.2,0001,0")
        Dim r As Run = Nothing
        Try
            Directory.CreateDirectory(UpdDir)
            File.WriteAllText(Path.Combine(UpdDir, "a.hex"), IntelHex(Image(2000, 2)))
            r = Enable(z)
            Dim lst As ListView = Ctl(Of ListView)(r.Frm, "LstDevices")
            Dim cmb As ComboBox = Ctl(Of ComboBox)(r.Frm, "CmbFiles")
            Dim step3 As GroupBox = Ctl(Of GroupBox)(r.Frm, "GroupBoxStep3SelectFile")

            lst.Items.Add(New ListViewItem({"4", "", "98", "3", "1.2"}))
            Check(r, 4)
            Assert.Equal({"This device does not support firmware updates."}, r.Messages)
            Assert.False(step3.Enabled)
            Assert.Equal(0, cmb.Items.Count)
            Answering(r, Sub() Row(r, 4).Checked = False)
            r.Messages.Clear()

            Check(r, 2, 3)
            Assert.Equal({"All selected items must be of the same type."}, r.Messages)
            Assert.False(Row(r, 3).Checked)
            Assert.True(Row(r, 2).Checked)
            ' the list is rebuilt from node 2 alone, with the files of its folder
            Assert.True(step3.Enabled)
            Assert.Equal({"Select File...", "a.hex"}, cmb.Items.Cast(Of Object).Select(Function(o) o.ToString))
            Assert.Equal({"2"}, CType(StartTests.Member(r.Frm, "ItemsToProgram"), ArrayList).Cast(Of Object).Select(Function(o) StartTests.Member(o, "nodeid").ToString))
        Finally
            Finish(r, z)
        End Try
    End Sub

    <Fact>
    Public Sub StartUpdate_GblImage_SentAsRawBytes()
        Dim z As StandIn = StartStandIn("", "2," & Kind)
        Dim r As Run = Nothing
        Try
            ' bytes that are not Intel HEX text: only the .gbl branch sends them as they are
            Dim img As Byte() = Image(1500, 3)
            Directory.CreateDirectory(UpdDir)
            File.WriteAllBytes(Path.Combine(UpdDir, "fw.gbl"), img)
            r = Enable(z)
            Check(r, 2)
            PickFile(r, "fw.gbl")
            Assert.True(StartUpdate(r))
            Assert.True(WaitDone(r, 120), "the update did not finish: " & LogText(r))
            Assert.Equal(img, z.Image(2))
            Assert.Equal("1.3", Row(r, 2).SubItems(4).Text)
        Finally
            Finish(r, z)
        End Try
    End Sub

    <Fact>
    Public Sub SelectFile_HecImageOfAnotherRun_DecryptedAndSent()
        Dim z As StandIn = StartStandIn("", "2," & Kind)
        Dim r As Run = Nothing
        Dim hec As String = Path.Combine(Path.GetTempPath, "znet-fw-" & z.Port & ".hec")
        Try
            Dim img As Byte() = Image(2500, 4)
            ' Encrypted the way the program's own EncryptData does it, with the key the program holds and
            ' the tables of a run made before this one (the form below makes its own when it loads).
            Dim asm As Assembly = GetType(ZUpdate.FrmMain).Assembly
            Activator.CreateInstance(asm.GetType("ZUpdate.HSCompWebTable"), True)
            Dim util As Type = asm.GetType("ZUpdate.Util")
            Dim key As String = String.Concat(Enumerable.Range(1, 9).Select(Function(i) StartTests.Member(Nothing, "s" & i, util)))
            Dim text As String = CStr(asm.GetType("ZUpdate.CryptoAPI").GetMethod("EncryptData", Flags).Invoke(Nothing, New Object() {IntelHex(img), key, "", ""}))
            Assert.StartsWith("HSENC2", text)
            File.WriteAllText(hec, text)
            Thread.Sleep(1100)

            r = Enable(z)
            Check(r, 2)
            ' "Select File...": the open dialog is cancelled first, then the file is chosen in it
            PickFile(r, "Select File...")
            Assert.False(Ctl(Of GroupBox)(r.Frm, "GroupBoxStep4UpdateDevice").Enabled)
            Ctl(Of ComboBox)(r.Frm, "CmbFiles").SelectedIndex = -1
            r.DialogFile = hec
            ' the dialog opens where Mono's file dialog was last used, which may be gone
            Ctl(Of OpenFileDialog)(r.Frm, "DlgSelectHexFile").InitialDirectory = Path.GetTempPath
            PickFile(r, "Select File...")
            Assert.True(hec = Ctl(Of Label)(r.Frm, "LblFileSelected").Text, "not chosen in the open dialog: " & String.Join(" | ", r.Messages))
            Assert.True(StartUpdate(r))
            Assert.True(WaitDone(r, 120), "the update did not finish: " & LogText(r))
            Assert.Equal(img, z.Image(2))
        Finally
            Finish(r, z)
            File.Delete(hec)
        End Try
    End Sub

    <Fact>
    Public Sub StartUpdate_RequestRefusedByNode_LoggedAndBatchEnds()
        ' node 2 reports firmware id 0001 but takes only images for firmware 0002
        Dim z As StandIn = StartStandIn("", "2,0086,0003,0062,1.2,0001/0002,1")
        Dim r As Run = Nothing
        Try
            Directory.CreateDirectory(UpdDir)
            File.WriteAllText(Path.Combine(UpdDir, "fw.hex"), IntelHex(Image(2000, 5)))
            r = Enable(z)
            Check(r, 2)
            PickFile(r, "fw.hex")
            Assert.True(StartUpdate(r))
            Assert.True(WaitFor(Function() LogText(r).Contains("Update request for node 2: MFG ID and Firmware ID combination invalid"), 30), LogText(r))
            ' the node asks for nothing, so the 60-s watchdog ends the node
            Assert.True(WaitDone(r, 100), LogText(r))
            Assert.Contains("Timeout, device has stopped requesting data, update for node 2 aborted.", LogText(r))
            Assert.Null(z.Image(2))
            Assert.Equal("1.2", Row(r, 2).SubItems(4).Text)
            Assert.DoesNotContain("fragment 1 ok", z.Log)
        Finally
            Finish(r, z)
        End Try
    End Sub

    <Fact>
    Public Sub Abort_StopsSendingAndShowsAborted()
        ' a node that waits 8 s for a fragment before asking again (the program's first one takes ~6 s)
        Dim z As StandIn = StartStandIn("--fragment-timeout 8000", "2," & Kind)
        Dim r As Run = Nothing
        Try
            Directory.CreateDirectory(UpdDir)
            File.WriteAllText(Path.Combine(UpdDir, "big.hex"), IntelHex(Image(60000, 6)))
            r = Enable(z)
            Check(r, 2)
            PickFile(r, "big.hex")
            Assert.True(StartUpdate(r))
            Dim dev As ProgressBar = Ctl(Of ProgressBar)(r.Frm, "ProgressDevice")
            Assert.True(WaitFor(Function() dev.Value > 0, 30), "no fragment was sent")
            Click(r, "ButAbort_Click")

            Assert.True(WaitFor(Function() Ctl(Of Label)(r.Frm, "LblStatus").Text = "Aborted", 15), "label: " & Ctl(Of Label)(r.Frm, "LblStatus").Text)
            Thread.Sleep(500)
            Dim sent As Integer = z.Log.Split({" ok, "}, StringSplitOptions.None).Length
            Assert.True(WaitFor(Function() z.Log.Contains("no fragment"), 15), "the program kept sending")
            Assert.Equal(sent, z.Log.Split({" ok, "}, StringSplitOptions.None).Length)
            Assert.Null(z.Image(2))
            Assert.Equal(0, Ctl(Of ProgressBar)(r.Frm, "ProgressAll").Value)
            Assert.True(Ctl(Of Button)(r.Frm, "ButStartUpdate").Enabled)
            Assert.True(Ctl(Of GroupBox)(r.Frm, "GroupBoxStep4UpdateDevice").Enabled)
        Finally
            Finish(r, z)
        End Try
    End Sub

End Class

Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>
''' The controllers page's Actions list under the controller stand-in: progress messages on the page, Test Node
''' Connectivity, Optimize, making another controller primary, Back Up and Restore; the interface's name, and the
''' controller's log on its console.
''' </summary>
Partial Public Class PluginHostTests

    ''' <summary>Runs a with the console captured, where the controller stand-in writes the plug-in's log; returns that log.</summary>
    Private Shared Function HostLog(a As Action) As String
        ' Console.Out is saved before it is replaced so the Finally block can restore it even when
        ' a throws, and the writer is wrapped in TextWriter.Synchronized so that writes arriving
        ' from several threads reach w one at a time.
        Dim was As TextWriter = Console.Out, w As New StringWriter
        Console.SetOut(TextWriter.Synchronized(w))
        Try
            a()
        Finally
            Console.SetOut(was)
        End Try
        ' The text is read only after the console has been restored, so nothing more can be
        ' written to w.
        Return w.ToString
    End Function

    ''' <summary>
    ''' Runs action op of the interface's Actions list as a browser does: the choice, then its form (with the given
    ''' fields) posted by Confirm when asked and by START, then the page's refresh posts until the action has ended.
    ''' Returns the answers to the refresh posts.
    ''' </summary>
    Private Function RunAction(u As String, op As Integer, Optional fields As String = "", Optional confirm As Boolean = False) As String
        ' The Actions list's choice is posted first, as a browser would post it; for example, u =
        ' "X1" and op = 11 give "id=OpSelect_X1&OpSelect_X1=11".
        Post("ZWaveControllers", String.Format("id=OpSelect_{0}&OpSelect_{0}={1}", u, op))
        ' When confirm is set, CONFIRM is posted before GO. Each post starts with fields, which
        ' must end in "&" as every caller's File_ field does.
        For Each b As String In If(confirm, {"CONFIRM", "GO"}, {"GO"})
            ' For example, b = "GO", u = "X1", op = 24 and fields = "File_X1=PluginHostTests&"
            ' give "File_X1=PluginHostTests&OpSelect_X1=24&id=GO_X1-24&GO_X1-24=Submit".
            Post("ZWaveControllers", String.Format("{2}OpSelect_{0}={1}&id={3}_{0}-{1}&{3}_{0}-{1}=Submit", u, op, fields, b))
        Next
        Dim answers As New Text.StringBuilder
        ' Every refresh answer is appended to answers, so the result keeps each progress message
        ' and not only the last one. Polling stops at the first answer that contains networks_div.
        ' If that never comes within the WaitFor limit, the failure message carries Z.Log.
        Assert.True(StartTests.WaitFor(Function() answers.Append(Post("ZWaveControllers", "action=updatetime")).ToString.Contains("networks_div"), 120), "action " & op & " did not end; the Z-NET stand-in's log:" & vbCrLf & Z.Log)
        Return answers.ToString
    End Function

    <Fact>
    Public Sub Enable_InterfaceGivenAName_KeepsItAndTheControllerLogsWithoutExceptions()
        Start()
        Try
            ' The interface's name must reach both the console log and the ini file's IFace_0_Name
            ' entry.
            Dim log As String = HostLog(Sub() EnableFromControllersPage("Kitchen"))
            Assert.Contains("Z-Wave: Initializing Z-Wave interface Kitchen (Ethernet Interface)", log)
            Assert.Contains("Z-Wave: Initialization Done.", log)
            Assert.DoesNotContain("Exception", log)
            Assert.Contains("IFace_0_Name=Kitchen", File.ReadAllText(Ini))
            Assert.Contains("Kitchen", Page("ZWaveControllers"))
        Finally
            Finish()
        End Try
    End Sub

    <Fact>
    Public Sub ImportAndScan_RunAgain_KeepsTheNodesDevices()
        Start()
        Try
            Dim u As String = EnableFromControllersPage()
            ImportAndScan(u)
            ' The device ref is taken after the first scan so that the second scan can be compared
            ' against it.
            Dim ref As Integer = DeviceRefOfNode(2)
            ' the second scan finds node 2's stored root device by its node id and keeps it
            Dim log As String = HostLog(Sub() ImportAndScan(u))
            ' An unchanged ref means the device was found again and kept, not created anew.
            Assert.Equal(ref, DeviceRefOfNode(2))
            Assert.DoesNotContain("Created the root device", log)
        Finally
            Finish()
        End Try
    End Sub

    <Fact>
    Public Sub TestConnectivity_ListsEachNodesAnswerOnThePage()
        Start()
        Try
            Dim u As String = EnableFromControllersPage()
            ImportAndScan(u)
            ' appenddiv answers add each node's message to the page, and the returned text holds
            ' them all.
            Dim a As String = RunAction(u, 11)
            Assert.Contains("""ZWC_Func"":""appenddiv=""", a)
            Assert.Contains("2 nodes will be contacted.", a)
            Assert.Contains("Node 2 (unknown) Successfully contacted.", a)
            Assert.Contains("Node 3 (unknown) Successfully contacted.", a)
            Assert.Contains("Finished!", a)
        Finally
            Finish()
        End Try
    End Sub

    <Fact>
    Public Sub Optimize_AndFullOptimize_UpdateEachNodesNeighboursAndRoutesWithoutError()
        Start()
        Try
            Dim u As String = EnableFromControllersPage()
            ImportAndScan(u)
            ' Both optimize actions run in turn on the same network, so the later count of node
            ' 2's neighbour updates is two, one from each run.
            For Each op As Integer In {12, 13}
                Dim a As String = ""
                ' The variable a is assigned inside the lambda so that the refresh answers and the
                ' console log both come from the same run.
                Dim log As String = HostLog(Sub() a = RunAction(u, op))
                Assert.DoesNotContain("zwave_errormessage", a)
                Assert.Contains("Node 3 Neighbor Status: 2 Neighbors: 1, 2", a)
                Assert.Contains("Z-Wave: Optimization complete.", log)
            Next
            Assert.Equal(2, Regex.Matches(Z.Log, "neighbour update of node 2: done").Count)
            Assert.Contains("<< 06 00 46 03 01", Z.Log)      ' ASSIGN RETURN ROUTE node 3 -> 1, the full optimize's
        Finally
            Finish()
        End Try
    End Sub

    <Fact>
    Public Sub MakePrimary_NewControllerTakesThePrimaryRole()
        Start()
        Try
            Dim u As String = EnableFromControllersPage()
            Dim a As String = ""
            ' This action asks for confirmation, so CONFIRM is posted before GO.
            Dim log As String = HostLog(Sub() a = RunAction(u, 18, confirm:=True))
            Assert.DoesNotContain("zwave_errormessage", a)
            Assert.Contains("Finished.", a)
            Assert.Contains("DONE - Replication Send Operation is Complete.", log)
            Dim state As String = File.ReadAllText(Z.StateFile)
            ' The state file describes the network after the hand-over: its caps value and a node
            ' 4 whose kind is controller.
            Assert.Contains("caps=11", state)
            Assert.Contains("node 4 mfg=0000 type=0001 id=0001 version=4.54 fwid=0000 fw=0 kind=controller", state)
        Finally
            Finish()
        End Try
    End Sub

    <Fact>
    Public Sub BackUpThenRestore_TheErasedInterfaceGetsItsNetworkBack()
        ' Back Up writes its file under a Data folder beside the ZUpdate assembly; the path is
        ' built here so that the Finally block can delete it.
        Dim data As String = Path.Combine(Path.GetDirectoryName(GetType(ZUpdate.FrmMain).Assembly.Location), "Data")
        Dim backup As String = Path.Combine(data, "Z-Wave", "PluginHostTests.ZWave")
        Start()
        Try
            Dim u As String = EnableFromControllersPage()
            ' The file name is given without an extension, and the file is saved with .ZWave
            ' added.
            Dim a As String = RunAction(u, 24, String.Format("File_{0}=PluginHostTests&", u))
            Assert.Contains("PluginHostTests.ZWave.  Please wait...", a)
            Assert.Contains("Done!", a)
            ' Line breaks are turned into "|" so the whole file can be compared as one string: the
            ' home id, a line holding 1, then one line for each of nodes 1, 2 and 3.
            Assert.Equal("DEADBEEF|1|1,211,156,1,2,2,1|2,211,22,1,4,16,1|3,211,22,1,4,16,1|", File.ReadAllText(backup).Replace(vbCrLf, "|"))

            ' Restore takes the full file name and asks for confirmation.
            a = RunAction(u, 25, String.Format("File_{0}=PluginHostTests.ZWave&", u), confirm:=True)
            Assert.DoesNotContain("zwave_errormessage", a)
            Assert.Contains("Restore of node information COMPLETE.", a)
            ' The controller is reset first, and then the home id and the nodes' data come back
            ' from the file.
            Assert.Contains("reset to default", Z.Log)
            Dim state As String = File.ReadAllText(Z.StateFile)
            Assert.Contains("home=DEADBEEF", state)
            Assert.Contains("node 2 mfg=0086", state)
            Assert.Contains("node 3 mfg=010F", state)
        Finally
            Finish()
            If Directory.Exists(data) Then Directory.Delete(data, True)     ' Back Up made it
        End Try
    End Sub

    <Fact>
    Public Sub Restore_FileWithAShortHomeId_RefusedBeforeTheInterfaceIsErased()
        Dim data As String = Path.Combine(Path.GetDirectoryName(GetType(ZUpdate.FrmMain).Assembly.Location), "Data")
        Directory.CreateDirectory(Path.Combine(data, "Z-Wave"))
        ' This home id has seven hex digits, one fewer than DEADBEEF.
        File.WriteAllText(Path.Combine(data, "Z-Wave", "Short.ZWave"), "DEADBEE" & vbCrLf & "1" & vbCrLf & "2,211,22,1,4,16,1" & vbCrLf)
        Start()
        Try
            Dim u As String = EnableFromControllersPage()
            Dim a As String = RunAction(u, 25, String.Format("File_{0}=Short.ZWave&", u), confirm:=True)
            Assert.Contains("Error reading controller information from file", a)
            ' The absence of any reset in the log shows the file was refused before the interface
            ' was erased.
            Assert.DoesNotContain("reset to default", Z.Log)
        Finally
            Finish()
            ' This removes the hand-written file together with its folder.
            If Directory.Exists(data) Then Directory.Delete(data, True)
        End Try
    End Sub

End Class

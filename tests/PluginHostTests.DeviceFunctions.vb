''' <summary>
''' The device page's node functions and options under the controller stand-in: each started by the post of its control
''' (a button posts the page's form, the device's ref first, then its id), handed to ConfigDevicePost as the controller
''' does it, and run to its end; the page built again shows the outcome.
''' </summary>
Partial Public Class PluginHostTests

    ''' <summary>A button of the device page pressed (with the form's other fields, if any); returns the page built again.</summary>
    Private Function Press(ref As Integer, id As String, Optional fields As String = "") As String
        Return NodePage(ref, "ref=" & ref & fields & "&id=" & id & "&" & id & "=Submit")
    End Function

    <Fact>
    Public Sub DevicePage_NodeFunctions_EachStartedByItsButton_EndWithTheirMessages()
        Start()
        Try
            ImportAndScan(EnableFromControllersPage())
            Dim ref As Integer = DeviceRefOfNode(2)
            Dim pg As String = NodePage(ref)
            For Each id As String In {"Rescan", "Remove", "Replace", "Optimize_Light", "Optimize_Regular", "Optimize_Full", "Find_Best_Interface", "AuditStart_" & ref}
                Assert.Contains("id=""" & id & """", pg)
            Next

            Assert.Contains("Successfully sent a frame to node 2", Press(ref, "Optimize_Light"))
            Assert.Contains("<b>Optimization succeeded</b>", Press(ref, "Optimize_Regular"))
            Assert.Contains("<b>Optimization succeeded.</b>", Press(ref, "Optimize_Full"))
            Assert.Contains("neighbour update of node 2: done", Z.Log)
            Assert.Contains("<< 06 00 46 02 01", Z.Log) ' the full one's return route from node 2 to the controller
            Assert.Contains("<< 05 00 51 02", Z.Log) ' and node 2's route to the SIS, a function the controller lists as supported
            Assert.Contains("Successfully updated the best interface for node 2", Press(ref, "Find_Best_Interface"))
            Assert.Matches("Rescan of .+ finished\.", Press(ref, "Rescan"))

            ' the audit's result is shown once; the next function posted runs itself
            Assert.Contains("Auditing node 2", Press(ref, "AuditStart_" & ref))
            pg = Press(ref, "Optimize_Light")
            Assert.DoesNotContain("Auditing node 2", pg)
            Assert.Contains("Successfully sent a frame to node 2", pg)
        Finally
            Finish()
        End Try
    End Sub

    <Fact>
    Public Sub DevicePage_FailedNodes_ReplacedByTheIncludedNodeAndRemoved()
        Start()
        Try
            ImportAndScan(EnableFromControllersPage())
            Dim ref2 As Integer = DeviceRefOfNode(2), ref3 As Integer = DeviceRefOfNode(3)
            Z.Proc.StandardInput.WriteLine("fail 2")
            Z.Proc.StandardInput.WriteLine("fail 3")
            Assert.True(StartTests.WaitFor(Function() Z.Log.Contains("node 3 failed"), 10))

            ' node 3 (0x010F) replaced by the node that the stand-in includes (its --add-node kind, 0x0086), scanned anew
            Press(ref3, "Replace")
            Assert.Contains("failed node replaced: 3 mfg=0086", Z.Log)
            Dim pg As String = NodePage(DeviceRefOfNode(3))
            Assert.Contains("Successfully replaced node 3", pg)
            Assert.Contains("AEON Labs", pg)

            ' node 2 removed: gone from the stand-in's network and, with its device, from the page
            Assert.Contains("device passed to GenInfo is NOTHING", Press(ref2, "Remove"))
            Assert.Contains("failed node removed: 2", Z.Log)
        Finally
            Finish()
        End Try
    End Sub

    <Fact>
    Public Sub DevicePage_PollingIntervalAndPollChange_SetThroughTheirControls()
        Start()
        Try
            ImportAndScan(EnableFromControllersPage())
            Dim ref As Integer = DeviceRefOfNode(2)
            ' the interval picker posts its time span on its own; Add opens a change's row, whose time and interval its
            ' button posts with the page's form
            PluginHost.Program.PostDevice(P, ref, String.Format("id=Opt_PollRate_{0}&Opt_PollRate_{0}=0:5:0", ref))
            Assert.Contains("id=""New_ChangeTo""", Press(ref, "PCAddNew"))
            Dim pg As String = Press(ref, "PCAdd", "&New_ChangeAt=10:30 PM&New_ChangeTo=0:10:0")
            Assert.Contains("5 Minutes, 0 Seconds", pg)
            Assert.Contains(New DateTime(1, 1, 1, 22, 30, 0).ToShortTimeString, pg)
            Assert.Contains("10 Minutes, 0 Seconds", pg)
        Finally
            Finish()
        End Try
    End Sub

End Class

Imports System.Text.RegularExpressions

''' <summary>
''' Secure (S0) nodes of the Z-NET stand-in through the plug-in's pages: secure and non-secure inclusion from the
''' controllers page, the secure node's interview through encapsulation, a frame with a wrong authentication code.
''' </summary>
Partial Public Class PluginHostTests

    ''' <summary>The stand-in's node 2 and, to be added, a secure node.</summary>
    Private Sub StartWithSecureNodeToAdd()
        Start(extra:="--add-node 0,010F,0600,1000,3.25,0002,1,secure", nodes:={"2,0086,0003,0062,1.2,0001,1"})
    End Sub

    ''' <summary>
    ''' Enables the interface from the controllers page and runs its "Add/Include a Node": the secure node becomes
    ''' node 3. Returns the interface's id; addLog is what the plug-in logged during the add.
    ''' </summary>
    Private Function AddSecureNode(ByRef addLog As String) As String
        Dim u As String = EnableFromControllersPage()
        addLog = HostLog(Sub() RunAction(u, 3))
        Return u
    End Function

    <Fact>
    Public Sub AddNode_SecureNode_KeyExchangedAndSecureClassesShown_NonSecureAddsWithoutKey()
        StartWithSecureNodeToAdd()
        Try
            Dim log As String = Nothing, u As String = AddSecureNode(log)
            Assert.Contains("Security device (Node 3) is verified as operating securely in this network.", log)
            Assert.Contains("node 3: network key set", Z.Log)
            Assert.DoesNotContain("Security device", HostLog(Sub() RunAction(u, 4)))
            Assert.DoesNotContain("node 4: network key", Z.Log)

            ' node 3 lists Security and its secure classes (Manufacturer Specific, Version); node 4 neither
            Dim who As String = Page("ZWaveWho")
            Assert.Equal(2, Regex.Matches(who, "Fibargroup").Count)
            Assert.Single(Regex.Matches(who, "Association, Security<br>"))
            Assert.Single(Regex.Matches(who, "<b>Secure: </b></font>Manufacturer Specific, Version<br>"))
        Finally
            Finish()
        End Try
    End Sub

    <Fact>
    Public Sub FullScan_SecurelyAddedNode_InterviewedThroughEncapsulation()
        StartWithSecureNodeToAdd()
        Try
            Dim log As String = Nothing, u As String = AddSecureNode(log)
            ' node 3 now holds the network key and takes Manufacturer Specific and Version only encapsulated
            log = HostLog(Sub() RunAction(u, 7))
            Assert.Contains("node 3: decrypted 72 04", Z.Log)
            Assert.Contains("node 3: decrypted 86 11", Z.Log)
            Assert.DoesNotContain("node 3: class", Z.Log)
            Assert.Contains("Manufacturer information for node 3, ID: 271=10FH (Fibaro), Type: 1536=600H, ID: 4096=1000H", log)
            Assert.Contains("Node 3 is Z-Wave version: Lib: 4.61 App: 3.25", log)

            Assert.Contains("Fibargroup", Page("ZWaveWho"))
            Dim pg As String = NodePage(DeviceRefOfNode(3))
            Assert.Contains("Information About Node 3", pg)
            Assert.Contains("Fibargroup (ID=0x10F)", pg)
            Assert.Contains("<b>Application Version</b></td>" & vbCrLf & "<td class=""tablecell"" colspan=""3"" align=""left"">3.25</td>", pg)
        Finally
            Finish()
        End Try
    End Sub

    <Fact>
    Public Sub FullScan_SecureFrameChangedOnItsWay_Refused()
        StartWithSecureNodeToAdd()
        Try
            Dim log As String = Nothing, u As String = AddSecureNode(log)
            ' node 3's next encapsulated frame, its Manufacturer Specific Report, arrives with its last encrypted byte
            ' changed: refused, while the Version Report after it is taken
            Z.Proc.StandardInput.WriteLine("garble 3")
            log = HostLog(Sub() RunAction(u, 7))
            Assert.Contains("node 3: encapsulated frame garbled", Z.Log)
            Assert.DoesNotContain("ID: 4097=1001H", log)
            Assert.Contains("Node 3 is Z-Wave version: Lib: 4.61 App: 3.25", log)
        Finally
            Finish()
        End Try
    End Sub

    <Fact>
    Public Sub ImportAndScan_SecureNodeOfAnotherKey_RefusesFramesWithWrongAuthenticationCode()
        ' node 2 was included securely with a network key the program does not hold
        Start(nodes:={"2,0086,0003,0062,1.2,0001,1,secure"})
        Try
            Dim u As String = EnableFromControllersPage()
            Assert.Contains("Security class information is NOT present - cannot continue loading node 2", HostLog(Sub() RunAction(u, 2)))
            Assert.Contains("node 2: authentication code does not match, frame refused", Z.Log)
            Assert.DoesNotContain("node 2: decrypted", Z.Log)
        Finally
            Finish()
        End Try
    End Sub

End Class

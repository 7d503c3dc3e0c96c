Imports System.IO
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports HomeSeerAPI
Imports ZUpdate.Tests.EnableTests

''' <summary>
''' The plug-in's pages under the controller stand-in (stubs/PluginHost): the plug-in started as the controller
''' starts it (New HSPI, its host object PageHost, InitIO), a saved Z-NET interface pointing at the Z-NET stand-in.
''' </summary>
Partial Public Class PluginHostTests

    Private Shared ReadOnly GlobalsType As Type = GetType(ZUpdate.FrmMain).Assembly.GetType("ZUpdate.Globals")
    Private Shared ReadOnly Ini As String = Path.Combine(Path.GetDirectoryName(GetType(ZUpdate.FrmMain).Assembly.Location), "Config", "Z-Wave.ini")

    Private Z As StandIn
    Private P As IPlugInAPI

    ''' <summary>
    ''' The Z-NET stand-in with nodes 2 and 3, its interface saved (with the network it was last enabled on, when
    ''' savedNetwork), the plug-in started by the stand-in and past the controllers page's wait for its start-up.
    ''' No form is loaded, as under the controller (FrmMain.gFrmMain is Nothing). Other nodes and options of the
    ''' stand-in may be given.
    ''' </summary>
    Private Sub Start(Optional savedNetwork As Boolean = False, Optional extra As String = "", Optional nodes As String() = Nothing)
        ZUpdate.FrmMain.gFrmMain = Nothing
        Z = StartStandInWith(extra, If(nodes, {"2,0086,0003,0062,1.2,0001,1", "3,010F,0600,1000,3.25,0002,1"}))
        WriteIni(Z.Port)
        If savedNetwork Then
            File.AppendAllText(Ini, "IFace_0_HomeID=DE-AD-BE-EF" & vbCrLf & "IFace_0_Node=1" & vbCrLf)
            File.SetLastWriteTime(Ini, DateTime.Now.AddSeconds(2))
        End If
        P = PluginHost.Program.StartPlugin()
        Dim f As FieldInfo = GlobalsType.GetField("gProgStartTime", BindingFlags.Static Or BindingFlags.NonPublic)
        f.SetValue(Nothing, CDate(f.GetValue(Nothing)).AddSeconds(-60))
    End Sub

    ''' <summary>The plug-in shut down as the controller does it (its interfaces and their threads with it), the Z-NET stand-in stopped.</summary>
    Private Sub Finish()
        Try
            If P IsNot Nothing Then StartTests.EndPlugin(P)
        Finally
            StopStandIn(Z)
        End Try
    End Sub

    Private Function Page(name As String) As String
        Return P.GetPagePlugin(name, PluginHost.Program.User, PluginHost.Program.Rights, "")
    End Function

    Private Function Post(name As String, data As String) As String
        Return P.PostBackProc(name, data, PluginHost.Program.User, PluginHost.Program.Rights)
    End Function

    ''' <summary>The reference of a node's device, which the scan made (Util.CreateHomeSeerDevice counts them).</summary>
    Private Function DeviceRefOfNode(node As Integer) As Integer
        Dim dm As Object = StartTests.Member(Nothing, "DM", GlobalsType)
        Return (From zd As Object In CType(dm.GetType.GetMethod("Device_Get_All", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(dm, Nothing), IEnumerable)
                Where CInt(StartTests.Member(zd, "Node_ID")) = node Select CInt(StartTests.Member(zd, "dvRef"))).First
    End Function

    ''' <summary>The device page of a device, built again after a post to it (handed to ConfigDevicePost as the controller does).</summary>
    Private Function NodePage(ref As Integer, Optional post As String = Nothing) As String
        If post IsNot Nothing Then PluginHost.Program.PostDevice(P, ref, post)
        Return P.ConfigDevice(ref, PluginHost.Program.User, PluginHost.Program.Rights, False)
    End Function

    ''' <summary>
    ''' Enables the saved interface from the controllers page as a browser does: its Enable button (posting its
    ''' form's fields first), the reload the answer asks for, then the page's refresh post, which starts it.
    ''' Returns the interface's id. A name typed into its name box may be given.
    ''' </summary>
    Private Function EnableFromControllersPage(Optional name As String = "") As String
        Dim u As String = Regex.Match(Page("ZWaveControllers"), "id=""INIT_(\w+)""").Groups(1).Value
        Assert.Contains("""REFRESH"":""TRUE""", Post("ZWaveControllers", String.Format("NewName_{0}={2}&IFModel_{0}=35&IPAddress_{0}=127.0.0.1&IPPort_{0}={1}&id=INIT_{0}&INIT_{0}=Submit", u, Z.Port, name)))
        Page("ZWaveControllers")
        Post("ZWaveControllers", "action=updatetime")
        Return u
    End Function

    ''' <summary>Runs the controllers page's action 2, "Import Node Info from Controller and Scan Devices", to its end.</summary>
    Private Sub ImportAndScan(u As String)
        Post("ZWaveControllers", "id=OpSelect_" & u & "&OpSelect_" & u & "=2")
        Post("ZWaveControllers", String.Format("OpSelect_{0}=2&id=GO_{0}-2&GO_{0}-2=Submit", u))
        Assert.True(StartTests.WaitFor(Function() Post("ZWaveControllers", "action=updatetime").Contains("networks_div"), 60), "the scan did not end; the Z-NET stand-in's log:" & vbCrLf & Z.Log)
    End Sub

    <Fact>
    Public Sub Controllers_SavedInterfaceEnabledFromThePage_ConnectsToZNet()
        Start()
        Try
            Dim pg As String = Page("ZWaveControllers")
            Assert.StartsWith("<!DOCTYPE html>", pg)
            Assert.Contains("<title>Z-Wave Controller Configuration</title>", pg)
            Assert.Contains("value=""127.0.0.1""", pg)
            Assert.Contains("value=""" & Z.Port & """", pg)
            Assert.EndsWith("</html>" & vbCrLf, pg)

            EnableFromControllersPage()
            Assert.Contains("connection from", Z.Log)
            Assert.Contains("DEADBEEF", Page("ZWaveControllers"))
        Finally
            Finish()
        End Try
    End Sub

    <Fact>
    Public Sub Controllers_InitializeButtonsPostedAlone_EnableTheInterface()
        Start()
        Try
            Dim u As String = Regex.Match(Page("ZWaveControllers"), "id=""INIT_(\w+)""").Groups(1).Value
            ' the Initialize button of the open tab and of the closed one, each without the form's fields
            For Each b As String In {"INIT_", "INITU_"}
                Assert.Contains("""REFRESH"":""TRUE""", Post("ZWaveControllers", String.Format("id={1}{0}&{1}{0}=Submit", u, b)))
            Next
            Page("ZWaveControllers")
            Post("ZWaveControllers", "action=updatetime")
            Assert.Contains("connection from", Z.Log)
        Finally
            Finish()
        End Try
    End Sub

    <Fact>
    Public Sub Controllers_PortBoxEmptied_KeepsThePortAndSavesTheName()
        Start()
        Try
            Dim u As String = Regex.Match(Page("ZWaveControllers"), "id=""INIT_(\w+)""").Groups(1).Value
            ' the port box emptied, then a name typed: the name box posts its form
            Assert.DoesNotContain("Exception", Post("ZWaveControllers", String.Format("IFModel_{0}=35&IPAddress_{0}=127.0.0.1&IPPort_{0}=&id=NewName_{0}&NewName_{0}=Kitchen", u)))
            Dim saved As String = File.ReadAllText(Ini)
            Assert.Contains("IFace_0_Name=Kitchen", saved)
            Assert.Contains("IFace_0_EthernetPort=" & Z.Port, saved)
        Finally
            Finish()
        End Try
    End Sub

    <Fact>
    Public Sub Who_SavedNetwork_ListedWithItsNodesOnceEnabledAndScanned()
        Start(savedNetwork:=True)
        Try
            ' the network is known from the settings, its interface not yet enabled in this plug-in
            Assert.Contains("There are no interfaces initialized for this network.", Page("ZWaveWho"))

            ImportAndScan(EnableFromControllersPage())
            Assert.DoesNotContain("Creation of the root device", Post("ZWaveControllers", "action=updatetime"))
            Dim who As String = Page("ZWaveWho")
            Assert.DoesNotContain("no interfaces initialized", who)
            Assert.Contains("Node Information for Network DEADBEEF", who)
            Assert.Contains("AEON Labs", who)
            Assert.Contains("Fibargroup", who)
            Assert.Contains("Direct (100K)", who)
            Assert.Contains("Zwaveplus Info, Version, Manufacturer Specific, Firmware Update Md", who)
            Assert.Equal(1, Regex.Matches(who, "<title>").Count)
        Finally
            Finish()
        End Try
    End Sub

    <Fact>
    Public Sub Config_ShowsSettings_PostBackSavesThemToTheIni()
        Start()
        Try
            Dim pg As String = Page("ZWaveConfig")
            Assert.Contains("<title>Z-Wave Plug-In Configuration</title>", pg)
            Assert.Contains("Send Timeout (seconds): ", pg)
            Assert.Contains("id=""chkPoll""", pg)

            ' a check box posts its form: the time-out box and the other check boxes with it
            Dim form As String = "txtsendtimeout=12&chkDebugDevice=unchecked&chkDebug=unchecked&id=chkPoll&chkPoll="
            Assert.Contains("""REFRESH"":""TRUE""", Post("ZWaveConfig", form & "unchecked"))
            Dim saved As String = File.ReadAllText(Ini)
            Assert.Contains("gSendTimeout=12000", saved)
            Assert.Contains("gEnablePolling=False", saved)
            Post("ZWaveConfig", form & "checked")
        Finally
            Finish()
        End Try
    End Sub

    <Fact>
    Public Sub Scenes_OpensAndAnswersItsPostBack()
        Start()
        Try
            Dim pg As String = Page("ZWaveScenes")
            Assert.Contains("<title>Z-Wave Scene Configuration</title>", pg)
            Assert.Contains("no Z-Wave scenes may be created", pg)
            Assert.EndsWith("</html>" & vbCrLf, pg)
            Assert.StartsWith("{""divs"":", Post("ZWaveScenes", "id=x&x=1"))
        Finally
            Finish()
        End Try
    End Sub

    <Fact>
    Public Sub AssociationsAndNodeSettings_OpenForANodeOfTheEnabledNetwork()
        Start()
        Try
            ImportAndScan(EnableFromControllersPage())
            Dim ref As Integer = DeviceRefOfNode(2)

            ' each tab opened on the device page (the stand-in's deviceutility, which calls back while the plug-in asks for it), then the page built again
            Dim pg As String = NodePage(ref, "id=node_associations_slider&node_associations_slider=tab_open")
            Assert.Contains("Information About Node 2", pg)
            Assert.Contains("id=""GetAssoc_" & ref & """", pg)
            Assert.Contains("There is no association information for this device.", pg)

            ' node 2's product has two settings of its own in the program; the stand-in's node answers them
            pg = NodePage(ref, "id=node_settings_slider&node_settings_slider=tab_open")
            Assert.Contains("id=""dvPre"" value=""" & ref & """", pg)
            Assert.Contains("This setting determines whether automatic notifications of switch status changes will take place.", pg)
            Assert.DoesNotContain("No response from the device.", pg)
        Finally
            Finish()
        End Try
    End Sub

End Class

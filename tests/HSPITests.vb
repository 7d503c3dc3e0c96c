Imports System.Reflection
Imports HomeSeerAPI

''' <summary>
''' The plug-in class HSPI as the program creates it (FrmMain_Load: New HSPI, hs = New hsapi, InitIO("")),
''' called through IPlugInAPI as a host calls it: pages by name, device configuration, events, polling,
''' plug-in functions, triggers and actions. No interface is enabled, so there is no device.
''' </summary>
Public Class HSPITests
    Implements IDisposable

    Private Shared ReadOnly GlobalsType As Type = GetType(ZUpdate.FrmMain).Assembly.GetType("ZUpdate.Globals")
    Private frm As Form

    ''' <summary>The plug-in object of a freshly loaded FrmMain, first started with no Z-Wave.ini (no network).</summary>
    Private Function Plugin() As IPlugInAPI
        Dim ini As String = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(ZUpdate.FrmMain).Assembly.Location), "Config", "Z-Wave.ini")
        IO.File.Delete(ini)
        IO.File.Delete(ini & ".bak")
        frm = StartTests.LoadMainForm()
        Return CType(StartTests.Member(frm, "plug"), IPlugInAPI)
    End Function

    ''' <summary>xunit calls it after each test: the plug-in and the form the test loaded are ended.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        StartTests.EndMainForm(frm)
    End Sub

    <Fact>
    Public Sub GetPagePlugin_AnswersEachPageByName()
        Dim p As IPlugInAPI = Plugin()

        ' hsapi.GetPageHeader throws NotImplementedException: the full pages answer with their own error text
        Assert.Equal("Error building Z-Wave Config Page() :=The method or operation is not implemented.", p.GetPagePlugin("ZWaveConfig", "admin", 2, ""))
        Assert.Equal("Error building Z-Wave Who Am I Page() :=The method or operation is not implemented.", p.GetPagePlugin("ZWaveWho", "admin", 2, ""))
        Assert.Equal("Exception generating Scenes web page: The method or operation is not implemented.", p.GetPagePlugin("ZWaveScenes", "admin", 2, ""))

        ' the controllers page stays empty for the first 5 s after InitIO, then meets the same header call
        Assert.Equal("", p.GetPagePlugin("ZWaveControllers", "admin", 2, ""))
        Dim started As Date = CDate(StartTests.Member(Nothing, "gProgStartTime", GlobalsType))
        Dim f As FieldInfo = GlobalsType.GetField("gProgStartTime", BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic)
        f.SetValue(Nothing, started.AddSeconds(-60))
        Try
            Assert.StartsWith("Error: The method or operation is not implemented.", p.GetPagePlugin("ZWaveControllers", "admin", 2, ""))
            ' its ajax panels need no header: opening the new-interface slider gives the panel's controls
            Dim panel As String = p.GetPagePlugin("ZWaveControllers", "admin", 2, "IF_NEWINTERFACE=tab_open")
            Assert.StartsWith("<table", panel)
            Assert.Contains("<input type=""text"" id=""NewName_NEWINTERFACE""", panel)
        Finally
            f.SetValue(Nothing, started)
        End Try

        ' the associations and node settings pages: the page builder's page (their content goes to the device page)
        Assert.EndsWith("</body>" & vbCrLf & "</html>" & vbCrLf, p.GetPagePlugin("ZWaveAssoc", "admin", 2, ""))
        Assert.EndsWith("</body>" & vbCrLf & "</html>" & vbCrLf, p.GetPagePlugin("ZWaveNodeSettings", "admin", 2, ""))

        Assert.Equal("Error, ZWaveNope (GET) is invalid for this plug-in, has not been initialized yet, or has terminated in an error.", p.GetPagePlugin("ZWaveNope", "admin", 2, ""))
    End Sub

    <Fact>
    Public Sub PostBackProc_ReachesEachPagesPostBackProc()
        Dim p As IPlugInAPI = Plugin()

        ' the config page's own status refresh fills its Stats div; the controllers page always clears its error div
        Assert.StartsWith("{""divs"":{""Stats"":", p.PostBackProc("ZWaveConfig", "action=updatetime", "admin", 2))
        Assert.Equal("{""divs"":{""zwave_errormessage"":""""},""commands"":{},""properties"":{}}", p.PostBackProc("ZWaveControllers", "id=NetSlider&NetSlider=tab_open", "admin", 2))

        ' the others answer through the page builder of their own page object, which records the user
        For Each pg As String() In {New String() {"ZWaveWho", "ZWhoPage"}, New String() {"ZWaveScenes", "ScenesPage"},
                                    New String() {"ZWaveAssoc", "AssPage"}, New String() {"ZWaveNodeSettings", "SettingsPage"}}
            Assert.Equal("{""divs"":{},""commands"":{},""properties"":{}}", p.PostBackProc(pg(0), "id=x&x=1", "user_" & pg(1), 2))
            Assert.Equal("user_" & pg(1), StartTests.Member(StartTests.Member(p, pg(1)), "PageUserName"))
        Next

        Assert.Equal("Error, ZWaveNope (POST) is invalid for this plug-in, has not been initialized yet, or has terminated in an error.", p.PostBackProc("ZWaveNope", "id=x", "admin", 2))
    End Sub

    <Fact>
    Public Sub ConfigDevice_AndPost_WithoutTheDevice()
        Dim p As IPlugInAPI = Plugin()
        Assert.Equal("<font color=""#FF0000"">ERROR - device passed to GenInfo is NOTHING</font>", p.ConfigDevice(12345, "admin", 2, False))

        ' a cancel ends the dialog; data for another device than the host named is refused with a message
        Assert.Equal(Enums.ConfigDevicePostReturn.DoneAndCancel, p.ConfigDevicePost(12345, "id=zwave_cancel", "admin", 2))
        Assert.Equal(Enums.ConfigDevicePostReturn.CallbackOnce, p.ConfigDevicePost(7, "id=Ref_5", "admin", 2))
        Assert.Equal("Received data from Config Device for device with reference 5 but HomeSeer indicated this is for 7. Cannot continue.", StartTests.Member(p, "ConfigDeviceMessage"))
    End Sub

    <Fact>
    Public Sub HSEvent_SettingsChange_ReadsTheIniAgain()
        Dim p As IPlugInAPI = Plugin()
        Dim hs As IHSApplication = CType(StartTests.Member(Nothing, "hs", GlobalsType), IHSApplication)
        Try
            hs.SaveINISetting("Settings", "bLocationFirst", "True", "Z-Wave.ini")
            p.HSEvent(CType(8192, Enums.HSEvent), New Object() {})
            Assert.True(CBool(StartTests.Member(Nothing, "bLocationFirst", GlobalsType)))
        Finally
            hs.SaveINISetting("Settings", "bLocationFirst", "False", "Z-Wave.ini")
            p.HSEvent(CType(8192, Enums.HSEvent), New Object() {})
        End Try
        Assert.False(CBool(StartTests.Member(Nothing, "bLocationFirst", GlobalsType)))
    End Sub

    <Fact>
    Public Sub PollDevice_UnknownDevice_NotFound()
        Assert.Equal(IPlugInAPI.enumPollResult.Device_Not_Found, Plugin().PollDevice(12345).Result)
    End Sub

    <Fact>
    Public Sub PluginFunction_CallsThePublicMethodByName()
        Dim p As IPlugInAPI = Plugin()
        Assert.Equal("{ ""Response"":""Error, interface not found"" }", p.PluginFunction("GetControllerInfo", New Object() {"IFace_0"}))
        Assert.Null(p.PluginFunction("NoSuchFunction", Nothing))
        ' no main interface either: no routing info, and a node level cannot be asked for
        Assert.Null(CType(p, ZUpdate.HSPI).GetRoutingInfo(2, True, "IFace_0"))
        Assert.Equal(IPlugInAPI.enumPollResult.Command_Not_Available, CType(p.PluginFunction("RequestNodeLevel", New Object() {2, "IFace_0"}), IPlugInAPI.PollResultInfo).Result)
    End Sub

    <Fact>
    Public Sub TriggersAndActions_WithoutANetwork()
        Dim p As IPlugInAPI = Plugin()
        Dim info As New IPlugInAPI.strTrigActInfo
        Assert.Equal("There are no Z-Wave networks to work with.", p.TriggerBuildUI("1", info))
        Assert.Equal("There are no Z-Wave networks to work with.", p.ActionBuildUI("1", info))
        Assert.Equal("Z-Wave Trigger is not configured.", p.TriggerFormatUI(info))
        Assert.Equal("This action is not yet fully configured.", p.ActionFormatUI(info))
        Assert.False(p.TriggerTrue(info))
        Assert.False(p.HandleAction(info))
    End Sub

End Class

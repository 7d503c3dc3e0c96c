Imports System.Reflection
Imports System.Text.RegularExpressions

Partial Public Class PluginHostTests

    ''' <summary>The configuration page's form posted by its polling check box (the time-out box and the other check boxes with it).</summary>
    Private Function PostConfig(seconds As Integer, deviceDebug As String, polling As String) As String
        Return Post("ZWaveConfig", "txtsendtimeout=" & seconds & "&chkDebugDevice=" & deviceDebug & "&chkDebug=unchecked&id=chkPoll&chkPoll=" & polling)
    End Function

    <Fact>
    Public Sub Config_SettingsSaved_ReadBackWhenTheHostStartsAgain()
        Start()
        Try
            PostConfig(12, "checked", "unchecked")
            ' a new host: the plug-in's globals as the program starts them
            StartTests.EndPlugin(P)
            GlobalsType.GetField("gSendTimeout").SetValue(Nothing, 8000)
            GlobalsType.GetField("gEnablePolling").SetValue(Nothing, True)
            GlobalsType.GetField("gDeviceDebug").SetValue(Nothing, False)
            P = PluginHost.Program.StartPlugin()
            Dim pg As String = Page("ZWaveConfig")
            Assert.Contains("id=""txtsendtimeout"" name=""txtsendtimeout"" value=""12""", pg)
            Assert.Contains("id=""chkDebugDevice"" name=""chkDebugDevice"" checked", pg)
            Assert.DoesNotContain("id=""chkPoll"" name=""chkPoll"" checked", pg)
        Finally
            Finish()
        End Try
    End Sub

    <Fact>
    Public Sub Config_TimeoutOfNoSeconds_BoxShowsTheEightSecondsItSets()
        Start()
        Try
            PostConfig(0, "unchecked", "checked")
            Assert.Contains("name=""txtsendtimeout"" value=""8""", Page("ZWaveConfig"))
        Finally
            Finish()
        End Try
    End Sub

    <Fact>
    Public Sub Config_TimeoutPostedAlone_SavedWithoutError()
        Start()
        Try
            ' the time-out box's value without the check boxes' fields
            Assert.DoesNotContain("Exception", Post("ZWaveConfig", "id=txtsendtimeout&txtsendtimeout=12"))
            Assert.Contains("name=""txtsendtimeout"" value=""12""", Page("ZWaveConfig"))
        Finally
            Finish()
        End Try
    End Sub

    <Fact>
    Public Sub Config_FactoryResetConfirmedInItsDialog_ResetsZNetAndThePluginComesBack()
        Start()
        Try
            EnableFromControllersPage()
            PostConfig(12, "unchecked", "checked")
            ' the button's answer brings the dialog and opens it; its Ok button posts its form
            Dim dialog As String = Regex.Unescape(Post("ZWaveConfig", "id=butreset&butreset=Factory%20Reset"))
            Assert.Contains("""commands"":{""opendialog"":""dyndialog""}", dialog)
            Assert.Contains("name='ConfirmReset' value='Yes'", dialog)
            Assert.Contains("'Ok': function() { $.post('ZWaveConfig', $(this).find('form').find(':input')", dialog)
            Assert.DoesNotContain("Exception", Post("ZWaveConfig", "ConfirmReset=Yes&reset_delete_devices=checked&id=dyndialog&dyndialog=Ok"))
            Dim restartAsked As Func(Of Boolean) = Function() CBool(StartTests.Member(Nothing, "ForceDisconnect", GlobalsType))
            Assert.True(StartTests.WaitFor(restartAsked, 60), "no restart asked for")
            Assert.Contains("reset to default: new home id", Z.Log)

            ' the controller restarts it (the old plug-in's threads ended as Finish ends them): no network, no
            ' interface, the settings' defaults
            StartTests.EndPlugin(P)
            P = PluginHost.Program.Restarted(P)
            GlobalsType.GetField("gProgStartTime", BindingFlags.Static Or BindingFlags.NonPublic).SetValue(Nothing, Date.Now.AddSeconds(-60))
            Dim pg As String = Page("ZWaveControllers")
            Assert.Contains("There are no networks operational at this time.", pg)
            Assert.DoesNotContain("value=""" & Z.Port & """", pg)
            Assert.Contains("name=""txtsendtimeout"" value=""8""", Page("ZWaveConfig"))

            ' Reset Z-Wave Data answers with its message and asks for a restart
            Assert.Contains("The Z-Wave plug-in will now restart", Post("ZWaveConfig", "id=butcleardb&butcleardb=Reset%20Z-Wave%20Data"))
            Assert.True(StartTests.WaitFor(restartAsked, 60), "no restart asked for")
        Finally
            Finish()
        End Try
    End Sub

    <Fact>
    Public Sub Who_RouteTypedIntoANodesBox_ReachesZNetAndShows()
        Start()
        Try
            ImportAndScan(EnableFromControllersPage())
            Assert.Contains("<input type=""text"" id=""set_route_3_DEADBEEF"" name=""set_route_3_DEADBEEF"" value="""" size=""12""", Page("ZWaveWho"))
            ' a guest's post of the box sets no route
            P.PostBackProc("ZWaveWho", "id=set_route_3_DEADBEEF&set_route_3_DEADBEEF=2%2C0%2C0%2C0", "guest", 1)
            Assert.DoesNotContain("<< 09 00 93 03", Z.Log)
            ' the box posts its value when changed
            Assert.Contains("""REFRESH"":""TRUE""", Post("ZWaveWho", "id=set_route_3_DEADBEEF&set_route_3_DEADBEEF=2%2C0%2C0%2C0"))
            Assert.Contains("<< 09 00 93 03 02 00 00 00", Z.Log)
            Assert.Contains("Last Route: </b></font>2 > 0 (AUTO)", Page("ZWaveWho"))
        Finally
            Finish()
        End Try
    End Sub

End Class

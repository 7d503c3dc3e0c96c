Imports System.Text.RegularExpressions

Partial Public Class PluginHostTests

    ''' <summary>
    ''' The scene editor's posts as a browser sends them, on a network with a binary switch (node 2) and a
    ''' dimmer (node 3): an empty name creates nothing; a scene is created, chosen again after another (its list posts
    ''' the other scene's fields, which set nothing), given both nodes at two levels and renamed; Save &amp; Deploy
    ''' programs each node's scene, Save &amp; Test runs it; a member removed and the scene deleted leave the page.
    ''' </summary>
    <Fact>
    Public Sub Scenes_MadeDeployedTestedAndDeletedFromThePage()
        Start(nodes:={"2,0086,0003,0062,1.2,0001,1,switch", "3,010F,0600,1000,3.25,0002,1,dimmer"})
        Try
            ImportAndScan(EnableFromControllersPage())
            ' a button posts the form with it: the network, the new scene's name, the chosen scene's number and name
            Dim form = Function(name As String, button As String) Post("ZWaveScenes", "Network=DEADBEEF&scene_name_add=" & name &
                "&home_scene_number=1&delete_scene_name=Night&id=" & button & "&" & button & "=Submit")
            Dim scenes = Function() Regex.Match(Page("ZWaveScenes"), "id=""Select_Scene"".*?</select>").Value
            Dim logged = Function(s As String) StartTests.WaitFor(Function() Z.Log.Contains(s), 10)

            form("", "Save")
            Assert.Contains("No scene was created", Page("ZWaveScenes"))
            Assert.Equal("", scenes())

            form("Evening", "Save")
            form("Morning", "Save")
            ' the scene list posts the form with its choice: the shown scene's fields (Morning, number 2) set nothing,
            ' and the blank entry creates no scene
            Dim choose = Function(name As String) Post("ZWaveScenes", "Network=DEADBEEF&scene_name_add=&scene_name_rename=&delete_scene_name=Morning" &
                "&home_scene_number=2&scene_ramprate=0&scene_includehs=unchecked&id=Select_Scene&Select_Scene=" & name)
            choose("+")
            Assert.DoesNotContain("No scene was created", Page("ZWaveScenes"))
            choose("Evening")
            Assert.Matches("""Evening"" selected>.*""Morning""", scenes())
            Assert.Contains(">1 (Current)<", Page("ZWaveScenes"))
            ' both nodes' devices added from the page's list; a member's row shows its node beside its level list
            For Each m As Match In Regex.Matches(Regex.Match(Page("ZWaveScenes"), "id=""scene_device_add"".*?</select>").Value, "value=""(\d+)""")
                Post("ZWaveScenes", "id=scene_device_add&scene_device_add=" & m.Groups(1).Value)
            Next
            Dim member = Function(node As Integer) Regex.Match(Page("ZWaveScenes"), ">" & node & "</td>\s+<td[^>]*>\s+<select id=""scene_level_(\d+)""").Groups(1).Value
            Dim switchRef As String = member(2), dimmerRef As String = member(3)
            Post("ZWaveScenes", "id=scene_level_" & dimmerRef & "&scene_level_" & dimmerRef & "=0")
            Post("ZWaveScenes", "id=scene_name_rename&scene_name_rename=Night")
            Assert.Matches("""Morning"">.*""Night"" selected>", scenes())

            form("", "savereprogram")
            Assert.True(logged("node 2: scene 1 configured: level 255") And logged("node 3: scene 1 configured: level 0"), Z.Log)
            ' each Scene Actuator Configuration Set is six bytes: class, command, scene, duration, override, level
            Assert.Contains("00 13 02 06 2C 01 01", Z.Log)
            form("", "saveandtest")
            Assert.True(logged("node 2: level 255 (scene 1)") And logged("node 3: level 0 (scene 1)"), Z.Log)

            form("", "delete_device_" & switchRef)
            Assert.Equal({"", dimmerRef}, {member(2), member(3)})
            form("", "delete")
            Assert.DoesNotContain("Night", scenes())
        Finally
            Finish()
        End Try
    End Sub

    ''' <summary>An event's Z-Wave action: once "Turn On" (16) is chosen, the action's editor shows its room list.</summary>
    <Fact>
    Public Sub Actions_TurnOnChosen_TheEditorShowsTheRoomList()
        Start()
        Try
            ImportAndScan(EnableFromControllersPage())
            Dim info As New HomeSeerAPI.IPlugInAPI.strTrigActInfo
            info.DataIn = P.ActionProcessPostUI(New Specialized.NameValueCollection From {{"ZWAType_1", "16"}}, info).DataOut
            Assert.Contains("Room:<select id=""Location1_1""", P.ActionBuildUI("_1", info))
        Finally
            Finish()
        End Try
    End Sub

End Class

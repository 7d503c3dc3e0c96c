Imports System.IO

''' <summary>
''' The device page's node jobs under the controller stand-in, for node 2 of the Z-NET stand-in once its network
''' is enabled and scanned: Node Settings, Node Associations and Firmware Update reach the node.
''' </summary>
Partial Public Class PluginHostTests

    <Fact>
    Public Sub NodeSettings_ShowTheNodesValues_GenericParameterSetAtTheNodeAndReadBack()
        Start()
        Try
            ImportAndScan(EnableFromControllersPage())
            Dim ref As Integer = DeviceRefOfNode(2)
            NodePage(ref, "id=node_settings_slider&node_settings_slider=tab_open")
            ' the product's own setting (parameter 80), set and shown with the value the node holds
            Assert.Contains("<option value=""2"" selected>Enabled", NodePage(ref, "ZWCONFIG=TRUE&aeonsew_notify=2&id=set_aeonsew_notify&set_aeonsew_notify=Submit"))

            ' a generic parameter: an empty value sends nothing; 42 in 1 byte reaches the node and is read back from it
            Dim generic As String = "ZWCONFIG=TRUE&parm_GENERIC=5&size_GENERIC=1&id=set_GENERIC&set_GENERIC=Submit&value_GENERIC="
            NodePage(ref, generic)
            Assert.DoesNotContain("13 02 05 70 04 05", Z.Log)
            Dim pg As String = NodePage(ref, generic & "42")
            Assert.Contains("13 02 05 70 04 05 01 2A", Z.Log)
            Assert.Contains("id=""value_GENERIC"" name=""value_GENERIC"" value=""42""", pg)
        Finally
            Finish()
        End Try
    End Sub

    <Fact>
    Public Sub NodeSettings_EvolveNodesPollSetting_SetAtTheNodeAndItsIntervalRowShown()
        Start(nodes:={"2,0001,5457,3033,1.0,0001,0"})
        Try
            ImportAndScan(EnableFromControllersPage())
            Dim ref As Integer = DeviceRefOfNode(2)
            Assert.Contains("id=""pollgroup1""", NodePage(ref, "id=node_settings_slider&node_settings_slider=tab_open"))
            ' its Set posts the form's other fields as well; parameter 21 reaches the node and its 1 opens the interval row
            Dim pg As String = NodePage(ref, "ZWCONFIG=TRUE&pollgroup1=1&id=set_pollgroup1&set_pollgroup1=Submit")
            Assert.Contains("13 02 05 70 04 15 01 01", Z.Log)
            Assert.Contains("id=""pollgroup1time""", pg)
        Finally
            Finish()
        End Try
    End Sub

    <Fact>
    Public Sub NodeSettings_DomeWaterSensorsAlarmSettings_OnItsPageAndSetAtTheirOwnParameters()
        Start(nodes:={"2,021F,0003,0085,1.0,0001,1", "3,0258,0003,0082,1.0,0001,1"})
        Try
            ImportAndScan(EnableFromControllersPage())
            ' the water sensor's beep length (parameter 4, 1 byte) on its page, set at the node
            Dim ref As Integer = DeviceRefOfNode(2)
            Dim beep As String = "SETTING4-543-133-3-1-4"
            Assert.Contains("id=""SET_" & beep & """", NodePage(ref, "id=node_settings_slider&node_settings_slider=tab_open"))
            NodePage(ref, String.Format("ZWCONFIG=TRUE&{0}=7&id=SET_{0}&SET_{0}=Submit", beep))
            Assert.Contains("13 02 05 70 04 04 01 07", Z.Log)
            ' the door sensor's page has its own two parameters only
            Dim door As String = NodePage(DeviceRefOfNode(3), "id=node_settings_slider&node_settings_slider=tab_open")
            Assert.Contains("BASIC SET Off Delay", door)
            Assert.DoesNotContain("water is detected", door)
        Finally
            Finish()
        End Try
    End Sub

    <Fact>
    Public Sub NodeAssociations_RetrieveListsTheGroups_Node1AddedAndRemovedAtTheNode()
        Start()
        Try
            ImportAndScan(EnableFromControllersPage())
            Dim ref As Integer = DeviceRefOfNode(2)
            NodePage(ref, "id=node_associations_slider&node_associations_slider=tab_open")
            Dim retrieve As String = String.Format("zwave_source={0}&id=GetAssoc_{0}&GetAssoc_{0}=Submit", ref)
            Dim groups As String = NodePage(ref, retrieve)
            Assert.Contains("<option value=""3"">Group 3", groups)
            ' no destination chosen yet: the blank entry is preselected, not HomeSeer
            Assert.Contains("<option value=""-1"">HomeSeer</option>", groups)

            ' node 1, the controller ("HomeSeer" on the page), added to group 1 and removed again, each read back by Retrieve
            NodePage(ref, "zwave_source=" & ref & "&zwave_group=1&zwave_destination=-1&id=add_association&add_association=Submit")
            Assert.Contains("HomeSeer (ID: 1)", NodePage(ref, retrieve))
            NodePage(ref, "zwave_source=" & ref & "&id=del_1_0_1&del_1_0_1=Submit")
            Dim pg As String = NodePage(ref, retrieve)
            Assert.DoesNotContain("HomeSeer (ID: 1)", pg)
            Assert.Contains("No associations or could not get association information from the device.", pg)
        Finally
            Finish()
        End Try
    End Sub

    <Fact>
    Public Sub FirmwareUpdate_HexUploadedThroughThePageAndStarted_ArrivesAtTheNode()
        Dim dir As String = Path.Combine(Path.GetTempPath, "pluginhost-firmware")
        Start(extra:="--image-dir " & dir)
        Try
            ImportAndScan(EnableFromControllersPage())
            Dim ref As Integer = DeviceRefOfNode(2)
            Assert.Contains("Version: 1.2", NodePage(ref))

            ' the uploader's form as the browser posts it (multipart, the file with the uploader's values), then Start
            Dim img As Byte() = FirmwareUpdateTests.Image(3000, 7)
            Dim part As String = "--b" & vbCrLf & "Content-Disposition: form-data; name="
            Dim body As String = part & """ref""" & vbCrLf & vbCrLf & ref & vbCrLf & part & """firmwarefile""" & vbCrLf & vbCrLf & "true" & vbCrLf &
                                 part & """uploader""; filename=""fw.hex""" & vbCrLf & "Content-Type: application/octet-stream" & vbCrLf & vbCrLf & FirmwareUpdateTests.IntelHex(img) & vbCrLf & "--b--" & vbCrLf
            Assert.Contains("id=""FirmwareStart""", NodePage(ref, PluginHost.Program.Upload("multipart/form-data; boundary=b", body)))
            NodePage(ref, "FirmRef=" & ref & "&id=FirmwareStart&FirmwareStart=Submit")

            Dim pg As String = ""
            Assert.True(StartTests.WaitFor(Function()
                                               pg = NodePage(ref)
                                               Return pg.Contains("Firmware Completion Status: Finished")
                                           End Function, 60), pg & Z.Log)
            Assert.Equal(img, File.ReadAllBytes(Path.Combine(dir, "node2.bin")))
            Assert.Contains("Version: 1.3", pg)
        Finally
            Finish()
            If Directory.Exists(dir) Then Directory.Delete(dir, True)
            File.Delete(Path.Combine(Path.GetTempPath, "fw.hex")) ' where the plug-in moved the upload
        End Try
    End Sub

End Class

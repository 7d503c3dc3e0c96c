' Builds the HTML table rows for editing a manual scene on a Z-Wave scene controller and returns
' them as one string for the settings page. The function reads the device's scene object, then
' fills drop lists for the scene number and ramp rate. It adds one row per node already in the
' scene, with level, delay and remove controls, and then offers a sorted list of eligible nodes
' and controllers to add. Row shading follows the class-level iTR flag, which is flipped after
' each logical row. On success the scene object is written back to the device and the device is
' saved, so rendering also persists it; any failure returns plain text instead of HTML.
Imports System.Text
Imports Scheduler
Imports Scheduler.clsJQuery
Imports HomeSeerAPI
Imports Zensys.ZWave
Imports System.Web
Partial Public Class WebCode_Settings
    Inherits PageBuilderAndMenu.clsPageBuilder

#Region "functions to modify z-wave settings UI"

    ''' <summary>
    ''' Returns either the HTML fragment or an error sentence in the same string, so the caller
    ''' cannot tell the two apart by type. Each per-node control is named with a fixed prefix plus
    ''' the node ID, for example scene_delay_12 for node 12.
    ''' </summary>
    Private Function ModDevice_ZWave_SceneController_MANUAL(ByRef zd As clsZWaveDevice, ByRef zNet As clsZWNetwork_V3dot0, ByVal current_parm_val As Integer, ByVal PageName As String) As String

        ' shows set scene control UI for a scene controller
        Dim x As Integer
        Dim stb As New StringBuilder
        Dim vdl1 As clsJQuery.jqDropList = Nothing
        Dim vdl2 As clsJQuery.jqButton = Nothing
        Dim selected As Integer
        Dim zs As clsZWScene = Nothing
        Dim z As Integer
        Dim scenearray() As Integer
        Dim focus_set As Boolean = False

        Dim x_default_delay As Integer
        Dim mydevs_name As String

        ' The outer handler turns any unexpected exception in the build into a logged error and an
        ' error string.
        Try
            ' The null checks return before any HTML is built, so the caller gets only the message
            ' text.
            If zNet Is Nothing Then
                ModDevice_ZWave_SceneController_MANUAL = "Error, cannot modify scene controller manual scene due to the Z-Wave Network passed being NOTHING."
                Exit Function
            End If

            If zd Is Nothing Then
                ModDevice_ZWave_SceneController_MANUAL = "Error, cannot modify scene controller manual scene due to the Z-Wave Device passed being NOTHING."
                Exit Function
            End If

            ' show scene selection
            stb.Append(Web_UI_Util.HTML_StartRow)
            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT))
            stb.Append(RM.GS("Scene_number"))
            stb.Append("</td>")

            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT))

            ' A missing scene object is reported as an error rather than built on the fly.
            zs = zd.ZWData.Scene

            If zs Is Nothing Then
                ModDevice_ZWave_SceneController_MANUAL = "Error, the scene could not be created - the device/node may be missing information needed to establish a scene object."
                Exit Function
            End If

            ' The current scene number comes from HomeScene first and falls back to AspireScene; a
            ' failure reading either leaves 0, meaning no current scene.
            selected = 0
            Try
                If zs.HomeScene > 0 Then
                    selected = zs.HomeScene
                ElseIf zs.AspireScene > 0 Then
                    selected = zs.AspireScene
                End If
            Catch ex As Exception
                selected = 0
            End Try

            ' FreeSceneList supplies the scene numbers offered in the drop list.
            scenearray = zNet.gZWave.FreeSceneList

            vdl1 = New jqDropList("scene_number", PageName, False)

            ' With no free list, every number from 1 to 255 is offered with 1 preselected,
            ' whatever the current scene is.
            If scenearray Is Nothing Then
                vdl1.AddItem("1", "1", True)

                For z = 2 To 255
                    vdl1.AddItem(z.ToString, z.ToString, False)
                Next
                focus_set = False
            Else
                ' When there is a current scene, it is listed first and preselected, and any copy
                ' of it in the free list is skipped. For example, with current 5 and free list
                ' {3,5,7} the list reads "5 (Current)", 3, 7.
                If selected > 0 Then
                    vdl1.AddItem(selected.ToString & " (Current)", selected.ToString, True)
                    focus_set = False
                    For z = 0 To scenearray.Length - 1
                        If scenearray(z) <> selected Then
                            vdl1.AddItem(scenearray(z).ToString, scenearray(z).ToString, False)
                        End If
                    Next
                Else
                    ' With no current scene the first free number is preselected; an empty free
                    ' list fails here at index 0, and the outer handler returns its exception
                    ' text.
                    vdl1.AddItem(scenearray(0).ToString, scenearray(0).ToString, True)
                    For z = 1 To scenearray.Length - 1
                        vdl1.AddItem(scenearray(z).ToString, scenearray(z).ToString, False)
                    Next
                    focus_set = False
                End If
            End If

            stb.Append(vdl1.Build)
            stb.Append("</td>")

            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 2, Web_UI_Util.HTML_Align.RIGHT))
            stb.Append("</td>")

            stb.Append("</tr>" & vbCrLf)
            ' Flips the shared row flag after each completed row so alternate rows are shaded
            ' differently.
            iTR = iTR Xor 1

            ' show a ramp rate selection
            stb.Append(Web_UI_Util.HTML_StartRow)
            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT))
            stb.Append(RM.GS("ramp_rate"))
            stb.Append("</td>")

            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT))

            vdl1 = New jqDropList("scene_ramp_rate", PageName, False)
            Dim ramp_rate As Integer
            Try
                ' A failure reading the ramp rate gives -1, which matches no item, so nothing is
                ' preselected.
                ramp_rate = zs.RampRate
            Catch ex As Exception
                ramp_rate = -1 ' assume unknown
            End Try

            ' Values 1 to 127 are seconds and 128 to 254 are minutes counted from 128. For
            ' example, 130 shows as "3 Minutes" and 127 as "127 Seconds"; 255 means the device
            ' default.
            vdl1.AddItem("Instant", "0", Util.IIf(ramp_rate = 0, True, False))
            For z = 1 To 127
                vdl1.AddItem(z.ToString & " Seconds", z.ToString, Util.IIf(ramp_rate = z, True, False))
            Next
            For z = 128 To 254
                vdl1.AddItem((z - 127).ToString & " Minutes", z.ToString, Util.IIf(ramp_rate = z, True, False))
            Next
            vdl1.AddItem("Device Default", "255", Util.IIf(ramp_rate = 255, True, False))

            stb.Append(vdl1.Build)
            stb.Append("</td>")

            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 2))
            stb.Append("</td>")

            stb.Append("</tr>" & vbCrLf)
            iTR = iTR Xor 1

            Dim min_count_to_show_devices As Integer = 0
            ' With HomeSeer Z-Wave in use the threshold is -1, so the device section is shown even
            ' for an empty scene. Otherwise at least one scene entry is needed.
            If zNet.gNoHSZWave = False Then min_count_to_show_devices = -1

            If zs.Count > min_count_to_show_devices Then ' only show the devices if we have some defined or in no HS Z-Wave devices scene

                stb.Append(Web_UI_Util.HTML_StartRow)
                stb.Append(Web_UI_Util.HTML_StartCell("tableheader", 1))
                stb.Append("<i><b>" & RM.GS("Device") & "&nbsp;Name : Node&nbsp;ID</b></i>")
                stb.Append("</td>")

                stb.Append(Web_UI_Util.HTML_StartCell("tableheader", 1))
                stb.Append("<i><b>" & RM.GS("Command") & "</b></i>")
                stb.Append("</td>")

                stb.Append(Web_UI_Util.HTML_StartCell("tableheader", 1))
                stb.Append("<i><b>" & RM.GS("Delay") & "</b></i>")
                stb.Append("</td>")

                stb.Append(Web_UI_Util.HTML_StartCell("tableheader", 1))
                stb.Append("<i><b>" & RM.GS("Remove_add") & "</b></i>")
                stb.Append("</td>")

                stb.Append("</tr>" & vbCrLf)
                iTR = iTR Xor 1

                ' set device values in scene
                Dim scd_array() As clsZWSceneData = Nothing
                Dim myscene_data As clsZWSceneData = Nothing
                Dim mydevice2 As clsZWaveDevice

                ' Each scene entry becomes one table row; entries that are null are ignored.
                scd_array = zs.AllSceneData_Array

                If scd_array IsNot Nothing AndAlso scd_array.Count > 0 Then
                    For x = 0 To scd_array.Count - 1
                        myscene_data = scd_array(x)

                        If myscene_data Is Nothing Then Continue For

                        ' Entries for a controller interface are hidden entirely when the network
                        ' runs without HomeSeer Z-Wave.
                        If zNet.gZWave.IsControllerInterface(myscene_data.NodeID) = True Then
                            If zNet.gNoHSZWave = True Then
                                Continue For
                            End If
                        End If

                        stb.Append(Web_UI_Util.HTML_StartRow)
                        stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT))
                        mydevice2 = Nothing

                        ' A controller interface is labelled HomeSeer. Other nodes are labelled
                        ' with the device's display name and node ID, with "(ns)" added for
                        ' entries marked non-scene-capable.
                        If zNet.gZWave.IsControllerInterface(myscene_data.NodeID) = True Then
                            stb.Append("HomeSeer")
                        Else
                            mydevice2 = zNet.gZWave.Find_First_Device_Using_ZWave_NodeID(myscene_data.NodeID)
                            If mydevice2 Is Nothing = False Then
                                mydevs_name = Util.DeviceName(mydevice2) ' use any name override
                                stb.Append(mydevs_name & ":" & myscene_data.NodeID.ToString) ' ok for manual scene control
                                If myscene_data.NonSceneCapable Then
                                    stb.Append(" (ns)")
                                End If
                            Else
                                ' A node with no matching device is dropped from the table.
                                Continue For
                            End If
                        End If

                        stb.Append("</td>")

                        ' The controller interface row has no editable level or delay; both are
                        ' carried in hidden fields, with only a remove button visible.
                        If zNet.gZWave.IsControllerInterface(myscene_data.NodeID) Then

                            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT))
                            stb.Append("<i>" & RM.GS("Always_sendON") & "</i>&nbsp;&nbsp;")
                            stb.Append("</td>")

                            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.RIGHT)) ' empty
                            stb.Append("</td>")

                            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT))


                            'add the hidden value of the control level (on is the only thing we can do for the internal HS Z-Wave scene)
                            Dim hiddencontrolname = "scene_control_" & zNet.gZWave.ZWMain.CTRL_Node.ToString
                            ' The level field is keyed by the main controller's node while the
                            ' delay field below is keyed by the entry's node.
                            stb.Append(Web_UI_Util.AddHidden(hiddencontrolname, "255")) ' means to set hs3 device on

                            ' set delay hidden
                            hiddencontrolname = "scene_delay_" & myscene_data.NodeID.ToString
                            stb.Append(Web_UI_Util.AddHidden(hiddencontrolname, "0")) ' means 0 delay

                            vdl2 = New jqButton("remove_device_from_scene_" & myscene_data.NodeID.ToString, RM.GS("Remove"), PageName, True)
                            stb.Append(vdl2.Build)
                            stb.Append("</td>")

                            stb.Append("</tr>" & vbCrLf)

                        ElseIf mydevice2.Can_Dim Then

                            ' The dimmer list offers Off (0), levels 1 to 98, On (99) and the raw
                            ' value 255. A stored level of 0 or below selects Off, and 99 selects
                            ' On.
                            vdl1 = New jqDropList("scene_control_" & myscene_data.NodeID.ToString, PageName, False)

                            vdl1.AddItem("On", "99", Util.IIf(myscene_data.Level = 99, True, False))
                            vdl1.AddItem("Off", "0", Util.IIf(myscene_data.Level < 1, True, False))
                            For z = 1 To 98
                                vdl1.AddItem(z.ToString & "%", z.ToString, Util.IIf(myscene_data.Level = z, True, False))
                            Next
                            vdl1.AddItem("255", "255", Util.IIf(myscene_data.Level = 255, True, False))

                            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT))

                            stb.Append(vdl1.Build)

                            ' The footnote follows the value the caller passed.
                            If current_parm_val = 100 Then
                                stb.Append("&nbsp;*&nbsp;255&nbsp;is&nbsp;a&nbsp;special value for dimmers not supported by all devices.")
                            End If
                            stb.Append("</td>")


                            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT))


                            Dim stbtst = "scene_delay_" & myscene_data.NodeID.ToString
                            ' The delay box is prefilled with the entry's stored delay and is four
                            ' characters wide.
                            Dim mydelay As New jqTextBox(stbtst, "text", myscene_data.Delay.ToString, PageName, 4, False)
                            stb.Append(mydelay.Build)

                            stb.Append("</td>")

                            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT))

                            vdl2 = New jqButton("remove_device_from_scene_" & mydevice2.Node_ID.ToString, RM.GS("Remove"), PageName, True)
                            stb.Append(vdl2.Build)
                            stb.Append("</td>")

                            stb.Append("</tr>" & vbCrLf)


                        Else 'can't dim so has to be on/off

                            vdl1 = New jqDropList("scene_control_" & myscene_data.NodeID.ToString, PageName, False)

                            ' For on/off devices only 255 counts as On; any other stored level,
                            ' such as 99, preselects Off.
                            vdl1.AddItem("On", "255", Util.IIf(myscene_data.Level = 255, True, False))
                            vdl1.AddItem("Off", "0", Util.IIf(myscene_data.Level = 255, False, True))

                            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT))
                            stb.Append(vdl1.Build)
                            stb.Append("</td>")

                            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT))

                            Dim mydelay2 As New jqTextBox("scene_delay_" & myscene_data.NodeID.ToString, "text", myscene_data.Delay.ToString, PageName, 4, False)
                            stb.Append(mydelay2.Build)
                            stb.Append("</td>")

                            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT))
                            vdl2 = New jqButton("remove_device_from_scene_" & mydevice2.Node_ID.ToString, RM.GS("Remove"), PageName, True)
                            stb.Append(vdl2.Build)
                            stb.Append("</td>")

                            stb.Append("</tr>" & vbCrLf)

                        End If

                    Next
                End If

                ' This extra flip after the device rows changes the shading of the rows that
                ' follow.
                iTR = iTR Xor 1

                ' The delays note row is added only when the network runs without HomeSeer Z-Wave.
                If zNet.gNoHSZWave = True Then

                    stb.Append(Web_UI_Util.HTML_StartRow)
                    stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 2, Web_UI_Util.HTML_Align.RIGHT))
                    stb.Append("&nbsp;")
                    stb.Append("</td>")

                    stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT))

                    stb.Append(RM.GS("delays"))
                    stb.Append("</td>")

                    stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.RIGHT))
                    stb.Append("&nbsp;")
                    stb.Append("</td>")

                    stb.Append("</tr>" & vbCrLf)
                    iTR = iTR Xor 1

                End If

                stb.Append(Web_UI_Util.HTML_StartRow)
                ' A horizontal rule spanning eight columns separates the existing entries from the
                ' add-device row.
                stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
                stb.Append("<hr>")
                stb.Append("</td>")
                stb.Append("</tr>" & vbCrLf)

                stb.Append(Web_UI_Util.HTML_StartRow)
                stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
                stb.Append(RM.GS("add_device2"))
                stb.Append("</td>")

                ' Device names are keyed into a SortedList, so the add list comes out ordered by
                ' name regardless of the source order.
                Dim sorted_names As New SortedList

                x_default_delay = 1

                Dim mydevs As List(Of clsZWaveDevice) = Nothing
                ' Candidates for adding come from the network's devices, sorted by name.
                mydevs = zNet.MyDevicesSortedName(False)

                If mydevs Is Nothing = False AndAlso mydevs.Count > 0 Then
                    For Each mydevice As clsZWaveDevice In mydevs

                        If mydevice Is Nothing Then Continue For

                        ' Child devices, nodes that are not listening, and nodes matched by the
                        ' filters below are never offered.
                        If mydevice.CHILD = True Then Continue For

                        If zNet.gZWave.ZWMain.IsListening(mydevice.Node_ID) = False Then Continue For

                        ' A node with no manufacturer ID, product ID or product type that reports
                        ' the MARK class is excluded.
                        If mydevice.ZWRoot.Manufacturer_ID < 1 And mydevice.ZWRoot.Manufacturer_Prod_ID = 0 And _
                            mydevice.ZWRoot.Manufacturer_Prod_Type = 0 And mydevice.ZWRoot.CheckClass(CommandClasses.Types.MARK) = True Then
                            Continue For
                        End If

                        ' Nodes with this manufacturer and product-type pair are excluded.
                        If mydevice.ZWRoot.Manufacturer_ID = 26 And mydevice.ZWRoot.Manufacturer_Prod_Type = 21314 Then Continue For

                        ' Generic and static controllers are excluded here; controllers are listed
                        ' separately above the devices.
                        If mydevice.ZWRoot.Node_Type = GenericDevices.Types.GENERIC_CONTROLLER Then Continue For

                        If mydevice.ZWRoot.Node_Type = GenericDevices.Types.STATIC_CONTROLLER Then Continue For

                        ' A node qualifies if it reports BASIC or SCENE_ACTIVATION. It also
                        ' qualifies if the edited controller zd passes the Cooper check, or if the
                        ' network allows non-scene devices.
                        If mydevice.ZWRoot.CheckClass(CommandClasses.Types.BASIC) = True Or _
                            mydevice.ZWRoot.CheckClass(CommandClasses.Types.SCENE_ACTIVATION) = True Or _
                            clsZwave.IsCooperSceneController(zd) = True Or zNet.AlwaysAllowNonSceneDevices _
                            Then

                            Dim already_handled As Boolean = False
                            ' Nodes already present in the scene are left out, so the add list
                            ' holds only new members.
                            If scd_array IsNot Nothing AndAlso scd_array.Count > 0 Then
                                For Each scenedata As clsZWSceneData In scd_array
                                    If scenedata Is Nothing Then Continue For
                                    If scenedata.NodeID = mydevice.Node_ID Then
                                        already_handled = True
                                        Exit For
                                    End If
                                Next
                            End If

                            If already_handled = False Then
                                Dim myitem2 As New NodeStuff
                                myitem2.NName = Util.DeviceName(mydevice) ' use any name override
                                myitem2.NNum = mydevice.Node_ID.ToString
                                Try
                                    ' A duplicate name gets a suffix of an underscore and the
                                    ' device reference. For example, a second "Lamp" becomes
                                    ' "Lamp_42" for reference 42; a collision on that suffixed key
                                    ' is not caught here and reaches the outer handler.
                                    sorted_names.Add(myitem2.NName, myitem2) ' this throws exception if already exists, trap it
                                Catch ex As Exception
                                    sorted_names.Add(myitem2.NName & "_" & mydevice.dvRef.ToString, myitem2)
                                End Try
                            End If
                        End If
                    Next
                End If

                stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 2, Web_UI_Util.HTML_Align.LEFT))

                vdl1 = New jqDropList("scene_add_device", PageName, False)

                Dim vThings As clsZWDataManager.clsZWStuff = Nothing
                Try
                    ' A failure fetching the interface data leaves it Nothing, which falls back to
                    ' listing HomeSeer alone.
                    vThings = zNet.GetStuff
                Catch ex As Exception
                    vThings = Nothing
                End Try

                Dim have_ctrlr_nodes As Integer = 0

                ' Controller choices are listed before the devices. HomeSeer is listed first and
                ' preselected; with more than one interface, each fully initialised interface
                ' whose controller node differs from the main one is also listed.
                If zNet.gNoHSZWave = False Then

                    If vThings IsNot Nothing AndAlso vThings.IFace_Count > 1 Then

                        vdl1.AddItem("HomeSeer", zNet.gZWave.ZWMain.CTRL_Node.ToString, True)
                        have_ctrlr_nodes = 1

                        Dim vControllerInterface As ZWaveAPI
                        For z1 = 0 To vThings.IFace_Count_MinusOne
                            vControllerInterface = vThings.IFace_Get_ByIndex(z1)
                            If vControllerInterface Is Nothing = True Then Continue For
                            If vControllerInterface.InitFull = False Then Continue For

                            If vControllerInterface.CTRL_Node = zNet.gZWave.ZWMain.CTRL_Node Then ' could be HS
                                Continue For
                            Else
                                have_ctrlr_nodes = have_ctrlr_nodes + 1
                                vdl1.AddItem(vControllerInterface.gFriendlyName & " (" & vControllerInterface.CTRL_Node.ToString & ")", vControllerInterface.CTRL_Node.ToString, False)
                            End If

                        Next
                    Else
                        vdl1.AddItem("HomeSeer", zNet.gZWave.ZWMain.CTRL_Node.ToString, True)
                        have_ctrlr_nodes = 1
                    End If

                Else
                    ' Without HomeSeer Z-Wave no controller entries are offered, only devices.
                    have_ctrlr_nodes = 0
                End If


                ' Items are read back by index from the SortedList, so they appear in key order.
                For z = 0 To sorted_names.Count - 1
                    Dim item As NodeStuff = CType(sorted_names.GetByIndex(z), NodeStuff)
                    If item Is Nothing = False Then
                        vdl1.AddItem(item.NName, item.NNum, False)
                    End If
                Next

                stb.Append(vdl1.Build)
                stb.Append("</td>")


                stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT))


                ' The Add button posts the choice made in scene_add_device.
                vdl2 = New jqButton("add_device_to_scene", "Add", PageName, True)
                stb.Append(vdl2.Build)
                stb.Append("</td>")

                stb.Append("</tr>" & vbCrLf)
                iTR = iTR Xor 1
            End If


            stb.Append(Web_UI_Util.HTML_StartRow)
            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.RIGHT))
            stb.Append("&nbsp;")
            stb.Append("</td>")

            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.RIGHT))

            ' This row is added whether or not the device section was shown.
            vdl2 = New jqButton("reload_sceneinfo", RM.GS("load_scene"), PageName, True)
            stb.Append(vdl2.Build)
            stb.Append("</td>")

            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 2, Web_UI_Util.HTML_Align.LEFT))

            stb.Append(RM.GS("scene_warning1"))
            stb.Append("&nbsp;&nbsp;" & RM.GS("scene_warning2"))
            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf)


            iTR = iTR Xor 1 ' flip it to start with the color we didn't end with

            ' save device for these changes
            Try
                ' The scene object is stored back on the device and the device is saved through
                ' DoDBConfigItem. Any failure in this save is ignored, so the HTML is still
                ' returned.
                zd.ZWData.Scene = zs
                DoDBConfigItem(DBDoWhat.SaveZWDevice, zd, zd.dvRef)
            Catch ex As Exception
            End Try

        Catch ex As Exception
            Util.LogError("Exception in ModDevice for MANUAL scene: " & ex.Message)
            ModDevice_ZWave_SceneController_MANUAL = "Exception generating UI for MANUAL scene: " & ex.Message
            Exit Function
        End Try

        ModDevice_ZWave_SceneController_MANUAL = stb.ToString

    End Function


#End Region ' functions to modify z-wave settings UI

End Class

' Builds and handles a web page for managing Z-Wave scenes: choosing a network and a scene,
' creating, renaming and deleting scenes, setting a scene number and ramp rate, and editing member
' devices with their levels or thermostat settings. GetPagePlugin renders the form for the network
' and scene chosen by each user. postBackProc applies each posted field to that same scene and
' then requests a refresh, so the page is rebuilt from the changed objects. The two methods share
' per-user state in Homey (network home ID) and Sceney (scene name), keyed by user name. They also
' share one gLastSceneError message, which a post sets and the next render shows and clears. The
' control names written by GetPagePlugin, such as scene_level_ followed by a device reference, are
' the names postBackProc parses, so the two must change together.
Imports System.Text
Imports Scheduler
Imports Scheduler.PageBuilderAndMenu
Imports Scheduler.clsJQuery
Imports HomeSeerAPI
Imports HSZWLib
Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses
Imports Zensys.ZWave.GenericDevices

Imports ZW_ConstantsEnums

''' <summary>
''' The chosen network and scene are kept in lists keyed by the user name passed to both page
''' methods. This lets users who share this page object keep separate choices.
''' </summary>
Public Class ScenesWebPage
    Inherits clsPageBuilder

#Region "Class Variables"
    ''' <summary>
    ''' Maps each user name to the home ID of the network that user last chose, stored trimmed and
    ''' upper-cased. GetPagePlugin stores a value only when it is 8 characters long and names an
    ''' existing network. postBackProc stores whatever the Network field posts.
    ''' </summary>
    Private Homey As New SortedList
    ''' <summary>
    ''' Maps each user name to the chosen scene name, with quotes removed. An empty string or a
    ''' missing entry means no scene is chosen, and deleting a scene removes the user's entry.
    ''' </summary>
    Private Sceney As New SortedList
    ''' <summary>
    ''' A single message for all users, not keyed by user like the two lists above. postBackProc
    ''' sets it when an action fails, and the next GetPagePlugin call writes it at the top of the
    ''' page and clears it.
    ''' </summary>
    Private gLastSceneError As String = ""
#End Region

#Region "Helpers"
    ''' <summary>
    ''' Only forwards the page name to clsPageBuilder; no state is set up beyond the field
    ''' initialisers.
    ''' </summary>
    Public Sub New(pagename As String)
        MyBase.New(pagename)
    End Sub

    ''' <summary>
    ''' A scene name as the page keeps it: without quotes, trimmed ("" for Nothing).
    ''' </summary>
    Private Shared Function CleanSceneName(ByVal name As String) As String
        ' Example: a posted value of  Den "Night"  becomes Den Night. Nothing & "" yields "", so a
        ' field that was not posted cleans to an empty name instead of throwing.
        Return (name & "").Replace("'", "").Replace("""", "").Trim
    End Function
#End Region

#Region "Post Back"
    ''' <summary>
    ''' Handles the page's posts: the network and scene chosen; a scene created, renamed or deleted; its scene number,
    ''' ramp rate and check boxes; members added, set (level, thermostat) or removed. Save keeps the scene, Save &amp;
    ''' Deploy programs each member's scene actuator configuration, Save &amp; Test runs the deployed scene.
    ''' </summary>
    ''' <remarks>The controls post the form's fields with their own value (the network, the new scene's name, the
    ''' scene's settings and each member's level); a choice of network or scene sets none of them.</remarks>
    Public Overrides Function postBackProc(page As String, data As String, user As String, userRights As Integer) As String

        ' ParseQueryString decodes the URL-encoded form body. If a field name is repeated, the
        ' collection joins its values with commas, so parts(name) returns them as one string.
        Dim parts As Collections.Specialized.NameValueCollection = System.Web.HttpUtility.ParseQueryString(data)
        Dim pName As String = ""
        Dim pValue As String = ""
        Dim ThisZWNetwork As clsZWNetwork_V3dot0 = Nothing
        Dim thisscene As clsZWScene = Nothing

        ' The user's network and scene, kept as the page reads them
        If parts("Network") IsNot Nothing Then Homey(user) = parts("Network").Trim.ToUpper
        ' These two assignments run before anything else, so the lookups below and the next
        ' GetPagePlugin call both see the new network and scene, even when the post only chose
        ' them.
        If parts("Select_Scene") IsNot Nothing Then Sceney(user) = CleanSceneName(parts("Select_Scene"))

        Try
            ' With no network chosen Scene_Get throws: nothing is done and nothing to show again
            ThisZWNetwork = DM.Network_Get_30(Homey(user))
            ' CStr of a missing Sceney entry gives Nothing. When Scene_Get finds no scene,
            ' thisscene stays Nothing: the field loop then skips every field, and the new-scene
            ' step below treats it as no scene chosen.
            thisscene = ThisZWNetwork.Scene_Get(CStr(Sceney(user)))
            ' A choice of network or scene only chooses: the fields posted with it are those of the scene shown before
            If parts("id") = "Network" Or parts("id") = "Select_Scene" Then
                ' Returning here skips the field loop, so the stale values of the previously shown
                ' scene are not written into the newly chosen one. The refresh makes the page
                ' rebuild for the new choice.
                Me.pageCommands.Add("REFRESH", "TRUE")
                Return MyBase.postBackProc(page, data, user, userRights)
            End If

            ' Each posted field is handled on its own, in the order the form sent it. A field
            ' whose name matches none of the cases, such as a button's id, has no effect here.
            For i As Integer = 0 To parts.Count - 1
                pName = parts.GetKey(i)
                ' pValue is trimmed once here, so the CInt, CShort and CDbl conversions below see
                ' the number without surrounding spaces.
                pValue = parts(pName).Trim
                ' A failure in one field is swallowed here so the remaining fields are still
                ' applied. Examples are a blank choice, an unknown device reference, or a member
                ' whose ThermScene is not set.
                Try
                    If thisscene Is Nothing Then
                        ' No scene chosen, so nothing to set
                    ElseIf pName = "home_scene_number" Then
                        ' Only one of the two scene-number lists is shown at a time, chosen by the
                        ' in-controller settings, so a post normally sets only one of HomeScene
                        ' and AspireScene.
                        thisscene.HomeScene = CInt(pValue)
                    ElseIf pName = "aspire_scene_number" Then
                        thisscene.AspireScene = CInt(pValue)
                    ElseIf pName = "scene_ramprate" Then
                        thisscene.RampRate = CInt(pValue)
                    ElseIf pName = "scene_includehs" Then
                        ' The box counts as ticked only when it posts exactly "checked". Any other
                        ' posted value sets the flag False, and if the field is not posted at all
                        ' the flag keeps its value.
                        thisscene.IncludeHS = (pValue = "checked")
                    ElseIf pName = "aspire_incontroller" Then
                        thisscene.InController = (pValue = "checked")
                    ElseIf pName.StartsWith("scene_level_") Then
                        ' The field name is "scene_level_" (12 characters) followed by the
                        ' member's device reference, so Substring(12) yields the reference. For
                        ' example, scene_level_345 with value 40 sets member 345 to level 40. A
                        ' value above 32767 makes CShort throw, and the level is left unchanged.
                        thisscene.GetSceneDevice(CInt(pName.Substring(12))).Level = CShort(pValue)
                    ElseIf pName.StartsWith("FanMode_") Then
                        ' FanMode_, Mode_ and Setpoint_ also end in the device reference; their
                        ' prefixes are 8, 5 and 9 characters long. They write into the member's
                        ' ThermScene, which GetPagePlugin creates the first time it shows a
                        ' thermostat member. If it is still Nothing, the access throws and the
                        ' field is skipped.
                        thisscene.GetSceneDevice(CInt(pName.Substring(8))).ThermScene.ThermFanMode = CInt(pValue)
                    ElseIf pName.StartsWith("Mode_") Then
                        thisscene.GetSceneDevice(CInt(pName.Substring(5))).ThermScene.ThermMode = CInt(pValue)
                    ElseIf pName.StartsWith("Setpoint_") Then
                        ' CDbl accepts a fractional setpoint such as 21.5. GetPagePlugin shows a
                        ' stored setpoint again only if it lies strictly between 0 and 200.
                        thisscene.GetSceneDevice(CInt(pName.Substring(9))).ThermScene.ThermSetpoint = CDbl(pValue)
                    ElseIf pName = "scene_device_add" Then
                        ' As a node is added to a scene controller's scene: on (99 for a dimmer), not scene-capable without Scene Actuator Configuration
                        Dim zd As clsZWaveDevice = DM.Device_Get(CInt(pValue))
                        ' The posted value is the device reference chosen in the add-device list.
                        ' That list's blank first item posts "", so CInt throws and nothing is
                        ' added.
                        thisscene.AddDevice(New clsZWSceneData With {.dvRef = zd.dvRef, .NodeID = zd.Node_ID, .Level = If(zd.Can_Dim, 99, 255),
                                                                     .NonSceneCapable = Not zd.ZWRoot.CheckClass(CommandClasses.Types.SCENE_ACTUATOR_CONF)})
                    ElseIf pName.StartsWith("delete_device_") Then
                        ' The prefix "delete_device_" is 14 characters long. The suffix is the
                        ' member's device reference, written by the Remove button on that member's
                        ' row.
                        thisscene.DeleteSceneDevice(CInt(pName.Substring(14)))
                    ElseIf pName = "scene_name_rename" And CleanSceneName(pValue) <> "" Then
                        ' The network keeps its scenes by name: the scene is added under the new name, then removed under the old
                        Dim oldname As String = thisscene.SceneName
                        thisscene.SceneName = CleanSceneName(pValue)
                        ' If Scene_Add refuses the new name, the old name is put back on the same
                        ' object, so it again matches the name the network holds it under.
                        If ThisZWNetwork.Scene_Add(thisscene) Then
                            ThisZWNetwork.Scene_Remove(oldname)
                            ' Sceney follows the rename so the next page shows the renamed scene
                            ' as the chosen one.
                            Sceney(user) = thisscene.SceneName
                        Else
                            thisscene.SceneName = oldname
                            gLastSceneError = "The scene was not renamed: another scene is named " & CleanSceneName(pValue) & "."
                        End If
                    End If
                Catch ex As Exception
                    ' A value that is no number (a blank choice) leaves the setting as it was
                End Try
            Next i

            ' A new scene, chosen at once; the network takes no empty name and no name of another scene
            Dim newscene As String = CleanSceneName(parts("scene_name_add"))
            ' The text box is posted empty with every button, so an empty name is ignored while a
            ' scene is chosen. With no scene chosen, the attempt goes ahead, Scene_Add refuses it,
            ' and the message asks for a name. Example: typing Porch and pressing Save creates
            ' Porch, makes it the chosen scene, and the Save step below stores it.
            If parts("scene_name_add") IsNot Nothing And (newscene <> "" Or thisscene Is Nothing) Then
                ' The new scene is created with the network's HomeIDRaw and has no members until
                ' some are added.
                Dim ns As New clsZWScene(ThisZWNetwork.HomeIDRaw)
                ns.SceneName = newscene
                If ThisZWNetwork.Scene_Add(ns) Then
                    ' From here on thisscene is the new scene, so a Save, Deploy or Test in the
                    ' same post acts on it rather than on the scene that was shown.
                    thisscene = ns
                    Sceney(user) = newscene
                Else
                    gLastSceneError = "No scene was created: a new scene needs a name that no other scene has."
                End If
            End If

            ' The network entry is removed by the name in the hidden delete_scene_name field,
            ' while the stored configuration is removed through thisscene. The user's scene choice
            ' is then cleared, so the next page shows no scene chosen.
            If parts("id") = "delete" Then
                ThisZWNetwork.Scene_Remove(parts("delete_scene_name"))
                DoDBConfigItem(DBDoWhat.DeleteZWScene, thisscene)
                Sceney.Remove(user)
            ElseIf parts("id") = "Save" Or parts("id") = "savereprogram" Or parts("id") = "saveandtest" Then
                DoDBConfigItem(DBDoWhat.SaveZWScene, thisscene)
            End If
            ' AndAlso makes the deploy call happen only for Save & Deploy. A False result sets the
            ' message that the next page shows.
            If parts("id") = "savereprogram" AndAlso ThisZWNetwork.gZWave.Program_Saved_ZWave_Scene(thisscene) = False Then
                gLastSceneError = "The scene could not be deployed (it needs a scene number); see the log."
            End If
            ' Execute_ZWave_Saved_Scene is called only for Save & Test, after the save above, and
            ' its result is checked the same way.
            If parts("id") = "saveandtest" AndAlso ThisZWNetwork.gZWave.Execute_ZWave_Saved_Scene(thisscene, True, 0, False) = False Then
                gLastSceneError = "The scene could not be run (it needs members and a scene number); see the log."
            End If
            ' Any exception in the steps above, including a lookup with no network chosen, goes to
            ' the empty Catch: no refresh is requested and no message is set.
            Me.pageCommands.Add("REFRESH", "TRUE")
        Catch ex As Exception

        End Try

        ' Every path ends in the base postBackProc, which receives the pageCommands added above.
        Return MyBase.postBackProc(page, data, user, userRights)
    End Function
#End Region

#Region "Get Page"

    ''' <summary>
    ''' Gets the webpage for managing scenes.
    ''' </summary>
    ''' <param name="pageName"></param>
    ''' <param name="user"></param>
    ''' <param name="userRights"></param>
    ''' <param name="queryString"></param>
    ''' <returns></returns>
    Function GetPagePlugin(ByVal pageName As String, ByVal user As String, _
                           ByVal userRights As Integer, ByVal queryString As String) As String

#Region "Locals"
        Dim parts As Collections.Specialized.NameValueCollection = Nothing

        Dim ThisDevice As clsZWaveDevice

        Dim ThermScene As Cooper_Therm_Scene
        Dim altcount As Integer = 0

        Dim stb As New System.Text.StringBuilder

        Dim thisscene As clsZWScene = Nothing
        Dim newscene As String = ""
        Dim ThisZWNetwork As clsZWNetwork_V3dot0 = Nothing
        Dim tbuf As String = ""

        ' A Cooper remote that holds scenes (set by its replication): its scenes may be Aspire scenes
        Dim got_incontroller As Boolean = (GetINISetting("Settings", "CooperRemotePresent", "False") = "True")
        Dim Thisdata As clsZWSceneData = Nothing

        ' dsel is reused by every drop list below to mark the item to show as selected.
        Dim dsel As Boolean = False
        ' Set when a shown member's root node lacks the SCENE_ACTIVATION class; it controls the
        ' warning row after the member list.
        Dim NonSceneDevice As Boolean = False

        Dim free_ids() As Integer

        ' NodeStuff holds the display name and the device reference (as text) of each device
        ' offered in the add-device list. ZTmpNodeSL sorts those entries by name.
        Dim ZTmpNode As NodeStuff
        Dim ZTmpNodeSL As SortedList

        ' matchFound serves two purposes: the network list sets it first, then it is reset and
        ' used for the scene list.
        Dim matchFound As Boolean = False

        Dim Button1 As jqButton = Nothing

        UsesJqAll = False
        UsesjqCheckBox = True

#End Region

        ' The whole build is in one Try. Any exception not handled by an inner Try returns a line
        ' of error text instead of the page.
        Try

#Region "Get Parts"
            ' Parse the query string into parts
            If (queryString <> "") Then
                ' The query string may name the network (key network or homeid, in any case) and
                ' the scene (key Select_Scene, exact case). Values found here take precedence over
                ' the ones stored for the user.
                parts = System.Web.HttpUtility.ParseQueryString(queryString)

                If parts Is Nothing = False Then
                    If parts.Count > 0 Then
                        Dim thisitem As String = ""
                        Dim thisparm As String = ""

                        For iCtr As Integer = 0 To parts.Count - 1
                            thisitem = parts.GetKey(iCtr)

                            ' Fields without a name are skipped, and a field without a value is
                            ' read as "", so the Trim calls below never run on Nothing.
                            If String.IsNullOrEmpty(thisitem) Then Continue For

                            thisparm = parts.Item(thisitem)
                            If String.IsNullOrEmpty(thisparm) Then thisparm = ""

                            If Util.StringIsNullOrEmpty(thisitem) = False Then

                                ' Example: network=abcd1234 is upper-cased to ABCD1234. Being 8
                                ' characters long, it is looked up, and it is stored in Homey only
                                ' if Network_Get_30 returns a network without throwing. A value of
                                ' any other length, or an unknown one, is ignored and the stored
                                ' choice stays.
                                If thisitem.Trim.ToLower = "network" Or thisitem.Trim.ToLower = "homeid" Then
                                    ' uses the hex home id, so cast this
                                    tbuf = thisparm.Trim.ToUpper

                                    If tbuf Is Nothing Then tbuf = ""

                                    If String.IsNullOrEmpty(tbuf.Trim) = False Then
                                        If tbuf.Trim.Length = 8 Then
                                            ThisZWNetwork = Nothing
                                            Try
                                                ThisZWNetwork = DM.Network_Get_30(tbuf)
                                            Catch ex As Exception
                                                ThisZWNetwork = Nothing
                                            End Try
                                            If ThisZWNetwork Is Nothing = False Then
                                                Try
                                                    ' SortedList.Add throws on an existing key, so the
                                                    ' old entry is removed first. Each call has its own
                                                    ' Try so a failure in one does not stop the other.
                                                    Homey.Remove(user)
                                                Catch ex As Exception

                                                End Try
                                                Try
                                                    Homey.Add(user, tbuf)
                                                Catch ex As Exception

                                                End Try
                                            End If
                                        End If
                                    End If

                                ElseIf thisitem.Trim = "Select_Scene" Then
                                    ' The name is stored even when it is empty, so Select_Scene
                                    ' with a blank value clears the user's scene choice.
                                    newscene = thisparm.Trim

                                    newscene = newscene.Replace("'", "") ' remove all single and double quotes
                                    newscene = newscene.Replace("'", "") ' remove all single and double quotes
                                    newscene = newscene.Replace("""", "") ' remove all single and double quotes

                                    Try
                                        Sceney.Remove(user)
                                    Catch ex As Exception

                                    End Try
                                    Try
                                        Sceney.Add(user, newscene)
                                    Catch ex As Exception

                                    End Try


                                End If
                            End If
                        Next
                    End If
                End If
            End If

            ' If the query string gave no usable network, the home ID stored for the user is
            ' tried. Here its length is checked without trimming. A missing entry or a failed
            ' lookup leaves ThisZWNetwork Nothing, although the single-network case further down
            ' may still set it.
            If ThisZWNetwork Is Nothing Then
                Try
                    tbuf = Homey.Item(user).ToString
                Catch ex As Exception
                    tbuf = ""
                End Try
                If tbuf Is Nothing Then tbuf = ""
                If String.IsNullOrEmpty(tbuf.Trim) = False Then
                    If tbuf.Length = 8 Then
                        Try
                            ThisZWNetwork = DM.Network_Get_30(tbuf)
                        Catch ex As Exception
                            ThisZWNetwork = Nothing
                        End Try
                    End If
                End If
            End If
            If newscene Is Nothing Then newscene = ""
            If ThisZWNetwork Is Nothing = False Then
                ' The scene object is looked up from the name in the current query string or,
                ' when none was given, from the name stored for this user.
                If String.IsNullOrEmpty(newscene.Trim) = True Then
                    Try
                        newscene = Sceney.Item(user).ToString
                    Catch ex As Exception
                        newscene = ""
                    End Try
                    If newscene Is Nothing Then newscene = ""
                End If
                ' A name that Scene_Get cannot resolve, or that makes it throw, leaves thisscene
                ' Nothing. The page then shows the lists but no scene settings or members.
                If String.IsNullOrEmpty(newscene.Trim) = False Then

                        thisscene = Nothing
                        Try
                            thisscene = ThisZWNetwork.Scene_Get(newscene)
                        Catch ex As Exception
                            thisscene = Nothing
                        End Try

                End If
            End If

#End Region

            ' Reset our internal data structure
            reset()

            ' Get page header
            AddHeader(hs.GetPageHeader(pageName, "Z-Wave Scene Configuration", "", "", False, False))

            ' Now begin body for web page
            stb.Append(clsPageBuilder.DivStart(pageName, ""))

#Region "Print Last sceneError"
            ' The message is written and cleared in the same block, so it appears on exactly one
            ' page build after the post that set it. Because it is a single field, that is the
            ' next build for whichever user requests the page first.
            If gLastSceneError Is Nothing = True Then gLastSceneError = ""
            If String.IsNullOrEmpty(gLastSceneError.Trim) = False Then
                stb.Append(clsPageBuilder.DivStart("zwave_errormessage", "class='errormessage'"))
                stb.Append(Web_UI_Util.HTML_StartFont("#D58000") & "<b>")
                stb.Append(gLastSceneError)
                gLastSceneError = ""
                stb.Append("</b></font>" & vbCrLf)
                stb.Append("<br>" & vbCrLf)
                stb.Append(clsPageBuilder.DivEnd)
            End If
#End Region

            ' Now.Millisecond adds a number from 0 to 999 to the form's id and name, so they can
            ' differ from one build to the next.
            stb.Append(clsPageBuilder.FormStart("SceneSettings_" & Now.Millisecond.ToString, "SceneSettingsName_" & Now.Millisecond.ToString, "Post"))

            ' Then all other values
            With stb
                ''''  Main table start
                .Append(Web_UI_Util.HTML_StartTable(1, , , "", "full_width_table") & vbCrLf)
                stb.Append(Web_UI_Util.HTML_StartRow)


#Region "Add Network Selection if necessary - Add New Network, Delete/Rename selected Scene"
                ' With no networks, only this message row is written. The rest of the form,
                ' including every button, is left out.
                If DM.Network_Count < 1 Then

                    .Append(Web_UI_Util.HTML_StartCell("tablecell", 5))
                    .Append("There are no networks in the system, so no Z-Wave scenes may be created.")
                    .Append("</td>")
                    .Append("</tr>" & vbCrLf)
                Else
                    Dim ThisNW As clsZWNetwork_V3dot0 = Nothing

                    Dim counter As Integer = 0
                    Dim tNW As String = ""

                    If DM.Network_Count > 0 Then
                        Dim NW_Lst As New jqDropList("Network", Me.PageName, True)
                        ' The blank first item lets the user leave the network unchosen. Choosing
                        ' a network posts the Network field with its home ID, which postBackProc
                        ' stores in Homey.
                        NW_Lst.AddItem(" ", " ", True)

                        If DM.Network_Get_All Is Nothing = False Then
                            For Each ZNW As clsZWNetwork_V3dot0 In DM.Network_Get_All
                                If ZNW Is Nothing Then Continue For
                                dsel = False
                                If ThisZWNetwork Is Nothing = False Then
                                    If ZNW.HomeID = ThisZWNetwork.HomeID Then
                                        dsel = True
                                        matchFound = True
                                    Else
                                        dsel = False
                                    End If
                                End If


                                ' counter counts the networks listed, and ThisNW keeps the first
                                ' of them for the single-network case below.
                                counter += 1

                                If ThisNW Is Nothing Then
                                    ThisNW = ZNW
                                End If

                                ' The list shows the friendly name when there is one and the home
                                ' ID otherwise; the posted value is always the home ID.
                                tNW = DM.GetFriendly(ZNW.HomeID)
                                If tNW Is Nothing Then tNW = ""
                                If String.IsNullOrEmpty(tNW.Trim) Then tNW = ZNW.HomeID

                                NW_Lst.AddItem(tNW, ZNW.HomeID, dsel)

                            Next
                        End If

                        ' With exactly one network, no list is shown. A hidden Network field
                        ' carries its home ID so every post from the form stores it in Homey.
                        ' ThisZWNetwork is set to that network even if the user never chose it.
                        If counter = 1 And ThisNW Is Nothing = False Then
                            .Append(Web_UI_Util.AddHidden("Network", ThisNW.HomeID))
                            ThisZWNetwork = ThisNW
                        Else
                            .Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
                            .Append("Network:")
                            .Append("</td>")
                            .Append(Web_UI_Util.HTML_StartCell("tablecell", 4))
                            .Append(NW_Lst.Build)
                            .Append("</td>")
                        End If

                    End If

                    .Append("</tr>" & vbCrLf)

                    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    ' Now add the little "Create a New Scene:" text box
                    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    ' Next line has label Add on left and text box on right
                    stb.Append(Web_UI_Util.HTML_StartRow)

                    .Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
                    ' The box posts scene_name_add with every button. postBackProc turns it into a
                    ' new scene when its cleaned value is not empty.
                    Dim SceneTB As New jqTextBox("scene_name_add", "text", "", pageName, 20)
                    .Append("Create a New Scene:")
                    .Append(Web_UI_Util.HTML_StartCell("tablecell", 4))
                    .Append(SceneTB.Build())
                    .Append("</td>")
                    .Append("</tr>" & vbCrLf)

                    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    ' Add Drop Down
                    '  Or choose an existing scene
                    '  Delete Scene Action
                    '  Rename Scene to Action
                    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    ' Now the Drop down for an existing scene
                    stb.Append(Web_UI_Util.HTML_StartRow)
                    ' The network loop above also set matchFound, so it is cleared here. From this
                    ' point it means only that the stored scene was found among the listed scenes,
                    ' and it controls whether the Rename and Delete controls appear.
                    matchFound = False
                    If ThisZWNetwork Is Nothing = False Then

                        ' The scene list appears only when the network has scenes. It is filled by
                        ' index from 0 to Scene_Count_MinusOne, skipping entries that come back
                        ' Nothing.
                        If ThisZWNetwork.Scene_Count > 0 Then

                            Dim ThisSOD As clsZWScene = Nothing
                            Dim DSL As jqDropList = New jqDropList("Select_Scene", pageName, True)
                            ' Choosing the blank item posts Select_Scene with a blank value, which
                            ' clears the user's scene choice.
                            DSL.AddItem(" ", " ", True)
                            For iy As Integer = 0 To ThisZWNetwork.Scene_Count_MinusOne
                                dsel = False

                                ThisSOD = ThisZWNetwork.Scene_Get_ByIndex(iy)
                                If ThisSOD Is Nothing Then Continue For
                                ' Manual scenes are left out of the list. If the stored scene is a
                                ' manual one, nothing matches it, matchFound stays False, and Rename
                                ' and Delete are not shown.
                                If ThisSOD.IsManual = True Then Continue For

                                If thisscene Is Nothing = False Then
                                    ' The scene is matched by its exact name. A match both selects
                                    ' it in the list and makes the Rename and Delete controls
                                    ' appear below.
                                    If ThisSOD.SceneName = thisscene.SceneName Then
                                        dsel = True
                                        matchFound = True
                                    End If
                                End If

                                DSL.AddItem(ThisSOD.SceneName, ThisSOD.SceneName, dsel)
                            Next

                            ' Add Drop Down
                            '  Or choose an existing scene
                            '  Delete Scene Action
                            '  Rename Scene to Action
                            .Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
                            .Append("Or Choose an Existing Scene:")
                            .Append("</td>")
                            .Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
                            .Append(DSL.Build())
                            .Append("</td>")
                        End If
                        If matchFound = True Then
                            ' The box posts scene_name_rename. postBackProc renames only when the
                            ' cleaned value is not empty, so a box left empty changes nothing.
                            Dim RnTB As New jqTextBox("scene_name_rename", "text", "", pageName, 20, True)
                            RnTB.editable = False
                            .Append(Web_UI_Util.HTML_StartCell("tablecell", 2))
                            .Append("Rename To:")
                            .Append(RnTB.Build())
                            .Append("</td>")

                            .Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
                            ' thisscene cannot be Nothing here: matchFound is reset just before the
                            ' scene list is built, and it is set True only when a listed scene's
                            ' name matches thisscene, so the delete button always carries a real
                            ' scene name.
                            .Append(Web_UI_Util.AddHidden("delete_scene_name", thisscene.SceneName))
                            ' The button posts id delete. postBackProc handles it by removing the
                            ' scene named in the hidden field written just above.
                            Dim Button As New jqButton("delete", Web_UI_Util.HTML_StartFont("#FF0000") & "Delete Scene</font>", pageName, True)
                            Button.style = "vertical-align: middle;"
                            Button.imagePathNormal = "/images/HomeSeer/ui/Delete.png"
                            Button.toolTip = "Delete Scene"
                            .Append(Button.Build & vbCrLf)
                        End If

                    End If
                    .Append("</td>")

                    .Append("</tr>" & vbCrLf)
#End Region

                    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    ' If no active network or no scene selected on active network, gripe
                    ' else
                    '  On ctrl/home scene number, ramp rate, include in HomeSeer, 
                    '   Aspire remote controller
                    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    If ThisZWNetwork Is Nothing = False Then

                        ' The settings row has its own Try, so an error here is logged and the
                        ' member list below is still built.
                        Try

                            .Append(Web_UI_Util.HTML_StartRow & vbCrLf)

                            .Append(Web_UI_Util.HTML_StartCell("tablecell", 1, , True) & vbCrLf)
                            .Append("</td>")

                            .Append(Web_UI_Util.HTML_StartCell("tablecell", 1, , True) & vbCrLf)
                            If thisscene Is Nothing Then
                                ' No Scene to add anything to...
                            Else
                                ' FreeSceneList gives the unused scene numbers to offer. If it
                                ' returns Nothing, a note is shown in place of the number list.
                                free_ids = ThisZWNetwork.gZWave.FreeSceneList

                                If free_ids Is Nothing = True Then
                                    .Append("No Available Scene IDs")
                                Else
                                    ' We have free ids.  Either add to controller or homeseer (cannot use
                                    ' 0 for controller, but can use in homeseer)
                                    If thisscene.InController = True And got_incontroller = True Then
                                        ' Add ID numbers for controller
                                        Dim tmpIDs As New jqDropList("aspire_scene_number", pageName, False)
                                        ' The list posts aspire_scene_number only when both the
                                        ' scene's InController flag and the remote setting are
                                        ' true. Otherwise home_scene_number is shown, so one page
                                        ' edits only one of the two numbers. A current number from
                                        ' 1 to 255 is listed first and selected, followed by every
                                        ' free number. For example, current 5 with free numbers 1,
                                        ' 2, 3 gives 5 (Current), 1, 2, 3.
                                        If thisscene.AspireScene > 0 And thisscene.AspireScene < 256 Then
                                            ' Add current one, then allow substitution
                                            tmpIDs.AddItem(thisscene.AspireScene.ToString & " (Current)", _
                                                           thisscene.AspireScene.ToString, True)

                                            ' Add the rest
                                            For iy As Integer = 0 To free_ids.Length - 1
                                                tmpIDs.AddItem(free_ids(iy).ToString, _
                                                               free_ids(iy).ToString, False)
                                            Next

                                        Else
                                            ' Add the rest
                                            tmpIDs.AddItem(free_ids(0).ToString, _
                                                           free_ids(0).ToString, True)

                                            ' The loop starts at 1 because the first free number
                                            ' was already added as the selected item. A scene
                                            ' without a number therefore gets the first free one
                                            ' as soon as the form is posted. For example, free
                                            ' numbers 7 and 8 give 7 (selected), then 8.
                                            For iy As Integer = 1 To free_ids.Length - 1
                                                tmpIDs.AddItem(free_ids(iy).ToString, _
                                                               free_ids(iy).ToString, False)
                                            Next
                                        End If

                                        .Append("Scene Number:" & tmpIDs.Build)

                                    Else
                                        ' Add ID numbers for HomeSeer
                                        Dim tmpIDHs As New jqDropList("home_scene_number", pageName, False)
                                        ' The same rules apply to the HomeSeer scene number,
                                        ' checked against HomeScene.
                                        If thisscene.HomeScene > 0 And thisscene.HomeScene < 256 Then
                                            ' Add current one, then allow substitution
                                            tmpIDHs.AddItem(thisscene.HomeScene.ToString & " (Current)", _
                                                           thisscene.HomeScene.ToString, True)

                                            ' Add the rest
                                            For iy As Integer = 0 To free_ids.Length - 1
                                                tmpIDHs.AddItem(free_ids(iy).ToString, _
                                                               free_ids(iy).ToString, False)
                                            Next

                                        Else
                                            ' Add the rest
                                            tmpIDHs.AddItem(free_ids(0).ToString, _
                                                           free_ids(0).ToString, True)

                                            For iy As Integer = 1 To free_ids.Length - 1
                                                tmpIDHs.AddItem(free_ids(iy).ToString, _
                                                               free_ids(iy).ToString, False)
                                            Next
                                        End If

                                        .Append("Scene Number:" & tmpIDHs.Build)

                                    End If


                                End If
                            End If

                            .Append("</td>" & vbCrLf)

                            ''''''''''''''''''''''''''
                            ' Ramp List
                            ''''''''''''''''''''''''''

                            .Append(Web_UI_Util.HTML_StartCell("tablecell", 1, , True) & vbCrLf)
                            If thisscene Is Nothing Then
                            Else


                                ' Ramp values follow the one-byte duration scale: 0 is instant, 1
                                ' to 127 are seconds, 128 to 254 are minutes, and 255 is the
                                ' device's default. Instant is always added as selected, and the
                                ' item equal to RampRate is marked as well.
                                Dim ramp_list As New jqDropList("scene_ramprate", pageName, True)
                                Try
                                    ramp_list.AddItem("Instant", "0", True)
                                    ramp_list.AddItem("Device Default", "255", thisscene.RampRate = 255)
                                    For iy As Integer = 1 To 127
                                        ' Each value from 1 to 127 is shown as a span of that many
                                        ' seconds, formatted by Util.FormatTimeSpan.
                                        Dim thistimespan As New System.TimeSpan(0, 0, iy)

                                        ramp_list.AddItem(Util.FormatTimeSpan(thistimespan, True, True, False), iy.ToString, (thisscene.RampRate = iy))

                                    Next
                                    For iy As Integer = 128 To 254
                                        ' Values from 128 to 254 mean (value - 127) minutes: 128
                                        ' is 1 Minutes, 200 is 73 Minutes and 254 is 127 Minutes.
                                        ramp_list.AddItem((iy - 127).ToString & " Minutes", iy.ToString, (thisscene.RampRate = iy))
                                    Next
                                Catch ex As Exception
                                    ' An error while filling the list is logged, and the list is
                                    ' still written with the items added so far.
                                    Util.LogError("In Manage Z-Wave Scenes, building Ramp list: " & ex.Message)
                                End Try

                                .Append("Scene Ramp Rate" & ramp_list.Build & vbCrLf)
                            End If


                            .Append("</td>" & vbCrLf)


                            ''''''''''''''''''''''''''
                            ' Should this scene appear in homeseer as an object (Device in HS)
                            ' Or, is this an actual scene that should not appear in HS
                            ''''''''''''''''''''''''''
                            Dim CKB As New jqCheckBox("scene_includehs", "Include HomeSeer", pageName, True, True)

                            .Append(Web_UI_Util.HTML_StartCell("tablecell", 1, , True) & vbCrLf)
                            ' The box is left out when the network's gNoHSZWave flag is set. The
                            ' field is then not posted, and postBackProc leaves IncludeHS as it
                            ' was.
                            If thisscene Is Nothing Or ThisZWNetwork.gNoHSZWave = True Then
                                .Append(Web_UI_Util.AddNBSP(1))
                            Else
                                If thisscene.IncludeHS = True Then
                                    CKB.checked = True
                                End If
                                .Append(CKB.Build)
                            End If

                            .Append("</td>" & vbCrLf)

                            '   Aspire Remote Scene
                            .Append(Web_UI_Util.HTML_StartCell("tablecell", 1, , True) & vbCrLf)
                            Dim AspireCKB As New jqCheckBox("aspire_incontroller", "Aspire Remote Scene", pageName, True, True)

                            If thisscene Is Nothing Then
                                .Append(Web_UI_Util.AddNBSP(1))
                            Else
                                ' The in-controller box is offered only when the remote setting is
                                ' on, together with a hidden got_incontroller field.
                                If got_incontroller = True Then
                                    .Append(Web_UI_Util.AddHidden("got_incontroller", "True"))
                                    If thisscene.InController = True Then
                                        AspireCKB.checked = True
                                    End If
                                    .Append(AspireCKB.Build)

                                Else
                                    .Append(Web_UI_Util.AddNBSP(1))
                                End If
                            End If
                            .Append("</td>" & vbCrLf)


                            .Append("</tr>" & vbCrLf)
                            .Append(vbCrLf)
                        Catch ex As Exception
                            Util.LogError("In Manage Z-Wave Scenes, Displaying Settings: " & ex.Message)
                        End Try


#Region "Display Current Members"
                        ThisDevice = Nothing
                        If thisscene Is Nothing Then
                            ' No devices to display - the current list will have
                            ' to be empty
                        Else
                            Try
                                .Append(Web_UI_Util.HTML_StartRow & vbCrLf)
                                .Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Nothing))
                                .Append("Edit Scene Devices:")
                                .Append("</td>" & vbCrLf)

                                .Append(Web_UI_Util.HTML_StartCell("tablecolumn", 1, Nothing))
                                .Append("Device Name")
                                .Append("</td>" & vbCrLf)

                                .Append(Web_UI_Util.HTML_StartCell("tablecolumn", 1, Nothing))
                                .Append("Z-Wave Node")
                                .Append("</td>" & vbCrLf)

                                .Append(Web_UI_Util.HTML_StartCell("tablecolumn", 1, Nothing))
                                .Append("Scene Level")
                                .Append("</td>" & vbCrLf)

                                .Append(Web_UI_Util.HTML_StartCell("tablecolumn", 1, Nothing))
                                .Append("Remove Device")
                                .Append("</td>" & vbCrLf)

                                .Append("</tr>" & vbCrLf & vbCrLf)

                                ' Members are read from AllSceneData_Array, and empty slots are
                                ' skipped. Each row gives the device name, node, level control and
                                ' a Remove button.
                                If thisscene.AllSceneData_Array Is Nothing = False Then

                                    For iy As Integer = 0 To thisscene.AllSceneData_Array.Length - 1
                                        Thisdata = thisscene.AllSceneData_Array(iy)
                                        If Thisdata Is Nothing Then Continue For

                                        .Append(Web_UI_Util.HTML_StartRow & vbCrLf)

                                        .Append(Web_UI_Util.HTML_StartCell("tablecell", 1, , True))
                                        .Append("</td>" & vbCrLf)

                                        .Append(Web_UI_Util.HTML_StartCell("tablecell", 1, , True))
                                        ThisDevice = Nothing
                                        ' A member whose device reference is 0 or less, or whose
                                        ' device Device_Get cannot return, is shown as (No
                                        ' Device). It gets no level control, only the Remove
                                        ' button.
                                        If Thisdata.dvRef > 0 Then

                                            Try
                                                ThisDevice = DM.Device_Get(Thisdata.dvRef)

                                            Catch ex As Exception
                                                ThisDevice = Nothing

                                            End Try

                                            If ThisDevice Is Nothing Then
                                                .Append("(No Device)")
                                            Else

                                                .Append(Util.DeviceName(ThisDevice))

                                                ' The warning row after the list is shown if any
                                                ' listed member's root node lacks SCENE_ACTIVATION.
                                                If ThisDevice.ZWRoot.CheckClass(CommandClasses.Types.SCENE_ACTIVATION) = False Then NonSceneDevice = True

                                            End If
                                        Else
                                            .Append("(No Device)")
                                        End If
                                        .Append("</td>" & vbCrLf)

                                        .Append(Web_UI_Util.HTML_StartCell("tablecell", 1, , True))
                                        .Append(Thisdata.NodeID.ToString)
                                        .Append("</td>" & vbCrLf)

                                        ' dimmer level settings
                                        .Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.CENTER) & vbCrLf)
                                        If ThisDevice Is Nothing Then
                                            .Append("&nbsp;")
                                        Else

                                            ' A member whose own data is of the thermostat fan
                                            ' mode, mode or setpoint class gets thermostat
                                            ' controls instead of a level list, unless the
                                            ' clsZwave check at the end of the condition excludes
                                            ' the device.
                                            If ((ThisDevice.ZWData.CommandClass = CommandClasses.Types.THERMOSTAT_FAN_MODE) Or (ThisDevice.ZWData.CommandClass = CommandClasses.Types.THERMOSTAT_MODE) Or (ThisDevice.ZWData.CommandClass = CommandClasses.Types.THERMOSTAT_SETPOINT)) And clsZwave.IsDanfossANYTHING(ThisDevice) = False Then
                                                ' Then we have a fan mode device
                                                If Thisdata.ThermScene Is Nothing Then
                                                    ' A thermostat member shown for the first time gets
                                                    ' a ThermScene attached to its scene data here. It
                                                    ' holds the device, node and scene number, with fan
                                                    ' mode and mode Unused and setpoint 0. postBackProc
                                                    ' later writes the FanMode_, Mode_ and Setpoint_
                                                    ' fields into this object.
                                                    Thisdata.ThermScene = New Cooper_Therm_Scene
                                                    ThermScene = Thisdata.ThermScene
                                                    ThermScene.dvRef = ThisDevice.dvRef
                                                    ' SceneID takes the in-controller number when both
                                                    ' in-controller flags are on, and the HomeSeer
                                                    ' number otherwise. A number outside 1 to 255 leaves
                                                    ' SceneID unset.
                                                    If thisscene.InController = True And got_incontroller = True Then
                                                        ' Working with the controller (or we have a remote)
                                                        If thisscene.AspireScene > 0 And thisscene.AspireScene < 256 Then
                                                            ThermScene.SceneID = thisscene.AspireScene
                                                        End If
                                                    Else
                                                        ' Working with HomeSeer
                                                        If thisscene.HomeScene > 0 And thisscene.HomeScene < 256 Then
                                                            ThermScene.SceneID = thisscene.HomeScene
                                                        End If
                                                    End If
                                                    ThermScene.ThermFanMode = ZW_Therm_Fan_Modes.Unused
                                                    ThermScene.ThermMode = ZW_Therm_Modes.Unused
                                                    ThermScene.ThermSetpoint = 0
                                                    ThermScene.ZWNodeID = ThisDevice.Node_ID
                                                Else
                                                    ThermScene = Thisdata.ThermScene
                                                End If

                                                Dim svapairs() As CAPI.CAPIControl = Nothing
                                                Dim ddlStatusControl As jqDropList = Nothing

                                                If ThisDevice.ZWData.CommandClass = CommandClasses.Types.THERMOSTAT_FAN_MODE Then

                                                    svapairs = Nothing
                                                    ' The device's controls supply the fan modes
                                                    ' offered. Each control value is posted as is, and
                                                    ' compared as an integer with the stored fan mode to
                                                    ' choose the selected item. The blank first item
                                                    ' posts "", which postBackProc's CInt rejects, so
                                                    ' the stored mode is kept.
                                                    svapairs = hs.CAPIGetControlEx(ThisDevice.dvRef, False)

                                                    If Not svapairs Is Nothing Then
                                                        If svapairs.Count > 0 Then
                                                            ddlStatusControl = New jqDropList("FanMode_" & ThisDevice.dvRef.ToString, pageName, True)
                                                            ddlStatusControl.AddItem(" ", "", True)
                                                            For Each SVP As CAPI.CAPIControl In svapairs
                                                                If SVP Is Nothing Then
                                                                    Continue For
                                                                End If
                                                                dsel = False

                                                                If Convert.ToInt32(ThermScene.ThermFanMode) = Convert.ToInt32(SVP.ControlValue) Then dsel = True

                                                                ddlStatusControl.AddItem(SVP.Label, SVP.ControlValue.ToString, dsel)
                                                            Next
                                                            .Append("Set Fan to " & ddlStatusControl.Build & "<br>" & vbCrLf)
                                                        End If
                                                    End If

                                                End If

                                                ddlStatusControl = Nothing


                                                If ThisDevice.ZWData.CommandClass = CommandClasses.Types.THERMOSTAT_MODE Then
                                                    svapairs = Nothing
                                                    ' Modes are listed the same way, with field name
                                                    ' Mode_ plus the device reference and the stored
                                                    ' ThermMode used for the selection.
                                                    svapairs = hs.CAPIGetControlEx(ThisDevice.dvRef, False)

                                                    If Not svapairs Is Nothing Then
                                                        If svapairs.Count > 0 Then
                                                            ddlStatusControl = New jqDropList("Mode_" & ThisDevice.dvRef.ToString, pageName, True)
                                                            ddlStatusControl.AddItem(" ", "", True)
                                                            For Each SVP As CAPI.CAPIControl In svapairs
                                                                If SVP Is Nothing Then Continue For
                                                                dsel = False

                                                                If Convert.ToInt32(ThermScene.ThermMode) = Convert.ToInt32(SVP.ControlValue) Then dsel = True

                                                                ddlStatusControl.AddItem(SVP.Label, SVP.ControlValue.ToString, dsel)
                                                            Next
                                                            .Append("Set Mode to " & ddlStatusControl.Build & "<br>" & vbCrLf)
                                                        End If
                                                    End If
                                                End If

                                                Dim TBX As jqTextBox = Nothing

                                                Dim setpointText As String = "N/A"
                                                Dim rangeText As String = ""

                                                If ThisDevice.ZWData.CommandClass = CommandClasses.Types.THERMOSTAT_SETPOINT Then
                                                    svapairs = Nothing
                                                    ' For setpoints the control call is made with True.
                                                    ' The first control whose Range has a value pair
                                                    ' defined at both ends is used, and its range is
                                                    ' shown in the device's scale beside a 4-character
                                                    ' box. Exit For keeps it to one box.
                                                    svapairs = hs.CAPIGetControlEx(ThisDevice.dvRef, True)

                                                    If Not svapairs Is Nothing Then
                                                        If svapairs.Count > 0 Then

                                                            For Each SVP As CAPI.CAPIControl In svapairs
                                                                If SVP Is Nothing Then Continue For

                                                                If SVP.Range Is Nothing Then Continue For

                                                                Dim svp1 As VSVGPairs.VSPair = hs.DeviceVSP_Get(ThisDevice.dvRef, SVP.Range.RangeStart, ePairStatusControl.Control)
                                                                Dim svp2 As VSVGPairs.VSPair = hs.DeviceVSP_Get(ThisDevice.dvRef, SVP.Range.RangeEnd, ePairStatusControl.Control)

                                                                If (Not svp1 Is Nothing) AndAlso (Not svp2 Is Nothing) Then
                                                                    rangeText = "(" & svp1.GetRangePairString((SVP.Range.RangeStart), ThisDevice.HSDV.ScaleText(hs), ThisDevice.HSDV.AdditionalDisplayData(hs))
                                                                    rangeText &= "..."
                                                                    rangeText &= svp1.GetRangePairString((SVP.Range.RangeEnd), ThisDevice.HSDV.ScaleText(hs), ThisDevice.HSDV.AdditionalDisplayData(hs)) & ")"

                                                                    ' A stored setpoint outside the range 0 to 200
                                                                    ' (exclusive), including the initial 0, is shown as
                                                                    ' an empty box.
                                                                    If ThermScene.ThermSetpoint > 0 And ThermScene.ThermSetpoint < 200 Then
                                                                        setpointText = ThermScene.ThermSetpoint.ToString
                                                                    Else
                                                                        setpointText = ""
                                                                    End If

                                                                    TBX = New jqTextBox("Setpoint_" & ThisDevice.dvRef.ToString, "text", setpointText, pageName, 4)
                                                                    .Append("Set Mode Setpoint to " & rangeText & ":" & TBX.Build)
                                                                    Exit For
                                                                End If

                                                            Next
                                                        End If

                                                    End If


                                                End If

                                            Else
                                                Dim ddlLevels As New jqDropList("scene_level_" & ThisDevice.dvRef.ToString, pageName, True)
                                                ' Dimmer choices: On posts 99, Off posts 0, Dim n%
                                                ' posts n for 1 to 98, and On Last Level posts 255.
                                                ' On is always added as selected, and the item equal
                                                ' to the stored Level is marked too; for example,
                                                ' Level 40 marks Dim 40%.
                                                If ThisDevice.Can_Dim Then
                                                    ' Show a dimmer style dropdown
                                                    ddlLevels.AddItem("On", "99", True)
                                                    For iz As Integer = 0 To 98
                                                        If iz = 0 Then
                                                            ddlLevels.AddItem("Off", "0", (Thisdata.Level = 0))
                                                        Else
                                                            ddlLevels.AddItem("Dim " & iz.ToString & "%", CStr(iz), (Thisdata.Level = iz))
                                                        End If
                                                    Next
                                                    ddlLevels.AddItem("On Last Level", "255", (Thisdata.Level = 255))
                                                    .Append(ddlLevels.Build)
                                                    ' The note appears only when the stored level is
                                                    ' 255.
                                                    If Thisdata.Level = 255 Then

                                                        .Append("&nbsp;*&nbsp;255&nbsp;is&nbsp;a&nbsp;special value for dimmers not supported by all devices.")
                                                    End If
                                                Else
                                                    ' Send on/off type signals to this non dimmer
                                                    ddlLevels.AddItem("On", "255", True)
                                                    ' A non-dimmer is offered On (255) and Off (0),
                                                    ' which matches the level 255 that postBackProc
                                                    ' gives non-dimmers when it adds them.
                                                    ddlLevels.AddItem("Off", "0", (Thisdata.Level = 0))
                                                    .Append(ddlLevels.Build)

                                                End If

                                            End If
                                        End If
                                        .Append("</td>" & vbCrLf)

                                        ' No breaking lines
                                        .Append(Web_UI_Util.HTML_StartCell("tablecell", 1, , True))
                                        If ThisDevice Is Nothing Then
                                            ' The button id is delete_device_ followed by the
                                            ' device reference, which postBackProc reads with
                                            ' Substring(14). For a missing device, the stored
                                            ' reference is used so the member can still be
                                            ' removed.
                                            Button1 = New jqButton("delete_device_" & Thisdata.dvRef.ToString, "Remove from Scene", pageName, True)
                                            Button1.imagePathNormal = "/images/HomeSeer/ui/Delete.png"
                                            .Append(Button1.Build)
                                        Else

                                            Button1 = New jqButton("delete_device_" & ThisDevice.dvRef.ToString, "Remove from Scene", pageName, True)
                                            Button1.imagePathNormal = "/images/HomeSeer/ui/Delete.png"
                                            .Append(Button1.Build)
                                        End If
                                        .Append("</td>")

                                        .Append("</tr>" & vbCrLf)
                                        altcount = altcount Xor 1
                                    Next
                                Else
                                    'this should never happen... left over code from the nodestuff that may have been
                                    'in the original setup page code
                                    .Append(Web_UI_Util.HTML_StartCell("tablecell", 1) & vbCrLf)
                                    .Append("</td>")

                                    .Append(Web_UI_Util.HTML_StartCell("tablecell", 4) & vbCrLf)
                                    .Append("(No Devices)")
                                    .Append("</td>")
                                End If
                            Catch ex As Exception
                                Util.LogError("In Manage Z-Wave Scenes, Displaying current members: " & ex.Message)
                            End Try

                            '''''''''''''''''''''''''''''''''
                            ' Now add new device
                            Try
                                .Append(Web_UI_Util.HTML_StartRow & vbCrLf)
                                .Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
                                .Append("</td>")

                                .Append(Web_UI_Util.HTML_StartCell("tablecell", 4))

                                'Sort list of nodes by device name
                                ZTmpNodeSL = New SortedList

                                ' The list posts scene_device_add with the chosen device
                                ' reference. Its blank first item posts "", which adds nothing.
                                Dim node_list As New jqDropList("scene_device_add", pageName, True)
                                node_list.style = "width: 300px"
                                node_list.AddItem(" ", "", True)

                                ' The candidates are the network's MyDevices, filtered by the
                                ' checks that follow. Each check that fails skips the device.
                                Dim devList As List(Of clsZWaveDevice) = ThisZWNetwork.MyDevices
                                Dim inScene As Boolean

                                ' add new node to this scene
                                If devList Is Nothing = False AndAlso devList.Count > 0 Then
                                    For Each ThisDevice In devList
                                        If ThisDevice Is Nothing Then Continue For

                                        ' Only nodes the controller reports as listening are
                                        ' offered, and both kinds of controller are left out.
                                        If ThisZWNetwork.gZWave.ZWMain.IsListening(ThisDevice.Node_ID) = False Then Continue For
                                        If ThisDevice.ZWRoot.Node_Type = GenericDevices.Types.CONTROLLER Then Continue For

                                        If ThisDevice.ZWRoot.Node_Type = GenericDevices.Types.STATIC_CONTROLLER Then Continue For

                                        If ThisDevice.ZWRoot.Manufacturer_ID < 1 And ThisDevice.ZWRoot.Manufacturer_Prod_ID = 0 And ThisDevice.ZWRoot.Manufacturer_Prod_Type = 0 And ThisDevice.ZWRoot.CheckClass(CommandClasses.Types.MARK) = True Then
                                            ' In special cases, the manufacturer spec class does not report manuf data yet (USB dongles from plugins)
                                            Continue For
                                        End If

                                        ' Devices with this manufacturer ID and product type pair
                                        ' are left out.
                                        If (ThisDevice.ZWRoot.Manufacturer_ID = 26) And (ThisDevice.ZWRoot.Manufacturer_Prod_Type = 21314) Then Continue For

                                        ' Devices matched by either radiator check are left out.
                                        If clsZwave.IsDanfossRadiator(ThisDevice) = True Then
                                            Continue For
                                        End If
                                        If ThisZWNetwork.gZWave.IsEUROtronicsStellaRadiator(ThisDevice) = True Then
                                            Continue For
                                        End If


                                        ' Must be a device to go in a scene
                                        Try
                                            ' A device with no control pairs is left out. If the
                                            ' count call throws, the device is not excluded here
                                            ' and goes on to the class check.
                                            If hs.DeviceVSP_CountControl(ThisDevice.dvRef) < 1 Then
                                                ' This is some junk sensor device or worthless junk that
                                                ' we cannot (yet) use in a scene
                                                Continue For
                                            End If
                                        Catch ex As Exception

                                        End Try

                                        ' Must actually BE actuator or otherwise be scene device
                                        If (ThisDevice.ZWRoot.CheckClass(CommandClasses.Types.BASIC) = True) Or _
                                                    (ThisDevice.ZWRoot.CheckClass(CommandClasses.Types.SCENE_ACTIVATION) = True) Or _
                                                    (ThisDevice.ZWData.CommandClass = CommandClasses.Types.THERMOSTAT_MODE) Or _
                                                    (ThisDevice.ZWData.CommandClass = CommandClasses.Types.THERMOSTAT_SETPOINT) Or _
                                                    (ThisDevice.ZWData.CommandClass = CommandClasses.Types.THERMOSTAT_FAN_MODE) Or _
                                                    (ThisDevice.ZWData.CommandClass = CommandClasses.Types.SWITCH_BINARY) Or _
                                                    (ThisZWNetwork.AlwaysAllowNonSceneDevices) Then

                                            ' A device that is already a member (same dvRef) is
                                            ' not offered again.
                                            inScene = False
                                            If thisscene.AllSceneData_Array Is Nothing = False Then
                                                For iy As Integer = 0 To thisscene.AllSceneData_Array.Length - 1
                                                    If thisscene.AllSceneData_Array(iy) Is Nothing Then Continue For
                                                    If thisscene.AllSceneData_Array(iy).dvRef = ThisDevice.dvRef Then
                                                        inScene = True
                                                        Exit For
                                                    End If
                                                Next
                                            End If

                                            If inScene = False Then
                                                ZTmpNode = New NodeStuff

                                                ZTmpNode.NName = Util.DeviceName(ThisDevice)

                                                ZTmpNode.NNum = ThisDevice.dvRef.ToString
                                                'sort names via associative array
                                                Try
                                                    ' SortedList keys must be unique, so a second device
                                                    ' with the same name is keyed name_dvRef. For
                                                    ' example, two devices named Lamp with references 12
                                                    ' then 15 are keyed Lamp and Lamp_15, and both are
                                                    ' shown as Lamp.
                                                    ZTmpNodeSL.Add(ZTmpNode.NName, ZTmpNode)
                                                Catch ex As Exception
                                                    ZTmpNodeSL.Add(ZTmpNode.NName & "_" & ThisDevice.dvRef.ToString, ZTmpNode)
                                                End Try

                                            End If
                                        End If
                                    Next
                                End If


                                ' Items are added in the SortedList's key order, which sorts the
                                ' list by device name.
                                For iCtr As Integer = 0 To ZTmpNodeSL.Count - 1
                                    ZTmpNode = ZTmpNodeSL.GetByIndex(iCtr)
                                    If Not ZTmpNode Is Nothing Then
                                        node_list.AddItem(ZTmpNode.NName, ZTmpNode.NNum, False)
                                    End If
                                Next
                                .Append(node_list.Build)

                                .Append("</td>" & vbCrLf)

                                .Append("</tr>" & vbCrLf & vbCrLf)
                            Catch ex As Exception
                                Util.LogError("In Manage Z-Wave Scenes, displaying new member list(): " & ex.Message)
                            End Try

                        End If
#End Region


                        ' NonSceneDevice was set while the member rows were written above.
                        If NonSceneDevice = True Then
                            .Append(Web_UI_Util.HTML_StartRow & vbCrLf)
                            .Append(Web_UI_Util.HTML_StartCell("tablecell", 1) & vbCrLf)
                            .Append("</td>")

                            .Append(Web_UI_Util.HTML_StartCell("tablecell", 4) & vbCrLf)
                            .Append(Web_UI_Util.HTML_StartFont("#FF0000") & "<b>" & vbCrLf)
                            .Append("Warning:&nbsp;")
                            .Append("</b>" & vbCrLf)
                            .Append("A non-scene capable device exists in the above scene properties.<br>If this scene is used with a Leviton scene controller, it may not be controlled.")
                            .Append("</font>" & vbCrLf)
                            .Append("</td></tr>" & vbCrLf & vbCrLf)
                            altcount = altcount Xor 1
                        End If
                        ''''''''''''''''''''''''''''''''''''''''''''
                        ' Save and Save and test
                        ''''''''''''''''''''''''''''''''''''''''''''

                        .Append(Web_UI_Util.HTML_StartRow & vbCrLf)
                        .Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
                        .Append("</td>")

                        .Append(Web_UI_Util.HTML_StartCell("tablecell", 4))
                        ' The button ids Save, savereprogram and saveandtest are the id values
                        ' that postBackProc compares against. Renaming one here without changing
                        ' it there stops that action.
                        Dim button As New jqButton("Save", "Save Changes", pageName, True)
                        .Append(button.Build)
                        .Append("&nbsp;&nbsp;&nbsp;&nbsp;")
                        button = New jqButton("savereprogram", "Save & Deploy Scene", pageName, True)
                        .Append(button.Build)
                        .Append("&nbsp;&nbsp;&nbsp;&nbsp;")
                        button = New jqButton("saveandtest", "Save & Test Deployed Scene", pageName, True)
                        .Append(button.Build)
                        .Append("<br>" & vbCrLf)
                        .Append("</td>")
                        .Append("</tr>" & vbCrLf)

                    End If

                End If
                .Append("</table>" & vbCrLf & vbCrLf)

                .Append(clsPageBuilder.FormEnd())
                .Append(clsPageBuilder.DivEnd)
                .Append(vbCrLf & "<br>" & vbCrLf & "<br>" & vbCrLf & vbCrLf)

            End With

            ' The body and then the page footer are handed to the base builder, which assembles
            ' the page returned below.
            MyBase.AddBody(stb.ToString)
            MyBase.AddFooter(hs.GetPageFooter)
            suppressDefaultFooter = True

            ' Return the full page
            Return MyBase.BuildPage()
        Catch ex As Exception
            ' An error not handled inside returns this single line of text in place of the page.
            Return "Exception generating Scenes web page: " & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Returns the trimmed value of the first field whose name matches KeyName, or "" when KeyName
    ''' is empty, parts is empty, or nothing matches. BeginsWith switches to a prefix match, and
    ''' Lowered lower-cases only the field name, so KeyName must already be lower case. Example:
    ''' with Scene_Level_12=40, GetValue("scene_level_", True, True, parts) returns "40", while
    ''' Lowered False finds nothing.
    ''' </summary>
    Function GetValue(ByVal KeyName As String, ByVal BeginsWith As Boolean, ByVal Lowered As Boolean, ByRef parts As Collections.Specialized.NameValueCollection) As String

        If KeyName Is Nothing Then Return ""
        If String.IsNullOrEmpty(KeyName.Trim) = True Then Return ""
        Dim tItem As String = ""
        Dim tParm As String = ""

        If parts Is Nothing Then Return ""
        If parts.Count < 1 Then Return ""

        For iCtr As Integer = 0 To parts.Count - 1
            tItem = parts.GetKey(iCtr)
            tParm = parts.Item(tItem).Trim
            If tItem Is Nothing Then Continue For
            If String.IsNullOrEmpty(tItem.Trim) = True Then Continue For
            ' A field action=updatetime is never returned, whatever KeyName is.
            If tItem = "action" And tParm = "updatetime" Then Continue For

            If BeginsWith = True Then
                If Lowered = True Then
                    If tItem.ToLower.StartsWith(KeyName) = True Then
                        Return tParm
                    End If
                Else
                    If tItem.StartsWith(KeyName) = True Then
                        Return tParm
                    End If
                End If
            Else
                If Lowered = True Then
                    ' The exact match trims both names, while the prefix match above trims
                    ' neither.
                    If tItem.Trim.ToLower = KeyName.Trim Then
                        Return tParm
                    End If
                Else
                    If tItem.Trim = KeyName.Trim Then
                        Return tParm
                    End If
                End If
            End If

        Next

        Return ""

    End Function
#End Region

End Class

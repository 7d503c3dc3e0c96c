' Builds the HTML rows of a settings page for one Z-Wave scene controller button and appends them
' to the shared StringBuilder passed in by reference. It first checks the device and its data,
' then decides whether the button follows a named network scene or is set up by hand. It then
' renders the scene name list, a scene ID list in the named-scene case, the manual setup rows
' otherwise, the save and test buttons, and a note for Cooper controllers. Any exception is logged
' and ends the output, so whatever HTML was already appended stays in the builder.
#Region "Imports"
Imports System.Text

Imports HomeSeerAPI
Imports Scheduler
#End Region

Partial Public Class WebCode_Settings
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder

    ''' <summary>
    ''' Writes into st instead of returning a string, so the caller's page gets every row in order.
    ''' current_parm_val is passed unchanged to the manual-configuration builder.
    ''' </summary>
    Private Sub ModDevice_ZWave_SceneController(ByRef zd As clsZWaveDevice, ByRef zNet As clsZWNetwork_V3dot0, ByRef st As StringBuilder, ByRef current_parm_val As Integer, ByRef post_error As Boolean, ByVal PageName As String)

        Dim j As Integer
        Dim SceneNames() As String = Nothing
        Dim sc As clsZWScene = Nothing
        Dim dsc As clsZWScene = Nothing
        Dim dl As clsJQuery.jqDropList = Nothing
        Dim btnSave As clsJQuery.jqButton = Nothing
        Dim isSceneIdScene As Boolean
        Dim IsScene As Boolean

        ' Each missing reference produces a red error line and exits before any table rows are
        ' written.
        If zd Is Nothing Then
            st.Append("<br>" & vbCrLf & _
                        Web_UI_Util.HTML_StartFont("#FF0000") & _
                        "<b>Error, page for modifying Scene Controller properties was passed an invalid Z-Wave device reference.</b></font><br>" & vbCrLf)
            Exit Sub
        End If

        If zd.ZWData Is Nothing Then
            st.Append("<br>" & vbCrLf & _
                        Web_UI_Util.HTML_StartFont("#FF0000") & _
                        "<b>Error, page for modifying Scene Controller properties was passed an invalid Z-Wave device DATA reference.</b></font><br>" & vbCrLf)
            Exit Sub
        End If

        Try

            sc = zd.ZWData.Scene

            st.Append(HTML_StartRow)
            st.Append(HTML_StartCell("tableheader", 4, HTML_Align.CENTER))
            st.Append("<b>" & RM.GS("show_scenes") & zd.ZWData.Scene_Button.ToString & "</b>")
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            ' The hidden field returns the button number with the posted form, so the handler
            ' knows which button was edited.
            st.Append(AddHidden("scene_button", zd.ZWData.Scene_Button.ToString))

            IsScene = False

            ' A scene attached to the device and marked manual forces the manual path even if its
            ' name matches a network scene. Otherwise the named path is used only when the network
            ' has a scene with the device's SceneName.
            If sc IsNot Nothing AndAlso sc.IsManual Then
                IsScene = False
            Else
                If zNet.Scene_Exists(zd.ZWData.SceneName) Then
                    IsScene = True
                End If
            End If

            isSceneIdScene = False

            Dim btnLaunchScenes As New clsJQuery.jqButton("LaunchScenes", RM.GS("manage_Zscenes"), PageName, False)
            btnLaunchScenes.url = "/ZWaveScenes"
            btnLaunchScenes.toolTip = RM.GS("manage_scenes")
            btnLaunchScenes.submitForm = False
            btnLaunchScenes.hyperlink = False
            btnLaunchScenes.includeClickFunction = True


            st.Append(HTML_StartRow)
            st.Append(HTML_StartCell("tablecell", 4, HTML_Align.LEFT))
            st.Append(btnLaunchScenes.Build)
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            st.Append(HTML_StartRow)

            st.Append(HTML_StartCell("tablecell", 1))
            st.Append("Scene:&nbsp;Manual&nbsp;or&nbsp;Scene&nbsp;Name")
            st.Append("</td>")

            st.Append(HTML_StartCell("tablecell", 2, HTML_Align.LEFT))

            dl = New clsJQuery.jqDropList("scene_name", PageName, True)
            ' The manual choice always comes first in the list, with value "0".
            dl.AddItem("Manually Configure Scene Here", "0", True)
            If zNet.Scene_Count < 1 Then
                'Nothing
            Else
                ' Manual scenes are skipped, so only named network scenes are offered.
                For j = 0 To zNet.Scene_Count_MinusOne
                    isSceneIdScene = False
                    dsc = zNet.Scene_Get_ByIndex(j)
                    If dsc Is Nothing Then Continue For
                    If dsc.IsManual Then Continue For
                    If IsScene Then
                        ' The name match ignores case and surrounding spaces, and is checked only
                        ' when the device already follows a named scene.
                        If dsc.SceneName.Trim.ToLower = zd.ZWData.SceneName.Trim.ToLower Then
                            isSceneIdScene = True
                        End If
                    End If
                    dl.AddItem(dsc.SceneName.Trim, dsc.SceneName.Trim, isSceneIdScene)
                Next
            End If
            st.Append(dl.Build())

            st.Append("</td>")

            st.Append(HTML_StartCell("tablecell", 1))

            ' The scene ID column is filled only for the named-scene case. When no scene object is
            ' attached, it shows a plain message instead of a list.
            If IsScene Then
                If sc Is Nothing Then
                    st.Append(RM.GS("Scene_num1"))
                Else
                    st.Append(RM.GS("Scene_num2"))

                    dl = New clsJQuery.jqDropList("saved_scene_number", PageName, False)

                    Dim sceneList() As Integer = zNet.gZWave.FreeSceneList
                    ' With no free-ID list, a single placeholder entry is shown.
                    If sceneList Is Nothing Then
                        dl.AddItem("No Free Scene IDs", "Nothing Available", True)
                        st.Append(dl.Build())
                    Else
                        Dim sceneIDVal As Integer = -1
                        Dim ss As Integer
                        Dim inSceneList As Boolean = False

                        ' HomeScene takes priority over AspireScene. sceneIDVal stays -1 when
                        ' neither is positive.
                        If sc.HomeScene > 0 Then
                            sceneIDVal = sc.HomeScene
                        ElseIf sc.AspireScene > 0 Then
                            sceneIDVal = sc.AspireScene
                        End If
                        For ss = 0 To (sceneList.Length - 1)
                            If sceneList(ss) = sceneIDVal Then
                                inSceneList = True
                                Exit For
                            End If
                        Next
                        ' For example, with current ID 7 and free list [2,7,9], 7 is found, ss
                        ' becomes 0, and the list reads 2, "7 (Current)" (selected), 9. With
                        ' current ID 12 and free list [3,5], "12 (Current)" is added first,
                        ' unselected, and ss becomes 1, so the next loop starts at 5.
                        If inSceneList = True Or (sceneIDVal < 1) Or (sceneIDVal > 255) Then
                            ss = 0
                        Else
                            dl.AddItem(sceneIDVal.ToString & " (Current)", sceneIDVal.ToString, False)
                            ss = 1
                        End If

                        For ss = ss To sceneList.Length - 1
                            ' Only an ID found in the free list is both labelled current and
                            ' marked selected.
                            If sceneIDVal > 0 And sceneList(ss) = sceneIDVal Then
                                dl.AddItem(sceneList(ss).ToString & " (Current)", sceneList(ss).ToString, True)
                            Else
                                dl.AddItem(sceneList(ss).ToString, sceneList(ss).ToString, False)
                            End If
                        Next

                        st.Append(dl.Build())

                    End If

                End If
            Else
                st.Append("&nbsp;")
            End If

            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)


            ' The manual parameter rows are appended only when the button does not follow a named
            ' network scene.
            If IsScene Then
            Else

                st.Append(ModDevice_ZWave_SceneController_MANUAL(zd, zNet, current_parm_val, PageName))
            End If


            st.Append(HTML_StartRow)
            st.Append(HTML_StartCell("tablecell", 4, HTML_Align.LEFT))

            btnSave = New clsJQuery.jqButton("save_sceneinfo", RM.GS("save_scene"), PageName, True)
            st.Append(btnSave.Build())

            st.Append(AddNBSP(4))

            btnSave = New clsJQuery.jqButton("test_scene", RM.GS("save_test"), PageName, True)
            st.Append(btnSave.Build())


            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)


            st.Append(HTML_StartRow)
            st.Append(HTML_StartCell("tablecell", 8))

            ' The Cooper check is made by clsZwave. When it matches, a red note is added below the
            ' buttons.
            If clsZwave.IsCooperSceneController(zd) Then
                st.Append("<br>" & vbCrLf & _
                            Web_UI_Util.HTML_StartFont("#FF0000"))
                st.Append(RM.GS("Note") & "</font> " & RM.GS("non_scene_cap") & "<br>" & vbCrLf)
            End If

            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)


        Catch ex As Exception
            ' Only the message text is logged. The caller's page still receives the partial HTML
            ' built so far.
            Util.LogError("Exception in Z-Wave Scene Controller Config (): " & ex.Message, Nothing, "")
        End Try

    End Sub

End Class

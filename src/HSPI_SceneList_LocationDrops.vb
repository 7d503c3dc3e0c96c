' Builds pieces of the plug-in's event user interface for Z-Wave networks: scene drop lists and
' scene-ID name pairs, room and floor drop lists taken from device locations, display names for
' Z-Wave action types, and per-network flags recording which action kinds some device supports.
' SceneList and SceneListTrigger share one pass: each clears the network's colMD SortedList, fills
' it with scene entries from scene-controller devices and then from stored scenes, and walks scene
' IDs 1 to 255 to emit the entries in ID order. Because both rebuild the same colMD, the list
' always reflects whichever of the two ran last. Update_Booleans_Real walks every network's
' devices, raises capability flags and saves a network only when one of its flags changed.
Imports System.Runtime.InteropServices
Imports HomeSeerAPI
Imports Scheduler
Imports Scheduler.clsJQuery
Imports System.Text
Imports Zensys.ZWave
Imports Zensys.ZWave.Xml.Application
Imports System.Web.Script.Serialization


Partial Public Class HSPI
    Implements IPlugInAPI


    ''' <summary>
    ''' Returns the HTML for a scene drop list labelled "Scene:", an empty string when any argument
    ''' is missing or sUnique is blank, or a plain message when no scene qualifies. Each item's
    ''' value is a colMD key such as "K3", so it identifies an entry only in colMD as built by this
    ''' call. The next call to this method or SceneListTrigger clears and renumbers colMD.
    ''' </summary>
    Private Function SceneList(ByVal sUnique As String, ByRef zNet As clsZWNetwork_V3dot0, ByRef EVA As EvACT_ZWAVE) As String
        If sUnique Is Nothing Then Return ""
        If String.IsNullOrEmpty(sUnique.Trim) Then Return ""
        If zNet Is Nothing Then Return ""
        If EVA Is Nothing Then Return ""

        Dim eScene As MEEAScenes = Nothing
        Dim scn As clsZWScene
        Dim cnt As Integer = 0
        Dim dv As clsZWaveDevice = Nothing

        ' colMD lives on the network object and is rebuilt from scratch, so entries from an
        ' earlier call never survive into this list.
        If zNet.colMD Is Nothing Then
            zNet.colMD = New SortedList
        Else
            zNet.colMD.Clear()
        End If

        Dim dvs As List(Of clsZWaveDevice) = zNet.MyDevices
        If dvs Is Nothing Then GoTo skip
        If dvs.Count < 1 Then GoTo skip

        'add scene controllers
        For Each dv In dvs

            If dv Is Nothing Then Continue For
            If dv.ZWData Is Nothing Then Continue For
            If dv.ZWData.Scene Is Nothing Then Continue For

            ' Only devices that are scene-controller buttons and have a scene type other than
            ' NotAScene go on to become entries.
            If Not clsZwave.IsSceneControllerButton(dv) Then Continue For

            Dim SceneType As ZWave_Scene_Type = zNet.gZWave.GetDeviceZWaveSceneType(dv)
            If SceneType = ZWave_Scene_Type.NotAScene Then Continue For

            eScene = New MEEAScenes
            eScene.dvRef = dv.dvRef
            eScene.SceneType = SceneType

            If SceneType = ZWave_Scene_Type.Aspire Then
                eScene.dvScene = ""
            ElseIf SceneType = ZWave_Scene_Type.SavedHSDevice Then
                eScene.dvScene = dv.ZWData.Scene.SceneName
                eScene.SceneID = dv.ZWData.Scene.HomeScene
                Dim scn1 As clsZWScene = Nothing
                Try
                    ' The device's saved scene name must still resolve to a stored scene. If the
                    ' lookup finds nothing or throws, the name and ID are blanked so the device is
                    ' skipped.
                    scn1 = zNet.Scene_Get(eScene.dvScene.Trim)
                Catch ex As Exception
                    scn1 = Nothing
                End Try
                If scn1 Is Nothing Then
                    eScene.dvScene = ""
                    eScene.SceneID = 0
                End If
            ElseIf SceneType = ZWave_Scene_Type.Manual Then
                eScene.dvScene = dv.ZWData.Scene.SceneName
                Try
                    eScene.SceneID = dv.ZWData.Scene.HomeScene
                Catch ex As Exception
                    eScene.SceneID = 0
                End Try
            ElseIf SceneType = ZWave_Scene_Type.Standalone Then
                eScene.dvScene = ""
            End If

            ' An empty scene name is the signal to drop the entry. This covers both the type
            ' branches above and a SavedHSDevice whose stored scene no longer exists.
            If eScene.dvScene.Trim = "" Then Continue For
            eScene.dvNode = dv.Node_ID
            eScene.dvButton = dv.ZWData.Scene_Button
            eScene.DeviceName = DeviceName(dv.dvRef)

            ' Keys are "K" plus a running count shared with the stored-scene loop below. Because
            ' SortedList compares the strings, "K10" sorts between "K1" and "K2", and that order
            ' decides the order of same-ID entries.
            zNet.colMD.Add("K" & cnt.ToString, eScene)
            cnt += 1
        Next
skip:

        'add HS-only scenes
        If zNet.Scene_Count > 0 Then
            For i As Integer = 0 To zNet.Scene_Count_MinusOne
                scn = zNet.Scene_Get_ByIndex(i)
                If scn Is Nothing Then Continue For
                ' Stored scenes flagged manual are not listed from this loop.
                If scn.IsManual = True Then Continue For

                'HS Aspire?
                If scn.AspireScene > 0 And scn.AspireScene < 256 Then
                    eScene = New MEEAScenes
                    eScene.SceneType = ZWave_Scene_Type.Aspire 'not exactly but we will treat it this way
                    eScene.dvScene = scn.SceneName
                    eScene.SceneID = scn.AspireScene
                    eScene.DeviceName = scn.SceneName
                    zNet.colMD.Add("K" & cnt.ToString, eScene)
                    cnt += 1
                ElseIf scn.HomeScene > 0 And scn.HomeScene < 256 Then  'try native?
                    eScene = New MEEAScenes
                    eScene.SceneType = ZWave_Scene_Type.Standalone 'not exactly but we will treat it this way
                    eScene.dvScene = scn.SceneName
                    eScene.SceneID = scn.HomeScene
                    eScene.DeviceName = scn.SceneName
                    zNet.colMD.Add("K" & cnt.ToString, eScene)
                    cnt += 1
                End If
            Next
        End If

        ' Appending sUnique to the element ID keeps drop lists for different events on one page
        ' apart.
        Dim mDrops As New jqDropList("ZWSceneSelect" & sUnique, "Events", True)
        Dim sDevLine As String = ""
        Dim sKey As String = ""
        Dim bSceneSelected As Boolean = False
        ' This message is returned in place of HTML, so it has no "Scene:" label or drop list.
        If zNet.colMD.Count = 0 Then Return "No Z-Wave Scenes were Found"

        Dim sPre As String = ""
        ' Scanning IDs 1 to 255 and, for each, all of colMD sorts the output by scene ID. An entry
        ' whose SceneID is 0 or above 255 never matches and is never shown. For example, an entry
        ' with ID 0 from a failed Manual lookup stays out.
        For sceneID As Integer = 1 To 255
            If zNet.colMD.Count > 0 Then
                For i As Integer = 0 To zNet.colMD.Count - 1
                    eScene = Nothing
                    eScene = zNet.colMD.GetByIndex(i)
                    If eScene Is Nothing Then Continue For
                    If eScene.SceneID = sceneID Then
                        'add scene entry
                        sKey = zNet.colMD.GetKey(i).ToString
                        Select Case eScene.SceneType
                            Case ZWave_Scene_Type.NotAScene
                                sDevLine = "Unknown (" & eScene.SceneID.ToString & "): "
                            Case ZWave_Scene_Type.Aspire
                                sDevLine = "Aspire (" & eScene.SceneID.ToString & "): " & eScene.dvScene
                            Case ZWave_Scene_Type.Manual
                                sDevLine = "Manual (" & eScene.SceneID.ToString & "): " & eScene.DeviceName
                            Case ZWave_Scene_Type.SavedHSDevice
                                sDevLine = "Controller (" & eScene.SceneID.ToString & "): " & eScene.dvScene
                            Case ZWave_Scene_Type.Standalone
                                sDevLine = "Named (" & eScene.SceneID.ToString & "): " & eScene.dvScene
                        End Select
                        ' Null text is turned into empty strings so the Trim and ToLower calls
                        ' below cannot fail on Nothing.
                        If EVA.ZA_string Is Nothing Then EVA.ZA_string = ""
                        If eScene.dvScene Is Nothing Then eScene.dvScene = ""
                        bSceneSelected = False
                        ' An entry is pre-selected when the stored action's ZA_ref and ZA_int
                        ' match its device reference and scene ID. Otherwise it is pre-selected
                        ' when the stored string matches its scene name, ignoring case and
                        ' surrounding spaces.
                        If EVA.ZA_ref = eScene.dvRef And EVA.ZA_int = eScene.SceneID Then
                            bSceneSelected = True
                        ElseIf EVA.ZA_string.Trim.ToLower = eScene.dvScene.Trim.ToLower Then
                            bSceneSelected = True
                        End If
                        mDrops.AddItem(sDevLine, sKey, bSceneSelected)

                    End If
                Next
            End If
        Next

        Return "Scene:" & mDrops.Build

    End Function

    ''' <summary>
    ''' Returns name/value pairs for scene IDs 1 to 255 for use by triggers, where Value is the ID
    ''' as text. IDs with a scene entry are named like the drop list items above, and the rest fall
    ''' back to a numbered name. A missing network yields an empty array.
    ''' </summary>
    Private Function SceneListTrigger(ByRef zNet As clsZWNetwork_V3dot0) As Pair()
        Dim p As New List(Of Pair)
        If zNet Is Nothing Then Return p.ToArray

        Dim eScene As MEEAScenes = Nothing
        Dim scn As clsZWScene
        Dim cnt As Integer = 0
        Dim dv As clsZWaveDevice = Nothing

        If zNet.colMD Is Nothing Then
            zNet.colMD = New SortedList
        Else
            zNet.colMD.Clear()
        End If

        Dim dvs As List(Of clsZWaveDevice) = zNet.MyDevices
        If dvs Is Nothing Then GoTo skip
        If dvs.Count < 1 Then GoTo skip

        'add scene controllers
        For Each dv In dvs

            If dv Is Nothing Then Continue For
            If dv.ZWData Is Nothing Then Continue For
            If dv.ZWData.Scene Is Nothing Then Continue For

            If Not clsZwave.IsSceneControllerButton(dv) Then Continue For

            Dim SceneType As ZWave_Scene_Type = zNet.gZWave.GetDeviceZWaveSceneType(dv)
            If SceneType = ZWave_Scene_Type.NotAScene Then Continue For

            eScene = New MEEAScenes
            eScene.dvRef = dv.dvRef
            eScene.SceneType = SceneType

            If SceneType = ZWave_Scene_Type.Aspire Then
                eScene.dvScene = ""
            ElseIf SceneType = ZWave_Scene_Type.SavedHSDevice Then
                eScene.dvScene = dv.ZWData.Scene.SceneName
                eScene.SceneID = dv.ZWData.Scene.HomeScene
                Dim scn1 As clsZWScene = Nothing
                Try
                    scn1 = zNet.Scene_Get(eScene.dvScene.Trim)
                Catch ex As Exception
                    scn1 = Nothing
                End Try
                If scn1 Is Nothing Then
                    eScene.dvScene = ""
                    eScene.SceneID = 0
                End If
            ElseIf SceneType = ZWave_Scene_Type.Manual Then
                eScene.dvScene = dv.ZWData.Scene.SceneName
                Try
                    eScene.SceneID = dv.ZWData.Scene.HomeScene
                Catch ex As Exception
                    eScene.SceneID = 0
                End Try
            ElseIf SceneType = ZWave_Scene_Type.Standalone Then
                eScene.dvScene = ""
            End If

            If eScene.dvScene.Trim = "" Then Continue For
            eScene.dvNode = dv.Node_ID
            eScene.dvButton = dv.ZWData.Scene_Button
            eScene.DeviceName = DeviceName(dv.dvRef)

            zNet.colMD.Add("K" & cnt.ToString, eScene)
            cnt += 1
        Next
skip:

        'add HS-only scenes
        If zNet.Scene_Count > 0 Then
            For i As Integer = 0 To zNet.Scene_Count_MinusOne
                scn = zNet.Scene_Get_ByIndex(i)
                If scn Is Nothing Then Continue For
                If scn.IsManual = True Then Continue For

                'HS Aspire?
                If scn.AspireScene > 0 And scn.AspireScene < 256 Then
                    eScene = New MEEAScenes
                    eScene.SceneType = ZWave_Scene_Type.Aspire 'not exactly but we will treat it this way
                    eScene.dvScene = scn.SceneName
                    eScene.SceneID = scn.AspireScene
                    eScene.DeviceName = scn.SceneName
                    zNet.colMD.Add("K" & cnt.ToString, eScene)
                    cnt += 1
                ElseIf scn.HomeScene > 0 And scn.HomeScene < 256 Then  'try native?
                    eScene = New MEEAScenes
                    eScene.SceneType = ZWave_Scene_Type.Standalone 'not exactly but we will treat it this way
                    eScene.dvScene = scn.SceneName
                    eScene.SceneID = scn.HomeScene
                    eScene.DeviceName = scn.SceneName
                    zNet.colMD.Add("K" & cnt.ToString, eScene)
                    cnt += 1
                End If
            Next
        End If


        Dim sDevLine As String = ""
        Dim sKey As String = ""
        Dim bSceneSelected As Boolean = False
        ' With no scene entries at all, the plain numbered list from GenericSceneList is returned
        ' instead.
        If zNet.colMD.Count = 0 Then Return GenericSceneList()

        Dim sPre As String = ""
        ' One Pair is created per ID before searching colMD, and it is named by whichever matching
        ' entry is processed last.
        For sceneID As Integer = 1 To 255
            Dim pp As New Pair
            pp.Value = sceneID.ToString
            pp.Name = ""
            If zNet.colMD.Count > 0 Then
                For i As Integer = 0 To zNet.colMD.Count - 1
                    eScene = Nothing
                    eScene = zNet.colMD.GetByIndex(i)
                    If eScene Is Nothing Then Continue For
                    If eScene.SceneID = sceneID Then
                        'add scene entry
                        sKey = zNet.colMD.GetKey(i).ToString
                        Select Case eScene.SceneType
                            Case ZWave_Scene_Type.NotAScene
                                sDevLine = "Unknown (" & eScene.SceneID.ToString & "): "
                            Case ZWave_Scene_Type.Aspire
                                sDevLine = "Aspire (" & eScene.SceneID.ToString & "): " & eScene.dvScene
                            Case ZWave_Scene_Type.Manual
                                sDevLine = "Manual (" & eScene.SceneID.ToString & "): " & eScene.DeviceName
                            Case ZWave_Scene_Type.SavedHSDevice
                                sDevLine = "Controller (" & eScene.SceneID.ToString & "): " & eScene.dvScene
                            Case ZWave_Scene_Type.Standalone
                                sDevLine = "Named (" & eScene.SceneID.ToString & "): " & eScene.dvScene
                        End Select

                        pp.Name = sDevLine
                        ' The Contains check runs each time a match is found, so it decides
                        ' whether a second match for the same ID adds another element.
                        If Not p.Contains(pp) Then p.Add(pp)

                    End If
                Next
            End If
            ' An ID with no matching entry still gets a pair, so callers can pick any ID. For ID 7
            ' the name is "Scene ID 007", because the "000" format pads to three digits.
            If String.IsNullOrEmpty(pp.Name.Trim) Then
                pp.Name = "Scene ID " & sceneID.ToString("000")
                p.Add(pp)
            End If
        Next
        Return p.ToArray

    End Function

    ''' <summary>
    ''' Returns 255 pairs named "Scene ID 001" through "Scene ID 255" with values "1" through "255".
    ''' </summary>
    Private Function GenericSceneList() As Pair()
        Dim p As New List(Of Pair)
        For i As Integer = 1 To 255
            Dim pr As New Pair
            pr.Name = "Scene ID " & i.ToString("000")
            pr.Value = i.ToString
            p.Add(pr)
        Next
        Return p.ToArray
    End Function

    ''' <summary>
    ''' Returns HTML drop lists for the first location and, when bUseLocation2 is set, the second
    ''' location. Their labels come from the INI settings, and Location1 and Location2 are
    ''' pre-selected. Nothing is returned for a blank sUnique, an empty result or an exception.
    ''' </summary>
    Private Function LocationDrops(ByVal sUnique As String, ByVal Location1 As String, ByVal Location2 As String) As String
        If sUnique Is Nothing Then Return ""
        If String.IsNullOrEmpty(sUnique.Trim) Then Return ""
        If Location1 Is Nothing Then Location1 = ""
        If Location2 Is Nothing Then Location2 = ""
        Dim ix As Integer
        Dim sDev As String = ""
        Dim i1 As Integer = -1
        Dim i2 As Integer = -1
        Dim sDevLine As String = ""
        Dim sLoc As New List(Of String)
        Dim sLoc2 As New List(Of String)
        Dim sLab As String = ""
        Dim sLab2 As String = ""
        Dim coll As New SortedList
        Dim sTmp As String = ""
        Dim sMD As New StringBuilder
        Dim colMD As New SortedList
        Dim colMD2 As New SortedList

        Try
            ' The labels default to "Room" and "Floor" when the Display settings are absent.
            sLab = Globals.hs.GetINISetting("Display", "gLocLabel", "Room", "").Trim
            sLab2 = Globals.hs.GetINISetting("Display", "gLocLabel2", "Floor", "").Trim

            ' The locations of the Z-Wave devices, each once.
            Dim zds() As clsZWaveDevice = DM.Device_Get_All()
            If zds IsNot Nothing Then
                For Each zd As clsZWaveDevice In zds
                    If zd Is Nothing Then Continue For
                    sTmp = zd.Location
                    ' Assigning through the indexer keys colMD by the location text, which removes
                    ' duplicates and keeps the locations in sorted order.
                    colMD(sTmp) = sTmp
                    ' A missing Location2 becomes an empty key, which the Trim length check later
                    ' drops.
                    sTmp = If(zd.Location2, "")
                    colMD2(sTmp) = sTmp
                Next
            End If

            'get unique locations first
            For ix = 0 To colMD.Count - 1
                sTmp = CStr(colMD.GetByIndex(ix))
                ' Blank and whitespace-only locations are left out of the drop list.
                If sTmp.Trim.Length > 0 Then coll.Add(sTmp, sTmp)
            Next

            Dim DefaultIncluded As Boolean = False
            'load drop list
            sLoc.Add(" ")
            For ix = 0 To coll.Count - 1
                Try
                    sDev = CStr(coll.GetByIndex(ix))
                Catch ex As Exception
                    Continue For
                End Try
                sLoc.Add(sDev)
                ' Both sides are trimmed, so extra spaces around the saved location still match.
                If sDev.Trim = Location1.Trim Then
                    'found a match
                    DefaultIncluded = True
                    i1 = ix + 1
                End If
            Next

            If bUseLocation2 Then
                Dim DefaultIncluded2 As Boolean = False

                'get unique locations first
                coll.Clear()
                For ix = 0 To colMD2.Count - 1
                    sTmp = CStr(colMD2.GetByIndex(ix))
                    If sTmp.Trim.Length > 0 Then coll.Add(sTmp, sTmp)
                Next

                'load drop list
                sLoc2.Add("  ")
                i2 = 0
                For ix = 0 To coll.Count - 1
                    Try
                        sDev = CStr(coll.GetByIndex(ix))
                    Catch ex As Exception
                        Continue For
                    End Try
                    sLoc2.Add(sDev)
                    If sDev.Trim = Location2 Then
                        'found a match
                        DefaultIncluded2 = True
                        i2 = ix + 1
                    End If
                Next
            End If

            ' The -1 start values are clamped to 0, the placeholder index, so one item is always
            ' marked selected.
            If i1 < 0 Then i1 = 0
            If i2 < 0 Then i2 = 0
            If sLab Is Nothing Then sLab = ""
            If sLab2 Is Nothing Then sLab2 = ""

            ' bLocationFirst sets the order: first location then second, or second then first. Two
            ' non-breaking spaces separate the lists in either order.
            If bLocationFirst = True Then
                If sLoc IsNot Nothing Then
                    If sLoc.Count > 0 Then
                        'load drop list
                        Dim mDrops As New jqDropList("Location1" & sUnique, "Events", True)
                        For ix = 0 To sLoc.Count - 1
                            sDev = sLoc(ix)
                            If sDev Is Nothing Then Continue For
                            ' Items use the same text for label and value, and only the entry at
                            ' index i1 is marked selected.
                            mDrops.AddItem(sDev, sDev, CBool(Util.IIf(ix = i1, True, False)))
                        Next
                        sMD.Append(sLab & ":" & mDrops.Build)
                    End If
                End If
                If bUseLocation2 = True Then
                    If sLoc2 IsNot Nothing Then
                        If sLoc2.Count > 0 Then
                            'load drop list
                            Dim mDrops2 As New jqDropList("Location2" & sUnique, "Events", True)
                            For ix = 0 To sLoc2.Count - 1
                                sDev = sLoc2(ix)
                                If sDev Is Nothing Then Continue For
                                mDrops2.AddItem(sDev, sDev, CBool(Util.IIf(ix = i2, True, False)))
                            Next
                            sMD.Append(Web_UI_Util.AddNBSP(2) & sLab2 & ":" & mDrops2.Build)
                        End If
                    End If
                End If
            Else
                If bUseLocation2 = True Then
                    If sLoc2 IsNot Nothing Then
                        If sLoc2.Count > 0 Then
                            'load drop list
                            Dim mDrops2 As New jqDropList("Location2" & sUnique, "Events", True)
                            For ix = 0 To sLoc2.Count - 1
                                sDev = sLoc2(ix)
                                If sDev Is Nothing Then Continue For
                                mDrops2.AddItem(sDev, sDev, CBool(Util.IIf(ix = i2, True, False)))
                            Next
                            sMD.Append(sLab2 & ":" & mDrops2.Build & Web_UI_Util.AddNBSP(2))
                        End If
                    End If
                End If
                If sLoc IsNot Nothing Then
                    If sLoc.Count > 0 Then
                        'load drop list
                        Dim mDrops As New jqDropList("Location1" & sUnique, "Events", True)
                        For ix = 0 To sLoc.Count - 1
                            sDev = sLoc(ix)
                            If sDev Is Nothing Then Continue For
                            mDrops.AddItem(sDev, sDev, CBool(Util.IIf(ix = i1, True, False)))
                        Next
                        sMD.Append(sLab & ":" & mDrops.Build)
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any failure discards partial HTML, so the caller gets an empty string rather than
            ' half a control.
            sMD.Length = 0
            Util.LogError("Exception creating location drop lists: " & ex.Message, Nothing, "")
        End Try


        If sMD.Length > 0 Then Return sMD.ToString

        Return ""
    End Function

    ''' <summary>
    ''' Maps a Z-Wave event action type to the text shown to users.
    ''' </summary>
    Private Function ZW_Action_String(ByVal ZWA As ZW_ConstantsEnums.ZWave_EventAction_Type) As String
        ' Values outside the enum give an empty string rather than a bare number.
        If Not [Enum].IsDefined(GetType(ZW_ConstantsEnums.ZWave_EventAction_Type), ZWA) Then Return String.Empty
        Select Case ZWA
            Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_All_Off
                Return "Send All Lights Off"
            Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_All_On
                Return "Send All Lights On"
            Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_LED_Off
                Return "Turn OFF an Indicator"
            Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_LED_On
                Return "Turn ON an Indicator"
            Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Panic_Mode_Off
                Return "Turn OFF Cooper-Wiring's Panic Mode"
            Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Panic_Mode_On
                Return "Turn ON Cooper-Wiring's Panic Mode"
            Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_PollNode
                Return "Poll A Node for Status"
            Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Suspend_Polling
                Return "Suspend Automatic Polling"
            Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Resume_Polling
                Return "Resume Automatic Polling"
            Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Protection
                Return "Change A Device's Protection Mode"
            Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Reset_Meter
                Return "Reset Meter Accumulations"
            Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Set_Meter_Rate
                Return "Set the Meter Rate on a Meter Device"
            Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Scene_Off
                Return "Deactivate a Scene"
            Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Scene_On
                Return "Activate a Scene"
            Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Send_Infrared
                Return "Send a Simple AV IR Command"
            Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Set_User_Code
                Return "Set a Security User Code"
            Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Set_Configuration
                Return "Set a Configuration Parameter Value"
            Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Remove_User_Code
                Return "Remove a Security User Code"
            ' Defined members without their own text fall back to their enum name.
            Case Else
                Return ZWA.ToString
        End Select

    End Function

    ''' <summary>
    ''' Entry point that just runs Update_Booleans_Real.
    ''' </summary>
    Private Sub Update_Booleans()
        Update_Booleans_Real()
    End Sub

    ''' <summary>
    ''' Sets the capability flags on each network from its devices' command classes. A network is
    ''' saved through DoDBConfigItem only if a flag changed from False to True during this pass.
    ''' </summary>
    Private Sub Update_Booleans_Real()
        ' With no networks there is nothing to update.
        If DM.Network_Count < 1 Then Exit Sub

        Dim dev As clsZWaveDevice = Nothing
        Dim ZN As clsZWNetwork_V3dot0 = Nothing
        Dim dvs As List(Of clsZWaveDevice)
        Dim znets() As clsZWNetwork_V3dot0 = Nothing
        Try
            znets = DM.Network_Get_All
            If znets Is Nothing Then Exit Sub
            If znets.Count < 1 Then Exit Sub

            For Each ZN In znets
                If ZN Is Nothing Then Continue For
                ' Modified is cleared per network so it records only changes made in this pass.
                ZN.Modified = False
                dvs = ZN.MyDevices
                If dvs IsNot Nothing AndAlso dvs.Count > 0 Then
                    For Each dev In dvs
                        If dev Is Nothing Then Continue For
                        ' Each device is checked inside its own Try, so an exception for one
                        ' device skips just that device's remaining checks.
                        Try
                            ' Inside this loop the flags are only ever raised. A flag stays True
                            ' even if the device that supported the command class is gone.
                            If dev.ZWRoot.CheckClass(CommandClasses.Types.ZW_CONFIGURATION_V1) Then
                                If ZN.bConfigSet = False Then ZN.Modified = True
                                ZN.bConfigSet = True
                            End If
                            If dev.ZWRoot.CheckClass(CommandClasses.Types.ZW_PROTECTION_V1) Then
                                If ZN.bProtection = False Then ZN.Modified = True
                                ZN.bProtection = True
                            End If
                            If dev.ZWRoot.CheckClass(CommandClasses.Types.ZW_METER_V1) Then
                                If ZN.bMeter = False Then ZN.Modified = True
                                ZN.bMeter = True
                            End If

                            ' Devices with manufacturer ID 26 that IsCooperSceneController does
                            ' not report as scene controllers raise the bCooperPanic flag.
                            If dev.ZWRoot.Manufacturer_ID = 26 Then 'Cooper Wiring
                                If Not clsZwave.IsCooperSceneController(dev) Then
                                    If ZN.bCooperPanic = False Then ZN.Modified = True
                                    ZN.bCooperPanic = True
                                End If
                            End If

                            ' Either scene activation or scene actuator configuration support is
                            ' enough to raise bScene.
                            If dev.ZWRoot.CheckClass(CommandClasses.Types.ZW_SCENE_ACTIVATION_V1) Or dev.ZWRoot.CheckClass(CommandClasses.Types.ZW_SCENE_ACTUATOR_CONF_V1) Then
                                If ZN.bScene = False Then ZN.Modified = True
                                ZN.bScene = True
                            End If

                            If dev.ZWRoot.CheckClass(CommandClasses.Types.ZW_INDICATOR_V1) Then
                                If ZN.bIndicator = False Then ZN.Modified = True
                                ZN.bIndicator = True
                            End If

                            If dev.ZWRoot.CheckClass(CommandClasses.Types.ZW_SWITCH_ALL_V1) Then
                                If ZN.bSwitchAll = False Then ZN.Modified = True
                                ZN.bSwitchAll = True
                            End If

                            If dev.ZWRoot.CheckClass(CommandClasses.Types.ZW_SIMPLE_AV_CONTROL_V1) Then
                                If ZN.bSimpleAV = False Then ZN.Modified = True
                                ZN.bSimpleAV = True
                            End If

                            If dev.ZWRoot.CheckClass(CommandClasses.Types.ZW_USER_CODE_V1) Then
                                If ZN.bUserCodes = False Then ZN.Modified = True
                                ZN.bUserCodes = True
                            End If
                            ' Once all nine flags are True no device can change anything, so the
                            ' remaining devices are skipped and the save check runs.
                            If ZN.bConfigSet = True AndAlso ZN.bCooperPanic = True AndAlso ZN.bProtection = True AndAlso ZN.bMeter = True AndAlso ZN.bScene = True AndAlso ZN.bIndicator = True AndAlso ZN.bSwitchAll = True AndAlso ZN.bSimpleAV = True AndAlso ZN.bUserCodes = True Then GoTo nextZNet
                        Catch ex As Exception

                        End Try
                    Next
                Else
                    ' A network with no devices has every flag cleared, and Modified is left as it
                    ' is.
                    ZN.bConfigSet = False
                    ZN.bCooperPanic = False
                    ZN.bProtection = False
                    ZN.bMeter = False
                    ZN.bScene = False
                    ZN.bIndicator = False
                    ZN.bSwitchAll = False
                    ZN.bSimpleAV = False
                    ZN.bUserCodes = False
                End If
nextZNet:
                If ZN.Modified Then
                    ' Only networks whose flags changed are written, so unchanged networks cause
                    ' no database save.
                    DoDBConfigItem(DBDoWhat.SaveZWNetwork, ZN, 0)
                End If

            Next
        Catch ex As Exception
            If gDebugLog Then
                LogDebug("Exception in Update_Booleans_Real: " & ex.Message, Nothing, "")
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the interface settings with a new empty SortedList wrapped by
    ''' SortedList.Synchronized, so single calls made through gInterfaceSettings take the wrapper's
    ''' lock. Any exception here is swallowed.
    ''' </summary>
    Public Shared Sub Reset_gInterfaceSettings()
        Try

            gInterfaceSettings_Sync = New SortedList
            gInterfaceSettings = SortedList.Synchronized(gInterfaceSettings_Sync)
        Catch ex As Exception

        End Try
    End Sub


End Class

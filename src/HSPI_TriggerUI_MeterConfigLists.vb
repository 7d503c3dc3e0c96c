' Provides the HomeSeer trigger callbacks for a Z-Wave scene-activation trigger, plus two device
' drop-list builders for Z-Wave actions. The trigger's settings live in an EvTrig_ZWAVE object
' that is serialized into the host's trigger byte array. Each trigger entry point first
' deserializes that object and then checks it: HomeID must be 8 characters and name a network DM
' can return, SceneID must be at least 1, and evRef and TriggerUID must equal the host's values.
' TriggerBuildUI renders the network and scene controls, and TriggerProcessPostUI reads the posted
' values back and re-serializes them. CheckSceneTrigger matches incoming scenes against
' Util.colTrigs, and TriggerTrue always returns False.
Option Explicit On

Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Collections.Specialized
Imports System.Collections.Generic
Imports System.Threading

Imports HomeSeerAPI
Imports Scheduler
Imports HSZWLib

Imports ZWaveData
Imports zJC = Scheduler.clsJQuery


Partial Public Class HSPI
    Implements HomeSeerAPI.IPlugInAPI

    ''' <summary>
    ''' Builds the trigger editor HTML. It adopts the HomeID when only one network exists, then
    ''' emits either a hidden network field or a network drop list. If a network is resolved, it
    ''' adds a scene drop list from SceneListTrigger. Changes made to z_evt here are never
    ''' serialized; they only decide which items appear as selected.
    ''' </summary>
    Public Function TriggerBuildUI(ByVal sUnique As String, ByVal TrigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As String Implements IPlugInAPI.TriggerBuildUI

        Dim stb As New StringBuilder

        Dim MyDevice As clsZWaveDevice = Nothing
        Dim ZWNetwork As clsZWNetwork_V3dot0 = Nothing
        Dim ns As clsZWNetwork_V3dot0 = Nothing

        'true when we actually need to do something
        Dim slctd As Boolean = False

        Try
            Update_Booleans()

            Dim z_evt As EvTrig_ZWAVE = Nothing
            ' A missing array, one of 10 bytes or fewer, a failed deserialization or an exception
            ' all fall back to a fresh EvTrig_ZWAVE, so z_evt is never Nothing below.
            If (Not TrigInfo.DataIn Is Nothing AndAlso TrigInfo.DataIn.Length > 10) Then
                Try
                    z_evt = New EvTrig_ZWAVE
                    If (Not Util.DeSerializeObject(TrigInfo.DataIn, z_evt, "[TriggerBUI]", False)) Then
                        z_evt = Nothing
                    End If
                Catch ex As Exception
                    z_evt = Nothing
                End Try
            End If
            If (z_evt Is Nothing) Then z_evt = New EvTrig_ZWAVE()

            z_evt.TriggerUID = TrigInfo.UID

            If (DM.Network_Count < 1) Then Return "There are no Z-Wave networks to work with."

            Dim NID As String = z_evt.HomeID

            'See if we've already found a network, if we have look no further
            If (NID Is Nothing) OrElse (NID.Length <> 8) Then

                ' With a single network its HomeID is adopted, so the editor can go straight to
                ' scene selection without the user picking a network.
                If (DM.Network_Count = 1) Then 'IF there is only ONE network in the system...
                    Try
                        ns = DM.Network_Get_One
                    Catch ex As Exception
                        ns = Nothing
                    End Try
                    If (ns Is Nothing) Then Return "There is one Z-Wave network in the system but it is currently not in a valid state.  Cannot continue."
                    z_evt.HomeID = ns.HomeID
                    z_evt.Unique = sUnique
                    z_evt.evRef = TrigInfo.evRef
                End If

            End If


            ' Only a well-formed HomeID is looked up. A failed lookup leaves ZWNetwork Nothing,
            ' which later yields the "Choose A Network" prompt and an early return before the
            ' scene list.
            If (Not (z_evt.HomeID Is Nothing)) AndAlso (z_evt.HomeID.Length = 8) Then

                ZWNetwork = Nothing
                Try
                    ZWNetwork = DM.Network_Get_30(z_evt.HomeID)
                Catch ex As Exception
                    ZWNetwork = Nothing
                End Try

            End If


            If (DM.Network_Count < 1) Then Return "There are no valid Z-Wave networks currently in the system.  Cannot continue."
            Dim iNetCount As Integer = 0
            Dim nsFirst As clsZWNetwork_V3dot0 = Nothing
            ' The blank first item is added as selected, so the list shows no choice unless a
            ' later item is also marked selected. Its control name starts with "Network", which
            ' TriggerProcessPostUI matches after decoding the key.
            Dim jcl As New clsJQuery.jqDropList("Network" + sUnique, "Events", True)
            Dim ZNets() As clsZWNetwork_V3dot0 = Nothing

            jcl.AddItem(" ", "", True)

            ZNets = DM.Network_Get_All
            If Not (ZNets Is Nothing) AndAlso (ZNets.Count > 0) Then
                ' Counts non-null networks and marks the one matching ZWNetwork. Example: networks
                ' A and B with B stored gives two items with B selected; iNetCount is 2, so the
                ' drop list is shown.
                For Each ns In ZNets
                    slctd = False

                    If (ns Is Nothing) Then Continue For

                    If (Not (ZWNetwork Is Nothing) AndAlso ZWNetwork.HomeID = ns.HomeID) Then
                        slctd = True
                    End If

                    iNetCount += 1

                    If (nsFirst Is Nothing) Then nsFirst = ns
                    jcl.AddItem(ns.HomeID, ns.HomeID, slctd)

                Next
            End If

            ' With one usable network, a hidden field with the drop list's name still posts its
            ' HomeID. ZWNetwork is forced to that network even if the stored HomeID named another
            ' one.
            If iNetCount < 2 AndAlso nsFirst IsNot Nothing Then
                stb.Append(Web_UI_Util.AddHidden("Network" & sUnique, nsFirst.HomeID))
                ZWNetwork = nsFirst
                z_evt.HomeID = ZWNetwork.HomeID

                z_evt.Unique = sUnique
                z_evt.evRef = TrigInfo.evRef

            Else

                If (ZWNetwork Is Nothing) Then
                    stb.Append("Choose A Network: " & jcl.Build & "<br>" & vbCrLf & vbCrLf)
                Else
                    stb.Append("Network: " & jcl.Build & "<br>" & vbCrLf & vbCrLf)
                End If

            End If

            ' Without a resolved network, or when SceneListTrigger returns nothing or an empty
            ' array, only the network part of the HTML is returned.
            If ZWNetwork Is Nothing Then Return stb.ToString

            Dim cp() As Pair = SceneListTrigger(ZWNetwork)
            If cp Is Nothing Then Return stb.ToString
            If cp.Length < 1 Then Return stb.ToString

            Dim jdl As New clsJQuery.jqDropList("TrigSceneID" & sUnique, "Events", True)
            ' The "(Select Scene ID)" placeholder is added and selected only when no SceneID is
            ' stored. Otherwise the matching scene item carries the selection.
            If Not ((Not (z_evt Is Nothing)) AndAlso z_evt.SceneID > 0) Then
                jdl.AddItem("(Select Scene ID)", "", True)
            End If

            For Each p As Pair In cp
                If ((Not (z_evt Is Nothing)) AndAlso z_evt.SceneID > 0) Then
                    ' Example: a stored SceneID of 5 selects the pair whose Value is "5". A Value
                    ' that is not a number from 0 to 255 makes Convert.ToByte throw, and the outer
                    ' handler replaces the whole output.
                    If z_evt.SceneID = Convert.ToByte(p.Value) Then
                        jdl.AddItem(p.Name, p.Value, True)
                    Else
                        jdl.AddItem(p.Name, p.Value, False)
                    End If
                Else
                    jdl.AddItem(p.Name, p.Value, False)
                End If
            Next
            stb.Append("Scene: " & jdl.Build() & vbCrLf)


        Catch ex As Exception
            ' Clearing the builder drops any partial HTML, so only the error text reaches the
            ' page.
            stb.Length = 0
            stb.Append("Exception creating Z-Wave Trigger UI...")
            stb.Append("<br>" & vbCrLf)
            stb.Append(ex.Message)
            Util.LogError("Exception creating the Z-Wave Trigger UI: " & ex.Message)
        End Try

        Return stb.ToString

    End Function

    ''' <summary>
    ''' True only when every check passes, tested with early returns: the bytes deserialize, evRef
    ''' matches, HomeID is 8 characters and resolves to a network, SceneID is at least 1, and
    ''' TriggerUID matches the host's UID.
    ''' </summary>
    Public ReadOnly Property TriggerConfigured(ByVal TrigInfo As IPlugInAPI.strTrigActInfo) As Boolean Implements IPlugInAPI.TriggerConfigured

        Get

            Dim z_evt As EvTrig_ZWAVE = Nothing
            If (Not TrigInfo.DataIn Is Nothing AndAlso TrigInfo.DataIn.Length > 10) Then
                Try
                    z_evt = New EvTrig_ZWAVE
                    If (Not Util.DeSerializeObject(TrigInfo.DataIn, z_evt, "[TriggerC]", False)) Then
                        z_evt = Nothing
                    End If
                Catch ex As Exception
                    z_evt = Nothing
                End Try
            End If

            If (z_evt Is Nothing) Then Return False
            ' A stored evRef that differs from the host's makes the trigger count as unconfigured,
            ' whatever else it holds.
            If (z_evt.evRef <> TrigInfo.evRef) Then Return False

            If (z_evt.HomeID Is Nothing) Then Return False
            If (z_evt.HomeID.Length <> 8) Then Return False

            Dim ZWNetwork As clsZWNetwork_V3dot0 = Nothing
            Try
                ZWNetwork = DM.Network_Get_30(z_evt.HomeID)
            Catch ex As Exception
                ZWNetwork = Nothing
            End Try

            If (ZWNetwork Is Nothing) Then Return False

            If (z_evt.SceneID < 1) Then Return False

            If (z_evt.TriggerUID <> TrigInfo.UID) Then Return False

            Return True
        End Get

    End Property

    ''' <summary>
    ''' Always returns False, so the host sees no device dependency for this trigger.
    ''' </summary>
    Public Function TriggerReferencesDevice(ByVal TrigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo, ByVal dvRef As Integer) As Boolean Implements IPlugInAPI.TriggerReferencesDevice
        ' Determine if the trigger has anything to do with a certain device
        Return False
    End Function

    ''' <summary>
    ''' Runs the same checks as TriggerConfigured but returns a message for each failure. When all
    ''' checks pass it looks up the scene name. The HomeID is mentioned only when more than one
    ''' network exists. Example: SceneID 3 with pair ("Lights", "3") on a single network gives
    ''' "Scene Lights (3) is ACTIVATED."
    ''' </summary>
    Public Function TriggerFormatUI(ByVal TrigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As String Implements IPlugInAPI.TriggerFormatUI
        Dim z_evt As EvTrig_ZWAVE = Nothing
        If (Not TrigInfo.DataIn Is Nothing AndAlso TrigInfo.DataIn.Length > 10) Then
            Try
                z_evt = New EvTrig_ZWAVE
                If (Not Util.DeSerializeObject(TrigInfo.DataIn, z_evt, "[TriggerFUI]", False)) Then
                    z_evt = Nothing
                End If
            Catch ex As Exception
                z_evt = Nothing
            End Try
        End If
        If (z_evt Is Nothing) Then
            Return "Z-Wave Trigger is not configured."
        ElseIf (z_evt.evRef <> TrigInfo.evRef) Then
            Return "Z-Wave Trigger info does not match the event information."
        ElseIf (z_evt.HomeID Is Nothing) Then
            Return "Z-Wave Trigger is not configured."
        ElseIf (z_evt.HomeID.Length <> 8) Then
            Return "Z-Wave Trigger has an invalid Network ID."
        Else

            Dim ZWNetwork As clsZWNetwork_V3dot0 = Nothing

            Try
                ZWNetwork = DM.Network_Get_30(z_evt.HomeID)
            Catch ex As Exception
                ZWNetwork = Nothing
            End Try
            If (ZWNetwork Is Nothing) Then Return "Z-Wave Trigger references a Z-Wave network that was not found (" & z_evt.HomeID & ")."

            If (z_evt.SceneID < 1) Then Return "Z-Wave Trigger Scene ID has not been set."

            If (z_evt.TriggerUID <> TrigInfo.UID) Then Return "Z-Wave Trigger info does not match the event information."

            Dim cp() As Pair = SceneListTrigger(ZWNetwork)

            If (cp Is Nothing) Then Return "Z-Wave Trigger encountered an error building a list of Scene IDs on Network " + z_evt.HomeID + "."
            If (cp.Length < 1) Then Return "Z-Wave Trigger encountered an error building a list of Scene IDs on Network " + z_evt.HomeID + "."

            For Each p As Pair In cp
                If (Not (z_evt Is Nothing)) AndAlso (z_evt.SceneID > 0) Then
                    If z_evt.SceneID = Convert.ToByte(p.Value) Then
                        If (DM.Network_Count > 1) Then
                            Return "Scene " & p.Name & " (" & p.Value & ") on Network " & z_evt.HomeID & " is ACTIVATED."
                        Else
                            Return "Scene " & p.Name & " (" & p.Value & ") is ACTIVATED."
                        End If
                    End If
                End If
            Next

            ' Reached when no listed scene has the stored SceneID, so the number alone is shown.
            If (DM.Network_Count > 1) Then
                Return "Scene " & z_evt.SceneID.ToString & " on Network " & z_evt.HomeID & " is ACTIVATED."
            Else
                Return "Scene " & z_evt.SceneID.ToString & " is ACTIVATED."
            End If

        End If
    End Function

    ''' <summary>
    ''' Seeds ret with the incoming bytes, so an early return or a serialization failure leaves the
    ''' stored trigger as it was. It then makes two passes over PostData, the first for the network
    ''' and the second for the scene, serializes the result and may signal the trigger list to
    ''' update.
    ''' </summary>
    Public Function TriggerProcessPostUI(ByVal PostData As System.Collections.Specialized.NameValueCollection, ByVal TrigInfoIn As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As HomeSeerAPI.IPlugInAPI.strMultiReturn Implements IPlugInAPI.TriggerProcessPostUI
        ' Called with a copy of your trigger from above.
        ' Take the data out of "PostData" and save it to the DataOut byte array.
        Dim ret As New IPlugInAPI.strMultiReturn
        ret.sResult = ""
        ret.DataOut = TrigInfoIn.DataIn
        ret.TrigActInfo = TrigInfoIn

        Dim MyTrig As EvTrig_ZWAVE = Nothing
        If (Not TrigInfoIn.DataIn Is Nothing AndAlso TrigInfoIn.DataIn.Length > 10) Then
            Try
                MyTrig = New EvTrig_ZWAVE
                If (Not Util.DeSerializeObject(TrigInfoIn.DataIn, MyTrig, "[TriggerPP]", False)) Then
                    MyTrig = Nothing
                End If
            Catch ex As Exception
                MyTrig = Nothing
            End Try
        End If

        ' A new trigger takes evRef and UID from the host, so the matching checks in
        ' TriggerConfigured and TriggerFormatUI can pass after the first save.
        If (MyTrig Is Nothing) Then
            MyTrig = New EvTrig_ZWAVE
            MyTrig.evRef = TrigInfoIn.evRef
            MyTrig.TriggerUID = TrigInfoIn.UID
        End If


        Dim sKey As String = ""

        ' An empty or missing post returns the unchanged bytes with an empty sResult.
        If (PostData Is Nothing) Then Return ret
        If (PostData.Count < 1) Then Return ret

        Dim stb As StringBuilder = New StringBuilder
        Dim MyDevice As clsZWaveDevice = Nothing
        Dim ZWNetwork As clsZWNetwork_V3dot0 = Nothing

        Dim sValue As String
        Dim ec As Web_UI_Util.EventWebControlInfo

        ''''''''''''''''''''''''''''''''''''
        'Find the Network Selection
        ''''''''''''''''''''''''''''''''''''
        If (Not (MyTrig.HomeID Is Nothing) AndAlso MyTrig.HomeID.Length = 8) Then
            ZWNetwork = Nothing
            Try
                ZWNetwork = DM.Network_Get_30(MyTrig.HomeID)
            Catch ex As Exception
                ZWNetwork = Nothing
            End Try
        End If

        Try

            If (Not (PostData Is Nothing)) Then
                If (PostData.Count > 0) Then
                    Dim iNetUpperBound As Integer = (PostData.Count - 1)
                    For iNetIndex As Integer = 0 To iNetUpperBound
                        'Use PostData.Keys(index) to get the name at "index"
                        sKey = PostData.GetKey(iNetIndex)
                        ' A key whose value is Nothing makes Trim throw; the outer handler then
                        ' returns an error result with the original bytes.
                        sValue = PostData.Item(sKey).Trim ' get "value" based on the key "name"
                        If (Util.StringIsNullOrEmpty(sKey)) Then Continue For
                        If (sKey.Trim = "id") Then Continue For
                        ' Keys are decoded and matched on Name_or_ID against "Network" and
                        ' "TrigSceneID", the prefixes TriggerBuildUI gives its controls. The "id"
                        ' key and undecoded keys are ignored.
                        ec = Web_UI_Util.U_Get_Control_Info(sKey.Trim)
                        If (ec.Decoded) Then
                            Select Case ec.Name_or_ID
                                Case "Network"
                                    'Find out if one exists, if it does, let it be
                                    If (Not (ZWNetwork Is Nothing)) Then
                                        ' A blank or wrong-length posted value, such as the blank
                                        ' placeholder, leaves the network unchanged. A well-formed
                                        ' HomeID that DM cannot find sets ZWNetwork to Nothing, so
                                        ' the stored HomeID is kept.
                                        If (ZWNetwork.HomeID = sValue.Trim) Then
                                            'do nothing
                                        Else
                                            If (Not String.IsNullOrEmpty(sValue.Trim)) Then
                                                If (sValue.Trim).Length = 8 Then
                                                    ZWNetwork = Nothing
                                                    Try
                                                        ZWNetwork = DM.Network_Get_30(sValue.Trim)
                                                    Catch ex As Exception
                                                        ZWNetwork = Nothing
                                                    End Try
                                                End If
                                            End If
                                        End If
                                    Else
                                        If (Not String.IsNullOrEmpty(sValue.Trim)) Then
                                            If (sValue.Trim).Length = 8 Then
                                                ZWNetwork = Nothing
                                                Try
                                                    ZWNetwork = DM.Network_Get_30(sValue.Trim)
                                                Catch ex As Exception
                                                    ZWNetwork = Nothing
                                                End Try
                                            End If
                                        End If
                                    End If

                                Case Else
                            End Select
                        End If
                    Next
                End If
            End If
            ' HomeID is only overwritten by a resolved network. Otherwise whatever was stored,
            ' possibly nothing, is kept.
            If Not ZWNetwork Is Nothing Then MyTrig.HomeID = ZWNetwork.HomeID

            '''''''''''''''''''''''''''''''''''''''
            '''''''''''''''''''''''''''''''''''''''
            'Find out what scene is desired
            '''''''''''''''''''''''''''''''''''''''
            '''''''''''''''''''''''''''''''''''''''
            Dim tbyte As Byte
            If (Not (PostData Is Nothing)) Then
                If (PostData.Count > 0) Then
                    Dim iDeviceUpperBound As Integer = (PostData.Count - 1)
                    For iDeviceIndex As Integer = 0 To iDeviceUpperBound
                        'Use PostData.Keys(index) to get the name at "index"
                        sKey = PostData.GetKey(iDeviceIndex)
                        sValue = PostData.Item(sKey).Trim
                        If (Util.StringIsNullOrEmpty(sKey)) Then Continue For
                        If (sKey.Trim = "id") Then Continue For
                        ec = Web_UI_Util.U_Get_Control_Info(sKey.Trim)
                        If (ec.Decoded) Then
                            Select Case ec.Name_or_ID
                                Case "TrigSceneID"
                                    If sValue Is Nothing Then sValue = "0"
                                    Try
                                        ' Non-numeric values, or values outside 0 to 255, become
                                        ' 0, and 0 never overwrites the stored SceneID. Example:
                                        ' "300" or the placeholder's "" both keep the previous
                                        ' scene.
                                        tbyte = Convert.ToByte(sValue.Trim)
                                    Catch ex As Exception
                                        tbyte = 0
                                    End Try

                                    If tbyte > 0 Then
                                        MyTrig.SceneID = tbyte
                                    End If

                                Case Else
                                    'do nothing right now
                            End Select
                        End If
                    Next
                End If
            End If

            Dim bBytes As Byte() = Nothing
            Try

                ' DataOut is replaced only after a successful serialization; on failure it still
                ' holds the incoming bytes.
                If (Not Util.SerializeObject(MyTrig, bBytes)) Then
                    Util.LogError("Serialization of the event trigger failed! ")
                    ret.sResult = "Error, Trigger Serialization Failed."
                Else
                    ret.DataOut = bBytes
                End If
            Catch ex As Exception
                Util.LogError("Serialization of the event trigger failed, error= " & ex.Message)
                ret.sResult = "Error, Trigger Serialization Failed. Ex=" & ex.Message
            End Try

            Try
                Dim trigRef As Integer = TrigInfoIn.evRef
                Dim trigNum As Integer = TrigInfoIn.TANumber
                Dim trigUID As Integer = TrigInfoIn.UID
                ' Builds a key from evRef, TANumber and UID; for example, 12, 1 and 7 give
                ' "K12_1_7". UpdateTriggerList_ARE is set only when colTrigs is missing or lacks
                ' that key. Exceptions here are swallowed, so they never change the returned data.
                sKey = "K" & trigRef.ToString & "_" & trigNum.ToString & "_" & trigUID.ToString


                If (Util.colTrigs Is Nothing) Then
                    UpdateTriggerList_ARE.Set()
                ElseIf (Not Util.colTrigs.ContainsKey(sKey)) Then
                    UpdateTriggerList_ARE.Set()
                End If


            Catch ex As Exception

            End Try

        Catch ex As Exception
            ret.sResult = "ERROR, Exception in Trigger Post UI of Z-Wave: " & ex.Message
            Return ret
        End Try

        ' Return with ret.DataOut set to your TrigAct byte array and ret.sResult set to "" to indicate a good update.
        ' Return with ret.sResult as an error message to display (in red) to the user.
        ret.sResult = ""
        Return ret
    End Function

    Public Function TriggerTrue(ByVal TrigInfo As IPlugInAPI.strTrigActInfo) As Boolean Implements IPlugInAPI.TriggerTrue
        'we process all of our trigger events directly in POST notifications from the ZWaveEngine
        Return False
    End Function

    ''' <summary>
    ''' Returns True when any colTrigs entry has an evTrig whose HomeID and SceneID equal the
    ''' arguments. Guards reject a missing or empty collection, a HomeID that is not 8 characters
    ''' and SceneID 0. The scan holds colTrigs.SyncRoot, so other code locking the same root cannot
    ''' interleave with it.
    ''' </summary>
    Friend Shared Function CheckSceneTrigger(ByVal HomeID As String, ByVal SceneID As Byte) As Boolean

        Dim bRet As Boolean = False

        If (Util.colTrigs Is Nothing) Then Return False
        If (Util.colTrigs.Count < 1) Then Return False
        If (HomeID Is Nothing) Then Return False
        If (HomeID.Length <> 8) Then Return False
        If (SceneID < 1) Then Return False

        Dim oTrigInfo As MyTrigInfo = Nothing

        SyncLock (Util.colTrigs.SyncRoot)
            For i As Integer = 0 To Util.colTrigs.Count - 1
                Dim oT As Object = Util.colTrigs.GetByIndex(i)
                ' A Nothing entry is replaced by a new MyTrigInfo, and any entry without an evTrig
                ' is skipped.
                If (oT Is Nothing) Then
                    oTrigInfo = New MyTrigInfo()
                Else
                    oTrigInfo = CType(oT, MyTrigInfo)
                End If
                If (oTrigInfo.evTrig Is Nothing) Then Continue For


                ' The loop goes on after a match; the result stays True.
                If (oTrigInfo.evTrig.HomeID = HomeID AndAlso oTrigInfo.evTrig.SceneID = SceneID) Then
                    'trigger this event!
                    Try
                        bRet = True
                    Catch ex As Exception
                        Util.LogError("Exception triggering a Z-Wave trigger in HomeSeer: " & ex.Message)
                    End Try
                End If
            Next
        End SyncLock

        If (bRet) Then Return True

        Return False

    End Function

    ''' <summary>
    ''' Builds the "MeterDevice" drop list from zNet.MyDevices in their list order. A device is
    ''' listed when ZWRoot is set, its node is valid and ZWData.CommandClass is Meter; the one whose
    ''' dvRef equals EVA.ZA_ref is marked selected. A null argument or a blank sUnique returns an
    ''' empty string.
    ''' </summary>
    Private Function MeterList(ByVal sUnique As String, ByRef zNet As clsZWNetwork_V3dot0, ByRef EVA As EvACT_ZWAVE) As String

        If (sUnique Is Nothing) Then Return ""
        If (String.IsNullOrEmpty(sUnique.Trim)) Then Return ""
        If (zNet Is Nothing) Then Return ""
        If (EVA Is Nothing) Then Return ""

        Dim MyDevice As clsZWaveDevice = Nothing
        Dim stb As New StringBuilder
        Dim MyList As List(Of clsZWaveDevice) = Nothing
        Dim jqMeterDevice As New clsJQuery.jqDropList("MeterDevice" + sUnique, "Events", True)

        ' The blank item carries the value "-1" and is selected, alongside any matching device.
        jqMeterDevice.AddItem(" ", "-1", True)

        Dim blnFound As Boolean = False
        Try

            ' Each GoTo skips the scan with blnFound still False, so the "no devices" message is
            ' returned.
            If (DM.Device_Count < 1) Then GoTo GenMeterList
            MyList = zNet.MyDevices
            If (MyList Is Nothing) Then GoTo GenMeterList
            If (MyList.Count < 1) Then GoTo GenMeterList

            'We have a list of devices
            For Each MyDevice In MyList
                If (MyDevice Is Nothing) Then Continue For
                Try
                    If (MyDevice.ZWRoot Is Nothing) Then Continue For

                    If (Not ZWave_Utils.ValidNode(MyDevice.Node_ID)) Then Continue For

                    If (Not (MyDevice.ZWData.CommandClass = Zensys.ZWave.CommandClasses.Types.Meter)) Then Continue For

                    jqMeterDevice.AddItem(Util.DeviceName(MyDevice.dvRef), MyDevice.dvRef.ToString, CBool(Util.IIf((MyDevice.dvRef = EVA.ZA_ref), True, False)))
                    blnFound = True
                Catch ex As Exception
                    ' An exception while checking one device abandons the whole list and returns
                    ' the error text instead.
                    Return "Exception (B) generating the list of meter devices for the Z-Wave Action: <br>" & vbCrLf & ex.Message
                End Try
            Next

        Catch ex As Exception
            Return "Exception (A) generating the list of meter devices for the Z-Wave Action: <br>" & vbCrLf & ex.Message
        End Try

' Reached both by the early GoTo jumps and after a normal scan.
GenMeterList:
        'we haven't found any devices with that CommandClass in the available list
        If (Not blnFound) Then
            Return Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "There are no Z-Wave devices supporting the Meter Command Class.</font>"
        End If

        stb.Append("Choose A Device:")
        stb.Append(jqMeterDevice.Build())

        Return stb.ToString

    End Function

    ''' <summary>
    ''' Works like MeterList but lists only parent devices whose root reports the Configuration
    ''' class. It collects them first in a SortedList keyed by dvRef, so options appear in ascending
    ''' ref order, not by name. Example: refs 40 and 12 give 12 first.
    ''' </summary>
    Private Function ConfigParamList(ByVal sUnique As String, ByRef zNet As clsZWNetwork_V3dot0, ByRef EVA As EvACT_ZWAVE) As String

        If (sUnique Is Nothing) Then Return ""
        If (String.IsNullOrEmpty(sUnique.Trim)) Then Return ""
        If (zNet Is Nothing) Then Return ""
        If (EVA Is Nothing) Then Return ""

        Dim MyDevice As clsZWaveDevice = Nothing
        Dim stbDevlist As New StringBuilder
        Dim MyList As List(Of clsZWaveDevice) = Nothing
        Dim jqConfigParamDevice As New clsJQuery.jqDropList("ConfigParamDevice" + sUnique, "Events", True)

        jqConfigParamDevice.AddItem(" ", "-1", True)

        Dim blnFound As Boolean = False
        Dim dvSortedList As New SortedList

        Try

            If (DM.Device_Count < 1) Then GoTo GenConfigList
            MyList = zNet.MyDevices
            If (MyList Is Nothing) Then GoTo GenConfigList
            If (MyList.Count < 1) Then GoTo GenConfigList

            'We have a sorted list of device names and refs
            For Each MyDevice In MyList
                If (MyDevice Is Nothing) Then Continue For
                Try
                    If (MyDevice.ZWRoot Is Nothing) Then Continue For

                    If (Not MyDevice.PARENT) Then Continue For

                    If (Not ZWave_Utils.ValidNode(MyDevice.Node_ID)) Then Continue For

                    If (Not (MyDevice.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.Configuration))) Then Continue For

                    ' SortedList.Add throws on a duplicate dvRef; the inner handler turns that
                    ' into the "(B)" error text.
                    dvSortedList.Add(MyDevice.dvRef, Util.DeviceName(MyDevice.dvRef))
                    blnFound = True
                Catch ex As Exception
                    Return "Exception (B) generating the list of Configuration capable devices for the Z-Wave Action: <br>" & vbCrLf & ex.Message
                End Try
            Next

        Catch ex As Exception
            Return "Exception (A) generating the list of Configuration capable devices for the Z-Wave Action: <br>" & vbCrLf & ex.Message
        End Try

        'Now populate device dropdown in the order of the sortedlist
        For Each sKeyValue As DictionaryEntry In dvSortedList
            ' The device whose ref equals EVA.ZA_ref is marked selected, alongside the blank "-1"
            ' item.
            jqConfigParamDevice.AddItem(CType(sKeyValue.Value, String), sKeyValue.Key.ToString, CBool(Util.IIf((sKeyValue.Key = EVA.ZA_ref), True, False)))
        Next

' The GoTo jumps skip the population loop; blnFound stays False, so the "no devices" message is
' returned.
GenConfigList:
        'we haven't found any devices with that CommandClass in the available list
        If (Not blnFound) Then
            Return Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "There are no Z-Wave devices supporting the Configuration Command Class.</font>"
        End If

        stbDevlist.Append("Choose A Device:")
        stbDevlist.Append(jqConfigParamDevice.Build())

        Return stbDevlist.ToString

    End Function

End Class

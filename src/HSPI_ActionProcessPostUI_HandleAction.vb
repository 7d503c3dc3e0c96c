' Turns the action editor's web post into saved Z-Wave action settings, and queues saved actions
' for a background worker to run. ActionProcessPostUI restores the stored EvACT_ZWAVE from DataIn,
' or starts a fresh one, and applies the posted controls in two passes. The first pass settles the
' network and the second fills every other field. It then serializes the result into DataOut.
' HandleAction deserializes the same bytes, checks the network and the configuration, adds the
' action to the shared Globals.zwEventActionQ, signals Globals.AREV_ZWEA and starts
' Globals.ZWEA_Thread if it is not running. The trigger properties describe one scene trigger with
' no sub-triggers and no conditions.
#Region "Imports"
Imports System.Collections.Specialized
Imports System.Data

Imports HomeSeerAPI
Imports Scheduler
Imports System.Text
Imports Microsoft.Win32

#End Region

Partial Public Class HSPI
    Implements IPlugInAPI

#Region "Actions"

    ''' <summary>
    ''' Processes the Post back from the Action build interface page
    ''' </summary>
    ''' <param name="PostData"></param>
    ''' <param name="ActInfoIN"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' 
    Public Function ActionProcessPostUI(PostData As NameValueCollection, ActInfoIN As IPlugInAPI.strTrigActInfo) As IPlugInAPI.strMultiReturn Implements IPlugInAPI.ActionProcessPostUI

        ' The result starts as an echo of the input, so every early or error return hands back the
        ' caller's original DataIn unchanged in DataOut.
        Dim mRet As IPlugInAPI.strMultiReturn = Nothing
        mRet.sResult = ""
        mRet.DataOut = ActInfoIN.DataIn
        mRet.TrigActInfo = ActInfoIN

        ' With nothing posted there is nothing to apply, so the stored settings come back
        ' untouched and sResult is empty.
        If PostData Is Nothing Then Return mRet
        If PostData.Count < 1 Then Return mRet

        Dim stb As New StringBuilder

        Dim co_Section As Integer
        Dim s As String
        Dim actArgs As EvACT_ZWAVE = Nothing
        Dim zwd As clsZWaveDevice = Nothing
        Dim zwn As clsZWNetwork_V3dot0 = Nothing


        ' Data of 10 bytes or fewer counts as no saved settings. A failed or throwing
        ' deserialization also falls back to a fresh object built from evRef.
        If ActInfoIN.DataIn IsNot Nothing AndAlso ActInfoIN.DataIn.Length > 10 Then
            Try
                actArgs = New EvACT_ZWAVE(ActInfoIN.evRef)

                If Not Util.DeSerializeObject(ActInfoIN.DataIn, actArgs, "[ActionPPUI]", False) Then
                    actArgs = Nothing
                End If
            Catch ex As Exception
                actArgs = Nothing
            End Try

        End If
        ' From here on actArgs is never Nothing, so the later passes can read and write its fields
        ' without checks.
        If actArgs Is Nothing Then actArgs = New EvACT_ZWAVE(ActInfoIN.evRef)


        ' The final sub-type is copied into the returned info again after the second pass, because
        ' the post may change it.
        ActInfoIN.SubTANumber = actArgs.ZA_subtype

        ' The previously saved network is found from its 4-byte raw home ID. If the lookup fails,
        ' zwn stays Nothing and the form can choose the network again.
        If actArgs.ZA_HomeIDRaw IsNot Nothing AndAlso actArgs.ZA_HomeIDRaw.Length = 4 Then

            zwn = Nothing
            Try
                zwn = Globals.DM.Network_Get(actArgs.ZA_HomeIDRaw)
            Catch ex As Exception
                zwn = Nothing
            End Try
        End If

        ' Any exception in either pass ends up in the outer Catch, which returns an error text
        ' while DataOut still holds the original input.
        Try

            ' The first pass handles only the "Network" control. This way the chosen network is
            ' known before the second pass looks up scenes in it, whatever order the keys arrive
            ' in.
            For Each ZWKey As String In PostData

                Dim ZW_struc As Web_UI_Util.EventWebControlInfo

                Dim ZW_PostValue As String

                s = ZWKey

                ZW_PostValue = PostData.Item(s).Trim


                ' The "id" key and keys that U_Get_Control_Info cannot decode are not action
                ' controls and are skipped in both passes.
                If Util.StringIsNullOrEmpty(s) Then Continue For

                If s.Trim = "id" Then Continue For


                ZW_struc = Web_UI_Util.U_Get_Control_Info(s.Trim)

                If Not ZW_struc.Decoded Then Continue For

                Select Case ZW_struc.Name_or_ID
                    Case "Network"
                        If zwn IsNot Nothing Then
                            ' A posted home ID equal to the current one changes nothing. Only an
                            ' 8-character value triggers a new lookup, and a failed lookup leaves
                            ' zwn as Nothing.
                            If zwn.HomeID = ZW_PostValue Then

                            Else
                                If Not String.IsNullOrEmpty(ZW_PostValue) AndAlso ZW_PostValue.Length = 8 Then

                                    zwn = Nothing
                                    Try
                                        zwn = Globals.DM.Network_Get_30(ZW_PostValue)
                                    Catch ex As Exception
                                        zwn = Nothing
                                    End Try
                                End If
                            End If
                        Else
                            If Not String.IsNullOrEmpty(ZW_PostValue) AndAlso ZW_PostValue.Length = 8 Then
                                zwn = Nothing

                                Try
                                    zwn = Globals.DM.Network_Get_30(ZW_PostValue)

                                Catch ex As Exception
                                    zwn = Nothing
                                End Try
                            End If
                        End If

                    Case Else

                End Select

            Next

            ' The raw home ID is replaced only when a network was resolved. Otherwise the
            ' previously saved ID stays in actArgs.
            If zwn IsNot Nothing Then
                actArgs.ZA_HomeIDRaw = zwn.HomeIDRaw
            End If

            ' The second pass applies every other control, in the order the keys appear in
            ' PostData.
            For Each ZWKey As String In PostData

                Dim ZW_struc As Web_UI_Util.EventWebControlInfo


                Dim s1 As String
                Dim ZW_PostValue As String
                Dim zwc As clsZWaveDevice
                Dim zws As MEEAScenes

                s = ZWKey

                ZW_PostValue = PostData.Item(s).Trim

                If Util.StringIsNullOrEmpty(s) Then Continue For

                If s.Trim = "id" Then Continue For

                ZW_struc = Web_UI_Util.U_Get_Control_Info(s.Trim)

                If Not ZW_struc.Decoded Then Continue For

                Select Case ZW_struc.Name_or_ID
                    ' An unparsable value becomes -1, and an undefined enum value leaves the
                    ' sub-type alone. When the sub-type really changes, the dependent fields are
                    ' reset to -1 or "". Any of them set earlier in this same loop are therefore
                    ' wiped if "ZWAType" is processed after them.
                    Case "ZWAType"
                        Dim subtype_rem As Integer

                        subtype_rem = actArgs.ZA_subtype
                        Try
                            co_Section = Convert.ToInt32(ZW_PostValue.Trim)
                        Catch ex As Exception
                            co_Section = -1
                        End Try

                        If [Enum].IsDefined(GetType(ZW_ConstantsEnums.ZWave_EventAction_Type), co_Section) Then
                            actArgs.ZA_subtype = CType(co_Section, ZW_ConstantsEnums.ZWave_EventAction_Type)
                        End If

                        If Not (actArgs.ZA_subtype = subtype_rem) Then
                            actArgs.ZA_int = -1
                            actArgs.ZA_Level = -1
                            actArgs.ZA_ref = -1
                            actArgs.ZA_string = ""
                            actArgs.Location1 = ""
                            actArgs.Location2 = ""
                        End If
                    ' Both location controls store the trimmed text, with Nothing turned into "".
                    Case "Location1"

                        s1 = ZW_PostValue
                        If s1 Is Nothing Then s1 = ""
                        actArgs.Location1 = s1
                    Case "Location2"

                        s1 = ZW_PostValue
                        If s1 Is Nothing Then s1 = ""
                        actArgs.Location2 = s1
                    Case "ZWSceneSelect"

                        ' Scene lookup needs the network resolved in the first pass. The posted
                        ' key indexes zwn.colMD, and a missing key or an object of the wrong type
                        ' leaves zws as Nothing, so the stored scene fields stay as they were.
                        If zwn Is Nothing Then Continue For

                        zws = Nothing
                        Try
                            zws = CType(zwn.colMD(ZW_PostValue.Trim), MEEAScenes)
                        Catch ex As Exception
                            zws = Nothing
                        End Try

                        If zws IsNot Nothing Then

                            ' ZA_ref is cleared first. Only Manual and SavedHSDevice scenes then
                            ' store a device ref. Aspire and Standalone keep -1 but record the
                            ' scene ID and name. Any other type leaves only the cleared ref.
                            actArgs.ZA_ref = -1

                            If zws.SceneType = ZW_ConstantsEnums.ZWave_Scene_Type.Manual Or zws.SceneType = ZW_ConstantsEnums.ZWave_Scene_Type.SavedHSDevice Then
                                actArgs.ZA_ref = zws.dvRef
                                actArgs.ZA_int = zws.SceneID
                                actArgs.ZA_string = zws.dvScene


                            ElseIf zws.SceneType = ZW_ConstantsEnums.ZWave_Scene_Type.Aspire Or zws.SceneType = ZW_ConstantsEnums.ZWave_Scene_Type.Standalone Then
                                actArgs.ZA_int = zws.SceneID
                                actArgs.ZA_string = zws.dvScene

                            End If


                        End If
                    Case "ListRoot"
                        ' ListRoot is not part of actArgs. It flips on every post that carries
                        ' this key, so two posts in a row restore the original value.
                        ListRoot = Not ListRoot

                    ' Only a positive reference to a device that exists is stored. Anything else
                    ' leaves ZA_ref as it was.
                    Case "PollNodeRoot", "PollNodeKid"
                        Dim ZW_DevRef As Integer
                        Try : ZW_DevRef = Convert.ToInt32(ZW_PostValue.Trim) : Catch : ZW_DevRef = -1 : End Try
                        If ZW_DevRef > 0 Then
                            If Globals.hs.DeviceExistsRef(ZW_DevRef) Then
                                actArgs.ZA_ref = ZW_DevRef
                            End If
                        End If


                    Case "SuspendPollClear"

                        Dim blx_rem As Boolean

                        blx_rem = actArgs.ZA_SuspendPollClear

                        Try
                            ' Boolean.TryParse accepts only "True" or "False" in any case. For any
                            ' other text the parse fails and the saved flag is left untouched.
                            If Boolean.TryParse(ZW_PostValue.Trim, blx_rem) Then
                                If blx_rem = actArgs.ZA_SuspendPollClear Then

                                Else
                                    actArgs.ZA_SuspendPollClear = blx_rem
                                End If

                            End If

                        Catch ex As Exception

                        End Try

                    ' A positive ref is stored only if the device exists. For "IndDevice", a
                    ' device that is a scene-controller button also puts its button number into
                    ' ZA_int.
                    Case "IndDevice", "MeterDevice", "UserDevice", "ConfigParamDevice", "SimpleAVDevice"
                        Dim ZW_DevRef As Integer
                        Try : ZW_DevRef = Convert.ToInt32(ZW_PostValue.Trim) : Catch : ZW_DevRef = -1 : End Try

                        If ZW_DevRef > 0 Then

                            If Globals.hs.DeviceExistsRef(ZW_DevRef) Then actArgs.ZA_ref = ZW_DevRef

                            If ZW_struc.Name_or_ID = "IndDevice" Then
                                zwc = Nothing

                                Try
                                    zwc = Globals.DM.Device_Get(ZW_DevRef)
                                Catch ex As Exception
                                    zwc = Nothing
                                End Try

                                If zwc IsNot Nothing AndAlso clsZwave.IsSceneControllerButton(zwc) Then
                                    If zwc.ZWData IsNot Nothing Then
                                        actArgs.ZA_int = zwc.ZWData.Scene_Button
                                    End If
                                End If
                            End If

                        End If

                    ' Convert.ToSingle follows the current culture. Text that cannot be parsed
                    ' leaves the previous meter rate.
                    Case "MeterRate"
                        Dim rate_rem As Single, blx_rem As Boolean

                        blx_rem = False
                        Try : rate_rem = Convert.ToSingle(ZW_PostValue.Trim) : Catch : blx_rem = True : End Try
                        If blx_rem = False Then actArgs.ZA_Meter_Rate = rate_rem

                    ' Zero is accepted as a button number. Negative or unparsable input keeps the
                    ' old ZA_int.
                    Case "Button"
                        Dim zt_rem As Integer

                        zt_rem = 0
                        Try : zt_rem = Convert.ToInt32(ZW_PostValue.Trim) : Catch : zt_rem = -1 : End Try
                        If Not (zt_rem < 0) Then actArgs.ZA_int = zt_rem

                    ' Only amounts above zero are stored, so posting "0" leaves the previous
                    ' level.
                    Case "IndAmount"
                        Dim zt_rem As Integer


                        zt_rem = 0
                        Try : zt_rem = Convert.ToInt32(ZW_PostValue.Trim) : Catch : zt_rem = -1 : End Try
                        If zt_rem > 0 Then actArgs.ZA_Level = zt_rem

                    ' The value 99 is the "not given" marker. A posted 99, or anything outside
                    ' 0–255 such as "300", is ignored and ZA_Level keeps its old value.
                    Case "SimpleAVKey"
                        Dim zt_rem As Byte


                        zt_rem = 99
                        Try : zt_rem = Convert.ToByte(ZW_PostValue.Trim) : Catch : zt_rem = 99 : End Try
                        If zt_rem <> 99 Then actArgs.ZA_Level = zt_rem

                    ' Only modes 1 to 3 are kept. Any other or unparsable value actively sets
                    ' ZA_int to -1 rather than leaving it as it was.
                    Case "ProtectionMode"
                        Dim zt_rem As Integer


                        zt_rem = 0
                        Try : zt_rem = Convert.ToInt32(ZW_PostValue.Trim) : Catch : zt_rem = -1 : End Try
                        If zt_rem >= 1 And zt_rem <= 3 Then actArgs.ZA_int = zt_rem Else actArgs.ZA_int = -1

                    ' Any non-negative command number is stored. Negative or unparsable input sets
                    ' ZA_int to -1.
                    Case "SimpleAVCommand"
                        Dim zt_rem As Integer


                        zt_rem = 0
                        Try : zt_rem = Convert.ToInt32(ZW_PostValue.Trim) : Catch : zt_rem = -1 : End Try
                        If zt_rem >= 0 Then actArgs.ZA_int = zt_rem Else actArgs.ZA_int = -1

                    ' The parameter is always written. Input outside 0–255, for example "256",
                    ' becomes 0.
                    Case "ConfigSetParm"
                        Dim zt_rem As Byte


                        zt_rem = 0
                        Try : zt_rem = Convert.ToByte(ZW_PostValue.Trim) : Catch : zt_rem = 0 : End Try
                        actArgs.ZA_Config_Parm = zt_rem


                    ' A blank field leaves the size and its flag alone. A non-blank value that is
                    ' not a byte is still saved as size 0, with ZA_Config_Size_Set set to True.
                    Case "ConfigSetSize"

                        Dim zt_rem As Byte


                        zt_rem = 0
                        If Not String.IsNullOrEmpty(ZW_PostValue.Trim) Then

                            Try
                                zt_rem = Convert.ToByte(ZW_PostValue.Trim)
                            Catch ex As Exception
                                zt_rem = 0
                            End Try

                            actArgs.ZA_Config_Size = zt_rem
                            actArgs.ZA_Config_Size_Set = True

                        End If
                    ' A blank field is skipped. Unparsable text is saved as -1 with the flag set,
                    ' which cannot be told apart from a user who typed "-1".
                    Case "ConfigSetVal"

                        Dim zt_rem As Integer

                        zt_rem = 0
                        If Not String.IsNullOrEmpty(ZW_PostValue.Trim) Then
                            Try
                                zt_rem = Convert.ToInt32(ZW_PostValue.Trim)
                            Catch ex As Exception
                                zt_rem = -1
                            End Try

                            actArgs.ZA_Config_Value = zt_rem
                            actArgs.ZA_Config_Value_Set = True

                        End If
                    ' Locations 1 to 255 are stored. Zero or an invalid value keeps the previous
                    ' ZA_int.
                    Case "UserCodeLocation"
                        Dim zt_rem As Byte

                        zt_rem = 0
                        Try
                            zt_rem = Convert.ToByte(ZW_PostValue.Trim)
                        Catch ex As Exception
                            zt_rem = 0
                        End Try

                        If zt_rem > 0 Then actArgs.ZA_int = zt_rem

                    ' This control relies on ZA_ref, which comes from the saved settings or from a
                    ' device control processed earlier in this loop. If the device key arrives
                    ' later in PostData, the previous ref is used.
                    Case "UserCode"
                        Dim zwdev As clsZWaveDevice
                        Dim bx As Byte()
                        zwdev = Nothing
                        If actArgs.ZA_ref > 0 Then
                            Try
                                zwdev = Globals.DM.Device_Get(actArgs.ZA_ref)
                            Catch ex As Exception
                                zwdev = Nothing
                            End Try
                        End If


                        ' A code must be longer than 3 characters and the device must be found, or
                        ' the previous code stays.
                        If ZW_PostValue IsNot Nothing AndAlso ZW_PostValue.Length > 3 AndAlso zwdev IsNot Nothing Then

                            bx = Nothing
                            bx = System.Text.ASCIIEncoding.ASCII.GetBytes(ZW_PostValue)

                            Dim chx As Char()
                            Dim l As Integer, blx As Boolean
                            chx = Nothing
                            ' The ASCII round trip turns any non-ASCII character into "?" (63).
                            ' That fails the digit check, so only the characters 0–9 (48–57) pass.
                            chx = System.Text.ASCIIEncoding.ASCII.GetChars(bx)

                            If chx IsNot Nothing AndAlso chx.Length > 3 Then
                                blx = False
                                For l = 0 To chx.Length - 1
                                    ' For example, "1234" passes and is stored as bytes
                                    ' 49,50,51,52. "12a4" stops at "a" and the old code is kept.
                                    If AscW(chx(l)) < 48 Then blx = True : Exit For
                                    If AscW(chx(l)) > 57 Then blx = True : Exit For
                                Next

                                If blx = False Then
                                    Dim ax As Byte()
                                    ax = Nothing
                                    ax = bx
                                    If ax IsNot Nothing AndAlso ax.Length > 0 Then

                                        actArgs.ZA_UserCode = ax

                                    End If

                                End If

                            End If
                        End If
                End Select


            Next

            ' The returned info reports the sub-type as it stands after every control has been
            ' applied.
            mRet.TrigActInfo.SubTANumber = actArgs.ZA_subtype

            Dim data() As Byte = Nothing

            Try

                ' When serialization fails, the error is logged and returned in sResult, while
                ' DataOut still holds the original input bytes.
                If Not Util.SerializeObject(actArgs, data) Then
                    Util.LogError("Serialization of the event action failed! ", Nothing, "")
                    mRet.sResult = "Error, Serialization Failed."
                    Return mRet
                Else
                    mRet.DataOut = data
                End If


            Catch ex As Exception

                Util.LogError("Serialization of the event action failed, error= " & ex.Message, Nothing, "")
                mRet.sResult = "Error, Serialization Failed. Ex=" & ex.Message
                Return mRet
            End Try

        Catch ex As Exception

            mRet.sResult = "ERROR, Exception in Action UI of Z-Wave: " & ex.Message
            Return mRet

        End Try

        ' An empty sResult tells the caller the post was accepted and DataOut holds the new
        ' settings.
        mRet.sResult = ""
        Return mRet


    End Function

    ''' <summary>
    ''' Queues a configured action for execution
    ''' </summary>
    ''' <param name="ActInfo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function HandleAction(ActInfo As IPlugInAPI.strTrigActInfo) As Boolean Implements IPlugInAPI.HandleAction

        Dim actArgs As EvACT_ZWAVE = Nothing
        Dim zwc As clsZWaveDevice = Nothing
        Dim zwn As clsZWNetwork_V3dot0 = Nothing
        Dim startThread As Boolean

        ' An action with no data or only 10 bytes or fewer cannot be run. A failed deserialization
        ' also returns False before anything is queued.
        If ActInfo.DataIn IsNot Nothing AndAlso ActInfo.DataIn.Length > 10 Then
            Try
                actArgs = New EvACT_ZWAVE(-1)

                If Not Util.DeSerializeObject(ActInfo.DataIn, actArgs, "[HandleA]", False) Then
                    actArgs = Nothing
                End If
            Catch ex As Exception
                actArgs = Nothing
            End Try
        Else
            Return False
        End If

        If actArgs Is Nothing Then Return False

        ' The network is looked up only to make sure it exists. A bad or unknown home ID rejects
        ' the action before it is queued.
        If actArgs.ZA_HomeIDRaw IsNot Nothing AndAlso actArgs.ZA_HomeIDRaw.Length = 4 Then
            zwn = Nothing
            Try
                zwn = Globals.DM.Network_Get(actArgs.ZA_HomeIDRaw)
            Catch ex As Exception
                zwn = Nothing
            End Try
            If zwn Is Nothing Then Return False
        Else
            Return False
        End If

        Try
            ' An action that ActionConfigured rejects, or that throws while being checked, is not
            ' queued. A throw is logged.
            If Not ActionConfigured(ActInfo) Then Return False
        Catch ex As Exception
            Util.LogError("Error checking the action configuration: " & ex.Message, Nothing, "")
            Return False
        End Try

        ' The synchronized wrapper is created once, around zwEventActionQ_real. Later calls add to
        ' the same underlying queue through it.
        If Globals.zwEventActionQ Is Nothing Then Globals.zwEventActionQ = Queue.Synchronized(Globals.zwEventActionQ_real)

        Try
            ' The queued object is the one just deserialized, so each call queues its own
            ' EvACT_ZWAVE instance.
            Globals.zwEventActionQ.Enqueue(actArgs)
        Catch ex As Exception
            Util.LogDebug("Z-Wave Event action cannot be carried out because of an exception adding the command to the queue: " & ex.Message, Nothing, "")
            Return False
        End Try

        ' The event is set after the item is queued. An AutoResetEvent stays signaled until one
        ' waiter consumes it, so a worker that starts or begins waiting afterwards still sees the
        ' signal.
        If Globals.AREV_ZWEA Is Nothing Then Globals.AREV_ZWEA = New Threading.AutoResetEvent(False)
        Globals.AREV_ZWEA.Set()

        startThread = False
        ' A new worker is created when none exists or the previous one has ended. Each gets a name
        ' with a Util.GTS() suffix.
        If Globals.ZWEA_Thread Is Nothing Then
            startThread = True
        Else
            If Not Globals.ZWEA_Thread.IsAlive Then startThread = True
        End If

        If startThread Then
            Globals.ZWEA_Thread = New Threading.Thread(AddressOf Util.EventActionExec_Proc)
            Globals.ZWEA_Thread.Name = "EventActionExec_ZWave_" & Util.GTS()
            Globals.ZWEA_Thread.Start()
        End If

        ' True means the action was queued and the worker signaled, not that the action has
        ' already run.
        Return True

    End Function

#End Region

#Region "Triggers"

    ''' <summary>
    ''' Conditions are not supported: the getter always returns False and the setter ignores the
    ''' value.
    ''' </summary>
    Public Property Condition(TrigInfo As IPlugInAPI.strTrigActInfo) As Boolean Implements IPlugInAPI.Condition
        Get
            Return False
        End Get
        Set(value As Boolean)
        End Set
    End Property

    ''' <summary>
    ''' No trigger offers conditions, which matches Condition always returning False.
    ''' </summary>
    Public ReadOnly Property HasConditions(TriggerNumber As Integer) As Boolean Implements IPlugInAPI.HasConditions
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property HasTriggers() As Boolean Implements IPlugInAPI.HasTriggers
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' There is exactly one trigger, numbered 1, which TriggerName describes.
    ''' </summary>
    Public ReadOnly Property TriggerCount() As Integer Implements IPlugInAPI.TriggerCount
        Get
            Return 1
        End Get
    End Property

    ''' <summary>
    ''' Any trigger number other than 1 gets an empty name.
    ''' </summary>
    Public ReadOnly Property TriggerName(TriggerNumber As Integer) As String Implements IPlugInAPI.TriggerName
        Get
            If TriggerNumber = 1 Then
                Return "Z-Wave Scene Activated"
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' The scene trigger has no sub-triggers, so SubTriggerName returns "" for every pair of
    ''' numbers.
    ''' </summary>
    Public ReadOnly Property SubTriggerCount(TriggerNumber As Integer) As Integer Implements IPlugInAPI.SubTriggerCount
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property SubTriggerName(TriggerNumber As Integer, SubTriggerNumber As Integer) As String Implements IPlugInAPI.SubTriggerName
        Get
            Return ""
        End Get
    End Property

#End Region

End Class

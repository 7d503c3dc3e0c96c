' Sends one command frame to a group of Z-Wave nodes and turns Notification V1 alarm reports into
' device values. The send routines split their targets into plain nodes and endpoint (instance)
' devices. When there are two or more plain nodes they get one multicast through
' SEND_DATA_MULTI_by_Interface, and every plain node is then also sent to singly through
' Send_To_NodeList_Sub. Endpoint devices are addressed one by one with MASTER_Send_Data, and their
' stored value is updated on success or marked invalid on failure. The notification handler maps
' alarm type and level to a numeric value, with special tables keyed on manufacturer ID, and for
' some lock events it calls the door-lock routine so that the associated lock device's state
' follows. All of these share the partial class's state, such as DM, MyNetwork and gDebugLog.
Option Strict Off
Option Explicit On
Imports HomeSeerAPI
Imports HSZWLib
Imports Scheduler
Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses
Imports Zensys.ZWave.Xml.Application
Imports System.Threading

Partial Friend Class clsZwave

    '------------------------------------------------------------
    'SEND FRAMES
    '------------------------------------------------------------

    'NOTE: This function is similar to Send_to_NodeList, but takes a collection of ScenePair objects and only uses the Node numbers in that collection for MULTISEND
    'In both functions, if we only have 1 node to send to, we do NOT use MULTICAST
    Friend Overloads Function Send_To_Collection(ByRef objCol As List(Of ScenePair), ByVal Frame() As Byte, ByVal NoQueue As Boolean) As Integer
        ' Returns 0 when every send succeeds or when nothing applies, and -1 on any failure or
        ' exception; the plain-node outcome is scored first and any failing endpoint send then
        ' forces -1.
        Dim success As Boolean
        Dim sp As New ScenePair
        Dim objColRegular As New List(Of ScenePair)
        Dim Plus2Collection As New List(Of ScenePair)
        Dim Nodes As New List(Of Byte)
        Dim Node As Byte
        Dim ErrCount As Integer = 0
        Dim FinalResult As Integer
        Dim SendData_Result As Integer
        Dim Path_Working() As Byte
        Dim ItemIndex As Integer
        Dim Was_Success As Boolean

        ' A null or empty collection returns 0 straight away, with no logging and nothing sent.
        If objCol Is Nothing Then
            Return 0
        ElseIf objCol.Count < 1 Then
            Return 0
        End If

        Dim API As ZWaveAPI = Nothing
        Dim MyTrans As ZWSecureTrans = ZWSecureTrans.Undefined
        Dim Do_Update As Boolean

        Try
            If gDebugLog Then
                LogDebug("Send_To_Collection (objCol)=" & objCol.Count.ToString)
            End If

            'Determine if we want to make update level or do deferred updates
            Do_Update = False
            ' Indexed loop that sorts entries: an entry with an endpoint instance above 0 goes to
            ' Plus2Collection and takes no part in the multicast or the Do_Update decision; the
            ' device's CommandClass_Instance is used when zd is set, otherwise the entry's own
            ' Instance.
            For ItemIndex = 0 To objCol.Count - 1
                sp = objCol(ItemIndex)

                'move Plus-2 devices to a new collection, done to avoid ERROR If you change values (via set value) in a for each statement
                If Not sp.zd Is Nothing Then
                    If sp.zd.ZWData.CommandClass_Instance > 0 Then
                        Plus2Collection.Add(sp)
                        Continue For
                    End If
                Else
                    If sp.Instance > 0 Then
                        Plus2Collection.Add(sp)
                        Continue For
                    End If
                End If

                ' A single plain entry with Do_Update set makes the whole group use update mode,
                ' both for the multicast call and for how a singlecast failure is scored below.
                If sp.Do_Update Then
                    Do_Update = True
                End If

                'regular device
                Nodes.Add(sp.Node)
                objColRegular.Add(sp)
            Next

            If gDebugLog Then
                LogDebug("Send_To_Collection (NodesSP)=" & Plus2Collection.Count.ToString & ", Regular Nodes=" & objColRegular.Count.ToString _
                         & ", = " & ZWaveAPI.Debug_Frame(Nodes.ToArray))
            End If

            ' Multicast is used only for two or more plain nodes; with one or zero, the per-entry
            ' loop below is the only send.
            If Nodes.Count > 1 Then
                'Make a multicast command for the one way devices in this scene
                LogDebug("Sending MULTICAST frame to nodes " & ZWaveAPI.Debug_Frame(Nodes.ToArray))

                success = SEND_DATA_MULTI_by_Interface(Nodes.ToArray, Frame, Frame.Length, Do_Update)

                Dim LogZWPollErrors As Boolean = True
                ' When there is no network object the flag stays True, so a multicast failure is
                ' then always logged.
                If Not MyNetwork() Is Nothing Then LogZWPollErrors = MyNetwork.gLogZWPollErrors

                If success = False And LogZWPollErrors Then
                    LogWarning("Failed sending Z-Wave Multicast command to one or more node(s): " & ZWaveAPI.Debug_Frame(Nodes.ToArray))
                    LogDebug("Warning, failed sending Z-Wave Multicast command to one or more node(s): " & ZWaveAPI.Debug_Frame(Nodes.ToArray))
                End If

                If Do_Update = False Then
                    If success Then
                        'Continue on
                        FinalResult = 0
                    Else
                        FinalResult = -1
                    End If
                End If
            Else
                If gDebugLog Then
                    LogDebug("Sending SINGLECAST frame to node " & ZWaveAPI.Debug_Frame(Nodes.ToArray))
                End If
            End If

            Was_Success = False
            If Not objColRegular Is Nothing AndAlso objColRegular.Count > 0 Then
                ' Every plain entry is also sent singly, even after a multicast; success,
                ' SendData_Result and Was_Success are handed to each call and read after the loop.
                For ItemIndex = 0 To objColRegular.Count - 1
                    sp = objColRegular(ItemIndex)
                    Node = sp.Node

                    Send_To_NodeList_Sub(Frame, success, SendData_Result, sp, Was_Success)
                Next
            End If

            ' Scoring uses the values left after the loop: a zero SendData_Result gives 0; a
            ' nonzero one still gives 0 if update mode is on and Was_Success is False, and
            ' otherwise gives -1.
            If SendData_Result = 0 Then
                FinalResult = 0
            Else
                If Do_Update And Was_Success = False Then
                    FinalResult = 0
                Else
                    FinalResult = -1
                End If
            End If

            'Now loop through the Plus2 collection
            Path_Working = Nothing
            ' Endpoint entries are sent after the plain nodes, one frame each, with no multicast.
            If Plus2Collection.Count > 0 Then
                For Each sp In Plus2Collection
                    ' Instance devices are addressed through their own device's interface,
                    ' using the instance number from their data. Entries without a device use
                    ' their node's interface and their own Instance.
                    If sp.zd Is Nothing Then
                        success = False
                        ' The interface is looked up by node and HomeID; if none is found the
                        ' entry counts as a failure. These entries never get a value update or an
                        ' invalid mark.
                        API = DM.GetNodeIF(sp.Node, MyNetwork.HomeID)
                        If Not API Is Nothing Then success = API.MASTER_Send_Data(sp.Node, sp.Instance, Frame, False, Types.OUTSIDE_COMMAND_CLASSES, Nothing, Path_Working, False,
                                     , , , False)
                        If Not success Then FinalResult = -1
                        Continue For
                    End If
                    API = sp.zd.API(Nothing)

                    ' Path_Working is set to Nothing once before the loop and passed to each call.
                    success = API.MASTER_Send_Data(sp.Node, sp.zd.ZWData.CommandClass_Instance, Frame, False, Types.OUTSIDE_COMMAND_CLASSES, Nothing, Path_Working, False,
                                     , , , False)

                    If success Then
                        ' PollCounter is loaded with the current poll value only when that value
                        ' is positive; otherwise the counter keeps its value.
                        If PollChanges_GetCurrent(sp.zd.ZWData.PollChanges, sp.zd.ZWData.PollRate) > 0 Then
                            sp.zd.ZWData.PollCounter = PollChanges_GetCurrent(sp.zd.ZWData.PollChanges, sp.zd.ZWData.PollRate)
                        End If
                        ' On success the device's stored value becomes the entry's
                        ' SetValueIfSuccess.
                        UpdateValueMarkChange(sp.zd, sp.SetValueIfSuccess, "")
                    Else
                        ' A failure sets the result to -1 and marks the device invalid, but the
                        ' loop goes on to the remaining endpoints.
                        FinalResult = -1

                        If gDebugLog Then LogDebugExec("Device being set to INVALID due to failure in Send_To_Collection: " & DeviceName(sp.zd))
                        SetDeviceInvalidValue(sp.zd.dvRef)
                    End If
                Next
            End If

            Return FinalResult
        Catch ex As Exception
            ' Any exception, including one from a helper, is logged and reported as -1.
            LogError("Exception on Send_To_Collection(): " & ex.Message)
            Return -1
        End Try

    End Function

    'NOTE: This function is similar to Send_to_NodeList, but takes a collection of ZWExecSet objects and only uses the Node numbers in that collection for MULTISEND
    'In both functions, if we only have 1 node to send to, we do NOT use MULTICAST
    Friend Overloads Function Send_To_Collection(ByRef objCol As List(Of ZWExecSet), ByVal Frame() As Byte, ByVal NoQueue As Boolean) As Integer
        ' Same flow as the ScenePair overload with two differences: entries without a device are
        ' always treated as plain nodes, and success returns a count of frames sent rather than 0.
        Dim success As Boolean
        Dim sp As New ZWExecSet
        Dim objColRegular As New List(Of ZWExecSet)
        Dim Plus2Collection As New List(Of ZWExecSet)
        Dim Nodes As New List(Of Byte)
        Dim Node As Byte
        Dim ErrCount As Integer = 0
        Dim FinalResult As Integer
        Dim SendData_Result As Integer
        Dim Path_Working() As Byte
        Dim ItemIndex As Integer
        Dim Was_Success As Boolean

        If objCol Is Nothing Then
            Return 0
        ElseIf objCol.Count < 1 Then
            Return 0
        End If

        Dim API As ZWaveAPI = Nothing
        Dim MyTrans As ZWSecureTrans = ZWSecureTrans.Undefined
        Dim Do_Update As Boolean

        Try
            If gDebugLog Then
                LogDebug("Send_To_Collection (objCol)=" & objCol.Count.ToString)
            End If

            'Determine if we want to make update level or do deferred updates
            Do_Update = False
            For ItemIndex = 0 To objCol.Count - 1
                sp = objCol(ItemIndex)

                'move Plus-2 devices to a new collection, done to avoid ERROR If you change values (via set value) in a for each statement
                If Not sp.zd Is Nothing Then
                    If sp.zd.ZWData.CommandClass_Instance > 0 Then
                        Plus2Collection.Add(sp)
                        Continue For
                    End If
                End If

                If sp.Do_Update Then
                    Do_Update = True
                End If

                'regular device
                Nodes.Add(CByte(sp.Node))
                objColRegular.Add(sp)
            Next

            If gDebugLog Then
                LogDebug("Send_To_Collection (NodesSP)=" & Plus2Collection.Count.ToString & ", Regular Nodes=" & objColRegular.Count.ToString _
                         & ", = " & ZWaveAPI.Debug_Frame(Nodes.ToArray))
            End If

            If Nodes.Count > 1 Then
                'Make a multicast command for the one way devices in this scene
                LogDebug("Sending MULTICAST frame to nodes " & ZWaveAPI.Debug_Frame(Nodes.ToArray))

                success = SEND_DATA_MULTI_by_Interface(Nodes.ToArray, Frame, Frame.Length, Do_Update)

                Dim LogZWPollErrors As Boolean = True
                If Not MyNetwork() Is Nothing Then LogZWPollErrors = MyNetwork.gLogZWPollErrors

                If success = False And LogZWPollErrors Then
                    LogWarning("Failed sending Z-Wave Multicast command to one or more node(s): " & ZWaveAPI.Debug_Frame(Nodes.ToArray))
                    LogDebug("Warning, failed sending Z-Wave Multicast command to one or more node(s): " & ZWaveAPI.Debug_Frame(Nodes.ToArray))
                End If

                If Do_Update = False Then
                    If success Then
                        'Continue on
                        FinalResult = 0
                    Else
                        FinalResult = -1
                    End If
                End If
            Else
                If gDebugLog Then
                    LogDebug("Sending SINGLECAST frame to node " & ZWaveAPI.Debug_Frame(Nodes.ToArray))
                End If
            End If

            Was_Success = False
            If Not objColRegular Is Nothing AndAlso objColRegular.Count > 0 Then
                For ItemIndex = 0 To objColRegular.Count - 1
                    sp = objColRegular(ItemIndex)
                    Node = CByte(sp.Node)

                    ' This Send_To_NodeList_Sub overload also takes the node number, converted
                    ' above.
                    Send_To_NodeList_Sub(Node, Frame, success, SendData_Result, sp, Was_Success)
                Next
            End If

            ' On plain-node success the result starts at the plain entry count; for example, three
            ' plain nodes give 3.
            If SendData_Result = 0 Then
                FinalResult = objColRegular.Count
            Else
                If Do_Update And Was_Success = False Then
                    FinalResult = objColRegular.Count
                Else
                    FinalResult = -1
                End If
            End If

            'Now loop through the Plus2 collection
            Path_Working = Nothing
            If Plus2Collection.Count > 0 Then
                For Each sp In Plus2Collection
                    ' Only entries with a non-null zd reach Plus2Collection, so zd can be
                    ' dereferenced here.
                    API = sp.zd.API(Nothing)

                    success = API.MASTER_Send_Data(CByte(sp.Node), sp.zd.ZWData.CommandClass_Instance, Frame, False, Types.OUTSIDE_COMMAND_CLASSES, Nothing, Path_Working, False,
                                     , , , False)

                    If success Then
                        ' Counting goes on only while no failure has happened; for example, 3
                        ' plain nodes and two endpoint successes give 5, but one endpoint failure
                        ' leaves -1 even if later endpoints succeed.
                        If FinalResult >= 0 Then FinalResult += 1
                        If PollChanges_GetCurrent(sp.zd.ZWData.PollChanges, sp.zd.ZWData.PollRate) > 0 Then
                            sp.zd.ZWData.PollCounter = PollChanges_GetCurrent(sp.zd.ZWData.PollChanges, sp.zd.ZWData.PollRate)
                        End If
                        ' Here the value written on success comes from SetValueSuccess.
                        UpdateValueMarkChange(sp.zd, sp.SetValueSuccess, "")
                    Else
                        FinalResult = -1

                        If gDebugLog Then LogDebugExec("Device being set to INVALID due to failure in Send_To_Collection-2: " & DeviceName(sp.zd))
                        SetDeviceInvalidValue(sp.zd.dvRef)
                    End If
                Next
            End If

            Return FinalResult
        Catch ex As Exception
            ' Exceptions are logged and reported as -1, whatever count had built up.
            LogError("Exception on Send_To_Collection(): " & ex.Message)
            Return -1
        End Try

    End Function

    'NOTE: This function is similar to Send_to_Collection but it takes an array of NODE NUMBERS as the criteria for MULTISENDS
    'In both functions, if we only have 1 node to send to, we do NOT use MULTICAST
    Friend Function Send_To_NodeList_Real(ByVal NodeList() As Byte, ByVal Frame() As Byte, Optional ByVal UpdateOnError As Boolean = False) As Integer
        ' Returns 0 or -1 for a list of raw node numbers. Secure nodes and nodes with no interface
        ' are kept out of the multicast but still get a singlecast. UpdateOnError decides whether
        ' the multicast result alone settles the outcome.
        Dim API As ZWaveAPI = Nothing
        Dim sp As New ZWExecSet
        Dim MyTrans As ZWSecureTrans = ZWSecureTrans.Undefined
        Dim Nodes As New List(Of Byte)
        Dim Nodes_Returned As New List(Of Byte)
        Dim success As Boolean
        Dim SendData_Result As Integer
        Dim Was_Success As Boolean

        ' A null or empty list returns 0 without sending.
        If NodeList Is Nothing Then Return 0
        If NodeList.Length < 1 Then Return 0

        ' Nodes_Returned collects every listed node for the singlecast pass; Nodes keeps only the
        ' nodes that can take part in the multicast.
        For n As Integer = 0 To NodeList.Count - 1
            Nodes_Returned.Add(NodeList(n))

            API = Nothing
            API = DM.GetNodeIF(NodeList(n), MyNetwork.HomeID)

            If Not API Is Nothing Then

                MyTrans = ZWSecureTrans.Undefined
                ' MyTrans is reset on each pass so that one node's result does not carry over to
                ' the next. The first two frame bytes are read here, so Frame must hold at least
                ' two bytes; this method has no Try, so a shorter frame raises an exception to the
                ' caller.
                API.MASTER_Send_Data_Set_Security(NodeList(n), Frame(1), Frame(0), MyTrans)

                ' A node whose transport is reported as Secure is left out of the multicast list
                ' and is reached only by the singlecast loop.
                If MyTrans = ZWSecureTrans.Secure Then
                Else
                    Nodes.Add(NodeList(n))
                End If
            End If
        Next

        If Nodes.Count > 1 Then
            'Make a multicast command for the one way devices in this scene
            If gDebugLog Then
                LogDebug("Sending MULTICAST frame to nodes " & ZWaveAPI.Debug_Frame(Nodes.ToArray))
            End If

            ' IIf returns an Object; with Option Strict Off it is converted to the Boolean
            ' argument.
            success = SEND_DATA_MULTI_by_Interface(Nodes.ToArray, Frame, Frame.Length, IIf(UpdateOnError, True, False))

            Dim LogZWPollErrors As Boolean = True
            If Not MyNetwork() Is Nothing Then LogZWPollErrors = MyNetwork.gLogZWPollErrors

            If success = False And LogZWPollErrors Then
                LogWarning("Failed sending Z-Wave Multicast command to one or more node(s): " & ZWaveAPI.Debug_Frame(Nodes.ToArray))
                LogDebug("Warning, failed sending Z-Wave Multicast command to one or more node(s): " & ZWaveAPI.Debug_Frame(Nodes.ToArray))
            End If

            ' Without UpdateOnError, the multicast outcome is returned at once and the singlecast
            ' loop is skipped. With it, control falls through so every node is also sent singly.
            If UpdateOnError = False Then
                If success Then
                    'Continue on
                    Return 0
                Else
                    Return -1
                End If
            End If
        Else
            If gDebugLog Then
                LogDebug("Sending SINGLECAST frame to node " & ZWaveAPI.Debug_Frame(Nodes.ToArray))
            End If
        End If

        Was_Success = False
        If Nodes_Returned.Count > 0 Then
            ' Every listed node is sent singly, including secure nodes and those without an
            ' interface; sp is the same object on every call and is changed by each one.
            For NodeIndex As Integer = 0 To Nodes_Returned.Count - 1
                Send_To_NodeList_Sub(Nodes_Returned.Item(NodeIndex), Frame, success, SendData_Result, sp, Was_Success) 'modifies sp
            Next
        End If

        ' Same scoring as in Send_To_Collection: 0 on a zero SendData_Result, or on failure when
        ' UpdateOnError is set and Was_Success is False; otherwise -1.
        If SendData_Result = 0 Then
            Return 0
        Else
            If UpdateOnError And Was_Success = False Then
                Return 0
            Else
                Return -1
            End If
        End If
    End Function

    ''' <summary>
    ''' Sets the door-lock device tied to a node and instance to Unlocked or Locked, for lock events
    ''' that arrive as notifications.
    ''' </summary>
    Public Sub Set_New_Level_Real_CC_NOTIFICATION_Set_DOOR_LOCK(ByVal Node_ID As Byte, ByVal Instance As Integer, ByVal LockValue As Double)
        Dim AssocDevice As clsZWaveDevice = Nothing
        ' An exception from the lookup is treated the same as not finding a device.
        Try
            AssocDevice = Find_Associated_Device_by_ccType(Node_ID, Types.DOOR_LOCK, Instance)
        Catch ex As Exception
            AssocDevice = Nothing
        End Try

        If Not AssocDevice Is Nothing Then
            ' CheckPairs runs on the device before its value is changed.
            CheckPairs(AssocDevice)

            ' Only 0 means unlocked; any other value, such as the 255 that the notification
            ' handler passes, is recorded as Locked. Polling is reset in both cases.
            Select Case LockValue
                Case 0 'unlocked
                    UpdateValueMarkChange(AssocDevice, LockValue, "Unlocked")
                    ResetPoll(AssocDevice)
                Case Else 'locked
                    UpdateValueMarkChange(AssocDevice, LockValue, "Locked")
                    ResetPoll(AssocDevice)
            End Select
        Else
            ' When no lock device is found, only an error is logged and no value changes.
            LogError("Node " & Node_ID.ToString & " sent a NOTIFICATION resulting in a DOOR LOCK action to Lock or Unlock a door device, " _
                     & "but the door lock device was not found.")
        End If
    End Sub

    ''' <summary>
    ''' Returns True in nearly every case, including after a logged exception; it returns False for
    ''' alarm type 240 on the 265/297 path or when Failed is set.
    ''' </summary>
    Private Function Set_New_Level_Real_CC_NOTIFICATION_V1(ByRef SLD As SetLevelData, ByRef dvChild As clsZWaveDevice, ByRef dvParent As clsZWaveDevice _
                                              , ByVal AlarmType As Byte, ByVal AlarmLevel As Byte) As Boolean
        'This is a general case for handling event notifications. It uses a "factor" which is divided into the alarm level
        'and the device value is set to AlarmType.(AlarmLevel/Factor)
        'Note: this also handles some special cases
        Dim AlarmValue As Double
        Dim Failed As Boolean = False
        Dim IsSchlage As Boolean = False
        Dim Product As String = ""
        Dim UseGeneric As Boolean = False
        Dim IsType144Lock As Boolean
        Dim IsType265Lock As Boolean
        Dim IsLockEvent As Boolean

        Try
            ' The parent's manufacturer ID is used when there is a parent, otherwise the child's;
            ' values are always written to dvChild. If both devices are Nothing, the resulting
            ' exception is caught and True is returned.
            If Not dvParent Is Nothing Then
                If dvParent.ZWRoot.Manufacturer_ID = 59 Then IsSchlage = True
            Else
                If dvChild.ZWRoot.Manufacturer_ID = 59 Then IsSchlage = True
            End If

            ' On the IsSchlage path (manufacturer 59), only the product codes CKPL, CKPD and CAPD
            ' are decoded. Any other product leaves the device unchanged, and in every case the
            ' generic handling is skipped.
            If IsSchlage Then
                Product = Schlage_Decode(dvParent, Schlage_Decode_Enum.Product)
                If Product Is Nothing Then Product = ""
                If Product.Trim.ToUpper = "CKPL" Or Product.Trim.ToUpper = "CKPD" Or Product.Trim.ToUpper = "CAPD" Then
                    ' Type 16 passes its level through, and types 144, 48, 96 and 112 yield their
                    ' own type number only with level 255. Any other level leaves AlarmValue at
                    ' its default of 0, and an unlisted type gives -1.
                    Select Case AlarmType
                        Case 16
                            AlarmValue = AlarmLevel
                        Case 144
                            If AlarmLevel = 255 Then AlarmValue = 144
                        Case 48
                            If AlarmLevel = 255 Then AlarmValue = 48
                        Case 96
                            If AlarmLevel = 255 Then AlarmValue = 96
                        Case 112
                            If AlarmLevel = 255 Then AlarmValue = 112
                        Case Else
                            AlarmValue = -1
                    End Select
                    ' A value from 1 to 19 is first written as 20 and then as itself; for example,
                    ' type 16 with level 5 writes 20 and then 5.
                    If AlarmValue > 0 And AlarmValue < 20 Then UpdateValueMarkChange(dvChild, 20, AlarmValue.ToString)
                    UpdateValueMarkChange(dvChild, AlarmValue, AlarmValue.ToString)
                    ResetPoll(dvChild)
                End If
                GoTo Done
            End If

            IsType144Lock = False
            If Not dvParent Is Nothing Then
                ' The IsType144Lock path requires manufacturer 144 together with the DOOR_LOCK
                ' class on the same root.
                If dvParent.ZWRoot.Manufacturer_ID = 144 And dvParent.ZWRoot.CheckClass(Types.DOOR_LOCK) Then IsType144Lock = True
            Else
                If dvChild.ZWRoot.Manufacturer_ID = 144 And dvChild.ZWRoot.CheckClass(Types.DOOR_LOCK) Then IsType144Lock = True
            End If

            If IsType144Lock Then
                ' AlarmValue starts as the type. VB Select Case does not fall through, so an empty
                ' Case such as 17 or 18 keeps that value; only 19, 112, 32/33 and 162 add the
                ' level to 500, 600, 700 or 800.
                AlarmValue = AlarmType
                Select Case AlarmType
                    Case 17
                    Case 18
                    Case 19
                        AlarmValue = AlarmLevel + 500
                    Case 21
                    Case 22
                    Case 23
                    Case 24
                    Case 25
                    Case 26
                    Case 27
                    Case 112
                        AlarmValue = AlarmLevel + 600
                    Case 32, 33
                        AlarmValue = AlarmLevel + 700
                    Case 161
                    Case 162
                        AlarmValue = AlarmLevel + 800
                    Case 167
                    Case 168
                    Case 169
                    Case Else
                        ' Unlisted types fall back to the generic encoding.
                        UseGeneric = True
                        GoTo DoGeneric
                End Select
                ' Values from 501 to 530 (type 19 with level 1–30) first write 1 and then the
                ' value; for example, level 3 writes 1 and then 503.
                If AlarmValue > 500 And AlarmValue < 531 Then UpdateValueMarkChange(dvChild, 1, AlarmValue.ToString)
                UpdateValueMarkChange(dvChild, AlarmValue, AlarmValue.ToString)
                ResetPoll(dvChild)

                IsLockEvent = False
                ' Lock events: 501–530, 22 and 25 unlock the associated lock device, and 18, 21,
                ' 24 and 27 lock it; for example, type 21 keeps the value 21 and sets the lock to
                ' 255.
                Select Case AlarmValue
                    Case 501 To 530, 25, 22, 27, 18, 24, 21
                        IsLockEvent = True
                End Select
                If IsLockEvent Then
                    Select Case AlarmValue
                        Case 501 To 530, 22, 25
                            ' The node ID comes from the parent when there is one, and the
                            ' instance from SLD.
                            Set_New_Level_Real_CC_NOTIFICATION_Set_DOOR_LOCK(If(dvParent Is Nothing, dvChild, dvParent).Node_ID, SLD.Instance, 0)
                        Case 18, 21, 24, 27
                            Set_New_Level_Real_CC_NOTIFICATION_Set_DOOR_LOCK(If(dvParent Is Nothing, dvChild, dvParent).Node_ID, SLD.Instance, 255)
                    End Select
                End If
                GoTo Done
            End If

            IsType265Lock = False
            If Not dvParent Is Nothing Then
                ' Manufacturers 265 and 297 share the same table, and both need the DOOR_LOCK
                ' class.
                If dvParent.ZWRoot.Manufacturer_ID = 265 And dvParent.ZWRoot.CheckClass(Types.DOOR_LOCK) Then
                    IsType265Lock = True
                ElseIf dvParent.ZWRoot.Manufacturer_ID = 297 And dvParent.ZWRoot.CheckClass(Types.DOOR_LOCK) Then
                    IsType265Lock = True
                End If
            Else
                If dvChild.ZWRoot.Manufacturer_ID = 265 And dvChild.ZWRoot.CheckClass(Types.DOOR_LOCK) Then
                    IsType265Lock = True
                ElseIf dvChild.ZWRoot.Manufacturer_ID = 297 And dvChild.ZWRoot.CheckClass(Types.DOOR_LOCK) Then
                    IsType265Lock = True
                End If
            End If

            If IsType265Lock Then
                Try
                    AlarmValue = (AlarmType << 8) + AlarmLevel
                Catch ex As Exception
                    AlarmValue = 0
                End Try
                ' Ranged types add the level to a base (19 to 1001, 112 to 2001, 33 to 3001, 113
                ' to 4001), and the other listed types map to fixed codes from 110 to 190.
                Select Case AlarmType
                    Case 240
                        ' Type 240 returns False at once, without any value update or poll reset.
                        Return False
                    Case 112
                        AlarmValue = 2001 + AlarmLevel
                    Case 113
                        AlarmValue = 4001 + AlarmLevel
                    Case 33
                        AlarmValue = 3001 + AlarmLevel
                    Case 21
                        AlarmValue = 111
                    Case 22
                        AlarmValue = 110
                    Case 24
                        AlarmValue = 121
                    Case 25
                        AlarmValue = 120
                    Case 27
                        AlarmValue = 131
                    Case 19
                        AlarmValue = 1001 + AlarmLevel
                    Case 9
                        AlarmValue = 140
                    Case 130
                        AlarmValue = 150
                    Case 169
                        AlarmValue = 180
                    Case 168
                        AlarmValue = 170
                    Case 167
                        AlarmValue = 160
                    Case 161
                        AlarmValue = 190
                    Case Else
                        UseGeneric = True
                        GoTo DoGeneric
                End Select
                ' Values from 1000 to 1999 first write 1; for example, type 19 with level 4 gives
                ' 1005, so 1 is written, then 1005, and the lock is then set to unlocked.
                If AlarmValue > 999 And AlarmValue < 2000 Then UpdateValueMarkChange(dvChild, 1, AlarmValue.ToString)
                UpdateValueMarkChange(dvChild, AlarmValue, AlarmValue.ToString)
                ResetPoll(dvChild)

                IsLockEvent = False
                Select Case AlarmValue
                    ' Only type-19 values up to 1249 count as lock events; for example, level 250
                    ' gives 1251, which is stored but does not touch the lock device.
                    Case 1000 To 1249, 111, 110, 121, 120, 131, 140
                        IsLockEvent = True
                End Select
                If IsLockEvent Then
                    Select Case AlarmValue
                        Case 1000 To 1249, 110, 120, 140
                            Set_New_Level_Real_CC_NOTIFICATION_Set_DOOR_LOCK(If(dvParent Is Nothing, dvChild, dvParent).Node_ID, SLD.Instance, 0)
                        Case 111, 121, 131
                            Set_New_Level_Real_CC_NOTIFICATION_Set_DOOR_LOCK(If(dvParent Is Nothing, dvChild, dvParent).Node_ID, SLD.Instance, 255)
                    End Select
                End If
                GoTo Done
            End If

            ' A device that matched none of the lock checks gets the generic encoding.
            UseGeneric = True

DoGeneric:
            If UseGeneric Then
                ' The generic path rereads type and level from bytes 2 and 3 of SLD.Frame and
                ' overrides the parameters; this path is also reached from the Case Else branches
                ' above.
                AlarmType = SLD.Frame(2)
                AlarmLevel = SLD.Frame(3)
                ' Manufacturer 134 with product type 2, read from the child's root, stores the raw
                ' level as an on/off value instead of the type.level encoding.
                If dvChild.ZWRoot.Manufacturer_ID = 134 And dvChild.ZWRoot.Manufacturer_Prod_Type = 2 Then
                    If AlarmLevel > 0 Then
                        AlarmValue = AlarmLevel
                        UpdateValueMarkChange(dvChild, AlarmValue, "ON")
                        ResetPoll(dvChild)
                    Else
                        UpdateValueMarkChange(dvChild, 0, "OFF")
                        ResetPoll(dvChild)
                    End If
                Else
                    ' The value packs the type into the integer part and the level into
                    ' thousandths; for example, type 7 with level 8 gives 7.008. Level 0 stores
                    ' plain 0.
                    AlarmValue = AlarmType + AlarmLevel / 1000
                    If AlarmLevel > 0 Then
                        UpdateValueMarkChange(dvChild, AlarmValue, "Notification ON for Type " & AlarmType.ToString & ", Level " & SLD.Frame(3).ToString)
                        ResetPoll(dvChild)
                    Else
                        UpdateValueMarkChange(dvChild, 0, "Notification OFF for Type " & AlarmType.ToString)
                        ResetPoll(dvChild)
                    End If
                End If
            End If

' Every handled path meets here; the invalid-value marking runs only when Failed is set.
Done:
            If Failed Then
                If Not DeviceInvalidValue(dvChild.dvRef) Then
                    If OKToLog(dvChild.dvRef) Then LogDevice(dvChild, "INVALID VALUE", "#000080", "#FF0000")
                    SetDeviceInvalidValue(dvChild.dvRef)
                End If
                If gDebugLog Then LogDebugSNL("Set_New_Level FINISHING(F) " & SLD.ccType.ToString)
                Return False
            End If

            If gDebugLog Then LogDebugSNL("Set_New_Level FINISHING(F) " & SLD.ccType.ToString)

        Catch ex As ThreadAbortException
        Catch ex As Exception
            ' A ThreadAbortException is caught above without logging; any other exception is
            ' logged, and both cases go on to return True.
            LogError("Set_New_Level (NOTIFICATION) Exception: " & ex.Message)
        End Try

        Return True
    End Function

End Class

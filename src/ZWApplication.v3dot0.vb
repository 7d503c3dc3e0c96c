' Wraps Z-Wave "get" requests for a device object. Each method validates the device, its ZWData
' and its node ID, calls a lower-level request method on this class or reads cached data, and
' reduces the reply to a Boolean, a number or text. Several methods take reply bytes already in
' hand through an optional Data array, and send a request only when those bytes are missing or too
' short. Some results are written back into device state: the logging record count is saved to the
' configuration store, and screen and some door-lock replies go to gZWave.Set_New_Level_Enqueue so
' they are handled like an incoming report. The association and neighbor checks read cached data
' on the device's ZWRoot, and the association check refreshes it from the network only when
' needed.
Partial Friend Class ZWApplication

#Region "Door Lock Logging"

    ''' <summary>
    ''' Returns the supported logging record count from the lower-level request. It returns -1 when
    ''' the device, its node ID or its ZWData is unusable, or when the request fails. An Instance of
    ''' -1 (the default) is passed through unchanged.
    ''' </summary>
    Friend Function DOOR_LOCK_LOGGING_RECORDS_SUPPORTED_GET(ByRef zd As clsZWaveDevice, ByVal eWait As ZW_ConstantsEnums.eWaitOrNot, Optional ByVal Instance As Integer = -1) As Int16

        If zd Is Nothing Then Return -1

        If ZWave_Utils.InvalidNode(zd.Node_ID) Then Return -1

        If zd.ZWData Is Nothing Then Return -1

        Dim mRC As Int16 = -1


        mRC = DOOR_LOCK_LOGGING_DOOR_LOCK_LOGGING_RECORDS_SUPPORTED_GET( _
                                                                        zd.Node_ID, _
                                                                        eWait, _
                                                                        Instance _
                                                                        )

        ' Only non-negative counts are stored, so a failed request leaves the previously stored
        ' Door_Lock_Logging_Max_Records as it was.
        If mRC > -1 Then
            zd.ZWData.Door_Lock_Logging_Max_Records = mRC
            ' Saving the device is best effort: any exception from the save is swallowed, so the
            ' caller still receives the count read from the device.
            Try
                Globals.DoDBConfigItem(Util.DBDoWhat.SaveZWDevice, zd, zd.dvRef)
            Catch ex As Exception

            End Try
        End If

        Return mRC

    End Function

#End Region

#Region "Association Class"

    ''' <summary>
    ''' Reports whether the controller's own node (API.CTRL_Node) is a member of the given
    ''' association group on the root device. It consults the cached groups on ZWRoot.Associations
    ''' first. Only if the controller is absent and Associations_Need_Updating says so does it fetch
    ''' the group again and re-check the cache. With SkipNonListeners set, a device that IsListener
    ''' reports as not listening is never queried, and only cached data is used.
    ''' </summary>
    Friend Function ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(ByRef zd As clsZWaveDevice, ByVal group As Byte, Optional ByVal Priority As Boolean = False, Optional ByVal SkipNonListeners As Boolean = False) As Boolean


        If zd Is Nothing Then Return False

        If zd.ZWData Is Nothing Then Return False

        If ZWave_Utils.InvalidNode(zd.Node_ID) Then Return False

        If zd.API Is Nothing Then Return False

        ' Both checks are needed: LocalRoot can return Nothing, and an entry that is present can
        ' still report Exists as False.
        If zd.API.LocalRoot(zd.Node_ID) Is Nothing Then Return False
        If zd.API.LocalRoot(zd.Node_ID).Exists = False Then Return False


        Dim LocalParent As clsZWaveDevice = Nothing

        ' Association data lives on the parent device, so a child endpoint is redirected to its
        ' parent before any lookup.
        If zd.PARENT Then
            LocalParent = zd
        Else
            LocalParent = zd.GetParent
        End If

        If LocalParent Is Nothing Then Return False

        ' Until the group limits are known, the whole association table is fetched with the given
        ' Priority. A non-listening device with SkipNonListeners set returns False here instead of
        ' being sent that request.
        If LocalParent.ZWRoot.Got_Assoc_Group_Limits = False Then

            If SkipNonListeners = True And LocalParent.API.gZWave.IsListener(LocalParent) = False Then
                Return False
            End If

            If ASSOCIATION_ASSOCIATION_GET_All_Associations(LocalParent, Priority) = False Then Return False

        End If

        Dim HomesSeerControllerNodeID As Byte = LocalParent.API.CTRL_Node

        If ZWave_Utils.InvalidNode(HomesSeerControllerNodeID) Then Return False

        If LocalParent.ZWRoot.Associations Is Nothing Then Return False

        ' AssGroup_GetAssociations reads only the cached group. A missing or empty cached group
        ' returns False at this point, before the refresh branch below is reached.
        Dim AssNodes() As Class_NoObfuscation.AssNodeEnd = LocalParent.ZWRoot.Associations.AssGroup_GetAssociations(group)
        If AssNodes Is Nothing Then Return False
        If AssNodes.Length < 1 Then Return False

        ' ControllerEntry carries only the node number. Contains depends on how AssNodeEnd
        ' compares, so the loop that follows also matches on Node alone.
        Dim ControllerEntry As New Class_NoObfuscation.AssNodeEnd
        ControllerEntry.Node = HomesSeerControllerNodeID

        If AssNodes.Contains(ControllerEntry) = True Then Return True

        For Each ass As Class_NoObfuscation.AssNodeEnd In AssNodes
            If ass.Node = HomesSeerControllerNodeID Then
                Return True
            End If
        Next

        ' Refresh path. For a non-listening device with SkipNonListeners set, the raw
        ' Associations(group).Associations list is searched instead of sending a request. Any
        ' exception there, such as a group index that is not present, yields False.
        If Associations_Need_Updating(LocalParent, group) Then
            If SkipNonListeners = True And LocalParent.API.gZWave.IsListener(LocalParent) = False Then
                Try
                    If LocalParent.ZWRoot.Associations(group).Associations.Contains(ControllerEntry) = True Then Return True
                    For Each ain As Class_NoObfuscation.AssNodeEnd In LocalParent.ZWRoot.Associations(group).Associations
                        If ain.Node = HomesSeerControllerNodeID Then
                            Return True
                        End If
                    Next
                    Return False
                Catch ex As Exception
                    Return False
                End Try
            End If

            ' The request form depends on whether the parent supports Multi_Channel_Association.
            ' Any failure reported in AssocResult.Success ends the check with False.
            Dim AssocResult As ZW_ConstantsEnums.Get_Associations_Return = ASSOCIATION_ASSOCIATIONS_GET(LocalParent, group, Util.IIf(LocalParent.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.Multi_Channel_Association), True, False))
            If AssocResult.Success = False Then Return False

        Else
            ' When no update is needed, this branch only confirms that the cached group converts
            ' to a non-empty array. The membership test below is shared with the refresh path.
            Dim AssocResult As New ZW_ConstantsEnums.Get_Associations_Return
            ' This AssocResult is used only to reject an empty cached group. The real check happens below.
            AssocResult.NodeList = LocalParent.ZWRoot.Associations(group).Associations.ToArray
            If AssocResult.NodeList Is Nothing Then Return False
            If AssocResult.NodeList.Length < 1 Then Return False
        End If


        ' The table is checked again after the request, so a table that is absent at this point
        ' yields False rather than an exception.
        If LocalParent.ZWRoot.Associations Is Nothing Then Return False

        ' The group is read again from LocalParent.ZWRoot.Associations after the request, instead
        ' of from the reply in AssocResult.
        AssNodes = LocalParent.ZWRoot.Associations.AssGroup_GetAssociations(group)

        If AssNodes Is Nothing Then Return False
        If AssNodes.Length < 1 Then Return False

        If AssNodes.Contains(ControllerEntry) = True Then Return True

        For Each ass As Class_NoObfuscation.AssNodeEnd In AssNodes
            If ass.Node = HomesSeerControllerNodeID Then
                Return True
            End If
        Next

        ' Reached when neither the refreshed list nor the cached one holds the controller. For
        ' example, a group holding nodes 5 and 7 with CTRL_Node 1 gives False.
        Return False

    End Function

#End Region


    ''' <summary>
    ''' Queues the call and waits for it to be completed.
    ''' </summary>
    Friend Function INDICATOR_INDICATOR_GET_queued(ByVal nodeid As Byte, ByVal eWait As ZW_ConstantsEnums.eWaitOrNot, ByVal DoNotQueueCommand As Boolean) As Integer


        Util.LogDebug("Get_Indicator_Real, nodeid: " & nodeid.ToString & ", DoNotQ=" & DoNotQueueCommand.ToString, Nothing, "")

        Dim e As zwque_entry

        ' With DoNotQueueCommand set, the request is sent directly with instance -1 and its result
        ' is returned as is, bypassing the queue and the retries.
        If DoNotQueueCommand Then Return Me.INDICATOR_INDICATOR_GET(nodeid, eWait, -1)

        e = New zwque_entry

        ' c counts attempts. The While loop allows three, and each one re-enqueues the same entry
        ' object.
        Dim c As Integer = 1

        Try

            While c <= 3

                ' The fields are reset on every pass because the entry instance is reused.
                ' completed must be False again before re-enqueuing, or the wait loop would end at
                ' once on a retry.
                e.completed = False
                e.command_type = ZW_ConstantsEnums.command_type_values.GET_INDICATOR
                e.NodeID = nodeid
                ' eWait is reduced to a Boolean: only eWaitOrNot.Wait gives True.
                e.wait = Util.IIf(ZW_ConstantsEnums.eWaitOrNot.Wait = eWait, True, False)
                e.zd = Nothing

                e.Func_ID = 135
                ' After enqueuing, this method only reads completed and returned_level back from
                ' the entry, so the result arrives through that shared object.
                mvarAPI.zwCmdQ.Enqueue(e)

                ' Setting the ARE wait handle signals the queue side that an entry is pending.
                mvarAPI.ARE.Set()

                Dim sw As New Stopwatch
                sw.Start()

                ' Polls every 50 ms for up to 120000 ms per attempt. If the entry never completes,
                ' the loop times out and returned_level is examined anyway.
                Do

                    If e.completed Then
                        Exit Do
                    Else
                        DoWait(50)
                    End If

                Loop While sw.ElapsedMilliseconds < 120000

                ' A non-negative returned_level is the indicator value, and a negative one counts
                ' as a failed attempt. Three failures mean a worst case of about six minutes
                ' before -1 is returned.
                If e.returned_level >= 0 Then

                    Return CInt(e.returned_level)

                Else

                    c += 1

                End If

            End While

        Catch ex1 As Threading.ThreadAbortException

        Catch ex As Exception

            LogError("Z-Wave Get_Indicator_Real failed, " & ex.Message, Nothing, "")

        End Try


        ' -1 covers three failed attempts, a thread abort (not logged) and any other exception
        ' (logged).
        Return -1

    End Function

    ''' <summary>
    ''' Returns True only when the manufacturer specific reply starts with byte 114. The request is
    ''' always sent with Priority False.
    ''' </summary>
    Friend Function MANUFACTURER_SPECIFIC_MANUFACTURER_SPECIFIC_GET_Boolean(ByVal node_id As Integer) As Boolean


        Dim mRetBytes() As Byte = MANUFACTURER_SPECIFIC_MANUFACTURER_SPECIFIC_GET(node_id, False)

        If mRetBytes Is Nothing OrElse mRetBytes.Length < 1 Then Return False

        ' A 5-byte reply is tested for the text "ERROR", decoded with Encoding.Default and
        ' compared without case through ToUpper. DOOR_LOCK_DOOR_LOCK_OPERATION_GET_Branch builds
        ' the same marker as its own failure reply.
        If mRetBytes.Length = 5 Then
            If System.Text.Encoding.Default.GetString(mRetBytes).ToUpper = "ERROR" Then Return False
        End If

        If mRetBytes(0) = 114 Then

            Return True

        Else

            ' Any other reply is logged as a frame dump before False is returned.
            LogDebug("Return from Get_Manufacturer_ID for node " & node_id.ToString & " is " & ZWaveAPI.Debug_Frame(mRetBytes), Nothing, "")

            Return False

        End If

    End Function


    ''' <summary>
    ''' Formats the result of Get_Neighbor_List_Array as text. With BareList set, only the node
    ''' numbers are returned, separated by commas. Otherwise a count is added: nodes 2, 5 and 9 give
    ''' "3 Neighbors: 2, 5, 9", and a single node 4 gives "One Neighbor: 4".
    ''' </summary>
    Friend Function Get_Neighbor_List(ByRef zd As clsZWaveDevice, Optional ByVal BareList As Boolean = False) As String


        If zd Is Nothing Then Return "Invalid Z-Wave Device"

        ' Missing or empty Neighbor_Info yields a message even when BareList is set, unlike the
        ' zero-neighbor case, which gives "".
        If zd.ZWRoot.Neighbor_Info Is Nothing Then Return "No Neighbor Information Available"
        If zd.ZWRoot.Neighbor_Info.Length < 1 Then Return "No Neighbor Information"

        Dim mRC As String = ""

        Dim NeighborCount As Integer = 0
        Dim Neighbors() As Byte = Nothing

        Try

            Neighbors = Get_Neighbor_List_Array(zd)

            If Neighbors Is Nothing Then
                NeighborCount = 0
            Else
                ' Get_Neighbor_List_Array returns an array on every path, so an empty bitmask
                ' arrives here as a count of 0.
                NeighborCount = Neighbors.Count
            End If

            Select Case NeighborCount
                Case 0
                    If BareList Then
                        Return ""
                    Else
                        Return "No Neighbors"
                    End If

                Case 1
                    mRC = Neighbors(0).ToString
                    If BareList Then
                        Return mRC
                    Else
                        Return "One Neighbor: " & mRC
                    End If

                Case Else
                    mRC = ""
                    For Each Nei As Byte In Neighbors
                        ' The first number starts the string, and each later one is appended after
                        ' ", ".
                        If mRC.Trim = "" Then
                            mRC = Nei.ToString
                        Else
                            mRC &= ", " & Nei.ToString
                        End If
                    Next
                    If BareList Then
                        Return mRC
                    Else
                        Return NeighborCount.ToString & " Neighbors: " & mRC
                    End If

            End Select

        Catch e As System.Exception
            ' Exceptions come back as text starting with "Error: " rather than being raised.
            Return "Error: " & e.Message
        End Try


    End Function


    ''' <summary>
    ''' Decodes the Neighbor_Info bitmask into node IDs. Byte n, bit b (0 is least significant)
    ''' stands for node n*8 + b + 1, so 29 bytes cover nodes 1 to 232. For example, bit 2 of byte 3
    ''' gives node 27. The device's own node is skipped, and the results come out in ascending
    ''' order.
    ''' </summary>
    Friend Function Get_Neighbor_List_Array(ByRef zd As clsZWaveDevice) As Byte()

        ' Every path returns marr, so missing data or an error gives an empty array, never
        ' Nothing.
        Dim marr As New List(Of Byte)

        If zd Is Nothing Then Return marr.ToArray

        If zd.ZWRoot.Neighbor_Info Is Nothing Then Return marr.ToArray
        If zd.ZWRoot.Neighbor_Info.Length < 1 Then Return marr.ToArray

        Dim i As Byte

        Try

            ' Reads bytes 0 through 28. If Neighbor_Info is shorter, the index error is caught
            ' below and the nodes collected so far are returned.
            For mLoopByte As Integer = 0 To 28

                For mLoopBit As Integer = 0 To 7

                    ' The largest value is 28*8 + 8 = 232, so the conversion to Byte stays in
                    ' range.
                    i = CType(((mLoopByte * 8) + (mLoopBit + 1)), Byte)

                    If i = zd.Node_ID Then Continue For

                    ' Each case tests the single mask 1 shifted left by mLoopBit. A non-zero And
                    ' result counts as True.
                    Select Case mLoopBit
                        Case 0
                            If zd.ZWRoot.Neighbor_Info(mLoopByte) And &H1 Then
                                marr.Add(i)
                            End If
                        Case 1
                            If zd.ZWRoot.Neighbor_Info(mLoopByte) And &H2 Then
                                marr.Add(i)
                            End If
                        Case 2
                            If zd.ZWRoot.Neighbor_Info(mLoopByte) And &H4 Then
                                marr.Add(i)
                            End If
                        Case 3
                            If zd.ZWRoot.Neighbor_Info(mLoopByte) And &H8 Then
                                marr.Add(i)
                            End If
                        Case 4
                            If zd.ZWRoot.Neighbor_Info(mLoopByte) And &H10 Then
                                marr.Add(i)
                            End If
                        Case 5
                            If zd.ZWRoot.Neighbor_Info(mLoopByte) And &H20 Then
                                marr.Add(i)
                            End If
                        Case 6
                            If zd.ZWRoot.Neighbor_Info(mLoopByte) And &H40 Then
                                marr.Add(i)
                            End If
                        Case 7
                            If zd.ZWRoot.Neighbor_Info(mLoopByte) And &H80 Then
                                marr.Add(i)
                            End If

                    End Select

                Next

            Next

            Return marr.ToArray

        Catch ex As System.Exception
            Return marr.ToArray
        End Try

    End Function


    ''' <summary>
    ''' Returns TRUE if the device responds, false if not.
    ''' <para>This function is similiar to "SetLocalAlarmType_v1", except that NO device settings are changed, in the DB / plugin; this simply gets the information.</para>
    ''' </summary>
    ''' <param name="zd">Z-Wave Device</param>
    ''' <param name="AlarmType">The type of alarm notification enum to get.</param>
    Friend Function NOTIFICATION_NOTIFICATION_GET_V1_Boolean(ByRef zd As clsZWaveDevice, ByVal AlarmType As Integer, ByVal Priority As Boolean) As Boolean


        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False

        If ZWave_Utils.InvalidNode(zd.Node_ID) Then
            LogDebug("GetSet_Alarm_V1 called for " & DeviceName(zd.dvRef) & " but the Node ID could not be found.", Nothing, "")
            Return False
        End If

        Dim mRetBytes() As Byte = Nothing

        Try
            ' Any exception from building the frame or sending the request is treated as no reply.
            mRetBytes = NOTIFICATION_NOTIFICATION_GET_V1(zd.Node_ID, NOTIFICATION_NOTIFICATION_GET_V1_Frame(AlarmType), zd.ZWData.CommandClass_Instance, Priority)
        Catch
            mRetBytes = Nothing
        End Try

        If mRetBytes IsNot Nothing Then

            ' Only the length is checked: four bytes or more count as a response, whatever they
            ' contain.
            If mRetBytes.Length < 4 Then

                LogDebug("GetSet_Alarm_V1 called for " & DeviceName(zd.dvRef) & ", the request was made but the return was incomplete.", Nothing, "")

                Return False

            Else
                'just returns true, but does not check the result

                Return True

            End If
        Else
            LogDebug("GetSet_Alarm_V1 called for " & DeviceName(zd.dvRef) & ", the request was made but the return was NOTHING.", Nothing, "")

            Return False

        End If

    End Function

    ''' <summary>
    ''' Returns TRUE if the device responds, false if not.
    ''' <para>This function is similar to "SetLocalAlarmType_v2", except that NO device settings are changed, in the DB / plugin; this simply gets the information.</para>
    ''' </summary>
    ''' <param name="zd">Z-Wave Device</param>
    ''' <param name="AlarmType">The Alarm Type - Z-Wave Code for Notification (Standard CC Version 3)</param>
    ''' <param name="ZWAlarmType">The Notificaiton Type according to ZW_ConstantsEnums.ZW_NOTIFICATION_TYPES</param>
    Friend Function NOTIFICATION_NOTIFICATION_GET_V2_Boolean(ByRef zd As clsZWaveDevice, ByVal AlarmType As Byte, ByVal ZWAlarmType As Byte, ByVal Priority As Boolean) As Boolean


        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False

        If ZWave_Utils.InvalidNode(zd.Node_ID) Then
            LogDebug("GetSet_Alarm_V2 called for " & DeviceName(zd.dvRef) & " but the Node ID could not be found.", Nothing, "")
            Return False
        End If

        Dim mRetBytes() As Byte = Nothing

        ' Unlike the V1 variant, this request is not wrapped in Try, so exceptions from it reach
        ' the caller.
        mRetBytes = NOTIFICATION_NOTIFICATION_GET_V2(zd.Node_ID, NOTIFICATION_NOTIFICATION_GET_V2_Frame(AlarmType, ZWAlarmType), zd.ZWData.CommandClass_Instance, Priority)

        If mRetBytes IsNot Nothing Then

            ' At least nine bytes are needed, and their contents are not inspected.
            If mRetBytes.Length < 9 Then

                LogDebug("GetSet_Alarm_V2 called for " & DeviceName(zd.dvRef) & ", the request was made but the return was incomplete.", Nothing, "")

                Return False

            Else
                'just returns true, but does not check the result
                Return True
            End If

        Else
            LogDebug("GetSet_Alarm_V2 called for " & DeviceName(zd.dvRef) & ", the request was made but the return was NOTHING.", Nothing, "")

            Return False

        End If

    End Function

    ''' <summary>
    ''' Reads a lock's operation state and returns byte 2 of the report, or a negative code. It
    ''' returns -1 for a missing device, an invalid node, DoNotWait, or a failed read on a Version1
    ''' lock. It returns -3 when any other lock gives no reply or one shorter than 7 bytes. With
    ''' DoNotWait, the request is still sent, but -1 is returned without waiting for data.
    ''' </summary>
    Friend Function DOOR_LOCK_DOOR_LOCK_OPERATION_GET_Branch(ByRef zd As clsZWaveDevice, ByVal eWait As ZW_ConstantsEnums.eWaitOrNot, ByVal Priority As Boolean) As Integer


        If zd Is Nothing Then Return -1

        Dim schlage As ZW_ConstantsEnums.Schlage_Lock_Enum = ZW_ConstantsEnums.Schlage_Lock_Enum.Unknown
        Dim mNode As Integer = zd.Node_ID

        ' The lock variant is looked up only when Manufacturer_ID is 59. Every other device stays
        ' Unknown and takes the Door Lock request path.
        If zd.ZWRoot.Manufacturer_ID = 59 Then
            schlage = mvarAPI.gZWave.Schlage_Lock(zd)
        End If

        Dim mRetBytes() As Byte = Nothing

        If ZWave_Utils.InvalidNode(zd.Node_ID) Then
            LogDebug("GetSet_Door_Lock called for " & DeviceName(zd.dvRef) & " but the Node ID could not be found.", Nothing, "")
            Return -1
        End If

        Dim GetSecondaryIfFail As Boolean = False

        ' Version1 locks are read through a secure Basic get instead. Level 0 maps to
        ' Door_Unsecured and any other level to Door_Secured.
        If schlage = ZW_ConstantsEnums.Schlage_Lock_Enum.Version1 Then

            Dim BasicLevel As Integer = BASIC_BASIC_GET(mNode, eWait, ZW_ConstantsEnums.ZWSecureTrans.Secure)

            If eWait = ZW_ConstantsEnums.eWaitOrNot.DoNotWait Then Return -1

            If BasicLevel < 0 Then
                LogDebug("GetSet_Door_Lock failed with BASIC_GET... Nothing left to do but give up.", Nothing, "")
                ' The "ERROR" bytes are five long, so they fail the 7-byte check below and, on
                ' this Version1 path, lead to -1.
                mRetBytes = System.Text.Encoding.Default.GetBytes("ERROR")
            Else
                Dim OKToSet_Level As ZW_ConstantsEnums.DOOR_LOCK_OPERATION_SET_DOOR_LOCK_MODE
                If BasicLevel = 0 Then
                    OKToSet_Level = ZW_ConstantsEnums.DOOR_LOCK_OPERATION_SET_DOOR_LOCK_MODE.Door_Unsecured
                Else
                    OKToSet_Level = ZW_ConstantsEnums.DOOR_LOCK_OPERATION_SET_DOOR_LOCK_MODE.Door_Secured
                End If
                ' A Door Lock operation report frame is built from the mapped mode, so the rest of
                ' the method handles it like a received reply.
                mRetBytes = Zensys.ZWave.FrameGenerator.Zw_DoorLockOperationReportFrame(OKToSet_Level, 17, 2, 0, 0)
            End If
        Else
            mRetBytes = DOOR_LOCK_DOOR_LOCK_OPERATION_GET(mNode, eWait, zd.ZWData.CommandClass_Instance, Priority)
            If eWait = ZW_ConstantsEnums.eWaitOrNot.DoNotWait Then Return -1
        End If

        If mRetBytes IsNot Nothing Then

            If mRetBytes.Length < 7 Then

                If Globals.gDebugLog Then
                    LogDebug("GetSet_Door_Lock called for " & DeviceName(zd.dvRef) & ", the request was made but the return was too short.", Nothing, "")
                End If

                If schlage = ZW_ConstantsEnums.Schlage_Lock_Enum.Version1 Then

                    If Globals.gDebugLog Then
                        LogDebug("GetSet_Door_Lock failed, but this is a Schlage and so now attempting BASIC_GET", Nothing, "")
                    End If
                    Return -1

                Else
                    GetSecondaryIfFail = True
                End If

            End If

        Else
            LogDebug("GetSet_Door_Lock called for " & DeviceName(zd.dvRef) & ", the request was made but the return was NOTHING.", Nothing, "")
            GetSecondaryIfFail = True
        End If

        ' -3 separates a missing or short reply from a non-Version1 lock from the -1 failures
        ' above.
        If GetSecondaryIfFail Then
            Return -3
        End If


        If schlage = ZW_ConstantsEnums.Schlage_Lock_Enum.Version1 Then
            ' Only for Version1 locks is the built report queued through Set_New_Level_Enqueue, so
            ' the device value is updated as for a Door Lock report. Replies from other locks are
            ' not queued here.
            mvarAPI.gZWave.Set_New_Level_Enqueue(zd, Zensys.ZWave.CommandClasses.Types.Door_Lock, mRetBytes, zd.ZWData.CommandClass_Instance)
        End If

        ' Returns byte 2 of the reply as an Integer, whether the reply was received or built
        ' above.
        Return mRetBytes(2)

    End Function

    ''' <summary>
    ''' Returns True when a Lock reply of at least 3 bytes is available. Data supplied with 3 or
    ''' more bytes is accepted without sending a request.
    ''' </summary>
    Friend Function LOCK_LOCK_GET_Boolean(ByRef zd As clsZWaveDevice, ByVal eWait As ZW_ConstantsEnums.eWaitOrNot, ByVal Priority As Boolean, Optional ByVal Data() As Byte = Nothing) As Boolean


        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False

        Dim NeedRequest As Boolean = False

        If Data IsNot Nothing Then
            If Data.Length < 3 Then NeedRequest = True
        Else
            NeedRequest = True
        End If

        Dim mNode As Integer = zd.Node_ID

        ' The node ID is validated only when a request is needed, so supplied Data bypasses that
        ' check.
        If NeedRequest = True And ZWave_Utils.InvalidNode(mNode) Then
            LogDebug("GetSet_Lock called for " & DeviceName(zd.dvRef) & " but the Node ID could not be found.", Nothing, "")
            Return False
        End If


        If NeedRequest Then
            Data = Me.LOCK_LOCK_GET(mNode, eWait, zd.ZWData.CommandClass_Instance, Priority)
        End If

        If Data IsNot Nothing Then

            If Data.Length < 3 Then

                LogDebug("GetSet_Lock called for " & DeviceName(zd.dvRef) & ", the request was made but the return was incomplete.", Nothing, "")
                Return False

            Else
                'may returns true, but does not check the result
                Return True
            End If
        Else
            LogDebug("GetSet_Lock called for " & DeviceName(zd.dvRef) & ", the request was made but the return was NOTHING.", Nothing, "")

            Return False

        End If

    End Function

    ''' <summary>
    ''' Requests manufacturer specific data with the given Priority, and saves it through
    ''' SaveManufacID only when the reply's first byte is 114. A missing or empty reply logs a
    ''' warning, and any other reply is ignored without a log entry.
    ''' </summary>
    Friend Sub MANUFACTURER_SPECIFIC_MANUFACTURER_SPECIFIC_GET_Sub(ByRef zd As clsZWaveDevice, ByVal Priority As Boolean)

        If zd Is Nothing Then Exit Sub
        If ZWave_Utils.InvalidNode(zd.Node_ID) Then Exit Sub

        Dim mRetBytes() As Byte = Me.MANUFACTURER_SPECIFIC_MANUFACTURER_SPECIFIC_GET(zd.Node_ID, Priority)

        If mRetBytes Is Nothing Then
            LogWarning("Failed to get manufacturer information from " & DeviceName(zd.dvRef) & " (Node " & zd.Node_ID.ToString & ")", Nothing, "")
            Exit Sub
        End If

        If mRetBytes.Length < 1 Then
            LogWarning("Failed to get manufacturer information from " & DeviceName(zd.dvRef) & " (Node " & zd.Node_ID.ToString & ")", Nothing, "")
            Exit Sub
        End If

        If mRetBytes(0) = 114 Then

            SaveManufacID(zd, mRetBytes)

        End If

    End Sub

#Region "Meter"

    ''' <summary>
    ''' Requests a Meter Reading for the specified Z-Wave device.
    ''' </summary>
    ''' <param name="zd">Z-Wave Device</param>
    ''' <returns>True if success, False otherwise.</returns>
    Friend Function METER_METER_GET_Boolean(ByRef zd As clsZWaveDevice, ByVal eWait As ZW_ConstantsEnums.eWaitOrNot, ByVal Priority As Boolean) As Boolean


        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False

        If ZWave_Utils.InvalidNode(zd.Node_ID) Then
            LogDebug("GetSet_Meter called for " & DeviceName(zd.dvRef) & " but the Node ID could not be found.", Nothing, "")
            Return False
        End If

        Dim mRetBytes() As Byte = Nothing

        ' The frame is built from the device's ccs_Scale with the other two arguments set to 0.
        ' Success needs five bytes or more, and the reading itself is not inspected.
        mRetBytes = Me.METER_METER_GET(zd.Node_ID, eWait, METER_METER_GET_Frame(zd.ZWData.ccs_Scale, 0, 0), zd.ZWData.CommandClass_Instance, Priority)

        If mRetBytes IsNot Nothing Then

            If mRetBytes.Length < 5 Then

                LogDebug("GetSet_Meter called for " & DeviceName(zd.dvRef) & ", the request was made but the return was Nothing.", Nothing, "")
                Return False

            Else

                Return True

            End If

        Else
            LogDebug("GetSet_Meter called for " & DeviceName(zd.dvRef) & ", the request was made but the return was incomplete.", Nothing, "")

            Return False

        End If

    End Function

#End Region

#Region "Screen, MD"

    ''' <summary>
    ''' The GetSet_ScreenMD code is not thread, or call safe.
    ''' <para>If this future is to be called via HSPI, it should be encapsulated with HS.SetDevice_Que(
    ''' GetSet_ScreenMD_Que(request, proc) 
    ''' So as to pevent inadvertant state changes between processes.</para>
    ''' </summary>
    Friend Sub SCREEN_MD_SCREEN_MD_GET_Sub(ByRef zd As clsZWaveDevice, ByVal eWait As ZW_ConstantsEnums.eWaitOrNot, Optional ByVal no_queue As Boolean = True, Optional ByVal Data() As Byte = Nothing)
        If zd Is Nothing Then Exit Sub

        Dim boo As Boolean = False

        ' boo first means that a request is needed: supplied Data must hold at least 7 bytes to be
        ' used as is.
        If Data IsNot Nothing Then
            If Data.Length < 7 Then boo = True
        Else
            boo = True
        End If

        Dim mNode As Integer = zd.Node_ID

        If boo = True And ZWave_Utils.InvalidNode(mNode) Then

            LogDebug("GetSet_ScreenMD called for " & DeviceName(zd.dvRef) & " but the Node ID could not be found.", Nothing, "")

            Exit Sub

        End If

        If boo Then
            ' The request goes out with eWait and the device's command class instance.
            Data = Me.SCREEN_MD_SCREEN_MD_GET(mNode, eWait, zd.ZWData.CommandClass_Instance)
        End If

        ' boo is then reused to mean that no usable data is available.
        boo = False

        If Data IsNot Nothing Then
            If Data.Length < 7 Then
                LogDebug("GetSet_ScreenMD called for " & DeviceName(zd.dvRef) & ", the request was made but the return was Nothing.", Nothing, "")
                boo = True
            End If
        Else
            LogDebug("GetSet_ScreenMD called for " & DeviceName(zd.dvRef) & ", the request was made but the return was incomplete.", Nothing, "")
            boo = True
        End If

        If boo Then Exit Sub

        ' Usable data, whether fetched or supplied, is handed to Set_New_Level_Enqueue as a
        ' Screen_MD value for the device's instance.
        mvarAPI.gZWave.Set_New_Level_Enqueue(zd, Zensys.ZWave.CommandClasses.Types.Screen_MD, Data, zd.ZWData.CommandClass_Instance)

    End Sub

#End Region

#Region "Sensor_Alarm"

    ''' <summary>
    ''' Returns TRUE if the device responds, or when pulling events, returns True if the data stream has returns from the device; otherwise returns false
    ''' <para>This function is similiar to "SetLocalAlarmType_v1", except that NO device settings are changed, in the DB / plugin; this simply gets the information.</para>
    ''' </summary>
    ''' <param name="zd">Z-Wave Device</param>
    Friend Function SENSOR_ALARM_SENSOR_ALARM_GET_Boolean(ByRef zd As clsZWaveDevice, ByVal Sensor As ZW_ConstantsEnums.ZW_SENSOR_ALARM_TYPES, ByVal Priority As Boolean, Optional ByVal Data() As Byte = Nothing) As Boolean


        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False

        ' Sensor must be a defined ZW_SENSOR_ALARM_TYPES value. This is checked before any
        ' supplied Data is looked at, so an undefined value returns False even with a complete
        ' reply.
        If Not System.Enum.IsDefined(GetType(ZW_ConstantsEnums.ZW_SENSOR_ALARM_TYPES), Sensor) Then Return False

        Dim NeedRequest As Boolean = False

        ' Supplied Data of 7 or more bytes skips both the request and the node check.
        If Data IsNot Nothing Then
            If Data.Length < 7 Then NeedRequest = True
        Else
            NeedRequest = True
        End If

        Dim mNode As Integer = zd.Node_ID

        If NeedRequest = True And ZWave_Utils.InvalidNode(mNode) Then
            LogDebug("GetSet_SensorAlarm called for " & DeviceName(zd.dvRef) & " but the Node ID could not be found.", Nothing, "")
            Return False
        End If


        If NeedRequest Then
            Data = Me.SENSOR_ALARM_SENSOR_ALARM_GET(mNode, Sensor, zd.ZWData.CommandClass_Instance, Priority)
        End If

        ' Success depends only on length: seven bytes or more count as a response.
        If Data IsNot Nothing Then

            If Data.Length < 7 Then

                LogDebug("GetSet_SensorAlarm called for " & DeviceName(zd.dvRef) & ", the request was made but the return was Nothing.", Nothing, "")

                Return False

            Else
                Return True
            End If

        Else
            LogDebug("GetSet_SensorAlarm called for " & DeviceName(zd.dvRef) & ", the request was made but the return was incomplete.", Nothing, "")

            Return False

        End If

    End Function


#End Region

#Region "Sensor_Binary"

    ''' <summary>
    ''' Returns TRUE if the device responds, or when pulling events, returns True if the data stream has returns from the device; otherwise returns false
    ''' </summary>
    ''' <param name="zd">Z-Wave Device</param>
    Friend Function SENSOR_BINARY_SENSOR_BINARY_GET_Boolean(ByRef zd As clsZWaveDevice, ByVal eWait As ZW_ConstantsEnums.eWaitOrNot, ByVal Priority As Boolean, Optional ByVal Data() As Byte = Nothing) As Boolean


        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False


        Dim NeedRequest As Boolean = False

        ' The threshold here is 3 bytes: shorter or missing Data triggers a request.
        If Data IsNot Nothing Then
            If Data.Length < 3 Then NeedRequest = True
        Else
            NeedRequest = True
        End If

        Dim mNode As Integer = zd.Node_ID

        If NeedRequest = True And ZWave_Utils.InvalidNode(mNode) Then
            LogDebug("GetSet_SensorBinary called for " & DeviceName(zd.dvRef) & " but the Node ID could not be found.", Nothing, "")
            Return False
        End If


        If NeedRequest Then

            ' A command class version above 1 uses the V2 request with the stored ccs_Type, while
            ' version 1 or lower uses the plain request.
            If zd.ZWData.CommandClass_Version > 1 Then
                Data = Me.SENSOR_BINARY_SENSOR_BINARY_GET_V2(mNode, zd.ZWData.ccs_Type, eWait, zd.ZWData.CommandClass_Instance, Priority)
            Else
                Data = Me.SENSOR_BINARY_SENSOR_BINARY_GET(mNode, eWait, zd.ZWData.CommandClass_Instance, Priority)
            End If

        End If

        ' As with the other sensors, only the reply length is tested: three bytes or more return
        ' True.
        If Data IsNot Nothing Then

            If Data.Length < 3 Then

                LogDebug("GetSet_SensorBinary called for " & DeviceName(zd.dvRef) & ", the request was made but the return was Nothing.", Nothing, "")
                Return False
            Else

                Return True
            End If

        Else
            LogDebug("GetSet_SensorBinary called for " & DeviceName(zd.dvRef) & ", the request was made but the return was incomplete.", Nothing, "")
            Return False
        End If

    End Function


#End Region

End Class

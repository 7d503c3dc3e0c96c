' Tracks requests sent to the controller and the replies that come back for them. Each
' Response_Frame_Object records one request: its function ID and send ID, the outgoing and
' incoming bytes, started/complete/abort flags, and a nested FuncStatusReturn that receives the
' status and return bytes and exposes them as typed views named per function. Response_Manager
' keeps these objects in a concurrent dictionary keyed by function ID and send ID, lets callers
' look up, replace or reset them, and finds the open request still awaiting a return value for a
' given function. A one-second timer that restarts itself ages the entries, aborting ones never
' started and removing finished or aborted ones once their timeout has passed.
Imports Zensys.ZWave
Imports System.Collections.Concurrent ' the new, thread-safe collection class.

''' <summary>
''' Class to hold data about responses from the controller
''' </summary>
<Serializable()> Class Response_Frame_Object

    ''' <summary>
    ''' Starts at 0xFF until a real function ID is assigned, matching the default held by
    ''' FuncStatusReturn.FuncID.
    ''' </summary>
    Private mvarFuncID As Enums.FUNC = CType(&HFF, Enums.FUNC)
    ''' <summary>
    ''' Setting the function ID also copies it into StatusReturn, creating one if it is missing, so
    ''' the debug messages written by Status and Retrn name the right function.
    ''' </summary>
    Public Property FuncID As Enums.FUNC
        Get
            Return mvarFuncID
        End Get
        Set(value As Enums.FUNC)
            If StatusReturn Is Nothing Then StatusReturn = New FuncStatusReturn
            StatusReturn.FuncID = value
            mvarFuncID = value
        End Set
    End Property
    Public Outgoing As Byte()
    Public OutgoingLen As Integer
    ''' <summary>
    ''' Raw status payload. The ADD_NODE_* properties below read fixed positions from it: byte 0 for
    ''' the basic type, byte 1 for the generic type, byte 2 for the specific type and the rest for
    ''' command classes.
    ''' </summary>
    Public Property StatusBytes As Byte()
        Get
            Return mvarStatusBytes
        End Get
        Set(value As Byte())
            mvarStatusBytes = value
        End Set
    End Property
    ''' <summary>
    ''' Each of these single-byte readers returns 0 rather than throwing when the array is missing
    ''' or too short to reach its position.
    ''' </summary>
    Public ReadOnly Property ADD_NODE_BasicType As BasicDevices.Types
        Get
            If mvarStatusBytes IsNot Nothing AndAlso mvarStatusBytes.Length > 0 Then
                Return mvarStatusBytes(0)
            Else
                Return 0
            End If
        End Get
    End Property
    Public ReadOnly Property ADD_NODE_GenericType As GenericDevices.Types
        Get
            If mvarStatusBytes IsNot Nothing AndAlso mvarStatusBytes.Length > 1 Then
                Return mvarStatusBytes(1)
            Else
                Return 0
            End If
        End Get
    End Property
    Public ReadOnly Property ADD_NODE_SpecificType As GenericDevices.SpecificDeviceTypes
        Get
            If mvarStatusBytes IsNot Nothing AndAlso mvarStatusBytes.Length > 2 Then
                Return mvarStatusBytes(2)
            Else
                Return 0
            End If
        End Get
    End Property
    ''' <summary>
    ''' Returns every byte from index 3 onward. A 6-byte payload yields the 3 bytes at positions 3
    ''' to 5. With 3 bytes or fewer it yields Nothing, not an empty array.
    ''' </summary>
    Public ReadOnly Property ADD_NODE_Classes As CommandClasses.Types()
        Get
            If mvarStatusBytes IsNot Nothing AndAlso mvarStatusBytes.Length > 3 Then
                ' VB Dim takes an upper bound, so Length-4 gives Length-3 elements, exactly the
                ' number of bytes the copy below writes.
                Dim retval(mvarStatusBytes.Length - 4) As Byte
                Try
                    Array.Copy(mvarStatusBytes, 3, retval, 0, mvarStatusBytes.Length - 3)
                Catch ex As Exception

                End Try
                Return retval
            Else
                Return Nothing
            End If
        End Get
    End Property
    Public Incoming As Byte()
    Public Received As Boolean
    ''' <summary>
    ''' Complete or Error_Abort marks the entry as finished: the manager's timer then schedules its
    ''' removal, and GetSendResultResponseObject skips it.
    ''' </summary>
    Public Complete As Boolean
    Public Error_Abort As Boolean = False
    Public Node_Affected As Byte
    Public Command As CommandClasses.Types = 0
    <Serializable()>
    Public Class FuncStatusReturn
        Friend FuncID As Enums.FUNC = &HFF
        ''' <summary>
        ''' Each flag turns True once the matching setter (Status or Retrn) has been called.
        ''' GetSendResultResponseObject passes over entries whose ReturnSet is already True.
        ''' </summary>
        Public StatusSet As Boolean = False
        Public ReturnSet As Boolean = False
        Private mvarLastWorkingRoute As Byte() = Nothing
        Private mvarNode As Byte
        Private mvarAddingController As Boolean = False
        Private mvarAddingSlave As Boolean = False
        ''' <summary>
        ''' Write-only. The byte lands in the Short mvarStatus, whose starting -99 can never come
        ''' from a Byte, so the getters treat any negative value as "not yet received".
        ''' </summary>
        Public WriteOnly Property Status As Byte
            Set(value As Byte)
                mvarStatus = value
                If Globals.gDebugLog Then Util.LogDebug("FuncStatusReturn for " & FuncID.ToString & ": STATUS set to " & Hex(value), Nothing, "")
                StatusSet = True
            End Set
        End Property
        Public Sub New()

        End Sub
        Public WriteOnly Property Retrn As Byte
            Set(value As Byte)
                mvarReturn = value
                If Globals.gDebugLog Then Util.LogDebug("FuncStatusReturn for " & FuncID.ToString & ": RETURN set to " & Hex(value), Nothing, "")
                ReturnSet = True
            End Set
        End Property
        Public WriteOnly Property SetBytes As Byte()
            Set(value As Byte())
                mvarBytes = value
            End Set
        End Property
        ''' <summary>
        ''' Like the other status getters, this returns a fallback (here 99) when no status has
        ''' arrived, and otherwise passes the received byte through as the enum value.
        ''' </summary>
        Public ReadOnly Property REQUEST_NETWORK_UPDATE_Status As ZW_ControllerConst.REQUEST_NETWORK_UPDATE_Status
            Get
                If mvarStatus < 0 Then Return 99
                Return CByte(mvarStatus)
            End Get
        End Property
        Public ReadOnly Property ASSIGN_RETURN_ROUTE_Status As ZW_ControllerConst.SEND_DATA_Status
            Get
                If mvarStatus < 0 Then Return ZW_ControllerConst.SEND_DATA_Status.Unset
                Return Convert.ToByte(mvarStatus)
            End Get
        End Property
        ''' <summary>
        ''' Boolean views: any nonzero return byte maps to True, while both 0 and "not received" map
        ''' to False. A False therefore cannot tell the two apart; ReturnSet can.
        ''' </summary>
        Public ReadOnly Property SET_SUC_NODEID_Return As Boolean
            Get
                If mvarReturn < 0 Then Return False
                Return Convert.ToBoolean(mvarReturn)
            End Get
        End Property
        Public ReadOnly Property SendSUCID_Return As Boolean
            Get
                If mvarReturn < 0 Then Return False
                Return Convert.ToBoolean(mvarReturn)
            End Get
        End Property
        Public ReadOnly Property ASSIGN_RETURN_ROUTE_Return As Boolean
            Get
                If mvarReturn < 0 Then Return False
                Return Convert.ToBoolean(mvarReturn)
            End Get
        End Property
        Public ReadOnly Property RF_POWER_LEVEL_SET_Return As Boolean
            Get
                If mvarReturn < 0 Then Return False
                Return Convert.ToBoolean(mvarReturn)
            End Get
        End Property
        ''' <summary>
        ''' Falls back to 255 rather than 0 when no return byte has arrived.
        ''' </summary>
        Public ReadOnly Property RF_POWER_LEVEL_GET_Return As Byte
            Get
                If mvarReturn < 0 Then Return 255
                Return Convert.ToByte(mvarReturn)
            End Get
        End Property
        Public ReadOnly Property GET_SUC_NODE_ID_Node As Byte
            Get
                If mvarReturn < 0 Then Return 0
                Return Convert.ToByte(mvarReturn)
            End Get
        End Property
        ''' <summary>
        ''' The GET and SET route setters write the same buffer, so whichever was written last feeds
        ''' both groups of getters.
        ''' </summary>
        Public WriteOnly Property GET_LAST_WORKING_ROUTE_ReturnBytes As Byte()
            Set(value As Byte())
                mvarLastWorkingRoute = value
            End Set
        End Property
        ''' <summary>
        ''' Byte 1 of the route buffer is read as the result flag, with any nonzero value counting
        ''' as True. A missing buffer, or one shorter than 2 bytes, counts as False.
        ''' </summary>
        Public ReadOnly Property GET_LAST_WORKING_ROUTE_Return As Boolean
            Get
                If mvarLastWorkingRoute Is Nothing Then Return False
                If mvarLastWorkingRoute.Length < 2 Then Return False
                Return Convert.ToBoolean(mvarLastWorkingRoute(1))
            End Get
        End Property
        ''' <summary>
        ''' Returns the whole buffer unchanged, result byte included, or Nothing when it holds fewer
        ''' than 2 bytes.
        ''' </summary>
        Public ReadOnly Property GET_LAST_WORKING_ROUTE_Route As Byte()
            Get
                If mvarLastWorkingRoute Is Nothing Then Return Nothing
                If mvarLastWorkingRoute.Length < 2 Then Return Nothing
                Return mvarLastWorkingRoute
            End Get
        End Property
        Public WriteOnly Property SET_LAST_WORKING_ROUTE_ReturnBytes As Byte()
            Set(value As Byte())
                mvarLastWorkingRoute = value
            End Set
        End Property
        Public ReadOnly Property SET_LAST_WORKING_ROUTE_Return As Boolean
            Get
                If mvarLastWorkingRoute Is Nothing Then Return False
                If mvarLastWorkingRoute.Length < 2 Then Return False
                Return Convert.ToBoolean(mvarLastWorkingRoute(1))
            End Get
        End Property
        ''' <summary>
        ''' Reads byte 0 of the shared route buffer as the node. Returns 0 when the buffer is
        ''' missing or too short.
        ''' </summary>
        Public ReadOnly Property SET_LAST_WORKING_ROUTE_Node As Byte
            Get
                If mvarLastWorkingRoute Is Nothing Then Return 0
                If mvarLastWorkingRoute.Length < 2 Then Return 0
                Return mvarLastWorkingRoute(0)
            End Get
        End Property
        Public ReadOnly Property ARE_NODES_NEIGHBOURS_Return As Boolean
            Get
                If mvarReturn < 0 Then Return False
                Return Convert.ToBoolean(mvarReturn)
            End Get
        End Property
        Public ReadOnly Property IS_FAILED_NODE_Return As Boolean
            Get
                If mvarReturn < 0 Then Return False
                Return Convert.ToBoolean(mvarReturn)
            End Get
        End Property
        Public ReadOnly Property IS_NODE_WITHIN_DIRECT_RANGE_Return As Boolean
            Get
                If mvarReturn < 0 Then Return False
                Return Convert.ToBoolean(mvarReturn)
            End Get
        End Property
        Public ReadOnly Property GET_NEIGHBOR_COUNT_Return As ZW_ControllerConst.GET_NEIGHBOR_COUNT_Return
            Get
                If mvarReturn < 0 Then Return 0
                Return Convert.ToByte(mvarReturn)
            End Get
        End Property
        Public ReadOnly Property REQUEST_NODE_INFO_Return As Boolean
            Get
                If mvarReturn < 0 Then Return False
                Return Convert.ToBoolean(mvarReturn)
            End Get
        End Property
        Public ReadOnly Property REQUEST_NETWORK_UPDATE_Return As Boolean
            Get
                If mvarReturn < 0 Then Return False
                Return Convert.ToBoolean(mvarReturn)
            End Get
        End Property
        Public ReadOnly Property DELETE_RETURN_ROUTE_Status As ZW_ControllerConst.SEND_DATA_Status
            Get
                If mvarStatus < 0 Then Return ZW_ControllerConst.SEND_DATA_Status.Unset
                Return Convert.ToByte(mvarStatus)
            End Get
        End Property
        Public ReadOnly Property DELETE_RETURN_ROUTE_Return As Boolean
            Get
                If mvarReturn < 0 Then Return False
                Return Convert.ToBoolean(mvarReturn)
            End Get
        End Property
        Public ReadOnly Property SEND_DATA_Status As ZW_ControllerConst.SEND_DATA_Status
            Get
                If mvarStatus < 0 Then Return ZW_ControllerConst.SEND_DATA_Status.Unset
                Return Convert.ToByte(mvarStatus)
            End Get
        End Property
        Public ReadOnly Property SEND_DATA_Return As Boolean
            Get
                If mvarReturn < 0 Then Return False
                Return Convert.ToBoolean(mvarReturn)
            End Get
        End Property
        Public ReadOnly Property REMOVE_FAILED_NODE_Status As ZW_ControllerConst.REMOVE_FAILED_NODE_Status
            Get
                If mvarStatus < 0 Then Return ZW_ControllerConst.REMOVE_FAILED_NODE_Status._Undefined_
                Return Convert.ToByte(mvarStatus)
            End Get
        End Property
        ''' <summary>
        ''' Falls back to 99 when no return byte has arrived.
        ''' </summary>
        Public ReadOnly Property REMOVE_FAILED_NODE_Return As ZW_ControllerConst.REMOVE_FAILED_NODE_return
            Get
                If mvarReturn < 0 Then Return 99
                Return Convert.ToByte(mvarReturn)
            End Get
        End Property
        ''' <summary>
        ''' Returns whatever SetBytes stored, as is, or Nothing if SetBytes was never called.
        ''' </summary>
        Public ReadOnly Property MEMORY_GET_BUFFER_Return As Byte()
            Get
                Return mvarBytes
            End Get
        End Property
        Public ReadOnly Property GET_RANDOM_Status As Byte
            Get
                If mvarStatus < 0 Then Return 0
                Return Convert.ToByte(mvarStatus)
            End Get
        End Property
        Public ReadOnly Property GET_RANDOM_Return As Boolean
            Get
                If mvarReturn < 0 Then Return False
                Return Convert.ToBoolean(mvarReturn)
            End Get
        End Property
        ''' <summary>
        ''' A single node byte serves all four NodeID getters below, so each reports the node last
        ''' set, whatever operation the getter is named for. The value is 0 until set.
        ''' </summary>
        Public WriteOnly Property SetNode As Byte
            Set(value As Byte)
                mvarNode = value
            End Set
        End Property
        Public ReadOnly Property REMOVE_NODE_NETWORK_NodeID As Byte
            Get
                Return mvarNode
            End Get
        End Property
        Public ReadOnly Property ADD_NODE_NETWORK_NodeID As Byte
            Get
                Return mvarNode
            End Get
        End Property
        Public ReadOnly Property SET_LEARN_MODE_NodeID As Byte
            Get
                Return mvarNode
            End Get
        End Property
        Public ReadOnly Property CONTROLLER_CHANGE_NodeID As Byte
            Get
                Return mvarNode
            End Get
        End Property
        ''' <summary>
        ''' The three controller flags (adding, removing and controller change) share
        ''' mvarAddingController, and the two slave flags share mvarAddingSlave. Setting one
        ''' therefore changes what its twins return.
        ''' </summary>
        Friend Property ADD_NODE_NETWORK_Adding_Controller As Boolean
            Get
                Return mvarAddingController
            End Get
            Set(value As Boolean)
                mvarAddingController = value
            End Set
        End Property
        Friend Property REMOVE_NODE_NETWORK_Removing_Controller As Boolean
            Get
                Return mvarAddingController
            End Get
            Set(value As Boolean)
                mvarAddingController = value
            End Set
        End Property
        Friend Property CONTROLLER_CHANGE_Adding_Controller As Boolean
            Get
                Return mvarAddingController
            End Get
            Set(value As Boolean)
                mvarAddingController = value
            End Set
        End Property
        Friend Property ADD_NODE_NETWORK_Adding_Slave As Boolean
            Get
                Return mvarAddingSlave
            End Get
            Set(value As Boolean)
                mvarAddingSlave = value
            End Set
        End Property
        Friend Property REMOVE_NODE_NETWORK_Removing_Slave As Boolean
            Get
                Return mvarAddingSlave
            End Get
            Set(value As Boolean)
                mvarAddingSlave = value
            End Set
        End Property
        Public ReadOnly Property REMOVE_NODE_NETWORK_Status As ZW_ControllerConst.REMOVE_NODE_NETWORK_Status
            Get
                If mvarStatus < 0 Then Return 99
                Return Convert.ToByte(mvarStatus)
            End Get
        End Property
        Public ReadOnly Property LEARN_MODE_Status As ZW_ControllerConst.LEARN_MODE_Status
            Get
                If mvarStatus < 0 Then Return 99
                Return Convert.ToByte(mvarStatus)
            End Get
        End Property
        Public ReadOnly Property ADD_NODE_NETWORK_Status As ZW_ControllerConst.ADD_NODE_NETWORK_Status
            Get
                If mvarStatus < 0 Then Return 99
                Return Convert.ToByte(mvarStatus)
            End Get
        End Property
        Public ReadOnly Property ADD_NODE_NETWORK_Return As Byte
            Get
                If mvarReturn < 0 Then Return 0
                Return CByte(mvarReturn)
            End Get
        End Property

        ''' <summary>
        ''' Reuses the ADD_NODE_NETWORK_Status enum for the controller-change status.
        ''' </summary>
        Public ReadOnly Property CONTROLLER_CHANGE_Status As ZW_ControllerConst.ADD_NODE_NETWORK_Status
            Get
                If mvarStatus < 0 Then Return 99
                Return Convert.ToByte(mvarStatus)
            End Get
        End Property
        Public ReadOnly Property REQUEST_NODE_NEIGHBOR_UPDATE_status As ZW_ControllerConst.REQUEST_NODE_NEIGHBOR_UPDATE_status
            Get
                If mvarStatus < 0 Then Return 99
                Return Convert.ToByte(mvarStatus)
            End Get
        End Property
        Public ReadOnly Property APPLICATION_COMMAND_RECEIVE_Status As ZW_ControllerConst.APPLICATION_COMMAND_RECEIVE_Status
            Get
                If mvarStatus < 0 Then Return 99
                Return Convert.ToByte(mvarStatus)
            End Get
        End Property
        Public ReadOnly Property CREATE_NEW_PRIMARY_CONTROLLER_Status As ZW_ControllerConst.CREATE_PRIMARY
            Get
                If mvarStatus < 0 Then Return 99
                Return Convert.ToByte(mvarStatus)
            End Get
        End Property
        Public ReadOnly Property CONTROLLER_ROLE_Return As Enums.ControllerRoles
            Get
                If mvarReturn < 0 Then Return 99
                Return Convert.ToByte(mvarReturn)
            End Get
        End Property
        Public ReadOnly Property CONTROLLER_UPDATE_Status As ZW_ControllerConst.CONTROLLER_UPDATE_Status
            Get
                If mvarStatus < 0 Then Return 99
                Return Convert.ToByte(mvarStatus)
            End Get
        End Property
        Public ReadOnly Property SET_SUC_NODEID_Status As ZW_ControllerConst.SET_SUC_NODEID_Status
            Get
                If mvarStatus < 0 Then Return 99
                Return Convert.ToByte(mvarStatus)
            End Get
        End Property
        ''' <summary>
        ''' Like the other getters typed as SEND_DATA_Status, this reports Unset rather than 99 when
        ''' no status has arrived.
        ''' </summary>
        Public ReadOnly Property SendSUCID_Status As ZW_ControllerConst.SEND_DATA_Status
            Get
                If mvarStatus < 0 Then Return ZW_ControllerConst.SEND_DATA_Status.Unset
                Return Convert.ToByte(mvarStatus)
            End Get
        End Property
        Public ReadOnly Property STORE_NODE_INFO_Return As Boolean
            Get
                If mvarReturn < 0 Then Return False
                Return Convert.ToBoolean(mvarReturn)
            End Get
        End Property
        ''' <summary>
        ''' Short rather than Byte so that -99 can mark "never set"; the Byte setters only ever
        ''' store values from 0 to 255.
        ''' </summary>
        Private mvarStatus As Short = -99
        Private mvarReturn As Short = -99
        Private mvarBytes As Byte() = Nothing

    End Class

    ''' <summary>
    ''' Created up front so StatusReturn can be used before FuncID is assigned. Its own FuncID stays
    ''' at 0xFF until the FuncID setter copies the real ID in.
    ''' </summary>
    Public StatusReturn As FuncStatusReturn = New FuncStatusReturn

    Public SendID As Byte = 0
    ''' <summary>
    ''' Date.MinValue means unstamped. While the entry is unstarted, the manager's timer stamps a
    ''' future deadline here; once the entry is complete or aborted, it stamps the current time.
    ''' Both timeouts are measured from this value.
    ''' </summary>
    Public RemoveTime As Date = Date.MinValue
    Public FuncTimeout As Integer
    Public SendMultiCount As Byte = 0
    Private mvarStatusBytes As Byte()
    Private mvarStarted As Boolean
    Private mvarStartTime As Date
    ''' <summary>
    ''' Only a change from False to True records the start time. Setting True again keeps the
    ''' original start, so Runtime keeps counting; setting False and then True restarts the clock.
    ''' </summary>
    Public Property Started As Boolean
        Get
            Return mvarStarted
        End Get
        Set(value As Boolean)
            If value = True And mvarStarted = False Then mvarStartTime = Date.Now
            mvarStarted = value
        End Set
    End Property
    ''' <summary>
    ''' Zero while the request is not started; otherwise the wall-clock time elapsed since the last
    ''' start.
    ''' </summary>
    ReadOnly Property Runtime As TimeSpan
        Get
            If mvarStarted = False Then Return New TimeSpan(0)
            Return Date.Now.Subtract(mvarStartTime)
        End Get
    End Property
    Public Frame As Byte()
End Class
''' <summary>
''' Owns the shared table of in-flight requests. The table is read and written both from caller
''' threads and from the timer thread, hence the concurrent dictionary and the try/catch around each
''' access.
''' </summary>
Class Response_Manager ' Response collection.
    ''' <summary>
    ''' Keys are Key2String strings such as "13-5", so two requests with the same function ID and
    ''' send ID occupy one slot.
    ''' </summary>
    Private col As ConcurrentDictionary(Of String, Response_Frame_Object) = Nothing

    ''' <summary>
    ''' Get never throws: it returns Nothing for a missing key or any failure. Set ignores Nothing,
    ''' overwrites an existing entry and otherwise adds a new one, logging exceptions only when
    ''' debug logging is on.
    ''' </summary>
    Default Public Property Item(Key As ZW_ConstantsEnums.ZW_Response_Frame_Keys) As Response_Frame_Object
        Get
            Try
                If col.ContainsKey(Key2String(Key)) Then Return col(Key2String(Key)) Else Return Nothing
            Catch ex As Exception
                Return Nothing
            End Try

        End Get
        Set(value As Response_Frame_Object)
            If value Is Nothing Then Return
            If col.ContainsKey(Key2String(Key)) Then
                Try
                    col(Key2String(Key)) = value
                Catch ex As Exception
                    If Globals.gDebugLog Then Util.LogDebug("Exception updating response key (" & ZWaveAPI.ResponseKeyString(Key) & "):=" & ex.Message, Nothing, "")
                End Try
            Else
                Try
                    col.TryAdd(Key2String(Key), value)
                Catch ex As Exception
                    If Globals.gDebugLog Then Util.LogDebug("Exception adding response key (" & ZWaveAPI.ResponseKeyString(Key) & "):=" & ex.Message, Nothing, "")
                End Try
            End If
        End Set
    End Property
    ''' <summary>
    ''' Returns 0 instead of failing if the dictionary has not been created.
    ''' </summary>
    Public Function Count() As Integer
        If col Is Nothing Then Return 0
        Return col.Count
    End Function
    ''' <summary>
    ''' Removes the entry for the key, if there is one. The preliminary lookup only fills item,
    ''' which TryRemove then overwrites with the removed value. A missing key is not an error, and
    ''' other failures are only logged.
    ''' </summary>
    Public Sub Reset(Key As ZW_ConstantsEnums.ZW_Response_Frame_Keys)
        Try
            Dim item As Response_Frame_Object = Nothing
            Try
                If col.ContainsKey(Key2String(Key)) Then
                    item = col(Key2String(Key))
                Else
                    item = Nothing
                End If
            Catch ex As Exception
                item = Nothing
            End Try
            Try
                col.TryRemove(Key2String(Key), item)
                item = Nothing
            Catch

            End Try
        Catch ex As Exception
            If Globals.gDebugLog Then Util.LogDebug("Exception in Response.Reset for key (" & ZWaveAPI.ResponseKeyString(Key) & "):=" & ex.Message, Nothing, "")
        End Try
    End Sub
    ''' <summary>
    ''' Returns an open request for the function ID that is still waiting for its return byte. It
    ''' must be started, neither complete nor aborted, have ReturnSet still False, and carry no
    ''' RemoveTime in the future. Dictionary enumeration order is unspecified, so when several
    ''' entries qualify, any one of them may be returned.
    ''' </summary>
    Public Function GetSendResultResponseObject(ID As Zensys.ZWave.Enums.FUNC) As Response_Frame_Object

        If col Is Nothing Then Return Nothing
        If col.Count < 1 Then Return Nothing
        Dim en As IEnumerator = Nothing
        Dim item As Response_Frame_Object = Nothing
        Dim Kv As KeyValuePair(Of String, Response_Frame_Object) = Nothing
        ' The ConcurrentDictionary enumerator tolerates concurrent adds and removes but is not a
        ' snapshot, so entries the timer changes during the scan may or may not be seen.
        en = col.GetEnumerator

        While en.MoveNext()
            Kv = en.Current
            item = Kv.Value
            If item Is Nothing Then Continue While
            If item.FuncID <> ID Then Continue While
            If item.Started = False Then Continue While
            If item.Complete = True Or item.Error_Abort = True Then Continue While
            If item.StatusReturn.ReturnSet = True Then Continue While
            ' An entry the timer stamped while it was still unstarted carries a future RemoveTime,
            ' and it is passed over until that time has been reached.
            If item.RemoveTime <> Date.MinValue Then
                If Date.Now.Subtract(item.RemoveTime).TotalSeconds < 0 Then Continue While
            End If
            Return item
        End While
        Return Nothing


    End Function
    ''' <summary>
    ''' One-shot timer (AutoReset is False) that TimerEvent restarts itself, so ticks never overlap.
    ''' </summary>
    Private WithEvents colTimer As Timers.Timer
    Private Sub TimerEvent(source As Object, e As Timers.ElapsedEventArgs) Handles colTimer.Elapsed
        Dim en As IEnumerator = Nothing
        Dim item As Response_Frame_Object = Nothing
        Dim rk As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim Kv As KeyValuePair(Of String, Response_Frame_Object) = Nothing
        Dim tmout As Double = 59
        Dim MTmout As Double = 180

        Try
            ' Stopping first and restarting at the end means each scan runs to completion before
            ' the next one-second wait begins.
            colTimer.Stop()
            If col Is Nothing Then col = New ConcurrentDictionary(Of String, Response_Frame_Object)
            If col.Count > 0 Then

                en = col.GetEnumerator
                While en.MoveNext()
                    Kv = en.Current
                    item = Kv.Value
                    If item Is Nothing Then Continue While
                    ' The listed FuncID values get 2 seconds for both waits. Every other function
                    ' gets 180 seconds to be started and 59 seconds beyond each stamp.
                    Select Case item.FuncID
                        Case 2, 5, 7, 9, 21, 29, 32, 187, 189, 191
                            tmout = 2
                            MTmout = 2
                        Case Else
                            tmout = 59
                            MTmout = 180
                    End Select
                    ' For an unstarted entry, the first tick stamps a deadline MTmout seconds
                    ' ahead, and the entry is aborted once the clock passes that deadline by more
                    ' than tmout. In the default case an entry first seen at T is stamped T+180
                    ' and aborted at the first tick after T+239; for the listed functions, that is
                    ' about T+4.
                    If item.Started = False Then
                        If item.RemoveTime = Date.MinValue Then
                            item.RemoveTime = Date.Now.AddSeconds(MTmout)
                        Else
                            If item.RemoveTime <> Date.MinValue Then
                                If Date.Now.Subtract(item.RemoveTime).TotalSeconds > tmout Then
                                    item.Error_Abort = True
                                End If
                            End If

                        End If
                    End If
                    ' A finished entry is stamped with the current time if it has no stamp yet,
                    ' and is removed on a later tick once more than tmout seconds have passed
                    ' since the stamp. An entry aborted just above already has an old stamp, so it
                    ' is removed in the same tick.
                    If item.Complete = True Or item.Error_Abort = True Then
                        If item.RemoveTime = Date.MinValue Then
                            item.RemoveTime = Date.Now
                        Else
                            If Date.Now.Subtract(item.RemoveTime).TotalSeconds > tmout Then
                                Try
                                    ' The removal key comes from ZWaveAPI.ResponseKey. If that
                                    ' throws, the entry stays in the table and is tried again on
                                    ' the next tick.
                                    rk = ZWaveAPI.ResponseKey(item)
                                Catch
                                    Continue While
                                End Try
                                Try
                                    col.TryRemove(Key2String(rk), item)
                                Catch

                                End Try

                            End If
                        End If
                    End If
                End While

            End If
            ' This restart is reached only when the scan finishes. In the catch blocks below, a
            ' thread abort leaves the timer stopped for good, while any other exception recreates
            ' the timer if needed and restarts it at one second.
            colTimer.Start()
        Catch n As Threading.ThreadAbortException

        Catch ex As Exception
            If colTimer Is Nothing Then colTimer = New Timers.Timer
            colTimer.Interval = 1000
            colTimer.Start()
        End Try

    End Sub
    ''' <summary>
    ''' Creates the table and starts the aging cycle at once, so the first tick runs one second
    ''' after construction.
    ''' </summary>
    Public Sub New()

        col = New ConcurrentDictionary(Of String, Response_Frame_Object)
        colTimer = New Timers.Timer
        ' With AutoReset False, Elapsed fires once per Start, which the self-restarting TimerEvent
        ' relies on.
        colTimer.AutoReset = False
        colTimer.Interval = 1000
        AddHandler colTimer.Elapsed, AddressOf TimerEvent
        colTimer.Enabled = True
        colTimer.Start()
    End Sub
    ''' <summary>
    ''' Builds the dictionary key as hex function ID, a dash, then hex send ID, with no zero
    ''' padding. FuncID 0x13 with SendID 5 gives "13-5", and with SendID 0x1A gives "13-1A". Keys is
    ''' passed ByRef but only read.
    ''' </summary>
    Friend Shared Function Key2String(ByRef Keys As ZW_ConstantsEnums.ZW_Response_Frame_Keys) As String
        Return Hex(Convert.ToByte(Keys.FuncID)) + "-" + Hex(Keys.SendID)
    End Function
End Class

' Runs one add, remove, controller-change or learn-mode operation, chosen by Operation, and
' declares the per-device storage classes. MainProc first checks the operation and its mode. It
' then starts the matching controller function through the shared API object, waits for it to
' finish and reads back the stored Response_Frame_Object. On success it passes the callback's node
' data to SaveNewRoot, which stores it as a root in NewRoot. The abort operations reuse the OpRet
' and OpResponse left by an earlier run to pick the send id they wait on before terminating the
' protocol, and fall back to FinishFuncID when neither fits. The two serializable storage classes
' hold per-device data behind properties that turn null, blank and negative input into fixed
' defaults.
Imports HSZWLib
Imports Scheduler
Imports Zensys.ZWave
Imports Zensys.ZWave.Enums
Imports Microsoft.Win32.SafeHandles
Imports HomeSeerAPI

Imports ZW_ConstantsEnums

Imports ZUpdate.ZWaveAPI.ZWaveBasicControllerFunctions
Imports ZUpdate.ZWaveAPI.ZWaveBasicNodeFunctions
Imports ZUpdate.ZWaveAPI.ZWaveBasicNonVolatileStorageFunctions
Imports ZUpdate.ZWaveAPI.ZWaveZensysExtensions

Imports System.Reflection
Imports ZUpdate.Application
Imports System.IO.Ports

Partial Class ZWaveAPI
#Region "Add Remove Replicate"

    Partial Friend Class clsAddRemReplicate

#Region "class enums"

        ''' <summary>
        ''' Chooses the branch MainProc runs. Members take implicit values from 0, so a new variable
        ''' of this type holds Add_Node_to_Network, not _Unset_. Code that needs a "not chosen"
        ''' state must assign _Unset_ explicitly.
        ''' </summary>
        Public Enum eAddRemRep_Op

            Add_Node_to_Network
            Add_Node_to_Network_ABORT
            Remove_Node_from_Network
            Remove_Node_from_Network_ABORT
            ''' <summary>
            ''' Shares MainProc's branch with Add_Node_to_Network and has no abort member of its
            ''' own. Both start through FUNC_ID_ZW_AddNodeToNetwork, so Add_Node_to_Network_ABORT
            ''' finds either one by the ZW_ADD_NODE_TO_NETWORK function id.
            ''' </summary>
            Add_Node_to_Network_Replicate_Send
            Controller_Change_Replicate_Send_Shift_Primary
            Controller_Change_Replicate_Send_Shift_Primary_ABORT
            Set_Learn_Replicate_Receive
            Set_Learn_Replicate_Receive_ABORT

            ''' <summary>
            ''' MainProc rejects this value by setting ProcError and returning before any controller
            ''' call.
            ''' </summary>
            _Unset_
        End Enum

#End Region

#Region "class variables"

#End Region

#Region "Main Process"

        ''' <summary>
        ''' Stores the node information carried by an add/learn callback (node id, then basic, generic
        ''' and specific type and the classes) as a node information frame is stored, and keeps the
        ''' node's root in NewRoot.
        ''' </summary>
        Private Sub SaveNewRoot(ByVal Resp As Response_Frame_Object)
            ' The node id is always read from the add-node field of StatusReturn, including when
            ' the controller-change and learn-mode branches call this method.
            Dim Node As Byte = Resp.StatusReturn.ADD_NODE_NETWORK_NodeID
            Dim Info() As Byte = Resp.StatusBytes
            ' The first three info bytes are the basic, generic and specific type. A shorter
            ' array, or a node that ZWave_Utils.InvalidNode rejects, returns without storing
            ' anything and leaves NewRoot as it was.
            If Info Is Nothing OrElse Info.Length < 3 OrElse ZWave_Utils.InvalidNode(Node) Then Exit Sub
            ' Same layout as an APPLICATION_CONTROLLER_UPDATE frame: 49, state 84, node, length, info.
            Dim Frame(5 + Info.Length) As Byte
            ' The frame holds 6 + Info.Length bytes, and byte 1 stays zero. For example, five info
            ' bytes give an 11-byte frame with Frame(0)=11, Frame(5)=5 and the info at indexes 6
            ' to 10. CByte throws OverflowException once Info.Length exceeds 249.
            Frame(0) = CByte(Frame.Length)
            Frame(2) = &H49
            Frame(3) = &H84
            Frame(4) = Node
            Frame(5) = CByte(Info.Length)
            Array.Copy(Info, 0, Frame, 6, Info.Length)
            ' NewRoot changes only when ProcessControllerUpdate returns True; otherwise it keeps
            ' its earlier value, which the add branches test before calling this method again.
            If mvarAPI.ProcessControllerUpdate(Frame) Then NewRoot = mvarAPI.LocalRoot(Node)
        End Sub

        Private Sub MainProc()
            ' Validation errors are reported only through ProcError; MainProc sets it but never
            ' clears it.
            If Operation = eAddRemRep_Op._Unset_ Then ProcError = True : Exit Sub
            If Not [Enum].IsDefined(GetType(eAddRemRep_Op), Operation) Then ProcError = True : Exit Sub
            Select Case Operation
                Case eAddRemRep_Op.Add_Node_to_Network, eAddRemRep_Op.Add_Node_to_Network_Replicate_Send
                    ' Each non-abort operation needs its own mode field to be a defined member of
                    ' the matching enum. The abort operations use no mode, so their case is empty
                    ' and falls through to the run.
                    If Not [Enum].IsDefined(GetType(ZW_ControllerConst.ADD_NODE_NETWORK_mode), mvarANNmode) Then ProcError = True : Exit Sub
                Case eAddRemRep_Op.Controller_Change_Replicate_Send_Shift_Primary
                    If Not [Enum].IsDefined(GetType(ZW_ControllerConst.CONTROLLER_CHANGE_mode), mvarCCmode) Then ProcError = True : Exit Sub
                Case eAddRemRep_Op.Remove_Node_from_Network
                    If Not [Enum].IsDefined(GetType(ZW_ControllerConst.REMOVE_NODE_NETWORK_mode), mvarRNNmode) Then ProcError = True : Exit Sub
                Case eAddRemRep_Op.Set_Learn_Replicate_Receive
                    If Not [Enum].IsDefined(GetType(ZW_ControllerConst.LEARN_MODE_Mode), mvarSLmode) Then ProcError = True : Exit Sub
                Case eAddRemRep_Op.Add_Node_to_Network_ABORT, eAddRemRep_Op.Remove_Node_from_Network_ABORT, eAddRemRep_Op.Controller_Change_Replicate_Send_Shift_Primary_ABORT, eAddRemRep_Op.Set_Learn_Replicate_Receive_ABORT
                Case Else
                    ProcError = True : Exit Sub
            End Select

            Dim Succeeded As Boolean

            ' A ProcError left True by an earlier run also stops this one here, because nothing
            ' above resets it.
            If ProcError Then Exit Sub

            Select Case Operation
                Case eAddRemRep_Op.Remove_Node_from_Network_ABORT
                    ' Marks the last response as aborted and writes it back under the OpRet key,
                    ' the same key the remove branch reads its outcome from. The protocol is then
                    ' terminated even when no response exists.
                    If Not OpResponse Is Nothing Then
                        OpResponse.Error_Abort = True
                        mvarAPI.Response(OpRet) = OpResponse
                    End If

                    mvarAPI.RemoveProtocolTerminate()

                    Succeeded = True

                Case eAddRemRep_Op.Remove_Node_from_Network
                    ' The returned function id must be a defined FUNC member. If it is not, Exit
                    ' Select skips both waits and leaves OpResponse unchanged.
                    OpRet = mvarAPI.FUNC_ID_ZW_RemoveNodeFromNetwork
                    If Not [Enum].IsDefined(GetType(FUNC), OpRet.FuncID) Then
                        ProcError = True : Exit Select
                    End If

                    ' Two waits run with different tags and different last arguments. The first
                    ' result is discarded; only the second lands in Finished, and that outcome is
                    ' read from Response(OpRet).
                    mvarAPI.WaitForFinish(OpRet, "clsAddRemReplicate/MainProc/REMOVE_NODE -- START", True, True)

                    Finished = mvarAPI.WaitForFinish(OpRet, "clsAddRemReplicate/MainProc/REMOVE_NODE", True, False)
                    OpResponse = mvarAPI.Response(OpRet)
                    If OpResponse Is Nothing Then ProcError = True : Exit Select


                    ' Success here means only that the stored response lacks Error_Abort; the
                    ' final status code is not checked in this branch.
                    If OpResponse.Error_Abort Then
                        Succeeded = False
                    Else
                        Succeeded = True
                    End If

                Case eAddRemRep_Op.Add_Node_to_Network_ABORT
                    ' Send-id choice: OpRet.SendID if OpRet is an add-node call, else
                    ' OpResponse.SendID if the response is one, else FinishFuncID. For example,
                    ' OpRet with SendID 7 waits on 7, pauses 2 seconds, then waits on 1. With
                    ' LookFor 0 and the flag False, only the wait on 1 runs.
                    Dim LookFor As Byte = FinishFuncID

                    If OpRet.FuncID = FUNC.ZW_ADD_NODE_TO_NETWORK Then
                        LookFor = OpRet.SendID
                    Else
                        If Not OpResponse Is Nothing AndAlso OpResponse.FuncID = FUNC.ZW_ADD_NODE_TO_NETWORK Then LookFor = OpResponse.SendID
                    End If

                    ' Only raises mvarFinishProtocol; a True left from before also triggers the
                    ' wait below even when LookFor is 0.
                    If LookFor > 0 Then mvarFinishProtocol = True

                    If mvarFinishProtocol Then
                        mvarAPI.AddProtocolWaitForFinish(LookFor)
                        Util.DoWait(2000)
                    End If

                    ' Runs on every add abort, after the optional wait on the chosen send id.
                    mvarAPI.AddProtocolWaitForFinish(1)

                    Succeeded = True

                Case eAddRemRep_Op.Add_Node_to_Network, eAddRemRep_Op.Add_Node_to_Network_Replicate_Send
                    OpRet = mvarAPI.FUNC_ID_ZW_AddNodeToNetwork
                    If Not [Enum].IsDefined(GetType(FUNC), OpRet.FuncID) Then
                        ProcError = True : Exit Select
                    End If

                    Finished = mvarAPI.WaitForFinish(OpRet, "clsAddRemReplicate/MainProc/ADD_NODE", True, False)
                    OpResponse = mvarAPI.Response(OpRet)
                    If OpResponse Is Nothing Then ProcError = True : Exit Select

                    If OpResponse.Error_Abort Then
                        Succeeded = False
                    Else
                        Succeeded = True
                    End If

                    ' A root is stored only for ADD_NODE_STATUS_DONE, when NewRoot is still
                    ' Nothing and class data was received, so the first completed add keeps its
                    ' root.
                    If Succeeded AndAlso OpResponse.StatusReturn.ADD_NODE_NETWORK_Status = ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_DONE Then
                        If NewRoot Is Nothing AndAlso Not OpResponse.ADD_NODE_Classes Is Nothing Then SaveNewRoot(OpResponse)
                    End If

                    ' Runs whether the add succeeded or not, but an Exit Select from a bad
                    ' function id or a missing response skips it.
                    mvarAPI.AddProtocolTerminate()

                Case eAddRemRep_Op.Controller_Change_Replicate_Send_Shift_Primary
                    OpRet = mvarAPI.FUNC_ID_ZW_ControllerChange
                    If Not [Enum].IsDefined(GetType(FUNC), OpRet.FuncID) Then
                        ProcError = True : Exit Select
                    End If

                    Finished = mvarAPI.WaitForFinish(OpRet, "clsAddRemReplicate/MainProc/CONTROLLER_CHANGE", True, False)
                    OpResponse = mvarAPI.Response(OpRet)
                    If OpResponse Is Nothing Then ProcError = True : Exit Select
                    If OpResponse.Error_Abort Then
                        Succeeded = False
                    Else
                        Succeeded = True
                    End If
                    If Succeeded Then
                        ' A protocol-done status with a nonzero node id stores the root even when
                        ' NewRoot is already set. A plain DONE status stores it only while NewRoot
                        ' is Nothing.
                        If Not OpResponse.Error_Abort AndAlso OpResponse.StatusReturn.CONTROLLER_CHANGE_Status = ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_PROTOCOL_DONE Then
                            If OpResponse.StatusReturn.CONTROLLER_CHANGE_NodeID > 0 AndAlso Not OpResponse.ADD_NODE_Classes Is Nothing Then
                                SaveNewRoot(OpResponse)
                            End If
                        ElseIf Not OpResponse.Error_Abort AndAlso OpResponse.StatusReturn.ADD_NODE_NETWORK_Status = ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_DONE Then
                            If NewRoot Is Nothing AndAlso Not OpResponse.ADD_NODE_Classes Is Nothing Then SaveNewRoot(OpResponse)
                        End If
                    End If

                    mvarAPI.AddProtocolTerminate()

                Case eAddRemRep_Op.Controller_Change_Replicate_Send_Shift_Primary_ABORT
                    ' Waits on the last response's send id after marking it aborted under its
                    ' ResponseKey. Without a response, it uses OpRet's send id when OpRet is a
                    ' controller-change call, and otherwise FinishFuncID.
                    Dim LookFor As Byte = FinishFuncID

                    If Not OpResponse Is Nothing Then
                        OpResponse.Error_Abort = True
                        mvarAPI.Response(ResponseKey(OpResponse.FuncID, OpResponse.SendID)) = OpResponse
                        mvarAPI.ControllerChangeProtocolWaitForFinish(OpResponse.SendID)
                    Else
                        If OpRet.FuncID = FUNC.ZW_CONTROLLER_CHANGE Then
                            mvarAPI.ControllerChangeProtocolWaitForFinish(OpRet.SendID)
                        Else
                            mvarAPI.ControllerChangeProtocolWaitForFinish(LookFor)
                        End If
                    End If

                    ' Pauses half a second between the wait and the terminate call, on every path
                    ' through this abort.
                    Util.DoWait(500)

                    mvarAPI.ControllerChangeProtocolTerminate()

                    Succeeded = True

                Case eAddRemRep_Op.Set_Learn_Replicate_Receive

                    ' Unlike the other start calls, the learn-mode start receives the validated
                    ' mode directly.
                    OpRet = mvarAPI.FUNC_ID_ZW_SetLearnMode(mvarSLmode)
                    If Not [Enum].IsDefined(GetType(FUNC), OpRet.FuncID) Then
                        ProcError = True : Exit Select
                    End If

                    Finished = mvarAPI.WaitForFinish(OpRet, "clsAddRemReplicate/MainProc/SET_LEARN", True, False)
                    OpResponse = mvarAPI.Response(OpRet)
                    If OpResponse Is Nothing Then ProcError = True : Exit Select
                    If OpResponse.Error_Abort Then
                        Succeeded = False
                    Else
                        Succeeded = True
                    End If
                    If Succeeded Then
                        ' After a successful learn, m_replicationStatus always ends as
                        ' REPLICATION_STARTED; the root is stored only for LEARN_MODE_DONE with a
                        ' nonzero node id and class data. An aborted response gives
                        ' REPLICATION_ERROR, and a ProcError exit leaves the status untouched.
                        If Not OpResponse.Error_Abort AndAlso OpResponse.StatusReturn.LEARN_MODE_Status = ZW_ControllerConst.LEARN_MODE_Status.LEARN_MODE_DONE Then
                            If OpResponse.StatusReturn.SET_LEARN_MODE_NodeID > 0 AndAlso Not OpResponse.ADD_NODE_Classes Is Nothing Then
                                SaveNewRoot(OpResponse)
                            End If

                            mvarAPI.m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_RECEIVE_APP_INFO
                            mvarAPI.m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_STARTED
                        Else
                            mvarAPI.m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_STARTED
                        End If
                    Else
                        mvarAPI.m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_ERROR
                    End If

                Case eAddRemRep_Op.Set_Learn_Replicate_Receive_ABORT

                    ' Marks any last response as aborted under its own function and send id, then
                    ' ends learn mode whether or not a response existed.
                    If Not OpResponse Is Nothing Then
                        OpResponse.Error_Abort = True
                        mvarAPI.Response(ResponseKey(OpResponse.FuncID, OpResponse.SendID)) = OpResponse
                    End If

                    mvarAPI.LearnModeProtocolTerminate()
                    Succeeded = True


            End Select

        End Sub


#End Region

    End Class

#End Region

    ''' <summary>
    ''' Values are fixed at 1 to 4 with no zero member, so the type's default value matches none of
    ''' the named members.
    ''' </summary>
    Friend Enum SecurityHeaderType
        Nonce_Request = 1
        Nonce = 2
        Message = 3
        Message_with_NReq = 4
    End Enum

End Class

#Region "HomeSeer iface"

''' <summary>
''' HomeSeer interface holder: version 2.0
''' </summary>
''' <remarks></remarks>
<System.Serializable()> _
Friend Class clsZWaveDataSTORAGE_2dot0

    ''' <summary>
    ''' Constant that tells this holder apart from clsZWaveDataSTORAGE, which reports 1.0. The class
    ''' is Serializable, so its fields, private ones included, make up the stored form; renaming or
    ''' retyping a field changes which stored data can be read back.
    ''' </summary>
    Public ReadOnly Property Version() As Double
        Get
            Return 2.0
        End Get
    End Property

    Public dvRef As Integer

    Friend Dirty As Boolean

    ''' <summary>
    ''' Starts at -1 until assigned, so an unset relationship can be told apart from a real member.
    ''' </summary>
    Friend Relationship As HomeSeerAPI.Enums.eRelationship = -1
    ''' <summary>
    ''' Four bytes, indexes 0 to 3.
    ''' </summary>
    Friend HomeIDRaw(3) As Byte

    Friend mvarNodeID As Byte

    Public CCBasic As Boolean

    Friend CommandClass As Byte
    Public GotCCVersion As Boolean
    Friend CommandClass_Version As Byte
    Friend CommandClass_Instance As Integer

    Private mvarMeterSupport As clsMETER_SUPPORTED = Nothing
    Public Property Meter_Support_Obj() As clsMETER_SUPPORTED
        Get
            Return mvarMeterSupport
        End Get
        Set(ByVal value As clsMETER_SUPPORTED)
            mvarMeterSupport = value
        End Set
    End Property
    Public Meter_Energy_Rate As Single

    Private mvarPollrate As Integer
    ''' <summary>
    ''' Negative values are clamped, so setting -5 stores 0; any non-negative value is kept as is.
    ''' </summary>
    Public Property PollRate() As Integer
        Get
            Return mvarPollrate
        End Get
        Set(ByVal value As Integer)
            If value < 0 Then value = 0
            mvarPollrate = value
        End Set
    End Property
    Public PollCounter As Integer
    Public Poll_Failures As Integer

    Private mvarPollChanges As List(Of Class_NoObfuscation.PollChange)
    ''' <summary>
    ''' Never returns Nothing: the getter creates an empty list on first use, and the setter
    ''' replaces Nothing with a new list. Callers can add to the result directly.
    ''' </summary>
    Public Property PollChanges() As List(Of Class_NoObfuscation.PollChange)
        Get
            If Me.mvarPollChanges Is Nothing Then Me.mvarPollChanges = New List(Of Class_NoObfuscation.PollChange)()
            Return Me.mvarPollChanges
        End Get
        Set(ByVal value As List(Of Class_NoObfuscation.PollChange))
            Me.mvarPollChanges = value
            If Me.mvarPollChanges Is Nothing Then Me.mvarPollChanges = New List(Of Class_NoObfuscation.PollChange)()
        End Set
    End Property

    Friend User_Codes_Count As Integer
    Friend Door_Lock_Logging_Max_Records As Short

    Public Scene_Button As Byte
    Friend Scene As clsZWScene
    Private mvarSceneName As String = ""
    ''' <summary>
    ''' Always returns a trimmed, non-null name. "  Hall  " is stored as "Hall", and Nothing or an
    ''' all-space value is stored as "".
    ''' </summary>
    Friend Property SceneName() As String
        Get
            If Me.mvarSceneName Is Nothing Then Me.mvarSceneName = ""
            Return mvarSceneName
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then Me.mvarSceneName = "" : Exit Property
            If String.IsNullOrEmpty(value.Trim) Then Me.mvarSceneName = "" : Exit Property
            Me.mvarSceneName = value.Trim
        End Set
    End Property


    Public Climate_Control_Setback As Byte

    '3/6/2011
    Friend mvarSomeType As Byte
    Friend mvarSomeSubType As Byte
    Friend mvarSomeScale As Byte

    Private mvarScaleSet As Boolean = False
    Public Property ScaleSet() As Boolean
        Get
            Return mvarScaleSet
        End Get
        Set(ByVal value As Boolean)
            mvarScaleSet = value
        End Set
    End Property

    '2/6/2012
    Friend mvarNotificationEventTypes As List(Of Byte)

    Public Sensor_Multilevel_Types() As Integer
    Public Sensor_Alarm_Types() As Integer

    Private mvarSupport() As UShort

    '18/4/2012
    Public Property Support_UShort() As UShort()
        Get
            ' Returns the stored array itself, not a copy, so changes made by the caller show up
            ' in this object and in Support_Byte.
            Return mvarSupport
        End Get
        Set(ByVal value As UShort())
            mvarSupport = value
        End Set
    End Property

    ''' <summary>
    ''' Byte view of the same array. Nothing or an empty array reads as Nothing. {3, 5} reads as {3,
    ''' 5}, while any element above 255, such as 300, makes Convert.ToByte throw OverflowException.
    ''' </summary>
    Public Property Support_Byte() As Byte()
        Get
            If Me.mvarSupport Is Nothing Then
                Dim z() As Byte = Nothing
                Return z
            End If
            If Me.mvarSupport.Length < 1 Then
                Dim z() As Byte = Nothing
                Return z
            End If

            Dim y As New List(Of Byte)
            For i As Integer = 0 To Me.mvarSupport.Length - 1
                y.Add(Convert.ToByte(Me.mvarSupport(i)))
            Next
            Return y.ToArray
        End Get
        Set(ByVal value As Byte())
            ' Nothing and empty arrays both clear the storage to Nothing, so an empty array is
            ' never kept. Other bytes are widened one by one into a new UShort array.
            If value Is Nothing Then
                Me.mvarSupport = Nothing
                Exit Property
            End If

            If value.Length < 1 Then
                Me.mvarSupport = Nothing
                Exit Property
            End If

            Dim y As New List(Of UShort)
            For i As Integer = 0 To value.Length - 1
                y.Add(value(i))
            Next
            Me.mvarSupport = y.ToArray
        End Set
    End Property
    Friend Alarm_Types() As Byte

    Friend ScaleText As String = ""

    Friend AdditionalDisplayData() As String

    Public LevelChangeStart As Date
    Public LevelChangeDecrease As Boolean
    Public LevelChangeStartLevel As Integer
    Public LevelChangeIgnoreStart As Boolean = True
    Public DimmingDuration As Byte = &HFF
    Public LevelChangeStartLevelOption50 As Boolean = True
    Public SimpleAVSeqNumber As Byte = 1

End Class

''' <summary>
''' HomeSeer interface holder: version 1.0
''' </summary>
''' <remarks></remarks>
<System.Serializable()> _
Friend Class clsZWaveDataSTORAGE

#Region "fields"

    ''' <summary>
    ''' Constant 1.0 for this holder. It is Serializable, so field names and types fix which stored
    ''' data can be read back. It carries manufacturer, association, wake-up, multi-channel and
    ''' security fields that clsZWaveDataSTORAGE_2dot0 lacks.
    ''' </summary>
    Public ReadOnly Property Version() As Double
        Get
            Return 1.0
        End Get
    End Property

    Public dvRef As Integer

    Friend Dirty As Boolean

    Friend Relationship As HomeSeerAPI.Enums.eRelationship = -1
    Friend HomeIDRaw(3) As Byte

    Friend mvarNodeID As Byte

    Public CCBasic As Boolean

    Friend CommandClass As Byte
    Public GotCCVersion As Boolean
    Friend CommandClass_Version As Byte
    Friend CommandClass_Instance As Integer

    Friend Neighbor_Info As Byte()
    Friend Neighbor_Info_Updated As Date


    Private mvarMeterSupport As clsMETER_SUPPORTED = Nothing
    Public Property Meter_Support_Obj() As clsMETER_SUPPORTED
        Get
            Return mvarMeterSupport
        End Get
        Set(ByVal value As clsMETER_SUPPORTED)
            mvarMeterSupport = value
        End Set
    End Property
    Public Meter_Energy_Rate As Single



    Private mvarMFGID As Integer
    Private mvarProdID As UShort
    Private mvarProdType As UShort

    Public Property Manufacturer_ID() As Integer
        Get
            Return mvarMFGID
        End Get
        Set(ByVal value As Integer)
            mvarMFGID = value
        End Set
    End Property

    Public Property Manufacturer_Prod_ID() As UShort
        Get
            Return mvarProdID
        End Get
        Set(ByVal value As UShort)
            mvarProdID = value
        End Set
    End Property

    Public Property Manufacturer_Prod_Type() As UShort
        Get
            Return mvarProdType
        End Get
        Set(ByVal value As UShort)
            mvarProdType = value
        End Set
    End Property


    Private mvarZWave_Node_Version As String = ""
    ''' <summary>
    ''' Nothing becomes "", but unlike SceneName the value is not trimmed, so whitespace is kept as
    ''' given.
    ''' </summary>
    Public Property Node_Version() As String
        Get
            If Me.mvarZWave_Node_Version Is Nothing Then Me.mvarZWave_Node_Version = ""
            Return mvarZWave_Node_Version
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then Me.mvarZWave_Node_Version = "" : Exit Property
            Me.mvarZWave_Node_Version = value
        End Set
    End Property
    Friend Node_Name_Retrieved As String = ""
    Friend Node_Location_Retrieved As String = ""


    Private mvarPollrate As Integer
    ''' <summary>
    ''' Clamps negative rates to 0, as in the 2.0 holder.
    ''' </summary>
    Public Property PollRate() As Integer
        Get
            Return mvarPollrate
        End Get
        Set(ByVal value As Integer)
            If value < 0 Then value = 0
            mvarPollrate = value
        End Set
    End Property
    Public PollCounter As Integer
    Public Poll_Failures As Integer
    Private mvarPollChanges As List(Of Class_NoObfuscation.PollChange)
    ''' <summary>
    ''' Same lazy creation as the 2.0 holder, so the list is never Nothing.
    ''' </summary>
    Public Property PollChanges() As List(Of Class_NoObfuscation.PollChange)
        Get
            If Me.mvarPollChanges Is Nothing Then Me.mvarPollChanges = New List(Of Class_NoObfuscation.PollChange)()
            Return Me.mvarPollChanges
        End Get
        Set(ByVal value As List(Of Class_NoObfuscation.PollChange))
            Me.mvarPollChanges = value
            If Me.mvarPollChanges Is Nothing Then Me.mvarPollChanges = New List(Of Class_NoObfuscation.PollChange)()
        End Set
    End Property

    Friend User_Codes_Count As Integer
    Friend Door_Lock_Logging_Max_Records As Short


    Public Scene_Button As Byte
    Friend Scene As clsZWScene
    Private mvarSceneName As String = ""
    ''' <summary>
    ''' Trims the name and maps Nothing or blank input to "", as in the 2.0 holder.
    ''' </summary>
    Friend Property SceneName() As String
        Get
            If Me.mvarSceneName Is Nothing Then Me.mvarSceneName = ""
            Return mvarSceneName
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then Me.mvarSceneName = "" : Exit Property
            If String.IsNullOrEmpty(value.Trim) Then Me.mvarSceneName = "" : Exit Property
            Me.mvarSceneName = value.Trim
        End Set
    End Property


    Public Climate_Control_Setback As Byte

    '3/6/2011
    Friend mvarSomeType As Byte
    Friend mvarSomeSubType As Byte
    Friend mvarSomeScale As Byte

    Private mvarScaleSet As Boolean = False
    Public Property ScaleSet() As Boolean
        Get
            Return mvarScaleSet
        End Get
        Set(ByVal value As Boolean)
            mvarScaleSet = value
        End Set
    End Property

    '2/6/2012
    Friend mvarNotificationEventTypes As List(Of Byte)

    Public Sensor_Multilevel_Types() As Integer
    Public Sensor_Alarm_Types() As Integer

    Public Multi_Channel_Endpoint_Caps As List(Of Class_NoObfuscation.MCPacketSTORAGE)
    Public Multi_Instance_Info As Class_NoObfuscation.MIPacketSTORAGE

    Private mvarSupport() As UShort

    '18/4/2012
    Public Property Support_UShort() As UShort()
        Get
            Return mvarSupport
        End Get
        Set(ByVal value As UShort())
            mvarSupport = value
        End Set
    End Property

    ''' <summary>
    ''' Follows the same conversion rules as the 2.0 holder: nothing or empty gives Nothing, and
    ''' elements above 255 throw on read.
    ''' </summary>
    Public Property Support_Byte() As Byte()
        Get
            If Me.mvarSupport Is Nothing Then
                Dim z() As Byte = Nothing
                Return z
            End If
            If Me.mvarSupport.Length < 1 Then
                Dim z() As Byte = Nothing
                Return z
            End If

            Dim y As New List(Of Byte)
            For i As Integer = 0 To Me.mvarSupport.Length - 1
                y.Add(Convert.ToByte(Me.mvarSupport(i)))
            Next
            Return y.ToArray
        End Get
        Set(ByVal value As Byte())
            If value Is Nothing Then
                Me.mvarSupport = Nothing
                Exit Property
            End If

            If value.Length < 1 Then
                Me.mvarSupport = Nothing
                Exit Property
            End If

            Dim y As New List(Of UShort)
            For i As Integer = 0 To value.Length - 1
                y.Add(value(i))
            Next
            Me.mvarSupport = y.ToArray
        End Set
    End Property

    Friend Alarm_Types() As Byte
    Friend WakeUp_Support As ZW_ConstantsEnums.strWakeUp_Supported
    Friend WakeUp_CQ_Storage As List(Of Byte())

    ''' <summary>
    ''' Associations starts non-null. The getter still re-creates it, because deserialization does
    ''' not run this constructor and a stored null would otherwise survive.
    ''' </summary>
    Public Sub New()
        mvarAssociations = New Class_NoObfuscation.clsAssInformationV2()
    End Sub

    Private mvarAssociations As Class_NoObfuscation.clsAssInformationV2
    ''' <summary>
    ''' Never returns Nothing: a missing value is replaced with a new empty holder on read, though
    ''' the setter itself accepts Nothing.
    ''' </summary>
    Friend Property Associations() As Class_NoObfuscation.clsAssInformationV2
        Get
            If mvarAssociations Is Nothing Then mvarAssociations = New Class_NoObfuscation.clsAssInformationV2
            Return mvarAssociations
        End Get
        Set(ByVal value As Class_NoObfuscation.clsAssInformationV2)
            mvarAssociations = value
        End Set
    End Property

    Friend ScaleText As String = ""

    Friend AdditionalDisplayData() As String
    Public Set_Remote_Interface As Boolean = False

#End Region

    Public IgnorantNonListener As Boolean

    Public LevelChangeStart As Date
    Public LevelChangeDecrease As Boolean
    Public LevelChangeStartLevel As Integer
    Public LevelChangeIgnoreStart As Boolean = True
    Public DimmingDuration As Byte = &HFF
    Public LevelChangeStartLevelOption50 As Boolean = True
    Public SimpleAVSeqNumber As Byte = 1

    Public SecuritySchemeDone As Boolean = False

End Class

#End Region

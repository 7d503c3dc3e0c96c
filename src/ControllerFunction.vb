' Runs one long Z-Wave controller operation on a background thread and exposes its progress and
' outcome through public fields. The operation can be an add, remove, replicate, backup, restore,
' move, erase, sync, optimize, connectivity test, rescan or interface restart. A caller sets
' APITarget, Func and any inputs such as BRFilename or a raw HomeID, then calls Start. It then
' polls Running, Status.TakeNew, Result and ErrorString, and may set Abort to ask for
' cancellation. Start launches ZWave_ControllerFunctions_Main, which refuses to run beside another
' operation through the shared ZWave_Controller_OnlyOne flag, dispatches on Func to one worker
' method, then saves the main and target networks to the database. The add, remove and replicate
' workers follow one pattern: start a clsAddRemReplicate request, wait through WaitForARROStart
' for the controller to accept it, then poll its response every 50 to 100 ms while watching Abort,
' a timeout and several error flags.
Imports HomeSeerAPI
Imports System.Threading

''' <summary>
''' Holds both the request and the live state of a single operation, so one instance serves one
''' Start. Start does not reset Result, Abort, ErrorString, Started or the Status lines, so a reused
''' instance begins with whatever the previous run left there.
''' </summary>
<Serializable()> Friend Class ControllerFunction
    ''' <summary>
    ''' The interface the operation acts on. Start refuses to run unless this and its gZWave object
    ''' are set, and derives APIMain from gZWave.ZWMain, so it must be assigned before Start.
    ''' </summary>
    Public APITarget As ZWaveAPI = Nothing
    ''' <summary>
    ''' The main interface of the target's network, filled only by Start. Sync uses it as the source
    ''' of network data. After any worker returns, the dispatcher also saves its network to the
    ''' database.
    ''' </summary>
    Private APIMain As ZWaveAPI = Nothing
    ''' <summary>
    ''' Set when the worker thread begins and set again by most workers once their checks pass. It
    ''' marks when the real work started.
    ''' </summary>
    Public Started As Date = Date.MinValue
    ''' <summary>
    ''' Selects the worker. aa_No_Action makes Start fail. The dispatcher also refuses the group
    ''' values bb_Devices, cc_Optimize, dd_Replicate, ee_Sync, ff_Network and gg_Interface. Several
    ''' workers branch on it again, for example to choose between add-node and replicate-send
    ''' messages or abort requests.
    ''' </summary>
    Public Func As ZW_ControllerConst.enumMM = ZW_ControllerConst.enumMM.aa_No_Action
    Public Status As New _Status
    ''' <summary>
    ''' The last error text for the caller. It may still be Nothing. ErrorAcknowledged and the
    ''' restart workers treat Nothing or whitespace as no error and turn Nothing into an empty
    ''' string before testing it.
    ''' </summary>
    Public ErrorString As String
    Public Result As Boolean = False
    ''' <summary>
    ''' Set from outside to request cancellation. The add, remove, replicate and connectivity loops
    ''' poll it on every pass, and Optimize reads it once before starting. Some workers also set it
    ''' themselves after a failure they detected. In Create_Inclusion this sends the next loop pass
    ''' into the abort handling.
    ''' </summary>
    Public Abort As Boolean = False
    ''' <summary>
    ''' Time of the last throttled progress message. Date.MinValue means none yet, which makes the
    ''' next CheckMessage return True. The dispatcher resets it before calling a worker.
    ''' </summary>
    Public ControllerMsgTime As Date = Date.MinValue
    ''' <summary>
    ''' The last time progress was seen. Workers refresh it as the controller reports steps.
    ''' Create_Inclusion compares it with Op_Timeout to cancel after a stretch with no activity; the
    ''' other polling loops time out on total elapsed time instead.
    ''' </summary>
    Public OperationTime As Date = Date.MinValue
    ''' <summary>
    ''' A file name inside the Data\Z-Wave folder under gExePath. Backup treats it as optional:
    ''' blank means a generated name. Restore requires it and trims spaces before use.
    ''' </summary>
    Public BRFilename As String = ""
    ''' <summary>
    ''' Raw four-byte HomeID of the network that ff_Network_MoveNet moves the target interface into.
    ''' The caller sets it before Start.
    ''' </summary>
    Public MoveToHomeIDRaw() As Byte = {0, 0, 0, 0}
    ''' <summary>
    ''' Raw four-byte HomeID of the network whose SUC/SIS interface adds the target as an inclusion
    ''' controller in ff_Network_Create_Inclusion.
    ''' </summary>
    Public CreateInclusionOnIDRaw() As Byte = {0, 0, 0, 0}
    ''' <summary>
    ''' The worker thread created by Start. Running reads it.
    ''' </summary>
    Public MyThread As System.Threading.Thread = Nothing
    Public CooperController As Boolean = False
    ''' <summary>
    ''' Time limit for the polling loops, 120 s by default. The dispatcher raises it to 4 minutes
    ''' for add-node, replicate-send, shift-primary and import or full rescan, and to 5 minutes for
    ''' create-inclusion. Timeout messages print only its Minutes component, so 120 s reads as 2 and
    ''' 300 s as 5.
    ''' </summary>
    Friend Op_Timeout As New TimeSpan(0, 0, 120)
    Friend SPIF As clsSmallProcInterfaceReassign = Nothing
    ''' <summary>
    ''' Shared by all instances, so the dispatcher's test-and-set of the global
    ''' ZWave_Controller_OnlyOne flag is atomic even between threads of different instances.
    ''' </summary>
    Private Shared ReadOnly OnlyOneLock As New Object
    ''' <summary>
    ''' Set by the scan and include workers when they refuse to run because CreatingDevices is
    ''' already True. The dispatcher then leaves CreatingDevices as it is, instead of clearing a
    ''' flag that another synchronization holds.
    ''' </summary>
    Private KeepCreatingDevices As Boolean = False
    ''' <summary>
    ''' This receives progress lines, many of them built with HTML font tags. Add passes each
    ''' one through StripHTML first and keeps it until the page takes it (TakeNew).
    ''' </summary>
    Public Class _Status
        ''' <summary>
        ''' Shared between the worker thread that adds lines and the thread that takes them, which
        ''' is why every access locks the list.
        ''' </summary>
        Private ReadOnly Lines As New List(Of String)
        Public Sub Add(msg As String)
            ' StripHTML runs before the lock is taken, so only the list append itself is inside
            ' the locked section.
            msg = StripHTML(msg, False)
            SyncLock Lines
                Lines.Add(msg)
            End SyncLock
        End Sub

        Public Sub Clear()
            SyncLock Lines
                Lines.Clear()
            End SyncLock
        End Sub

        ''' <summary>The lines added since the last call, each ended by a line break.</summary>
        Public Function TakeNew() As String
            SyncLock Lines
                ' Concatenating and clearing under one lock means a line added at the same moment
                ' ends up either in this result or in the next one, never in both and never in
                ' neither. For example, lines A and B give A<br>B<br>; an empty list gives an
                ' empty string.
                Dim s As String = String.Concat(Lines.Select(Function(l) l & "<br>"))
                Lines.Clear()
                Return s
            End SyncLock
        End Function
    End Class
    ''' <summary>
    ''' True only while the worker thread exists and has not finished. Before Start, or after Start
    ''' returned False, it is False.
    ''' </summary>
    Public ReadOnly Property Running() As Boolean
        Get
            If MyThread Is Nothing Then Return False
            Return MyThread.IsAlive
        End Get
    End Property
    ''' <summary>
    ''' Waits for a just-started add, remove or replicate request to be accepted. First it polls
    ''' every 200 ms for up to about 8 s until OpRet.FuncID is a defined FUNC enum value; if it
    ''' never becomes one, the method returns and leaves detection to the caller. Then it fetches
    ''' the response through API.Response and, while that is missing or not Started, polls again
    ''' every 200 ms for up to about 8 s. The whole wait can therefore last about 16 s. Exceptions
    ''' are swallowed, and every caller in this class re-checks FuncID afterwards.
    ''' </summary>
    Private Sub WaitForARROStart(ByRef ARRO As ZWaveAPI.clsAddRemReplicate, ByRef API As ZWaveAPI)
        Try
            If ARRO Is Nothing Then Exit Sub
            If API Is Nothing Then Exit Sub
            Dim tmr As Stopwatch = Nothing

            ' A defined FUNC value means the request has been given a function ID. Testing before
            ' the loop skips the stopwatch entirely when that has already happened.
            If Not [Enum].IsDefined(GetType(Zensys.ZWave.Enums.FUNC), ARRO.OpRet.FuncID) Then
                tmr = New Stopwatch
                tmr.Start()
                Do
                    If [Enum].IsDefined(GetType(Zensys.ZWave.Enums.FUNC), ARRO.OpRet.FuncID) Then Exit Do
                    Call DoWait(200)
                Loop Until tmr.ElapsedMilliseconds > 8000
            End If
            ' With no function ID after the first wait there is no response to look up, so the
            ' method leaves without touching OpResponse.
            If Not [Enum].IsDefined(GetType(Zensys.ZWave.Enums.FUNC), ARRO.OpRet.FuncID) Then Exit Sub
            ' The response is stored on the ARRO object, so the caller's polling loop starts from
            ' it.
            ARRO.OpResponse = API.Response(ARRO.OpRet)
            If ARRO.OpResponse Is Nothing OrElse
            Not ARRO.OpResponse.Started Then
                tmr = New Stopwatch
                tmr.Start()
                Do
                    ARRO.OpResponse = API.Response(ARRO.OpRet)
                    If ARRO.OpResponse IsNot Nothing AndAlso
                    ARRO.OpResponse.Started Then Exit Do
                    Call DoWait(200)
                Loop Until tmr.ElapsedMilliseconds > 8000
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Validates the references, resolves APIMain through the target's gZWave.ZWMain, and launches
    ''' the worker thread. A True return only means the thread was started; the operation's outcome
    ''' arrives later in Result and ErrorString. A False return leaves ErrorString naming the
    ''' missing reference, and no thread is created.
    ''' </summary>
    Friend Function Start() As Boolean
        If APITarget Is Nothing Then
            ErrorString = "ControllerFunction/Start cannot be called with Target API=Nothing"
            Return False
        End If
        If APITarget.gZWave Is Nothing Then
            ErrorString = "ControllerFunction/Start cannot be called with the interface's Z-Wave class object = Nothing"
            Return False
        End If
        Try
            APIMain = APITarget.gZWave.ZWMain
            If APIMain Is Nothing Then
                ErrorString = "ControllerFunction/Start cannot be called with the main interface of the target API=Nothing"
                Return False
            End If
            If APIMain.gZWave Is Nothing Then
                ErrorString = "ControllerFunction/Start cannot be called with the target API's main interface's Z-Wave class object = Nothing"
                Return False
            End If
        Catch ex As Exception
            ErrorString = "ControllerFunction/Start cannot be called: Error setting the Main interface=" & ex.Message
            Return False
        End Try
        ' Func is tested after the interface checks, so a missing interface is reported first even
        ' when Func is also unset.
        If Func = ZW_ControllerConst.enumMM.aa_No_Action Then
            ErrorString = "ControllerFunction/Start cannot be called without setting FUNC to a valid value."
            Return False
        End If
        MyThread = New Thread(AddressOf ZWave_ControllerFunctions_Main)
        ' The name combines the target's Unique value with GTS(), so repeated or concurrent worker
        ' threads can be told apart.
        MyThread.Name = "ZWave_ControllerFunc_" & APITarget.Unique & "_" & GTS()
        MyThread.Start()
        Return True
    End Function
    ''' <summary>
    ''' Throttles repeated progress messages. It returns True on the first call after
    ''' ControllerMsgTime was reset to Date.MinValue, then at most once per 10 s (more than 9999
    ''' ms). Each True restarts the window. In a 50 ms polling loop that is one True about every 200
    ''' passes.
    ''' </summary>
    Friend Function CheckMessage() As Boolean
        If ControllerMsgTime = Date.MinValue Then
            ControllerMsgTime = Date.Now
            Return True
        End If
        If Date.Now.Subtract(ControllerMsgTime).TotalMilliseconds > 9999 Then
            ControllerMsgTime = Date.Now
            Return True
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' Thread entry point. It checks the global busy flag, that both interfaces are fully
    ''' initialized, and that Func names a concrete action. It then takes the busy flag under
    ''' OnlyOneLock and dispatches to one worker. Failures before the lock leave the flag untouched,
    ''' because this instance does not own it yet.
    ''' </summary>
    Private Sub ZWave_ControllerFunctions_Main()
        Dim IFS As clsZWDataManager.clsZWStuff = Nothing
        Started = Date.Now
        ' This check runs without the lock, so a busy network is reported before the slower
        ' InitFull checks. The deciding check is repeated under OnlyOneLock below.
        If ZWave_Controller_OnlyOne Then
            Result = False
            ErrorString = "The Z-Wave class/network already has a controller function going on."
            Exit Sub
        End If
        If Not APITarget.InitFull Then
            ErrorString = "Error - Your target Z-Wave interface did not fully initialize or is not functioning properly."
            Result = False
            Exit Sub
        End If
        If Not APIMain.InitFull Then
            ErrorString = "Error - Your main Z-Wave interface did not fully initialize or is not functioning properly."
            Result = False
            Exit Sub
        End If
        Select Case Func
            ' These values name groups of actions rather than actions, so the dispatcher has
            ' nothing to run for them.
            Case ZW_ControllerConst.enumMM.aa_No_Action, ZW_ControllerConst.enumMM.bb_Devices, ZW_ControllerConst.enumMM.cc_Optimize, ZW_ControllerConst.enumMM.dd_Replicate, ZW_ControllerConst.enumMM.ee_Sync, ZW_ControllerConst.enumMM.ff_Network, ZW_ControllerConst.enumMM.gg_Interface
                Result = False
                ErrorString = "The action (" & Func.ToString() & ") is invalid."
                Exit Sub
        End Select

        Try
            ' Testing and setting under one shared lock means two instances cannot both see the
            ' flag clear. Exit Sub inside the SyncLock releases the lock and leaves the flag set,
            ' because it belongs to the operation already running.
            SyncLock OnlyOneLock
                If ZWave_Controller_OnlyOne Then
                    Result = False
                    ErrorString = "The Z-Wave class/network already has a controller function going on."
                    Exit Sub
                End If
                ZWave_Controller_OnlyOne = True
            End SyncLock
            KeepCreatingDevices = False

            Dim Success As Boolean = False

            ' Resetting ControllerMsgTime makes the worker's first CheckMessage return True, so
            ' its first throttled message appears at once.
            If APITarget IsNot Nothing Then
                ControllerMsgTime = Date.MinValue
            End If
            ' Each case calls one worker, and long operations get a larger Op_Timeout first. The
            ' secure and unsecure add cases reach the same code: the unsecure variant only
            ' delegates, and its difference is applied inside the shared worker.
            Select Case Func
                Case ZW_ControllerConst.enumMM.bb_Include_Button
                    ZWave_ControllerFunctions_Include_Button()
                Case ZW_ControllerConst.enumMM.bb_Add_Node
                    Op_Timeout = New TimeSpan(0, 4, 0)
                    ZWave_ControllerFunctions_Replicate_Send_or_Add_Node()
                Case ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure
                    Op_Timeout = New TimeSpan(0, 4, 0)
                    ZWave_ControllerFunctions_Replicate_Send_or_Add_Node_Unsecurely()
                Case ZW_ControllerConst.enumMM.bb_Remove_Node
                    ZWave_ControllerFunctions_RemoveNode()
                Case ZW_ControllerConst.enumMM.bb_Import_Scan, ZW_ControllerConst.enumMM.bb_Rescan_Light, ZW_ControllerConst.enumMM.bb_Rescan_Full
                    ' Light rescan keeps the 120 s default, while import and full rescan get 4
                    ' minutes.
                    If Func = ZW_ControllerConst.enumMM.bb_Import_Scan Or Func = ZW_ControllerConst.enumMM.bb_Rescan_Full Then
                        Op_Timeout = New TimeSpan(0, 4, 0)
                    End If

                    ZWave_ControllerFunctions_Scan_ReScan()
                Case ZW_ControllerConst.enumMM.dd_Replicate_Send, ZW_ControllerConst.enumMM.dd_Replicate_Shift_Primary
                    Op_Timeout = New TimeSpan(0, 4, 0)
                    ZWave_ControllerFunctions_Replicate_Send_or_Add_Node()
                Case ZW_ControllerConst.enumMM.dd_Replicate_Receive
                    ZWave_ControllerFunctions_Replicate_Receive()
                Case ZW_ControllerConst.enumMM.cc_Optimize_Network, ZW_ControllerConst.enumMM.cc_Optimize_Network_Full
                    ZWave_ControllerFunctions_Optimize()
                Case ZW_ControllerConst.enumMM.cc_Test_Connectivity
                    ZWave_ControllerFunctions_Test_Connectivity()
                Case ZW_ControllerConst.enumMM.ee_Sync_All, ZW_ControllerConst.enumMM.ee_Sync_Single_IFace
                    ZWave_ControllerFunctions_Sync()
                Case ZW_ControllerConst.enumMM.ff_Network_Backup
                    ZWave_ControllerFunctions_Network_Backup()
                Case ZW_ControllerConst.enumMM.ff_Network_Restore
                    ZWave_ControllerFunctions_Network_Restore()
                Case ZW_ControllerConst.enumMM.ff_Network_MoveNet
                    ZWave_ControllerFunctions_Network_Move()
                Case ZW_ControllerConst.enumMM.ff_Network_Create_Inclusion
                    Op_Timeout = New TimeSpan(0, 5, 0)
                    ZWave_ControllerFunctions_Network_Create_Inclusion()
                Case ZW_ControllerConst.enumMM.ff_Network_Erase
                    ZWave_ControllerFunctions_Network_Erase()
                Case ZW_ControllerConst.enumMM.gg_Interface_Restart_Single, ZW_ControllerConst.enumMM.gg_Interface_Restart_All_Network, ZW_ControllerConst.enumMM.gg_Interface_Restart_All
                    ZWave_ControllerFunctions_Restart()
                ' Any value not listed above, including ones added to the enum later, lands here
                ' and fails with Result False.
                Case Else
                    ErrorString = "Error - This page was called without a valid function value - cannot continue."
                    Status.Add("Error - This Z-Wave Controller Function was called without a valid function value - cannot continue.")
                    Result = False
            End Select
            ' After any worker, the main network is saved when it has a valid HomeID. Exceptions
            ' are swallowed here.
            Try
                If APIMain IsNot Nothing Then
                    If APIMain.ValidHomeID AndAlso APIMain.MyNetwork IsNot Nothing Then
                        DoDBConfigItem(DBDoWhat.SaveZWNetwork, APIMain.MyNetwork, 0)
                    End If
                End If
            Catch ex As Exception
                ' ** ignore any problem here - log already has error
            End Try
            ' The target network is saved the same way. When APITarget and APIMain are the same
            ' interface, both blocks run, so the network is saved twice.
            Try
                If APITarget IsNot Nothing Then
                    If APITarget.ValidHomeID AndAlso APITarget.MyNetwork IsNot Nothing Then
                        DoDBConfigItem(DBDoWhat.SaveZWNetwork, APITarget.MyNetwork, 0)
                    End If
                End If
            Catch ex As Exception
                ' ** ignore any problem here - log already has error
            End Try
        Catch ex As Exception
            ErrorString = "Exception in Z-Wave Controller Function - cannot continue: (" & Erl() & ")=" & ex.Message
            Result = False
            LogError(ErrorString)
        End Try

        ' The flags are cleared here only when the target still has its gZWave object. The
        ' called operation has already cleared them itself. CreatingDevices is kept when a
        ' scan or include was refused because another synchronization holds it.
        If APITarget IsNot Nothing Then
            ' If the worker dropped the target's gZWave object, the flags are left to whatever the
            ' worker set at its own end.
            If APITarget.gZWave IsNot Nothing Then
                If Not KeepCreatingDevices Then CreatingDevices = False
                ZWave_Controller_OnlyOne = False
            End If
        End If
    End Sub
    ''' <summary>
    ''' Soft-resets one interface, every interface of the target's network, or every interface of
    ''' every known network, according to Func. After each reset it waits SOFT_RESET_TIME and, for
    ''' all but two interface models, rereads controller info with one retry. In the multi-interface
    ''' modes a failed reread is written to ErrorString but the loop goes on, so ErrorString keeps
    ''' the last failure and Result is False if any occurred. Interfaces whose InitCOM is False are
    ''' reported in orange and skipped.
    ''' </summary>
    Private Sub ZWave_ControllerFunctions_Restart()
        Dim RestartCount As Integer = 0
        Dim IFS As clsZWDataManager.clsZWStuff = Nothing
        Try
            Started = Date.Now
            OperationTime = Date.Now

            If Func = ZW_ControllerConst.enumMM.gg_Interface_Restart_Single Then
                Status.Add("Restarting the interface - please wait...")
                APITarget.FUNC_ID_SERIAL_API_SOFT_RESET()
                Status.Add("Restart is Complete.  Getting controller information.")
                ' The wait comes after the Complete message, so the controller is given
                ' SOFT_RESET_TIME to come back before it is queried.
                Call DoWait(APITarget.SOFT_RESET_TIME)

                ' The empty Then branch means these two models are not queried after the reset and
                ' count as finished once the wait is over.
                If APITarget.gInterface.ZModel = ZW_ConstantsEnums.ZwaveInterfaceModel.COOPER_ASPIRE_USB Or
                APITarget.gInterface.ZModel = ZW_ConstantsEnums.ZwaveInterfaceModel.SIGMA_UZB Then

                Else
                    If APITarget.GetControllerInfo_SimpleUpdate(True, 0) = False Then
                        Status.Add("Get controller information failed - 2nd attempt starting...")
                        ' A second failure ends the single restart with Result False. Exit Try
                        ' skips the success test below.
                        If APITarget.GetControllerInfo_SimpleUpdate(True, 0) = False Then
                            ErrorString = "After reset, failed to get the controller data for " & APITarget.gFriendlyName
                            Result = False
                            Exit Try
                        End If
                    End If
                End If
                Status.Add("Finished restarting interface " & APITarget.gFriendlyName)
                ' Result is derived from ErrorString rather than tracked separately: Nothing or
                ' blank text means success.
                If ErrorString Is Nothing Then ErrorString = ""
                If ErrorString.Trim = "" Then
                    Result = True
                Else
                    Result = False
                End If
                Exit Try
            Else
                ' ** get the InterfaceStuff object
                Dim API As ZWaveAPI = Nothing
                IFS = Nothing
                Try
                    ' Interfaces are grouped per HomeID in DM. Without a group for the target's
                    ' HomeID there is nothing to reset, and an exception in the lookup is treated
                    ' the same way.
                    IFS = DM.IFStuff_Get(APITarget.CTRL_HomeID)
                Catch ex As Exception
                    IFS = Nothing
                End Try

                If IFS Is Nothing Then
                    Status.Add(Web_UI_Util.HTML_StartFont("#FF0000") & "Interface " & APITarget.gFriendlyName & " was not found in the Z-Wave class and interface storage - this function cannot continue.</font>")
                    ErrorString = Web_UI_Util.HTML_StartFont("#FF0000") & "Interface " & APITarget.gFriendlyName & " was not found in the Z-Wave class and interface storage - this function cannot continue.</font>"
                    Result = False
                    Exit Try
                End If

                If Func = ZW_ControllerConst.enumMM.gg_Interface_Restart_All_Network Then
                    If IFS.IFace_Count > 0 Then
                        ' IFace_Count_MinusOne is the last index, so the loop covers indexes 0 to
                        ' Count-1.
                        For i As Integer = 0 To IFS.IFace_Count_MinusOne
                            API = IFS.IFace_Get_ByIndex(i)
                            If API Is Nothing Then Continue For
                            If API.InitCOM = False Then
                                Status.Add(Web_UI_Util.HTML_StartFont("#D58000") & "<b>Interface/controller " & API.gFriendlyName & " is not initialized and cannot be reset.</b></font>")
                            Else
                                Status.Add("Restarting interface " & API.gFriendlyName & " - please wait...")
                                ' RestartCount counts only interfaces actually reset. A network
                                ' whose interfaces all lack InitCOM ends with the notice below,
                                ' yet still with Result True if ErrorString stayed blank.
                                RestartCount += 1
                                API.FUNC_ID_SERIAL_API_SOFT_RESET()
                                Status.Add("Restart is Complete for " & API.gFriendlyName & ".  Getting controller information.")
                                Call DoWait(API.SOFT_RESET_TIME)

                                If API.gInterface.ZModel = ZW_ConstantsEnums.ZwaveInterfaceModel.COOPER_ASPIRE_USB Or
                                API.gInterface.ZModel = ZW_ConstantsEnums.ZwaveInterfaceModel.SIGMA_UZB Then

                                Else
                                    If API.GetControllerInfo_SimpleUpdate(True, 0) = False Then
                                        Status.Add("Get controller information for " & API.gFriendlyName & " failed - 2nd attempt starting...")
                                        If API.GetControllerInfo_SimpleUpdate(True, 0) = False Then
                                            ' The failure is recorded and the loop moves on to the
                                            ' next interface. Each later failure replaces the
                                            ' text, so only the last one remains.
                                            ErrorString = "After reset, failed to get the controller data for " & API.gFriendlyName
                                        End If
                                    End If
                                End If

                            End If
                        Next
                    End If
                    If RestartCount = 0 Then
                        Status.Add("No interfaces were found or found communicating to be reset.")
                    End If
                    Status.Add("Finished restarting all interfaces.")
                    If ErrorString Is Nothing Then ErrorString = ""
                    If ErrorString.Trim = "" Then
                        Result = True
                    Else
                        Result = False
                    End If
                    Exit Try
                Else
                    ' ** do ALL
                    API = Nothing
                    Dim MYN As clsZWNetwork_V3dot0 = Nothing
                    ' All-networks mode walks every network in DM that has a gZWave object and
                    ' looks up that network's interface group by its own HomeID. A network without
                    ' a group is skipped silently.
                    If DM.Network_Count > 0 Then
                        If DM.Network_Get_All IsNot Nothing Then
                            For Each MYN In DM.Network_Get_All
                                If MYN Is Nothing Then Continue For
                                If MYN.gZWave Is Nothing Then Continue For
                                IFS = Nothing
                                Try
                                    IFS = DM.IFStuff_Get(MYN.HomeID)
                                Catch ex As Exception
                                    IFS = Nothing
                                End Try
                                If IFS IsNot Nothing Then
                                    If IFS.IFace_Count > 0 Then
                                        For i As Integer = 0 To IFS.IFace_Count_MinusOne
                                            API = IFS.IFace_Get_ByIndex(i)
                                            If API Is Nothing Then Continue For
                                            If API.InitCOM = False Then
                                                Status.Add(Web_UI_Util.HTML_StartFont("#D58000") & "<b>Interface/controller " & API.gFriendlyName & " is not initialized and cannot be reset.</b></font>")
                                            Else
                                                Status.Add("Restarting interface " & API.gFriendlyName & " - please wait...")
                                                RestartCount += 1
                                                API.FUNC_ID_SERIAL_API_SOFT_RESET()
                                                Status.Add("Restart is Complete for " & API.gFriendlyName & ".  Getting controller information.")
                                                Call DoWait(API.SOFT_RESET_TIME)

                                                If API.gInterface.ZModel = ZW_ConstantsEnums.ZwaveInterfaceModel.COOPER_ASPIRE_USB Or
                                                API.gInterface.ZModel = ZW_ConstantsEnums.ZwaveInterfaceModel.SIGMA_UZB Then

                                                Else
                                                    If API.GetControllerInfo_SimpleUpdate(True, 0) = False Then
                                                        Status.Add("Get controller information for " & API.gFriendlyName & " failed - 2nd attempt starting...")
                                                        If API.GetControllerInfo_SimpleUpdate(True, 0) = False Then
                                                            ErrorString = "After reset, failed to get the controller data for " & API.gFriendlyName
                                                        End If
                                                    End If
                                                End If

                                            End If
                                        Next
                                    End If
                                End If

                            Next
                        End If
                    End If
                    If RestartCount = 0 Then
                        Status.Add("No interfaces were found or found communicating to be reset.")
                    End If
                    Status.Add("Finished restarting all interfaces.")
                    If ErrorString Is Nothing Then ErrorString = ""
                    If ErrorString.Trim = "" Then
                        Result = True
                    Else
                        Result = False
                    End If
                End If

            End If

        Catch ex As Exception
            ErrorString = "Exception in Z-Wave Controller Function Restart Controller - cannot continue: (" & Erl() & ")=" & ex.Message
            Result = False
            LogError(ErrorString)
        End Try

        ' Cleared here at the end of the worker, and then again by the dispatcher when the target
        ' still has its gZWave object.
        CreatingDevices = False
        ZWave_Controller_OnlyOne = False
    End Sub
    ''' <summary>
    ''' Erases the target controller. If no other fully initialized interface shares its HomeID,
    ''' every device record on that HomeID is first turned into a non-node. The logged warning gives
    ''' the reason: old devices could otherwise take on the identity of nodes added later under the
    ''' same network ID. EraseController then runs. On success the interface storage is re-verified;
    ''' on failure the controller is soft-reset and Result is False.
    ''' </summary>
    Public Sub ZWave_ControllerFunctions_Network_Erase()
        Try
            Started = Date.Now
            OperationTime = Date.Now


            APITarget.ControllerResetState = ZW_ControllerConst.Controller_Reset_States.NOT_RESET

            ' ** get the InterfaceStuff object
            Try

                Dim IFS As clsZWDataManager.clsZWStuff = Nothing
                IFS = DM.IFStuff_Get(APITarget.CTRL_HomeIDRaw)
                ' IsSingleInterface stays True when the group is missing or holds one interface.
                ' It turns False as soon as any other member reports InitFull, and members that
                ' are not fully initialized do not count.
                Dim IsSingleInterface As Boolean = True
                If IFS IsNot Nothing Then
                    If IFS.IFace_Count > 1 Then
                        Dim IFACEB As ZWaveAPI = Nothing
                        For i As Integer = 0 To IFS.IFace_Count_MinusOne
                            IFACEB = IFS.IFace_Get_ByIndex(i)
                            If IFACEB.Equals(APITarget) Then Continue For
                            If IFACEB.InitFull Then
                                IsSingleInterface = False
                                Exit For
                            End If
                        Next
                    End If
                End If

                ' Device records are reset only when no other interface on this HomeID is fully
                ' initialized; otherwise they are left as they are.
                If IsSingleInterface Then

                    ' ** set all entries to "non-node"
                    Dim d As clsZWaveDevice = Nothing
                    Dim AllDevices() As clsZWaveDevice = Nothing
                    AllDevices = DM.Device_Get_All
                    ' ** in case the node is included, we set it to a non-node
                    If AllDevices IsNot Nothing AndAlso AllDevices.Count > 0 Then
                        For Each d In AllDevices
                            If d Is Nothing Then
                            ElseIf d.HomeID = APITarget.CTRL_HomeID Then
                                d.SetNonNode(d.HomeIDRaw)
                            End If
                        Next
                    End If
                End If
            Catch ex As Exception
                ' A failure while resetting devices is only logged. The erase below still runs.
                LogError("Exception in an interface ERASE operation when trying to reset the Z-Wave device nodes - " &
                 "old devices may take on the identity of newly added nodes if the network ID is the same." & "  Exception=" & ex.Message)
            End Try
            Try
                ' EraseController receives the three flags and this object unchanged. Its Boolean
                ' return alone decides which branch runs.
                If APITarget.EraseController(True, False, True, Me) Then
                    Status.Add("Erase operation complete.")
                    Result = True
                    Try
                        DM.IFStuff_Verify()
                    Catch ex As Exception

                    End Try
                Else
                    ' On failure the controller is soft-reset and given SOFT_RESET_TIME before the
                    ' worker reports False.
                    Status.Add("The Erase operation may not have completed successfully.")
                    APITarget.FUNC_ID_SERIAL_API_SOFT_RESET()
                    DoWait(APITarget.SOFT_RESET_TIME)
                    Result = False
                End If
            Catch ex As Exception
                ErrorString = "Exception in Z-Wave Controller Function Erase (A) - cannot continue: =" & ex.Message
                Result = False
                LogError(ErrorString)
            End Try
        Catch ex As Exception
            ErrorString = "Exception in Z-Wave Controller Function Erase (B) - cannot continue: (" & Erl() & ")=" & ex.Message
            Result = False
            LogError(ErrorString)
        End Try

        CreatingDevices = False
        ZWave_Controller_OnlyOne = False
    End Sub
    ''' <summary>
    ''' Moves the target interface into another known network. First it checks that MoveToHomeIDRaw
    ''' is valid and names a network in DM with a working gZWave and main interface, and that this
    ''' network differs from the target's own, both by main interface and by HomeID. It then
    ''' refreshes the target's controller data, with one retry after 5 s, and saves a backup file of
    ''' the current network. Only after that does it call Move_This_Interface_to_Network.
    ''' </summary>
    Private Sub ZWave_ControllerFunctions_Network_Move()
        Try
            Started = Date.Now
            OperationTime = Date.Now
            Dim SW As Stopwatch = Nothing


            SW = New Stopwatch
            SW.Start()
            Try
                If clsZWDataManager.ValidHomeID(MoveToHomeIDRaw) = False Then
                    ErrorString = "The 'Move To' Network HomeID is not valid for the move."
                    Result = False
                    Exit Try
                End If
                Dim MyN As clsZWNetwork_V3dot0 = Nothing
                Try
                    ' A lookup exception is treated like an unknown network, giving the same error
                    ' message.
                    MyN = DM.Network_Get(MoveToHomeIDRaw)
                Catch ex As Exception
                    MyN = Nothing
                End Try
                If MyN Is Nothing Then
                    ErrorString = "The 'Move To' Network is not valid for the move."
                    Result = False
                    Exit Try
                End If
                If MyN.gZWave Is Nothing Then
                    ErrorString = "The 'Move To' Network Z-Wave application is not valid for the move."
                    Result = False
                    Exit Try
                End If
                If MyN.gZWave.ZWMain Is Nothing Then
                    ErrorString = "The 'Move To' Network Main Interface is not valid for the move."
                    Result = False
                    Exit Try
                End If
                If MyN.gZWave.ZWMain.Equals(APITarget) Then
                    ErrorString = "The 'Move To' Network main interface is the same as the current network."
                    Result = False
                    Exit Try
                End If
                If MyN.HomeID = APITarget.CTRL_HomeID Then
                    ErrorString = "The 'Move To' Network HomeID is the same as the current network."
                    Result = False
                    Exit Try
                End If
                Status.Add("Getting controller data from interface " & APITarget.gFriendlyName & " to update the network information to the most current available...")
                ' A second failure stops the move before any file is written or anything on the
                ' controller is changed.
                If APITarget.GetControllerInfo(True, True) = False Then
                    Status.Add("Getting controller data failed the first attempt - trying again in 5 seconds.")
                    DoWait(5000)
                    If APITarget.GetControllerInfo(True, True) = False Then
                        ErrorString = "Failed to get controller data from interface " & APITarget.gFriendlyName & ", cannot continue with move operation."
                        Result = False
                        Exit Try
                    End If
                End If
                Dim FN As String = ""
                ' If the default file name is already taken, a date-stamped variant is used, so an
                ' existing backup file is kept.
                FN = APITarget.Get_ZWave_Filename()
                If IO.File.Exists(FixPath(gExePath & "\Data\Z-Wave\" & FN)) Then
                    FN = APITarget.Get_ZWave_Filename_Append_Date()
                End If
                Status.Add("Saving network information to file: " & FixPath(gExePath & "\Data\Z-Wave\" & FN) & ".  Please wait...")
                ' The move is only attempted after SaveNodeInfoToFile reports success.
                If APITarget.SaveNodeInfoToFile(FixPath(gExePath & "\Data\Z-Wave\" & FN), Me) = False Then
                    Result = False
                    Exit Try
                End If


                Status.Add("Starting move operation...")
                ' The destination is passed by its HomeID, read from the network object found
                ' above, not from the raw bytes.
                If APITarget.Move_This_Interface_to_Network(Me, MyN.HomeID) = True Then
                    Status.Add("Move Operation Completed Successfully.")
                    Result = True
                Else
                    ' A failed move is only logged in red. Result is not set on this path and
                    ' ErrorString stays as it was.
                    Call LogInfo("The operation to move interface " & APITarget.gFriendlyName & " to another network FAILED.  Please check the interface.", Me, "#FF0000")
                End If
                Try
                    ' Interface storage is re-verified after the move attempt whether or not it
                    ' succeeded, since membership may have changed.
                    DM.IFStuff_Verify()
                Catch ex As Exception

                End Try
            Catch ex As Exception
                ErrorString = "Exception moving interface to network: " & ex.Message
                Result = False
            End Try
        Catch ex As Exception
            ErrorString = "Exception in Z-Wave Controller Function MOVE - cannot continue: (" & Erl() & ")=" & ex.Message
            Result = False
            LogError(ErrorString)
        End Try

        CreatingDevices = False
        ZWave_Controller_OnlyOne = False
    End Sub
    ''' <summary>
    ''' Restores node information from a backup file onto the target. Only an installer-library
    ''' interface or one with chip type value 5 is accepted. BRFilename must name an existing file
    ''' in the Data\Z-Wave folder under gExePath, after trimming spaces. Once
    ''' RestoreNodeInfoFromFile succeeds, the interface storage is re-verified and Result becomes
    ''' True.
    ''' </summary>
    Private Sub ZWave_ControllerFunctions_Network_Restore()
        Try
            ' The empty Then branch means the check passed; every other interface falls into Else
            ' and is refused.
            If APITarget.CTRL_IsInstaller Or APITarget.CTRL_ChipType = CType(5, Zensys.ZWave.Enums.ChipTypes) Then
            Else
                ErrorString = "Error - Your HomeSeer primary interface must be the INSTALLER library or a HomeSeer Z-NET interface to use this function."
                Result = False
                Exit Try
            End If
            Started = Date.Now
            OperationTime = Date.Now
            Try
                If BRFilename Is Nothing OrElse
                String.IsNullOrEmpty(BRFilename.Trim) Then
                    ErrorString = "Controller function to restore a network interface was started without the filename being set."
                    Result = False
                    Exit Try
                End If
                Status.Add("Checking file...")
                ' The same trimmed path is built for the existence test and for the restore. For
                ' example, a BRFilename of " net.ZWave " resolves to the Data\Z-Wave folder's
                ' net.ZWave, passed through FixPath.
                If IO.File.Exists(FixPath(gExePath & "\Data\Z-Wave\" & BRFilename.Trim)) Then
                Else
                    ErrorString = "Error, the file " & BRFilename & " was not found in " & FixPath(gExePath & "\Data\Z-Wave")
                    Result = False
                    Exit Try
                End If
                Status.Add("Starting restore operation.")

                ' A False return ends the worker with Result False. The reason is left to
                ' RestoreNodeInfoFromFile, which receives this object.
                If APITarget.RestoreNodeInfoFromFile(FixPath(gExePath & "\Data\Z-Wave\" & BRFilename.Trim), Me) = False Then
                    Result = False
                    Exit Try
                End If
                Try
                    DM.IFStuff_Verify()
                Catch ex As Exception

                End Try
                Status.Add("Done!")
                Result = True
            Catch ex As Exception
                ErrorString = "Exception saving network information to file: " & ex.Message
                Result = False
            End Try
        Catch ex As Exception
            ErrorString = "Exception in Z-Wave Controller Function Restore Network - cannot continue: (" & Erl() & ")=" & ex.Message
            Result = False
            LogError(ErrorString)
        End Try

        CreatingDevices = False
        ZWave_Controller_OnlyOne = False
    End Sub

    ''' <summary>
    ''' Writes the target's node information to a file in Data\Z-Wave, after refreshing controller
    ''' data with one retry after 5 s. With a blank BRFilename a generated name is used,
    ''' date-stamped if the plain name exists. With a given name, .ZWave is appended unless the
    ''' extension already is .zwave in any letter case, and an existing file of that name is deleted
    ''' first, so a user-named backup is replaced.
    ''' </summary>
    Private Sub ZWave_ControllerFunctions_Network_Backup()

        ' ** do not include auto-sync creating devices since it may be running
        ' ** in another thread and Z-Wave class lock is not in an outer scope
        Try

            Started = Date.Now
            OperationTime = Date.Now
            Try
                Status.Add("Getting controller data from interface " & APITarget.gFriendlyName & " to update the network information to the most current available...")
                If APITarget.GetControllerInfo(False, False) = False Then
                    Status.Add("Getting controller data failed the first attempt - trying again in 5 seconds.")
                    DoWait(5000)
                    ' A second refresh failure ends the backup with Result False and no file
                    ' written.
                    If APITarget.GetControllerInfo(False, False) = False Then
                        ErrorString = "Failed to get controller data from interface " & APITarget.gFriendlyName & ", cannot continue with sync operation."
                        Result = False
                        Exit Try
                    End If
                End If
                Dim FN As String = ""
                ' A Nothing name is turned into an empty string, so the blank test below can call
                ' Trim.
                If BRFilename Is Nothing Then BRFilename = ""
                FN = ""
                If BRFilename.Trim = "" Then
                    FN = APITarget.Get_ZWave_Filename()
                    If IO.File.Exists(FixPath(gExePath & "\Data\Z-Wave\" & FN)) Then
                        FN = APITarget.Get_ZWave_Filename_Append_Date()
                    End If
                Else
                    ' The given name is used without trimming, unlike the blank test above.
                    ' Examples: Home becomes Home.ZWave; Home.zwave is kept as it is; Home.bak
                    ' becomes Home.bak.ZWave, since GetExtension only sees the last extension.
                    FN = BRFilename
                    If System.IO.Path.GetExtension(FN).ToLower <> ".zwave" Then
                        FN &= ".ZWave"
                    End If
                    ' Deleting first means SaveNodeInfoToFile starts with no file of that name in
                    ' place.
                    If IO.File.Exists(FixPath(gExePath & "\Data\Z-Wave\" & FN)) Then
                        ' ** delete the old backup in this case
                        IO.File.Delete(FixPath(gExePath & "\Data\Z-Wave\" & FN))
                    End If
                End If
                Status.Add("Saving network information to file: " & FixPath(gExePath & "\Data\Z-Wave\" & FN) & ".  Please wait...")
                If APITarget.SaveNodeInfoToFile(FixPath(gExePath & "\Data\Z-Wave\" & FN), Me) = False Then
                    Result = False
                    Exit Try
                End If
                Status.Add("Done!")
                Result = True
            Catch ex As Exception
                ErrorString = "Exception saving network information to file: " & ex.Message
                Result = False
            End Try
        Catch ex As Exception
            ErrorString = "Exception in Z-Wave Controller Function Network Backup - cannot continue: (" & Erl() & ")=" & ex.Message
            Result = False
            LogError(ErrorString)
        End Try
        CreatingDevices = False
        ZWave_Controller_OnlyOne = False
    End Sub
    ''' <summary>
    ''' Brings other interfaces of a network up to date with its main interface. The main interface
    ''' must be SUC, SIS or primary and fully initialized. Its controller data is refreshed and
    ''' saved to a backup file first. For ee_Sync_Single_IFace only APITarget is handled: an
    ''' installer interface is backed up and then synchronized from the main, while an inclusion
    ''' controller asks the SIS for a network update. For ee_Sync_All each qualifying interface on
    ''' the network is processed, by network update when the main has chip type value 5 and is
    ''' SUC/SIS and by synchronizing installer interfaces otherwise, and the first failure stops the
    ''' run.
    ''' </summary>
    Private Sub ZWave_ControllerFunctions_Sync()
        Dim IFS As clsZWDataManager.clsZWStuff = Nothing

        ' ** do not include auto-sync creating devices since it may be running
        ' ** in another thread and Z-Wave class lock is not in an outer scope
        Try
            If APIMain.CTRL_IsSUCorSISorPrimary = False Then
                ErrorString = "Error - Your Main interface for this network must be the SUC, SIS, or primary controller to use this function."
                Result = False
                Exit Try
            End If
            If APIMain.gZWave Is Nothing Then
                ErrorString = "Error - The controller class for this Z-Wave network is not initialized."
                Result = False
                Exit Try
            End If
            If APIMain.InitFull = False Then
                ErrorString = "Error - The main interface for this network is not initialized."
                Result = False
                Exit Try
            End If
            ' The target is only checked in single mode; in all mode it serves below just as a
            ' HomeID reference and an interface to skip.
            If Func = ZW_ControllerConst.enumMM.ee_Sync_Single_IFace Then
                If APITarget.gZWave Is Nothing Then
                    ErrorString = "Error - The controller class for the target Z-Wave network is not initialized."
                    Result = False
                    Exit Try
                End If
                If APITarget.InitFull = False Then
                    ErrorString = "Error - The target interface is not initialized."
                    Result = False
                    Exit Try
                End If
                ' Syncing the main interface with itself is reported as success without any
                ' controller traffic or file written.
                If APITarget.Equals(APIMain) Then
                    ErrorString = ""
                    Result = True
                    Exit Try
                End If
            End If
            Started = Date.Now
            OperationTime = Date.Now
            Try
                ' Storage is verified before the interface group is read below. A failure here is
                ' ignored.
                DM.IFStuff_Verify()
            Catch ex As Exception

            End Try
            Try
                Status.Add("Getting controller data from the main interface to update the network information to the most current available...")
                If APIMain.GetControllerInfo(True, True) = False Then
                    Status.Add("Getting controller data failed the first attempt - trying again in 5 seconds.")
                    DoWait(5000)
                    ' A second failure stops the sync before the main's backup is written.
                    If APIMain.GetControllerInfo(True, True) = False Then
                        ErrorString = "Failed to get controller data from interface " & APIMain.gFriendlyName & ", cannot continue with sync operation."
                        Result = False
                        Exit Try
                    End If
                End If
                Dim FN As String = ""
                FN = APIMain.Get_ZWave_Filename()
                ' A date-stamped name is used when the default exists, so each sync leaves its own
                ' backup of the main's data.
                If IO.File.Exists(FixPath(gExePath & "\Data\Z-Wave\" & FN)) Then
                    FN = APIMain.Get_ZWave_Filename_Append_Date()
                End If
                Status.Add("Saving network information to file: " & FixPath(gExePath & "\Data\Z-Wave\" & FN) & ".  Please wait...")
                ' ** sync all or the main controller
                If APIMain.SaveNodeInfoToFile(FixPath(gExePath & "\Data\Z-Wave\" & FN), Me) = False Then
                    Result = False
                    Exit Try
                End If
                Status.Add("Done!")
            Catch ex As Exception
                ErrorString = "Exception saving network information to file: " & ex.Message
                Result = False
                Exit Try
            End Try
            If Func = ZW_ControllerConst.enumMM.ee_Sync_Single_IFace Then
                ' Comparing node IDs as well catches a target that is a different object for the
                ' same controller node as the main.
                If APITarget.CTRL_Node = APIMain.CTRL_Node Or
                APITarget.Equals(APIMain) Then
                    Status.Add(Web_UI_Util.HTML_StartFont("#FF0000") & "<b>Error, you chose to synchronize interface " & APITarget.gFriendlyName & " which is also the main interface for this network.</b></font>")
                    Result = False
                    Exit Try
                End If

                ' The installer target's own data is saved to a backup file before
                ' Synchronize_This_Interface_with_Main runs. If the backup cannot be written, the
                ' synchronization is not attempted.
                If APITarget.CTRL_IsInstaller Then
                    Status.Add("Getting controller data from interface " & APITarget.gFriendlyName & " to save the network information available...")
                    If APITarget.GetControllerInfo(True, True) = False Then
                        Status.Add("Getting controller data failed the first attempt - trying again in 5 seconds.")
                        DoWait(5000)
                        If APITarget.GetControllerInfo(True, True) = False Then
                            ErrorString = "Failed to get controller data from interface " & APITarget.gFriendlyName & ", cannot continue with sync operation."
                            Result = False
                            Exit Try
                        End If
                    End If
                    Dim FN As String = ""
                    FN = APITarget.Get_ZWave_Filename()
                    If IO.File.Exists(FixPath(gExePath & "\Data\Z-Wave\" & FN)) Then
                        FN = APITarget.Get_ZWave_Filename_Append_Date()
                    End If
                    Status.Add("Saving network information to file: " & FixPath(gExePath & "\Data\Z-Wave\" & FN) & ".  Please wait...")
                    If APITarget.SaveNodeInfoToFile(FixPath(gExePath & "\Data\Z-Wave\" & FN), Me) = False Then
                        Result = False
                        Exit Try
                    End If
                    If APITarget.Synchronize_This_Interface_with_Main(Me) = False Then
                        Status.Add(Web_UI_Util.HTML_StartFont("#FF0000") & "<b>Error syncing a single interface with network information - interface is " & APITarget.gFriendlyName & "</b></font>")
                        Result = False
                        Exit Try
                    End If
                    Status.Add("Finished synchronizing " & APITarget.gFriendlyName & " with the network information.")
                    Result = True
                    Exit Try
                ElseIf APITarget.CTRL_IsInclusion Then

                    Status.Add(APITarget.gFriendlyName & " is requesting a network update from the SIS...")

                    ' 255 is only an initial value; the request's return replaces it at once.
                    Dim NetworkUpdateStatus As ZW_ControllerConst.REQUEST_NETWORK_UPDATE_Status = 255

                    NetworkUpdateStatus = APITarget.Friend_FUNC_ID_ZW_RequestNetworkUpdate()

                    ' In single mode only ZW_SUC_UPDATE_DONE counts as success, and each other
                    ' status gives its own message and Result False. ErrorString is not set on
                    ' these paths, so the reason appears only in Status.
                    Select Case NetworkUpdateStatus
                        Case ZW_ControllerConst.REQUEST_NETWORK_UPDATE_Status.ZW_SUC_UPDATE_DONE
                            Status.Add(APITarget.gFriendlyName & " successfully received a network update.")
                            Result = True
                        Case ZW_ControllerConst.REQUEST_NETWORK_UPDATE_Status.ZW_SUC_UPDATE_ABORT
                            Status.Add("The network update of " & APITarget.gFriendlyName & " was aborted due to an error. Please try again.")
                            Result = False
                        Case ZW_ControllerConst.REQUEST_NETWORK_UPDATE_Status.ZW_SUC_UPDATE_WAIT
                            Status.Add("The network update of " & APITarget.gFriendlyName & " was not done because the SIS is busy.")
                            Result = False
                        Case ZW_ControllerConst.REQUEST_NETWORK_UPDATE_Status.ZW_SUC_UPDATE_DISABLED
                            Status.Add("The network update of " & APITarget.gFriendlyName & " was not done because the SIS is missing or disabled.")
                            Result = False
                        Case ZW_ControllerConst.REQUEST_NETWORK_UPDATE_Status.ZW_SUC_UPDATE_OVERFLOW
                            Status.Add("The network update of " & APITarget.gFriendlyName & " was not done because there are too many updates. Use Replication to update this controller.")
                            Result = False
                        Case Else
                            Status.Add("The network update of " & APITarget.gFriendlyName & " was not done because the controller is not an Inclusion Controller or an Unknown error.")
                            Result = False
                    End Select

                    Exit Try
                Else
                    Status.Add(Web_UI_Util.HTML_StartFont("#FF0000") & "<b>Error, you chose to synchronize interface " & APITarget.gFriendlyName & " which cannot be synchronized with the Main interface.</b></font>")
                    Result = False
                    Exit Try
                End If
            End If

            ' Only the message differs here; the same condition below chooses between network
            ' updates and installer synchronization.
            If APIMain.CTRL_ChipType = CType(5, Zensys.ZWave.Enums.ChipTypes) And APIMain.CTRL_IsSUCorSIS Then
                Status.Add("Updating the network information on all Inclusion Controller interfaces...")
            Else
                Status.Add("Copying node information from the network to all interfaces...")
            End If

            ' ** get the InterfaceStuff object
            Dim API As ZWaveAPI = Nothing
            IFS = Nothing
            Try
                IFS = DM.IFStuff_Get(APIMain.CTRL_HomeID)
            Catch ex As Exception
                IFS = Nothing
            End Try

            ' A missing interface group fails the sync. A group of one interface means there is
            ' nothing to sync: it is reported as success, with the note left in ErrorString.
            If IFS Is Nothing Then
                Status.Add(Web_UI_Util.HTML_StartFont("#FF0000") & "Interface " & APITarget.gFriendlyName & " was not found in the Z-Wave class and interface storage - this function cannot continue.</font>")
                ErrorString = Web_UI_Util.HTML_StartFont("#FF0000") & "Interface " & APITarget.gFriendlyName & " was not found in the Z-Wave class and interface storage - this function cannot continue.</font>"
                Result = False
                Exit Try
            ElseIf IFS.IFace_Count = 1 Then
                ErrorString = "There is only one interface on the network - nothing to sync."
                Result = True
                Exit Try
            End If

            ' Update mode: each remaining inclusion controller on the network asks the SIS for a
            ' network update. A status other than DONE or OVERFLOW makes Result False and ends the
            ' whole sync at once, leaving later interfaces untouched.
            If APIMain.CTRL_ChipType = CType(5, Zensys.ZWave.Enums.ChipTypes) And APIMain.CTRL_IsSUCorSIS Then

                Dim NetworkUpdateStatus As ZW_ControllerConst.REQUEST_NETWORK_UPDATE_Status = 255
                For i As Integer = 0 To IFS.IFace_Count_MinusOne
                    ' OperationTime is refreshed for every interface examined, so the activity
                    ' stamp follows the walk through the list.
                    OperationTime = Date.Now
                    API = IFS.IFace_Get_ByIndex(i)
                    If API Is Nothing Then Continue For

                    ' An interface is skipped when its HomeID differs from the target's, when it
                    ' is the main or the target itself, when it has the main's node ID, when the
                    ' main's ValidZWAPI rejects it, when it is not an inclusion controller, or
                    ' when it lacks gZWave or ZWMain. An interface that is not fully initialized
                    ' gets a warning but does not stop the run.
                    If API.CTRL_HomeID <> APITarget.CTRL_HomeID Then Continue For

                    If APIMain IsNot Nothing Then
                        If API.Equals(APIMain) Then Continue For
                    End If
                    If APITarget IsNot Nothing Then
                        If API.Equals(APITarget) Then Continue For
                    End If
                    If API.CTRL_Node = APIMain.CTRL_Node Then Continue For
                    If APIMain.gZWave.ValidZWAPI(API) = False Then
                        Continue For
                    End If
                    If API.CTRL_IsInclusion = False Then
                        Continue For
                    End If
                    If API.gZWave Is Nothing Then
                        Continue For
                    End If
                    If API.gZWave.ZWMain Is Nothing Then
                        Continue For
                    End If
                    If API.InitFull = False Then
                        Status.Add(Web_UI_Util.HTML_StartFont("#D58000") & "Interface " & API.gFriendlyName & " is not initialized and will not be updated.</font>")
                    Else
                        Status.Add(Web_UI_Util.AddNBSP(4) & "... Processing: " & API.gFriendlyName & " (" & API.CTRL_Node.ToString & ")")


                        NetworkUpdateStatus = 255

                        NetworkUpdateStatus = API.Friend_FUNC_ID_ZW_RequestNetworkUpdate()

                        ' Unlike the single-interface path, OVERFLOW counts as success here, so
                        ' too many pending updates on one controller does not stop the others.
                        Select Case NetworkUpdateStatus
                            Case ZW_ControllerConst.REQUEST_NETWORK_UPDATE_Status.ZW_SUC_UPDATE_DONE
                                Status.Add(API.gFriendlyName & " successfully received a network update.")
                                Result = True
                            Case ZW_ControllerConst.REQUEST_NETWORK_UPDATE_Status.ZW_SUC_UPDATE_ABORT
                                Status.Add("The network update of " & API.gFriendlyName & " was aborted due to an error. Please try again.")
                                Result = False
                            Case ZW_ControllerConst.REQUEST_NETWORK_UPDATE_Status.ZW_SUC_UPDATE_WAIT
                                Status.Add("The network update of " & API.gFriendlyName & " was not done because the SIS is busy.")
                                Result = False
                            Case ZW_ControllerConst.REQUEST_NETWORK_UPDATE_Status.ZW_SUC_UPDATE_DISABLED
                                Status.Add("The network update of " & API.gFriendlyName & " was not done because the SIS is missing or disabled.")
                                Result = False
                            Case ZW_ControllerConst.REQUEST_NETWORK_UPDATE_Status.ZW_SUC_UPDATE_OVERFLOW
                                Status.Add("The network update of " & API.gFriendlyName & " was not done because there are too many updates. Use Replication to update this controller.")
                                Result = True
                            Case Else
                                Status.Add("The network update of " & API.gFriendlyName & " was not done because the controller is not an Inclusion Controller or an Unknown error.")
                                Result = False
                        End Select
                        If Result = False Then Exit Try
                    End If
                Next
                Status.Add("Done updating the remote interfaces.")
                Result = True
            Else
                ' Installer mode: the same filters as above, except that it requires installer
                ' interfaces. Each one is synchronized from the main, and the first failure ends
                ' the run with Result False.
                For i As Integer = 0 To IFS.IFace_Count_MinusOne
                    OperationTime = Date.Now
                    API = IFS.IFace_Get_ByIndex(i)
                    If API Is Nothing Then Continue For

                    If API.CTRL_HomeID <> APITarget.CTRL_HomeID Then Continue For

                    If APIMain IsNot Nothing Then
                        If API.Equals(APIMain) Then Continue For
                    End If
                    If APITarget IsNot Nothing Then
                        If API.Equals(APITarget) Then Continue For
                    End If
                    If API.CTRL_Node = APIMain.CTRL_Node Then Continue For
                    If APIMain.gZWave.ValidZWAPI(API) = False Then
                        Continue For
                    End If
                    If API.CTRL_IsInstaller = False Then
                        Continue For
                    End If
                    If API.gZWave Is Nothing Then
                        Continue For
                    End If
                    If API.gZWave.ZWMain Is Nothing Then
                        Continue For
                    End If
                    If API.InitFull = False Then
                        Status.Add(Web_UI_Util.HTML_StartFont("#D58000") & "Interface " & API.gFriendlyName & " is not initialized and will not be synchronized.</font>")
                    Else
                        Status.Add(Web_UI_Util.AddNBSP(4) & "... Processing: " & API.gFriendlyName & " (" & API.CTRL_Node.ToString & ")")
                        If API.Synchronize_This_Interface_with_Main(Me) = False Then
                            Result = False
                            Status.Add(Web_UI_Util.HTML_StartFont("#FF0000") & "<b>Error synchronizing (restore) network information to controller " & API.gFriendlyName & ". This operation will not continue.</b></font>")
                            Exit Try
                        End If
                    End If
                Next
                Status.Add("Done reloading the remote interfaces.")
                Result = True
            End If
        Catch ex As Exception
            ErrorString = "Exception in Z-Wave Controller Function Sync - cannot continue: (" & Erl() & ")=" & ex.Message
            Result = False
            LogError(ErrorString)
        End Try

        CreatingDevices = False
        ZWave_Controller_OnlyOne = False
    End Sub
    ''' <summary>
    ''' Sends a no-operation to each device node of the target's network once and reports which ones
    ''' answered. Get_Optimize_Node_List supplies the queue of devices and, through strSkip, a text
    ''' of nodes left out. A dequeued entry is skipped when it is missing, is not a PARENT device,
    ''' or has an invalid node ID; otherwise NO_OPERATION is sent through the device's own API.
    ''' Abort is checked after every node.
    ''' </summary>
    Private Sub ZWave_ControllerFunctions_Test_Connectivity()
        Try

            If APITarget.gZWave.GetNumberOfNodes > 0 Then
            Else
                ErrorString = "Error - There are no nodes in your Z-Wave controller interface to optimize."
                Result = False
                Exit Try
            End If

            Started = Date.Now
            Dim strSkip As String = ""
            Dim dev As clsZWaveDevice = Nothing
            Status.Add("Obtaining a list of nodes to be contacted...")
            strSkip = ""
            ' strSkip goes in empty and is read afterwards as the list of skipped nodes. A missing
            ' or empty queue ends the test without setting Result.
            Dim ZDevs As Queue = APITarget.gZWave.Get_Optimize_Node_List(strSkip, True)
            If ZDevs Is Nothing Then
                Status.Add("Error, list of devices to contact is empty - cannot continue.")
                Exit Try
            End If
            If ZDevs.Count = 0 Then
                Status.Add("Error, list of devices to contact is empty - cannot continue.")
                Exit Try
            End If
            If String.IsNullOrEmpty(strSkip) Then
                Status.Add(ZDevs.Count.ToString & " nodes will be contacted.")
            Else
                Status.Add(ZDevs.Count.ToString & " nodes will be contacted, the following nodes will be skipped: " & strSkip)
            End If
            Do While ZDevs.Count > 0
                ' OperationTime is refreshed per node, since a silent node can take a while to
                ' time out.
                OperationTime = Date.Now
                dev = ZDevs.Dequeue
                If dev Is Nothing Then Continue Do
                ' ** do this only for non-controller nodes - most controllers remain AWAKE
                If Not dev.PARENT Then Continue Do
                If ZWave_Utils.InvalidNode(dev.Node_ID) Then Continue Do
                If dev.API.App.NO_OPERATION_NO_OPERATION_SET(dev.Node_ID, True) Then
                    Status.Add("Node " & dev.Node_ID.ToString & " (" & DeviceName(dev) & ") Successfully contacted.")
                Else
                    Status.Add("<font color='red'>Node " & dev.Node_ID.ToString & " (" & DeviceName(dev) & ") did not respond.</font>")
                End If
                ' An abort still reports Result True. The results for nodes already contacted stay
                ' in Status.
                If Abort Then
                    Status.Add("Abort Selected - stopping connectivity test.")
                    Result = True
                    Exit Try
                End If
            Loop
            Status.Add("Finished!")
            Result = True
        Catch ex As Exception
            ErrorString = "Exception in Z-Wave Controller Function Node Connectivity - cannot continue: (" & Erl() & ")=" & ex.Message
            Result = False
            LogError(ErrorString)
        End Try
        CreatingDevices = False
        ZWave_Controller_OnlyOne = False
    End Sub
    ''' <summary>
    ''' Starts a network optimization on its own thread and watches it through the shared
    ''' OptomizeAllStatus value. Only SUC, SIS, primary or inclusion controllers with nodes may run
    ''' it, and only when no earlier optimization is still marked active. An inclusion controller
    ''' first asks the SIS for fresh network data if its last update is missing or older than 11.9
    ''' hours. The watch loop ends on a completion, error or abort status, or when a time limit
    ''' scaled by the node count runs out.
    ''' </summary>
    Private Sub ZWave_ControllerFunctions_Optimize()
        Try

            If APITarget.CTRL_IsSUCorSISorPrimary Or
            APITarget.CTRL_IsInclusion Then
                If APITarget.gZWave.GetNumberOfNodes > 0 Then
                Else
                    ErrorString = "Error - There are no nodes in your Z-Wave controller interface to optimize."
                    Result = False
                    Exit Try
                End If
            Else
                ErrorString = "Error - Your HomeSeer interface must be the Primary Controller, SUC, SIS, or Inclusion Controller to use this function."
                Result = False
                Exit Try
            End If

            ' An Aborted status left by an earlier run is cleared only when this run is not itself
            ' being aborted, so a stale abort does not block a new optimization.
            If APITarget.gZWave.OptomizeAllStatus = ZW_ConstantsEnums.enumOptomizeAllStatus.Aborted Then
                If Me.Abort = False Then
                    APITarget.gZWave.OptomizeAllStatus = ZW_ConstantsEnums.enumOptomizeAllStatus.Inactive
                End If
            End If

            ' Any status other than Inactive means an optimization is still running or ended
            ' badly, and this run refuses to start.
            If APITarget.gZWave.OptomizeAllStatus <> ZW_ConstantsEnums.enumOptomizeAllStatus.Inactive Then
                ErrorString = "Error - A previous Optimization is still in process or ended in an error.  Complete the optimization successfully or reset your Z-Wave interface before attempting this operation again."
                Result = False
                Exit Try
            End If

            Started = Date.Now
            OperationTime = Date.Now

            ' ** get a network update first
            If APITarget.CTRL_IsInclusion Then
                ' The update is requested when none was ever recorded or the last one is more than
                ' 11.9 hours old. A failed update only produces a message, and Last_Network_Update
                ' is not advanced, so the next run asks again.
                If APITarget.Last_Network_Update = Date.MinValue OrElse
                Now.Subtract(APITarget.Last_Network_Update).TotalHours > 11.9 Then
                    LogInfo("Requesting a network update from the SIS for interface " & APITarget.gFriendlyName)
                    Status.Add(APITarget.gFriendlyName & " is requesting an update of its network information from the SIS...")

                    Dim NetworkUpdateStatus As ZW_ControllerConst.REQUEST_NETWORK_UPDATE_Status = 255

                    NetworkUpdateStatus = APITarget.Friend_FUNC_ID_ZW_RequestNetworkUpdate()

                    If NetworkUpdateStatus = ZW_ControllerConst.REQUEST_NETWORK_UPDATE_Status.ZW_SUC_UPDATE_DONE Then
                        Status.Add(APITarget.gFriendlyName & " received a network update successfully.")
                        APITarget.Last_Network_Update = Now
                    Else
                        Status.Add(APITarget.gFriendlyName & " failed to get a network update but the optimization will continue.")
                    End If

                End If
            End If


            Dim MyN As clsZWNetwork_V3dot0 = Nothing
            Try
                MyN = DM.Network_Get(APITarget.CTRL_HomeIDRaw)
            Catch ex As Exception
                MyN = Nothing
            End Try
            Dim NN As Integer


            ' The node count comes from the stored network when DM knows it, otherwise from the
            ' interface's local count. Either way it feeds the time limit below.
            If MyN IsNot Nothing Then
                NN = MyN.NodeCount
            Else
                NN = APITarget.CTRL_NodeCountLocal
            End If
            ' Get_Optimize_WaitTime gives a per-node wait, which is multiplied by the node count,
            ' with a floor of 20 s. Example: 12 s for each of 10 nodes allows 120 s; a single node
            ' with 8 s would give 8 s, raised to 20 s. CInt rounds the product to a whole second.
            Dim OpTimeSpan As TimeSpan = ZWave_Utils.Get_Optimize_WaitTime(NN, APITarget.BeamingNodeCount)
            OpTimeSpan = New TimeSpan(0, 0, CInt(OpTimeSpan.TotalSeconds * NN))
            If OpTimeSpan.TotalSeconds < 20 Then OpTimeSpan = New TimeSpan(0, 0, 20)

            ' Set to Starting before the optimizer thread starts, so the first pass of the watch
            ' loop does not read the Inactive value tested above.
            APITarget.gZWave.OptomizeAllStatus = ZW_ConstantsEnums.enumOptomizeAllStatus.Starting
            Dim Opt As New clsZWave_Optimize(APITarget.gZWave, Me)
            Dim _Thread As System.Threading.Thread
            ' The full variant runs Optimize_All_Nodes_Full and the other runs
            ' Optimize_All_Nodes_NoARR. Both receive the target's gZWave object and this instance
            ' through the clsZWave_Optimize constructor.
            If Func = ZW_ControllerConst.enumMM.cc_Optimize_Network_Full Then
                _Thread = New System.Threading.Thread(AddressOf Opt.Optimize_All_Nodes_Full)
            Else
                _Thread = New System.Threading.Thread(AddressOf Opt.Optimize_All_Nodes_NoARR)
            End If
            _Thread.Name = "Optimize_Network_" & GTS()
            _Thread.Start()
            Dim SW As Stopwatch = Nothing
            Dim DoneFlagSet As Boolean = False
            SW = New Stopwatch
            SW.Start()
            ' The loop polls OptomizeAllStatus every 100 ms. The completion, error and abort
            ' states set Result, put the status back to Inactive for the next run, and end the
            ' worker. Inactive only shows a one-time message and does not end the loop; apart from
            ' the states above, only the OpTimeSpan limit, measured from when the optimizer thread
            ' started, ends it.
            Do
                Select Case APITarget.gZWave.OptomizeAllStatus
                    Case ZW_ConstantsEnums.enumOptomizeAllStatus.Starting
                        Status.Add("Optimization Started.")
                    ' The range matches every status value from InProgress10000 to InProgress11000
                    ' inclusive. CheckMessage limits the heartbeat to one line per 10 s and
                    ' refreshes OperationTime along with it.
                    Case ZW_ConstantsEnums.enumOptomizeAllStatus.InProgress10000 To ZW_ConstantsEnums.enumOptomizeAllStatus.InProgress11000
                        If CheckMessage() Then
                            OperationTime = Date.Now
                            Status.Add("... ")
                        End If
                    Case ZW_ConstantsEnums.enumOptomizeAllStatus.Inactive
                        If DoneFlagSet = False Then
                            DoneFlagSet = True
                            Status.Add("Optimization complete.  Reloading the interface cache...")
                        End If
                    ' Complete_Some_Failed still counts as success; only Incomplete_Error gives
                    ' Result False.
                    Case ZW_ConstantsEnums.enumOptomizeAllStatus.Complete_All_OK, ZW_ConstantsEnums.enumOptomizeAllStatus.Complete_Some_Failed, ZW_ConstantsEnums.enumOptomizeAllStatus.Incomplete_Error
                        If APITarget.gZWave.OptomizeAllStatus = ZW_ConstantsEnums.enumOptomizeAllStatus.Complete_All_OK Then
                            Result = True
                        ElseIf APITarget.gZWave.OptomizeAllStatus = ZW_ConstantsEnums.enumOptomizeAllStatus.Complete_Some_Failed Then
                            Result = True
                        ElseIf APITarget.gZWave.OptomizeAllStatus = ZW_ConstantsEnums.enumOptomizeAllStatus.Incomplete_Error Then
                            Result = False
                        End If
                        APITarget.gZWave.OptomizeAllStatus = ZW_ConstantsEnums.enumOptomizeAllStatus.Inactive
                        Exit Try
                    Case ZW_ConstantsEnums.enumOptomizeAllStatus.Aborted
                        ErrorString = "Optimization has been aborted."
                        Result = False
                        APITarget.gZWave.OptomizeAllStatus = ZW_ConstantsEnums.enumOptomizeAllStatus.Inactive
                        Exit Try
                End Select
                ' Timing out ends only this worker. The optimizer thread is not stopped and
                ' OptomizeAllStatus is left as it was, so a later Optimize refuses to start until
                ' that status returns to Inactive.
                If SW.Elapsed.TotalSeconds > OpTimeSpan.TotalSeconds Then
                    ErrorString = "Optimization is taking too long to complete - this page is ending - check the log for Optimization status."
                    Result = False
                    Exit Try
                End If
                DoWait(100)
            Loop

        Catch ex As Exception
            ErrorString = "Exception in Z-Wave Controller Function Optimize - cannot continue: (" & Erl() & ")=" & ex.Message
            Result = False
            LogError(ErrorString)
        End Try

        CreatingDevices = False
        ZWave_Controller_OnlyOne = False
    End Sub
    ''' <summary>
    ''' Makes the target controller an inclusion controller of another network. The target must be
    ''' an empty primary that is neither installer nor inclusion controller. The destination's SIS
    ''' interface is found through CreateInclusionOnIDRaw. The target is put into learn mode to
    ''' receive, then the SIS is told to add it. One loop polls both sides until both report done,
    ''' either fails, Abort is handled, or no activity is seen for Op_Timeout. Each side runs its
    ''' own Create_Inclusion_Finish when it completes.
    ''' </summary>
    Private Sub ZWave_ControllerFunctions_Network_Create_Inclusion()
        Dim SISAPI As ZWaveAPI = Nothing
        Dim MyN As clsZWNetwork_V3dot0 = Nothing
        Dim sHomeID As String = ""
        Dim IFS As clsZWDataManager.clsZWStuff = Nothing
        Try
            If APITarget Is Nothing Then
                ErrorString = "Error - The interface to be made into an Inclusion Controller is NOTHING."
                Result = False
                Exit Try
            Else
                ' The target must support explorer frames, be neither installer nor inclusion
                ' controller, be SUC/SIS/primary, and hold fewer than 2 local nodes. These
                ' conditions use And, so all of them are evaluated even after one fails.
                If APITarget.CTRL_SupportsExplorer And
                APITarget.CTRL_IsInstaller = False And
                APITarget.CTRL_IsInclusion = False And
                APITarget.CTRL_IsSUCorSISorPrimary And
                APITarget.CTRL_NodeCountLocal < 2 Then
                Else
                    ErrorString = "Error - The interface to be made into an Inclusion Controller is not valid. It must be a Primary controller with no nodes. Use Erase on it if the chosen interface is to be used."
                    Result = False
                    Exit Try
                End If
            End If
            ' The string form is used both in the error messages and for the DM lookup by
            ' Network_Get_30.
            sHomeID = HomeIDRawToString(CreateInclusionOnIDRaw)
            If ZWave_Utils.ValidHomeID(CreateInclusionOnIDRaw) = False Then
                ErrorString = "Error - The HomeID provided of the destination network is invalid: " & sHomeID
                Result = False
                Exit Try
            End If
            Try
                MyN = DM.Network_Get_30(sHomeID)
            Catch ex As Exception
                MyN = Nothing
            End Try
            If MyN Is Nothing Then
                ErrorString = "Error - The destination network with HomeID " & sHomeID & " is invalid."
                Result = False
                Exit Try
            Else
                IFS = MyN.GetStuff
                If IFS Is Nothing Then
                    ErrorString = "Error - The destination network with HomeID " & sHomeID & " has an invalid interfaces class object."
                    Result = False
                    Exit Try
                End If
                ' The SIS is the interface that is fully initialized, supports explorer frames, is
                ' SUC or SIS, and whose node ID equals the network's retrieved SIS node ID. When
                ' none matches, SISAPI keeps the last non-Nothing interface, which is why bFound,
                ' not SISAPI alone, decides.
                Dim bFound As Boolean = False
                For i As Integer = 0 To IFS.IFace_Count_MinusOne
                    SISAPI = IFS.IFace_Get_ByIndex(i)
                    If SISAPI Is Nothing Then Continue For
                    If SISAPI.InitFull AndAlso
                    SISAPI.CTRL_SupportsExplorer AndAlso
                    SISAPI.CTRL_IsSUCorSIS Then
                        If SISAPI.MyNetwork.SISNodeIDRetrieved And
                        SISAPI.MyNetwork.SISNodeID = SISAPI.CTRL_Node Then
                            bFound = True
                            Exit For
                        End If
                    End If
                Next
                If SISAPI Is Nothing Or
                bFound = False Then
                    ErrorString = "Error - The SUC/SIS interface on the destination network with HomeID " & sHomeID & " could not be found."
                    Result = False
                    Exit Try
                End If
                ' Two request objects: one puts the target into learn mode to receive, the other
                ' has the SIS add it. Both controllers must make progress together in the loop
                ' below.
                Dim SIS_AddNode As New ZWaveAPI.clsAddRemReplicate(SISAPI)
                Dim AI_ReplNode As New ZWaveAPI.clsAddRemReplicate(APITarget)
                ' Empty response objects are installed up front, so the loop's Nothing checks only
                ' trip if a later Response call returns Nothing.
                SIS_AddNode.OpResponse = New Response_Frame_Object
                AI_ReplNode.OpResponse = New Response_Frame_Object
                Started = Date.Now
                OperationTime = Date.Now
                Dim Timer As Stopwatch = Nothing
                APITarget.m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_NOT_STARTED
                ' Learn mode argument 2 is passed for controllers that support NWI or have chip
                ' type value 5, otherwise 1. The values go to
                ' Start_SET_LEARN_MODE_REPLICATE_RECEIVE unchanged.
                If APITarget.CTRL_SupportsNWI Or
               APITarget.CTRL_ChipType = CType(5, Zensys.ZWave.Enums.ChipTypes) Then
                    AI_ReplNode.Start_SET_LEARN_MODE_REPLICATE_RECEIVE(2, Me)
                Else
                    AI_ReplNode.Start_SET_LEARN_MODE_REPLICATE_RECEIVE(1, Me)
                End If

                ' The receiver gets 2 s plus the WaitForARROStart wait before the SIS add is
                ' started.
                System.Threading.Thread.Sleep(2000)

                WaitForARROStart(AI_ReplNode, APITarget)


                ' Without a function ID the receive never started. Both controllers are
                ' soft-reset, and Exit Sub skips this worker's own flag clearing at the end,
                ' leaving that to the dispatcher.
                If Not [Enum].IsDefined(GetType(Zensys.ZWave.Enums.FUNC), AI_ReplNode.OpRet.FuncID) Then
                    ErrorString = "Did not get a function ID from REPLICATE_RECEIVE procedure start."
                    Abort = True
                    Result = False
                    Status.Add("Failed to launch Replicate Receive")
                    Try
                        APITarget.FUNC_ID_SERIAL_API_SOFT_RESET()
                        DoWait(APITarget.SOFT_RESET_TIME)
                        SISAPI.FUNC_ID_SERIAL_API_SOFT_RESET()
                        DoWait(SISAPI.SOFT_RESET_TIME)
                    Catch ex As Exception

                    End Try
                    Exit Sub
                End If
                SISAPI.m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_NOT_STARTED
                If Func = ZW_ControllerConst.enumMM.ff_Network_Create_Inclusion Then
                    ' The add is started with the fixed argument 193 and this instance, in the
                    ' same way as the plain add-node worker.
                    SIS_AddNode.Start_ADD_NODE_TO_NETWORK(193, Me)
                Else
                    ErrorString = "Error - The function setting is invalid for Create Inclusion Controller: " & Func.ToString
                    Result = False
                    Exit Try
                End If

                System.Threading.Thread.Sleep(2000)

                WaitForARROStart(SIS_AddNode, SISAPI)

                ' The same launch check for the SIS side. Both controllers are reset again,
                ' because the target is already in learn mode by now.
                If Not [Enum].IsDefined(GetType(Zensys.ZWave.Enums.FUNC), SIS_AddNode.OpRet.FuncID) Then
                    ErrorString = "Did not get a function ID from ADD_NODE procedure start."
                    Abort = True
                    Result = False
                    Status.Add("Failed to launch Add Node")
                    Try
                        APITarget.FUNC_ID_SERIAL_API_SOFT_RESET()
                        DoWait(APITarget.SOFT_RESET_TIME)
                        SISAPI.FUNC_ID_SERIAL_API_SOFT_RESET()
                        DoWait(SISAPI.SOFT_RESET_TIME)
                    Catch ex As Exception

                    End Try
                    Exit Sub
                End If
                ' StatusShown and SendStatusShown make each started line appear once.
                ' ReceiverStatusMsg feeds SA so that repeated identical lines are dropped. DoneRec
                ' and DoneSend mark each side finished, and FaultAbort marks that an abort was
                ' sent and the loop must end.
                Dim StatusShown As Boolean = False
                Dim SendStatusShown As Boolean = False
                Dim ReceiverStatusMsg As String = ""
                Timer = New Stopwatch
                Timer.Start()
                Started = Date.Now
                OperationTime = Date.Now

                Dim DoneAny As Boolean = False
                Dim DoneSend As Boolean = False
                Dim DoneRec As Boolean = False
                Dim FaultAbort As Boolean = False
                Dim LearnStartedSeen As Boolean = False

                ' Each pass refreshes the response of each side not yet done, handles any abort,
                ' then processes the receive side (StepA1) and the send side (StepB1), checks for
                ' errors, and waits 50 ms.
                Do
                    ' A finished side is no longer refreshed, so its last response stays in place
                    ' for the error checks further down.
                    If Not DoneRec Then AI_ReplNode.OpResponse = APITarget.Response(AI_ReplNode.OpRet)
                    If Not DoneSend Then SIS_AddNode.OpResponse = SISAPI.Response(SIS_AddNode.OpRet)
                    ' On Abort each side is examined. If its request is running and neither
                    ' complete nor error-aborted, the controller status decides how to stop it. If
                    ' it never started, or its response is missing, an abort is sent anyway. Most
                    ' branches set FaultAbort, which ends the loop just after this block.
                    If Abort Then
                        SISAPI.m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_ABORT
                        Dim Abrt As ZWaveAPI.clsAddRemReplicate = Nothing
                        Result = False
                        If DoneAny = False Then
                            Status.Add("Operation aborted by user request.")
                            DoneAny = True
                        End If
                        If SIS_AddNode.OpResponse IsNot Nothing Then
                            If SIS_AddNode.OpResponse.Started Then
                                If SIS_AddNode.OpResponse.Error_Abort = False AndAlso
                                SIS_AddNode.OpResponse.Complete = False Then
                                    Select Case SIS_AddNode.OpResponse.StatusReturn.ADD_NODE_NETWORK_Status
                                        Case ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_DONE, 99
                                            Abrt = Nothing
                                            Abrt = New ZWaveAPI.clsAddRemReplicate(SISAPI)
                                            ' Func passed the ff_Network_Create_Inclusion check
                                            ' above, which is none of the three listed values, so
                                            ' the replicate-send abort in the Else branch is the
                                            ' one sent to the SIS.
                                            If Func = ZW_ControllerConst.enumMM.dd_Replicate_Send Or
                                            Func = ZW_ControllerConst.enumMM.bb_Add_Node Or
                                            Func = ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure Then
                                                Abrt.Start_ADD_NODE_TO_NETWORK_ABORT(SIS_AddNode.OpRet.SendID)
                                            Else
                                                Abrt.Start_CONTROLLER_CHANGE_REPLICATE_SEND_ABORT(SIS_AddNode.OpRet.SendID)
                                            End If
                                            SISAPI.Reset_Replication_Flags()
                                            FaultAbort = True
                                        Case ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_FAILED
                                            ' ** request that the other controller fail too
                                            Abrt = Nothing
                                            Abrt = New ZWaveAPI.clsAddRemReplicate(SISAPI)
                                            If Func = ZW_ControllerConst.enumMM.dd_Replicate_Send Or
                                            Func = ZW_ControllerConst.enumMM.bb_Add_Node Or
                                            Func = ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure Then
                                                Abrt.Start_ADD_NODE_TO_NETWORK_ABORT(SIS_AddNode.OpRet.SendID)
                                            Else
                                                Abrt.Start_CONTROLLER_CHANGE_REPLICATE_SEND_ABORT(SIS_AddNode.OpRet.SendID)
                                            End If
                                            SISAPI.Reset_Replication_Flags()
                                            FaultAbort = True
                                        Case ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_LEARN_READY
                                            OperationTime = Date.Now
                                            ' ** we can't abort normally since the controller ends in an error
                                            SIS_AddNode.OpResponse.Error_Abort = True
                                            Abrt = Nothing
                                            Abrt = New ZWaveAPI.clsAddRemReplicate(SISAPI)
                                            If Func = ZW_ControllerConst.enumMM.dd_Replicate_Send Or
                                            Func = ZW_ControllerConst.enumMM.bb_Add_Node Or
                                            Func = ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure Then
                                                Abrt.Start_ADD_NODE_TO_NETWORK_ABORT(SIS_AddNode.OpRet.SendID)
                                            Else
                                                Abrt.Start_CONTROLLER_CHANGE_REPLICATE_SEND_ABORT(SIS_AddNode.OpRet.SendID)
                                            End If
                                            DoWait(5000)
                                            SISAPI.Reset_Replication_Flags()
                                            FaultAbort = True
                                        ' While a node is being added, or one was just found, no
                                        ' abort is sent and FaultAbort stays False. Only
                                        ' OperationTime is refreshed, and since Abort stays True,
                                        ' this block runs again on the next pass.
                                        Case ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_ADDING_SLAVE,
                                        ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_ADDING_CONTROLLER
                                            OperationTime = Date.Now
                                        Case ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_NODE_FOUND
                                        Case ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_NOT_PRIMARY
                                            ' ** we do need to abort here to end the operation
                                            Abrt = Nothing
                                            Abrt = New ZWaveAPI.clsAddRemReplicate(SISAPI)
                                            If Func = ZW_ControllerConst.enumMM.dd_Replicate_Send Or
                                            Func = ZW_ControllerConst.enumMM.bb_Add_Node Or
                                            Func = ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure Then
                                                Abrt.Start_ADD_NODE_TO_NETWORK_ABORT(SIS_AddNode.OpRet.SendID)
                                            Else
                                                Abrt.Start_CONTROLLER_CHANGE_REPLICATE_SEND_ABORT(SIS_AddNode.OpRet.SendID)
                                            End If
                                            SISAPI.Reset_Replication_Flags()
                                            FaultAbort = True
                                        Case ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_PROTOCOL_DONE
                                            SIS_AddNode.OpResponse.Error_Abort = True
                                            Abrt = Nothing
                                            Abrt = New ZWaveAPI.clsAddRemReplicate(SISAPI)
                                            If Func = ZW_ControllerConst.enumMM.dd_Replicate_Send Or
                                            Func = ZW_ControllerConst.enumMM.bb_Add_Node Or
                                            Func = ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure Then
                                                Abrt.Start_ADD_NODE_TO_NETWORK_ABORT(SIS_AddNode.OpRet.SendID)
                                            Else
                                                Abrt.Start_CONTROLLER_CHANGE_REPLICATE_SEND_ABORT(SIS_AddNode.OpRet.SendID)
                                            End If
                                            DoWait(5000)
                                            SISAPI.Reset_Replication_Flags()
                                            FaultAbort = True
                                        Case Else
                                    End Select
                                End If
                            Else
                                ' A request that never started is retagged as an abort operation
                                ' and marked Error_Abort. The abort is still sent, so the
                                ' controller leaves any pending add state.
                                SIS_AddNode.Operation = ZWaveAPI.clsAddRemReplicate.eAddRemRep_Op.Add_Node_to_Network_ABORT
                                SIS_AddNode.OpResponse.Error_Abort = True
                                Abrt = New ZWaveAPI.clsAddRemReplicate(SISAPI)
                                If Func = ZW_ControllerConst.enumMM.dd_Replicate_Send Or
                                Func = ZW_ControllerConst.enumMM.bb_Add_Node Or
                                Func = ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure Then
                                    Abrt.Start_ADD_NODE_TO_NETWORK_ABORT(SIS_AddNode.OpRet.SendID)
                                Else
                                    Abrt.Start_CONTROLLER_CHANGE_REPLICATE_SEND_ABORT(SIS_AddNode.OpRet.SendID)
                                End If
                                DoWait(5000)
                                SISAPI.Reset_Replication_Flags()
                                FaultAbort = True
                            End If
                        Else
                            ' No response at all: ProcError is set and the abort sent. FaultAbort
                            ' then ends the loop before the ProcError check further down is
                            ' reached.
                            SIS_AddNode.ProcError = True
                            Abrt = New ZWaveAPI.clsAddRemReplicate(SISAPI)
                            If Func = ZW_ControllerConst.enumMM.dd_Replicate_Send Or
                            Func = ZW_ControllerConst.enumMM.bb_Add_Node Or
                            Func = ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure Then
                                Abrt.Start_ADD_NODE_TO_NETWORK_ABORT(SIS_AddNode.OpRet.SendID)
                            Else
                                Abrt.Start_CONTROLLER_CHANGE_REPLICATE_SEND_ABORT(SIS_AddNode.OpRet.SendID)
                            End If
                            DoWait(5000)
                            SISAPI.Reset_Replication_Flags()
                            FaultAbort = True
                        End If
                        ' On the receive side, LEARN_MODE_DONE or FAILED only need a flag reset.
                        ' LEARN_MODE_STARTED is marked Error_Abort and aborted, with a 5 s wait.
                        If AI_ReplNode.OpResponse IsNot Nothing Then
                            If AI_ReplNode.OpResponse.Started Then
                                If AI_ReplNode.OpResponse.Error_Abort = False AndAlso
                                AI_ReplNode.OpResponse.Complete = False Then
                                    Select Case AI_ReplNode.OpResponse.StatusReturn.LEARN_MODE_Status
                                        Case ZW_ControllerConst.LEARN_MODE_Status.LEARN_MODE_DONE
                                            APITarget.Reset_Replication_Flags()
                                            FaultAbort = True
                                        Case ZW_ControllerConst.LEARN_MODE_Status.LEARN_MODE_FAILED
                                            APITarget.Reset_Replication_Flags()
                                            FaultAbort = True
                                        Case ZW_ControllerConst.LEARN_MODE_Status.LEARN_MODE_STARTED
                                            ' ** we can't abort normally since the controller ends in an error
                                            AI_ReplNode.OpResponse.Error_Abort = True
                                            Abrt = New ZWaveAPI.clsAddRemReplicate(APITarget)
                                            Abrt.Start_LEARN_MODE_REPLICATE_RECEIVE_ABORT()
                                            DoWait(5000)
                                            APITarget.Reset_Replication_Flags()
                                            FaultAbort = True
                                        Case Else
                                    End Select
                                End If
                            Else
                                AI_ReplNode.Operation = ZWaveAPI.clsAddRemReplicate.eAddRemRep_Op.Set_Learn_Replicate_Receive_ABORT
                                AI_ReplNode.OpResponse.Error_Abort = True
                                Abrt = New ZWaveAPI.clsAddRemReplicate(APITarget)
                                Abrt.Start_LEARN_MODE_REPLICATE_RECEIVE_ABORT()
                                DoWait(5000)
                                APITarget.Reset_Replication_Flags()
                                FaultAbort = True
                            End If
                        Else
                            AI_ReplNode.ProcError = True
                            Abrt = New ZWaveAPI.clsAddRemReplicate(APITarget)
                            Abrt.Start_LEARN_MODE_REPLICATE_RECEIVE_ABORT()
                            DoWait(5000)
                            APITarget.Reset_Replication_Flags()
                            FaultAbort = True
                        End If
                    End If

                    If FaultAbort Then
                        ' ** operation was already aborted - exit the loop
                        Exit Do
                    End If

' DoneRec stops the receive side from being handled again after the receiver has finished.
StepA1:
                    If AI_ReplNode.OpResponse IsNot Nothing And DoneRec = False Then
                        If AI_ReplNode.OpResponse.Started Then
                            If StatusShown = False Then
                                Status.Add("Replicate Receive started...")
                                StatusShown = True
                            End If
                            If AI_ReplNode.OpResponse.Error_Abort = False Then
                                ' OperationTime is refreshed only the first time
                                ' LEARN_MODE_STARTED is seen, so a receiver sitting in learn mode
                                ' does not keep postponing the inactivity timeout.
                                Select Case AI_ReplNode.OpResponse.StatusReturn.LEARN_MODE_Status
                                    Case ZW_ControllerConst.LEARN_MODE_Status.LEARN_MODE_STARTED
                                        If Not LearnStartedSeen Then
                                            LearnStartedSeen = True
                                            OperationTime = Date.Now
                                        End If
                                    ' A receive failure marks the receive side done with Result
                                    ' False, but it does not stop the send side. The loop keeps
                                    ' polling until the send side finishes, errors or times out.
                                    Case ZW_ControllerConst.LEARN_MODE_Status.LEARN_MODE_FAILED
                                        ErrorString = "Error - Replicate Receive Failed reported by controller - you may try again.  Use ""Restart"" on your controller if necessary."
                                        Result = False
                                        SA(ErrorString, ReceiverStatusMsg)
                                        APITarget.Reset_Replication_Flags()
                                        Try
                                            DM.IFStuff_Verify()
                                        Catch ex As Exception

                                        End Try
                                        Result = False

                                        DoneRec = True
                                    ' On LEARN_MODE_DONE the target's finishing step runs with the
                                    ' node ID it was given and the receive transfer mode.
                                    Case ZW_ControllerConst.LEARN_MODE_Status.LEARN_MODE_DONE
                                        Timer.Reset()
                                        OperationTime = Date.Now
                                        SA("DONE - Replication Receive Operation is Complete.", ReceiverStatusMsg)
                                        If AI_ReplNode.OpResponse.StatusReturn.SET_LEARN_MODE_NodeID > 0 Then
                                            SA("Done. Node " & AI_ReplNode.OpResponse.StatusReturn.SET_LEARN_MODE_NodeID.ToString & " Added. ", ReceiverStatusMsg)
                                        Else
                                            SA("Done.  ", ReceiverStatusMsg)
                                        End If

                                        Dim nid As Byte = AI_ReplNode.OpResponse.StatusReturn.SET_LEARN_MODE_NodeID

                                        APITarget.m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_RECEIVE_APP_INFO
                                        APITarget.Create_Inclusion_Finish(Me, AI_ReplNode.OpResponse.StatusReturn.SET_LEARN_MODE_NodeID, ZW_ConstantsEnums.transfer_modes.LAST_TRANSFER_RECEIVE)

                                        Result = True
                                        DoneRec = True
                                    Case Else
                                        If CheckMessage() Then SA("Replication in progress, please wait...", ReceiverStatusMsg)

                                End Select
                            End If
                        End If
                    End If

StepB1:
                    ' Send-side progress. Node-found and adding states refresh OperationTime, so
                    ' the inactivity timeout counts from the last real step. LEARN_READY does not
                    ' refresh it.
                    If SIS_AddNode.OpResponse IsNot Nothing And DoneSend = False Then
                        If SIS_AddNode.OpResponse.Started Then
                            If SendStatusShown = False Then
                                Status.Add("Replicate Send started...")
                                SendStatusShown = True
                            End If
                            If SIS_AddNode.OpResponse.Error_Abort = False Then
                                Select Case SIS_AddNode.OpResponse.StatusReturn.ADD_NODE_NETWORK_Status
                                    Case ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_LEARN_READY
                                    Case ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_NODE_FOUND
                                        OperationTime = Date.Now
                                    Case ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_ADDING_CONTROLLER
                                        SA("Adding a new CONTROLLER...", ReceiverStatusMsg)
                                        OperationTime = Date.Now
                                    Case ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_ADDING_SLAVE
                                        SA("Adding a new DEVICE NODE...", ReceiverStatusMsg)
                                        OperationTime = Date.Now
                                    Case ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_PROTOCOL_DONE
                                        OperationTime = Date.Now


                                    ' On ADD_NODE_STATUS_DONE the SIS finishes the send-side
                                    ' transfer with the new node ID. The receive side may finish
                                    ' before or after this, and the loop waits for both.
                                    Case ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_DONE

                                        Timer.Reset()
                                        OperationTime = Date.Now
                                        If SIS_AddNode.OpResponse.StatusReturn.ADD_NODE_NETWORK_NodeID > 0 Then
                                            LogInfo("Done. Node " & SIS_AddNode.OpResponse.StatusReturn.ADD_NODE_NETWORK_NodeID.ToString & " Added. ")
                                            Dim NodeID As Byte = SIS_AddNode.OpResponse.StatusReturn.ADD_NODE_NETWORK_NodeID
                                        Else
                                            SA("Done.  ", ReceiverStatusMsg)
                                        End If
                                        Result = True
                                        SISAPI.m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_SEND_APP_INFO
                                        SISAPI.Create_Inclusion_Finish(Me, SIS_AddNode.OpResponse.StatusReturn.ADD_NODE_NETWORK_NodeID, ZW_ConstantsEnums.transfer_modes.LAST_TRANSFER_SEND)
                                        DoneSend = True

                                    ' NOT_PRIMARY and FAILED both end the send side and set Abort,
                                    ' so the next pass runs the abort block above for both sides.
                                    Case ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_NOT_PRIMARY


                                        If Func = ZW_ControllerConst.enumMM.bb_Add_Node Or
                                                Func = ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure Then
                                            ErrorString = "Error - Add Node Failed reported by controller - the controller was NOT the PRIMARY controller required for this operation."
                                        Else
                                            ErrorString = "Error - Replicate Send Failed reported by controller - the controller was NOT the PRIMARY controller required for this operation."
                                        End If
                                        Result = False
                                        SA(ErrorString, ReceiverStatusMsg)
                                        SISAPI.Reset_Replication_Flags()
                                        Try
                                            DM.IFStuff_Verify()
                                        Catch ex As Exception

                                        End Try
                                        Abort = True
                                        DoneSend = True
                                    Case ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_FAILED
                                        ' After a failed add the SIS is soft-reset and given
                                        ' SOFT_RESET_TIME before the failure is reported.
                                        Try
                                            SISAPI.FUNC_ID_SERIAL_API_SOFT_RESET()
                                            DoWait(SISAPI.SOFT_RESET_TIME)
                                        Catch ex As Exception

                                        End Try
                                        If Func = ZW_ControllerConst.enumMM.bb_Add_Node Or
                                                Func = ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure Then
                                            ErrorString = "Error - Add Node Failed reported by controller - you may try again.  A ""Restart"" has been done on your controller."
                                        Else
                                            ErrorString = "Error - Replicate Send Failed reported by controller - you may try again.  A ""Restart"" has been done on your controller."
                                        End If

                                        SA(ErrorString, ReceiverStatusMsg)
                                        Result = False
                                        SISAPI.Reset_Replication_Flags()
                                        DoWait(250)
                                        Try
                                            DM.IFStuff_Verify()
                                        Catch ex As Exception

                                        End Try
                                        Abort = True
                                        DoneSend = True

                                    Case Else
                                        ' ** do nothing and go back to the loop or end
                                End Select
                            End If
                        End If
                    End If

                    ' The inactivity timeout uses OperationTime, not the stopwatch. With the
                    ' 5-minute limit set by the dispatcher, an operation whose last activity was
                    ' 301 s ago is cancelled, and the message reads 5 minutes.
                    If Now.Subtract(OperationTime).TotalSeconds > Op_Timeout.TotalSeconds Then
                        ErrorString = "No activity in over " & Op_Timeout.Minutes.ToString & " minutes - operation cancelled."
                        Status.Add(ErrorString)
                        LogError(ErrorString, Me)
                        Result = False
                        Try
                            DM.IFStuff_Verify()
                        Catch ex As Exception

                        End Try
                        Exit Try
                    End If

                    ' These checks run on every pass after both steps. Any of them ends the worker
                    ' through Exit Try without sending an abort to either controller.
                    If AI_ReplNode.ProcError Then
                        ErrorString = "Error reported in the Replication Receive managing process - Replication Receive failed."
                        Status.Add(ErrorString)
                        Result = False
                        LogError(ErrorString, Me)
                        Exit Try
                    End If
                    If SIS_AddNode.ProcError Then
                        ErrorString = "Error reported in the Replication Send managing process - Replication Send failed."
                        Status.Add(ErrorString)
                        Result = False
                        LogError(ErrorString, Me)
                        Exit Try
                    End If
                    If AI_ReplNode.OpResponse Is Nothing Then
                        ErrorString = "Error, the Replication Receive response object is null without reporting a normal ending - Replication Receive failed."
                        Status.Add(ErrorString)
                        Result = False
                        LogError(ErrorString, Me)
                        Exit Try
                    End If
                    If SIS_AddNode.OpResponse Is Nothing Then
                        ErrorString = "Error, the Replication Send response object is null and a normal ending was not reported - Replication Send failed."
                        Status.Add(ErrorString)
                        Result = False
                        LogError(ErrorString, Me)
                        Exit Try
                    End If
                    If AI_ReplNode.OpResponse IsNot Nothing Then
                        If AI_ReplNode.OpResponse.Error_Abort Then
                            ErrorString = "Error reported in the Replication Receive response object - Replication Receive failed."
                            Status.Add(ErrorString)
                            Result = False
                            LogError(ErrorString, Me)
                            Exit Try
                        End If
                    End If
                    If SIS_AddNode.OpResponse IsNot Nothing Then
                        If SIS_AddNode.OpResponse.Error_Abort Then
                            ErrorString = "Error reported in the Replication Send response object - Replication Send failed."
                            Status.Add(ErrorString)
                            Result = False
                            LogError(ErrorString, Me)
                            Exit Try
                        End If
                    End If
                    If FaultAbort Then Exit Do
                    ' When both sides are done the loop ends. When only one side is done,
                    ' the next pass handles only the side still pending.
                    If DoneRec And DoneSend Then

                        Exit Do

                    End If

                    ' The 50 ms pause keeps the polling of both controllers from spinning the
                    ' thread.
                    Const STATUS_WAIT As Integer = 50
                    DoWait(STATUS_WAIT)

                Loop

            End If


        Catch ex As Exception
            ErrorString = "Exception in Z-Wave Controller Function Create Inclusion - cannot continue: (" & Erl() & ")=" & ex.Message
            Status.Add(ErrorString)
            Result = False
            LogError(ErrorString, Me)
        End Try

        CreatingDevices = False
        ZWave_Controller_OnlyOne = False
    End Sub
    ''' <summary>
    ''' Puts the target into learn mode so that another controller can replicate its network data
    ''' into it. The response is polled every 50 ms. Abort sends a learn-mode abort, and
    ''' LEARN_MODE_DONE adopts the node ID the target received and runs Replicate_or_AddNode_Finish.
    ''' The time limit is total time since polling began, compared with Op_Timeout, which the
    ''' dispatcher leaves at 120 s for this function.
    ''' </summary>
    Public Sub ZWave_ControllerFunctions_Replicate_Receive()
        Try

            Started = Date.Now

            ' The empty Then branch is the pass case; an interface that cannot add nodes is
            ' refused before any request is sent.
            If APITarget.CTRL_IsAbleToAddNode Then
            Else
                ErrorString = "Error starting Replicate Receive - controller is not able to enter Learn Mode."
                Abort = True
                Result = False
                Status.Add(ErrorString)
                LogError(ErrorString, Me)
                Exit Sub
            End If
            APITarget.m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_NOT_STARTED
            Dim AI_ReplNode As New ZWaveAPI.clsAddRemReplicate(APITarget)
            ' Learn mode argument 2 is passed for controllers that support NWI or have chip type
            ' value 5, otherwise 1, just as in Create_Inclusion.
            If APITarget.CTRL_SupportsNWI Or
            APITarget.CTRL_ChipType = CType(5, Zensys.ZWave.Enums.ChipTypes) Then
                AI_ReplNode.Start_SET_LEARN_MODE_REPLICATE_RECEIVE(2, Me)
            Else
                AI_ReplNode.Start_SET_LEARN_MODE_REPLICATE_RECEIVE(1, Me)
            End If
            WaitForARROStart(AI_ReplNode, APITarget)

            ' Without a function ID the target is soft-reset, and Exit Sub leaves the flag
            ' clearing to the dispatcher.
            If Not [Enum].IsDefined(GetType(Zensys.ZWave.Enums.FUNC), AI_ReplNode.OpRet.FuncID) Then
                ErrorString = "Did not get a function ID from REPLICATE_RECEIVE procedure start."
                Abort = True
                Result = False
                Status.Add("Failed to launch Replicate Receive")
                Try
                    APITarget.FUNC_ID_SERIAL_API_SOFT_RESET()
                    DoWait(APITarget.SOFT_RESET_TIME)
                Catch ex As Exception

                End Try
                Exit Sub
            End If
            Dim Timer As Stopwatch = Nothing
            Dim StatusShown As Boolean = False
            Dim ReceiverStatusMsg As String = ""
            Timer = New Stopwatch
            Timer.Start()
            Started = Date.Now
            OperationTime = Date.Now
            Dim DoneAbort As Boolean = False
            Do
                AI_ReplNode.OpResponse = APITarget.Response(AI_ReplNode.OpRet)
                ' The first pass after Abort sends the learn-mode abort, waits 5 s, resets the
                ' flags and marks the response Error_Abort. In that same pass the marked response
                ' fails the Error_Abort check further down and ends the worker.
                If Abort Then
                    Result = False
                    If DoneAbort = False Then
                        Status.Add("Operation aborted by user request.")
                        DoneAbort = True
                        Dim Abrt As New ZWaveAPI.clsAddRemReplicate(APITarget)
                        Abrt.Start_LEARN_MODE_REPLICATE_RECEIVE_ABORT()
                        DoWait(5000)
                        APITarget.Reset_Replication_Flags()
                        If AI_ReplNode.OpResponse IsNot Nothing Then AI_ReplNode.OpResponse.Error_Abort = True
                    End If
                    If AI_ReplNode.OpResponse IsNot Nothing Then
                        If AI_ReplNode.OpResponse.Started Then
                            If AI_ReplNode.OpResponse.Error_Abort = False AndAlso
                            AI_ReplNode.OpResponse.Complete = False Then
                                Select Case AI_ReplNode.OpResponse.StatusReturn.LEARN_MODE_Status
                                    Case ZW_ControllerConst.LEARN_MODE_Status.LEARN_MODE_DONE
                                        APITarget.Reset_Replication_Flags()
                                        Exit Try
                                    Case ZW_ControllerConst.LEARN_MODE_Status.LEARN_MODE_FAILED
                                        APITarget.Reset_Replication_Flags()
                                        Exit Try
                                    Case ZW_ControllerConst.LEARN_MODE_Status.LEARN_MODE_STARTED
                                        ' ** we can't abort normally since the controller ends in an error
                                        AI_ReplNode.OpResponse.Error_Abort = True
                                        Dim Abrt As New ZWaveAPI.clsAddRemReplicate(APITarget)
                                        Abrt.Start_LEARN_MODE_REPLICATE_RECEIVE_ABORT()
                                        DoWait(5000)
                                        APITarget.Reset_Replication_Flags()
                                        Exit Try
                                    Case Else
                                End Select
                            End If
                        Else
                            AI_ReplNode.Operation = ZWaveAPI.clsAddRemReplicate.eAddRemRep_Op.Set_Learn_Replicate_Receive_ABORT
                            AI_ReplNode.OpResponse.Error_Abort = True
                            Dim Abrt As New ZWaveAPI.clsAddRemReplicate(APITarget)
                            Abrt.Start_LEARN_MODE_REPLICATE_RECEIVE_ABORT()
                            DoWait(5000)
                            APITarget.Reset_Replication_Flags()
                            Exit Try
                        End If
                    Else
                        AI_ReplNode.ProcError = True
                        Dim Abrt As New ZWaveAPI.clsAddRemReplicate(APITarget)
                        Abrt.Start_LEARN_MODE_REPLICATE_RECEIVE_ABORT()
                        DoWait(5000)
                        APITarget.Reset_Replication_Flags()
                        Exit Try
                    End If
                End If
                If AI_ReplNode.OpResponse IsNot Nothing Then
                    If AI_ReplNode.OpResponse.Started Then
                        If StatusShown = False Then
                            Status.Add("Replicate Receive started...")
                            StatusShown = True
                        End If
                        If AI_ReplNode.OpResponse.Error_Abort = False Then
                            Select Case AI_ReplNode.OpResponse.StatusReturn.LEARN_MODE_Status
                                ' While the target waits in learn mode, the prompt to start Send
                                ' on the other controller is repeated at most once per 10 s.
                                Case ZW_ControllerConst.LEARN_MODE_Status.LEARN_MODE_STARTED
                                    If CheckMessage() Then
                                        Status.Add("Activate the ""Send"" function on the other controller while it is close to your HomeSeer interface...")
                                    End If
                                Case ZW_ControllerConst.LEARN_MODE_Status.LEARN_MODE_FAILED
                                    ErrorString = "Error - Replicate Receive Failed reported by controller - you may try again.  Use ""Restart"" on your controller if necessary."
                                    Result = False
                                    SA(ErrorString, ReceiverStatusMsg)
                                    APITarget.Reset_Replication_Flags()
                                    Try
                                        DM.IFStuff_Verify()
                                    Catch ex As Exception

                                    End Try
                                    Result = False
                                    Exit Try
                                ' On LEARN_MODE_DONE the target's controller node ID is set to the
                                ' one it received, and only then does the finishing step run with
                                ' that same ID and the receive transfer mode.
                                Case ZW_ControllerConst.LEARN_MODE_Status.LEARN_MODE_DONE
                                    Timer.Reset()
                                    OperationTime = Date.Now
                                    SA("DONE - Replication Receive Operation is Complete.", ReceiverStatusMsg)
                                    If AI_ReplNode.OpResponse.StatusReturn.SET_LEARN_MODE_NodeID > 0 Then
                                        SA("Done. Node " & AI_ReplNode.OpResponse.StatusReturn.SET_LEARN_MODE_NodeID.ToString & " Added. ", ReceiverStatusMsg)
                                    Else
                                        SA("Done.  ", ReceiverStatusMsg)
                                    End If
                                    Dim nid As Byte = AI_ReplNode.OpResponse.StatusReturn.SET_LEARN_MODE_NodeID
                                    APITarget.SetCTRL_Node(nid)
                                    APITarget.m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_RECEIVE_APP_INFO
                                    APITarget.Replicate_or_AddNode_Finish(Me, AI_ReplNode.OpResponse.StatusReturn.SET_LEARN_MODE_NodeID, ZW_ConstantsEnums.transfer_modes.LAST_TRANSFER_RECEIVE)
                                    Result = True
                                    Exit Try
                                Case Else
                                    If CheckMessage() Then SA("Replication in progress, please wait...", ReceiverStatusMsg)

                            End Select
                        End If
                    End If
                End If
                ' Timer counts total time since the loop began, not time since the last activity.
                ' With the default 120 s, a receive still waiting for the other controller after 2
                ' minutes is aborted.
                If Timer.Elapsed.TotalSeconds > Op_Timeout.TotalSeconds Then
                    ErrorString = "No activity in over " & Op_Timeout.Minutes.ToString & " minutes - operation cancelled."
                    Dim Abrt As New ZWaveAPI.clsAddRemReplicate(APITarget)
                    Abrt.Start_LEARN_MODE_REPLICATE_RECEIVE_ABORT()
                    DoWait(5000)
                    APITarget.Reset_Replication_Flags()
                    Status.Add(ErrorString)
                    Result = False
                    LogError(ErrorString, Me)
                    Exit Try
                End If
                If AI_ReplNode.ProcError Then
                    ErrorString = "Error reported in the Replication Receive managing process - Replication Receive failed."
                    Status.Add(ErrorString)
                    Result = False
                    LogError(ErrorString, Me)
                    Exit Try
                End If
                ' A missing response after the abort handling is treated as a failure, since no
                ' normal ending was reported.
                If AI_ReplNode.OpResponse Is Nothing Then
                    ErrorString = "Error, the Replication Receive response object is null without reporting a normal ending - Replication Receive failed."
                    Status.Add(ErrorString)
                    Result = False
                    LogError(ErrorString, Me)
                    Exit Try
                End If
                If AI_ReplNode.OpResponse IsNot Nothing Then
                    If AI_ReplNode.OpResponse.Error_Abort Then
                        ErrorString = "Error reported in the Replication Receive response object, or function aborted - Replication Receive failed."
                        Result = False
                        LogError(ErrorString, Me)
                        Exit Try
                    End If
                End If
                Const STATUS_WAIT As Integer = 50
                DoWait(STATUS_WAIT)
            Loop
        Catch ex As Exception
            ErrorString = "Exception in Z-Wave Controller Function Replication Receive - cannot continue: (" & Erl() & ")=" & ex.Message
            Status.Add(ErrorString)
            Result = False
            LogError(ErrorString, Me)
        End Try


        CreatingDevices = False
        ZWave_Controller_OnlyOne = False
    End Sub

    ''' <summary>
    ''' Sets up security with a node just added. It asks the node for its security scheme, sends the
    ''' network key, and waits up to 10 s for the key verification. It then sends the scheme inherit
    ''' command and waits up to 10 s for its report. Finally it marks the node's local root as
    ''' existing with its security scheme done. Any failure before the key is verified returns
    ''' False, and exceptions are logged and also return False.
    ''' </summary>
    Private Function Controller_Security_Add_Node(NodeID As Integer) As Boolean
        Try
            If APITarget Is Nothing Then Return False
            If APITarget.App.SECURITY_SECURITY_SCHEME_GET(NodeID) = False Then
                LogError("Z-Wave was unable to negotiate a compatible security scheme with node " & NodeID.ToString, Me)
                Return False
            End If


            ' ** re-key
            ' ** network key set and verify

            APITarget.NetworkKeyVerifyReceived = False
            ' A key that was sent but could not be routed still counts as delivered. Every other
            ' transmit status stops the method.
            Select Case APITarget.NetworkKeySet(NodeID)
                Case ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_OK
                Case ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_NOROUTE
                Case Else
                    LogError("Node " & NodeID.ToString & " did not receive or accept our network security key - cannot continue.", Me)
                    Return False
            End Select
            Dim SW As Stopwatch = Nothing
            SW = New Stopwatch
            SW.Start()
            ' Polls every 100 ms, about 100 checks within the 10 s limit. NetworkKeyVerifyReceived
            ' was cleared before the send, so only a verification arriving after it counts.
            Do
                DoWait(100)
            Loop While Not APITarget.NetworkKeyVerifyReceived And SW.Elapsed.TotalSeconds < 10
            If APITarget.NetworkKeyVerifyReceived Then
                LogInfo("Security device (Node " & NodeID.ToString & ") is verified as operating securely in this network.", Me)
            Else
                Return False
            End If
            ' ** network key secure scheme inherit
            APITarget.NetworkKeySecuritySchemeInheritReportRecieved = False
            Select Case APITarget.NetworkKeySecuritySchemeInherit(NodeID)
                Case ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_OK
                Case ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_NOROUTE
                Case Else
                    LogError("Node " & NodeID.ToString & " could not send security scheme inherit - cannot continue.", Me)
                    Return False
            End Select
            ' The stopwatch is reused for the inherit report wait. The method goes on whether or
            ' not that report arrives within 10 s.
            SW.Reset()
            SW.Start()
            Do
                DoWait(100)
            Loop While Not APITarget.NetworkKeySecuritySchemeInheritReportRecieved And SW.Elapsed.TotalSeconds < 10

            Try
                ' A missing local root is only noted in the debug log; the method still returns
                ' True.
                If APITarget.LocalRoot(NodeID) Is Nothing Then
                    If gDebugLog Then
                        LogDebug("ZWave API " & APITarget.gFriendlyName & "'s copy of LocalRoot for Node " & NodeID.ToString & " is NULL")
                    End If
                Else
                    If APITarget.LocalRoot(NodeID).Exists = False Then APITarget.LocalRoot(NodeID).Exists = True
                    APITarget.LocalRoot(NodeID).SecuritySchemeDone = True
                End If
            Catch ex As Exception

            End Try

            Return True

        Catch ex As Exception
            LogError("Exception adding secure node (" & Erl() & "): " & ex.Message, Me)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The unsecure add runs the same worker as the secure one. The difference is applied inside
    ''' it: when the add finishes, the new node's secure flag is cleared if the controller page is
    ''' in bb_Add_Node_Unsecure mode.
    ''' </summary>
    Private Sub ZWave_ControllerFunctions_Replicate_Send_or_Add_Node_Unsecurely()
        ZWave_ControllerFunctions_Replicate_Send_or_Add_Node()
    End Sub
    ''' <summary>
    ''' Adds a node, replicates network data to another controller, or replicates while handing over
    ''' the primary role, chosen by Func. The role check passes installer or add-capable interfaces
    ''' at once; any other SUC, SIS or primary must already have nodes. After WaitForARROStart the
    ''' response is polled every 50 ms until done, failed, aborted, errored or past Op_Timeout (4
    ''' minutes here). On success the new node's data is fetched and Replicate_or_AddNode_Finish
    ''' completes the transfer.
    ''' </summary>
    Public Sub ZWave_ControllerFunctions_Replicate_Send_or_Add_Node()
        Try
            If APITarget.CTRL_IsInstaller Or
            APITarget.CTRL_IsAbleToAddNode Then
            Else
                If APITarget.CTRL_IsSUCorSISorPrimary Or
                APITarget.CTRL_IsAbleToAddNode Then
                    If APITarget.gZWave.GetNumberOfNodes > 0 Then
                    Else
                        ErrorString = "Error - There are no nodes in your Z-Wave controller interface to transmit."
                        Result = False
                        Exit Try
                    End If
                Else
                    ErrorString = "Error - Your HomeSeer interface must be the primary controller, SUC, SIS, or an inclusion controller to use this function."
                    Result = False
                    Exit Try
                End If
            End If

            Dim AI_ReplNode As New ZWaveAPI.clsAddRemReplicate(APITarget)
            Started = Date.Now
            OperationTime = Date.Now

            Dim Timer As Stopwatch = Nothing

            ' The request is started only when the network has nodes. With none, nothing is
            ' started here, and the launch check below ends the worker.
            If APITarget.gZWave.GetNumberOfNodes > 0 Then
                APITarget.m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_NOT_STARTED
                If Func = ZW_ControllerConst.enumMM.dd_Replicate_Send Or
                   Func = ZW_ControllerConst.enumMM.bb_Add_Node Or
                   Func = ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure Then
                    AI_ReplNode.Start_ADD_NODE_TO_NETWORK(193, Me)
                ElseIf Func = ZW_ControllerConst.enumMM.dd_Replicate_Shift_Primary Then
                    ' Shift primary uses CONTROLLER_CHANGE with the arguments 2 and False instead
                    ' of an add.
                    AI_ReplNode.Start_CONTROLLER_CHANGE(2, False, Me)
                End If

            End If

            WaitForARROStart(AI_ReplNode, APITarget)

            ' Without a function ID the target is soft-reset, and Exit Sub leaves the flag
            ' clearing to the dispatcher.
            If Not [Enum].IsDefined(GetType(Zensys.ZWave.Enums.FUNC), AI_ReplNode.OpRet.FuncID) Then
                ErrorString = "Did not get a function ID from ADD_NODE procedure start."
                Abort = True
                Result = False
                Status.Add("Failed to launch Add Node")
                Try
                    APITarget.FUNC_ID_SERIAL_API_SOFT_RESET()
                    DoWait(APITarget.SOFT_RESET_TIME)
                Catch ex As Exception

                End Try
                Exit Sub
            End If

            Dim StatusShown As Boolean = False
            Dim SendStatusShown As Boolean = False
            Dim SendStatusMsg As String = ""
            Timer = New Stopwatch
            Timer.Start()
            Dim DoneAny As Boolean = False
            Do
                AI_ReplNode.OpResponse = APITarget.Response(AI_ReplNode.OpRet)
                ' Unlike Create_Inclusion, each handled state here ends the worker at once with
                ' Exit Try. The adding and node-found states only refresh OperationTime, and
                ' because Abort stays True, the abort is tried again on the next pass.
                If Abort Then
                    APITarget.m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_ABORT

                    Dim Abrt As ZWaveAPI.clsAddRemReplicate = Nothing
                    Result = False
                    If DoneAny = False Then
                        Status.Add("Operation aborted by user request.")
                        DoneAny = True
                    End If
                    If AI_ReplNode.OpResponse IsNot Nothing Then
                        If AI_ReplNode.OpResponse.Started Then
                            If AI_ReplNode.OpResponse.Error_Abort = False AndAlso
                            AI_ReplNode.OpResponse.Complete = False Then
                                Select Case AI_ReplNode.OpResponse.StatusReturn.ADD_NODE_NETWORK_Status
                                    ' For add and replicate-send the abort matching ADD_NODE is
                                    ' sent; for shift primary the controller-change abort is sent.
                                    ' The same choice repeats in every branch below.
                                    Case ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_DONE, 99
                                        Abrt = Nothing
                                        Abrt = New ZWaveAPI.clsAddRemReplicate(APITarget)
                                        If Func = ZW_ControllerConst.enumMM.dd_Replicate_Send Or
                                        Func = ZW_ControllerConst.enumMM.bb_Add_Node Or
                                        Func = ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure Then
                                            Abrt.Start_ADD_NODE_TO_NETWORK_ABORT(AI_ReplNode.OpRet.SendID)
                                        Else
                                            Abrt.Start_CONTROLLER_CHANGE_REPLICATE_SEND_ABORT(AI_ReplNode.OpRet.SendID)
                                        End If
                                        APITarget.Reset_Replication_Flags()
                                        Exit Try
                                    Case ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_FAILED
                                        Abrt = Nothing
                                        Abrt = New ZWaveAPI.clsAddRemReplicate(APITarget)
                                        If Func = ZW_ControllerConst.enumMM.dd_Replicate_Send Or
                                        Func = ZW_ControllerConst.enumMM.bb_Add_Node Or
                                        Func = ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure Then
                                            Abrt.Start_ADD_NODE_TO_NETWORK_ABORT(AI_ReplNode.OpRet.SendID)
                                        Else
                                            Abrt.Start_CONTROLLER_CHANGE_REPLICATE_SEND_ABORT(AI_ReplNode.OpRet.SendID)
                                        End If
                                        APITarget.Reset_Replication_Flags()
                                        Exit Try
                                    Case ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_LEARN_READY
                                        ' ** we can't abort normally since the controller ends in an error
                                        AI_ReplNode.OpResponse.Error_Abort = True
                                        Abrt = Nothing
                                        Abrt = New ZWaveAPI.clsAddRemReplicate(APITarget)
                                        If Func = ZW_ControllerConst.enumMM.dd_Replicate_Send Or
                                        Func = ZW_ControllerConst.enumMM.bb_Add_Node Or
                                        Func = ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure Then
                                            Abrt.Start_ADD_NODE_TO_NETWORK_ABORT(AI_ReplNode.OpRet.SendID)
                                        Else
                                            Abrt.Start_CONTROLLER_CHANGE_REPLICATE_SEND_ABORT(AI_ReplNode.OpRet.SendID)
                                        End If
                                        DoWait(5000)
                                        APITarget.Reset_Replication_Flags()
                                        Exit Try
                                    Case ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_ADDING_SLAVE,
                                    ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_ADDING_CONTROLLER
                                        OperationTime = Date.Now

                                    Case ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_NODE_FOUND
                                        OperationTime = Date.Now
                                    Case ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_NOT_PRIMARY
                                        ' ** we do need to abort here to end the operation
                                        Abrt = Nothing
                                        Abrt = New ZWaveAPI.clsAddRemReplicate(APITarget)
                                        If Func = ZW_ControllerConst.enumMM.dd_Replicate_Send Or
                                        Func = ZW_ControllerConst.enumMM.bb_Add_Node Or
                                        Func = ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure Then
                                            Abrt.Start_ADD_NODE_TO_NETWORK_ABORT(AI_ReplNode.OpRet.SendID)
                                        Else
                                            Abrt.Start_CONTROLLER_CHANGE_REPLICATE_SEND_ABORT(AI_ReplNode.OpRet.SendID)
                                        End If
                                        APITarget.Reset_Replication_Flags()
                                        Exit Try
                                    Case ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_PROTOCOL_DONE
                                        AI_ReplNode.OpResponse.Error_Abort = True
                                        Abrt = Nothing
                                        Abrt = New ZWaveAPI.clsAddRemReplicate(APITarget)
                                        If Func = ZW_ControllerConst.enumMM.dd_Replicate_Send Or
                                        Func = ZW_ControllerConst.enumMM.bb_Add_Node Or
                                        Func = ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure Then
                                            Abrt.Start_ADD_NODE_TO_NETWORK_ABORT(AI_ReplNode.OpRet.SendID)
                                        Else
                                            Abrt.Start_CONTROLLER_CHANGE_REPLICATE_SEND_ABORT(AI_ReplNode.OpRet.SendID)
                                        End If
                                        DoWait(5000)
                                        APITarget.Reset_Replication_Flags()
                                        Exit Try
                                    Case Else
                                End Select
                            End If
                        Else
                            AI_ReplNode.Operation = ZWaveAPI.clsAddRemReplicate.eAddRemRep_Op.Add_Node_to_Network_ABORT
                            AI_ReplNode.OpResponse.Error_Abort = True
                            Abrt = New ZWaveAPI.clsAddRemReplicate(APITarget)
                            If Func = ZW_ControllerConst.enumMM.dd_Replicate_Send Or
                            Func = ZW_ControllerConst.enumMM.bb_Add_Node Or
                            Func = ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure Then
                                Abrt.Start_ADD_NODE_TO_NETWORK_ABORT(AI_ReplNode.OpRet.SendID)
                            Else
                                Abrt.Start_CONTROLLER_CHANGE_REPLICATE_SEND_ABORT(AI_ReplNode.OpRet.SendID)
                            End If
                            DoWait(5000)
                            APITarget.Reset_Replication_Flags()
                            Exit Try
                        End If
                    Else
                        AI_ReplNode.ProcError = True
                        Abrt = New ZWaveAPI.clsAddRemReplicate(APITarget)
                        If Func = ZW_ControllerConst.enumMM.dd_Replicate_Send Or
                        Func = ZW_ControllerConst.enumMM.bb_Add_Node Or
                        Func = ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure Then
                            Abrt.Start_ADD_NODE_TO_NETWORK_ABORT(AI_ReplNode.OpRet.SendID)
                        Else
                            Abrt.Start_CONTROLLER_CHANGE_REPLICATE_SEND_ABORT(AI_ReplNode.OpRet.SendID)
                        End If
                        DoWait(5000)
                        APITarget.Reset_Replication_Flags()
                        Exit Try
                    End If
                End If
                ' Progress here goes to the log through LogInfo, not to Status, so the caller's
                ' status text only receives the error and timeout lines.
                If AI_ReplNode.OpResponse IsNot Nothing Then
                    If AI_ReplNode.OpResponse.Started Then
                        If StatusShown = False Then
                            If Func = ZW_ControllerConst.enumMM.dd_Replicate_Send Then
                                LogInfo("Replicate Send started...")
                            ElseIf Func = ZW_ControllerConst.enumMM.bb_Add_Node Or
                            Func = ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure Then
                                LogInfo("Add Node started...")
                            Else
                                LogInfo("Replicate Send and Transfer Primary started...")
                            End If
                            StatusShown = True
                        End If
                        If AI_ReplNode.OpResponse.Error_Abort = False Then
                            Select Case AI_ReplNode.OpResponse.StatusReturn.ADD_NODE_NETWORK_Status
                                Case ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_LEARN_READY
                                    If CheckMessage() Then
                                        If Func = ZW_ControllerConst.enumMM.bb_Add_Node Or
                                            Func = ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure Then
                                            LogInfo("Activate the 'Add to Network' function on the device...")
                                        Else
                                            LogInfo("Activate the ""Receive"" function on the other controller while it is close to your HomeSeer interface...")
                                        End If
                                    End If

                                Case ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_NODE_FOUND
                                    LogInfo("A new node is being added...")

                                Case ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_ADDING_CONTROLLER
                                    LogInfo("Adding a new CONTROLLER...")

                                Case ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_ADDING_SLAVE
                                    LogInfo("Adding a new DEVICE NODE...")

                                Case ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_PROTOCOL_DONE
                                    OperationTime = Date.Now


                                ' On ADD_NODE_STATUS_DONE with a node ID, the new node is mapped
                                ' to the target's controller node in the network data, and after
                                ' 200 ms its details are fetched. A plain add updates just that
                                ' node, while replication rereads the whole controller. Exceptions
                                ' in that step are swallowed, so the finish below still runs.
                                Case ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_DONE
                                    Timer.Reset()
                                    OperationTime = Date.Now
                                    If Func = ZW_ControllerConst.enumMM.bb_Add_Node Or
                                        Func = ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure Then
                                        LogInfo("DONE - Add Node Operation is Complete.")
                                    Else
                                        LogInfo("DONE - Replication Send Operation is Complete.")
                                    End If

                                    Dim nid As Byte
                                    If AI_ReplNode.OpResponse.StatusReturn.ADD_NODE_NETWORK_NodeID > 0 Then
                                        LogInfo("Done. Node " & AI_ReplNode.OpResponse.StatusReturn.ADD_NODE_NETWORK_NodeID.ToString & " Added. ")
                                        nid = AI_ReplNode.OpResponse.StatusReturn.ADD_NODE_NETWORK_NodeID
                                        Try
                                            APITarget.MyNetwork.Remote_Interface_ID(nid) = APITarget.CTRL_Node

                                            DoWait(200)
                                            ' ** get the node details from the target network
                                            If Func = ZW_ControllerConst.enumMM.bb_Add_Node Or
                                            Func = ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure Then
                                                APITarget.GetControllerInfo_SimpleUpdate(False, nid)
                                            Else
                                                APITarget.GetControllerInfo(False, True)
                                            End If
                                        Catch ex As Exception

                                        End Try


                                        ' The unsecure mode is read from the global controller
                                        ' page rather than from Func, so it depends on that page
                                        ' still showing an unsecure add in progress.
                                        If APITarget.LocalRoot(nid) IsNot Nothing Then
                                            If Globals.MyHSPI IsNot Nothing AndAlso Globals.MyHSPI.ControllerPage IsNot Nothing Then
                                                If Globals.MyHSPI.ControllerPage.MyManageModeInProgress AndAlso
                                                Globals.MyHSPI.ControllerPage.MyManageMode = ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure Then
                                                    APITarget.LocalRoot(nid).ClearSecure()
                                                End If
                                            End If
                                        End If
                                    Else
                                        LogInfo("Done.  ")
                                    End If

                                    Result = True
                                    APITarget.m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_SEND_APP_INFO
                                    ' Replicate_or_AddNode_Finish receives the node ID even when
                                    ' it is 0, along with the send transfer mode.
                                    APITarget.Replicate_or_AddNode_Finish(Me, AI_ReplNode.OpResponse.StatusReturn.ADD_NODE_NETWORK_NodeID, ZW_ConstantsEnums.transfer_modes.LAST_TRANSFER_SEND)
                                    Exit Try
                                ' NOT_PRIMARY and FAILED reset the replication flags, re-verify
                                ' storage, set Abort and end the worker. These messages go to the
                                ' log rather than Status.
                                Case ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_NOT_PRIMARY
                                    If Func = ZW_ControllerConst.enumMM.bb_Add_Node Or
                                        Func = ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure Then
                                        ErrorString = "Error - Add Node Failed reported by controller - the controller was NOT the PRIMARY controller required for this operation."
                                    Else
                                        ErrorString = "Error - Replicate Send Failed reported by controller - the controller was NOT the PRIMARY controller required for this operation."
                                    End If
                                    Result = False
                                    LogInfo(ErrorString)
                                    APITarget.Reset_Replication_Flags()
                                    Try
                                        DM.IFStuff_Verify()
                                    Catch ex As Exception

                                    End Try
                                    Abort = True
                                    Exit Try

                                Case ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_FAILED
                                    If Func = ZW_ControllerConst.enumMM.bb_Add_Node Or
                                        Func = ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure Then
                                        ErrorString = "Error - Add Node Failed reported by controller - you may try again."
                                    Else
                                        ErrorString = "Error - Replicate Send Failed reported by controller - you may try again."
                                    End If
                                    LogInfo(ErrorString)

                                    Result = False
                                    APITarget.Reset_Replication_Flags()
                                    DoWait(250)
                                    Try
                                        DM.IFStuff_Verify()
                                    Catch ex As Exception

                                    End Try
                                    Abort = True
                                    Exit Try
                                Case Else
                            End Select

                        End If
                    End If
                End If
                ' Timer counts total time since the loop began. With the 4-minute limit the
                ' dispatcher sets for these functions, an add still waiting after 240 s is
                ' cancelled and storage is re-verified. No abort is sent to the controller on this
                ' path.
                If Timer.Elapsed.TotalSeconds > Op_Timeout.TotalSeconds Then
                    ErrorString = "No activity in over " & Op_Timeout.Minutes.ToString & " minutes - operation cancelled."
                    Status.Add(ErrorString)
                    LogError(ErrorString, Me)
                    Result = False
                    Try
                        DM.IFStuff_Verify()
                    Catch ex As Exception

                    End Try
                    Exit Try
                End If
                If AI_ReplNode.ProcError Then
                    If Func = ZW_ControllerConst.enumMM.bb_Add_Node Or
                            Func = ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure Then
                        ErrorString = "Error reported in the Add Node managing process - Add Node failed."
                    Else
                        ErrorString = "Error reported in the Replication Send managing process - Replication Send failed."
                    End If
                    Status.Add(ErrorString)
                    Result = False
                    LogError(ErrorString, Me)
                    Exit Try
                End If

                If AI_ReplNode.OpResponse Is Nothing Then
                    If Func = ZW_ControllerConst.enumMM.bb_Add_Node Or
                            Func = ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure Then
                        ErrorString = "Error, the Add Node response object is null and a normal ending was not reported - Add Node failed."
                    Else
                        ErrorString = "Error, the Replication Send response object is null and a normal ending was not reported - Replication Send failed."
                    End If
                    Status.Add(ErrorString)
                    Result = False
                    LogError(ErrorString, Me)
                    Exit Try
                End If

                If AI_ReplNode.OpResponse IsNot Nothing Then
                    If AI_ReplNode.OpResponse.Error_Abort Then
                        If Func = ZW_ControllerConst.enumMM.bb_Add_Node Or
                                Func = ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure Then
                            ErrorString = "Error reported in the Add Node response object - Add Node failed."
                        Else
                            ErrorString = "Error reported in the Replication Send response object - Replication Send failed."
                        End If
                        Status.Add(ErrorString)
                        Result = False
                        LogError(ErrorString, Me)
                        Exit Try
                    End If
                End If

                Const STATUS_WAIT As Integer = 50
                DoWait(STATUS_WAIT)
            Loop
        Catch ex As Exception
            If Func = ZW_ControllerConst.enumMM.bb_Add_Node Or
                            Func = ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure Then
                ErrorString = "Exception in Z-Wave Controller Function Add Node - cannot continue: (" & Erl() & ")=" & ex.Message
            Else
                ErrorString = "Exception in Z-Wave Controller Function Replication Send - cannot continue: (" & Erl() & ")=" & ex.Message
            End If

            Result = False
            LogError(ErrorString, Me)
        End Try

        CreatingDevices = False
        ZWave_Controller_OnlyOne = False
    End Sub

    ''' <summary>
    ''' Runs a device synchronization for the target's network. It refuses to start while
    ''' CreatingDevices is already True. It queues target.Check_Devices on the thread pool,
    ''' refreshes controller info for an import scan, then starts Devices_00_Start with a mode
    ''' chosen by Func. Exceptions from those steps are swallowed, so Result is True unless the
    ''' outer block fails.
    ''' </summary>
    Private Sub ZWave_ControllerFunctions_Scan_ReScan()
        Try
            ' The refusal sets KeepCreatingDevices and leaves through Exit Sub, so neither this
            ' worker nor the dispatcher clears CreatingDevices; only ZWave_Controller_OnlyOne is
            ' released by the dispatcher.
            If CreatingDevices = False Then
            Else
                ErrorString = "A synchronization is already in progress - please wait for that to finish before launching a new one."
                Result = False
                KeepCreatingDevices = True
                Exit Sub
            End If
            Started = Date.Now
            Status.Add("Loading network information from your Z-Wave interface...")
            ' The Loading line and its Done line are posted together, before any loading has
            ' happened.
            Status.Add("Done.")
            Status.Add("Synchronizing network information against HomeSeer devices...")

            Try
                Dim target As ZWaveAPI = APITarget
                ' The lambda captures the local copy target rather than the field, so the queued
                ' check uses the interface current at queue time. The state argument is ignored by
                ' the lambda, and the check runs alongside the steps below.
                ThreadPool.QueueUserWorkItem(Sub() target.Check_Devices(), APITarget)
            Catch ex As Exception

            End Try
            Try
                If Func = ZW_ControllerConst.enumMM.bb_Import_Scan Then
                    APITarget.GetControllerInfo_SimpleUpdate(True, 0)
                End If
            Catch ex As Exception

            End Try
            Try
                ' Light, full and import pass the modes 2, 3 and 1 to Devices_00_Start, together
                ' with this instance. Any other Func starts nothing here.
                If Func = ZW_ControllerConst.enumMM.bb_Rescan_Light Then
                    APITarget.gZWave.Devices_00_Start(False, Me, 2, Nothing, 0)

                ElseIf Func = ZW_ControllerConst.enumMM.bb_Rescan_Full Then
                    APITarget.gZWave.Devices_00_Start(False, Me, 3, Nothing, 0)

                ElseIf Func = ZW_ControllerConst.enumMM.bb_Import_Scan Then
                    APITarget.gZWave.Devices_00_Start(False, Me, 1, Nothing, 0)
                End If

            Catch ex As Exception
            End Try
            LogInfo("Finished with Z-Wave device synchronization.", Me)
            ' Result is True even when the calls above threw, because their exceptions are
            ' swallowed.
            Result = True
        Catch ex As Exception
            ErrorString = "Exception in Z-Wave Controller Function Scan/Rescan - cannot continue: (" & Erl() & ")=" & ex.Message
            Result = False
            LogError(ErrorString)
        End Try


        CreatingDevices = False
        ZWave_Controller_OnlyOne = False
    End Sub
    ''' <summary>
    ''' Adds a status line only when it differs from the previous one held in PSA, then remembers
    ''' it. Example: calling SA with the same text twice adds one line, and A, B, A adds three. A
    ''' Nothing PSA becomes an empty string, and a Nothing message adds nothing.
    ''' </summary>
    Private Sub SA(ByVal sIN As String, ByRef PSA As String)
        Try
            If PSA Is Nothing Then PSA = ""
            If sIN Is Nothing Then Exit Sub
            If PSA <> sIN Then
                Status.Add(sIN)
                PSA = sIN
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' True whenever there is no error text, so a clean run needs no acknowledgement. Otherwise it
    ''' returns the flag set by the caller. Reading it also turns a Nothing ErrorString into an
    ''' empty string.
    ''' </summary>
    Public Property ErrorAcknowledged() As Boolean
        Get
            If ErrorString Is Nothing Then ErrorString = ""
            If String.IsNullOrEmpty(ErrorString.Trim) Then Return True
            Return mvarErrorAcknowledged
        End Get
        Set(ByVal Value As Boolean)
            mvarErrorAcknowledged = Value
        End Set
    End Property
    Private mvarErrorAcknowledged As Boolean = False
    ''' <summary>
    ''' Makes the target send its node information, with destination 255 and transmit options 17,
    ''' and takes the send's return value as Result. It refuses to run while CreatingDevices is
    ''' True, in the same way as the scan worker.
    ''' </summary>
    Public Sub ZWave_ControllerFunctions_Include_Button()
        ' ** do not include auto-sync creating devices since it may be running
        ' ** in another thread and Z-Wave class lock is not in an outer scope
        Try
            If CreatingDevices = False Then
            Else
                ErrorString = "A synchronization is already in progress - please wait for that to finish before launching a new operation."
                Result = False
                KeepCreatingDevices = True
                Exit Sub
            End If
            OperationTime = Date.Now
            Started = Date.Now
            Dim NN As Byte = 0
            NN = 4
            NN = 1
            Dim TOPT As Byte = 17
            Result = APITarget.Public_FUNC_ID_ZW_SEND_NODE_INFORMATION(255, TOPT, True)
        Catch ex As Exception
            ErrorString = "Exception in Z-Wave Controller Function Include Button - cannot continue: (" & Erl() & ")=" & ex.Message
            Result = False
            LogError(ErrorString)
        End Try

        CreatingDevices = False
        ZWave_Controller_OnlyOne = False
    End Sub
    ''' <summary>
    ''' Removes a node from the network through the target controller. After the controller reports
    ''' REMOVE_NODE_STATUS_DONE with a node ID, it runs Remove_Node_Finish and a failed-node removal
    ''' for that ID, then replaces the node's local and network roots with fresh non-existing ones.
    ''' It also deletes every device reference tied to the node, from hs and from DM, and saves the
    ''' network. Timeouts and errors send a remove abort and call Remove_Node_Finish.
    ''' </summary>
    Public Sub ZWave_ControllerFunctions_RemoveNode()
        Try
            If APITarget Is Nothing Then
                ErrorString = "Error - Your Z-Wave interface did not initialize properly or is not functioning properly."
                Result = False
                Exit Try
            End If
            If APITarget.InitFull = False Then
                ErrorString = "Error - Your Z-Wave interface did not initialize properly or is not functioning properly."
                Result = False
                Exit Try
            End If

            ' Only SUC, SIS, primary or add-capable interfaces may remove nodes.
            If APITarget.CTRL_IsSUCorSISorPrimary Or
            APITarget.CTRL_IsAbleToAddNode Then
            Else
                ErrorString = "Error - Your HomeSeer interface must be the primary controller, SUC, SIS, or Inclusion Controller to use this function."
                Result = False
                Exit Try
            End If
            Started = Date.Now
            OperationTime = Date.Now
            LogInfo("Please wait...")
            Dim AI_ReplNode As New ZWaveAPI.clsAddRemReplicate(APITarget)
            ' The remove is started with mode argument 1 and this instance.
            AI_ReplNode.Start_REMOVE_NODE_FROM_NETWORK(1, Me)
            WaitForARROStart(AI_ReplNode, APITarget)

            ' Without a function ID the target is soft-reset, and Exit Sub leaves the flag
            ' clearing to the dispatcher.
            If Not [Enum].IsDefined(GetType(Zensys.ZWave.Enums.FUNC), AI_ReplNode.OpRet.FuncID) Then
                ErrorString = "Did not get a function ID from REMOVE_NODE procedure start."
                Abort = True
                Result = False
                LogInfo("Failed to launch Remove Node")
                Try
                    APITarget.FUNC_ID_SERIAL_API_SOFT_RESET()
                    DoWait(APITarget.SOFT_RESET_TIME)
                Catch ex As Exception

                End Try
                Exit Sub
            End If
            Dim Timer As Stopwatch = Nothing
            Dim SubStatusShown As Boolean = False
            Dim NodeStatusShown As Boolean = False
            Dim RemovedNode As Byte = 0
            Timer = New Stopwatch
            Timer.Start()
            Dim DoneAbort As Boolean = False
            ' The response is fetched once, before the loop. The loop reads this same reference on
            ' each pass without fetching it again, so progress can only show through changes made
            ' to this object.
            AI_ReplNode.OpResponse = APITarget.Response(AI_ReplNode.OpRet)
            Do
                ' The first pass after Abort marks the response Error_Abort, sends the remove
                ' abort, waits 5 s and ends the worker, so the status-driven branches that follow
                ' are not reached in that case.
                If Abort Then
                    Result = False
                    If DoneAbort = False Then
                        LogInfo("Operation aborted by user request.")
                        DoneAbort = True
                        AI_ReplNode.Operation = ZWaveAPI.clsAddRemReplicate.eAddRemRep_Op.Remove_Node_from_Network_ABORT
                        AI_ReplNode.OpResponse.Error_Abort = True
                        Dim Abrt As New ZWaveAPI.clsAddRemReplicate(APITarget)
                        Abrt.Start_REMOVE_NODE_FROM_NETWORK_ABORT(AI_ReplNode.OpRet.SendID)
                        DoWait(5000)
                        Exit Try

                    End If
                    If AI_ReplNode.OpResponse IsNot Nothing Then
                        If AI_ReplNode.OpResponse.Started Then
                            If AI_ReplNode.OpResponse.Error_Abort = False AndAlso
                            AI_ReplNode.OpResponse.Complete = False Then
                                Select Case AI_ReplNode.OpResponse.StatusReturn.REMOVE_NODE_NETWORK_Status
                                    Case ZW_ControllerConst.REMOVE_NODE_NETWORK_Status.REMOVE_NODE_STATUS_DONE
                                        Exit Try
                                    Case ZW_ControllerConst.REMOVE_NODE_NETWORK_Status.REMOVE_NODE_STATUS_FAILED
                                        Exit Try
                                    Case ZW_ControllerConst.REMOVE_NODE_NETWORK_Status.REMOVE_NODE_STATUS_NOT_PRIMARY
                                        Exit Try
                                    Case ZW_ControllerConst.REMOVE_NODE_NETWORK_Status.REMOVE_NODE_STATUS_LEARN_READY,
                                        ZW_ControllerConst.REMOVE_NODE_NETWORK_Status.REMOVE_NODE_STATUS_NODE_FOUND,
                                        ZW_ControllerConst.REMOVE_NODE_NETWORK_Status.REMOVE_NODE_STATUS_REMOVING_SLAVE,
                                        ZW_ControllerConst.REMOVE_NODE_NETWORK_Status.REMOVE_NODE_STATUS_REMOVING_CONTROLLER
                                        ' ** we can't abort normally since the controller ends in an error
                                        AI_ReplNode.OpResponse.Error_Abort = True
                                        Dim Abrt As New ZWaveAPI.clsAddRemReplicate(APITarget)
                                        Abrt.Start_REMOVE_NODE_FROM_NETWORK_ABORT(AI_ReplNode.OpRet.SendID)
                                        DoWait(5000)
                                        Exit Try
                                    Case Else
                                End Select
                            End If
                        Else
                            AI_ReplNode.Operation = ZWaveAPI.clsAddRemReplicate.eAddRemRep_Op.Remove_Node_from_Network_ABORT
                            AI_ReplNode.OpResponse.Error_Abort = True
                            Dim Abrt As New ZWaveAPI.clsAddRemReplicate(APITarget)
                            Abrt.Start_REMOVE_NODE_FROM_NETWORK_ABORT(AI_ReplNode.OpRet.SendID)
                            DoWait(5000)
                            Exit Try
                        End If
                    Else
                        AI_ReplNode.ProcError = True
                        Dim Abrt As New ZWaveAPI.clsAddRemReplicate(APITarget)
                        Abrt.Start_REMOVE_NODE_FROM_NETWORK_ABORT(AI_ReplNode.OpRet.SendID)
                        DoWait(5000)
                        Exit Try
                    End If
                End If
                ' SubStatus is new on every pass, so SA here adds each error line without
                ' comparing it with earlier passes.
                Dim SubStatus As String = ""
                If AI_ReplNode.OpResponse IsNot Nothing Then
                    If AI_ReplNode.OpResponse.Started Then
                        Select Case AI_ReplNode.OpResponse.StatusReturn.REMOVE_NODE_NETWORK_Status
                            Case ZW_ControllerConst.REMOVE_NODE_NETWORK_Status.REMOVE_NODE_STATUS_LEARN_READY
                                If CheckMessage() Then
                                    LogInfo("Activate the 'Remove from Network' function on the device...")
                                End If
                            Case ZW_ControllerConst.REMOVE_NODE_NETWORK_Status.REMOVE_NODE_STATUS_NODE_FOUND
                                ' NodeStatusShown and SubStatusShown make the found and removing
                                ' messages appear once each, however many passes report them.
                                If NodeStatusShown = False Then
                                    NodeStatusShown = True
                                    LogInfo("The controller found a node to be removed...")
                                End If
                            Case ZW_ControllerConst.REMOVE_NODE_NETWORK_Status.REMOVE_NODE_STATUS_REMOVING_CONTROLLER
                                If SubStatusShown = False Then
                                    SubStatusShown = True
                                    LogInfo("Remove Node from Network is removing a CONTROLLER node...")
                                End If
                            Case ZW_ControllerConst.REMOVE_NODE_NETWORK_Status.REMOVE_NODE_STATUS_REMOVING_SLAVE
                                If SubStatusShown = False Then
                                    SubStatusShown = True
                                    LogInfo("Remove Node from Network is removing a DEVICE node...")
                                End If
                            Case ZW_ControllerConst.REMOVE_NODE_NETWORK_Status.REMOVE_NODE_STATUS_FAILED
                                Dim Abrt As New ZWaveAPI.clsAddRemReplicate(APITarget)
                                Abrt.Start_REMOVE_NODE_FROM_NETWORK_ABORT(AI_ReplNode.OpRet.SendID)
                                ErrorString = "Error - Remove Node Failed reported by controller - you may try again.  Use ""Restart"" on your controller if necessary."
                                Result = False
                                SA(ErrorString, SubStatus)
                                LogError(ErrorString, Me)
                                Exit Try

                            Case ZW_ControllerConst.REMOVE_NODE_NETWORK_Status.REMOVE_NODE_STATUS_NOT_PRIMARY
                                ' ** probably no need to abort here
                                ErrorString = "Error - Remove Node Failed reported by controller because the controller is not the PRIMARY controller."
                                Result = False
                                SA(ErrorString, SubStatus)
                                LogError(ErrorString, Me)
                                Exit Try
                            ' With a node ID, the worker waits 2 s and then runs
                            ' Remove_Node_Finish before the local cleanup. With ID 0 only the
                            ' completion message is logged, and Result still becomes True.
                            Case ZW_ControllerConst.REMOVE_NODE_NETWORK_Status.REMOVE_NODE_STATUS_DONE
                                If AI_ReplNode.OpResponse.StatusReturn.REMOVE_NODE_NETWORK_NodeID > 0 Then
                                    RemovedNode = AI_ReplNode.OpResponse.StatusReturn.REMOVE_NODE_NETWORK_NodeID
                                    DoWait(2000)

                                    APITarget.Remove_Node_Finish(Me)
                                Else
                                    LogInfo("DONE - Remove Node Operation is Complete.")
                                End If
                                Dim MyN As clsZWNetwork_V3dot0 = Nothing
                                MyN = APITarget.MyNetwork

                                Dim NNF As Byte = 0

                                If RemovedNode > 0 Then
                                    If gDebugLog Then
                                        LogDebug("Removed node " & RemovedNode.ToString & " from the network.")
                                    End If
                                    Try

                                        ' NNF keeps the removed ID for the check after this block.
                                        ' It stays 0 when no node ID was reported.
                                        NNF = RemovedNode
                                        If ZWave_Utils.ValidNode(NNF) AndAlso
                                        APITarget.LocalRoot(NNF) IsNot Nothing Then

                                            ' RFNSObject removes the node from the controller's
                                            ' failed list. Its status is polled every 20 ms, and
                                            ' each change is copied to Status. The loop has no
                                            ' time limit and ends only on Complete or Error_Abort.
                                            Dim RF As New RFNSObject(APITarget.MyNetwork, APITarget)
                                            RF.RemoveFailedNode(NNF)
                                            Dim RFTimer As Stopwatch = New Stopwatch
                                            Dim prevStatus As String = ""
                                            RFTimer.Start()
                                            Do
                                                Call DoWait(20)
                                                If RF IsNot Nothing Then
                                                    If prevStatus <> RF.Status Then
                                                        prevStatus = RF.Status
                                                        Status.Add(prevStatus)
                                                    End If
                                                End If
                                            Loop While RF IsNot Nothing AndAlso RF.Complete = False AndAlso RF.Error_Abort = False
                                            If RF Is Nothing Then
                                                LogInfo("Node removal process object is nothing - node removal likely failed.")
                                            Else
                                                If RF.Error_Abort Then
                                                    LogInfo("Node removal process reported an abnormal ending - node removal failed.")
                                                ElseIf RF.Complete Then
                                                Else
                                                    LogInfo("Node removal process ended with an abnormal condition - node removal likely failed.")
                                                End If
                                            End If
                                            ' Whatever the failed-node removal reported, the local
                                            ' root is replaced by a fresh one that does not exist,
                                            ' and the network is told the node is gone.
                                            APITarget.LocalRoot(NNF) = New clsZWaveRoot_3dot0(NNF, APITarget.MyNetwork.HomeIDRaw)
                                            APITarget.LocalRoot(NNF).Exists = False
                                            If MyN IsNot Nothing Then
                                                MyN.NodeRemovedCheckData(NNF)
                                            End If
                                        End If
                                    Catch ex As Exception

                                    End Try
                                    ' Each device record with the removed node ID contributes its
                                    ' own reference, its associated device references from hs, and
                                    ' every device the Z-Wave class finds for that node ID. The
                                    ' list is built per device record, and a reference is added
                                    ' only once.
                                    Dim listN As List(Of clsZWaveDevice) = APITarget.MyNetwork.MyDevices
                                    If listN IsNot Nothing AndAlso listN.Count > 0 Then
                                        For Each d As clsZWaveDevice In listN
                                            If d Is Nothing Then Continue For
                                            If d.Node_ID = RemovedNode Then
                                                Dim dvl As New List(Of Integer)
                                                If Not dvl.Contains(d.dvRef) Then dvl.Add(d.dvRef)
                                                If d.HSDV IsNot Nothing Then
                                                    For Each id As Integer In d.HSDV.AssociatedDevices(hs)
                                                        If Not dvl.Contains(id) Then dvl.Add(id)
                                                    Next
                                                End If
                                                Dim dva() As clsZWaveDevice = APITarget.gZWave.Find_Devices_Using_ZWave_NodeID(d.Node_ID)
                                                If dva IsNot Nothing AndAlso dva.Count > 0 Then
                                                    For Each dd As clsZWaveDevice In dva
                                                        If Not dvl.Contains(dd.dvRef) Then dvl.Add(dd.dvRef)
                                                    Next
                                                End If
                                                Try
                                                    ' Both the interface's local root and the network's
                                                    ' root for the node are replaced with fresh
                                                    ' non-existing roots. Failures are swallowed so that
                                                    ' device deletion still happens.
                                                    APITarget.LocalRoot(RemovedNode) = New clsZWaveRoot_3dot0(RemovedNode, APITarget.MyNetwork.HomeIDRaw)
                                                    APITarget.LocalRoot(RemovedNode).Exists = False
                                                Catch ex As Exception

                                                End Try
                                                Try
                                                    APITarget.MyNetwork.ZWRoot(RemovedNode) = New clsZWaveRoot_3dot0(RemovedNode, APITarget.MyNetwork.HomeIDRaw)
                                                    APITarget.MyNetwork.ZWRoot(RemovedNode).Exists = False
                                                Catch ex As Exception

                                                End Try
                                                ' References of 0 or less are skipped. Deleting from
                                                ' hs and from DM are separate tries, so one failing
                                                ' does not prevent the other.
                                                For Each i As Integer In dvl
                                                    If i > 0 Then
                                                        Try
                                                            hs.DeleteDevice(i)
                                                        Catch ex As Exception

                                                        End Try
                                                        Try
                                                            DM.Device_Delete(i)
                                                        Catch ex As Exception

                                                        End Try
                                                    End If
                                                Next
                                                If dvl.Count > 0 Then
                                                    ' The network is saved only when some reference was
                                                    ' collected for this device record.
                                                    DoDBConfigItem(DBDoWhat.SaveZWNetwork, APITarget.MyNetwork, 0)
                                                End If

                                            End If
                                        Next
                                    End If
                                End If

                                ' The network's node-removed check runs here again, for the ID
                                ' kept in NNF.
                                If ZWave_Utils.ValidNode(NNF) Then
                                    If MyN IsNot Nothing Then MyN.NodeRemovedCheckData(NNF)
                                End If


                                Result = True
                                Exit Try
                            Case Else
                        End Select

                    End If
                End If

                ' Timer counts total time since the loop began. Remove is not given a longer limit
                ' by the dispatcher, so it ends after 120 s.
                If Timer.Elapsed.TotalSeconds > Op_Timeout.TotalSeconds Then

                    Dim Abrt As New ZWaveAPI.clsAddRemReplicate(APITarget)
                    Abrt.Start_REMOVE_NODE_FROM_NETWORK_ABORT(AI_ReplNode.OpRet.SendID)
                    ErrorString = "No activity in over " & Op_Timeout.Minutes.ToString & " minutes - operation cancelled."
                    Status.Add(ErrorString)
                    LogError(ErrorString, Me)
                    Result = False
                    APITarget.Remove_Node_Finish(Me)
                    Exit Try
                End If
                If AI_ReplNode.ProcError Then

                    Dim Abrt As New ZWaveAPI.clsAddRemReplicate(APITarget)
                    Abrt.Start_REMOVE_NODE_FROM_NETWORK_ABORT(AI_ReplNode.OpRet.SendID)
                    ErrorString = "Error reported in the Remove Node from Network managing process - Remove Node failed."
                    Status.Add(ErrorString)
                    Result = False
                    LogError(ErrorString, Me)
                    APITarget.Remove_Node_Finish(Me)
                    Exit Try
                End If
                If AI_ReplNode.OpResponse Is Nothing Then

                    Dim Abrt As New ZWaveAPI.clsAddRemReplicate(APITarget)
                    Abrt.Start_REMOVE_NODE_FROM_NETWORK_ABORT(AI_ReplNode.OpRet.SendID)

                    ErrorString = "Error, the Remove Node from Network response object is null and a normal ending was not reported - Remove Node failed."
                    Status.Add(ErrorString)
                    Result = False
                    LogError(ErrorString, Me)
                    APITarget.Remove_Node_Finish(Me)
                    Exit Try
                End If
                If AI_ReplNode.OpResponse IsNot Nothing Then
                    If AI_ReplNode.OpResponse.Error_Abort Then

                        Dim Abrt As New ZWaveAPI.clsAddRemReplicate(APITarget)
                        Abrt.Start_REMOVE_NODE_FROM_NETWORK_ABORT(AI_ReplNode.OpRet.SendID)

                        ErrorString = "Error reported in the Remove Node from Network response object - Remove Node failed."
                        Status.Add(ErrorString)
                        Result = False
                        LogError(ErrorString, Me)
                        APITarget.Remove_Node_Finish(Me)
                        Exit Try
                    End If
                End If

                ' Remove polls every 100 ms, twice the interval of the add and replicate loops.
                Const STATUS_WAIT As Integer = 100
                DoWait(STATUS_WAIT)
            Loop
        Catch ex As Exception
            ' An exception here only sets ErrorString and logs it at info level. Result is not
            ' changed.
            ErrorString = "Exception in Z-Wave Controller Function Remove Node - cannot continue: " & ex.Message
            LogInfo(ErrorString)
        End Try


        CreatingDevices = False
        ZWave_Controller_OnlyOne = False
    End Sub

End Class

' Handles the postbacks of the controller management page in two ways. A periodic poll whose
' action is "updatetime" reports progress of the running ControllerFunction, notices when it stops
' or times out, resets the manage mode, re-enables buttons and may chain an automatic Sync All.
' Any other postback is a form submit that selects an operation, sets its file, home ID or
' checkbox options, and steps it through confirm, go or abort by setting the shared flags. Both
' ways share MyManageMode, ManageMode, MyManageModeInProgress, MyManageModeGo,
' MyManageModeConfirm, MyControllerFunc and LastIF. Replies go back as HTML in divToUpdate and
' element attribute changes in propertySet, keyed by element IDs.
Imports System.Collections.Generic
Imports HomeSeerAPI

Imports Scheduler
Imports System.Web
Imports ZWaveLib
Imports Scheduler.clsDeviceEnumeration

Partial Public Class ControllersWebPage
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder
#Region "Enums"

    ''' <summary>
    ''' Button kinds numbered from zero, with zero meaning no button.
    ''' </summary>
    Friend Enum eButton
        Nuttin = 0
        Add_ = 1
        Delete_ = 2
        Init_ = 3
        Offline_ = 4
    End Enum

#End Region


#Region "Post Back Processing"

    ''' <summary>
    ''' Parses data as a URL query string and takes the poll branch or the form branch from the
    ''' "action" value; all results reach the page through divToUpdate and propertySet rather than a
    ''' return value.
    ''' </summary>
    Private Sub postBackProcManage(ByVal data As String,
                                   ByVal user As String,
                                   ByVal userRights As Integer)


        Dim parts As Collections.Specialized.NameValueCollection

        Dim n As String = ""
        Dim v As String = ""
        ' Holds the interface key of the last operation chosen through the OpSelect drop-down,
        ' because it is stored in the shared gUsersUnique. It is used to rebuild the IDs of that
        ' interface's buttons.
        Dim PrevBtn As String = ControllersWebPage.gUsersUnique    'default in case it's not there.

        Dim OpIface As Interface_INI_Data = Nothing
        Dim statmsg As String = ""
        ' Set only when an interface whose Unique matches LastIF is found, and used as a fallback
        ' target for the auto-sync.
        Dim GoIface As ZWaveAPI = Nothing
        ' NameValueCollection joins repeated keys, so parts(name) gives every value of a
        ' duplicated field as one comma-separated string.
        parts = HttpUtility.ParseQueryString(data)

        If parts("action") = "updatetime" Then
            If MyControllerFunc IsNot Nothing Then
                ' Text returned by TakeNew is appended to the ZWC_Func div through the
                ' "appenddiv=" property, not written over it; empty text adds nothing.
                Dim s As String = MyControllerFunc.Status.TakeNew()
                If s = "" Then
                Else
                    divToUpdate.Add("ZWC_Func", s)
                    propertySet.Add("ZWC_Func", "appenddiv=")
                End If
            End If

            'Autosync when done.
            If MyManageModeInProgress Then
                ' Auto-sync is considered only once the operation has stopped running while the
                ' page still records it as in progress.
                If MyControllerFunc IsNot Nothing Then
                    If MyControllerFunc.Running = False Then
                        Dim ApiTarget As ZWaveAPI = MyControllerFunc.APITarget
                        If ApiTarget Is Nothing Then
                            'try alternate
                            ApiTarget = GoIface
                        End If

                        Dim MultipleW_IfacesOnNetwork As Boolean = False

                        If ApiTarget IsNot Nothing Then
                            Dim st As clsZWDataManager.clsZWStuff = Nothing
                            ' The interface records are looked up by the target's home ID, and a
                            ' count above 1 means several interfaces share that network, so their
                            ' copies of the node list need syncing.
                            st = DM.IFStuff_Get(ApiTarget.CTRL_HomeID)
                            If st IsNot Nothing Then
                                If st.IFace_Count > 1 Then
                                    MultipleW_IfacesOnNetwork = True
                                End If
                            End If
                        End If

                        If MultipleW_IfacesOnNetwork Then

                            Dim ConditionsMeetForAutoSync As Boolean = False

                            ' Only adding a node (secure or not), removing one, or receiving or
                            ' shifting a primary through replication changes the network in a way
                            ' that triggers the sync; every other mode leaves it off.
                            Select Case MyManageMode
                                Case ZW_ControllerConst.enumMM.bb_Add_Node,
                                        ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure

                                    ConditionsMeetForAutoSync = True

                                Case ZW_ControllerConst.enumMM.bb_Remove_Node

                                    ConditionsMeetForAutoSync = True

                                Case ZW_ControllerConst.enumMM.dd_Replicate_Receive,
                                        ZW_ControllerConst.enumMM.dd_Replicate_Shift_Primary

                                    ConditionsMeetForAutoSync = True

                            End Select

                            If ConditionsMeetForAutoSync Then

                                If MyControllerFunc IsNot Nothing Then
                                    If MyControllerFunc.APITarget IsNot Nothing Then
                                        ApiTarget = MyControllerFunc.APITarget
                                    End If
                                End If

                                If ApiTarget Is Nothing Then
                                    ApiTarget = GoIface
                                End If

                                Dim tapi As ZWaveAPI = Nothing

                                ' When the network's main interface is a different object from the
                                ' target, the sync runs from the main one. Any exception along the
                                ' chain leaves tapi Nothing, and the target is used.
                                Try
                                    If ApiTarget.MyNetwork.gZWave.ZWMain.Equals(ApiTarget) = False Then
                                        tapi = ApiTarget.MyNetwork.gZWave.ZWMain
                                    End If
                                Catch ex As Exception

                                End Try

                                LogInfo("  ", MyControllerFunc)
                                LogInfo("Automatically Starting Sync All Interfaces...", MyControllerFunc)
                                ' InProgress stays True and the new ControllerFunction replaces
                                ' the finished one, so the completion check below reads the state
                                ' of the sync instead of the operation that just ended.
                                MyManageModeGo = False
                                MyManageModeInProgress = True
                                ManageMode = ZW_ControllerConst.enumMM.ee_Sync_All
                                MyManageMode = ZW_ControllerConst.enumMM.ee_Sync_All

                                MyControllerFunc = New ControllerFunction
                                If tapi Is Nothing Then
                                    MyControllerFunc.APITarget = ApiTarget
                                Else
                                    MyControllerFunc.APITarget = tapi
                                End If
                                MyControllerFunc.Func = MyManageMode
                                ' Stamped so the timeout test below counts from this start.
                                MyControllerFunc.OperationTime = Date.Now
                                MyControllerFunc.Start()

                            End If
                        End If
                    End If
                End If
            End If


            ' Set when an operation ended or was timed out during this poll; it gates the LastIF
            ' interface lookup further down.
            Dim updatedmin As Boolean = False
            If MyManageModeInProgress Then
                If MyControllerFunc IsNot Nothing Then
                    If MyControllerFunc.Running = False Then
                        MyManageModeInProgress = False
                        MyManageModeGo = False
                        ' Re-enables the close, operation select, offline and new-interface
                        ' controls of the interface in PrevBtn. Each ID is the prefix, the
                        ' interface key and the fixed suffix.
                        propertySet.Add("CLOSE_" & PrevBtn & "_ID598385", "button=disabled=false")
                        propertySet.Add("OpSelect_" & PrevBtn & "_ID598385", "removeattr=disabled") 'These are now enabled.
                        propertySet.Add("OFFLINE_" & PrevBtn & "_ID598385", "removeattr=disabled")
                        propertySet.Add("SHOW_NEW_INTERFACE" & PrevBtn & "_ID598385", "removeattr=disabled")

                        ' The abort button ID carries the mode number: interface key "ABC" in mode
                        ' 5 gives "ABORT_ABC-5_ID598385", which is the same form parsed back in
                        ' the form branch below.
                        Dim abortBtn As String = "ABORT_" & PrevBtn & "-" & Convert.ToInt32(MyManageMode).ToString & "_ID598385"
                        propertySet.Add(abortBtn, "button=disabled=true")

                        ' Include-button mode is left set after the function stops; choosing a new
                        ' operation clears it in the OpSelect handler.
                        If MyManageMode = ZW_ControllerConst.enumMM.bb_Include_Button Then
                            'leave it in affect, but we will show special timeout msg not on the confirm/go buttons.
                        Else
                            Dim LongSyncOpComplete As Boolean = False
                            ' After any of the first list of modes, settings are saved, the target
                            ' API is shut down and all interfaces are reinitialised. Modes in the
                            ' second list end with no restart.
                            Select Case MyManageMode
                                Case ZW_ControllerConst.enumMM.dd_Replicate_Receive,
                                        ZW_ControllerConst.enumMM.dd_Replicate_Shift_Primary,
                                        ZW_ControllerConst.enumMM.ee_Sync_All,
                                        ZW_ControllerConst.enumMM.ee_Sync_Single_IFace,
                                        ZW_ControllerConst.enumMM.ff_Network_Erase,
                                        ZW_ControllerConst.enumMM.ff_Network_MoveNet,
                                        ZW_ControllerConst.enumMM.ff_Network_Restore
                                    LongSyncOpComplete = True
                                Case ZW_ControllerConst.enumMM.dd_Replicate_Send,
                                        ZW_ControllerConst.enumMM.ee_Sync,
                                        ZW_ControllerConst.enumMM.ff_Network,
                                        ZW_ControllerConst.enumMM.xx_line3,
                                        ZW_ControllerConst.enumMM.ff_Network_Backup

                            End Select
                            If LongSyncOpComplete Then
                                ' Exceptions are swallowed so the mode reset below still runs even
                                ' if the save or restart fails.
                                Try
                                    Call SaveSettings()
                                    MyControllerFunc.APITarget.ShutDown_ZWaveAPI()
                                    InitInterfaces(False)
                                Catch ex As Exception

                                End Try
                            End If
                            ' Both the page's copy and the shared copy of the mode go back to no
                            ' action, so the next poll does not repeat this completion work.
                            MyManageMode = ZW_ControllerConst.enumMM.aa_No_Action
                            ManageMode = ZW_ControllerConst.enumMM.aa_No_Action
                            updatedmin = True
                        End If
                        ' The networks list is redrawn whenever the operation has stopped,
                        ' including in include-button mode.
                        divToUpdate.Add("networks_div", GetConfiguredNetworks())
                    End If
                End If

                Dim DoTimeOutStuff As Boolean = False
                If MyControllerFunc IsNot Nothing Then
                    If MyControllerFunc.Running Then
                        'check timeout...
                        If Date.Compare(MyControllerFunc.OperationTime, Date.MinValue) = 0 Then
                            MyControllerFunc.OperationTime = Date.Now
                        Else
                            ' For example, with an Op_Timeout of 60 seconds, a poll 61 seconds
                            ' after OperationTime gives 61 > 60 and aborts the operation.
                            If Date.Now.Subtract(MyControllerFunc.OperationTime).TotalSeconds > MyControllerFunc.Op_Timeout.TotalSeconds Then
                                DoTimeOutStuff = True
                            End If
                        End If
                    End If
                End If
                If DoTimeOutStuff Then
                    divToUpdate.Add("zwave_errormessage", "Operation Aborted Due To Timeout!")
                    ' Abort only flags the running function. The page state is reset at once
                    ' without waiting for the function to stop.
                    If MyControllerFunc IsNot Nothing Then MyControllerFunc.Abort = True

                    MyManageModeInProgress = False
                    MyManageModeGo = False
                    propertySet.Add("CLOSE_" & PrevBtn & "_ID598385", "button=disabled=false")

                    Dim abortBtn As String = "ABORT_" & PrevBtn & "-" & Convert.ToInt32(MyManageMode).ToString & "_ID598385"
                    propertySet.Add(abortBtn, "button=disabled=true")

                    divToUpdate.Add("networks_div", GetConfiguredNetworks())

                    ManageMode = ZW_ControllerConst.enumMM.aa_No_Action
                    MyManageMode = ZW_ControllerConst.enumMM.aa_No_Action
                    updatedmin = True
                End If
            End If

            ' LastIF was stored trimmed and upper-cased, so it is compared against each Unique in
            ' the same form; a null is turned into an empty string first so Trim cannot fail.
            If LastIF Is Nothing Then LastIF = ""
            If updatedmin And Not String.IsNullOrEmpty(LastIF.Trim) Then
                Dim z As clsZWNetwork_V3dot0 = Nothing
                Dim st As clsZWDataManager.clsZWStuff = Nothing
                Dim c As ZWaveAPI = Nothing
                Dim Found As Boolean = False

                If DM.Network_Get_All IsNot Nothing Then
                    ' Searches every network's interface list for the first fully initialised
                    ' interface whose key matches LastIF, and stops at that match.
                    For Each z In DM.Network_Get_All
                        If z Is Nothing Then Continue For   'should not happen (?)
                        If z.gZWave Is Nothing Then Continue For 'host is a WiFi device.
                        st = Nothing
                        Try
                            st = z.GetStuff
                        Catch ex As Exception
                            st = Nothing
                        End Try
                        If st Is Nothing Then Continue For   'should not happen
                        If st.IFace_Count < 1 Then Continue For
                        ' IFace_Count_MinusOne is used as an inclusive upper bound, so indices 0
                        ' through count minus one are visited.
                        For i As Integer = 0 To st.IFace_Count_MinusOne
                            c = st.IFace_Get_ByIndex(i)
                            If c Is Nothing Then Continue For
                            If c.InitFull = False Then Continue For
                            If c.Unique.Trim.ToUpper = LastIF Then
                                Found = True
                                GoIface = c
                                ' LastIF is cleared once matched, so the search runs only once per
                                ' confirmed operation.
                                LastIF = ""
                                Exit For
                            End If
                        Next
                        If Found Then Exit For
                    Next
                End If

            End If

            If MyControllerFunc IsNot Nothing Then
                If MyControllerFunc.ErrorString Is Nothing Then MyControllerFunc.ErrorString = ""
                ' A pending error takes priority over the abort notice and is marked acknowledged
                ' once shown. The abort notice is shown once, and its flag is then cleared.
                If String.IsNullOrEmpty(MyControllerFunc.ErrorString.Trim) = False Then
                    divToUpdate.Add("zwave_errormessage", MyControllerFunc.ErrorString)
                    MyControllerFunc.ErrorAcknowledged = True
                Else
                    If MyManageModeAbort Then
                        divToUpdate.Add("zwave_errormessage", "Abort has been called for.")
                        MyManageModeAbort = False
                    End If
                End If

            End If

        Else
            ' A form submit first blanks the error div and the function's error text, so a stale
            ' error is not shown again.
            divToUpdate.Add("zwave_errormessage", "")
            If MyControllerFunc IsNot Nothing Then MyControllerFunc.ErrorString = ""
            'parse any values

            Dim CleanForm As Boolean = False    'for selecting new opselect..
            If parts IsNot Nothing AndAlso parts.Count > 0 Then

                Dim dorefresh As Boolean = False
                Dim CleanOpList As Boolean

                'If the user pressed the Abort Button that asked them if they were sure, then
                'We need to do something...

                If parts("AbortErase") = "Yes" Then
                    If parts("Cancel") = "True" Then
                        'do nothing, and update
                        MyManageMode = ZW_ControllerConst.enumMM.aa_No_Action
                        ManageMode = ZW_ControllerConst.enumMM.aa_No_Action
                        OpIface = HSPI.gInterfaceSettings(parts("ISET"))
                        CleanOpList = True
                        Dim OpList As Scheduler.clsJQuery.jqDropList = GenOpList(OpIface, CleanOpList)
                        Dim html As String = GetManageHTML(OpIface, PageUserName)
                        divToUpdate.Add("manage_result_" & OpIface.Unique, html)
                        divToUpdate.Add("oplist_select_" & OpIface.Unique, OpList.Build())
                    End If
                End If

                If MyControllerFunc IsNot Nothing Then
                    If MyControllerFunc.ErrorString Is Nothing Then MyControllerFunc.ErrorString = ""
                    If String.IsNullOrEmpty(MyControllerFunc.ErrorString.Trim) = False Then
                        divToUpdate.Add("zwave_errormessage", MyControllerFunc.ErrorString)
                        MyControllerFunc.ErrorAcknowledged = True
                    End If
                End If

                Dim SelCN As Integer = -1
                ' OpSelect keys are handled in a pass of their own before the other fields, so
                ' OpIface and the mode are set whatever the key order in the query. Handlers in
                ' the second pass depend on both.
                For i = 0 To parts.Count - 1
                    n = parts.GetKey(i)
                    If String.IsNullOrEmpty(n) Then Continue For
                    v = parts(n)

                    If Not StringIsNullOrEmpty(n) Then
                        If n.StartsWith("OpSelect_") And CleanForm = False Then
                            ' The text after the 9-character "OpSelect_" prefix is the interface
                            ' key used to look up its settings.
                            OpIface = HSPI.gInterfaceSettings(n.Substring(9))
                            Dim OpNum As Integer
                            ' A blank or non-numeric value becomes -1 and the selection is
                            ' ignored; for example "7" gives 7, while "abc" throws and gives -1.
                            If Not String.IsNullOrEmpty(v.Trim) Then
                                Try
                                    OpNum = Convert.ToInt32(v.Trim)
                                Catch ex As Exception
                                    OpNum = -1
                                End Try
                            Else
                                OpNum = -1
                            End If
                            If OpNum >= 0 Then
                                ' A leftover include-button mode is cleared so a new operation can
                                ' be chosen.
                                If MyManageMode = ZW_ControllerConst.enumMM.bb_Include_Button Then
                                    'reset this version as it is not done...
                                    MyManageModeInProgress = False
                                    ManageMode = ZW_ControllerConst.enumMM.aa_No_Action
                                End If
                                ' While an operation is in progress a new selection is ignored.
                                If Not MyManageModeInProgress Then
                                    MyManageMode = OpNum

                                    ControllersWebPage.gUsersUnique = OpIface.Unique
                                    If OpIface IsNot Nothing Then
                                        ' The panel is redrawn only when the control that caused
                                        ' the postback, given in "id", is this drop-down.
                                        If parts("id") IsNot Nothing Then
                                            If parts("id") = n Then
                                                Dim html As String = GetManageHTML(OpIface, PageUserName)
                                                divToUpdate.Add("manage_result_" & OpIface.Unique, html)
                                                'Clear any previous error msgs, dealt with.
                                                If MyControllerFunc IsNot Nothing Then MyControllerFunc.Status.Clear()
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next

                For i = 0 To parts.Count - 1
                    n = parts.GetKey(i)
                    If String.IsNullOrEmpty(n) Then Continue For
                    v = parts(n)
                    If String.IsNullOrEmpty(v) Then v = ""

                    If Not StringIsNullOrEmpty(n) Then

                        ' The text after "CLOSE_" names the interface when no OpSelect key set
                        ' OpIface. Closing drops the mode and redraws the panel, a clean operation
                        ' list and the networks list.
                        If n.StartsWith("CLOSE_") Then
                            'this process closes up out manage button result
                            MyManageMode = ZW_ControllerConst.enumMM.aa_No_Action
                            ManageMode = ZW_ControllerConst.enumMM.aa_No_Action
                            If OpIface Is Nothing Then
                                OpIface = HSPI.gInterfaceSettings(n.Substring(6))
                            End If
                            Dim html As String = GetManageHTML(OpIface, PageUserName)
                            divToUpdate.Add("manage_result_" & OpIface.Unique, html)
                            CleanOpList = True
                            Dim OpList As Scheduler.clsJQuery.jqDropList = GenOpList(OpIface, CleanOpList)
                            divToUpdate.Add("oplist_select_" & OpIface.Unique, OpList.Build())
                            divToUpdate.Add("networks_div", GetConfiguredNetworks())
                        End If

                        If n.StartsWith("File_") Then
                            If v Is Nothing Then
                                MyManageModeFile = ""
                            Else
                                If String.IsNullOrEmpty(v.Trim) Then
                                    MyManageModeFile = ""
                                Else
                                    'cross platform check for invalid file characters in filename
                                    MyManageModeFile = v.Trim

                                    ' The extension check ignores case: "backup" becomes
                                    ' "backup.ZWave", while "net.zwave" is left as it is.
                                    If System.IO.Path.GetExtension(MyManageModeFile).ToLower <> ".zwave" Then
                                        MyManageModeFile &= ".ZWave"
                                    End If

                                    Dim BadData As Boolean = False
                                    ' Each character that is invalid in a file name on this
                                    ' platform is replaced with an underscore, and the user is
                                    ' warned. For example, on Windows "a:b" ends as "a_b.ZWave".
                                    For Each c In System.IO.Path.GetInvalidFileNameChars
                                        If MyManageModeFile.Contains(c) Then
                                            BadData = True
                                            MyManageModeFile = Replace(MyManageModeFile, c, "_")
                                        End If
                                    Next
                                    If BadData Then
                                        divToUpdate.Add("zwave_errormessage", "The file selected contains invalid characters.  Please correct and retry.")
                                    End If
                                    Dim html As String = GetManageHTML(OpIface, PageUserName)
                                    divToUpdate.Add("manage_result_" & OpIface.Unique, html)
                                End If
                            End If

                        End If
                        ' The key is the text after the 7-character prefix, and keys whose
                        ' remainder holds an underscore are skipped. Only "on" or "checked" set
                        ' the flag; any other value, blank included, clears it. The checkbox is
                        ' then redrawn with receive or send wording, depending on whether the mode
                        ' is replicate-receive.
                        If n.StartsWith("Cooper_") Then
                            Dim key As String = ""
                            key = Mid(n, 8)
                            If key.Contains("_") Then
                            Else
                                Select Case v.Trim.ToLower
                                    Case "on", "checked"
                                        MyManageModeCooper = True
                                    Case Else
                                        MyManageModeCooper = False
                                End Select
                                If MyManageMode = ZW_ControllerConst.enumMM.dd_Replicate_Receive Then
                                    divToUpdate.Add("CooperCBDiv_" & key, CooperCheckBox(key, "This is a Cooper-Wiring controller - receive extended network information.", True))
                                Else
                                    divToUpdate.Add("CooperCBDiv_" & key, CooperCheckBox(key, "This is a Cooper-Wiring controller - send extended network information.", True))
                                End If

                            End If

                        End If

                        ' Takes the target home ID from the text after the 10-character prefix
                        ' field. Only values containing a hyphen are parsed. A changed ID clears
                        ' Confirm and Go, so the user must confirm again, while an unchanged one
                        ' leaves them as they are.
                        If n.StartsWith("MoveToNet_") Then
                            Dim key As String = ""
                            key = Mid(n, 11)
                            If v IsNot Nothing AndAlso Not String.IsNullOrEmpty(v.Trim) AndAlso v.Contains("-") Then
                                Dim was As String = ""
                                was = HomeIDRawToString(MyManageModeMoveTo)
                                Try
                                    MyManageModeMoveTo = HomeIDRawFromINIString(v.Trim)
                                    If was = HomeIDRawToString(MyManageModeMoveTo) Then
                                        'no change...
                                    Else
                                        MyManageModeConfirm = False
                                        MyManageModeGo = False
                                        Dim html As String = GetManageHTML(OpIface, PageUserName)
                                        divToUpdate.Add("manage_result_" & OpIface.Unique, html)
                                    End If
                                Catch ex As Exception
                                    ' On a parse failure all four home ID bytes, indices 0 through
                                    ' 3, are set to zero.
                                    For i2 = 0 To 3
                                        MyManageModeMoveTo(i2) = 0
                                    Next
                                End Try
                            End If
                        ElseIf n.StartsWith("InclusionOfNet_") Then
                            ' Same handling as the move-to field, but for the network chosen for
                            ' inclusion. Being an ElseIf, a key that matched the move-to prefix
                            ' never reaches it.
                            Dim key As String = ""
                            key = Mid(n, 16)
                            If v IsNot Nothing AndAlso Not String.IsNullOrEmpty(v.Trim) AndAlso v.Contains("-") Then
                                Dim was As String = ""
                                was = HomeIDRawToString(MyManageInclusionTo)
                                Try
                                    MyManageInclusionTo = HomeIDRawFromINIString(v.Trim)   'include on network selection.
                                    If was = HomeIDRawToString(MyManageInclusionTo) Then
                                        'no change...
                                    Else
                                        MyManageModeConfirm = False
                                        MyManageModeGo = False
                                        Dim html As String = GetManageHTML(OpIface, PageUserName)
                                        divToUpdate.Add("manage_result_" & OpIface.Unique, html)
                                    End If
                                Catch ex As Exception
                                    For i2 = 0 To 3
                                        MyManageInclusionTo(i2) = 0
                                    Next
                                End Try
                            End If
                        End If

                        'If it is an ID, and it is an abort and it has a -
                        If (n = "id") AndAlso v.StartsWith("ABORT_") AndAlso v.Contains("-") _
                            AndAlso MyManageModeInProgress Then
                            ' The value has the form "ABORT_<interface>-<mode>". Mid from position
                            ' 7 drops the 6-character prefix, field 1 of the hyphen-split rest is
                            ' the interface key and field 2 the mode, so "ABORT_ABC-5" gives "ABC"
                            ' and 5.
                            Dim id As String = ""
                            Dim MM As ZW_ControllerConst.enumMM = -1
                            id = Mid(v, 7)
                            id = MidString(id, 1, "-")
                            Try
                                MM = CType(Convert.ToInt32(MidString(Mid(v, 7), 2, "-").Trim), ZW_ControllerConst.enumMM)
                            Catch ex As Exception
                                MM = CType(-1, ZW_ControllerConst.enumMM)
                            End Try
                            ' IsDefined rejects numbers outside the enum, including the -1 from a
                            ' failed parse. Matching the current mode means a button left over
                            ' from another operation does nothing.
                            If [Enum].IsDefined(GetType(ZW_ControllerConst.enumMM), MM) Then
                                If MM = MyManageMode Then  'different key will have same btn value
                                    LastIF = id.Trim.ToUpper
                                    If MyControllerFunc IsNot Nothing Then
                                        ' Abort is accepted only while an operation is in
                                        ' progress. Besides flagging the function, it sets
                                        ' MyManageModeAbort so the next poll shows the abort
                                        ' notice once.
                                        MyControllerFunc.Abort = True
                                    End If
                                    MyManageModeAbort = True
                                End If
                            End If
                        End If

                        'If it is an ID, and it is a confirm and it has a -
                        If (n = "id") AndAlso v.StartsWith("CONFIRM_") AndAlso v.Contains("-") _
                            AndAlso Not MyManageModeInProgress Then
                            ' The confirm button is parsed like abort with its 8-character prefix,
                            ' and is accepted only when nothing is in progress. It records the
                            ' interface in LastIF and redraws the panel in its confirmed state.
                            Dim id As String = ""
                            Dim MM As ZW_ControllerConst.enumMM = -1
                            id = Mid(v, 9)
                            id = MidString(id, 1, "-")
                            Try
                                MM = CType(Convert.ToInt32(MidString(Mid(v, 9), 2, "-").Trim), ZW_ControllerConst.enumMM)
                            Catch ex As Exception
                                MM = CType(-1, ZW_ControllerConst.enumMM)
                            End Try
                            If [Enum].IsDefined(GetType(ZW_ControllerConst.enumMM), MM) Then
                                If MM = MyManageMode Then  'different key will have same btn value
                                    LastIF = id.Trim.ToUpper
                                    MyManageModeConfirm = True
                                    If OpIface IsNot Nothing Then
                                        Dim html As String = GetManageHTML(OpIface, PageUserName)
                                        divToUpdate.Add("manage_result_" & OpIface.Unique, html)
                                    End If
                                Else
                                End If
                            End If
                        End If

                        'If it is an ID, and it is a go and it has a -
                        If (n = "id") AndAlso v.StartsWith("GO_") AndAlso v.Contains("-") _
                            AndAlso Not MyManageModeInProgress Then
                            ' The go button uses the 3-character "GO_" prefix. It sets
                            ' MyManageModeGo and disables the select, offline and new-interface
                            ' controls until the poll re-enables them when the operation ends or
                            ' times out.
                            Dim id As String = ""
                            Dim MM As ZW_ControllerConst.enumMM = -1
                            id = Mid(v, 4)
                            id = MidString(id, 1, "-")
                            Try
                                MM = CType(Convert.ToInt32(MidString(Mid(v, 4), 2, "-").Trim), ZW_ControllerConst.enumMM)
                            Catch ex As Exception
                                MM = CType(-1, ZW_ControllerConst.enumMM)
                            End Try
                            If [Enum].IsDefined(GetType(ZW_ControllerConst.enumMM), MM) Then
                                If MM = MyManageMode Then  'different key will have same btn value
                                    LastIF = id.Trim.ToUpper
                                    MyManageModeGo = True
                                    If OpIface IsNot Nothing Then
                                        Dim html As String = GetManageHTML(OpIface, PageUserName)
                                        divToUpdate.Add("manage_result_" & OpIface.Unique, html)
                                        'Disable other button processes until this op is done.
                                        propertySet.Add("OpSelect_" & OpIface.Unique & "_ID598385", "addattr=disabled=disabled")
                                        propertySet.Add("OFFLINE_" & OpIface.Unique & "_ID598385", "addattr=disabled=disabled")
                                        propertySet.Add("SHOW_NEW_INTERFACE" & PrevBtn & "_ID598385", "addattr=disabled=disabled")
                                    End If
                                Else
                                End If
                            End If
                        End If
                    End If 'if not startswith [n] 
                Next 'next for i pstbck parts...

                'handle case where page selected confirm btn and ID does not change  thus GoIFace is lost
                '   next postback.

                If dorefresh Then
                    If Not String.IsNullOrEmpty(LastIF.Trim) Then
                        'Try to recover ZWIface if there is one.
                        GoIface = Nothing
                        Dim z2 As clsZWNetwork_V3dot0 = Nothing
                        Dim c2 As ZWaveAPI = Nothing
                        Dim st2 As clsZWDataManager.clsZWStuff = Nothing
                        Dim Found As Boolean = False

                        If DM.Network_Get_All IsNot Nothing Then
                            ' Matches LastIF against each network's fully initialised interfaces
                            ' in the same way as the poll branch, keeping the first match in
                            ' GoIface and clearing LastIF.
                            For Each z2 In DM.Network_Get_All
                                If z2 Is Nothing Then Continue For   'should not happen (?)
                                If z2.gZWave Is Nothing Then Continue For 'host is a WiFi device.
                                st2 = Nothing
                                Try
                                    st2 = z2.GetStuff
                                Catch ex As Exception
                                    st2 = Nothing
                                End Try
                                If st2 Is Nothing Then Continue For   'should not happen
                                If st2.IFace_Count < 1 Then Continue For
                                For i3 As Integer = 0 To st2.IFace_Count_MinusOne
                                    c2 = st2.IFace_Get_ByIndex(i3)
                                    If c2 Is Nothing Then Continue For
                                    If c2.InitFull = False Then Continue For
                                    If c2.Unique.Trim.ToUpper = LastIF Then
                                        Found = True
                                        GoIface = c2
                                        LastIF = "" 'kill it, once I found it
                                        Exit For
                                    End If
                                Next
                                If Found Then Exit For
                            Next
                        End If

                    End If
                End If
            End If
        End If

    End Sub

#End Region
End Class

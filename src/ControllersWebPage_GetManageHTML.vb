Imports System.IO
Imports System.Text
Imports System.Web
Imports Scheduler
Imports Scheduler.PageBuilderAndMenu.clsPageBuilder

Partial Public Class ControllersWebPage
    Inherits PageBuilderAndMenu.clsPageBuilder

    ''' <summary>
    ''' Builds the HTML controls for the task chosen in MyManageMode on the given interface. On the
    ''' render after the user's click, it also starts the task in the background through a new
    ''' ControllerFunction held in MyControllerFunc.
    ''' </summary>
    Private Function GetManageHTML(ByRef ISet As Interface_INI_Data, user As String) As String

        ' Starts True. Only ControllerActionCheck, a missing gZWave object or a per-task check can
        ' clear it.
        Dim DoTheRest As Boolean = True
        ' Every case that draws controls appends to this one builder, and the Return at the end
        ' turns it into the method's result. The separator, group and line entries return ""
        ' before anything is appended, so their output never depends on this builder.
        Dim str As New StringBuilder()
        Dim txt1 As String = ""
        ' Only the Move and Inclusion cases use this. Each loop pass reassigns it from
        ' DM.GetFriendly before building a label, so one network's label never carries over into
        ' the next entry.
        Dim Friendly As String = ""

        ' ISet is passed ByRef, but the method only reads API and Unique from it here and never
        ' assigns ISet. Every later check and launch uses this API reference, so all controls on
        ' one render target the same interface.
        Dim API As ZWaveAPI = ISet.API
        ' Unique appears in every control id the method builds (GO_, ABORT_, CONFIRM_, CLOSE_,
        ' File_, MoveToNet_, InclusionOfNet_). Controls drawn for two different interfaces
        ' therefore never share an id.
        Dim Unique As String = ISet.Unique

        ' These entries render nothing. Modes not listed in any case also reach the final Return
        ' with an empty builder.
        Select Case MyManageMode
            ' These return before ControllerActionCheck is called. Selecting one of these entries
            ' leaves MyManageModeGo, MyManageModeInProgress and ManageMode exactly as they were.
            Case ZW_ControllerConst.enumMM.xx_line, ZW_ControllerConst.enumMM.xx_line1, ZW_ControllerConst.enumMM.xx_line3, ZW_ControllerConst.enumMM.xx_line4
                Return ""

            ' These are group entries with no task of their own, so no controls are drawn.
            Case ZW_ControllerConst.enumMM.aa_No_Action, ZW_ControllerConst.enumMM.bb_Devices, ZW_ControllerConst.enumMM.cc_Optimize, ZW_ControllerConst.enumMM.dd_Replicate, ZW_ControllerConst.enumMM.ee_Sync, ZW_ControllerConst.enumMM.ff_Network, ZW_ControllerConst.enumMM.gg_Interface
                ' These also return before any check or flag change. A pending Go stays pending
                ' until a task entry is selected and rendered again.
                Return ""

            ' The three scan modes share one block and differ only in the mode number. That number
            ' appears in the button ids and is handed to the task as Func, and the task itself
            ' makes the choice.
            Case ZW_ControllerConst.enumMM.bb_Import_Scan, ZW_ControllerConst.enumMM.bb_Rescan_Light, ZW_ControllerConst.enumMM.bb_Rescan_Full
                ' Everything from ControllerActionCheck through the scrolling region sits inside
                ' this Try. A throw at any step skips the rest of this case, but the method still
                ' reaches the final Return.
                Try

                    ' ControllerActionCheck receives DoTheRest ByRef and may clear it. From then
                    ' on, DoTheRest gates both the START and the launch branches.
                    ControllerActionCheck(DoTheRest)
                    ' A missing gZWave object disables every button and the launch for this task.
                    ' The scrolling region is still drawn.
                    If API.gZWave Is Nothing Then DoTheRest = False
                    ' NewLine records whether a button row was drawn, so the spacing break is
                    ' added only beneath one. When a task is already in progress, neither branch
                    ' runs and the scrolling region follows directly.
                    Dim NewLine As Boolean = False

                    ' The START button is drawn only when no task is running, none is recorded in
                    ' ManageMode, and no click is pending. Its id is "GO_" & Unique & "-" & the
                    ' numeric mode, so for a Unique of "abc" and a mode value of 12 it is
                    ' "GO_abc-12". The other buttons follow the same prefix, Unique and number
                    ' layout.
                    If DoTheRest And Not MyManageModeInProgress And ManageMode = ZW_ControllerConst.enumMM.aa_No_Action And Not MyManageModeGo Then
                        ' START needs Not MyManageModeGo, and launch needs MyManageModeGo, so at
                        ' most one of them is drawn on any render. Trace: on a first render with
                        ' Go=False, InProgress=False and ManageMode=aa_No_Action, only START
                        ' appears. Once Go is True, START is skipped and the launch branch runs.
                        Dim jq As New clsJQuery.jqButton("GO_" & Unique & "-" & Convert.ToInt32(MyManageMode).ToString, "START", PageName, True)
                        str.Append(jq.Build)
                        NewLine = True
                    End If

                    ' This branch launches the task on the render after START was clicked. VB's
                    ' And does not short-circuit, so ControllerOK() is called on every render,
                    ' even when an earlier term is already False.
                    If DoTheRest And Not MyManageModeInProgress And MyManageModeGo And ControllerOK() Then
                        ' ABORT's id has the same layout as START, so for Unique "abc" and mode 12
                        ' it is "ABORT_abc-12". CLOSE, built next, has no mode suffix and is just
                        ' "CLOSE_abc".
                        Dim jq As New clsJQuery.jqButton("ABORT_" & Unique & "-" & Convert.ToInt32(MyManageMode).ToString, "ABORT", PageName, True)
                        str.Append(jq.Build)
                        Dim jq1 As New clsJQuery.jqButton("CLOSE_" & Unique, "CLOSE", PageName, True)
                        ' CLOSE is drawn disabled while the task starts, and this method never
                        ' enables it.
                        jq1.enabled = False
                        str.Append(jq1.Build)

                        ' Setting NewLine here, not only in the START branch, puts the separating
                        ' break under ABORT and CLOSE on the launch render as well.
                        NewLine = True

                        ' The flags change before Start(). Go is cleared, InProgress is set, and
                        ' ManageMode is moved off aa_No_Action, so a later render fails both the
                        ' START test and this test and never launches the task twice.
                        MyManageModeGo = False
                        MyManageModeInProgress = True
                        ManageMode = MyManageMode

                        ' Each launch assigns a new ControllerFunction to MyControllerFunc, so the
                        ' field always refers to the task started most recently from this page.
                        MyControllerFunc = New ControllerFunction
                        MyControllerFunc.APITarget = API
                        ' Func carries the selected enum value unchanged. The same block therefore
                        ' starts whichever of the scan or rescan tasks MyManageMode names.
                        MyControllerFunc.Func = MyManageMode

                        ' The Cooper flag is copied here for the scan and rescan tasks. It is set
                        ' again for the replicate tasks, where a Cooper checkbox is also drawn.
                        MyControllerFunc.CooperController = MyManageModeCooper

                        ' Start() comes after every property assignment in this block. The markup
                        ' for ABORT and CLOSE is already in str before it runs, so the buttons are
                        ' returned even though the task starts during this render.
                        MyControllerFunc.Start()

                    End If

                    If NewLine Then
                        ' The break and two line ends separate the button row from the scrolling
                        ' region that follows.
                        str.Append("<br>" & vbCrLf & vbCrLf)
                    End If

                    ' Every case uses the id "ZWC_Func". Only one case runs per call, so one
                    ' render produces at most one region with that id.
                    Dim scrollingRegion As New clsJQuery.jqScrollingRegion("ZWC_Func")

                    ' Content is set with = here and replaces any earlier value. The Add and
                    ' Remove block instead builds it up in pieces.
                    scrollingRegion.content = "Operational messages will appear here..."

                    str.Append(scrollingRegion.Build & "<br>" & vbCrLf & vbCrLf)

                Catch ex As Exception
                    ' After an exception, the error goes to the "zwave_errormessage" div and the
                    ' log, and whatever HTML was built before the failure is still returned. Any
                    ' flags already changed in the launch branch stay changed.
                    divToUpdate.Add("zwave_errormessage", "Exception in Manage Z-Wave Controller page - REFRESH the page to reset. See the log for the exception.")
                    ' The log line carries the enum name from MyManageMode.ToString() and only
                    ' ex.Message, so the stack trace is not recorded by this call.
                    Util.LogError("Exception in Manage Z-Wave Controller Page, op=" & MyManageMode.ToString() & ", Ex=" & ex.Message, Nothing, "")
                End Try


            ' Include never sets NewLine and never draws a scrolling region. Its whole output is
            ' the START button with its green hint, or nothing once ManageMode has left
            ' aa_No_Action.
            Case ZW_ControllerConst.enumMM.bb_Include_Button
                Try
                    ControllerActionCheck(DoTheRest)
                    If API.gZWave Is Nothing Then DoTheRest = False
                    ' This START test has no Not MyManageModeGo term. On the click render
                    ' (Go=True, InProgress=False, ManageMode=aa_No_Action), START and the hint are
                    ' drawn first, and then the launch branch below also runs on the same render.
                    If DoTheRest And Not MyManageModeInProgress And ManageMode = ZW_ControllerConst.enumMM.aa_No_Action Then
                        Dim jq As New clsJQuery.jqButton("GO_" & Unique & "-" & Convert.ToInt32(MyManageMode).ToString, "START", PageName, True)
                        str.Append(jq.Build)
                        ' The include launch branch draws no ABORT or CLOSE. While the task runs,
                        ' InProgress hides START, so it reappears only once the task is no longer
                        ' marked in progress.
                        str.Append(Web_UI_Util.HTML_StartFont("#008000") & "Each time you click START, a node information frame will be sent using the selected interface.</font>")
                    End If

                    ' Here the launch appends no HTML at all. Its only effects are the three flag
                    ' changes and the new task.
                    If DoTheRest And Not MyManageModeInProgress And MyManageModeGo And ControllerOK() Then
                        MyManageModeGo = False
                        MyManageModeInProgress = True
                        ManageMode = MyManageMode

                        ' Unlike the scan block, Include sets no CooperController before Start().
                        ' It assigns only APITarget and Func.
                        MyControllerFunc = New ControllerFunction
                        MyControllerFunc.APITarget = API
                        MyControllerFunc.Func = MyManageMode
                        MyControllerFunc.Start()

                    End If
                Catch ex As Exception
                    divToUpdate.Add("zwave_errormessage", "Exception in Manage Z-Wave Controller page - REFRESH the page to reset. See the log for the exception.")
                    Util.LogError("Exception in Manage Z-Wave Controller Page, op=" & MyManageMode.ToString() & ", Ex=" & ex.Message, Nothing, "")
                End Try

            ' Add, unsecure Add and Remove share this block. They differ in the Func value handed
            ' to the task and in the note that only the unsecure mode puts into the scrolling
            ' region.
            Case ZW_ControllerConst.enumMM.bb_Add_Node, ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure, ZW_ControllerConst.enumMM.bb_Remove_Node
                Try
                    ControllerActionCheck(DoTheRest)
                    If API.gZWave Is Nothing Then DoTheRest = False

                    ' jq is declared without New. Each branch assigns a new button before using
                    ' it, so an unassigned jq is never built.
                    Dim jq As clsJQuery.jqButton
                    Dim NewLine As Boolean = False

                    ' The guard is the same as for scan. START appears only while nothing is in
                    ' progress, ManageMode is aa_No_Action and no click is pending.
                    If DoTheRest And Not MyManageModeInProgress And ManageMode = ZW_ControllerConst.enumMM.aa_No_Action And Not MyManageModeGo Then
                        jq = New clsJQuery.jqButton("GO_" & Unique & "-" & Convert.ToInt32(MyManageMode).ToString, "START", PageName, True)
                        str.Append(jq.Build)
                        NewLine = True
                    End If

                    ' Launch follows the scan pattern: ABORT and a disabled CLOSE are drawn, the
                    ' flags are switched, and then the task starts. No CooperController is set for
                    ' these modes.
                    If DoTheRest And Not MyManageModeInProgress And MyManageModeGo And ControllerOK() Then
                        jq = New clsJQuery.jqButton("ABORT_" & Unique & "-" & Convert.ToInt32(MyManageMode).ToString, "ABORT", PageName, True)
                        str.Append(jq.Build)
                        Dim jq1 As New clsJQuery.jqButton("CLOSE_" & Unique, "CLOSE", PageName, True)
                        jq1.enabled = False
                        str.Append(jq1.Build)

                        NewLine = True

                        MyManageModeGo = False
                        MyManageModeInProgress = True
                        ManageMode = MyManageMode

                        MyControllerFunc = New ControllerFunction
                        MyControllerFunc.APITarget = API
                        MyControllerFunc.Func = MyManageMode
                        MyControllerFunc.Start()

                    End If

                    If NewLine Then
                        str.Append("<br>" & vbCrLf & vbCrLf)
                    End If


                    ' The region is built after the buttons on every render of these modes,
                    ' whether or not a task is running.
                    Dim scrollingRegion As New clsJQuery.jqScrollingRegion("ZWC_Func")

                    ' The unsecure note goes in first, and the message below is added with &=, so
                    ' the note stays above "Operational messages" in the same region.
                    If MyManageMode = ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure Then

                        ' The <i> opened in this line closes at the end of the third note line, so
                        ' the three assignments form one italic block.
                        scrollingRegion.content = "<i>Note: This option is for use with devices that can be added either securely or non securely."
                        scrollingRegion.content &= "<br>check the device documentation. Battery devices added non securely will have longer battery life."
                        scrollingRegion.content &= "<br>Locks cannot be added using this method, they must always be added securely.</i><br>"
                    End If

                    ' The leading <br> sets this message apart from the unsecure note when that
                    ' note is present. For plain Add and Remove, this &= is the only write to
                    ' content in this block.
                    scrollingRegion.content &= "<br>Operational messages will appear here..."

                    str.Append(scrollingRegion.Build & "<br>" & vbCrLf & vbCrLf)

                Catch ex As Exception
                    divToUpdate.Add("zwave_errormessage", "Exception in Manage Z-Wave Controller page - REFRESH the page to reset. See the log for the exception.")
                    Util.LogError("Exception in Manage Z-Wave Controller Page, op=" & MyManageMode.ToString() & ", Ex=" & ex.Message, Nothing, "")
                End Try

            ' Connectivity test and both optimize modes share one block. The mode number in the
            ' ids and Func is all that separates them.
            Case ZW_ControllerConst.enumMM.cc_Test_Connectivity, ZW_ControllerConst.enumMM.cc_Optimize_Network, ZW_ControllerConst.enumMM.cc_Optimize_Network_Full
                Try
                    ControllerActionCheck(DoTheRest)
                    If API.gZWave Is Nothing Then DoTheRest = False
                    Dim jq As clsJQuery.jqButton
                    Dim NewLine As Boolean = False

                    ' This START guard matches the scan guard. The inner test on
                    ' cc_Test_Connectivity changes neither the id nor the label of the button that
                    ' is drawn.
                    If DoTheRest And Not MyManageModeInProgress And ManageMode = ZW_ControllerConst.enumMM.aa_No_Action And Not MyManageModeGo Then
                        If MyManageMode = ZW_ControllerConst.enumMM.cc_Test_Connectivity Then
                            jq = New clsJQuery.jqButton("GO_" & Unique & "-" & Convert.ToInt32(MyManageMode).ToString, "START", PageName, True)
                            str.Append(jq.Build)
                            NewLine = True
                        Else
                            jq = New clsJQuery.jqButton("GO_" & Unique & "-" & Convert.ToInt32(MyManageMode).ToString, "START", PageName, True)
                            str.Append(jq.Build)
                            NewLine = True
                        End If
                    End If

                    ' The launch draws ABORT and a disabled CLOSE, as scan does, but sets no
                    ' CooperController on the task.
                    If DoTheRest And Not MyManageModeInProgress And MyManageModeGo And ControllerOK() Then
                        jq = New clsJQuery.jqButton("ABORT_" & Unique & "-" & Convert.ToInt32(MyManageMode).ToString, "ABORT", PageName, True)
                        str.Append(jq.Build)
                        Dim jq1 As New clsJQuery.jqButton("CLOSE_" & Unique, "CLOSE", PageName, True)
                        jq1.enabled = False
                        str.Append(jq1.Build)

                        NewLine = True

                        MyManageModeGo = False
                        MyManageModeInProgress = True
                        ManageMode = MyManageMode

                        MyControllerFunc = New ControllerFunction
                        MyControllerFunc.APITarget = API
                        MyControllerFunc.Func = MyManageMode
                        MyControllerFunc.Start()

                    End If

                    If NewLine Then
                        str.Append("<br>" & vbCrLf & vbCrLf)
                    End If

                    Dim scrollingRegion As New clsJQuery.jqScrollingRegion("ZWC_Func")

                    scrollingRegion.content = "Operational messages will appear here..."

                    str.Append(scrollingRegion.Build & "<br>" & vbCrLf & vbCrLf)

                Catch ex As Exception
                    divToUpdate.Add("zwave_errormessage", "Exception in Manage Z-Wave Controller page - REFRESH the page to reset. See the log for the exception.")
                    Util.LogError("Exception in Manage Z-Wave Controller Page, op=" & MyManageMode.ToString() & ", Ex=" & ex.Message, Nothing, "")
                End Try

            ' Receive shows the CooperCheckBox with receive wording. Its value reaches the task
            ' through MyManageModeCooper at launch.
            Case ZW_ControllerConst.enumMM.dd_Replicate_Receive
                Try
                    ControllerActionCheck(DoTheRest)
                    If API.gZWave Is Nothing Then DoTheRest = False
                    Dim jq As clsJQuery.jqButton
                    Dim NewLine As Boolean = False

                    ' The checkbox is redrawn on every render of this task, including after
                    ' launch, so the page always shows the Cooper choice that was passed to the
                    ' task.
                    str.Append(CooperCheckBox(Unique, "This is a Cooper-Wiring controller - receive extended network information.", False))
                    str.Append("<br>" & vbCrLf)

                    ' The checkbox is already in str by this point, so START, when drawn, sits on
                    ' the line below it.
                    If DoTheRest And Not MyManageModeInProgress And ManageMode = ZW_ControllerConst.enumMM.aa_No_Action And Not MyManageModeGo Then
                        jq = New clsJQuery.jqButton("GO_" & Unique & "-" & Convert.ToInt32(MyManageMode).ToString, "START", PageName, True)
                        str.Append(jq.Build)
                        NewLine = True
                    End If

                    If DoTheRest And Not MyManageModeInProgress And MyManageModeGo And ControllerOK() Then
                        jq = New clsJQuery.jqButton("ABORT_" & Unique & "-" & Convert.ToInt32(MyManageMode).ToString, "ABORT", PageName, True)
                        str.Append(jq.Build)
                        Dim jq1 As New clsJQuery.jqButton("CLOSE_" & Unique, "CLOSE", PageName, True)
                        jq1.enabled = False
                        str.Append(jq1.Build)

                        NewLine = True

                        MyManageModeGo = False
                        MyManageModeInProgress = True
                        ManageMode = MyManageMode

                        MyControllerFunc = New ControllerFunction
                        ' For all three replicate modes, CooperController is assigned here from
                        ' MyManageModeCooper, before APITarget, Func and the Start() call.
                        MyControllerFunc.CooperController = MyManageModeCooper
                        MyControllerFunc.APITarget = API
                        MyControllerFunc.Func = MyManageMode
                        MyControllerFunc.Start()

                    End If

                    If NewLine Then
                        str.Append("<br>" & vbCrLf & vbCrLf)
                    End If

                    Dim scrollingRegion As New clsJQuery.jqScrollingRegion("ZWC_Func")

                    scrollingRegion.content = "Operational messages will appear here..."

                    str.Append(scrollingRegion.Build & "<br>" & vbCrLf & vbCrLf)

                Catch ex As Exception
                    divToUpdate.Add("zwave_errormessage", "Exception in Manage Z-Wave Controller page - REFRESH the page to reset. See the log for the exception.")
                    Util.LogError("Exception in Manage Z-Wave Controller Page, op=" & MyManageMode.ToString() & ", Ex=" & ex.Message, Nothing, "")
                End Try

            ' Send follows Receive step for step. Only the checkbox wording differs, and the task
            ' tells the two apart through Func.
            Case ZW_ControllerConst.enumMM.dd_Replicate_Send
                Try
                    ControllerActionCheck(DoTheRest)
                    If API.gZWave Is Nothing Then DoTheRest = False
                    Dim jq As clsJQuery.jqButton
                    Dim NewLine As Boolean = False

                    ' The checkbox comes before any button test, so it is drawn even when
                    ' DoTheRest is False or a task is running.
                    str.Append(CooperCheckBox(Unique, "This is a Cooper-Wiring controller - send extended network information.", False))
                    str.Append("<br>" & vbCrLf)

                    If DoTheRest And Not MyManageModeInProgress And ManageMode = ZW_ControllerConst.enumMM.aa_No_Action And Not MyManageModeGo Then
                        jq = New clsJQuery.jqButton("GO_" & Unique & "-" & Convert.ToInt32(MyManageMode).ToString, "START", PageName, True)
                        str.Append(jq.Build)
                        NewLine = True
                    End If

                    ' The launch draws ABORT and a disabled CLOSE, copies the Cooper choice, and
                    ' then starts the task.
                    If DoTheRest And Not MyManageModeInProgress And MyManageModeGo And ControllerOK() Then
                        jq = New clsJQuery.jqButton("ABORT_" & Unique & "-" & Convert.ToInt32(MyManageMode).ToString, "ABORT", PageName, True)
                        str.Append(jq.Build)
                        Dim jq1 As New clsJQuery.jqButton("CLOSE_" & Unique, "CLOSE", PageName, True)
                        jq1.enabled = False
                        str.Append(jq1.Build)

                        NewLine = True

                        MyManageModeGo = False
                        MyManageModeInProgress = True
                        ManageMode = MyManageMode

                        MyControllerFunc = New ControllerFunction
                        MyControllerFunc.CooperController = MyManageModeCooper
                        MyControllerFunc.APITarget = API
                        MyControllerFunc.Func = MyManageMode
                        MyControllerFunc.Start()

                    End If

                    If NewLine Then
                        str.Append("<br>" & vbCrLf & vbCrLf)
                    End If

                    Dim scrollingRegion As New clsJQuery.jqScrollingRegion("ZWC_Func")

                    scrollingRegion.content = "Operational messages will appear here..."

                    str.Append(scrollingRegion.Build & "<br>" & vbCrLf & vbCrLf)

                Catch ex As Exception
                    divToUpdate.Add("zwave_errormessage", "Exception in Manage Z-Wave Controller page - REFRESH the page to reset. See the log for the exception.")
                    Util.LogError("Exception in Manage Z-Wave Controller Page, op=" & MyManageMode.ToString() & ", Ex=" & ex.Message, Nothing, "")
                End Try

            ' Shift Primary adds a Confirm stage in front of the usual START and launch pair and
            ' draws the same Cooper checkbox as Send.
            Case ZW_ControllerConst.enumMM.dd_Replicate_Shift_Primary
                Try
                    ControllerActionCheck(DoTheRest)
                    If API.gZWave Is Nothing Then DoTheRest = False
                    Dim jq As clsJQuery.jqButton
                    Dim NewLine As Boolean = False

                    ' The label reuses Send's wording, because the sending interface also
                    ' transfers its network information here.
                    str.Append(CooperCheckBox(Unique, "This is a Cooper-Wiring controller - send extended network information.", False))
                    str.Append("<br>" & vbCrLf)

                    ' Within the usual START guard, MyManageModeConfirm picks the button.
                    ' Unconfirmed, CONFIRM_ is drawn with an amber note. Confirmed, START is drawn
                    ' with a red note.
                    If DoTheRest And Not MyManageModeInProgress And ManageMode = ZW_ControllerConst.enumMM.aa_No_Action And Not MyManageModeGo Then
                        ' Shift Primary asks for Confirm before START, because the sending
                        ' interface ends up as a secondary controller.
                        If MyManageModeConfirm Then
                            jq = New clsJQuery.jqButton("GO_" & Unique & "-" & Convert.ToInt32(MyManageMode).ToString, "START", PageName, True)
                            str.Append(jq.Build)
                            NewLine = True
                            str.Append(Web_UI_Util.HTML_StartFont("#FF0000") & "The interface " & API.gFriendlyName & " will use replication to send its network information to another controller and then that controller will become the PRIMARY controller for that network.</font>")
                        Else
                            ' The CONFIRM_ id follows the GO_ layout, for example "CONFIRM_abc-12"
                            ' for Unique "abc" and mode 12.
                            jq = New clsJQuery.jqButton("CONFIRM_" & Unique & "-" & Convert.ToInt32(MyManageMode).ToString, "Confirm", PageName, True)
                            str.Append(jq.Build)
                            NewLine = True
                            ' Both notes use API.gFriendlyName, so the user sees which interface
                            ' will be demoted before confirming.
                            str.Append(Web_UI_Util.HTML_StartFont("#D58000") & "Please confirm: The interface " & API.gFriendlyName & " will copy its network information and then will be DEMOTED to a secondary controller.</font>")

                        End If
                    End If

                    ' Shift Primary does not clear an unconfirmed Go the way Restore, Move and
                    ' Erase do. Instead MyManageModeConfirm is part of this test, so the task can
                    ' still only start after Confirm.
                    If DoTheRest And Not MyManageModeInProgress And MyManageModeGo And ControllerOK() And MyManageModeConfirm Then
                        ' Once launched, Shift Primary draws ABORT and a disabled CLOSE, like the
                        ' replicate tasks.
                        jq = New clsJQuery.jqButton("ABORT_" & Unique & "-" & Convert.ToInt32(MyManageMode).ToString, "ABORT", PageName, True)
                        str.Append(jq.Build)
                        Dim jq1 As New clsJQuery.jqButton("CLOSE_" & Unique, "CLOSE", PageName, True)
                        jq1.enabled = False
                        str.Append(jq1.Build)

                        NewLine = True

                        MyManageModeGo = False
                        MyManageModeInProgress = True
                        ManageMode = MyManageMode

                        MyControllerFunc = New ControllerFunction
                        MyControllerFunc.CooperController = MyManageModeCooper
                        MyControllerFunc.APITarget = API
                        MyControllerFunc.Func = MyManageMode
                        MyControllerFunc.Start()

                    End If

                    If NewLine Then
                        str.Append("<br>" & vbCrLf & vbCrLf)
                    End If

                    Dim scrollingRegion As New clsJQuery.jqScrollingRegion("ZWC_Func")

                    scrollingRegion.content = "Operational messages will appear here..."

                    str.Append(scrollingRegion.Build & "<br>" & vbCrLf & vbCrLf)

                Catch ex As Exception
                    divToUpdate.Add("zwave_errormessage", "Exception in Manage Z-Wave Controller page - REFRESH the page to reset. See the log for the exception.")
                    Util.LogError("Exception in Manage Z-Wave Controller Page, op=" & MyManageMode.ToString() & ", Ex=" & ex.Message, Nothing, "")
                End Try

            ' Both sync modes share this block. The interface-count check below comes on top of
            ' the usual gating.
            Case ZW_ControllerConst.enumMM.ee_Sync_All, ZW_ControllerConst.enumMM.ee_Sync_Single_IFace
                Try
                    ControllerActionCheck(DoTheRest)
                    If API.gZWave Is Nothing Then DoTheRest = False
                    ' The first test clears DoTheRest when gZWave is missing. This second test
                    ' keeps the IFace_Count read from running on Nothing.
                    If API.gZWave IsNot Nothing Then

                        ' Sync needs at least two interfaces on the network. With fewer, a warning
                        ' is shown and DoTheRest is cleared, so neither START nor the launch
                        ' branch is reached.
                        If API.gZWave.IFace_Count < 2 Then
                            ' Trace: with IFace_Count = 1, 1 < 2 holds, so the red warning is
                            ' appended and DoTheRest becomes False. Only the warning and the
                            ' scrolling region are then returned.
                            str.Append(Web_UI_Util.HTML_StartFont("#FF0000") & _
                                    "There are not enough interfaces on this network, or functioning on this network to complete this operation.</font>")
                            DoTheRest = False
                        End If
                    End If

                    Dim NewLine As Boolean = False

                    ' Apart from the interface count, START is gated as it is for scan.
                    If DoTheRest And Not MyManageModeInProgress And ManageMode = ZW_ControllerConst.enumMM.aa_No_Action And Not MyManageModeGo Then
                        Dim jq As New clsJQuery.jqButton("GO_" & Unique & "-" & Convert.ToInt32(MyManageMode).ToString, "START", PageName, True)
                        str.Append(jq.Build)

                        ' Sync_All and single-interface sync get different green text. Both end
                        ' with the same red warning about not being able to abort.
                        If MyManageMode = ZW_ControllerConst.enumMM.ee_Sync_All Then
                            str.Append(Web_UI_Util.HTML_StartFont("#008000") & _
                                       "Note: You have selected to synchronize the node information amongst all interfaces on a network.</font>" & _
                               Web_UI_Util.HTML_StartFont("#FF0000") & _
                                       " This operation can NOT be aborted once started.</font>")
                        Else
                            str.Append(Web_UI_Util.HTML_StartFont("#008000") & _
                                       "This will synchronize the node information from the main interface for this network amongst the other interfaces on that network.</font>" & _
                               Web_UI_Util.HTML_StartFont("#FF0000") & _
                                       " This operation can NOT be aborted once started.</font>")
                        End If
                        NewLine = True
                    End If

                    ' Sync, Backup, Restore, Move, Inclusion and Erase draw no ABORT button at
                    ' launch, only the disabled CLOSE. The text for Sync and Erase states that
                    ' these operations cannot be aborted once started.
                    If DoTheRest And Not MyManageModeInProgress And MyManageModeGo And ControllerOK() Then

                        ' The disabled CLOSE is the only button the launch draws here. Nothing in
                        ' this method re-enables it on a later render.
                        Dim jq1 As New clsJQuery.jqButton("CLOSE_" & Unique, "CLOSE", PageName, True)
                        jq1.enabled = False
                        str.Append(jq1.Build)

                        NewLine = True

                        MyManageModeGo = False
                        MyManageModeInProgress = True
                        ManageMode = MyManageMode

                        MyControllerFunc = New ControllerFunction
                        MyControllerFunc.APITarget = API
                        MyControllerFunc.Func = MyManageMode
                        MyControllerFunc.Start()

                    End If

                    If NewLine Then
                        str.Append("<br>" & vbCrLf & vbCrLf)
                    End If

                    Dim scrollingRegion As New clsJQuery.jqScrollingRegion("ZWC_Func")

                    scrollingRegion.content = "Operational messages will appear here..."

                    str.Append(scrollingRegion.Build & "<br>" & vbCrLf & vbCrLf)

                Catch ex As Exception
                    divToUpdate.Add("zwave_errormessage", "Exception in Manage Z-Wave Controller page - REFRESH the page to reset. See the log for the exception.")
                    Util.LogError("Exception in Manage Z-Wave Controller Page, op=" & MyManageMode.ToString() & ", Ex=" & ex.Message, Nothing, "")
                End Try

            ' Backup offers a text box for the target file name before START and hands
            ' MyManageModeFile to the task at launch.
            Case ZW_ControllerConst.enumMM.ff_Network_Backup
                Try
                    ControllerActionCheck(DoTheRest)
                    If API.gZWave Is Nothing Then DoTheRest = False

                    Dim jq As clsJQuery.jqButton
                    Dim NewLine As Boolean = False

                    If DoTheRest And Not MyManageModeInProgress And ManageMode = ZW_ControllerConst.enumMM.aa_No_Action And Not MyManageModeGo Then

                        ' filestr exists only for the text box's initial value. The launch branch
                        ' below never reads it.
                        Dim filestr As String = ""

                        ' A Nothing value becomes "" so that the Trim call below cannot throw.
                        If MyManageModeFile Is Nothing Then MyManageModeFile = ""
                        ' A name made only of spaces also counts as empty here, so it gets the
                        ' default name as well.
                        If String.IsNullOrEmpty(MyManageModeFile.Trim) Then
                            filestr = API.Get_ZWave_Filename()
                            ' If the plain default name already exists in Data\Z-Wave, the dated
                            ' variant is offered instead, so accepting the default does not reuse
                            ' an existing backup's name.
                            If File.Exists(Util.FixPath(gExePath & "\Data\Z-Wave\" & filestr)) Then
                                filestr = API.Get_ZWave_Filename_Append_Date()
                            End If
                        Else
                            ' A non-blank saved name is shown as entered, without trimming, even
                            ' though the emptiness test above trimmed it.
                            filestr = MyManageModeFile
                        End If

                        ' The text box id is "File_" & Unique, for example "File_abc". Its value
                        ' starts as filestr.
                        Dim tb As New clsJQuery.jqTextBox("File_" & Unique, "text", filestr, PageName, 30, True)
                        str.Append(tb.Build)

                        str.Append(Web_UI_Util.HTML_StartFont("#008000") & _
                                      "Enter a filename to save the network information into, or use the default name provided.</font>")
                        str.Append("<br>" & vbCrLf)

                        jq = New clsJQuery.jqButton("GO_" & Unique & "-" & Convert.ToInt32(MyManageMode).ToString, "START", PageName, True)
                        str.Append(jq.Build)
                        NewLine = True
                    End If

                    ' Backup has no Confirm stage. A pending Go with no task in progress launches
                    ' on the next render, provided ControllerOK() passes.
                    If DoTheRest And Not MyManageModeInProgress And MyManageModeGo And ControllerOK() Then

                        Dim jq1 As New clsJQuery.jqButton("CLOSE_" & Unique, "CLOSE", PageName, True)
                        jq1.enabled = False
                        str.Append(jq1.Build)

                        NewLine = True

                        MyManageModeGo = False
                        MyManageModeInProgress = True
                        ManageMode = MyManageMode

                        MyControllerFunc = New ControllerFunction
                        MyControllerFunc.APITarget = API
                        MyControllerFunc.Func = MyManageMode
                        ' The task receives MyManageModeFile, not filestr. The default name shown
                        ' in the text box reaches the task only if it is posted back into
                        ' MyManageModeFile.
                        MyControllerFunc.BRFilename = MyManageModeFile

                        MyControllerFunc.Start()

                    End If

                    If NewLine Then
                        str.Append("<br>" & vbCrLf & vbCrLf)
                    End If

                    Dim scrollingRegion As New clsJQuery.jqScrollingRegion("ZWC_Func")

                    scrollingRegion.content = "Operational messages will appear here..."

                    str.Append(scrollingRegion.Build & "<br>" & vbCrLf & vbCrLf)

                Catch ex As Exception
                    divToUpdate.Add("zwave_errormessage", "Exception in Manage Z-Wave Controller page - REFRESH the page to reset. See the log for the exception.")
                    Util.LogError("Exception in Manage Z-Wave Controller Page, op=" & MyManageMode.ToString() & ", Ex=" & ex.Message, Nothing, "")
                End Try

            ' Restore lists saved backup files and requires both a chosen file and a confirmation
            ' before START is drawn.
            Case ZW_ControllerConst.enumMM.ff_Network_Restore
                Try
                    ControllerActionCheck(DoTheRest)
                    If API.gZWave Is Nothing Then DoTheRest = False
                    Dim filegood As Boolean = False
                    Dim jq As clsJQuery.jqButton
                    Dim NewLine As Boolean = False
                    ' A pending Go is dropped unless the action was confirmed. The task therefore
                    ' needs three renders: Confirm, then START, then the launch. A click that
                    ' skips Confirm falls back to showing the Confirm button.
                    If MyManageModeGo And Not MyManageModeConfirm Then MyManageModeGo = False

                    If DoTheRest And Not MyManageModeInProgress And ManageMode = ZW_ControllerConst.enumMM.aa_No_Action And Not MyManageModeGo Then


                        ' sPath points at the same Data\Z-Wave folder that Backup checks for
                        ' existing names, so files saved there are the ones listed here.
                        Dim sPath As String = Util.FixPath(Globals.gExePath & "\Data\Z-Wave")
                        ' Only *.ZWave files directly in Data\Z-Wave are offered. Subfolders are
                        ' not searched.
                        Dim fileEntries() As String = Directory.GetFiles(sPath, "*.ZWave", SearchOption.TopDirectoryOnly)

                        ' The droplist id is "File_" & Unique, the same id as Backup's text box,
                        ' so both tasks post the file name under one field name.
                        Dim dl As New clsJQuery.jqDropList("File_" & Unique, PageName, True)
                        ' The placeholder's value is a single space, so choosing it leaves no
                        ' valid file name to match.
                        dl.AddItem("(Choose A File)", " ", True)

                        For Each sfile As String In fileEntries
                            ' Entries that are Nothing or blank are skipped before GetFileName and
                            ' the comparison read them.
                            If sfile Is Nothing Then Continue For
                            If String.IsNullOrEmpty(sfile.Trim) Then Continue For
                            ' Only the bare name is kept, so "...\Data\Z-Wave\home.ZWave" becomes
                            ' "home.ZWave" for both the label and the value.
                            sfile = IO.Path.GetFileName(sfile)
                            ' The saved choice matches a listed file regardless of case and
                            ' surrounding spaces. Only that entry is marked selected. The "(Choose
                            ' A File)" entry was also added as selected, before the loop.
                            If MyManageModeFile IsNot Nothing AndAlso sfile.Trim.ToLower = MyManageModeFile.Trim.ToLower Then
                                dl.AddItem(sfile, sfile, True)
                                ' filegood needs both a name match and the file still existing
                                ' when rechecked. Without it, only the droplist and the hint are
                                ' drawn, with no Confirm or START.
                                If File.Exists(Util.FixPath(sPath & "\" & sfile)) Then filegood = True
                            Else
                                ' Every other listed file is added unselected, with its bare name
                                ' as both text and value.
                                dl.AddItem(sfile, sfile, False)
                            End If
                        Next

                        str.Append(dl.Build)
                        ' Once a valid file is selected, the green hint is left out and the
                        ' Confirm or START row replaces it.
                        If Not filegood Then
                            str.Append(Web_UI_Util.HTML_StartFont("#008000") & _
                                         "Choose a file to be restored to the selected interface.</font>")
                        End If

                        str.Append("<br>" & vbCrLf)

                        ' With no matching, existing file, neither button is drawn, so a Go can
                        ' never follow.
                        If filegood Then
                            If MyManageModeConfirm Then
                                jq = New clsJQuery.jqButton("GO_" & Unique & "-" & Convert.ToInt32(MyManageMode).ToString, "START", PageName, True)
                                str.Append(jq.Build)
                                NewLine = True
                                ' The warning quotes MyManageModeFile as saved, so its case and
                                ' spacing may differ from the listed file name it matched.
                                str.Append(Web_UI_Util.HTML_StartFont("#FF0000") & "The interface " & API.gFriendlyName & " will be OVERWRITTEN with the network information contained in " & MyManageModeFile & "</font>")
                            Else
                                jq = New clsJQuery.jqButton("CONFIRM_" & Unique & "-" & Convert.ToInt32(MyManageMode).ToString, "Confirm", PageName, True)
                                str.Append(jq.Build)
                                NewLine = True
                                str.Append(Web_UI_Util.HTML_StartFont("#D58000") & "Please confirm: The interface " & API.gFriendlyName & " will be OVERWRITTEN with the network information contained in " & MyManageModeFile & "<br>NOTE: Do not use this function to restore to a secondary inferface!</font>")
                            End If
                        End If

                    End If

                    ' Confirm is checked here as well as by the guard above. The launch needs Go
                    ' and Confirm both True, along with the usual flags.
                    If DoTheRest And Not MyManageModeInProgress And MyManageModeGo And ControllerOK() And MyManageModeConfirm Then

                        Dim jq1 As New clsJQuery.jqButton("CLOSE_" & Unique, "CLOSE", PageName, True)
                        jq1.enabled = False
                        str.Append(jq1.Build)

                        NewLine = True

                        MyManageModeGo = False
                        MyManageModeInProgress = True
                        ManageMode = MyManageMode

                        MyControllerFunc = New ControllerFunction
                        MyControllerFunc.APITarget = API
                        MyControllerFunc.Func = MyManageMode
                        ' Restore passes MyManageModeFile as BRFilename, as Backup does. The task
                        ' receives the saved name, not the droplist entry text.
                        MyControllerFunc.BRFilename = MyManageModeFile

                        MyControllerFunc.Start()

                    End If

                    If NewLine Then
                        str.Append("<br>" & vbCrLf & vbCrLf)
                    End If

                    Dim scrollingRegion As New clsJQuery.jqScrollingRegion("ZWC_Func")

                    scrollingRegion.content = "Operational messages will appear here..."

                    str.Append(scrollingRegion.Build & "<br>" & vbCrLf & vbCrLf)

                Catch ex As Exception
                    divToUpdate.Add("zwave_errormessage", "Exception in Manage Z-Wave Controller page - REFRESH the page to reset. See the log for the exception.")
                    Util.LogError("Exception in Manage Z-Wave Controller Page, op=" & MyManageMode.ToString() & ", Ex=" & ex.Message, Nothing, "")
                End Try

            ' Move lists the other known networks and, once one is chosen and confirmed, hands the
            ' task that network's raw HomeID.
            Case ZW_ControllerConst.enumMM.ff_Network_MoveNet
                Try
                    ControllerActionCheck(DoTheRest)
                    If API.gZWave Is Nothing Then DoTheRest = False
                    Dim filegood As Boolean = False
                    Dim jq As clsJQuery.jqButton
                    Dim NewLine As Boolean = False
                    ' As with Restore, a Go that arrives without Confirm is cleared here, so the
                    ' click renders Confirm again instead of launching.
                    If MyManageModeGo And Not MyManageModeConfirm Then MyManageModeGo = False

                    If DoTheRest And Not MyManageModeInProgress And ManageMode = ZW_ControllerConst.enumMM.aa_No_Action And Not MyManageModeGo Then

                        ' The droplist id is "MoveToNet_" & Unique, and its placeholder value is a
                        ' single space, like Restore's.
                        Dim dl As New clsJQuery.jqDropList("MoveToNet_" & Unique, PageName, True)
                        dl.AddItem("(Choose A Network)", " ", True)
                        Dim z1net As clsZWNetwork_V3dot0 = Nothing
                        Dim chosen As Boolean = False

                        ' When Network_Get_All is Nothing, the list holds only the placeholder and
                        ' filegood stays False, so neither Confirm nor START is drawn.
                        If DM.Network_Get_All IsNot Nothing Then

                            For Each z1net In DM.Network_Get_All
                                ' chosen is reset on every pass, so only the network matching
                                ' MyManageModeMoveTo is added as selected.
                                chosen = False
                                If z1net Is Nothing Then Continue For

                                ' The selected interface's own network is left out of the list, so
                                ' an interface is never offered its current HomeID as a target.
                                If z1net.HomeID = API.CTRL_HomeID Then
                                    Continue For
                                End If

                                ' An entry is preselected, and filegood set, only when the saved
                                ' target is a valid HomeID and equals this network's HomeID.
                                ' Because And does not short-circuit, HomeIDRawToString runs even
                                ' when ValidHomeID is False.
                                If clsZWDataManager.ValidHomeID(MyManageModeMoveTo) And z1net.HomeID = Util.HomeIDRawToString(MyManageModeMoveTo) Then
                                    ' filegood here means a valid target network is selected. It
                                    ' carries the same meaning as in Restore, where it marks a
                                    ' usable file.
                                    chosen = True
                                    filegood = True
                                End If

                                ' The label is the friendly name followed by the HomeID in
                                ' parentheses, for example "Upstairs (<HomeID>)". A missing or
                                ' blank friendly name falls back to the HomeID alone.
                                Friendly = DM.GetFriendly(z1net.HomeID)
                                If Friendly Is Nothing Then Friendly = ""
                                If String.IsNullOrEmpty(Friendly.Trim) Then
                                    Friendly = z1net.HomeID
                                Else
                                    Friendly &= " (" & z1net.HomeID & ")"
                                End If
                                ' The option value is the INI string form of the raw HomeID, not
                                ' the display HomeID, so the posted value has to be read back in
                                ' that form.
                                dl.AddItem(Friendly, Util.HomeIDRawToINIString(z1net.HomeIDRaw), chosen)
                            Next
                        End If

                        ' The droplist is appended before the hint and the buttons, so the choice
                        ' appears above them.
                        str.Append(dl.Build)
                        If Not filegood Then
                            str.Append(Web_UI_Util.HTML_StartFont("#008000") & _
                                         "Choose a network to be restored to the selected interface.</font>")
                        End If

                        str.Append("<br>" & vbCrLf)

                        ' Without a selected target, only the droplist and the green hint are
                        ' returned, and Go cannot launch because the Confirm stage was never
                        ' reached.
                        If filegood Then
                            If MyManageModeConfirm Then
                                jq = New clsJQuery.jqButton("GO_" & Unique & "-" & Convert.ToInt32(MyManageMode).ToString, "START", PageName, True)
                                str.Append(jq.Build)
                                NewLine = True
                                ' The warnings show the target through HomeIDRawToString, the same
                                ' form the preselection compares against z1net.HomeID.
                                str.Append(Web_UI_Util.HTML_StartFont("#FF0000") & "The interface " & API.gFriendlyName & " will be OVERWRITTEN with the information from network " & Util.HomeIDRawToString(MyManageModeMoveTo) & "</font>")
                            Else
                                jq = New clsJQuery.jqButton("CONFIRM_" & Unique & "-" & Convert.ToInt32(MyManageMode).ToString, "Confirm", PageName, True)
                                str.Append(jq.Build)
                                NewLine = True
                                str.Append(Web_UI_Util.HTML_StartFont("#D58000") & "Please confirm: The interface " & API.gFriendlyName & " will be OVERWRITTEN with the information from network " & Util.HomeIDRawToString(MyManageModeMoveTo) & "</font>")
                            End If
                        End If

                    End If


                    ' The launch repeats Restore's gating, including MyManageModeConfirm.
                    If DoTheRest And Not MyManageModeInProgress And MyManageModeGo And ControllerOK() And MyManageModeConfirm Then

                        Dim jq1 As New clsJQuery.jqButton("CLOSE_" & Unique, "CLOSE", PageName, True)
                        jq1.enabled = False
                        str.Append(jq1.Build)

                        NewLine = True

                        MyManageModeGo = False
                        MyManageModeInProgress = True
                        ManageMode = MyManageMode

                        MyControllerFunc = New ControllerFunction
                        MyControllerFunc.APITarget = API
                        ' Move passes the target as a raw HomeID. The display string is used only
                        ' in the messages above.
                        MyControllerFunc.MoveToHomeIDRaw = MyManageModeMoveTo

                        MyControllerFunc.Func = MyManageMode
                        ' BRFilename is also assigned from MyManageModeFile for Move, whatever
                        ' value that field still holds.
                        MyControllerFunc.BRFilename = MyManageModeFile

                        MyControllerFunc.Start()

                    End If


                    If NewLine Then
                        str.Append("<br>" & vbCrLf & vbCrLf)
                    End If

                    Dim scrollingRegion As New clsJQuery.jqScrollingRegion("ZWC_Func")

                    scrollingRegion.content = "Operational messages will appear here..."

                    str.Append(scrollingRegion.Build & "<br>" & vbCrLf & vbCrLf)

                Catch ex As Exception
                    divToUpdate.Add("zwave_errormessage", "Exception in Manage Z-Wave Controller page - REFRESH the page to reset. See the log for the exception.")
                    Util.LogError("Exception in Manage Z-Wave Controller Page, op=" & MyManageMode.ToString() & ", Ex=" & ex.Message, Nothing, "")
                End Try

            ' Inclusion lists only other networks that already have a SUC or SIS interface and
            ' passes the chosen network's raw HomeID to the task.
            Case ZW_ControllerConst.enumMM.ff_Network_Create_Inclusion
                Try
                    ControllerActionCheck(DoTheRest)
                    If API.gZWave Is Nothing Then DoTheRest = False
                    Dim filegood As Boolean = False
                    Dim jq As clsJQuery.jqButton
                    Dim NewLine As Boolean = False
                    ' The same Confirm guard as Restore and Move drops an unconfirmed Go before
                    ' the buttons are chosen.
                    If MyManageModeGo And Not MyManageModeConfirm Then MyManageModeGo = False

                    If DoTheRest And Not MyManageModeInProgress And ManageMode = ZW_ControllerConst.enumMM.aa_No_Action And Not MyManageModeGo Then

                        ' The droplist id is "InclusionOfNet_" & Unique. The placeholder value is
                        ' again a single space.
                        Dim dl As New clsJQuery.jqDropList("InclusionOfNet_" & Unique, PageName, True)
                        dl.AddItem("(Choose A Network)", " ", True)
                        Dim z1net As clsZWNetwork_V3dot0 = Nothing
                        Dim z1ctrl As ZWaveAPI = Nothing
                        Dim z1stuff As clsZWDataManager.clsZWStuff = Nothing

                        Dim chosen As Boolean = False
                        Dim ctrlgood As Boolean = False

                        If DM.Network_Get_All IsNot Nothing Then

                            For Each z1net In DM.Network_Get_All
                                ' Both flags reset for each network, so a SUC found on one network
                                ' cannot mark another as eligible.
                                ctrlgood = False
                                chosen = False

                                If z1net Is Nothing Then Continue For

                                If z1net.HomeID = API.CTRL_HomeID Then
                                    Continue For
                                End If

                                ' A network is listed only if it has at least one interface that
                                ' is fully initialised and reports CTRL_IsSUCorSIS. Networks with
                                ' no data or with zero interfaces are skipped first.
                                z1stuff = z1net.GetStuff
                                If z1stuff Is Nothing Then Continue For
                                If z1stuff.IFace_Count < 1 Then Continue For

                                ' IFace_Count_MinusOne is an inclusive upper bound. The
                                ' IFace_Count < 1 check above means the loop always has at least
                                ' one index to visit.
                                For ig As Integer = 0 To z1stuff.IFace_Count_MinusOne
                                    ' A Nothing slot is skipped, so the scan goes on to the next
                                    ' index.
                                    z1ctrl = z1stuff.IFace_Get_ByIndex(ig)
                                    If z1ctrl Is Nothing Then Continue For

                                    ' Interfaces not yet fully initialised are not asked for
                                    ' CTRL_IsSUCorSIS.
                                    If Not z1ctrl.InitFull Then Continue For

                                    If z1ctrl.CTRL_IsSUCorSIS Then
                                        ctrlgood = True
                                        ' One qualifying interface is enough, so the scan stops at
                                        ' the first SUC or SIS it finds.
                                        Exit For
                                    End If
                                Next

                                ' Networks with no qualifying interface are left out entirely, so
                                ' they cannot be preselected even when MyManageInclusionTo names
                                ' them.
                                If Not ctrlgood Then Continue For


                                ' Preselection here follows the same rule as for Move, but it uses
                                ' MyManageInclusionTo, and the same non-short-circuit And applies.
                                If clsZWDataManager.ValidHomeID(MyManageInclusionTo) And z1net.HomeID = Util.HomeIDRawToString(MyManageInclusionTo) Then
                                    chosen = True
                                    filegood = True
                                End If

                                Friendly = DM.GetFriendly(z1net.HomeID)
                                If Friendly Is Nothing Then Friendly = ""
                                If String.IsNullOrEmpty(Friendly.Trim) Then
                                    Friendly = z1net.HomeID
                                Else
                                    Friendly &= " (" & z1net.HomeID & ")"
                                End If
                                ' The option value is the INI string form of the raw HomeID, as in
                                ' the Move list.
                                dl.AddItem(Friendly, Util.HomeIDRawToINIString(z1net.HomeIDRaw), chosen)
                            Next
                        End If

                        str.Append(dl.Build)
                        If Not filegood Then
                            str.Append(Web_UI_Util.HTML_StartFont("#008000") & _
                                         "Choose a network for the selected interface to become an Inclusion Controller of.</font>")
                        End If

                        str.Append("<br>" & vbCrLf)

                        ' As in Move, Confirm or START is drawn only once a listed network is
                        ' selected.
                        If filegood Then
                            If MyManageModeConfirm Then
                                jq = New clsJQuery.jqButton("GO_" & Unique & "-" & Convert.ToInt32(MyManageMode).ToString, "START", PageName, True)
                                str.Append(jq.Build)
                                NewLine = True
                                ' The warnings name the target through
                                ' HomeIDRawToString(MyManageInclusionTo).
                                str.Append(Web_UI_Util.HTML_StartFont("#FF0000") & "The interface " & API.gFriendlyName & " will be OVERWRITTEN with the information from network " & Util.HomeIDRawToString(MyManageInclusionTo) & "</font>")
                            Else
                                jq = New clsJQuery.jqButton("CONFIRM_" & Unique & "-" & Convert.ToInt32(MyManageMode).ToString, "Confirm", PageName, True)
                                str.Append(jq.Build)
                                NewLine = True
                                str.Append(Web_UI_Util.HTML_StartFont("#D58000") & "Please confirm: The interface " & API.gFriendlyName & " will be OVERWRITTEN with the information from network " & Util.HomeIDRawToString(MyManageInclusionTo) & "</font>")
                            End If
                        End If

                    End If

                    ' The launch needs Confirm, as Restore and Move do, along with ControllerOK()
                    ' and the usual flags.
                    If DoTheRest And Not MyManageModeInProgress And MyManageModeGo And ControllerOK() And MyManageModeConfirm Then

                        Dim jq1 As New clsJQuery.jqButton("CLOSE_" & Unique, "CLOSE", PageName, True)
                        jq1.enabled = False
                        str.Append(jq1.Build)

                        NewLine = True

                        MyManageModeGo = False
                        MyManageModeInProgress = True
                        ManageMode = MyManageMode

                        MyControllerFunc = New ControllerFunction
                        MyControllerFunc.APITarget = API
                        ' Inclusion passes its target as a raw HomeID, and it also passes
                        ' BRFilename, as Move does.
                        MyControllerFunc.CreateInclusionOnIDRaw = MyManageInclusionTo

                        MyControllerFunc.Func = MyManageMode
                        MyControllerFunc.BRFilename = MyManageModeFile

                        MyControllerFunc.Start()

                    End If

                    If NewLine Then
                        str.Append("<br>" & vbCrLf & vbCrLf)
                    End If

                    Dim scrollingRegion As New clsJQuery.jqScrollingRegion("ZWC_Func")

                    scrollingRegion.content = "Operational messages will appear here..."

                    str.Append(scrollingRegion.Build & "<br>" & vbCrLf & vbCrLf)

                Catch ex As Exception
                    divToUpdate.Add("zwave_errormessage", "Exception in Manage Z-Wave Controller page - REFRESH the page to reset. See the log for the exception.")
                    Util.LogError("Exception in Manage Z-Wave Controller Page, op=" & MyManageMode.ToString() & ", Ex=" & ex.Message, Nothing, "")
                End Try

            ' Erase has no file or network to choose. Its only preconditions are Confirm and the
            ' usual flags.
            Case ZW_ControllerConst.enumMM.ff_Network_Erase
                Try

                    ControllerActionCheck(DoTheRest)
                    If API.gZWave Is Nothing Then DoTheRest = False
                    ' Erase uses the same confirmation guard as Restore, so an unconfirmed Go is
                    ' discarded before the buttons are chosen.
                    If MyManageModeGo And Not MyManageModeConfirm Then MyManageModeGo = False

                    Dim jq As clsJQuery.jqButton
                    Dim NewLine As Boolean = False

                    ' The guard here makes the Confirm render the only one that builds the dialog
                    ' below. A confirmed render shows START and the red warning instead.
                    If DoTheRest And Not MyManageModeInProgress And ManageMode = ZW_ControllerConst.enumMM.aa_No_Action And Not MyManageModeGo Then
                        If MyManageModeConfirm Then
                            jq = New clsJQuery.jqButton("GO_" & Unique & "-" & Convert.ToInt32(MyManageMode).ToString, "START", PageName, True)
                            str.Append(jq.Build)
                            NewLine = True
                            str.Append(Web_UI_Util.HTML_StartFont("#FF0000") & "<b>This operation can NOT be aborted once started.  This will ERASE all information in interface " & API.gFriendlyName & "!!!</b></font>")

                        Else

                            jq = New clsJQuery.jqButton("CONFIRM_" & Unique & "-" & Convert.ToInt32(MyManageMode).ToString, "Confirm", PageName, True)
                            str.Append(jq.Build)
                            NewLine = True
                            str.Append(Web_UI_Util.HTML_StartFont("#D58000") & "Please confirm: The interface " & API.gFriendlyName & " will be ERASED and given a new HomeID (Network Address).  This cannot be undone.</font>")

                            ' _result is a separate builder, and its markup never goes into str,
                            ' so the dialog does not appear in the returned HTML.
                            Dim _result As New StringBuilder

                            ' This dialog is only built on the Confirm step. It posts hidden
                            ' fields ISET (this interface's Unique) and AbortErase=Yes with the
                            ' form, and it is queued to open on every render that shows Confirm.
                            _result.Append(FormStart("eventdelate", "controlform", "post", ""))
                            _result.Append(clsJQuery.AddDialog("dyndialog", "", 0, True, PageName, "", "Important", "Ok", -1, -1, True, True, False))
                            ' Unique is written into the hidden ISET value, so the posted form
                            ' names the interface whose erase it refers to.
                            _result.Append("<input  name='ISET' value='" & Unique & "' type='hidden'>")
                            _result.Append("<input  name='AbortErase' value='Yes' type='hidden'>")
                            _result.Append("Note: The erase operation deletes all Z-Wave information from your controller.<br>" & _
                                           "It also removes the Z-Wave node ID from all of your existing Z-Wave devices.<br>" & _
                                           "After this procedure, your devices will no longer function.<br>" & _
                                           "You will need to re-add your devices.<br>" & _
                                           "If you plan on restoring your Z-Wave node information from a backup file,<br>" & _
                                           "use the ""Restore a Network to this Interface option"".")
                            _result.Append(FormEnd())
                            ' The dialog markup goes out through divToUpdate and is opened by the
                            ' "opendialog" page command, not appended to the returned HTML.
                            divToUpdate.Add("dyndialog", _result.ToString)
                            pageCommands.Add("opendialog", "dyndialog")

                        End If
                    End If

                    ' Erase launches only after Confirm, with a disabled CLOSE as the only button
                    ' drawn.
                    If DoTheRest And Not MyManageModeInProgress And MyManageModeGo And ControllerOK() And MyManageModeConfirm Then

                        Dim jq1 As New clsJQuery.jqButton("CLOSE_" & Unique, "CLOSE", PageName, True)
                        jq1.enabled = False
                        str.Append(jq1.Build)

                        NewLine = True

                        MyManageModeGo = False
                        MyManageModeInProgress = True
                        ManageMode = MyManageMode

                        MyControllerFunc = New ControllerFunction
                        ' Erase sets only APITarget and Func, with no file name or HomeID.
                        MyControllerFunc.APITarget = API
                        MyControllerFunc.Func = MyManageMode
                        MyControllerFunc.Start()

                    End If

                    If NewLine Then
                        str.Append("<br>" & vbCrLf & vbCrLf)
                    End If

                    Dim scrollingRegion As New clsJQuery.jqScrollingRegion("ZWC_Func")

                    scrollingRegion.content = "Operational messages will appear here..."

                    str.Append(scrollingRegion.Build & "<br>" & vbCrLf & vbCrLf)

                Catch ex As Exception
                    divToUpdate.Add("zwave_errormessage", "Exception in Manage Z-Wave Controller page - REFRESH the page to reset. See the log for the exception.")
                    Util.LogError("Exception in Manage Z-Wave Controller Page, op=" & MyManageMode.ToString() & ", Ex=" & ex.Message, Nothing, "")
                End Try

            ' Restarting one interface has no Confirm stage. START's text warns that the click
            ' itself is the only confirmation.
            Case ZW_ControllerConst.enumMM.gg_Interface_Restart_Single
                Try
                    ControllerActionCheck(DoTheRest)
                    If API.gZWave Is Nothing Then DoTheRest = False

                    Dim jq As clsJQuery.jqButton
                    Dim NewLine As Boolean = False

                    ' START and its amber warning follow the usual guard.
                    If DoTheRest And Not MyManageModeInProgress And ManageMode = ZW_ControllerConst.enumMM.aa_No_Action And Not MyManageModeGo Then
                        jq = New clsJQuery.jqButton("GO_" & Unique & "-" & Convert.ToInt32(MyManageMode).ToString, "START", PageName, True)
                        str.Append(jq.Build)

                        str.Append(Web_UI_Util.AddNBSP(4) & Web_UI_Util.HTML_StartFont("#D58000") & _
                                                            "<b>Clicking START will cause the selected controller to be restarted. There is no additional confirmation.</b></font>" & vbCrLf)

                        NewLine = True
                    End If

                    ' The disabled CLOSE button is drawn on every render of this task, even when
                    ' START is hidden. Setting NewLine here makes the break below unconditional.
                    Dim jq1 As New clsJQuery.jqButton("CLOSE_" & Unique, "CLOSE", PageName, True)
                    ' CLOSE stays disabled here too, whether or not a task is running.
                    jq1.enabled = False
                    str.Append(jq1.Build)
                    NewLine = True

                    ' NewLine is always True at this point, so the break is always added.
                    If NewLine Then
                        str.Append("<br>" & vbCrLf & vbCrLf)
                    End If

                    Dim scrollingRegion As New clsJQuery.jqScrollingRegion("ZWC_Func")

                    scrollingRegion.content = "Operational messages will appear here..."

                    str.Append(scrollingRegion.Build & "<br>" & vbCrLf & vbCrLf)

                    ' Here the launch happens after the HTML is built, unlike the earlier cases.
                    ' The returned markup is the same either way, because Start() adds nothing to
                    ' str.
                    If DoTheRest And Not MyManageModeInProgress And MyManageModeGo And ControllerOK() Then

                        ' The flags change before Start(), as in the other cases, so a later
                        ' render cannot launch a second restart.
                        MyManageModeGo = False
                        MyManageModeInProgress = True
                        ManageMode = MyManageMode

                        MyControllerFunc = New ControllerFunction
                        MyControllerFunc.APITarget = API
                        MyControllerFunc.Func = MyManageMode
                        MyControllerFunc.Start()

                    End If

                Catch ex As Exception
                    divToUpdate.Add("zwave_errormessage", "Exception in Manage Z-Wave Controller page - REFRESH the page to reset. See the log for the exception.")
                    Util.LogError("Exception in Manage Z-Wave Controller Page, op=" & MyManageMode.ToString() & ", Ex=" & ex.Message, Nothing, "")
                End Try

            ' Both restart-all modes share this block. Only the red warning text differs, and Func
            ' tells the task which one to run.
            Case ZW_ControllerConst.enumMM.gg_Interface_Restart_All_Network, ZW_ControllerConst.enumMM.gg_Interface_Restart_All
                Try
                    ' These restarts skip the gZWave Nothing check that every other task makes, so
                    ' they can be offered even when the selected interface has no gZWave object.
                    ControllerActionCheck(DoTheRest)

                    Dim jq As clsJQuery.jqButton
                    Dim NewLine As Boolean = False

                    ' With no gZWave check, only ControllerActionCheck and the flags decide
                    ' whether START appears.
                    If DoTheRest And Not MyManageModeInProgress And ManageMode = ZW_ControllerConst.enumMM.aa_No_Action And Not MyManageModeGo Then
                        jq = New clsJQuery.jqButton("GO_" & Unique & "-" & Convert.ToInt32(MyManageMode).ToString, "START", PageName, True)
                        str.Append(jq.Build)
                        ' Restart_All_Network warns about the selected interface's network. The
                        ' other mode warns about every connected controller.
                        If MyManageMode = ZW_ControllerConst.enumMM.gg_Interface_Restart_All_Network Then
                            str.Append(Web_UI_Util.AddNBSP(4) & Web_UI_Util.HTML_StartFont("#FF0000") & _
                                                                "<b>Clicking START will cause ALL controllers on the selected interface's Network to be restarted. There is no additional confirmation.</b></font>" & vbCrLf)

                        Else
                            str.Append(Web_UI_Util.AddNBSP(4) & Web_UI_Util.HTML_StartFont("#FF0000") & _
                                       "<b>Clicking START will cause ALL controllers connected to HomeSeer to be restarted. There is no additional confirmation.</b></font>" & vbCrLf)
                        End If
                        NewLine = True
                    End If

                    ' As in the single restart, a disabled CLOSE is drawn unconditionally and
                    ' NewLine is forced True.
                    Dim jq1 As New clsJQuery.jqButton("CLOSE_" & Unique, "CLOSE", PageName, True)
                    jq1.enabled = False
                    str.Append(jq1.Build)
                    NewLine = True

                    If NewLine Then
                        str.Append("<br>" & vbCrLf & vbCrLf)
                    End If

                    Dim scrollingRegion As New clsJQuery.jqScrollingRegion("ZWC_Func")

                    scrollingRegion.content = "Operational messages will appear here..."

                    str.Append(scrollingRegion.Build & "<br>" & vbCrLf & vbCrLf)

                    ' The launch runs after the markup is built. Here DoTheRest can be cleared
                    ' only by ControllerActionCheck, so a missing gZWave object does not block
                    ' this start.
                    If DoTheRest And Not MyManageModeInProgress And MyManageModeGo And ControllerOK() Then

                        MyManageModeGo = False
                        MyManageModeInProgress = True
                        ManageMode = MyManageMode

                        MyControllerFunc = New ControllerFunction
                        MyControllerFunc.APITarget = API
                        MyControllerFunc.Func = MyManageMode
                        ' Only APITarget and Func are set before Start(), the same as for the
                        ' single restart.
                        MyControllerFunc.Start()

                    End If

                Catch ex As Exception
                    divToUpdate.Add("zwave_errormessage", "Exception in Manage Z-Wave Controller page - REFRESH the page to reset. See the log for the exception.")
                    Util.LogError("Exception in Manage Z-Wave Controller Page, op=" & MyManageMode.ToString() & ", Ex=" & ex.Message, Nothing, "")
                End Try

        End Select

        ' Every case falls through to here. Each case that draws controls ends with the "ZWC_Func"
        ' scrolling region, where the running task's messages appear.
        Return str.ToString

    End Function


End Class

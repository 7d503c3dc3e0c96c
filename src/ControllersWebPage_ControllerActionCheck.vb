' Checks whether a page action may start a controller operation, and builds a checkbox fragment
' for the page. ControllerActionCheck reads the shared ManageMode and MyControllerFunc state,
' using ControllerOK as its summary of the controller function's state. When the action is
' blocked, it clears the caller's OKToProceed flag and queues the message text into divToUpdate
' under "zwave_errormessage".
Option Strict On
Option Explicit On
Imports Scheduler
Imports Scheduler.PageBuilderAndMenu
Imports System.Text
Imports System.Web
Imports HomeSeerAPI
Imports Scheduler.clsJQuery
Imports Scheduler.clsJQuery.jqGrid
Imports System.Web.Script
Imports System.Web.Script.Serialization

Partial Public Class ControllersWebPage
    Inherits clsPageBuilder

    ''' <summary>
    ''' OKToProceed is only ever set to False here and never to True, so the caller must set it to
    ''' True beforehand. The return value is the last message queued, or an empty string when
    ''' nothing blocked the action.
    ''' </summary>
    Public Function ControllerActionCheck(ByRef OKToProceed As Boolean) As String
        'This is called whenever another action button is pressed on the page, to make sure it is OK to proceed.
        'NOTE: This is different from the ControllerOK function below in that it allows a new action to be pressed by another user if MyManageModeInProgress is true

        Dim ConErr As String = ""
        ' When MyManageModeInProgress is True, every check is skipped and an empty string is
        ' returned.
        If MyManageModeInProgress = False Then
            If ManageMode = ZW_ControllerConst.enumMM.aa_No_Action Then
            Else
                OKToProceed = False
                ConErr = "A controller operation is already underway with another user on the system. Please wait until that one is finished before launching a new one."
                divToUpdate.Add("zwave_errormessage", ConErr)
            End If
            If ControllerOK() = False Then
                If MyControllerFunc IsNot Nothing Then
                    If MyControllerFunc.ErrorAcknowledged = True Then
                        OKToProceed = False
                        If MyControllerFunc.Running = True Then
                            ' The thread is aborted only when both conditions hold. For example,
                            ' with Op_Timeout at 30 seconds and 45 seconds elapsed since
                            ' OperationTime, Abort True aborts the thread, while Abort False gives
                            ' the still-running message.
                            If (Date.Now.Subtract(MyControllerFunc.OperationTime).TotalSeconds > MyControllerFunc.Op_Timeout.TotalSeconds AndAlso MyControllerFunc.Abort = True) Then

                                MyControllerFunc.MyThread.Abort()
                                ConErr = "The controller process is being aborted. Please wait."
                                divToUpdate.Add("zwave_errormessage", ConErr)
                            Else
                                ConErr = "The controller indicates it is still running another function at this time. Please wait."
                                divToUpdate.Add("zwave_errormessage", ConErr)
                            End If
                        Else
                            ConErr = "The controller indicates it is not available to run another function at this time. Please wait."
                            divToUpdate.Add("zwave_errormessage", ConErr)
                        End If
                    Else
                        OKToProceed = False
                        ConErr = "The controller indicates it is not available to run another function at this time, perhaps due to a previous error not having been acknowledged yet."
                        divToUpdate.Add("zwave_errormessage", ConErr)
                    End If
                End If
            End If
        End If
        Return ConErr
    End Function
    ''' <summary>
    ''' With no controller function object, the controller counts as free. A running function counts
    ''' as busy, and a stopped one counts as free only once its error is acknowledged.
    ''' </summary>
    Private Function ControllerOK() As Boolean
        If MyControllerFunc Is Nothing Then
            Return True
        ElseIf MyControllerFunc.Running Then
            Return False
        Else
            Return MyControllerFunc.ErrorAcknowledged
        End If
    End Function
    ''' <summary>
    ''' The checkbox id is "Cooper_" plus Unique, and its checked state comes from
    ''' MyManageModeCooper. AfterText is appended only when it is non-blank, with Nothing treated as
    ''' empty.
    ''' </summary>
    Private Function CooperCheckBox(Unique As String, AfterText As String, Optional NoDiv As Boolean = False) As String
        Dim stb As New Text.StringBuilder
        If NoDiv = False Then stb.Append(clsPageBuilder.DivStart("CooperCBDiv_" & Unique, ""))
        Dim JqCheck As New jqCheckBox("Cooper_" & Unique, "", PageName, False, True)
        JqCheck.checked = MyManageModeCooper
        stb.Append(JqCheck.Build)
        If AfterText Is Nothing Then AfterText = ""
        If AfterText.Trim <> "" Then stb.Append(AfterText)
        If NoDiv = False Then stb.Append(clsPageBuilder.DivEnd)
        Return stb.ToString
    End Function

End Class

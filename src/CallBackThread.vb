Imports System.Threading

''' <summary>
''' Runs a piece of work on its own thread; the work calls UpdateUI when done, which runs the UI
''' action on the form's thread.
''' </summary>
Public Class CallBackThread

    Private mForm As Control
    Private mWork As ThreadStart
    Private mUI As Action

    Public Sub New(ByVal Form As Control, ByVal Work As ThreadStart, ByVal UI As Action)
        mForm = Form
        mWork = Work
        mUI = UI
    End Sub

    Public Sub Start()
        Dim th As New Thread(mWork)
        th.Start()
    End Sub

    ''' <summary>
    ''' msg, when given, goes to the log before the UI action runs on the form's thread.
    ''' </summary>
    Public Sub UpdateUI(ByVal msg As String)
        If Not String.IsNullOrEmpty(msg) Then LogInfo(msg)
        mForm.Invoke(mUI)
    End Sub

End Class

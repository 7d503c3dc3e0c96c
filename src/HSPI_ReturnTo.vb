Option Strict On
Option Explicit On

Imports System.Web
Imports Scheduler
Imports HomeSeerAPI
Imports HomeSeerAPI.Constants

Partial Public Class HSPI
    Implements HomeSeerAPI.IPlugInAPI


    ''' <summary>
    ''' Stores the given CDReturnTo value in the shared ReturnMeTo field, replacing any earlier
    ''' value.
    ''' </summary>
    Private Sub ReturnTo(ByVal RT As CDReturnTo)
        ReturnMeTo = RT
    End Sub

End Class

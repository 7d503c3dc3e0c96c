' Stands in for the host library Scheduler (an outside library that can't be had): clsPageBuilder, the base of the
' plug-in's web pages. It assembles a page from header, body and footer, gives the div and form tags, and answers a
' page post with the div contents, page commands and element properties the page collected for the browser.
Imports System.Collections.Generic
Imports System.Text

Namespace Scheduler.PageBuilderAndMenu

    ''' <summary>Keyed strings collected for the answer to a post; adding a key again replaces its value.</summary>
    Public Class PageUpdateList
        Inherits Dictionary(Of String, String)

        Public Shadows Sub Add(ByVal Key As String, ByVal Value As String)
            Me(Key) = Value
        End Sub
    End Class

    Public Class clsPageBuilder
        Private mPageName As String
        Private ReadOnly mHeader As New StringBuilder
        Private ReadOnly mBody As New StringBuilder
        Private ReadOnly mFooter As New StringBuilder

        ''' <summary>Divs (by id) whose content the answer to a post replaces.</summary>
        Public divToUpdate As New PageUpdateList
        ''' <summary>Commands for the browser in the answer to a post (e.g. "newpage", "popmessage", "REFRESH").</summary>
        Public pageCommands As New PageUpdateList
        ''' <summary>Element properties (by id) the answer to a post sets (e.g. "button=disabled=true").</summary>
        Public propertySet As New PageUpdateList

        Public RefreshIntervalMilliSeconds As Integer
        Public suppressDefaultFooter As Boolean
        Public UsesJqAll As Boolean
        Public UsesjqCheckBox As Boolean
        Public UsesjqDynSpinner As Boolean
        Public UsesjqScrollingRegion As Boolean
        Public UsesJqTabs As Boolean
        Public UsesJqTimePicker As Boolean
        ''' <summary>The user of the last post to this page.</summary>
        Public PageUserName As String = ""

        Public Sub New(ByVal pagename As String)
            mPageName = pagename
        End Sub

        Public ReadOnly Property PageName As String
            Get
                Return mPageName
            End Get
        End Property

        ''' <summary>Clears the header, body and footer, so that a page built again does not repeat the last one.</summary>
        Public Sub reset()
            mHeader.Clear()
            mBody.Clear()
            mFooter.Clear()
        End Sub

        Public Sub AddHeader(ByVal html As String)
            mHeader.Append(html)
        End Sub

        Public Sub AddBody(ByVal html As String)
            mBody.Append(html)
        End Sub

        Public Sub AddFooter(ByVal html As String)
            mFooter.Append(html)
        End Sub

        ''' <summary>The whole page: header, the jQuery script when a jq control is used and the header loads none,
        ''' body, footer and, unless suppressDefaultFooter, the closing tags.</summary>
        Public Function BuildPage() As String
            Dim sb As New StringBuilder
            sb.Append(mHeader.ToString)
            If (UsesJqAll OrElse UsesjqCheckBox OrElse UsesjqDynSpinner OrElse UsesjqScrollingRegion OrElse UsesJqTabs OrElse UsesJqTimePicker) AndAlso Not mHeader.ToString.Contains("/js/jquery.js") Then
                sb.Append("<script type=""text/javascript"" src=""/js/jquery.js""></script>" & vbCrLf)
            End If
            sb.Append(mBody.ToString)
            sb.Append(mFooter.ToString)
            If Not suppressDefaultFooter Then sb.Append(vbCrLf & "</body>" & vbCrLf & "</html>" & vbCrLf)
            Return sb.ToString
        End Function

        ''' <summary>A script that posts postData to the page every RefreshIntervalMilliSeconds and applies the answer as a
        ''' control's post does (clsJQuery.AnswerScript: divs, properties and commands).</summary>
        Public Function AddAjaxHandlerPost(ByVal postData As String, ByVal pageName As String) As String
            Dim ms As Integer = If(RefreshIntervalMilliSeconds > 0, RefreshIntervalMilliSeconds, 1000)
            Return "<script type=""text/javascript"">" & vbCrLf &
                   "setInterval(function() { $.post('" & pageName & "', '" & postData & "', " & clsJQuery.AnswerScript & ", 'json'); }, " & ms.ToString & ");" & vbCrLf &
                   "</script>" & vbCrLf
        End Function

        ''' <summary>Handles a post to the page: the answer is a JSON object with the collected divs, commands and
        ''' properties, which are then cleared.</summary>
        Public Overridable Function postBackProc(ByVal page As String, ByVal data As String, ByVal user As String, ByVal userRights As Integer) As String
            PageUserName = user
            Dim s As String = "{""divs"":" & ToJson(divToUpdate) & ",""commands"":" & ToJson(pageCommands) & ",""properties"":" & ToJson(propertySet) & "}"
            divToUpdate.Clear()
            pageCommands.Clear()
            propertySet.Clear()
            Return s
        End Function

        Private Shared Function ToJson(ByVal items As Dictionary(Of String, String)) As String
            Dim sb As New StringBuilder("{")
            For Each kv As KeyValuePair(Of String, String) In items
                If sb.Length > 1 Then sb.Append(",")
                sb.Append(JsonString(kv.Key)).Append(":").Append(JsonString(kv.Value))
            Next
            Return sb.Append("}").ToString
        End Function

        Private Shared Function JsonString(ByVal s As String) As String
            Return """" & System.Web.HttpUtility.JavaScriptStringEncode(If(s, "")) & """"
        End Function

        Public Shared Function DivStart(ByVal id As String, Optional ByVal attributes As String = "") As String
            Return "<div id=""" & id & """" & If(String.IsNullOrEmpty(attributes), "", " " & attributes) & ">"
        End Function

        Public Shared Function DivEnd() As String
            Return "</div>"
        End Function

        Public Shared Function FormStart(ByVal id As String, ByVal name As String, ByVal method As String, Optional ByVal action As String = "") As String
            Return "<form id=""" & id & """ name=""" & name & """ method=""" & method & """" & If(String.IsNullOrEmpty(action), "", " action=""" & action & """") & ">"
        End Function

        Public Shared Function FormEnd() As String
            Return "</form>"
        End Function
    End Class

End Namespace

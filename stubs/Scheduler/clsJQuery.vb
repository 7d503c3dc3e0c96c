' Stands in for the host library Scheduler (an outside library that can't be had): clsJQuery, the page controls
' (buttons, check boxes, drop lists, text boxes, pickers, tabs, overlays ...). Each control's Build gives its HTML;
' a control that posts sends "id=<name>&<name>=<value>" to its page (a form-submitting one with its form's fields first,
' a sliding tab tab_open/tab_close when toggled) and applies the page's answer.
Imports System.Collections.Generic
Imports System.Text
Imports System.Web

Namespace Scheduler

    Public Class clsJQuery

        Private Shared Function Enc(ByVal s As String) As String
            Return HttpUtility.HtmlAttributeEncode(If(s, ""))
        End Function

        Private Shared Function Js(ByVal s As String) As String
            Return HttpUtility.JavaScriptStringEncode(If(s, ""))
        End Function

        ''' <summary>The script function that applies a page's answer to a post (the controls' and the page timer's): the divs'
        ''' contents (after what a div holds when its property is appenddiv), the properties setcss=css=value, addattr=attr=value,
        ''' removeattr=attr and button=disabled=true|false on the element the key names (a key name_ID598385 names the control
        ''' name), then the commands popmessage, opendialog (once the new divs' ready scripts have set their dialogs up), newpage and REFRESH.</summary>
        Friend Const AnswerScript As String = "function(r) { if (!r) return; var p = r.properties || {}; for (var k in r.divs) { if (/^appenddiv/.test(p[k])) $('#' + k).append(r.divs[k]); else $('#' + k).html(r.divs[k]); }" &
            " for (var k in p) { var a = p[k].split('='), e = $('#' + k.replace(/_ID598385$/, '')); if (a[0] == 'setcss') e.css(a[1], a[2]); else if (a[0] == 'addattr') e.attr(a[1], a[2]); else if (a[0] == 'removeattr') e.removeAttr(a[1]); else if (a[0] == 'button') e.prop(a[1], a[2] == 'true'); }" &
            " var c = r.commands || {}; if (c.popmessage) alert(c.popmessage); if (c.opendialog) $(function() { $('#' + c.opendialog).dialog('open'); }); if (c.newpage) window.location.href = c.newpage; else if (c.REFRESH) window.location.reload(); }"

        ''' <summary>The script that posts data (a script expression) to a page and applies the page's answer (AnswerScript).</summary>
        Private Shared Function PostData(ByVal pageName As String, ByVal dataExpr As String) As String
            Return "$.post('" & Js(pageName) & "', " & dataExpr & ", " & AnswerScript & ", 'json');"
        End Function

        ''' <summary>The script that posts a control's value to its page.</summary>
        Private Shared Function PostScript(ByVal pageName As String, ByVal name As String, ByVal valueExpr As String) As String
            Return PostData(pageName, "'id=" & Js(name) & "&" & Js(name) & "=' + encodeURIComponent(" & valueExpr & ")")
        End Function

        ''' <summary>As PostScript, with the other fields of the control's form (or of the form formExpr finds) before it (check boxes as checked/unchecked).</summary>
        Private Shared Function FormPostScript(ByVal pageName As String, ByVal name As String, ByVal valueExpr As String, Optional ByVal formExpr As String = "$(this).closest('form')") As String
            Return PostData(pageName, formExpr & ".find(':input').not(':checkbox,button').not(this).serialize() + " & formExpr & ".find(':checkbox').not(this).map(function() { return '&' + encodeURIComponent(this.name) + '=' + (this.checked ? 'checked' : 'unchecked'); }).get().join('')" &
                            " + '&id=" & Js(name) & "&" & Js(name) & "=' + encodeURIComponent(" & valueExpr & ")")
        End Function

        Private Shared Function TitleAttr(ByVal toolTip As String) As String
            If String.IsNullOrEmpty(toolTip) Then Return ""
            Return " title=""" & Enc(toolTip) & """"
        End Function

        ''' <summary>A dialog box (a hidden div shown as a jQuery UI dialog) with one button that posts the dialog's form to its page and closes it.</summary>
        Public Shared Function AddDialog(ByVal id As String, ByVal content As String, ByVal width As Integer, ByVal autoOpen As Boolean,
                                         ByVal pageName As String, ByVal className As String, ByVal title As String, ByVal buttonText As String,
                                         ByVal posX As Integer, ByVal posY As Integer, ByVal modal As Boolean, ByVal closeOnEscape As Boolean,
                                         ByVal resizable As Boolean) As String
            Dim opts As String = "autoOpen: " & autoOpen.ToString.ToLower & ", modal: " & modal.ToString.ToLower &
                                 ", closeOnEscape: " & closeOnEscape.ToString.ToLower & ", resizable: " & resizable.ToString.ToLower &
                                 ", title: '" & Js(title) & "'"
            If width > 0 Then opts &= ", width: " & width.ToString
            If posX >= 0 AndAlso posY >= 0 Then opts &= ", position: [" & posX.ToString & "," & posY.ToString & "]"
            opts &= ", buttons: { '" & Js(buttonText) & "': function() { " & FormPostScript(pageName, id, "'" & Js(buttonText) & "'", "$(this).find('form')") & " $(this).dialog('close'); } }"
            Return "<div id=""" & Enc(id) & """" & If(String.IsNullOrEmpty(className), "", " class=""" & Enc(className) & """") & ">" & content & "</div>" & vbCrLf &
                   "<script type=""text/javascript"">$(function() { $('#" & Js(id) & "').dialog({" & opts & "}); });</script>" & vbCrLf
        End Function

        Public Class jqButton
            Public name As String
            Public label As String
            Public pageName As String
            Public submitForm As Boolean
            Public enabled As Boolean = True
            Public hyperlink As Boolean
            Public url As String = ""
            Public includeClickFunction As Boolean = True
            Public imagePathNormal As String = ""
            Public imagePathHover As String = ""
            Public imagePathPressed As String = ""
            Public style As String = ""
            Public toolTip As String = ""

            Public Sub New(ByVal name As String, ByVal label As String, ByVal pageName As String, ByVal submitForm As Boolean)
                Me.name = name : Me.label = label : Me.pageName = pageName : Me.submitForm = submitForm
            End Sub

            Public Function Build() As String
                Dim click As String = ""
                If includeClickFunction Then
                    If Not String.IsNullOrEmpty(url) Then
                        click = If(hyperlink, "window.open('" & Js(url) & "');", "window.location.href='" & Js(url) & "';")
                    ElseIf submitForm Then
                        click = FormPostScript(pageName, name, "'Submit'")
                    Else
                        click = PostScript(pageName, name, "'" & Js(label) & "'")
                    End If
                End If
                Dim sb As New StringBuilder
                If String.IsNullOrEmpty(imagePathNormal) Then
                    sb.Append("<button type=""button"" id=""" & Enc(name) & """ name=""" & Enc(name) & """")
                Else
                    sb.Append("<input type=""image"" id=""" & Enc(name) & """ name=""" & Enc(name) & """ src=""" & Enc(imagePathNormal) & """ alt=""" & Enc(label) & """")
                    If Not String.IsNullOrEmpty(imagePathHover) Then sb.Append(" onmouseover=""this.src='" & Enc(Js(imagePathHover)) & "'"" onmouseout=""this.src='" & Enc(Js(imagePathNormal)) & "'""")
                    If Not String.IsNullOrEmpty(imagePathPressed) Then sb.Append(" onmousedown=""this.src='" & Enc(Js(imagePathPressed)) & "'""")
                End If
                If Not String.IsNullOrEmpty(style) Then sb.Append(" style=""" & Enc(style) & """")
                sb.Append(TitleAttr(toolTip))
                If Not enabled Then sb.Append(" disabled")
                If click <> "" Then sb.Append(" onclick=""" & Enc(click) & " return false;""")
                If String.IsNullOrEmpty(imagePathNormal) Then
                    sb.Append(">" & HttpUtility.HtmlEncode(If(label, "")) & "</button>")
                Else
                    sb.Append(">")
                End If
                Return sb.ToString
            End Function
        End Class

        Public Class jqCheckBox
            Public name As String
            Public label As String
            Public pageName As String
            Public autoPostBack As Boolean
            Public submitForm As Boolean
            Public checked As Boolean
            Public enabled As Boolean = True
            Public toolTip As String = ""

            Public Sub New(ByVal name As String, ByVal label As String, ByVal pageName As String, ByVal autoPostBack As Boolean, ByVal submitForm As Boolean)
                Me.name = name : Me.label = label : Me.pageName = pageName : Me.autoPostBack = autoPostBack : Me.submitForm = submitForm
            End Sub

            Public Function Build() As String
                Dim s As String = "<input type=""checkbox"" id=""" & Enc(name) & """ name=""" & Enc(name) & """" & TitleAttr(toolTip)
                If checked Then s &= " checked"
                If Not enabled Then s &= " disabled"
                If submitForm Then
                    s &= " onchange=""" & Enc(FormPostScript(pageName, name, "this.checked ? 'checked' : 'unchecked'")) & """"
                ElseIf autoPostBack Then
                    s &= " onchange=""" & Enc(PostScript(pageName, name, "this.checked ? 'checked' : 'unchecked'")) & """"
                End If
                s &= ">"
                If Not String.IsNullOrEmpty(label) Then s &= "<label for=""" & Enc(name) & """>" & HttpUtility.HtmlEncode(label) & "</label>"
                Return s
            End Function
        End Class

        ''' <summary>One entry of a drop list.</summary>
        Public Class jqListItem
            Public Name As String
            Public Value As String
            Public Selected As Boolean
        End Class

        ''' <summary>A drop list; a choice posts its value to the page (the pages' handlers act on a list's own post, e.g. OpSelect_, zwave_destination),
        ''' with its form's fields first when built with submitForm.</summary>
        Public Class jqDropList
            Public name As String
            Public pageName As String
            Public submitForm As Boolean
            Public items As New List(Of jqListItem)
            Public label As String = ""
            Public style As String = ""
            Public enabled As Boolean = True

            Public Sub New(ByVal name As String, ByVal pageName As String, ByVal submitForm As Boolean)
                Me.name = name : Me.pageName = pageName : Me.submitForm = submitForm
            End Sub

            Public Sub AddItem(ByVal itemName As String, ByVal value As String, ByVal selected As Boolean)
                items.Add(New jqListItem With {.Name = itemName, .Value = value, .Selected = selected})
            End Sub

            Public Function Build() As String
                Dim sb As New StringBuilder
                If Not String.IsNullOrEmpty(label) Then sb.Append("<label for=""" & Enc(name) & """>" & HttpUtility.HtmlEncode(label) & "</label>")
                sb.Append("<select id=""" & Enc(name) & """ name=""" & Enc(name) & """")
                If Not String.IsNullOrEmpty(style) Then sb.Append(" style=""" & Enc(style) & """")
                If Not enabled Then sb.Append(" disabled")
                sb.Append(" onchange=""" & Enc(If(submitForm, FormPostScript(pageName, name, "this.value"), PostScript(pageName, name, "this.value"))) & """")
                sb.Append(">")
                For Each it As jqListItem In items
                    sb.Append("<option value=""" & Enc(it.Value) & """" & If(it.Selected, " selected", "") & ">" & HttpUtility.HtmlEncode(If(it.Name, "")) & "</option>")
                Next
                sb.Append("</select>")
                Return sb.ToString
            End Function
        End Class

        Public Class jqDynSpinner
            Public name As String
            Public style As String = ""
            Public top As Integer
            Public left As Integer

            Public Sub New(ByVal name As String)
                Me.name = name
            End Sub

            Public Function Build() As String
                Dim st As String = "display:inline-block;"
                If top <> 0 OrElse left <> 0 Then st &= "position:relative;top:" & top.ToString & "px;left:" & left.ToString & "px;"
                Return "<span id=""" & Enc(name) & """ class=""dynspinner"" style=""" & Enc(st & style) & """></span>"
            End Function
        End Class

        Public Class jqFileUploader
            Public name As String
            Public pageName As String
            Public label As String = ""
            Public toolTip As String = ""
            Public acceptFiles As String = ""
            ''' <summary>Name/value pairs posted together with the file.</summary>
            Public values As New Dictionary(Of String, String)
            Private ReadOnly extensions As New List(Of String)

            Public Sub New(ByVal name As String, ByVal pageName As String)
                Me.name = name : Me.pageName = pageName
            End Sub

            Public Sub AddExtension(ByVal extension As String)
                extensions.Add(extension)
            End Sub

            ''' <summary>The file box: a chosen file is posted to the page as multipart form data with the values (no form of
            ''' its own, which the page's form would swallow), then the page is loaded again.</summary>
            Public Function Build() As String
                Dim send As New StringBuilder("var d = new FormData();")
                For Each kv As KeyValuePair(Of String, String) In values
                    send.Append(" d.append('" & Js(kv.Key) & "', '" & Js(kv.Value) & "');")
                Next
                send.Append(" d.append('" & Js(name) & "', this.files[0]); $.ajax({url: '" & Js(pageName) & "', type: 'POST', data: d, processData: false, contentType: false}).always(function() { window.location.reload(); });")
                Dim accept As String = String.Join(",", extensions.ConvertAll(Function(e) e.TrimStart("*"c)))
                If accept = "" Then accept = acceptFiles
                Return "<label for=""" & Enc(name) & """>" & HttpUtility.HtmlEncode(label) & "</label>" &
                       "<input type=""file"" id=""" & Enc(name) & """ name=""" & Enc(name) & """ accept=""" & Enc(accept) & """" & TitleAttr(toolTip) & " onchange=""" & Enc(send.ToString) & """>"
            End Function
        End Class

        Public Class jqOverlay
            Public name As String
            Public pageName As String
            Public submitForm As Boolean
            Public label As String = ""
            Public toolTip As String = ""
            Public overlayHTML As String = ""

            Public Sub New(ByVal name As String, ByVal pageName As String, ByVal submitForm As Boolean, ByVal overlayHTML As String)
                Me.name = name : Me.pageName = pageName : Me.submitForm = submitForm : Me.overlayHTML = overlayHTML
            End Sub

            Public Function Build() As String
                Return "<button type=""button"" id=""" & Enc(name) & "_button""" & TitleAttr(toolTip) & " onclick=""$('#" & Enc(Js(name)) & "').toggle(); return false;"">" & HttpUtility.HtmlEncode(label) & "</button>" &
                       "<div id=""" & Enc(name) & """ class=""overlay"" style=""display:none;"">" & overlayHTML & "</div>"
            End Function
        End Class

        Public Class jqRadioButton
            Public name As String
            Public pageName As String
            Public submitForm As Boolean
            Public buttonset As Boolean
            Public toolTip As String = ""
            ''' <summary>The label of the checked button.</summary>
            Public checked As String = ""
            ''' <summary>Label/value pairs, one per button.</summary>
            Public values As New Dictionary(Of String, String)

            Public Sub New(ByVal name As String, ByVal pageName As String, ByVal submitForm As Boolean)
                Me.name = name : Me.pageName = pageName : Me.submitForm = submitForm
            End Sub

            Public Function Build() As String
                Dim sb As New StringBuilder("<span id=""" & Enc(name) & """" & If(buttonset, " class=""buttonset""", "") & TitleAttr(toolTip) & ">")
                Dim i As Integer = 0
                For Each kv As KeyValuePair(Of String, String) In values
                    Dim id As String = name & "_" & i.ToString
                    sb.Append("<input type=""radio"" id=""" & Enc(id) & """ name=""" & Enc(name) & """ value=""" & Enc(kv.Value) & """")
                    If kv.Key = checked Then sb.Append(" checked")
                    If submitForm Then sb.Append(" onchange=""" & Enc(PostScript(pageName, name, "this.value")) & """")
                    sb.Append("><label for=""" & Enc(id) & """>" & HttpUtility.HtmlEncode(kv.Key) & "</label>")
                    i += 1
                Next
                Return sb.Append("</span>").ToString
            End Function
        End Class

        Public Class jqScrollingRegion
            Public name As String
            Public content As String = ""

            Public Sub New(ByVal name As String)
                Me.name = name
            End Sub

            Public Function Build() As String
                Return "<div id=""" & Enc(name) & """ style=""overflow:auto;"">" & content & "</div>"
            End Function
        End Class

        ''' <summary>The two faces of a sliding tab's title.</summary>
        Public Class TabName
            Public Selected As String = ""
            Public Unselected As String = ""
        End Class

        ''' <summary>A sliding tab's title faces and its content.</summary>
        Public Class tabContent
            Public tabName As New TabName
            Public tabContent As String = ""

            Public Sub AddContent(ByVal html As String)
                tabContent &= html
            End Sub
        End Class

        Public Class jqSlidingTab
            Public name As String
            Public pageName As String
            Public submitForm As Boolean
            Public enabled As Boolean = True
            Public initiallyOpen As Boolean
            Public tab As New tabContent

            Public Sub New(ByVal name As String, ByVal pageName As String, Optional ByVal submitForm As Boolean = False)
                Me.name = name : Me.pageName = pageName : Me.submitForm = submitForm
            End Sub

            Public Function Build() As String
                Dim head As String = If(initiallyOpen, tab.tabName.Selected, tab.tabName.Unselected)
                Dim toggle As String = "var c=$('#" & Js(name) & "_content'); c.toggle(); $('#" & Js(name) & "_sel').toggle(); $('#" & Js(name) & "_unsel').toggle(); " & PostScript(pageName, name, "c.is(':visible') ? 'tab_open' : 'tab_close'")
                Dim sb As New StringBuilder
                sb.Append("<div id=""" & Enc(name) & """ class=""slidingtab"">")
                sb.Append("<div class=""slidingtab_title""" & If(enabled, " onclick=""" & Enc(toggle) & """", "") & ">")
                sb.Append("<span id=""" & Enc(name) & "_sel""" & If(initiallyOpen, "", " style=""display:none;""") & ">" & tab.tabName.Selected & "</span>")
                sb.Append("<span id=""" & Enc(name) & "_unsel""" & If(initiallyOpen, " style=""display:none;""", "") & ">" & tab.tabName.Unselected & "</span>")
                sb.Append("</div>")
                sb.Append("<div id=""" & Enc(name) & "_content""" & If(initiallyOpen, "", " style=""display:none;""") & ">" & tab.tabContent & "</div>")
                sb.Append("</div>")
                Return sb.ToString
            End Function
        End Class

        Public Class jqSpinner
            Public name As String
            Public label As String
            Public style As String

            Public Sub New(ByVal name As String, ByVal label As String, ByVal style As String)
                Me.name = name : Me.label = label : Me.style = style
            End Sub

            Public Function Build() As String
                Return "<span id=""" & Enc(name) & """ class=""spinner""" & If(String.IsNullOrEmpty(style), "", " style=""" & Enc(style) & """") & ">" & HttpUtility.HtmlEncode(If(label, "")) & "</span>"
            End Function
        End Class

        ''' <summary>A text box; built not editable, it takes its text in a prompt when clicked and then posts as it posts.</summary>
        Public Class jqTextBox
            Public name As String
            Public type As String
            Public defaultText As String
            Public pageName As String
            Public size As Integer
            Public submitForm As Boolean
            Public label As String = ""
            Public toolTip As String = ""
            Public editable As Boolean = True
            Public enabled As Boolean = True

            Public Sub New(ByVal name As String, ByVal type As String, ByVal defaultText As String, ByVal pageName As String, ByVal size As Integer, Optional ByVal submitForm As Boolean = False)
                Me.name = name : Me.type = type : Me.defaultText = defaultText : Me.pageName = pageName : Me.size = size : Me.submitForm = submitForm
            End Sub

            Public Function Build() As String
                Dim s As String = ""
                If Not String.IsNullOrEmpty(label) Then s &= "<label for=""" & Enc(name) & """>" & HttpUtility.HtmlEncode(label) & "</label>"
                s &= "<input type=""" & Enc(If(String.IsNullOrEmpty(type), "text", type)) & """ id=""" & Enc(name) & """ name=""" & Enc(name) & """ value=""" & Enc(defaultText) & """"
                If size > 0 Then s &= " size=""" & size.ToString & """"
                s &= TitleAttr(toolTip)
                If Not editable Then s &= " readonly onclick=""" & Enc("var t = prompt('" & Js(label) & "', this.value); if (t !== null) { this.value = t; $(this).change(); }") & """"
                If Not enabled Then s &= " disabled"
                If submitForm Then s &= " onchange=""" & Enc(FormPostScript(pageName, name, "this.value")) & """"
                Return s & ">"
            End Function
        End Class

        Public Class jqTimePicker
            Public name As String
            Public label As String
            Public pageName As String
            Public submitForm As Boolean
            Public ampm As Boolean
            Public showSeconds As Boolean
            Public editable As Boolean = True
            Public defaultValue As String = ""
            Public toolTip As String = ""

            Public Sub New(ByVal name As String, ByVal label As String, ByVal pageName As String, ByVal submitForm As Boolean)
                Me.name = name : Me.label = label : Me.pageName = pageName : Me.submitForm = submitForm
            End Sub

            ''' <summary>
            ''' No picker script is attached here. The box is plain text carrying only data-ampm and
            ''' data-seconds attributes, so the user types the time by hand. The host library's time
            ''' picker instead opens a picker on the box.
            ''' </summary>
            Public Function Build() As String
                Dim s As String = ""
                If Not String.IsNullOrEmpty(label) Then s &= "<label for=""" & Enc(name) & """>" & HttpUtility.HtmlEncode(label) & "</label>"
                s &= "<input type=""text"" class=""timepicker"" id=""" & Enc(name) & """ name=""" & Enc(name) & """ value=""" & Enc(defaultValue) & """" &
                     " data-ampm=""" & ampm.ToString.ToLower & """ data-seconds=""" & showSeconds.ToString.ToLower & """" & TitleAttr(toolTip)
                If Not editable Then s &= " readonly"
                If submitForm Then s &= " onchange=""" & Enc(PostScript(pageName, name, "this.value")) & """"
                Return s & ">"
            End Function
        End Class

        Public Class jqTimeSpanPicker
            Public name As String
            Public label As String
            Public pageName As String
            Public submitForm As Boolean
            Public defaultTimeSpan As TimeSpan
            Public showDays As Boolean = True
            Public showSeconds As Boolean = True
            Public toolTip As String = ""

            Public Sub New(ByVal name As String, ByVal label As String, ByVal pageName As String, ByVal submitForm As Boolean)
                Me.name = name : Me.label = label : Me.pageName = pageName : Me.submitForm = submitForm
            End Sub

            ''' <summary>
            ''' Number boxes for days (if shown), hours, minutes and seconds (if shown), with ids name_days etc.; their
            ''' time span is the value of the field named name, as h:m:s (d.h:m:s from a day on), posted (submitForm) when a box changes.
            ''' </summary>
            Public Function Build() As String
                Dim sb As New StringBuilder("<span id=""" & Enc(name) & """" & TitleAttr(toolTip) & ">")
                If Not String.IsNullOrEmpty(label) Then sb.Append(HttpUtility.HtmlEncode(label))
                sb.Append("<input type=""hidden"" name=""" & Enc(name) & """ value=""" & defaultTimeSpan.ToString & """>")
                Dim hours As Integer = If(showDays, defaultTimeSpan.Hours, CInt(Math.Floor(defaultTimeSpan.TotalHours)))
                Dim minutes As Integer = defaultTimeSpan.Minutes
                If showDays Then sb.Append(Part("days", defaultTimeSpan.Days, "d", 86400))
                sb.Append(Part("hours", hours, "h", 3600))
                sb.Append(Part("minutes", minutes, "m", 60))
                If showSeconds Then sb.Append(Part("seconds", defaultTimeSpan.Seconds, "s", 1))
                Return sb.Append("</span>").ToString
            End Function

            Private Function Part(ByVal unit As String, ByVal value As Integer, ByVal suffix As String, ByVal seconds As Integer) As String
                Dim id As String = name & "_" & unit
                Dim total As String = "var t = 0; $(this).parent().find('input[data-seconds]').each(function() { t += (parseInt(this.value) || 0) * $(this).data('seconds'); });" &
                                      " var v = (t < 86400 ? '' : Math.floor(t / 86400) + '.') + Math.floor(t / 3600) % 24 + ':' + Math.floor(t / 60) % 60 + ':' + t % 60; $(this).siblings('input[type=hidden]').val(v);"
                Dim s As String = "<input type=""number"" min=""0"" id=""" & Enc(id) & """ data-seconds=""" & seconds & """ value=""" & value.ToString & """ size=""3"""
                s &= " onchange=""" & Enc(total & If(submitForm, " " & PostScript(pageName, name, "v"), "")) & """"
                Return s & ">" & suffix
            End Function
        End Class

        Public Class jqToolTip
            Public text As String

            Public Sub New(ByVal text As String)
                Me.text = text
            End Sub

            Public Function build() As String
                Return "<span class=""tooltip"" title=""" & Enc(text) & """>?</span>"
            End Function
        End Class

    End Class

End Namespace

' Stands in for the host library HomeSeerAPI (an outside library that can't be had): Web_UI_Util, the HTML helpers
' the plug-in uses to build its web pages (table, row, cell and font tags, hidden fields, check boxes) and to read
' back the names of posted event controls.
Imports System.Text
Imports System.Web

Namespace HomeSeerAPI
    Public Module Web_UI_Util

        Public Enum HTML_Align
            NotSet = 0
            LEFT = 1
            CENTER = 2
            RIGHT = 3
            JUSTIFY = 4
        End Enum

        Public Enum HTML_VertAlign
            NotSet = 0
            TOP = 1
            middle = 2
            BOTTOM = 3
        End Enum

        Public Enum HTML_TableAlign
            NotSet = 0
            LEFT = 1
            CENTER = 2
            RIGHT = 3
        End Enum

        ''' <summary>A posted control name taken apart: Name_or_ID is the control's own name, Decoded is False when the
        ''' name carries no event unique part.</summary>
        Public Class EventWebControlInfo
            Public Decoded As Boolean
            Public Name_or_ID As String = ""
        End Class

        Private Function Attr(name As String, value As String) As String
            If String.IsNullOrEmpty(value) Then Return ""
            Return " " & name & "=""" & HttpUtility.HtmlAttributeEncode(value) & """"
        End Function

        Private Function AlignText(a As HTML_Align) As String
            If a = HTML_Align.NotSet Then Return ""
            Return a.ToString.ToLower
        End Function

        Private Function VAlignText(a As HTML_VertAlign) As String
            If a = HTML_VertAlign.NotSet Then Return ""
            Return a.ToString.ToLower
        End Function

        ''' <summary>n non-breaking spaces.</summary>
        Public Function AddNBSP(ByVal n As Integer) As String
            Dim sb As New StringBuilder
            For i As Integer = 1 To n
                sb.Append("&nbsp;")
            Next
            Return sb.ToString
        End Function

        Public Function AddHidden(ByVal Name As String, ByVal Value As String) As String
            Return "<input type=""hidden""" & Attr("name", Name) & Attr("id", Name) & " value=""" & HttpUtility.HtmlAttributeEncode(If(Value, "")) & """>"
        End Function

        ''' <summary>A check box with its label; with SubmitForm a click posts the form.</summary>
        Public Function FormCheckBox(ByVal Label As String, ByVal Name As String, ByVal Value As String, ByVal Checked As Boolean, Optional ByVal SubmitForm As Boolean = False) As String
            Dim s As String = "<input type=""checkbox""" & Attr("name", Name) & Attr("id", Name) & " value=""" & HttpUtility.HtmlAttributeEncode(If(Value, "")) & """"
            If Checked Then s &= " checked"
            If SubmitForm Then s &= " onclick=""this.form.submit();"""
            s &= ">"
            If Not String.IsNullOrEmpty(Label) Then s &= "<label for=""" & HttpUtility.HtmlAttributeEncode(Name) & """>" & HttpUtility.HtmlEncode(Label) & "</label>"
            Return s
        End Function

        Public Function HTML_StartTable(Optional ByVal Border As Integer = 0, Optional ByVal CellPadding As Integer = -1, Optional ByVal WidthPercent As Integer = -1,
                                        Optional ByVal Style As String = "", Optional ByVal TableClass As String = "", Optional ByVal Align As HTML_TableAlign = HTML_TableAlign.NotSet,
                                        Optional ByVal CellSpacing As Integer = -1, Optional ByVal WidthPixels As Integer = -1) As String
            Dim s As String = "<table border=""" & Border.ToString & """"
            If CellPadding >= 0 Then s &= " cellpadding=""" & CellPadding.ToString & """"
            If CellSpacing >= 0 Then s &= " cellspacing=""" & CellSpacing.ToString & """"
            If WidthPixels > 0 Then
                s &= " width=""" & WidthPixels.ToString & """"
            ElseIf WidthPercent > 0 Then
                s &= " width=""" & WidthPercent.ToString & "%"""
            End If
            If Align <> HTML_TableAlign.NotSet Then s &= " align=""" & Align.ToString.ToLower & """"
            Return s & Attr("class", TableClass) & Attr("style", Style) & ">"
        End Function

        Public Function HTML_StartRow(Optional ByVal RowClass As String = "", Optional ByVal Style As String = "", Optional ByVal Align As HTML_Align = HTML_Align.NotSet,
                                      Optional ByVal BGColor As String = "", Optional ByVal VAlign As HTML_VertAlign = HTML_VertAlign.NotSet) As String
            Return "<tr" & Attr("class", RowClass) & Attr("style", Style) & Attr("align", AlignText(Align)) & Attr("bgcolor", BGColor) & Attr("valign", VAlignText(VAlign)) & ">"
        End Function

        ''' <summary>A table cell start tag. The class may be given as CellClass or (by name) as cssclass.</summary>
        Public Function HTML_StartCell(Optional ByVal CellClass As String = "", Optional ByVal ColSpan As Integer = 1, Optional ByVal Align As HTML_Align = HTML_Align.NotSet,
                                       Optional ByVal NoWrap As Boolean = False, Optional ByVal Width As Integer = 0, Optional ByVal Style As String = "",
                                       Optional ByVal VAlign As HTML_VertAlign = HTML_VertAlign.NotSet, Optional ByVal RowSpan As Integer = 0,
                                       Optional ByVal cssclass As String = "") As String
            Dim s As String = "<td" & Attr("class", If(String.IsNullOrEmpty(CellClass), cssclass, CellClass))
            If ColSpan > 1 Then s &= " colspan=""" & ColSpan.ToString & """"
            If RowSpan > 1 Then s &= " rowspan=""" & RowSpan.ToString & """"
            s &= Attr("align", AlignText(Align)) & Attr("valign", VAlignText(VAlign))
            If Width > 0 Then s &= " width=""" & Width.ToString & """"
            If NoWrap Then s &= " nowrap"
            Return s & Attr("style", Style) & ">"
        End Function

        Public Function HTML_StartFont(ByVal Color As String) As String
            Return "<font" & Attr("color", Color) & ">"
        End Function

        Public Function HTML_Font(ByVal Color As String, ByVal Style As String, Optional ByVal FontClass As String = "") As String
            Return "<font" & Attr("color", Color) & Attr("style", Style) & Attr("class", FontClass) & ">"
        End Function

        ''' <summary>A label text in bold.</summary>
        Public Function HTML_Lib(ByVal Text As String) As String
            Return "<b>" & Text & "</b>"
        End Function

        ''' <summary>Takes a posted event control name apart. The host builds these names as the control's own name
        ''' followed by the event's unique part, which starts with "_" and a digit (e.g. "Network_12_3").</summary>
        Public Function U_Get_Control_Info(ByVal ControlName As String) As EventWebControlInfo
            Dim ec As New EventWebControlInfo
            If String.IsNullOrEmpty(ControlName) Then Return ec
            For i As Integer = 0 To ControlName.Length - 2
                If ControlName(i) = "_"c AndAlso Char.IsDigit(ControlName(i + 1)) Then
                    ec.Name_or_ID = ControlName.Substring(0, i)
                    ec.Decoded = ec.Name_or_ID.Length > 0
                    Return ec
                End If
            Next
            Return ec
        End Function

    End Module
End Namespace

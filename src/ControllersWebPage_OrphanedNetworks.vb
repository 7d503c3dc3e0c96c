Imports System.Text
Imports Scheduler
Imports System.Web
Imports System.Web.HttpUtility

Partial Public Class ControllersWebPage
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder

#Region "Instance Variables"

#End Region

#Region "Configured Networks Display"

    ' returns a string containing a row for this network. It contains only fields that are appropriate for orphaned networks
    ' that for some reason still do not have any interfaces with which they are associated but are still in the Z-Wave database.
    Private Function GetConfiguredNetworks_TrulyOrphanedNetwork(ByRef Net As String) As String
        ' A null or blank network code gives an empty string, so the caller's table gets no row
        ' for it.
        If Net Is Nothing Then Return ""
        If Net.Trim = "" Then Return ""
        Dim stb As New StringBuilder

        Try
            stb.Append(HTML_StartRow() & vbCrLf)                    'start of new row
            stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.CENTER) & vbCrLf)          ' start a cell
            stb.Append(DM.GetFriendly(Net))
            stb.Append("</td>" & vbCrLf)                            ' end cell
            stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.CENTER) & vbCrLf)          ' start a cell
            stb.Append(Net)
            stb.Append("</td>" & vbCrLf)                            ' end cell
            ' Spans 4 columns, so with the two single cells before it and the button cell after it
            ' the row is 7 columns wide.
            stb.Append(HTML_StartCell("tablecell", 4, HTML_Align.LEFT) & vbCrLf)            ' start a cell
            stb.Append(HTML_StartFont("#FF0000"))
            stb.Append("This network has no active interfaces enabled for it, and it has no objects or<br>" & vbCrLf)
            stb.Append(" HomeSeer devices tied to it. If this network will not be used again, please<br>" & vbCrLf)
            stb.Append(" use the functions at the end to remove this network and all associated<br>" & vbCrLf)
            stb.Append(" network data. (Restart the plug-in after removing the interface before<br>" & vbCrLf)
            stb.Append(" attempting the removal.)")
            stb.Append("</td>" & vbCrLf)                            ' end cell

            stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.CENTER) & vbCrLf)          ' start a cell
            ' The network code follows the "DeleteNet_" prefix in the button name, so a click can
            ' be tied back to this network.
            Dim RemoveButton As New clsJQuery.jqButton("DeleteNet_" & Net, "Remove Network", PageName, True)
            ' A network already in NetRemoveConfirmed has been clicked once, so the row asks for a
            ' second click before removal.
            If NetRemoveConfirmed IsNot Nothing AndAlso NetRemoveConfirmed.Contains(Net) Then
                stb.Append(HTML_StartFont("#FF0000") & "<b>" & vbCrLf)
                stb.Append("Click Again to Confirm<br>" & vbCrLf & vbCrLf)
                stb.Append("</b></font>" & vbCrLf)
            End If
            stb.Append(RemoveButton.Build)
            stb.Append(" ")
            ' Uses the same test as the prompt above, so the cancel button appears only while a
            ' removal is waiting for confirmation.
            If NetRemoveConfirmed IsNot Nothing AndAlso NetRemoveConfirmed.Contains(Net) Then
                Dim CancelButton As New clsJQuery.jqButton("CancelNet_" & Net, "Cancel Remove", PageName, True)
                stb.Append(CancelButton.Build)
            End If

            stb.Append("</td>" & vbCrLf)                            ' end cell

            stb.Append("</tr>" & vbCrLf & vbCrLf)                    'end of row

            Return stb.ToString
        Catch ex As Exception
            ' The error is logged and a message row is returned, so one bad network does not stop
            ' the rest of the page from rendering.
            Dim msg As String = "Exception rendering information on a Z-Wave network that has no active interfaces: " & ex.Message
            LogError(msg)
            ' Drops the partly built row so that no half-finished table markup reaches the page.
            stb = New StringBuilder
            stb.Append(HTML_StartRow() & vbCrLf)                    'start of new row
            ' Spans 7 columns (1 + 1 + 4 + 1), the same width as a normal row, so the table stays
            ' aligned.
            stb.Append(HTML_StartCell("tablecell", 7, HTML_Align.CENTER) & vbCrLf)          ' start a cell, center alignment
            stb.Append(HTML_StartFont("#FF0000") & vbCrLf)
            stb.Append("Exception rendering information on an orphaned Z-Wave network: " & ex.Message)
            stb.Append("</font>" & vbCrLf)
            stb.Append("</td>" & vbCrLf)                            ' end cell
            stb.Append("</tr>" & vbCrLf & vbCrLf)                   ' end current display row
            Return stb.ToString
        End Try

    End Function

    ' returns a string containing a row for this network. It contains only fields that are appropriate for networks that
    ' have no active interfaces and no HomeSeer devices, but still have objects in the Z-Wave database.
    Private Function GetConfiguredNetworks_OrphanedNetworkDevices(ByRef Net As String, ByVal Count As Integer) As String
        ' A null or blank network code gives an empty string, so no row is drawn for it.
        If Net Is Nothing Then Return ""
        If Net.Trim = "" Then Return ""
        Dim stb As New StringBuilder

        Try
            stb.Append(HTML_StartRow() & vbCrLf)                    'start of new row
            stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.CENTER) & vbCrLf)          ' start a cell
            stb.Append(DM.GetFriendly(Net))
            stb.Append("</td>" & vbCrLf)                            ' end cell
            stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.CENTER) & vbCrLf)          ' start a cell
            stb.Append(Net)
            stb.Append("</td>" & vbCrLf)                            ' end cell
            stb.Append(HTML_StartCell("tablecell", 4, HTML_Align.LEFT) & vbCrLf)            ' start a cell
            stb.Append(HTML_StartFont("#FF0000"))
            stb.Append("This network has no active interfaces enabled for it, has no HomeSeer devices<br>" & vbCrLf)
            ' Count is printed as passed in. A value of 0 would still read "0 Z-Wave database
            ' objects".
            stb.Append(" in it, but there are " & Count.ToString & " Z-Wave database objects associated with it.<br>" & vbCrLf)
            stb.Append(" If this network will not be used again, please use the function at the right to remove<br>" & vbCrLf)
            stb.Append(" this network and all associated network data.")
            stb.Append("</td>" & vbCrLf)                            ' end cell
            stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.CENTER) & vbCrLf)          ' start a cell
            ' Same naming as the truly orphaned row, so both row types use the same click
            ' handling.
            Dim RemoveButton As New clsJQuery.jqButton("DeleteNet_" & Net, "Remove Network", PageName, True)
            If NetRemoveConfirmed IsNot Nothing AndAlso NetRemoveConfirmed.Contains(Net) Then
                stb.Append(HTML_StartFont("#FF0000") & "<b>" & vbCrLf)
                stb.Append("Click Again to Confirm<br>" & vbCrLf & vbCrLf)
                stb.Append("</b></font>" & vbCrLf)
            End If
            stb.Append(RemoveButton.Build)
            stb.Append(" ")
            If NetRemoveConfirmed IsNot Nothing AndAlso NetRemoveConfirmed.Contains(Net) Then
                Dim CancelButton As New clsJQuery.jqButton("CancelNet_" & Net, "Cancel Remove", PageName, True)
                stb.Append(CancelButton.Build)
            End If
            stb.Append("</td>" & vbCrLf)                            ' end cell

            stb.Append("</tr>" & vbCrLf & vbCrLf)                    'end of row

            Return stb.ToString
        Catch ex As Exception
            Dim msg As String = "Exception rendering information on a Z-Wave network that has no active interfaces: " & ex.Message
            LogError(msg)
            stb = New StringBuilder
            stb.Append(HTML_StartRow() & vbCrLf)                    'start of new row
            ' Spans 7 columns (1 + 1 + 4 + 1) to match the width of a normal row.
            stb.Append(HTML_StartCell("tablecell", 7, HTML_Align.CENTER) & vbCrLf)          ' start a cell, center alignment
            stb.Append(HTML_StartFont("#FF0000") & vbCrLf)
            stb.Append("Exception rendering information on an orphaned Z-Wave network: " & ex.Message)
            stb.Append("</font>" & vbCrLf)
            stb.Append("</td>" & vbCrLf)                            ' end cell
            stb.Append("</tr>" & vbCrLf & vbCrLf)                   ' end current display row
            Return stb.ToString
        End Try

    End Function


#End Region

End Class

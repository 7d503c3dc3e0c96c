Imports System.Text
Imports System.Web

Imports Scheduler
Imports Scheduler.PageBuilderAndMenu
Imports HomeSeerAPI

Partial Public Class ZWhoWebPage
    Inherits clsPageBuilder
    ' ----------------------------------------------------------------
    ' -                                                              -
    ' -                           ZWhoWebPage                        -
    ' -                                                              -
    ' ----------------------------------------------------------------
    Public Sub New(ByVal pagename As String)
        ' Hands the page name to clsPageBuilder; the constructor sets up nothing else of its own.
        MyBase.New(pagename)
    End Sub

    ' Handle post back - radio buttons
    Public Overrides Function postBackProc(page As String, data As String, user As String, userRights As Integer) As String

        ' The post data arrives URL-encoded, for example "set_route_12_<HomeID>=5,7,0,0", and each
        ' key in it is visited in turn.
        Dim parts As Collections.Specialized.NameValueCollection
        Dim pName As String = ""
        Dim pValue As String = ""

        parts = HttpUtility.ParseQueryString(data)
        Dim i As Integer
        For i = 0 To parts.Count - 1
            pName = parts.GetKey(i)
            ' If a key appears twice, NameValueCollection returns its values joined with commas,
            ' so the route parse below would read them as extra comma-separated repeaters.
            pValue = parts(pName).Trim
            ' Only route text boxes are acted on, and only when neither bit 1 nor bit 8 of
            ' userRights is set. GetPagePlugin uses the same test before it shows the node table
            ' at all.
            If pName.StartsWith("set_route") AndAlso ((userRights And 1) Or (userRights And 8)) = 0 Then

                ' This is for setting a last working route
                Try
                    ' The key is split on "_": for "set_route_12_<HomeID>", index 0 is "set",
                    ' index 1 is "route", index 2 is the node ID "12" and index 3 is the network
                    ' home ID.
                    Dim nodeID_Uint As String = pName.Split("_")(2)
                    Dim homeID_Uint As String = pName.Split("_")(3)

                    Dim N1, N2, N3, N4 As Byte

                    ' The four repeaters are parsed in order and the empty Catch stops at the
                    ' first failure. Bytes not yet set keep their default of 0. For example, "5,7"
                    ' gives N1=5, N2=7 and N3=N4=0, and text that isn't a number from 0 to 255
                    ' stops the parse at that position.
                    Try
                        N1 = Convert.ToByte(pValue.Split(",")(0))
                        N2 = Convert.ToByte(pValue.Split(",")(1))
                        N3 = Convert.ToByte(pValue.Split(",")(2))
                        N4 = Convert.ToByte(pValue.Split(",")(3))
                    Catch ex As Exception

                    End Try

                    ' The home ID text from the key selects the network. If it matches no network,
                    ' nothing is sent and no refresh is queued.
                    Dim Net As clsZWNetwork_V3dot0 = DM.Network_Get_30(homeID_Uint)
                    If Net IsNot Nothing Then
                        ' The node ID text is converted to a Byte here. A value over 255, text
                        ' that isn't numeric, or a node ID with no root device throws, and the
                        ' outer Catch logs it; the loop then goes on to the next field.
                        Dim Root As clsZWaveDevice = Net.gZWave.Find_Root_Device_Using_ZWave_NodeID(Convert.ToByte(nodeID_Uint))
                        ' The repeater bytes go to the controller with automatic route speed.
                        ' GetNodeDetails later reads this value back through
                        ' Friend_FUNC_ID_ZW_GetLastWorkingRoute for the "Last Route" line.
                        Root.API(Nothing).Friend_FUNC_ID_ZW_SetLastWorkingRoute(Convert.ToByte(nodeID_Uint), N1, N2, N3, N4, ZW_ConstantsEnums.LWR_Route_Speed.LWR_SPEED_AUTO, False)
                        ' Queues a REFRESH page command so the table is drawn again with the route
                        ' the controller now reports.
                        Me.pageCommands.Add("REFRESH", "TRUE")

                    End If
                Catch ex As Exception
                    Util.LogError("Error setting Z-Wave last working route:=" & ex.Message, Nothing, "")
                End Try
            End If
        Next i

        ' The base class processes every post back, whether or not a route field was handled
        ' above.
        Return MyBase.postBackProc(page, data, user, userRights)
    End Function

    ''' <summary>
    ''' Puts together the header, the access check, the networks summary table and a node table for
    ''' each network, then adds the footer and returns the HTML that BuildPage produces.
    ''' </summary>
    Public Function GetPagePlugin(ByVal pageName As String, ByVal user As String, ByVal userRights As Integer, ByVal queryString As String) As String
        Dim StrBuilder As StringBuilder = New StringBuilder()
        Dim Net As clsZWNetwork_V3dot0 = Nothing
        Try
            Dim parts As Collections.Specialized.NameValueCollection = Nothing
            reset()

            Me.AddHeader(hs.GetPageHeader(pageName, "Z-Wave Node Information", "", "", False, False, False, False, False))

            ' If either bit 1 or bit 8 of userRights is set, only the message goes into the body.
            ' The header and footer are still added.
            If ((userRights And 1) Or (userRights And 8)) <> 0 Then
                StrBuilder.Append("<b>Only Admin users have access to this page</b>")
            Else

                'resulting page in 'html

                StrBuilder.Append(clsPageBuilder.DivStart(pageName, ""))


                StrBuilder.Append(clsPageBuilder.DivStart("zwave_errormessage", "class='errormessage'"))
                StrBuilder.Append(clsPageBuilder.DivEnd)

                ' The first table holds the networks summary: a title row, a column header row,
                ' then the rows from GetPagePlugin_Networks.
                StrBuilder.Append(HTML_StartTable(1) & vbCrLf)

                GetPagePlugin_NetHeader(StrBuilder)
                GetPagePlugin_Networks(StrBuilder)

                ' A blank spacer row spanning 16 columns closes the summary table. The rows above
                ' also add up to 16 columns.
                StrBuilder.Append(HTML_StartRow & vbCrLf)
                StrBuilder.Append(HTML_StartCell("", 16) & AddNBSP(1) & "</td>" & vbCrLf)
                StrBuilder.Append("</tr>" & vbCrLf & vbCrLf)
                StrBuilder.Append("</table>" & vbCrLf & vbCrLf)
                StrBuilder.Append("<br>" & vbCrLf)

                Dim Home_ID As String = ""
                Dim thisZW As ZWaveAPI = Nothing
                Dim NeedsRoot As Boolean = False
                Dim FriendlyName As String = ""
                Dim NeedsRow As Boolean = True
                ' The second table holds the per-network node information and stays open until all
                ' networks are written.
                StrBuilder.Append(HTML_StartTable(1) & vbCrLf)

                ' With no networks, the second table is opened and closed with nothing in it. The
                ' "no networks" message has already been written in the summary table.
                If DM.Network_Count < 1 Then
                ElseIf DM.Network_Get_All IsNot Nothing Then
                    ' Each network gets a title row, then exactly one of three outcomes: the
                    ' control class is not started, no interfaces exist, or node rows are written.
                    For Each Net In DM.Network_Get_All
                        If Net Is Nothing Then
                            Continue For
                        End If


                        ' NeedsRow is set back to True for each network, so each network's node
                        ' list starts with its own column header row. GetPagePlugin_NetDetails
                        ' clears it through ByRef once that row is written.
                        NeedsRoot = False
                        NeedsRow = True

                        StrBuilder.Append(HTML_StartRow & vbCrLf)
                        ' This title spans 15 columns to match the node rows of
                        ' GetPagePlugin_NetDetails (1+3+3+3+2+3).
                        StrBuilder.Append(HTML_StartCell("tableheader", 15) & vbCrLf)
                        StrBuilder.Append("Node Information for Network " & Net.HomeID)
                        StrBuilder.Append("</td>" & vbCrLf)
                        StrBuilder.Append("</tr>" & vbCrLf)

                        If Net.gZWave Is Nothing Then
                            StrBuilder.Append(HTML_StartRow & vbCrLf)
                            StrBuilder.Append(HTML_StartCell("", 1, HTML_Align.LEFT) & vbCrLf)
                            StrBuilder.Append(Net.HomeID)
                            StrBuilder.Append("</td>" & vbCrLf)
                            StrBuilder.Append(HTML_StartCell("", 5, HTML_Align.LEFT) & vbCrLf)
                            ' A friendly name that is Nothing or only spaces becomes a single
                            ' non-breaking space so the cell still renders. Each friendly-name
                            ' cell on this page follows the same rule.
                            FriendlyName = DM.GetFriendly(Net.HomeID)
                            If FriendlyName Is Nothing Then FriendlyName = ""
                            If String.IsNullOrEmpty(FriendlyName.Trim) Then FriendlyName = Web_UI_Util.AddNBSP(1)
                            StrBuilder.Append(FriendlyName)
                            StrBuilder.Append("</td>" & vbCrLf)
                            StrBuilder.Append(HTML_StartCell("", 9, HTML_Align.LEFT) & vbCrLf)
                            StrBuilder.Append("The Z-Wave Control Class has not been started for network " & Net.HomeID)
                            StrBuilder.Append("</td>" & vbCrLf)
                            StrBuilder.Append("</tr>" & vbCrLf)
                            StrBuilder.Append(HTML_StartRow & vbCrLf)
                            StrBuilder.Append(HTML_StartCell("", 15, HTML_Align.LEFT) & vbCrLf)
                            StrBuilder.Append("<br>" & vbCrLf & "<br>" & vbCrLf)
                            StrBuilder.Append("</td>" & vbCrLf)
                            StrBuilder.Append("</tr>" & vbCrLf)
                        Else
                            If Net.gZWave.IFace_Count < 1 Then
                                StrBuilder.Append(HTML_StartRow & vbCrLf)
                                StrBuilder.Append(HTML_StartCell("", 1, HTML_Align.LEFT) & vbCrLf)
                                StrBuilder.Append(Net.HomeID)
                                StrBuilder.Append("</td>" & vbCrLf)
                                StrBuilder.Append(HTML_StartCell("", 5, HTML_Align.LEFT) & vbCrLf)
                                FriendlyName = DM.GetFriendly(Net.HomeID)
                                If FriendlyName Is Nothing Then FriendlyName = ""
                                If String.IsNullOrEmpty(FriendlyName.Trim) Then FriendlyName = Web_UI_Util.AddNBSP(1)
                                StrBuilder.Append(FriendlyName)
                                StrBuilder.Append("</td>" & vbCrLf)
                                StrBuilder.Append(HTML_StartCell("", 9, HTML_Align.LEFT) & vbCrLf)
                                StrBuilder.Append("There are no interfaces initialized for this network.")
                                StrBuilder.Append("</td>" & vbCrLf)
                                StrBuilder.Append("</tr>" & vbCrLf)
                                StrBuilder.Append(HTML_StartRow & vbCrLf)
                                StrBuilder.Append(HTML_StartCell("", 15, HTML_Align.LEFT) & vbCrLf)
                                StrBuilder.Append("<br>" & vbCrLf & "<br>" & vbCrLf)
                                StrBuilder.Append("</td>" & vbCrLf)
                                StrBuilder.Append("</tr>" & vbCrLf)
                            Else
                                ' NeedsRow is passed ByRef so the callee can clear it after
                                ' writing the column header row.
                                GetPagePlugin_NetDetails(StrBuilder, Net, NeedsRow)
                            End If

                        End If

                    Next
                End If
                ' Closes the node table and the div opened with pageName.
                StrBuilder.Append("</table>" & vbCrLf & vbCrLf)
                StrBuilder.Append(clsPageBuilder.DivEnd)
                StrBuilder.Append(vbCrLf & "<br>" & vbCrLf & "<br>" & vbCrLf & vbCrLf)
            End If

            'Body windows content in 'html
            Me.AddBody(StrBuilder.ToString)


            'Footer in 'html
            Me.AddFooter(hs.GetPageFooter(False))

            ' The default footer is turned off because hs.GetPageFooter was already added as the
            ' footer.
            Me.suppressDefaultFooter = True
            'Construct the page form info and the body and footer
            'and return back the complete 'html
            Return Me.BuildPage
        Catch ex As Exception
            ' Any exception while building the page is returned as a one-line text message in
            ' place of the page.
            Return "Error building Z-Wave Who Am I Page() :=" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Writes the rows of the summary table. A network that is not started, or has no interfaces,
    ''' gets one status row; otherwise each fully initialised interface gets a row of 1+4+1+4+4+2 =
    ''' 16 columns.
    ''' </summary>
    Private Sub GetPagePlugin_Networks(ByRef stb As StringBuilder)
        Dim Net As clsZWNetwork_V3dot0 = Nothing
        Dim Home_ID As String = ""
        Dim thisZW As ZWaveAPI = Nothing
        Dim NeedsRoot As Boolean = False
        Dim FriendlyName As String = ""
        Try
            ' With no networks, a single 16-column message row is written and nothing else.
            If DM.Network_Count < 1 Then
                stb.Append(HTML_StartRow & vbCrLf)
                stb.Append(HTML_StartCell("", 16, HTML_Align.LEFT) & vbCrLf)
                stb.Append("There are no networks operational at this time.")
                stb.Append("</td>" & vbCrLf)
                stb.Append("</tr>" & vbCrLf)
                Exit Sub
            End If
        Catch ex As Exception
            ' If the count check itself throws, nothing is written for this section; the caller
            ' still closes the table.
            Exit Sub
        End Try
        Net = Nothing
        Home_ID = ""
        thisZW = Nothing
        NeedsRoot = False
        FriendlyName = ""

        Try

            If DM.Network_Get_All IsNot Nothing Then
                For Each Net In DM.Network_Get_All
                    If Net Is Nothing Then
                        Continue For
                    End If

                    NeedsRoot = False

                    ' The status rows span 1+4+1+10 = 16 columns, the same width as the interface
                    ' rows.
                    If Net.gZWave Is Nothing Then
                        stb.Append(HTML_StartRow & vbCrLf)
                        stb.Append(HTML_StartCell("", 1, HTML_Align.LEFT) & vbCrLf)
                        FriendlyName = DM.GetFriendly(Net.HomeID)
                        If FriendlyName Is Nothing Then FriendlyName = ""
                        If String.IsNullOrEmpty(FriendlyName.Trim) Then
                            stb.Append(Web_UI_Util.AddNBSP(1))
                        Else
                            stb.Append(FriendlyName)
                        End If
                        stb.Append("</td>" & vbCrLf)
                        stb.Append(HTML_StartCell("", 4, HTML_Align.LEFT) & vbCrLf)
                        stb.Append(Net.HomeID)
                        stb.Append("</td>" & vbCrLf)
                        stb.Append(HTML_StartCell("", 1, HTML_Align.LEFT) & vbCrLf)
                        ' These status rows use the network's NodeCount, while the interface rows
                        ' below use each controller's CTRL_NodeCountLocal.
                        stb.Append(Net.NodeCount.ToString)
                        stb.Append("</td>" & vbCrLf)
                        stb.Append(HTML_StartCell("", 10, HTML_Align.LEFT) & vbCrLf)
                        stb.Append("The Z-Wave Control Class has not been started for this network.")
                        stb.Append("</td>" & vbCrLf)
                        stb.Append("</tr>" & vbCrLf)
                    Else

                        If Net.gZWave.IFace_Count < 1 Then
                            stb.Append(HTML_StartRow & vbCrLf)
                            stb.Append(HTML_StartCell("", 1, HTML_Align.LEFT) & vbCrLf)

                            FriendlyName = DM.GetFriendly(Net.HomeID)
                            If FriendlyName Is Nothing Then FriendlyName = ""
                            If String.IsNullOrEmpty(FriendlyName.Trim) Then
                                stb.Append(Web_UI_Util.AddNBSP(1))
                            Else
                                stb.Append(FriendlyName)
                            End If

                            stb.Append("</td>" & vbCrLf)
                            stb.Append(HTML_StartCell("", 4, HTML_Align.LEFT) & vbCrLf)
                            stb.Append(Net.HomeID)
                            stb.Append("</td>" & vbCrLf)
                            stb.Append(HTML_StartCell("", 1, HTML_Align.LEFT) & vbCrLf)
                            stb.Append(Net.NodeCount.ToString)
                            stb.Append("</td>" & vbCrLf)
                            stb.Append(HTML_StartCell("", 10, HTML_Align.LEFT) & vbCrLf)
                            stb.Append("There are no interfaces initialized for this network.")
                            stb.Append("</td>" & vbCrLf)
                            stb.Append("</tr>" & vbCrLf)
                        Else
                            ' IFace_Count_MinusOne is the last valid index, so every interface
                            ' slot from 0 is visited.
                            For ii = 0 To Net.gZWave.IFace_Count_MinusOne
                                thisZW = Net.gZWave.IFace_Get_ByIndex(ii)


                                If thisZW Is Nothing Then
                                    Continue For
                                End If

                                ' Interfaces that are not fully initialised are skipped without a
                                ' row. If all of a network's interfaces are skipped, that network
                                ' has no row in this table.
                                If thisZW.InitFull = False Then
                                    Continue For
                                End If

                                stb.Append(HTML_StartRow & vbCrLf)
                                stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.LEFT) & vbCrLf)

                                ' Home_ID holds the home ID of the last row written and carries
                                ' over from one network to the next. A row whose controller has
                                ' the same home ID as the row before it shows blank name and
                                ' HomeID cells. For example, two interfaces on one network give
                                ' the name and ID once, then two non-breaking spaces.
                                If Home_ID = thisZW.CTRL_HomeID Then
                                    stb.Append(Web_UI_Util.AddNBSP(1))
                                Else
                                    FriendlyName = DM.GetFriendly(thisZW.CTRL_HomeID)
                                    If FriendlyName Is Nothing Then FriendlyName = ""
                                    If String.IsNullOrEmpty(FriendlyName.Trim) Then FriendlyName = Web_UI_Util.AddNBSP(1)
                                    stb.Append(FriendlyName)
                                End If

                                stb.Append("</td>" & vbCrLf)
                                stb.Append(HTML_StartCell("tablecell", 4, HTML_Align.LEFT) & vbCrLf)

                                ' This test must run before Home_ID is updated below. Updating it
                                ' first would make the first row of each network blank its own
                                ' HomeID cell.
                                If Home_ID = thisZW.CTRL_HomeID Then
                                    stb.Append(Web_UI_Util.AddNBSP(1))
                                Else
                                    stb.Append(thisZW.CTRL_HomeID)
                                    Home_ID = thisZW.CTRL_HomeID
                                End If

                                stb.Append("</td>" & vbCrLf)
                                stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.LEFT) & vbCrLf)
                                ' The node count shown is the one this controller holds locally.
                                stb.Append(thisZW.CTRL_NodeCountLocal.ToString)
                                stb.Append("</td>" & vbCrLf)
                                stb.Append(HTML_StartCell("tablecell", 4) & vbCrLf)
                                stb.Append(thisZW.gFriendlyName)
                                stb.Append("</td>" & vbCrLf)
                                stb.Append(HTML_StartCell("tablecell", 4) & vbCrLf)
                                stb.Append(thisZW.InterfaceModelName)
                                stb.Append("</td>" & vbCrLf)
                                stb.Append(HTML_StartCell("tablecell", 2, HTML_Align.LEFT) & vbCrLf)
                                stb.Append(thisZW.CTRL_Node.ToString)
                                stb.Append("</td>" & vbCrLf)


                                stb.Append("</tr>" & vbCrLf)
                            Next
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            ' An exception part way through leaves the rows written so far in place and logs the
            ' error.
            Util.LogError("Error building Z-Wave Who Am I Network(s) Details Page:=" & ex.Message, Nothing, "")
        End Try
    End Sub

    ''' <summary>
    ''' One NodeDetails per parent device of the network, in node order. The last working route
    ''' is asked of the controller.
    ''' </summary>
    Private Function GetNodeDetails(ByRef zd As clsZWaveDevice) As NodeDetails
        Dim nd As New NodeDetails
        ' Most fields come from the root record R. If ZWRoot is Nothing, the first use of R
        ' throws: GetPagePlugin_NetDetails_Raw then logs and skips that node, while
        ' GetPagePlugin_NetDetails stops writing rows.
        Dim R As clsZWaveRoot_3dot0 = zd.ZWRoot
        nd.NodeID = zd.Node_ID
        nd.Name = DeviceName(zd)
        ' The long manufacturer name is looked up from the manufacturer ID together with the
        ' product type and product ID.
        nd.Manufacturer = ZWave_Company.ZW_Company.NameLong(CType(R.Manufacturer_ID, ZWave_Company.ZW_Company.MFG), R.Manufacturer_Prod_Type, R.Manufacturer_Prod_ID)
        ' Hex gives no padding, so a product type of 3 shows as "0x3" and 26 shows as "0x1A".
        nd.ProductType = "0x" & Hex(R.Manufacturer_Prod_Type)
        nd.ProductID = "0x" & Hex(R.Manufacturer_Prod_ID)
        nd.Listener = ZWave_Utils.IsListener(zd)
        nd.Library = ZWave_Utils.LibraryFriendly(R.Node_Version_Info._LibType)
        nd.Firmware = R.Node_Version_Info._AppString
        nd.Hardware = R.Node_Version_Info._Hardware.ToString
        ' NeighborCount gets its value only through this call, since nothing else in this method
        ' assigns it.
        Neighbor_Count_Rating(zd, nd.NeighborCount)
        ' The speed enum name has its "Speed_" prefix removed for display.
        nd.Speed = clsZwave.NodeSpeed(R.Capability, R.Reserved).ToString.Replace("Speed_", "")
        Dim nbrs As New List(Of String)
        If R.Neighbor_Info IsNot Nothing Then
            ' Neighbor_Info is a bitmap of at most 29 bytes (232 bits), where bit i of byte i\8
            ' stands for node i+1. For example, a first byte of &H05 sets bits 0 and 2, which mean
            ' nodes 1 and 3.
            For i As Integer = 0 To Math.Min(R.Neighbor_Info.Length, 29) * 8 - 1
                ' The node's own bit is left out, so it never appears as its own neighbor.
                If (R.Neighbor_Info(i \ 8) And (1 << (i Mod 8))) <> 0 AndAlso i + 1 <> zd.Node_ID Then nbrs.Add((i + 1).ToString)
            Next
        End If
        nd.Neighbors = String.Join(", ", nbrs)
        Dim LWR As clsLast_Working_Route = Nothing
        Try
            ' Any failure in the controller query is ignored, and LastWorkingRoute then stays "".
            LWR = zd.API(Nothing).Friend_FUNC_ID_ZW_GetLastWorkingRoute(zd.Node_ID)
        Catch ex As Exception
        End Try
        ' The text is either "Direct" or the repeaters joined by " > ", followed by the speed with
        ' "LWR_SPEED_" removed. For example, repeaters 4 and 7 at automatic speed give "4 > 7
        ' (AUTO)".
        If LWR IsNot Nothing Then nd.LastWorkingRoute = If(LWR.Direct, "Direct", String.Join(" > ", LWR.RouteList)) & " (" & LWR.RouteSpeed.ToString.Replace("LWR_SPEED_", "") & ")"
        nd.BasicType = ZWave_Utils.BasicTypeName(R.BasicType)
        nd.GenericType = ZWave_Utils.GenericTypeName(R.GenericType)
        nd.SpecificType = ZWave_Utils.SpecificTypeName(R.GenericType, R.SpecificType)
        ' WhoCC returns four strings in a fixed order: supported, controlled, secure supported,
        ' secure controlled. A literal is passed for NoData, so that output is discarded.
        Dim CCs() As String = WhoCC(R, False)
        nd.CCSupported = CCs(0)
        nd.CCControlled = CCs(1)
        nd.CCSupportedSecure = CCs(2)
        nd.CCControlledSecure = CCs(3)
        Return nd
    End Function

    ''' <summary>
    ''' The details of every node of a network as data (the JSON form of the page's node rows).
    ''' </summary>
    Friend Function GetPagePlugin_NetDetails_Raw(ByRef Net As clsZWNetwork_V3dot0) As NetworkDetails
        Dim Details As New NetworkDetails
        ' A Nothing network gives an empty result with a blank HomeID and no nodes.
        If Net Is Nothing Then Return Details
        Details.HomeID = Net.HomeID
        ' The friendly name is stored as returned, without the blank-to-space handling the HTML
        ' rows use.
        Details.NetworkFriendlyName = DM.GetFriendly(Net.HomeID)
        For Each zd As clsZWaveDevice In Net.MyDevicesSortedNode(True)
            ' Devices without ZWData are skipped, the same filter GetPagePlugin_NetDetails uses,
            ' so both forms list the same nodes.
            If zd Is Nothing OrElse zd.ZWData Is Nothing Then Continue For
            Try
                ' Each node has its own Try, so one failing node is logged and left out while the
                ' rest are still added.
                Details.Nodes.Add(GetNodeDetails(zd))
            Catch ex As Exception
                Util.LogError("Error getting Z-Wave Who Am I details for node " & zd.Node_ID.ToString & ":=" & ex.Message, Nothing, "")
            End Try
        Next
        Return Details
    End Function

    ''' <summary>
    ''' One table row per node of the network over the page's 15 columns; a column header row is
    ''' written first when NeedsRow is set.
    ''' </summary>
    Private Sub GetPagePlugin_NetDetails(ByRef stb As StringBuilder, ByRef Net As clsZWNetwork_V3dot0, ByRef NeedsRow As Boolean)
        Try
            If NeedsRow Then
                stb.Append(HTML_StartRow & vbCrLf)
                For Each h As String In {"Node", "Name / Manufacturer", "Device Type", "Version", "Neighbors / Route", "Polling / Command Classes"}
                    ' Column spans: "Node" gets 1 and "Neighbors / Route" gets 2, and every other
                    ' heading gets 3, for 1+3+3+3+2+3 = 15 columns.
                    stb.Append(HTML_StartCell("tablecolumn", If(h = "Node", 1, If(h.StartsWith("Neighbors"), 2, 3))) & h & "</td>" & vbCrLf)
                Next
                stb.Append("</tr>" & vbCrLf)
                NeedsRow = False
            End If
            ' The Try wraps the whole loop, so an exception on one node ends the rows for the
            ' remaining nodes of this network.
            For Each zd As clsZWaveDevice In Net.MyDevicesSortedNode(True)
                If zd Is Nothing OrElse zd.ZWData Is Nothing Then Continue For
                Dim nd As NodeDetails = GetNodeDetails(zd)
                ' The text box name "set_route_<NodeID>_<HomeID>" is exactly the key that
                ' postBackProc splits on "_" to find the node and the network.
                Dim route As New clsJQuery.jqTextBox("set_route_" & nd.NodeID & "_" & Net.HomeID, "text", "", Me.PageName, 12, True)
                route.toolTip = "Set the last working route: repeaters r1,r2,r3,r4 (0 for none)"
                stb.Append(HTML_StartRow & vbCrLf)
                stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.LEFT) & nd.NodeID.ToString & "</td>" & vbCrLf)
                stb.Append(HTML_StartCell("tablecell", 3, HTML_Align.LEFT) & NavyWrap("Name: ") & nd.Name & "<br>" & NavyWrap("Manufacturer: ") & nd.Manufacturer & "<br>" &
                           NavyWrap("Type/ID: ") & nd.ProductType & "/" & nd.ProductID & "</td>" & vbCrLf)
                stb.Append(HTML_StartCell("tablecell", 3, HTML_Align.LEFT) & NavyWrap("Basic: ") & nd.BasicType & "<br>" & NavyWrap("Generic: ") & nd.GenericType & "<br>" &
                           NavyWrap("Specific: ") & nd.SpecificType & "<br>" & NavyWrap("Listener: ") & If(nd.Listener, "Yes", "No") & "</td>" & vbCrLf)
                stb.Append(HTML_StartCell("tablecell", 3, HTML_Align.LEFT) & NavyWrap("Library: ") & nd.Library & "<br>" & NavyWrap("Firmware: ") & nd.Firmware & "<br>" &
                           NavyWrap("Hardware: ") & nd.Hardware & "<br>" & NavyWrap("Speed: ") & nd.Speed & "</td>" & vbCrLf)
                ' Neighbors here is the comma-separated list built from the bitmap in
                ' GetNodeDetails, and the route box sits under the current last route.
                stb.Append(HTML_StartCell("tablecell", 2, HTML_Align.LEFT) & NavyWrap("Count: ") & nd.NeighborCount.ToString & "<br>" & nd.Neighbors & "<br>" &
                           NavyWrap("Last Route: ") & nd.LastWorkingRoute & "<br>" & route.Build & "</td>" & vbCrLf)
                ' The polling text is the only part of the row not taken from NodeDetails; it is
                ' worked out directly from the device.
                stb.Append(HTML_StartCell("tablecell", 3, HTML_Align.LEFT) & GetPagePlugin_NetDetails_Polling(zd) & "<br>" & NavyWrap("Supported: ") & nd.CCSupported & "<br>" &
                           NavyWrap("Controlled: ") & nd.CCControlled & "<br>" & NavyWrap("Secure: ") & nd.CCSupportedSecure & "<br>" &
                           NavyWrap("Secure Controlled: ") & nd.CCControlledSecure & "</td>" & vbCrLf)
                stb.Append("</tr>" & vbCrLf)
            Next
        Catch ex As Exception
            Util.LogError("Error building Z-Wave Who Am I Node Details Page:=" & ex.Message, Nothing, "")
        End Try
    End Sub

    ''' <summary>
    ''' Describes the device's polling as HTML: either a single interval or "Polling Disabled", or
    ''' the current interval followed by one line for each scheduled change. Any interval under 30
    ''' seconds is shown in red.
    ''' </summary>
    Private Function GetPagePlugin_NetDetails_Polling(ByRef zd As clsZWaveDevice) As String
        Dim result As String = ""

        ' A missing device or missing ZWData gives a fixed text instead of an exception.
        If zd Is Nothing OrElse zd.ZWData Is Nothing Then
            Return "Could Not Determine"
        End If

        Dim stb As StringBuilder = New StringBuilder

        Try

            ' With no scheduled poll changes, only the steady interval is reported. A PollRate of
            ' 0 or below means polling is off.
            If zd.ZWData.PollChanges Is Nothing OrElse zd.ZWData.PollChanges.Count < 1 Then
                If zd.ZWData.PollRate > 0 Then
                    stb.Append("Polling Interval: ")
                    ' PollRate is taken as a number of seconds. For example, 20 is under 30 and
                    ' shows in red, while 300 shows as plain text.
                    Dim t1 As New TimeSpan(0, 0, zd.ZWData.PollRate)
                    If t1.TotalSeconds < 30 Then
                        stb.Append(HTML_StartFont("#FF0000") & vbCrLf)
                        stb.Append(FormatTimeSpan(t1, True, True, False))
                        stb.Append("</font>" & vbCrLf)
                    Else
                        stb.Append(FormatTimeSpan(t1, True, True, False))
                    End If
                Else
                    stb.Append("Polling Disabled")
                End If

                result = stb.ToString

            ElseIf zd.ZWData.PollChanges.Count > 0 Then
                ' If PollRate is 0 or below, the "Current Interval" part is left out and the text
                ' starts directly with the first change line's break.
                If zd.ZWData.PollRate > 0 Then
                    stb.Append("Current Interval: ")
                    Dim t1 As New TimeSpan(0, 0, zd.ZWData.PollRate)
                    If t1.TotalSeconds < 30 Then
                        stb.Append(HTML_StartFont("#FF0000") & vbCrLf)
                        stb.Append(FormatTimeSpan(t1, True, True, False))
                        stb.Append("</font>" & vbCrLf)
                    Else
                        stb.Append(FormatTimeSpan(t1, True, True, False))
                    End If

                End If

                Dim _Sorted As SortedList = Nothing
                Dim _Change As PollChange
                ' The changes are read by index in the order the sorted list gives them.
                _Sorted = PollChanges_GetListSorted(zd.ZWData.PollChanges)
                If _Sorted IsNot Nothing AndAlso _Sorted.Count > 0 Then
                    For i = 0 To _Sorted.Count - 1
                        _Change = _Sorted.GetByIndex(i)

                        ' Changes whose time is DateTime.MinValue or DateTime.MaxValue get no
                        ' line.
                        If _Change.ChangeAt = DateTime.MinValue OrElse _Change.ChangeAt = DateTime.MaxValue Then
                            Continue For
                        End If

                        stb.Append("<br>" & vbCrLf & vbCrLf)
                        ' ChangeTo is also in seconds, and the same 30-second threshold for red
                        ' applies.
                        Dim t1 As New TimeSpan(0, 0, _Change.ChangeTo)
                        If t1.TotalSeconds < 30 Then
                            ' Each change line is indented by four non-breaking spaces, and its
                            ' time is shown in the short time format of the current culture.
                            stb.Append(AddNBSP(4) & "At " & _Change.ChangeAt.ToShortTimeString & ", Change to ")
                            stb.Append(HTML_StartFont("#FF0000") & vbCrLf)
                            stb.Append(FormatTimeSpan(t1, True, True, False))
                            stb.Append("</font>" & vbCrLf)
                        Else
                            stb.Append(AddNBSP(4) & "At " & _Change.ChangeAt.ToShortTimeString & ", Change to " & FormatTimeSpan(t1, True, True, False))
                        End If
                    Next
                End If
                result = stb.ToString

            End If

        Catch ex As Exception
            ' An exception returns its message as the cell text, replacing whatever had been built
            ' so far.
            Return "Exception displaying Polling Information: " & ex.Message
        End Try

        Return result
    End Function

    Private Function NavyWrap(ByVal Input As String) As String
        If Input Is Nothing Then Input = ""
        ' Wraps a label in bold navy (#000080). A Nothing label gives an empty bold span.
        Return HTML_StartFont("#000080") & "<b>" & Input & "</b></font>"
    End Function

    Private Sub GetPagePlugin_NetHeader(ByRef stb As StringBuilder)
        ' Because stb is ByRef, a new builder created here replaces the caller's Nothing
        ' reference.
        If stb Is Nothing Then stb = New StringBuilder

        Try
            stb.Append(HTML_StartRow & vbCrLf)
            stb.Append(HTML_StartCell("tableheader", 16) & vbCrLf)
            stb.Append("Current Z-Wave Networks")
            stb.Append("</td>" & vbCrLf)
            stb.Append("</tr>" & vbCrLf)

            stb.Append(HTML_StartRow & vbCrLf)
            ' Header cell spans are default, 4, default, 4, 4 and 2, in the same order as the
            ' cells of each interface row.
            stb.Append(HTML_StartCell("tablecolumn") & vbCrLf)
            stb.Append("Network Friendly Name")
            stb.Append("</td>" & vbCrLf)
            stb.Append(HTML_StartCell("tablecolumn", 4) & vbCrLf)
            stb.Append("HomeID")
            stb.Append("</td>" & vbCrLf)
            stb.Append(HTML_StartCell("tablecolumn") & vbCrLf)
            stb.Append("Number of Nodes")
            stb.Append("</td>" & vbCrLf)
            stb.Append(HTML_StartCell("tablecolumn", 4) & vbCrLf)
            stb.Append("Interface Name")
            stb.Append("</td>" & vbCrLf)
            stb.Append(HTML_StartCell("tablecolumn", 4) & vbCrLf)
            stb.Append("Interface Model")
            stb.Append("</td>" & vbCrLf)
            stb.Append(HTML_StartCell("tablecolumn", 2) & vbCrLf)
            stb.Append("Node ID")
            stb.Append("</td>" & vbCrLf)
            stb.Append("</tr>" & vbCrLf)
        Catch ex As Exception
            Util.LogError("Error building Z-Wave Who Am I Network Header Page:=" & ex.Message, Nothing, "")
        End Try
    End Sub

    ''' <summary>
    ''' Builds four text lists of command classes for one node, in this order: supported,
    ''' controlled, secure supported, secure controlled. Where a matching associated device is
    ''' found, each entry gets a version suffix. NoData is True whenever the lists come back empty.
    ''' </summary>
    Private Function WhoCC(ByRef Root As clsZWaveRoot_3dot0, ByRef NoData As Boolean) As String()
        Dim stb As New StringBuilder
        ' The array has four elements, all Nothing until filled.
        Dim strings(3) As String
        NoData = True

        If Root Is Nothing Then
            Return strings
        End If

        Dim Found As Boolean = False
        Dim x As Integer = 0
        Dim xMax As Integer = 0

        Dim Net As clsZWNetwork_V3dot0 = Nothing
        Dim Results() As clsZWaveDevice = Nothing

        Try
            ' The network is found by the root's raw home ID. A failed lookup is treated the same
            ' as no network.
            Net = DM.Network_Get(Root.HomeIDRaw)
        Catch ex As Exception
            Net = Nothing
        End Try

        If Net IsNot Nothing Then

            ' Found becomes True if any of the four lists for this node exists and is not empty.
            If Net.Classes_Supported(Root.NodeID) Is Nothing Then
            ElseIf Net.Classes_Supported(Root.NodeID).Count > 0 Then
                Found = True
            End If

            If Net.Classes_Supported_Secure(Root.NodeID) Is Nothing Then
            ElseIf Net.Classes_Supported_Secure(Root.NodeID).Count > 0 Then
                Found = True
            End If

            If Net.Classes_Controlled(Root.NodeID) Is Nothing Then
            ElseIf Net.Classes_Controlled(Root.NodeID).Count > 0 Then
                Found = True
            End If

            If Net.Classes_Controlled_Secure(Root.NodeID) Is Nothing Then
            ElseIf Net.Classes_Controlled_Secure(Root.NodeID).Count > 0 Then
                Found = True
            End If

        End If

        ' If there is no network or all four lists are empty, the result is returned with its
        ' elements still Nothing, which VB's & operator treats as empty text when it is used on
        ' the page.
        If Found = False Then
            Return strings

        End If


        If Net IsNot Nothing Then
            ' Results holds the devices associated with this node. The version lookups below take
            ' the first of them whose CommandClass equals the entry.
            Results = ZWave_Utils.Find_Associated_Devices_Net(Root.NodeID, Net)

        End If

        'get Supported CC
        x = 0
        If Net.Classes_Supported(Root.NodeID) IsNot Nothing AndAlso Net.Classes_Supported(Root.NodeID).Count > 0 Then

            For Each cc As Zensys.ZWave.CommandClasses.Types In Net.Classes_Supported(Root.NodeID)
                If x > 0 Then stb.Append(", ")
                stb.Append(Util.CleanZWCommandClass(cc))
                x = x + 1
                xMax = xMax + 1
                'Lookup Version
                If Results IsNot Nothing AndAlso Results.Count > 0 Then
                    For Each thisZD As clsZWaveDevice In Results
                        If thisZD Is Nothing Then
                        ElseIf thisZD.ZWData.CommandClass = cc Then
                            ' In the supported list, a version of 255 is not shown and other
                            ' versions are written as "(V n)", for example "<name>(V 2)".
                            If thisZD.ZWData.CommandClass_Version = 255 Then
                            Else
                                stb.Append("(V " & thisZD.ZWData.CommandClass_Version.ToString & ")")
                            End If
                            Exit For
                        End If
                    Next
                End If
            Next
        End If

        strings(0) = stb.ToString

        ' Each list gets a new builder and starts its counter x at 0, so every list begins without
        ' a leading ", ".
        stb = New StringBuilder

        'get Controlled CC
        If Net.Classes_Controlled(Root.NodeID) IsNot Nothing AndAlso Net.Classes_Controlled(Root.NodeID).Count > 0 Then

            x = 0
            For Each cc As Zensys.ZWave.CommandClasses.Types In Net.Classes_Controlled(Root.NodeID)
                If x > 0 Then stb.Append(", ")
                stb.Append(Util.CleanZWCommandClass(cc))
                x = x + 1
                xMax = xMax + 1
                'Lookup Version
                If Results IsNot Nothing AndAlso Results.Count > 0 Then
                    For Each thisZD As clsZWaveDevice In Results
                        If thisZD Is Nothing Then
                        ElseIf thisZD.ZWData.CommandClass = cc Then
                            ' In the controlled lists the suffix is "(Ver n)" and is written for
                            ' every version value, including 255.
                            stb.Append("(Ver " & thisZD.ZWData.CommandClass_Version.ToString & ")")
                            Exit For
                        End If
                    Next
                End If
            Next
        End If

        strings(1) = stb.ToString

        stb = New StringBuilder


        'get Supported Secure CC
        If Net.Classes_Supported_Secure(Root.NodeID) IsNot Nothing AndAlso Net.Classes_Supported_Secure(Root.NodeID).Count > 0 Then
            x = 0
            For Each cc As Zensys.ZWave.CommandClasses.Types In Net.Classes_Supported_Secure(Root.NodeID)
                If x > 0 Then stb.Append(", ")
                stb.Append(Util.CleanZWCommandClass(cc))
                x = x + 1
                xMax = xMax + 1
                'Lookup Version
                If Results IsNot Nothing AndAlso Results.Count > 0 Then
                    For Each thisZD As clsZWaveDevice In Results
                        If thisZD Is Nothing Then
                        ElseIf thisZD.ZWData.CommandClass = cc Then
                            stb.Append("(Ver " & thisZD.ZWData.CommandClass_Version.ToString & ")")
                            Exit For
                        End If
                    Next
                End If
            Next
        End If

        strings(2) = stb.ToString

        stb = New StringBuilder

        'get Controlled Secure CC
        If Net.Classes_Controlled_Secure(Root.NodeID) IsNot Nothing AndAlso Net.Classes_Controlled_Secure(Root.NodeID).Count > 0 Then
            x = 0
            For Each cc As Zensys.ZWave.CommandClasses.Types In Net.Classes_Controlled_Secure(Root.NodeID)
                If x > 0 Then stb.Append(", ")
                stb.Append(Util.CleanZWCommandClass(cc))
                x = x + 1
                xMax = xMax + 1
                'Lookup Version
                If Results IsNot Nothing AndAlso Results.Count > 0 Then
                    For Each thisZD As clsZWaveDevice In Results
                        If thisZD Is Nothing Then
                        ElseIf thisZD.ZWData.CommandClass = cc Then
                            stb.Append("(Ver " & thisZD.ZWData.CommandClass_Version.ToString & ")")
                            Exit For
                        End If
                    Next
                End If

            Next
        End If

        strings(3) = stb.ToString

        stb = New StringBuilder
        ' xMax counts the entries across all four lists. With none, all four strings are set to ""
        ' and NoData stays True.
        If xMax > 0 Then
            NoData = False
            Return strings
        Else
            NoData = True
            For ii = 0 To 3
                strings(ii) = ""
            Next
            Return strings
        End If

    End Function

    ''' <summary>
    ''' The result of GetPagePlugin_NetDetails_Raw: the network's home ID, its friendly name as
    ''' stored, and its nodes.
    ''' </summary>
    Public Class NetworkDetails
        Public HomeID As String = ""
        Public NetworkFriendlyName As String = ""
        ''' <summary>
        ''' Holds one NodeDetails for each node with ZWData, in the order MyDevicesSortedNode
        ''' returns the devices.
        ''' </summary>
        Public Nodes As New ArrayList

        Public Sub New()

        End Sub
    End Class
    ''' <summary>
    ''' One node's details as text and numbers, filled by GetNodeDetails and used both for the HTML
    ''' row and in the raw network details.
    ''' </summary>
    Public Class NodeDetails
        Public NodeID As Integer
        Public Name As String = ""
        Public Manufacturer As String = ""
        Public ProductType As String = ""
        Public ProductID As String = ""
        Public Listener As Boolean
        Public Library As String = ""
        Public Firmware As String = ""
        Public Hardware As String = ""
        ''' <summary>
        ''' Set only through Neighbor_Count_Rating, not from the number of entries in Neighbors.
        ''' </summary>
        Public NeighborCount As Integer
        Public Speed As String = ""
        ''' <summary>
        ''' The neighbor node IDs joined by ", ", without the node's own ID, and "" when there is no
        ''' neighbor bitmap.
        ''' </summary>
        Public Neighbors As String = ""
        ''' <summary>
        ''' Stays "" when the controller query for the last working route fails or returns Nothing.
        ''' </summary>
        Public LastWorkingRoute As String = ""
        Public BasicType As String = ""
        Public GenericType As String = ""
        Public SpecificType As String = ""
        ''' <summary>
        ''' The four command class fields are "" or Nothing when the node has no command class
        ''' lists.
        ''' </summary>
        Public CCSupported As String = ""
        Public CCControlled As String = ""
        Public CCSupportedSecure As String = ""
        Public CCControlledSecure As String = ""

        Public Sub New()

        End Sub
    End Class
End Class

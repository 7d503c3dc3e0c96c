' Builds the Z-Wave controller configuration page and answers the page's AJAX tab requests.
' GetPagePlugin first makes sure the shared interface settings exist. If there is a query string,
' it looks for keys that start with IF_ or IFINFO_ and name an interface, and returns either that
' interface's slider HTML, its node-info HTML or an empty string. An empty string leaves the
' request to the base page class. With no query string it builds the whole page: empty message and
' form areas, one row for each entry in HSPI.gInterfaceSettings, and a hidden block for adding an
' interface, then registers a 2-second refresh post. The "NEWINTERFACE" placeholder is never
' stored in the settings; it is rebuilt from gTempIFace each time it is needed.
Imports System.Text
Imports System.Web
Imports System.Collections.Specialized
Imports Scheduler
Imports Scheduler.PageBuilderAndMenu
Imports HomeSeerAPI
Imports HSPI_ZWavePlus
Imports System.Web.UI.WebControls


Partial Public Class ControllersWebPage
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder

    ''' <summary>
    ''' Supplies the interface object for the "NEWINTERFACE" placeholder, both in tab requests and
    ''' in the Add Interface block. When it is Nothing, a new clsZW_IFace with model a_NONE is used
    ''' instead.
    ''' </summary>
    Friend gTempIFace As clsZW_IFace = Nothing

    ''' <summary>
    ''' Replaced on every full page build with a disabled placeholder whose Unique is
    ''' "NEWINTERFACE".
    ''' </summary>
    Private AddIFace As Interface_INI_Data
    Private NetRemoveConfirmed As String = ""
    Private NetRemoveMessage As String = ""

    Private NetworkSlider As SliderState = SliderState.Whatever

    Public MyManageMode As ZW_ControllerConst.enumMM = ZW_ControllerConst.enumMM.aa_No_Action
    Public MyManageModeInProgress As Boolean = False
    ''' <summary>
    ''' Shared, so one value holds across every instance of this page class, unlike the per-instance
    ''' MyManageMode above.
    ''' </summary>
    Friend Shared ManageMode As ZW_ControllerConst.enumMM = ZW_ControllerConst.enumMM.aa_No_Action

    Private mvarMyManageModeGO As Boolean = False
    ''' <summary>
    ''' Setting this to False also clears MyManageModeConfirm, so a cleared go flag never leaves a
    ''' confirmation still set.
    ''' </summary>
    Private Property MyManageModeGo As Boolean
        Get
            Return mvarMyManageModeGO
        End Get
        Set(value As Boolean)
            mvarMyManageModeGO = value
            If value = False Then MyManageModeConfirm = False
        End Set
    End Property

    Private MyManageModeFile As String = ""
    Private MyManageModeConfirm As Boolean = False
    Private MyManageModeAbort As Boolean = False
    ''' <summary>
    ''' VB array bounds are inclusive, so this and the next array each hold four bytes, at indexes 0
    ''' to 3.
    ''' </summary>
    Private MyManageModeMoveTo(3) As Byte
    Private MyManageInclusionTo(3) As Byte

    Friend MyControllerFunc As ControllerFunction

    Private MyManageModeCooper As Boolean = False

    Private LastIF As String = ""
    Friend Shared gUsersUnique As String = ""

    Public Sub New(ByVal pagename As String)
        MyBase.New(pagename)
    End Sub

    ''' <summary>
    ''' Returns an empty string when Globals.DM is missing or ControllerPageGo is False, and for
    ''' every query-string request that it does not answer itself. Otherwise it returns the full
    ''' page HTML. Any exception becomes the returned text, including the stack trace.
    ''' </summary>
    Public Function GetPagePlugin(ByVal pageName As String, ByVal user As String, ByVal userRights As Integer, ByVal queryString As String) As String

        Dim stb As New StringBuilder


        ' These flags are set on the base builder before BuildPage so the page pulls in the jQuery
        ' pieces used below: scrolling region, checkbox, time picker, tabs and the dynamic
        ' spinner.
        UsesJqAll = False
        UsesjqScrollingRegion = True
        UsesjqCheckBox = True
        UsesJqTimePicker = True
        UsesJqTabs = True
        UsesjqDynSpinner = True

        Try

            ' Guarantees the collection exists before the Count, Item and GetByIndex calls below.
            If HSPI.gInterfaceSettings Is Nothing Then HSPI.Reset_gInterfaceSettings()
            ' Set on every call, AJAX requests included, before any early return.
            HSPI.AbortInterfaceRetry = True

            Dim parts As NameValueCollection = Nothing
            Dim key_str As String = ""
            Dim value_Str As String = ""
            Dim IFName As String = ""

            If Globals.DM Is Nothing Then Return ""
            If Globals.DM.ControllerPageGo() = False Then Return ""


            ' first look for ajax that we handle here, otherwise return "" so other base
            ' classes can try.  But the base class wont do anything that has been shadowed here
            ' so the code to handle must exist only once to either decode or handle, but not both

            If Not (queryString = "") Then


                ' Rejects the request when bit 1 or bit 8 is set. The full page uses the same test
                ' to show its admin-only message. For example, userRights 9 gives 1 Or 8 = 9,
                ' which is refused; userRights 2 gives 0, which passes.
                If ((userRights And 1) Or (userRights And 8)) <> 0 Then Return ""

                parts = HttpUtility.ParseQueryString(queryString)

                If Not parts Is Nothing Then

                    key_str = ""
                    value_Str = ""


                    For i As Integer = 0 To parts.Count - 1
                        key_str = parts.GetKey(i)
                        ' A bare entry with no "=" gives a null key, so it is skipped.
                        If String.IsNullOrEmpty(key_str) Then Continue For
                        ' NameValueCollection joins repeated keys with commas. For example,
                        ' "IF_X=tab_open&IF_X=tab_close" yields "tab_open,tab_close", which
                        ' matches neither action.
                        value_Str = parts.Item(key_str)
                        If String.IsNullOrEmpty(value_Str) Then value_Str = ""

                        If Not Util.StringIsNullOrEmpty(key_str) Then
                            If key_str.StartsWith("IF_") Then


                                Try
                                    ' Start position 4 skips the three characters of "IF_", so
                                    ' "IF_ABC" names interface "ABC".
                                    IFName = vblib.Mid(key_str, 4).Trim
                                Catch ex As Exception
                                    IFName = ""
                                End Try

                                If Not String.IsNullOrEmpty(IFName) Then

                                    ' The placeholder has no stored settings, so a temporary
                                    ' disabled record is built just for this response.
                                    If IFName = "NEWINTERFACE" Then
                                        ' Closing the placeholder tab records nothing; there is no
                                        ' stored object to update.
                                        If value_Str.Trim.ToLower = "tab_close" Then
                                            Return ""

                                        ElseIf value_Str.Trim.ToLower = "tab_open" Then

                                            Dim bIFace As New Interface_INI_Data
                                            bIFace.Disabled = True
                                            If Not gTempIFace Is Nothing Then
                                                bIFace.IFace = gTempIFace
                                            Else
                                                bIFace.IFace = New clsZW_IFace(ZW_ConstantsEnums.ZwaveInterfaceModel.a_NONE)
                                            End If
                                            bIFace.Unique = "NEWINTERFACE"

                                            Return ZWAPIBox_Slider(bIFace)
                                        End If
                                    Else
                                        ' With no stored interfaces there is nothing to look up,
                                        ' so the request ends empty.
                                        If HSPI.gInterfaceSettings.Count < 1 Then Return ""

                                        Dim IFace_Set As Interface_INI_Data
                                        Try
                                            ' The name is uppercased because the stored keys are
                                            ' matched in upper case, as are the IFDIV_ ids built
                                            ' below. A lookup that throws counts as no match.
                                            IFace_Set = DirectCast(HSPI.gInterfaceSettings.Item(IFName.Trim.ToUpper), Interface_INI_Data)

                                        Catch ex As Exception
                                            IFace_Set = Nothing
                                        End Try

                                        If value_Str.Trim.ToLower = "tab_close" Then
                                            ' Records the closed state on the stored settings
                                            ' object itself, so it outlives this request.
                                            If Not IFace_Set Is Nothing Then IFace_Set.LastSliderState = SliderState.Closed
                                            Return ""
                                        ElseIf value_Str.Trim.ToLower = "tab_open" Then
                                            ' An unknown interface with tab_open falls through;
                                            ' the loop goes on and finally returns an empty
                                            ' string.
                                            If Not IFace_Set Is Nothing Then
                                                IFace_Set.LastSliderState = SliderState.Open
                                                Return ZWAPIBox_Slider(IFace_Set)
                                            End If
                                        End If
                                    End If
                                End If

                            ElseIf key_str.StartsWith("IFINFO_") Then


                                Try
                                    ' Start position 8 skips the seven characters of "IFINFO_".
                                    IFName = vblib.Mid(key_str, 8).Trim
                                Catch ex As Exception
                                    IFName = ""
                                End Try

                                If Not String.IsNullOrEmpty(IFName) Then

                                    ' Mirrors the IF_ branch but renders node information instead
                                    ' of the slider.
                                    If IFName = "NEWINTERFACE" Then
                                        If value_Str.Trim.ToLower = "tab_close" Then
                                            Return ""

                                        ElseIf value_Str.Trim.ToLower = "tab_open" Then

                                            Dim bIFace As New Interface_INI_Data
                                            bIFace.Disabled = True
                                            If Not gTempIFace Is Nothing Then
                                                bIFace.IFace = gTempIFace
                                            Else
                                                bIFace.IFace = New clsZW_IFace(ZW_ConstantsEnums.ZwaveInterfaceModel.a_NONE)
                                            End If
                                            bIFace.Unique = "NEWINTERFACE"

                                            Return ZWAPIBox_Slider_NodeInfo(bIFace)
                                        End If
                                    Else
                                        If HSPI.gInterfaceSettings.Count < 1 Then Return ""

                                        Dim IFace_Set As Interface_INI_Data
                                        Try
                                            IFace_Set = DirectCast(HSPI.gInterfaceSettings.Item(IFName.Trim.ToUpper), Interface_INI_Data)

                                        Catch ex As Exception
                                            IFace_Set = Nothing
                                        End Try

                                        ' Unlike the IF_ branch, node-info tabs do not update
                                        ' LastSliderState.
                                        If value_Str.Trim.ToLower = "tab_close" Then
                                            Return ""
                                        ElseIf value_Str.Trim.ToLower = "tab_open" Then

                                            If Not IFace_Set Is Nothing Then
                                                Return ZWAPIBox_Slider_NodeInfo(IFace_Set)
                                            End If
                                        End If
                                    End If
                                End If

                            End If

                        End If
                    Next

                    ' Every query string ends here, whether or not any key matched.
                    Return "" ' there was a query string, doen't matter if we handled it our not, just go back to base class


                End If ' If Not parts Is Nothing Then
            End If ' If Not (queryString = "") Then


            ' Clears the builder before the full page is assembled.
            reset()

            AddHeader(Globals.hs.GetPageHeader(pageName, "Z-Wave Controller Configuration", "", "", False, False))

            ' Same rights test as the AJAX path. Restricted users still get the header and footer,
            ' with only a message between them.
            If ((userRights And 1) Or (userRights And 8)) <> 0 Then
                stb.Append("<b>Only Admin users have access to this page</b>")
            Else

                stb.Append(DivStart(pageName, ""))


                ' Empty containers that scripts or later responses can fill with error text.
                stb.Append(DivStart("errormessage", "class='errormessage'"))
                stb.Append(DivEnd)


                stb.Append(DivStart("zwave_errormessage", "class='errormessage'"))
                stb.Append(DivEnd)


                ' a message area for ajax function results
                stb.Append(DivStart("dyndialog", ""))
                stb.Append(DivEnd)

                ' this is a dummy form and dummy button used only to be the target of an jquery o$.post()
                ' this form and button are never used or intended to be displayed
                stb.Append(clsPageBuilder.FormStart("ZWIFaces_ID", "ZWIFaces_Name", "post", ""))

                ' The configured networks are rendered inside the dummy form.
                stb.Append(GetConfiguredNetworks())

                stb.Append(clsPageBuilder.FormEnd())


                ' Build  table to show
                stb.Append(Web_UI_Util.HTML_StartTable(1, , , "", "full_width_table") & vbCrLf)

                stb.Append(Web_UI_Util.HTML_StartRow & vbCrLf)
                '  columns

                stb.Append(Web_UI_Util.HTML_StartCell("tableheader", 20) & vbCrLf)
                stb.Append("Z-Wave Interfaces")
                stb.Append("</td>" & vbCrLf)
                stb.Append("</tr>" & vbCrLf)



                If HSPI.gInterfaceSettings.Count > 0 Then

                    ' Holds the collection's lock for the whole by-index walk, so the index range
                    ' stays valid against other code that takes the same lock.
                    SyncLock HSPI.gInterfaceSettings.SyncRoot
                        For index As Integer = 0 To HSPI.gInterfaceSettings.Count - 1
                            Dim IFace_setInfo As Interface_INI_Data

                            IFace_setInfo = DirectCast(HSPI.gInterfaceSettings.GetByIndex(index), Interface_INI_Data)


                            ' Null entries produce no row.
                            If IFace_setInfo Is Nothing Then Continue For


                            stb.Append(Web_UI_Util.HTML_StartRow & vbCrLf)  ' START row for IF group editing
                            stb.Append(Web_UI_Util.HTML_StartCell("GroupSelectCell", 20) & vbCrLf)

                            ' A missing or blank Unique gets a GUID written back into the stored
                            ' settings. This gives the div id and later IF_ requests a key to use.
                            If IFace_setInfo.Unique Is Nothing Then IFace_setInfo.Unique = ""

                            If String.IsNullOrEmpty(IFace_setInfo.Unique.Trim) Then
                                IFace_setInfo.Unique = Util.GenGUID()
                            End If

                            ' The div id is "IFDIV_" followed by the uppercased Unique. For
                            ' example, Unique "abc" gives "IFDIV_ABC".
                            stb.Append(DivStart(String.Concat("IFDIV_", IFace_setInfo.Unique.Trim.ToUpper()), ""))


                            ' An interface in START or EXECUTE shows as a disabled
                            ' "Initializing..." tab instead of its full box. START is rewritten to
                            ' EXECUTE on the stored settings, so later renders see EXECUTE.
                            If IFace_setInfo.InitAction = ZW_ConstantsEnums.InitActionMode.START Or IFace_setInfo.InitAction = ZW_ConstantsEnums.InitActionMode.EXECUTE Then
                                IFace_setInfo.InitAction = ZW_ConstantsEnums.InitActionMode.EXECUTE

                                stb.Append(New clsJQuery.jqDynSpinner("init_spinner").Build)

                                ' The tab is disabled, so it cannot be opened while initialization
                                ' runs; its label carries the friendly name plus a spinner.
                                Dim jQtab As clsJQuery.jqSlidingTab = New clsJQuery.jqSlidingTab("temp", pageName, False)

                                Dim jqspinner As New clsJQuery.jqDynSpinner("init_spinner")
                                jqspinner.top = 8

                                jQtab.tab.tabName.Unselected = "+ Name: " & IFace_setInfo.FriendlyName & " (Initializing...)" & jqspinner.Build

                                jQtab.enabled = False

                                stb.Append(Web_UI_Util.HTML_StartTable(1, , 100) & vbCrLf)
                                stb.Append(Web_UI_Util.HTML_StartRow)
                                stb.Append(Web_UI_Util.HTML_StartCell("", 1))

                                stb.Append(jQtab.Build)
                                stb.Append("</td>")
                                stb.Append("</tr>" & vbCrLf)
                                stb.Append("</table>" & vbCrLf)
                            Else

                                ' Interfaces that are not initializing get the full box, with both
                                ' slider states left as Whatever.
                                stb.Append(ZWAPIBox(IFace_setInfo, SliderState.Whatever, SliderState.Whatever) & vbCrLf)
                            End If

                            stb.Append(DivEnd)
                            stb.Append("</td>" & vbCrLf)
                            stb.Append("</tr>" & vbCrLf)

                        Next
                    End SyncLock

                End If

                stb.Append("</table>" & vbCrLf & vbCrLf)


                ' button to add an interface
                Dim bBtnAdd As New clsJQuery.jqButton("SHOW_NEW_INTERFACE", "Add Interface", pageName, False)

                stb.Append(bBtnAdd.Build)

                ' The add-interface block starts hidden; the SHOW_NEW_INTERFACE button above is
                ' its trigger.
                stb.Append(DivStart("DIV_ADD_INTERFACE", "style=visibility:hidden;"))
                stb.Append(Web_UI_Util.HTML_StartTable(1, , , "", "full_width_table") & vbCrLf)
                stb.Append(Web_UI_Util.HTML_StartRow & vbCrLf)


                stb.Append(Web_UI_Util.HTML_StartCell("tableheader", 20) & vbCrLf)
                stb.Append("Add a Z-Wave Interface")
                stb.Append("</td>" & vbCrLf)
                stb.Append("</tr>" & vbCrLf)

                ' A fresh disabled placeholder is made on every render. It reuses gTempIFace when
                ' one exists, so a half-entered new interface carries over.
                AddIFace = New Interface_INI_Data
                AddIFace.Disabled = True

                If gTempIFace Is Nothing Then
                    AddIFace.IFace = New clsZW_IFace(ZW_ConstantsEnums.ZwaveInterfaceModel.a_NONE)
                Else
                    AddIFace.IFace = gTempIFace
                End If

                AddIFace.Unique = "NEWINTERFACE"
                stb.Append(Web_UI_Util.HTML_StartRow & vbCrLf)  ' START row for IF group editing
                stb.Append(Web_UI_Util.HTML_StartCell("GroupSelectCell", 20) & vbCrLf)

                stb.Append(DivStart("IFDIV_NEWINTERFACE", ""))

                stb.Append(ZWAPIBox(AddIFace, SliderState.Whatever, SliderState.Whatever) & vbCrLf)

                stb.Append(DivEnd)
                stb.Append("</td>" & vbCrLf)
                stb.Append("</tr>" & vbCrLf)

                stb.Append("</table>" & vbCrLf & vbCrLf)

                stb.Append(DivEnd)

                ' The page posts "action=updatetime" every 2000 ms. That post carries a query
                ' string, so it takes the early-return path at the top of this method.
                RefreshIntervalMilliSeconds = 2000
                stb.Append(AddAjaxHandlerPost("action=updatetime", pageName))

                stb.Append(DivEnd)
            End If

            AddBody(stb.ToString)
            AddFooter(Globals.hs.GetPageFooter(False))

            ' Set because the plug-in footer was already added just above.
            Me.suppressDefaultFooter = True

            Return Me.BuildPage()
        Catch ex As Exception
            ' The exception message and stack trace are returned as the page text instead of being
            ' thrown to the caller.
            Return "Error: " & ex.Message & "->" & ex.StackTrace

        End Try

    End Function

End Class

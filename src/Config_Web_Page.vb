Option Strict On
Option Explicit On

Imports System.Text.RegularExpressions
Imports HomeSeerAPI
Imports Scheduler

''' <summary>
''' This class provides a web page which may be embedded into HomeSeer as a custom configuration page.
''' </summary>
''' <remarks>The class extends clsPageBuilder which conveniently handles much of the webpage building functions for you.</remarks>
Public Class ConfigWebPage
	Inherits clsPageBuilder


	''' <summary>
	''' Instance flag set once a factory reset is confirmed; while it is True, the once-a-second
	''' updatetime poll shows reset progress instead of the statistics table.
	''' </summary>
	Private reset_in_progress As Boolean

	''' <summary>
	''' Set from the confirmation dialog's checkbox just before FactoryResetStart is called; Friend
	''' Shared, so other code in the assembly can read it without an instance of this page.
	''' </summary>
	Friend Shared reset_delete_devices As Boolean
	''' <summary>
	''' Read by the updatetime poll during a reset; once it is True, the browser is told to open the
	''' deviceutility page.
	''' </summary>
	Friend Shared reset_complete As Boolean

    ''' <summary>
    ''' Decides whether a change to the debug-log checkbox is written to the INI file or kept only
    ''' for the running session; starts False on each new instance.
    ''' </summary>
    Dim KeepAtStartup As Boolean = False

    ''' <summary>
    ''' Creates a new Configuration web page object
    ''' </summary>
    ''' <param name="pagename">Page name</param>
    Sub New(pagename As String)
        ' The page name passes straight to clsPageBuilder, which uses it to build the page and to
        ' route its postbacks.
        MyBase.New(pagename)
    End Sub

    ''' <summary>
    ''' Runs on its own thread so that postBackProc can return the restart popup to the browser
    ''' first; the 3-second pause gives that reply time to go out before ForceDisconnect is set.
    ''' </summary>
    Private Sub restart_plugin()
        System.Threading.Thread.Sleep(3000)
        ForceDisconnect = True
    End Sub


    ''' <summary>
    ''' Handles the page's post-backs: the status refresh, the settings, the database reset and the factory reset.
    ''' </summary>
    ''' <remarks>If Cancel=True in the reset confirmation, no reset is done.</remarks>
    Public Overrides Function postBackProc(page As String, data As String, user As String, userRights As Integer) As String

        ' Users whose rights include bit 1 or bit 8 get an empty reply, the same test
        ' GetPagePlugin uses to show its admin-only message.
        If ((userRights And 1) Or (userRights And 8)) <> 0 Then Return ""
        ' ParseQueryString URL-decodes the posted form; a key that was not posted reads as
        ' Nothing, and VB string comparison treats Nothing as "", so the tests below are simply
        ' False for absent keys.
        Dim postParams As Specialized.NameValueCollection = Web.HttpUtility.ParseQueryString(data)
        ' Posted every 1000 ms by the Ajax handler that GetPagePlugin registers; it only refreshes
        ' a div and returns without touching any settings.
        If (postParams("action") = "updatetime") Then

            If reset_in_progress = True Then
                ' FactoryResetProgress is shown as-is in the ZWaveConfig div on every poll until
                ' the reset finishes.
                divToUpdate.Add("ZWaveConfig", "Reset status:<br>" & FactoryResetProgress)
                If reset_complete = True Then
                    pageCommands.Add("newpage", "deviceutility")
                End If
            Else
                ' Rebuilds the whole statistics table and swaps it into the Stats div that
                ' GetPagePlugin created.
                divToUpdate.Add("Stats", UpdateStats())
            End If

            Return MyBase.postBackProc(page, data, user, userRights)

        End If

        ' The text box posts only its own value, so this branch runs only when the send timeout
        ' field changes; the value is entered in seconds and stored in milliseconds, e.g. "5"
        ' gives 5000.
        If postParams("txtsendtimeout") IsNot Nothing Then
            'Save Send Timeout to INI
            gSendTimeout = Convert.ToInt32(postParams("txtsendtimeout")) * 1000

            ' A zero entry is raised to 1000 ms; GetPagePlugin then shows any value of 1000 or
            ' less as 8 seconds and sets 8000 in memory, but the INI keeps 1000 until the next
            ' save.
            If gSendTimeout = 0 Then gSendTimeout = 1000

            ' Processing continues after the save, so the checkbox blocks below still run, with no
            ' change since their keys were not posted.
            Call SaveINISetting("Settings", "gSendTimeout", CStr(gSendTimeout), "")
        End If

        ' Both database files are deleted independently; File.Delete does nothing for a missing
        ' file, and any other error, such as a locked file, is ignored so that the restart still
        ' happens.
        If postParams("id") = "butcleardb" Then
            'Delete the database files.
            Try
                System.IO.File.Delete(FixPath(gExePath & "\Data\Z-Wave\Z-Wave2.db"))
            Catch ex As Exception

            End Try

            Try
                System.IO.File.Delete(FixPath(gExePath & "\Data\Z-Wave\Z-Wave.db"))
            Catch ex As Exception

            End Try

            ' The popup goes out with this reply, before restart_plugin sets ForceDisconnect on
            ' its own thread.
            pageCommands.Add("popmessage", "The Z-Wave plug-in will now restart")
            Dim tReset As New System.Threading.Thread(AddressOf Me.restart_plugin)
            tReset.Start()

            Return MyBase.postBackProc(page, data, user, userRights)
        End If

        ' This branch only builds and opens a confirmation dialog; nothing is reset until that
        ' dialog's form is posted back and handled by the ConfirmReset branch.
        If (postParams("id") = "butreset") Then

            Dim stb As New Text.StringBuilder

            ' The dialog is wrapped in its own form, so submitting it posts the hidden field and
            ' the checkbox below together.
            stb.Append(PageBuilderAndMenu.clsPageBuilder.FormStart("resetconfirm", "controlform", "post", ""))

            'Add a warning dialog box
            stb.Append(clsJQuery.AddDialog("dyndialog", "", 0, True, Me.PageName, "", "Important", "Ok", -1, -1, True, True, False))

            ' This hidden field is how the next postback is recognised as the answer to this
            ' dialog.
            stb.Append("<input  name='ConfirmReset' value='Yes' type='hidden'>")

            stb.Append("Note: The factory reset operation deletes all Z-Wave information and ALL interfaces from ALL of your controllers." _
                            & "<br>It also removes the Z-Wave node ID from all of your existing Z-Wave devices." _
                            & "<br>After this procedure, your devices will no longer function." _
                            & "<br>You will need to re-add your devices." _
                            & "<br>If you plan on restoring your Z-Wave node information from a backup file," _
                            & "<br>use the ""Backup Network option"" before performing this reset.")

            stb.Append("<br>The plug-in will shut down and restart.")


            ' The checkbox starts checked, so HomeSeer devices are deleted unless the user clears
            ' it.
            Dim chkbox = New clsJQuery.jqCheckBox("reset_delete_devices", "Delete HomeSeer Devices Also", Me.PageName, True, False)
            chkbox.checked = True
            chkbox.toolTip = "If checked, devices in HomeSeer owned by this plugin will be deleted. See help file for details."

            stb.Append("<br><br>")
            stb.Append(chkbox.Build)

            stb.Append(PageBuilderAndMenu.clsPageBuilder.FormEnd)

            ' Fills the empty dyndialog div placed on the page by GetPagePlugin, then tells the
            ' browser to open it.
            divToUpdate.Add("dyndialog", stb.ToString)
            pageCommands.Add("opendialog", "dyndialog")

            Return MyBase.postBackProc(page, data, user, userRights)

        End If

        'Process Confirmation Dialog. This corrosponds to the "<input  name="ConfirmReset" value="Yes" type="hidden">" Hidden field.
        If postParams("ConfirmReset") = "Yes" Then
            ' A Cancel value of "True" means the dialog was dismissed; no flags change and no
            ' reset starts.
            If postParams("Cancel") = "True" Then
                '   Do nothing
            Else
                ' Only the exact value "checked" selects device deletion; any other value or a
                ' missing key means False.
                If postParams("reset_delete_devices") = "checked" Then
                    reset_delete_devices = True
                Else
                    reset_delete_devices = False
                End If
                ' Set before FactoryResetStart so that the next updatetime poll already shows
                ' reset progress.
                reset_in_progress = True
                FactoryResetStart()
            End If
            Return MyBase.postBackProc(page, data, user, userRights)
        End If

        ' Each checkbox can arrive as on/checked or off/unchecked, in any case and with spaces; a
        ' missing key becomes "" through If(), leaving the current value unchanged. The previous
        ' value is saved so that only real changes trigger a refresh or an INI write.
        Dim LastDeviceDebug As Boolean
        LastDeviceDebug = gDeviceDebug
        If If(postParams("chkDebugDevice"), "").Trim.ToLower = "on" Then
            gDeviceDebug = True

        ElseIf If(postParams("chkDebugDevice"), "").Trim.ToLower = "checked" Then
            gDeviceDebug = True
        ElseIf If(postParams("chkDebugDevice"), "").Trim.ToLower = "off" Then
            gDeviceDebug = False
        ElseIf If(postParams("chkDebugDevice"), "").Trim.ToLower = "unchecked" Then
            gDeviceDebug = False
        End If

        Dim LastDebugLog As Boolean
        LastDebugLog = gDebugLog

        If If(postParams("chkDebug"), "").Trim.ToLower = "on" Then
            gDebugLog = True

        ElseIf If(postParams("chkDebug"), "").Trim.ToLower = "checked" Then
            gDebugLog = True
        ElseIf If(postParams("chkDebug"), "").Trim.ToLower = "off" Then
            gDebugLog = False
        ElseIf If(postParams("chkDebug"), "").Trim.ToLower = "unchecked" Then
            gDebugLog = False
        End If

        ' KeepAtStartup is parsed like the other checkboxes, but any exception here makes it
        ' False, so a change to the debug log is then not saved to the INI.
        Dim LastKeepAtStartup As Boolean = KeepAtStartup

        Try
            If If(postParams("chkKeepAtStartup"), "").Trim.ToLower = "on" Then
                KeepAtStartup = True

            ElseIf If(postParams("chkKeepAtStartup"), "").Trim.ToLower = "checked" Then
                KeepAtStartup = True
            ElseIf If(postParams("chkKeepAtStartup"), "").Trim.ToLower = "off" Then
                KeepAtStartup = False
            ElseIf If(postParams("chkKeepAtStartup"), "").Trim.ToLower = "unchecked" Then
                KeepAtStartup = False
            End If
        Catch ex As Exception
            KeepAtStartup = False
        End Try

        Dim LastEnablePolling As Boolean
        LastEnablePolling = gEnablePolling

        If If(postParams("chkPoll"), "").Trim.ToLower = "on" Then
            gEnablePolling = True

        ElseIf If(postParams("chkPoll"), "").Trim.ToLower = "checked" Then
            gEnablePolling = True
        ElseIf If(postParams("chkPoll"), "").Trim.ToLower = "off" Then
            gEnablePolling = False
        ElseIf If(postParams("chkPoll"), "").Trim.ToLower = "unchecked" Then
            gEnablePolling = False
        End If

        ' The polling setting is saved to the INI whenever it changes, and the page is refreshed
        ' to show the new state.
        If gEnablePolling <> LastEnablePolling Then
            Me.pageCommands.Add("REFRESH", "TRUE")
            SaveINISetting("Settings", "gEnablePolling", gEnablePolling.ToString, "")
        End If

        ' A change to either the debug log or KeepAtStartup refreshes the page, so the startup
        ' prompt is redrawn; the debug setting is written to the INI only while KeepAtStartup is
        ' True, otherwise it lasts only for the running session.
        If gDebugLog <> LastDebugLog Or KeepAtStartup <> LastKeepAtStartup Then
            Me.pageCommands.Add("REFRESH", "TRUE")
            If KeepAtStartup = True Then
                SaveINISetting("Settings", "Debug", gDebugLog.ToString, "")
            End If
        End If


        ' Device logging follows the same pattern as polling: it is always saved to the INI when
        ' it changes.
        If gDeviceDebug <> LastDeviceDebug Then
            Me.pageCommands.Add("REFRESH", "TRUE")
            SaveINISetting("Settings", "gDeviceDebug", gDeviceDebug.ToString, "")
        End If


        ' Every branch ends with the base class, which sends the collected divToUpdate and
        ' pageCommands back to the browser.
        Return MyBase.postBackProc(page, data, user, userRights)

    End Function

    ''' <summary>
    ''' Takes a string, and makes it into a bold navy
    ''' </summary>
    ''' <param name="Input"></param>
    ''' <returns></returns>
    Private Function NavyWrap(ByVal Input As String) As String
        ' A Nothing input becomes "", so the result is always a well-formed bold, navy font span.
        If Input Is Nothing Then Input = ""
        Return (HTML_StartFont("#000080") & "<b>" & Input & "</b></font>")

    End Function

    ''' <summary>
    ''' Builds an HTML table with one row per interface of each network, plus a separator row
    ''' between rows; an exception anywhere returns only the error text.
    ''' </summary>
    Private Function UpdateStats() As String
        Dim stb As New System.Text.StringBuilder

        Try
            ' With no networks, Exit Try skips the whole table, and the method returns just the
            ' two trailing line breaks.
            If DM.Network_Count < 1 Then
                Exit Try
            End If

            Dim netArray() As clsZWNetwork_V3dot0 = Nothing
            netArray = DM.Network_Get_All

            If netArray Is Nothing Then
                Exit Try
            ElseIf netArray.Length < 1 Then
                Exit Try
            End If

            Dim IFStuff As clsZWDataManager.clsZWStuff = Nothing
            Dim iFace As ZWaveAPI = Nothing
            Dim FirstPassNet As Boolean = False

            ' Declared outside the network loop and never reset, so a separator row is added
            ' before every interface row except the very first one in the table, including between
            ' networks.
            Dim FirstPassIFace As Boolean = False

            Dim rowSpan As Integer = 0

            ' Uptime is measured from gProgStartTime and is shown even when no network has
            ' interfaces.
            stb.Append("Uptime: " & FormatTimeSpan(Date.Now.Subtract(gProgStartTime), True, True, True))

            stb.Append("<br>" & vbCrLf _
                        & "<br>" & vbCrLf)


            stb.Append(HTML_StartTable(1, -1, -1, "", "", HTML_TableAlign.LEFT, -1, 980))

            For Each zNet As clsZWNetwork_V3dot0 In netArray

                If zNet Is Nothing Then Continue For

                ' Reset for each network: while it is False, the current row is the network's
                ' first and carries the network-wide cells; it becomes True in the last cell of
                ' that row.
                FirstPassNet = False


                IFStuff = DM.IFStuff_Get(zNet.HomeIDRaw)

                If IFStuff Is Nothing Then Continue For 'It could be the network has been created, but the Z-Wave hasn't started, and isn't listed in DM.ZWaveAPIs
                If IFStuff.IFace_Count < 1 Then Continue For

                ' The network-wide cells must span the interface rows plus the separator rows
                ' between them, e.g. 3 interfaces need 3 + 2 = 5 rows.
                rowSpan = (IFStuff.IFace_Count + (IFStuff.IFace_Count - 1))

                For IFaceIndex As Integer = 0 To (IFStuff.IFace_Count_MinusOne)
                    iFace = IFStuff.IFace_Get_ByIndex(IFaceIndex)
                    If iFace Is Nothing Then Continue For
                    If FirstPassIFace = False Then
                        FirstPassIFace = True
                    Else
                        stb.Append(HTML_StartRow() & vbCrLf)
                        ' The separator cell spans 11, matching the number of cells written on a
                        ' network's first row.
                        stb.Append(HTML_StartCell(, 11))
                        stb.Append("<hr>" & vbCrLf)
                        stb.Append("</td>" & vbCrLf)
                        stb.Append("</tr>" & vbCrLf & vbCrLf)


                    End If
                    stb.Append(HTML_StartRow() & vbCrLf)
                    'For First IFace, show the Network Name, ID.
                    If FirstPassNet = False Then
                        ' Only the first row writes this cell; its rowspan covers the network's
                        ' later rows, which therefore start directly with the Node ID cell.
                        stb.Append(HTML_StartCell("", 1, HTML_Align.CENTER, False, 0, "", HTML_VertAlign.TOP, rowSpan))
                        stb.Append(DM.GetFriendly(zNet.HomeID) & "<br>" & vbCrLf)
                        stb.Append(zNet.HomeID)
                        stb.Append("</td>" & vbCrLf)
                    End If
                    'Z-Health
                    If FirstPassNet = False Then
                        stb.Append(HTML_StartCell("", 1, HTML_Align.CENTER, False, 0, "", HTML_VertAlign.TOP, rowSpan))
                        stb.Append(NavyWrap("Z-Health") & "<br>" & vbCrLf)
                        ' Three states are shown: no gZWave object, Z-Health switched off for the
                        ' network, or on and either running or idle.
                        If zNet.gZWave Is Nothing Then
                            stb.Append("(Not Initiated)")
                        Else
                            If zNet.gZHealth = True Then
                                If zNet.gZWave.ZHealthRunning Then
                                    stb.Append("Running")
                                Else
                                    stb.Append("Inactive")
                                End If
                            Else
                                stb.Append("Disabled")
                            End If

                        End If

                        stb.Append("</td>" & vbCrLf)
                    End If

                    'Show Node Count
                    stb.Append(HTML_StartCell)
                    ' Node ID and node count come from each interface, so every row shows its own
                    ' controller.
                    stb.Append(NavyWrap("Node&nbsp;ID: ") & iFace.CTRL_Node.ToString & "<br>" & vbCrLf)
                    stb.Append(NavyWrap("#&nbsp;Nodes: ") & iFace.CTRL_NodeCountLocal.ToString)

                    stb.Append("</td>" & vbCrLf)

                    stb.Append(HTML_StartCell)

                    'Add CMD Q size

                    Try
                        ' Each queue cell has its own Try, so a failing property leaves only its
                        ' label; the closing </td> sits outside the Try, which keeps the table
                        ' well-formed.
                        stb.Append(NavyWrap("CMD&nbsp;Q: "))
                        If iFace.zwCmdQ Is Nothing Then
                            stb.Append("(NULL)")
                        Else
                            stb.Append(iFace.zwCmdQ.Count.ToString)
                        End If
                    Catch
                    End Try

                    stb.Append("</td>" & vbCrLf)


                    'Add Poll Q and WakeUp Q size
                    stb.Append(HTML_StartCell)
                    Try
                        stb.Append(NavyWrap("Poll&nbsp;Q: "))
                        If iFace.zwPollDeviceQ Is Nothing Then
                            stb.Append("(NULL)")
                        Else
                            stb.Append(iFace.zwPollDeviceQ.Count.ToString)
                        End If

                    Catch
                    End Try

                    stb.Append("</td>" & vbCrLf)
                    stb.Append(HTML_StartCell)

                    Try

                        ' The wake-up queue belongs to the network's gZWave rather than to an
                        ' interface, so only the first row shows it and later rows get a blank.
                        If FirstPassNet = False Then
                            stb.Append(NavyWrap("WakeUp&nbsp;Q: "))
                            If IFStuff.gZWave Is Nothing Then
                                stb.Append("(NULL)")
                            ElseIf IFStuff.gZWave.zwWakeUpQ Is Nothing Then
                                stb.Append("(NULL)")
                            Else
                                stb.Append(IFStuff.gZWave.zwWakeUpQ.Count.ToString)
                            End If
                        Else
                            stb.Append(AddNBSP(1))
                        End If

                    Catch
                    End Try

                    stb.Append("</td>" & vbCrLf)
                    stb.Append(HTML_StartCell)
                    'Add TX Q

                    Try
                        stb.Append(NavyWrap("TX&nbsp;Q: "))
                        ' A count below 1 is shown as "(empty)" instead of 0.
                        If iFace.TransmitQCount < 1 Then
                            stb.Append("(empty)")
                        Else
                            stb.Append(iFace.TransmitQCount.ToString)
                        End If

                    Catch
                    End Try

                    stb.Append("</td>" & vbCrLf)

                    stb.Append(HTML_StartCell)
                    ' Two blank cells keep the column count at 11.
                    stb.Append(AddNBSP(1))
                    stb.Append("</td>" & vbCrLf)

                    stb.Append(HTML_StartCell)
                    stb.Append(AddNBSP(1))
                    stb.Append("</td>" & vbCrLf)

                    stb.Append(HTML_StartCell)
                    Try
                        stb.Append(NavyWrap("Frames&nbsp;In: "))
                        ' Long keeps the sum of the request and response counts; if either count
                        ' throws, the total falls back to 0 and the MGD count is still shown.
                        Dim total As Long

                        Try
                            total = iFace.Frame_Request_Count + iFace.Frame_Response_Count
                        Catch
                            total = 0
                        End Try
                        stb.Append("Total=" & total.ToString & ", MGD=" & iFace.Response.Count.ToString)
                    Catch
                    End Try
                    stb.Append("</td>" & vbCrLf)

                    stb.Append(HTML_StartCell)
                    Try
                        ' The last network-wide cell also flips FirstPassNet, so every cell above
                        ' that tests it has already used the first-row value.
                        If FirstPassNet = False Then
                            FirstPassNet = True
                            stb.Append(NavyWrap("Report Buff: "))
                            If IFStuff.gZWave Is Nothing Then
                                stb.Append("(NULL)")
                            Else
                                stb.Append(IFStuff.gZWave.ReportBufSize.ToString)
                            End If
                        Else
                            stb.Append(AddNBSP(1))
                        End If

                    Catch
                    End Try
                    stb.Append("</td>" & vbCrLf)
                    stb.Append("</tr>" & vbCrLf & vbCrLf)
                Next
            Next

            ' If an exception is thrown before this point, the catch returns only the message and
            ' all partial table HTML is discarded.
            stb.Append("</table>" & vbCrLf & vbCrLf)

        Catch ex As Exception
            ' The error text replaces the whole Stats div on each poll, so a persistent failure
            ' stays visible.
            Return "<br>" & vbCrLf & "Update Stats Exception: " & ex.Message & "<br>" & vbCrLf
        End Try

        stb.Append("<br>" & vbCrLf _
                    & "<br>" & vbCrLf)

        UpdateStats = stb.ToString

    End Function

#Region " BuilderPage Utilities "

    ''' <summary>
    ''' This sub-routine is called by HomeSeer in order to retrieve the web page for the custom config page.
    ''' <para>This function has been simplified by the use of the <c>BuildPage()</c> utility function.</para>
    ''' </summary>
    ''' <param name="pageName">Name of the page</param>
    ''' <param name="user">Current user</param>
    ''' <param name="userRights">Core group to which the user belongs</param>
    ''' <param name="queryString">Elements to the right of the "?" in the URL string</param>
    ''' <returns>HTML page as a String.</returns>
    ''' <remarks>The <c>BuildPage</c> method assembles the header, body and footer added to the page.</remarks>
    Public Function GetPagePlugin(pageName As String, user As String, userRights As Integer, queryString As String) As String

        ' Builds the whole page on each request; postBackProc later updates parts of it by div id.
        Dim stb As New System.Text.StringBuilder

        Try

            ' Clears any header, body and commands left over from an earlier request, since the
            ' same builder instance is reused.
            reset()


            AddHeader(Globals.hs.GetPageHeader(pageName, "Z-Wave Plug-In Configuration", "", "", False, False, False, False, False))

            ' Uses the same rights test as postBackProc, so these users see only the message and
            ' no controls.
            If ((userRights And 1) Or (userRights And 8)) <> 0 Then

                stb.Append("<b>Only Admin users have access to this page</b>")
            Else

                stb.Append(PageBuilderAndMenu.clsPageBuilder.DivStart(pageName, ""))

                'Header Content All Pages
                stb.Append(PageBuilderAndMenu.clsPageBuilder.DivStart("zwave_errormessage", "class='errormessage'"))
                ' Empty placeholders: dyndialog receives the reset confirmation built in
                ' postBackProc.
                stb.Append(PageBuilderAndMenu.clsPageBuilder.DivEnd)
                stb.Append(PageBuilderAndMenu.clsPageBuilder.DivStart("dyndialog", ""))
                stb.Append(PageBuilderAndMenu.clsPageBuilder.DivEnd)

                ' Makes the browser post action=updatetime every second; that keeps the Stats div
                ' and the reset progress current.
                RefreshIntervalMilliSeconds = 1000
                stb.Append(AddAjaxHandlerPost("action=updatetime", pageName))

                stb.Append(clsPageBuilder.FormStart("ConfigID", "ConfigName", "post", "") & vbCrLf)
                stb.Append("<br>" & vbCrLf)

                Dim IniDebug As Boolean

                Dim butReset As New clsJQuery.jqButton("butreset", "Factory Reset", Me.PageName, False)
                butReset.toolTip = "Clicking this button will erase all of your Z-Wave interfaces, delete the Z-Wave database file and delete the Z-Wave INI file."

                stb.Append(butReset.Build)
                stb.Append("<br>" & vbCrLf & "<br>" & vbCrLf)

                Dim butClearDB As New clsJQuery.jqButton("butcleardb", "Reset Z-Wave Data", Me.PageName, False)
                butClearDB.toolTip = "Clicking this button will delete the Z-Wave2.db file, the file will be re-built when the plugin is restarted. Use this function if devices cannot be controlled from the Device Management page."

                stb.Append(butClearDB.Build)
                stb.Append("<br>" & vbCrLf & "<br>" & vbCrLf)

                'Device Logging check box
                Dim chkboxdev = New clsJQuery.jqCheckBox("chkDebugDevice", "Log send and receive device information to the HomeSeer log", pageName, True, True)
                chkboxdev.checked = gDeviceDebug
                stb.Append(chkboxdev.Build)
                stb.Append("<br>" & vbCrLf & "<br>" & vbCrLf)


                'Debug Logging check box
                Dim chkbox = New clsJQuery.jqCheckBox("chkDebug", "Enable Detailed Debug logging to file (Do not enable unless instructed by tech support, this will use a lot of disk space)", pageName, True, True)
                chkbox.checked = gDebugLog
                stb.Append(chkbox.Build)
                stb.Append("<br>" & vbCrLf)

                'Enable Polling check box
                Dim chkboxpoll = New clsJQuery.jqCheckBox("chkPoll", "Enable Polling", pageName, True, True)
                chkboxpoll.checked = gEnablePolling
                stb.Append(chkboxpoll.Build)
                stb.Append("<br>" & vbCrLf)

                'Save send timeout
                Dim s As String = ""
                ' The stored value is in milliseconds and is shown in seconds, e.g. 12000 is shown
                ' as 12; 1000 or less is replaced by 8 seconds in memory only, not in the INI.
                If gSendTimeout > 1000 Then
                    s = CStr(gSendTimeout / 1000)
                Else
                    s = CStr(8)
                    gSendTimeout = 8000
                End If
                Dim txtBox As New clsJQuery.jqTextBox("txtsendtimeout", "text", s, pageName, 4, False) 'textbox Size=4
                stb.Append("Send Timeout (seconds): " & txtBox.Build)
                stb.Append("<br>" & vbCrLf)

                Try
                    ' The INI value is compared with the running debug setting below; a missing or
                    ' unparsable value counts as False.
                    IniDebug = Convert.ToBoolean(GetINISetting("Settings", "Debug", "False"))
                Catch ex As Exception
                    IniDebug = False
                End Try

			    ' The checkbox is built once but shown only when its state could change what is
			    ' saved at startup.
			    Dim chkboxK = New clsJQuery.jqCheckBox("chkKeepAtStartup", "", pageName, True, True)
			    chkboxK.checked = KeepAtStartup


			    ' While KeepAtStartup is on, debug changes are already written to the INI, so the
			    ' box is offered for unchecking along with the INI's current value.
			    If KeepAtStartup = True Then
				    stb.Append("The above setting will be used at Startup.")
				    stb.Append("<br>" & vbCrLf & "<br>" & vbCrLf)
				    ' IIf returns Object, so ToString is needed under Option Strict.
				    stb.Append("Uncheck this box to change the above setting without saving it in the INI file for the next startup.  Currently the INI file is set to <b>" & IIf(IniDebug, "Enabled", "Disabled").ToString & "</b>: ")
				    stb.Append(chkboxK.Build)
			    Else
				    ' When running and INI values agree, there is nothing to save and no checkbox
				    ' is shown; when they differ, the message explains what startup will do and
				    ' offers the box.
				    If gDebugLog = True And IniDebug = True Then
				    ElseIf gDebugLog = True And IniDebug = False Then
					    stb.Append("Debug logging will NOT be on by default at startup - check this box to Save the above setting in the INI file.")
					    stb.Append(chkboxK.Build)
				    ElseIf gDebugLog = False And IniDebug = True Then
					    stb.Append("Debug logging will still be ON by default at startup - check this box to Save the above setting in the INI file.")
					    stb.Append(chkboxK.Build)
				    ElseIf gDebugLog = False And IniDebug = False Then
				    End If
			    End If

                stb.Append("<br>" & vbCrLf)

                stb.Append(PageBuilderAndMenu.clsPageBuilder.FormEnd & vbCrLf)

                'Add the section Statistics
                stb.Append(PageBuilderAndMenu.clsPageBuilder.DivStart("Stats", "") & vbCrLf)
                ' The first statistics table is rendered inline; later updates replace the Stats
                ' div through the updatetime poll.
                stb.Append(UpdateStats())
                stb.Append(PageBuilderAndMenu.clsPageBuilder.DivEnd & vbCrLf)

                stb.Append(PageBuilderAndMenu.clsPageBuilder.DivEnd)

                stb.Append(vbCrLf _
                            & "<br>" & vbCrLf _
                            & "<br>" & vbCrLf _
                            & vbCrLf)
            End If


            'add the body html to the page
            AddBody(stb.ToString)

            'return the full page
            AddFooter(Globals.hs.GetPageFooter(False))
            ' The HomeSeer footer is added just above, so the builder's own default footer is
            ' turned off.
            suppressDefaultFooter = True
            ' BuildPage combines the header, body and footer added above into the returned HTML.
            Return BuildPage()

        Catch ex As Exception
            ' On an exception, the returned page is just this error text, set through the
            ' function-name return value.
            GetPagePlugin = "Error building Z-Wave Config Page() :=" & ex.Message
        End Try


    End Function


#End Region

End Class

' Builds the HTML "Firmware Update" section of a device page for a parent Z-Wave node that reports
' the firmware update command class. The node's firmware report is read once and kept on the
' device object. Its manufacturer, firmware ID and fragment size are decoded into fields on that
' same object. The page then shows one of four states: no file chosen, transfer started but
' aborted, transfer in progress or finished, or file chosen but not yet started. In the last state
' the image is loaded and checksummed before a Start button is offered. Versions read after a
' completed update are kept per device in a shared dictionary.
Option Strict Off
Option Explicit On

Imports System.Text
Imports System.Web
Imports System.Web.Script.Serialization

Imports Scheduler
Imports HomeSeerAPI
Imports Scheduler.PageBuilderAndMenu
Imports Scheduler.PageBuilderAndMenu.clsPageBuilder
Imports ZW_ConstantsEnums

Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses
Imports Zensys.ZWave.Database
Imports Zensys.Utils
Imports System.Threading


Partial Public Class HSPI
    Implements IPlugInAPI

    ''' <summary>
    ''' Version info read after a finished update, keyed by the device's dvRef. Every read and write
    ''' of it happens under a SyncLock on the dictionary itself.
    ''' </summary>
    Private ReadOnly FirmwareVersionByDevice As New Dictionary(Of Integer, Class_NoObfuscation.ZWaveVersionInfo)


#Region "Web Page Processing Related"
    ''' <summary>
    ''' Returns the HTML table for the firmware section, or an empty string when the section does
    ''' not apply. It writes decoded report values, the loaded image, its CRC and the completion
    ''' status back onto zd as side effects.
    ''' </summary>
    Private Function ConfigDevice_FirmwareUpdate(ByRef zd As clsZWaveDevice, ByRef zNet As clsZWNetwork_V3dot0) As String
        ' The empty-string returns mean the caller gets no section at all rather than a partial
        ' table.
        If zd Is Nothing Then Return ""
        If zd.ZWRoot Is Nothing Then Return ""
        ' Only parent devices whose root node lists COMMAND_CLASS_FIRMWARE_UPDATE_MD get the
        ' section.
        If Not (zd.PARENT AndAlso zd.ZWRoot.CheckClass(CommandClasses.Types.COMMAND_CLASS_FIRMWARE_UPDATE_MD)) Then Return ""


        Dim sTmp As New StringBuilder

        sTmp.Append(Web_UI_Util.HTML_StartTable(0, 0, 100))
        sTmp.Append(Web_UI_Util.HTML_StartRow & vbCrLf)
        sTmp.Append(Web_UI_Util.HTML_StartCell("tableheader", 6, Web_UI_Util.HTML_Align.LEFT, True) & "Firmware Update")
        sTmp.Append("</td></tr>" & vbCrLf & vbCrLf)

        Dim s, f As String
        s = "" : f = ""
        ' s is the "HomeID_NodeID" key used for the INI lookup below.
        s = zd.ZWRoot.HomeID & "_" & zd.Node_ID.ToString

        f = GetINISetting("Firmware_Update", s, "").Trim
        ' The file shown and loaded below is the path held in the device's Firmware_File.
        f = zd.Firmware_File

        ' A report longer than 5 bytes is reused from the device object, so the node is only
        ' queried when no usable report is held yet.
        If zd.Firmware_Report IsNot Nothing AndAlso zd.Firmware_Report.Length > 5 Then
            ' nichts.tun
        Else
            Try
                ' Any exception from the query clears the report, which leads to the "could NOT be
                ' retrieved" message further down.
                Dim data() As Byte = zd.API(Nothing).App.FIRMWARE_UPDATE_MD_FIRMWARE_GET(zd.Node_ID)
                If data IsNot Nothing AndAlso data.Length > 7 Then
                    ' The first two bytes of the reply are dropped. For example, a 10-byte reply
                    ' fills an 8-byte report from data(2) to data(9). The Length > 7 test
                    ' guarantees at least 6 report bytes, enough for the three 16-bit fields
                    ' below.
                    ReDim zd.Firmware_Report(data.Length - 3)
                    Array.Copy(data, 2, zd.Firmware_Report, 0, data.Length - 2)
                End If
            Catch ex As Exception
                zd.Firmware_Report = Nothing
            End Try
        End If

        Dim boldGreenStart As String = "<b>" & Web_UI_Util.HTML_StartFont("#008000") & vbCrLf
        Dim boldGreenEnd As String = "</font></b>" & vbCrLf

        If zd.Firmware_Report IsNot Nothing AndAlso zd.Firmware_Report.Length > 5 Then

            Dim mfg, id, [type] As UShort
            Dim fsize As UShort

            ' Each 16-bit field is big-endian, high byte first. For example, report bytes
            ' 0x01,0x0C give 0x010C = 268.
            mfg = zd.Firmware_Report(0)
            mfg <<= 8
            mfg = mfg Or zd.Firmware_Report(1)
            zd.Firmware_MFG = mfg

            id = zd.Firmware_Report(2)
            id <<= 8
            id = id Or zd.Firmware_Report(3)
            zd.Firmware_ID = id

            [type] = zd.Firmware_Report(4)
            [type] <<= 8
            [type] = [type] Or zd.Firmware_Report(5)

            ' Fragment size comes from report bytes 8 and 9 and defaults to 40. A report of 10
            ' bytes or fewer leaves fsize at 0, and so does a zero byte 8; both cases use 40.
            ' Bytes 0x01,0x2C give 0x012C = 300.
            If zd.Firmware_Report.Length > 9 Then fsize = zd.Firmware_Report(8)
            If fsize = 0 Then
                fsize = 40
            Else
                fsize <<= 8
                fsize = fsize Or zd.Firmware_Report(9)
            End If
            If fsize = 0 Then fsize = 40
            ' The fragment size is stored on the device for use when the image is sent.
            zd.Firmware_Max_Frag_Size = fsize

            sTmp.Append(Web_UI_Util.HTML_StartRow & vbCrLf)
            sTmp.Append(Web_UI_Util.HTML_StartCell("tablecell", 6, Web_UI_Util.HTML_Align.LEFT, False) & vbCrLf)


            sTmp.Append("<b>" & vbCrLf)
            sTmp.Append("Current Firmware:" & Web_UI_Util.AddNBSP(2))
            sTmp.Append("</b>" & vbCrLf)

            ' The manufacturer name is looked up from the root node's Manufacturer_ID. The version
            ' shown is the root node's stored application version string.
            sTmp.Append("Manufacturer = " & boldGreenStart & ZWave_Company.ZW_Company.NameShort(zd.ZWRoot.Manufacturer_ID) & boldGreenEnd)
            sTmp.Append("      ")
            sTmp.Append("Version: " & zd.ZWRoot.Node_Version_Info._AppString.ToString)

            sTmp.Append("</td>" & vbCrLf)
            sTmp.Append("</tr>" & vbCrLf & vbCrLf)

            'Firmware Update file chooser
            If (f Is Nothing) Then f = ""

            '*******************************************************************
            Dim wc As New Scheduler.clsJQuery.jqFileUploader("uploader", "DeviceUtility")
            ' Each upload carries these key/value pairs, including the device's dvRef as "ref" and
            ' "firmwarefile" = "true".
            wc.toolTip = "Upload firmware file"
            wc.values.Add("uploadfile", "true")
            ' For manufacturer 12 with product type 17479 and product ID 12339 or 12340, the
            ' chooser offers only .hec. Every other device gets .hex and .gbl.
            If (zd.ZWRoot.Manufacturer_ID = 12 And (zd.ZWRoot.Manufacturer_Prod_ID = 12339 Or zd.ZWRoot.Manufacturer_Prod_ID = 12340) And zd.ZWRoot.Manufacturer_Prod_Type = 17479) Then
                wc.AddExtension("*.hec")
            Else
                wc.AddExtension("*.hex")
                wc.AddExtension("*.gbl")
            End If
            wc.acceptFiles = "*/*"
            wc.label = "Select File"
            wc.values.Add("ref", zd.dvRef.ToString)
            wc.values.Add("plugin", "Z-Wave")
            wc.values.Add("action", "pluginpost")
            wc.values.Add("firmwarefile", "true")

            ' With no file chosen, only the upload prompt and chooser are shown. No status and no
            ' action buttons appear.
            If (String.IsNullOrEmpty(f.Trim) = True) Then
                sTmp.Append(Web_UI_Util.HTML_StartRow & vbCrLf)
                sTmp.Append(Web_UI_Util.HTML_StartCell("tablecell", 3, Web_UI_Util.HTML_Align.LEFT, False) & "Click the button to upload a .hex, .gbl, or .hec firmware file provided by the manufacturer, to be uploaded to the device.<br>")
                sTmp.Append(Web_UI_Util.AddNBSP(1))
                sTmp.Append("</td>" & vbCrLf)
                sTmp.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT, True) & wc.Build & vbCrLf)
                sTmp.Append("</td>" & vbCrLf)
                sTmp.Append(Web_UI_Util.HTML_StartCell("tablecell", 2, Web_UI_Util.HTML_Align.LEFT, True) & Web_UI_Util.AddNBSP(1))
                sTmp.Append("</td>" & vbCrLf)
                sTmp.Append("</tr>" & vbCrLf & vbCrLf)

            Else
                Dim ft, fc As String
                ' Both the transfer status and the completion status are turned into display text.
                ft = ZWave_Utils.Firmware_Update_Status_Text(zd.Firmware_Status)
                fc = ZWave_Utils.Firmware_Update_Completion_Status_Text(zd.Firmware_Completion_Status)

                If ft IsNot Nothing AndAlso Not (String.IsNullOrEmpty(ft.Trim)) Then
                    ' Status text containing "error" or "invalid", in any case, is shown bold red.
                    ' All other non-blank status text is shown navy.
                    If (ft.Trim.ToLower.Contains("error") Or ft.Trim.ToLower.Contains("invalid")) Then
                        ft = Web_UI_Util.HTML_StartFont("#FF0000") & "<b>" & ft & "</b></font>"
                    Else
                        ft = Web_UI_Util.HTML_StartFont("#000080") & ft & "</font>"
                    End If

                End If

                ' A positive Firmware_Record_Sent means the transfer has begun. That selects the
                ' Resume/Cancel or Abort/Cancel views. A count of zero selects the view that loads
                ' the file and offers Start.
                If zd.Firmware_Record_Sent > 0 Then

                    ' An aborted transfer offers a different file plus Resume and Cancel.
                    If zd.Firmware_Abort = True Then

                        sTmp.Append(Web_UI_Util.HTML_StartRow & vbCrLf)
                        sTmp.Append(Web_UI_Util.HTML_StartCell("tablecell", 3, Web_UI_Util.HTML_Align.LEFT, False))

                        If Not (String.IsNullOrEmpty(ft)) AndAlso Not (String.IsNullOrEmpty(ft.Trim)) Then

                            sTmp.Append("Firmware Update Status: " & ft)
                            sTmp.Append("<br>" & vbCrLf)

                        End If

                        sTmp.Append("Click the button to choose a DIFFERENT firmware file provided by the manufacturer, to be uploaded to the device.<br>")
                        sTmp.Append("To start the transfer, press the button on the unit, then press Start.")

                        sTmp.Append(Web_UI_Util.AddNBSP(1))
                        sTmp.Append("The current file is: " & Web_UI_Util.HTML_StartFont("#008000") & FixPath(f) & "</font>" & vbCrLf)

                        sTmp.Append("</td>" & vbCrLf)

                        sTmp.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT, True) & wc.Build & vbCrLf)
                        sTmp.Append("</td>" & vbCrLf)
                        sTmp.Append(Web_UI_Util.HTML_StartCell("tablecell", 2, Web_UI_Util.HTML_Align.LEFT, True) & vbCrLf)

                        Dim jb As clsJQuery.jqButton = Nothing
                        jb = New clsJQuery.jqButton("FirmwareResume", "Resume", "DeviceUtility", True)
                        jb.toolTip = "Click this button to resume the firmware download already in progress."
                        sTmp.Append(jb.Build)

                        jb = New clsJQuery.jqButton("FirmwareCancel", "Cancel", "DeviceUtility", True)
                        jb.toolTip = "Click this button to cancel and reset the firmware download."
                        sTmp.Append(jb.Build)

                        ' The hidden FirmRef field carries the device's dvRef alongside the
                        ' buttons.
                        sTmp.Append(Web_UI_Util.AddHidden("FirmRef", zd.dvRef.ToString))

                        sTmp.Append("</td>" & vbCrLf)

                        sTmp.Append("</tr>" & vbCrLf & vbCrLf)
                    Else
                        ' While a transfer is running or finished, the file chooser is not shown.
                        ' Only Abort and Cancel are offered.
                        sTmp.Append(Web_UI_Util.HTML_StartRow & vbCrLf)
                        sTmp.Append(Web_UI_Util.HTML_StartCell("tablecell", 3, Web_UI_Util.HTML_Align.LEFT, False))
                        If Not (String.IsNullOrEmpty(ft)) AndAlso Not (String.IsNullOrEmpty(ft.Trim)) Then

                            sTmp.Append("Firmware Update Status: ")
                            ' The Requires_authentication status is displayed as "Receiving..."
                            ' instead of its status text.
                            If zd.Firmware_Status = FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS.Requires_authentication Then
                                sTmp.Append("Receiving...")
                            Else
                                sTmp.Append(ft)
                            End If
                            ' The byte count is only appended once it is positive.
                            If zd.Firmware_Byte_Count > 0 Then sTmp.Append(" Count: " & zd.Firmware_Byte_Count.ToString)

                            sTmp.Append("<br>" & vbCrLf)
                            sTmp.Append("Firmware Completion Status: ")
                            sTmp.Append(fc)
                            sTmp.Append("<br>" & vbCrLf)

                            ' A stored-OK completion is rewritten to DoneUpdatingVersion before
                            ' anything else. This makes the 4-second pause, the version query and
                            ' the full device resync run once. Later renders skip this block and
                            ' only show the version already held for this device.
                            If (zd.Firmware_Completion_Status = FIRMWARE_UPDATE_MD_STATUS_REPORT_STATUS.Image_stored_ok_device_restarting) Or (zd.Firmware_Completion_Status = FIRMWARE_UPDATE_MD_STATUS_REPORT_STATUS.DoneUpdatingVersion) Or (zd.Firmware_Completion_Status = FIRMWARE_UPDATE_MD_STATUS_REPORT_STATUS.Image_stored_ok_restart_required) Then

                                If (zd.Firmware_Completion_Status <> FIRMWARE_UPDATE_MD_STATUS_REPORT_STATUS.DoneUpdatingVersion) Then
                                    zd.Firmware_Completion_Status = FIRMWARE_UPDATE_MD_STATUS_REPORT_STATUS.DoneUpdatingVersion
                                    ' The pause, version query and resync all run on the thread
                                    ' rendering this page, so this render takes at least four
                                    ' seconds.
                                    Thread.Sleep(4000)
                                    Dim newVst As Class_NoObfuscation.ZWaveVersionInfo = zd.API(Nothing).App.VERSION_VERSION_GET(zd.Node_ID, False)
                                    SyncLock FirmwareVersionByDevice
                                        FirmwareVersionByDevice(zd.dvRef) = newVst
                                    End SyncLock
                                    ' Starts a full sync of this device.
                                    zd.API(Nothing).gZWave.Devices_00_Start(False, Nothing, SyncType.Full, zd, 0)

                                End If

                                ' The version is kept per device, so the version read after the
                                ' update still shows on later renders that skip the query.
                                Dim devVst As Class_NoObfuscation.ZWaveVersionInfo = Nothing
                                SyncLock FirmwareVersionByDevice
                                    FirmwareVersionByDevice.TryGetValue(zd.dvRef, devVst)
                                End SyncLock
                                ' No entry for this dvRef simply omits the Version line and keeps
                                ' the line break.
                                If (devVst IsNot Nothing) Then
                                    sTmp.Append("Version: " & devVst._AppString.ToString)
                                End If
                                sTmp.Append("<br>" & vbCrLf)
                            End If

                        End If

                        ' The file path is shown in green in both the running and finished states.
                        sTmp.Append("The firmware file is: " & Web_UI_Util.HTML_StartFont("#008000") & FixPath(f) & "</font>" & vbCrLf)

                        sTmp.Append("</td>" & vbCrLf)

                        sTmp.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT, False) & Web_UI_Util.AddNBSP(1))
                        sTmp.Append("</td>" & vbCrLf)
                        sTmp.Append(Web_UI_Util.HTML_StartCell("tablecell", 2, Web_UI_Util.HTML_Align.LEFT, False) & vbCrLf)

                        Dim jb As clsJQuery.jqButton = Nothing
                        jb = New clsJQuery.jqButton("FirmwareAbort", "Abort", "DeviceUtility", True)
                        jb.toolTip = "Click this button to ABORT the firmware download that is waiting to start."
                        sTmp.Append(jb.Build)

                        jb = New clsJQuery.jqButton("FirmwareCancel", "Cancel", "DeviceUtility", True)
                        jb.toolTip = "Click this button to cancel and reset the firmware download."
                        sTmp.Append(jb.Build)

                        sTmp.Append(Web_UI_Util.AddHidden("FirmRef", zd.dvRef.ToString))

                        sTmp.Append("</td>" & vbCrLf)

                        sTmp.Append("</tr>" & vbCrLf & vbCrLf)
                    End If

                Else

                    ' With no records sent yet, the file named by Firmware_File is loaded here on
                    ' every render, so a newly uploaded file is picked up on the next page load.
                    sTmp.Append(Web_UI_Util.HTML_StartRow & vbCrLf)
                    sTmp.Append(Web_UI_Util.HTML_StartCell("tablecell", 3, Web_UI_Util.HTML_Align.LEFT, False))

                    If Not (String.IsNullOrEmpty(ft)) AndAlso Not (String.IsNullOrEmpty(ft.Trim)) Then

                        sTmp.Append("Firmware Update Status: ")
                        ' Only this not-yet-started view wraps the status in a div named
                        ' "firmwareupdatestatus".
                        sTmp.Append(PageBuilderAndMenu.clsPageBuilder.DivStart("firmwareupdatestatus", ""))
                        sTmp.Append(ft)
                        sTmp.Append(PageBuilderAndMenu.clsPageBuilder.DivEnd)
                        sTmp.Append("<br>" & vbCrLf)

                    End If

                    sTmp.Append("Click the button to choose a DIFFERENT firmware file provided by the manufacturer, to be uploaded to the device.<br>")
                    sTmp.Append("To start the transfer, press the button on the unit, then press Start.")

                    sTmp.Append(Web_UI_Util.AddNBSP(1))
                    sTmp.Append("The current file is: " & Web_UI_Util.HTML_StartFont("#008000") & FixPath(f) & "</font>" & vbCrLf)
                    sTmp.Append("<br>" & vbCrLf & vbCrLf)

                    Dim fileok As Boolean = False
                    Dim t_crc16 As Short = 0
                    ' Existence is tested on the FixPath form of the trimmed path.
                    If System.IO.File.Exists(FixPath(f.Trim)) Then

                        Try
                            ' The extension picks the loader. .hec is decrypted and then parsed as
                            ' Intel hex, .gbl is taken as raw bytes, and anything else is parsed
                            ' as an Intel hex file.
                            If f.ToLower.EndsWith(".hec") Then
                                Dim tmpfile As String = System.IO.File.ReadAllText(f)

                                ' The decryption key is the concatenation of members s1 through
                                ' s9.
                                Dim dt As String = CryptoAPI.DecryptData(tmpfile, s1 & s2 & s3 & s4 & s5 & s6 & s7 & s8 & s9, "", "")
                                Dim hexData As SortedList(Of Short, List(Of Byte)) = Zensys.Utils.Util.ReadIntelHexData(dt, 255)
                                zd.FIRMWARE_UPDATE = Zensys.Utils.Util.GetBytes(hexData, 255)

                            ElseIf f.ToLower.EndsWith(".gbl") Then
                                zd.FIRMWARE_UPDATE = System.IO.File.ReadAllBytes(f)

                            Else

                                Dim hexData As SortedList(Of Short, List(Of Byte)) = Zensys.Utils.Util.ReadIntelHexFile(FixPath(f.Trim), 255)
                                zd.FIRMWARE_UPDATE = Zensys.Utils.Util.GetBytes(hexData, 255)
                            End If

                            ' The CRC-16 is computed over the whole loaded image but is only
                            ' stored on the device if the size check below passes.
                            t_crc16 = Zensys.Utils.Util.CalcCrc16(New List(Of Byte)(zd.FIRMWARE_UPDATE))
                        Catch ex As Exception
                            ' A failed load clears the image, so fileok stays False and no Start
                            ' button is rendered. The exception message is shown in red.
                            zd.FIRMWARE_UPDATE = Nothing
                            sTmp.Append(Web_UI_Util.HTML_StartFont("#FF0000") & "<b>")
                            sTmp.Append("Error reading firmware file: " & ex.Message)
                            sTmp.Append("</b></font>")
                        End Try

                        ' Images of 200 bytes or fewer are not accepted. For example, a 150-byte
                        ' image leaves fileok False and Firmware_CRC unchanged. A 4096-byte image
                        ' stores its CRC and enables Start.
                        If zd.FIRMWARE_UPDATE IsNot Nothing AndAlso zd.FIRMWARE_UPDATE.Length > 200 Then
                            zd.Firmware_CRC = t_crc16
                            fileok = True
                        End If
                        sTmp.Append("<br>" & vbCrLf)
                    Else
                        ' A missing file resets the stored CRC to 0.
                        zd.Firmware_CRC = 0
                        sTmp.Append(Web_UI_Util.HTML_StartFont("#FF0000") & "<b>")
                        sTmp.Append("The file was not found and the update cannot proceed.")
                        sTmp.Append("</b></font>")
                    End If

                    sTmp.Append("</td>" & vbCrLf)

                    sTmp.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT, True) & wc.Build & vbCrLf)
                    sTmp.Append("</td>" & vbCrLf)
                    sTmp.Append(Web_UI_Util.HTML_StartCell("tablecell", 2, Web_UI_Util.HTML_Align.LEFT, True) & vbCrLf)

                    ' Start appears only when the file exists and loaded into an image over 200
                    ' bytes. Together with FirmRef it identifies which device to update.
                    If System.IO.File.Exists(FixPath(f.Trim)) AndAlso fileok = True Then
                        Dim jb As clsJQuery.jqButton = Nothing
                        jb = New clsJQuery.jqButton("FirmwareStart", "Start", "DeviceUtility", True)
                        jb.toolTip = "Click this button to verify the checksum with the device and start the update. Press the button on the unit first."
                        sTmp.Append(jb.Build)

                        sTmp.Append(Web_UI_Util.AddHidden("FirmRef", zd.dvRef.ToString))
                    End If

                    sTmp.Append("</td>" & vbCrLf)

                    sTmp.Append("</tr>" & vbCrLf & vbCrLf)

                End If


            End If

        Else

            ' No usable firmware report leads here, with no file chooser or buttons. A later page
            ' refresh retries the query because the report is still missing.
            sTmp.Append(Web_UI_Util.HTML_StartRow & vbCrLf)
            sTmp.Append(Web_UI_Util.HTML_StartCell("tablecell", 6, Web_UI_Util.HTML_Align.LEFT, False) & vbCrLf)

            sTmp.Append("<b>" & Web_UI_Util.HTML_StartFont("#FF0000") & vbCrLf)
            sTmp.Append("Firmware version information could NOT be retrieved. Please make sure the device is communicating and refresh this page.")
            sTmp.Append("</font></b>" & vbCrLf)

            sTmp.Append("</td>" & vbCrLf)
            sTmp.Append("</tr>" & vbCrLf & vbCrLf)
        End If

        ' The table is closed for every path that got past the opening checks.
        sTmp.Append("</table>" & vbCrLf & vbCrLf)


        Return sTmp.ToString
    End Function

#End Region

End Class

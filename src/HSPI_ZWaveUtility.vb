' Builds the HTML "Information About Node" panel for one Z-Wave device on the device utility page.
' ConfigDevice_GenInfo first gathers description and info pairs into a list of InfoList entries.
' The pairs come from the root node data, the device's own Z-Wave data, the HomeSeer device
' record, associated devices, meter support, associations, the wake-up queue, polling and neighbor
' data. It then lays the pairs out two per row in an inner table, places that table inside a
' jQuery sliding tab, and wraps the tab in a one-cell outer table. The network looked up from
' NetID only decides whether the neighbor list can be built, and the function writes "" back into
' NetID and the node name and location fields when they are Nothing.
Option Strict Off
Option Explicit On

Imports System.Xml
Imports HomeSeerAPI
Imports Scheduler
Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses
Imports ZWave_Company.ZW_Company


Partial Public Class HSPI
    Implements IPlugInAPI

#Region "Page Specific Support Functions"


    ''' <summary>
    ''' Support function for the ConfigDevice function.  Provides the General Device information
    ''' </summary>
    ''' <param name="zd">Device Object</param>
    ''' <param name="NetID">Network ID String</param>
    ''' <returns>Status String with HTML formatting</returns>
    ''' <remarks></remarks>
    Private Function ConfigDevice_GenInfo(ByRef zd As clsZWaveDevice, ByRef NetID As String) As String

        ' A missing device produces only a red error message; no table or tab is built, so callers
        ' always get a string back.
        If zd Is Nothing Then
            Return (Web_UI_Util.HTML_StartFont("#FF0000") & _
                    "ERROR - device passed to GenInfo is NOTHING</font>")
        End If

        Dim sList As System.Text.StringBuilder
        Dim deviceInfo As System.Text.StringBuilder
        Dim IL As List(Of InfoList)
        Dim oneItem As InfoList

        Dim LineToggleA As Byte
        ' Stays Nothing unless a non-blank NetID resolves through DM; it is read only in the
        ' neighbor section, to choose between "No Network Set" and the real neighbor list.
        Dim Netwk As clsZWNetwork_V3dot0
        Dim InfoTab As clsJQuery.jqSlidingTab

        deviceInfo = New System.Text.StringBuilder
        ' Entries are shown in the order they are added, so the order of the If blocks below is
        ' the order of the cells in the finished table.
        IL = New List(Of InfoList) ' Contains the array of information for each device
        sList = New System.Text.StringBuilder
        Netwk = Nothing     ' Used to check that a network is set

        ' Get the Network ID to use for API support calls
        If NetID Is Nothing Then NetID = ""
        ' NetID is ByRef, so replacing Nothing with "" is visible to the caller; the lookup uses
        ' the trimmed, upper-cased ID, so " ab " and "AB" find the same network.
        If Not String.IsNullOrEmpty(NetID.Trim()) Then Netwk = DM.Network_Get_30(NetID.Trim.ToUpper)

        ' Outer table with a single row and cell that holds the whole sliding tab; it is closed at
        ' the end of the function.
        sList.Append(HTML_StartTable())
        sList.Append(HTML_StartRow & vbCrLf)
        sList.Append(HTML_StartCell("GroupSelectCell"))

        InfoTab = New clsJQuery.jqSlidingTab("zwave_info", "deviceutility")

        ' Both titles are the same so the tab header does not change when it is opened, e.g.
        ' "Information About Node 12" in either state.
        InfoTab.tab.tabName.Unselected = "Information About Node " & zd.Node_ID.ToString
        InfoTab.tab.tabName.Selected = "Information About Node " & zd.Node_ID.ToString

        ' deviceInfo collects the inner table, which is only handed to the tab after every row has
        ' been appended.
        deviceInfo.Append(HTML_StartTable)

        '#################################################
        ' Load all of the device information
        '#################################################
        If zd.ZWData Is Nothing Then
            ' When ZWData is missing, this single error entry is the only row; every other section
            ' is skipped, even those that read only ZWRoot.
            oneItem = New InfoList
            oneItem.Description = "Device Info"
            oneItem.Info = "Error, the Z-Wave data object for this node is invalid."
            IL.Add(oneItem)
        Else

            ' Z-Wave Node, Network Information
            oneItem = New InfoList
            oneItem.Description = "Network and Node ID"
            ' HomeID and node number joined by a comma, e.g. a node 5 shows "<home id>, 5".
            oneItem.Info = zd.HomeID & ", " & zd.Node_ID.ToString
            IL.Add(oneItem)

            ' Manufacturer
            Dim lMFG As MFG
            oneItem = New InfoList
            oneItem.Description = "Manufacturer"
            ' Manufacturer_ID is cast to the MFG enum so NameLong can resolve a name using the
            ' product type and ID; the raw ID follows in hex without leading zeros, e.g. 134 shows
            ' as "(ID=0x86)".
            lMFG = CType(zd.ZWRoot.Manufacturer_ID, MFG)
            oneItem.Info = NameLong(lMFG, zd.ZWRoot.Manufacturer_Prod_Type, zd.ZWRoot.Manufacturer_Prod_ID) & " (ID=0x" & Hex(zd.ZWRoot.Manufacturer_ID) & ")"
            IL.Add(oneItem)

            ' Product Type and Product ID
            If zd.ZWRoot.Manufacturer_Prod_Type > 0 Then
                ' Product type and product ID rows appear only when the value is non-zero, so a
                ' zero is treated as not reported.
                oneItem = New InfoList
                oneItem.Description = "Product Type"
                oneItem.Info = "0x" & Hex(zd.ZWRoot.Manufacturer_Prod_Type)
                IL.Add(oneItem)
            End If
            If zd.ZWRoot.Manufacturer_Prod_ID > 0 Then
                oneItem = New InfoList
                oneItem.Description = "Product ID"
                oneItem.Info = "0x" & Hex(zd.ZWRoot.Manufacturer_Prod_ID)
                IL.Add(oneItem)
            End If

            ' Name and location rows appear only when the node lists the Node Naming command
            ' class.
            If zd.ZWRoot.CheckClass(Types.Node_Naming) Then
                ' Node Name
                oneItem = New InfoList
                oneItem.Description = "Node Name from Node"
                ' Replacing Nothing with "" writes into the node object itself, so later readers
                ' of Node_Name_Retrieved see an empty string rather than Nothing.
                If zd.ZWRoot.Node_Name_Retrieved Is Nothing Then zd.ZWRoot.Node_Name_Retrieved = ""
                If String.IsNullOrEmpty(zd.ZWRoot.Node_Name_Retrieved.Trim) Then
                    oneItem.Info = "(No Data - Use 'Settings' to Update)"
                Else
                    oneItem.Info = zd.ZWRoot.Node_Name_Retrieved
                End If
                IL.Add(oneItem)

                ' Node Location
                oneItem = New InfoList
                oneItem.Description = "Node Location from Node"
                ' Same Nothing-to-empty normalization as the name, also written back into the node
                ' object.
                If zd.ZWRoot.Node_Location_Retrieved Is Nothing Then zd.ZWRoot.Node_Location_Retrieved = ""
                If String.IsNullOrEmpty(zd.ZWRoot.Node_Location_Retrieved.Trim) Then
                    oneItem.Info = "(No Data - Use 'Settings' to Update)"
                Else
                    oneItem.Info = zd.ZWRoot.Node_Location_Retrieved
                End If
                IL.Add(oneItem)
            End If

            If zd.ZWRoot.CheckClass(Types.ZWavePlusInfo) Then
                ' A Z-Wave Plus node shows its Plus node and role types instead of the generic
                ' node type; if its Plus info has not been populated, a placeholder row is shown
                ' instead.
                If zd.ZWRoot.ZWPlusInfo.Populated_Valid Then
                    ' Z-Wave+ Node Type
                    oneItem = New InfoList
                    oneItem.Description = "Z-Wave Plus Node Type"
                    oneItem.Info = ZWave_Utils.ZWPlus_Node_Friendly(zd.ZWRoot.ZWPlusInfo.ZWP_Node_Type)
                    IL.Add(oneItem)

                    ' Z-Wave+ Role Type
                    oneItem = New InfoList
                    oneItem.Description = "Z-Wave Plus Role Type"
                    oneItem.Info = ZWave_Utils.ZWPlus_Role_Friendly(zd.ZWRoot.ZWPlusInfo.ZWP_Role_Type)
                    IL.Add(oneItem)
                Else
                    oneItem = New InfoList
                    oneItem.Description = "Z-Wave Plus"
                    ' Info text is emitted as raw HTML in the table, which is why a <br> tag can
                    ' split the message over two lines.
                    oneItem.Info = "Node is Z-Wave Plus but<br>ZW Plus Info not retrieved."
                    IL.Add(oneItem)
                End If
            Else
                ' Z-Wave Node Type
                oneItem = New InfoList
                oneItem.Description = "Node Type"
                ' Non-Plus nodes show the Node_Type enum name with underscores turned into spaces,
                ' so a name such as A_B_C is shown as "A B C".
                oneItem.Info = Replace(zd.ZWRoot.Node_Type.ToString(), "_", " ")
                IL.Add(oneItem)
            End If


            ' The HomeSeer-side rows need the HSDV record; status support and dimming are asked of
            ' it through the hs interface.
            If zd.HSDV IsNot Nothing Then

                oneItem = New InfoList
                oneItem.Description = "Supports Status"
                oneItem.Info = Util.IIf(zd.HSDV.Status_Support(hs), "Yes", "No")
                IL.Add(oneItem)


                ' The Dimmable row is added only for the two generic multilevel switch types;
                ' other node types get no Dimmable row at all.
                If zd.ZWRoot.Node_Type = GenericDevices.Types.Multilevel_Switch_Type_V2 Or zd.ZWRoot.Node_Type = GenericDevices.Types.Multilevel_Remote_Switch_Type_V2 Then
                    oneItem = New InfoList
                    oneItem.Description = "Dimmable"
                    oneItem.Info = Util.IIf(zd.HSDV.Can_Dim(hs), "Yes", "No")
                    IL.Add(oneItem)
                End If

            End If

            ' A non-zero Z-Wave library version is taken as the sign that the version report was
            ' received; otherwise a single "Not Available" row replaces every version row.
            If zd.ZWRoot.Node_Version_Info._ZWave <> 0 Then
                ' Z-Wave Library Version
                oneItem = New InfoList
                oneItem.Description = "Library Type"
                oneItem.Info = ZWave_Utils.LibraryFriendly(zd.ZWRoot.Node_Version_Info._LibType)
                IL.Add(oneItem)

                oneItem = New InfoList
                oneItem.Description = "Z-Wave Lib Version"
                Dim Ver_Str As String = ZWave_Utils.Translate_ZW_Lib(zd.ZWRoot.Node_Version_Info._ZWave)
                ' Shows the raw library number followed by its translated form in parentheses.
                oneItem.Info = zd.ZWRoot.Node_Version_Info._ZWave.ToString & " (" & Ver_Str & ")"
                IL.Add(oneItem)
                ' Application Version
                oneItem = New InfoList
                oneItem.Description = "Application Version"
                oneItem.Info = zd.ZWRoot.Node_Version_Info._AppString.ToString
                IL.Add(oneItem)

                ' Hardware Version
                If zd.ZWRoot.Node_Version_Info._Hardware <> 0 Then
                    oneItem = New InfoList
                    oneItem.Description = "Hardware Version"
                    oneItem.Info = zd.ZWRoot.Node_Version_Info._Hardware
                    IL.Add(oneItem)
                End If

                ' Firmware 0 Version
                If zd.ZWRoot.Node_Version_Info._Firm_Sub_0 <> 0 Then
                    oneItem = New InfoList
                    oneItem.Description = "Firmware 0 Version"
                    oneItem.Info = zd.ZWRoot.Node_Version_Info._Firm_Sub_0
                    IL.Add(oneItem)
                End If

                ' Firmware 1 Version
                If zd.ZWRoot.Node_Version_Info._Firm_Sub_1 <> 0 Then
                    oneItem = New InfoList
                    oneItem.Description = "Firmware 1 Version"
                    oneItem.Info = zd.ZWRoot.Node_Version_Info._Firm_Sub_1
                    IL.Add(oneItem)
                End If

                ' Firmware 2 Version
                If zd.ZWRoot.Node_Version_Info._Firm_Sub_2 <> 0 Then
                    oneItem = New InfoList
                    oneItem.Description = "Firmware 2 Version"
                    oneItem.Info = zd.ZWRoot.Node_Version_Info._Firm_Sub_2
                    IL.Add(oneItem)
                End If
            Else
                ' Do not have the Version values retrieved
                oneItem = New InfoList
                oneItem.Description = "Node Version"
                oneItem.Info = "Not Available"
                IL.Add(oneItem)
            End If


            ' Associated devices are listed only when HSDV reports at least one; each reference is
            ' resolved through DM, and references with no device or no ZWData are skipped without
            ' a row.
            If zd.HSDV IsNot Nothing AndAlso zd.HSDV.AssociatedDevices_Count(hs) > 0 Then

                Try
                    Dim AssocDev As clsZWaveDevice = Nothing

                    Dim AssocRefs() As Integer

                    AssocRefs = zd.HSDV.AssociatedDevices(hs)

                    For Each d As Integer In AssocRefs
                        AssocDev = Nothing
                        AssocDev = DM.Device_Get(d)

                        If AssocDev IsNot Nothing Then
                            If AssocDev.ZWData IsNot Nothing Then

                                oneItem = New InfoList
                                oneItem.Description = "Associated Device"

                                oneItem.Info = Util.DeviceName(AssocDev)

                                ' A command class of zero means none is set, so the class and
                                ' version lines are omitted; the channel line is checked on its
                                ' own and can still appear.
                                If CByte(AssocDev.ZWData.CommandClass) > 0 Then
                                    oneItem.Info &= "<br>" & vbCrLf & _
                                         "<b>Cmd Class: </b>" & Util.CleanZWCommandClass(AssocDev.ZWData.CommandClass)

                                    If AssocDev.ZWData.CommandClass_Version > 0 Then
                                        oneItem.Info &= "<br>" & vbCrLf & _
                                        "<b>Cmd Class Version: </b>" & AssocDev.ZWData.CommandClass_Version.ToString
                                    End If
                                End If
                                If AssocDev.ZWData.CommandClass_Instance > 0 Then
                                    oneItem.Info &= "<br>" & vbCrLf & _
                                   "<b>Channel: </b>" & AssocDev.ZWData.CommandClass_Instance.ToString
                                End If
                                IL.Add(oneItem)
                            End If
                        End If
                    Next
                Catch ex As Exception

                End Try
            End If


            ' The meter section appears only when the meter support object exists and reports
            ' itself populated.
            If zd.ZWData.Meter_Support_Obj IsNot Nothing Then
                If zd.ZWData.Meter_Support_Obj.Populated Then
                    oneItem = New InfoList
                    oneItem.Description = "Meter Type"
                    oneItem.Info = zd.ZWData.Meter_Support_Obj.Meter_Type.ToString.Replace("_", " ")
                    IL.Add(oneItem)

                    oneItem = New InfoList
                    oneItem.Description = "Meter Reset Supported"
                    ' Reset_Supported is a value whose text is shown in proper case.
                    oneItem.Info = StrConv(zd.ZWData.Meter_Support_Obj.Reset_Supported.ToString, vbProperCase)
                    IL.Add(oneItem)

                    ' sSupported holds the label text for the scale row; only this device's own
                    ' ccs_Scale is checked, so each meter type branch produces at most one label.
                    Dim sSupported As String = ""
                    Dim sScale As String = ""
                    Select Case zd.ZWData.Meter_Support_Obj.Meter_Type
                        Case METER_REPORT_METER_TYPE.Electric_meter
                            ' ccs_Scale is converted through Convert_Meter_Report_to_Support into
                            ' the electric support bit, and Scale_Supported then says whether that
                            ' scale is accumulated, instantaneous or not supported.
                            Dim ESM As ZW_METER_SUPPORTED_SCALE_electric_bit = CType(Util.Convert_Meter_Report_to_Support(zd.ZWData.Meter_Support_Obj.Meter_Type, zd.ZWData.ccs_Scale), ZW_METER_SUPPORTED_SCALE_electric_bit)
                            Dim MS As ZW_METER_SCALE_SUPPORTED_VALUES = zd.ZWData.Meter_Support_Obj.Scale_Supported(ESM)
                            ' An unsupported scale jumps to the label at the end of this Case
                            ' block, leaving sScale and sSupported empty; the "Supported Meter
                            ' Scales" row is still added below, with empty info.
                            If MS = ZW_METER_SCALE_SUPPORTED_VALUES.NOT_SUPPORTED Then
                                GoTo Next_Part
                            End If
                            sScale = ""
                            ' The label pairs the support kind with the unit, e.g. ELECTRIC_kWh
                            ' reported as ACCUMULATED gives "Accumulated kWh"; any other support
                            ' value leaves sScale empty.
                            Select Case ESM
                                Case ZW_METER_SUPPORTED_SCALE_electric_bit.ELECTRIC_kVAh
                                    If (MS = ZW_METER_SCALE_SUPPORTED_VALUES.ACCUMULATED) Then
                                        sScale = "Accumulated kVAh"
                                    ElseIf (MS = ZW_METER_SCALE_SUPPORTED_VALUES.INSTANT) Then
                                        sScale = "Instantaneous kVAh"
                                    End If
                                Case ZW_METER_SUPPORTED_SCALE_electric_bit.ELECTRIC_kWh
                                    If (MS = ZW_METER_SCALE_SUPPORTED_VALUES.ACCUMULATED) Then
                                        sScale = "Accumulated kWh"
                                    ElseIf (MS = ZW_METER_SCALE_SUPPORTED_VALUES.INSTANT) Then
                                        sScale = "Instantaneous kWh"
                                    End If
                                Case ZW_METER_SUPPORTED_SCALE_electric_bit.ELECTRIC_Pulse
                                    If (MS = ZW_METER_SCALE_SUPPORTED_VALUES.ACCUMULATED) Then
                                        sScale = "Accumulated Pulse Count"
                                    ElseIf (MS = ZW_METER_SCALE_SUPPORTED_VALUES.INSTANT) Then
                                        sScale = "Instantaneous Pulse Count"
                                    End If
                                Case ZW_METER_SUPPORTED_SCALE_electric_bit.ELECTRIC_W
                                    If (MS = ZW_METER_SCALE_SUPPORTED_VALUES.ACCUMULATED) Then
                                        sScale = "Accumulated Watts"
                                    ElseIf (MS = ZW_METER_SCALE_SUPPORTED_VALUES.INSTANT) Then
                                        sScale = "Instantaneous Watts"
                                    End If
                                Case ZW_METER_SUPPORTED_SCALE_electric_bit.ELECTRIC_V
                                    If (MS = ZW_METER_SCALE_SUPPORTED_VALUES.ACCUMULATED) Then
                                        sScale = "Accumulated Volts"
                                    ElseIf (MS = ZW_METER_SCALE_SUPPORTED_VALUES.INSTANT) Then
                                        sScale = "Instantaneous Volts"
                                    End If
                                Case ZW_METER_SUPPORTED_SCALE_electric_bit.ELECTRIC_A
                                    If (MS = ZW_METER_SCALE_SUPPORTED_VALUES.ACCUMULATED) Then
                                        sScale = "Accumulated Amperes"
                                    ElseIf (MS = ZW_METER_SCALE_SUPPORTED_VALUES.INSTANT) Then
                                        sScale = "Instantaneous Amperes"
                                    End If
                                Case ZW_METER_SUPPORTED_SCALE_electric_bit.ELECTRIC_PF
                                    If (MS = ZW_METER_SCALE_SUPPORTED_VALUES.ACCUMULATED) Then
                                        sScale = "Accumulated Power Factor"
                                    ElseIf (MS = ZW_METER_SCALE_SUPPORTED_VALUES.INSTANT) Then
                                        sScale = "Instantaneous Power Factor"
                                    End If
                            End Select
                            If (sScale Is Nothing) Then sScale = ""
                            ' A non-empty label either starts sSupported or is appended after a
                            ' comma, e.g. "Accumulated kWh" then "Instantaneous Watts" would read
                            ' "Accumulated kWh, Instantaneous Watts".
                            If Not String.IsNullOrEmpty(sScale.Trim) Then
                                If (String.IsNullOrEmpty(sSupported.Trim)) Then
                                    sSupported = sScale
                                Else
                                    sSupported = sSupported + ", " & sScale
                                End If
                            End If
Next_Part:
                        Case METER_REPORT_METER_TYPE.Gas_meter
                            ' Gas meters follow the same pattern as electric meters but use the
                            ' gas support bits, covering cubic feet, cubic meters and pulse count.
                            Dim ESM As ZW_METER_SUPPORTED_SCALE_gas_bit = CType(Util.Convert_Meter_Report_to_Support(zd.ZWData.Meter_Support_Obj.Meter_Type, zd.ZWData.ccs_Scale), ZW_METER_SUPPORTED_SCALE_gas_bit)
                            Dim MS As ZW_METER_SCALE_SUPPORTED_VALUES = zd.ZWData.Meter_Support_Obj.Scale_Supported(ESM)
                            If MS = ZW_METER_SCALE_SUPPORTED_VALUES.NOT_SUPPORTED Then
                                GoTo Next_Part2
                            End If
                            sScale = ""
                            Select Case ESM
                                Case ZW_METER_SUPPORTED_SCALE_gas_bit.GAS_cuF
                                    If (MS = ZW_METER_SCALE_SUPPORTED_VALUES.ACCUMULATED) Then
                                        sScale = "Accumulated cuFeet"
                                    ElseIf (MS = ZW_METER_SCALE_SUPPORTED_VALUES.INSTANT) Then
                                        sScale = "Instantaneous cuFeet"
                                    End If
                                Case ZW_METER_SUPPORTED_SCALE_gas_bit.GAS_cuM
                                    If (MS = ZW_METER_SCALE_SUPPORTED_VALUES.ACCUMULATED) Then
                                        sScale = "Accumulated cuMeter"
                                    ElseIf (MS = ZW_METER_SCALE_SUPPORTED_VALUES.INSTANT) Then
                                        sScale = "Instantaneous cuMeter"
                                    End If
                                Case ZW_METER_SUPPORTED_SCALE_gas_bit.GAS_Pulse
                                    If (MS = ZW_METER_SCALE_SUPPORTED_VALUES.ACCUMULATED) Then
                                        sScale = "Accumulated Pulse Count"
                                    ElseIf (MS = ZW_METER_SCALE_SUPPORTED_VALUES.INSTANT) Then
                                        sScale = "Instantaneous Pulse Count"
                                    End If
                            End Select
                            If (sScale Is Nothing) Then sScale = ""
                            If Not String.IsNullOrEmpty(sScale.Trim) Then
                                If (String.IsNullOrEmpty(sSupported.Trim)) Then
                                    sSupported = sScale
                                Else
                                    sSupported = sSupported + ", " & sScale
                                End If
                            End If
Next_Part2:
                        Case METER_REPORT_METER_TYPE.Water_meter
                            ' Water meters follow the same pattern and add US gallons to the cubic
                            ' feet, cubic meter and pulse choices.
                            Dim ESM As ZW_METER_SUPPORTED_SCALE_water_bit = CType(Util.Convert_Meter_Report_to_Support(zd.ZWData.Meter_Support_Obj.Meter_Type, zd.ZWData.ccs_Scale), ZW_METER_SUPPORTED_SCALE_water_bit)
                            Dim MS As ZW_METER_SCALE_SUPPORTED_VALUES = zd.ZWData.Meter_Support_Obj.Scale_Supported(ESM)
                            If MS = ZW_METER_SCALE_SUPPORTED_VALUES.NOT_SUPPORTED Then
                                GoTo Next_Part3
                            End If
                            sScale = ""
                            Select Case ESM
                                Case ZW_METER_SUPPORTED_SCALE_water_bit.WATER_cuF
                                    If (MS = ZW_METER_SCALE_SUPPORTED_VALUES.ACCUMULATED) Then
                                        sScale = "Accumulated cuFeet"
                                    ElseIf (MS = ZW_METER_SCALE_SUPPORTED_VALUES.INSTANT) Then
                                        sScale = "Instantaneous cuFeet"
                                    End If
                                Case ZW_METER_SUPPORTED_SCALE_water_bit.WATER_cuM
                                    If (MS = ZW_METER_SCALE_SUPPORTED_VALUES.ACCUMULATED) Then
                                        sScale = "Accumulated cuMeter"
                                    ElseIf (MS = ZW_METER_SCALE_SUPPORTED_VALUES.INSTANT) Then
                                        sScale = "Instantaneous cuMeter"
                                    End If
                                Case ZW_METER_SUPPORTED_SCALE_water_bit.WATER_Pulse
                                    If (MS = ZW_METER_SCALE_SUPPORTED_VALUES.ACCUMULATED) Then
                                        sScale = "Accumulated Pulse Count"
                                    ElseIf (MS = ZW_METER_SCALE_SUPPORTED_VALUES.INSTANT) Then
                                        sScale = "Instantaneous Pulse Count"
                                    End If
                                Case ZW_METER_SUPPORTED_SCALE_water_bit.WATER_USGal
                                    If (MS = ZW_METER_SCALE_SUPPORTED_VALUES.ACCUMULATED) Then
                                        sScale = "Accumulated Gallons"
                                    ElseIf (MS = ZW_METER_SCALE_SUPPORTED_VALUES.INSTANT) Then
                                        sScale = "Instantaneous Gallons"
                                    End If
                            End Select
                            If (sScale Is Nothing) Then sScale = ""
                            If Not String.IsNullOrEmpty(sScale.Trim) Then
                                If (String.IsNullOrEmpty(sSupported.Trim)) Then
                                    sSupported = sScale
                                Else
                                    sSupported = sSupported + ", " & sScale
                                End If
                            End If
Next_Part3:
                    End Select

                    ' Added for every populated meter, including meter types matched by no Case
                    ' above, in which case the info is empty.
                    oneItem = New InfoList
                    oneItem.Description = "Supported Meter Scales"
                    oneItem.Info = sSupported
                    IL.Add(oneItem)

                End If
            End If


            ' Display information about the class

            ' Scene Button Information
            If zd.ZWData.CommandClass = Types.Scene_Controller_Conf Then
                ' The scene button is shown only for Scene Controller Configuration devices with a
                ' button number above zero.
                If zd.ZWData.Scene_Button > 0 Then
                    oneItem = New InfoList
                    oneItem.Description = "Scene Activation Button"
                    oneItem.Info = zd.ZWData.Scene_Button.ToString
                    IL.Add(oneItem)
                End If
            End If


            ' Multichannel Instance
            If zd.CHILD = True Then
                ' The instance row appears only for child devices with an instance above zero.
                If zd.ZWData.CommandClass_Instance > 0 Then
                    oneItem = New InfoList
                    oneItem.Description = "Command Class Instance"
                    oneItem.Info = zd.ZWData.CommandClass_Instance.ToString
                    IL.Add(oneItem)
                End If
            End If


            If zd.ZWRoot.CheckClass(Types.Firmware_Update_Md) Then

                ' Firmware Updating Class Information
                If zd.ZWRoot IsNot Nothing Then
                    ' The Firmware Update class version is read from the network's record for this
                    ' node; zero is treated as unknown, so no row is added.
                    Dim MyCCVersion As Byte = zd.API.MyNetwork.CCVersion(zd.Node_ID, Types.Firmware_Update_Md)
                    If MyCCVersion > 0 Then
                        oneItem = New InfoList
                        ' The <br> splits the long label over two lines in the description cell.
                        oneItem.Description = "Firmware Update<br>" & vbCrLf & _
                            "Command Class Version"
                        oneItem.Info = MyCCVersion.ToString
                        IL.Add(oneItem)
                    End If
                End If

            End If


            ' Command Class Information
            If CByte(zd.ZWData.CommandClass) > 0 Then
                ' Command class and its version are shown together, and only when a class is set.
                oneItem = New InfoList
                oneItem.Description = "Command Class"
                oneItem.Info = Util.CleanZWCommandClass(zd.ZWData.CommandClass)
                IL.Add(oneItem)
                oneItem = New InfoList
                oneItem.Description = "Command Class Version"
                oneItem.Info = zd.ZWData.CommandClass_Version.ToString
                IL.Add(oneItem)
            End If

            ' Type Index for Command Class
            If zd.ZWData.ccs_Type > 0 Then
                ' Type, sub-type and scale indexes are each shown only when above zero, so an
                ' index of zero never gets a row.
                oneItem = New InfoList
                oneItem.Description = "Command Class Type"
                oneItem.Info = zd.ZWData.ccs_Type.ToString
                IL.Add(oneItem)
            End If

            ' SubType Index for Command Class
            If zd.ZWData.ccs_SubType > 0 Then
                oneItem = New InfoList
                oneItem.Description = "Command Class Sub-Type"
                oneItem.Info = zd.ZWData.ccs_SubType.ToString
                IL.Add(oneItem)
            End If

            ' CCS_Scale - always start at 0
            If zd.ZWData.ccs_Scale > 0 Then
                oneItem = New InfoList
                oneItem.Description = "Command Class Scale Type"
                oneItem.Info = zd.ZWData.ccs_Scale.ToString
                IL.Add(oneItem)
            End If

            ' AssociationGroup Information

            If zd.PARENT Then
                If zd.ZWRoot.Associations.AssGroupList IsNot Nothing Then
                    ' Association rows appear only on the parent device, and only when the node
                    ' reported at least one group.
                    If zd.ZWRoot.Associations.Num_Ass_Groups_Reported > 0 Then
                        oneItem = New InfoList
                        oneItem.Description = "Association Groups"
                        ' A reported count of 255 is replaced by the number of groups actually
                        ' added, e.g. reported 255 with 4 added shows "(4) = " followed by the
                        ' group list string.
                        If zd.ZWRoot.Associations.Num_Ass_Groups_Reported = 255 Then
                            oneItem.Info = "(" & zd.ZWRoot.Associations.Num_Ass_Groups_Added.ToString & ") = " & zd.ZWRoot.Associations.AssGroupListString
                        Else
                            oneItem.Info = "(" & zd.ZWRoot.Associations.Num_Ass_Groups_Reported.ToString & ") = " & zd.ZWRoot.Associations.AssGroupListString
                        End If
                        IL.Add(oneItem)

                        Dim Ass As Class_NoObfuscation.clsAssInformationV3.clsAssDetailMultiV2 = Nothing
                        ' One row per group; a group with no detail object is skipped, so the
                        ' number of rows can be smaller than the group count shown above.
                        For Each LoopGroup As Byte In zd.ZWRoot.Associations.AssGroupList
                            Ass = zd.ZWRoot.Associations(LoopGroup)

                            If Ass Is Nothing Then Continue For


                            oneItem = New InfoList
                            oneItem.Description = "Association Group " & LoopGroup.ToString
                            oneItem.Info = "Max=" & Ass.MaxThisGroup.ToString
                            ' bFirst puts "Nodes=" before only the first node, e.g. a group with
                            ' max 5 holding nodes 1 and 3 shows "Max=5, Nodes=1, 3", and a group
                            ' with no nodes shows "Max=5, Currently Empty".
                            Dim bFirst As Boolean = True
                            If Ass.Associations IsNot Nothing AndAlso Ass.Associations.Count > 0 Then
                                For Each NodeCopy As Class_NoObfuscation.AssNodeEnd In Ass.Associations
                                    If bFirst Then
                                        bFirst = False
                                        oneItem.Info &= ", Nodes=" & NodeCopy.Node.ToString
                                    Else
                                        oneItem.Info &= ", " & NodeCopy.Node.ToString
                                    End If
                                Next
                            Else
                                oneItem.Info &= ", Currently Empty"
                            End If
                            IL.Add(oneItem)

                        Next

                    End If
                End If
            End If


            ' Wake-Up Queue Information
            If Not ZWave_Utils.IsListener(zd) Then
                ' Only non-listening devices get wake-up rows; the parent shows its queue size,
                ' while a child only points the user to the root device.
                If zd.PARENT Then
                    If zd.ZWRoot.WakeUp_CQ IsNot Nothing Then
                        If zd.ZWRoot.WakeUp_CQ.Count > 0 Then
                            oneItem = New InfoList
                            oneItem.Description = "Wake-Up Queue Size and First Item"
                            Dim FirstItem As clsWakeUp_Queue_Item = Nothing
                            ' The head item is read to name the first queued command; if it cannot
                            ' be read as a queue item, only the count is shown.
                            FirstItem = CType(zd.ZWRoot.WakeUp_CQ.Peek(), clsWakeUp_Queue_Item)
                            If FirstItem Is Nothing Then
                                oneItem.Info = zd.ZWRoot.WakeUp_CQ.Count.ToString & " Items in the Queue"
                            Else
                                oneItem.Info = zd.ZWRoot.WakeUp_CQ.Count.ToString & " Items in Queue, First is " & Util.Wakeup_Command_Name(FirstItem)
                            End If
                            IL.Add(oneItem)
                        End If
                    End If
                Else
                    oneItem = New InfoList
                    oneItem.Description = "Wake-Up Queue Information"
                    oneItem.Info = "View Wake-Up Queue info in the Root device"
                    IL.Add(oneItem)
                End If
            End If


            ' Polling Information
            If zd.ZWData.PollRate > 0 Then
                ' Only polled devices, those with PollRate above zero, get this row.
                oneItem = New InfoList
                oneItem.Description = "Next Poll Time and Failures"
                Dim NextTime As DateTime = System.DateTime.Now
                ' The next poll time is now plus PollCounter seconds, e.g. PollCounter 90 at
                ' 10:00:00 shows 10:01 in short time format, followed by " / " and the failure
                ' count.
                NextTime = NextTime.AddSeconds(zd.ZWData.PollCounter)
                oneItem.Info = NextTime.ToShortTimeString & " / " & zd.ZWData.Poll_Failures.ToString
                IL.Add(oneItem)
            End If

            ' Neighbor Information
            If zd.ZWRoot.Neighbor_Info IsNot Nothing Then
                ' Neighbor rows need a non-empty neighbor list; the list itself is built only when
                ' a network was found, and any failure while building it becomes an error message.
                If zd.ZWRoot.Neighbor_Info.Count > 0 Then
                    oneItem = New InfoList
                    oneItem.Description = "Neighboring Nodes"
                    If Netwk Is Nothing Then
                        oneItem.Info = "No Network Set"
                    Else
                        Try
                            oneItem.Info = zd.API.App.Get_Neighbor_List(zd, False)
                        Catch ex As Exception
                            oneItem.Info = "Error, not available at this time."
                        End Try
                    End If
                    IL.Add(oneItem)

                    oneItem = New InfoList
                    oneItem.Description = "Neighbor Info Updated"
                    ' DateTime.MinValue marks neighbor info that has never been updated, so
                    ' "Never" is shown instead of a date.
                    If zd.ZWRoot.Neighbor_Info_Updated <> DateTime.MinValue Then
                        oneItem.Info = zd.ZWRoot.Neighbor_Info_Updated.ToShortDateString & " " & zd.ZWRoot.Neighbor_Info_Updated.ToShortTimeString
                    Else
                        oneItem.Info = "Never"
                    End If
                    IL.Add(oneItem)
                End If
            End If

        End If

        ' Ctr is the next IL index to read; each row consumes up to two entries.
        Dim Ctr As Integer = 0

        'For Alternating cell background colors
        LineToggleA = 0

        ' IL is filled with all our data. 
        ' Fill in the HTML table with IL

        If IL.Count > 0 Then
TopOfLoop:
            Dim LeftItem As InfoList
            Dim RightItem As InfoList

            ' Entries are taken left then right, e.g. five entries give rows (0,1), (2,3) and (4,
            ' blank): after entry 4, Ctr becomes 5, which is past the last index 4, so the right
            ' half is padded.
            LeftItem = IL.Item(Ctr)
            Ctr += 1

            If Ctr > IL.Count - 1 Then
                ' The padding entry uses a non-breaking space so the empty right-hand cells still
                ' render.
                RightItem = New InfoList
                RightItem.Description = AddNBSP(1)
                RightItem.Info = AddNBSP(1)
            Else
                RightItem = IL.Item(Ctr)
                Ctr += 1
            End If


            deviceInfo.Append(HTML_StartRow & vbCrLf)
            ' Each row holds four cells: left label, left info, right label and right info; labels
            ' are bolded and Info is appended as raw HTML.
            deviceInfo.Append(HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT, True))
            deviceInfo.Append("<b>" & LeftItem.Description & "</b>")
            deviceInfo.Append("</td>" & vbCrLf)

            deviceInfo.Append(HTML_StartCell("tablecell", 3, Web_UI_Util.HTML_Align.LEFT, False))
            deviceInfo.Append(LeftItem.Info)
            deviceInfo.Append("</td>" & vbCrLf)

            deviceInfo.Append(HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT, True))
            deviceInfo.Append("<b>" & RightItem.Description & "</b>")
            deviceInfo.Append("</td>" & vbCrLf)

            deviceInfo.Append(HTML_StartCell("tablecell", 3, Web_UI_Util.HTML_Align.LEFT, False))
            deviceInfo.Append(RightItem.Info)
            deviceInfo.Append("</td>" & vbCrLf)

            deviceInfo.Append("</tr>" & vbCrLf & vbCrLf)

            LineToggleA = LineToggleA Xor 1

            ' Loops until every entry has been placed; with an odd count the padded row ends the
            ' loop because Ctr is then past the last index.
            If Ctr <= IL.Count - 1 Then GoTo TopOfLoop

        End If

        ' Closes the inner table before it becomes the tab's content; Build then produces the tab
        ' markup, which goes into the outer cell.
        deviceInfo.Append("</table>" & vbCrLf & vbCrLf)

        InfoTab.tab.AddContent(deviceInfo.ToString)

        sList.Append(InfoTab.Build)

        ' Closes the outer cell, row and table opened at the start.
        sList.Append("</td>")
        sList.Append("</tr>" & vbCrLf)
        sList.Append("</table>" & vbCrLf)

        Return sList.ToString

    End Function

#End Region

End Class

' Turns Z-Wave scan results and network tables into text reports, stored HomeSeer data, radio
' commands and class counts. Devices_XX_DumpInfo walks colDevicesCreate and builds one block of
' report lines per node from the node's scan record and the per-node class tables of MyNetwork().
' When gDebugLog is set, it writes those lines to a text file. Its root/non-root line comes from
' the clsDevicesInfo overload of Count_Device_Command_Classes, which feeds the network-based
' overload, which in turn filters each class through Valid_Device_Command_Class.
' Devices_98_SaveHSDeviceData copies a device's root and data fields into its plug-in extra data
' through SPD and ZWCConvert. The remaining routines send SWITCH_ALL frames, run the network-key
' exchange with a secure node, and create value/graphic pairs that are missing.
Option Strict Off
Option Explicit On

Imports System
Imports System.IO
Imports Scheduler
Imports HomeSeerAPI
Imports Enums = Zensys.ZWave.Enums
Imports System.Collections.Generic
Imports Zensys.ZWave.CommandClasses
Imports Zensys.ZWave.Enums.Binary
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Web.Script.Serialization
Imports Constants = Scheduler.Constants
Imports Zensys.ZWave
Imports ZUpdate.ZWave_Utils


Partial Class clsZwave


#Region "Dump all info to the devices collection"

    ''' <summary>
    ''' Reports are built in memory for every record, but they reach disk only when gDebugLog is on;
    ''' otherwise the collected lines are dropped when the method ends. Res only receives the "no
    ''' node information" message.
    ''' </summary>
    Friend Sub Devices_XX_DumpInfo(Optional ByRef Res As ControllerFunction = Nothing)

        ' An empty or missing scan collection is reported through Res, whereas a missing network
        ' on the next check exits without any message.
        If colDevicesCreate Is Nothing OrElse colDevicesCreate.Count < 1 Then
            Util.LogInfo("There is no node information in the device scan collection to process.", Res, "")
            Exit Sub
        End If

        ' MyNetwork() is queried again for each node below, so this check only covers the state at
        ' entry.
        If MyNetwork() Is Nothing Then Exit Sub

        Dim s2 As List(Of String) = Nothing

        ' Collection of strings to log to a file so the user can view...
        Dim colData As New List(Of List(Of String))

        ' Each record produces its own list of lines, and null entries are skipped through the
        ' Continue_pX label because the loop has no Continue For.
        For Each CD As clsDevicesInfo In colDevicesCreate
            If CD Is Nothing Then GoTo Continue_pX

            s2 = New List(Of String)
            s2.Add(" ")

            s2.Add(" ========================= Node " & CD.Node_ID.ToString & " ============================")

            ' The "is called" part is added only when a HomeSeer device was matched, so a node
            ' that was found but never matched shows just "FOUND".
            s2.Add("Z-Wave Device is " & Util.IIf(CD.Found, "FOUND", "NOT Found") & Util.IIf(CD.FoundDevice IsNot Nothing, " and is called " & DeviceName(CD.FoundDevice), ""))

            s2.Add("Generic Type = " & GenericTypeName(CD.ZWRoot.GenericType))
            s2.Add("Basic Type = " & BasicTypeName(CD.ZWRoot.BasicType))
            s2.Add("Specific Type = " & SpecificTypeName(CD.ZWRoot.GenericType, CD.ZWRoot.SpecificType))
            s2.Add("Capabilities=0x" & Hex(CD.ZWRoot.Capability))
            s2.Add("Security=0x" & Hex(CD.ZWRoot.Security))

            ' Manufacturer and product values are shown both as text and as hex, so an ID of 0x86
            ' appears as its name followed by "(0x86)".
            s2.Add("Manufacturer = " & MfgIDToString(CD.Manufacturer_ID) & " (0x" & Hex(CD.Manufacturer_ID) & ")" & ", Type 0x" & Hex(CD.Manufacturer_Prod_Type) & ", ID 0x" & Hex(CD.Manufacturer_Prod_ID))

            Dim colP As List(Of ZWave_Company.ZWProductData.ZWProductData) = Nothing
            ' Nothing adds no product lines at all, while an empty list adds the "does NOT match"
            ' line instead.
            colP = clsZWaveProductIS.GetAll(CD)
            If colP IsNot Nothing Then
                If colP.Count > 0 Then
                    For Each PDLoop As ZWave_Company.ZWProductData.ZWProductData In colP
                        ' Null product fields are replaced with empty strings on the returned
                        ' objects themselves, so the concatenation and the Trim call below cannot
                        ' fail on Nothing.
                        If PDLoop.Product_Frequency Is Nothing Then PDLoop.Product_Frequency = ""
                        If PDLoop.Product_Name Is Nothing Then PDLoop.Product_Name = ""
                        If PDLoop.Product_SKU Is Nothing Then PDLoop.Product_SKU = ""
                        If PDLoop.Cert_ID Is Nothing Then PDLoop.Cert_ID = ""

                        s2.Add(".... Product is " & PDLoop.Product_SKU & " = " & PDLoop.Product_Name & " (" & PDLoop.Product_Frequency.Trim & ")" & " Cert=" & PDLoop.Cert_ID)

                    Next
                Else
                    s2.Add("Manufacturer information does NOT match any certified or known products.")
                End If
            End If

            ' Channel status reports the endpoint count, and Instance status reports the instance
            ' count together with the class name minus its COMMAND_CLASS_ prefix; any other status
            ' adds no line.
            If CD.Multi_Channel = ZW_ConstantsEnums.Multi_Channel_Status.Channel Then
                s2.Add("Supports Multi-CHANNEL and has " & CD.Multi_Channel_Endpoints.ToString & " Endpoints.")
            ElseIf CD.Multi_Channel = ZW_ConstantsEnums.Multi_Channel_Status.Instance Then
                s2.Add("Supports Multi-INSTANCE and has " & CD.Multi_Instance_Info.MICCCount.ToString & " instances of " & CD.Multi_Instance_Info.MICC.ToString.Replace("COMMAND_CLASS_", ""))
            End If

            ' The four class tables are each listed only when non-null and non-empty, one line per
            ' class with its Supported/Controlled and Secure label.
            If MyNetwork().Classes_Present(CD.Node_ID) Then
                s2.Add("Classes are Present:")

                If MyNetwork().Classes_Supported(CD.Node_ID) IsNot Nothing Then
                    If MyNetwork().Classes_Supported(CD.Node_ID).Count > 0 Then
                        For Each aClss As Zensys.ZWave.CommandClasses.Types In MyNetwork().Classes_Supported(CD.Node_ID)
                            s2.Add(".........." & "Supported: " & aClss.ToString)
                        Next
                    End If
                End If

                If MyNetwork().Classes_Supported_Secure(CD.Node_ID) IsNot Nothing Then
                    If MyNetwork().Classes_Supported_Secure(CD.Node_ID).Count > 0 Then
                        For Each aClss As Zensys.ZWave.CommandClasses.Types In MyNetwork().Classes_Supported_Secure(CD.Node_ID)
                            s2.Add(".........." & "Supported Secure: " & aClss.ToString)
                        Next
                    End If
                End If

                If MyNetwork().Classes_Controlled(CD.Node_ID) IsNot Nothing Then
                    If MyNetwork().Classes_Controlled(CD.Node_ID).Count > 0 Then
                        For Each aClss As Zensys.ZWave.CommandClasses.Types In MyNetwork().Classes_Controlled(CD.Node_ID)
                            s2.Add(".........." & "Controlled: " & aClss.ToString)
                        Next
                    End If
                End If

                If MyNetwork().Classes_Controlled_Secure(CD.Node_ID) IsNot Nothing Then
                    If MyNetwork().Classes_Controlled_Secure(CD.Node_ID).Count > 0 Then
                        For Each aClss As Zensys.ZWave.CommandClasses.Types In MyNetwork().Classes_Controlled_Secure(CD.Node_ID)
                            s2.Add(".........." & "Controlled Secure: " & aClss.ToString)
                        Next
                    End If
                End If

            Else
                s2.Add("Classes are NOT Present")

            End If

            s2.Add("HomeID = " & CD.ZWRoot.HomeID)

            s2.Add("Version = " & CD.ZWRoot.Version)

            ' Highest_Ass_Group is reported only when the node has answered with group limits.
            If CD.Got_Assoc_Group_Limits Then
                s2.Add("Reports that it has association group limits, with a max of " & CD.Associations.Highest_Ass_Group.ToString)
            End If

            If CD.Associations.Num_Ass_Groups_Added > 0 Then
                Dim s As String = ""
                ' The first group number is written without a separator and later ones get ", ",
                ' so groups 1, 2 and 3 produce "1, 2, 3".
                For Each BB As Byte In CD.Associations.AssGroupList
                    If String.IsNullOrEmpty(s.Trim) Then
                        s = BB.ToString
                    Else
                        s &= ", " & BB.ToString
                    End If
                Next
                s2.Add("Has Association Groups: " & s)

            Else
                s2.Add("No Association Groups")

            End If

            ' A second pass over the same groups lists the member nodes of each group, one line
            ' per group.
            Dim assend() As Class_NoObfuscation.AssNodeEnd = Nothing
            If CD.Associations IsNot Nothing Then
                If CD.Associations.Num_Ass_Groups_Added > 0 Then
                    s2.Add("Has The Following Associations:")

                    Dim s As String = ""
                    ' Each group line starts as "Group N = ", so the trailing " = " shows that no
                    ' node has been added to it yet.
                    For Each B As Byte In CD.Associations.AssGroupList
                        s = ".........." & "Group " & B.ToString & " = "
                        assend = CD.Associations.AssGroup_GetAssociations(B)
                        If assend IsNot Nothing Then
                            If assend.Count > 0 Then
                                For Each aEnd As Class_NoObfuscation.AssNodeEnd In assend
                                    ' With members 1 and 5 in group 2, the line becomes "Group 2 =
                                    ' 1, 5". A null result from AssGroup_GetAssociations leaves it
                                    ' as "Group 2 = ".
                                    If s.EndsWith(" = ") Then
                                        s &= aEnd.Node.ToString
                                    Else
                                        s &= ", " & aEnd.Node.ToString
                                    End If
                                Next

                            Else
                                s &= "Has no nodes"

                            End If
                        End If
                        s2.Add(s)

                    Next

                Else

                    s2.Add("Has NO Associations Data")

                End If
            End If


            ' Meter scales are shown only when a meter-support object was captured during the
            ' scan.
            If CD.Meter_Support_Obj IsNot Nothing Then
                s2.Add("Has METER Capabilities:")
                Dim s As String = ""
                s &= "Meter=" & CD.Meter_Support_Obj.Meter_Type.ToString
                s &= " Reset=" & CD.Meter_Support_Obj.Reset_Supported.ToString
                s &= " Scale Supp="
                ' Scale_Supported is indexed by single-bit masks, so y counts bit positions 0 to 7
                ' and the mask doubles each step: y=3 gives 8, y=7 gives 128.
                For y As Byte = 0 To 7
                    Dim bt As Byte = CByte(2 ^ y)
                    Dim sc As String = CD.Meter_Support_Obj.Scale_Supported(bt).ToString
                    If y = 0 Then
                        ' Scales whose value text is NOT_SUPPORTED, in any letter case, are left
                        ' out, and the remaining ones are listed as "position=value".
                        If sc.ToUpper <> "NOT_SUPPORTED" Then
                            s &= y.ToString & "=" & sc
                        End If
                    Else
                        If sc.ToUpper <> "NOT_SUPPORTED" Then
                            s &= ", " & y.ToString & "=" & sc
                        End If
                    End If
                Next
                s2.Add(s)
            End If

            ' Each child class record gets its own block between "++++" rules, and null records
            ' jump to Continue_ChildList.
            Dim ccs As List(Of clsZWaveDataV3dot0) = CD.ChildClasses

            If ccs IsNot Nothing Then
                If ccs.Count > 0 Then
                    For Each zw As clsZWaveDataV3dot0 In ccs
                        If zw Is Nothing Then GoTo Continue_ChildList
                        s2.Add("        ++++++++++++++++++++++++++")

                        ' Endpoint, Type, SubType and Scale are printed only when they are above
                        ' zero, but Ver is always printed. For example, instance 2 with version 3
                        ' reads "<class> EndPoint=2 Ver=3".
                        Dim s As String = zw.CommandClass.ToString.Replace("COMMAND_CLASS_", "")
                        If zw.CommandClass_Instance > 0 Then
                            s &= " EndPoint=" & zw.CommandClass_Instance.ToString
                        End If

                        s &= " Ver=" & zw.CommandClass_Version.ToString
                        If zw.ccs_Type > 0 Then
                            s &= " Type=" & zw.ccs_Type.ToString
                        End If
                        If zw.ccs_SubType > 0 Then
                            s &= " SubType=" & zw.ccs_SubType.ToString
                        End If
                        If zw.ccs_Scale > 0 Then
                            s &= " Scale=" & zw.ccs_Scale.ToString
                        End If
                        s2.Add(s)

                        ' s is reset to the eight-space indent after each emitted line, so every
                        ' optional detail line starts fresh.
                        s = "        "
                        If zw.Scene_Button > 0 Then
                            s &= "Scene Button=" & zw.Scene_Button.ToString
                            s2.Add(s)
                            s = "        "
                        End If

                        If zw.Support_Byte IsNot Nothing Then
                            If zw.Support_Byte.Length > 0 Then
                                s &= "Support Bytes=" & ZWaveAPI.Debug_Frame(zw.Support_Byte)
                                s2.Add(s)

                                s = "        "
                            End If
                        End If

                        ' Wake-up values come from the node record, not from the child record, so
                        ' the same wake-up line repeats in every child block when Maximum_Time is
                        ' above zero.
                        If CD.WakeUp_Support.Maximum_Time > 0 Then
                            s &= "Wake Up Min=" & CD.WakeUp_Support.Minimum_Time.ToString & ", Max=" & CD.WakeUp_Support.Maximum_Time.ToString & ", Default=" & CD.WakeUp_Support.Default_Time.ToString & ", Interval=" & CD.WakeUp_Support.Interval_Time.ToString & ", VALID=" & CD.WakeUp_Support.ValidData.ToString
                            s2.Add(s)
                            s = "        "

                        End If


                        s2.Add("        ++++++++++++++++++++++++++")
Continue_ChildList:
                    Next
                Else
                    s2.Add(" -- No Child Class Records --")

                End If

            End If

            ' Or evaluates both sides, so the class count and ChildClassesCount are always both
            ' computed; either one above 1 marks the node as a root device.
            If Count_Device_Command_Classes(CD) > 1 Or CD.ChildClassesCount > 1 Then
                s2.Add(" *** ROOT DEVICE ***")

            Else
                s2.Add(" *** non-root device ***")

            End If

            s2.Add(" --- --- --- --- --- --- --- --- --- --- --- --- --- --- --- --- --- --- --- --- --- --- --- --- --- --- --- --- --- --- ---")

            ' Add this node data to the list...
            colData.Add(s2)

' A null record jumps here, so no lines are added to colData for it.
Continue_pX:
        Next

        ' The file is rebuilt on each run: the header write replaces any earlier report, and every
        ' line after it is appended.
        If gDebugLog Then

            ' Save the file to the Debug Log Path...

            Dim sF As String = FixPath(gExePath & "\Debug Logs\ZWave_Scan_Report.txt")
            ' The Debug Logs folder is created on demand so that the writes below do not fail on a
            ' fresh install.
            If Not Directory.Exists(FixPath(gExePath & "\Debug Logs")) Then Directory.CreateDirectory(FixPath(gExePath & "\Debug Logs"))
            ' The False append flag truncates the file and leaves only the date-and-time header.
            My.Computer.FileSystem.WriteAllText(sF, DateTime.Now.ToLongDateString & " at " & DateTime.Now.ToLongTimeString & vbNewLine, False)

            For Each n As List(Of String) In colData
                If n Is Nothing Then GoTo Continue_Data
                For Each nxS As String In n
                    ' Each line is a separate append call, so a report with N lines opens the file
                    ' N more times.
                    My.Computer.FileSystem.WriteAllText(sF, nxS & vbNewLine, True)

                Next
Continue_Data:
            Next
        End If

    End Sub

#End Region

#Region "Save HS Device Data 'rcvHeal'"

    ''' <summary>
    ''' Stores the device's Z-Wave data in the extra data of its HomeSeer device, under the names
    ''' CreateZWDeviceFromHSInfo reads back. Objects are stored serialized.
    ''' </summary>
    Friend Sub Devices_98_SaveHSDeviceData(ByRef zd As clsZWaveDevice)
        ' Nothing is stored unless the device, its data and its root objects all exist and a
        ' HomeSeer device is attached.
        If zd Is Nothing OrElse zd.ZWData Is Nothing OrElse zd.ZWRoot Is Nothing Then Exit Sub
        If zd.HSDV() Is Nothing Then Exit Sub
        Try
            ' Existing extra data is reused so that entries this method does not write survive; a
            ' new collection is created only when none exists.
            Dim PD As HomeSeerAPI.PlugExtraData.clsPlugExtraData = zd.PlugExtraData_Get
            If PD Is Nothing Then PD = New HomeSeerAPI.PlugExtraData.clsPlugExtraData
            Dim R As clsZWaveRoot_3dot0 = zd.ZWRoot
            Dim D As clsZWaveDataV3dot0 = zd.ZWData
            ' SPD replaces each named entry, so saving again overwrites earlier values instead of
            ' adding duplicates.
            SPD("Node_ID", zd.Node_ID, PD)
            SPD("HomeID", zd.HomeID, PD)
            ' The relationship value and GenericType are stored as plain numbers through CInt and
            ' CByte rather than as their own types.
            SPD("Relationship", CInt(D.mvRelate), PD)
            SPD("BasicType", R.BasicType, PD)
            SPD("Capability", R.Capability, PD)
            SPD("GenericType", CByte(R.GenericType), PD)
            SPD("Security", R.Security, PD)
            SPD("SpecificType", R.SpecificType, PD)
            ' Without a network object the four class-list entries are not written, and any values
            ' stored earlier under those names stay in place.
            If MyNetwork IsNot Nothing Then
                SPD("Classes_Controlled", ZWCConvert(MyNetwork.Classes_Controlled(zd.Node_ID)), PD)
                SPD("Classes_Controlled_Secure", ZWCConvert(MyNetwork.Classes_Controlled_Secure(zd.Node_ID)), PD)
                SPD("Classes_Supported", ZWCConvert(MyNetwork.Classes_Supported(zd.Node_ID)), PD)
                SPD("Classes_Supported_Secure", ZWCConvert(MyNetwork.Classes_Supported_Secure(zd.Node_ID)), PD)
            End If
            SPD("CCBasic", D.CCBasic, PD)
            SPD("ccs_Scale", D.ccs_Scale, PD)
            SPD("ccs_SubType", D.ccs_SubType, PD)
            SPD("ccs_Type", D.ccs_Type, PD)
            SPD("CommandClass", D.CommandClass, PD)
            SPD("CommandClass_Instance", D.CommandClass_Instance, PD)
            SPD("CommandClass_Version", D.CommandClass_Version, PD)
            SPD("GotCCVersion", D.GotCCVersion, PD)
            SPD("Manufacturer_ID", R.Manufacturer_ID, PD)
            SPD("Manufacturer_Prod_ID", R.Manufacturer_Prod_ID, PD)
            SPD("Manufacturer_Prod_Type", R.Manufacturer_Prod_Type, PD)
            SPD("Node_Version_App", R.Node_Version_Info._App, PD)
            SPD("Node_Version_AppString", R.Node_Version_Info._AppString, PD)
            SPD("Node_Version_LibType", R.Node_Version_Info._LibType, PD)
            SPD("Node_Version_ZWave", R.Node_Version_Info._ZWave, PD)
            SPD("Node_Version_Hardware", R.Node_Version_Info._Hardware, PD)
            SPD("Node_Version_Firm_Sub_0", R.Node_Version_Info._Firm_Sub_0, PD)
            SPD("Node_Version_Firm_Sub_1", R.Node_Version_Info._Firm_Sub_1, PD)
            SPD("Node_Version_Firm_Sub_2", R.Node_Version_Info._Firm_Sub_2, PD)
            SPD("PollRate", D.PollRate, PD)
            SPD("Scene_Button", D.Scene_Button, PD)
            SPD("Support_Byte", D.Support_Byte, PD)
            SPD("Support_UShort", D.Support_UShort, PD)
            SPD("ZWPlusInfo", R.ZWPlusInfo, PD)
            ' Complex objects are kept as a two-column table of name and object, so they can all
            ' go through the same serializer loop.
            Dim Blobs As Object(,) = {{"Multi_Channel_Endpoint_Caps", R.Multi_Channel_Endpoint_Caps}, {"Multi_Instance_Info", R.Multi_Instance_Info},
                                      {"PollChanges", D.PollChanges}, {"Scene", D.Scene}, {"WakeUp_Support", R.WakeUp_Support}}
            For i As Integer = 0 To Blobs.GetUpperBound(0)
                Dim bData() As Byte = Nothing
                ' An entry is written only when SerializeObject reports success, so an object that
                ' fails to serialize leaves the earlier stored bytes under that name.
                If SerializeObject(Blobs(i, 1), bData) Then SPD(CStr(Blobs(i, 0)), bData, PD)
            Next
            ' The filled collection is handed back to the device here. An exception before this
            ' line skips the assignment, and only the error is logged.
            zd.PlugExtraData_Set = PD
        Catch ex As Exception
            LogError("Error, exception saving the Z-Wave data of " & DeviceName(zd) & " to its HomeSeer device: " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Writes one named value into the extra-data collection, ignoring calls with a blank name or
    ''' no collection.
    ''' </summary>
    Private Sub SPD(ByVal Name As String, ByRef obj As Object, ByRef PD As HomeSeerAPI.PlugExtraData.clsPlugExtraData)
        If Name Is Nothing Then Exit Sub
        If String.IsNullOrEmpty(Name.Trim) Then Exit Sub
        If PD Is Nothing Then Exit Sub

        Try
            ' The existing entry is removed first so that AddNamed never meets a name already
            ' present. Any exception is swallowed, so a failed add leaves the name missing.
            PD.RemoveNamed(Name)
            PD.AddNamed(Name, obj)
        Catch ex As Exception
        End Try

    End Sub

#End Region

#Region "ZWC to Byte List"

    ''' <summary>
    ''' Converts an array of command-class enum values into their byte codes for storage as extra
    ''' data.
    ''' </summary>
    Private Function ZWCConvert(ByRef C() As Types) As Byte()
        Dim L As New List(Of Byte)

        ' Nothing and empty input give different results (Nothing versus an empty array), so the
        ' stored value keeps that difference.
        If C Is Nothing Then Return Nothing
        If C.Length < 1 Then Return L.ToArray

        For x As Integer = 0 To C.Length - 1
            ' Convert.ToByte throws OverflowException for any enum value above 255; in
            ' Devices_98_SaveHSDeviceData that exception is caught by the caller's Try.
            L.Add(Convert.ToByte(C(x)))
        Next

        Return L.ToArray

    End Function

#End Region

#Region "DS_Set_SwitchAll_Real (Base Function)"

    ''' <summary>
    ''' Returns 1 for a null or empty node list, -1 when a node's interface is missing or any
    ''' per-node send fails, and 0 when every per-node send succeeds.
    ''' </summary>
    Friend Function DS_Set_SwitchAll_Real(ByVal NodeList() As Byte, ByVal All_On As Boolean, Optional ByVal Broadcast As Boolean = False) As Integer
        Dim ZWA As ZWaveAPI = Nothing
        Dim Cmd() As Byte
        Dim Res() As Byte
        Dim SwitchAllCmds() As ZW_ConstantsEnums.ZWAPINodes
        Dim doStr As String
        Dim iNodeFails As Integer
        Dim XX As Integer

        If NodeList Is Nothing Then Return 1
        If NodeList.Length < 1 Then Return 1

        ' The same frame, on or off, is used for the broadcast or multicast and for the per-node
        ' sends that follow.
        If All_On Then
            Cmd = FrameGenerator.Zw_SwitchAllOnFrame()
        Else
            Cmd = FrameGenerator.Zw_SwitchAllOffFrame()
        End If
        Res = Nothing

        Dim snd As Boolean

        ' Broadcast groups the nodes by interface and sends once to node 255 on each interface
        ' that has at least one node.
        If Broadcast Then
            ' A Nothing result jumps straight to the log line, so snd keeps its default of False
            ' and the log reports a failed transmission.
            SwitchAllCmds = MatchNodesToZWAPI(NodeList)
            If SwitchAllCmds Is Nothing Then GoTo SkipBroadCast
            If SwitchAllCmds.Length > 0 Then
                For x As Integer = 0 To SwitchAllCmds.Length - 1
                    If SwitchAllCmds(x).ZWAPI Is Nothing Then Continue For
                    If SwitchAllCmds(x).colNodes.Count < 1 Then Continue For
                    ' snd is overwritten on each interface, so the logged outcome reflects only
                    ' the last interface sent to.
                    snd = SwitchAllCmds(x).ZWAPI.MASTER_Send_Data(255, -1, Cmd, False, CType(0, Types), Nothing, Res, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False)
                Next
            End If

SkipBroadCast:
            Util.LogDebug("Broadcast ALL_LIGHTS sent to " & NodeList.Length.ToString & " nodes, transmission " & Util.IIf(snd, "was completed successfully.", "failed."), Nothing, "")

        Else

            ' Multicast is used only for lists of two or more nodes; a single node gets only the
            ' per-node send below.
            If NodeList.Length > 1 Then
                SwitchAllCmds = MatchNodesToZWAPI(NodeList)
                If SwitchAllCmds Is Nothing Then GoTo SkipMulticast
                If SwitchAllCmds.Length > 0 Then
                    For X As Integer = 0 To SwitchAllCmds.Length - 1

                        If SwitchAllCmds(X).ZWAPI Is Nothing Then Continue For
                        If SwitchAllCmds(X).colNodes.Count < 1 Then Continue For
                        ' The node count is passed as a Byte alongside that interface's node
                        ' array, and the result of the call is not checked.
                        SwitchAllCmds(X).ZWAPI.MASTER_Send_Multicast(CType(SwitchAllCmds(X).colNodes.Count, Byte), SwitchAllCmds(X).colNodes.ToArray, Cmd, ZW_ControllerConst.transmit_options_values.TRANSMIT_OPTION_AUTO_ROUTE, False)
                    Next
                End If
            End If

SkipMulticast:
        End If

        ' ** Set the values in HomeTroller
        doStr = ""
        ' Every node also gets an individual send after any broadcast or multicast, whichever mode
        ' ran.
        iNodeFails = 0
        XX = 0
        For Each nx As Byte In NodeList
            ' The first node with no working interface makes the method return -1 at once, so
            ' nodes later in the list are not sent to.
            ZWA = DM.GetNodeIF(nx, MyNetwork().HomeID)
            If ZWA Is Nothing Then
                Util.LogDebug("HomeSeer cannot handle a Z-Wave command (Send SWITCH_ALL) because the requested Z-Wave interface is not operational.", Nothing, "")
                Util.LogError("HomeSeer cannot handle a Z-Wave command (Send SWITCH_ALL) because the requested Z-Wave interface is not operational.", Nothing, "")
                Return -1
            End If

            If Not ZWA.MASTER_Send_Data(nx, -1, Cmd, False, CType(0, Types), Nothing, Res, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False) Then
                ' Failures count downward from zero, so any negative value afterwards means at
                ' least one node failed, and doStr collects their IDs as "3, 7".
                iNodeFails -= 1
                If doStr.Trim = "" Then
                    doStr = nx.ToString
                Else
                    doStr &= ", " & nx.ToString
                End If
            End If
        Next
        ' Any failure gives -1 even if most nodes were reached; the failed IDs appear only in the
        ' log.
        If iNodeFails < 0 Then
            Util.LogError("Failed sending Z-Wave command to some nodes of a multi-node ""All"" command.  Failed to send to: " & doStr, Nothing, "")
            Return -1
        End If

        Return 0

    End Function

#End Region

#Region "XDS_Security_Add_Node"

    ''' <summary>
    ''' Returns True right away when the scheme exchange is already marked done; otherwise it runs
    ''' scheme get, network-key set and a bounded wait for the verify reply.
    ''' </summary>
    Friend Function XDS_Security_Add_Node(ByVal NodeID As Integer) As Boolean
        Dim z As ZWaveAPI = Nothing

        Try
            z = Nothing
            ' When no interface is found, z is Nothing and the next line throws; the catch then
            ' logs the error and returns False.
            z = DM.GetNodeIF(CByte(NodeID), MyNetwork.HomeID)
            If z.LocalRoot(NodeID) IsNot Nothing Then
                If z.LocalRoot(NodeID).SecuritySchemeDone Then
                    Return True
                End If
            End If

            ' Scheme negotiation must succeed before the network key is sent.
            If Not z.App.SECURITY_SECURITY_SCHEME_GET(NodeID) Then
                Util.LogError("Z-Wave was unable to negotiate a compatible security scheme with node " & NodeID.ToString, Nothing, "")
                Return False
            End If

            ' The flag is cleared before the key is sent and nothing in this method sets it True,
            ' so only a verify reply recorded elsewhere after this point ends the wait early.
            z.NetworkKeyVerifyReceived = False
            Dim fx As ZW_ControllerConst.SEND_DATA_Status = z.NetworkKeySet(CByte(NodeID))
            ' A NOROUTE status is accepted like OK, and every other transmit status stops the
            ' exchange.
            If fx <> ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_OK AndAlso fx <> ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_NOROUTE Then
                Util.LogError("Node " & NodeID.ToString & " did not receive or accept our network security key - cannot continue.", Nothing, "")
                Return False
            End If

            ' The loop polls every 100 ms for at most 10 seconds. The non-short-circuit And
            ' evaluates both conditions on every pass, which does not change the result.
            Dim SW As New Stopwatch
            SW.Start()
            Do
                DoWait(100)
            Loop While Not z.NetworkKeyVerifyReceived And SW.Elapsed.TotalSeconds < 10

            If z.NetworkKeyVerifyReceived Then
                Util.LogInfo("Security device (Node " & NodeID.ToString & ") is verified as operating securely in this network.", Nothing, "")
            Else

                ' A timeout returns False without logging, unlike the earlier failures.
                Return False
            End If
            Return True

        Catch ex As Exception
            ' Util.Erl() adds a location value to the message, and every exception in the exchange
            ' becomes a False result.
            Util.LogError("Exception adding secure node (" & Util.Erl().ToString & "): " & ex.Message, Nothing, "")
            Return False
        End Try

    End Function

#End Region

#Region "Valid_Device_Command_Class"

    ''' <summary>
    ''' Whether a command class counts as a device class is decided entirely by CCUse.IsDevice; the
    ''' counting routines below rely on this test.
    ''' </summary>
    Friend Function Valid_Device_Command_Class(ByVal ZWCC As Types) As Boolean

        Valid_Device_Command_Class = CCUse.IsDevice(ZWCC)

    End Function

#End Region

#Region "Check VS/VG Pairs"

    ''' <summary>
    ''' Value/graphic pairs are created only for a device that has none at all, so existing pairs
    ''' are never rebuilt. All exceptions are swallowed.
    ''' </summary>
    Friend Sub CheckPairs(ByRef zd As clsZWaveDevice)

        Try
            If zd Is Nothing Then Exit Sub
            If zd.HSDV Is Nothing Then Exit Sub

            ' DeviceVSP_CountAll is looked up by the device's reference, so a device with even one
            ' pair is left as it is.
            If hs.DeviceVSP_CountAll(zd.dvRef) < 1 Then
                Devices_92_VSVG_Pairs(zd)
            End If
        Catch ex As Exception
        End Try

    End Sub


#End Region

#Region "Count ALL Device Command Classes from ZWNetwork Object"

    ''' <summary>
    ''' Counts the supported classes, non-secure and then secure, that pass
    ''' Valid_Device_Command_Class for one node. For example, {A, B, 113} with only A a device class
    ''' and SkipAlarm set gives 1.
    ''' </summary>
    Private Function Count_Device_Command_Classes(ByRef zNet As clsZWNetwork_V3dot0, ByVal NodeID As Byte, ByRef SkipAlarm As Boolean, ByVal Manufacturer_ID As Integer) As Integer
        Dim i As Integer
        Dim DevClassesFound As Integer

        If zNet Is Nothing Then Return 0
        ' Node IDs rejected by InvalidNode give 0 before any table is read.
        If ZWave_Utils.InvalidNode(NodeID) Then Return 0

        DevClassesFound = 0

        '** Count the number of Non-Secure Device Command Classes
        If zNet.Classes_Supported(NodeID) IsNot Nothing Then
            If zNet.Classes_Supported(NodeID).Length > 0 Then
                For i = 0 To zNet.Classes_Supported(NodeID).Length - 1
                    ' Class value 80 is skipped for manufacturer 122, and only in the non-secure
                    ' list; the secure loop has no such check.
                    If Manufacturer_ID = 122 And zNet.Classes_Supported(NodeID)(i) = 80 Then Continue For
                    ' When SkipAlarm is set, class value 113 is skipped in both lists.
                    If SkipAlarm And zNet.Classes_Supported(NodeID)(i) = 113 Then Continue For

                    If Valid_Device_Command_Class(zNet.Classes_Supported(NodeID)(i)) Then
                        If gDebugLog Then
                            Util.LogDebug("Node " & NodeID.ToString & " of " & zNet.HomeID & " CC=" & zNet.Classes_Supported(NodeID)(i).ToString & " is a DEVICE CC.", Nothing, "")
                        End If
                        DevClassesFound += 1
                    End If
                Next
            End If
        End If

        '** Count the number of Secure Device Command Classes
        If zNet.Classes_Supported_Secure(NodeID) IsNot Nothing Then
            If zNet.Classes_Supported_Secure(NodeID).Length > 0 Then
                For i = 0 To zNet.Classes_Supported_Secure(NodeID).Length - 1
                    If SkipAlarm And zNet.Classes_Supported_Secure(NodeID)(i) = 113 Then Continue For
                    If Valid_Device_Command_Class(zNet.Classes_Supported_Secure(NodeID)(i)) Then
                        If gDebugLog Then
                            Util.LogDebug("Node " & NodeID.ToString & " of " & zNet.HomeID & " CC=" & zNet.Classes_Supported_Secure(NodeID)(i).ToString & " is a SECURE DEVICE CC.", Nothing, "")
                        End If
                        DevClassesFound += 1
                    End If
                Next
            End If
        End If

        ' A class listed both non-secure and secure is counted once in each list.
        Return DevClassesFound

    End Function

    ''' <summary>
    ''' The result is the larger of the device class count and the endpoint count, so 2 classes with
    ''' 4 endpoints gives 4, and 3 classes with 2 endpoints gives 3.
    ''' </summary>
    Private Function Count_Device_Command_Classes(ByRef zd As clsZWaveDevice) As Integer
        Dim DeviceClassCount As Integer
        Dim zNet As clsZWNetwork_V3dot0
        Dim NodeID As Byte

        If zd Is Nothing Then Return 0
        If zd.ZWData Is Nothing Then Return 0
        ' Both presence flags are read from the root object, and the class tables themselves come
        ' from the network that matches the device's HomeID.
        If Not zd.ZWRoot.Classes_Present And Not zd.ZWRoot.Secure_Classes_Present Then Return 0

        zNet = DM.Network_Get_30(zd.HomeID)
        If zNet Is Nothing Then Return 0

        NodeID = zd.Node_ID
        If ZWave_Utils.InvalidNode(NodeID) Then Return 0

        DeviceClassCount = 0
        Dim SkipAlarm As Boolean = False
        ' An unknown manufacturer (ID below 1) always skips the 113 class; for manufacturer 26,
        ' binary or multilevel switch support or a SWITCH_REMOTE node type also skips it.
        If zd.ZWRoot.Manufacturer_ID < 1 Then SkipAlarm = True

        If zd.ZWRoot.Manufacturer_ID = 26 Then
            If zd.ZWRoot.CheckClass(Types.Binary_Switch) = True Then
                SkipAlarm = True
            ElseIf zd.ZWRoot.CheckClass(Types.Multilevel_Switch) = True Then
                SkipAlarm = True
            ElseIf zd.ZWRoot.Node_Type = Zensys.ZWave.GenericDevices.Types.SWITCH_REMOTE Then
                SkipAlarm = True

            End If
        End If

        ' Multi-instance count takes precedence, and the multi-channel capability count is used
        ' only when no instances are reported. An exception while counting those capabilities
        ' gives 0.
        DeviceClassCount = Count_Device_Command_Classes(zNet, NodeID, SkipAlarm, zd.ZWRoot.Manufacturer_ID)

        ' Now add the numbers of Multi Instances (MI) or Multi Channels (MC) of the device.
        ' Note that we are typically but not always MI or MC...

        Dim EndPointCount As Integer = 0

        ' The CD has both the MI and MC info plugged into the zwdvData() object
        ' for this node.  So find the CCs that are MI or MC and count them.

        If zd.ZWRoot.Multi_Instance_Info.MICCCount > 0 Then
            ' We have some MI...
            EndPointCount = zd.ZWRoot.Multi_Instance_Info.MICCCount

        ElseIf zd.ZWRoot.Multi_Channel_Endpoint_Caps IsNot Nothing Then
            ' We have some MC...
            Try
                EndPointCount = zd.ZWRoot.Multi_Channel_Endpoint_Caps.Count
            Catch ex As Exception
                EndPointCount = 0
            End Try
        End If


        Dim iUseEPCount As Integer = EndPointCount
        If iUseEPCount > DeviceClassCount Then DeviceClassCount = iUseEPCount

        Return DeviceClassCount


    End Function

    ''' <summary>
    ''' Same count as the device overload, built from a scan record, with ChildClassesCount used in
    ''' place of the endpoint count.
    ''' </summary>
    Private Function Count_Device_Command_Classes(ByRef CD As clsDevicesInfo) As Integer
        Dim DeviceClassCount As Integer
        Dim NodeID As Byte
        Dim zNet As clsZWNetwork_V3dot0

        If CD Is Nothing Then Return 0
        If CD.ZWRoot Is Nothing Then Return 0

        zNet = DM.Network_Get_30(CD.ZWRoot.HomeID)
        If zNet Is Nothing Then Return 0

        NodeID = CD.Node_ID
        If ZWave_Utils.InvalidNode(NodeID) Then Return 0
        ' The presence check uses the network's per-node flags, whereas the device overload reads
        ' the flags on the root object.
        If Not zNet.Classes_Present(NodeID) And Not zNet.Secure_Classes_Present(NodeID) Then Return 0

        DeviceClassCount = 0

        Dim SkipAlarm As Boolean = False
        If CD.Manufacturer_ID < 1 Then SkipAlarm = True

        If CD.Manufacturer_ID = 26 Then
            If CD.CheckClass(Types.Binary_Switch) = True Then
                SkipAlarm = True
            ElseIf CD.CheckClass(Types.Multilevel_Switch) = True Then
                SkipAlarm = True
            ElseIf CD.ZWRoot.GenericType = Zensys.ZWave.GenericDevices.Types.SWITCH_REMOTE Then
                SkipAlarm = True
            End If
        End If

        DeviceClassCount = Count_Device_Command_Classes(zNet, NodeID, SkipAlarm, CInt(CD.Manufacturer_ID))

        ' Now add the numbers of Multi Instances (MI) or Multi Channels (MC) of the device.
        ' Note that we are typically but not always MI or MC...

        Dim iUseEPCount As Integer = CD.ChildClassesCount
        ' Taking the maximum means a node with many child records can count as multi-class even
        ' when it reports few device classes; Devices_XX_DumpInfo uses this to label a node ROOT.
        If iUseEPCount > DeviceClassCount Then DeviceClassCount = iUseEPCount

        Return DeviceClassCount

    End Function


#End Region

End Class
